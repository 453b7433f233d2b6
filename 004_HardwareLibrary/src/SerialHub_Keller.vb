' Keller requests go through Modbus_SendReceive: &H30 initializes an address, and &H49 reads one
' channel as a float.
Imports System.IO.Ports

Partial Public Class SerialHub

    Public Function Keller_InitializeSlave(addr As UInt16) As Byte()
        Return Modbus_SendReceive({CByte(addr), &H30}, 6)
    End Function

    Public Function Keller_GetReading(addr As UInt16, chan As UInt16) As Single
        ' Reversing puts the trailing status byte first and flips the four float bytes' order for
        ' ToSingle at offset 1.
        Dim response As IEnumerable(Of Byte) = Modbus_SendReceive({CByte(addr), &H49, CByte(chan)}, 5).Reverse
        Dim statusByte As New BitArray({response(0)})
        If statusByte(chan) OrElse statusByte(7) Then
            Return Single.NaN
        Else
            Return CSng(Math.Round(BitConverter.ToSingle(response.ToArray, 1), 7))
        End If
    End Function
End Class
