Imports System.Windows.Forms
Imports Xunit

' Form1 as the program builds it; never shown, since its Load event opens the modal About box.
Public Class Form1Tests

    ' Feeds a pair to the form's GpsControl1 and returns what its GPSDecoded handler put in GPSData.
    Private Shared Function Shown(ByVal pair As String) As String
        Using form As New GPSControlTest.Form1
            ' Controls looks the child up by its Name, and calling GPSStream directly hands the
            ' pair to the control as if it came from the port, so GPSData has already been updated
            ' by the time the call returns.
            CType(form.Controls("GpsControl1"), GPSControl.GPSControl).GPSStream(pair)
            Return form.Controls("GPSData").Text
        End Using
    End Function

    <Fact>
    Public Sub DecodedPairFillsGPSData()
        ' GPSData holds one field per line, joined by vbNewLine, with latitude and longitude as
        ' their raw NMEA text rather than decimal degrees.
        Dim text = Shown(GPSStreamTests.RMC & GPSStreamTests.GGA)
        Assert.StartsWith("Latitude: 4807.038" & vbNewLine & "Longitude: 01131.000" & vbNewLine, text)
        Assert.Contains("Altitude (meters): 545.4" & vbNewLine, text)
        ' The satellite count is the last line and has no newline after it.
        Assert.EndsWith("Number of Satellites in Use: 08", text)
    End Sub

    <Fact>
    Public Sub NoFixPairShowsTheViolation()
        Dim text = Shown(GPSStreamTests.NoFix)
        ' Without a fix the text opens with the status line instead of coordinates, yet the GGA
        ' satellite count still closes it.
        Assert.StartsWith("GPS Status: Violation.  A valid navigation solution is not possible." & vbNewLine, text)
        Assert.EndsWith("Number of Satellites in Use: 03", text)
    End Sub

    <Fact>
    Public Sub EnableItemTurnsTheGPSOnAndOff()
        ' The port folder is created before the form, and Using disposes the form first and the
        ' folder after it.
        Using ports As New PortFolder(True), form As New GPSControlTest.Form1
            Dim gpsMenu = CType(CType(form.Controls("MenuStrip1"), MenuStrip).Items("EnableGPSToolStripMenuItem"), ToolStripMenuItem)
            Dim enable = gpsMenu.DropDownItems("EnableToolStripMenuItem")
            enable.PerformClick()
            Assert.True(CType(enable, ToolStripMenuItem).Checked)
            Assert.Equal("GPS Using COM 3", form.Controls("GPSStatus").Text)
            Assert.StartsWith("Latitude: 4807.038", form.Controls("GPSData").Text)
            enable.PerformClick()
            Assert.False(CType(enable, ToolStripMenuItem).Checked)
            ' The trailing space belongs to the expected text, and disabling also empties GPSData.
            Assert.Equal("GPS Not Enabled ", form.Controls("GPSStatus").Text)
            Assert.Equal("", form.Controls("GPSData").Text)
        End Using
    End Sub

End Class
