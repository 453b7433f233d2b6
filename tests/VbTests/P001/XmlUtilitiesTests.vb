Imports DataStorageLibrary

Namespace P001
  Public Class XmlUtilitiesTests
    Private ReadOnly doc As New XmlDocument
    Private ReadOnly root As XmlElement

    Public Sub New()
      root = doc.CreateElement("R")
      doc.AppendChild(root)
    End Sub

    Private Sub Put(name As String, text As String)
      Dim e = doc.CreateElement(name)
      e.InnerText = text
      root.AppendChild(e)
    End Sub

    <Fact>
    Public Sub EachTypeIsWrittenAndReadBack()
      Dim stamp As New Date(2024, 2, 29, 13, 45, 7)
      XmlUtilities.AppendChild(doc, root, True, "Bool")
      XmlUtilities.AppendChild(doc, root, CByte(200), "Byte")
      XmlUtilities.AppendChild(doc, root, CSByte(-100), "SByte")
      XmlUtilities.AppendChild(doc, root, CShort(-3000), "Short")
      XmlUtilities.AppendChild(doc, root, CUShort(60000), "UShort")
      XmlUtilities.AppendChild(doc, root, -123456, "Int")
      XmlUtilities.AppendChild(doc, root, 4000000000UI, "UInt")
      XmlUtilities.AppendChild(doc, root, 1.5F, "Single")
      XmlUtilities.AppendChild(doc, root, -2.25R, "Double")
      XmlUtilities.AppendChild(doc, root, stamp, "Date")
      XmlUtilities.AppendChild(doc, root, "text", "String")
      Dim back As New XmlDocument
      back.LoadXml(doc.OuterXml)
      Dim r = back.DocumentElement
      Assert.True(XmlUtilities.LoadElement_Boolean(r, "Bool"))
      Assert.Equal(200, XmlUtilities.LoadElement_Byte(r, "Byte"))
      Assert.Equal(-100, XmlUtilities.LoadElement_SByte(r, "SByte"))
      Assert.Equal(-3000, XmlUtilities.LoadElement_Short(r, "Short"))
      Assert.Equal(60000, XmlUtilities.LoadElement_UShort(r, "UShort"))
      Assert.Equal(-123456, XmlUtilities.LoadElement_Integer(r, "Int"))
      Assert.Equal(4000000000UI, XmlUtilities.LoadElement_UInteger(r, "UInt"))
      Assert.Equal(1.5F, XmlUtilities.LoadElement_Single(r, "Single"))
      Assert.Equal(-2.25R, XmlUtilities.LoadElement_Double(r, "Double"))
      Assert.Equal(stamp, XmlUtilities.LoadElement_Date(r, "Date"))
      Assert.Equal("text", XmlUtilities.LoadElement_String(r, "String"))
    End Sub

    <Fact>
    Public Sub NumbersAreWrittenInvariantWhateverTheCulture()
      Dim saved = Threading.Thread.CurrentThread.CurrentCulture
      Try
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        XmlUtilities.AppendChild(doc, root, 1.5R, "D")
        Assert.Equal("1.5", root("D").InnerText)
        Assert.Equal(1.5R, XmlUtilities.LoadElement_Double(root, "D"))
      Finally
        Threading.Thread.CurrentThread.CurrentCulture = saved
      End Try
    End Sub

    <Fact>
    Public Sub MissingOrUnreadableElementsGiveTheDefault()
      Put("Bad", "abc")
      Put("BadDate", "[D],2024,13,1,0,0,0")
      For Each name In {"Missing", "Bad"}
        Assert.True(XmlUtilities.LoadElement_Boolean(root, name, True))
        Assert.Equal(7, XmlUtilities.LoadElement_Byte(root, name, 7))
        Assert.Equal(-7, XmlUtilities.LoadElement_SByte(root, name, -7))
        Assert.Equal(7, XmlUtilities.LoadElement_Short(root, name, 7))
        Assert.Equal(7, XmlUtilities.LoadElement_UShort(root, name, 7))
        Assert.Equal(7, XmlUtilities.LoadElement_Integer(root, name, 7))
        Assert.Equal(7UI, XmlUtilities.LoadElement_UInteger(root, name, 7))
        Assert.True(Single.IsNaN(XmlUtilities.LoadElement_Single(root, name)))
        Assert.True(Double.IsNaN(XmlUtilities.LoadElement_Double(root, name)))
      Next
      Assert.Equal(Date.MinValue, XmlUtilities.LoadElement_Date(root, "BadDate"))
      Assert.Equal("d", XmlUtilities.LoadElement_String(root, "Missing", "d"))
      Assert.Equal(0, XmlUtilities.LoadElement_Integer(Nothing, "Bad"))
    End Sub

    <Fact>
    Public Sub ANameListTakesTheFirstReadableElement()
      Put("Bad", "abc")
      Put("Good", "42")
      Put("Empty", "")
      Dim names = {"Missing", "Bad", "Good"}
      Assert.Equal(42, XmlUtilities.LoadElement_Integer(root, names, 1))
      Assert.Equal(42.0R, XmlUtilities.LoadElement_Double(root, names))
      Assert.Equal(42UI, XmlUtilities.LoadElement_UInteger(root, names))
      Assert.Equal(1, XmlUtilities.LoadElement_Integer(root, {"Missing", "Bad"}, 1))
      Assert.Equal(1, XmlUtilities.LoadElement_Integer(root, CType(Nothing, String()), 1))
      ' For strings the first element that exists wins, even when empty.
      Assert.Equal("", XmlUtilities.LoadElement_String(root, {"Missing", "Empty", "Good"}))
    End Sub
  End Class
End Namespace
