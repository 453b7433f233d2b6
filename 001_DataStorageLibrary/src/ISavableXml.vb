''' <summary>
''' A record that XmlFile stores: identified by ID, and written to and read from its own XML node.
''' </summary>
Public Interface ISavableXml
  Inherits ISavable, IXmlObject
End Interface
