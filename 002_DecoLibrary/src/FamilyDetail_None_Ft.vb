' Supplies a fixed set of IFamilyDetail values for one depth unit. The only per-instance input is
' the DepthUnit given to the constructor, from which the depth and speed unit strings are derived,
' and every other member returns a constant. It lists a single family table, which is also the
' only nitrox-accounted table, no table files, and empty lists for the other table categories,
' including treatment tables.
Imports System.Collections.ObjectModel
Imports App.Resources

Public Class FamilyDetail_None_Ft
    Implements IFamilyDetail
    ''' <summary>
    ''' Both unit strings come from DecoStringUtilities for the same unit, so they always agree with
    ''' DepthUnit.
    ''' </summary>
    Public Sub New(unit As DepthUnit)
        _depthunit = unit
        _depthunitstr = DecoStringUtilities.GetDepthUnitStr(unit)
        _speedunitstr = DecoStringUtilities.GetSpeedUnitStr(unit)
    End Sub

    ''' <summary>
    ''' A new one-entry list is built on each read, so a caller that changes it does not affect
    ''' later reads.
    ''' </summary>
    Public ReadOnly Property FamilyTables As List(Of String) Implements IFamilyDetail.FamilyTables
        Get
            Return New List(Of String) From {StringResources.GetString44()}
        End Get
    End Property
    ''' <summary>
    ''' Implements FamilyTableFiles with a fresh empty list on every read, so no table file is
    ''' listed for this family.
    ''' </summary>
    Friend ReadOnly Property EmptyFamilyTableList As List(Of String) Implements IFamilyDetail.FamilyTableFiles
        Get
            Return New List(Of String)
        End Get
    End Property
    Public Readonly Property DepthUnit As DepthUnit Implements IFamilyDetail.DepthUnit
    Public ReadOnly Property DepthUnitStr As String Implements IFamilyDetail.DepthUnitStr
    Public ReadOnly Property SpeedUnitStr As String Implements IFamilyDetail.SpeedUnitStr
    ''' <summary>
    ''' Descent, water ascent and chamber ascent speeds are all the same value, 60.
    ''' </summary>
    Private _descentspeed As Double = 60
    Public ReadOnly Property DescentSpeed As Double Implements IFamilyDetail.DescentSpeed
        Get
            Return _descentspeed
        End Get
    End Property

    Private _ascentspeed As Double = 60
    Public ReadOnly Property WaterAscentSpeed As Double Implements IFamilyDetail.WaterAscentSpeed
        Get
            Return _ascentspeed
        End Get
    End Property
    Private _chamberascentspeed As Double = 60
    Public ReadOnly Property ChamberAscentSpeed As Double Implements IFamilyDetail.ChamberAscentSpeed
        Get
            Return _chamberascentspeed
        End Get
    End Property

    ''' <summary>
    ''' Depth and bottom-time schedule margins are both 0.
    ''' </summary>
    Private _depthmargin As Double = 0
    Public ReadOnly Property ScheduleDepthMargin As Double Implements IFamilyDetail.ScheduleDepthMargin
        Get
            Return _depthmargin
        End Get
    End Property
    Private _timemargin As Double = 0
    Public ReadOnly Property ScheduleBottomTimeMargin As Double Implements IFamilyDetail.ScheduleBottomTimeMargin
        Get
            Return _timemargin
        End Get
    End Property

    ''' <summary>
    ''' Holds the same resource name as FamilyTables, so the one family table is also the one
    ''' nitrox-accounted table; the collection is built once per instance and returned on every
    ''' read.
    ''' </summary>
    Private _nitroxtables As New ReadOnlyCollection(Of String)({StringResources.GetString44()})
    Public ReadOnly Property NitroxAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.NitroxAccountedTables
        Get
            Return _nitroxtables
        End Get
    End Property
    ''' <summary>
    ''' Risk-factor, repetitive and multilevel lists are empty read-only collections, so a
    ''' membership test against any of them finds no table.
    ''' </summary>
    Private _riskdetailacounted As New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property RiskFactorsAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.RiskFactorsAccountedTables
        Get
            Return _riskdetailacounted
        End Get
    End Property
    Private _repetdetailacounted As New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property RepetitiveAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.RepetitiveAccountedTables
        Get
            Return _repetdetailacounted
        End Get
    End Property
    Private _multilvldetailacounted As New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property MultiLevelAccountedTables As ReadOnlyCollection(Of String) Implements IFamilyDetail.MultiLevelAccountedTables
        Get
            Return _multilvldetailacounted
        End Get
    End Property
    ''' <summary>
    ''' Safety stop depth is 10, and both stop times are 5.
    ''' </summary>
    Private _ssdepth As Double = 10
    Public ReadOnly Property SafetyStopDepth As Double Implements IFamilyDetail.SafetyStopDepth
        Get
            Return _ssdepth
        End Get
    End Property
    Private _sstime As Double = 5
    Public ReadOnly Property SafetyStopTime1 As Double Implements IFamilyDetail.SafetyStopTime1
        Get
            Return _sstime
        End Get
    End Property
    Private _ssrecttime As Double = 5
    Public ReadOnly Property SafetyStopTime2 As Double Implements IFamilyDetail.SafetyStopTime2
        Get
            Return _ssrecttime
        End Get
    End Property

    ''' <summary>
    ''' Surface-stop and custom-speed lists are empty as well.
    ''' </summary>
    Private _surfacestoptables As New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property SurfaceStopAccountedTables As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.SurfaceStopAccountedTables
        Get
            Return _surfacestoptables
        End Get
    End Property

    Private _customspeedtables As New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property CustomSpeedAccountedTables As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.CustomSpeedAccountedTables
        Get
            Return _customspeedtables
        End Get
    End Property

    Private _btincrementstable As New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property BTIncrementsAccountedTables As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.BTIncrementsAccountedTables
        Get
            Return _btincrementstable
        End Get
    End Property
    ''' <summary>
    ''' No bottom-time increment is set: the count is 0 and BTIncrementsAccountedTables is empty.
    ''' </summary>
    Private _btincrements As Integer = 0
    Public ReadOnly Property BTIncrements As Integer Implements IFamilyDetail.BTIncrements
        Get
            Return _btincrements
        End Get
    End Property

    ''' <summary>
    ''' No treatment tables are offered.
    ''' </summary>
    Private _treattables As New ReadOnlyCollection(Of String)({})
    Public ReadOnly Property TreatmentTables As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.TreatmentTables
        Get
            Return _treattables
        End Get
    End Property
End Class
