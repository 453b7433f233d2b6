''' <summary>
''' A planned dive: a profile with a schedule editor and a custom (hand-picked) schedule editor,
''' both computed from the table manager's selected table. DivePlanning and PlanningTemplate
''' derive from it and tell it when the plan starts.
''' </summary>
Public MustInherit Class Planning
    Inherits DiveProfile

    ''' <summary>
    ''' When the planned dive starts; the repetitive modifier measures the surface interval up to
    ''' it when it is given no start time of its own.
    ''' </summary>
    Protected MustOverride ReadOnly Property planningstarttime As Date

    Friend ReadOnly Property StartTime As Date
        Get
            Return planningstarttime
        End Get
    End Property

    Protected _customeditor As CustomScheduleEditor
    Public ReadOnly Property CustomEditor As CustomScheduleEditor
        Get
            Return _customeditor
        End Get
    End Property

    Friend _customisselected As Boolean = False
    ''' <summary>
    ''' True when the hand-picked schedule of CustomEditor is the one chosen for the dive.
    ''' </summary>
    Public Property CustomIsSelected As Boolean
        Get
            Return _customisselected
        End Get
        Set(value As Boolean)
            If _customisselected <> value Then
                _customisselected = value
                NotifyPropertyChanged("CustomIsSelected")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Oxygen percentage of the breathing gas (21 for air). A change recomputes the equivalent air
    ''' depth and the schedules.
    ''' </summary>
    Public Overrides Property OxygenLevel As Double
        Get
            Return _oxygenlevel
        End Get
        Set(value As Double)
            If _oxygenlevel <> value Then
                _oxygenlevel = value
                NotifyPropertyChanged("OxygenLevel")
                FirstLevel.Compute_EAD_PPO2()
                ' Forced: the multi-level targets recompute their own equivalent air depths.
                ScheduleEditor.ComputeOutputs_L1_FromFirstLevelDepth()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Switching multi-level on with no target adds one target of depth 1 and time 1, as the
    ''' constructors do.
    ''' </summary>
    Public Overrides Property MultiLevelDive As Boolean
        Get
            Return _MultiLevelDive
        End Get
        Set(value As Boolean)
            If _MultiLevelDive <> value Then
                _MultiLevelDive = value
                If _MultiLevelDive AndAlso _multilevelspecs.Count = 0 Then
                    _multilevelspecs.Add(New MultiLevel(Me, 1, 1, Double.NaN))
                End If
                NotifyPropertyChanged("MultiLevelDive")
                ScheduleEditor.ComputeOutputs_L1_FromFirstLevelDepth()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adds a level after the last multi-level target and recomputes the levels.
    ''' </summary>
    Public Function MultiLevelDive_AddTarget(depth As Double, time As Double) As MultiLevel
        Dim target As New MultiLevel(Me, depth, time, Double.NaN)
        _multilevelspecs.Add(target)
        NotifyPropertyChanged("MultiLevelDive_Targets")
        ScheduleEditor.ComputeOutputs_L3_FromMultilevelData(_multilevelspecs.Count - 1, True)
        Return target
    End Function

    ''' <summary>
    ''' Depth of the first level, in the family's depth unit.
    ''' </summary>
    Public Property PlanningDepth As Double
        Get
            Return FirstLevel.Depth
        End Get
        Set(value As Double)
            If FirstLevel.Depth <> value Then
                FirstLevel.SetDepth(value)
                FirstLevel.Compute_EAD_PPO2()
                ScheduleEditor.ComputeOutputs_L1_FromFirstLevelDepth(False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Bottom time of the first level, in minutes.
    ''' </summary>
    Public Property PlanningTime As Double
        Get
            Return FirstLevel.Time
        End Get
        Set(value As Double)
            If FirstLevel.Time <> value Then
                FirstLevel.SetTime(value)
                ScheduleEditor.ComputeOutputs_L2_FromFirstLevelBottomTime(False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Recomputes everything for the table manager's current selection: the first level's
    ''' equivalent air depth, the editor's cascade from L0 and the custom schedule.
    ''' </summary>
    Friend Sub ApplyTableChanges(sender As Object, e As EventArgs)
        FirstLevel.Compute_EAD_PPO2()
        ScheduleEditor.UpdateOutputs_L0_FromTable()
        CustomEditor.UpdateOutputSchedule_FromDepth()
    End Sub

    Friend Sub UpdateOutputsFromCustom(sender As Object, e As EventArgs)
        If CustomIsSelected Then
            NotifyPropertyChanged("CustomEditor")
        End If
    End Sub

End Class
