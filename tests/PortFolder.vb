Imports System.IO
Imports Xunit

' The port folder is named by one process-wide variable, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A port folder of the test's own for the Kernel32 stand-in; with a receiver, its COM3 holds a
' $GPRMC/$GPGGA pair.
Friend Class PortFolder
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New(ByVal receiver As Boolean)
        Directory.CreateDirectory(Folder)
        If receiver Then File.WriteAllText(Path.Combine(Folder, "COM3"), GPSStreamTests.RMC & GPSStreamTests.GGA)
        Environment.SetEnvironmentVariable("KERNEL32_COM_DIR", Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
