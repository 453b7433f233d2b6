' Extends SerialPort to talk to sensors on one serial line using two request-reply framings. The
' binary one appends a CRC-16 as two bytes, and the ASCII one appends it as hex text before a
' carriage return. Each exchange discards pending input, writes the request, reads the reply byte
' by byte, checks its CRC and throws ValidationException on a mismatch. Port access runs inside
' SyncLock Me, the same lock Open and Close take. HubType and Slaves hold what ListSensors found.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Text

Partial Public Class SerialHub
    Inherits System.IO.Ports.SerialPort

    ''' <summary>
    ''' Bit flags, so HubType can hold several kinds at once; Keller and SatSystems together give 6.
    ''' </summary>
    Public Enum SerialHubType
        AnaloxGasSensor = (1 << 0)
        KellerDepthmeter = (1 << 1)
        SatSystemsGasSensor = (1 << 2)
    End Enum
    Public Enum SlaveType
        Undefined
        KellerDepthmeter
        SatSystemsGasSensor
    End Enum

    Private _HubType As SerialHubType
    Private _Slaves As New List(Of Slave)

    ''' <summary>
    ''' The Overloads properties below hide the base SerialPort members and pass through to them.
    ''' DefaultValue only informs designers, so New sets those values on the port.
    ''' </summary>
    Public Sub New()
        DtrEnable = True
        RtsEnable = True
        ReadTimeout = 50
        WriteTimeout = 50
    End Sub

    ''' <summary>
    ''' Reading discards pending input, sends "E" and waits up to ReadTimeout for it to come back,
    ''' so every read is a port exchange rather than a stored flag.
    ''' </summary>
    Public Overloads Property Echo As Boolean
        Get
            ReadPending()
            Write("E")
            Try
                Return ReadByte() = AscW("E"c)
            Catch ex As TimeoutException
                Return False
            End Try
        End Get
        Set(value As Boolean)
            ' Reads nothing back; any answer stays in the input buffer until the next exchange
            ' discards it.
            Write("ATE" + IIf(value, "1", "0"))
        End Set
    End Property

    Public ReadOnly Property HubType As SerialHubType
        Get
            Return _HubType
        End Get
    End Property
    Public ReadOnly Property Slaves As List(Of Slave)
        Get
            Return _Slaves
        End Get
    End Property

    <DefaultValue(True)>
    Public Overloads Property DtrEnable As Boolean
        Get
            Return MyBase.DtrEnable
        End Get
        Set(value As Boolean)
            MyBase.DtrEnable = value
        End Set
    End Property
    <DefaultValue(True)>
    Public Overloads Property RtsEnable As Boolean
        Get
            Return MyBase.RtsEnable
        End Get
        Set(value As Boolean)
            MyBase.RtsEnable = value
        End Set
    End Property
    <DefaultValue(50)>
    Public Overloads Property ReadTimeout As Integer
        Get
            Return MyBase.ReadTimeout
        End Get
        Set(value As Integer)
            MyBase.ReadTimeout = value
        End Set
    End Property
    <DefaultValue(50)>
    Public Overloads Property WriteTimeout As Integer
        Get
            Return MyBase.WriteTimeout
        End Get
        Set(value As Integer)
            MyBase.WriteTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the exchanges' lock, so opening waits for a locked read or write to finish.
    ''' </summary>
    Public Overloads Sub Open(portName As String)
        SyncLock Me
            Me.PortName = portName
            MyBase.Open()
        End SyncLock
    End Sub
    Public Overloads Sub Close()
        SyncLock Me
            MyBase.Close()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reflected CRC-16 with polynomial &amp;HA001, one bit at a time, low bit first; initial is
    ''' the start register, &amp;HFFFF for the binary framing and 0 for the ASCII one. The result is
    ''' high byte first: byte &amp;H01 from 0 ends at &amp;HC0C1 and gives {&amp;HC0, &amp;HC1}.
    ''' </summary>
    Private Function Crc16(buffer() As Byte, offset As Integer, count As Integer, Optional initial As UInt16 = 0) As Byte()
        For i As Integer = 0 To count - 1
            initial = initial Xor buffer(offset + i)
            For j As Integer = 0 To 7
                Dim pred As Boolean = initial Mod 2 = 1
                initial = initial \ 2
                If pred Then initial = initial Xor &HA001US
            Next
        Next
        Return {CByte((initial >> 8) And &HFF), CByte(initial And &HFF)}
    End Function

    ''' <summary>
    ''' Pending input, or "" when there is none: on an empty buffer Mono's ReadExisting waits
    ''' ReadTimeout and throws.
    ''' </summary>
    Private Function ReadPending() As String
        Return If(BytesToRead = 0, "", ReadExisting())
    End Function

    ''' <summary>
    ''' buffer holds address, function code and data without CRC; count is the number of reply data
    ''' bytes after address and function code, and only those are returned.
    ''' </summary>
    Private Function Modbus_SendReceive(buffer() As Byte, count As Integer) As Byte()
        Dim echoCount As Integer = 0
        ' Grows by two for the CRC: a 2-byte request becomes 4, with the CRC of bytes 0 to 1
        ' written to 2 and 3; the caller's array is left unchanged.
        ReDim Preserve buffer(buffer.Length + 1)
        Crc16(buffer, 0, buffer.Length - 2, &HFFFFUS).CopyTo(buffer, buffer.Length - 2)

        ' Reading Echo runs its own "E" exchange; when it answers, the whole request is expected
        ' back ahead of the reply, and echoCount skips it.
        If Echo Then echoCount = buffer.Length

        SyncLock Me
            ReadPending()
            Write(buffer, 0, buffer.Length)
        End SyncLock
        ' Reads count + echoCount + 4 bytes (address, function code, count data bytes, CRC), and
        ' each ReadByte blocks until data arrives or times out. For example, count 6 without echo
        ' reads 10 bytes. An exception reply ends after its five bytes.
        ReDim buffer(0 To count + echoCount + 3)
        SyncLock Me
            For i As Integer = 0 To buffer.Length - 1
                buffer(i) = CByte(ReadByte())
                If i = echoCount + 4 AndAlso buffer(echoCount + 1) > &H7F Then ReDim Preserve buffer(i) : Exit For
            Next
        End SyncLock

        ' Covers the reply from its address byte up to its last two bytes, compared high byte
        ' first like the request.
        Dim crc() As Byte = Crc16(buffer, echoCount, buffer.Length - echoCount - 2, &HFFFFUS)
        If crc(0) <> buffer(buffer.Length - 2) OrElse crc(1) <> buffer(buffer.Length - 1) Then
            Throw New ValidationException()
        End If

        ' Checked only after the CRC passes, so a damaged frame raises ValidationException rather
        ' than a device error.
        If buffer(echoCount + 1) > &H7F Then
            If buffer(echoCount + 2) = &H20 Then
                Throw New SerialHubNotInitializedException()
            Else
                Throw New SerialHubTransmitException()
            End If
        End If

        ' With count 6 and no echo this returns bytes 2 to 7.
        Return buffer.Skip(echoCount + 2).Take(count).ToArray()
    End Function
    ''' <summary>
    ''' Returns the reply text after its first seven bytes when it starts with "!", otherwise
    ''' Nothing. A character above 255 in msg makes CByte throw OverflowException.
    ''' </summary>
    Private Function SatSystems_SendReceive(msg As String) As String
        Dim buffer(0 To msg.Length - 1) As Byte
        For i As Integer = 0 To msg.Length - 1
            buffer(i) = CByte(AscW(msg(i)))
        Next

        SyncLock Me
            ReadPending()
        End SyncLock
        Dim crc() As Byte = Crc16(buffer, 0, buffer.Length)

        SyncLock Me
            Write(msg + Hex$(crc(0)) + Hex$(crc(1)) + ControlChars.Cr)
        End SyncLock
        ' Collects bytes until a carriage return or until 150 ms have passed; time is checked only
        ' between bytes, and a ReadByte that gets nothing throws TimeoutException to the caller.
        ReDim buffer(0)
        Dim start As DateTime = DateTime.Now
        While DateTime.Now.Subtract(start).TotalMilliseconds < 150
            buffer(buffer.Length - 1) = CByte(ReadByte())
            If buffer(buffer.Length - 1) = CByte(AscW(ControlChars.Cr)) Then
                Exit While
            End If
            ' Adds an empty slot for the next byte; if time runs out now, the loop ends with that
            ' zero byte last.
            ReDim Preserve buffer(buffer.Length)
        End While

        ' Reply layout is body, four hex CRC characters, carriage return: in 20 bytes the body is
        ' 0 to 14, CRC text 15 to 18.
        crc = Crc16(buffer, 0, buffer.Length - 5)
        Dim crcIndex As Integer = buffer.Length - 5
        If crc(0).ToString("X2") <> Encoding.GetString(buffer, crcIndex, 2) OrElse crc(1).ToString("X2") <> Encoding.GetString(buffer, crcIndex + 2, 2) Then
            Throw New ValidationException()
        End If
        If buffer(0) = AscW("!"c) Then
            Return Encoding.GetString(buffer.Skip(7).Take(crcIndex - 7).ToArray())
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Thrown when a binary reply carries exception code &amp;H20.
    ''' </summary>
    Public Class SerialHubNotInitializedException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Thrown for any other binary exception code.
    ''' </summary>
    Public Class SerialHubTransmitException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Thrown when a reply's CRC does not match, in either framing.
    ''' </summary>
    Public Class ValidationException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New()
        End Sub
    End Class
End Class
