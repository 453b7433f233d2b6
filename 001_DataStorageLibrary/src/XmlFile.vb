Imports System.IO
Imports System.Xml

''' <summary>
''' Base for one XML file per instance. Every call reloads the file from disk and every change
''' rewrites the whole file; nothing is cached between calls.
''' </summary>
Public MustInherit Class XmlFile

  ''' <summary>
  ''' Child element names read from each record. RefID also identifies a record for lookup, update
  ''' and delete.
  ''' </summary>
  Private Const RefID = "ID"
  Private Const RefName = "RefName"
  Private Const RefText1 = "RefText1"
  Private Const RefText2 = "RefText2"
  Private Const RefTimeStamp = "RefTimeStamp"

  Private MyFolderPath As String
  Private FilePath As String

  Protected MustOverride Property MainNode As String
  Protected MustOverride Property SubNodes As String
  Protected MustOverride Property NodeName As String
  Protected MustOverride Function CreateNode(ByVal xmlDoc As XmlDocument, ByVal item As ISavableXml) As XmlElement
  Protected MustOverride Function GetNodeItem(ByVal node As XmlNode) As ISavableXml

  Public Sub New(ByVal folderpath As String, ByVal filename As String)
    Me.MyFolderPath = folderpath
    ' No separator is inserted, so folderpath must end with one: folderpath C:\Data\ and filename
    ' Orders give C:\Data\Orders.xml.
    Me.FilePath = folderpath & filename & ".xml"
  End Sub

  ''' <summary>
  ''' Liest alle Knoten mit vorhandener ID ein.
  ''' </summary>
  ''' <param name="startindex">Startindex</param>
  ''' <param name="stopindex">Letzter Index der überprüft werden soll.</param>
  ''' <returns>Liste mit allen Objekt-Referenzen.</returns>
  Protected Function GetItemReferences(Optional ByVal startindex As UInt32 = 0, Optional ByVal stopindex As UInt32 = Integer.MaxValue) As List(Of ItemReference)
    Dim ref As New List(Of ItemReference)
    Dim xmlDoc = MyXmlDocument()
    If xmlDoc IsNot Nothing AndAlso xmlDoc.DocumentElement IsNot Nothing Then
      Dim Nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)
      If Nodes IsNot Nothing AndAlso Nodes.Count > 0 Then
        ' The index is zero-based: with 5 nodes, a startindex of 5 or more yields an empty list.
        If startindex >= Nodes.Count Then Return ref  'Null-basierter Index!
        ' The default stopindex Integer.MaxValue is clamped to the last node, e.g. 4 for 5 nodes.
        If stopindex >= Nodes.Count Then stopindex = Nodes.Count - 1  'Null-basierter Index!
        ' A start at or past the stop reads only the node at stopindex: start 3, stop 1 reads
        ' index 1.
        If startindex >= stopindex Then startindex = stopindex
        For idx = startindex To stopindex
          Dim x As New ItemReference
          x.ID = XmlUtilities.LoadElement_String(Nodes(idx), RefID, Nothing)
          x.RefName = XmlUtilities.LoadElement_String(Nodes(idx), RefName, Nothing)
          x.RefText1 = XmlUtilities.LoadElement_String(Nodes(idx), RefText1, Nothing)
          x.RefText2 = XmlUtilities.LoadElement_String(Nodes(idx), RefText2, Nothing)
          x.RefTimeStamp = XmlUtilities.LoadElement_Date(Nodes(idx), RefTimeStamp, Date.MinValue)
          ' Nothing compares equal to an empty string here, so records with a missing or empty ID
          ' are left out.
          If x.ID <> Nothing Then ref.Add(x)
        Next
      End If
    End If
    Return ref
  End Function

  ''' <summary>
  ''' Liest alle Knoten deserialisiert ein.
  ''' </summary>
  ''' <param name="startindex">Startindex</param>
  ''' <param name="stopindex">Letzter Index der überprüft werden soll.</param>
  ''' <returns>Liste mit allen Objekten.</returns>
  Protected Function GetItems(Optional ByVal startindex As UInt32 = 0, Optional ByVal stopindex As UInt32 = Integer.MaxValue) As List(Of ISavableXml)
    Dim items As New List(Of ISavableXml)
    Dim xmlDoc = MyXmlDocument()
    If xmlDoc IsNot Nothing AndAlso xmlDoc.DocumentElement IsNot Nothing Then
      Dim Nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)
      If Nodes IsNot Nothing AndAlso Nodes.Count > 0 Then
        'Wenn der Stopindex größer als die Anzahl ist, soll auch nicht gestoppt werden nur einfach alles eingelesen werden. >> Index ist Null-basierend.
        If stopindex >= Nodes.Count Then stopindex = Nodes.Count - 1
        If startindex >= stopindex Then startindex = stopindex
        For idx = startindex To stopindex
          ' Nodes the subclass cannot convert come back as Nothing and are dropped, so the list
          ' may be shorter than the range.
          Dim item As ISavableXml = GetNodeItem(Nodes(idx))
          If item IsNot Nothing Then items.Add(item)
        Next
      End If
    End If
    Return items
  End Function

  ''' <summary>
  ''' Erstes Item einlesen.
  ''' </summary>
  ''' <returns>Item.</returns>
  Protected Function GetFirstItem() As ISavableXml
    Dim xmlDoc = MyXmlDocument()
    If xmlDoc IsNot Nothing AndAlso xmlDoc.DocumentElement IsNot Nothing Then
      Dim Nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)
      If Nodes IsNot Nothing AndAlso Nodes.Count > 0 Then
        Return GetNodeItem(Nodes(0))
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Sucht nach einem Item anhand seiner ID.
  ''' </summary>
  ''' <param name="id">ID.</param>
  ''' <returns>Item.</returns>
  Protected Function GetSingleItem(ByVal id As String) As ISavableXml
    Dim xmlDoc = MyXmlDocument()
    If xmlDoc IsNot Nothing AndAlso xmlDoc.DocumentElement IsNot Nothing Then
      Dim Nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)
      If Nodes IsNot Nothing Then
        ' The first record with a matching ID wins; later duplicates are never returned.
        For Each Node As XmlNode In Nodes
          Dim IDNode As XmlNode = Node.SelectSingleNode(RefID)
          If IDNode IsNot Nothing Then
            If id = IDNode.InnerText Then Return GetNodeItem(Node)
          End If
        Next
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Fügt einen neuen Knoten hinzu, ersetzt ihn falls er vorhanden ist oder verwirft das Vorhaben.
  ''' </summary>
  ''' <param name="item">Hinzuzufügendes Item.</param>
  ''' <param name="updateifexists">True zum Überschreiben, False zum Verwerfen.</param>
  ''' <returns>True, wenn erfolgreich gespeichert wurde.</returns>
  Protected Function AddItem(ByVal item As ISavableXml, ByVal updateifexists As Boolean) As Boolean
    If item Is Nothing Then Return False '********************* ENDE
    Dim xmlDoc = MyXmlDocument()
    If xmlDoc IsNot Nothing AndAlso xmlDoc.DocumentElement IsNot Nothing Then
      ' A blank ID skips the duplicate search. The caller's item receives a new GUID and is
      ' appended.
      If Not String.IsNullOrWhiteSpace(item.ID) Then
        Dim Nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)
        If Nodes IsNot Nothing Then
          For Each Node As XmlNode In Nodes
            Dim IDNode As XmlNode = Node.SelectSingleNode(RefID)
            If IDNode IsNot Nothing Then
              Dim id As String = IDNode.InnerText
              If item.ID = id Then
                Dim pnode As XmlNode = Node.ParentNode
                Dim child As XmlElement = CreateNode(xmlDoc, item)
                If child IsNot Nothing Then
                  If updateifexists Then 'Mit dieser Query kann ein bestehender Eintrag überschrieben werden.
                    pnode.ReplaceChild(child, Node)
                    MySaveFile(xmlDoc)
                  End If
                  ' An existing record counts as success even when updateifexists is False and
                  ' nothing is written.
                  Return True            '********************* ENDE
                End If
              End If
            End If
          Next
        End If
      Else
        item.ID = Guid.NewGuid.ToString()
      End If
      Dim child2 As XmlElement = CreateNode(xmlDoc, item)
      If child2 IsNot Nothing Then
        ' New records go directly under the root, so SubNodes must select the root's children to
        ' find them again.
        xmlDoc.DocumentElement.AppendChild(child2)
        MySaveFile(xmlDoc)
        Return True              '********************* ENDE
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' Aktualisiert das Item mit der ID.
  ''' </summary>
  ''' <param name="item">Hinzuzufügendes Item.</param>
  ''' <returns>True, falls erfolgreich gespeichert wurde.</returns>
  Protected Function UpdateItem(ByVal item As ISavableXml) As Boolean
    If item Is Nothing Then Return False '********************* ENDE
    Dim xmlDoc = MyXmlDocument()
    If xmlDoc IsNot Nothing AndAlso xmlDoc.DocumentElement IsNot Nothing Then
      Dim Nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)
      If Nodes IsNot Nothing Then
        For Each Node As XmlNode In Nodes
          Dim IDNode As XmlNode = Node.SelectSingleNode(RefID)
          If IDNode IsNot Nothing Then
            Dim id = IDNode.InnerText
            If item.ID = id Then
              Dim pnode As XmlNode = Node.ParentNode
              Dim child As XmlElement = CreateNode(xmlDoc, item)
              If child IsNot Nothing Then
                pnode.ReplaceChild(child, Node)
                MySaveFile(xmlDoc)
                Return True              '********************* ENDE
              End If
            End If
          End If
        Next
      End If
    End If
    ' With no record of this ID, nothing is added and the file is not rewritten.
    Return False
  End Function

  ''' <summary>
  ''' Löscht einen Knoten.
  ''' </summary>
  ''' <param name="item">Zu löschendes Item.</param>
  ''' <returns>True, wenn erfolgreich gelöscht wurde.</returns>
  Protected Function DeleteItem(ByVal item As ISavableXml) As Boolean
    If item Is Nothing Then Return False '********************* ENDE
    Dim xmlDoc = MyXmlDocument()
    If xmlDoc IsNot Nothing AndAlso xmlDoc.DocumentElement IsNot Nothing Then
      Dim Nodes As XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)
      If Nodes IsNot Nothing Then
        For Each Node As XmlNode In Nodes
          Dim IDNode As XmlNode = Node.SelectSingleNode(RefID)
          If IDNode IsNot Nothing Then
            Dim id As String = IDNode.InnerText
            ' Only the first record with this ID is removed.
            If item.ID = id Then
              Node.ParentNode.RemoveChild(Node)
              MySaveFile(xmlDoc)
              Return True              '********************* ENDE
            End If
          End If
        Next
      End If
    End If
    Return False
  End Function


  ''' <summary>
  ''' Returns Nothing when the file is missing and the folder path fails IsValidFilePath, or when
  ''' the existing file cannot be read, which is then left as it is; callers return empty results
  ''' or False.
  ''' </summary>
  Private Function MyXmlDocument() As XmlDocument
    Dim xmlDoc As New XmlDocument
    If File.Exists(FilePath) Then
      Try
        ' The lock is this instance, so only calls on the same object wait for each other.
        SyncLock Me
          Using fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            xmlDoc.Load(fs)
            fs.Close()
          End Using
        End SyncLock
        Return xmlDoc
      Catch ex As Exception
        Return Nothing
      End Try
    Else
      If Not IsValidFilePath(MyFolderPath) Then
        Return Nothing
      Else
        My.Computer.FileSystem.CreateDirectory(MyFolderPath)
      End If
    End If
    Try
      ' A missing file is created holding only an empty root element named MainNode.
      Dim e As XmlElement = xmlDoc.CreateElement(MainNode)
      xmlDoc.AppendChild(e)
      SyncLock Me
        Using fs As New FileStream(FilePath, FileMode.Create)
          xmlDoc.Save(fs)
          fs.Close()
        End Using
      End SyncLock
      Return xmlDoc
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Private Sub MySaveFile(ByRef xmlDoc As XmlDocument)
    SyncLock Me
      ' FileMode.Create truncates, so the whole document replaces the old content.
      Using fs As New FileStream(FilePath, FileMode.Create)
        xmlDoc.Save(fs)
        fs.Close()
      End Using
    End SyncLock
  End Sub

  Private Function IsValidFilePath(ByVal FolderPath As String) As Boolean
    If String.IsNullOrWhiteSpace(FolderPath) Then Return False
    If Not Path.IsPathRooted(FolderPath) Then Return False
    ' Rejects paths that normalise differently, e.g. C:\Data\..\Other\.
    If Path.GetFullPath(FolderPath) <> FolderPath Then Return False
    Return True
  End Function

End Class
