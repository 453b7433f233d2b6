Imports DecoLibrary

''' <summary>
''' Plans a one-level and a multi-level dive on the library's sample DCIEM metric table (made-up
''' values, not a table to dive with) and prints the schedules.
''' </summary>
Module Program
  Sub Main()
    Dim table As String = New FamilyDetail_DCIEM_M().FamilyTables(1)

    Console.WriteLine("Single level: 23 m, 25 min, 32 % oxygen, safety stop")
    Dim one As New PlanningTemplate(TableFamily.DCIEM_M, DepthUnit.MSW, table, 23, 25)
    one.OxygenLevel = 32
    one.ScheduleEditor.IncludeSafetyStop = True
    Console.WriteLine("  EAD {0} m, ppO2 {1} bar", one.FirstLevel.EquivalentAirDepth, one.FirstLevel.PartialPressureOxygen)
    Print("first level", one.ScheduleEditor.FirstLevelSchedule)
    Print("adjusted", one.ScheduleEditor.OutputSchedule_Adjusted)

    Console.WriteLine("Multi-level: 30 m for 10 min, then 18 m for 20 min")
    Dim multi As New PlanningTemplate(TableFamily.DCIEM_M, DepthUnit.MSW, table, 30, 10)
    multi.MultiLevelDive = True
    With multi.MultiLevelDive_Targets(0)
      .PlanningDepth = 18
      .PlanningTime = 20
      Console.WriteLine("  level {0}: table {1} m, penalty {2} min, no-D limit {3} min, group {4}, warnings: {5}",
                        .Name, .TableDepth, .Penality, .NoDLimit, .RepetitionGroup, String.Join("; ", .RuleWarnings))
    End With
    Print("multi-level", multi.ScheduleEditor.OutputSchedule_Adjusted)
  End Sub

  Sub Print(title As String, s As DecoSchedule)
    Console.WriteLine("  {0}: table {1} m / {2} min, group {3}, no-D limit {4}", title, s.TableDepth, s.TableBottomTime, s.RepetitionGroup, s.NoDLimit1)
    For Each st In s.Steps
      Console.WriteLine("    {0,-16} {1,5} m {2,6:0.0} min {3}", st.Name, st.Depth, st.Time, st.Gas)
    Next
  End Sub
End Module
