' Maintains the decompression schedules of one dive profile. It reads a first-level schedule from
' the current deco table using the first level's equivalent air depth and bottom time. From that
' it derives an output schedule and an adjusted output schedule, which account for repetitive
' penalties, slow ascent, extra bottom-time increments and optional safety or surface stops.
' Control runs as a cascade: UpdateOutputs_L0_FromTable resets state and calls RecalculateSchedule
' (depth row), then RecalculateBottomTime (time row), then UpdateMultiLevelSchedules (multi-level
' targets), and finally UpdateScheduleOutputsFromTable, which builds the outputs and raises
' ScheduleComputed. A stage that meets an error sets a flag and message, refreshes first-level
' timings, raises ScheduleComputed and ends the pass, and families at or above Workman get
' placeholder schedules without table lookups.
Imports System.Collections.ObjectModel
Imports System.Xml
Imports App.Resources
Imports DataStorageLibrary
Imports DiveDecompression

''' <summary>
''' Editor owned by one DiveProfile. State changes are announced through NotifyPropertyChanged with
''' names taken from StringResources, and the end of each recalculation pass is announced through
''' ScheduleComputed.
''' </summary>
Public Class ScheduleEditor
    Inherits ObservableObject
    Implements IXmlObject

#Region "Private"
    ''' <summary>
    ''' Set once in the constructor; supplies the first level, the multi-level targets and the
    ''' DecoTableManager that every lookup goes through.
    ''' </summary>
    Private _diveProfile As DiveProfile
    ''' <summary>
    ''' Both modifiers are built with a reference to this editor, so their computations can read
    ''' back the editor's settings and profile.
    ''' </summary>
    Private repetitiveModifier As ScheduleModifier_Repetitive
    Private riskFactorModifier As ScheduleModifier_RiskFactors
    ''' <summary>
    ''' UpdateBottomTimeIncrements raises this to its computed minimum but never lowers a larger
    ''' value already set; it is forced to 0 only when the table manager disallows increments.
    ''' </summary>
    Private _additionalBottomTimeIncrements As Integer = 0 '       Represents the number of bottom time increments added beyond those strictly necessary.
    Private _includeSafetyStop As Boolean = False '   Represents if a safety stop should be added
    Private _addSurfaceStop As Boolean = False '   Represents if a surface stop should be added
    Private _customAscentSpeed As Boolean = False '   Represents if a custom ascent speed should be taken into consideration.
    ''' <summary>
    ''' NaN means no custom value has been stored; the CustomAscentSpeedValue getter and setter fall
    ''' back to the family's water ascent speed in that case.
    ''' </summary>
    Private _customAscentSpeedValue As Double = Double.NaN '   Represents the custom ascent speed.
    ''' <summary>
    ''' Rebuilt from scratch in UpdateMultiLevelSchedules and holds, in target order, only the
    ''' targets whose IsAccounted is true.
    ''' </summary>
    Private ReadOnly multiLevelValidLevels As List(Of MultiLevel) = New List(Of MultiLevel)     'A recapitulative of all accounted multi-level targets
    ''' <summary>
    ''' Cleared at the start of every UpdateBottomTimeIncrements call and on a full reset, so it
    ''' only describes the latest pass.
    ''' </summary>
    Private ReadOnly _recommendations As List(Of String) = New List(Of String)    'A recapitulative of all recommendation information
    ''' <summary>
    ''' Table result for the first level alone, before the slow-ascent penalty, increments or
    ''' optional stops are applied; the output schedules and multi-level targets are seeded from it.
    ''' </summary>
    Private ReadOnly _firstLevelSchedule As DecoSchedule = New DecoSchedule
    ''' <summary>
    ''' Output schedule looked up with the penalized bottom time but with no extra increments and no
    ''' optional stops.
    ''' </summary>
    Private ReadOnly _outputSchedule As DecoSchedule = New DecoSchedule
    ''' <summary>
    ''' Variant of the output schedule that adds the extra bottom-time increments and the selected
    ''' safety or surface stop; when none of those apply it is a plain copy of the output schedule.
    ''' </summary>
    Private ReadOnly outputScheduleAdjusted As DecoSchedule = New DecoSchedule

    Private _recommendedSafetyStop As Boolean 'Represents if a safety stop is recommended
    Private slowAscentPenalty As Double      'Represents the time difference required for ascent at speed below threshold.  Usually 0 if ascending a speed exceeding threshold.
    ''' <summary>
    ''' Effective (or multi-level bottom-target) bottom time plus slowAscentPenalty; this is the
    ''' time used for both output row lookups.
    ''' </summary>
    Private _penalizedBottomTime As Double

    ''' <summary>
    ''' Depth, bottom-time and output-schedule errors feed EditorError; the multi-level, nitrox and
    ''' archived-table flags are warnings and do not stop the computation.
    ''' </summary>
    Private _depthError As Boolean
    Private _bottomTimeError As Boolean
    Private _outputSchedError As Boolean
    Private _multiLevelWarning As Boolean
    Private _nitroxWarning As Boolean
    Private _archivedTableWarning As Boolean
    Private _depthErrorMessage As String
    Private _bottomTimeErrorMessage As String
    Private _outputSchedErrorMessage As String
    Private _multiLevelWarningMessage As String
    Private _nitroxWarningMessage As String
    Private _archivedTableWarningMessage As String

    ''' <summary>
    ''' Passed as the last argument to SelectCandidate and then used as the exclusive lower end of
    ''' the currently selected depth row; NaN forces a fresh depth lookup on the next pass.
    ''' </summary>
    Private previousDepthLimit As Double = Double.NaN
    ''' <summary>
    ''' Works like previousDepthLimit for the bottom-time row chosen by SelectRowCandidate in
    ''' ComputeSchedule; reset to NaN by ResetScheduleLimits_Complete.
    ''' </summary>
    Private previousBottomTimeLimit As Double = Double.NaN '   Represents the last computed bottom time value

    ''' <summary>
    ''' Set only by LoadFromXmlNode, and only to report a missing parent node.
    ''' </summary>
    Private _xmlLoadingFailed As Boolean
#End Region

#Region "ShadowedProperties"
    ''' <summary>
    ''' Raised at the end of every branch of the cascade, whether the pass completed or stopped on
    ''' an error, and also when a setter reruns only the output stage.
    ''' </summary>
    Public Event ScheduleComputed As EventHandler

#Region "DiveProfile properties"
    Friend Function GetDiveProfile() As DiveProfile
        Return _diveProfile
    End Function

    ''' <summary>
    ''' Read through DecoTableManager on each access rather than cached, so a change of selected
    ''' table is picked up by the next recalculation.
    ''' </summary>
    Private ReadOnly Property DecoTable As DecoSchedule2
        Get
            Return GetDiveProfile().DecoTableManager.CurrentDataSet
        End Get
    End Property

    Private ReadOnly Property CurrentFamilyDetail As IFamilyDetail
        Get
            Return GetDiveProfile().DecoTableManager.FamilyDetail
        End Get
    End Property

    ''' <summary>
    ''' Families are compared ordinally; any value at or above Workman is treated here as having no
    ''' tabulated schedule.
    ''' </summary>
    Private ReadOnly Property CurrentFamily As TableFamily
        Get
            Return GetDiveProfile().DecoTableManager.Family
        End Get
    End Property
#End Region

#End Region

#Region "New, Public Read-only properties"
    ''' <summary>
    ''' The modifiers are created after _diveProfile is assigned, so anything they read through this
    ''' editor already sees the profile.
    ''' </summary>
    Friend Sub New(ByVal RelativeDive As DiveProfile)
        _diveProfile = RelativeDive
        repetitiveModifier = New ScheduleModifier_Repetitive(Me)
        riskFactorModifier = New ScheduleModifier_RiskFactors(Me)
    End Sub

    ''' <summary>
    ''' Copies settings straight into the backing fields, bypassing the setters, so no recalculation
    ''' or property notification is triggered; the caller's new repetitive and risk-factor data is
    ''' handed to the modifiers in both branches.
    ''' </summary>
    Friend Sub CopyFrom(ByVal objToCopy As ScheduleEditor, ByVal NewRepetitiveData As RepetitiveDiveData, ByVal DiveProfileDate As Date, ByVal NewRiskFactorData As DiverRiskFactorData)
        If objToCopy IsNot Nothing Then
            _additionalBottomTimeIncrements = objToCopy.AdditionalBottomTimeIncrements
            _includeSafetyStop = objToCopy.IncludeSafetyStop
            _addSurfaceStop = objToCopy.AddSurfaceStop
            _customAscentSpeed = objToCopy.CustomAscentSpeed
            _customAscentSpeedValue = objToCopy.CustomAscentSpeedValue

            ModRepetitive.CopyFrom(objToCopy.ModRepetitive, NewRepetitiveData, DiveProfileDate)
            ModRiskFactors.CopyFrom(objToCopy.ModRiskFactors, NewRiskFactorData)

        Else
            ' With no source editor the modifiers still receive the new repetitive data, profile
            ' date and risk-factor data, only without prior settings to copy.
            ModRepetitive.CopyFrom(Nothing, NewRepetitiveData, DiveProfileDate)
            ModRiskFactors.CopyFrom(Nothing, NewRiskFactorData)
        End If
    End Sub

    Public ReadOnly Property ModRepetitive As ScheduleModifier_Repetitive
        Get
            Return repetitiveModifier
        End Get
    End Property

    Public ReadOnly Property ModRiskFactors As ScheduleModifier_RiskFactors
        Get
            Return riskFactorModifier
        End Get
    End Property

    Public Property AdditionalBottomTimeIncrements As Integer
        Get
            Return _additionalBottomTimeIncrements
        End Get
        Set(value As Integer)
            If _additionalBottomTimeIncrements <> value Then
                _additionalBottomTimeIncrements = value
                ' Increments only affect the output lookups, so only the last stage of the cascade
                ' is rerun rather than the depth and bottom-time lookups.
                UpdateScheduleOutputsFromTable()

                NotifyPropertyChanged(StringResources.GetString113())
            End If
        End Set
    End Property

    Public Property IncludeSafetyStop As Boolean
        Get
            Return _includeSafetyStop
        End Get
        Set(value As Boolean)
            If _includeSafetyStop <> value Then
                _includeSafetyStop = value

                ' For tableless families the safety step lives in the first-level schedule built
                ' by DisplayEmptyBottomTimeSchedule, so the whole cascade must rerun; for table
                ' families the stop only affects the adjusted output.
                If CurrentFamily >= TableFamily.Workman Then
                    RecalculateSchedule(True)
                Else
                    UpdateScheduleOutputsFromTable()
                End If
                ' When a Planning profile has its custom editor selected, that editor is also
                ' fully recomputed so it sees the changed stop selection.
                If TypeOf GetDiveProfile() Is Planning Then
                    Dim PlanningProfile As Planning = DirectCast(GetDiveProfile(), Planning)
                    If PlanningProfile.CustomIsSelected Then PlanningProfile.CustomEditor.UpdateOutputs_L0_FromTable()
                End If

                NotifyPropertyChanged(StringResources.GetString114())
            End If
        End Set
    End Property

    Public Property AddSurfaceStop As Boolean
        Get
            ' The stored value is masked rather than cleared when the table manager disallows
            ' surface stops, so it reappears if a later table allows them.
            If GetDiveProfile().DecoTableManager.SurfaceStopAllowed Then
                Return _addSurfaceStop
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If _addSurfaceStop <> value Then
                _addSurfaceStop = value

                UpdateScheduleOutputsFromTable()
                If TypeOf GetDiveProfile() Is Planning Then
                    Dim PlanningProfile As Planning = DirectCast(GetDiveProfile(), Planning)
                    If PlanningProfile.CustomIsSelected Then PlanningProfile.CustomEditor.UpdateOutputs_L0_FromTable()
                End If

                NotifyPropertyChanged(StringResources.GetString115())
            End If
        End Set
    End Property

    Public Property CustomAscentSpeed As Boolean
        Get
            If GetDiveProfile().DecoTableManager.CustomSpeedAllowed Then
                Return _customAscentSpeed
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' When custom speeds are disallowed, any assignment ends with the flag false; a change
            ' is recorded only if the flag actually flips.
            Dim ValueChanged As Boolean = False

            If GetDiveProfile().DecoTableManager.CustomSpeedAllowed Then
                If _customAscentSpeed <> value Then
                    _customAscentSpeed = value
                    ValueChanged = True
                End If
            Else
                If _customAscentSpeed Then
                    _customAscentSpeed = False
                    ValueChanged = True
                End If
            End If

            If ValueChanged Then
                If _customAscentSpeed = False Then
                    ' Turning the custom speed off also resets the stored value to the family's
                    ' water ascent speed, so a later re-enable starts from the default.
                    _customAscentSpeedValue = CurrentFamilyDetail.WaterAscentSpeed
                    NotifyPropertyChanged(StringResources.GetString116())
                End If

                UpdateScheduleOutputsFromTable()
            End If
            NotifyPropertyChanged(StringResources.GetString117())
        End Set
    End Property

    Public Property CustomAscentSpeedValue As Double
        Get
            ' Callers always get a usable speed: the stored custom value only while the custom
            ' flag is effectively on, otherwise the family default.
            If CustomAscentSpeed = True Then
                Return _customAscentSpeedValue
            Else
                Return CurrentFamilyDetail.WaterAscentSpeed
            End If
        End Get
        Set(value As Double)
            Dim UpdatedValue As Double

            ' A NaN assignment is stored as the family's water ascent speed, so the backing field
            ' only stays NaN until the first assignment.
            If Double.IsNaN(value) Then
                UpdatedValue = CurrentFamilyDetail.WaterAscentSpeed
            Else
                UpdatedValue = value
            End If

            If _customAscentSpeedValue <> UpdatedValue Then
                _customAscentSpeedValue = UpdatedValue
                ' Outputs are recomputed only when the custom speed is in use, because otherwise
                ' the value has no effect on any schedule.
                If CustomAscentSpeed Then UpdateScheduleOutputsFromTable()
                NotifyPropertyChanged(StringResources.GetString116())
            End If
        End Set
    End Property


    ''' <summary>
    ''' The three schedule objects are created once and updated in place, never replaced, so
    ''' references held by callers stay current.
    ''' </summary>
    Public ReadOnly Property FirstLevelSchedule As DecoSchedule
        Get
            Return _firstLevelSchedule
        End Get
    End Property

    Public ReadOnly Property OutputSchedule As DecoSchedule
        Get
            Return _outputSchedule
        End Get
    End Property

    Public ReadOnly Property OutputSchedule_Adjusted As DecoSchedule
        Get
            Return outputScheduleAdjusted
        End Get
    End Property

#End Region

#Region "Output Properties"

#Region "Schedule Pre-computations"
    Public ReadOnly Property RecommendedSafetyStop As Boolean
        Get
            Return _recommendedSafetyStop
        End Get
    End Property

    Public ReadOnly Property SlowAscentPenality As Double
        Get
            Return slowAscentPenalty
        End Get
    End Property

    Public ReadOnly Property PenalizedBottomTime As Double
        Get
            Return _penalizedBottomTime
        End Get
    End Property

    ''' <summary>
    ''' Read-only view over the live list, so it reflects later rebuilds by
    ''' UpdateMultiLevelSchedules.
    ''' </summary>
    Public ReadOnly Property MultiLevelDive_ValidLevels As ReadOnlyCollection(Of MultiLevel)
        Get
            Return multiLevelValidLevels.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Valid only when the profile is a multi-level dive and at least one target is accounted; a
    ''' multi-level dive with no accounted target is treated as single-level for output purposes.
    ''' </summary>
    Public ReadOnly Property MultiLevelDive_IsValid As Boolean
        Get
            If GetDiveProfile().MultiLevelDive = True AndAlso MultiLevelDive_ValidLevels.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Passed to FirstLevel.UpdateTimings as its following level; Nothing for single-level or
    ''' invalid multi-level dives.
    ''' </summary>
    Friend Function GetFirstValidLevel() As MultiLevel
        If MultiLevelDive_IsValid Then
            Return MultiLevelDive_ValidLevels.First
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Recommendations, Warnings &  Errors"
    Public ReadOnly Property Recommendations As ReadOnlyCollection(Of String)
        Get
            Return _recommendations.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property DepthError As Boolean
        Get
            Return _depthError
        End Get
    End Property

    Public ReadOnly Property BottomTimeError As Boolean
        Get
            Return _bottomTimeError
        End Get
    End Property

    Public ReadOnly Property OutputSchedError As Boolean
        Get
            Return _outputSchedError
        End Get
    End Property

    Public ReadOnly Property MultiLevelWarning As Boolean
        Get
            Return _multiLevelWarning
        End Get
    End Property

    Public ReadOnly Property NitroxWarning As Boolean
        Get
            Return _nitroxWarning
        End Get
    End Property

    Public ReadOnly Property ArchivedTableWarning As Boolean
        Get
            Return _archivedTableWarning
        End Get
    End Property

    Public ReadOnly Property DepthErrorMessage As String
        Get
            Return _depthErrorMessage
        End Get
    End Property

    Public ReadOnly Property BottomTimeErrorMessage As String
        Get
            Return _bottomTimeErrorMessage
        End Get
    End Property

    Public ReadOnly Property OutputSchedErrorMessage As String
        Get
            Return _outputSchedErrorMessage
        End Get
    End Property

    Public ReadOnly Property MultiLevelWarningMessage As String
        Get
            Return _multiLevelWarningMessage
        End Get
    End Property

    Public ReadOnly Property NitroxWarningMessage As String
        Get
            Return _nitroxWarningMessage
        End Get
    End Property

    Public ReadOnly Property ArchivedTableWarningMessage As String
        Get
            Return _archivedTableWarningMessage
        End Get
    End Property

    ''' <summary>
    ''' Only the three error flags count; warnings never make the editor report an error.
    ''' </summary>
    Public ReadOnly Property EditorError As Boolean
        Get
            Return DepthError Or BottomTimeError Or OutputSchedError
        End Get
    End Property
#End Region

#End Region

#Region "Scheduling Methods"
    Public Sub UpdateArchivedTableWarning()
        ' The warning depends only on whether the selected table name contains a given resource
        ' text.
        If GetDiveProfile().DecoTableManager.SelectedTable.Contains(StringResources.GetString45()) Then
            ShowArchivedTableWarning(StringResources.GetString118())
        Else
            ArchivedTableWarningOff()
        End If
    End Sub

    ''' <summary>
    ''' Full entry point of the cascade: clears every error and warning, resets both modifiers and
    ''' all schedule state, including previousDepthLimit so the depth row is looked up again, then
    ''' recalculates with increments flagged as changed so every stage re-reads the table.
    ''' </summary>
    Public Sub UpdateOutputs_L0_FromTable()
        DepthErrorOff()
        BottomTimeErrorOff()
        OutputSchedErrorOff()
        NitroxWarningOff()
        ArchivedTableWarningOff()
        ModRiskFactors.ResetWarnings_SetRecommendations()
        ModRepetitive.ResetWarnings_SetRecommendations()
        ResetScheduleCalculations()

        ' Assigned directly to avoid the setter's recalculation; the two notifications that follow
        ' publish the possibly changed flag and the effective speed value.
        If GetDiveProfile().DecoTableManager.CustomSpeedAllowed = False Then _customAscentSpeed = False


        NotifyPropertyChanged(StringResources.GetString117())
        NotifyPropertyChanged(StringResources.GetString116())

        RecalculateSchedule(True)
    End Sub

    ''' <summary>
    ''' First stage: validates the equivalent air depth and selects the depth row, then always hands
    ''' on to RecalculateBottomTime unless the depth itself is NaN.
    ''' </summary>
    Friend Sub RecalculateSchedule(Optional ByVal BT_IncrementsChanged As Boolean = True)
        Dim BTIncrementUpdated As Boolean

        ' A NaN equivalent air depth sets a depth error, which also resets all schedule
        ' calculations; first-level timings are refreshed and the pass ends here.
        If Double.IsNaN(GetDiveProfile().FirstLevel.EquivalentAirDepth) Then
            ShowDepthErrorMessage(StringResources.GetString119())

            GetDiveProfile().FirstLevel.UpdateTimings(GetFirstValidLevel(), CustomAscentSpeedValue)

            RaiseEvent ScheduleComputed(Me, Nothing)

        Else
            ' Recommendations and minimum increments are rebuilt on every pass before any lookup,
            ' since they depend on the current depth and risk factors and feed the adjusted
            ' output.
            UpdateBottomTimeIncrements()

            If CurrentFamily >= TableFamily.Workman Then
                BTIncrementUpdated = DisplayEmptySchedule()
            Else
                ' The result says whether the depth row was re-selected; it is forwarded so a
                ' changed depth row forces a fresh bottom-time lookup.
                BTIncrementUpdated = ComputeFirstLevelSchedule(BT_IncrementsChanged)
            End If

            ' Called even when ComputeFirstLevelSchedule raised a depth error; the DepthError
            ' branch there then ends the pass.
            RecalculateBottomTime(BTIncrementUpdated)
        End If
    End Sub

    'Sub will compute the output schedule due to the modification of the table / terminating depth / bottom time / additional BT increments 
    Friend Sub RecalculateBottomTime(Optional ByVal BT_IncrementsChanged As Boolean = True)
        ' Holds whether the bottom-time row was re-selected; UpdateMultiLevelSchedules only
        ' re-seeds targets when this is true.
        Dim BTIncrementUpdated As Boolean

        ' A depth error from the previous stage ends the pass here, after refreshing timings,
        ' without touching the bottom-time state.
        If DepthError Then
            GetDiveProfile().FirstLevel.UpdateTimings(GetFirstValidLevel(), CustomAscentSpeedValue)

            RaiseEvent ScheduleComputed(Me, Nothing)

        ElseIf Double.IsNaN(GetDiveProfile().FirstLevel.Time) Then
            ShowBottomTimeErrorMessage(StringResources.GetString120())

            GetDiveProfile().FirstLevel.UpdateTimings(GetFirstValidLevel(), CustomAscentSpeedValue)

            RaiseEvent ScheduleComputed(Me, Nothing)

        Else
            If CurrentFamily >= TableFamily.Workman Then
                BTIncrementUpdated = DisplayEmptyBottomTimeSchedule()
            Else
                BTIncrementUpdated = ComputeSchedule(BT_IncrementsChanged)
            End If

            ' Propagation always restarts from the first target after a bottom-time recalculation,
            ' because every target is seeded from the first-level schedule.
            UpdateMultiLevelSchedules(0, BTIncrementUpdated)
        End If
    End Sub

    ''' <summary>
    ''' MLDiveTargetIndex lets a caller restart propagation from a later target, leaving earlier
    ''' targets' states untouched; any earlier-stage error ends the pass here instead.
    ''' </summary>
    Friend Sub UpdateMultiLevelSchedules(Optional ByVal MLDiveTargetIndex As Integer = 0, Optional ByVal BT_IncrementsChanged As Boolean = True)
        If ModRepetitive.RepetitiveError Or DepthError Or BottomTimeError Then
            GetDiveProfile().FirstLevel.UpdateTimings(GetFirstValidLevel(), CustomAscentSpeedValue)

            RaiseEvent ScheduleComputed(Me, Nothing)

        Else
            ' The multi-level warning is recomputed from scratch on each pass, and first-level
            ' decompression takes priority over the archived Norwegian table check.
            _multiLevelWarning = False
            _multiLevelWarningMessage = StringResources.GetString70()
            If FirstLevelSchedule.Decompression = True Then
                _multiLevelWarning = True
                _multiLevelWarningMessage = StringResources.GetString121()
            ElseIf CurrentFamily = TableFamily.Norwegian And Not String.IsNullOrWhiteSpace(FirstLevelSchedule.RepetitionGroup) AndAlso GetDiveProfile().DecoTableManager.SelectedTable.Contains(StringResources.GetString45()) Then
                ' Asc reads only the first character of the repetition group; the warning is
                ' raised when that character's code is greater than 78.
                If Asc(FirstLevelSchedule.RepetitionGroup) > 78 Then
                    _multiLevelWarning = True
                    _multiLevelWarningMessage = StringResources.GetString122()
                End If
            End If


            ' Target states are re-seeded only when BT_IncrementsChanged is true and the start
            ' index is in range; otherwise targets keep the states from the previous pass.
            If GetDiveProfile().MultiLevelDive = True AndAlso (MLDiveTargetIndex >= 0 And GetDiveProfile().MultiLevelDive_Targets.Count > MLDiveTargetIndex) Then
                For TargetIndex As Integer = MLDiveTargetIndex To GetDiveProfile().MultiLevelDive_Targets.Count - 1
                    Dim CurrentTarget As MultiLevel = GetDiveProfile().MultiLevelDive_Targets(TargetIndex)

                    If TargetIndex = 0 Then
                        If BT_IncrementsChanged Then
                            ' The first target is seeded from the first-level schedule with the
                            ' last argument false, while each later target is seeded from its
                            ' predecessor, passing whether that predecessor is not accounted;
                            ' targets must therefore be updated in ascending order.
                            CurrentTarget.SetDiveState(FirstLevelSchedule.TableDepth, CStr(FirstLevelSchedule.TableDepthVal), FirstLevelSchedule.RepetitionGroup, FirstLevelSchedule.Decompression, False)
                        End If
                    Else
                        If BT_IncrementsChanged Then
                            Dim PreviousTarget As MultiLevel = GetDiveProfile().MultiLevelDive_Targets(TargetIndex - 1)
                            CurrentTarget.SetDiveState(PreviousTarget.TableDepth, CStr(PreviousTarget.TableDepthVal), PreviousTarget.RepetitionGroup, PreviousTarget.RequiresDecompression, Not PreviousTarget.IsAccounted)
                        End If
                    End If
                Next
            End If

            ' Accounted targets become the valid levels; unaccounted ones have their timings
            ' cleared with no next level and a NaN speed.
            multiLevelValidLevels.Clear()
            If GetDiveProfile().MultiLevelDive = True Then
                For Each Target As MultiLevel In GetDiveProfile().MultiLevelDive_Targets
                    If Target.IsAccounted Then
                        multiLevelValidLevels.Add(Target)
                    Else
                        Target.UpdateTimings(Nothing, Double.NaN)
                    End If
                Next

                ' Each valid level's timings use the next valid level as follower and the last
                ' uses Nothing; with valid levels A, B and C, A is timed against B, B against C,
                ' and C against Nothing.
                For Each Target As MultiLevel In MultiLevelDive_ValidLevels   'Enters the No-D limit value for each level of the multi-level dive
                    Dim Index_V As Integer = MultiLevelDive_ValidLevels.IndexOf(Target)
                    Dim IsLastTarget_V As Boolean = (Index_V = (MultiLevelDive_ValidLevels.Count - 1))

                    Dim NextValidTarget As MultiLevel

                    If IsLastTarget_V = True Then
                        NextValidTarget = Nothing
                    Else
                        NextValidTarget = MultiLevelDive_ValidLevels(Index_V + 1)
                    End If

                    Target.UpdateTimings(NextValidTarget, CustomAscentSpeedValue)
                Next
            End If

            NotifyPropertyChanged(StringResources.GetString123())
            NotifyPropertyChanged(StringResources.GetString124())
            NotifyPropertyChanged(StringResources.GetString125())
            NotifyPropertyChanged(StringResources.GetString126())

            ' Runs the output stage last, so outputs see the valid levels rebuilt just above.
            UpdateScheduleOutputsFromTable()
        End If
    End Sub

    ''' <summary>
    ''' Final stage, also called directly by setters; it repeats the error check because a setter
    ''' can call it while an earlier stage's error is still set.
    ''' </summary>
    Private Sub UpdateScheduleOutputsFromTable()
        If ModRepetitive.RepetitiveError Or DepthError Or BottomTimeError Then
            GetDiveProfile().FirstLevel.UpdateTimings(GetFirstValidLevel(), CustomAscentSpeedValue)

            RaiseEvent ScheduleComputed(Me, Nothing)

        Else
            OutputSchedErrorOff()

            ' Tableless families copy the first-level schedule, valid multi-level dives sum their
            ' targets' limits, and all other dives use the single-level output path.
            If CurrentFamily >= TableFamily.Workman Then
                CopyScheduleOutputs()
            ElseIf MultiLevelDive_IsValid Then
                ComputeMultiLevelOutputSchedule()
            Else
                ComputeOutputSchedule()
            End If

            ' First-level timings are refreshed after the outputs so they use the current first
            ' valid level and effective ascent speed.
            GetDiveProfile().FirstLevel.UpdateTimings(GetFirstValidLevel(), CustomAscentSpeedValue)

            RaiseEvent ScheduleComputed(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Placeholder depth for tableless families: the depth is rounded up (18.2 becomes 19) before
    ''' formatting, the raw depth is kept as TableDepthVal, and false is returned so no row counts
    ''' as re-selected.
    ''' </summary>
    Private Function DisplayEmptySchedule() As Boolean
        FirstLevelSchedule.TableDepth = Math.Ceiling(GetDiveProfile().FirstLevel.Depth).ToString(StringResources.GetString127())
        FirstLevelSchedule.TableDepthVal = GetDiveProfile().FirstLevel.Depth

        DepthErrorOff()
        Return False
    End Function

    ''' <summary>
    ''' Skips the table lookup when the equivalent air depth still falls in the current row, meaning
    ''' previousDepthLimit &lt; depth &lt;= TableDepthVal; with a previous limit of 15 and a row at
    ''' 18, a depth of 16.5 reuses the row while 15 or 19 triggers a lookup.
    ''' </summary>
    Private Function ComputeFirstLevelSchedule(ByVal BT_IncrementsChanged As Boolean) As Boolean
        Dim RequiresTableUpdate As Boolean = True

        If Double.IsNaN(previousDepthLimit) = False And Double.IsNaN(FirstLevelSchedule.TableDepthVal) = False Then
            If previousDepthLimit < GetDiveProfile().FirstLevel.EquivalentAirDepth And GetDiveProfile().FirstLevel.EquivalentAirDepth <= FirstLevelSchedule.TableDepthVal Then RequiresTableUpdate = False
        End If

        ' A forced update from the caller overrides the reuse check.
        RequiresTableUpdate = RequiresTableUpdate Or BT_IncrementsChanged

        If RequiresTableUpdate Then
            Dim BTExceedingMaxDepth As Boolean = False
            Dim ZeroBToNDL As Integer = 0

            ' The lookup writes the table depth text, depth value, over-maximum flag and new lower
            ' limit back through its arguments; no bottom-time increment is applied for the first
            ' level.
            DecoTable.SelectCandidate(GetDiveProfile().FirstLevel.EquivalentAirDepth, ZeroBToNDL, FirstLevelSchedule.TableDepth, FirstLevelSchedule.TableDepthVal, BTExceedingMaxDepth, previousDepthLimit)
            If BTExceedingMaxDepth Then
                ShowDepthErrorMessage(StringResources.GetString128())

                ' A depth beyond the table ends this stage with a depth error; the returned true
                ' still reports that the row was re-selected.
                Return RequiresTableUpdate
            End If
        End If

        ' An oxygen partial pressure above 1.5 only raises a warning, and only when the table
        ' manager allows nitrox; the depth row stays valid.
        If GetDiveProfile().DecoTableManager.NitroxAllowed = True AndAlso GetDiveProfile().FirstLevel.PartialPressureOxygen > 1.5 Then
            ShowNitroxWarning(StringResources.GetString129())

            DepthErrorOff()
            Return RequiresTableUpdate
        Else
            NitroxWarningOff()
        End If

        DepthErrorOff()
        Return RequiresTableUpdate
    End Function

    ''' <summary>
    ''' Rebuilds the recommendation list and the minimum bottom-time increment. With a family
    ''' increment of 1 on McDermott at an equivalent air depth of 110, the minimum becomes 2: a user
    ''' value of 0 rises to 2, while 3 is kept.
    ''' </summary>
    Friend Sub UpdateBottomTimeIncrements()
        _recommendations.Clear()


        If GetDiveProfile().DecoTableManager.BTIncrementsAllowed Then
            Dim NewIncrements As Integer = 0

            ' A family increment of 1 and one above 1 use different message endings; zero or a
            ' negative value adds no base recommendation.
            If CurrentFamilyDetail.BTIncrements = 1 Then
                _recommendations.Add(StringResources.GetString130() & CurrentFamilyDetail.BTIncrements.ToString & StringResources.GetString131())
                NewIncrements = CurrentFamilyDetail.BTIncrements
            ElseIf CurrentFamilyDetail.BTIncrements > 1 Then
                _recommendations.Add(StringResources.GetString130() & CurrentFamilyDetail.BTIncrements.ToString & StringResources.GetString132())
                NewIncrements = CurrentFamilyDetail.BTIncrements
            End If

            Select Case CurrentFamily
                Case TableFamily.McDermott
                    If GetDiveProfile().FirstLevel.EquivalentAirDepth > 100 Then
                        _recommendations.Add(StringResources.GetString136())
                        NewIncrements = NewIncrements + 1
                    End If
                Case TableFamily.Norwegian
                    ' For Norwegian tables allowing a surface stop, a total risk factor of 4 or
                    ' more switches the surface stop on through the field, avoiding the setter's
                    ' recalculation; without surface stops, risk 5 adds one increment and anything
                    ' above 5 adds two.
                    If GetDiveProfile().DecoTableManager.SurfaceStopAllowed Then
                        If ModRiskFactors.TotalRiskFactor >= 4 Then
                            _recommendations.Add(StringResources.GetString133())
                            If AddSurfaceStop = False Then _addSurfaceStop = True
                        End If
                    Else
                        If ModRiskFactors.TotalRiskFactor = 5 Then
                            _recommendations.Add(StringResources.GetString134())
                            NewIncrements = NewIncrements + 1
                        ElseIf ModRiskFactors.TotalRiskFactor > 5 Then
                            _recommendations.Add(StringResources.GetString135())
                            NewIncrements = NewIncrements + 2
                        End If
                    End If
            End Select

            If NewIncrements > AdditionalBottomTimeIncrements Then _additionalBottomTimeIncrements = NewIncrements
        Else
            ' When increments are disallowed, both the surface stop and the increments are forced
            ' off regardless of earlier settings.
            _addSurfaceStop = False
            _additionalBottomTimeIncrements = 0
        End If

        ' Notifications are needed because the fields above were changed directly instead of
        ' through their setters.
        NotifyPropertyChanged(StringResources.GetString115())
        NotifyPropertyChanged(StringResources.GetString113())
        NotifyPropertyChanged(StringResources.GetString137())
    End Sub

    ''' <summary>
    ''' Placeholder bottom-time schedule for tableless families: the rounded-up time is shown,
    ''' limits and flags are cleared, and the only possible step is the family's safety stop when
    ''' IncludeSafetyStop is on.
    ''' </summary>
    Private Function DisplayEmptyBottomTimeSchedule() As Boolean
        FirstLevelSchedule.TableBottomTime = Math.Ceiling(GetDiveProfile().FirstLevel.Time).ToString(StringResources.GetString127())
        FirstLevelSchedule.NoDLimit1 = Double.NaN
        FirstLevelSchedule.NoDLimit2 = Double.NaN
        FirstLevelSchedule.RepetitionGroup = StringResources.GetString70()
        FirstLevelSchedule.BottomTimeRestriction = False
        FirstLevelSchedule.ShouldBeAvoided = False
        FirstLevelSchedule.IsStrenuous = False
        FirstLevelSchedule.Steps.Clear()

        If IncludeSafetyStop Then
            Dim SafetyStep As DecoStep = New DecoStep(StringResources.GetString78(), CurrentFamilyDetail.SafetyStopDepth, CurrentFamilyDetail.SafetyStopTime1, StringResources.GetString70(), False)
            FirstLevelSchedule.Steps.Add(SafetyStep)
        End If

        FirstLevelSchedule.UpdateStringDetails()

        ' No safety stop is recommended for tableless families; only ComputeSchedule sets this
        ' flag to true.
        _recommendedSafetyStop = False
        NotifyPropertyChanged(NameOf(RecommendedSafetyStop))

        BottomTimeErrorOff()
        Return False
    End Function

    ''' <summary>
    ''' Second stage for table families. The repetitive modifier first derives the effective bottom
    ''' time from the table depth and actual time, and any repetitive error ends the stage before a
    ''' row is chosen.
    ''' </summary>
    Private Function ComputeSchedule(ByVal BT_IncrementsChanged As Boolean) As Boolean
        If Double.IsNaN(GetDiveProfile().FirstLevel.Time) Then
            ShowBottomTimeErrorMessage(StringResources.GetString120())

            Return False
        End If
        ModRepetitive.UpdateInitialRepetitiveDiveParameters(FirstLevelSchedule.TableDepth, GetDiveProfile().FirstLevel.Time)

        If ModRepetitive.RepetitiveError Then Return False


        ModRepetitive.GetComputationRepetitiveParameters()

        Dim RequiresTableUpdate As Boolean = True

        ' The bottom-time row is reused when previousBottomTimeLimit < effective time <
        ' TableBottomTimeVal, which is strict at the top, unlike the depth check; with a limit of
        ' 20 and a row of 25, a time of 22 reuses the row and 25 triggers a lookup.
        If Double.IsNaN(previousBottomTimeLimit) = False And Double.IsNaN(FirstLevelSchedule.TableBottomTimeVal) = False Then
            If previousBottomTimeLimit < ModRepetitive.EffectiveBottomTime And ModRepetitive.EffectiveBottomTime < FirstLevelSchedule.TableBottomTimeVal Then RequiresTableUpdate = False
        End If

        If RequiresTableUpdate = False Then
            ' For repetitive DCIEM dives, a reused row is still rechecked when the actual time
            ' crosses NoDLimit2 against the stored decompression state; with NoDLimit2 at 30 and
            ' decompression set, a time of 28 forces a new lookup.
            If (CurrentFamily = TableFamily.DCIEM_Ft Or CurrentFamily = TableFamily.DCIEM_M) And ModRepetitive.DiveIsRepetitive = True Then
                If FirstLevelSchedule.Decompression = True And GetDiveProfile().FirstLevel.Time <= FirstLevelSchedule.NoDLimit2 Then
                    RequiresTableUpdate = True
                ElseIf FirstLevelSchedule.Decompression = False And GetDiveProfile().FirstLevel.Time > FirstLevelSchedule.NoDLimit2 Then
                    RequiresTableUpdate = True
                End If
            End If
        End If

        RequiresTableUpdate = RequiresTableUpdate Or BT_IncrementsChanged

        If RequiresTableUpdate Then
            Dim BTExceedingMaxDepth As Boolean = False
            Dim ZeroBToNDL As Integer = 0

            ' Looks up the row without extra increments; the table text, value, over-range flag
            ' and new lower limit come back through the arguments.
            DecoTable.SelectRowCandidate(FirstLevelSchedule.TableDepth, ModRepetitive.EffectiveBottomTime, ZeroBToNDL, FirstLevelSchedule.TableBottomTime, FirstLevelSchedule.TableBottomTimeVal, BTExceedingMaxDepth, previousBottomTimeLimit)
            If BTExceedingMaxDepth Then
                ShowBottomTimeErrorMessage(StringResources.GetString138())
                Return False
            End If

            BottomTimeErrorOff()

            ' The no-decompression limits must be set before UpdateDecoSteps, which compares the
            ' actual and effective times against NoDLimit2 and NoDLimit1.
            UpdateRepetitiveDiveParameters(FirstLevelSchedule, ZeroBToNDL)

            ' The main row supplies the repetition group through its name and the two stop
            ' markers, which feed BottomTimeRestriction and ShouldBeAvoided.
            Dim SeriesRow As DataRow = DecoTable.FindMainRow(FirstLevelSchedule.TableDepth, FirstLevelSchedule.TableBottomTime)

            FirstLevelSchedule.RepetitionGroup = DecoTable.ReadRowName(SeriesRow)
            Dim BTSearchResult As DecoSchedule2.StopFlags = DecoTable.ReadStopFlags(SeriesRow)
            FirstLevelSchedule.BottomTimeRestriction = BTSearchResult.SecondMarker
            FirstLevelSchedule.ShouldBeAvoided = BTSearchResult.FirstMarker

            UpdateDecoSteps(FirstLevelSchedule, False, False, True, False, SeriesRow)
            UpdateScheduleLimits_And_Strenuousness(FirstLevelSchedule)
        End If


        ' A Norwegian table depth above 9 recommends a safety stop; the flag is cleared only by
        ' the reset paths and by DisplayEmptyBottomTimeSchedule.
        If CurrentFamily = TableFamily.Norwegian AndAlso FirstLevelSchedule.TableDepthVal > 9 Then
            _recommendedSafetyStop = True
            NotifyPropertyChanged(NameOf(RecommendedSafetyStop))
        End If

        Return RequiresTableUpdate
    End Function

    ''' <summary>
    ''' Tableless families get no slow-ascent penalty, so the penalized time equals the actual time
    ''' and both outputs are copies of the first-level schedule.
    ''' </summary>
    Private Sub CopyScheduleOutputs()
        slowAscentPenalty = 0
        _penalizedBottomTime = GetDiveProfile().FirstLevel.Time
        NotifyPropertyChanged(StringResources.GetString139())
        NotifyPropertyChanged(StringResources.GetString140())

        OutputSchedule.UpdateFrom(FirstLevelSchedule)
        OutputSchedule_Adjusted.UpdateFrom(FirstLevelSchedule)

        OutputSchedErrorOff()
    End Sub

    Private Sub ComputeOutputSchedule()
        If CustomAscentSpeed Then
            ' A slow-ascent penalty applies only to DCIEM families with a custom speed below 50
            ' (feet table) or 15 (metric table). For example, at a depth of 30 with a custom speed
            ' of 10 and a family speed of 18, the penalty is 3.0 − 1.67 = 1.33, floored at zero.
            If (CurrentFamily = TableFamily.DCIEM_Ft And CustomAscentSpeedValue < 50) Or (CurrentFamily = TableFamily.DCIEM_M And CustomAscentSpeedValue < 15) Then
                Dim DepthOfAction As Double = GetDiveProfile().FirstLevel.Depth
                Dim SurfaceDepth As Double = 0
                Dim NormalAscentTime As Double = (DepthOfAction - SurfaceDepth) / CurrentFamilyDetail.WaterAscentSpeed
                Dim CustomAscentTime As Double = (DepthOfAction - SurfaceDepth) / CustomAscentSpeedValue
                slowAscentPenalty = CustomAscentTime - NormalAscentTime
                If slowAscentPenalty < 0 Then slowAscentPenalty = 0
            Else
                slowAscentPenalty = 0
            End If
        Else
            slowAscentPenalty = 0
        End If

        ' The penalty lengthens the effective bottom time used for both output lookups.
        _penalizedBottomTime = ModRepetitive.EffectiveBottomTime + slowAscentPenalty

        NotifyPropertyChanged(StringResources.GetString139())
        NotifyPropertyChanged(StringResources.GetString140())

        OutputSchedule.TableDepth = FirstLevelSchedule.TableDepth
        OutputSchedule.TableDepthVal = FirstLevelSchedule.TableDepthVal

        'Section evaluates the maximum no-d limit based on diving parameters:
        Dim DecompressionFlag As Boolean = False
        ' Output row lookup with no increments; its over-range flag becomes an output error, which
        ' resets both outputs and leaves the adjusted one unset.
        DecoTable.SelectRowCandidate(OutputSchedule.TableDepth, PenalizedBottomTime, 0, OutputSchedule.TableBottomTime, OutputSchedule.TableBottomTimeVal, DecompressionFlag, Double.NaN)
        If DecompressionFlag = True Then
            ShowOutputSchedErrorMessage(StringResources.GetString141())
            Exit Sub
        End If

        UpdateRepetitiveDiveParameters(OutputSchedule, 0)

        Dim SeriesRow As DataRow = DecoTable.FindMainRow(OutputSchedule.TableDepth, OutputSchedule.TableBottomTime)

        OutputSchedule.RepetitionGroup = DecoTable.ReadRowName(SeriesRow)
        Dim BTSearchResult As DecoSchedule2.StopFlags = DecoTable.ReadStopFlags(SeriesRow)
        OutputSchedule.BottomTimeRestriction = BTSearchResult.SecondMarker
        OutputSchedule.ShouldBeAvoided = BTSearchResult.FirstMarker

        UpdateDecoSteps(OutputSchedule, False, False, True, False, SeriesRow)
        UpdateScheduleLimits_And_Strenuousness(OutputSchedule)

        ' With no increments, no safety stop and no surface stop, the adjusted output is a plain
        ' copy.
        If AdditionalBottomTimeIncrements < 1 And IncludeSafetyStop = False And AddSurfaceStop = False Then
            OutputSchedule_Adjusted.UpdateFrom(OutputSchedule)

        Else
            OutputSchedule_Adjusted.TableDepth = OutputSchedule.TableDepth
            OutputSchedule_Adjusted.TableDepthVal = OutputSchedule.TableDepthVal

            'Section evaluates the table bottom index, accounting for the additional bottom time increments
            DecompressionFlag = False
            ' The same penalized time is looked up again, with the increments passed so the table
            ' moves to a longer row.
            DecoTable.SelectRowCandidate(OutputSchedule_Adjusted.TableDepth, PenalizedBottomTime, AdditionalBottomTimeIncrements, OutputSchedule_Adjusted.TableBottomTime, OutputSchedule_Adjusted.TableBottomTimeVal, DecompressionFlag, Double.NaN)
            If DecompressionFlag = True Then
                ShowOutputSchedErrorMessage(StringResources.GetString142())
                Exit Sub
            End If

            ' The no-decompression limit is resolved with the same increments so it matches the
            ' deeper row.
            UpdateRepetitiveDiveParameters(OutputSchedule_Adjusted, AdditionalBottomTimeIncrements)
            SeriesRow = DecoTable.FindMainRow(OutputSchedule_Adjusted.TableDepth, OutputSchedule_Adjusted.TableBottomTime)

            ' Norwegian adjusted schedules keep the unadjusted repetition group; other families
            ' take the name of the longer row.
            If CurrentFamily = TableFamily.Norwegian Then
                OutputSchedule_Adjusted.RepetitionGroup = OutputSchedule.RepetitionGroup
            Else
                OutputSchedule_Adjusted.RepetitionGroup = DecoTable.ReadRowName(SeriesRow)
            End If

            BTSearchResult = DecoTable.ReadStopFlags(SeriesRow)
            OutputSchedule_Adjusted.BottomTimeRestriction = BTSearchResult.SecondMarker
            OutputSchedule_Adjusted.ShouldBeAvoided = BTSearchResult.FirstMarker

            ' Only the adjusted schedule receives the safety and surface stop selections.
            UpdateDecoSteps(OutputSchedule_Adjusted, IncludeSafetyStop, AddSurfaceStop, True, False, SeriesRow)
            UpdateScheduleLimits_And_Strenuousness(OutputSchedule_Adjusted)
        End If

        OutputSchedErrorOff()
    End Sub


    ''' <summary>
    ''' Walks the targets in order, adding the NoDLimit of each accounted target to the first-level
    ''' NoDLimit1. It stops at the last target, or at an accounted target whose predecessor was
    ''' accounted and which needs decompression, and that target becomes the bottom target. Example:
    ''' first-level 50 with accounted limits 10 then 20 (last) gives 80.
    ''' </summary>
    Private Sub ComputeMultiLevelOutputSchedule()
        Dim AccountedMLDiveRoundedValue As Double = FirstLevelSchedule.NoDLimit1
        Dim UnAccountedMLDiveRoundedValue As Double = FirstLevelSchedule.NoDLimit1
        Dim AccountedMultilevel_BottomTarget As MultiLevel = Nothing '                                  Object represents the last accounted multi-level dive object for the multi-level dive accounted
        For Each MultiLevelTarget As MultiLevel In GetDiveProfile().MultiLevelDive_Targets
            If MultiLevelTarget.IsAccounted Then
                AccountedMLDiveRoundedValue = AccountedMLDiveRoundedValue + MultiLevelTarget.NoDLimit
                If MultiLevelTarget Is GetDiveProfile().MultiLevelDive_Targets.Last Or (MultiLevelTarget.PreviousIsAccounted = True And MultiLevelTarget.RequiresDecompression = True) Then

                    ' The unaccounted sum differs only at the bottom target, which uses the limit
                    ' resolved with the increments minus its own penalty, floored at 0; continuing
                    ' the example, a resolved 15 with penalty 5 gives 50 + 10 + 10 = 70.
                    If AdditionalBottomTimeIncrements > 0 Then
                        Dim ReducedNoDLimit As Double = DecoTable.ResolveDepthValue(MultiLevelTarget.TableDepth, AdditionalBottomTimeIncrements)
                        ReducedNoDLimit = ReducedNoDLimit - MultiLevelTarget.Penality
                        If ReducedNoDLimit <= 0 Then
                            ReducedNoDLimit = 0
                        End If
                        UnAccountedMLDiveRoundedValue = UnAccountedMLDiveRoundedValue + ReducedNoDLimit
                    Else
                        UnAccountedMLDiveRoundedValue = UnAccountedMLDiveRoundedValue + MultiLevelTarget.NoDLimit
                    End If

                    AccountedMultilevel_BottomTarget = MultiLevelTarget
                    Exit For
                Else
                    UnAccountedMLDiveRoundedValue = UnAccountedMLDiveRoundedValue + MultiLevelTarget.NoDLimit
                End If
            End If
        Next

        ' If no target meets the stopping rule, for example when the last target is not accounted
        ' and none needs decompression, there is no bottom target and an output error is raised.
        If AccountedMultilevel_BottomTarget Is Nothing Then
            ShowOutputSchedErrorMessage(StringResources.GetString143())
            Exit Sub
        End If

        If CustomAscentSpeed Then
            ' Same slow-ascent rule as the single-level path, but measured from the bottom
            ' target's depth.
            If (CurrentFamily = TableFamily.DCIEM_Ft And CustomAscentSpeedValue < 50) Or (CurrentFamily = TableFamily.DCIEM_M And CustomAscentSpeedValue < 15) Then
                Dim DepthOfAction As Double = AccountedMultilevel_BottomTarget.Depth
                Dim SurfaceDepth As Double = 0
                Dim NormalAscentTime As Double = (DepthOfAction - SurfaceDepth) / CurrentFamilyDetail.WaterAscentSpeed
                Dim CustomAscentTime As Double = (DepthOfAction - SurfaceDepth) / CustomAscentSpeedValue
                slowAscentPenalty = CustomAscentTime - NormalAscentTime
                If slowAscentPenalty < 0 Then slowAscentPenalty = 0
            Else
                slowAscentPenalty = 0
            End If
        Else
            slowAscentPenalty = 0
        End If

        ' The penalized time starts from the bottom target's table bottom time rather than from
        ' the repetitive effective time.
        _penalizedBottomTime = AccountedMultilevel_BottomTarget.TableBottomTimeVal + slowAscentPenalty

        NotifyPropertyChanged(StringResources.GetString139())
        NotifyPropertyChanged(StringResources.GetString140())

        OutputSchedule.TableDepth = AccountedMultilevel_BottomTarget.TableDepth
        OutputSchedule.TableDepthVal = AccountedMultilevel_BottomTarget.TableDepthVal
        ' NoDLimit1 takes the summed multi-level limit and NoDLimit2 is cleared;
        ' UpdateRepetitiveDiveParameters is not used on this path.
        OutputSchedule.NoDLimit1 = AccountedMLDiveRoundedValue
        OutputSchedule.NoDLimit2 = Double.NaN

        'Section evaluates the maximum no-d limit based on diving parameters:
        Dim DecompressionFlag As Boolean = False
        DecoTable.SelectRowCandidate(OutputSchedule.TableDepth, PenalizedBottomTime, 0, OutputSchedule.TableBottomTime, OutputSchedule.TableBottomTimeVal, DecompressionFlag, Double.NaN)
        If DecompressionFlag = True Then
            ShowOutputSchedErrorMessage(StringResources.GetString141())
            Exit Sub
        End If

        Dim SeriesRow As DataRow = DecoTable.FindMainRow(OutputSchedule.TableDepth, OutputSchedule.TableBottomTime)

        OutputSchedule.RepetitionGroup = DecoTable.ReadRowName(SeriesRow)
        Dim BTSearchResult As DecoSchedule2.StopFlags = DecoTable.ReadStopFlags(SeriesRow)
        OutputSchedule.BottomTimeRestriction = BTSearchResult.SecondMarker
        OutputSchedule.ShouldBeAvoided = BTSearchResult.FirstMarker

        ' Steps are built in multi-level mode without the DCIEM repetitive shortcut, and no
        ' optional stops are added to this schedule.
        UpdateDecoSteps(OutputSchedule, False, False, False, True, SeriesRow)
        UpdateScheduleLimits_And_Strenuousness(OutputSchedule)

        OutputSchedule_Adjusted.TableDepth = OutputSchedule.TableDepth
        OutputSchedule_Adjusted.TableDepthVal = OutputSchedule.TableDepthVal
        ' The adjusted schedule carries the sum that uses the reduced bottom-target limit.
        OutputSchedule_Adjusted.NoDLimit1 = UnAccountedMLDiveRoundedValue
        OutputSchedule_Adjusted.NoDLimit2 = Double.NaN

        'Section evaluates the table bottom index, accounting for the additional bottom time increments
        DecompressionFlag = False
        DecoTable.SelectRowCandidate(OutputSchedule_Adjusted.TableDepth, PenalizedBottomTime, AdditionalBottomTimeIncrements, OutputSchedule_Adjusted.TableBottomTime, OutputSchedule_Adjusted.TableBottomTimeVal, DecompressionFlag, Double.NaN)
        If DecompressionFlag = True Then
            ShowOutputSchedErrorMessage(StringResources.GetString142())
            Exit Sub
        End If

        SeriesRow = DecoTable.FindMainRow(OutputSchedule_Adjusted.TableDepth, OutputSchedule_Adjusted.TableBottomTime)

        If CurrentFamily = TableFamily.Norwegian Then
            OutputSchedule_Adjusted.RepetitionGroup = OutputSchedule.RepetitionGroup
        Else
            OutputSchedule_Adjusted.RepetitionGroup = DecoTable.ReadRowName(SeriesRow)
        End If

        BTSearchResult = DecoTable.ReadStopFlags(SeriesRow)
        OutputSchedule_Adjusted.BottomTimeRestriction = BTSearchResult.SecondMarker
        OutputSchedule_Adjusted.ShouldBeAvoided = BTSearchResult.FirstMarker

        UpdateDecoSteps(OutputSchedule_Adjusted, IncludeSafetyStop, AddSurfaceStop, False, True, SeriesRow)
        UpdateScheduleLimits_And_Strenuousness(OutputSchedule_Adjusted)

        OutputSchedErrorOff()
    End Sub

    ''' <summary>
    ''' The parameter shadows the class property, so the increments used here are those of the
    ''' caller. NoDLimit1 is the tabulated limit minus the repetitive penalty, floored at zero: 40
    ''' minus 12 gives 28, while 40 minus 45 gives 0.
    ''' </summary>
    Private Sub UpdateRepetitiveDiveParameters(ByVal VerifiableSchedule As DecoSchedule, ByVal AdditionalBottomTimeIncrements As Integer)
        Dim RepDive_UnmodifiedNoDLimit As Double
        VerifiableSchedule.NoDLimit2 = Double.NaN

        ' Tableless families have no limits, so both stay NaN.
        If CurrentFamily >= TableFamily.Workman Then
            VerifiableSchedule.NoDLimit1 = Double.NaN
            Exit Sub
        Else
            RepDive_UnmodifiedNoDLimit = DecoTable.ResolveDepthValue(VerifiableSchedule.TableDepth, AdditionalBottomTimeIncrements)

            VerifiableSchedule.NoDLimit1 = RepDive_UnmodifiedNoDLimit
        End If

        If ModRepetitive.DiveIsRepetitive Then
            ' A NaN penalty leaves the tabulated limit unchanged.
            If Not Double.IsNaN(ModRepetitive.Penality) Then
                VerifiableSchedule.NoDLimit1 = VerifiableSchedule.NoDLimit1 - ModRepetitive.Penality
                If VerifiableSchedule.NoDLimit1 <= 0 Then VerifiableSchedule.NoDLimit1 = 0

            End If

            ' For repetitive DCIEM dives, NoDLimit2 is filled from the reference tables using the
            ' table depth and the repetition factor; otherwise it stays NaN from the start of the
            ' method.
            If (CurrentFamily = TableFamily.DCIEM_Ft Or CurrentFamily = TableFamily.DCIEM_M) Then
                GetDiveProfile().DecoTableManager.ReferenceTables.LookupSecondaryValue(VerifiableSchedule.TableDepthVal, ModRepetitive.LD_RepetitionFactorVal, VerifiableSchedule.NoDLimit2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the schedule's steps from scratch, then stretches them for slow ascent. A caller
    ''' may pass Nothing for SeriesRow, in which case the main row is looked up here.
    ''' </summary>
    Private Sub UpdateDecoSteps(ByVal VerifiableSchedule As DecoSchedule, ByVal SafetyStopIsSelected As Boolean, ByVal SurfaceStopIsSelected As Boolean, ByVal UpdateSteps As Boolean, ByVal UpdateMultiLevelSteps As Boolean, ByVal SeriesRow As DataRow)
        VerifiableSchedule.Steps.Clear()

        If CurrentFamily >= TableFamily.Workman Then
            VerifiableSchedule.UpdateStringDetails()
            Exit Sub
        End If

        If IsNothing(SeriesRow) Then SeriesRow = DecoTable.FindMainRow(VerifiableSchedule.TableDepth, VerifiableSchedule.TableBottomTime)

        ' DCIEM repetitive shortcut: when the actual time exceeds NoDLimit2 but the effective time
        ' is still within NoDLimit1 (for example NoDLimit2 20, NoDLimit1 35, time 25, effective
        ' 30), a single fixed stop replaces the table's stops.
        If UpdateSteps And ModRepetitive.DiveIsRepetitive = True AndAlso (CurrentFamily = TableFamily.DCIEM_Ft Or CurrentFamily = TableFamily.DCIEM_M) Then
            If GetDiveProfile().FirstLevel.Time > VerifiableSchedule.NoDLimit2 And ModRepetitive.EffectiveBottomTime <= VerifiableSchedule.NoDLimit1 Then
                Dim NewStep As DecoStep
                If CurrentFamily = TableFamily.DCIEM_Ft Then
                    NewStep = New DecoStep(StringResources.GetString82(), 10, 5, StringResources.GetString83(), False)
                Else
                    NewStep = New DecoStep(StringResources.GetString82(), 3, 5, StringResources.GetString83(), False)
                End If

                VerifiableSchedule.Steps.Add(NewStep)
                VerifiableSchedule.UpdateStringDetails()
            Else
                Dim DecoStopRow As DataRow = DecoTable.FindSecondaryRow(VerifiableSchedule.TableDepth, VerifiableSchedule.TableBottomTime)

                DecoTable.BuildDecoSteps(VerifiableSchedule.Steps, SeriesRow, DecoStopRow, SafetyStopIsSelected, SurfaceStopIsSelected, GetDiveProfile().DecoTableManager, UpdateMultiLevelSteps, VerifiableSchedule.TableDepthVal)
            End If
        Else
            ' All other cases build steps from the main and secondary rows, passing the stop
            ' selections and the table manager.
            Dim DecoStopRow As DataRow = DecoTable.FindSecondaryRow(VerifiableSchedule.TableDepth, VerifiableSchedule.TableBottomTime)

            DecoTable.BuildDecoSteps(VerifiableSchedule.Steps, SeriesRow, DecoStopRow, SafetyStopIsSelected, SurfaceStopIsSelected, GetDiveProfile().DecoTableManager, UpdateMultiLevelSteps, VerifiableSchedule.TableDepthVal)
        End If

        'Section manages steps for DCIEM families: at least 1 step is associated to the schedule if a multi-level target is valid.
        If VerifiableSchedule.Steps.Count = 0 And MultiLevelDive_IsValid And (CurrentFamily = TableFamily.DCIEM_Ft Or CurrentFamily = TableFamily.DCIEM_M) Then
            Dim NewStep As DecoStep
            If CurrentFamily = TableFamily.DCIEM_Ft Then
                NewStep = New DecoStep(StringResources.GetString82(), 10, 5, StringResources.GetString83(), False)
            Else
                NewStep = New DecoStep(StringResources.GetString82(), 3, 5, StringResources.GetString83(), False)
            End If

            VerifiableSchedule.Steps.Add(NewStep)
            VerifiableSchedule.UpdateStringDetails()
        End If


        If CustomAscentSpeed Then
            If (CurrentFamily = TableFamily.DCIEM_Ft And CustomAscentSpeedValue < 50) Or (CurrentFamily = TableFamily.DCIEM_M And CustomAscentSpeedValue < 15) Then

                ' Each ascent leg gets extra time of distance/custom − distance/normal, applied
                ' only when positive. With depth 30, first stop 3, custom speed 10 and family
                ' speed 18, the first leg adds 2.7 − 1.5 = 1.2; later legs run between consecutive
                ' stops.
                If VerifiableSchedule.Steps.Count > 0 Then
                    Dim DepthOfAction As Double
                    ' The ascent starts from the last valid multi-level depth when there is one,
                    ' otherwise from the first level's depth.
                    If MultiLevelDive_ValidLevels.Count > 0 Then
                        DepthOfAction = MultiLevelDive_ValidLevels.Last.Depth
                    Else
                        DepthOfAction = GetDiveProfile().FirstLevel.Depth
                    End If
                    Dim DepthOfAscentStart As Double = VerifiableSchedule.Steps.First.Depth
                    Dim NormalAscentTime As Double = (DepthOfAction - DepthOfAscentStart) / CurrentFamilyDetail.WaterAscentSpeed
                    Dim CustomAscentTime As Double = (DepthOfAction - DepthOfAscentStart) / CustomAscentSpeedValue - NormalAscentTime
                    If CustomAscentTime > 0 Then VerifiableSchedule.Steps.First.UpdateTime(CustomAscentTime)
                    If VerifiableSchedule.Steps.Count > 1 Then
                        For StepsIndex As Integer = 1 To VerifiableSchedule.Steps.Count - 1
                            DepthOfAction = VerifiableSchedule.Steps(StepsIndex - 1).Depth
                            DepthOfAscentStart = VerifiableSchedule.Steps(StepsIndex).Depth
                            NormalAscentTime = (DepthOfAction - DepthOfAscentStart) / CurrentFamilyDetail.WaterAscentSpeed
                            CustomAscentTime = (DepthOfAction - DepthOfAscentStart) / CustomAscentSpeedValue - NormalAscentTime
                            If CustomAscentTime > 0 Then VerifiableSchedule.Steps(StepsIndex).UpdateTime(CustomAscentTime)
                        Next
                    End If
                Else
                    ' With no steps, the whole ascent to the surface is measured, and any positive
                    ' extra time becomes a new fixed-depth stop of that length.
                    Dim DepthOfAction As Double
                    If MultiLevelDive_ValidLevels.Count > 0 Then
                        DepthOfAction = MultiLevelDive_ValidLevels.Last.Depth
                    Else
                        DepthOfAction = GetDiveProfile().FirstLevel.Depth
                    End If
                    Dim SurfaceDepth As Double = 0
                    Dim NormalAscentTime As Double = (DepthOfAction - SurfaceDepth) / CurrentFamilyDetail.WaterAscentSpeed
                    Dim CustomAscentTime As Double = (DepthOfAction - SurfaceDepth) / CustomAscentSpeedValue - NormalAscentTime
                    If CustomAscentTime > 0 Then
                        Dim NewStep As DecoStep
                        If CurrentFamily = TableFamily.DCIEM_Ft Then
                            NewStep = New DecoStep(StringResources.GetString82(), 10, CustomAscentTime, StringResources.GetString83(), False)
                        Else
                            NewStep = New DecoStep(StringResources.GetString82(), 3, CustomAscentTime, StringResources.GetString83(), False)
                        End If

                        VerifiableSchedule.Steps.Add(NewStep)
                        VerifiableSchedule.UpdateStringDetails()
                    End If
                End If
            End If
        End If

        ' Refreshes the display strings after every path, including the ones that already
        ' refreshed.
        VerifiableSchedule.UpdateStringDetails()
    End Sub

    ''' <summary>
    ''' Only Norwegian schedules can be strenuous: depth over 30, a valid multi-level dive, cold,
    ''' high workload, or more than 15 of stop time. Stops of 10 and 7 give 17 and mark the
    ''' schedule, but stop time counts only when Decompression is set.
    ''' </summary>
    Private Sub UpdateScheduleLimits_And_Strenuousness(ByVal ModifiedSchedule As DecoSchedule)
        If CurrentFamily = TableFamily.Norwegian Then
            Dim DecompressionLength As Double = 0
            If ModifiedSchedule.Decompression Then
                For Each decostop As DecoStep In ModifiedSchedule.Steps
                    DecompressionLength = DecompressionLength + decostop.Time
                Next
            End If

            If GetDiveProfile().FirstLevel.Depth > 30 Or MultiLevelDive_IsValid Or ModRiskFactors.ThermalComfort = ThermalComforts.Cold Or ModRiskFactors.Workload = Workloads.High Or DecompressionLength > 15 Then
                ModifiedSchedule.IsStrenuous = True
            Else
                ModifiedSchedule.IsStrenuous = False
            End If
        Else
            ModifiedSchedule.IsStrenuous = False
        End If
    End Sub

    ''' <summary>
    ''' Full reset including the first-level table selection; clearing previousDepthLimit forces the
    ''' next pass to look the depth row up again.
    ''' </summary>
    Private Sub ResetScheduleCalculations()
        ResetScheduleLimits_Complete(True)

        _recommendations.Clear()
        NotifyPropertyChanged(StringResources.GetString137())

        previousDepthLimit = Double.NaN
    End Sub

    ''' <summary>
    ''' ResetTable only controls the first-level schedule; both output schedules are always fully
    ''' reset through ResetScheduleOutputs, and multi-level targets are reset only for multi-level
    ''' dives.
    ''' </summary>
    Private Sub ResetScheduleLimits_Complete(Optional ByVal ResetTable As Boolean = False)
        FirstLevelSchedule.ResetDecoSchedule(ResetTable)
        ModRepetitive.ResetComputations()

        _multiLevelWarning = False
        _multiLevelWarningMessage = StringResources.GetString70()

        multiLevelValidLevels.Clear()
        NotifyPropertyChanged(StringResources.GetString123())
        NotifyPropertyChanged(StringResources.GetString124())
        NotifyPropertyChanged(StringResources.GetString125())
        NotifyPropertyChanged(StringResources.GetString126())

        If GetDiveProfile().MultiLevelDive Then
            For Each Target As MultiLevel In GetDiveProfile().MultiLevelDive_Targets
                Target.ResetState()
            Next
        End If

        _recommendedSafetyStop = False
        NotifyPropertyChanged(NameOf(RecommendedSafetyStop))

        ' Clearing the bottom-time limit forces ComputeSchedule to look the row up again on the
        ' next pass.
        previousBottomTimeLimit = Double.NaN
        ResetScheduleOutputs()
    End Sub

    Private Sub ResetScheduleOutputs()
        slowAscentPenalty = 0
        ' With no computed output, the penalized time falls back to the actual bottom time.
        _penalizedBottomTime = GetDiveProfile().FirstLevel.Time

        NotifyPropertyChanged(StringResources.GetString139())
        NotifyPropertyChanged(StringResources.GetString140())

        OutputSchedule.ResetDecoSchedule(True)
        OutputSchedule_Adjusted.ResetDecoSchedule(True)

    End Sub

    Private Sub ShowDepthErrorMessage(ByVal ErrorMessage As String)
        ' A depth error first resets everything, including the table row, and clears the other two
        ' errors because later stages are never reached.
        ResetScheduleCalculations()
        BottomTimeErrorOff()
        OutputSchedErrorOff()

        _depthError = True
        _depthErrorMessage = ErrorMessage

        NotifyPropertyChanged(StringResources.GetString144())
        NotifyPropertyChanged(StringResources.GetString145())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

    Private Sub ShowBottomTimeErrorMessage(ByVal ErrorMessage As String)
        ' A bottom-time error keeps the selected depth row (ResetTable false) but discards limits,
        ' targets and outputs.
        ResetScheduleLimits_Complete(False)
        OutputSchedErrorOff()

        _bottomTimeError = True
        _bottomTimeErrorMessage = ErrorMessage

        NotifyPropertyChanged(StringResources.GetString147())
        NotifyPropertyChanged(StringResources.GetString148())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

    Private Sub ShowOutputSchedErrorMessage(ByVal ErrorMessage As String)
        ' An output error only clears the output schedules; the first-level schedule and target
        ' states are kept.
        ResetScheduleOutputs()

        _outputSchedError = True
        _outputSchedErrorMessage = ErrorMessage

        NotifyPropertyChanged(StringResources.GetString149())
        NotifyPropertyChanged(StringResources.GetString150())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

    ''' <summary>
    ''' Warnings only set their flag and message and trigger no reset.
    ''' </summary>
    Private Sub ShowNitroxWarning(ByVal Msg As String)
        _nitroxWarning = True
        _nitroxWarningMessage = Msg

        NotifyPropertyChanged(StringResources.GetString151())
        NotifyPropertyChanged(StringResources.GetString152())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

    Private Sub ShowArchivedTableWarning(ByVal Msg As String)
        _archivedTableWarning = True
        _archivedTableWarningMessage = Msg

        NotifyPropertyChanged(StringResources.GetString153())
        NotifyPropertyChanged(StringResources.GetString154())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

#Region "Error codes, message clearance"
    ''' <summary>
    ''' The cleared message takes the same resource text used elsewhere for cleared messages and
    ''' empty repetition groups.
    ''' </summary>
    Private Sub DepthErrorOff()
        _depthError = False
        _depthErrorMessage = StringResources.GetString70()

        NotifyPropertyChanged(StringResources.GetString144())
        NotifyPropertyChanged(StringResources.GetString145())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

    Private Sub BottomTimeErrorOff()
        _bottomTimeError = False
        _bottomTimeErrorMessage = StringResources.GetString70()

        NotifyPropertyChanged(StringResources.GetString147())
        NotifyPropertyChanged(StringResources.GetString148())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

    Private Sub OutputSchedErrorOff()
        _outputSchedError = False
        _outputSchedErrorMessage = StringResources.GetString70()

        NotifyPropertyChanged(StringResources.GetString149())
        NotifyPropertyChanged(StringResources.GetString150())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

    Private Sub NitroxWarningOff()
        _nitroxWarning = False
        _nitroxWarningMessage = StringResources.GetString70()

        NotifyPropertyChanged(StringResources.GetString151())
        NotifyPropertyChanged(StringResources.GetString152())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub

    Private Sub ArchivedTableWarningOff()
        _archivedTableWarning = False
        _archivedTableWarningMessage = StringResources.GetString70()

        NotifyPropertyChanged(StringResources.GetString153())
        NotifyPropertyChanged(StringResources.GetString154())
        NotifyPropertyChanged(StringResources.GetString146())
    End Sub
#End Region

#End Region

#Region "IXML"

#Region "XML Elements"
    ''' <summary>
    ''' Writes the settings through the public getters, so a disallowed surface stop or custom speed
    ''' is saved as false and the speed is saved as the effective value; the element names reuse the
    ''' property-change names.
    ''' </summary>
    Friend Function CreateXmlNode(ByVal doc As XmlDocument, ByVal NodeName As String) As XmlElement Implements IXmlObject.CreateXmlNode
        Dim nodeParent As XmlElement = doc.CreateElement(NodeName)

        XmlUtilities.AppendChild(doc, nodeParent, AdditionalBottomTimeIncrements, StringResources.GetString113())
        XmlUtilities.AppendChild(doc, nodeParent, IncludeSafetyStop, StringResources.GetString114())
        XmlUtilities.AppendChild(doc, nodeParent, AddSurfaceStop, StringResources.GetString115())
        XmlUtilities.AppendChild(doc, nodeParent, CustomAscentSpeed, StringResources.GetString117())
        XmlUtilities.AppendChild(doc, nodeParent, CustomAscentSpeedValue, StringResources.GetString116())

        nodeParent.AppendChild(ModRepetitive.CreateXmlNode(doc, StringResources.GetString155()))
        nodeParent.AppendChild(ModRiskFactors.CreateXmlNode(doc, StringResources.GetString156()))

        Return nodeParent
    End Function
#End Region

#Region "XML load"

    ''' <summary>
    ''' True only when LoadFromXmlNode received no node; missing child elements fall back to
    ''' defaults without setting it.
    ''' </summary>
    Friend ReadOnly Property XmlLoadingFailed As Boolean
        Get
            Return _xmlLoadingFailed
        End Get
    End Property

    ''' <summary>
    ''' Writes the backing fields directly, with no recalculation or notification, so the schedules
    ''' stay unchanged until a recalculation is triggered. Missing elements default to 0, false or
    ''' NaN, and a NaN speed makes the getter fall back to the family default.
    ''' </summary>
    Friend Sub LoadFromXmlNode(ByVal nodeParent As XmlNode) Implements IXmlObject.LoadFromXmlNode
        _xmlLoadingFailed = False
        If nodeParent Is Nothing Then
            _xmlLoadingFailed = True
            Exit Sub
        End If

        Dim node As XmlNode

        _additionalBottomTimeIncrements = XmlUtilities.LoadElement_Integer(nodeParent, StringResources.GetString113(), 0)
        ' The two stop flags are read as integers, so any nonzero value loads as true.
        _includeSafetyStop = CBool(XmlUtilities.LoadElement_Integer(nodeParent, StringResources.GetString114(), 0))
        _addSurfaceStop = CBool(XmlUtilities.LoadElement_Integer(nodeParent, StringResources.GetString115(), 0))
        _customAscentSpeed = XmlUtilities.LoadElement_Boolean(nodeParent, StringResources.GetString117(), False)
        _customAscentSpeedValue = XmlUtilities.LoadElement_Double(nodeParent, StringResources.GetString116(), Double.NaN)


        ' Risk factors are loaded before repetitive data, and each modifier is loaded only when
        ' its element is present.
        node = nodeParent.SelectSingleNode(StringResources.GetString156())
        If Not node Is Nothing Then ModRiskFactors.LoadFromXmlNode(node)

        node = nodeParent.SelectSingleNode(StringResources.GetString155())
        If Not node Is Nothing Then ModRepetitive.LoadFromXmlNode(node)

        ' Optional multi-level mode element: when it is absent or not a valid boolean, the
        ' modifier's current mode is left unchanged.
        node = nodeParent.SelectSingleNode(StringResources.GetString157())
        Dim MultiLevelModeEnabled As Boolean
        If Not node Is Nothing Then
            If Boolean.TryParse(node.InnerText, MultiLevelModeEnabled) Then
                ModRepetitive.MultiLevelDive_Mode_IsEnabled = MultiLevelModeEnabled
            End If
        End If
    End Sub
#End Region

#End Region
End Class
