Imports System.Windows.Forms
Imports Xunit

' Form1 as the program builds it; never shown, since its Load event opens the modal About box.
Public Class Form1Tests

    <Fact>
    Public Sub DecodedPairFillsGPSData()
        Using form As New GPSControlTest.Form1
            Dim gps = CType(form.Controls("GpsControl1"), GPSControl.GPSControl)
            gps.GPSStream(GPSStreamTests.RMC & GPSStreamTests.GGA)
            Dim shown = form.Controls("GPSData").Text
            Assert.StartsWith("Latitude: 4807.038" & vbNewLine & "Longitude: 01131.000" & vbNewLine, shown)
            Assert.Contains("Altitude (meters): 545.4" & vbNewLine, shown)
            Assert.EndsWith("Number of Satellites in Use: 08", shown)
        End Using
    End Sub

    <Fact>
    Public Sub NoFixPairShowsTheViolation()
        Using form As New GPSControlTest.Form1
            CType(form.Controls("GpsControl1"), GPSControl.GPSControl).GPSStream(GPSStreamTests.NoFix)
            Dim shown = form.Controls("GPSData").Text
            Assert.StartsWith("GPS Status: Violation.  A valid navigation solution is not possible." & vbNewLine, shown)
            Assert.EndsWith("Number of Satellites in Use: 03", shown)
        End Using
    End Sub

    <Fact>
    Public Sub EnableItemTurnsTheGPSOnAndOff()
        Using ports As New PortFolder(True), form As New GPSControlTest.Form1
            Dim gpsMenu = CType(CType(form.Controls("MenuStrip1"), MenuStrip).Items("EnableGPSToolStripMenuItem"), ToolStripMenuItem)
            Dim enable = gpsMenu.DropDownItems("EnableToolStripMenuItem")
            enable.PerformClick()
            Assert.True(CType(enable, ToolStripMenuItem).Checked)
            Assert.Equal("GPS Using COM 3", form.Controls("GPSStatus").Text)
            Assert.StartsWith("Latitude: 4807.038", form.Controls("GPSData").Text)
            enable.PerformClick()
            Assert.False(CType(enable, ToolStripMenuItem).Checked)
            Assert.Equal("GPS Not Enabled ", form.Controls("GPSStatus").Text)
            Assert.Equal("", form.Controls("GPSData").Text)
        End Using
    End Sub

End Class
