' Value records for a gas analyzer reading and a thickness gauge reading. The gas analyzer record
' holds four value and unit pairs plus 16-bit alarm, muted-alarm and status fields. The thickness
' gauge record holds a serial number and one value. Both also carry IsEmpty, Address and Status.
Namespace SensorsLibrary

#Region "GasAnalyzer"

Friend Structure GasAnalyzer_Data
    Friend [Date] As Date
    Friend Value1 As Double
    Friend Unit1 As String
    Friend Value2 As Double
    Friend Unit2 As String
    Friend Value3 As Double
    Friend Unit3 As String
    Friend Value4 As Double
    Friend Unit4 As String
    Friend Alarms As UShort
    Friend MutedAlarms As UShort
    Friend Statuses As UShort
    Public IsEmpty As Boolean, Address As Integer, Status As String
End Structure

#End Region

#Region "ThicknessGauge"

Friend Structure ThicknessGauge_Data
    Public [Date] As Date
    Public Serial As Integer
    Public Value As Double
    Public IsEmpty As Boolean, Address As Integer, Status As String
End Structure

#End Region

End Namespace
