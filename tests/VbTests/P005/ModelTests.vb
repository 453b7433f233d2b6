Imports System.ComponentModel
Imports VideoLibrary

Namespace P005
  ''' <summary>The model parts of colour, overlays and the preview zoom, and their XML.</summary>
  Public Class ModelTests

    Private Shared Function Changes(source As INotifyPropertyChanged) As List(Of String)
      Dim names As New List(Of String)
      AddHandler source.PropertyChanged, Sub(s, e) names.Add(e.PropertyName)
      Return names
    End Function

    <Fact>
    Public Sub Colour_RoundTripsThroughXml_AndClampsToHundred()
      Dim doc As New XmlDocument()
      Dim hue As New ColorParameter(ColorParameters.Hue)
      hue.Value = 250
      Assert.Equal(100, hue.Value)
      hue.Value = 30
      Dim node = hue.CreateXmlNode(doc, "ClrP")
      Assert.Equal("Hue", node.SelectSingleNode("Type").InnerText)

      Dim loaded As New ColorParameter(ColorParameters.Hue)
      loaded.UpdateFromNode(node)
      Assert.Equal(30, loaded.Value)

      ' A node of another parameter leaves the value alone.
      Dim contrast As New ColorParameter(ColorParameters.Contrast)
      contrast.UpdateFromNode(node)
      Assert.Equal(50, contrast.Value)
    End Sub

    <Fact>
    Public Sub Colour_NotifiesOnlyRealChanges()
      Dim p As New ColorParameter(ColorParameters.Brightness)
      Dim names = Changes(p)
      p.Value = 50
      p.Value = 60
      Assert.Equal("Value", Assert.Single(names))
    End Sub

    <Fact>
    Public Sub Overlays_RoundTripThroughXml()
      Dim doc As New XmlDocument()
      Dim ov As New Overlays(True, True, 8)
      ov.TxtOSD.DateTextEnabled = True
      ov.TxtOSD.CompanyText = "North Sea Diving"
      ov.TxtOSD.CompanyTextEnabled = True
      ov.TxtOSD.Sensor1ID = "Depth 1"
      ov.TxtOSD.Sensor1Val = "12.5 m"
      ov.AdvancedTxtOSDEnabled = True
      With ov.AdvancedTxtOSD(2)
        .Type = VideoOSDType.OSD_Depth
        .Prepend = "Depth: "
        .Text = "12.5 m"
        .Fontsize = 24
        .Position = 3
        .Bold = True
      End With
      ov.ImageOSD.Path = "/data/logo.png"
      ov.ImageOSD.Enabled = True
      ov.ImageOSD.Scale = 70

      Dim loaded As New Overlays(True, True, 8)
      loaded.UpdateFromNode(ov.CreateXmlNode(doc, "Overlays"))

      Assert.True(loaded.TxtOSD.DateTextEnabled)
      Assert.Equal("North Sea Diving", loaded.TxtOSD.CompanyText)
      Assert.Equal("Depth 1", loaded.TxtOSD.Sensor1ID)
      Assert.Null(loaded.TxtOSD.Sensor1Val)      ' sensor values are not stored
      Assert.True(loaded.AdvancedTxtOSDEnabled)
      Dim line = loaded.AdvancedTxtOSD(2)
      Assert.Equal(VideoOSDType.OSD_Depth, line.Type)
      Assert.Equal("Depth: ", line.Prepend)
      Assert.Equal("12.5 m", line.Text)
      Assert.Equal(24, line.Fontsize)
      Assert.Equal(3, line.Position)
      Assert.True(line.Bold)
      Assert.Equal(VideoOSDType.OSD_Empty, loaded.AdvancedTxtOSD(0).Type)
      Assert.Equal("/data/logo.png", loaded.ImageOSD.Path)
      Assert.True(loaded.ImageOSD.Enabled)
      Assert.Equal(70, loaded.ImageOSD.Scale)
    End Sub

    <Fact>
    Public Sub Overlays_ReadOlderNames_AndSkipPartsTheDeviceLacks()
      Dim doc As New XmlDocument()
      doc.LoadXml("<Overlays><TxtOSD><DepthTextEnabled>True</DepthTextEnabled><SensorID>D1</SensorID></TxtOSD>" &
                  "<ImageOSD><Path>x.png</Path></ImageOSD></Overlays>")
      Dim withText As New Overlays(True, True, 0)
      withText.UpdateFromNode(doc.DocumentElement)
      Assert.True(withText.TxtOSD.Sensor1ValEnabled)
      Assert.Equal("D1", withText.TxtOSD.Sensor1ID)

      Dim without As New Overlays(False, False, 0)
      without.UpdateFromNode(doc.DocumentElement)
      Assert.Null(without.TxtOSD)
      Assert.Null(without.ImageOSD)
      Assert.Empty(without.AdvancedTxtOSD)
    End Sub

    <Fact>
    Public Sub AdvancedText_TypeChangeAndLimits()
      Dim ov As New Overlays(True, True, 1)
      Dim line = ov.AdvancedTxtOSD(0)
      line.Type = VideoOSDType.OSD_Text
      line.Prepend = "Diver: "
      line.Text = "J. Smith"
      line.Fontsize = 40
      line.Opacity = 200
      Assert.Equal(100, line.Opacity)
      line.Position = 7
      Assert.Equal(0, line.Position)

      ' Leaving a text type wipes the words; going to Empty also resets the layout.
      line.Type = VideoOSDType.OSD_Empty
      Assert.Equal("", line.Prepend)
      Assert.Equal("", line.Text)
      Assert.Equal(15, line.Fontsize)
      Assert.Equal(0, line.Opacity)
    End Sub

    <Fact>
    Public Sub AdvancedText_LoadedOverALineOfAnotherType_KeepsItsText()
      Dim doc As New XmlDocument()
      Dim saved As New Overlays(True, True, 1)
      saved.AdvancedTxtOSD(0).Type = VideoOSDType.OSD_Depth
      saved.AdvancedTxtOSD(0).Prepend = "Depth: "
      saved.AdvancedTxtOSD(0).Text = "12.5 m"

      Dim ov As New Overlays(True, True, 1)
      ov.AdvancedTxtOSD(0).Type = VideoOSDType.OSD_Text
      ov.AdvancedTxtOSD(0).Text = "J. Smith"
      ov.UpdateFromNode(saved.CreateXmlNode(doc, "Overlays"))
      Assert.Equal(VideoOSDType.OSD_Depth, ov.AdvancedTxtOSD(0).Type)
      Assert.Equal("Depth: ", ov.AdvancedTxtOSD(0).Prepend)
      Assert.Equal("12.5 m", ov.AdvancedTxtOSD(0).Text)
    End Sub

    <Fact>
    Public Sub AdvancedText_SwitchMarksEveryLineModified()
      Dim ov As New Overlays(True, True, 3)
      For Each line In ov.AdvancedTxtOSD
        line.ChangeStatus(False)
      Next
      ov.AdvancedTxtOSDEnabled = True
      Assert.All(ov.AdvancedTxtOSD, Sub(l) Assert.True(l.Modified))
    End Sub

    <Fact>
    Public Sub Zoom_ClampsAndSignalsOnlyWhileOn()
      Dim z As New Zoom(20, 10)
      Dim zoomed As Integer = 0
      AddHandler z.ZoomChanged, Sub(s, e) zoomed += 1
      Dim names = Changes(z)

      z.Factor = 35
      Assert.Equal(20, z.Factor)
      Assert.Equal(0, zoomed)                  ' zoom off: no ZoomChanged
      z.nr = True
      Assert.Contains("nr", names)
      Assert.Equal(1, zoomed)
      z.Factor = 5
      Assert.Equal(10, z.Factor)
      Assert.Equal(2, zoomed)
      Assert.Equal((1.0).ToString("F1") & "x", z.FactorStr)
    End Sub

    <Fact>
    Public Sub Zoom_OffsetsFollowTheirLimits()
      Dim z As New Zoom()
      z.XOffSet = 50
      Assert.Equal(0, z.XOffSet)               ' no room yet
      z.UpdateOffsets(100, 40)
      z.XOffSet = 80
      z.YOffSet = 60
      Assert.Equal(80, z.XOffSet)
      Assert.Equal(40, z.YOffSet)
      z.UpdateOffsets(30, 50)                  ' a shrinking limit moves the offset
      Assert.Equal(30, z.XOffSet)
      Assert.Equal(40, z.YOffSet)
    End Sub
  End Class
End Namespace
