Imports DecoLibrary

Namespace P002
  ''' <summary>Single-level plans: the schedule editor's cascade through the sample DCIEM table.</summary>
  Public Class PlanningTests

    <Fact>
    Public Sub SingleLevelPlanGivesTheTableRowAndItsSchedules()
      Dim p = Plan(18, 45)
      Dim ed = p.ScheduleEditor
      Assert.False(ed.EditorError)
      Assert.Equal("18", ed.FirstLevelSchedule.TableDepth)
      Assert.Equal("50", ed.FirstLevelSchedule.TableBottomTime)
      Assert.Equal("C", ed.FirstLevelSchedule.RepetitionGroup)
      Assert.Equal(50.0, ed.FirstLevelSchedule.NoDLimit1)
      Assert.False(ed.FirstLevelSchedule.Decompression)
      Assert.Equal("50", ed.OutputSchedule.TableBottomTime)
      Assert.Equal("50", ed.OutputSchedule_Adjusted.TableBottomTime)
      Assert.Equal(45.0, ed.PenalizedBottomTime)
    End Sub

    <Fact>
    Public Sub NitroxPlanUsesTheEquivalentAirDepth()
      Dim air = Plan(20, 20)
      Dim nitrox = Plan(20, 20)
      nitrox.OxygenLevel = 32
      Assert.Equal("24", air.ScheduleEditor.FirstLevelSchedule.TableDepth)
      Assert.Equal(15.82278, nitrox.FirstLevel.EquivalentAirDepth, 5)
      Assert.Equal("18", nitrox.ScheduleEditor.FirstLevelSchedule.TableDepth)
    End Sub

    <Fact>
    Public Sub OxygenPartialPressureAboveTheLimitWarnsOnANitroxTable()
      Dim p = Plan(21, 15, Norwegian, TableFamily.Norwegian)
      p.OxygenLevel = 50
      Assert.Equal(1.55, p.FirstLevel.PartialPressureOxygen, 5)
      Assert.True(p.ScheduleEditor.NitroxWarning)
      Assert.Equal("GetString129", p.ScheduleEditor.NitroxWarningMessage)
      Assert.False(p.ScheduleEditor.EditorError)
      p.OxygenLevel = 32
      Assert.False(p.ScheduleEditor.NitroxWarning)
      Dim dciem = Plan(21, 15)
      dciem.OxygenLevel = 50
      Assert.False(dciem.ScheduleEditor.NitroxWarning)
    End Sub

    <Fact>
    Public Sub DecompressionRowGivesItsStopsAndTheFinalAscent()
      Dim ed = Plan(18, 55).ScheduleEditor
      Assert.Equal("60", ed.FirstLevelSchedule.TableBottomTime)
      Assert.True(ed.FirstLevelSchedule.Decompression)
      Assert.Equal("Stop 3 5 Air | Move To Surface 0 0.167 Air", StepList(ed.FirstLevelSchedule))
      Assert.True(ed.MultiLevelWarning)
      Assert.Equal("First Level is not NoD", ed.MultiLevelWarningMessage)
    End Sub

    <Fact>
    Public Sub ChangingDepthAndTimeRecomputesThroughTheCache()
      Dim p = Plan(18, 45)
      p.PlanningDepth = 16
      Assert.Equal("18", p.ScheduleEditor.FirstLevelSchedule.TableDepth)
      p.PlanningDepth = 19
      Assert.Equal("24", p.ScheduleEditor.FirstLevelSchedule.TableDepth)
      Assert.Equal("50", p.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
      p.PlanningTime = 20
      Assert.Equal("25", p.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
      Assert.Equal("B", p.ScheduleEditor.FirstLevelSchedule.RepetitionGroup)
    End Sub

    <Fact>
    Public Sub BottomTimeIncrementTakesTheNextRowInTheAdjustedScheduleOnly()
      Dim p = Plan(18, 45)
      p.ScheduleEditor.AdditionalBottomTimeIncrements = 1
      Assert.Equal("50", p.ScheduleEditor.OutputSchedule.TableBottomTime)
      Assert.Equal("60", p.ScheduleEditor.OutputSchedule_Adjusted.TableBottomTime)
      Assert.Equal("D", p.ScheduleEditor.OutputSchedule_Adjusted.RepetitionGroup)
      Assert.Equal(40.0, p.ScheduleEditor.OutputSchedule_Adjusted.NoDLimit1)
      p.ScheduleEditor.AdditionalBottomTimeIncrements = 4
      Assert.True(p.ScheduleEditor.OutputSchedError)
      Assert.Equal("Incremented Bottom Time out of range", p.ScheduleEditor.OutputSchedErrorMessage)
      Assert.Empty(p.ScheduleEditor.OutputSchedule_Adjusted.Steps)
    End Sub

    <Fact>
    Public Sub SafetyStopIsAddedToANoStopScheduleAfterTheTravel()
      Dim p = Plan(18, 45)
      p.ScheduleEditor.IncludeSafetyStop = True
      Assert.Equal("Travel 3 0.833  | Safety Stop 3 5  | Move To Surface 0 0.167 ", StepList(p.ScheduleEditor.OutputSchedule_Adjusted))
      Assert.Empty(p.ScheduleEditor.OutputSchedule.Steps)
    End Sub

    <Fact>
    Public Sub SlowAscentAddsItsPenaltyToBottomTimeAndStops()
      Dim p = Plan(18, 50)
      Dim ed = p.ScheduleEditor
      ed.CustomAscentSpeed = True
      ed.CustomAscentSpeedValue = 9
      Assert.Equal(1.0, ed.SlowAscentPenality, 6)
      Assert.Equal(51.0, ed.PenalizedBottomTime, 6)
      Assert.Equal("50", ed.FirstLevelSchedule.TableBottomTime)
      Assert.Equal("60", ed.OutputSchedule.TableBottomTime)
      Assert.Equal(15 / 9 - 15 / 18, ed.OutputSchedule.Steps(0).SlowAscentPenality, 6)
      ed.CustomAscentSpeed = False
      Assert.Equal(18.0, ed.CustomAscentSpeedValue)
      Assert.Equal("50", ed.OutputSchedule.TableBottomTime)
    End Sub

    <Fact>
    Public Sub DepthAndBottomTimeOutOfTheTableAreErrorsThatClear()
      Dim p = Plan(35, 20)
      Assert.True(p.ScheduleEditor.DepthError)
      Assert.Equal("Depth out of range", p.ScheduleEditor.DepthErrorMessage)
      Assert.Equal("", p.ScheduleEditor.FirstLevelSchedule.TableDepth)
      p.PlanningDepth = 18
      Assert.False(p.ScheduleEditor.DepthError)
      Assert.Equal("20", p.ScheduleEditor.OutputSchedule.TableBottomTime)
      p.PlanningTime = 130
      Assert.True(p.ScheduleEditor.BottomTimeError)
      Assert.Equal("Bottom Time out of range", p.ScheduleEditor.BottomTimeErrorMessage)
      Assert.True(p.ScheduleEditor.EditorError)
      p.PlanningTime = 30
      Assert.False(p.ScheduleEditor.EditorError)
    End Sub

    <Fact>
    Public Sub SurfaceOxygenStopGoesBeforeTheFinalMoveWhereTheTableAllowsIt()
      Dim p = Plan(18, 60, NorwegianSurface, TableFamily.Norwegian)
      Dim ed = p.ScheduleEditor
      Assert.Equal("Stop 3 5 Air | Stop 12 10 O2 | Stop 9 5 O2 | Move To Surface 0 0.9 O2", StepList(ed.OutputSchedule))
      ed.AddSurfaceStop = True
      Assert.Equal("Stop 3 5 Air | Stop 12 10 O2 | Stop 9 5 O2 | Stop 12 15 O2 | Move To Surface 0 1.2 O2", StepList(ed.OutputSchedule_Adjusted))
      Assert.True(ed.RecommendedSafetyStop)
      Dim dciem = Plan(18, 45)
      dciem.ScheduleEditor.AddSurfaceStop = True
      Assert.False(dciem.ScheduleEditor.AddSurfaceStop)
    End Sub

    <Fact>
    Public Sub TableFreeFamilyRoundsTheDepthAndTakesTheSafetyStopDirectly()
      Dim p As New PlanningTemplate(TableFamily.None, DepthUnit.MSW, "", 12.3, 40)
      p.ScheduleEditor.IncludeSafetyStop = True
      Assert.Equal("13", p.ScheduleEditor.FirstLevelSchedule.TableDepth)
      Assert.Equal("40", p.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
      Assert.Equal("Safety Stop 3 5 ", StepList(p.ScheduleEditor.OutputSchedule_Adjusted))
      Assert.Empty(p.CustomEditor.DecoSchedule.Steps)
    End Sub

    <Fact>
    Public Sub CustomScheduleIsTheRowPickedByIndex()
      Dim p = Plan(18, 45)
      Dim custom = p.CustomEditor
      Assert.Equal({"12", "18", "24", "30"}, custom.TableValue_Depths.ToArray())
      custom.CustomDepthIndex = 1
      custom.CustomBottomTimeIndex = 3
      Assert.Equal("18", custom.DecoSchedule.TableDepth)
      Assert.Equal("60", custom.DecoSchedule.TableBottomTime)
      Assert.Equal("D", custom.DecoSchedule.RepetitionGroup)
      Assert.Equal(50.0, custom.DecoSchedule.NoDLimit1)
      Assert.Equal("Stop 3 5 Air | Move To Surface 0 0.167 Air", StepList(custom.DecoSchedule))
      custom.CustomDepthIndex = 0
      Assert.Equal("12", custom.DecoSchedule.TableDepth)
      Assert.Equal("240", custom.DecoSchedule.TableBottomTime)
      custom.CustomBottomTimeIndex = 9
      Assert.Equal("60", custom.DecoSchedule.TableBottomTime)
    End Sub

    <Fact>
    Public Sub CustomScheduleSetAtStartRatesTheNorwegianStrenuousDive()
      Dim custom = Plan(12, 40, Norwegian, TableFamily.Norwegian).CustomEditor
      Assert.False(custom.DecoSchedule.IsStrenuous)
      custom.InitOutputSchedule("21", "60")
      Assert.Equal("60", custom.DecoSchedule.TableBottomTime)
      Assert.True(custom.DecoSchedule.IsStrenuous)
    End Sub

    <Fact>
    Public Sub TemplateFromADiveCopiesItsPlanAndOptions()
      Dim d As New Dive(TableFamily.DCIEM_M, DepthUnit.MSW, DciemM)
      Dim source = Plan(24, 35)
      source.ScheduleEditor.IncludeSafetyStop = True
      d.PlanFrom(source)
      d.PlanFrom(Plan(18, 45))
      Dim t As New PlanningTemplate(d)
      Assert.Equal(18.0, t.PlanningDepth)
      Assert.Equal(45.0, t.PlanningTime)
      Assert.Equal(DciemM, t.DecoTableManager.SelectedTable)
      Assert.Equal("50", t.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
      Assert.Equal("50", d.Planning.ScheduleEditor.OutputSchedule.TableBottomTime)
      Dim copy As New PlanningTemplate(t)
      Assert.Equal("50", copy.ScheduleEditor.OutputSchedule.TableBottomTime)
    End Sub

    <Fact>
    Public Sub FirstLevelTimingSplitsDescentAndWork()
      Dim p = Plan(18, 45)
      Assert.Equal(1.0, p.FirstLevel.DescentTime)
      Assert.Equal(44.0, p.FirstLevel.WorkTime)
      Assert.False(p.FirstLevel.Warning)
      Dim shortdive = Plan(30, 1)
      Assert.True(shortdive.FirstLevel.Warning)
      Assert.Equal("Descent Time at Recommended Max. Speed is longer than Total Bottom Time", shortdive.FirstLevel.WarningMessage)
      Assert.Equal(1.0, shortdive.FirstLevel.WorkTime)
      Assert.Equal(0.0, shortdive.FirstLevel.DescentTime)
    End Sub

  End Class
End Namespace
