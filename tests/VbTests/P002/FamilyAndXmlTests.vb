Imports DecoLibrary

Namespace P002
  ''' <summary>Family settings, the table manager, conversions and saving plans to XML.</summary>
  Public Class FamilyAndXmlTests

    Public Shared ReadOnly Property Families As IEnumerable(Of Object())
      Get
        Return {TableFamily.DCIEM_Ft, TableFamily.DCIEM_M, TableFamily.MT92, TableFamily.Norwegian, TableFamily.USN}.Select(Function(f) New Object() {f})
      End Get
    End Property

    <Theory>
    <MemberData(NameOf(Families))>
    Public Sub EveryTableOfAFamilyHasItsResourceAndPlans(family As TableFamily)
      Dim manager As New DecoTableManager(family, DepthUnit.M)
      Dim detail As IFamilyDetail = manager.FamilyDetail
      Assert.Equal(detail.FamilyTables.Count, detail.FamilyTableFiles.Count)
      For Each table In detail.FamilyTables
        Dim unit = If(detail.DepthUnit = DepthUnit.MSW Or detail.DepthUnit = DepthUnit.M, 1, 10 / 3)
        Dim p As New PlanningTemplate(family, DepthUnit.M, table, 12 * unit, 20)
        Assert.False(p.ScheduleEditor.EditorError, table)
        Assert.NotEqual("", p.ScheduleEditor.OutputSchedule.TableBottomTime)
        Assert.NotEmpty(p.CustomEditor.TableValue_Depths)
      Next
    End Sub

    <Fact>
    Public Sub ManagerChoosesTheFamilySettingsAndTable()
      Assert.IsType(Of FamilyDetail_DCIEM_Ft)(New DecoTableManager(TableFamily.DCIEM_Ft, DepthUnit.M).FamilyDetail)
      Assert.IsType(Of FamilyDetail_USN)(New DecoTableManager(TableFamily.USN, DepthUnit.M).FamilyDetail)
      Assert.IsType(Of FamilyDetail_None_M)(New DecoTableManager(TableFamily.Saturation, DepthUnit.MSW).FamilyDetail)
      Dim feet As New DecoTableManager(TableFamily.None, DepthUnit.FSW)
      Assert.IsType(Of FamilyDetail_None_Ft)(feet.FamilyDetail)
      Assert.Equal(DepthUnit.FSW, feet.FamilyDetail.DepthUnit)
      Assert.Equal(TableFamily.None, New DecoTableManager(TableFamily.McDermott, DepthUnit.M).Family)
      Dim m As New DecoTableManager(TableFamily.Norwegian, DepthUnit.M, "no such table")
      Assert.Equal(Norwegian, m.SelectedTable)
      m.SelectedTable = NorwegianSurface
      Assert.True(m.SurfaceStopAllowed)
      Assert.False(m.CustomSpeedAllowed)
      Assert.True(New DecoTableManager(TableFamily.USN, DepthUnit.FSW, New FamilyDetail_USN().FamilyTables(2)).TreatmentTable)
    End Sub

    <Fact>
    Public Sub TableSelectionRecomputesOnlyTheDivesCurrentPlan()
      Dim d As New Dive(TableFamily.Norwegian, DepthUnit.M, Norwegian)
      d.PlanFrom(Plan(18, 60, Norwegian, TableFamily.Norwegian))
      Dim first = d.Planning
      Dim doc As New XmlDocument
      d.LoadPlanning(first.CreateXmlNode(doc, "Plan"))
      Dim oldruns = 0, newruns = 0
      AddHandler first.ScheduleEditor.ScheduleComputed, Sub(s, e) oldruns += 1
      AddHandler d.Planning.ScheduleEditor.ScheduleComputed, Sub(s, e) newruns += 1
      d.DecoTableManager.SelectedTable = NorwegianSurface
      Assert.Equal(0, oldruns)
      Assert.Equal(1, newruns)
      Assert.Equal("Stop 3 5 Air | Stop 12 10 O2 | Stop 9 5 O2 | Move To Surface 0 0.9 O2", StepList(d.Planning.ScheduleEditor.OutputSchedule))
    End Sub

    <Fact>
    Public Sub TemplateIsSavedAndReadBackEqual()
      Dim p = Plan(24, 35)
      p.RefName = "Morning dive"
      p.OxygenLevel = 28
      p.MultiLevelDive = True
      p.MultiLevelDive_Targets(0).PlanningDepth = 12
      p.MultiLevelDive_Targets(0).PlanningTime = 30
      p.ScheduleEditor.IncludeSafetyStop = True
      p.ScheduleEditor.AdditionalBottomTimeIncrements = 1
      p.ScheduleEditor.ModRepetitive.DataSource = RepetitiveDataSource.Custom
      p.ScheduleEditor.ModRepetitive.CustomLastGroup = "B"
      p.ScheduleEditor.ModRiskFactors.Workload = Workloads.High
      p.CustomEditor.CustomDepthIndex = 2
      p.CustomEditor.CustomBottomTimeIndex = 1
      p.CustomIsSelected = True
      Dim doc As New XmlDocument
      doc.AppendChild(p.CreateXmlNode(doc, "Template"))
      Dim back As New XmlDocument
      back.LoadXml(doc.OuterXml)
      Dim q As New PlanningTemplate(back.DocumentElement)

      Assert.False(q.XmlLoadingFailed)
      Assert.Equal("Morning dive", q.RefName)
      Assert.Equal(TableFamily.DCIEM_M, q.DecoTableManager.Family)
      Assert.Equal(DciemM, q.DecoTableManager.SelectedTable)
      Assert.Equal(24.0, q.PlanningDepth)
      Assert.Equal(35.0, q.PlanningTime)
      Assert.Equal(28.0, q.OxygenLevel)
      Assert.True(q.MultiLevelDive)
      Assert.Equal(12.0, q.MultiLevelDive_Targets.Single().Depth)
      Assert.Equal(30.0, q.MultiLevelDive_Targets.Single().Time)
      Assert.True(q.ScheduleEditor.IncludeSafetyStop)
      Assert.Equal(1, q.ScheduleEditor.AdditionalBottomTimeIncrements)
      Assert.Equal(RepetitiveDataSource.Custom, q.ScheduleEditor.ModRepetitive.DataSource)
      Assert.Equal("B", q.ScheduleEditor.ModRepetitive.CustomLastGroup)
      Assert.Equal(Workloads.High, q.ScheduleEditor.ModRiskFactors.Workload)
      Assert.True(q.CustomIsSelected)
      Assert.Equal("24", q.CustomEditor.DecoSchedule.TableDepth)
      Assert.Equal("25", q.CustomEditor.DecoSchedule.TableBottomTime)
      Assert.Equal(StepList(p.ScheduleEditor.OutputSchedule_Adjusted), StepList(q.ScheduleEditor.OutputSchedule_Adjusted))
    End Sub

    <Fact>
    Public Sub OxygenKeptInTheEditorElementOfAnOlderFileIsRead()
      Dim p = Plan(24, 35)
      p.OxygenLevel = 28
      Dim doc As New XmlDocument
      Dim node = p.CreateXmlNode(doc, "Template")
      node.RemoveChild(node.Item(App.Resources.StringResources.GetString321()))
      node.Item(App.Resources.StringResources.GetString296()).AppendChild(doc.CreateElement(App.Resources.StringResources.GetString283())).InnerText = "28"
      Assert.Equal(28.0, New PlanningTemplate(node).OxygenLevel)
      Dim d As New Dive(TableFamily.DCIEM_M, DepthUnit.MSW, DciemM)
      d.LoadPlanning(node)
      Assert.Equal(28.0, d.Planning.OxygenLevel)
    End Sub

    <Fact>
    Public Sub LevelTargetTimeReadsBackInACommaCulture()
      Dim saved = Threading.Thread.CurrentThread.CurrentCulture
      Try
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim p = Plan(24, 35)
        p.MultiLevelDive = True
        p.MultiLevelDive_Targets(0).TargetTime = 12.5
        Dim doc As New XmlDocument
        Dim q As New PlanningTemplate(p.CreateXmlNode(doc, "Template"))
        Assert.Equal(12.5, q.MultiLevelDive_Targets.Single().TargetTime)
      Finally
        Threading.Thread.CurrentThread.CurrentCulture = saved
      End Try
    End Sub

    <Fact>
    Public Sub SurfaceStopChoiceSurvivesSavingWhereTheTableAllowsIt()
      Dim p = Plan(18, 60, NorwegianSurface, TableFamily.Norwegian)
      p.ScheduleEditor.AddSurfaceStop = True
      Dim doc As New XmlDocument
      Dim q As New PlanningTemplate(p.CreateXmlNode(doc, "Template"))
      Assert.True(q.ScheduleEditor.AddSurfaceStop)
      Assert.Equal(StepList(p.ScheduleEditor.OutputSchedule_Adjusted), StepList(q.ScheduleEditor.OutputSchedule_Adjusted))
    End Sub

    <Fact>
    Public Sub ScheduleIsSavedAndReadBackEqual()
      Dim s = Plan(30, 40).ScheduleEditor.OutputSchedule
      Dim doc As New XmlDocument
      Dim back As New DecoSchedule(s.CreateXmlNode(doc, "Schedule"))
      Assert.Equal(s.TableDepth, back.TableDepth)
      Assert.Equal(s.TableBottomTime, back.TableBottomTime)
      Assert.Equal(s.RepetitionGroup, back.RepetitionGroup)
      Assert.Equal(s.NoDLimit1, back.NoDLimit1)
      Assert.True(back.BottomTimeRestriction)
      Assert.Equal(StepList(s), StepList(back))
      Assert.True(back.Steps.Last.SurfaceDecompression)
    End Sub

    <Fact>
    Public Sub GasAndPressureConversions()
      Assert.Equal(18.40506, DecoConversionUtilities.GetEquivalentAirDepth(23, 32, DepthUnit.MSW))
      Assert.Equal(1.056, DecoConversionUtilities.GetPartialPressureOxygen(23, 32, DepthUnit.MSW))
      Assert.Equal(23.0, DecoConversionUtilities.GetEquivalentAirDepth(23, 21, DepthUnit.M))
      Assert.Equal(0.0, DecoConversionUtilities.GetEquivalentAirDepth(3, 100, DepthUnit.M))
      Assert.Equal(2.0, DecoConversionUtilities.GetPartialPressureOxygen(33, 100, DepthUnit.FSW))
      Assert.Equal(33.0, DecoConversionUtilities.BarToDepth(1, DepthUnit.Ft))
      Assert.Equal(2.0, DecoConversionUtilities.DepthToBar(20, DepthUnit.MFW))
      Assert.Equal(10.0, DecoConversionUtilities.GetPressureRootTime(10, 25, 10))
    End Sub

    <Fact>
    Public Sub TextsConvertBackToTheirValues()
      For Each f As TableFamily In [Enum].GetValues(GetType(TableFamily))
        Assert.Equal(f, DecoStringUtilities.GetTableFamily(DecoStringUtilities.GetTableFamilyStr(f)))
      Next
      Assert.Equal(TableFamily.None, DecoStringUtilities.GetTableFamily("unknown"))
      Assert.Equal(Workloads.High, DecoStringUtilities.GetWorkload(DecoStringUtilities.GetWorkloadStr(Workloads.High), DciemM))
      Assert.Equal(Workloads.Low_Medium, DecoStringUtilities.GetWorkload(Nothing, DciemM))
      Assert.Equal(Workloads.Low, DecoStringUtilities.GetWorkload(Nothing, "MT92 table"))
      Assert.Equal(Workloads.Medium, DecoStringUtilities.GetWorkload(DecoStringUtilities.GetWorkloadStr(Workloads.Medium), "MT92 table"))
      Assert.Equal(ThermalComforts.Cold, DecoStringUtilities.GetThermalComfort(DecoStringUtilities.GetThermalComfortStr(ThermalComforts.Cold)))
      Assert.Equal(ThermalComforts.Neutral_Warm, DecoStringUtilities.GetThermalComfort(Nothing))
      Assert.Equal(DecoStringUtilities.GetLengthUnitStr(DepthUnit.FSW), DecoStringUtilities.GetDepthUnitStr(DepthUnit.Ft))
      Assert.NotEqual(DecoStringUtilities.GetSpeedUnitStr(DepthUnit.MSW), DecoStringUtilities.GetSpeedUnitStr(DepthUnit.M))
    End Sub

  End Class
End Namespace
