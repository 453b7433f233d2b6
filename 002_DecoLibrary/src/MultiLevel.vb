' Models one level of a multi-level dive plan. It holds the planned depth and time, and from the
' selected deco table it derives the table depth, penalty, no-deco limit, table bottom time and
' repetition group, along with rule warnings and error flags. The profile's schedule editor drives
' it level by level. SetDiveState passes in the previous level's table depth, group and deco/error
' state, which runs RecalculateLevel, which then runs CalculateBottomTime. Step bounds from
' earlier table searches are cached, so a search is skipped while the new depth or bottom time
' stays inside the same table step and the previous conditions are unchanged. UpdateTimings
' separately splits the level time into travel time and work time.
Imports App.Resources

Public Class MultiLevel
    Inherits DiveLevel

    ' Shortcuts to the owning profile
    Private ReadOnly Property Editor As ScheduleEditor
        Get
            ' Both shortcuts read through parentprofile on every access, so they follow whatever
            ' editor and table manager the profile holds at that moment.
            Return parentprofile.ScheduleEditor
        End Get
    End Property
    Private ReadOnly Property TableManager As DecoTableManager
        Get
            Return parentprofile.DecoTableManager
        End Get
    End Property

    ' Lookup state carried between recalculations
    Private _thisstepdepth As Double
    ''' <summary>
    ''' Lower bound of the bottom-time step matched by the last table search. CalculateBottomTime
    ''' compares it with TableBottomTimeVal to decide whether a new search is needed. NaN after
    ''' clearing, which makes that test fail and forces a search.
    ''' </summary>
    Private _prevstepbartime As Double
    ''' <summary>
    ''' The group and table depth from the last SetDiveState call. When either differs on the next
    ''' call, a full search is forced. _previousgroup also feeds the penalty lookup.
    ''' </summary>
    Private _previousgroup As String
    Private _previoustabledepth As String
    ''' <summary>
    ''' Kept as text and parsed with CDbl in the depth-rule checks, so it must always hold a
    ''' parsable number.
    ''' </summary>
    Private _previoustabledepthval As String

    ' Planning targets
    Private _targettime As Double
    ''' <summary>
    ''' Kept apart from the level's Time. The constructor seeds it from plannedTime or levelTime,
    ''' and it is the one value this class adds to the saved XML.
    ''' </summary>
    Public Property TargetTime As Double
        Get
            Return _targettime
        End Get
        Set(value As Double)
            _targettime = value
            NotifyPropertyChanged(StringResources.GetString327())
        End Set
    End Property

    ' Name of the level
    Public Overrides ReadOnly Property Name As String
        Get
            ' Rebuilt from Depth on every read. The constructor's _name uses a different prefix
            ' resource.
            Return StringResources.GetString328() & Depth.ToString(StringResources.GetString127()) & parentprofile.DecoTableManager.FamilyDetail.DepthUnitStr
        End Get
    End Property

    ' Diving conditions
    Private _previouserror, _previousdeco As Boolean
    ''' <summary>
    ''' Both flags are set only by SetDiveState and cleared by ResetState. Together they make up
    ''' PreviousIsAccounted.
    ''' </summary>
    Public ReadOnly Property PreviousError As Boolean
        Get
            Return _previouserror
        End Get
    End Property
    Public ReadOnly Property PreviousDeco As Boolean
        Get
            Return _previousdeco
        End Get
    End Property

    ' Depth Data - from deco tables
    Private _tabledepth As String
    Public ReadOnly Property TableDepth As String
        Get
            Return _tabledepth
        End Get
    End Property
    Private _tabledepthval As Double
    ''' <summary>
    ''' Upper bound of the depth step matched for the EAD. With _thisstepdepth it brackets the EAD
    ''' so RecalculateLevel can reuse the last search.
    ''' </summary>
    Public ReadOnly Property TableDepthVal As Double
        Get
            Return _tabledepthval
        End Get
    End Property

    ' Penality (PNF) - from Deco Table
    Private _penality As Double
    ''' <summary>
    ''' Added to the bottom time and subtracted from both limits. It is assigned only for the
    ''' Norwegian and DCIEM families. A NaN value stops RecalculateLevel with a depth error.
    ''' </summary>
    Public ReadOnly Property Penality As Double
        Get
            Return _penality
        End Get
    End Property

    ' No Deco limit - from NDL table
    Private _nodlimit As Double = Double.NaN
    ''' <summary>
    ''' After a search this is the NDL table value minus Penality, floored at 0. NaN means no limit
    ''' was found, and CalculateBottomTime then flags decompression.
    ''' </summary>
    Public ReadOnly Property NoDLimit As Double
        Get
            Return _nodlimit
        End Get
    End Property

    ' No Deco limit - from nGroup table
    Private _ngroupLimit As Double = Double.NaN
    ''' <summary>
    ''' Assigned a number only for the Norwegian family when the selected table contains the
    ''' GetString45 resource. Otherwise it is reset to NaN.
    ''' </summary>
    Public ReadOnly Property NGroupLimit As Double
        Get
            Return _ngroupLimit
        End Get
    End Property

    ' Effective Bottom Time
    Private _effectivebottomtime As Double
    ''' <summary>
    ''' Time plus Penality, e.g. a time of 20 and a penalty of 5 give 25. This value is what the
    ''' bottom-time table lookup uses.
    ''' </summary>
    Public ReadOnly Property EffectiveBottomTime As Double
        Get
            Return _effectivebottomtime
        End Get
    End Property

    ' Bottom Time Data - from Deco Table
    Private _tablebottomtime As String
    Public ReadOnly Property TableBottomTime As String
        Get
            Return _tablebottomtime
        End Get
    End Property
    Private _tablebottomtimeval As Double
    ''' <summary>
    ''' Upper bound of the bottom-time step matched by the last search. It is paired with
    ''' _prevstepbartime.
    ''' </summary>
    Public ReadOnly Property TableBottomTimeVal As Double
        Get
            Return _tablebottomtimeval
        End Get
    End Property

    ' Repetition Group
    Private _repgroup As String
    Public ReadOnly Property RepetitionGroup As String
        Get
            Return _repgroup
        End Get
    End Property

    ' Dive needs to accomodate for potenial decompression
    Private _requiresdecompression As Boolean
    ''' <summary>
    ''' Reset to False at the start of each bottom-time check. It is set when Time exceeds the
    ''' no-deco limit or, for the Norwegian family, the nitrogen-group limit.
    ''' </summary>
    Public ReadOnly Property RequiresDecompression As Boolean
        Get
            Return _requiresdecompression
        End Get
    End Property

    ' Depth validation messages and checks
    Private _deptherror As Boolean = False
    Public ReadOnly Property DepthError As Boolean
        Get
            Return _deptherror
        End Get
    End Property
    ''' <summary>
    ''' Both messages start as the GetString70 resource, the same value the clear routines write
    ''' back.
    ''' </summary>
    Private _deptherrormessage As String = StringResources.GetString70()
    Public ReadOnly Property DepthErrorMessage As String
        Get
            Return _deptherrormessage
        End Get
    End Property
    Private _timeerror As Boolean = False
    Public ReadOnly Property BottomTimeError As Boolean
        Get
            Return _timeerror
        End Get
    End Property
    Private _timeerrormessage As String = StringResources.GetString70()
    Public ReadOnly Property BottomTimeErrorMessage As String
        Get
            Return _timeerrormessage
        End Get
    End Property

    ' Dive Rule Collection: used for status warnings
    Private _rulewarnings As New System.Collections.ObjectModel.ObservableCollection(Of String)
    ''' <summary>
    ''' Observable so bound views see every add and remove. SetRuleWarning de-duplicates entries.
    ''' The two time-limit warnings are removed by value, so their text must match the resource
    ''' exactly.
    ''' </summary>
    Public ReadOnly Property RuleWarnings As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return _rulewarnings
        End Get
    End Property

    ' PreviousIsAccounted: the previous levels left this level valid
    Public ReadOnly Property PreviousIsAccounted As Boolean
        Get
            ' Once an earlier level has errored or entered deco, this level no longer counts
            ' toward the plan.
            If PreviousError Then Return False
            If PreviousDeco Then Return False
            Return True
        End Get
    End Property
    ' IsAccounted: dive level validity
    Public ReadOnly Property IsAccounted As Boolean
        Get
            ' A level counts only if the earlier levels left it valid and its own depth and
            ' bottom-time checks both passed.
            If Not PreviousIsAccounted Then Return False
            If DepthError Then Return False 'internal depth error
            If BottomTimeError Then Return False 'internal bottomtime error
            Return True
        End Get
    End Property
    ' IsFirstLevel: for displaying additional properties to the first level
    Public ReadOnly Property IsFirstLevel As Boolean
        Get
            ' The list is read through the editor's profile rather than parentprofile. First
            ' throws if that list is empty.
            If Editor.GetDiveProfile().MultiLevelDive_Targets.First Is Me Then Return True
            Return False
        End Get
    End Property

    ' Depths Recorded
    Public Property PlanningDepth As Double
        Get
            Return Depth
        End Get
        Set(value As Double)
            ' An unchanged value returns early, so rebinding the same depth does not trigger a
            ' schedule rebuild.
            If Depth = value Then Return
            _depth = value
            NotifyPropertyChanged(StringResources.GetString64())
            NotifyPropertyChanged(StringResources.GetString112())
            Dim thisindex As Integer
            ' Recalculation starts one level earlier because the previous level's travel time in
            ' UpdateTimings depends on this level's depth. E.g. index 3 starts the update at 2.
            ' Index 0, or -1 when the level is not in the list, starts it at 0.
            thisindex = parentprofile.MultiLevelDive_Targets.IndexOf(Me)
            Dim previndex As Integer
            If thisindex > 0 Then
                previndex = thisindex - 1
            Else
                previndex = 0
            End If
            If Editor IsNot Nothing Then Editor.UpdateMultiLevelSchedules(previndex, True)
        End Set
    End Property
    Public Property PlanningTime As Double
        Get
            Return Time
        End Get
        Set(value As Double)
            ' A time change affects only this level and the ones after it, so the update starts at
            ' this level's own index. IndexOf gives -1 when the level is absent.
            If Time = value Then Return
            _time = value
            NotifyPropertyChanged(StringResources.GetString111())
            Dim thisindex As Integer
            thisindex = parentprofile.MultiLevelDive_Targets.IndexOf(Me)
            ' The editor may be Nothing while the profile is still being built, so the update is
            ' skipped in that case.
            If Editor IsNot Nothing Then Editor.UpdateMultiLevelSchedules(thisindex, True)
        End Set
    End Property

    ' Constructor
    Friend Sub New(profile As DiveProfile, levelDepth As Double, levelTime As Double, Optional plannedTime As Double = Double.NaN)
        MyBase.New(profile)

        _name = StringResources.GetString329() & levelDepth.ToString(StringResources.GetString127()) & parentprofile.DecoTableManager.FamilyDetail.DepthUnitStr
        _depth = levelDepth
        _time = levelTime
        ' NaN is the default for the optional argument and means "not given". In that case the
        ' target time equals the level time.
        If Double.IsNaN(plannedTime) Then
            _targettime = levelTime
        Else
            _targettime = plannedTime
        End If

        ' Run after depth and time are set, so the EAD is ready before the first SetDiveState.
        MyBase.UpdateEquivalentDepths()
    End Sub

    ' Constructor
    Friend Sub New(profile As DiveProfile, node As Xml.XmlNode)
        MyBase.New(profile)

        ' Equivalent depths are computed only after the XML has supplied the depth.
        LoadFromXmlNode(node)

        MyBase.UpdateEquivalentDepths()
    End Sub

    ' Level validity and the previous level's table depth and group that determine the table
    Friend Sub SetDiveState(prevTableDepth As String,
                            prevTableDepthVal As String,
                            prevGroup As String,
                            prevDeco As Boolean,
                            prevError As Boolean)
        ' The flags are stored before anything else because SetRuleWarning reads them through
        ' PreviousIsAccounted.
        _previouserror = prevError
        _previousdeco = prevDeco
        ' Calling SetRuleWarning here, while PreviousIsAccounted is false, empties RuleWarnings
        ' instead of adding the empty string.
        If PreviousError Or PreviousDeco Then ' an earlier level has already accounted for everything
            ClearDepthValues()
            SetRuleWarning(String.Empty)
        Else
            Dim forcesearch As Boolean = False 'determines whether a full table search is required
            ' check if the previous level's group or table depth changed
            If _previousgroup <> prevGroup Or _previoustabledepth <> prevTableDepth Then
                forcesearch = True
                _previousgroup = prevGroup ' keep track of the last conditions
                _previoustabledepth = prevTableDepth
            End If
            ' Always updated, even when no search is forced, because the depth-rule checks read
            ' it.
            _previoustabledepthval = prevTableDepthVal
            RecalculateLevel(forcesearch)
        End If
        NotifyPropertyChanged(StringResources.GetString330())
        NotifyPropertyChanged(StringResources.GetString331())
        NotifyPropertyChanged(StringResources.GetString332())
        NotifyPropertyChanged(StringResources.GetString333())
    End Sub

    'Calculates depth characteristics (EAD); scheduling from table
    Private Sub RecalculateLevel(Optional force As Boolean = True)

        ' EAD is refreshed first so every check below uses the current depth.
        MyBase.UpdateEquivalentDepths()

        ' Check Level
        '===========================================================================
        If Double.IsNaN(Me.EquivalentAirDepth) OrElse Me.EquivalentAirDepth = 0 Then
            DepthElementError(StringResources.GetString119())
            Exit Sub
        End If

        'Check if full table search is required
        '-----------------------------------
        Dim dseqflag As Boolean = True
        ' Example: the last search matched the step (_thisstepdepth 12, TableDepthVal 15). A new
        ' EAD of 14 satisfies 12 < 14 <= 15, so dseqflag is False, and no search runs unless force
        ' is set. An EAD of 16, or NaN bounds, sets dseqflag to True.
        If Not Double.IsNaN(_thisstepdepth) And Not Double.IsNaN(TableDepthVal) Then
            'no full table search is required when _thisstepdepth < EAD <= TableDepthVal
            If _thisstepdepth < EquivalentAirDepth And EquivalentAirDepth <= TableDepthVal Then dseqflag = False
        End If
        'apply force criteria
        Dim fullsearchrequired As Boolean = dseqflag Or force

        ' search deco table
        '------------------
        If fullsearchrequired Then
            Dim Exceeds As Boolean = False
            ' _tabledepth, _tabledepthval and _thisstepdepth are the targets this call fills. The
            ' bracket test above reads them on the next pass.
            TableManager.SelectedTable.GetFromDecoTable(EquivalentAirDepth,
                                                        0,
                                                        _tabledepth,
                                                        _tabledepthval,
                                                        Exceeds,
                                                        _thisstepdepth)

            'check for valid inputs
            If Exceeds Then
                ' Going through DepthElementError sets the cached bounds to NaN, so the next pass
                ' searches again.
                DepthElementError(StringResources.GetString128())
                Exit Sub
            End If

            NotifyPropertyChanged(StringResources.GetString221())
            NotifyPropertyChanged(StringResources.GetString222())

            'Get penality
            '------------
            If TableManager.Family = TableFamily.Norwegian Then
                ' The Norwegian table writes the penalty into _penality through the argument,
                ' while the DCIEM table returns it. Both key on this level's table depth and the
                ' previous group.
                TableManager.NorwegianTables.DetermineSurfDecoPnF(TableDepth, _previousgroup, _penality)
            ElseIf TableManager.Family = TableFamily.DCIEM_Ft Or TableManager.Family = TableFamily.DCIEM_M Then
                _penality = TableManager.DCIEMTables.DetermineSurfDecoPnF(TableDepth, _previousgroup)
            End If

            'check for possible errors
            If Double.IsNaN(Penality) Then
                ' A NaN penalty would make every limit and the effective bottom time NaN, so it is
                ' treated as a depth error.
                DepthElementError(StringResources.GetString334())
                Exit Sub 'calculation error
            Else
                NotifyPropertyChanged(StringResources.GetString194())
            End If

            'clear existing depth messages
            RuleWarnings.Clear()

            'Check table depth limits
            If TableDepthVal >= CDbl(_previoustabledepthval) Then
                SetRuleWarning(StringResources.GetString335())
            ElseIf CDbl(_previoustabledepthval) > 30 Then
                If CDbl(_previoustabledepthval) - 9 < TableDepthVal Then
                    SetRuleWarning(StringResources.GetString336())
                End If
            ElseIf CDbl(_previoustabledepthval) - 6 < TableDepthVal Then
                SetRuleWarning(StringResources.GetString337())
            End If

            'NDL limit
            '-----------------
            _nodlimit = TableManager.NDLTables.DetermineNoDecoLimit(TableDepth, 0)

            'check for possible errors using NDL
            If Double.IsNaN(NoDLimit) Then
                ' A NaN NDL raises the GetString338 warning. Otherwise the penalty is subtracted:
                ' NDL 40 with penalty 12 gives 28, while NDL 10 with penalty 15 gives -5, which is
                ' clamped to 0 with the same warning.
                SetRuleWarning(StringResources.GetString338())
            Else
                'adjust NDL for penality
                _nodlimit -= Penality
                'bottom time limits
                If _nodlimit <= 0 Then
                    _nodlimit = 0
                    SetRuleWarning(StringResources.GetString338())
                End If
            End If

            NotifyPropertyChanged(StringResources.GetString227())

            'Norwegian sub class 2
            '-----------------------
            'the limit set by the nitrogen group that the dive falls under is recorded
            If TableManager.Family = TableFamily.Norwegian AndAlso TableManager.SelectedTable.Contains(StringResources.GetString45()) Then
                Dim valx As Double = TableManager.NorwegianTables.GetStepStopBottomTimeNG(TableDepth, StringResources.GetString339())
                If Double.IsNaN(valx) Or Double.IsNaN(Penality) Then
                    _ngroupLimit = Double.NaN
                    SetRuleWarning(StringResources.GetString338())
                Else
                    ' Unlike the NDL, a negative result is not clamped. It only adds the
                    ' GetString340 warning.
                    _ngroupLimit = valx - Penality
                    If _ngroupLimit < 0 Then SetRuleWarning(StringResources.GetString340())
                End If
                NotifyPropertyChanged(StringResources.GetString341())
            Else : _ngroupLimit = Double.NaN
                NotifyPropertyChanged(StringResources.GetString341())
            End If

        End If

        ' Reached only when no depth error occurred in this pass, including when the search was
        ' skipped, so any earlier depth error is cleared here.
        ClearDepthWarnings()
        NotifyPropertyChanged(StringResources.GetString342())

        'Calculate Bottom Time
        '===========================================================================
        CalculateBottomTime(fullsearchrequired)

    End Sub
    ''' <summary>
    ''' RecalculateLevel passes its fullsearchrequired value as force, so a new depth step always
    ''' re-searches the bottom-time table.
    ''' </summary>
    Private Sub CalculateBottomTime(Optional force As Boolean = True)
        'Calculates bottom time characteristics; scheduling from table

        'Check level
        If Double.IsNaN(Me.Time) OrElse Me.Time = 0 Then
            BottomTimeElementError(StringResources.GetString343()) 'this is user error, not the program's error
            Exit Sub
        End If

        'Get EBT
        '==================================================
        'The bottom time is adjusted by the penality
        _effectivebottomtime = Me.Time + Penality
        If Double.IsNaN(EffectiveBottomTime) Then
            BottomTimeElementError(StringResources.GetString343()) 'this is user error, not the program's error
            Exit Sub
        Else
            NotifyPropertyChanged(StringResources.GetString195())
        End If

        'Get repetitive group match
        '==================================================
        'check if the table bottom time has been found already
        Dim fullsearchneeded As Boolean = True
        If Not Double.IsNaN(_prevstepbartime) And Not Double.IsNaN(TableBottomTimeVal) Then
            ' Both bounds are strict here, unlike the depth test's inclusive upper bound. E.g.
            ' with bounds 20 and 25, an EBT of 24 reuses the step while an EBT of 25 searches.
            If _prevstepbartime < EffectiveBottomTime And EffectiveBottomTime < TableBottomTimeVal Then fullsearchneeded = False
        End If

        'search for repetitive group
        If fullsearchneeded Or force Then
            Dim Exceeds As Boolean = False
            ' Looked up by the table depth text and the effective bottom time. The matched step is
            ' written into _tablebottomtime, _tablebottomtimeval and _prevstepbartime.
            TableManager.SelectedTable.GetFromDecoTable(TableDepth,
                                                        EffectiveBottomTime,
                                                        0,
                                                        _tablebottomtime,
                                                        _tablebottomtimeval,
                                                        Exceeds,
                                                        _prevstepbartime)

            'check for errors
            If Exceeds Then
                BottomTimeElementError(StringResources.GetString138())
                Exit Sub
            End If

            NotifyPropertyChanged(StringResources.GetString223())
            NotifyPropertyChanged(StringResources.GetString224())

            ' Determine repetition group
            '==================================================
            _repgroup = TableManager.SelectedTable.GetRepetitionGroup(TableDepth, TableBottomTime)
            NotifyPropertyChanged(StringResources.GetString225())

        End If

        ' Any earlier bottom-time error is cleared once the lookups have succeeded.
        ClearTimeWarnings()

        ' Determine limits and accompanying deco requirements
        '==================================================
        Dim actbtatedepth As Double = Time

        ' begin check
        '_________________________________________________________________________________________________
        _requiresdecompression = False
        ' Raw Time is compared because the penalty is already subtracted from the limit. Time 25
        ' with penalty 12 against NDL 40 is the same test as 25 against 28. When the level is back
        ' within the limit, a stale warning is removed.
        If Double.IsNaN(NoDLimit) OrElse actbtatedepth > NoDLimit Then
            SetRuleWarning(StringResources.GetString338())
            _requiresdecompression = True
        ElseIf RuleWarnings.Contains(StringResources.GetString338()) Then
            'clear warning messages
            RuleWarnings.Remove(StringResources.GetString338())
            NotifyPropertyChanged(StringResources.GetString342())
        End If

        'sub-class 2 limit
        '-----------------
        If TableManager.Family = TableFamily.Norwegian Then
            ' NGroupLimit is NaN outside sub-class 2, so this comparison is False and only the
            ' stale-warning removal can run.
            If actbtatedepth > NGroupLimit Then
                SetRuleWarning(StringResources.GetString340())
                _requiresdecompression = True
            ElseIf RuleWarnings.Contains(StringResources.GetString340()) Then
                RuleWarnings.Remove(StringResources.GetString340())
                NotifyPropertyChanged(StringResources.GetString342())
            End If
        End If

        'Display...
        '-----------------
        NotifyPropertyChanged(StringResources.GetString344())

    End Sub

    Friend Overrides Sub UpdateTimings(nextNodeLevel As MultiLevel, ratetouse As Double)
        ' The warning is reset on each call and set again only if the travel time does not fit.
        _warning = False
        _warningmessage = StringResources.GetString70()

        If nextNodeLevel IsNot Nothing Then
            Dim ddepth As Double = Me.Depth - nextNodeLevel.Depth

            If ddepth >= 0 Then
                ' Ascending uses the supplied rate and descending uses the family's descent speed.
                ' E.g. going from 30 to 18 at rate 9 takes 12 / 9 ≈ 1.33. Going from 18 to 30 with
                ' a descent speed of 18 takes 12 / 18.
                _movetonexttime = ddepth / ratetouse
            Else
                _movetonexttime = Math.Abs(ddepth) / parentprofile.DecoTableManager.FamilyDetail.DescentSpeed
            End If
            _worktime = Time - Me.MoveToNextTime
            ' If the travel time exceeds the level time, the whole time counts as work, travel is
            ' set to zero, and a warning is raised.
            If WorkTime < 0 Then ' dive too shallow, worktime should be time to resurface
                _worktime = Time
                _movetonexttime = 0
                _warning = True
                _warningmessage = StringResources.GetString345()
            End If
        Else ' no next level
            ' The last level has no travel to a next level, so all of its time is work time.
            _worktime = Time
            _movetonexttime = 0
        End If

        NotifyPropertyChanged(StringResources.GetString306())
        NotifyPropertyChanged(StringResources.GetString307())
        NotifyPropertyChanged(StringResources.GetString308())
        NotifyPropertyChanged(StringResources.GetString309())

    End Sub

    'Reset Level
    Friend Sub ResetState()
        ' The stored previous-level values are reset, so the next SetDiveState call compares
        ' against these and a different group or table depth forces a full search.
        _previoustabledepth = StringResources.GetString70()
        ' The previous table depth value is reset to "0" rather than emptied, so the CDbl parse
        ' in RecalculateLevel still succeeds.
        _previoustabledepthval = "0"
        _previousgroup = StringResources.GetString70()
        ' Clearing both flags makes PreviousIsAccounted true again.
        _previousdeco = False
        _previouserror = False

        NotifyPropertyChanged(StringResources.GetString330())
        NotifyPropertyChanged(StringResources.GetString331())
        NotifyPropertyChanged(StringResources.GetString332())
        NotifyPropertyChanged(StringResources.GetString333())

        ' Also sets the cached step bounds to NaN, so the first recalculation after a reset
        ' searches the tables.
        ClearDepthValues()

    End Sub
    ''' <summary>
    ''' Setting _thisstepdepth to NaN is enough to fail the depth bracket test, so _tabledepthval is
    ''' left as is.
    ''' </summary>
    Private Sub ClearDepthValues()
        'Clear Displayed Vals
        _thisstepdepth = Double.NaN
        _tabledepth = StringResources.GetString70()
        _penality = Double.NaN
        _nodlimit = Double.NaN
        _ngroupLimit = Double.NaN

        NotifyPropertyChanged(StringResources.GetString221())
        NotifyPropertyChanged(StringResources.GetString194())
        NotifyPropertyChanged(StringResources.GetString227())
        NotifyPropertyChanged(StringResources.GetString341())

        ClearTimeValues()
    End Sub
    Private Sub ClearTimeValues()
        ' Setting this bound to NaN forces the next bottom-time search.
        _prevstepbartime = Double.NaN
        _effectivebottomtime = Double.NaN
        _tablebottomtime = StringResources.GetString70()
        _repgroup = StringResources.GetString70()
        _requiresdecompression = False

        NotifyPropertyChanged(StringResources.GetString195())
        NotifyPropertyChanged(StringResources.GetString223())
        NotifyPropertyChanged(StringResources.GetString225())
        NotifyPropertyChanged(StringResources.GetString344())
        NotifyPropertyChanged(StringResources.GetString333())
    End Sub

    ''' <summary>
    ''' Clears all derived values, all warnings and the time error before setting the depth error.
    ''' The level then shows a single failure and IsAccounted is false.
    ''' </summary>
    Private Sub DepthElementError(msg As String)
        ClearDepthValues()
        ClearTimeWarnings()
        RuleWarnings.Clear()
        NotifyPropertyChanged(StringResources.GetString342())

        _deptherror = True
        _deptherrormessage = msg
        NotifyPropertyChanged(StringResources.GetString144())
        NotifyPropertyChanged(StringResources.GetString145())
    End Sub
    Private Sub BottomTimeElementError(msg As String)
        ClearTimeValues()

        ' Only the two time-limit warnings are removed, so the depth-rule warnings from
        ' RecalculateLevel stay visible.
        If RuleWarnings.Contains(StringResources.GetString338()) Then RuleWarnings.Remove(StringResources.GetString338())
        If RuleWarnings.Contains(StringResources.GetString340()) Then RuleWarnings.Remove(StringResources.GetString340())
        NotifyPropertyChanged(StringResources.GetString342())

        _timeerror = True
        _timeerrormessage = msg
        NotifyPropertyChanged(StringResources.GetString147())
        NotifyPropertyChanged(StringResources.GetString148())
    End Sub

    'Manage Rule Warnings
    '---------------------
    Private Sub SetRuleWarning(msg As String)
        ' While an earlier level is unaccounted, this level shows no warnings at all: any request
        ' clears the collection instead of adding to it.
        If PreviousIsAccounted Then
            If Not RuleWarnings.Contains(msg) Then RuleWarnings.Add(msg)
        Else
            'remove any already set messages
            RuleWarnings.Clear()
        End If
        NotifyPropertyChanged(StringResources.GetString342())
    End Sub

    'Manage Depth Warnings
    '---------------------
    Private Sub ClearDepthWarnings()
        'Set Display error
        _deptherror = False
        ' Same message value as the field initializer, so a cleared level matches a new one.
        _deptherrormessage = StringResources.GetString70()
        NotifyPropertyChanged(StringResources.GetString144())
        NotifyPropertyChanged(StringResources.GetString145())
        NotifyPropertyChanged(StringResources.GetString333())
    End Sub

    'Manage Time Warnings
    '---------------------
    Private Sub ClearTimeWarnings()
        'Set Display error
        _timeerror = False
        _timeerrormessage = StringResources.GetString70()
        NotifyPropertyChanged(StringResources.GetString147())
        NotifyPropertyChanged(StringResources.GetString148())
        NotifyPropertyChanged(StringResources.GetString333())
    End Sub

    'Serialisation
    '=========================================================================================================
    Friend Overrides Function CreateXmlNode(xmlDoc As Xml.XmlDocument, elementname As String) As Xml.XmlElement
        ' The base element gets one extra child holding TargetTime, under the same resource name
        ' that LoadFromXmlNode reads.
        Dim rt As Xml.XmlElement = MyBase.CreateXmlNode(xmlDoc, elementname)
        DataStorageLibrary.XmlUtilities.AppendChild(xmlDoc, rt, TargetTime, StringResources.GetString327())

        Return rt
    End Function
    Protected Overrides Sub LoadFromXmlNode(node As Xml.XmlNode)
        MyBase.LoadFromXmlNode(node)

        ' Read after the base class has loaded depth and time, from the element name that
        ' CreateXmlNode writes.
        _targettime = DataStorageLibrary.XmlUtilities.LoadElement_String(node, StringResources.GetString327())

    End Sub

End Class
