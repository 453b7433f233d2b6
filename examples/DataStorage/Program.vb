Imports DataStorageLibrary

''' <summary>Stores a few dives in Dives.xml through an XmlFile subclass and lists them back.</summary>
Module Program
  Class DiveRecord
    Implements ISavableXml
    Public Property ID As String Implements ISavable.ID
    Public Property Site As String
    Public Property Depth As Double
    Public ReadOnly Property XmlLoadingFailed As Boolean Implements IXmlObject.XmlLoadingFailed
    Public Function CreateXmlNode(doc As XmlDocument, nodename As String) As XmlElement Implements IXmlObject.CreateXmlNode
      Dim e = doc.CreateElement(nodename)
      XmlUtilities.AppendChild(doc, e, ID, "ID")
      XmlUtilities.AppendChild(doc, e, Site, "RefName")
      XmlUtilities.AppendChild(doc, e, Depth, "Depth")
      Return e
    End Function
    Public Sub LoadFromXmlNode(node As XmlNode) Implements IXmlObject.LoadFromXmlNode
      ID = XmlUtilities.LoadElement_String(node, "ID")
      Site = XmlUtilities.LoadElement_String(node, "RefName")
      Depth = XmlUtilities.LoadElement_Double(node, "Depth")
    End Sub
  End Class

  Class DiveLog
    Inherits XmlFile
    Public Sub New(folder As String)
      MyBase.New(folder, "Dives")
    End Sub
    Protected Overrides Property MainNode As String = "Dives"
    Protected Overrides Property SubNodes As String = "Dive"
    Protected Overrides Property NodeName As String = "Dive"
    Protected Overrides Function CreateNode(doc As XmlDocument, item As ISavableXml) As XmlElement
      Return item.CreateXmlNode(doc, NodeName)
    End Function
    Protected Overrides Function GetNodeItem(node As XmlNode) As ISavableXml
      Dim d As New DiveRecord
      d.LoadFromXmlNode(node)
      Return d
    End Function
    Public Function Add(d As DiveRecord) As Boolean
      Return AddItem(d, True)
    End Function
    Public Function All() As List(Of ISavableXml)
      Return GetItems()
    End Function
  End Class

  Sub Main(args As String())
    If args.Length < 1 Then
      Console.WriteLine("usage: DataStorageExample.exe <absolute folder ending with a separator>")
      Return
    End If
    Dim log As New DiveLog(args(0))
    log.Add(New DiveRecord With {.Site = "Harbour wall", .Depth = 12.5})
    log.Add(New DiveRecord With {.Site = "Pipeline", .Depth = 31})
    For Each d As DiveRecord In log.All()
      Console.WriteLine($"{d.ID}  {d.Site}  {d.Depth} m")
    Next
  End Sub
End Module
