Public Class Form1

#Region "Form Events"

    'When the user closes the form
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        'Disable the GPS control before closing
        GpsControl1.GPSEnable(False)

    End Sub

    'When the form first loads
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GpsControl1.Visible = False

        'Do any form initializations here
        GpsControl1.About()

    End Sub

#End Region

    'The GPS object will initialize after a port has been
    'found and initial serial data is being received
    Private Sub GpsControl1_GPSDecoded(ByVal Status As Boolean) Handles GpsControl1.GPSDecoded

        With GpsControl1

            ' With no valid position, only date, time and satellite count are shown.
            If Status = False Then

                'Show invalid GPS information
                GPSData.Text = "GPS Status: Violation.  A valid navigation solution is not possible." & vbNewLine _
                & "Current Date: " & .LocalDate & vbNewLine _
                & "Current Time: " & .LocalTime & vbNewLine _
                & "Number of Satellites in Use: " & .NumberOfSatellites

            Else

                'Clear the textbox
                GPSData.Text = ""

                'This shows that we are receiving a GPGGA string with valid data...
                'Now we can determine our physical location relative to the datum.

                GPSData.SelectedText = "Latitude: " & .Latitude & vbNewLine
                ' Each SelectedText assignment inserts at the caret and leaves the caret after the
                ' new text, so these lines build up in order after the box was cleared.
                GPSData.SelectedText = "Longitude: " & .Longitude & vbNewLine
                GPSData.SelectedText = "Universal Time: " & .UTCTime & vbNewLine
                GPSData.SelectedText = "Universal Date: " & .UTCDate & vbNewLine
                GPSData.SelectedText = "Local Time: " & .LocalTime & vbNewLine
                GPSData.SelectedText = "Local Date: " & .LocalDate & vbNewLine
                GPSData.SelectedText = "Latitude Hemisphere: " & .LatitudeHemisphere & vbNewLine
                GPSData.SelectedText = "Longitude Hemisphere: " & .LongitudeHemisphere & vbNewLine
                GPSData.SelectedText = "Course Over Ground: " & .CourseOverGround & vbNewLine
                GPSData.SelectedText = "Speed Over Ground (knots): " & .SpeedOverGround & vbNewLine
                GPSData.SelectedText = "Decimal Latitude: " & .DecimalLatitude.ToString & vbNewLine
                GPSData.SelectedText = "Decimal Longitude: " & .DecimalLongitude.ToString & vbNewLine
                GPSData.SelectedText = "Altitude (meters): " & .Altitude & vbNewLine
                GPSData.SelectedText = "Number of Satellites in Use: " & .NumberOfSatellites

            End If

        End With

    End Sub

    Private Sub EnableToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EnableToolStripMenuItem.Click

        Dim itmGPS As ToolStripMenuItem = EnableToolStripMenuItem
        GPSData.Cursor = Cursors.WaitCursor
        ' Repaint now so the wait cursor shows before the enable or disable call runs.
        Me.Refresh()

        With itmGPS

            ' CheckOnClick is not set, so the checked state is kept here by hand and tracks
            ' whether the GPS is enabled.
            If .Checked = False Then

                ' Checked is set only when enabling succeeds, so on failure the item stays
                ' unchecked and the status text is left unchanged.
                If GpsControl1.GPSEnable(True) Then

                    .Checked = True
                    GPSStatus.Text = GpsControl1.GPSPortData

                End If

            Else

                ' The result of disabling is not checked, so the item is always unchecked.
                GpsControl1.GPSEnable(False)

                .Checked = False
                GPSStatus.Text = GpsControl1.GPSPortData
                GPSData.Text = ""

            End If

        End With
        GPSData.Cursor = Cursors.Default
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click

        GpsControl1.About()

    End Sub

End Class
