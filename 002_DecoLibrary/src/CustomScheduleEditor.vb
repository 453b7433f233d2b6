Imports System.Collections.ObjectModel
Imports DataStorageLibrary
Imports DiveDecompression

''' <summary>
''' Represents and edits a <see cref="DecoSchedule"/> from a predefined Deco Table. This
''' class can be used by a consumer in verification mode.
''' </summary>
Public Class CustomScheduleEditor
    Inherits ObservableObject
    Implements IXmlObject

#Region "ScheduleComputed Event"
    ''' <summary>
    ''' Raised with Me as sender and no event arguments.
    ''' </summary>
    Public Event ScheduleComputed As EventHandler
#End Region

    Public Sub New(profile As DiveProfile)
        _ParentProfile = profile
    End Sub

    Friend ReadOnly Property ParentProfile As DiveProfile
        Get
            Return _ParentProfile
        End Get
    End Property
    Private ReadOnly _ParentProfile As DiveProfile

    Private ReadOnly Property DecoTableManager As DecoTableManager
        Get
            Return ParentProfile.DecoTableManager
        End Get
    End Property

    Private ReadOnly Property DecoTable As DecoSchedule2
        Get
            Return ParentProfile.DecoTableManager.DecoTable
        End Get
    End Property

#Region "Properties: Table Values"

    ''' <summary>
    ''' Gets or sets the index of a single recommended depth for the output schedule.
    ''' If a Deco Table is loaded, this is the index within
    ''' <see cref="TableValue_Depths"/> of the recommended depth value.
    ''' </summary>
    Public Property CustomDepthIndex As Integer
        Get
            Return _CustomDepthIndex
        End Get
        Set(value As Integer)
            ' The schedule is rebuilt only on a real change. Assigning the current value does not
            ' recompute anything.
            If Not _CustomDepthIndex = value Then
                _CustomDepthIndex = value
                UpdateOutputSchedule_FromDepth()
                NotifyPropertyChanged(NameOf(CustomDepthIndex))
            End If
        End Set
    End Property
    Private _CustomDepthIndex As Integer = 0

    ''' <summary>
    ''' Gets or sets the index of a recommended bottom time for the output schedule within
    ''' <see cref="TableValue_BottomTimes"/>.
    ''' </summary>
    Public Property CustomBottomTimeIndex As Integer
        Get
            Return _CustomBottomTimeIndex
        End Get
        Set(value As Integer)
            If Not _CustomBottomTimeIndex = value Then
                _CustomBottomTimeIndex = value
                UpdateOutputSchedule_FromBottomTime()
                NotifyPropertyChanged(NameOf(CustomBottomTimeIndex))
            End If
        End Set
    End Property
    Private _CustomBottomTimeIndex As Integer = 0

    ''' <summary>
    ''' Gets the unique bottom times that are associated with
    ''' <see cref="CustomDepthIndex"/>.
    ''' </summary>
    ''' <remarks>
    ''' <see cref="CustomBottomTimeIndex"/> is constrained to this collection when a
    ''' Deco Table is loaded.
    ''' </remarks>
    Public ReadOnly Property TableValue_BottomTimes As ReadOnlyCollection(Of String)
        Get
            ' AsReadOnly wraps the list held at the time of the call. Since the field is replaced
            ' on each rebuild, a previously returned collection keeps showing the old bottom
            ' times.
            Return _TableValue_BottomTimes.AsReadOnly
        End Get
    End Property
    Private _TableValue_BottomTimes As New List(Of String)

    ''' <summary>
    ''' Gets the collection of unique depth values from
    ''' <see cref="DecoSchedule2.Candidates"/>, or an empty collection if
    ''' no Deco Table or no depth values are available.
    ''' </summary>
    Public ReadOnly Property TableValue_Depths As ReadOnlyCollection(Of String)
        Get
            ' A new empty collection is returned each time no table or no candidates are
            ' available.
            If DecoTable Is Nothing Then
                Return New List(Of String).AsReadOnly
            ElseIf (DecoTable.Candidates Is Nothing) OrElse (DecoTable.Candidates.Count = 0) Then
                Return New List(Of String).AsReadOnly
            Else
                Return DecoTable.Candidates
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets a <see cref="DecoSchedule"/> instance that represents the
    ''' input decompression schedule.
    ''' </summary>
    Public ReadOnly Property DecoSchedule As DecoSchedule
        Get
            Return _DecoSchedule
        End Get
    End Property
    Private ReadOnly _DecoSchedule As New DecoSchedule

    Friend Sub CopyIndicesFrom(x As CustomScheduleEditor)
        ' This bypasses both property setters, so no schedule is rebuilt and no change
        ' notification is raised. The caller must run an update afterwards if the schedule should
        ' follow the copied indices.
        Me._CustomDepthIndex = x.CustomDepthIndex
        Me._CustomBottomTimeIndex = x.CustomBottomTimeIndex
    End Sub

    Public Sub InitOutputSchedule(tabledepth As String, tablebt As String)
        ' This path is used only for table families below GradientFactor. Otherwise it returns and
        ' leaves the indices and schedule untouched. On success it does not raise ScheduleComputed.
        If Not DecoTableManager.Family < TableFamily.GradientFactor Then Exit Sub

        ' tabledepth must match a candidate string exactly. If it does not, or no candidates
        ' exist, nothing is changed.
        If Not (DecoTable.Candidates.Count > 0 AndAlso DecoTable.Candidates.Contains(tabledepth)) Then Exit Sub

        Me._CustomDepthIndex = DecoTable.Candidates.IndexOf(tabledepth)
        NotifyPropertyChanged(NameOf(CustomDepthIndex))
        Me.DecoSchedule.TableDepth = DecoTable.Candidates.Item(Me.CustomDepthIndex)
        Me.DecoSchedule.TableDepthVal = DecoStringUtilities.ParseInvariantDouble(Me.DecoSchedule.TableDepth)
        _TableValue_BottomTimes = DecoTable.RowValuesFor(Me.DecoSchedule.TableDepth)
        NotifyPropertyChanged(NameOf(TableValue_BottomTimes))

        ' With no bottom times for the depth, the method stops here, after TableDepth and the
        ' bottom-time list have already been updated.
        If Not (TableValue_BottomTimes.Count > 0) Then Exit Sub
        ' Falls back to the first bottom time when tablebt is not in the list.
        _CustomBottomTimeIndex = 0
        ' If predefined bottomtime is available, overwrite index
        If TableValue_BottomTimes.Contains(tablebt) Then _CustomBottomTimeIndex = TableValue_BottomTimes.IndexOf(tablebt)
        NotifyPropertyChanged(NameOf(CustomBottomTimeIndex))

        Me.DecoSchedule.TableBottomTime = TableValue_BottomTimes(Me.CustomBottomTimeIndex)
        Me.DecoSchedule.TableBottomTimeVal = DecoStringUtilities.ParseInvariantDouble(Me.DecoSchedule.TableBottomTime)
        Me.DecoSchedule.NoDLimit1 = DecoTable.ResolveDepthValue(Me.DecoSchedule.TableDepth, 0)
        Me.DecoSchedule.NoDLimit2 = Double.NaN
        Dim match = DecoTable.FindMainRow(Me.DecoSchedule.TableDepth, Me.DecoSchedule.TableBottomTime)
        Me.DecoSchedule.RepetitionGroup = DecoTable.ReadRowName(match)
        Dim row_note = DecoTable.ReadStopFlags(match)
        Me.DecoSchedule.BottomTimeRestriction = row_note.SecondMarker
        Me.DecoSchedule.ShouldBeAvoided = row_note.FirstMarker
        Dim rowO2 = DecoTable.FindSecondaryRow(Me.DecoSchedule.TableDepth, Me.DecoSchedule.TableBottomTime)

        DecoTable.BuildDecoSteps(Me.DecoSchedule.Steps,
                                 match,
                                 rowO2,
                                 ParentProfile.ScheduleEditor.IncludeSafetyStop,
                                 ParentProfile.ScheduleEditor.AddSurfaceStop,
                                 DecoTableManager,
                                 False,
                                 Me.DecoSchedule.TableDepthVal)
        Dim totaltime = 0.0R
        If Me.DecoSchedule.Decompression Then totaltime = Me.DecoSchedule.Steps.Sum(Function(s) s.Time)
        Me.DecoSchedule.IsStrenuous = DecoTableManager.Family = TableFamily.Norwegian AndAlso (Me.DecoSchedule.TableDepthVal > 30.0 Or totaltime > 15.0)
        Me.DecoSchedule.FinishSchedule()
    End Sub

    ''' <summary>
    ''' Updates all <see cref="DecoSchedule"/> values including
    ''' <see cref="DecoSchedule.TableDepth"/>,
    ''' <see cref="DecoSchedule.TableBottomTime"/>, all Deco Table related
    ''' values and <see cref="DecoSchedule.Steps"/>.
    ''' </summary>
    Public Sub UpdateOutputSchedule_FromDepth()
        ' Families from GradientFactor upward do not use the table. The schedule is reset and
        ' ScheduleComputed is still raised, so listeners always get a signal.
        If DecoTableManager.Family >= TableFamily.GradientFactor Then
            Me.DecoSchedule.ResetDecoSchedule(True)
            RaiseEvent ScheduleComputed(Me, Nothing)
            Exit Sub
        End If

        ' An out-of-range index falls back to 0. With no depths, Count - 1 is -1, so every index
        ' is treated as out of range.
        If CustomDepthIndex < 0 Or CustomDepthIndex > (Me.TableValue_Depths.Count - 1) Then
            _CustomDepthIndex = 0
            NotifyPropertyChanged(NameOf(CustomDepthIndex))
        End If

        If DecoTable.Candidates.Count > 0 Then
            Me.DecoSchedule.TableDepth = DecoTable.Candidates.Item(Me.CustomDepthIndex)
        Else
            ' With an empty candidate list, the depth becomes "0" instead of failing on the index
            ' lookup.
            Me.DecoSchedule.TableDepth = "0"
        End If
        Me.DecoSchedule.TableDepthVal = DecoStringUtilities.ParseInvariantDouble(Me.DecoSchedule.TableDepth)

        'Create all bottom times of the table depth
        _TableValue_BottomTimes = DecoTable.RowValuesFor(Me.DecoSchedule.TableDepth)
        NotifyPropertyChanged(NameOf(TableValue_BottomTimes))
        'update the rest
        UpdateOutputSchedule_FromBottomTime()
    End Sub

    ''' <summary>
    ''' Updates various <see cref="DecoSchedule"/> values including
    ''' <see cref="DecoSchedule.TableBottomTime"/>, all Deco Table related
    ''' values, <see cref="DecoSchedule.RepetitionGroup"/>,
    ''' <see cref="DecoSchedule.BottomTimeRestriction"/>,
    ''' <see cref="DecoSchedule.ShouldBeAvoided"/>, and
    ''' <see cref="DecoSchedule.Steps"/>.
    ''' </summary>
    ''' <remarks>This method does not update <see cref="DecoSchedule.TableDepth"/> and
    ''' the Bottom Time table values. </remarks>
    Friend Sub UpdateOutputSchedule_FromBottomTime()
        If DecoTableManager.Family >= TableFamily.GradientFactor Then
            Me.DecoSchedule.ResetDecoSchedule(True)
            RaiseEvent ScheduleComputed(Me, Nothing)
            Exit Sub
        End If

        ' Changing the depth keeps the old bottom-time index whenever the new list is long enough,
        ' so the same position, not the same bottom-time value, is kept. An empty list gives Count
        ' - 1 = -1, so every index resets to 0.
        If CustomBottomTimeIndex < 0 Or CustomBottomTimeIndex > (Me.TableValue_BottomTimes.Count - 1) Then
            _CustomBottomTimeIndex = 0
            NotifyPropertyChanged(NameOf(CustomBottomTimeIndex))
        End If

        If (Me.TableValue_BottomTimes.Count > 0) Then
            Me.DecoSchedule.TableBottomTime = Me.TableValue_BottomTimes(Me.CustomBottomTimeIndex)
        Else
            Me.DecoSchedule.TableBottomTime = "0"
        End If
        Me.DecoSchedule.TableBottomTimeVal = DecoStringUtilities.ParseInvariantDouble(Me.DecoSchedule.TableBottomTime)

        Me.DecoSchedule.NoDLimit1 = DecoTable.ResolveDepthValue(Me.DecoSchedule.TableDepth, 0)
        ' The table path never supplies a second no-decompression limit, so NaN marks it as
        ' absent.
        Me.DecoSchedule.NoDLimit2 = Double.NaN

        Dim match = DecoTable.FindMainRow(Me.DecoSchedule.TableDepth, Me.DecoSchedule.TableBottomTime)
        Me.DecoSchedule.RepetitionGroup = DecoTable.ReadRowName(match)

        Dim row_notes = DecoTable.ReadStopFlags(match)
        Me.DecoSchedule.BottomTimeRestriction = row_notes.SecondMarker
        Me.DecoSchedule.ShouldBeAvoided = row_notes.FirstMarker

        Dim rowo2 = DecoTable.FindSecondaryRow(Me.DecoSchedule.TableDepth, Me.DecoSchedule.TableBottomTime)

        DecoTable.BuildDecoSteps(Me.DecoSchedule.Steps,
                                             match,
                                             rowo2,
                                             ParentProfile.ScheduleEditor.IncludeSafetyStop,
                                             ParentProfile.ScheduleEditor.AddSurfaceStop,
                                             DecoTableManager,
                                             False,
                                             Me.DecoSchedule.TableDepthVal)

        ' Worked example: a 33 m table depth is strenuous whatever the stops are. At 24 m, stops
        ' of 3 + 5 + 9 = 17 min are strenuous. Both tests are strict, so exactly 30 m or exactly
        ' 15 min is not strenuous.
        If (DecoTableManager.Family = TableFamily.Norwegian) Then
            'for the Norwegian table : if the table depth is deeper than 30m OR the total stop time lasts longer than 15 min, then IsStrenuous is set to true
            Dim totaltime = 0.0R
            ' Stop times are summed only for a decompression schedule, and every entry in Steps
            ' counts toward the total.
            If (Me.DecoSchedule.Decompression) Then
                For Each [step] As DecoStep In Me.DecoSchedule.Steps
                    totaltime = totaltime + [step].Time
                Next
            End If

            If Me.DecoSchedule.TableDepthVal > 30.0 Or totaltime > 15.0 Then
                Me.DecoSchedule.IsStrenuous = True
            Else
                Me.DecoSchedule.IsStrenuous = False
            End If
        Else
            Me.DecoSchedule.IsStrenuous = False
        End If

        Me.DecoSchedule.FinishSchedule()
        RaiseEvent ScheduleComputed(Me, Nothing)
    End Sub

#End Region

#Region "IXmlObject"
    ''' <summary>
    ''' Indicates whether Xml loading failed.
    ''' </summary>
    Friend ReadOnly Property XmlLoadingFailed As Boolean
        Get
            Return _XmlLoadingFailed
        End Get
    End Property
    Private _XmlLoadingFailed As Boolean

    Friend Function CreateXmlNode(xmldoc As Xml.XmlDocument, nodename As String) As Xml.XmlElement
        'Create node
        Dim node As Xml.XmlElement = xmldoc.CreateElement(nodename)

        'populate node
        XmlUtilities.AppendChild(xmldoc, node, Me.CustomDepthIndex, NameOf(Me.CustomDepthIndex))
        XmlUtilities.AppendChild(xmldoc, node, Me.CustomBottomTimeIndex, NameOf(Me.CustomBottomTimeIndex))

        Return node
    End Function
    Private Function IXmlObject_CreateXmlNode(xmldoc As Xml.XmlDocument, nodename As String) As Xml.XmlElement Implements IXmlObject.CreateXmlNode
        Return CreateXmlNode(xmldoc, nodename)
    End Function

    Friend Sub LoadFromXmlNode(node As Xml.XmlNode)
        ' The flag is cleared on every load. Only a missing node sets it, while missing child
        ' elements fall back to defaults without failing.
        _XmlLoadingFailed = False
        If (node Is Nothing) Then
            _XmlLoadingFailed = True
            Exit Sub
        End If

        'load members from elements within node
        Me._CustomDepthIndex = XmlUtilities.LoadElement_Integer(node, NameOf(Me.CustomDepthIndex), 0)
        Me._CustomBottomTimeIndex = XmlUtilities.LoadElement_Integer(node, NameOf(Me.CustomBottomTimeIndex), 0)
    End Sub

    Private Sub IXmlObject_LoadFromXmlNode(node As Xml.XmlNode) Implements IXmlObject.LoadFromXmlNode
        LoadFromXmlNode(node)
    End Sub
#End Region

End Class
