''' <summary>
''' Contracts for objects that carry a string ID and for objects saved to and loaded from XML.
''' </summary>
Public Interface ISavable
    Property ID As String
End Interface

Public Interface IXmlObject
    ReadOnly Property XmlLoadingFailed As Boolean
    Function CreateXmlNode(xmlDoc As Xml.XmlDocument, nodename As String) As Xml.XmlElement
    Sub LoadFromXmlNode(node As Xml.XmlNode)
End Interface
