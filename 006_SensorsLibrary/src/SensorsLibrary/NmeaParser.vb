' Parses NMEA 0183 text from a GPS receiver into typed structures, and separately converts
' latitude and longitude to Web Mercator map-tile positions. ParseSentences splits the input into
' lines and dispatches each line by its three-letter sentence type to a per-type parser. It
' collects the results in a list of Object. Each parser re-checks the type and verifies the
' checksum through IsValidFrame. Coordinates in ddmm.mmmm form become signed decimal degrees.
' AppendSatellites merges multi-part GSV satellite lists into a caller's structure according to
' the message number.
Imports System.Globalization

Namespace SensorsLibrary
''' <summary>
''' All members are Shared and the class keeps no state, so the parsers need no instance and can be
''' called in any order.
''' </summary>
Public Class NmeaParser ' Aka GPS receiver parser class.
    Private Const SemiMajorAxis = 6378137 ' semi-major axis
    Private Const MaxLatitude = 85.0511287798 ' max Latitude
    Private Const InverseCircumference = 2.495320233665337E-08

    ''' <summary>
    ''' TileX and TileY index the tile at the given zoom, PixelX and PixelY are the offset inside
    ''' that tile, and TileSize repeats the pixel size passed in.
    ''' </summary>
    Public Structure Tile
        Public TileX, TileY, Zoom As Integer
        Public PixelX, PixelY, TileSize As Integer
    End Structure

    ''' <summary>
    ''' Projects latitude and longitude in degrees onto the Web Mercator tile grid, which has 2^Zoom
    ''' tiles per side; Size is the tile edge in pixels.
    ''' </summary>
    Public Shared Function CoordinatesToTile(Latitude As Double, Longitude As Double, Zoom As Integer, Size As Integer) As Tile
        Dim T As Tile
        Dim r As Double = 0.017453292519943295 ' PI/180
        ' Longitude maps linearly onto 0..2^Zoom; for example, -45 at zoom 1 gives 135/360*2 =
        ' 0.75, so TileX is 0 and, with Size 256, PixelX is 192.
        Dim p As Double = (Longitude + 180) / 360 * (1 << Zoom)
        ' ln(tan φ + sec φ) is the Mercator y value; dividing by π and subtracting from 1 puts the
        ' north edge at 0, so latitude 0 gives q = 2^Zoom/2, which is 1 at zoom 1.
        Dim q As Double = (1 - Math.Log(Math.Tan(r * Latitude) + 1 / Math.Cos(r * Latitude)) / Math.PI) / 2 * (1 << Zoom)
        ' Only the fractional parts of p and q set the pixel offset; their integer parts become
        ' the tile indices below.
        T.PixelX = CInt(Size * (p - Math.Floor(p)))
        T.PixelY = CInt(Size * (q - Math.Floor(q)))
        T.TileSize = Size
        T.TileX = Math.Floor(p)
        T.TileY = Math.Floor(q)
        T.Zoom = Zoom
        Return T
    End Function

    ''' <summary>
    ''' The XOR of the characters between the leading "$" and the "*" must equal the two hex digits
    ''' that end the sentence, so "*6E" requires an XOR of 110. The last three characters are taken
    ''' to be "*hh", and a string shorter than ten characters returns False.
    ''' </summary>
    Private Shared Function IsValidFrame(R As String) As Boolean
        If String.IsNullOrEmpty(R) Or R.Length < 9 + 1 Then Return False
        Dim sum As Integer = 0
        Dim i As Integer
        ' Starting at index 1 skips "$", and stopping at Length-4 leaves out "*" and both hex
        ' digits.
        For i = 1 To R.Length - 4
            sum = sum Xor Asc(R(i))
        Next i
        Dim checksum As Integer
        checksum = Convert.ToInt32(R.Substring(R.Length - 2, 2), 16)
        Return checksum = sum
    End Function

    Public Structure NmeaFixedData
        Public UtcTime As Date
        Public Latitude As Double '$GPGGA,115739.00,4158.8441367,N,09147.4416929,W,4,13,0.9,255.747,M,-32.00,M,01,0000*6E
        Public Longitude As Double '$GPGGA,115739.00,4158.8441367,N,09147.4416929,W,4,13,0.9,255.747,M,-32.00,M,01,0000*6E
        ''' <summary>
        ''' Holds GGA field 6 as read, so the sample's 4 becomes NotSupported2.
        ''' </summary>
        Public PositionFix As PositionFix
        Public SatellitesCount As Integer
        Public Hdop As Single
        Public SeaLevelAltitude As Single
        Public SeaLevelAltitudeUnit As String
        Public GeoIdSeparation As Single
        Public GeoIdSeparationUnit As String
    End Structure

    Public Structure NmeaPosition
        Public Latitude As Double '$GPGLL,4158.8441367,N,09147.4416929,W,115739.00,A,A*6E
        Public Longitude As Double '$GPGLL,4158.8441367,N,09147.4416929,W,115739.00,A,A*6E
        Public UtcTime As Date
        Public IsValid As Boolean
    End Structure

    Public Structure NmeaPrecision
        Public PrimaryMode As Char
        Public SecondaryMode As SecondaryMode
        Public Satellites() As Integer '12 max
        Public Pdop As Single
        Public Hdop As Single
        Public Vdop As Single
    End Structure

    Public Structure NmeaSatellite
        Public SatelliteId As Integer
        Public Elevation As Integer
        Public Azimuth As Integer
        Public Snr As Integer
    End Structure

    Public Structure NmeaSatellites
        Public SatellitesCount As Integer
        Public Satellite() As NmeaSatellite
    End Structure

    Public Structure NmeaSpecificData
        Public UtcTime As Date
        Public IsValid As Boolean
        Public Latitude As Double
        Public Longitude As Double
        Public KnotsSpeed As Single
        Public Heading As Single '$GPRMC,115739.00,A,4158.8441367,N,09147.4416929,W,0.13,309.62,120598,*10
        Public [Date] As Date
        Public Declination As Single
    End Structure

    Public Structure NmeaSpeedDirection
        Public Heading As Single
        Public HasReference As Boolean
        Public Declination As Single
        Public Magnetic As Boolean
        Public KnotsSpeed As Single
        Public KphSpeed As Single
    End Structure

    Public Structure NmeaTimeDate
        Public UtcTime As Date
        Public Millis As Short
        Public LocalZoneHours As SByte
        Public LocalZoneMinutes As Byte
    End Structure

    ''' <summary>
    ''' Values match the GGA fix-quality digit; an integer outside 0..6 is still stored, because VB
    ''' enums accept any value of their underlying type.
    ''' </summary>
    Enum PositionFix
        NotAvailable = 00
        GpsValidFix = 01
        DiffGpsValidFix = 02
        NotSupported1 = 03
        NotSupported2 = 04
        NotSupported3 = 05
        DeadReckValidFix = 06
    End Enum

    ''' <summary>
    ''' Values match the GSA fix-type digit read by ParsePrecision.
    ''' </summary>
    Enum SecondaryMode
        FixNotAvailable = 1
        TwoDimPosition = 2
        ThreeDimPosition = 3
    End Enum

    ''' <summary>
    ''' Returns a List(Of Object) typed as Object, with one entry per accepted line in input order.
    ''' Nothing as input yields a list holding only True.
    ''' </summary>
    Friend Shared Function ParseSentences(R As String) As Object
        Dim r0 As New List(Of Object)
        If R Is Nothing Then
            r0.Add(True)
            Return r0
        End If
        ' CR and LF both become LF, so CRLF and bare CR endings split alike. Doubled LFs are
        ' collapsed only once, so empty entries can remain, and the length test below skips them.
        Dim commands() As String = R?.Replace(vbCr, vbLf).Replace(vbLf & vbLf, vbLf).Split(vbLf)
        For Each c As String In commands
            ' Ten characters is the minimum IsValidFrame also demands. Substring(3,3) reads the
            ' type after "$" and the two-letter talker ID, for example "GGA" from "$GPGGA", so any
            ' talker prefix is accepted.
            If c.Length >= 9 + 1 Then
                Select Case c.Substring(3, 3)
                    Case “GGA”
                        r0.Add(ParseFixedData(c))

                    Case "GLL"
                        r0.Add(ParsePosition(c))

                    Case "GSA"
                        r0.Add(ParsePrecision(c))

                    Case "GSV"
                        ' Each GSV line gets a fresh NmeaSatellites, so a multi-part GSV set
                        ' becomes one list entry per line rather than one merged list.
                        Dim r1 As New NmeaSatellites
                        AppendSatellites(c, r1)
                        r0.Add(r1)

                    Case "RMC"
                        r0.Add(ParseSpecificData(c))

                    Case "VTG"
                        r0.Add(ParseSpeedDirection(c))

                    Case "ZDA"
                        r0.Add(ParseTimeDate(c))

                    Case Else
                        ' An unknown type is added as True only when its checksum matches. A known
                        ' type is always added, even when its parser rejected the checksum.
                        If IsValidFrame(c) Then
                            r0.Add(True)
                        End If
                End Select
            End If
        Next

        Return r0
    End Function

    ''' <summary>
    ''' "Return Nothing" in a function returning a structure yields a zeroed structure, not a null
    ''' reference. The time, fix and satellite fields use Integer.Parse, which throws on an empty
    ''' field, while the TryParse fields fall back to 0.
    ''' </summary>
    Friend Shared Function ParseFixedData(c As String) As NmeaFixedData
        Dim w() As String = Split(c, ",", , CompareMethod.Binary)
        Dim r As New NmeaFixedData
        If Not w(0).Substring(3, 3) = “GGA” OrElse Not IsValidFrame(c) Then Return Nothing
        ' Only hh, mm and ss are read, so a fraction such as ".00" is dropped. The value then
        ' passes through a long time string before being stored, so only the time of day carries
        ' meaning.
        r.UtcTime = New DateTime(1970, 1, 1, Integer.Parse(w(1).Substring(0, 2)), Integer.Parse(w(1).Substring(2, 2)), Integer.Parse(w(1).Substring(4, 2))).ToLongTimeString
        Dim p As Integer
        ' The two digits before "." begin the minutes. For 4158.8441367, p is 4, the degrees are
        ' 41 and 58.8441367/60 ≈ 0.98074, giving 41.98074.
        p = w(2).IndexOf(".")
        If Not p = -1 Then
            Dim g As Double
            g = Double.Parse(w(2).Substring(0, p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            g = g * If(w(3) = "S", -1, 1)
            Dim d As Double
            d = Double.Parse(w(2).Substring(p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            d = d / 60
            ' The hemisphere field gives the sign (the degrees may be 0), so the minutes are
            ' subtracted for S and W. If the field has no decimal point, the coordinate stays 0.
            r.Latitude = If(w(3) = "S", g - d, g + d)
        End If
        ' The same split applies to dddmm.mmmm: 09147.4416929 with W gives -91 - 47.4416929/60 ≈
        ' -91.79069.
        p = w(4).IndexOf(".")
        If Not p = -1 Then
            Dim g As Double
            g = Double.Parse(w(4).Substring(0, p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            g = g * If(w(5) = "W", -1, 1)
            Dim d As Double
            d = Double.Parse(w(4).Substring(p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            d = d / 60
            r.Longitude = If(w(5) = "W", g - d, g + d)
        End If
        r.PositionFix = Integer.Parse(w(6))
        r.SatellitesCount = Integer.Parse(w(7))
        Single.TryParse(w(8), NumberStyles.Float, CultureInfo.InvariantCulture, r.Hdop)
        Single.TryParse(w(9), NumberStyles.Float, CultureInfo.InvariantCulture, r.SeaLevelAltitude)
        r.SeaLevelAltitudeUnit = w(10)
        Single.TryParse(w(11), NumberStyles.Float, CultureInfo.InvariantCulture, r.GeoIdSeparation)
        ' Splitting on "*" removes the checksum whenever the sentence ends at this field.
        r.GeoIdSeparationUnit = Split(w(12), "*", , CompareMethod.Binary)?(0)
        Return r
    End Function

    ''' <summary>
    ''' Follows the conventions of ParseFixedData, with latitude in fields 1-2, longitude in fields
    ''' 3-4 and time in field 5.
    ''' </summary>
    Friend Shared Function ParsePosition(c As String) As NmeaPosition
        Dim w() As String = Split(c, ",", , CompareMethod.Binary)
        Dim r As New NmeaPosition
        If Not w(0).Substring(3, 3) = “GLL” OrElse Not IsValidFrame(c) Then Return Nothing
        Dim p As Integer
        p = w(1).IndexOf(".")
        If Not p = -1 Then
            Dim g As Double
            g = Double.Parse(w(1).Substring(0, p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            g = g * If(w(2) = "S", -1, 1)
            Dim d As Double
            d = Double.Parse(w(1).Substring(p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            d = d / 60
            r.Latitude = If(w(2) = "S", g - d, g + d)
        End If
        p = w(3).IndexOf(".")
        If Not p = -1 Then
            Dim g As Double
            g = Double.Parse(w(3).Substring(0, p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            g = g * If(w(4) = "W", -1, 1)
            Dim d As Double
            d = Double.Parse(w(3).Substring(p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            d = d / 60
            r.Longitude = If(w(4) = "W", g - d, g + d)
        End If
        r.UtcTime = New DateTime(1970, 1, 1, Integer.Parse(w(5).Substring(0, 2)), Integer.Parse(w(5).Substring(2, 2)), Integer.Parse(w(5).Substring(4, 2))).ToLongTimeString
        ' IsValid is True only for status "A", and any other letter gives False. The split drops a
        ' checksum attached to this field.
        r.IsValid = (Split(w(6), "*", , CompareMethod.Binary)?(0) = “A”)
        Return r
    End Function

    Friend Shared Function ParsePrecision(c As String) As NmeaPrecision
        Dim w() As String = Split(c, ",", , CompareMethod.Binary)
        Dim r As New NmeaPrecision
        If Not w(0).Substring(3, 3) = “GSA” OrElse Not IsValidFrame(c) Then Return Nothing
        ' Assigning the string to a Char keeps its first character, the mode letter.
        r.PrimaryMode = w(1)
        r.SecondaryMode = Integer.Parse(w(2))
        ' Satellite slots are counted from both ends, skipping three leading fields and three
        ' trailing DOP fields, so the loop reads w(3) up to w(Length-5). An empty slot becomes 0,
        ' because TryParse writes 0 on failure.
        ReDim r.Satellites(w.Length - 8)
        For id = 0 To w.Length - 8
            Integer.TryParse(w(3 + id), r.Satellites(id))
        Next id
        Single.TryParse(w(w.Length - 3), NumberStyles.Float, CultureInfo.InvariantCulture, r.Pdop)
        Single.TryParse(w(w.Length - 2), NumberStyles.Float, CultureInfo.InvariantCulture, r.Hdop)
        ' VDOP is the last field, so its "*hh" is cut off before parsing.
        Single.TryParse(w(w.Length - 1).Split("*")(0), NumberStyles.Float, CultureInfo.InvariantCulture, r.Vdop)
        Return r
    End Function

    ''' <summary>
    ''' Updates the caller's structure through ByRef. Message number 1 replaces the list and later
    ''' parts append to it, so a part with 4 satellites followed by a part with 3 leaves 7. A wrong
    ''' type or a bad checksum returns with r unchanged.
    ''' </summary>
    Friend Shared Sub AppendSatellites(c As String, ByRef r As NmeaSatellites)
        Dim w() As String = Split(c, ",", , CompareMethod.Binary)
        Dim r0 As New NmeaSatellites
        Dim r1 As New NmeaSatellite
        If Not w(0).Substring(3, 3) = “GSV” OrElse Not IsValidFrame(c) Then Return
        ' Four header fields come first, then four fields per satellite, so 20 fields give 4
        ' satellites. The "/" yields a Double, which is rounded when assigned to Integer.
        r0.SatellitesCount = (w.Length - 4) / 4
        ReDim r0.Satellite(r0.SatellitesCount - 1)
        For id = 0 To r0.SatellitesCount - 1
            ' r1 is reused across iterations, but NmeaSatellite is a structure, so each store into
            ' the array is a copy, and TryParse overwrites every field.
            Integer.TryParse(w(id * 4 + 4), r1.SatelliteId)
            Integer.TryParse(w(id * 4 + 5), r1.Elevation)
            Integer.TryParse(w(id * 4 + 6), r1.Azimuth)
            ' The last SNR field carries the "*hh" checksum, which is split off first.
            Integer.TryParse(w(id * 4 + 7).Split("*")(0), r1.Snr)
            r0.Satellite(id) = r1
        Next id

        If Integer.Parse(w(2)) = 1 Then
            r.Satellite = r0.Satellite
            r.SatellitesCount = r0.SatellitesCount
        Else
            Dim startL As Integer = r.SatellitesCount
            ' Array.Resize creates a new array when r.Satellite is Nothing, so appending to an
            ' empty structure starts at index 0.
            Array.Resize(r.Satellite, startL + r0.Satellite.Length)
            Array.Copy(r0.Satellite, 0, r.Satellite, startL, r0.Satellite.Length)
            r.SatellitesCount += r0.Satellite.Length
        End If
    End Sub

    Friend Shared Function ParseSpecificData(c As String) As NmeaSpecificData
        Dim w() As String = Split(c, ",", , CompareMethod.Binary)
        Dim r As New NmeaSpecificData
        If Not w(0).Substring(3, 3) = “RMC” OrElse Not IsValidFrame(c) Then Return Nothing
        r.UtcTime = New DateTime(1970, 1, 1, Integer.Parse(w(1).Substring(0, 2)), Integer.Parse(w(1).Substring(2, 2)), Integer.Parse(w(1).Substring(4, 2))).ToLongTimeString
        r.IsValid = (Split(w(2), "*", , CompareMethod.Binary)?(0) = “A”)
        Dim p As Integer
        p = w(3).IndexOf(".")
        If Not p = -1 Then
            Dim g As Double
            g = Double.Parse(w(3).Substring(0, p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            g = g * If(w(4) = "S", -1, 1)
            Dim d As Double
            d = Double.Parse(w(3).Substring(p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            d = d / 60
            r.Latitude = If(w(4) = "S", g - d, g + d)
        End If
        p = w(5).IndexOf(".")
        If Not p = -1 Then
            Dim g As Double
            g = Double.Parse(w(5).Substring(0, p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            g = g * If(w(6) = "W", -1, 1)
            Dim d As Double
            d = Double.Parse(w(5).Substring(p - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            d = d / 60
            r.Longitude = If(w(6) = "W", g - d, g + d)
        End If
        Single.TryParse(w(7), NumberStyles.Float, CultureInfo.InvariantCulture, r.KnotsSpeed)
        Single.TryParse(w(8), NumberStyles.Float, CultureInfo.InvariantCulture, r.Heading)
        ' Field 9 is ddmmyy with the century fixed at 20, and the time comes from UtcTime, so
        ' "120598" gives 12 May 2098.
        r.Date = New Date(CInt("20" & w(9).Substring(4, 2)), CInt(w(9).Substring(2, 2)), CInt(w(9).Substring(0, 2)), r.UtcTime.Hour, r.UtcTime.Minute, r.UtcTime.Second)
        ' Field 10 is read without the E/W letter that follows it, and a non-numeric value such as
        ' the sample's "*10" leaves 0.
        Single.TryParse(w(10), NumberStyles.Float, CultureInfo.InvariantCulture, r.Declination)
        Return r
    End Function

    ''' <summary>
    ''' Reads the true track from field 1 and the magnetic track from field 3, storing the latter in
    ''' Declination. Knots come from field 5 and km/h from field 7; the unit letters in fields 6 and
    ''' 8 are skipped.
    ''' </summary>
    Friend Shared Function ParseSpeedDirection(c As String) As NmeaSpeedDirection
        Dim w() As String = Split(c, ",", , CompareMethod.Binary)
        Dim r As New NmeaSpeedDirection
        If Not w(0).Substring(3, 3) = “VTG” OrElse Not IsValidFrame(c) Then Return Nothing
        Single.TryParse(w(1), NumberStyles.Float, CultureInfo.InvariantCulture, r.Heading)
        ' Each flag is True only when its reference letter is exactly "T" or "M".
        r.HasReference = (w(2) = "T")
        Single.TryParse(w(3), NumberStyles.Float, CultureInfo.InvariantCulture, r.Declination)
        r.Magnetic = (w(4) = "M")
        Single.TryParse(w(5), NumberStyles.Float, CultureInfo.InvariantCulture, r.KnotsSpeed)
        Single.TryParse(w(7), NumberStyles.Float, CultureInfo.InvariantCulture, r.KphSpeed)
        Return r
    End Function

    ''' <summary>
    ''' Fields are hhmmss.ss, day, month, four-digit year, zone hours and zone minutes, and
    ''' Integer.Parse throws on any empty one.
    ''' </summary>
    Friend Shared Function ParseTimeDate(c As String) As NmeaTimeDate
        Dim w() As String = Split(c, ",", , CompareMethod.Binary)
        Dim r As New NmeaTimeDate
        If Not w(0).Substring(3, 3) = “ZDA” OrElse Not IsValidFrame(c) Then Return Nothing
        r.UtcTime = New DateTime(Integer.Parse(w(4).Substring(0, 4)), Integer.Parse(w(3).Substring(0, 2)), Integer.Parse(w(2).Substring(0, 2)), Integer.Parse(w(1).Substring(0, 2)), Integer.Parse(w(1).Substring(2, 2)), Integer.Parse(w(1).Substring(4, 2)))
        ' The fraction after "." is padded or cut to three digits: "115739.5" gives 500 ms and
        ' "115739.1234" gives 123.
        r.Millis = If(w(1).Length > 6, Integer.Parse(w(1).Substring(7).PadRight(3, "0"c).Substring(0, 3)), 0)
        ' SByte allows negative offsets such as "-05".
        r.LocalZoneHours = SByte.Parse(w(5))
        ' Taking two characters drops the trailing "*hh".
        r.LocalZoneMinutes = Byte.Parse(w(6).Substring(0, 2))
        Return r
    End Function
End Class
End Namespace
