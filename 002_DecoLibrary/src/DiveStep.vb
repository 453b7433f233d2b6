' Abstract base for a named dive step with depth, time and reached/left timestamps, raising change
' notifications through ObservableObject and writing and reading itself as XML through IXmlObject.
' Depth and time change only through SetDepth and SetTime. LoadFromXmlNode reads back the child
' elements that CreateXmlNode writes and flags failure when the node, name, depth or time is
' missing.
Imports DataStorageLibrary

Public MustInherit Class DiveStep
    Inherits ObservableObject
    Implements IXmlObject
    Public Overridable ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Private _name As String
    Public ReadOnly Property Depth As Double
        Get
            Return _depth
        End Get
    End Property
    ''' <summary>
    ''' Assigning Nothing to a Double gives 0, so a new step starts at depth 0.
    ''' </summary>
    Private _depth As Double = Nothing
    Public ReadOnly Property Time As Double
        Get
            Return _time
        End Get
    End Property
    Private _time As Double = Nothing
    Public Property Reached As Date
        Get
            Return _reached
        End Get
        Set(value As Date)
            _reached = value
            NotifyPropertyChanged(String.Format(NameOf(Reached)))
        End Set
    End Property
    Private _reached As Date
    Public Property Left As Date
        Get
            Return _left
        End Get
        Set(value As Date)
            _left = value
            NotifyPropertyChanged(String.Format(NameOf(Left)))
        End Set
    End Property
    Private _left As Date
    ''' <summary>
    ''' Comparing before assigning means listeners are notified only on a real change; a NaN depth
    ''' never compares equal, so setting NaN always notifies.
    ''' </summary>
    Friend Sub SetDepth(ByVal newvalue As Double)
        If Me.Depth <> newvalue Then
            _depth = newvalue
            NotifyPropertyChanged(String.Format(NameOf(Depth)))
        End If
    End Sub
    Friend Sub SetTime(ByVal newvalue As Double)
        If Me.Time <> newvalue Then
            _time = newvalue
            NotifyPropertyChanged(String.Format(NameOf(Time)))
        End If
    End Sub
    Friend Sub New()
    End Sub
    Friend Sub New(ByVal stepName As String, ByVal stepDepth As Double, ByVal stepTime As Double)
        _name = stepName
        _depth = stepDepth
        _time = stepTime
    End Sub

    ''' <summary>
    ''' Stays False until a load is attempted, then reflects only the most recent LoadFromXmlNode
    ''' call.
    ''' </summary>
    Friend ReadOnly Property XmlLoadingFailed As Boolean
    Friend Overridable Function CreateXmlNode(ByVal _xmldocument As Xml.XmlDocument, ByVal _elementname As String) As Xml.XmlElement Implements IXmlObject.CreateXmlNode
        Dim _newnode As Xml.XmlElement = _xmldocument.CreateElement(_elementname)
        ' Element names come from NameOf, so renaming a property changes the XML layout and breaks
        ' loading of files written earlier.
        XmlUtilities.AppendChild(_xmldocument, _newnode, Me.Name, NameOf(Name))
        XmlUtilities.AppendChild(_xmldocument, _newnode, Me.Depth, NameOf(Depth))
        XmlUtilities.AppendChild(_xmldocument, _newnode, Me.Time, NameOf(Time))
        XmlUtilities.AppendChild(_xmldocument, _newnode, Me.Reached, NameOf(Reached))
        XmlUtilities.AppendChild(_xmldocument, _newnode, Me.Left, NameOf(Left))
        Return _newnode
    End Function
    Protected Overridable Sub LoadFromXmlNode(node As Xml.XmlNode) Implements IXmlObject.LoadFromXmlNode
        ' Cleared first so that a failure from an earlier load does not carry over into a later
        ' successful one.
        _XmlLoadingFailed = False
        If node Is Nothing Then
            _XmlLoadingFailed = True
            Return
        End If
        _name = XmlUtilities.LoadElement_String(node, NameOf(Name), Nothing)
        ' NaN serves as the marker for a missing or unreadable depth or time and is checked below.
        _depth = XmlUtilities.LoadElement_Double(node, NameOf(Depth), Double.NaN)
        _time = XmlUtilities.LoadElement_Double(node, NameOf(Time), Double.NaN)
        ' A missing timestamp falls back to the default Date and is not counted as a failure.
        _reached = XmlUtilities.LoadElement_Date(node, NameOf(Reached), Nothing)
        _left = XmlUtilities.LoadElement_Date(node, NameOf(Left), Nothing)

        ' In VB a string compared with Nothing also matches the empty string, so an empty name
        ' fails too; the fields are already overwritten when this check fails.
        If _name = Nothing Or Double.IsNaN(Me.Depth) Or Double.IsNaN(Me.Time) Then
            _XmlLoadingFailed = True
            Return
        End If
    End Sub
End Class
