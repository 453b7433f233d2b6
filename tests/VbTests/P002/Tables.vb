Imports DecoLibrary

Namespace P002
  ''' <summary>Table names of the families, as the library names them (placeholders).</summary>
  Friend Module Tables
    ''' <summary>A DCIEM metric table (sample data: depths 12, 18, 24, 30 m).</summary>
    Friend ReadOnly Property DciemM As String = New FamilyDetail_DCIEM_M().FamilyTables(1)
    ''' <summary>Norwegian table without surface decompression, repetitive dives accounted.</summary>
    Friend ReadOnly Property Norwegian As String = New FamilyDetail_Norwegian().FamilyTables(0)
    ''' <summary>Norwegian table with surface decompression.</summary>
    Friend ReadOnly Property NorwegianSurface As String = New FamilyDetail_Norwegian().FamilyTables(1)

    Friend Function Plan(depth As Double, time As Double, Optional table As String = Nothing,
                         Optional family As TableFamily = TableFamily.DCIEM_M) As PlanningTemplate
      Return New PlanningTemplate(family, DepthUnit.MSW, If(table, DciemM), depth, time)
    End Function

    Friend Function StepList(s As DecoSchedule) As String
      Return String.Join(" | ", s.Steps.Select(Function(x) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2:0.###} {3}", x.Name, x.Depth, x.Time, x.Gas)))
    End Function
  End Module
End Namespace
