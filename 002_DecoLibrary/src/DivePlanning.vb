' Keeps the planning inputs of one dive and ties them to that dive's start state and deco table
' selection. A DivePlanning is built either from a PlanningTemplate or from saved XML. Both paths
' first create the schedule and custom editors, then fill in the first level, oxygen level,
' multilevel targets and editor inputs. They then run ApplyTableChanges once and subscribe it to
' later table selection changes. CopyFromTemplate refreshes an existing instance in place, and
' CreateXmlNode and LoadFromXmlNode write and read the same element layout.
Imports System.Xml
Imports DataStorageLibrary
Imports App.Resources

Public Class DivePlanning
    Inherits Planning
    Implements IXmlObject

    ''' <summary>
    ''' Dive this planning belongs to; planningstarttime reads its start state from here.
    ''' </summary>
    Friend ParentDive As Dive
    ''' <summary>
    ''' Set by LoadFromXmlNode; True only when it was handed no node at all.
    ''' </summary>
    Private _xmlloadingfailed As Boolean

    Protected Overrides ReadOnly Property planningstarttime As Date
        Get
            ' An unset Date equals Date.MinValue, so a started dive with no recorded start time
            ' still plans from the current clock.
            If Not ParentDive.DiveIsStarted OrElse ParentDive.DiveStartedTime = Nothing Then
                Return Now
            Else
                Return ParentDive.DiveStartedTime
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies a template into a new planning for dive d; the last dive, start time and risk factors
    ''' go on to the schedule editor.
    ''' </summary>
    Friend Sub New(d As Dive, template As PlanningTemplate, lastdive As RepetitiveDiveData, startime As Date, riskfactors As DiverRiskFactorData)
        ParentDive = d
        _scheduleeditor = New ScheduleEditor(Me)
        _customeditor = New CustomScheduleEditor(Me)

        ' Takes the dive's DecoTableManager rather than building a new one as PlanningTemplate
        ' does.
        _decotablemanager = d.DecoTableManager

        _oxygenlevel = template.OxygenLevel

        ' Depth and time are held at 1 or more: a template value of 0, 0.5 or NaN fails the >= 1
        ' test and becomes 1, while 18 is kept as 18.
        If template.FirstLevel.Depth >= 1 Then
            Me.FirstLevel.SetDepth(template.FirstLevel.Depth)
        Else
            Me.FirstLevel.SetDepth(1)
        End If

        If template.FirstLevel.Time >= 1 Then
            Me.FirstLevel.SetTime(template.FirstLevel.Time)
        Else
            Me.FirstLevel.SetTime(1)
        End If

        ' Each template level is rebuilt with this planning as its owner, copying only depth and
        ' time; an enabled multilevel dive whose template has no levels gets one 1/1 level so the
        ' list is not left empty.
        _MultiLevelDive = template._MultiLevelDive
        If _MultiLevelDive Then
            For Each t As MultiLevel In template._multilevelspecs
                _multilevelspecs.Add(New MultiLevel(Me, t.Depth, t.Time, Double.NaN))
            Next
            If _multilevelspecs.Count = 0 Then
                _multilevelspecs.Add(New MultiLevel(Me, 1, 1, Double.NaN))
            End If
        End If

        ScheduleEditor.ApplyNewInputs(template.ScheduleEditor, lastdive, startime, riskfactors)

        Me.CustomEditor.ApplyNewInputs(template.CustomEditor)
        _customisselected = template.CustomIsSelected
        ' Hooked only after the custom inputs are copied; from here on each ScheduleComputed from
        ' the custom editor runs UpdateOutputsFromCustom.
        AddHandler Me.CustomEditor.ScheduleComputed, AddressOf Me.UpdateOutputsFromCustom

        ' Runs the table update once by hand so outputs match the current selection before the
        ' handler below starts reacting to changes.
        ApplyTableChanges(Nothing, Nothing)

        Me.DecoTableManager.AddHandler_OnSelectionChanged(AddressOf ApplyTableChanges)
    End Sub

    ''' <summary>
    ''' Rebuilds a planning for dive d from saved XML; when the node was missing, the first level
    ''' falls back to depth 1 and time 1.
    ''' </summary>
    Friend Sub New(d As Dive, node As XmlNode)
        ParentDive = d
        _scheduleeditor = New ScheduleEditor(Me)
        _customeditor = New CustomScheduleEditor(Me)

        _decotablemanager = d.DecoTableManager

        LoadFromXmlNode(node)

        If XmlLoadingFailed Then
            Me.FirstLevel.SetDepth(1)
            Me.FirstLevel.SetTime(1)
        End If

        AddHandler Me.CustomEditor.ScheduleComputed, AddressOf Me.UpdateOutputsFromCustom

        ApplyTableChanges(Nothing, Nothing)

        Me.DecoTableManager.AddHandler_OnSelectionChanged(AddressOf ApplyTableChanges)
    End Sub

    ''' <summary>
    ''' Refreshes this existing planning from a template in place; the handlers the constructor
    ''' attached stay as they are and are not added again.
    ''' </summary>
    Friend Sub CopyFromTemplate(template As PlanningTemplate, lastdive As RepetitiveDiveData, starttime As Date, riskfactors As DiverRiskFactorData)
        _oxygenlevel = template._oxygenlevel
        Me.FirstLevel.SetDepth(template.FirstLevel.Depth)
        Me.FirstLevel.SetTime(template.FirstLevel.Time)

        ' Cleared first so levels from an earlier copy do not pile up alongside the template's.
        _multilevelspecs.Clear()
        _MultiLevelDive = template._MultiLevelDive
        If _MultiLevelDive Then
            For Each t As MultiLevel In template._multilevelspecs
                _multilevelspecs.Add(New MultiLevel(Me, t.Depth, t.Time, Double.NaN))
            Next
            If _multilevelspecs.Count = 0 Then
                _multilevelspecs.Add(New MultiLevel(Me, 1, 1, Double.NaN))
            End If
        End If
        ' Raised once the multilevel state has been replaced, with property names taken from
        ' StringResources.
        NotifyPropertyChanged(StringResources.GetString288())
        NotifyPropertyChanged(StringResources.GetString287())

        ScheduleEditor.ApplyNewInputs(template.ScheduleEditor, lastdive, starttime, riskfactors)
        Me.CustomEditor.ApplyNewInputs(template.CustomEditor)
        _customisselected = template.CustomIsSelected
    End Sub

    Public ReadOnly Property XmlLoadingFailed As Boolean Implements IXmlObject.XmlLoadingFailed
        Get
            Return _xmlloadingfailed
        End Get
    End Property

    ''' <summary>
    ''' Writes depth, time, oxygen, the multilevel flag, a container with one child per level, the
    ''' schedule editor, the custom flag and the custom editor, each under the first name
    ''' LoadFromXmlNode looks for; no table manager is written, since this class uses the dive's.
    ''' </summary>
    Public Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements IXmlObject.CreateXmlNode
        Dim node As XmlElement = xmlDoc.CreateElement(nodename)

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

        XmlUtilities.AppendChild(xmlDoc, node, CustomIsSelected, StringResources.GetString316())
        node.AppendChild(Me.CustomEditor.CreateXmlNode(xmlDoc, StringResources.GetString323()))

        Return node
    End Function

    ''' <summary>
    ''' A missing node only sets the failure flag and leaves every field as it was.
    ''' </summary>
    Friend Sub LoadFromXmlNode(node As XmlNode) Implements IXmlObject.LoadFromXmlNode
        _xmlloadingfailed = False
        If node Is Nothing Then
            _xmlloadingfailed = True
            Exit Sub
        End If

        Dim subnode As XmlNode

        ' Depth and time are read using the listed element names with a default of 1; the two
        ' checks after them raise anything below 1, such as 0.5, to 1.
        Me.FirstLevel.SetDepth(XmlUtilities.LoadElement_Double(node, {StringResources.GetString319(), StringResources.GetString64()}, 1))
        Me.FirstLevel.SetTime(XmlUtilities.LoadElement_Double(node, {StringResources.GetString320(), StringResources.GetString71()}, 1))

        If Not Me.FirstLevel.Depth >= 1 Then Me.FirstLevel.SetDepth(1)
        If Not Me.FirstLevel.Time >= 1 Then Me.FirstLevel.SetTime(1)
        ' Oxygen is read from this node first and, only when absent here, from inside the schedule
        ' editor element; a value still NaN or outside 0 to 100 becomes 21, so 32 stays 32 and 150
        ' becomes 21.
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

        ' The multilevel flag is looked up under three element names and defaults to False.
        _MultiLevelDive = XmlUtilities.LoadElement_Boolean(node, {StringResources.GetString322(), StringResources.GetString324(), StringResources.GetString288()}, False)

        subnode = node.SelectSingleNode(StringResources.GetString294())
        If subnode IsNot Nothing Then
            Dim mlt As XmlNodeList = subnode.SelectNodes(StringResources.GetString295())
            If mlt IsNot Nothing Then
                For Each m As XmlNode In mlt
                    ' Each level loads itself; any whose own load failed is skipped, so three
                    ' entries with one bad one leave two levels.
                    Dim lvl As New MultiLevel(Me, m)
                    If lvl.XmlLoadingFailed = False Then _multilevelspecs.Add(lvl)
                Next
            End If
        End If

        ' Custom selection defaults to False, and the custom editor is loaded only when its
        ' element is present.
        _customisselected = XmlUtilities.LoadElement_Boolean(node, StringResources.GetString316(), False)
        subnode = node.SelectSingleNode(StringResources.GetString323())
        If subnode IsNot Nothing Then
            Me.CustomEditor.LoadFromXmlNode(subnode)
        End If
    End Sub

End Class
