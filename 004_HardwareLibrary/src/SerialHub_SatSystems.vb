' Builds ASCII requests as "*", the address in hex, then ";MD;" or ";RD;", and sends them through
' SatSystems_SendReceive, which returns the reply text or Nothing. GetReadings splits the reply on
' ";". Fields 1 and 2 each hold a number and a unit separated by a space, and the numbers parse
' with the invariant culture. A reply without ";" gives IsEmpty True, and Date is the local time
' of the read rather than a value from the device.
Partial Public Class SerialHub

    Public Function SatSystems_GetModel(addr As UInt16) As String
        Return SatSystems_SendReceive("*" + Hex$(addr) + ";MD;")
    End Function

    Public Function SatSystems_GetReadings(addr As UInt16) As GasSensor_Data
        Dim response
        SyncLock Me
            response = SatSystems_SendReceive("*" + Hex$(addr) + ";RD;").Split(";")
        End SyncLock
        Dim data As New GasSensor_Data
        data.IsEmpty = response.Length <= 1
        If data.IsEmpty Then Return data
        Dim part1 = response(1).Split(" ")
        Dim part2 = response(2).Split(" ")
        data.Date = DateTime.Now
        data.Value1 = Double.Parse(CStr(part1(0)), Globalization.CultureInfo.InvariantCulture)
        data.Unit1 = CStr(part1(1))
        data.Value2 = Double.Parse(CStr(part2(0)), Globalization.CultureInfo.InvariantCulture)
        data.Unit2 = CStr(part2(1))
        ' When the second-to-last field contains "M", its number is MutedAlarms and Alarms comes
        ' from the third-to-last field. Otherwise Alarms is the second-to-last field and MutedAlarms is 0.
        data.Alarms = CUShort(If(response(response.Length - 2).Contains("M"), response(response.Length - 3).Split(" ")(0), response(response.Length - 2).Split(" ")(0)))
        data.MutedAlarms = CUShort(If(response(response.Length - 2).Contains("M"), response(response.Length - 2).Split(" ")(0), Nothing))
        data.Statuses = CUShort(response(response.Length - 1).Split(" ")(0))

        Return data
    End Function

End Class
