Imports System.Runtime.InteropServices
Imports System.Text

Public Class GPSControl

    'GPSControl Class - to use
    'Instantiate a public variable myGPS declared as GPSControl.GPSControl
    'Implement event handler for myGPS.GPSDecoded which will occur once each second or so
    'when new GPS data has been decoded.  The GPSDecoded event returns a Boolean indicating
    'whether the current reading is valid (GPS has locked on). Valid GPS Position
    '(Latitude and Longitude properties (strings) and DecimalLatitude and DecimalLongitude
    '(doubles)) will be retrieved from the myGPS object.
    'Function GPSEnable(Enable as Boolean) as Boolean is called to enable GPS operation.  GPSEnable
    'searches through available com ports to find the GPS data. It returns a Boolean indicating
    'success or failure. Object property GPSPortData returns a String with current status -
    'GPS not found, GPS using COM x or Trying COM x.

    Dim m_Latitude As String
    Dim m_Longitude As String
    Dim m_UTCTime As String
    Dim m_LatitudeHemisphere As String
    Dim m_LongitudeHemisphere As String
    Dim m_UTCDate As String
    Dim m_CourseOverGround As String
    Dim m_SpeedOverGround As String
    Dim m_MagneticVariation As String
    Dim m_MagneticVariationDirection As String
    Dim m_LocalTime As String
    Dim m_LocalDate As String
    Dim m_Status As String
    Dim m_DecimalLat As Double
    Dim m_DecimalLon As Double
    Dim m_Altitude As String
    Dim m_NumberOfSatellites As String
    Dim m_DateSeparator As String

    ''' <summary>
    ''' This is the nested Win32-based class below, not System.IO.Ports.SerialPort.
    ''' </summary>
    Dim GPSSerialPort As New SerialPort

    'Declare the GPSDecoded Event
    Public Event GPSDecoded(ByVal Status As Boolean)
    Public GPSFound As Boolean   'public variable indicates success or failure of GPS Decode
    ''' <summary>
    ''' Plain fields; the host must read them, because no event signals a change.
    ''' </summary>
    Public GPSPortData As String 'public variable used to display GPS status strings

    ''' <summary>
    ''' Accumulates serial text across timer ticks until both sentences are complete.
    ''' </summary>
    Dim InputStr As String

    'GPSEnable(Enable) - call to turn GPS on and off
    'Searches for GPS Stream when GPS is enabled
    Public Function GPSEnable(ByVal Enable As Boolean) As Boolean
        Dim i As Integer
        Dim Ex As Exception
        With GPSSerialPort
            GPSFound = False
            If Enable = True Then
                ' Probes COM1 to COM255. A port that fails to open is skipped silently. A port
                ' that opens but yields no decodable data costs up to 3 seconds before the next
                ' one is tried.
                For i = 1 To 255
                    .CommPort = i
                    Try
                        .PortOpen = True
                    Catch Ex
                    End Try
                    If .PortOpen = True Then
                        GPSPortData = "Trying COM " & CStr(.CommPort)
                        Timer1.Enabled = True
                        ' Repaints before the blocking wait so the host can show the "Trying COM"
                        ' text.
                        Me.Refresh()
                        If WaitForGPS() Then
                            Exit For
                        Else
                            ' Closing sets the handle to -1, which ends ReadThreadProc's loop.
                            .PortOpen = False
                            Timer1.Enabled = False
                        End If
                    End If
                Next i
                ' GPSFound is only set by GPSStream. It is reset at the start of every call,
                ' including a disable.
                If GPSFound Then
                    GPSPortData = "GPS Using COM " & CStr(.CommPort)
                    Return True
                Else
                    GPSPortData = "GPS Not Found"
                    Return False
                End If
            Else
                GPSPortData = "GPS Not Enabled "
                Timer1.Enabled = False
                If .PortOpen = True Then
                    .PortOpen = False
                End If
                ' Disabling always reports success.
                Return True
            End If
        End With
    End Function

    'Initiates search for GPS Stream
    Private Function WaitForGPS() As Boolean
        ' Ticks are 100 ns units, so 30,000,000 ticks is 3 seconds.
        Dim WhenToQuit As Long
        ' Wait for GPS or 3 seconds (30000000 in ticks), whichever is less
        WhenToQuit = Now.Ticks + 30000000
        ' DoEvents lets Timer1 tick on this same UI thread, which runs GPSStream and sets
        ' GPSFound. Without it this loop would never see data. Other UI events can also run during
        ' the wait.
        Do Until GPSFound = True OrElse Now.Ticks >= WhenToQuit
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop
        Return GPSFound
    End Function

    'This function converts a Unicode string to an ASCII string
    'Required because the System.IO.Ports Object in .Net returns Unicode
    'But GPS Devices work with ASCII
    Private Function ConvertUnicode2ASCII(ByVal UString As String) As String

        'create the needed encoding objects
        Dim unicode As Encoding = Encoding.Unicode
        Dim ascii As Encoding = Encoding.ASCII

        'determine how many bytes in new array and then redefine that array
        Dim unicodeBytes As Byte() = unicode.GetBytes(UString)
        ' Characters with no ASCII equivalent become "?".
        Dim asciiBytes As Byte() = Encoding.Convert(unicode, ascii, unicodeBytes)

        'determine how many char in new array and then redefine that array
        Dim asciiChars(ascii.GetCharCount(asciiBytes, 0, asciiBytes.Length)) As Char

        'fill this array with characters from byte array by converting bytes to characters
        ascii.GetChars(asciiBytes, 0, asciiBytes.Length, asciiChars, 0)

        'convert character array to string
        Dim asciiNewString As New [String](asciiChars)

        'return new string
        Return asciiNewString.Trim(Chr(0), "?"c)
    End Function

    Public ReadOnly Property status() As String
        Get
            Return m_Status
        End Get
    End Property

    Public ReadOnly Property Latitude() As String
        Get
            Return m_Latitude
        End Get
    End Property

    Public ReadOnly Property Longitude() As String
        Get
            Return m_Longitude
        End Get
    End Property

    Public ReadOnly Property UTCTime() As String
        Get
            Return m_UTCTime
        End Get
    End Property

    Public ReadOnly Property LatitudeHemisphere() As String
        Get
            Return m_LatitudeHemisphere
        End Get
    End Property

    Public ReadOnly Property LongitudeHemisphere() As String
        Get
            Return m_LongitudeHemisphere
        End Get
    End Property

    Public ReadOnly Property UTCDate() As String
        Get
            Return m_UTCDate
        End Get
    End Property

    Public ReadOnly Property CourseOverGround() As String
        Get
            Return m_CourseOverGround
        End Get
    End Property

    Public ReadOnly Property SpeedOverGround() As String
        Get
            Return m_SpeedOverGround
        End Get
    End Property

    Public ReadOnly Property MagneticVariation() As String
        Get
            Return m_MagneticVariation
        End Get
    End Property

    Public ReadOnly Property MagneticVariationDirection() As String
        Get
            Return m_MagneticVariationDirection
        End Get
    End Property

    Public ReadOnly Property LocalTime() As String
        Get
            Return m_LocalTime
        End Get
    End Property

    Public ReadOnly Property LocalDate() As String
        Get
            Return m_LocalDate
        End Get
    End Property
  
    'Provides access to GPSSerialPort BitRate Property for setting speed of GPS Port
    Public Property BitRate() As Integer
        Get
            Return GPSSerialPort.BitRate
        End Get
        Set(ByVal Value As Integer)
            GPSSerialPort.BitRate = Value
        End Set

    End Property

    Public Sub About()
        MsgBox("Copyright Alex Sample, 2007" & vbCrLf & vbCrLf & "Source Code for this control will be found on the CDROM that accompanies my book" & vbCrLf & "Visual Basic Programmer's Guide to Serial Communications 4." & vbCrLf & vbCrLf & "See www.serialbooks.example for ordering information.")
    End Sub

    'GPSStream collects GPS data from the Serial Port into a string as it appears
    'From the port. Packets of GPS data are separated by <CR><LF>.  We can encounter
    'partial packets during the collection operation. Each pass through this subroutine
    'checks that a complete $GPRMC packet and a complete $GPGGA packet have been received.
    'When both are received, all data is decoded.  If either is not complete, we wait for
    'the next pass. In our application, GPS data is only interesting when it is decoded,
    'so there is no action taken until data is received.
    Public Sub GPSStream(ByVal GPSData As String)
        Dim GPRMCPacket As String
        Dim GPRMCData() As String
        Dim GPGGAPacket As String
        Dim GPGGAData() As String
        Dim PacketsFound As Boolean
        Dim t As DateTime
        Dim Charloc As Integer 'Index of charcter position in a string
        Dim TDateString As String
        Dim TimeString As String

        Dim X1 As Exception
        Dim Delimiter As Char() = ",".ToCharArray()
        ' InputString returns Nothing when no bytes are waiting. In VB, concatenating Nothing
        ' leaves InputStr unchanged.
        InputStr = InputStr & GPSData
        'If valid packets not found, pass through this code again when more data is added.
        'Valid data packets are GPRMC and GPGGA.
        PacketsFound = (InputStr.IndexOf("GPRMC") > 0) AndAlso (InputStr.IndexOf(Chr(13) & Chr(10), InputStr.IndexOf("GPRMC")) > 0) AndAlso (InputStr.IndexOf("GPGGA") > 0 AndAlso (InputStr.IndexOf(Chr(13) & Chr(10), InputStr.IndexOf("GPGGA")) > 0))
        ' Each tag must be found after index 0 and be followed by a CR LF, so a sentence is only
        ' decoded once its line has ended. A tag at the very start of InputStr is not counted.
        If PacketsFound = True Then 'Both GPRMC and GPGGA packets are present

            'Build GPRMC Packet
            GPRMCPacket = InputStr.Substring(InputStr.IndexOf("GPRMC"))
            ' The packet runs from the first GPRMC to the end of InputStr. Fields 1 to 11 are UTC
            ' time, status, latitude, N/S, longitude, E/W, speed, course, UTC date, magnetic
            ' variation and E/W, which the *checksum follows.
            GPRMCData = GPRMCPacket.Split(Delimiter)

            ' Only NumberOfSatellites, Altitude, DecimalLatitude and DecimalLongitude take this
            ' lock when read.
            SyncLock Me
                m_UTCTime = GPRMCData(1)
                m_Status = GPRMCData(2)
                m_Latitude = GPRMCData(3)
                m_LatitudeHemisphere = GPRMCData(4)
                m_Longitude = GPRMCData(5)
                m_LongitudeHemisphere = GPRMCData(6)
                m_SpeedOverGround = GPRMCData(7)
                m_CourseOverGround = GPRMCData(8)
                m_UTCDate = GPRMCData(9)
                m_MagneticVariation = GPRMCData(10)
                m_MagneticVariationDirection = GPRMCData(11).Split("*"c)(0)

                ' t is a fresh local on every call. If a field is too short or can't be read, t keeps
                ' its default value and the local time and date below are computed from that value.
                Try
                    'Try required because the date and time fields may not yet hold a valid value
                    'Convert time to local date + time
                    TimeString = m_UTCTime.Substring(0, 2) & ":" & m_UTCTime.Substring(2, 2) & ":" & m_UTCTime.Substring(4, 2)

                    ' Builds month, day, year from the ddmmyy field, so "ddmmyy" becomes "mm/dd/20yy",
                    ' read month first in the invariant culture. Only years 2000 to 2099 can come out.
                    TDateString = m_UTCDate.Substring(2, 2) & m_DateSeparator & m_UTCDate.Substring(0, 2) & _
                    m_DateSeparator & "20" & m_UTCDate.Substring(4, 2)

                    t = Date.Parse(TDateString & " " & TimeString, System.Globalization.CultureInfo.InvariantCulture)
                Catch X1
                    'Ignore values that can not be converted to a date
                End Try

                ' t has no time zone kind, and ToLocalTime treats that as UTC, so this applies the
                ' machine's current offset.
                m_LocalTime = TimeZone.CurrentTimeZone.ToLocalTime(t).ToLongTimeString()
                m_LocalDate = TimeZone.CurrentTimeZone.ToLocalTime(t).ToShortDateString()

                ' Without a fix the position fields are empty, and the decimal values are kept.
                If Latitude <> "" AndAlso Longitude <> "" Then
                    'Convert NMEA format ddmm.mmm into the format ddd.ddddd format required by gmaps
                    m_DecimalLat = Latitude.Substring(0, 2) + (Val(Latitude.Substring(2)) / 60)
                    ' Latitude above is read as exactly two degree digits, so "4916.45" gives 49 +
                    ' 16.45/60 = 49.274167. Longitude can have up to three degree digits, so the split
                    ' is taken two characters before the point: "12311.12" gives 123 + 11.12/60 =
                    ' 123.185333.
                    Charloc = Longitude.IndexOf(".")
                    m_DecimalLon = Longitude.Substring(0, Charloc - 2) + (Val(Longitude.Substring(Charloc - 2)) / 60)
                    ' Hemispheres S and W make the angles negative.
                    If LatitudeHemisphere = "S" Then m_DecimalLat = -1 * m_DecimalLat 'convert to South (Negative Angle)
                    If LongitudeHemisphere = "W" Then m_DecimalLon = -1 * m_DecimalLon 'convert to West (Negative Angle)
                End If

                'BuildGGA Packet
                GPGGAPacket = InputStr.Substring(InputStr.IndexOf("GPGGA"))
                GPGGAData = GPGGAPacket.Split(Delimiter)

                ' In GGA, field 7 is the satellite count and field 9 is the altitude.
                m_NumberOfSatellites = GPGGAData(7)
                m_Altitude = GPGGAData(9)
            End SyncLock

            ' NMEA status "A" means a valid fix; anything else is reported as no fix. The event is
            ' raised outside the lock.
            If m_Status = "A" Then
                'GPS Locked On
                RaiseEvent GPSDecoded(True)
            Else
                'GPS Not Locked On
                RaiseEvent GPSDecoded(False)
            End If
            ' Set after the event so WaitForGPS stops polling. Any decoded pair counts, whether or
            ' not the status is "A".
            GPSFound = True
            ' Clearing also drops any partial sentence received after the pair. Decoding then
            ' starts again from fresh data.
            InputStr = ""
        End If
    End Sub

    Public ReadOnly Property NumberOfSatellites() As String
        Get
            SyncLock Me
                Return m_NumberOfSatellites
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Altitude() As String
        Get
            SyncLock Me
                Return m_Altitude
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property DecimalLatitude() As Double
        Get
            SyncLock Me
                Return m_DecimalLat
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property DecimalLongitude() As Double
        Get
            SyncLock Me
                Return m_DecimalLon
            End SyncLock
        End Get
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The invariant culture's separator: GPSStream reads its date string in that culture.
        m_DateSeparator = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.DateSeparator
        GPSPortData = "GPS Not Enabled"
        With GPSSerialPort
            ' 4800 baud, one stop bit and no parity is the usual NMEA 0183 setting. Data bits stay
            ' at the default of 8.
            .BitRate = 4800
            .StopBits = 1
            .Parity = "N"
            .RTSEnable = True
            .DTREnable = True
        End With

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Runs on the UI thread at the Timer default interval of 100 ms, because the designer sets
    ''' none.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        'Read GPS port
        With GPSSerialPort
            If .PortOpen() = True Then

                GPSStream(.InputString())
            End If
        End With
    End Sub

    'Low-level .NET Serial Port Access
    Private Class SerialPort
        Implements IDisposable
        ''' <summary>
        ''' Pack 1 keeps the fields adjacent for the Win32 calls. The port is not opened for
        ''' overlapped I/O, so this structure is passed but stays zeroed.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure OVERLAPPED
            Dim Internal As Integer
            Dim InternalHigh As Integer
            Dim Offset As Integer
            Dim OffsetHigh As Integer
            Dim hEvent As Integer
        End Structure

        Private Structure COMSTAT
            Dim fBitFields As Integer
            Dim cbInQue As Integer
            Dim cbOutQue As Integer
        End Structure

        Private Structure DCB
            Dim DCBlength As Integer
            Dim BitRate As Integer
            Dim Bits As Integer
            Dim wReserved As Short
            Dim XonLim As Short
            Dim XoffLim As Short
            Dim ByteSize As Byte
            Dim Parity As Byte
            Dim StopBits As Byte
            Dim XonChar As Char
            Dim XoffChar As Char
            Dim ErrorChar As Char
            Dim EofChar As Char
            Dim EvtChar As Char
            Dim wReserved1 As Short
        End Structure

        Private Structure COMMTIMEOUTS
            Dim ReadIntervalTimeout As Integer
            Dim ReadTotalTimeoutMultiplier As Integer
            Dim ReadTotalTimeoutConstant As Integer
            Dim WriteTotalTimeoutMultiplier As Integer
            Dim WriteTotalTimeoutConstant As Integer
        End Structure

        Private Const GENERIC_READ As Integer = &H80000000
        Private Const GENERIC_WRITE As Integer = &H40000000
        Private Const OPEN_EXISTING As Integer = &H3
        Private Const INVALID_HANDLE_VALUE As Integer = -1
        Private Const PURGE_TXCLEAR As Integer = &H4
        Private Const PURGE_RXCLEAR As Integer = 8
        Private Const EVEN As Byte = 2
        Private Const MARK As Byte = 3
        Private Const NONE As Byte = 0
        Private Const ODD As Byte = 1
        Private Const SPACE As Byte = 4
        Private Const RATE_110 As Integer = 110
        Private Const RATE_300 As Integer = 300
        Private Const RATE_600 As Integer = 600
        Private Const RATE_1200 As Integer = 1200
        Private Const RATE_2400 As Integer = 2400
        Private Const RATE_4800 As Integer = 4800
        Private Const RATE_9600 As Integer = 9600
        Private Const RATE_14400 As Integer = 14400
        Private Const RATE_19200 As Integer = 19200
        Private Const RATE_38400 As Integer = 38400
        Private Const RATE_56000 As Integer = 56000
        Private Const RATE_57600 As Integer = 57600
        Private Const RATE_115200 As Integer = 115200
        Private Const RATE_128000 As Integer = 128000
        Private Const RATE_256000 As Integer = 256000
        Private Const EV_RXCHAR As Integer = 1
        Private Const CTS_ON As Integer = &H10
        Private Const DSR_ON As Integer = &H20
        Private Const RING_ON As Integer = &H40
        Private Const RLSD_ON As Integer = &H80
        Private Const FBINARY As Integer = &H1
        Private Const FPARITY As Integer = &H2
        Private Const FOUTXCTSFLOW As Integer = &H4
        Private Const FOUTXDSRFLOW As Integer = &H8
        Private Const FDTRCONTROL As Integer = &H30
        Private Const FDSRSENSITIVITY As Integer = &H40
        Private Const FTXCONTINUEONXOFF As Integer = &H80
        Private Const FOUTX As Integer = &H100
        Private Const FINX As Integer = &H200
        Private Const FERRORCHAR As Integer = &H400
        Private Const FNULL As Integer = &H800
        Private Const FRTSCONTROL As Integer = &H3000
        Private Const FABORTONOERROR As Integer = &H4000
        Private XOFF As Byte()
        Private XON As Byte()
        Private Const FILE_FLAG_OVERLAPPED As Integer = &H40000000

        Private Enum ControlLines
            SetRTS = 3
            ClearRTS = 4
            SetDTR = 5
            ClearDTR = 6
        End Enum

        Private Enum CommErrorFlags
            RXOVER = 1
            OVERRUN = 2
            RXPARITY = 4
            FRAMING = 8
            BREAK = 16
            TXFULL = 256
        End Enum

        Private Enum StopbitValue
            STOPBITS_1 = 0
            STOPBITS_15 = 1
            STOPBITS_20 = 2
        End Enum

        ''' <summary>
        ''' INVALID_HANDLE_VALUE (-1) means closed.
        ''' </summary>
        Private m_Handle As Integer = INVALID_HANDLE_VALUE
        Private m_Port As Integer = 1
        Private m_Parity As Byte = NONE
        Private m_DataBits As Byte = 8
        Private m_StopBits As Byte = StopbitValue.STOPBITS_1
        Private m_BaudRate As Integer = RATE_9600
        ''' <summary>
        ''' Both queue sizes are 512 bytes. This size also caps m_RxBuffer.
        ''' </summary>
        Private m_TXBufferSize As Integer = 512
        Private m_RXBufferSize As Integer = 512
        Private m_Timeout As Integer = 100
        Private m_RxBuffer As Byte()

        Private m_EnableOnComm As Boolean
        Private m_RTSEnable As Boolean
        Private m_DTREnable As Boolean
        Private m_EnableHardwareFlowcontrol As Boolean
        Private m_EnableSoftwareFlowcontrol As Boolean

        Private ReadThread As Threading.Thread

        Private Declare Function GetCommState Lib "Kernel32" Alias "GetCommState" (ByVal hCommDev As Integer, ByRef DCB As DCB) As Integer
        Private Declare Function PurgeComm Lib "Kernel32" Alias "PurgeComm" (ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
        Private Declare Function SetCommState Lib "Kernel32" Alias "SetCommState" (ByVal hFile As Integer, ByRef DCB As DCB) As Integer
        Private Declare Function SetCommTimeouts Lib "Kernel32" Alias "SetCommTimeouts" (ByVal hFile As Integer, ByRef CommTimeouts As COMMTIMEOUTS) As Integer
        Private Declare Function SetupComm Lib "Kernel32" Alias "SetupComm" (ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
        Private Declare Function EscapeCommFunction Lib "Kernel32" Alias "EscapeCommFunction" (ByVal nCid As Integer, ByVal nFunc As Integer) As Integer
        Private Declare Function CloseHandle Lib "Kernel32" Alias "CloseHandle" (ByVal hObject As Integer) As Integer
        Private Declare Function CreateFile Lib "Kernel32" Alias "CreateFile" (ByVal FileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal SecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
        Private Declare Function ReadFile Lib "Kernel32" Alias "ReadFile" (ByVal hFile As Integer, ByVal Buffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef NumberOfBytesRead As Integer, ByRef Overlapped As OVERLAPPED) As Integer
        Private Declare Function WriteFile Lib "Kernel32" Alias "WriteFile" (ByVal hFile As Integer, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef NumberOfBytesWritten As Integer, ByRef Overlapped As OVERLAPPED) As Integer
        Private Declare Function GetCommModemStatus Lib "Kernel32" Alias "GetCommModemStatus" (ByVal hFile As Integer, ByRef ifunc As Integer) As Integer
        Private Declare Function ClearCommError Lib "Kernel32" Alias "ClearCommError" (ByVal hFile As Integer, ByRef lpErrors As Integer, ByRef lpStat As COMSTAT) As Integer

        Public Property BitRate() As Integer
            Get
                Return m_BaudRate
            End Get
            Set(ByVal Value As Integer)
                ' Only the listed standard rates are accepted; anything else throws. An open port
                ' is reconfigured at once.
                If Value = RATE_110 Or Value = RATE_300 Or Value = RATE_600 Or Value = RATE_1200 Or Value = RATE_2400 Or Value = RATE_4800 Or Value = RATE_9600 Or Value = RATE_14400 Or Value = RATE_19200 Or Value = RATE_38400 Or Value = RATE_56000 Or Value = RATE_57600 Or Value = RATE_115200 Or Value = RATE_128000 Or Value = RATE_256000 Then
                    m_BaudRate = Value
                    If m_Handle <> INVALID_HANDLE_VALUE Then
                        UpdateCommState()
                    End If
                Else
                    Throw New Exception("Invalid serial port speed.")
                End If
            End Set

        End Property

        Public Property CommPort() As Integer
            Get
                Return m_Port
            End Get
            Set(ByVal Value As Integer)
                Dim bOpen As Boolean
                ' Setting the port probes it by opening it. If the port was closed before, it is
                ' closed again at once and the handle goes back to -1. If it was open, the new
                ' port is left open but no read thread is started.
                If m_Handle <> INVALID_HANDLE_VALUE Then
                    bOpen = True
                End If
                m_Port = Value
                If m_Port < 0 Then
                    Throw New Exception("Invalid port number")
                End If
                If bOpen = True Then
                    Close()
                End If
                ' Port numbers above 9 need the \\.\ prefix to be opened.
                m_Handle = CreateFile("\\.\COM" + m_Port.ToString(), GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
                If m_Handle = INVALID_HANDLE_VALUE Then
                Else
                    If bOpen = False Then
                        m_Handle = Close()
                    End If
                End If

            End Set

        End Property

        Public Property DataBits() As Integer
            Get
                Return m_DataBits
            End Get
            Set(ByVal Value As Integer)
                Select Case Value
                    Case 5
                        m_DataBits = Value
                    Case 6
                        m_DataBits = Value
                    Case 7
                        m_DataBits = Value
                    Case 8
                        m_DataBits = Value
                    Case Else
                        Throw New Exception("Invalid number of data bits.")
                End Select
                If m_Handle <> INVALID_HANDLE_VALUE Then
                    UpdateCommState()
                End If
            End Set

        End Property

        Public Property Parity() As String
            Get
                Select Case m_Parity
                    Case EVEN
                        Return "E"
                    Case MARK
                        Return "M"
                    Case NONE
                        Return "N"
                    Case ODD
                        Return "O"
                    Case SPACE
                        Return "S"
                End Select

            End Get
            Set(ByVal Value As String)
                If Len(Value) > 1 Then
                    Value = Value.Substring(0, 1)
                End If
                Value = UCase(Value)
                Select Case Value
                    Case "E"
                        m_Parity = EVEN
                    Case "M"
                        m_Parity = MARK
                    Case "N"
                        m_Parity = NONE
                    Case "O"
                        m_Parity = ODD
                    Case "S"
                        m_Parity = SPACE
                    Case Else
                        Throw New Exception("Invalid parity.")
                End Select
                If m_Handle <> INVALID_HANDLE_VALUE Then
                    UpdateCommState()
                End If
            End Set

        End Property

        Public Property PortOpen() As Boolean
            Get
                If m_Handle = INVALID_HANDLE_VALUE Then
                    Return False
                Else
                    Return True
                End If
            End Get
            Set(ByVal Value As Boolean)
                If Value = True Then
                    Open()
                Else
                    ' Close always returns -1 or throws, so the handle ends up closed either way.
                    ' The read thread may still be inside a read of up to 100 ms.
                    m_Handle = Close()
                    If m_Handle = INVALID_HANDLE_VALUE Then
                        Threading.Thread.Sleep(10)
                        ReadThread = Nothing
                    End If
                End If
            End Set
        End Property

        Public Property StopBits() As Single
            Get
                Select Case m_StopBits
                    Case StopbitValue.STOPBITS_1
                        Return 1
                    Case StopbitValue.STOPBITS_15
                        Return 1.5
                    Case StopbitValue.STOPBITS_20
                        Return 2
                End Select
            End Get
            Set(ByVal Value As Single)
                ' 1.5 is exactly representable as a Single, so this comparison matches.
                Select Case Value
                    Case 1
                        m_StopBits = StopbitValue.STOPBITS_1
                    Case 1.5
                        m_StopBits = StopbitValue.STOPBITS_15
                    Case 2
                        m_StopBits = StopbitValue.STOPBITS_20
                    Case Else
                        Throw New Exception("Invalid number of stop bits.")
                End Select
                If m_Handle <> INVALID_HANDLE_VALUE Then
                    UpdateCommState()
                End If
            End Set
        End Property


        Public Function InputString() As String
            Dim thisEncoder As System.Text.Encoding
            Dim strMsg As String
            Dim ByteBuff() As Byte

            'standard ASCII
            thisEncoder = New System.Text.ASCIIEncoding()

            If Not (m_RxBuffer Is Nothing) AndAlso m_RxBuffer.Length > 0 Then
                ' The lock object is this SerialPort, the same object ReadThreadProc locks. Taking
                ' the buffer and setting it to Nothing means each byte is returned only once.
                Threading.Monitor.Enter(Me)
                'make a separate copy
                ReDim ByteBuff(m_RxBuffer.Length - 1)
                m_RxBuffer.CopyTo(ByteBuff, 0)
                m_RxBuffer = Nothing
                Threading.Monitor.Exit(Me)

                'Convert the bytes to characters in the current
                'encoding (ASCII in this case)
                strMsg = thisEncoder.GetString(ByteBuff, 0, ByteBuff.Length)
                Return (strMsg)
            Else
                ' Nothing means no bytes have arrived since the last call.
                Return (Nothing)
            End If
        End Function
        Public Sub New()
            'COM1, defaults, lock write
            XOFF = New Byte() {19}
            XON = New Byte() {17}
            m_RTSEnable = True
            m_DTREnable = True
        End Sub

        Public Sub New(ByVal port As Integer, ByVal BitRate As Integer, ByVal parity As String, ByVal databits As Integer, ByVal stopbits As Single)
            'COM Port, BitRtae, Parity, databits, stopbits, lock write
            XOFF = New Byte() {19}
            XON = New Byte() {17}
            m_Port = port
            m_BaudRate = BitRate
            Select Case parity
                Case "E"
                    m_Parity = EVEN
                Case "M"
                    m_Parity = MARK
                Case "O"
                    m_Parity = ODD
                Case "S"
                    m_Parity = SPACE
                Case Else
                    m_Parity = NONE
            End Select
            Select Case databits
                Case 5
                    m_DataBits = databits
                Case 6
                    m_DataBits = databits
                Case 7
                    m_DataBits = databits
                Case Else
                    ' Any other data-bit count, including 8 or invalid values, is stored without a
                    ' check, unlike the DataBits setter.
                    m_DataBits = databits
            End Select
            Select Case stopbits
                Case 1.5
                    m_StopBits = StopbitValue.STOPBITS_15
                Case 2
                    m_StopBits = StopbitValue.STOPBITS_20
                Case Else
                    m_StopBits = StopbitValue.STOPBITS_1
            End Select
            m_RTSEnable = True
            m_DTREnable = True
        End Sub
        Private Function Open() As Boolean
            Dim Cs As COMSTAT
            Dim Err As Integer
            ' A port number of 0 or less opens nothing and returns False.
            If m_Port > 0 Then
                If m_Handle > 0 Then
                    Close()
                End If

                m_Handle = CreateFile("\\.\COM" + m_Port.ToString(), GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
                If m_Handle <> INVALID_HANDLE_VALUE Then

                    ' The thread is created before the line is configured but started last, so
                    ' reading begins with the final settings in place.
                    ReadThread = New Threading.Thread(AddressOf ReadThreadProc)
                    ReadThread.IsBackground = True
                    UpdateCommState()
                    If m_DTREnable = True Then
                        ' Reapplies the stored line states, which both constructors set to True.
                        DTREnable = True
                    End If
                    If m_RTSEnable = True Then
                        RTSEnable = True
                    End If
                    ClearCommError(m_Handle, Err, Cs)
                    ReadThread.Start()
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        Private Sub ReadThreadProc()

            Dim ThisErr As Integer = -1
            Dim Cs As COMSTAT
            Dim ReadOverlapped As OVERLAPPED
            Dim DataRead As Integer = 0
            Dim Err As Integer
            'initialize buffer
            Dim Buffer() As Byte = New Byte(m_RXBufferSize - 1) {}
            ' Loops until Close sets the handle to -1 or ReadThread no longer names this thread;
            ' the thread is a background thread.
            While (m_Handle <> INVALID_HANDLE_VALUE) AndAlso ReadThread Is Threading.Thread.CurrentThread
                'increase buffer size if necessary
                If Buffer.Length < m_RXBufferSize Then
                    ReDim Buffer(m_RXBufferSize - 1)
                End If
                ' The handle is opened without FILE_FLAG_OVERLAPPED, so this read blocks. With the
                ' timeouts set in UpdateCommState it returns after at most about 100 ms with
                ' whatever bytes arrived.
                ThisErr = ReadFile(m_Handle, Buffer, m_RXBufferSize, DataRead, ReadOverlapped)
                'Place data to be processed in m_RXBuffer
                If DataRead > 0 Then
                    'make sure no other thread is accessing buffer
                    Threading.Monitor.Enter(Me)
                    Dim OldSize As Integer = 0
                    'record old size of buffer
                    If IsNothing(m_RxBuffer) = False Then
                        OldSize = m_RxBuffer.Length
                    End If
                    'check if data read will overflow buffer
                    If OldSize + DataRead > m_RXBufferSize Then
                        Dim ShiftAmount As Integer = m_RXBufferSize - DataRead
                        'shift back portion of the array to create
                        'space for new data
                        Array.Copy(m_RxBuffer, OldSize - ShiftAmount, m_RxBuffer, 0, ShiftAmount)
                        'resize
                        ReDim Preserve m_RxBuffer(m_RXBufferSize - 1)
                        If ShiftAmount > 0 Then
                            'copy the data just read into the global buffer
                            Array.Copy(Buffer, 0, m_RxBuffer, ShiftAmount, DataRead)
                        End If

                    Else
                        'create the space and copy the data
                        ReDim Preserve m_RxBuffer(OldSize + DataRead - 1)
                        Array.Copy(Buffer, 0, m_RxBuffer, OldSize, DataRead)
                    End If
                    Threading.Monitor.Exit(Me)

                End If
                'make sure everything is clear when we read each loop
                ClearCommError(m_Handle, Err, Cs)
                'yield
                Threading.Thread.Sleep(0)
            End While
        End Sub

        Private Sub UpdateCommState()
            Dim Result As Integer
            Dim DCB As DCB
            Dim TimeOuts As COMMTIMEOUTS
            ' Any setting change while the port is open purges both queues, so pending data is
            ' lost.
            Result = PurgeComm(m_Handle, PURGE_TXCLEAR Or PURGE_RXCLEAR)
            Result = GetCommState(m_Handle, DCB)
            SetBits(DCB)
            'if FInx on, these must be set properly
            DCB.StopBits = m_StopBits
            DCB.ByteSize = m_DataBits
            DCB.Parity = m_Parity
            DCB.BitRate = BitRate
            DCB.XonChar = Chr(17)
            DCB.XoffChar = Chr(19)

            DCB.XonLim = 100
            If m_RXBufferSize > 20000 Then
                DCB.XoffLim = 19900
            Else
                ' With the 512-byte queue, XoffLim is 384. XON and XOFF are used only if FINX or
                ' FOUTX is set.
                DCB.XoffLim = CShort(m_RXBufferSize * 0.75)
            End If
            Result = SetCommState(m_Handle, DCB)
            'set buffer size
            Result = SetupComm(m_Handle, m_RXBufferSize, m_TXBufferSize)
            'setup timeouts
            TimeOuts.ReadIntervalTimeout = 0
            TimeOuts.ReadTotalTimeoutMultiplier = 0
            ' ReadIntervalTimeout and the multiplier are 0, so a read waits at most m_Timeout (100
            ' ms) in total. A write may take 10 ms per byte plus 100 ms.
            TimeOuts.ReadTotalTimeoutConstant = m_Timeout
            TimeOuts.WriteTotalTimeoutMultiplier = 10
            TimeOuts.WriteTotalTimeoutConstant = m_Timeout
            Result = SetCommTimeouts(m_Handle, TimeOuts)
        End Sub

        Private Sub SetBits(ByRef DCB As DCB)
            'Extended data bits
            'set parity
            If m_Parity = NONE Then
                ' These masks are Integer literals below &H10000, so each And also clears bits 16
                ' to 31 of the flags word.
                DCB.Bits = DCB.Bits And &HFFFD ' disable parity
            Else
                DCB.Bits = DCB.Bits Or FPARITY
            End If
            'set hardware flow control if
            If m_EnableHardwareFlowcontrol = False Then
                DCB.Bits = DCB.Bits And &HFFFB 'disable CTS
                ' &HCFFF clears bits 12 and 13, the RTS control field.
                DCB.Bits = DCB.Bits And &HCFFF 'disable RTS
            Else
                DCB.Bits = DCB.Bits Or FOUTXCTSFLOW Or FRTSCONTROL
            End If
            'set software flow control
            If m_EnableSoftwareFlowcontrol = False Then
                DCB.Bits = DCB.Bits And &HFEFF 'disable outgoing
                DCB.Bits = DCB.Bits And &HFDFF 'disable incoming
            Else
                DCB.Bits = DCB.Bits Or FOUTX Or FINX
            End If
        End Sub

        Public Property RTSEnable() As Boolean
            Get
                Return m_RTSEnable
            End Get
            Set(ByVal Value As Boolean)
                ' The value is not stored in m_RTSEnable. It only drives the line, and only while
                ' the port is open.
                If m_Handle <> INVALID_HANDLE_VALUE Then
                    If Value = True Then
                        EscapeCommFunction(m_Handle, ControlLines.SetRTS)
                    Else
                        EscapeCommFunction(m_Handle, ControlLines.ClearRTS)
                    End If
                End If
            End Set
        End Property
        Public Property DTREnable() As Boolean
            Get
                Return m_DTREnable
            End Get
            Set(ByVal Value As Boolean)
                If m_Handle <> INVALID_HANDLE_VALUE Then
                    If Value = True Then
                        EscapeCommFunction(m_Handle, ControlLines.SetDTR)
                    Else
                        EscapeCommFunction(m_Handle, ControlLines.ClearDTR)
                    End If
                End If
            End Set
        End Property
        Private Function Close() As Integer
            Dim Result As Integer
            Dim Err As Integer
            Dim Cs As COMSTAT
            If m_Handle <> INVALID_HANDLE_VALUE Then
                ' Clears any error state before the handle is released.
                ClearCommError(m_Handle, Err, Cs)
                Result = CloseHandle(m_Handle)
                If Result < 0 Then
                    Throw New Exception("Unable to close serial port.")
                End If
            End If
            ' Callers assign this result to m_Handle to mark the port closed.
            Return INVALID_HANDLE_VALUE
        End Function

        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' Closing through PortOpen also ends the read thread's loop.
            GC.SuppressFinalize(Me)
            If m_Handle <> INVALID_HANDLE_VALUE Then
                PortOpen = False
            End If
        End Sub
    End Class

End Class
