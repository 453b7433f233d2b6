''' <summary>
''' Carries the ISavable ID plus a name, two texts and a timestamp, which XmlFile fills from each
''' XML node.
''' </summary>
Public Class ItemReference
  Implements ISavable

  Public Property ID As String Implements ISavable.ID

  Public Property RefName As String
  Public Property RefText1 As String
  Public Property RefText2 As String
  Public Property RefTimeStamp As Date
End Class
