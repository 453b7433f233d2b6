' GasSensor_Data holds one gas reading; IsEmpty marks no data, and only SatSystems_GetReadings
' fills Value2, Unit2 and the alarm and status counts.
Partial Public Class SerialHub

    Public Structure GasSensor_Data
        Public IsEmpty As Boolean
        Public [Date] As DateTime
        Public Value1 As Double
        Public Unit1 As String
        Public Value2 As Double
        Public Unit2 As String
        Public Alarms As UInt16
        Public MutedAlarms As UInt16
        Public Statuses As UInt16
    End Structure
End Class
