Imports DecoLibrary

Namespace P002
  ''' <summary>Multi-level plans: each target's table depth, penalty, limits and warnings.</summary>
  Public Class MultiLevelTests

    Private Function TwoLevels(firstdepth As Double, firsttime As Double, depth As Double, time As Double) As PlanningTemplate
      Dim p = Plan(firstdepth, firsttime)
      p.MultiLevelDive = True
      p.MultiLevelDive_Targets(0).PlanningDepth = depth
      p.MultiLevelDive_Targets(0).PlanningTime = time
      Return p
    End Function

    <Fact>
    Public Sub SecondLevelTakesThePenaltyOfTheFirstLevelsGroup()
      Dim p = TwoLevels(30, 10, 18, 20)
      Dim lvl = p.MultiLevelDive_Targets(0)
      Assert.Equal("18", lvl.TableDepth)
      Assert.Equal(20.0, lvl.Penality)
      Assert.Equal(30.0, lvl.NoDLimit)
      Assert.Equal(40.0, lvl.EffectiveBottomTime)
      Assert.Equal("40", lvl.TableBottomTime)
      Assert.Equal("B", lvl.RepetitionGroup)
      Assert.False(lvl.RequiresDecompression)
      Assert.Empty(lvl.RuleWarnings)
      Assert.True(p.ScheduleEditor.MultiLevelDive_IsValid)
      Dim outsched = p.ScheduleEditor.OutputSchedule_Adjusted
      Assert.Equal("18", outsched.TableDepth)
      Assert.Equal("40", outsched.TableBottomTime)
      Assert.Equal(50.0, outsched.NoDLimit1)
      Assert.Equal("Stop 3 5 Air", StepList(outsched))
    End Sub

    <Fact>
    Public Sub OxygenChangeReachesTheLevels()
      Dim p = TwoLevels(24, 10, 20, 10)
      Assert.Equal("24", p.MultiLevelDive_Targets(0).TableDepth)
      p.OxygenLevel = 32
      Assert.Equal("18", p.MultiLevelDive_Targets(0).TableDepth)
      p.PlanningTime = 12
      Assert.True(p.MultiLevelDive_Targets(0).IsAccounted)
      Assert.Empty(p.ScheduleEditor.FirstLevelSchedule.Steps)
    End Sub

    <Fact>
    Public Sub LevelsBreakingTheRulesGetTheirWarnings()
      Dim notshallower = TwoLevels(30, 10, 27, 5)
      Assert.Contains("GetString335", notshallower.MultiLevelDive_Targets(0).RuleWarnings)
      Dim toolong = TwoLevels(30, 10, 18, 35)
      Assert.Contains("GetString338", toolong.MultiLevelDive_Targets(0).RuleWarnings)
      Assert.True(toolong.MultiLevelDive_Targets(0).RequiresDecompression)
      toolong.MultiLevelDive_Targets(0).PlanningTime = 20
      Assert.Empty(toolong.MultiLevelDive_Targets(0).RuleWarnings)
    End Sub

    <Fact>
    Public Sub LevelAfterADecompressionLevelIsNotAccounted()
      Dim p = TwoLevels(30, 10, 18, 35)
      Dim third = p.MultiLevelDive_AddTarget(12, 10)
      Assert.True(third.PreviousDeco)
      Assert.False(third.IsAccounted)
      Assert.Equal("", third.TableDepth)
      Assert.Equal(1, p.ScheduleEditor.MultiLevelDive_ValidLevels.Count)
    End Sub

    <Fact>
    Public Sub NorwegianLevelsUseThePenaltyTableAndTheNGroupLimit()
      Dim p = Plan(21, 15, Norwegian, TableFamily.Norwegian)
      p.MultiLevelDive = True
      Dim lvl = p.MultiLevelDive_Targets(0)
      lvl.PlanningDepth = 12
      lvl.PlanningTime = 190
      ' group B after 21 m / 15 min: 8 min at 12 m; N-group limit 200 - 8
      Assert.Equal(8.0, lvl.Penality)
      Assert.Equal(192.0, lvl.NGroupLimit)
      Assert.Equal("200", lvl.TableBottomTime)
      Assert.Equal(192.0, lvl.NoDLimit)
      Assert.False(lvl.RequiresDecompression)
      lvl.PlanningTime = 195
      Assert.Contains("GetString340", lvl.RuleWarnings)
      Assert.True(lvl.RequiresDecompression)
    End Sub

    <Fact>
    Public Sub LevelTimesSplitWorkAndMoveToTheNextLevel()
      Dim p = TwoLevels(30, 10, 24, 10)
      p.MultiLevelDive_AddTarget(18, 10)
      Dim first = p.MultiLevelDive_Targets(0)
      Assert.Equal(6 / 18, first.MoveToNextTime, 6)
      Assert.Equal(10 - 6 / 18, first.WorkTime, 6)
      Assert.Equal(30 / 18, p.FirstLevel.DescentTime, 6)
      Assert.Equal(6 / 18, p.FirstLevel.MoveToNextTime, 6)
      Assert.Equal(10 - 30 / 18 - 6 / 18, p.FirstLevel.WorkTime, 6)
      first.PlanningTime = 0.2
      Assert.True(first.Warning)
      Assert.Equal("Accounting time to next level, there is no time left for Work", first.WarningMessage)
      Assert.Equal(0.0, first.MoveToNextTime)
    End Sub

  End Class
End Namespace
