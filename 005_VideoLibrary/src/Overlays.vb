' Holds three kinds of overlay settings and moves them to and from XML: an optional BasicTxt of
' fixed text fields, a list of configurable AdvancedTxt entries, and an optional Image. The
' constructor decides which of them exist. UpdateFromNode then loads only those that exist, and
' CreateXmlNode writes them back under the same element names, so the two calls round-trip.
' AdvancedTxt and Image keep a Modified flag that their setters raise only when a stored value
' really changes, and ChangeStatus lets the owner set or clear it. Their Byte layout settings are
' held to 0..100, and Position to 0..3.
Imports System.Collections.ObjectModel
Imports System.Xml

Public Class Overlays
    Private _TxtOSD As BasicTxt
    ''' <summary>
    ''' Friend so code in the same assembly can reach the list itself; outside callers get only the
    ''' read-only view from AdvancedTxtOSD.
    ''' </summary>
    Friend _AdvancedTxtOSD As List(Of AdvancedTxt)
    Private _advancedtxtosdenabled As Boolean
    Private _ImageOSD As Image

    Public ReadOnly Property TxtOSD() As BasicTxt
        Get
            Return _TxtOSD
        End Get
    End Property
    ''' <summary>
    ''' AsReadOnly wraps the live list rather than copying it, so callers see later changes to it
    ''' but cannot add or remove entries; the entries themselves stay mutable through their setters.
    ''' </summary>
    Public ReadOnly Property AdvancedTxtOSD() As ReadOnlyCollection(Of AdvancedTxt)
        Get
            Return _AdvancedTxtOSD.AsReadOnly
        End Get
    End Property
    Public Property AdvancedTxtOSDEnabled() As Boolean
        Get
            Return _advancedtxtosdenabled
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change does anything. A change then marks every advanced entry as
            ' modified, even though none of its own settings changed, so the whole list counts as
            ' changed after a toggle.
            If _advancedtxtosdenabled <> value Then
                _advancedtxtosdenabled = value
                For Each OSD As AdvancedTxt In _AdvancedTxtOSD
                    OSD.ChangeStatus(True)
                Next
            End If
        End Set
    End Property
    Public ReadOnly Property ImageOSD() As Image
        Get
            Return _ImageOSD
        End Get
    End Property

    ''' <summary>
    ''' Overlay kinds that are not supported stay Nothing. Both UpdateFromNode and CreateXmlNode
    ''' test for Nothing to skip them, so that is how "unsupported" is recorded.
    ''' </summary>
    Friend Sub New(ByVal TxtOSDSupported As Boolean, ByVal ImageOSDSupported As Boolean, ByVal AdvancedTxtOSDs As Byte)
        _AdvancedTxtOSD = New List(Of AdvancedTxt)
        If TxtOSDSupported Then _TxtOSD = New BasicTxt()
        ' The list was created two lines above, so the count here is 0 and the loop fills it with
        ' default entries; for example, AdvancedTxtOSDs = 4 adds entries at indices 0 to 3.
        ' Because the argument is a Byte, at most 255 entries can be made.
        Dim currentadvancedtxtosds As Integer = _AdvancedTxtOSD.Count
        If currentadvancedtxtosds < AdvancedTxtOSDs Then
            For i As Integer = currentadvancedtxtosds To AdvancedTxtOSDs - 1
                _AdvancedTxtOSD.Add(New AdvancedTxt())
            Next
        ElseIf currentadvancedtxtosds > AdvancedTxtOSDs Then
            For i As Integer = currentadvancedtxtosds - 1 To AdvancedTxtOSDs Step -1
                _AdvancedTxtOSD.RemoveAt(i)
            Next
        End If
        If ImageOSDSupported Then _ImageOSD = New Image()
    End Sub
    Friend Sub UpdateFromNode(ByVal node As XmlNode)
        If node IsNot Nothing Then
            ' A missing node leaves every overlay unchanged. Within a node, each missing child
            ' element leaves only its own overlay unchanged, except AdvancedTxtOSDEnabled, which
            ' falls back to False.
            Dim txtnode As XmlNode = node.SelectSingleNode("TxtOSD")
            ' Txt is replaced by a new object, not updated in place, and only when it was
            ' supported at construction and the node has a TxtOSD child. Code still holding the
            ' previous BasicTxt does not see the loaded values.
            If _TxtOSD IsNot Nothing And txtnode IsNot Nothing Then
                _TxtOSD = New BasicTxt(txtnode)
            End If
            ' This goes through the property, so loading a value that differs from the current one
            ' also marks every advanced entry as modified.
            AdvancedTxtOSDEnabled = XmlUtilities.LoadElement_Boolean(node, "AdvancedTxtOSDEnabled", False)
            Dim advancednode As XmlNode = node.SelectSingleNode("AdvancedTxtOSD")
            If advancednode IsNot Nothing Then
                Dim advancednodes As XmlNodeList = advancednode.SelectNodes("AdvancedTxt")
                If advancednodes IsNot Nothing Then
                    ' XML entries and list slots are paired by position, and the lower count wins.
                    ' For example, 3 AdvancedTxt elements and 2 slots give Math.Min = 2, so
                    ' indices 0 and 1 are updated and the third element is ignored. With 1
                    ' element, slot 1 keeps its current settings. The list length never changes
                    ' here.
                    For i As Integer = 0 To Math.Min(advancednodes.Count, AdvancedTxtOSD.Count) - 1
                        _AdvancedTxtOSD(i).UpdateFromNode(advancednodes(i))
                    Next
                End If
            End If
            Dim imagenode As XmlNode = node.SelectSingleNode("ImageOSD")
            ' Image is replaced the same way as TxtOSD: only when it was supported at construction
            ' and the node has an ImageOSD child.
            If _ImageOSD IsNot Nothing And imagenode IsNot Nothing Then
                _ImageOSD = New Image(imagenode)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the element that UpdateFromNode reads back. The element names TxtOSD,
    ''' AdvancedTxtOSDEnabled, AdvancedTxtOSD, AdvancedTxt and ImageOSD must stay in step with that
    ''' method.
    ''' </summary>
    Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement
        Dim ele As XmlElement = xmlDoc.CreateElement(nodename)
        If (TxtOSD IsNot Nothing) Then ele.AppendChild(TxtOSD.CreateXmlNode(xmlDoc, "TxtOSD"))
        ' The flag is always written, whatever it holds.
        XmlUtilities.AppendChild(xmlDoc, ele, AdvancedTxtOSDEnabled, "AdvancedTxtOSDEnabled")

        ' The container is always written, even with no entries. Entries go out in list order, and
        ' UpdateFromNode relies on that order because it matches entries by position, not by any
        ' key.
        Dim advancednode As XmlElement = xmlDoc.CreateElement("AdvancedTxtOSD")
        For Each advOSD As AdvancedTxt In _AdvancedTxtOSD
            advancednode.AppendChild(advOSD.CreateXmlNode(xmlDoc, "AdvancedTxt"))
        Next
        ele.AppendChild(advancednode)

        If (ImageOSD IsNot Nothing) Then ele.AppendChild(ImageOSD.CreateXmlNode(xmlDoc, "ImageOSD"))
        Return ele
    End Function

    ''' <summary>
    ''' A plain bag of settings. Unlike AdvancedTxt and Image, its setters do not compare old and
    ''' new values or keep a Modified flag.
    ''' </summary>
    Public Class BasicTxt
        Private _DateTextEnabled As Boolean
        Private _CompanyText As String
        Private _CompanyTextEnabled As Boolean
        Private _DiverID As String
        Private _DiverText As String
        Private _DiverTextEnabled As Boolean
        Private _Sensor1ID As String
        Private _Sensor1Val As String
        Private _Sensor1ValEnabled As Boolean
        Private _Sensor2ID As String
        Private _Sensor2Val As String
        Private _Sensor2ValEnabled As Boolean
        Private _GasID As String
        Private _GasVal As String
        Private _GasValEnabled As Boolean
        Private _ModbusID As String
        Private _ModbusVal As String
        Private _ModbusValEnabled As Boolean
        Private _PositionID As String
        Private _PositionText As String
        Private _PositionTextEnabled As Boolean
        Private _ThicknessID As String
        Private _ThicknessVal As String
        Private _ThicknessValEnabled As Boolean
        Private _CustomText As String

        Public Property DateTextEnabled() As Boolean
            Get
                Return _DateTextEnabled
            End Get
            Set(ByVal value As Boolean)
                _DateTextEnabled = value
            End Set
        End Property
        Public Property CompanyText() As String
            Get
                Return _CompanyText
            End Get
            Set(ByVal value As String)
                _CompanyText = value
            End Set
        End Property
        Public Property CompanyTextEnabled() As Boolean
            Get
                Return _CompanyTextEnabled
            End Get
            Set(ByVal value As Boolean)
                _CompanyTextEnabled = value
            End Set
        End Property
        Public Property DiverID() As String
            Get
                Return _DiverID
            End Get
            Set(ByVal value As String)
                _DiverID = value
            End Set
        End Property
        Public Property DiverText() As String
            Get
                Return _DiverText
            End Get
            Set(ByVal value As String)
                _DiverText = value
            End Set
        End Property
        Public Property DiverTextEnabled() As Boolean
            Get
                Return _DiverTextEnabled
            End Get
            Set(ByVal value As Boolean)
                _DiverTextEnabled = value
            End Set
        End Property
        Public Property Sensor1ID() As String
            Get
                Return _Sensor1ID
            End Get
            Set(ByVal value As String)
                _Sensor1ID = value
            End Set
        End Property
        Public Property Sensor1Val() As String
            Get
                Return _Sensor1Val
            End Get
            Set(ByVal value As String)
                _Sensor1Val = value
            End Set
        End Property
        Public Property Sensor1ValEnabled() As Boolean
            Get
                Return _Sensor1ValEnabled
            End Get
            Set(ByVal value As Boolean)
                _Sensor1ValEnabled = value
            End Set
        End Property

        Public Property Sensor2ID() As String
            Get
                Return _Sensor2ID
            End Get
            Set(ByVal value As String)
                _Sensor2ID = value
            End Set
        End Property
        Public Property Sensor2Val() As String
            Get
                Return _Sensor2Val
            End Get
            Set(ByVal value As String)
                _Sensor2Val = value
            End Set
        End Property
        Public Property Sensor2ValEnabled() As Boolean
            Get
                Return _Sensor2ValEnabled
            End Get
            Set(ByVal value As Boolean)
                _Sensor2ValEnabled = value
            End Set
        End Property

        Public Property GasID() As String
            Get
                Return _GasID
            End Get
            Set(ByVal value As String)
                _GasID = value
            End Set
        End Property
        Public Property GasVal() As String
            Get
                Return _GasVal
            End Get
            Set(ByVal value As String)
                _GasVal = value
            End Set
        End Property
        Public Property GasValEnabled() As Boolean
            Get
                Return _GasValEnabled
            End Get
            Set(ByVal value As Boolean)
                _GasValEnabled = value
            End Set
        End Property
        Public Property ModbusID() As String
            Get
                Return _ModbusID
            End Get
            Set(ByVal value As String)
                _ModbusID = value
            End Set
        End Property

        Public Property ModbusVal() As String
            Get
                Return _ModbusVal
            End Get
            Set(ByVal value As String)
                _ModbusVal = value
            End Set
        End Property
        Public Property ModbusValEnabled() As Boolean
            Get
                Return _ModbusValEnabled
            End Get
            Set(ByVal value As Boolean)
                _ModbusValEnabled = value
            End Set
        End Property
        Public Property PositionID() As String
            Get
                Return _PositionID
            End Get
            Set(ByVal value As String)
                _PositionID = value
            End Set
        End Property

        Public Property PositionText() As String
            Get
                Return _PositionText
            End Get
            Set(ByVal value As String)
                _PositionText = value
            End Set
        End Property
        Public Property PositionTextEnabled() As Boolean
            Get
                Return _PositionTextEnabled
            End Get
            Set(ByVal value As Boolean)
                _PositionTextEnabled = value
            End Set
        End Property
        Public Property ThicknessID() As String
            Get
                Return _ThicknessID
            End Get
            Set(ByVal value As String)
                _ThicknessID = value
            End Set
        End Property

        Public Property ThicknessVal() As String
            Get
                Return _ThicknessVal
            End Get
            Set(ByVal value As String)
                _ThicknessVal = value
            End Set
        End Property
        Public Property ThicknessValEnabled() As Boolean
            Get
                Return _ThicknessValEnabled
            End Get
            Set(ByVal value As Boolean)
                _ThicknessValEnabled = value
            End Set
        End Property

        Public Property CustomText() As String
            Get
                Return _CustomText
            End Get
            Set(ByVal value As String)
                _CustomText = value
            End Set
        End Property

        ''' <summary>
        ''' Leaves every string Nothing and every flag False. Overlays uses this when the text
        ''' overlay is supported but nothing has been loaded yet.
        ''' </summary>
        Friend Sub New()
        End Sub
        ''' <summary>
        ''' A Nothing node gives the same empty state as the parameterless constructor. Each field
        ''' falls back to the default passed in when its element is absent.
        ''' </summary>
        Friend Sub New(ByVal node As XmlNode)
            If node IsNot Nothing Then
                _DateTextEnabled = XmlUtilities.LoadElement_Boolean(node, "DateTextEnabled", False)
                _CompanyText = XmlUtilities.LoadElement_String(node, "CompanyText", Nothing)
                _CompanyTextEnabled = XmlUtilities.LoadElement_Boolean(node, "CompanyTextEnabled", False)
                _DiverText = XmlUtilities.LoadElement_String(node, "DiverText", Nothing)
                _DiverTextEnabled = XmlUtilities.LoadElement_Boolean(node, "DiverTextEnabled", False)
                ' Two element names are passed here. CreateXmlNode writes only Sensor1ValEnabled,
                ' so the second name is read but never written by this class.
                _Sensor1ValEnabled = XmlUtilities.LoadElement_Boolean(node, {"Sensor1ValEnabled", "DepthTextEnabled"}, False)
                ' Same two-name lookup as above; only Sensor2ValEnabled is written back.
                _Sensor2ValEnabled = XmlUtilities.LoadElement_Boolean(node, {"Sensor2ValEnabled", "TemperatureTextEnabled"}, False)
                _GasValEnabled = XmlUtilities.LoadElement_Boolean(node, "GasValEnabled", False)
                _ModbusValEnabled = XmlUtilities.LoadElement_Boolean(node, "ModbusValEnabled", False)
                _PositionTextEnabled = XmlUtilities.LoadElement_Boolean(node, "PositionTextEnabled", False)
                _ThicknessValEnabled = XmlUtilities.LoadElement_Boolean(node, "ThicknessValEnabled", False)
                _CustomText = XmlUtilities.LoadElement_String(node, "CustomText", Nothing)
                _DiverID = XmlUtilities.LoadElement_String(node, "DiverID", Nothing)
                ' Same two-name lookup; only Sensor1ID is written back.
                _Sensor1ID = XmlUtilities.LoadElement_String(node, {"Sensor1ID", "SensorID"}, Nothing)
                _Sensor2ID = XmlUtilities.LoadElement_String(node, "Sensor2ID", Nothing)
                _GasID = XmlUtilities.LoadElement_String(node, "GasID", Nothing)
                _ModbusID = XmlUtilities.LoadElement_String(node, "ModbusID", Nothing)
                _PositionID = XmlUtilities.LoadElement_String(node, "PositionID", Nothing)
                _ThicknessID = XmlUtilities.LoadElement_String(node, "ThicknessID", Nothing)
            End If
        End Sub
        ''' <summary>
        ''' MemberwiseClone makes a shallow copy. Every field is a Boolean or an immutable String,
        ''' so the copy can be changed without affecting the original.
        ''' </summary>
        Friend Function Clone() As BasicTxt
            Return MemberwiseClone()
        End Function

        ''' <summary>
        ''' Writes the same set of elements that the node constructor reads, under their primary
        ''' names. The order differs from the read order, which does not matter because reads look
        ''' elements up by name.
        ''' </summary>
        Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement
            Dim ele As XmlElement = xmlDoc.CreateElement(nodename)
            XmlUtilities.AppendChild(xmlDoc, ele, DateTextEnabled, "DateTextEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, CompanyText, "CompanyText")
            XmlUtilities.AppendChild(xmlDoc, ele, CompanyTextEnabled, "CompanyTextEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, DiverText, "DiverText")
            XmlUtilities.AppendChild(xmlDoc, ele, DiverTextEnabled, "DiverTextEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, Sensor1ValEnabled, "Sensor1ValEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, Sensor2ValEnabled, "Sensor2ValEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, GasValEnabled, "GasValEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, ModbusValEnabled, "ModbusValEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, PositionTextEnabled, "PositionTextEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, ThicknessValEnabled, "ThicknessValEnabled")
            XmlUtilities.AppendChild(xmlDoc, ele, CustomText, "CustomText")
            XmlUtilities.AppendChild(xmlDoc, ele, DiverID, "DiverID")
            XmlUtilities.AppendChild(xmlDoc, ele, Sensor1ID, "Sensor1ID")
            XmlUtilities.AppendChild(xmlDoc, ele, Sensor2ID, "Sensor2ID")
            XmlUtilities.AppendChild(xmlDoc, ele, GasID, "GasID")
            XmlUtilities.AppendChild(xmlDoc, ele, ModbusID, "ModbusID")
            XmlUtilities.AppendChild(xmlDoc, ele, PositionID, "PositionID")
            XmlUtilities.AppendChild(xmlDoc, ele, ThicknessID, "ThicknessID")
            Return ele
        End Function
    End Class
    ''' <summary>
    ''' One configurable text overlay. Each setter except DiverID and SensorID compares the new
    ''' value with the stored one, and raises Modified only when the value really changes.
    ''' </summary>
    Public Class AdvancedTxt
        Private _type As VideoOSDType
        Private _prepend As String
        Private _text As String
        Private _fontsize As Byte
        Private _xoffset As Byte
        Private _yoffset As Byte
        Private _outline As Byte
        Private _opacity As Byte
        Private _position As Byte
        Private _bold As Boolean
        Private _italic As Boolean
        Private _underline As Boolean
        ''' <summary>
        ''' Starts True in the constructor. Setters only ever raise it; it goes back to False only
        ''' through ChangeStatus.
        ''' </summary>
        Private _Modified As Boolean
        Private _DiverID As String
        Private _SensorID As String

        Friend ReadOnly Property Modified() As Boolean
            Get
                Return _Modified
            End Get
        End Property

        Public Property DiverID() As String
            Get
                Return _DiverID
            End Get
            Set(ByVal value As String)
                _DiverID = value
            End Set
        End Property
        Public Property SensorID() As String
            Get
                Return _SensorID
            End Get
            Set(ByVal value As String)
                _SensorID = value
            End Set
        End Property
        Public Property Type() As VideoOSDType
            Get
                Return _type
            End Get
            Set(ByVal value As VideoOSDType)
                ' Leaving a non-empty type clears Prepend and Text. Switching to OSD_Empty resets
                ' the layout: Fontsize 15, offsets 0, Outline 0 and Opacity 0. Opacity 0 here is
                ' not the same as the constructor's 100. These resets go through the setters, so
                ' they can raise Modified as well. For example, a text type becoming OSD_Empty
                ' clears both strings and resets the layout, and Modified ends up True.
                If _type <> value Then
                    If _type <> VideoOSDType.OSD_Empty Then
                        Prepend = String.Empty
                        Text = String.Empty
                    End If
                    _type = value
                    If _type = VideoOSDType.OSD_Empty Then
                        Fontsize = 15
                        XOffset = 0
                        YOffset = 0
                        Outline = 0
                        Opacity = 0
                    End If
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Prepend() As String
            Get
                Return _prepend
            End Get
            Set(ByVal value As String)
                ' VB's String <> treats Nothing and an empty string as equal, so setting Nothing
                ' over "" (or "" over Nothing) stores nothing and leaves Modified alone.
                If _prepend <> value Then
                    _prepend = value
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Text() As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                If _text <> value Then
                    _text = value
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Fontsize() As Byte
            Get
                Return _fontsize
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                ' The value is held to 0..100. For example, 120 is stored as 100, and Modified is
                ' raised only if the previous value was not already 100. The same clamp appears in
                ' XOffset, YOffset, Outline and Opacity.
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _fontsize <> val Then
                    _fontsize = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property XOffset() As Byte
            Get
                Return _xoffset
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _xoffset <> val Then
                    _xoffset = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property YOffset() As Byte
            Get
                Return _yoffset
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _yoffset <> val Then
                    _yoffset = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Outline() As Byte
            Get
                Return _outline
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _outline <> val Then
                    _outline = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Opacity() As Byte
            Get
                Return _opacity
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _opacity <> val Then
                    _opacity = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Position() As Byte
            Get
                Return _position
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                ' Only 0 to 3 are kept. Anything larger wraps to 0 instead of being held at 3; for
                ' example, 7 is stored as 0.
                If value > 3 Then
                    val = 0
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _position <> val Then
                    _position = val
                    _Modified = True
                End If
            End Set
        End Property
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

        ''' <summary>
        ''' Lets the owner clear the flag once it has acted on a change, or force it on. Overlays
        ''' calls it with True when AdvancedTxtOSDEnabled changes.
        ''' </summary>
        Friend Sub ChangeStatus(ByVal modified As Boolean)
            _Modified = modified
        End Sub
        ''' <summary>
        ''' The fields are written directly, not through the setters, so the defaults are not
        ''' clamped or compared. Modified starts True, so a new entry counts as changed until
        ''' ChangeStatus clears it.
        ''' </summary>
        Friend Sub New()
            _type = VideoOSDType.OSD_Empty
            _prepend = String.Empty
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
            DiverID = String.Empty
            SensorID = String.Empty
        End Sub
        Friend Sub UpdateFromNode(ByVal node As XmlNode)
            If node IsNot Nothing Then
                ' DiverID and SensorID setters do not raise Modified, so a change to them alone
                ' leaves the flag as it was.
                DiverID = XmlUtilities.LoadElement_String(node, "DiverID", Nothing)
                SensorID = XmlUtilities.LoadElement_String(node, "SensorID", Nothing)
                Try
                    ' Type is applied before Prepend, Text and the numeric fields.
                    ' When it switches to OSD_Empty, the setter writes its layout defaults,
                    ' and the stored Fontsize, offsets, Outline and Opacity that follow then
                    ' overwrite them.
                    ' A missing Type element makes SelectSingleNode return Nothing, so
                    ' InnerText throws and the catch sets OSD_Empty. A text Enum.Parse cannot
                    ' match ends up the same way. Enum.Parse accepts either a member name or a
                    ' numeric string.
                    Type = [Enum].Parse(GetType(VideoOSDType), node.SelectSingleNode("Type").InnerText)
                Catch ex As Exception
                    Type = VideoOSDType.OSD_Empty
                End Try
                ' An absent Prepend or Text element yields Nothing. Against an empty stored value
                ' this counts as no change, as explained at the Prepend setter.
                Prepend = XmlUtilities.LoadElement_String(node, "Prepend", Nothing)
                Text = XmlUtilities.LoadElement_String(node, "Text", Nothing)
                ' An absent element yields 0, not the constructor default of 15. Every value
                ' passes through its setter, so the clamps apply and Modified is raised for each
                ' value that differs.
                Fontsize = XmlUtilities.LoadElement_Byte(node, "Fontsize", 0)
                XOffset = XmlUtilities.LoadElement_Byte(node, "XOffset", 0)
                YOffset = XmlUtilities.LoadElement_Byte(node, "YOffset", 0)
                Outline = XmlUtilities.LoadElement_Byte(node, "Outline", 0)
                Opacity = XmlUtilities.LoadElement_Byte(node, "Opacity", 0)
                ' An absent Position yields 0. Out-of-range stored values wrap to 0 through the
                ' setter.
                Position = XmlUtilities.LoadElement_Byte(node, "Position", 0)
                Bold = XmlUtilities.LoadElement_Boolean(node, "Bold", False)
                Italic = XmlUtilities.LoadElement_Boolean(node, "Italic", False)
                Underline = XmlUtilities.LoadElement_Boolean(node, "Underline", False)
            End If
        End Sub
        ''' <summary>
        ''' Writes every field that UpdateFromNode reads, under the same element names.
        ''' </summary>
        Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement
            Dim ele As XmlElement = xmlDoc.CreateElement(nodename)
            XmlUtilities.AppendChild(xmlDoc, ele, DiverID, "DiverID")
            XmlUtilities.AppendChild(xmlDoc, ele, SensorID, "SensorID")
            XmlUtilities.AppendChild(xmlDoc, ele, Prepend, "Prepend")
            XmlUtilities.AppendChild(xmlDoc, ele, Text, "Text")
            XmlUtilities.AppendChild(xmlDoc, ele, Type, "Type")
            XmlUtilities.AppendChild(xmlDoc, ele, Fontsize, "Fontsize")
            XmlUtilities.AppendChild(xmlDoc, ele, XOffset, "XOffset")
            XmlUtilities.AppendChild(xmlDoc, ele, YOffset, "YOffset")
            XmlUtilities.AppendChild(xmlDoc, ele, Outline, "Outline")
            XmlUtilities.AppendChild(xmlDoc, ele, Opacity, "Opacity")
            XmlUtilities.AppendChild(xmlDoc, ele, Position, "Position")
            XmlUtilities.AppendChild(xmlDoc, ele, Bold, "Bold")
            XmlUtilities.AppendChild(xmlDoc, ele, Italic, "Italic")
            XmlUtilities.AppendChild(xmlDoc, ele, Underline, "Underline")

            Return ele
        End Function
    End Class
    ''' <summary>
    ''' The image overlay. Path and Enabled are plain fields; only the layout setters compare old
    ''' and new values and raise Modified.
    ''' </summary>
    Public Class Image
        Private _xoffset As Byte
        Private _yoffset As Byte
        Private _opacity As Byte
        Private _position As Byte
        Private _scale As Byte
        Private _Modified As Boolean
        Private _Path As String
        Private _Enabled As Boolean

        Friend ReadOnly Property Modified() As Boolean
            Get
                Return _Modified
            End Get
        End Property

        Public Property Path() As String
            Get
                Return _Path
            End Get
            Set(ByVal value As String)
                _Path = value
            End Set
        End Property
        Public Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property
        Public Property XOffset() As Byte
            Get
                Return _xoffset
            End Get
            Set(ByVal value As Byte)
                ' The value is held to 0..100, and Modified is raised only on a real change;
                ' YOffset, Opacity and Scale follow the same rule.
                Dim val As Byte
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _xoffset <> val Then
                    _xoffset = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property YOffset() As Byte
            Get
                Return _yoffset
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _yoffset <> val Then
                    _yoffset = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Opacity() As Byte
            Get
                Return _opacity
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _opacity <> val Then
                    _opacity = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Position() As Byte
            Get
                Return _position
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                ' As in AdvancedTxt, values above 3 become 0 rather than 3.
                If value > 3 Then
                    val = 0
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _position <> val Then
                    _position = val
                    _Modified = True
                End If
            End Set
        End Property
        Public Property Scale() As Byte
            Get
                Return _scale
            End Get
            Set(ByVal value As Byte)
                Dim val As Byte
                If value > 100 Then
                    val = 100
                ElseIf value < 0 Then
                    val = 0
                Else
                    val = value
                End If
                If _scale <> val Then
                    _scale = val
                    _Modified = True
                End If
            End Set
        End Property

        Friend Sub ChangeStatus(ByVal modified As Boolean)
            _Modified = modified
        End Sub

        ''' <summary>
        ''' The fields are written directly, so the defaults (Opacity 90, Scale 50) are not clamped.
        ''' Modified starts True.
        ''' </summary>
        Friend Sub New()
            _xoffset = 0
            _yoffset = 0
            _opacity = 90
            _position = 0
            _scale = 50
            _Modified = True
            Path = String.Empty
            Enabled = False
        End Sub

        ''' <summary>
        ''' The defaults are set first, so a Nothing node gives the same object as the parameterless
        ''' constructor. Once a node is present, an absent layout element yields 0 rather than the
        ''' default. For example, a missing Scale gives 0, not 50, and a missing Opacity gives 0,
        ''' not 90.
        ''' </summary>
        Friend Sub New(ByVal node As XmlNode)
            _xoffset = 0
            _yoffset = 0
            _opacity = 90
            _position = 0
            _scale = 50
            _Modified = True
            Path = String.Empty
            Enabled = False
            If node IsNot Nothing Then
                Path = XmlUtilities.LoadElement_String(node, "Path", Nothing)
                Enabled = XmlUtilities.LoadElement_Boolean(node, "Enabled", False)
                XOffset = XmlUtilities.LoadElement_Byte(node, "XOffset", 0)
                YOffset = XmlUtilities.LoadElement_Byte(node, "YOffset", 0)
                Opacity = XmlUtilities.LoadElement_Byte(node, "Opacity", 0)
                Position = XmlUtilities.LoadElement_Byte(node, "Position", 0)
                Scale = XmlUtilities.LoadElement_Byte(node, "Scale", 0)
            End If
        End Sub
        ''' <summary>
        ''' Writes all seven elements that the node constructor reads, under the same names, so an
        ''' Image can be saved and read back.
        ''' </summary>
        Friend Function CreateXmlNode(ByVal xmlDoc As XmlDocument, ByVal nodename As String) As XmlElement
            Dim ele As XmlElement = xmlDoc.CreateElement(nodename)
            XmlUtilities.AppendChild(xmlDoc, ele, Path, "Path")
            XmlUtilities.AppendChild(xmlDoc, ele, Enabled, "Enabled")
            XmlUtilities.AppendChild(xmlDoc, ele, XOffset, "XOffset")
            XmlUtilities.AppendChild(xmlDoc, ele, YOffset, "YOffset")
            XmlUtilities.AppendChild(xmlDoc, ele, Opacity, "Opacity")
            XmlUtilities.AppendChild(xmlDoc, ele, Position, "Position")
            XmlUtilities.AppendChild(xmlDoc, ele, Scale, "Scale")
            Return ele
        End Function
    End Class
End Class
