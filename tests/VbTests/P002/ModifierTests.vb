Imports DecoLibrary

Namespace P002
  ''' <summary>Repetitive dives (DCIEM and Norwegian repetitive tables) and risk factors.</summary>
  Public Class ModifierTests

    Private Function Repetitive(p As PlanningTemplate, group As String, interval As Double) As ScheduleModifier_Repetitive
      Dim m = p.ScheduleEditor.ModRepetitive
      m.DataSource = RepetitiveDataSource.Custom
      m.CustomLastGroup = group
      m.CustomSurfaceInterval = interval
      m.IsEnabled = True
      Return m
    End Function

    <Fact>
    Public Sub DciemRepetitiveFactorStretchesTheBottomTime()
      Dim p = Plan(18, 30)
      Dim m = Repetitive(p, "C", 90)
      Assert.Equal(1.4, m.LD_RepetitionFactorVal)
      Assert.True(m.DiveIsRepetitive)
      Assert.Equal(42.0, m.EffectiveBottomTime, 6)
      Assert.Equal("50", p.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
      Assert.Equal(35.0, p.ScheduleEditor.FirstLevelSchedule.NoDLimit2)
      Assert.Empty(p.ScheduleEditor.FirstLevelSchedule.Steps)
    End Sub

    <Fact>
    Public Sub DciemRepetitiveDivePastItsLimitButWithinTheTableGetsOneShortStop()
      Dim p = Plan(18, 35.5)
      Repetitive(p, "C", 90)
      Assert.Equal("50", p.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
      Assert.Equal("Stop 3 5 Air", StepList(p.ScheduleEditor.FirstLevelSchedule))
    End Sub

    <Fact>
    Public Sub DciemIntervalPastTheTableEndsTheRepetitiveDive()
      Dim p = Plan(18, 30)
      Dim m = Repetitive(p, "C", 400)
      Assert.False(m.DiveIsRepetitive)
      Assert.Equal(30.0, m.EffectiveBottomTime)
      Assert.Equal("40", p.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
    End Sub

    <Fact>
    Public Sub UnknownLastGroupIsARepetitiveErrorThatStopsTheSchedule()
      Dim p = Plan(18, 30)
      Dim m = Repetitive(p, "Z", 90)
      Assert.True(m.RepetitiveError)
      Assert.Equal("", p.ScheduleEditor.OutputSchedule.TableBottomTime)
      m.CustomLastGroup = "A"
      Assert.False(m.RepetitiveError)
      Assert.Equal("40", p.ScheduleEditor.OutputSchedule.TableBottomTime)
    End Sub

    <Fact>
    Public Sub NorwegianRepetitivePenaltyAddsToTimeAndShortensTheLimit()
      Dim p = Plan(18, 10, Norwegian, TableFamily.Norwegian)
      Dim m = Repetitive(p, "N", 60)
      Assert.Equal("K", m.AdjustedGroup)
      Assert.Equal(40.0, m.Penality)
      Assert.Equal(50.0, m.EffectiveBottomTime)
      Assert.Equal("50", p.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
      Assert.Equal(10.0, p.ScheduleEditor.FirstLevelSchedule.NoDLimit1)
      m.CustomSurfaceInterval = 2000
      Assert.Equal("-", m.AdjustedGroup)
      Assert.False(m.DiveIsRepetitive)
      Assert.Equal("20", p.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
    End Sub

    <Fact>
    Public Sub TableThatDoesNotAccountRepetitiveDivesIgnoresTheLastDive()
      Dim p = Plan(18, 10, NorwegianSurface, TableFamily.Norwegian)
      Dim m = Repetitive(p, "N", 60)
      Assert.False(m.IsAccounted)
      Assert.Equal(10.0, m.EffectiveBottomTime)
    End Sub

    <Fact>
    Public Sub DivePlanTakesTheLastDiveFromTheDiveRecord()
      Dim start As New Date(2026, 5, 1, 10, 0, 0)
      Dim last As New RepetitiveDiveData With {.LastGroup = "C", .LastSurfaceReached = start.AddMinutes(-90)}
      Dim d As New Dive(TableFamily.DCIEM_M, DepthUnit.MSW, DciemM, last)
      d.DiveStartedTime = start
      Dim template = Plan(18, 30)
      template.ScheduleEditor.ModRepetitive.IsEnabled = True
      d.PlanFrom(template)
      Dim m = d.Planning.ScheduleEditor.ModRepetitive
      Assert.Equal(90.0, m.SurfaceInterval)
      Assert.Equal(1.4, m.LD_RepetitionFactorVal)
      Assert.Equal("50", d.Planning.ScheduleEditor.FirstLevelSchedule.TableBottomTime)
    End Sub

    Private Function RiskyPlan(table As String, factors As Integer) As PlanningTemplate
      Dim p = Plan(18, 45, table, TableFamily.Norwegian)
      Dim r = p.ScheduleEditor.ModRiskFactors
      If factors >= 1 Then r.AgeOver50 = True
      If factors >= 2 Then r.BmiOver30 = True
      If factors >= 3 Then r.Sedentary = True
      If factors >= 4 Then r.ThermalComfort = ThermalComforts.Cold
      If factors >= 5 Then r.Workload = Workloads.High
      Return p
    End Function

    <Fact>
    Public Sub FiveRiskFactorsRecommendABottomTimeIncrement()
      Dim p = RiskyPlan(Norwegian, 5)
      Assert.Equal(5, p.ScheduleEditor.ModRiskFactors.TotalRiskFactor)
      Assert.Contains("+1 BT Increment is recommended to account risk factors", p.ScheduleEditor.Recommendations)
      Assert.Equal(1, p.ScheduleEditor.AdditionalBottomTimeIncrements)
      Assert.Equal("60", p.ScheduleEditor.OutputSchedule_Adjusted.TableBottomTime)
      Assert.True(p.ScheduleEditor.FirstLevelSchedule.IsStrenuous)
    End Sub

    <Fact>
    Public Sub FourRiskFactorsRecommendTheSurfaceOxygenStopWhereTheTableHasOne()
      Dim p = RiskyPlan(NorwegianSurface, 4)
      Assert.Contains("+1 O2 Stop is recommended to account risk factors", p.ScheduleEditor.Recommendations)
      Assert.True(p.ScheduleEditor.AddSurfaceStop)
      Dim few = RiskyPlan(Norwegian, 4)
      Assert.Empty(few.ScheduleEditor.Recommendations)
      Assert.Equal(0, few.ScheduleEditor.AdditionalBottomTimeIncrements)
    End Sub

    <Fact>
    Public Sub RiskFactorsCountOnlyWhereTheTableAccountsThem()
      Dim p = Plan(18, 45)
      p.ScheduleEditor.ModRiskFactors.AgeOver50 = True
      Assert.Equal(0, p.ScheduleEditor.ModRiskFactors.TotalRiskFactor)
    End Sub

  End Class
End Namespace
