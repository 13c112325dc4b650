Imports Xunit

' GPSEnable as Form1 calls it, through the Kernel32 stand-in.
Public Class GPSEnableTests

    <Fact>
    Public Sub EnableFindsTheReceiverAndDisableClosesIt()
        Using New PortFolder(True)
            Dim gps As New GPSControl.GPSControl
            Dim raised = GPSStreamTests.Raised(gps)
            ' Enabling finds COM3 in the port folder and decodes its pair before it returns, so
            ' one True GPSDecoded has been raised by the next line.
            Assert.True(gps.GPSEnable(True))
            Assert.Equal("GPS Using COM 3", gps.GPSPortData)
            Assert.Equal({True}, raised)
            Assert.Equal("4807.038", gps.Latitude)
            ' Disabling returns True as well and resets GPSPortData.
            Assert.True(gps.GPSEnable(False))
            Assert.Equal("GPS Not Enabled ", gps.GPSPortData)
        End Using
    End Sub

    <Fact>
    Public Sub EnableWithNoPortReportsNotFound()
        Using New PortFolder(False)
            Dim gps As New GPSControl.GPSControl
            ' With no COM file in the folder, enabling returns False.
            Assert.False(gps.GPSEnable(True))
            Assert.Equal("GPS Not Found", gps.GPSPortData)
        End Using
    End Sub

End Class
