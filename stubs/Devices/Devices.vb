' STAND-IN, not product code. It plays the sensor devices that 006's SensorHub talks to, each
' on a TCP port of 127.0.0.1 (a <VirtualPort> of the form 127.0.0.1:port), answering the protocol
' as the hub speaks it, with the values given on the command line:
'   keller:PORT:ADDRESS:PRESSURE_BAR:TEMPERATURE_C         Keller depth meter (functions 48, 73)
'   satsystems:PORT:ADDRESS:MODEL:VALUE UNIT[;VALUE UNIT]  SatSystems gas analyser (MD, RD)
'   analox:PORT:OK|Fault:UNIT=VALUE[;UNIT=VALUE]           Analox analyser, a line every 0.5 s
'   gps:PORT:LATITUDE:LONGITUDE                            NMEA GPS, 7 sentences every second
'   cygnus:PORT:SERIAL:THICKNESS_MM                        Cygnus gauge, a reading every 0.5 s
'   modbus:PORT:SLAVE:REGISTER=VALUE[;REGISTER=VALUE]      Modbus RTU slave (1-6, 8, 16)
' PORT 0 takes a free port. Each device prints "kind 127.0.0.1:port"; the program runs until killed.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module Program

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: DeviceStandIn.exe kind:port:values ... (see Devices.vb)")
            Environment.Exit(2)
        End If
        For Each spec In args
            Dim device = Devices.Start(spec)
            Console.WriteLine(device.Kind & " 127.0.0.1:" & device.Port)
        Next
        Console.Out.Flush()
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module

Public Module Devices

    ''' <summary>
    ''' Starts the device that spec describes (see the top of this file).
    ''' </summary>
    Public Function Start(spec As String) As Device
        Dim p() As String = spec.Split(":"c)
        Dim port As Integer = Integer.Parse(p(1))
        Dim inv = CultureInfo.InvariantCulture
        Select Case p(0).ToLowerInvariant
            Case "keller" : Return New Keller(port, CByte(p(2)), Single.Parse(p(3), inv), Single.Parse(p(4), inv))
            Case "satsystems" : Return New SatSystems(port, Integer.Parse(p(2)), p(3), p(4).Split(";"c))
            Case "analox" : Return New Analox(port, p(2), p(3).Split(";"c).Select(Function(x) x.Split("="c)).ToArray)
            Case "gps" : Return New Gps(port, Double.Parse(p(2), inv), Double.Parse(p(3), inv))
            Case "cygnus" : Return New Cygnus(port, Integer.Parse(p(2)), Double.Parse(p(3), inv))
            Case "modbus" : Return New ModbusSlave(port, CByte(p(2)), p(3).Split(";"c).Select(Function(x) x.Split("="c)).ToDictionary(Function(x) Integer.Parse(x(0)), Function(x) UShort.Parse(x(1))))
        End Select
        Throw New ArgumentException("Unknown device: " & spec)
    End Function

    Friend Function Crc16(data() As Byte, count As Integer, initial As Integer) As Integer
        Dim crc As Integer = initial
        For i As Integer = 0 To count - 1
            crc = crc Xor data(i)
            For j As Integer = 0 To 7
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return crc
    End Function

End Module

''' <summary>
''' One device: a listener on 127.0.0.1, a thread per connection. Silent makes it stop answering
''' and sending; Close ends it.
''' </summary>
Public MustInherit Class Device
    Private ReadOnly listener As TcpListener
    Private ReadOnly clients As New List(Of TcpClient)
    Public ReadOnly Property Port As Integer
    Public Property Silent As Boolean
    Public MustOverride ReadOnly Property Kind As String

    Protected Sub New(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Me.Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim accept As New Thread(Sub()
                                     Try
                                         While True
                                             Dim client = listener.AcceptTcpClient()
                                             SyncLock clients
                                                 clients.Add(client)
                                             End SyncLock
                                             Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                             t.Start()
                                         End While
                                     Catch ex As Exception
                                     End Try
                                 End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    Public Sub Close()
        listener.Stop()
        SyncLock clients
            clients.ForEach(Sub(c) c.Close())
        End SyncLock
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using stream = client.GetStream()
                Run(stream)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Protected MustOverride Sub Run(stream As NetworkStream)

    ''' <summary>
    ''' Answers each request (one read) with what Answer gives, if anything.
    ''' </summary>
    Protected Sub AnswerRequests(stream As NetworkStream)
        Dim buffer(1023) As Byte
        While True
            Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
            If n = 0 Then Return
            Dim reply() As Byte = If(Silent, Nothing, Answer(buffer.Take(n).ToArray))
            If reply IsNot Nothing Then stream.Write(reply, 0, reply.Length)
        End While
    End Sub

    Protected Overridable Function Answer(request() As Byte) As Byte()
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends what Message gives every period ms, while not silent.
    ''' </summary>
    Protected Sub Broadcast(stream As NetworkStream, period As Integer, message As Func(Of Byte()))
        While True
            If Not Silent Then
                Dim bytes() As Byte = message()
                SyncLock stream
                    stream.Write(bytes, 0, bytes.Length)
                End SyncLock
            End If
            Thread.Sleep(period)
        End While
    End Sub

    Protected Shared Function WithCrc(frame() As Byte, highfirst As Boolean) As Byte()
        Dim crc As Integer = Crc16(frame, frame.Length, &HFFFF)
        Dim high As Byte = CByte(crc >> 8), low As Byte = CByte(crc And &HFF)
        Return frame.Concat(If(highfirst, {high, low}, {low, high})).ToArray
    End Function

    Protected Shared Function CrcValid(frame() As Byte, highfirst As Boolean) As Boolean
        If frame.Length < 4 Then Return False
        Dim expected() As Byte = WithCrc(frame.Take(frame.Length - 2).ToArray, highfirst)
        Return expected.SequenceEqual(frame)
    End Function
End Class

''' <summary>
''' Keller: function 48 initialises, function 73 reads channel 1 (pressure, bar) or 4
''' (temperature, °C) as a big-endian float and a status byte; 73 before 48 gives exception 32.
''' </summary>
Public Class Keller
    Inherits Device
    Private ReadOnly address As Byte, pressure As Single, temperature As Single
    Public Overrides ReadOnly Property Kind As String = "keller"

    Public Sub New(port As Integer, address As Byte, pressure As Single, temperature As Single)
        MyBase.New(port)
        Me.address = address : Me.pressure = pressure : Me.temperature = temperature
    End Sub

    Protected Overrides Sub Run(stream As NetworkStream)
        AnswerRequests(stream)
    End Sub

    Private initialised As Boolean

    Protected Overrides Function Answer(request() As Byte) As Byte()
        If Not CrcValid(request, True) OrElse request(0) <> address Then Return Nothing
        Select Case request(1)
            Case &H30
                initialised = True
                Return WithCrc({address, &H30, 5, 20, 26, 50, 0, 0}, True)
            Case &H49
                If Not initialised Then Return WithCrc({address, &HC9, 32}, True)
                Dim value As Single = If(request(2) = 1, pressure, If(request(2) = 4, temperature, Single.NaN))
                If Single.IsNaN(value) Then Return WithCrc({address, &HC9, 3}, True)
                Dim be() As Byte = BitConverter.GetBytes(value).Reverse.ToArray
                Return WithCrc({address, &H49, be(0), be(1), be(2), be(3), 0}, True)
        End Select
        Return WithCrc({address, CByte(request(1) Or &H80), 1}, True)
    End Function
End Class

''' <summary>
''' SatSystems: "*addr;MD;" or "*addr;RD;", a CRC-16 (initial 0) in hex and CR; the answer is
''' "!aa;cmd;payload" with its CRC in four hex digits and CR. RD gives
''' "n;value unit;...;0 A;0 M;0 S".
''' </summary>
Public Class SatSystems
    Inherits Device
    Private ReadOnly address As Integer, model As String, pairs() As String
    Public Overrides ReadOnly Property Kind As String = "satsystems"

    Public Sub New(port As Integer, address As Integer, model As String, pairs() As String)
        MyBase.New(port)
        Me.address = address : Me.model = model : Me.pairs = pairs
    End Sub

    Protected Overrides Sub Run(stream As NetworkStream)
        AnswerRequests(stream)
    End Sub

    Protected Overrides Function Answer(request() As Byte) As Byte()
        Dim text As String = Encoding.ASCII.GetString(request).TrimEnd(ControlChars.Cr)
        Dim last As Integer = text.LastIndexOf(";"c)
        If Not text.StartsWith("*") OrElse last < 0 Then Return Nothing
        Dim msg As String = text.Substring(0, last + 1)
        Dim crc As Integer = Crc16(Encoding.ASCII.GetBytes(msg), msg.Length, 0)
        If Hex(crc >> 8) & Hex(crc And &HFF) <> text.Substring(last + 1) Then Return Nothing
        Dim f() As String = msg.Split(";"c)
        If Convert.ToInt32(f(0).Substring(1), 16) <> address Then Return Nothing
        Dim payload As String
        Select Case f(1)
            Case "MD" : payload = model
            Case "RD" : payload = pairs.Length & ";" & String.Join(";", pairs) & ";0 A;0 M;0 S"
            Case Else : Return Nothing
        End Select
        Dim reply As String = "!" & address.ToString("X2") & ";" & f(1) & ";" & payload
        Dim rcrc As Integer = Crc16(Encoding.ASCII.GetBytes(reply), reply.Length, 0)
        Return Encoding.ASCII.GetBytes(reply & rcrc.ToString("X4") & vbCr)
    End Function
End Class

''' <summary>
''' Analox: every 0.5 s a line "yyyy-MM-dd,HH:mm:ss,status,unit,value,...,SDA" and CR LF.
''' </summary>
Public Class Analox
    Inherits Device
    Private ReadOnly status As String, pairs()() As String
    Public Overrides ReadOnly Property Kind As String = "analox"

    Public Sub New(port As Integer, status As String, pairs()() As String)
        MyBase.New(port)
        Me.status = status : Me.pairs = pairs
    End Sub

    Protected Overrides Sub Run(stream As NetworkStream)
        Broadcast(stream, 500, Function() Encoding.ASCII.GetBytes(Now.ToString("yyyy-MM-dd,HH:mm:ss", CultureInfo.InvariantCulture) & "," & status & "," & String.Join(",", pairs.Select(Function(p) p(0) & "," & p(1))) & ",SDA" & vbCrLf))
    End Sub
End Class

''' <summary>
''' NMEA GPS: every second GGA, GLL, GSA, GSV, RMC, VTG and ZDA at the given position, each
''' "$GPxxx,...*hh" (XOR of the characters between $ and *) and CR LF.
''' </summary>
Public Class Gps
    Inherits Device
    Private ReadOnly lat As Double, lon As Double
    Public Overrides ReadOnly Property Kind As String = "gps"

    Public Sub New(port As Integer, latitude As Double, longitude As Double)
        MyBase.New(port)
        lat = latitude : lon = longitude
    End Sub

    Private Shared Function Angle(value As Double, degreedigits As Integer) As String
        Dim a As Double = Math.Abs(value), d As Integer = CInt(Math.Floor(a))
        Return d.ToString(New String("0"c, degreedigits)) & ((a - d) * 60).ToString("00.0000000", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Sentence(body As String) As String
        Dim sum As Integer = 0
        For Each c In body
            sum = sum Xor AscW(c)
        Next
        Return "$" & body & "*" & sum.ToString("X2") & vbCrLf
    End Function

    Protected Overrides Sub Run(stream As NetworkStream)
        Broadcast(stream, 1000, Function()
                                    Dim t As Date = Date.UtcNow
                                    Dim hms As String = t.ToString("HHmmss", CultureInfo.InvariantCulture)
                                    Dim pos As String = Angle(lat, 2) & "," & If(lat < 0, "S", "N") & "," & Angle(lon, 3) & "," & If(lon < 0, "W", "E")
                                    Return Encoding.ASCII.GetBytes(
                                        Sentence("GPGGA," & hms & ".00," & pos & ",1,08,0.9,12.5,M,47.0,M,,") &
                                        Sentence("GPGLL," & pos & "," & hms & ".00,A,A") &
                                        Sentence("GPGSA,A,3,04,05,09,12,,,,,,,,,1.8,0.9,1.5") &
                                        Sentence("GPGSV,1,1,04,04,40,083,46,05,17,308,41,09,52,224,44,12,10,060,38") &
                                        Sentence("GPRMC," & hms & ".00,A," & pos & ",0.13,309.62," & t.ToString("ddMMyy", CultureInfo.InvariantCulture) & ",1.5,E") &
                                        Sentence("GPVTG,309.62,T,,M,0.13,N,0.24,K") &
                                        Sentence("GPZDA," & hms & ".00," & t.ToString("dd,MM,yyyy", CultureInfo.InvariantCulture) & ",00,00"))
                                End Function)
    End Sub
End Class

''' <summary>
''' Cygnus gauge: every 0.5 s SOH, status, four digits and ETB (mm with one decimal, or inch
''' with three and status bit 5). The configuration ESC "S" imperial,... CR sets the unit and is
''' acknowledged with ACK, the serial number and CR.
''' </summary>
Public Class Cygnus
    Inherits Device
    Private ReadOnly serial As Integer, thickness As Double
    Private imperial As Boolean
    Public Overrides ReadOnly Property Kind As String = "cygnus"

    Public Sub New(port As Integer, serial As Integer, thickness As Double)
        MyBase.New(port)
        Me.serial = serial : Me.thickness = thickness
    End Sub

    Protected Overrides Sub Run(stream As NetworkStream)
        Dim sender As New Thread(Sub()
                                     Try
                                         Broadcast(stream, 500, Function()
                                                                    Dim digits As Integer = CInt(If(imperial, thickness / 25.4 * 1000, thickness * 10))
                                                                    Return {CByte(1), CByte(If(imperial, &H20, 0))}.Concat(Encoding.ASCII.GetBytes(digits.ToString("0000"))).Concat({CByte(&H17)}).ToArray
                                                                End Function)
                                     Catch ex As Exception
                                     End Try
                                 End Sub) With {.IsBackground = True}
        sender.Start()
        AnswerRequests(stream)
    End Sub

    Protected Overrides Function Answer(request() As Byte) As Byte()
        Dim text As String = Encoding.ASCII.GetString(request)
        If Not text.StartsWith(ChrW(&H1B) & "S") Then Return Nothing
        imperial = text.Substring(2).Split(","c)(0) = "1"
        Return Encoding.ASCII.GetBytes(ChrW(6) & serial.ToString & vbCr)
    End Function
End Class

''' <summary>
''' Modbus RTU slave (CRC low byte first): reads coils and discrete inputs (1, 2: register not
''' 0), holding and input registers (3, 4, one table), writes (5, 6, 16) and echoes
''' diagnostics (8). A register not given is exception 2, an unknown function exception 1.
''' </summary>
Public Class ModbusSlave
    Inherits Device
    Private ReadOnly slave As Byte
    Public ReadOnly Registers As Dictionary(Of Integer, UShort)
    Public Overrides ReadOnly Property Kind As String = "modbus"

    Public Sub New(port As Integer, slave As Byte, registers As Dictionary(Of Integer, UShort))
        MyBase.New(port)
        Me.slave = slave : Me.Registers = registers
    End Sub

    Protected Overrides Sub Run(stream As NetworkStream)
        AnswerRequests(stream)
    End Sub

    Protected Overrides Function Answer(r() As Byte) As Byte()
        If Not CrcValid(r, False) OrElse r(0) <> slave OrElse r.Length < 8 Then Return Nothing
        Dim start As Integer = r(2) * 256 + r(3), count As Integer = r(4) * 256 + r(5)
        Dim fail = Function(code As Byte) WithCrc({slave, CByte(r(1) Or &H80), code}, False)
        SyncLock Registers
            Select Case r(1)
                Case 1, 2
                    If Not Enumerable.Range(start, count).All(Function(a) Registers.ContainsKey(a)) Then Return fail(2)
                    Dim bits((count + 7) \ 8 - 1) As Byte
                    For i As Integer = 0 To count - 1
                        If Registers(start + i) <> 0 Then bits(i \ 8) = CByte(bits(i \ 8) Or (1 << (i Mod 8)))
                    Next
                    Return WithCrc({slave, r(1), CByte(bits.Length)}.Concat(bits).ToArray, False)
                Case 3, 4
                    If Not Enumerable.Range(start, count).All(Function(a) Registers.ContainsKey(a)) Then Return fail(2)
                    Dim data = Enumerable.Range(start, count).SelectMany(Function(a) {CByte(Registers(a) >> 8), CByte(Registers(a) And &HFF)}).ToArray
                    Return WithCrc({slave, r(1), CByte(data.Length)}.Concat(data).ToArray, False)
                Case 5, 6
                    If Not Registers.ContainsKey(start) Then Return fail(2)
                    Registers(start) = If(r(1) = 5, If(r(4) = &HFF, 1US, 0US), CUShort(count))
                    Return r
                Case 16
                    If Not Enumerable.Range(start, count).All(Function(a) Registers.ContainsKey(a)) Then Return fail(2)
                    For i As Integer = 0 To count - 1
                        Registers(start + i) = CUShort(r(7 + 2 * i) * 256 + r(8 + 2 * i))
                    Next
                    Return WithCrc(r.Take(6).ToArray, False)
                Case 8
                    Return r
            End Select
        End SyncLock
        Return fail(1)
    End Function
End Class
