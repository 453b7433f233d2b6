' Base class for the steps of a dive profile. It holds the step's name, depth, time and its
' reached/left timestamps, raises change notifications, and round-trips itself through XML. Depth
' and Time change only through `SetDepth` and `SetTime`, which notify only when the value really
' differs. `CreateXmlNode` writes five child elements, and `LoadFromXmlNode` reads the same
' element names back into the fields without raising notifications. `LoadFromXmlNode` then flags
' `XmlLoadingFailed` when the node is missing or the name, depth or time is invalid.
Imports System.Xml
Imports DataStorageLibrary

Public MustInherit Class DiveStep
    Inherits ObservableObject
    Implements IXmlObject

    Friend _name As String
    Friend _depth As Double = 0
    Friend _time As Double = 0
    Friend _reached As Date
    Friend _left As Date

    Public Overridable ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property Depth As Double
        Get
            Return _depth
        End Get
    End Property
    Public ReadOnly Property Time As Double
        Get
            Return _time
        End Get
    End Property
    Public Property Reached As Date
        Get
            Return _reached
        End Get
        Set(value As Date)
            _reached = value
            NotifyPropertyChanged("Reached")
        End Set
    End Property
    Public Property Left As Date
        Get
            Return _left
        End Get
        Set(value As Date)
            _left = value
            NotifyPropertyChanged("Left")
        End Set
    End Property


    ''' <summary>
    ''' The exact double comparison skips a notification when the same value is set again.
    ''' </summary>
    Friend Sub SetDepth(newdepth As Double)
        If Depth <> newdepth Then
            _depth = newdepth
            NotifyPropertyChanged("Depth")
        End If
    End Sub
    Friend Sub SetTime(newtime As Double)
        If Time <> newtime Then
            _time = newtime
            NotifyPropertyChanged("Time")
        End If
    End Sub

    ''' <summary>
    ''' Backed by `_XmlLoadingFailed`; it stays False until a load runs.
    ''' </summary>
    Friend ReadOnly Property XmlLoadingFailed As Boolean Implements IXmlObject.XmlLoadingFailed

    ''' <summary>
    ''' Derived steps can override this to add elements, but the names written here must match those
    ''' read in `LoadFromXmlNode`.
    ''' </summary>
    Friend Overridable Shadows Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements IXmlObject.CreateXmlNode
        Dim XmlNod = xmlDoc.CreateElement(nodename)

        XmlUtilities.AppendChild(xmlDoc, XmlNod, Name, "Name")
        XmlUtilities.AppendChild(xmlDoc, XmlNod, Depth, "Depth")
        XmlUtilities.AppendChild(xmlDoc, XmlNod, Time, "Time")
        XmlUtilities.AppendChild(xmlDoc, XmlNod, Reached, "Reached")
        XmlUtilities.AppendChild(xmlDoc, XmlNod, Left, "Left")

        Return XmlNod
    End Function

    Protected Overridable Shadows Sub LoadFromXmlNode(node As XmlNode) Implements IXmlObject.LoadFromXmlNode
        ' Reset first so that a failure from an earlier load does not carry over.
        _XmlLoadingFailed = False
        If node Is Nothing Then
            _XmlLoadingFailed = True
            Exit Sub
        End If

        _name = XmlUtilities.LoadElement_String(node, "Name")
        _depth = XmlUtilities.LoadElement_Double(node, "Depth")
        _time = XmlUtilities.LoadElement_Double(node, "Time")
        _reached = XmlUtilities.LoadElement_Date(node, "Reached")
        _left = XmlUtilities.LoadElement_Date(node, "Left")

        ' In VB, comparing a string to Nothing is also True for an empty string, so a blank name
        ' fails too. The Reached and Left values are not checked.
        If _name = Nothing Or Double.IsNaN(Depth) Or Double.IsNaN(Time) Then
            _XmlLoadingFailed = True
        End If
    End Sub

    Friend Sub New()

    End Sub
    ''' <summary>
    ''' Fields are set directly here, so no notifications are raised, and Reached/Left keep the
    ''' default Date value.
    ''' </summary>
    Friend Sub New(name As String, depth As Double, time As Double)
        _name = name
        _depth = depth
        _time = time
    End Sub
End Class
