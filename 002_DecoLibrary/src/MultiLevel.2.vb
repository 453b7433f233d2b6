' Works out, for one level of a multilevel dive, the table depth, residual penalty,
' no-decompression limit, table bottom time and repetition group, starting from the previous
' level's table depth and group. Control enters through ComputeOutputs_FromPreviousLevel, which
' either clears the outputs when the previous level erred or needed decompression, or runs
' ComputeOutputs_FromDepth, which then runs ComputeOutputs_FromBottomTime. Each stage caches the
' table bracket it found, so a table lookup is repeated only when the input leaves that bracket or
' an update is forced. A failing stage resets its own outputs and all later ones through the
' ResetOutputs_L0, L1 and L2 chain, and each change is raised through NotifyPropertyChanged for
' bound views. Editing PlanningDepth or PlanningTime asks the schedule editor to recompute the
' levels.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Xml
Imports DataStorageLibrary
Imports App.Resources
Imports DecoLibrary.DecoTableData_DCIEM

Partial Public Class MultiLevel
    Inherits DiveLevel

    ''' <summary>
    ''' Both helpers read through parentprofile on every access, so they follow whichever editor and
    ''' table manager the owning profile holds at that moment.
    ''' </summary>
    Private ReadOnly Property editor As ScheduleEditor
        Get
            Return parentprofile.ScheduleEditor
        End Get
    End Property

    Private ReadOnly Property tablemanager As DecoTableManager
        Get
            Return parentprofile.DecoTableManager
        End Get
    End Property

    ''' <summary>
    ''' Cached from the last ComputeOutputs_FromPreviousLevel call; a change in the previous group
    ''' or table depth forces a fresh lookup. The value field is only refreshed together with these
    ''' two and is compared numerically with TableDepthVal for the descent rules.
    ''' </summary>
    Private previousleveltabledepth As String

    Private previousleveltabledepthval As String

    Private previouslevelgroup As String

    ''' <summary>
    ''' Lower edge of the table depth bracket returned by GetScheduleDepth; an EAD above it and at
    ''' most TableDepthVal keeps the current table depth. NaN after a reset makes the bracket test
    ''' fail, so the next pass looks the depth up again.
    ''' </summary>
    Private inferiortabledepthvalue As Double

    ''' <summary>
    ''' Lower edge of the bottom time bracket from GetScheduleBottomTime; an effective bottom time
    ''' strictly between it and TableBottomTimeVal keeps the current row. NaN forces a new lookup.
    ''' </summary>
    Private inferiortablebtvalue As Double

    Private _targettime As Double
    Private _PreviousError As Boolean
    Private _PreviousDeco As Boolean
    Private _TableDepth As String
    Private _TableDepthVal As Double
    Private _Penality As Double
    ''' <summary>
    ''' NaN marks a limit that has not been computed or could not be found in the tables.
    ''' </summary>
    Private _NoDLimit As Double = Double.NaN
    Private _NGroupLimit As Double = Double.NaN
    Private _TableBottomTime As String
    Private _TableBottomTimeVal As Double
    Private _RequiresDecompression As Boolean
    Private _DepthError As Boolean = False

    ''' <summary>
    ''' Warning texts loaded from resources. RuleWarnings holds them by content, so a given warning
    ''' can later be found and removed; ruleerror4 follows the no-decompression limit and ruleerror5
    ''' follows the N group limit.
    ''' </summary>
    Private Shared ReadOnly ruleerror1 As String = StringResources.GetString335()
    Private Shared ReadOnly ruleerror2 As String = StringResources.GetString336()
    Private Shared ReadOnly ruleerror3 As String = StringResources.GetString337()
    Private Shared ReadOnly ruleerror4 As String = StringResources.GetString338()
    Private Shared ReadOnly ruleerror5 As String = StringResources.GetString340()

    ''' <summary>
    ''' MultiLevel Target Time
    ''' </summary>
    Public Property TargetTime As Double
        Get
            Return _targettime
        End Get
        Set(value As Double)
            _targettime = value
            NotifyPropertyChanged("TargetTime")
        End Set
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Multilevel: " & Depth.ToString("F0") & parentprofile.DecoTableManager.FamilyDetail.DepthUnitStr
        End Get
    End Property

    Public ReadOnly Property PreviousError As Boolean
        Get
            Return _PreviousError
        End Get
    End Property

    Public ReadOnly Property PreviousDeco As Boolean
        Get
            Return _PreviousDeco
        End Get
    End Property

    Public ReadOnly Property TableDepth As String
        Get
            Return _TableDepth
        End Get
    End Property

    Public ReadOnly Property TableDepthVal As Double
        Get
            Return _TableDepthVal
        End Get
    End Property

    Public ReadOnly Property Penality As Double
        Get
            Return _Penality
        End Get
    End Property

    Public ReadOnly Property NoDLimit As Double
        Get
            Return _NoDLimit
        End Get
    End Property

    Public ReadOnly Property NGroupLimit As Double
        Get
            Return _NGroupLimit
        End Get
    End Property

    Public ReadOnly Property EffectiveBottomTime As Double
        Get
            Return _EffectiveBottomTime
        End Get
    End Property
    Dim _EffectiveBottomTime As Double

    Public ReadOnly Property TableBottomTime As String
        Get
            Return _TableBottomTime
        End Get
    End Property

    Public ReadOnly Property TableBottomTimeVal As Double
        Get
            Return _TableBottomTimeVal
        End Get
    End Property

    Public ReadOnly Property RepetitionGroup As String
        Get
            Return _RepetitionGroup
        End Get
    End Property
    Dim _RepetitionGroup As String

    Public ReadOnly Property RequiresDecompression As Boolean
        Get
            Return _RequiresDecompression
        End Get
    End Property

    Public ReadOnly Property DepthError As Boolean
        Get
            Return _DepthError
        End Get
    End Property

    Public ReadOnly Property DepthErrorMessage As String
        Get
            Return _DepthErrorMessage
        End Get
    End Property
    Dim _DepthErrorMessage As String = ""

    Public ReadOnly Property BottomTimeError As Boolean
        Get
            Return _BottomTimeError
        End Get
    End Property
    Dim _BottomTimeError As Boolean = False

    Public ReadOnly Property BottomTimeErrorMessage As String
        Get
            Return _BottomTimeErrorMessage
        End Get
    End Property
    Dim _BottomTimeErrorMessage As String = ""

    Public ReadOnly Property RuleWarnings As ObservableCollection(Of String)
        Get
            Return _RuleWarnings
        End Get
    End Property
    Dim _RuleWarnings As New ObservableCollection(Of String)

    ''' <summary>
    ''' False when the previous level reported an error or required decompression; in that case this
    ''' level's outputs are cleared rather than computed.
    ''' </summary>
    Public ReadOnly Property PreviousIsAccounted As Boolean
        Get
            If PreviousError Or PreviousDeco Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


    ''' <summary>
    ''' A level counts only when the previous level counts and neither this level's depth stage nor
    ''' its bottom time stage failed.
    ''' </summary>
    Public ReadOnly Property IsAccounted As Boolean
        Get
            If Not PreviousIsAccounted Or DepthError Or BottomTimeError Then Return False
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Compares by reference with the first target; First throws on an empty target list.
    ''' </summary>
    Public ReadOnly Property IsFirstLevel As Boolean
        Get
            If editor.profile.MultiLevelDive_Targets.First Is Me Then
                Return True
            End If
            Return False
        End Get
    End Property


    Public Property PlanningDepth As Double
        Get
            Return Depth
        End Get
        Set(value As Double)
            If Depth <> value Then
                _depth = value

                NotifyPropertyChanged("Depth")
                NotifyPropertyChanged("Name")
                ' Recomputation starts one level earlier: a level at index 3 recomputes from index
                ' 2, and a level at index 0, or one not found (-1), recomputes from 0.
                Dim id1 As Integer = parentprofile.MultiLevelDive_Targets.IndexOf(Me)
                Dim id As Integer = If(id1 > 0, id1 - 1, 0)
                If editor IsNot Nothing Then editor.ComputeOutputs_L3_FromMultilevelData(id, True)
            End If
        End Set
    End Property

    Public Property PlanningTime As Double
        Get
            Return Time
        End Get
        Set(value As Double)
            If Time <> value Then
                _time = value


                NotifyPropertyChanged("Time")
                ' Unlike PlanningDepth, recomputation starts at this level's own index.
                Dim id As Integer = parentprofile.MultiLevelDive_Targets.IndexOf(Me)
                If editor IsNot Nothing Then editor.ComputeOutputs_L3_FromMultilevelData(id, True)

            End If
        End Set
    End Property


    ''' <summary>
    ''' When no target time is given it defaults to the bottom time, so New(p, 18, 40) gives
    ''' TargetTime 40.
    ''' </summary>
    Friend Sub New(parent As DiveProfile, d As Double, bt As Double, Optional targettime As Double = Double.NaN)
        MyBase.New(parent)


        _name = "MultiLevel: " & d.ToString("F0") & parentprofile.DecoTableManager.FamilyDetail.DepthUnitStr
        _depth = d
        _time = bt

        If Double.IsNaN(targettime) Then
            _targettime = bt
        Else
            _targettime = targettime
        End If

        Compute_EAD_PPO2()

    End Sub

    Friend Sub New(parent As DiveProfile, node As XmlNode)
        MyBase.New(parent)

        LoadFromXmlNode(node)
        Compute_EAD_PPO2()

    End Sub


    ''' <summary>
    ''' Computes the dive characteristics according to the dive profile, table family, and previous level's parameters
    ''' </summary>
    Friend Sub ComputeOutputs_FromPreviousLevel(prev_tabledepth As String, prev_tabledepthval As String, prev_grp As String, prev_deco As Boolean, prev_error As Boolean)

        ' Stored first because PreviousIsAccounted, which ShowRuleWarning and the reset paths
        ' read, depends on these flags.
        _PreviousError = prev_error
        _PreviousDeco = prev_deco

        If PreviousError Or PreviousDeco Then
            ResetOutputs_L1()
            ' Because PreviousIsAccounted is false on this branch, ShowRuleWarning clears the
            ' warning list instead of adding the empty string.
            ShowRuleWarning(String.Empty)

        Else
            Dim forceupdate As Boolean = False
            ' A new group or table depth from the previous level changes the penalty, so the depth
            ' lookup is forced even when the EAD stays inside the cached bracket.
            If previouslevelgroup <> prev_grp Or previousleveltabledepth <> prev_tabledepth Then
                forceupdate = True
                previouslevelgroup = prev_grp
                previousleveltabledepth = prev_tabledepth
                previousleveltabledepthval = prev_tabledepthval
            End If

            ComputeOutputs_FromDepth(forceupdate)
        End If

        NotifyPropertyChanged("PreviousError")
        NotifyPropertyChanged("PreviousDeco")
        NotifyPropertyChanged("PreviousIsAccounted")
        NotifyPropertyChanged("IsAccounted")
    End Sub

    Private Sub ComputeOutputs_FromDepth(Optional forceupdate As Boolean = True)
        Compute_EAD_PPO2()
        ' A zero or NaN EAD cannot be matched to a table row, so the depth stage stops and the
        ' downstream outputs are cleared.
        If Double.IsNaN(EquivalentAirDepth) Or EquivalentAirDepth = 0.0 Then
            ApplyDepthError("Invalid Depth Value")
            Exit Sub
        End If

        Dim updatetbl As Boolean
        ' Bracket test, for example inferior 15 and TableDepthVal 18: an EAD of 16.5 or 18 keeps
        ' the cached row, while 15 or 19 triggers a lookup.
        If Not Double.IsNaN(inferiortabledepthvalue) And Not Double.IsNaN(TableDepthVal) AndAlso
       inferiortabledepthvalue < EquivalentAirDepth And EquivalentAirDepth <= TableDepthVal Then
            updatetbl = False
        Else
            updatetbl = True
        End If

        updatetbl = updatetbl Or forceupdate

        If updatetbl Then

            Dim depthoutofrange As Boolean = False
            tablemanager.DivingTableData.GetScheduleDepth(EquivalentAirDepth, 0, _TableDepth, _TableDepthVal, depthoutofrange, inferiortabledepthvalue)
            If depthoutofrange Then
                ApplyDepthError("Depth out of range")
                Exit Sub
            End If

            NotifyPropertyChanged("TableDepth")
            NotifyPropertyChanged("TableDepthVal")

            ' The penalty comes from the repetitive table for the Norwegian family, and for DCIEM
            ' from the bottom time that the previous group maps to at this table depth.
            If tablemanager.Family = TableFamily.Norwegian Then
                tablemanager.TableData_NorwegianRepetitive.GetPenality(TableDepth, previouslevelgroup, _Penality)
            Else
                If tablemanager.Family = TableFamily.DCIEM_Ft Or tablemanager.Family = TableFamily.DCIEM_M Then
                    _Penality = tablemanager.DivingTableData.GetScheduleBottomTimeValFromGroup(TableDepth, previouslevelgroup)
                End If
            End If
            If Double.IsNaN(Penality) Then
                ApplyDepthError("Cannot find Penality based on Group")
                Exit Sub
            End If
            NotifyPropertyChanged("Penality")

            ' Warnings are rebuilt on each lookup. A table depth no shallower than the previous
            ' one gives ruleerror1. When the previous table depth is above 30, a rise of less than
            ' 9 gives ruleerror2 (36 to 30: 27 < 30); otherwise a rise of less than 6 gives
            ' ruleerror3 (24 to 21: 18 < 21).
            RuleWarnings.Clear()
            If TableDepthVal >= previousleveltabledepthval Then
                ShowRuleWarning(ruleerror1)
            Else
                If previousleveltabledepthval > 30 Then
                    If previousleveltabledepthval - 9 < TableDepthVal Then
                        ShowRuleWarning(ruleerror2)
                    End If
                Else
                    If previousleveltabledepthval - 6 < TableDepthVal Then
                        ShowRuleWarning(ruleerror3)
                    End If
                End If
            End If

            ' The limit is reduced by the penalty and clamped at zero, for example 60 minus 25
            ' gives 35, and 20 minus 25 gives 0 with ruleerror4.
            _NoDLimit = tablemanager.DivingTableData.GetNoDLimit(TableDepth, 0)
            If Double.IsNaN(NoDLimit) Then
                ShowRuleWarning(ruleerror4)
            Else
                _NoDLimit -= Penality
                If _NoDLimit <= 0 Then
                    _NoDLimit = 0.0
                    ShowRuleWarning(ruleerror4)
                End If
            End If
            NotifyPropertyChanged("NoDLimit")

            ' For the Norwegian family, the N group bottom time minus the penalty gives the time
            ' allowed before reaching group N, for example 50 - 25 = 25. Other families leave it
            ' NaN.
            If tablemanager.Family = TableFamily.Norwegian Then
                Dim n_group As Double
                n_group = tablemanager.DivingTableData.GetScheduleBottomTimeValFromGroup(TableDepth, "N")
                If Double.IsNaN(n_group) Or Double.IsNaN(Penality) Then
                    _NGroupLimit = Double.NaN
                    ShowRuleWarning(ruleerror4)
                Else
                    _NGroupLimit = n_group - Penality
                    If _NGroupLimit < 0 Then
                        ShowRuleWarning(ruleerror5)
                    End If
                End If
                NotifyPropertyChanged("NGroupLimit")

            Else
                _NGroupLimit = Double.NaN
                NotifyPropertyChanged("NGroupLimit")
            End If

        End If

        ' updatetbl is passed on so that a new table depth always forces a new bottom time row and
        ' group.
        HideDepthError()
        NotifyPropertyChanged("RuleWarnings")
        ComputeOutputs_FromBottomTime(updatetbl)

    End Sub

    Private Sub ComputeOutputs_FromBottomTime(Optional forceupdate As Boolean = True)
        ' A zero or NaN bottom time stops this stage and clears only the bottom time outputs; the
        ' depth outputs stay.
        If Double.IsNaN(Time) OrElse Time = 0.0 Then
            ApplyBottomTimeError("Invalid Time Value")
            Exit Sub
        End If

        ' Residual penalty is added to the actual time, for example 20 + 25 gives 45, which
        ' selects the table row.
        _EffectiveBottomTime = Time + Penality
        If Double.IsNaN(EffectiveBottomTime) Then
            ApplyBottomTimeError("Invalid Time Value")
            Exit Sub
        End If
        NotifyPropertyChanged("EffectiveBottomTime")

        Dim updatetbl As Boolean
        ' Unlike the depth bracket, the upper edge is exclusive here, so an effective time equal
        ' to TableBottomTimeVal triggers a lookup.
        If Not Double.IsNaN(inferiortablebtvalue) And Not Double.IsNaN(TableBottomTimeVal) AndAlso
           inferiortablebtvalue < EffectiveBottomTime And EffectiveBottomTime < TableBottomTimeVal Then
            updatetbl = False
        Else
            updatetbl = True
        End If

        If updatetbl Or forceupdate Then
            Dim btoutofrange As Boolean = False
            tablemanager.DivingTableData.GetScheduleBottomTime(TableDepth, EffectiveBottomTime, 0, _TableBottomTime, _TableBottomTimeVal, btoutofrange, inferiortablebtvalue)
            If btoutofrange Then
                ApplyBottomTimeError("Bottom Time out of range")
                Exit Sub
            End If

            NotifyPropertyChanged("TableBottomTime")
            NotifyPropertyChanged("TableBottomTimeVal")

            _RepetitionGroup = tablemanager.DivingTableData.GetScheduleGroup(TableDepth, TableBottomTime)
            NotifyPropertyChanged("RepetitionGroup")

        End If

        HideBottomTimeError()

        ' The actual Time is compared with a NoDLimit that already has the penalty subtracted, for
        ' example 40 > 35 requires decompression; a NaN limit also counts as requiring it.
        _RequiresDecompression = False
        If Double.IsNaN(NoDLimit) OrElse Time > NoDLimit Then
            ShowRuleWarning(ruleerror4)
            _RequiresDecompression = True
        Else
            If RuleWarnings.Contains(ruleerror4) Then
                RuleWarnings.Remove(ruleerror4)
                NotifyPropertyChanged("RuleWarnings")
            End If
        End If

        ' In the Norwegian family, exceeding the N group limit also marks the level as requiring
        ' decompression, and the ruleerror5 warning is dropped once the time is back within it.
        If tablemanager.Family = TableFamily.Norwegian Then
            If Time > NGroupLimit Then
                ShowRuleWarning(ruleerror5)
                _RequiresDecompression = True

            Else
                If RuleWarnings.Contains(ruleerror5) Then
                    RuleWarnings.Remove(ruleerror5)
                    NotifyPropertyChanged("RuleWarnings")
                End If
            End If
        End If

        NotifyPropertyChanged("RequiresDecompression")
    End Sub
    ''' <summary>
    ''' Splits the level time into travel to the next level and work time. An ascent uses the given
    ''' speed and a descent uses the family descent speed; for example 30 to 18 at 10 per minute
    ''' gives 1.2 minutes of travel and leaves Time - 1.2 for work. If travel would exceed the level
    ''' time, all of it is counted as work and a warning is set. The last level has no travel.
    ''' </summary>
    Friend Overrides Sub UpdateTimeData(nextlvl As MultiLevel, ascentspeed As Double)

        _warning = False
        _warningmessage = ""
        If nextlvl IsNot Nothing Then

            Dim dptdiff As Double = Depth - nextlvl.Depth
            If dptdiff >= 0 Then
                'Ascent/Stop
                _movetonexttime = dptdiff / ascentspeed
            Else
                'Descent
                _movetonexttime = Math.Abs(dptdiff) / parentprofile.DecoTableManager.FamilyDetail.DescentSpeed
            End If

            _worktime = Time - MoveToNextTime
            If WorkTime < 0.0 Then
                _worktime = Time
                _movetonexttime = 0.0
                _warning = True
                _warningmessage = "Accounting time to next level, there is no time left for Work"
            End If

        Else
            _worktime = Time
            _movetonexttime = 0.0
        End If

        NotifyPropertyChanged("WorkTime")
        NotifyPropertyChanged("MoveToNextTime")

        NotifyPropertyChanged("Warning")
        NotifyPropertyChanged("WarningMessage")
    End Sub

    ''' <summary>
    ''' Full reset: clears the cached previous-level data, then clears the depth outputs and the
    ''' bottom time outputs through the L1 and L2 chain. The empty cache makes the next non-empty
    ''' previous group or depth force a lookup.
    ''' </summary>
    Friend Sub ResetOutputs_L0()
        previousleveltabledepth = ""
        previousleveltabledepthval = 0

        previouslevelgroup = ""

        _PreviousDeco = False
        _PreviousError = False
        NotifyPropertyChanged("PreviousError")
        NotifyPropertyChanged("PreviousDeco")
        NotifyPropertyChanged("PreviousIsAccounted")
        NotifyPropertyChanged("IsAccounted")

        ResetOutputs_L1()
    End Sub
    ''' <summary>
    ''' Setting the lower depth bound to NaN makes the next depth pass look the table up again.
    ''' </summary>
    Private Sub ResetOutputs_L1()
        inferiortabledepthvalue = Double.NaN
        _TableDepth = ""
        _Penality = Double.NaN
        _NoDLimit = Double.NaN
        _NGroupLimit = Double.NaN
        NotifyPropertyChanged("TableDepth")
        NotifyPropertyChanged("Penality")
        NotifyPropertyChanged("NoDLimit")
        NotifyPropertyChanged("NGroupLimit")

        ResetOutputs_L2()
    End Sub
    Private Sub ResetOutputs_L2()
        inferiortablebtvalue = Double.NaN
        _EffectiveBottomTime = Double.NaN
        _TableBottomTime = ""
        _RepetitionGroup = ""
        _RequiresDecompression = False
        NotifyPropertyChanged("EffectiveBottomTime")
        NotifyPropertyChanged("TableBottomTime")
        NotifyPropertyChanged("RepetitionGroup")
        NotifyPropertyChanged("RequiresDecompression")
        NotifyPropertyChanged("IsAccounted")
    End Sub

    ''' <summary>
    ''' Clears all downstream outputs and warnings. The bottom time error is also hidden because
    ''' that stage never ran for this depth.
    ''' </summary>
    Private Sub ApplyDepthError(errormessage As String)
        ResetOutputs_L1()
        HideBottomTimeError()
        RuleWarnings.Clear()
        NotifyPropertyChanged("RuleWarnings")

        _DepthError = True
        _DepthErrorMessage = errormessage
        NotifyPropertyChanged("DepthError")
        NotifyPropertyChanged("DepthErrorMessage")
    End Sub
    ''' <summary>
    ''' Keeps the depth-stage warnings and removes only the two that depend on bottom time.
    ''' </summary>
    Private Sub ApplyBottomTimeError(errormessage As String)
        ResetOutputs_L2()
        If RuleWarnings.Contains(ruleerror4) Then RuleWarnings.Remove(ruleerror4)
        If RuleWarnings.Contains(ruleerror5) Then RuleWarnings.Remove(ruleerror5)
        NotifyPropertyChanged("RuleWarnings")
        _BottomTimeError = True
        _BottomTimeErrorMessage = errormessage
        NotifyPropertyChanged("BottomTimeError")
        NotifyPropertyChanged("BottomTimeErrorMessage")
    End Sub
    ''' <summary>
    ''' Duplicates are suppressed. While the previous level is not accounted, the list is emptied
    ''' instead, so no warnings show for a level that was not computed.
    ''' </summary>
    Private Sub ShowRuleWarning(msg As String)
        If PreviousIsAccounted Then
            If Not RuleWarnings.Contains(msg) Then RuleWarnings.Add(msg)
        Else
            RuleWarnings.Clear()
        End If
        NotifyPropertyChanged("RuleWarnings")
    End Sub
    Private Sub HideDepthError()
        _DepthError = False
        _DepthErrorMessage = ""
        NotifyPropertyChanged("DepthError")
        NotifyPropertyChanged("DepthErrorMessage")
        NotifyPropertyChanged("IsAccounted")
    End Sub
    Private Sub HideBottomTimeError()
        _BottomTimeError = False
        _BottomTimeErrorMessage = ""
        NotifyPropertyChanged("BottomTimeError")
        NotifyPropertyChanged("BottomTimeErrorMessage")
        NotifyPropertyChanged("IsAccounted")
    End Sub


    ''' <summary>
    ''' Adds TargetTime to the element written by the base class.
    ''' </summary>
    Friend Overrides Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement
        Dim Node As XmlElement = MyBase.CreateXmlNode(xmlDoc, nodename)

        XmlUtilities.AppendChild(xmlDoc, Node, TargetTime, "TargetTime")


        Return Node
    End Function

    ''' <summary>
    ''' Base data is read first; the constructor then recomputes EAD and PPO2 from the loaded depth.
    ''' </summary>
    Protected Overrides Sub LoadFromXmlNode(node As System.Xml.XmlNode)
        MyBase.LoadFromXmlNode(node)
        ' Read as the other numbers are, so the saved text reads back in any culture.
        _targettime = XmlUtilities.LoadElement_Double(node, "TargetTime")
    End Sub

End Class
