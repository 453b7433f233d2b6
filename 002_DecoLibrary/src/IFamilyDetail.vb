''' <summary>
''' Settings of one table family. DiveLevel divides depth by DescentSpeed, so DescentSpeed must be
''' in depth units per unit of step Time. A zero speed gives an infinite descent time for any
''' positive depth, and that level gets a time error.
''' </summary>
Public Interface IFamilyDetail

    ''' <summary>
    ''' List of table names in the family table
    ''' </summary>
    ReadOnly Property FamilyTables As List(Of String)
    ReadOnly Property FamilyTableFiles As List(Of String)
    ''' <summary>
    ''' Depth unit of the current decompression table
    ''' </summary>
    ReadOnly Property DepthUnit As DepthUnit
    ReadOnly Property DepthUnitStr As String
    ReadOnly Property SpeedUnitStr As String
    ''' <summary>
    ''' Descent speed to plateau
    ''' </summary>
    ReadOnly Property DescentSpeed As Double
    ''' <summary>
    ''' Water ascent speed with which the deeper than 15ft (4.5m) deco stops are performed
    ''' </summary>
    ReadOnly Property WaterAscentSpeed As Double
    ''' <summary>
    ''' Chamber ascent speed
    ''' </summary>
    ReadOnly Property ChamberAscentSpeed As Double
    ''' <summary>
    ''' determines number of 7.5fsw (2.3m) increments added to the schedule depth (current dive depth)
    ''' </summary>
    ReadOnly Property ScheduleDepthMargin As Double
    ''' <summary>
    ''' determines number of 10min increments added to the schedule time (current dive bottom time)
    ''' </summary>
    ReadOnly Property ScheduleBottomTimeMargin As Double

    ''' <summary>
    ''' These collections can be read but not added to or removed from through this interface. The
    ''' list behind them may still change.
    ''' </summary>
    ReadOnly Property NitroxAccountedTables As ObjectModel.ReadOnlyCollection(Of String)
    ReadOnly Property RiskFactorsAccountedTables As ObjectModel.ReadOnlyCollection(Of String)
    ReadOnly Property RepetitiveAccountedTables As ObjectModel.ReadOnlyCollection(Of String)
    ReadOnly Property MultiLevelAccountedTables As ObjectModel.ReadOnlyCollection(Of String)

    ''' <summary>
    ''' Stopping time will be performed at SafetyStopDepth
    ''' </summary>
    ReadOnly Property SafetyStopDepth As Double

    ''' <summary>
    ''' Time to spend when leaving the deeper depth
    ''' </summary>
    ReadOnly Property SafetyStopTime1 As Double

    ''' <summary>
    ''' Time to spend when leaving the shallower depth
    ''' </summary>
    ReadOnly Property SafetyStopTime2 As Double

    ''' <summary>
    ''' Allowing of setting the somewhat 'Longer' Surface decompression time. 5-10 min, used in some tables.
    ''' </summary>

    ReadOnly Property SurfaceStopAccountedTables As ObjectModel.ReadOnlyCollection(Of String)

    ReadOnly Property CustomSpeedAccountedTables As ObjectModel.ReadOnlyCollection(Of String)

    ReadOnly Property BTIncrementsAccountedTables As ObjectModel.ReadOnlyCollection(Of String)

    ReadOnly Property BTIncrements As Integer

    ReadOnly Property TreatmentTables As ObjectModel.ReadOnlyCollection(Of String)

End Interface
