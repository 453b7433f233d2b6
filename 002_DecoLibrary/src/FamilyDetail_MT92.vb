' Supplies one fixed configuration through IFamilyDetail. It gives the family's table names, a
' second list of resource strings exposed as FamilyTableFiles, the depth unit and its display
' strings, speeds and schedule margins. It also gives safety-stop settings and the lists of tables
' that opt into each optional feature. Every value is set by a field initializer when the object
' is created and never changes, so members can be read in any order. Here every per-feature list
' is empty and every speed is 12 units per minute.
Imports System.Collections.ObjectModel
Imports App.Resources

Public Class FamilyDetail_MT92
    Implements IFamilyDetail

#Region "Properties"

    ''' <summary>
    ''' Builds a new sixteen-entry list on every read, so a caller that adds or removes items
    ''' changes only its own copy, and the next read starts again from the resource strings.
    ''' </summary>
    Public ReadOnly Property FamilyTables As List(Of String) Implements IFamilyDetail.FamilyTables
        Get
            Return New List(Of String) From {StringResources.GetString83(), StringResources.GetString239(), StringResources.GetString240(), StringResources.GetString241(),
                                             StringResources.GetString242(), StringResources.GetString243(), StringResources.GetString244(), StringResources.GetString245(),
                                             StringResources.GetString246(), StringResources.GetString247(), StringResources.GetString248(), StringResources.GetString249(),
                                             StringResources.GetString250(), StringResources.GetString251(), StringResources.GetString252(), StringResources.GetString253()}
        End Get
    End Property

    ''' <summary>
    ''' Declared Friend, yet it implements IFamilyDetail.FamilyTableFiles, so code outside the
    ''' assembly still reaches it through the interface; like FamilyTables, it holds sixteen entries
    ''' and is rebuilt on each read.
    ''' </summary>
    Friend ReadOnly Property GetAdditionalTables As List(Of String) Implements IFamilyDetail.FamilyTableFiles
        Get
            Return New List(Of String) From {StringResources.GetString11(), StringResources.GetString12(), StringResources.GetString13(), StringResources.GetString14(),
                                             StringResources.GetString254(), StringResources.GetString255(), StringResources.GetString256(), StringResources.GetString257(),
                                             StringResources.GetString258(), StringResources.GetString259(), StringResources.GetString260(), StringResources.GetString261(),
                                             StringResources.GetString262(), StringResources.GetString263(), StringResources.GetString264(), StringResources.GetString265()}
        End Get
    End Property

    ''' <summary>
    ''' Fixed at DepthUnit.M; no constructor overrides it, unlike the family class that takes its
    ''' unit as a constructor parameter.
    ''' </summary>
    Private ReadOnly m_DepthUnit As DepthUnit = DepthUnit.M
    ''' <summary>Depth unit "in m or feet"</summary>
    Public ReadOnly Property DepthUnit As DepthUnit Implements IFamilyDetail.DepthUnit
        Get
            Return Me.m_DepthUnit
        End Get
    End Property

    ''' <summary>
    ''' Instance field initializers run in declaration order, so m_DepthUnit already holds
    ''' DepthUnit.M when this line reads Me.DepthUnit. Moving this declaration above m_DepthUnit
    ''' would make it read the enum's zero value instead.
    ''' </summary>
    Private ReadOnly m_DepthUnitStr As String = DecoStringUtilities.GetDepthUnitStr(Me.DepthUnit)
    ''' <summary>Depth unit "in m or feet"</summary>
    Public ReadOnly Property DepthUnitStr As String Implements IFamilyDetail.DepthUnitStr
        Get
            Return Me.m_DepthUnitStr
        End Get
    End Property

    ''' <summary>
    ''' Relies on the same declaration order as m_DepthUnitStr; both strings are computed once and
    ''' cached, so they always match DepthUnit.
    ''' </summary>
    Private ReadOnly m_SpeedUnitStr As String = DecoStringUtilities.GetSpeedUnitStr(Me.DepthUnit)
    ''' <summary>Speed unit "Unit/min"</summary>
    Public ReadOnly Property SpeedUnitStr As String Implements IFamilyDetail.SpeedUnitStr
        Get
            Return Me.m_SpeedUnitStr
        End Get
    End Property

    ''' <summary>
    ''' All three speeds are 12 units per minute, so a 36-unit descent or water ascent takes 36 / 12
    ''' = 3 minutes, and a chamber ascent over the same distance takes the same time.
    ''' </summary>
    Private ReadOnly m_DescentSpeed As Double = 12
    ''' <summary>Descent speed in unit/min</summary>
    Public ReadOnly Property DescentSpeed As Double Implements IFamilyDetail.DescentSpeed
        Get
            Return Me.m_DescentSpeed
        End Get
    End Property

    Private ReadOnly m_WaterAscentSpeed As Double = 12
    ''' <summary>Ascent speed in the water in unit/min</summary>
    Public ReadOnly Property WaterAscentSpeed As Double Implements IFamilyDetail.WaterAscentSpeed
        Get
            Return Me.m_WaterAscentSpeed
        End Get
    End Property

    Private ReadOnly m_ChamberAscentSpeed As Double = 12
    ''' <summary>Ascent speed in the treatment chamber in unit/min</summary>
    Public ReadOnly Property ChamberAscentSpeed As Double Implements IFamilyDetail.ChamberAscentSpeed
        Get
            Return Me.m_ChamberAscentSpeed
        End Get
    End Property

    ''' <summary>
    ''' Both schedule margins are 0 here, so any arithmetic that adds them to a depth or bottom time
    ''' leaves that value unchanged.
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
    ''' An empty array wrapped in a ReadOnlyCollection: no table of this family is listed for nitrox
    ''' handling, and callers cannot add one through the returned collection.
    ''' </summary>
    Private ReadOnly m_NitroxAccountedTables As ReadOnlyCollection(Of String) =
        New ReadOnlyCollection(Of String)({})
    ''' <summary>OnPartialPressureOfO2UpdateCommand, each table with different %of Nitrox, dived bottom, dived with Nitrox_bottom and dived with Nitrox_deco</summary>
    Public ReadOnly Property NitroxAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.NitroxAccountedTables
        Get
            Return Me.m_NitroxAccountedTables
        End Get
    End Property

    ''' <summary>
    ''' Also empty, so no table here is listed for risk factors; the repetitive and multilevel lists
    ''' below use the same empty read-only shape.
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
    ''' Safety stop at 3 depth units, with 5 minutes for both SafetyStopTime1 and SafetyStopTime2;
    ''' the two times are separate fields, so either can change without the other.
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
    ''' Empty, so no table of this family is listed for surface stops.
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
    ''' Empty, so no table here is listed for custom speeds.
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
    ''' Zero bottom-time increment, and BTIncrementsAccountedTables above is empty as well.
    ''' </summary>
    Private ReadOnly m_BTIncrements As Integer = 0
    Public ReadOnly Property BTIncrements As Integer Implements IFamilyDetail.BTIncrements
        Get
            Return Me.m_BTIncrements
        End Get
    End Property

    ''' <summary>
    ''' No treatment tables in this family; compare the family whose TreatmentTables repeats one of
    ''' its own FamilyTables entries.
    ''' </summary>
    Private ReadOnly m_TreatmentTables As ReadOnlyCollection(Of String) =
        New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property TreatmentTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.TreatmentTables
        Get
            Return Me.m_TreatmentTables
        End Get
    End Property
#End Region

#End Region

End Class
