' Supplies an IFamilyDetail configuration whose depth unit is chosen by the caller, with one
' family table, no table files, and fixed speeds, margins and safety-stop values. The constructor
' stores the unit and derives both display strings from it, so all three stay consistent. Every
' other value comes from a field initializer, and nothing changes after construction. The single
' family table is also the only entry in NitroxAccountedTables, while every other per-feature list
' is empty.
Imports System.Collections.ObjectModel
Imports App.Resources

Public Class FamilyDetail_None_M
    Implements IFamilyDetail

#Region "Properties"

    ''' <summary>
    ''' Order matters here: m_DepthUnit must be assigned first, because the next two lines read it
    ''' through DepthUnit and would otherwise see the enum's zero value. These ReadOnly fields have
    ''' no initializers and can be assigned only in the constructor.
    ''' </summary>
    Public Sub New(unit As DepthUnit)

        Me.m_DepthUnit = unit
        Me.m_DepthUnitStr = DecoStringUtilities.GetDepthUnitStr(Me.DepthUnit)
        Me.m_SpeedUnitStr = DecoStringUtilities.GetSpeedUnitStr(Me.DepthUnit)

    End Sub

    Public ReadOnly Property FamilyTables As List(Of String) Implements IFamilyDetail.FamilyTables
        Get
            ' Builds a new one-entry list on every read; the same resource string is the sole
            ' entry of m_NitroxAccountedTables below.
            Return New List(Of String) From {StringResources.GetString44()}
        End Get
    End Property

    ''' <summary>
    ''' Declared Friend but reachable as IFamilyDetail.FamilyTableFiles; it returns a new empty list
    ''' each time, so callers that iterate it do nothing, and anything they add is gone on the next
    ''' read.
    ''' </summary>
    Friend ReadOnly Property GetAdditionalTables As List(Of String) Implements IFamilyDetail.FamilyTableFiles
        Get
            Return New List(Of String)
        End Get
    End Property

    ''' <summary>
    ''' No initializer: the value comes only from the constructor parameter.
    ''' </summary>
    Private ReadOnly m_DepthUnit As DepthUnit
    ''' <summary>Depth unit "in m or feet"</summary>
    Public ReadOnly Property DepthUnit As DepthUnit Implements IFamilyDetail.DepthUnit
        Get
            Return Me.m_DepthUnit
        End Get
    End Property

    Private ReadOnly m_DepthUnitStr As String
    ''' <summary>Depth unit "in m or feet"</summary>
    Public ReadOnly Property DepthUnitStr As String Implements IFamilyDetail.DepthUnitStr
        Get
            Return Me.m_DepthUnitStr
        End Get
    End Property

    Private ReadOnly m_SpeedUnitStr As String
    ''' <summary>Speed unit "Unit/min"</summary>
    Public ReadOnly Property SpeedUnitStr As String Implements IFamilyDetail.SpeedUnitStr
        Get
            Return Me.m_SpeedUnitStr
        End Get
    End Property

    ''' <summary>
    ''' Descent and water ascent run at 20 units per minute, so a 30-unit ascent takes 30 / 20 = 1.5
    ''' minutes. The chamber ascent runs at half that rate, 10 units per minute, so the same 30
    ''' units take 3 minutes.
    ''' </summary>
    Private ReadOnly m_DescentSpeed As Double = 20
    ''' <summary>Descent speed in unit/min</summary>
    Public ReadOnly Property DescentSpeed As Double Implements IFamilyDetail.DescentSpeed
        Get
            Return Me.m_DescentSpeed
        End Get
    End Property

    Private ReadOnly m_WaterAscentSpeed As Double = 20
    ''' <summary>Ascent speed in the water in unit/min</summary>
    Public ReadOnly Property WaterAscentSpeed As Double Implements IFamilyDetail.WaterAscentSpeed
        Get
            Return Me.m_WaterAscentSpeed
        End Get
    End Property

    Private ReadOnly m_ChamberAscentSpeed As Double = 10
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
    ''' Holds the same resource string as FamilyTables, so the family's only table is also the one
    ''' listed for nitrox handling.
    ''' </summary>
    Private ReadOnly m_NitroxAccountedTables As ReadOnlyCollection(Of String) =
       New ReadOnlyCollection(Of String)({StringResources.GetString44()})
    ''' <summary>OnPartialPressureOfO2UpdateCommand, each table with different %of Nitrox, dived bottom, dived with Nitrox_bottom and dived with Nitrox_deco</summary>
    Public ReadOnly Property NitroxAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.NitroxAccountedTables
        Get
            Return Me.m_NitroxAccountedTables
        End Get
    End Property

    ''' <summary>
    ''' Empty, so no table is listed for risk factors; the repetitive and multilevel lists below are
    ''' empty in the same way.
    ''' </summary>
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
    ''' Safety stop at 3 depth units for 5 and 5 minutes. These constants do not depend on the
    ''' constructor's unit, so the same numbers apply whichever unit was passed in.
    ''' </summary>
    Private ReadOnly m_SafetyStopDepth As Double = 3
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

    ''' <summary>
    ''' Empty: no table is listed for custom speeds.
    ''' </summary>
    Private ReadOnly m_CustomSpeedAccountedTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property CustomSpeedAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.CustomSpeedAccountedTables
        Get
            Return Me.m_CustomSpeedAccountedTables
        End Get
    End Property

    Private ReadOnly m_BTIncrementsAccountedTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property BTIncrementsAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.BTIncrementsAccountedTables
        Get
            Return Me.m_BTIncrementsAccountedTables
        End Get
    End Property

    ''' <summary>
    ''' Zero, and no table is listed in BTIncrementsAccountedTables either.
    ''' </summary>
    Private ReadOnly m_BTIncrements As Integer = 0
    Public ReadOnly Property BTIncrements As Integer Implements IFamilyDetail.BTIncrements
        Get
            Return Me.m_BTIncrements
        End Get
    End Property

    ''' <summary>
    ''' No treatment tables for this family.
    ''' </summary>
    Private ReadOnly m_TreatmentTables As ReadOnlyCollection(Of String) = New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property TreatmentTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.TreatmentTables
        Get
            Return Me.m_TreatmentTables
        End Get
    End Property
#End Region

#End Region

End Class
