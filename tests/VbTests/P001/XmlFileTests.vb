Imports DataStorageLibrary

Namespace P001
  ''' <summary>A record and an XmlFile subclass, written as a caller of the library writes them.</summary>
  Public Class Order
    Implements ISavableXml
    Public Property ID As String Implements ISavable.ID
    Public Property Name As String
    Public ReadOnly Property XmlLoadingFailed As Boolean Implements IXmlObject.XmlLoadingFailed
    Public Function CreateXmlNode(doc As XmlDocument, nodename As String) As XmlElement Implements IXmlObject.CreateXmlNode
      Dim e = doc.CreateElement(nodename)
      XmlUtilities.AppendChild(doc, e, ID, "ID")
      XmlUtilities.AppendChild(doc, e, Name, "RefName")
      Return e
    End Function
    Public Sub LoadFromXmlNode(node As XmlNode) Implements IXmlObject.LoadFromXmlNode
      ID = XmlUtilities.LoadElement_String(node, "ID")
      Name = XmlUtilities.LoadElement_String(node, "RefName")
    End Sub
  End Class

  Public Class Orders
    Inherits XmlFile
    Public Sub New(folder As String)
      MyBase.New(folder, "Orders")
    End Sub
    Protected Overrides Property MainNode As String = "Orders"
    Protected Overrides Property SubNodes As String = "Order"
    Protected Overrides Property NodeName As String = "Order"
    Protected Overrides Function CreateNode(doc As XmlDocument, item As ISavableXml) As XmlElement
      Return item.CreateXmlNode(doc, NodeName)
    End Function
    Protected Overrides Function GetNodeItem(node As XmlNode) As ISavableXml
      Dim o As New Order
      o.LoadFromXmlNode(node)
      Return o
    End Function
    Public Function Add(o As Order, update As Boolean) As Boolean
      Return AddItem(o, update)
    End Function
    Public Function Update(o As Order) As Boolean
      Return UpdateItem(o)
    End Function
    Public Function Delete(o As Order) As Boolean
      Return DeleteItem(o)
    End Function
    Public Function [Get](id As String) As Order
      Return GetSingleItem(id)
    End Function
    Public Function First() As Order
      Return GetFirstItem()
    End Function
    Public Function All() As List(Of ISavableXml)
      Return GetItems()
    End Function
    Public Function Refs(Optional start As UInteger = 0, Optional [stop] As UInteger = Integer.MaxValue) As List(Of ItemReference)
      Return GetItemReferences(start, [stop])
    End Function
  End Class

  Public Class XmlFileTests
    Implements IDisposable
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "xmlfile-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar

    Public Sub Dispose() Implements IDisposable.Dispose
      If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    Private Function Named(id As String, name As String) As Order
      Return New Order With {.ID = id, .Name = name}
    End Function

    <Fact>
    Public Sub RecordsAreAddedUpdatedReadAndDeleted()
      Dim f As New Orders(folder)
      Dim blank = Named("", "first")
      Assert.True(f.Add(blank, False))
      Assert.False(String.IsNullOrEmpty(blank.ID))
      Assert.True(f.Add(Named("B", "second"), False))
      Assert.Equal("first", f.Get(blank.ID).Name)
      Assert.Equal("first", f.First().Name)
      Assert.True(f.Update(Named("B", "changed")))
      Assert.Equal("changed", f.Get("B").Name)
      Assert.Equal(2, f.All().Count)
      Assert.True(f.Delete(Named("B", Nothing)))
      Assert.Null(f.Get("B"))
      Assert.Single(f.All())
      ' A new instance reads what the first one wrote.
      Assert.Equal("first", New Orders(folder).Get(blank.ID).Name)
    End Sub

    <Fact>
    Public Sub AnExistingIdIsReplacedOnlyWhenUpdateIsAsked()
      Dim f As New Orders(folder)
      f.Add(Named("A", "one"), False)
      Assert.True(f.Add(Named("A", "two"), False))
      Assert.Equal("one", f.Get("A").Name)
      Assert.True(f.Add(Named("A", "three"), True))
      Assert.Equal("three", f.Get("A").Name)
      Assert.Single(f.All())
    End Sub

    <Fact>
    Public Sub MissingRecordsGiveFalseOrNothing()
      Dim f As New Orders(folder)
      Assert.False(f.Update(Named("X", "x")))
      Assert.False(f.Delete(Named("X", "x")))
      Assert.False(f.Add(Nothing, True))
      Assert.Null(f.Get("X"))
      Assert.Null(f.First())
    End Sub

    <Fact>
    Public Sub AMissingFileIsCreatedWithItsRoot()
      Assert.Empty(New Orders(folder).Refs())
      Dim doc As New XmlDocument
      doc.Load(folder & "Orders.xml")
      Assert.Equal("Orders", doc.DocumentElement.Name)
    End Sub

    <Fact>
    Public Sub AnUnreadableFileIsLeftAsItIs()
      Directory.CreateDirectory(folder)
      File.WriteAllText(folder & "Orders.xml", "<Orders><Order>")
      Assert.False(New Orders(folder).Add(Named("A", "a"), True))
      Assert.Equal("<Orders><Order>", File.ReadAllText(folder & "Orders.xml"))
    End Sub

    <Fact>
    Public Sub ReferencesFollowTheStartAndStopIndices()
      Dim f As New Orders(folder)
      For Each id In {"a", "b", "c", "d", "e"}
        f.Add(Named(id, "n" & id), False)
      Next
      Assert.Equal({"a", "b", "c", "d", "e"}, f.Refs().Select(Function(r) r.ID))
      Assert.Equal({"b", "c"}, f.Refs(1, 2).Select(Function(r) r.ID))
      Assert.Equal("nb", f.Refs(1, 2)(0).RefName)
      Assert.Equal({"e"}, f.Refs(3, 100).Skip(1).Select(Function(r) r.ID))
      Assert.Empty(f.Refs(5))
      Assert.Equal({"b"}, f.Refs(3, 1).Select(Function(r) r.ID))
    End Sub

    <Fact>
    Public Sub RecordsWithoutIdAreLeftOutOfReferences()
      Directory.CreateDirectory(folder)
      File.WriteAllText(folder & "Orders.xml", "<Orders><Order><RefName>x</RefName></Order><Order><ID>k</ID></Order></Orders>")
      Assert.Equal({"k"}, New Orders(folder).Refs().Select(Function(r) r.ID))
    End Sub

    <Theory>
    <InlineData("relative/folder/")>
    <InlineData("")>
    Public Sub AnInvalidFolderGivesEmptyResultsAndFalse(relative As String)
      Dim f As New Orders(relative)
      Assert.Empty(f.Refs())
      Assert.Empty(f.All())
      Assert.False(f.Add(Named("A", "a"), True))
    End Sub

    <Fact>
    Public Sub ANonNormalisedFolderGivesEmptyResultsAndFalse()
      Dim f As New Orders(folder & "sub" & Path.DirectorySeparatorChar & ".." & Path.DirectorySeparatorChar)
      Assert.Empty(f.All())
      Assert.False(f.Add(Named("A", "a"), True))
      Assert.False(Directory.Exists(folder))
    End Sub
  End Class
End Namespace
