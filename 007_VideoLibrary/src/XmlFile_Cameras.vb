''' <summary>
''' Keeps camera records and one system-settings record in an XML file named axcameras.xml inside
''' the given folder. The parsed document is held in memory, and the whole file is rewritten after
''' each change. LoadXmlDocument must run first: until it succeeds, the document field is Nothing
''' and every lookup returns Nothing or False. Lookups and edits find Camera elements under the
''' Cameras root by absolute XPath and match them on the text of their SerialNumber element. Camera
''' elements are built by the Camera object itself, while the System element is built here from the
''' VideoModule renderer and decoder values.
''' </summary>
Friend Class XmlFile_Cameras

#Region "XML constants"
    Private Const MainNode As String = "Cameras"
    Private Const SubNodes As String = "/Cameras/Camera"
    Private Const NodeName As String = "Camera"

    Private Const SystemSubNodes As String = "/Cameras/System"
    Private Const SystemNodeName As String = "System"
#End Region

    ''' <summary>
    ''' Nothing before LoadXmlDocument and after any load or create failure; every other member
    ''' checks it first and does nothing while it is Nothing.
    ''' </summary>
    Private xmlDoc As Xml.XmlDocument
    Private ReadOnly folderpath As String
    Private ReadOnly fullpath As String
    ''' <summary>
    ''' Serializes file reads and writes within this instance only; other instances or processes
    ''' touching the same file are not held back by it.
    ''' </summary>
    Private ReadOnly lockobject As New Object()

    Friend Sub New(ByVal folderpath As String)
        Me.folderpath = folderpath
        ' The file name is appended with no separator, so folderpath must already end with a path
        ' separator for the file to land inside the folder.
        fullpath = folderpath & "axcameras.xml"
    End Sub

    Friend Function GetCamNodes() As Xml.XmlNodeList

        If xmlDoc Is Nothing Then Return Nothing
        If xmlDoc.DocumentElement Is Nothing Then Return Nothing

        ' The XPath is absolute from the document root, so only Camera elements directly under a
        ' root named Cameras are returned.
        Dim nodes As Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)

        If nodes Is Nothing Then Return Nothing
        ' An empty match is reported as Nothing rather than an empty list, so callers need to test
        ' only for Nothing.
        If nodes.Count = 0 Then Return Nothing

        Return nodes

    End Function
    Friend Function GetCamNode(ByVal serial As String) As Xml.XmlNode

        If String.IsNullOrWhiteSpace(serial) Then Return Nothing
        If xmlDoc Is Nothing Then Return Nothing
        If xmlDoc.DocumentElement Is Nothing Then Return Nothing

        Dim nodes As Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)

        If nodes Is Nothing Then Return Nothing
        If nodes.Count = 0 Then Return Nothing

        Dim nodencamserial As String
        ' Returns the first Camera whose SerialNumber text equals the serial; a Camera with no
        ' SerialNumber element yields Nothing from the loader and never matches a non-blank
        ' serial.
        For Each camnode As Xml.XmlNode In nodes
            nodencamserial = XmlUtilities.LoadElement_String(camnode, "SerialNumber")
            If serial = nodencamserial Then Return camnode
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Replaces or appends a camera record and returns True when a matching record exists or a new
    ''' one was written; with updateifexists False, a matching record is left unchanged and the file
    ''' is not saved, yet True is still returned.
    ''' </summary>
    Friend Function AddCamera(ByVal cam As Camera, ByVal updateifexists As Boolean) As Boolean

        If cam Is Nothing Then Return False
        If xmlDoc Is Nothing Then Return False
        If xmlDoc.DocumentElement Is Nothing Then Return False

        ' A blank serial skips the duplicate search, so each such call appends another Camera
        ' element.
        If Not String.IsNullOrWhiteSpace(cam.SerialNumber) Then

            Dim nodes As Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)

            If nodes IsNot Nothing AndAlso nodes.Count > 0 Then

                Dim n_camserial As String
                For Each camnode As Xml.XmlNode In nodes
                    n_camserial = XmlUtilities.LoadElement_String(camnode, "SerialNumber")
                    If cam.SerialNumber = n_camserial Then

                        Dim parentnode As Xml.XmlNode = camnode.ParentNode '-----get parent node
                        ' The replacement is built before updateifexists is checked; if
                        ' CreateXmlNode returns Nothing for a match, the search simply continues
                        ' with the remaining nodes.
                        Dim newnode As Xml.XmlElement = cam.CreateXmlNode(xmlDoc, NodeName)

                        If newnode IsNot Nothing Then

                            If updateifexists Then
                                ' ReplaceChild keeps the record at its original position among its
                                ' siblings.
                                parentnode.ReplaceChild(newnode, camnode)
                                SaveXmlDocument()
                            End If

                            Return True

                        End If
                    End If
                Next

            End If

            '------------------> if the node doesn't exist, create a new one

            Dim xmlMainNode As Xml.XmlElement = cam.CreateXmlNode(xmlDoc, NodeName)
            ' Reached when no Camera matched, or when no matching Camera could be rebuilt.
            If xmlMainNode IsNot Nothing Then
                xmlDoc.DocumentElement.AppendChild(xmlMainNode)
                SaveXmlDocument()
                Return True
            End If

        Else

            Dim xmlMainNode As Xml.XmlElement = cam.CreateXmlNode(xmlDoc, NodeName)
            If xmlMainNode IsNot Nothing Then
                xmlDoc.DocumentElement.AppendChild(xmlMainNode)
                SaveXmlDocument()
                Return True
            End If

        End If

        Return False

    End Function
    ''' <summary>
    ''' Removes only the first Camera whose serial matches, then saves; a blank serial or no match
    ''' returns False and leaves the file unchanged.
    ''' </summary>
    Friend Function DeleteCamera(ByVal cam As Camera) As Boolean

        If cam Is Nothing Then Return False
        If xmlDoc Is Nothing Then Return False
        If xmlDoc.DocumentElement Is Nothing Then Return False

        If String.IsNullOrWhiteSpace(cam.SerialNumber) Then Return False

        Dim nodes As Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SubNodes)

        If nodes Is Nothing Then Return False
        If nodes.Count = 0 Then Return False

        Dim n_camserial As String
        For Each camnode As Xml.XmlNode In nodes
            n_camserial = XmlUtilities.LoadElement_String(camnode, "SerialNumber")
            If cam.SerialNumber = n_camserial Then
                camnode.ParentNode.RemoveChild(camnode)
                SaveXmlDocument()
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the first System element under the root; any later System elements are ignored.
    ''' </summary>
    Friend Function GetSystemNode() As Xml.XmlNode

        If xmlDoc Is Nothing Then Return Nothing
        If xmlDoc.DocumentElement Is Nothing Then Return Nothing

        Dim nodelist As Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SystemSubNodes)

        If nodelist Is Nothing Then Return Nothing
        If nodelist.Count = 0 Then Return Nothing

        Return nodelist(0)

    End Function
    ''' <summary>
    ''' Rebuilds the System element from the current VideoModule.VM_Renderer and VM_Decoder values.
    ''' It replaces the first existing System element or appends a new one, and returns True once
    ''' the document is loaded.
    ''' </summary>
    Friend Function UpdateSystemNode() As Boolean

        If xmlDoc Is Nothing Then Return False
        If xmlDoc.DocumentElement Is Nothing Then Return False

        Dim nodelist As Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes(SystemSubNodes)

        If nodelist IsNot Nothing AndAlso nodelist.Count > 0 Then '------------ if already exists (update)

            Dim parentNode As Xml.XmlNode = nodelist(0).ParentNode

            Dim xmlMainNode As Xml.XmlElement = xmlDoc.CreateElement(SystemNodeName)
            ' Each value is stored as its ToString text through the Object overload of
            ' XmlUtilities.AppendChild.
            XmlUtilities.AppendChild(xmlDoc, xmlMainNode, VideoModule.VM_Renderer, "VM_Renderer")
            XmlUtilities.AppendChild(xmlDoc, xmlMainNode, VideoModule.VM_Decoder, "VM_Decoder")
            parentNode.ReplaceChild(xmlMainNode, nodelist(0))
            SaveXmlDocument()
            Return True

        Else '------------------------------------------------- if it doesn't exist yet, create a new one

            Dim xmlMainNode As Xml.XmlElement = xmlDoc.CreateElement(SystemNodeName)
            XmlUtilities.AppendChild(xmlDoc, xmlMainNode, VideoModule.VM_Renderer, "VM_Renderer")
            XmlUtilities.AppendChild(xmlDoc, xmlMainNode, VideoModule.VM_Decoder, "VM_Decoder")
            xmlDoc.DocumentElement.AppendChild(xmlMainNode)
            SaveXmlDocument()
            Return True

        End If

    End Function

    ''' <summary>
    ''' Starts from a fresh document on every call: it loads the existing file, or, when the file is
    ''' absent, creates the folder and writes a file holding only an empty Cameras root.
    ''' </summary>
    Friend Sub LoadXmlDocument()

        xmlDoc = New Xml.XmlDocument()

        If IO.File.Exists(fullpath) Then

            Try

                SyncLock lockobject
                    ' The file is opened for reading only and may be shared with other readers
                    ' and writers.
                    Using stream = New IO.FileStream(fullpath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                        xmlDoc.Load(stream)
                        stream.Close()
                    End Using
                End SyncLock

            Catch ex As Exception
                ' On a load failure the existing file is left untouched and the document is
                ' dropped, so every other member becomes a no-op.
                GoTo Free
            End Try

            ' After a successful load, the folder-creation branch is skipped. The loaded root's
            ' name is not checked, and with any other root name the absolute XPath queries simply
            ' find nothing.
            Exit Sub

        End If

        '--------------------------------------------------------------------------------------------------- if the xml file does not exist, create it

        If Utilities.IsValidPath(folderpath) Then
            ' CreateDirectory does nothing when the folder already exists.
            My.Computer.FileSystem.CreateDirectory(folderpath)
        Else
            ' With a folder path rejected by IsValidPath, no file is created and every other
            ' member stays a no-op.
            xmlDoc = Nothing
            Exit Sub
        End If

Create:
        Try

            Dim xmlMainNode As Xml.XmlElement = xmlDoc.CreateElement(MainNode)
            xmlDoc.AppendChild(xmlMainNode)

            SyncLock lockobject
                ' FileMode.Create overwrites any file that appeared after the existence check
                ' above.
                Using stream = New IO.FileStream(fullpath, IO.FileMode.Create)
                    xmlDoc.Save(stream)
                    stream.Close()
                End Using
            End SyncLock

        Catch ex As Exception
            GoTo Free
        End Try

        Exit Sub

Free:
        ' Shared exit for load and create failures; it leaves the document field Nothing.
        xmlDoc = Nothing

    End Sub
    ''' <summary>
    ''' Writes the whole document over the file, truncating it first through FileMode.Create. An
    ''' exception here is not caught and reaches the caller of the editing method.
    ''' </summary>
    Private Sub SaveXmlDocument()

        If xmlDoc Is Nothing Then Exit Sub

        SyncLock lockobject
            Using stream = New IO.FileStream(fullpath, IO.FileMode.Create)
                xmlDoc.Save(stream)
                stream.Close()
            End Using
        End SyncLock

    End Sub

End Class
