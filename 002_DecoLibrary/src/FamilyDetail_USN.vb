' Supplies a fixed IFamilyDetail configuration using DepthUnit.FSW. It gives three family tables
' with three table-file entries, separate descent, water-ascent and chamber-ascent speeds, zero
' margins and a safety stop at 10 depth units. All values are set by field initializers at
' creation and never change. The GetString266 family table is also the only treatment table, and
' every other per-feature list is empty.
Imports System.Collections.ObjectModel
Imports App.Resources

Public Class FamilyDetail_USN
    Implements IFamilyDetail

#Region "Properties"

    ''' <summary>
    ''' Builds a new three-entry list on every read; its last entry is the same resource string that
    ''' m_TreatmentTables holds.
    ''' </summary>
    Public ReadOnly Property FamilyTables As List(Of String) Implements IFamilyDetail.FamilyTables
        Get
            Return New List(Of String) From {StringResources.GetString267(), StringResources.GetString268(), StringResources.GetString266()}
        End Get
    End Property

    ''' <summary>
    ''' Declared Friend but reachable as IFamilyDetail.FamilyTableFiles; it also has three entries
    ''' and is rebuilt on each read.
    ''' </summary>
    Friend ReadOnly Property GetAdditionalTables As List(Of String) Implements IFamilyDetail.FamilyTableFiles
        Get
            Return New List(Of String) From {StringResources.GetString31(), StringResources.GetString32(), StringResources.GetString33()}
        End Get
    End Property

    ''' <summary>
    ''' Fixed at DepthUnit.FSW; both unit strings below are derived from it.
    ''' </summary>
    Private ReadOnly m_DepthUnit As DepthUnit = DepthUnit.FSW
    ''' <summary>Depth unit "in m or feet"</summary>
    Public ReadOnly Property DepthUnit As DepthUnit Implements IFamilyDetail.DepthUnit
        Get
            Return Me.m_DepthUnit
        End Get
    End Property

    ''' <summary>
    ''' Field initializers run in declaration order, so DepthUnit is already FSW when this line and
    ''' m_SpeedUnitStr read it. Declaring either of them above m_DepthUnit would make it read the
    ''' enum's zero value instead.
    ''' </summary>
    Private ReadOnly m_DepthUnitStr As String = DecoStringUtilities.GetDepthUnitStr(Me.DepthUnit)
    ''' <summary>Depth unit "in m or feet"</summary>
    Public ReadOnly Property DepthUnitStr As String Implements IFamilyDetail.DepthUnitStr
        Get
            Return Me.m_DepthUnitStr
        End Get
    End Property

    Private ReadOnly m_SpeedUnitStr As String = DecoStringUtilities.GetSpeedUnitStr(Me.DepthUnit)
    ''' <summary>Speed unit "Unit/min"</summary>
    Public ReadOnly Property SpeedUnitStr As String Implements IFamilyDetail.SpeedUnitStr
        Get
            Return Me.m_SpeedUnitStr
        End Get
    End Property

    ''' <summary>
    ''' Descent at 60 units per minute: a 120-unit descent takes 120 / 60 = 2 minutes.
    ''' </summary>
    Private ReadOnly m_DescentSpeed As Double = 60
    ''' <summary>Descent speed in unit/min</summary>
    Public ReadOnly Property DescentSpeed As Double Implements IFamilyDetail.DescentSpeed
        Get
            Return Me.m_DescentSpeed
        End Get
    End Property

    ''' <summary>
    ''' Water ascent runs at half the descent rate, so the same 120 units take 120 / 30 = 4 minutes.
    ''' </summary>
    Private ReadOnly m_WaterAscentSpeed As Double = 30
    ''' <summary>Ascent speed in the water in unit/min</summary>
    Public ReadOnly Property WaterAscentSpeed As Double Implements IFamilyDetail.WaterAscentSpeed
        Get
            Return Me.m_WaterAscentSpeed
        End Get
    End Property

    ''' <summary>
    ''' Chamber ascent, at 40 units per minute, is faster than the water ascent: 120 units take 120
    ''' / 40 = 3 minutes.
    ''' </summary>
    Private ReadOnly m_ChamberAscentSpeed As Double = 40
    ''' <summary>Ascent speed in the treatment chamber in unit/min</summary>
    Public ReadOnly Property ChamberAscentSpeed As Double Implements IFamilyDetail.ChamberAscentSpeed
        Get
            Return Me.m_ChamberAscentSpeed
        End Get
    End Property

    ''' <summary>
    ''' Zero margins, so any arithmetic that adds them to a depth or bottom time leaves that value
    ''' unchanged.
    ''' </summary>
    Private ReadOnly m_ScheduleDepthMargin As Double = 0
    Public ReadOnly Property ScheduleDepthMargin As Double Implements IFamilyDetail.ScheduleDepthMargin
        Get
            Return Me.m_ScheduleDepthMargin
        End Get
    End Property

    Private ReadOnly m_ScheduleBottomTimeMargin As Double = 0
    Public ReadOnly Property ScheduleBottomTimeMargin As Double Implements IFamilyDetail.ScheduleBottomTimeMargin
        Get
            Return Me.m_ScheduleBottomTimeMargin
        End Get
    End Property

    ''' <summary>
    ''' Empty, like the risk-factor, repetitive, multilevel, surface-stop, custom-speed and
    ''' increment lists below: no table of this family is listed for those features.
    ''' </summary>
    Private ReadOnly m_NitroxAccountedTables As ReadOnlyCollection(Of String) =
        New ReadOnlyCollection(Of String)({})
    ''' <summary>OnPartialPressureOfO2UpdateCommand, each table with different %of Nitrox, dived bottom, dived with Nitrox_bottom and dived with Nitrox_deco</summary>
    Public ReadOnly Property NitroxAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.NitroxAccountedTables
        Get
            Return Me.m_NitroxAccountedTables
        End Get
    End Property

    Private ReadOnly m_RiskFactorsAccountedTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    ''' <summary>tables where on choosing risk factor the deco changes</summary>
    Public ReadOnly Property RiskFactorsAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.RiskFactorsAccountedTables
        Get
            Return Me.m_RiskFactorsAccountedTables
        End Get
    End Property

    Private ReadOnly m_RepetitiveAccountedTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    ''' <summary>OnRepetitiveDiveUpdateCommand, multiple dive tables given earlier dive with given surface interval</summary>
    Public ReadOnly Property RepetitiveAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.RepetitiveAccountedTables
        Get
            Return Me.m_RepetitiveAccountedTables
        End Get
    End Property

    Private ReadOnly m_MultiLevelAccountedTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    ''' <summary>OnMultiLevelStartupCommandHandler, manage inner multilevel input conditions</summary>
    Public ReadOnly Property MultiLevelAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.MultiLevelAccountedTables
        Get
            Return Me.m_MultiLevelAccountedTables
        End Get
    End Property

#Region "Surface Interval Software Related"
    ''' <summary>
    ''' Safety stop at 10 depth units, against 3 in the other two families, with 5 minutes for each
    ''' of the two stop times.
    ''' </summary>
    Private ReadOnly m_SafetyStopDepth As Double = 10
    Public ReadOnly Property SafetyStopDepth As Double Implements IFamilyDetail.SafetyStopDepth
        Get
            Return Me.m_SafetyStopDepth
        End Get
    End Property

    Private ReadOnly m_SafetyStopTime1 As Double = 5
    Public ReadOnly Property SafetyStopTime1 As Double Implements IFamilyDetail.SafetyStopTime1
        Get
            Return Me.m_SafetyStopTime1
        End Get
    End Property

    Private ReadOnly m_SafetyStopTime2 As Double = 5
    Public ReadOnly Property SafetyStopTime2 As Double Implements IFamilyDetail.SafetyStopTime2
        Get
            Return Me.m_SafetyStopTime2
        End Get
    End Property

    ''' <summary>
    ''' Empty: no table is listed for surface stops.
    ''' </summary>
    Private ReadOnly m_SurfaceStopAccountedTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property SurfaceStopAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.SurfaceStopAccountedTables
        Get
            Return Me.m_SurfaceStopAccountedTables
        End Get
    End Property
#End Region

#Region "Decompression Navigator related"

    Private ReadOnly m_CustomSpeedAccountedTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property CustomSpeedAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.CustomSpeedAccountedTables
        Get
            Return Me.m_CustomSpeedAccountedTables
        End Get
    End Property

    ''' <summary>
    ''' Empty, and the increment below is zero, so no table here is listed for bottom-time
    ''' increments.
    ''' </summary>
    Private ReadOnly m_BTIncrementsAccountedTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property BTIncrementsAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.BTIncrementsAccountedTables
        Get
            Return Me.m_BTIncrementsAccountedTables
        End Get
    End Property

    Private ReadOnly m_BTIncrements As Integer = 0
    Public ReadOnly Property BTIncrements As Integer Implements IFamilyDetail.BTIncrements
        Get
            Return Me.m_BTIncrements
        End Get
    End Property

    ''' <summary>
    ''' The only non-empty per-feature list in this class: the GetString266 table, which also
    ''' appears in FamilyTables, is its one treatment table.
    ''' </summary>
    Private ReadOnly m_TreatmentTables As ReadOnlyCollection(Of String) =
        New ReadOnlyCollection(Of String)({StringResources.GetString266()})
    Public ReadOnly Property TreatmentTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.TreatmentTables
        Get
            Return Me.m_TreatmentTables
        End Get
    End Property
#End Region

#End Region

End Class
