' Holds the on-screen-display overlay settings and saves them to and loads them from XML. The
' Friend constructor decides which overlay kinds exist: a BasicTxt when basic text is supported, a
' set number of AdvancedTxt slots, and an Image when image overlays are supported. Unsupported
' kinds stay Nothing, and both loading and saving skip them. UpdateFromNode and CreateXmlNode use
' the same element names ("TxtOSD", "AdvancedTxtOSDEnabled", "AdvancedTxtOSD"/"AdvancedTxt",
' "ImageOSD"), so a saved element can be read back. Each nested class builds its own child element
' and reads its own node, and AdvancedTxt also keeps a Modified flag that its setters raise
' whenever a stored value actually changes.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Xml

Public Class Overlays

#Region "Properties"

    ''' <summary>
    ''' Stays Nothing when the constructor is told basic text is unsupported. UpdateFromNode
    ''' replaces the whole object with a new BasicTxt read from XML instead of updating its fields,
    ''' so references taken earlier keep the old values.
    ''' </summary>
    Private _TxtOSD As BasicTxt
    Public ReadOnly Property TxtOSD() As BasicTxt
        Get
            Return (_TxtOSD)
        End Get
    End Property

    ''' <summary>
    ''' Friend, so other code in the assembly can reach the list itself, while public callers get
    ''' only the read-only wrapper. The constructor sets the number of slots, and UpdateFromNode
    ''' fills the existing slots by index without adding or removing any.
    ''' </summary>
    Friend _AdvancedTxtOSD As List(Of AdvancedTxt) = New List(Of AdvancedTxt)
    Public ReadOnly Property AdvancedTxtOSD() As ReadOnlyCollection(Of AdvancedTxt)
        Get
            ' AsReadOnly wraps the live list, so the wrapper shows later changes to the items, but
            ' callers cannot add or remove slots.
            Return (_AdvancedTxtOSD.AsReadOnly)
        End Get
    End Property

    ''' <summary>
    ''' Not set by the constructor, so it starts False until UpdateFromNode or a caller assigns it.
    ''' </summary>
    Private _advancedtxtosdenabled As Boolean
    Public Property AdvancedTxtOSDEnabled() As Boolean
        Get
            Return (_advancedtxtosdenabled)
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change of the flag touches the items, so assigning the same value again
            ' leaves their Modified flags as they are.
            If _advancedtxtosdenabled <> value Then
                _advancedtxtosdenabled = value
                ' Every slot is flagged as modified, whatever its own values, so anything that
                ' reads Modified sees all slots as changed after the group is switched on or off.
                For Each item As AdvancedTxt In _AdvancedTxtOSD
                    item.ChangeStatus(True)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Inside Overlays the name Image resolves to the nested Overlays.Image class, not
    ''' System.Drawing.Image, because a nested type takes precedence over an imported namespace.
    ''' </summary>
    Private _ImageOSD As Image
    Public ReadOnly Property ImageOSD() As Image
        Get
            Return (_ImageOSD)
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The two flags and the count set which overlays this instance holds. Basic text or image
    ''' overlays that are unsupported leave their fields Nothing, and both UpdateFromNode and
    ''' CreateXmlNode check for that.
    ''' </summary>
    Friend Sub New(ByVal TxtOSDSupported As Boolean, ByVal ImageOSDSupported As Boolean, ByVal AdvancedTxtOSDs As Byte)

        If TxtOSDSupported = True Then
            _TxtOSD = New BasicTxt
        End If

        'for the advanced overlays, create as many items as max overlays, remove the extra entries
        Dim tmp As Integer = _AdvancedTxtOSD.Count
        ' Example: with AdvancedTxtOSDs = 4 and the fresh empty list, the loop runs i = 0 to 3 and
        ' adds four AdvancedTxt objects, each starting as OSD_Empty with Modified True. With a
        ' count of 0 neither branch runs and the list stays empty.
        If tmp < AdvancedTxtOSDs Then
            For i As Integer = tmp To AdvancedTxtOSDs - 1
                _AdvancedTxtOSD.Add(New AdvancedTxt)
            Next
        ElseIf tmp > AdvancedTxtOSDs Then
            ' Removal goes from the highest index downward, so the indices still to be removed
            ' stay valid as items leave the list.
            For i As Integer = tmp - 1 To AdvancedTxtOSDs Step -1
                _AdvancedTxtOSD.RemoveAt(i)
            Next
        End If

        If ImageOSDSupported = True Then
            _ImageOSD = New Image
        End If

    End Sub

#End Region

#Region "Subs"

    ''' <summary>
    ''' Applies a saved Overlays element to this instance. A Nothing node changes nothing, and a
    ''' missing sub-element leaves the matching overlay as it was.
    ''' </summary>
    Friend Sub UpdateFromNode(ByVal node As XmlNode)

        Dim N As XmlNode

        If node IsNot Nothing Then

            N = node.SelectSingleNode("TxtOSD")
            ' Because of the _TxtOSD check, XML cannot create a basic text overlay on an instance
            ' built without one. When both exist, the old object is replaced, not merged.
            If _TxtOSD IsNot Nothing And N IsNot Nothing Then _TxtOSD = New BasicTxt(N)
            ' Assigned through the property, so a change of the flag marks every advanced slot as
            ' modified.
            AdvancedTxtOSDEnabled = XmlUtilities.LoadElement_Boolean(node, "AdvancedTxtOSDEnabled")

            N = node.SelectSingleNode("AdvancedTxtOSD")
            If N IsNot Nothing Then
                Dim N_List As XmlNodeList = N.SelectNodes("AdvancedTxt")
                If N_List IsNot Nothing Then
                    ' The slot count drives the loop, not the number of XML entries, so extra
                    ' AdvancedTxt elements are ignored. For an index past the end, XmlNodeList
                    ' returns Nothing and AdvancedTxt.UpdateFromNode leaves that slot alone.
                    ' Example: 4 slots and 2 saved entries update slots 0 and 1 and keep slots 2
                    ' and 3 unchanged.
                    For i As Integer = 0 To Me.AdvancedTxtOSD.Count - 1
                        _AdvancedTxtOSD(i).UpdateFromNode(N_List(i))
                    Next
                End If
            End If

            N = node.SelectSingleNode("ImageOSD")
            ' Same rule as for basic text: an image overlay is read only when this instance
            ' already has one.
            If _ImageOSD IsNot Nothing And N IsNot Nothing Then _ImageOSD = New Image(N)

        End If

    End Sub

    ''' <summary>
    ''' Builds an element named nodename that matches what UpdateFromNode reads. An unsupported
    ''' overlay writes no child element, but the AdvancedTxtOSD container is written every time,
    ''' empty when there are no slots.
    ''' </summary>
    Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement

        Dim xmlElement As XmlElement = xmlDoc.CreateElement(nodename)

        If TxtOSD IsNot Nothing Then xmlElement.AppendChild(TxtOSD.CreateXmlNode(xmlDoc, "TxtOSD"))
        XmlUtilities.AppendChild(xmlDoc, xmlElement, AdvancedTxtOSDEnabled, "AdvancedTxtOSDEnabled")

        Dim N As XmlElement = xmlDoc.CreateElement("AdvancedTxtOSD")
        ' Entries are written in list order, which is the order UpdateFromNode uses when it
        ' matches them back to slots by index.
        For Each item As AdvancedTxt In _AdvancedTxtOSD
            N.AppendChild(item.CreateXmlNode(xmlDoc, "AdvancedTxt"))
        Next
        ' The container is appended even with zero entries, so loading the result finds an
        ' AdvancedTxtOSD node with an empty AdvancedTxt list.
        xmlElement.AppendChild(N)

        If ImageOSD IsNot Nothing Then xmlElement.AppendChild(ImageOSD.CreateXmlNode(xmlDoc, "ImageOSD"))

        Return xmlElement

    End Function

#End Region

#Region "Classes"

    ''' <summary>
    ''' Plain text overlay fields: display strings with their own enable switches, plus ID strings.
    ''' Sensor1Val, Sensor2Val, GasVal, ThicknessVal and PositionText are neither read by the XML
    ''' constructor nor written by CreateXmlNode, so they hold only values assigned at runtime.
    ''' </summary>
    Public Class BasicTxt

#Region "Properties"

        Private _DateTextEnabled As Boolean
        Public Property DateTextEnabled() As Boolean
            Get
                Return (_DateTextEnabled)
            End Get
            Set(ByVal value As Boolean)
                _DateTextEnabled = value
            End Set
        End Property

        Private _CompanyText As String
        Public Property CompanyText() As String
            Get
                Return (_CompanyText)
            End Get
            Set(ByVal value As String)
                _CompanyText = value
            End Set
        End Property

        Private _CompanyTextEnabled As Boolean
        Public Property CompanyTextEnabled() As Boolean
            Get
                Return (_CompanyTextEnabled)
            End Get
            Set(ByVal value As Boolean)
                _CompanyTextEnabled = value
            End Set
        End Property

        Private _DiverID As String
        Public Property DiverID() As String
            Get
                Return (_DiverID)
            End Get
            Set(value As String)
                _DiverID = value
            End Set
        End Property

        Private _DiverText As String
        Public Property DiverText() As String
            Get
                Return (_DiverText)
            End Get
            Set(ByVal value As String)
                _DiverText = value
            End Set
        End Property

        Private _DiverTextEnabled As Boolean
        Public Property DiverTextEnabled() As Boolean
            Get
                Return (_DiverTextEnabled)
            End Get
            Set(ByVal value As Boolean)
                _DiverTextEnabled = value
            End Set
        End Property

        Private _Sensor1ID As String
        Public Property Sensor1ID() As String
            Get
                Return (_Sensor1ID)
            End Get
            Set(value As String)
                _Sensor1ID = value
            End Set
        End Property

        Private _Sensor1Val As String
        Public Property Sensor1Val() As String
            Get
                Return (_Sensor1Val)
            End Get
            Set(ByVal value As String)
                _Sensor1Val = value
            End Set
        End Property

        Private _Sensor1ValEnabled As Boolean
        Public Property Sensor1ValEnabled() As Boolean
            Get
                Return (_Sensor1ValEnabled)
            End Get
            Set(ByVal value As Boolean)
                _Sensor1ValEnabled = value
            End Set
        End Property

        Private _Sensor2ID As String
        Public Property Sensor2ID() As String
            Get
                Return (_Sensor2ID)
            End Get
            Set(value As String)
                _Sensor2ID = value
            End Set
        End Property

        Private _Sensor2Val As String
        Public Property Sensor2Val() As String
            Get
                Return (_Sensor2Val)
            End Get
            Set(ByVal value As String)
                _Sensor2Val = value
            End Set
        End Property

        Private _Sensor2ValEnabled As Boolean
        Public Property Sensor2ValEnabled() As Boolean
            Get
                Return (_Sensor2ValEnabled)
            End Get
            Set(ByVal value As Boolean)
                _Sensor2ValEnabled = value
            End Set
        End Property

        Private _GasID As String
        Public Property GasID() As String
            Get
                Return (_GasID)
            End Get
            Set(value As String)
                _GasID = value
            End Set
        End Property

        Private _GasVal As String
        Public Property GasVal() As String
            Get
                Return (_GasVal)
            End Get
            Set(ByVal value As String)
                _GasVal = value
            End Set
        End Property

        Private _GasValEnabled As Boolean
        Public Property GasValEnabled() As Boolean
            Get
                Return (_GasValEnabled)
            End Get
            Set(ByVal value As Boolean)
                _GasValEnabled = value
            End Set
        End Property

        Private _PositionText As String
        Public Property PositionText() As String
            Get
                Return (_PositionText)
            End Get
            Set(ByVal value As String)
                _PositionText = value
            End Set
        End Property

        Private _PositionTextEnabled As Boolean
        Public Property PositionTextEnabled() As Boolean
            Get
                Return (_PositionTextEnabled)
            End Get
            Set(ByVal value As Boolean)
                _PositionTextEnabled = value
            End Set
        End Property

        Private _ThicknessID As String
        Public Property ThicknessID() As String
            Get
                Return (_ThicknessID)
            End Get
            Set(value As String)
                _ThicknessID = value
            End Set
        End Property

        Private _ThicknessVal As String
        Public Property ThicknessVal() As String
            Get
                Return (_ThicknessVal)
            End Get
            Set(ByVal value As String)
                _ThicknessVal = value
            End Set
        End Property

        Private _ThicknessValEnabled As Boolean
        Public Property ThicknessValEnabled() As Boolean
            Get
                Return (_ThicknessValEnabled)
            End Get
            Set(ByVal value As Boolean)
                _ThicknessValEnabled = value
            End Set
        End Property

        Private _CustomText As String
        Public Property CustomText() As String
            Get
                Return (_CustomText)
            End Get
            Set(ByVal value As String)
                _CustomText = value
            End Set
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Leaves every string Nothing and every flag False; only the XML constructor fills in
        ''' values.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Reads each saved field by element name; what happens to a missing element is up to
        ''' XmlUtilities. A Nothing node gives the same all-default object as the parameterless
        ''' constructor.
        ''' </summary>
        Friend Sub New(ByVal node As XmlNode)

            If node IsNot Nothing Then
                _DateTextEnabled = XmlUtilities.LoadElement_Boolean(node, "DateTextEnabled")
                _CompanyText = XmlUtilities.LoadElement_String(node, "CompanyText")
                _CompanyTextEnabled = XmlUtilities.LoadElement_Boolean(node, "CompanyTextEnabled")
                _DiverText = XmlUtilities.LoadElement_String(node, "DiverText")
                _DiverTextEnabled = XmlUtilities.LoadElement_Boolean(node, "DiverTextEnabled")
                ' Both the current element name and "DepthTextEnabled" are given to XmlUtilities.
                ' CreateXmlNode writes only "Sensor1ValEnabled", so saving after a load stores the
                ' value under the current name.
                _Sensor1ValEnabled = XmlUtilities.LoadElement_Boolean(node, {"Sensor1ValEnabled", "DepthTextEnabled"})
                ' Same pairing for Sensor2ValEnabled, with "TemperatureTextEnabled" as the second
                ' name, and again only the first name is written back.
                _Sensor2ValEnabled = XmlUtilities.LoadElement_Boolean(node, {"Sensor2ValEnabled", "TemperatureTextEnabled"})
                _GasValEnabled = XmlUtilities.LoadElement_Boolean(node, "GasValEnabled")
                _PositionTextEnabled = XmlUtilities.LoadElement_Boolean(node, "PositionTextEnabled")
                _ThicknessValEnabled = XmlUtilities.LoadElement_Boolean(node, "ThicknessValEnabled")
                _CustomText = XmlUtilities.LoadElement_String(node, "CustomText")

                _DiverID = XmlUtilities.LoadElement_String(node, "DiverID")
                _Sensor1ID = XmlUtilities.LoadElement_String(node, {"Sensor1ID", "SensorID"}) 'properties renamed for multiple displays
                _Sensor2ID = XmlUtilities.LoadElement_String(node, "Sensor2ID")
                _GasID = XmlUtilities.LoadElement_String(node, "GasID")
                _ThicknessID = XmlUtilities.LoadElement_String(node, "ThicknessID")
            End If

        End Sub

#End Region

#Region "Subs"

        ''' <summary>
        ''' MemberwiseClone copies every field, and all of them are strings or Booleans, so setting
        ''' a property on the copy does not change the original.
        ''' </summary>
        Friend Function Clone() As BasicTxt
            Return DirectCast(Me.MemberwiseClone(), BasicTxt)
        End Function

        ''' <summary>
        ''' Writes the saved fields under the same names the XML constructor reads, so a node built
        ''' here rebuilds an equal BasicTxt, apart from the fields that are never saved.
        ''' </summary>
        Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement
            Dim xmlElement As XmlElement = xmlDoc.CreateElement(nodename)

            XmlUtilities.AppendChild(xmlDoc, xmlElement, DateTextEnabled, "DateTextEnabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, CompanyText, "CompanyText")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, CompanyTextEnabled, "CompanyTextEnabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, DiverText, "DiverText")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, DiverTextEnabled, "DiverTextEnabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Sensor1ValEnabled, "Sensor1ValEnabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Sensor2ValEnabled, "Sensor2ValEnabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, GasValEnabled, "GasValEnabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, PositionTextEnabled, "PositionTextEnabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, ThicknessValEnabled, "ThicknessValEnabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, CustomText, "CustomText")

            XmlUtilities.AppendChild(xmlDoc, xmlElement, DiverID, "DiverID")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Sensor1ID, "Sensor1ID")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Sensor2ID, "Sensor2ID")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, GasID, "GasID")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, ThicknessID, "ThicknessID")

            Return (xmlElement)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' One configurable text overlay slot with a type, text and styling. Every setter except
    ''' DiverID and SensorID compares the new value with the stored one and sets Modified only on a
    ''' real change. Modified therefore shows whether the slot changed since the flag was last
    ''' cleared through ChangeStatus.
    ''' </summary>
    Public Class AdvancedTxt

#Region "Properties"

        ''' <summary>
        ''' Starts True from the constructor and goes back to False only through ChangeStatus. The
        ''' Overlays AdvancedTxtOSDEnabled setter forces it True on every slot.
        ''' </summary>
        Private _Modified As Boolean
        Friend ReadOnly Property Modified() As Boolean
            Get
                Return _Modified
            End Get
        End Property

        Private _DiverID As String
        Public Property DiverID As String
            Get
                Return _DiverID
            End Get
            Set(value As String)
                _DiverID = value
            End Set
        End Property

        Private _SensorID As String
        Public Property SensorID As String
            Get
                Return _SensorID
            End Get
            Set(value As String)
                _SensorID = value
            End Set
        End Property

        Private _type As VideoOSDType
        Public Property Type() As VideoOSDType
            Get
                Return _type
            End Get
            Set(ByVal value As VideoOSDType)
                ' Assigning the current type again does nothing, so the text and style survive.
                If _type <> value Then
                    _type = value
                    ' Switching to OSD_Empty restores styling values through the setters. Opacity
                    ' becomes 0 here, while a new slot starts at 100.
                    If _type = VideoOSDType.OSD_Empty Then
                        'reset style settings
                        Me.Fontsize = 15
                        Me.XOffset = 0
                        Me.YOffset = 0
                        Me.Outline = 0
                        Me.Opacity = 0
                    End If
                    ' Any type change clears the text, which is why UpdateFromNode sets Type
                    ' before Text.
                    Me.Text = String.Empty 'reset text
                    _Modified = True
                End If
            End Set
        End Property

        Private _text As String
        Public Property Text() As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so switching
                ' between the two neither stores the new value nor sets Modified.
                If _text <> value Then
                    _text = value
                    _Modified = True
                End If
            End Set
        End Property

        Private _fontsize As Byte
        Public Property Fontsize() As Byte
            Get
                Return _fontsize
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                ' Values above 100 are stored as 100; for example, 150 becomes 100. Modified is
                ' set only when the clamped value differs from the stored one, so setting 150
                ' twice marks the slot once.
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _fontsize <> tmp Then
                    _fontsize = tmp
                    _Modified = True
                End If
            End Set
        End Property

        Private _xoffset As Byte
        Public Property XOffset() As Byte
            Get
                Return _xoffset
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                ' Same 0 to 100 clamp as Fontsize; for example, 255 is stored as 100.
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _xoffset <> tmp Then
                    _xoffset = tmp
                    _Modified = True
                End If
            End Set
        End Property

        Private _yoffset As Byte
        Public Property YOffset() As Byte
            Get
                Return _yoffset
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _yoffset <> tmp Then
                    _yoffset = tmp
                    _Modified = True
                End If
            End Set
        End Property

        Private _outline As Byte
        Public Property Outline() As Byte
            Get
                Return _outline
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _outline <> tmp Then
                    _outline = tmp
                    _Modified = True
                End If
            End Set
        End Property

        Private _opacity As Byte
        Public Property Opacity() As Byte
            Get
                Return _opacity
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _opacity <> tmp Then
                    _opacity = tmp
                    _Modified = True
                End If
            End Set
        End Property

        Private _position As Byte
        Public Property Position() As Byte
            Get
                Return _position
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                ' Unlike the other Byte settings, an out-of-range position falls back to 0 instead
                ' of the maximum: 4 or 200 store 0, while 0 through 3 are kept as given.
                If value > 3 Then
                    tmp = 0
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _position <> tmp Then
                    _position = tmp
                    _Modified = True
                End If
            End Set
        End Property

        Private _bold As Boolean
        Public Property Bold() As Boolean
            Get
                Return _bold
            End Get
            Set(ByVal value As Boolean)
                If _bold <> value Then
                    _bold = value
                    _Modified = True
                End If
            End Set
        End Property

        Private _italic As Boolean
        Public Property Italic() As Boolean
            Get
                Return _italic
            End Get
            Set(ByVal value As Boolean)
                If _italic <> value Then
                    _italic = value
                    _Modified = True
                End If
            End Set
        End Property

        Private _underline As Boolean
        Public Property Underline() As Boolean
            Get
                Return _underline
            End Get
            Set(ByVal value As Boolean)
                If _underline <> value Then
                    _underline = value
                    _Modified = True
                End If
            End Set
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' The only way to clear Modified. Passing True marks the slot as changed without touching
        ''' any value.
        ''' </summary>
        Friend Sub ChangeStatus(ByVal modified As Boolean)
            _Modified = modified
        End Sub

        ''' <summary>
        ''' Fields are set directly, not through the setters, so no comparison runs. Modified is
        ''' then set True, so a new slot counts as changed.
        ''' </summary>
        Friend Sub New()
            _type = VideoOSDType.OSD_Empty
            _text = String.Empty
            _fontsize = 15
            _xoffset = 0
            _yoffset = 0
            _outline = 0
            _opacity = 100
            _position = 0
            _bold = False
            _italic = False
            _underline = False
            _Modified = True
            Me.DiverID = String.Empty
            Me.SensorID = String.Empty
        End Sub

        ''' <summary>
        ''' Values go through the public setters, so each is clamped and sets Modified only if it
        ''' changes the slot. Type must come first: a type change clears Text and, for OSD_Empty,
        ''' resets the style, so Text and style are loaded afterwards to keep the saved values.
        ''' </summary>
        Friend Sub UpdateFromNode(ByVal node As XmlNode)

            If node IsNot Nothing Then

                Me.DiverID = XmlUtilities.LoadElement_String(node, "DiverID")
                Me.SensorID = XmlUtilities.LoadElement_String(node, "SensorID")
                Try
                    ' A missing Type element makes InnerText fail on Nothing, and an unknown name
                    ' makes Enum.Parse throw. Both cases reach the Catch, and the slot becomes
                    ' OSD_Empty.
                    Me.Type = System.Enum.Parse(GetType(VideoOSDType), node.SelectSingleNode("Type").InnerText)
                Catch ex As Exception
                    Me.Type = VideoOSDType.OSD_Empty
                End Try
                Me.Text = XmlUtilities.LoadElement_String(node, "Text")
                Me.Fontsize = XmlUtilities.LoadElement_Byte(node, "Fontsize")
                Me.XOffset = XmlUtilities.LoadElement_Byte(node, "XOffset")
                Me.YOffset = XmlUtilities.LoadElement_Byte(node, "YOffset")
                Me.Outline = XmlUtilities.LoadElement_Byte(node, "Outline")
                Me.Opacity = XmlUtilities.LoadElement_Byte(node, "Opacity")
                Me.Position = XmlUtilities.LoadElement_Byte(node, "Position")
                Me.Bold = XmlUtilities.LoadElement_Boolean(node, "Bold")
                Me.Italic = XmlUtilities.LoadElement_Boolean(node, "Italic")
                Me.Underline = XmlUtilities.LoadElement_Boolean(node, "Underline")

            End If

        End Sub

        ''' <summary>
        ''' Writes every field UpdateFromNode reads, Type included, under the same element names, so
        ''' a node built here can be loaded back into a slot.
        ''' </summary>
        Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement

            Dim xmlElement As XmlElement = xmlDoc.CreateElement(nodename)

            XmlUtilities.AppendChild(xmlDoc, xmlElement, DiverID, "DiverID")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, SensorID, "SensorID")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Text, "Text")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Type, "Type")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Fontsize, "Fontsize")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.XOffset, "XOffset")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.YOffset, "YOffset")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Outline, "Outline")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Opacity, "Opacity")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Position, "Position")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Bold, "Bold")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Italic, "Italic")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Me.Underline, "Underline")

            Return xmlElement

        End Function

#End Region

    End Class

    ''' <summary>
    ''' Image overlay settings: a file path, an on/off switch and four values limited to 0 to 100.
    ''' Its setters clamp like AdvancedTxt, but it keeps no Modified flag.
    ''' </summary>
    Public Class Image

#Region "Properties"

        Private _Path As String
        Public Property Path() As String
            Get
                Return (_Path)
            End Get
            Set(ByVal value As String)
                _Path = value
            End Set
        End Property

        Private _Enabled As Boolean
        Public Property Enabled() As Boolean
            Get
                Return (_Enabled)
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property

        ''' <summary>
        ''' The field initialisers give the defaults used when no XML value is applied: offsets 0,
        ''' opacity 90 and scale 50.
        ''' </summary>
        Private _xoffset As Byte = 0
        Public Property XOffset() As Byte
            Get
                Return _xoffset
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _xoffset <> tmp Then
                    _xoffset = tmp
                End If
            End Set
        End Property

        Private _yoffset As Byte = 0
        Public Property YOffset() As Byte
            Get
                Return _yoffset
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _yoffset <> tmp Then
                    _yoffset = tmp
                End If
            End Set
        End Property

        Private _opacity As Byte = 90
        Public Property Opacity() As Byte
            Get
                Return _opacity
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _opacity <> tmp Then
                    _opacity = tmp
                End If
            End Set
        End Property

        Private _scale As Byte = 50
        Public Property Scale() As Byte
            Get
                Return _scale
            End Get
            Set(ByVal value As Byte)
                Dim tmp As Byte
                ' Scale uses the same clamp as the other values; for example, 120 is stored as
                ' 100.
                If value > 100 Then
                    tmp = 100
                ElseIf value < 0 Then
                    tmp = 0
                Else
                    tmp = value
                End If
                If _scale <> tmp Then
                    _scale = tmp
                End If
            End Set
        End Property

#End Region

#Region "Constructors"


        ''' <summary>
        ''' Path starts as an empty string, not Nothing, and the overlay starts switched off.
        ''' </summary>
        Friend Sub New()
            Me.Path = String.Empty
            Me.Enabled = False
        End Sub

        ''' <summary>
        ''' Defaults are set first, so a Nothing node gives the same object as the parameterless
        ''' constructor. With a node, the byte values pass through the clamping setters.
        ''' </summary>
        Friend Sub New(ByVal node As XmlNode)
            Me.Path = String.Empty
            Me.Enabled = False

            If node IsNot Nothing Then
                Me.Path = XmlUtilities.LoadElement_String(node, "Path")
                Me.Enabled = XmlUtilities.LoadElement_Boolean(node, "Enabled")
                Me.XOffset = XmlUtilities.LoadElement_Byte(node, "XOffset")
                Me.YOffset = XmlUtilities.LoadElement_Byte(node, "YOffset")
                Me.Opacity = XmlUtilities.LoadElement_Byte(node, "Opacity")
                Me.Scale = XmlUtilities.LoadElement_Byte(node, "Scale")
            End If
        End Sub

#End Region

#Region "Subs"

        ''' <summary>
        ''' Uses the names the XML constructor reads, so a saved ImageOSD element rebuilds the same
        ''' path, switch and clamped values.
        ''' </summary>
        Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement

            Dim xmlElement As XmlElement = xmlDoc.CreateElement(nodename)

            XmlUtilities.AppendChild(xmlDoc, xmlElement, Path, "Path")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Enabled, "Enabled")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, XOffset, "XOffset")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, YOffset, "YOffset")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Opacity, "Opacity")
            XmlUtilities.AppendChild(xmlDoc, xmlElement, Scale, "Scale")

            Return xmlElement

        End Function

#End Region

    End Class

#End Region

End Class
