' Keeps a dive profile's decompression schedules in step with its inputs through a cascade of
' compute levels. L0 clears errors and recomputes both modifiers from the table, L1 picks the
' table depth, L2 picks the table bottom time and builds the first-level schedule, L3 chains the
' multilevel targets, and L4 builds the default and adjusted output schedules. Each level calls
' the next one, and the cascade stops at the first level that finds a depth, bottom-time or
' repetitive error, still refreshing the first level's time data and raising ScheduleComputed.
' Input setters re-enter the cascade at the lowest level their change affects, and cached lower
' table bounds let L1 and L2 skip lookups when they are called without forcing. Inputs and both
' modifiers round-trip through XML.
Imports System.Collections.ObjectModel
Imports DataStorageLibrary
Imports System.Xml
Imports App.Resources

''' <summary>
''' Outputs are read-only auto properties whose backing fields are written directly and then
''' announced by name through NotifyPropertyChanged, so every string passed there must match a
''' property name exactly or bound views will not refresh.
''' </summary>
Public Class ScheduleEditor
    Inherits ObservableObject
    Implements IXmlObject

    ''' <summary>
    ''' Each call of an L1 to L4 compute method ends by raising this exactly once, on the normal
    ''' path and on every early error exit, always with Nothing as the event data.
    ''' </summary>
    Event ScheduleComputed As EventHandler
#Region " Private Variables "

    'Infos
    Friend ReadOnly Property profile As DiveProfile

    Private ReadOnly Property divingtabledata As DecoTableData
        Get
            Return profile.DecoTableManager.DivingTableData
        End Get
    End Property

    Private ReadOnly Property familydetail As IFamilyDetail
        Get
            Return profile.DecoTableManager.FamilyDetail
        End Get
    End Property

    Private ReadOnly Property family As TableFamily
        Get
            Return profile.DecoTableManager.Family
        End Get
    End Property

#End Region
#Region " Properties - Modfifiers "

    ''' <summary>
    ''' Both modifiers are built in the constructor with a reference back to this editor;
    ''' ModRepetitive supplies EffectiveBottomTime and the penalty used in schedule lookups, and its
    ''' RepetitiveError stops L3 and L4.
    ''' </summary>
    ReadOnly Property ModRepetitive As ScheduleModifier_Repetitive
    ReadOnly Property ModRiskFactors As ScheduleModifier_RiskFactors

#End Region
#Region " Properties - Input Values "

    Private _additionalbottomtimeincrements As Integer = 0
    ''' <summary>
    ''' Increments only change the adjusted schedule and its NoD limit, so a change re-enters the
    ''' cascade at L4; OutputUpdate_RecommendedBottomTimeIncrements may also raise the backing field
    ''' without going through this setter.
    ''' </summary>
    Property AdditionalBottomTimeIncrements As Integer
        Get
            Return _additionalbottomtimeincrements
        End Get
        Set(value As Integer)
            ' The equality guard keeps an unchanged assignment from triggering a recompute and a
            ' change notification.
            If Not _additionalbottomtimeincrements = value Then
                _additionalbottomtimeincrements = value
                ComputeOutputs_L4()
                NotifyPropertyChanged("AdditionalBottomTimeIncrements")
            End If
        End Set
    End Property

    Private _includesafetystop As Boolean = False
    Property IncludeSafetyStop As Boolean
        Get
            Return _includesafetystop
        End Get
        Set(value As Boolean)
            If Not _includesafetystop = value Then
                _includesafetystop = value

                ' Families from None on put the safety stop directly into
                ' FirstLevelSchedule, so they must restart from L1. Table families add it only to
                ' the adjusted schedule, which L4 rebuilds.
                If Not family < TableFamily.None Then
                    ComputeOutputs_L1_FromFirstLevelDepth()
                Else
                    ComputeOutputs_L4()
                End If


                ' When the profile is a Planning whose custom schedule is selected, that editor
                ' rebuilds its schedule after this recompute so it picks up the new setting.
                If TypeOf profile Is Planning Then
                    With DirectCast(profile, Planning)
                        If .CustomIsSelected Then
                            .CustomEditor.UpdateOutputSchedule_FromBottomTime()
                        End If
                    End With
                End If
                NotifyPropertyChanged("IncludeSafetyStop")
            End If
        End Set
    End Property

    Private _addsurfacestop As Boolean = False
    Property AddSurfaceStop As Boolean
        Get
            ' The getter reports False while the table forbids surface stops but leaves the stored
            ' field alone, so the earlier choice reappears once a table allows it again; the
            ' setter compares against the field, so setting True while the field is already True
            ' does nothing even if the getter shows False.
            If profile.DecoTableManager.SurfaceStopAllowed Then
                Return _addsurfacestop
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If Not _addsurfacestop = value Then
                _addsurfacestop = value
                ComputeOutputs_L4()
                ' Same follow-up as in IncludeSafetyStop: a selected custom Planning schedule is
                ' rebuilt after the L4 pass.
                If TypeOf profile Is Planning Then
                    With DirectCast(profile, Planning)
                        If .CustomIsSelected Then
                            .CustomEditor.UpdateOutputSchedule_FromBottomTime()
                        End If
                    End With
                End If
                NotifyPropertyChanged("AddSurfaceStop")
            End If
        End Set
    End Property

    Private _customascentspeed As Boolean = False
    Property CustomAscentSpeed As Boolean
        Get
            ' As with AddSurfaceStop, the stored flag is hidden rather than cleared while the
            ' table disallows custom speeds.
            If profile.DecoTableManager.CustomSpeedAllowed Then
                Return _customascentspeed
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' When the table forbids custom speeds, any assigned value is ignored and a stored
            ' True is cleared, so the field can only become True on a table that allows it.
            Dim updateoutputs = False
            If profile.DecoTableManager.CustomSpeedAllowed Then
                If Not _customascentspeed = value Then
                    _customascentspeed = value
                    updateoutputs = True
                End If
            Else
                If _customascentspeed Then
                    _customascentspeed = False
                    updateoutputs = True
                End If
            End If
            If updateoutputs Then
                ' Switching custom speed off resets the stored speed to the table's water ascent
                ' speed, so the next time it is enabled it starts from the table value.
                If Not _customascentspeed Then
                    _customascentspeedvalue = familydetail.WaterAscentSpeed
                    NotifyPropertyChanged("CustomAscentSpeedValue")
                End If
                ComputeOutputs_L4()
            End If
            ' Raised on every assignment, even when nothing changed, so a view that tried to set a
            ' forbidden True is told to show the real value again.
            NotifyPropertyChanged("CustomAscentSpeed")
        End Set
    End Property
    ''' <summary>
    ''' NaN until a value is set or loaded; the getter never returns it while CustomAscentSpeed is
    ''' off because it falls back to the table speed.
    ''' </summary>
    Private _customascentspeedvalue As Double = Double.NaN
    Property CustomAscentSpeedValue As Double
        Get
            If CustomAscentSpeed Then
                Return _customascentspeedvalue
            Else
                Return familydetail.WaterAscentSpeed
            End If
        End Get
        Set(value As Double)
            Dim newvalue As Double
            ' NaN input is replaced with the table speed. Because NaN never compares equal, the
            ' first real assignment over the NaN default always counts as a change: field NaN,
            ' value 12 gives a stored 12 and a notification.
            If Double.IsNaN(value) Then
                newvalue = familydetail.WaterAscentSpeed
            Else
                newvalue = value
            End If
            If Not _customascentspeedvalue = newvalue Then
                _customascentspeedvalue = newvalue
                ' Only an active custom speed feeds the computations, so the recompute is skipped
                ' while the getter still returns the table speed.
                If CustomAscentSpeed Then
                    ComputeOutputs_L4()
                End If
                NotifyPropertyChanged("CustomAscentSpeedValue")
            End If
        End Set
    End Property

#End Region
#Region " Properties - Output Values "

    ''' <summary>
    ''' FirstLevelSchedule comes from the first level alone (L2); OutputSchedule uses the penalized
    ''' bottom time without increments or stops; OutputSchedule_Adjusted adds increments, safety
    ''' stop and surface stop (L4). The shown code only updates these instances in place through
    ''' UpdateFrom, ResetDecoSchedule and property writes.
    ''' </summary>
    ReadOnly Property FirstLevelSchedule As DecoSchedule = New DecoSchedule
    ReadOnly Property OutputSchedule As DecoSchedule = New DecoSchedule
    ReadOnly Property OutputSchedule_Adjusted As DecoSchedule = New DecoSchedule

    ''' <summary>
    ''' Set True only by the Norwegian branch of the first-level schedule update; ResetOutputs_L2
    ''' and the path for families from None on clear it.
    ''' </summary>
    ReadOnly Property RecommendedSafetyStop As Boolean

    ''' <summary>
    ''' SlowAscentPenality is the extra time of the direct ascent at the custom speed, never
    ''' negative; PenalizedBottomTime adds it to the bottom time used for the output schedule
    ''' lookups.
    ''' </summary>
    ReadOnly Property SlowAscentPenality As Double
    ReadOnly Property PenalizedBottomTime As Double

    ''' <summary>
    ''' Rebuilt by L3 from the profile's targets whose IsAccounted is True, keeping target order,
    ''' and emptied by ResetOutputs_L2; callers only get a read-only wrapper.
    ''' </summary>
    Private ReadOnly _multileveldive_validlevels As New List(Of MultiLevel)
    ReadOnly Property MultiLevelDive_ValidLevels As ReadOnlyCollection(Of MultiLevel)
        Get
            Return _multileveldive_validlevels.AsReadOnly
        End Get
    End Property
    ReadOnly Property MultiLevelDive_IsValid As Boolean
        Get
            ' Requires both a multilevel profile and at least one accounted level, so single-level
            ' dives and fully unaccounted chains take the single-level L4 path and hand Nothing to
            ' UpdateTimeData.
            Return profile.MultiLevelDive AndAlso MultiLevelDive_ValidLevels.Count > 0
        End Get
    End Property
    Friend ReadOnly Property MultiLevelDive_FirstValidLevel As MultiLevel
        Get
            If MultiLevelDive_IsValid Then
                Return MultiLevelDive_ValidLevels.First
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Filled by OutputUpdate_RecommendedBottomTimeIncrements on every L1 pass and emptied by
    ''' ResetOutputs_L1.
    ''' </summary>
    Private ReadOnly _recommendations As New List(Of String)
    ReadOnly Property Recommendations As ReadOnlyCollection(Of String)
        Get
            Return _recommendations.AsReadOnly
        End Get
    End Property

#End Region
#Region " Properties - Error Messages "

    ''' <summary>
    ''' Each flag is paired with a message below; the Apply and Hide methods set both together and
    ''' announce them along with EditorError.
    ''' </summary>
    ReadOnly Property DepthError As Boolean
    ReadOnly Property BottomTimeError As Boolean
    ReadOnly Property OutputSchedError As Boolean

    ReadOnly Property MultiLevelWarning As Boolean
    ReadOnly Property NitroxWarning As Boolean
    ReadOnly Property ArchivedTableWarning As Boolean

    ReadOnly Property DepthErrorMessage As String
    ReadOnly Property BottomTimeErrorMessage As String
    ReadOnly Property OutputSchedErrorMessage As String

    ReadOnly Property MultiLevelWarningMessage As String
    ReadOnly Property NitroxWarningMessage As String
    ReadOnly Property ArchivedTableWarningMessage As String

    ''' <summary>
    ''' Only the three errors count here: multilevel, nitrox and archived-table warnings never make
    ''' the editor report an error.
    ''' </summary>
    ReadOnly Property EditorError As Boolean
        Get
            Return DepthError Or BottomTimeError Or OutputSchedError
        End Get
    End Property

#End Region
#Region " Constructor "

    ''' <summary>
    ''' Nothing is computed here; the schedules stay in their initial state until a compute method
    ''' such as UpdateOutputs_L0_FromTable runs.
    ''' </summary>
    Friend Sub New(diveprofile As DiveProfile)
        _profile = diveprofile
        _ModRepetitive = New ScheduleModifier_Repetitive(Me)
        _ModRiskFactors = New ScheduleModifier_RiskFactors(Me)
    End Sub

#End Region
#Region " Apply New Inputs "

    ''' <summary>
    ''' Copies the preset's inputs straight into the backing fields, so no recompute or notification
    ''' happens and the caller must run the cascade afterwards. The preset's getters are read, so it
    ''' passes on its effective values: a custom speed its table forbids arrives as False with the
    ''' table speed. With no preset the current inputs stay and only the modifiers receive the new
    ''' dive data.
    ''' </summary>
    Friend Sub ApplyNewInputs(preset As ScheduleEditor, lastdivedata As RepetitiveDiveData, divestarted As Date, diverriskfactors As DiverRiskFactorData)

        If Not preset Is Nothing Then
            'Update Inputs => Without Outputs Updates
            _additionalbottomtimeincrements = preset.AdditionalBottomTimeIncrements
            _includesafetystop = preset.IncludeSafetyStop
            _addsurfacestop = preset.AddSurfaceStop

            _customascentspeed = preset.CustomAscentSpeed
            _customascentspeedvalue = preset.CustomAscentSpeedValue

            ModRepetitive.ApplyNewInputs(preset.ModRepetitive, lastdivedata, divestarted)
            ModRiskFactors.ApplyNewInputs(preset.ModRiskFactors, diverriskfactors)
        Else
            ModRepetitive.ApplyNewInputs(Nothing, lastdivedata, divestarted)
            ModRiskFactors.ApplyNewInputs(Nothing, diverriskfactors)
        End If

    End Sub

#End Region
#Region " Compute Outputs "

    ''' <summary>
    ''' Entry point after a table change: every error and warning is hidden first so that none from
    ''' the previous table survives, including the archived-table warning.
    ''' </summary>
    Sub UpdateOutputs_L0_FromTable()

        HideDepthError()
        HideBottomTimeError()
        HideIncrementError()
        HideNitroxWarning()
        HideArchivedTableWarning()

        'Compute new Modifiers => Without OutputUpdate
        ModRiskFactors.ComputeOutputs_FromTable()
        ModRepetitive.ComputeOutputs_FromTable()

        ' Clearing the outputs also clears both cached table bounds, so the L1 and L2 lookups
        ' below cannot be skipped.
        ResetOutputs_L1()
        ' The field is cleared directly rather than through the setter, so no L4 pass runs before
        ' L1 has picked a depth for the new table.
        If Not profile.DecoTableManager.CustomSpeedAllowed Then
            _customascentspeed = False
        End If
        NotifyPropertyChanged("CustomAscentSpeed")
        NotifyPropertyChanged("CustomAscentSpeedValue")
        ' Runs with the default forceupdate True, so the depth lookup always happens after a table
        ' change.
        ComputeOutputs_L1_FromFirstLevelDepth()

    End Sub

    ''' <summary>
    ''' forceupdate True makes the depth lookup run even when the cached row still covers the
    ''' equivalent air depth; False lets the row cache decide.
    ''' </summary>
    Friend Sub ComputeOutputs_L1_FromFirstLevelDepth(Optional forceupdate As Boolean = True)

        ' A NaN equivalent air depth resets everything from L1 down through ApplyDepthError and
        ' ends the pass here.
        If Double.IsNaN(profile.FirstLevel.EquivalentAirDepth) Then
            ApplyDepthError("Invalid Depth Value")
            profile.FirstLevel.UpdateTimeData(MultiLevelDive_FirstValidLevel, CustomAscentSpeedValue)
            RaiseEvent ScheduleComputed(Me, Nothing)
            Exit Sub
        End If

        'Outputs Updates
        OutputUpdate_RecommendedBottomTimeIncrements()
        Dim BottomtimeNeedsUpdate As Boolean
        ' Families from None on skip the tables and copy the depth as is; families before None go
        ' through a table lookup.
        If Not family < TableFamily.None Then
            BottomtimeNeedsUpdate = OutputUpdate_FirstLevelDepth_WithoutFamily()
        Else
            BottomtimeNeedsUpdate = OutputUpdate_FirstLevelDepth_WithFamily(forceupdate)
        End If

        'Compute Outputs => Recursive
        ComputeOutputs_L2_FromFirstLevelBottomTime(BottomtimeNeedsUpdate)

    End Sub

    Friend Sub ComputeOutputs_L2_FromFirstLevelBottomTime(Optional forceupdate As Boolean = True)

        ' A depth error set in L1, by a NaN depth or an out-of-range lookup, stops the cascade
        ' here.
        If DepthError Then
            profile.FirstLevel.UpdateTimeData(MultiLevelDive_FirstValidLevel, CustomAscentSpeedValue)
            RaiseEvent ScheduleComputed(Me, Nothing)
            Exit Sub
        End If

        If Double.IsNaN(profile.FirstLevel.Time) Then
            ApplyBottomTimeError("Invalid Bottom Time Value")
            profile.FirstLevel.UpdateTimeData(MultiLevelDive_FirstValidLevel, CustomAscentSpeedValue)
            RaiseEvent ScheduleComputed(Me, Nothing)
            Exit Sub
        End If

        'Outputs Schedule Update
        Dim GroupNeedsUpdate As Boolean
        If Not family < TableFamily.None Then
            GroupNeedsUpdate = OutputUpdate_FirstLevelSchedData_WithoutFamily()
        Else
            GroupNeedsUpdate = OutputUpdate_FirstLevelSchedData_WithFamily(forceupdate)
        End If

        'Compute Outputs => Recursive
        ComputeOutputs_L3_FromMultilevelData(0, GroupNeedsUpdate)

    End Sub

    ''' <summary>
    ''' lvlindex lets a caller restart the chain at a changed level. With forceupdate False the loop
    ''' recomputes no level, and the pass only rebuilds the valid-level list and time data from the
    ''' levels' existing outputs.
    ''' </summary>
    Friend Sub ComputeOutputs_L3_FromMultilevelData(Optional lvlindex As Integer = 0, Optional forceupdate As Boolean = True)

        ' A repetitive error from L2, or an earlier depth or bottom-time error, ends the pass
        ' before any multilevel work.
        If ModRepetitive.RepetitiveError Or DepthError Or BottomTimeError Then
            profile.FirstLevel.UpdateTimeData(MultiLevelDive_FirstValidLevel, CustomAscentSpeedValue)
            RaiseEvent ScheduleComputed(Me, Nothing)
            Exit Sub
        End If

        'First Level Warning
        _MultiLevelWarning = False
        _MultiLevelWarningMessage = ""
        If FirstLevelSchedule.Decompression Then
            _MultiLevelWarning = True
            _MultiLevelWarningMessage = "First Level is not NoD"
        ElseIf family = TableFamily.Norwegian And Not String.IsNullOrWhiteSpace(FirstLevelSchedule.RepetitionGroup) Then
            ' Asc returns the character code of the first character of the group, so any group
            ' that sorts after "N" triggers the warning: "O" gives 79, above 78.
            If Asc(FirstLevelSchedule.RepetitionGroup) > 78 Then
                _MultiLevelWarning = True
                _MultiLevelWarningMessage = "First Level Group is exceeding ""N"" "
            End If
        End If

        ' A negative lvlindex or one at or past the target count skips level recomputation but
        ' still rebuilds the valid levels below.
        If profile.MultiLevelDive AndAlso
           (lvlindex >= 0 And profile.MultiLevelDive_Targets.Count > lvlindex) Then

            'Compute Multilevels Outputs
            For n As Integer = lvlindex To profile.MultiLevelDive_Targets.Count - 1

                Dim currentlevel As MultiLevel = profile.MultiLevelDive_Targets(n)

                If n = 0 Then

                    ' Level 0 is chained from the first-level schedule, and False is always passed
                    ' for its last argument, whereas later levels pass whether their predecessor
                    ' is unaccounted.
                    If forceupdate Then 'True after Bottom Time Update
                        'First Level
                        currentlevel.ComputeOutputs_FromPreviousLevel(FirstLevelSchedule.TableDepth, FirstLevelSchedule.TableDepthVal, FirstLevelSchedule.RepetitionGroup, FirstLevelSchedule.Decompression, False)
                    End If

                Else

                    If forceupdate Then 'True after Previous Level Outputs Change
                        Dim previouslevel As MultiLevel = profile.MultiLevelDive_Targets(n - 1)
                        ' Each level reads its predecessor's freshly computed outputs, so the loop
                        ' must run in ascending order.
                        currentlevel.ComputeOutputs_FromPreviousLevel(previouslevel.TableDepth, previouslevel.TableDepthVal, previouslevel.RepetitionGroup, previouslevel.RequiresDecompression, Not previouslevel.IsAccounted)
                    End If

                End If
            Next
        End If

        _multileveldive_validlevels.Clear()
        If profile.MultiLevelDive Then
            For Each MltLvl In profile.MultiLevelDive_Targets
                If MltLvl.IsAccounted Then
                    _multileveldive_validlevels.Add(MltLvl)
                Else
                    ' Unaccounted levels get their time data cleared with Nothing and NaN so they
                    ' show no timing.
                    MltLvl.UpdateTimeData(Nothing, Double.NaN)
                End If
            Next

            ' Each valid level is linked to the next valid level, not the next target. Example:
            ' targets A (accounted), B (not), C (accounted) give A linked to C, C linked to
            ' Nothing, and B cleared above.
            For Each MltLvl In MultiLevelDive_ValidLevels
                Dim currentindex = MultiLevelDive_ValidLevels.IndexOf(MltLvl)
                Dim nextlevel As MultiLevel = Nothing
                If currentindex < MultiLevelDive_ValidLevels.Count - 1 Then
                    nextlevel = MultiLevelDive_ValidLevels(currentindex + 1)
                End If

                MltLvl.UpdateTimeData(nextlevel, CustomAscentSpeedValue)
            Next
        End If

        NotifyPropertyChanged("MultiLevelWarning")
        NotifyPropertyChanged("MultiLevelWarningMessage")

        NotifyPropertyChanged("MultiLevelDive_ValidLevels")
        NotifyPropertyChanged("MultiLevelDive_IsValid")

        'Compute Outputs => Recursive
        ComputeOutputs_L4()

    End Sub

    ''' <summary>
    ''' Private; input setters that only touch increments, stops or ascent speed re-enter here,
    ''' reusing the first-level schedule and the multilevel outputs as they stand.
    ''' </summary>
    Private Sub ComputeOutputs_L4()
        'Comput Adjustments

        If ModRepetitive.RepetitiveError Or DepthError Or BottomTimeError Then
            profile.FirstLevel.UpdateTimeData(MultiLevelDive_FirstValidLevel, CustomAscentSpeedValue)
            RaiseEvent ScheduleComputed(Me, Nothing)
            Exit Sub
        End If

        'Hide Incremented Deco Key Error
        HideIncrementError()

        If Not family < TableFamily.None Then
            OutputUpdate_DefaultAndAdjustedScheds_WithoutFamily()
        Else
            ' The multilevel builder needs at least one accounted level; otherwise the
            ' single-level builder runs even on a multilevel profile.
            If MultiLevelDive_IsValid Then
                OutputUpdate_DefaultAndAdjustedScheds_MultiLevel_WithFamily()
            Else
                OutputUpdate_DefaultAndAdjustedScheds_SingleLevel_WithFamily()
            End If
        End If

        ' Runs whether or not a builder stopped on an increment error, so first-level timing
        ' always follows the latest first valid level and ascent speed.
        profile.FirstLevel.UpdateTimeData(MultiLevelDive_FirstValidLevel, CustomAscentSpeedValue)
        RaiseEvent ScheduleComputed(Me, Nothing)

    End Sub

#End Region
#Region " Compute - First Level Depth "

    ''' <summary>
    ''' Lower bound of the current depth row: while the equivalent air depth stays above it and at
    ''' or below TableDepthVal, the row still applies. NaN, set by ResetOutputs_L1, forces a lookup.
    ''' </summary>
    Private cachedvalue_inferiortabledepth As Double = Double.NaN
    Private Function OutputUpdate_FirstLevelDepth_WithoutFamily() As Boolean

        ' The depth text is rounded up while the value keeps the exact depth: 18.2 gives "19" and
        ' 18.2.
        FirstLevelSchedule.TableDepth = Math.Ceiling(profile.FirstLevel.Depth).ToString("F0")
        FirstLevelSchedule.TableDepthVal = profile.FirstLevel.Depth

        HideDepthError()
        Return False

    End Function

    ''' <summary>
    ''' Returns True when a lookup ran, which forces L2 to recompute the bottom time for the new
    ''' row.
    ''' </summary>
    Private Function OutputUpdate_FirstLevelDepth_WithFamily(forceupdate As Boolean) As Boolean

        Dim doupdate As Boolean = True

        'Action Validation
        If Not Double.IsNaN(cachedvalue_inferiortabledepth) And
            Not Double.IsNaN(FirstLevelSchedule.TableDepthVal) Then
            ' Example with a cached bound of 15 and a table depth of 18: an equivalent air depth
            ' of 17 or 18 keeps the row; 15 or 18.5 triggers a lookup, the lower end being
            ' exclusive and the upper end inclusive.
            If cachedvalue_inferiortabledepth < profile.FirstLevel.EquivalentAirDepth And
                profile.FirstLevel.EquivalentAirDepth <= FirstLevelSchedule.TableDepthVal Then
                'No Update Needed
                doupdate = False
            End If
        End If

        doupdate = doupdate Or forceupdate

        If doupdate Then

            'Compute Depth
            Dim OutOfRange = False
            ' The lookup uses the equivalent air depth rather than the actual depth, with zero
            ' increments, and writes the depth text, depth value and new lower bound.
            divingtabledata.GetScheduleDepth(profile.FirstLevel.EquivalentAirDepth, 0,
                                             FirstLevelSchedule.TableDepth, FirstLevelSchedule.TableDepthVal,
                                             OutOfRange, cachedvalue_inferiortabledepth)

            'Apply OutOfRange
            If OutOfRange Then
                ApplyDepthError("Depth out of range")
                ' Returns True after the error; L2 then stops on DepthError before using the
                ' forced update.
                Return doupdate
            End If

        End If

        ' A ppO2 above 1.5 on a table that allows nitrox is only a warning: the table depth stays.
        If profile.DecoTableManager.NitroxAllowed AndAlso profile.FirstLevel.PartialPressureOxygen > 1.5 Then
            ApplyNitroxWarning(StringResources.GetString129())
        Else
            HideNitroxWarning()
        End If

        ' Reached after a successful lookup or a skipped one; a skip still counts as a valid
        ' depth.
        HideDepthError()
        Return doupdate

    End Function

    ''' <summary>
    ''' Runs on every L1 pass. It can only raise the increments above the user's value and switch
    ''' the surface stop on, writing the backing fields without a recompute since the cascade
    ''' reaches L4 afterwards.
    ''' </summary>
    Friend Sub OutputUpdate_RecommendedBottomTimeIncrements()

        _recommendations.Clear()
        If profile.DecoTableManager.BTIncrementsAllowed Then

            Dim recommendedincrements As Integer = 0

            ' The table's own increment count is the baseline; zero or a negative value adds no
            ' recommendation and leaves the baseline at 0.
            If familydetail.BTIncrements = 1 Then
                _recommendations.Add("+" & familydetail.BTIncrements.ToString & " BT Increment is recommended by table")
                recommendedincrements = familydetail.BTIncrements

            ElseIf familydetail.BTIncrements > 1 Then
                _recommendations.Add("+" & familydetail.BTIncrements.ToString & " BT Increments are recommended by table")
                recommendedincrements = familydetail.BTIncrements

            End If

            ' Example for a Norwegian table without surface stops: a table count of 1 and a
            ' TotalRiskFactor of 5 recommend 2 increments; a TotalRiskFactor of 6 recommends 3.
            Select Case family
                Case TableFamily.McDermott
                    'More than 100fsw => 1 BTI

                    If profile.FirstLevel.EquivalentAirDepth > 100 Then
                        _recommendations.Add("+1 BT increment is recommended for deep dive")
                        recommendedincrements += 1
                    End If

                Case TableFamily.Norwegian
                    'Risk Factors

                    If profile.DecoTableManager.SurfaceStopAllowed Then
                        'Optionnal O2 Stop
                        If ModRiskFactors.TotalRiskFactor >= 4 Then
                            _recommendations.Add("+1 O2 Stop is recommended to account risk factors")
                            If Not AddSurfaceStop Then
                                _addsurfacestop = True
                            End If
                        End If

                    ElseIf ModRiskFactors.TotalRiskFactor = 5 Then
                        _recommendations.Add("+1 BT Increment is recommended to account risk factors")
                        recommendedincrements += 1
                    ElseIf ModRiskFactors.TotalRiskFactor > 5 Then
                        _recommendations.Add("+2 BT Increments are recommended to account risk factors")
                        recommendedincrements += 2
                    End If

            End Select

            'Don't Override User Change
            If recommendedincrements > AdditionalBottomTimeIncrements Then
                _additionalbottomtimeincrements = recommendedincrements
            End If

        Else
            ' Tables that allow no increments force both the increments and the surface stop off,
            ' discarding any earlier user choice.
            _addsurfacestop = False
            _additionalbottomtimeincrements = 0

        End If

        NotifyPropertyChanged("AddSurfaceStop")
        NotifyPropertyChanged("AdditionalBottomTimeIncrements")

        NotifyPropertyChanged("Recommendations")

    End Sub

#End Region
#Region " Compute - First Level Bottom Time "

    ''' <summary>
    ''' Lower bound of the current bottom-time row, checked against the effective bottom time; NaN,
    ''' set by ResetOutputs_L2, forces a lookup.
    ''' </summary>
    Private cachedvalue_inferiortablebottomtime As Double = Double.NaN
    ''' <summary>
    ''' Families from None on keep only the bottom time, rounded up as text (42.3 gives "43"), and
    ''' blank all table data, so the safety stop is the only step this schedule can get.
    ''' </summary>
    Private Function OutputUpdate_FirstLevelSchedData_WithoutFamily() As Boolean

        FirstLevelSchedule.TableBottomTime = Math.Ceiling(profile.FirstLevel.Time).ToString("F0")
        FirstLevelSchedule.NoDLimit1 = Double.NaN
        FirstLevelSchedule.NoDLimit2 = Double.NaN
        FirstLevelSchedule.RepetitionGroup = ""
        FirstLevelSchedule.BottomTimeRestriction = False
        FirstLevelSchedule.ShouldBeAvoided = False
        FirstLevelSchedule.IsStrenuous = False

        FirstLevelSchedule.Steps.Clear()
        If IncludeSafetyStop Then
            ' The stop takes the family's safety stop depth and its SafetyStopTime1 value.
            Dim __newstep As New DecoStep("Safety Stop", familydetail.SafetyStopDepth, familydetail.SafetyStopTime1, "", False)
            FirstLevelSchedule.Steps.Add(__newstep)
        End If
        FirstLevelSchedule.NotifyDecoStepsChange()

        _RecommendedSafetyStop = False
        NotifyPropertyChanged("RecommendedSafetyStop")

        HideBottomTimeError()
        Return False

    End Function

    ''' <summary>
    ''' The repetitive penalty is computed first because every later check and lookup uses
    ''' ModRepetitive.EffectiveBottomTime rather than the raw bottom time.
    ''' </summary>
    Private Function OutputUpdate_FirstLevelSchedData_WithFamily(forceupdate As Boolean) As Boolean

        If Double.IsNaN(profile.FirstLevel.Time) Then
            ApplyBottomTimeError("Invalid Bottom Time Value")
            Return False
        End If

        'DepthCheck
        ModRepetitive.OutputUpdate_PenalityAndEBT(FirstLevelSchedule.TableDepth, profile.FirstLevel.Time)

        ' Returns without setting a bottom-time error; L3 then stops on
        ' ModRepetitive.RepetitiveError.
        If ModRepetitive.RepetitiveError Then
            Return False
        End If
        ModRepetitive.OutputUpdate_DiveIsRepetitive()

        Dim newscheduleneedsupdate As Boolean = True

        'Action Validation
        If Not Double.IsNaN(cachedvalue_inferiortablebottomtime) And
            Not Double.IsNaN(FirstLevelSchedule.TableBottomTimeVal) Then

            ' Unlike the depth check, both ends here are exclusive: with a cached bound of 30 and
            ' a row value of 40, an effective time of 35 keeps the row while 40 forces a lookup.
            If cachedvalue_inferiortablebottomtime < ModRepetitive.EffectiveBottomTime And
                ModRepetitive.EffectiveBottomTime < FirstLevelSchedule.TableBottomTimeVal Then
                'No Update Needed
                newscheduleneedsupdate = False
            End If
        End If

        If Not newscheduleneedsupdate AndAlso ((family = TableFamily.DCIEM_Ft Or family = TableFamily.DCIEM_M) And ModRepetitive.DiveIsRepetitive) Then
            'Dcietm accounts repetitive dives differently
            If FirstLevelSchedule.Decompression And profile.FirstLevel.Time <= FirstLevelSchedule.NoDLimit2 Then
                newscheduleneedsupdate = True
            ElseIf Not FirstLevelSchedule.Decompression And profile.FirstLevel.Time > FirstLevelSchedule.NoDLimit2 Then
                newscheduleneedsupdate = True
            End If
        End If

        newscheduleneedsupdate = newscheduleneedsupdate Or forceupdate

        If newscheduleneedsupdate Then

            'Compute Schedule
            Dim bottomtimeOOR As Boolean = False
            ' The lookup uses zero increments and writes the bottom-time text, its value and the
            ' new lower bound.
            divingtabledata.GetScheduleBottomTime(FirstLevelSchedule.TableDepth, ModRepetitive.EffectiveBottomTime, 0,
                                                  FirstLevelSchedule.TableBottomTime, FirstLevelSchedule.TableBottomTimeVal,
                                                  bottomtimeOOR, cachedvalue_inferiortablebottomtime)

            'Apply OOR
            If bottomtimeOOR Then
                ApplyBottomTimeError("Bottom Time out of range")
                Return False
            End If

            HideBottomTimeError()

            'Schedule Name
            OutputUpdate_SchedNoDLimits(FirstLevelSchedule, 0)

            ' The water row is fetched once and passed on, so the step builder does not look it up
            ' again.
            Dim currentrow = divingtabledata.GetWaterSchedule(FirstLevelSchedule.TableDepth, FirstLevelSchedule.TableBottomTime)
            FirstLevelSchedule.RepetitionGroup = divingtabledata.GetScheduleGroup(currentrow)

            Dim restrictions = divingtabledata.GetRestrictions(currentrow)
            FirstLevelSchedule.BottomTimeRestriction = restrictions.BottomTimeRestriction
            FirstLevelSchedule.ShouldBeAvoided = restrictions.ShouldBeAvoided

            ' No safety or surface stop is requested here; those appear only in the adjusted
            ' schedule, and the repetitive dive is accounted while multilevel is not.
            OutputUpdate_SchedDecoSteps(FirstLevelSchedule, False, False, True, False, currentrow)
            OutputUpdate_SchedStrenuous(FirstLevelSchedule)

        End If

        If family = TableFamily.Norwegian Then
            If FirstLevelSchedule.TableDepthVal > 9 Then
                _RecommendedSafetyStop = True
                NotifyPropertyChanged("RecommendedSafetyStop")
            End If
        End If

        ' True whenever the schedule was rebuilt, which makes L3 re-chain every multilevel target
        ' from the first one.
        Return newscheduleneedsupdate

    End Function

#End Region
#Region " Compute - Schedule "

    Private Sub OutputUpdate_SchedNoDLimits(sched As DecoSchedule, increments As Integer)

        ' NoDLimit2 starts as NaN on every call and is filled only for DCIEM families on a
        ' repetitive dive.
        sched.NoDLimit2 = Double.NaN

        If Not family < TableFamily.None Then
            'No NoDLimit1

            sched.NoDLimit1 = Double.NaN

        Else
            'W Deco Steps

            sched.NoDLimit1 = divingtabledata.GetNoDLimit(sched.TableDepth, increments)

            If ModRepetitive.DiveIsRepetitive Then
                'Repetitive Penality

                If Not Double.IsNaN(ModRepetitive.Penality) Then
                    sched.NoDLimit1 -= ModRepetitive.Penality
                    If sched.NoDLimit1 <= 0 Then
                        sched.NoDLimit1 = 0
                    End If
                End If

                If family = TableFamily.DCIEM_Ft Or family = TableFamily.DCIEM_M Then
                    ' The second limit is taken from the DCIEM repetitive table using the exact
                    ' table depth value and the repetition factor.
                    profile.DecoTableManager.TableData_DCIEMRepetitive.GetNoDLimit(sched.TableDepthVal, ModRepetitive.LD_RepetitionFactorVal, sched.NoDLimit2)
                End If

            End If

        End If

    End Sub

    Private Sub OutputUpdate_SchedDecoSteps(sched As DecoSchedule, safetystop As Boolean, surfacestop As Boolean, accountrepetitive As Boolean, accountmultilevel As Boolean, waterrow As DataRow)


        ' Families from None on never get steps from this method.
        sched.Steps.Clear()

        If Not family < TableFamily.None Then
            sched.NotifyDecoStepsChange()
            Exit Sub

        ElseIf waterrow Is Nothing Then
            ' Callers may pass Nothing for the row, in which case it is looked up from the
            ' schedule's own depth and bottom-time text.
            waterrow = divingtabledata.GetWaterSchedule(sched.TableDepth, sched.TableBottomTime)

        End If

        If accountrepetitive And ModRepetitive.DiveIsRepetitive Then
            'Repetitive Dive

            If family = TableFamily.DCIEM_Ft Or family = TableFamily.DCIEM_M Then
                ' When the actual bottom time passes NoDLimit2 while the effective time is still
                ' within NoDLimit1, a single stop of time 5 at depth 10 (DCIEM_Ft) or 3
                ' (otherwise) replaces the table steps.
                If profile.FirstLevel.Time > sched.NoDLimit2 And ModRepetitive.EffectiveBottomTime <= sched.NoDLimit1 Then
                    Dim __newstep As DecoStep
                    Select Case family
                        Case TableFamily.DCIEM_Ft
                            __newstep = New DecoStep("Stop", 10, 5, "Air", False)
                        Case Else
                            __newstep = New DecoStep("Stop", 3, 5, "Air", False)
                    End Select
                    sched.Steps.Add(__newstep)
                    sched.NotifyDecoStepsChange()
                Else
                    ' Every other case takes the water and surface rows together with the safety
                    ' and surface stop flags and lets the table build the steps into sched.Steps.
                    Dim surfacerow = divingtabledata.GetSurfaceSchedule(sched.TableDepth, sched.TableBottomTime)
                    divingtabledata.GetDecoSteps(sched.Steps, waterrow, surfacerow, safetystop, surfacestop, profile.DecoTableManager, accountmultilevel, sched.TableDepthVal)
                End If
            Else
                Dim surfacerow = divingtabledata.GetSurfaceSchedule(sched.TableDepth, sched.TableBottomTime)
                divingtabledata.GetDecoSteps(sched.Steps, waterrow, surfacerow, safetystop, surfacestop, profile.DecoTableManager, accountmultilevel, sched.TableDepthVal)
            End If
        Else
            'New Dive

            Dim surfacerow = divingtabledata.GetSurfaceSchedule(sched.TableDepth, sched.TableBottomTime)
            divingtabledata.GetDecoSteps(sched.Steps, waterrow, surfacerow, safetystop, surfacestop, profile.DecoTableManager, accountmultilevel, sched.TableDepthVal)

        End If


        '### Special Case: a multi-level schedule without steps gets one stop (not the first
        ' level's schedule, which L2 builds before L3 has renewed the valid levels)
        If sched.Steps.Count = 0 And accountmultilevel And MultiLevelDive_IsValid And (family = TableFamily.DCIEM_Ft Or family = TableFamily.DCIEM_M) Then
            Dim __newstep As DecoStep
            Select Case family
                Case TableFamily.DCIEM_Ft
                    __newstep = New DecoStep("Stop", 10, 5, "Air", False)
                Case Else
                    __newstep = New DecoStep("Stop", 3, 5, "Air", False)
            End Select
            sched.Steps.Add(__newstep)
            sched.NotifyDecoStepsChange()
        End If

        ' Each ascent leg gets extra time equal to distance divided by the custom speed minus
        ' distance divided by the table speed. Example with a table speed of 15 and a custom speed
        ' of 10, from 30 to a first stop at 3: 27/10 - 27/15 = 0.9 added to that stop.
        If CustomAscentSpeed AndAlso ((family = TableFamily.DCIEM_Ft And CustomAscentSpeedValue < 50) Or (family = TableFamily.DCIEM_M And CustomAscentSpeedValue < 15)) Then

            If sched.Steps.Count > 0 Then
                Dim depthstart As Double
                ' The ascent starts from the deepest target's depth only when valid levels exist;
                ' otherwise it starts from the first level's actual depth, not the equivalent air
                ' depth.
                If MultiLevelDive_ValidLevels.Count > 0 Then
                    depthstart = MultiLevelDive_ValidLevels.Last.Depth
                Else
                    depthstart = profile.FirstLevel.Depth
                End If

                Dim depthfirststop = sched.Steps.First.Depth

                'Default Pentality
                Dim timeatdefaultascentspeed = (depthstart - depthfirststop) / familydetail.WaterAscentSpeed

                'New Penality
                Dim timeatcustomascentspeed = (depthstart - depthfirststop) / CustomAscentSpeedValue

                'Apply Penality
                Dim __slowascentpenality = timeatcustomascentspeed - timeatdefaultascentspeed
                If __slowascentpenality > 0 Then
                    sched.Steps.First.SetSlowAscentPenality(__slowascentpenality)
                End If

                ' Later legs run stop to stop, each penalty going to the shallower stop of the
                ' leg.
                If sched.Steps.Count > 1 Then
                    For n = 1 To sched.Steps.Count - 1
                        depthstart = sched.Steps(n - 1).Depth
                        depthfirststop = sched.Steps(n).Depth

                        timeatdefaultascentspeed = (depthstart - depthfirststop) / familydetail.WaterAscentSpeed
                        timeatcustomascentspeed = (depthstart - depthfirststop) / CustomAscentSpeedValue

                        __slowascentpenality = timeatcustomascentspeed - timeatdefaultascentspeed
                        If __slowascentpenality > 0 Then
                            sched.Steps(n).SetSlowAscentPenality(__slowascentpenality)
                        End If
                    Next
                End If

            Else
                'NoD

                Dim depthstart As Double
                If MultiLevelDive_ValidLevels.Count > 0 Then
                    depthstart = MultiLevelDive_ValidLevels.Last.Depth
                Else
                    depthstart = profile.FirstLevel.Depth
                End If
                Dim depthstop As Double = 0

                'Default Pentality
                Dim timeatdefaultascentspeed = (depthstart - depthstop) / familydetail.WaterAscentSpeed

                'New Penality
                Dim timeatcustomascentspeed = (depthstart - depthstop) / CustomAscentSpeedValue

                'Apply Penality
                Dim __slowascentpenality As Double = timeatcustomascentspeed - timeatdefaultascentspeed
                If __slowascentpenality > 0 Then
                    Dim __step As DecoStep
                    Select Case family
                        Case TableFamily.DCIEM_Ft
                            __step = New DecoStep("Stop", 10, __slowascentpenality, "Air", False)
                        Case Else
                            __step = New DecoStep("Stop", 3, __slowascentpenality, "Air", False)
                    End Select

                    sched.Steps.Add(__step)
                    sched.NotifyDecoStepsChange()
                End If

            End If
        End If

        sched.NotifyDecoStepsChange()

    End Sub

    ''' <summary>
    ''' Only Norwegian tables mark schedules as strenuous; deco time is summed only for
    ''' decompression schedules, and any single condition is enough. Example: a 25 deep first level
    ''' with 16 minutes of steps is strenuous.
    ''' </summary>
    Private Sub OutputUpdate_SchedStrenuous(sched As DecoSchedule)

        If Not family = TableFamily.Norwegian Then
            sched.IsStrenuous = False
            Exit Sub
        End If

        Dim TotalDecoTime As Double = 0
        If sched.Decompression Then
            For Each __step In sched.Steps
                TotalDecoTime += __step.Time
            Next
        End If

        ' The depth checked is always the first level's, even for the output schedules.
        If profile.FirstLevel.Depth > 30 Or
            MultiLevelDive_IsValid Or
            ModRiskFactors.ThermalComfort = ThermalComforts.Cold Or
            ModRiskFactors.Workload = Workloads.High Or
            TotalDecoTime > 15 Then

            sched.IsStrenuous = True
        Else
            sched.IsStrenuous = False
        End If


    End Sub

#End Region
#Region " Compute - Adjustements "

    ''' <summary>
    ''' Families from None on get no slow ascent penalty and ignore increments, so both output
    ''' schedules are plain copies of the first-level schedule.
    ''' </summary>
    Private Sub OutputUpdate_DefaultAndAdjustedScheds_WithoutFamily()

        _SlowAscentPenality = 0
        _PenalizedBottomTime = profile.FirstLevel.Time
        NotifyPropertyChanged("SlowAscentPenality")
        NotifyPropertyChanged("PenalizedBottomTime")

        OutputSchedule.UpdateFrom(FirstLevelSchedule)

        OutputSchedule_Adjusted.UpdateFrom(FirstLevelSchedule)


        HideIncrementError()

    End Sub

    Private Sub OutputUpdate_DefaultAndAdjustedScheds_SingleLevel_WithFamily()

        ' The penalty covers a direct ascent from the first level's actual depth to the surface,
        ' floored at 0. Example with a table speed of 15 and a custom speed of 10 from 30: 3 - 2 =
        ' 1, so the penalized time is the effective bottom time plus 1.
        If CustomAscentSpeed AndAlso ((family = TableFamily.DCIEM_Ft And CustomAscentSpeedValue < 50) Or (family = TableFamily.DCIEM_M And CustomAscentSpeedValue < 15)) Then
            'GetPenalty

            Dim __effectivestartdepth = profile.FirstLevel.Depth
            Dim __effectivestopdepth = 0
            Dim timeatdefaultascentspeed = (__effectivestartdepth - __effectivestopdepth) / familydetail.WaterAscentSpeed
            Dim timeatascentspeed = (__effectivestartdepth - __effectivestopdepth) / CustomAscentSpeedValue
            _SlowAscentPenality = timeatascentspeed - timeatdefaultascentspeed

            If _SlowAscentPenality < 0 Then
                _SlowAscentPenality = 0
            End If

        Else
            _SlowAscentPenality = 0

        End If

        _PenalizedBottomTime = ModRepetitive.EffectiveBottomTime + _SlowAscentPenality
        NotifyPropertyChanged("SlowAscentPenality")
        NotifyPropertyChanged("PenalizedBottomTime")

        OutputSchedule.TableDepth = FirstLevelSchedule.TableDepth
        OutputSchedule.TableDepthVal = FirstLevelSchedule.TableDepthVal

        Dim OutOfRange As Boolean = False
        ' Zero increments give the unincremented schedule; a literal NaN is passed for the lower
        ' bound, so nothing is written back into the L2 cache.
        divingtabledata.GetScheduleBottomTime(OutputSchedule.TableDepth, PenalizedBottomTime, 0, OutputSchedule.TableBottomTime,
                                              OutputSchedule.TableBottomTimeVal, OutOfRange, Double.NaN)
        If OutOfRange Then
            ApplyIncrementError("Slow Ascent Penalized Bottom Time out of range")
            Exit Sub
        End If
        ' Limits are taken with zero increments and, on a repetitive dive, reduced by the
        ' repetitive penalty.
        OutputUpdate_SchedNoDLimits(OutputSchedule, 0)

        Dim currentschedulerow = divingtabledata.GetWaterSchedule(OutputSchedule.TableDepth, OutputSchedule.TableBottomTime)
        OutputSchedule.RepetitionGroup = divingtabledata.GetScheduleGroup(currentschedulerow)

        Dim restrictions = divingtabledata.GetRestrictions(currentschedulerow)
        OutputSchedule.BottomTimeRestriction = restrictions.BottomTimeRestriction
        OutputSchedule.ShouldBeAvoided = restrictions.ShouldBeAvoided

        ' The default schedule carries no safety or surface stop; those belong only in the
        ' adjusted schedule.
        OutputUpdate_SchedDecoSteps(OutputSchedule, False, False, True, False, currentschedulerow)
        OutputUpdate_SchedStrenuous(OutputSchedule)


        'Incremented
        If AdditionalBottomTimeIncrements < 1 And
            Not IncludeSafetyStop And
            Not AddSurfaceStop Then

            OutputSchedule_Adjusted.UpdateFrom(OutputSchedule)
        Else
            OutputSchedule_Adjusted.TableDepth = OutputSchedule.TableDepth
            OutputSchedule_Adjusted.TableDepthVal = OutputSchedule.TableDepthVal

            OutOfRange = False
            ' The adjusted lookup adds the increments on top of the same penalized bottom time.
            divingtabledata.GetScheduleBottomTime(OutputSchedule_Adjusted.TableDepth, PenalizedBottomTime, AdditionalBottomTimeIncrements, OutputSchedule_Adjusted.TableBottomTime, OutputSchedule_Adjusted.TableBottomTimeVal, OutOfRange, Double.NaN)
            If OutOfRange Then
                ApplyIncrementError("Incremented Bottom Time out of range")
                Exit Sub
            End If
            OutputUpdate_SchedNoDLimits(OutputSchedule_Adjusted, AdditionalBottomTimeIncrements)

            currentschedulerow = divingtabledata.GetWaterSchedule(OutputSchedule_Adjusted.TableDepth, OutputSchedule_Adjusted.TableBottomTime)
            ' Norwegian tables keep the unincremented schedule's group; other tables take the
            ' group of the incremented row.
            If family = TableFamily.Norwegian Then
                OutputSchedule_Adjusted.RepetitionGroup = OutputSchedule.RepetitionGroup
            Else
                OutputSchedule_Adjusted.RepetitionGroup = divingtabledata.GetScheduleGroup(currentschedulerow)
            End If

            restrictions = divingtabledata.GetRestrictions(currentschedulerow)
            OutputSchedule_Adjusted.BottomTimeRestriction = restrictions.BottomTimeRestriction
            OutputSchedule_Adjusted.ShouldBeAvoided = restrictions.ShouldBeAvoided

            OutputUpdate_SchedDecoSteps(OutputSchedule_Adjusted, IncludeSafetyStop, AddSurfaceStop, True, False, currentschedulerow)
            OutputUpdate_SchedStrenuous(OutputSchedule_Adjusted)
        End If

        HideIncrementError()

    End Sub

    ''' <summary>
    ''' Builds the outputs from the final accounted level. tablenodlimit sums the first level's
    ''' limit and each accounted level's limit; schednodlimit does the same but, when increments are
    ''' set, swaps the final level's limit for the incremented table limit minus that level's
    ''' penalty, floored at 0.
    ''' </summary>
    Private Sub OutputUpdate_DefaultAndAdjustedScheds_MultiLevel_WithFamily()

        'Get Second NoDLimit
        Dim tablenodlimit = FirstLevelSchedule.NoDLimit1
        Dim schednodlimit = FirstLevelSchedule.NoDLimit1
        Dim lastlevel As MultiLevel = Nothing
        For Each lvl In profile.MultiLevelDive_Targets
            If lvl.IsAccounted Then
                tablenodlimit += lvl.NoDLimit
                ' The final level is the last target, or the first accounted level whose
                ' predecessor is accounted and that needs decompression; the loop stops there.
                ' Example: first level 50, final level 20, incremented limit 15 with a penalty of
                ' 5, giving a table limit of 70 and an adjusted limit of 60.
                If lvl Is profile.MultiLevelDive_Targets.Last Or
                    (lvl.PreviousIsAccounted And lvl.RequiresDecompression) Then
                    'Final Level
                    If AdditionalBottomTimeIncrements > 0 Then
                        Dim __nodlimit = divingtabledata.GetNoDLimit(lvl.TableDepth, AdditionalBottomTimeIncrements)
                        __nodlimit -= lvl.Penality
                        If __nodlimit <= 0 Then
                            __nodlimit = 0
                        End If
                        schednodlimit += __nodlimit
                    Else
                        schednodlimit += lvl.NoDLimit
                    End If
                    lastlevel = lvl
                    Exit For
                Else
                    schednodlimit += lvl.NoDLimit
                End If
            End If
        Next
        ' If the loop never reached a final level, no output schedule can be built and both are
        ' reset by the increment error.
        If lastlevel Is Nothing Then
            ApplyIncrementError("Multilevel Dive Error")
            Exit Sub
        End If

        If CustomAscentSpeed AndAlso
            ((family = TableFamily.DCIEM_Ft And CustomAscentSpeedValue < 50) Or
            (family = TableFamily.DCIEM_M And CustomAscentSpeedValue < 15)) Then

            ' The penalty is measured from the final level's actual depth to the surface, floored
            ' at 0.
            Dim __effectivestartdepth = lastlevel.Depth
            Dim __effectivestopdepth = 0
            Dim timeatdefaultascentspeed = (__effectivestartdepth - __effectivestopdepth) / familydetail.WaterAscentSpeed
            Dim timeatascentspeed = (__effectivestartdepth - __effectivestopdepth) / CustomAscentSpeedValue
            _SlowAscentPenality = timeatascentspeed - timeatdefaultascentspeed

            If _SlowAscentPenality < 0 Then
                _SlowAscentPenality = 0
            End If
        Else
            _SlowAscentPenality = 0
        End If

        ' The bottom time comes from the final level's table bottom time, not from the repetitive
        ' effective bottom time.
        _PenalizedBottomTime = lastlevel.TableBottomTimeVal + _SlowAscentPenality
        NotifyPropertyChanged("SlowAscentPenality")
        NotifyPropertyChanged("PenalizedBottomTime")

        OutputSchedule.TableDepth = lastlevel.TableDepth
        OutputSchedule.TableDepthVal = lastlevel.TableDepthVal
        ' The summed limits are written directly here, instead of through
        ' OutputUpdate_SchedNoDLimits, since the chained levels already include their penalties.
        OutputSchedule.NoDLimit1 = tablenodlimit
        OutputSchedule.NoDLimit2 = Double.NaN

        Dim OutOfRange As Boolean = False
        divingtabledata.GetScheduleBottomTime(OutputSchedule.TableDepth, PenalizedBottomTime, 0, OutputSchedule.TableBottomTime,
                                              OutputSchedule.TableBottomTimeVal, OutOfRange, Double.NaN)
        If OutOfRange Then
            ApplyIncrementError("Slow Ascent Penalized Bottom Time out of range")
            Exit Sub
        End If

        Dim currentschedulerow = divingtabledata.GetWaterSchedule(OutputSchedule.TableDepth, OutputSchedule.TableBottomTime)

        OutputSchedule.RepetitionGroup = divingtabledata.GetScheduleGroup(currentschedulerow)

        Dim restrictions = divingtabledata.GetRestrictions(currentschedulerow)
        OutputSchedule.BottomTimeRestriction = restrictions.BottomTimeRestriction
        OutputSchedule.ShouldBeAvoided = restrictions.ShouldBeAvoided

        ' Repetitive accounting is off and multilevel accounting is on, since the levels already
        ' carry the repetitive effect through their chaining.
        OutputUpdate_SchedDecoSteps(OutputSchedule, False, False, False, True, currentschedulerow)
        OutputUpdate_SchedStrenuous(OutputSchedule)


        'Incremented
        OutputSchedule_Adjusted.TableDepth = OutputSchedule.TableDepth
        OutputSchedule_Adjusted.TableDepthVal = OutputSchedule.TableDepthVal
        OutputSchedule_Adjusted.NoDLimit1 = schednodlimit
        OutputSchedule_Adjusted.NoDLimit2 = Double.NaN

        OutOfRange = False
        divingtabledata.GetScheduleBottomTime(OutputSchedule_Adjusted.TableDepth, PenalizedBottomTime, AdditionalBottomTimeIncrements, OutputSchedule_Adjusted.TableBottomTime, OutputSchedule_Adjusted.TableBottomTimeVal, OutOfRange, Double.NaN)
        If OutOfRange Then
            ApplyIncrementError("Incremented Bottom Time out of range")
            Exit Sub
        End If

        currentschedulerow = divingtabledata.GetWaterSchedule(OutputSchedule_Adjusted.TableDepth, OutputSchedule_Adjusted.TableBottomTime)
        If family = TableFamily.Norwegian Then
            OutputSchedule_Adjusted.RepetitionGroup = OutputSchedule.RepetitionGroup
        Else
            OutputSchedule_Adjusted.RepetitionGroup = divingtabledata.GetScheduleGroup(currentschedulerow)
        End If

        restrictions = divingtabledata.GetRestrictions(currentschedulerow)
        OutputSchedule_Adjusted.BottomTimeRestriction = restrictions.BottomTimeRestriction
        OutputSchedule_Adjusted.ShouldBeAvoided = restrictions.ShouldBeAvoided

        OutputUpdate_SchedDecoSteps(OutputSchedule_Adjusted, IncludeSafetyStop, AddSurfaceStop, False, True, currentschedulerow)
        OutputUpdate_SchedStrenuous(OutputSchedule_Adjusted)


        HideIncrementError()

    End Sub

#End Region
#Region " Reset Outputs "

    ''' <summary>
    ''' The widest reset: it clears everything ResetOutputs_L2 does plus the first schedule's depth,
    ''' the recommendations and the depth cache.
    ''' </summary>
    Private Sub ResetOutputs_L1()

        ResetOutputs_L2(True)

        _recommendations.Clear()
        NotifyPropertyChanged("Recommendations")

        cachedvalue_inferiortabledepth = Double.NaN

    End Sub
    ''' <summary>
    ''' Keeps the first schedule's depth unless asked, so a bottom-time error leaves the chosen
    ''' depth visible; it clears the repetitive outputs, every level's outputs, the multilevel
    ''' state, the safety stop recommendation and the bottom-time cache, then the output schedules.
    ''' </summary>
    Private Sub ResetOutputs_L2(Optional resetfirstdecoscheddepth As Boolean = False)

        FirstLevelSchedule.ResetDecoSchedule(resetfirstdecoscheddepth)

        ModRepetitive.ResetOutputs_L2()

        _MultiLevelWarning = False
        _MultiLevelWarningMessage = ""

        _multileveldive_validlevels.Clear()

        NotifyPropertyChanged("MultiLevelWarning")
        NotifyPropertyChanged("MultiLevelWarningMessage")

        NotifyPropertyChanged("MultiLevelDive_ValidLevels")
        NotifyPropertyChanged("MultiLevelDive_IsValid")

        If profile.MultiLevelDive Then
            For Each dlvl In profile.MultiLevelDive_Targets
                dlvl.ResetOutputs_L0()
            Next
        End If

        _RecommendedSafetyStop = False
        NotifyPropertyChanged("RecommendedSafetyStop")

        cachedvalue_inferiortablebottomtime = Double.NaN

        ResetOutputs_L4()

    End Sub

    Private Sub ResetOutputs_L4()

        _SlowAscentPenality = 0
        ' With no penalty the penalized time falls back to the raw first-level time.
        _PenalizedBottomTime = profile.FirstLevel.Time
        NotifyPropertyChanged("SlowAscentPenality")
        NotifyPropertyChanged("PenalizedBottomTime")

        OutputSchedule.ResetDecoSchedule(True)
        OutputSchedule_Adjusted.ResetDecoSchedule(True)

    End Sub

#End Region
#Region " Errors Management "

    ''' <summary>
    ''' A table counts as archived when its name contains the archive marker.
    ''' </summary>
    Sub UpdateArchivedTableWarning()
        ' UpdateUutputs_L0_FromTable hides this warning, so this must run after it for the warning
        ' to remain after a table change.
        If profile.DecoTableManager.SelectedTable.Contains(StringResources.GetString45()) Then
            ApplyArchivedTableWarning(StringResources.GetString118())
        Else
            HideArchivedTableWarning()
        End If
    End Sub

    ''' <summary>
    ''' A depth error makes every schedule invalid, so everything is reset from L1 and the
    ''' bottom-time and increment errors are cleared, leaving only the depth error shown.
    ''' </summary>
    Private Sub ApplyDepthError(errormessage As String)

        ResetOutputs_L1()

        HideBottomTimeError()
        HideIncrementError()

        _DepthError = True
        _DepthErrorMessage = errormessage

        NotifyPropertyChanged("DepthError")
        NotifyPropertyChanged("DepthErrorMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

    ''' <summary>
    ''' A bottom-time error keeps the depth and its error state but resets everything from L2 down
    ''' and clears the increment error.
    ''' </summary>
    Private Sub ApplyBottomTimeError(errormessage As String)

        ResetOutputs_L2()

        HideIncrementError()

        _BottomTimeError = True
        _BottomTimeErrorMessage = errormessage

        NotifyPropertyChanged("BottomTimeError")
        NotifyPropertyChanged("BottomTimeErrorMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

    ''' <summary>
    ''' Only the output schedules and the penalty are reset; the first-level schedule and the
    ''' multilevel outputs stay valid.
    ''' </summary>
    Private Sub ApplyIncrementError(errormessage As String)

        ResetOutputs_L4()

        _OutputSchedError = True
        _OutputSchedErrorMessage = errormessage

        NotifyPropertyChanged("OutputSchedError")
        NotifyPropertyChanged("OutputSchedErrorMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

    Private Sub ApplyNitroxWarning(message As String)

        _NitroxWarning = True
        _NitroxWarningMessage = message

        NotifyPropertyChanged("NitroxWarning")
        NotifyPropertyChanged("NitroxWarningMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

    Private Sub ApplyArchivedTableWarning(message As String)

        _ArchivedTableWarning = True
        _ArchivedTableWarningMessage = message

        NotifyPropertyChanged("ArchivedTableWarning")
        NotifyPropertyChanged("ArchivedTableWarningMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

    Private Sub HideDepthError()

        _DepthError = False
        _DepthErrorMessage = ""

        NotifyPropertyChanged("DepthError")
        NotifyPropertyChanged("DepthErrorMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

    Private Sub HideBottomTimeError()

        _BottomTimeError = False
        _BottomTimeErrorMessage = ""

        NotifyPropertyChanged("BottomTimeError")
        NotifyPropertyChanged("BottomTimeErrorMessage")
        NotifyPropertyChanged("EditorError")

    End Sub
    Private Sub HideIncrementError()

        _OutputSchedError = False
        _OutputSchedErrorMessage = ""

        NotifyPropertyChanged("OutputSchedError")
        NotifyPropertyChanged("OutputSchedErrorMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

    Private Sub HideNitroxWarning()

        _NitroxWarning = False
        _NitroxWarningMessage = ""

        NotifyPropertyChanged("NitroxWarning")
        NotifyPropertyChanged("NitroxWarningMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

    Private Sub HideArchivedTableWarning()

        _ArchivedTableWarning = False
        _ArchivedTableWarningMessage = ""

        NotifyPropertyChanged("ArchivedTableWarning")
        NotifyPropertyChanged("ArchivedTableWarningMessage")
        NotifyPropertyChanged("EditorError")

    End Sub

#End Region
#Region " Xml Export "

    ''' <summary>
    ''' Set by LoadFromXmlNode: False at the start of each load and True only when the node is
    ''' missing.
    ''' </summary>
    Friend ReadOnly Property XmlLoadingFailed As Boolean Implements IXmlObject.XmlLoadingFailed

    ''' <summary>
    ''' Values are written through the getters, so a custom speed the current table forbids is saved
    ''' as False together with the table's speed.
    ''' </summary>
    Friend Overloads Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements IXmlObject.CreateXmlNode

        Dim newnode As XmlElement = xmlDoc.CreateElement(nodename)

        XmlUtilities.AppendChild(xmlDoc, newnode, AdditionalBottomTimeIncrements, "AdditionalBottomTimeIncrements")
        XmlUtilities.AppendChild(xmlDoc, newnode, IncludeSafetyStop, "IncludeSafetyStop")
        XmlUtilities.AppendChild(xmlDoc, newnode, AddSurfaceStop, "AddSurfaceStop")

        XmlUtilities.AppendChild(xmlDoc, newnode, CustomAscentSpeed, "CustomAscentSpeed")
        XmlUtilities.AppendChild(xmlDoc, newnode, CustomAscentSpeedValue, "CustomAscentSpeedValue")

        newnode.AppendChild(ModRepetitive.CreateXmlNode(xmlDoc, "ModRepetitive"))
        newnode.AppendChild(ModRiskFactors.CreateXmlNode(xmlDoc, "ModRiskFactors"))

        Return newnode

    End Function

    ''' <summary>
    ''' Loads the backing fields directly, with no recompute and no change notification; each
    ''' missing element falls back to its default, and a missing CustomAscentSpeedValue leaves NaN
    ''' for the setter and getter to replace.
    ''' </summary>
    Friend Sub LoadFromXmlNode(node As XmlNode) Implements IXmlObject.LoadFromXmlNode

        _XmlLoadingFailed = False
        If node Is Nothing Then
            _XmlLoadingFailed = True
            Exit Sub
        End If

        Dim element As XmlElement = node
        _additionalbottomtimeincrements = XmlUtilities.LoadElement_Integer(element, "AdditionalBottomTimeIncrements", 0)

        _includesafetystop = XmlUtilities.LoadElement_Boolean(element, "IncludeSafetyStop", False)

        _addsurfacestop = XmlUtilities.LoadElement_Boolean(element, "AddSurfaceStop", False)


        _customascentspeed = XmlUtilities.LoadElement_Boolean(element, "CustomAscentSpeed", False)

        _customascentspeedvalue = XmlUtilities.LoadElement_Double(element, "CustomAscentSpeedValue", Double.NaN)

        ' Risk factors load before the repetitive modifier; a missing sub-node keeps that
        ' modifier's current state.
        Dim subnode As XmlNode = node.SelectSingleNode("ModRiskFactors")
        If subnode IsNot Nothing Then
            ModRiskFactors.LoadFromXmlNode(subnode)
        End If

        subnode = node.SelectSingleNode("ModRepetitive")
        If subnode IsNot Nothing Then
            ModRepetitive.LoadFromXmlNode(subnode)
        End If

        'Legacy
        subnode = node.SelectSingleNode("Repetitive")
        ' A top-level Repetitive element whose text parses as a Boolean sets the enabled field
        ' directly; because it is read after ModRepetitive's own load, it overrides that value,
        ' and unparseable text is ignored.
        Dim legacyboolean As Boolean
        If subnode IsNot Nothing Then
            If Boolean.TryParse(subnode.InnerText, legacyboolean) Then
                ModRepetitive._isenabled = legacyboolean
            End If
        End If

    End Sub

#End Region
End Class
