' Two observable models for video display settings. ColorParameter holds one image adjustment
' level, clamped to 0..100, and writes it to or reads it from an XML element through the shared
' helpers AppendChild and LoadElement_Byte. Zoom holds an on/off flag (nr), a magnification factor
' in tenths and two pan offsets, each clamped to its bounds. Zoom raises ZoomChanged so listeners
' can redraw. The offset bounds start at zero, so the offsets stay at 0 until UpdateOffsets
' supplies real limits.
Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.InteropServices

''' <summary>Parametro de la imagen</summary>
Public Class ColorParameter
    Inherits ObservableObject

    Private _Type As ColorParameters = ColorParameters.None

    Public ReadOnly Property Type() As ColorParameters
        Get
            Return Me._Type
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.Type.ToString
        End Get
    End Property

    Private _value As Byte = 50

    Private Const MAXLEVEL As Byte = 100

    Public Property Value() As Byte
        Get
            Return Me._value
        End Get
        Set(ByVal value As Byte)
            ' Clamps to MAXLEVEL, so 150 becomes 100; PropertyChanged fires only when the stored
            ' level actually changes.
            value = Math.Min(value, MAXLEVEL)
            value = Math.Max(value, CByte(0))
            If Me._value <> value Then
                Me._value = value
                Me.NotifyPropertyChanged("Value")
            End If
        End Set
    End Property

    Friend Sub New(ByVal type As ColorParameters)
        Me._Type = type
    End Sub

    Friend Function CreateXmlNode(ByVal xmlDoc As Xml.XmlDocument, ByVal nodename As String) As Xml.XmlElement
        Dim node As Xml.XmlElement = xmlDoc.CreateElement(nodename)

        AppendChild(xmlDoc, node, Me.Type, "Type")
        AppendChild(xmlDoc, node, Me.Value, "Value")

        Return node
    End Function

    Friend Sub UpdateFromNode(ByVal node As Xml.XmlNode)
        Dim tnode As System.Xml.XmlNode
        tnode = node.SelectSingleNode("Type")
        ' The Value child is applied only when the Type text names this instance's own parameter,
        ' so a node saved for another parameter is ignored; an unknown name makes Enum.Parse
        ' throw.
        If tnode IsNot Nothing AndAlso Me.Type = [Enum].Parse(GetType(ColorParameters), tnode.InnerText) Then
            Me.Value = LoadElement_Byte(node, "Value", 0)
        End If
    End Sub
End Class

Public Class Zoom
    Inherits ObservableObject
    ''' <summary>
    ''' Raised with Nothing as both sender and arguments.
    ''' </summary>
    Public Event ZoomChanged As EventHandler

    Private _FactorMin As Byte
    Private _FactorMax As Byte
    Private _XOffSetMax As Short
    Private _YOffSetMax As Short

    Private _zoom As Boolean = False
    Private _factor As Byte = 10
    Private _xoffset As Short
    Private _yoffset As Short

    Public ReadOnly Property FactorMin() As Byte
        Get
            Return Me._FactorMin
        End Get
    End Property

    Public ReadOnly Property FactorMax() As Byte
        Get
            Return Me._FactorMax
        End Get
    End Property

    Public ReadOnly Property XOffSetMax() As Short
        Get
            Return Me._XOffSetMax
        End Get
    End Property

    Public ReadOnly Property YOffSetMax() As Short
        Get
            Return Me._YOffSetMax
        End Get
    End Property

    Public Property nr() As Boolean
        Get
            Return Me._zoom
        End Get
        Set(ByVal Value As Boolean)
            Me._zoom = Value
            Me.NotifyPropertyChanged("nr")

            ' Unlike the other setters, this raises ZoomChanged on every assignment, even when the
            ' flag is unchanged or set to False.
            RaiseEvent ZoomChanged(Nothing, Nothing)
        End Set
    End Property

    Public Property Factor() As Byte
        Get
            Return Me._factor
        End Get
        Set(ByVal value As Byte)
            ' Clamps to FactorMin..FactorMax; with the default bounds 10..20, 25 becomes 20. Max
            ' is applied last, so FactorMin wins if the bounds cross.
            value = Math.Min(value, Me.FactorMax)
            value = Math.Max(value, FactorMin)
            If Me._factor <> value Then
                Me._factor = value
                Me.NotifyPropertyChanged("Factor")
                ' FactorStr is derived from Factor, so its listeners must be told too.
                Me.NotifyPropertyChanged("FactorStr")

                ' Factor and offset changes redraw only while zoom is on; while it is off they are
                ' just stored.
                If Me.nr Then RaiseEvent ZoomChanged(Nothing, Nothing)
            End If
        End Set
    End Property

    Public Property XOffSet() As Short
        Get
            Return Me._xoffset
        End Get
        Set(ByVal value As Short)
            ' Clamps to 0..XOffSetMax; before UpdateOffsets runs the bound is 0, so any value
            ' becomes 0.
            value = Math.Min(value, Me.XOffSetMax)
            value = Math.Max(value, 0)
            If Me._xoffset <> value Then
                Me._xoffset = value
                Me.NotifyPropertyChanged("XOffSet")

                If Me.nr Then RaiseEvent ZoomChanged(Nothing, Nothing)
            End If
        End Set
    End Property

    Public Property YOffSet() As Short
        Get
            Return Me._yoffset
        End Get
        Set(ByVal value As Short)
            value = Math.Min(value, Me.YOffSetMax)
            value = Math.Max(value, 0)
            If Me._yoffset <> value Then
                Me._yoffset = value
                Me.NotifyPropertyChanged("YOffSet")

                If Me.nr Then RaiseEvent ZoomChanged(Nothing, Nothing)
            End If
        End Set
    End Property

    Public ReadOnly Property FactorStr() As String
        Get
            ' Factor is in tenths: 15 gives 1.5x, with the decimal separator taken from the
            ' current culture.
            Return (Me.Factor / 10.0).ToString("F1") & "x"
        End Get
    End Property

    ''' <summary>
    ''' The defaults allow 1.0x to 2.0x; the initial factor of 10 is not checked against the bounds
    ''' passed in.
    ''' </summary>
    Public Sub New(Optional ByVal maxfactor As Byte = 20, Optional ByVal minfactor As Byte = 10)
        Me._FactorMax = maxfactor
        Me._FactorMin = minfactor
    End Sub

    Public Sub UpdateOffsets(xmax As Short, ymax As Short)
        Me._XOffSetMax = xmax
        Me._YOffSetMax = ymax
        NotifyPropertyChanged("XOffSetMax")
        NotifyPropertyChanged("YOffSetMax")
        ' Writes the backing field directly, so shrinking the bound pulls the offset back without
        ' raising ZoomChanged.
        If Me.XOffSet > Me.XOffSetMax Then
            Me._xoffset = Me.XOffSetMax
            NotifyPropertyChanged("XOffSet")
        End If

        If Me.YOffSet > Me.YOffSetMax Then
            Me._yoffset = Me.YOffSetMax
            NotifyPropertyChanged("YOffSet")
        End If
    End Sub
End Class
