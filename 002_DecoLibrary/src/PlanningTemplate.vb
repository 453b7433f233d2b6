' Holds a named, reusable set of planning inputs that can be saved and later copied into a dive's
' planning. Unlike DivePlanning it owns its DecoTableManager, built in each constructor from a
' family and unit, from another Planning's or a parent Dive's manager, or from XML. Each
' constructor creates the two editors and fills the first level, oxygen, multilevel targets and
' editor inputs. It then applies the table selection once and subscribes ApplyTableChanges to
' later changes. CreateXmlNode also writes the name and table manager, and LoadFromXmlNode reads
' them back with the fields DivePlanning stores.
Imports System.Xml
Imports DataStorageLibrary
Imports App.Resources

Public Class PlanningTemplate
    Inherits Planning
    Implements IXmlObject

    ''' <summary>
    ''' Reference name, starting from a resource default; the RefName setter raises a change
    ''' notification on every set, even when the value is unchanged.
    ''' </summary>
    Private _name As String = StringResources.GetString326()
    ''' <summary>
    ''' Set only by the constructor that takes a Dive; Nothing otherwise, in which case
    ''' planningstarttime returns Now.
    ''' </summary>
    Private _parentdive As Dive
    Private _xmlloadingfailed As Boolean

    Public Property RefName As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            NotifyPropertyChanged(StringResources.GetString325())
        End Set
    End Property

    Protected Overrides ReadOnly Property planningstarttime As Date
        Get
            If _parentdive Is Nothing Then
                Return Now
            ElseIf Not _parentdive.DiveIsStarted OrElse _parentdive.DiveStartedTime = Nothing Then
                Return Now
            Else
                Return _parentdive.DiveStartedTime
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh template for a family and unit; a depth or bottom time below 1, including the
    ''' default 0, is raised to 1, and oxygen and multilevel settings are not set here.
    ''' </summary>
    Public Sub New(family As TableFamily, depthunit As DepthUnit, Optional table As String = "", Optional def_depth As Double = 0, Optional def_bottomtime As Double = 0)
        _scheduleeditor = New ScheduleEditor(Me)
        _customeditor = New CustomScheduleEditor(Me)

        _decotablemanager = New DecoTableManager(family, depthunit, table)

        If def_depth >= 1 Then
            Me.FirstLevel.SetDepth(def_depth)
        Else
            Me.FirstLevel.SetDepth(1)
        End If

        If def_bottomtime >= 1 Then
            Me.FirstLevel.SetTime(def_bottomtime)
        Else
            Me.FirstLevel.SetTime(1)
        End If

        AddHandler Me.CustomEditor.ScheduleComputed, AddressOf Me.UpdateOutputsFromCustom

        ApplyTableChanges(Nothing, Nothing)

        Me.DecoTableManager.AddHandler_OnSelectionChanged(AddressOf ApplyTableChanges)
    End Sub

    ''' <summary>
    ''' Copies any Planning, whether a DivePlanning or another template, into a template whose table
    ''' manager is built new from the source's family, unit and selected table.
    ''' </summary>
    Public Sub New(source As Planning, Optional diverriskfactors As DiverRiskFactorData = Nothing, Optional lastdive As RepetitiveDiveData = Nothing)
        _scheduleeditor = New ScheduleEditor(Me)
        _customeditor = New CustomScheduleEditor(Me)

        _decotablemanager = New DecoTableManager(source.DecoTableManager.Family, source.DecoTableManager.UnitIfUnspecified, source.DecoTableManager.SelectedTable)

        ' Oxygen level is copied as it is, while depth and time are clamped to at least 1 as in
        ' the other constructors.
        _oxygenlevel = source._oxygenlevel

        If source.FirstLevel.Depth >= 1 Then
            Me.FirstLevel.SetDepth(source.FirstLevel.Depth)
        Else
            Me.FirstLevel.SetDepth(1)
        End If

        If source.FirstLevel.Time >= 1 Then
            Me.FirstLevel.SetTime(source.FirstLevel.Time)
        Else
            Me.FirstLevel.SetTime(1)
        End If

        _MultiLevelDive = source._MultiLevelDive
        ' Levels are rebuilt with this template as owner; an enabled multilevel source with no
        ' levels gives one 1/1 level.
        If _MultiLevelDive Then
            For Each t As MultiLevel In source._multilevelspecs
                _multilevelspecs.Add(New MultiLevel(Me, t.Depth, t.Time, Double.NaN))
            Next
            If _multilevelspecs.Count = 0 Then
                _multilevelspecs.Add(New MultiLevel(Me, 1, 1, Double.NaN))
            End If
        End If

        ' Date.MinValue, the default Date value, is passed as the start time; the optional risk
        ' factors and last dive may be Nothing here.
        ScheduleEditor.ApplyNewInputs(source.ScheduleEditor, lastdive, Date.MinValue, diverriskfactors)

        Me.CustomEditor.ApplyNewInputs(source.CustomEditor)
        _customisselected = source.CustomIsSelected
        AddHandler Me.CustomEditor.ScheduleComputed, AddressOf Me.UpdateOutputsFromCustom

        ApplyTableChanges(Nothing, Nothing)

        Me.DecoTableManager.AddHandler_OnSelectionChanged(AddressOf ApplyTableChanges)
    End Sub

    ''' <summary>
    ''' Captures a dive's current state as a template and keeps the dive, so planningstarttime
    ''' follows the dive's start.
    ''' </summary>
    Public Sub New(parent As Dive)
        _parentdive = parent
        _scheduleeditor = New ScheduleEditor(Me)
        _customeditor = New CustomScheduleEditor(Me)

        _decotablemanager = New DecoTableManager(_parentdive.DecoTableManager.Family, _parentdive.DecoTableManager.UnitIfUnspecified, _parentdive.DecoTableManager.SelectedTable)

        ' Oxygen and multilevel settings come from the dive itself, while first level and custom
        ' settings come from its Planning; with no Planning, depth and time are 1 and custom is
        ' not selected.
        _oxygenlevel = _parentdive.OxygenLevel

        If _parentdive.Planning Is Nothing Then
            Me.FirstLevel.SetDepth(1)
            Me.FirstLevel.SetTime(1)
        Else
            If _parentdive.Planning.FirstLevel.Depth >= 1 Then
                Me.FirstLevel.SetDepth(_parentdive.Planning.FirstLevel.Depth)
            Else
                Me.FirstLevel.SetDepth(1)
            End If

            If _parentdive.Planning.FirstLevel.Time >= 1 Then
                Me.FirstLevel.SetTime(_parentdive.Planning.FirstLevel.Time)
            Else
                Me.FirstLevel.SetTime(1)
            End If
        End If

        _MultiLevelDive = _parentdive.MultiLevelDive
        If _MultiLevelDive Then
            For Each t As MultiLevel In _parentdive.MultiLevelDive_Targets
                _multilevelspecs.Add(New MultiLevel(Me, t.Depth, t.Time, Double.NaN))
            Next
            If _multilevelspecs.Count = 0 Then
                _multilevelspecs.Add(New MultiLevel(Me, 1, 1, Double.NaN))
            End If
        End If

        ' The schedule editor takes the dive's own editor, last dive, start time and risk factors.
        ScheduleEditor.ApplyNewInputs(_parentdive.ScheduleEditor, _parentdive._lastdive, _parentdive.DiveStartedTime, _parentdive._riskfactors)
        If _parentdive.Planning IsNot Nothing Then
            Me.CustomEditor.ApplyNewInputs(_parentdive.Planning.CustomEditor)
            _customisselected = _parentdive.Planning.CustomIsSelected
        Else
            _customisselected = False
        End If
        AddHandler Me.CustomEditor.ScheduleComputed, AddressOf Me.UpdateOutputsFromCustom

        ApplyTableChanges(Nothing, Nothing)

        Me.DecoTableManager.AddHandler_OnSelectionChanged(AddressOf ApplyTableChanges)
    End Sub

    ''' <summary>
    ''' LoadFromXmlNode creates the table manager, or the default below does for a missing node, so
    ''' both must run before the handlers below use DecoTableManager.
    ''' </summary>
    Public Sub New(node As XmlNode)
        _scheduleeditor = New ScheduleEditor(Me)
        _customeditor = New CustomScheduleEditor(Me)

        LoadFromXmlNode(node)
        If Me.DecoTableManager Is Nothing Then
            _decotablemanager = New DecoTableManager(TableFamily.None, DepthUnit.Ft, StringResources.GetString70())
        End If

        AddHandler Me.CustomEditor.ScheduleComputed, AddressOf Me.UpdateOutputsFromCustom

        ApplyTableChanges(Nothing, Nothing)

        Me.DecoTableManager.AddHandler_OnSelectionChanged(AddressOf ApplyTableChanges)
    End Sub

    Public ReadOnly Property XmlLoadingFailed As Boolean Implements IXmlObject.XmlLoadingFailed
        Get
            Return _xmlloadingfailed
        End Get
    End Property

    ''' <summary>
    ''' Writes the name first, then the same fields DivePlanning writes plus the table manager
    ''' element, each under the first name LoadFromXmlNode looks for.
    ''' </summary>
    Public Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements IXmlObject.CreateXmlNode
        Dim node As XmlElement = xmlDoc.CreateElement(nodename)

        XmlUtilities.AppendChild(xmlDoc, node, RefName, StringResources.GetString325())

        XmlUtilities.AppendChild(xmlDoc, node, Me.FirstLevel.Depth, StringResources.GetString319())
        XmlUtilities.AppendChild(xmlDoc, node, Me.FirstLevel.Time, StringResources.GetString320())
        XmlUtilities.AppendChild(xmlDoc, node, _oxygenlevel, StringResources.GetString321())

        XmlUtilities.AppendChild(xmlDoc, node, _MultiLevelDive, StringResources.GetString322())
        Dim multileveltargets As XmlElement = xmlDoc.CreateElement(StringResources.GetString294())
        For Each mlt As MultiLevel In _multilevelspecs
            multileveltargets.AppendChild(mlt.CreateXmlNode(xmlDoc, StringResources.GetString295()))
        Next
        node.AppendChild(multileveltargets)

        node.AppendChild(Me.ScheduleEditor.CreateXmlNode(xmlDoc, StringResources.GetString296()))

        node.AppendChild(Me.DecoTableManager.CreateXmlNode(xmlDoc, StringResources.GetString297()))

        XmlUtilities.AppendChild(xmlDoc, node, CustomIsSelected, StringResources.GetString316())
        node.AppendChild(Me.CustomEditor.CreateXmlNode(xmlDoc, StringResources.GetString323()))

        Return node
    End Function

    ''' <summary>
    ''' A missing node sets the failure flag and returns before any table manager is made, leaving
    ''' the node constructor to supply the default.
    ''' </summary>
    Friend Sub LoadFromXmlNode(node As XmlNode) Implements IXmlObject.LoadFromXmlNode
        _xmlloadingfailed = False
        If node Is Nothing Then
            _xmlloadingfailed = True
            Exit Sub
        End If

        Dim subnode As XmlNode

        ' The table manager is read from its main element, then from one other element name, and
        ' otherwise defaults to TableFamily.None with DepthUnit.Ft and a resource table name.
        subnode = node.SelectSingleNode(StringResources.GetString297())
        If subnode IsNot Nothing Then
            _decotablemanager = New DecoTableManager(subnode)
        Else
            subnode = node.SelectSingleNode(StringResources.GetString108())
            If subnode IsNot Nothing Then
                _decotablemanager = New DecoTableManager(subnode)
            End If
        End If

        If Me.DecoTableManager Is Nothing Then
            _decotablemanager = New DecoTableManager(TableFamily.None, DepthUnit.Ft, StringResources.GetString70())
        End If

        ' Name defaults to the same resource string as the field initializer; depth and time
        ' default to 1, and the checks below raise values under 1, so 0.5 becomes 1.
        _name = XmlUtilities.LoadElement_String(node, StringResources.GetString325(), StringResources.GetString326())
        Me.FirstLevel.SetDepth(XmlUtilities.LoadElement_Double(node, {StringResources.GetString319(), StringResources.GetString64()}, 1))
        Me.FirstLevel.SetTime(XmlUtilities.LoadElement_Double(node, {StringResources.GetString320(), StringResources.GetString71()}, 1))

        If Not Me.FirstLevel.Depth >= 1 Then Me.FirstLevel.SetDepth(1)
        If Not Me.FirstLevel.Time >= 1 Then Me.FirstLevel.SetTime(1)
        ' Oxygen falls back to the schedule editor element only when missing at this level; any
        ' value still NaN, below 0 or above 100 becomes 21, so 36 is kept and -5 becomes 21.
        _oxygenlevel = XmlUtilities.LoadElement_Double(node, {StringResources.GetString321(), StringResources.GetString283()}, Double.NaN)
        subnode = node.SelectSingleNode(StringResources.GetString296())
        If subnode IsNot Nothing Then
            Me.ScheduleEditor.LoadFromXmlNode(subnode)
            If Double.IsNaN(_oxygenlevel) Then
                _oxygenlevel = XmlUtilities.LoadElement_Double(subnode, StringResources.GetString283(), Double.NaN)
            End If
        End If
        If Double.IsNaN(Me.OxygenLevel) Or Me.OxygenLevel < 0 Or Me.OxygenLevel > 100 Then
            _oxygenlevel = 21
        End If

        ' The multilevel flag is accepted under three element names and defaults to False.
        _MultiLevelDive = XmlUtilities.LoadElement_Boolean(node, {StringResources.GetString322(), StringResources.GetString324(), StringResources.GetString288()}, False)

        subnode = node.SelectSingleNode(StringResources.GetString294())
        If subnode IsNot Nothing Then
            Dim mlt As XmlNodeList = subnode.SelectNodes(StringResources.GetString295())
            If mlt IsNot Nothing Then
                For Each m As XmlNode In mlt
                    ' Each level loads itself, and levels whose own load failed are left out of
                    ' the list.
                    Dim lvl As New MultiLevel(Me, m)
                    If lvl.XmlLoadingFailed = False Then _multilevelspecs.Add(lvl)
                Next
            End If
        End If

        ' Custom selection defaults to False, and the custom editor is loaded only when its
        ' element is present; otherwise it stays as created.
        _customisselected = XmlUtilities.LoadElement_Boolean(node, StringResources.GetString316(), False)
        subnode = node.SelectSingleNode(StringResources.GetString323())
        If subnode IsNot Nothing Then
            Me.CustomEditor.LoadFromXmlNode(subnode)
        End If
    End Sub

End Class
