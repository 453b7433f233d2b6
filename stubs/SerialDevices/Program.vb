' Stand-in for the devices behind a serial hub, for 004's tests and example: not part of the
' product. It opens a pseudo-terminal, prints the path of its slave side (which
' HardwareLibrary.SerialHub opens as its serial port) and answers there as the devices named on
' its command line, in the protocols as SerialHub speaks them. It runs until it is stopped.
'
'   keller:<address>:<P1 bar>:<TOB1 degC>[:<STAT>]   Keller binary protocol: F48 initialises,
'                                                     F73 reads channel 1 (P1) or 4 (TOB1)
'   satsystems:<address>:<model>:<RD reply>           SatSystems ASCII: MD gives the model, RD the
'                                                     readings, e.g. "2;20.9 %O2;0.04 %CO2;3 A;1 M;4 S"
'   analox:<unit>:<value>                             an Analox line every 0.5 s
'
' The hub's echo starts off: ATE1 and ATE0 turn it on and off; while it is on, every request,
' and the echo test "E", is sent back before the reply. Absent addresses get no answer.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Module Program
    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100

    <DllImport("libc", SetLastError:=True)>
    Private Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc")>
    Private Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")>
    Private Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")>
    Private Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="open")>
    Private Function OpenFile(path As String, flags As Integer) As Integer
    End Function
    <DllImport("libc")>
    Private Function tcgetattr(fd As Integer, <[In], Out> termios As Byte()) As Integer
    End Function
    <DllImport("libc")>
    Private Sub cfmakeraw(<[In], Out> termios As Byte())
    End Sub
    <DllImport("libc")>
    Private Function tcsetattr(fd As Integer, actions As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc", EntryPoint:="read")>
    Private Function ReadFile(fd As Integer, <Out> buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="write")>
    Private Function WriteFile(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function

    Private Class Keller
        Public Address As Byte
        Public Pressure As Single
        Public Temperature As Single
        Public Status As Byte
        Public Initialised As Boolean
    End Class

    Private Class SatSystems
        Public Address As Integer
        Public Model As String
        Public Readings As String
    End Class

    Private ReadOnly Kellers As New List(Of Keller)
    Private ReadOnly Gases As New List(Of SatSystems)
    Private master As Integer
    Private echoOn As Boolean
    Private ReadOnly writeLock As New Object

    Sub Main(args As String())
        Dim analox As String() = Nothing
        For Each arg In args
            Dim parts = arg.Split(":"c)
            Select Case parts(0)
                Case "keller"
                    Kellers.Add(New Keller With {.Address = Byte.Parse(parts(1)), .Pressure = Single.Parse(parts(2), CultureInfo.InvariantCulture),
                                .Temperature = Single.Parse(parts(3), CultureInfo.InvariantCulture), .Status = If(parts.Length > 4, Byte.Parse(parts(4)), CByte(0))})
                Case "satsystems"
                    parts = arg.Split({":"c}, 4)
                    Gases.Add(New SatSystems With {.Address = Integer.Parse(parts(1)), .Model = parts(2), .Readings = parts(3)})
                Case "analox"
                    analox = parts
                Case Else
                    Console.Error.WriteLine("unknown device: " & arg)
                    Environment.Exit(2)
            End Select
        Next

        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Console.Error.WriteLine("no pseudo-terminal: errno " & Marshal.GetLastWin32Error())
            Environment.Exit(1)
        End If
        Dim slavePath = Marshal.PtrToStringAnsi(ptsname(master))
        ' Holding the slave side open keeps the terminal up while the hub closes and reopens it.
        Dim slave = OpenFile(slavePath, O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        tcgetattr(slave, termios)
        cfmakeraw(termios)
        tcsetattr(slave, 0, termios)
        WarmUp()
        Console.WriteLine(slavePath)
        Console.Out.Flush()

        Dim reader As New Thread(AddressOf Serve) With {.IsBackground = True}
        reader.Start()
        If analox IsNot Nothing Then
            Dim broadcaster As New Thread(Sub() Broadcast(analox(1), analox(2))) With {.IsBackground = True}
            broadcaster.Start()
        End If
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Runs each kind of answer once, at the unused address 0 and with the replies dropped, so that
    ''' compiling the code does not delay the first answers past the hub's 50 ms timeout.
    ''' </summary>
    Private Sub WarmUp()
        Kellers.Add(New Keller With {.Address = 0})
        Gases.Add(New SatSystems With {.Address = 0, .Model = "", .Readings = ""})
        Dim body = Encoding.ASCII.GetBytes("*0;MD;")
        Dim crc = Crc16(body, body.Length, 0)
        For Each request In {Frame(0, &H49, New Byte() {1}), Frame(0, &H30, New Byte() {}), Frame(0, &H49, New Byte() {1}),
                             body.Concat(Encoding.ASCII.GetBytes(Hex(crc >> 8) & Hex(crc And &HFF) & vbCr)).ToArray(), New Byte() {AscW("E"c)}}
            Answer(request, New List(Of Byte))
        Next
        Kellers.RemoveAt(Kellers.Count - 1)
        Gases.RemoveAt(Gases.Count - 1)
    End Sub

    Private Sub Broadcast(unit As String, value As String)
        Do
            Send(Encoding.ASCII.GetBytes(Date.Now.ToString("yyyy-MM-dd,HH:mm:ss", CultureInfo.InvariantCulture) & ",OK," & unit & "," & value & ",SDA" & vbCrLf))
            Thread.Sleep(500)
        Loop
    End Sub

    Private Sub Serve()
        Dim pending As New List(Of Byte)
        Dim chunk(255) As Byte
        Dim lastRead = Date.MinValue
        Do
            Dim count = ReadFile(master, chunk, New IntPtr(chunk.Length)).ToInt32()
            If count <= 0 Then
                Thread.Sleep(10)
                Continue Do
            End If
            ' What is left of a request that never ended is dropped when the next one comes later.
            If Date.Now.Subtract(lastRead).TotalMilliseconds > 200 Then pending.Clear()
            lastRead = Date.Now
            pending.AddRange(chunk.Take(count))
            Dim reply As New List(Of Byte)
            Do While pending.Count > 0
                Dim used = Answer(pending.ToArray(), reply)
                If used = 0 Then Exit Do
                pending.RemoveRange(0, used)
            Loop
            If reply.Count > 0 Then Send(reply.ToArray())
        Loop
    End Sub

    ''' <summary>
    ''' Answers the request at the start of data; returns how many bytes it used, 0 while a request
    ''' is still arriving. A byte that starts no request is skipped. What goes back is added to reply.
    ''' </summary>
    Private Function Answer(data As Byte(), reply As List(Of Byte)) As Integer
        If data.Length < 2 AndAlso data(0) <> AscW("E"c) Then Return 0
        ' Keller: address, function 48, CRC; or address, function 73, channel, CRC.
        Dim length = If(data(0) = AscW("E"c) AndAlso data.Length = 1, 0, If(data(1) = &H30, 4, If(data(1) = &H49, 5, 0)))
        If length > 0 AndAlso data.Length < length Then Return 0
        If length > 0 AndAlso Crc16(data, length - 2, &HFFFF) = data(length - 2) * 256 + data(length - 1) Then
            EchoBack(data, length, reply)
            Dim device = Kellers.FirstOrDefault(Function(k) k.Address = data(0))
            If device IsNot Nothing Then reply.AddRange(KellerReply(device, data))
            Return length
        End If

        Dim text = Encoding.ASCII.GetString(data)
        If text.StartsWith("ATE0") OrElse text.StartsWith("ATE1") Then
            echoOn = text(3) = "1"c
            Return 4
        End If
        If "ATE".StartsWith(text) Then Return 0
        If text.StartsWith("*") Then
            Dim cr = text.IndexOf(ControlChars.Cr)
            If cr < 0 Then Return If(text.Length > 100, 1, 0)
            EchoBack(data, cr + 1, reply)
            SatSystemsReply(text.Substring(0, cr), reply)
            Return cr + 1
        End If
        If data(0) = AscW("E"c) Then EchoBack(data, 1, reply)
        Return 1
    End Function

    Private Function KellerReply(device As Keller, request As Byte()) As Byte()
        If request(1) = &H30 Then
            device.Initialised = True
            ' Class, group, year, week, buffer length, status.
            Return Frame(device.Address, &H30, New Byte() {5, 20, 26, 50, 0, device.Status})
        End If
        ' A device that has not been initialised answers exception 32.
        If Not device.Initialised Then Return Frame(device.Address, &HC9, New Byte() {&H20})
        Dim value As Single
        Select Case request(2)
            Case 1 : value = device.Pressure
            Case 4 : value = device.Temperature
            Case Else : Return Frame(device.Address, &HC9, New Byte() {3})
        End Select
        Return Frame(device.Address, &H49, BitConverter.GetBytes(value).Reverse().Concat({device.Status}).ToArray())
    End Function

    Private Function Frame(address As Byte, func As Byte, data As Byte()) As Byte()
        Dim body = {address, func}.Concat(data).ToArray()
        Dim crc = Crc16(body, body.Length, &HFFFF)
        Return body.Concat({CByte(crc >> 8), CByte(crc And &HFF)}).ToArray()
    End Function

    ''' <summary>
    ''' *address;command;CRC with the address in hex and the CRC (initial 0) as two unpadded hex
    ''' bytes; the reply is !address;command;text with the CRC as four hex digits and CR.
    ''' </summary>
    Private Sub SatSystemsReply(request As String, reply As List(Of Byte))
        Dim fields = request.Split(";"c)
        If fields.Length <> 3 Then Return
        Dim body = Encoding.ASCII.GetBytes(request.Substring(0, request.LastIndexOf(";"c) + 1))
        Dim crc = Crc16(body, body.Length, 0)
        If fields(2) <> Hex(crc >> 8) & Hex(crc And &HFF) Then Return
        Dim address As Integer
        If Not Integer.TryParse(fields(0).Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, address) Then Return
        Dim device = Gases.FirstOrDefault(Function(g) g.Address = address)
        If device Is Nothing Then Return
        Dim text As String
        Select Case fields(1)
            Case "MD" : text = device.Model
            Case "RD" : text = device.Readings
            Case Else : Return
        End Select
        Dim answer = Encoding.ASCII.GetBytes("!" & address.ToString("X2") & ";" & fields(1) & ";" & text)
        reply.AddRange(answer)
        reply.AddRange(Encoding.ASCII.GetBytes(Crc16(answer, answer.Length, 0).ToString("X4") & vbCr))
    End Sub

    ''' <summary>
    ''' CRC-16, reflected polynomial A001.
    ''' </summary>
    Private Function Crc16(data As Byte(), count As Integer, initial As Integer) As Integer
        Dim crc = initial
        For i = 0 To count - 1
            crc = crc Xor data(i)
            For bit = 0 To 7
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return crc
    End Function

    Private Sub EchoBack(data As Byte(), count As Integer, reply As List(Of Byte))
        If echoOn Then reply.AddRange(data.Take(count))
    End Sub

    Private Sub Send(data As Byte())
        SyncLock writeLock
            WriteFile(master, data, New IntPtr(data.Length))
        End SyncLock
    End Sub
End Module
