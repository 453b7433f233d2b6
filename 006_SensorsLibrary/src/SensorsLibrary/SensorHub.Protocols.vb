Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace SensorsLibrary
''' <summary>
''' One bus to the sensors: a serial port, or a TCP connection when the port name has the form
''' host:port. It speaks the device protocols the sensors call through their Master: Keller
''' (binary, CRC-16 high byte first), SatSystems (addressed ASCII), the Analox broadcast, NMEA,
''' the Cygnus gauge and Modbus RTU (CRC-16 low byte first). Each exchange holds the bus alone.
''' </summary>
Public Class SensorHub

    Private ReadOnly hub As ICommunicationHub
    Private ReadOnly buslock As New Object
    Private opened As Boolean
    ''' <summary>
    ''' Text of an incomplete line kept for the next read of a line-based device (NMEA, Analox).
    ''' </summary>
    Private linetail As String = ""
    Private cygnusserial As Integer

    Public Enum CygnusRange
        Auto
    End Enum

    Public Enum CygnusEcho
        MultipleEcho
    End Enum

    Public Enum CygnusProbe
        S2C
    End Enum

    ''' <summary>
    ''' An exception reply of a Keller or Modbus device; Code is the exception code it sent.
    ''' </summary>
    Friend Class DeviceException
        Inherits Exception
        Friend ReadOnly Code As Byte
        Friend Sub New(code As Byte)
            MyBase.New("Device exception " & code.ToString)
            Me.Code = code
        End Sub
    End Class

    Friend ReadOnly Property PortName As String

    Friend Sub New(portname As String)
        Me.PortName = portname
        Dim i As Integer = portname.LastIndexOf(":"c)
        Dim port As Integer
        If i > 0 AndAlso Integer.TryParse(portname.Substring(i + 1), port) Then
            hub = New TCPHub(portname.Substring(0, i), port)
        Else
            hub = New SerialHub(portname)
        End If
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return opened AndAlso hub.IsOpen
        End Get
    End Property

    Friend Sub Open()
        SyncLock buslock
            hub.Open()
            opened = True
        End SyncLock
    End Sub

    Friend Sub Close()
        SyncLock buslock
            If opened Then hub.Close()
            opened = False
        End SyncLock
    End Sub

#Region "Transport"

    ''' <summary>
    ''' CRC-16 with the reflected polynomial &amp;HA001.
    ''' </summary>
    Friend Shared Function Crc16(buffer() As Byte, offset As Integer, count As Integer, initial As UShort) As UShort
        Dim crc As Integer = initial
        For i As Integer = offset To offset + count - 1
            crc = crc Xor buffer(i)
            For j As Integer = 0 To 7
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return CUShort(crc)
    End Function

    Private Function ReadBytes(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        For i As Integer = 0 To count - 1
            buffer(i) = CByte(hub.ReadByte() And &HFF)
        Next
        Return buffer
    End Function

    ''' <summary>
    ''' Reads what the device has sent, for at most maxwait ms, until complete says the text is
    ''' whole. Characters are bytes (the hubs read Latin-1). A TCP hub's Available waits up to
    ''' the read timeout for data, so the timeout is short meanwhile.
    ''' </summary>
    Private Function ReadPending(maxwait As Integer, complete As Func(Of String, Boolean)) As String
        Dim text As New StringBuilder
        Dim start As Date = Now
        Dim timeout As Integer = hub.ReadTimeout
        hub.ReadTimeout = 50
        Try
            Do
                While hub.Available AndAlso Now.Subtract(start).TotalMilliseconds < maxwait + 1000
                    text.Append(ChrW(hub.ReadByte() And &HFF))
                End While
                If complete(text.ToString) Then Exit Do
                Threading.Thread.Sleep(10)
            Loop While Now.Subtract(start).TotalMilliseconds < maxwait
        Finally
            hub.ReadTimeout = timeout
        End Try
        Return text.ToString
    End Function

    ''' <summary>
    ''' The complete lines received so far (with what was left over from the last call), or "".
    ''' </summary>
    Private Function ReadLines(maxwait As Integer) As String
        Dim text As String = linetail & ReadPending(maxwait, Function(t) (linetail & t).Contains(vbLf))
        Dim last As Integer = text.LastIndexOf(vbLf)
        linetail = text.Substring(last + 1)
        Return text.Substring(0, last + 1)
    End Function

    ''' <summary>
    ''' Sends request with its CRC and returns the datacount bytes that follow the address and
    ''' function code of the reply. An exception reply throws DeviceException.
    ''' </summary>
    Private Function Transact(request() As Byte, datacount As Integer, crchighfirst As Boolean) As Byte()
        Dim frame(request.Length + 1) As Byte
        request.CopyTo(frame, 0)
        Dim crc As UShort = Crc16(request, 0, request.Length, &HFFFFUS)
        frame(request.Length) = CByte(If(crchighfirst, crc >> 8, crc And &HFF))
        frame(request.Length + 1) = CByte(If(crchighfirst, crc And &HFF, crc >> 8))
        SyncLock buslock
            Try
                hub.Discard()
                hub.Write(frame, 0, frame.Length)
                Dim head() As Byte = ReadBytes(2)
                If head(0) <> request(0) OrElse (head(1) And &H7F) <> request(1) Then Throw New InvalidDataException("Reply from another device")
                Dim reply() As Byte = head.Concat(ReadBytes(If(head(1) > &H7F, 1, datacount) + 2)).ToArray
                crc = Crc16(reply, 0, reply.Length - 2, &HFFFFUS)
                Dim crcbytes() As Byte = If(crchighfirst, {CByte(crc >> 8), CByte(crc And &HFF)}, {CByte(crc And &HFF), CByte(crc >> 8)})
                If reply(reply.Length - 2) <> crcbytes(0) OrElse reply(reply.Length - 1) <> crcbytes(1) Then Throw New InvalidDataException("CRC error")
                If head(1) > &H7F Then Throw New DeviceException(reply(2))
                Return reply.Skip(2).Take(datacount).ToArray
            Catch ex As Exception When Not TypeOf ex Is DeviceException
                ' Drops what is left of a broken reply, so that the next exchange starts clean.
                Try
                    While hub.Available
                        hub.ReadByte()
                    End While
                Catch
                End Try
                Throw
            End Try
        End SyncLock
    End Function

#End Region

#Region "Keller"

    ''' <summary>
    ''' Function 48 initialises the device; it answers with class, group, year, week, buffer and
    ''' status.
    ''' </summary>
    Friend Function Keller_InitializeSlave(addr As Byte) As Boolean
        Return Transact({addr, &H30}, 6, True).Length = 6
    End Function

    ''' <summary>
    ''' Function 73 reads channel chan (1 = pressure in bar, 4 = temperature in °C) as a big-endian
    ''' float followed by a status byte; NaN when the status marks the channel invalid.
    ''' </summary>
    Friend Function Keller_GetReading(addr As Byte, chan As Byte) As Double
        Dim data() As Byte = Transact({addr, &H49, chan}, 5, True)
        Dim status As New BitArray({data(4)})
        If status(chan) OrElse status(7) Then Return Double.NaN
        Return Math.Round(BitConverter.ToSingle({data(3), data(2), data(1), data(0)}, 0), 7)
    End Function

#End Region

#Region "SatSystems"

    ''' <summary>
    ''' Sends "*addr;cmd;" with its CRC (initial 0) in hex and a CR. The reply "!aa;cmd;payload"
    ''' ends with four hex digits of its CRC and a CR; the payload is returned, or Nothing when the
    ''' reply does not start with "!".
    ''' </summary>
    Private Function SatSystems_SendReceive(msg As String) As String
        Dim crc As UShort = Crc16(Encoding.ASCII.GetBytes(msg), 0, msg.Length, 0)
        Dim request() As Byte = Encoding.ASCII.GetBytes(msg & Hex(crc >> 8) & Hex(crc And &HFF) & vbCr)
        SyncLock buslock
            hub.Discard()
            hub.Write(request, 0, request.Length)
            Dim reply As New StringBuilder
            Dim start As Date = Now
            Do
                Dim c As Char = ChrW(hub.ReadByte() And &HFF)
                If c = vbCr Then Exit Do
                reply.Append(c)
            Loop While Now.Subtract(start).TotalMilliseconds < 500
            Dim text As String = reply.ToString
            If text.Length < 11 Then Throw New InvalidDataException("Short reply")
            Dim check As UShort = Crc16(Encoding.ASCII.GetBytes(text), 0, text.Length - 4, 0)
            If check.ToString("X4") <> text.Substring(text.Length - 4) Then Throw New InvalidDataException("CRC error")
            If text(0) <> "!"c Then Return Nothing
            Return text.Substring(7, text.Length - 11)
        End SyncLock
    End Function

    Friend Function SatSystems_GetModel(addr As UShort) As String
        Return SatSystems_SendReceive("*" & Hex(addr) & ";MD;")
    End Function

    ''' <summary>
    ''' The payload is "n;v1 unit1;...;alarms;muted alarms M;statuses": up to four value and unit
    ''' pairs, then the alarm words (the muted one is optional).
    ''' </summary>
    Friend Function SatSystems_GetReadings(addr As UShort) As GasAnalyzer_Data
        Dim fields() As String = SatSystems_SendReceive("*" & Hex(addr) & ";RD;").Split(";"c)
        Dim data As New GasAnalyzer_Data With {.Address = addr, .Date = Now, .IsEmpty = fields.Length <= 3}
        If data.IsEmpty Then Return data
        Dim last As Integer = fields.Length - 1
        data.Statuses = CUShort(fields(last).Split(" "c)(0))
        Dim alarms As Integer = last - 1
        If fields(last - 1).Contains("M") Then
            data.MutedAlarms = CUShort(fields(last - 1).Split(" "c)(0))
            alarms = last - 2
        End If
        data.Alarms = CUShort(fields(alarms).Split(" "c)(0))
        Dim pairs As New List(Of String())
        For i As Integer = 1 To Math.Min(alarms - 1, 4)
            pairs.Add(fields(i).Split(" "c))
        Next
        SetPairs(data, pairs.Select(Function(p) p(0)).ToArray, pairs.Select(Function(p) If(p.Length > 1, p(1), "")).ToArray)
        Return data
    End Function

    Private Shared Sub SetPairs(ByRef data As GasAnalyzer_Data, values() As String, units() As String)
        Dim v(3) As Double, u() As String = {"", "", "", ""}
        For i As Integer = 0 To Math.Min(values.Length, 4) - 1
            v(i) = Double.Parse(values(i), CultureInfo.InvariantCulture)
            u(i) = units(i)
        Next
        data.Value1 = v(0) : data.Unit1 = u(0)
        data.Value2 = v(1) : data.Unit2 = u(1)
        data.Value3 = v(2) : data.Unit3 = u(2)
        data.Value4 = v(3) : data.Unit4 = u(3)
    End Sub

#End Region

#Region "Analox"

    ''' <summary>
    ''' Sends nothing: takes the last whole line of the broadcast,
    ''' "yyyy-MM-dd,HH:mm:ss,OK|Fault,unit,value,...,SDA...", waiting up to about a second for
    ''' one. The line has no address, so the reading is given the address asked for.
    ''' </summary>
    Friend Function Analox_GetReadings(addr As Integer) As GasAnalyzer_Data
        Dim data As New GasAnalyzer_Data With {.Address = addr, .IsEmpty = True}
        SyncLock buslock
            Dim start As Date = Now
            Do
                For Each line In Enumerable.Reverse(ReadLines(300).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
                    Dim f() As String = line.Split(","c)
                    If f.Length < 6 OrElse Not f(f.Length - 1).Contains("SDA") OrElse Not (f(2) = "OK" Or f(2) = "Fault") Then Continue For
                    Try
                        data.Date = Date.ParseExact(f(0) & " " & f(1), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                        Dim n As Integer = (f.Length - 4) \ 2
                        SetPairs(data, Enumerable.Range(0, n).Select(Function(i) f(4 + 2 * i)).ToArray, Enumerable.Range(0, n).Select(Function(i) f(3 + 2 * i)).ToArray)
                        data.Status = f(2)
                        data.IsEmpty = False
                        Return data
                    Catch ex As FormatException
                    End Try
                Next
            Loop While Now.Subtract(start).TotalMilliseconds < 1200
        End SyncLock
        Return data
    End Function

#End Region

#Region "NMEA"

    ''' <summary>
    ''' The sentences received since the last call, parsed; Nothing when no whole sentence came.
    ''' With wait, it waits up to 1.5 s for one.
    ''' </summary>
    Friend Function Nmea_GetReadings(wait As Boolean) As Object
        Dim text As String
        SyncLock buslock
            text = ReadLines(If(wait, 1500, 0))
        End SyncLock
        If text = "" Then Return Nothing
        Return NmeaParser.ParseSentences(text)
    End Function

#End Region

#Region "Cygnus"

    ''' <summary>
    ''' The gauge sends SOH, a status byte, four ASCII digits with an implied decimal point, and
    ''' ETB (no digits when it has no reading). Status bits: 6 high resolution, 5 imperial, 0 no
    ''' reading. The value is returned in millimetres: 1 decimal (mm) or 3 (inch), one more in
    ''' high resolution.
    ''' </summary>
    Friend Function Cygnus_GetReadings() As ThicknessGauge_Data
        Dim text As String
        SyncLock buslock
            text = ReadPending(1200, Function(t) t.Contains(ChrW(&H17)))
        End SyncLock
        Dim data As New ThicknessGauge_Data With {.IsEmpty = True, .Serial = cygnusserial, .Date = Now}
        Dim last As Integer = text.LastIndexOf(ChrW(&H17))
        Dim first As Integer = If(last > 0, text.LastIndexOf(ChrW(1), last), -1)
        If first < 0 Then Return data
        Dim frame As String = text.Substring(first, last - first + 1)
        Dim status As Integer = AscW(frame(1))
        Dim digits As Integer
        If (status And 1) = 1 OrElse frame.Length <> 7 OrElse Not Integer.TryParse(frame.Substring(2, 4), NumberStyles.None, CultureInfo.InvariantCulture, digits) Then Return data
        Dim imperial As Boolean = (status And &H20) <> 0
        Dim decimals As Integer = If(imperial, 3, 1) + If((status And &H40) <> 0, 1, 0)
        data.Value = digits / 10 ^ decimals * If(imperial, 25.4, 1)
        data.Status = status.ToString
        data.IsEmpty = False
        Return data
    End Function

    ''' <summary>
    ''' Sends ESC "S" imperial,velocity,range,echo,deepcoat,probe CR; the gauge acknowledges with
    ''' ACK, its serial number and CR. Throws when no acknowledgement comes.
    ''' </summary>
    Friend Sub Cygnus_SetConfiguration(imperial As Boolean, velocity As Short, range As CygnusRange, echo As CygnusEcho, deepCoat As Boolean, probe As CygnusProbe)
        Dim command As String = ChrW(&H1B) & "S" & String.Join(",", New Integer() {If(imperial, 1, 0), velocity, range, echo, If(deepCoat, 1, 0), probe}) & vbCr
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(command)
        SyncLock buslock
            hub.Discard()
            hub.Write(bytes, 0, bytes.Length)
            Dim text As String = ReadPending(1500, Function(t) t.IndexOf(ChrW(6)) >= 0 AndAlso t.IndexOf(vbCr, t.IndexOf(ChrW(6))) > 0)
            Dim ack As Integer = text.IndexOf(ChrW(6))
            If ack < 0 OrElse text.IndexOf(vbCr, ack) < 0 Then Throw New TimeoutException("No acknowledgement from the gauge")
            Integer.TryParse(text.Substring(ack + 1, text.IndexOf(vbCr, ack) - ack - 1), cygnusserial)
        End SyncLock
    End Sub

#End Region

#Region "Modbus RTU"

    ''' <summary>
    ''' Selects the slave with the diagnostics function (8, sub-function 0), which echoes its data.
    ''' </summary>
    Friend Function SetSlave(addr As Integer) As Boolean
        Try
            Dim reply() As Byte = Transact({CByte(addr), 8, 0, 0, &HA5, &H5A}, 4, False)
            Return reply(2) = &HA5 AndAlso reply(3) = &H5A
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Types naming coils use functions 1 and 5, discrete inputs 2, input registers 4, and any
    ''' other type holding registers (3, 6 and 16).
    ''' </summary>
    Private Shared Function ReadFunction(type As String) As Byte
        type = If(type, "").ToLowerInvariant
        If type.Contains("coil") Then Return 1
        If type.Contains("discrete") Then Return 2
        If type.Contains("input") Then Return 4
        Return 3
    End Function

    Private Shared Function RegisterCount(par As Modbus.Parameter) As Integer
        Select Case par.Repres
            Case Modbus.Representation.Single32BitFloat, Modbus.Representation.Signed32BitInteger, Modbus.Representation.Unsigned32BitInteger
                Return 2
            Case Modbus.Representation.Double64BitFloat, Modbus.Representation.Signed64BitInteger, Modbus.Representation.Unsigned64BitInteger
                Return 4
            Case Modbus.Representation.StringASCII
                Return Math.Max(1, CInt(par.Count))
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Puts register bytes from the device's order into big-endian order; each change of order
    ''' is its own inverse, so this also turns big-endian bytes into the device's order.
    ''' </summary>
    Private Shared Function Reorder(bytes() As Byte, endian As Modbus.Endianness) As Byte()
        Select Case endian
            Case Modbus.Endianness.LittleEndian
                Return Enumerable.Reverse(bytes).ToArray
            Case Modbus.Endianness.BigEndianByteSwapped
                Return Enumerable.Range(0, bytes.Length).Select(Function(i) bytes(i Xor 1)).ToArray
            Case Modbus.Endianness.LittleEndianByteSwapped
                Return Enumerable.Range(0, bytes.Length).Select(Function(i) bytes(bytes.Length - 2 - (i And Not 1) + (i And 1))).ToArray
            Case Else
                Return bytes
        End Select
    End Function

    Private Shared Function Decode(bigendian() As Byte, par As Modbus.Parameter) As String
        Dim le() As Byte = Enumerable.Reverse(bigendian).ToArray
        Dim v As Double
        Select Case par.Repres
            Case Modbus.Representation.StringASCII
                Return Encoding.ASCII.GetString(bigendian).TrimEnd(ChrW(0))
            Case Modbus.Representation.Boolean
                Return (BitConverter.ToUInt16(le, 0) <> 0).ToString
            Case Modbus.Representation.Half16BitFloat
                Dim h As Integer = BitConverter.ToUInt16(le, 0)
                Dim e As Integer = (h >> 10) And &H1F, m As Integer = h And &H3FF
                v = If(e = 0, m / 1024 * 2 ^ -14, If(e = 31, If(m = 0, Double.PositiveInfinity, Double.NaN), (1 + m / 1024) * 2 ^ (e - 15))) * If((h And &H8000) <> 0, -1, 1)
            Case Modbus.Representation.Signed16BitInteger : v = BitConverter.ToInt16(le, 0)
            Case Modbus.Representation.Unsigned16BitInteger : v = BitConverter.ToUInt16(le, 0)
            Case Modbus.Representation.Single32BitFloat : v = BitConverter.ToSingle(le, 0)
            Case Modbus.Representation.Signed32BitInteger : v = BitConverter.ToInt32(le, 0)
            Case Modbus.Representation.Unsigned32BitInteger : v = BitConverter.ToUInt32(le, 0)
            Case Modbus.Representation.Double64BitFloat : v = BitConverter.ToDouble(le, 0)
            Case Modbus.Representation.Signed64BitInteger : v = BitConverter.ToInt64(le, 0)
            Case Modbus.Representation.Unsigned64BitInteger : v = BitConverter.ToUInt64(le, 0)
        End Select
        Return Math.Round(v * par.Scale + par.Offset, Math.Max(0, Math.Min(15, par.Precis))).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads the parameter into rd (raw bytes in hex, scaled value, state). Throws when the read
    ''' fails; rd.State then holds the device's exception code, or Unknown.
    ''' </summary>
    Friend Sub ReadData(addr As Integer, par As Modbus.Parameter, ByRef rd As Modbus.Reading)
        Try
            Dim start As Integer = Integer.Parse(par.Address, CultureInfo.InvariantCulture)
            Dim fc As Byte = ReadFunction(par.Type)
            If fc <= 2 Then
                Dim bits() As Byte = Transact({CByte(addr), fc, CByte(start >> 8), CByte(start And &HFF), 0, 1}, 2, False)
                rd._rawData = (bits(1) And 1).ToString
                rd._value = ((bits(1) And 1) = 1).ToString
            Else
                Dim n As Integer = RegisterCount(par)
                Dim data() As Byte = Transact({CByte(addr), fc, CByte(start >> 8), CByte(start And &HFF), CByte(n >> 8), CByte(n And &HFF)}, 1 + 2 * n, False).Skip(1).ToArray
                rd._rawData = BitConverter.ToString(data).Replace("-", "")
                rd._value = Decode(Reorder(data, par.Endian), par)
            End If
            rd._state = Modbus.State.Valid
        Catch ex As Exception
            rd._state = If(TypeOf ex Is DeviceException, CType(DirectCast(ex, DeviceException).Code, Modbus.State), Modbus.State.Unknown)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes value as the parameter's raw register content (function 5 for coils, 6 for one
    ''' register, 16 for more). Throws when the write fails.
    ''' </summary>
    Friend Sub SetValue(addr As Integer, par As Modbus.Parameter, ByRef rd As Modbus.Reading, value As ULong)
        Try
            Dim start As Integer = Integer.Parse(par.Address, CultureInfo.InvariantCulture)
            Dim request As Byte() = {CByte(addr), 0, CByte(start >> 8), CByte(start And &HFF)}
            If ReadFunction(par.Type) <= 2 Then
                request(1) = 5
                Transact(request.Concat({CByte(If(value <> 0, &HFF, 0)), CByte(0)}).ToArray, 4, False)
                rd._rawData = If(value <> 0, 1, 0).ToString
            Else
                Dim n As Integer = RegisterCount(par)
                Dim data() As Byte = Reorder(BitConverter.GetBytes(value).Take(2 * n).Concat(New Byte(Math.Max(0, 2 * n - 8) - 1) {}).Reverse.ToArray, par.Endian)
                If n = 1 Then
                    request(1) = 6
                    Transact(request.Concat(data).ToArray, 4, False)
                Else
                    request(1) = 16
                    Transact(request.Concat({CByte(0), CByte(n), CByte(2 * n)}).Concat(data).ToArray, 4, False)
                End If
                rd._rawData = BitConverter.ToString(data).Replace("-", "")
            End If
            rd._state = Modbus.State.Valid
        Catch ex As Exception
            rd._state = If(TypeOf ex Is DeviceException, CType(DirectCast(ex, DeviceException).Code, Modbus.State), Modbus.State.Unknown)
            Throw
        End Try
    End Sub

#End Region

End Class
End Namespace
