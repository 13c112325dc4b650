Imports Xunit

' Decoding through GPSControl's public GPSStream, as Timer1 feeds it from the port.
Public Class GPSStreamTests

    Friend Const RMC As String = "$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,141226,003.1,W*6A" & vbCrLf
    Friend Const GGA As String = "$GPGGA,123519,4807.038,N,01131.000,E,1,08,0.9,545.4,M,46.9,M,,*47" & vbCrLf
    ''' <summary>
    ''' Without a fix the RMC status is V with empty position fields, and the GGA fix quality is 0
    ''' while it still reports 03 satellites.
    ''' </summary>
    Friend Const NoFix As String = "$GPRMC,123519,V,,,,,,,141226,,*3E" & vbCrLf & "$GPGGA,123519,,,,,0,03,,,M,,M,,*62" & vbCrLf

    ' Collects the Status of every GPSDecoded that gps raises from now on.
    Friend Shared Function Raised(ByVal gps As GPSControl.GPSControl) As List(Of Boolean)
        Dim statuses As New List(Of Boolean)
        ' The lambda closes over the list, so events raised after Raised returns still land in it,
        ' and the handler is never removed.
        AddHandler gps.GPSDecoded, Sub(status) statuses.Add(status)
        Return statuses
    End Function

    ' Feeds each chunk to GPSStream and returns the Status of every GPSDecoded raised.
    Friend Shared Function Decode(ByVal gps As GPSControl.GPSControl, ByVal ParamArray chunks() As String) As List(Of Boolean)
        Dim statuses = Raised(gps)
        For Each chunk In chunks
            gps.GPSStream(chunk)
        Next
        Return statuses
    End Function

    <Fact>
    Public Sub PairRaisesGPSDecodedAndFillsProperties()
        Dim gps As New GPSControl.GPSControl
        ' A whole RMC and GGA pair raises GPSDecoded once, not once per sentence.
        Assert.Equal({True}, Decode(gps, RMC & GGA))
        Assert.Equal("4807.038", gps.Latitude)
        Assert.Equal("01131.000", gps.Longitude)
        Assert.Equal("N", gps.LatitudeHemisphere)
        Assert.Equal("E", gps.LongitudeHemisphere)
        Assert.Equal("123519", gps.UTCTime)
        Assert.Equal("141226", gps.UTCDate)
        ' The hhmmss field 123519 and the ddMMyy date field make 12:35:19 UTC, which the control
        ' turns into local time, and the expected strings use the current culture's formats.
        Dim local = TimeZone.CurrentTimeZone.ToLocalTime(New DateTime(2026, 12, 14, 12, 35, 19))
        Assert.Equal(local.ToLongTimeString(), gps.LocalTime)
        Assert.Equal(local.ToShortDateString(), gps.LocalDate)
        Assert.Equal("084.4", gps.CourseOverGround)
        Assert.Equal("022.4", gps.SpeedOverGround)
        Assert.Equal("003.1", gps.MagneticVariation)
        Assert.Equal("W", gps.MagneticVariationDirection)
        ' Degrees and minutes become decimal degrees: 4807.038 is 48 + 7.038 / 60 = 48.1173, and
        ' 01131.000 is 11 + 31 / 60 = 11.516667.
        Assert.Equal(48.1173, gps.DecimalLatitude, 4)
        Assert.Equal(11.516667, gps.DecimalLongitude, 6)
        Assert.Equal("545.4", gps.Altitude)
        Assert.Equal("08", gps.NumberOfSatellites)
        Assert.True(gps.GPSFound)
    End Sub

    ' A day-first culture with a decimal comma reads the NMEA date and minutes as they are sent.
    <Fact>
    Public Sub PairDecodesTheSameInADayFirstDecimalCommaCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' German formats use a decimal comma and put the day first, unlike the NMEA text.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim gps As New GPSControl.GPSControl
            Decode(gps, RMC & GGA)
            Dim local = TimeZone.CurrentTimeZone.ToLocalTime(New DateTime(2026, 12, 14, 12, 35, 19))
            Assert.Equal(local.ToShortDateString(), gps.LocalDate)
            Assert.Equal(48.1173, gps.DecimalLatitude, 4)
            Assert.Equal(11.516667, gps.DecimalLongitude, 6)
        Finally
            ' The culture is restored in Finally, so the other tests, which run one at a time,
            ' keep the original culture.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub PairSplitOverTwoCallsDecodesOnceBothLinesHaveEnded()
        Dim gps As New GPSControl.GPSControl
        ' Thirty characters cut the GGA sentence short, so nothing is decoded until the rest of
        ' it, with its line end, arrives in the next call.
        Dim raised = Decode(gps, RMC & GGA.Substring(0, 30))
        Assert.Empty(raised)
        gps.GPSStream(GGA.Substring(30))
        Assert.Equal({True}, raised)
    End Sub

    <Fact>
    Public Sub SouthAndWestAreNegativeAndAnEmptyVariationIsEmpty()
        Dim gps As New GPSControl.GPSControl
        Decode(gps, "$GPRMC,123520,A,3351.000,S,15112.500,W,010.0,270.0,141226,,*6A" & vbCrLf & _
            "$GPGGA,123520,3351.000,S,15112.500,W,1,06,1.2,58.0,M,22.1,M,,*74" & vbCrLf)
        ' South and west turn negative: 3351.000 S is -(33 + 51 / 60) = -33.85, and 15112.500 W is
        ' -(151 + 12.5 / 60) = -151.208333.
        Assert.Equal(-33.85, gps.DecimalLatitude, 6)
        Assert.Equal(-151.208333, gps.DecimalLongitude, 6)
        ' The variation fields are empty in this RMC, and they stay empty strings rather than
        ' becoming zero.
        Assert.Equal("", gps.MagneticVariation)
        Assert.Equal("", gps.MagneticVariationDirection)
    End Sub

    ' A receiver without a fix: time and date but no position, or nothing at all.
    <Theory>
    <InlineData(NoFix, "03")>
    <InlineData("$GPRMC,,V,,,,,,,,,,N*53" & vbCrLf & "$GPGGA,,,,,,0,00,,,M,,M,,*66" & vbCrLf, "00")>
    Public Sub NoFixPairRaisesGPSDecodedFalse(ByVal pair As String, ByVal satellites As String)
        Dim gps As New GPSControl.GPSControl
        Assert.Equal({False}, Decode(gps, pair))
        Assert.Equal(satellites, gps.NumberOfSatellites)
        ' GPSFound is True once the pair is read, whether or not there is a fix.
        Assert.True(gps.GPSFound)
    End Sub

    <Fact>
    Public Sub BitRateOutsideTheListedRatesThrows()
        Dim gps As New GPSControl.GPSControl
        ' Assert.Throws demands the exact type Exception, not a subclass, and the rejected value
        ' must leave the default 4800 in place.
        Assert.Throws(Of Exception)(Sub() gps.BitRate = 5000)
        Assert.Equal(4800, gps.BitRate)
    End Sub

End Class
