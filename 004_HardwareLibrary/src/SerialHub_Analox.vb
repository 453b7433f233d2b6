Partial Public Class SerialHub

    ''' <summary>
    ''' Sends no request and parses whatever the sensor has already sent. The fields are date, time,
    ''' status, unit and value, and the last field must contain "SDA".
    ''' </summary>
    Public Function Analox_GetReadings() As GasSensor_Data
        Dim buffer
        SyncLock Me
            ' Parses the last complete line, so a line cut short by an earlier read is skipped.
            Dim lines = ReadPending().Split(ControlChars.Lf)
            buffer = lines(Math.Max(0, lines.Length - 2)).Split(",")
        End SyncLock

        Dim data As New GasSensor_Data
        data.IsEmpty = True

        If buffer Is Nothing Then
            Return data
        End If
        If Not buffer(buffer.Length - 1).Contains("SDA") Then
            Return data
        End If
        If Not (buffer(2) = "OK" Or buffer(2) = "Fault") Then
            Return data
        End If

        data.IsEmpty = False
        Dim dateParts = CStr(buffer(0)).Split("-"c).Concat(CStr(buffer(1)).Split(":"c)).ToArray()
        data.Date = New Date(dateParts(0), dateParts(1), dateParts(2), dateParts(3), dateParts(4), dateParts(5))
        ' The sensor writes the value with ".", whatever the culture.
        data.Value1 = Double.Parse(CStr(buffer(4)), Globalization.CultureInfo.InvariantCulture)
        data.Unit1 = buffer(3)
        Return data

    End Function
End Class
