Partial Public Class SerialHub

    ''' <summary>
    ''' Sends no request and parses whatever the sensor has already sent. The fields are date, time,
    ''' status, unit and value, and the last field must contain "SDA".
    ''' </summary>
    Public Function Analox_GetReadings() As GasSensor_Data
        Dim buffer
        SyncLock Me
            buffer = ReadExisting().Split(",")
        End SyncLock

        Dim data As New GasSensor_Data
        data.IsEmpty = True

        If buffer Is Nothing Then
            Return Nothing
        End If
        If Not buffer(buffer.Length - 1).Contains("SDA") Then
            Return Nothing
        End If
        If Not (buffer(2) = "OK" Or buffer(2) = "Fault") Then
            Return Nothing
        End If

        data.IsEmpty = False
        Dim dateParts = CStr(buffer(0)).Split("-"c).Concat(CStr(buffer(1)).Split(":"c)).ToArray()
        data.Date = New Date(dateParts(0), dateParts(1), dateParts(2), dateParts(3), dateParts(4), dateParts(5))
        ' "." is turned into "," before parsing with the current culture.
        data.Value1 = Double.Parse(CStr(buffer(4)).Replace(".", ","))
        data.Unit1 = buffer(3)
        Return data

    End Function
End Class
