Imports System.Xml

''' <summary>
''' A dive: its table manager, shared with its plan, the last dive and the diver's risk factors
''' that its plans take into account, and its plan (DivePlanning), made from a template or loaded
''' from XML. Its own ScheduleEditor holds the options that templates made from the dive copy.
''' </summary>
Public Class Dive
    Inherits DiveProfile

    Friend _lastdive As RepetitiveDiveData
    Friend _riskfactors As DiverRiskFactorData
    Private _planning As DivePlanning

    Public Sub New(family As TableFamily, unit As DepthUnit, Optional table As String = "", Optional lastdive As RepetitiveDiveData = Nothing, Optional riskfactors As DiverRiskFactorData = Nothing)
        _decotablemanager = New DecoTableManager(family, unit, table)
        _scheduleeditor = New ScheduleEditor(Me)
        _lastdive = lastdive
        _riskfactors = riskfactors
    End Sub

    Public Overrides Property OxygenLevel As Double
        Get
            Return _oxygenlevel
        End Get
        Set(value As Double)
            _oxygenlevel = value
            NotifyPropertyChanged("OxygenLevel")
        End Set
    End Property

    Public Overrides Property MultiLevelDive As Boolean
        Get
            Return _MultiLevelDive
        End Get
        Set(value As Boolean)
            _MultiLevelDive = value
            NotifyPropertyChanged("MultiLevelDive")
        End Set
    End Property

    Public Property DiveIsStarted As Boolean
    Public Property DiveStartedTime As Date

    Public ReadOnly Property Planning As DivePlanning
        Get
            Return _planning
        End Get
    End Property

    ''' <summary>
    ''' Plans the dive from a template: a first plan is created, a later one takes the template's
    ''' settings and is recomputed.
    ''' </summary>
    Public Sub PlanFrom(template As PlanningTemplate)
        If _planning Is Nothing Then
            _planning = New DivePlanning(Me, template, _lastdive, DiveStartedTime, _riskfactors)
        Else
            _planning.CopyFromTemplate(template, _lastdive, DiveStartedTime, _riskfactors)
            _planning.ApplyTableChanges(Nothing, Nothing)
        End If
        NotifyPropertyChanged("Planning")
    End Sub

    ''' <summary>
    ''' Replaces the plan by one loaded from XML; the old plan no longer follows the table
    ''' selection.
    ''' </summary>
    Public Sub LoadPlanning(node As XmlNode)
        If _planning IsNot Nothing Then
            DecoTableManager.RemoveHandler_OnSelectionChanged(AddressOf _planning.ApplyTableChanges)
        End If
        _planning = New DivePlanning(Me, node)
        NotifyPropertyChanged("Planning")
    End Sub

End Class
