Imports System.Xml
Imports DataStorageLibrary

''' <summary>
''' Repetitive-dive adjustment of a schedule editor: the last dive's group and the surface
''' interval since it give, by the selected family's repetitive table, either a repetitive factor
''' (DCIEM: the effective bottom time is the bottom time times the factor, and the factor's
''' no-decompression limit applies) or a penalty in minutes (Norwegian: added to the bottom time
''' and taken off the no-decompression limit). The last dive comes either from the dive record
''' handed in (FromData) or from the values set here (Custom).
''' </summary>
Public Class ScheduleModifier_Repetitive
    Inherits ObservableObject

    Private ReadOnly editor As ScheduleEditor

    Private lastdivedata As RepetitiveDiveData
    Private divestarted As Date

    Friend Sub New(editor As ScheduleEditor)
        Me.editor = editor
    End Sub

#Region " Inputs "

    Friend _isenabled As Boolean = False
    Public Property IsEnabled As Boolean
        Get
            Return _isenabled
        End Get
        Set(value As Boolean)
            If _isenabled <> value Then
                _isenabled = value
                NotifyPropertyChanged("IsEnabled")
                Recompute()
            End If
        End Set
    End Property

    Private _datasource As RepetitiveDataSource = RepetitiveDataSource.FromData
    Public Property DataSource As RepetitiveDataSource
        Get
            Return _datasource
        End Get
        Set(value As RepetitiveDataSource)
            If _datasource <> value Then
                _datasource = value
                NotifyPropertyChanged("DataSource")
                Recompute()
            End If
        End Set
    End Property

    Private _customlastgroup As String = ""
    ''' <summary>
    ''' The last dive's repetitive group, used when DataSource is Custom.
    ''' </summary>
    Public Property CustomLastGroup As String
        Get
            Return _customlastgroup
        End Get
        Set(value As String)
            If _customlastgroup <> value Then
                _customlastgroup = value
                NotifyPropertyChanged("CustomLastGroup")
                Recompute()
            End If
        End Set
    End Property

    Private _customsurfaceinterval As Double = 0
    ''' <summary>
    ''' Minutes since the last dive surfaced, used when DataSource is Custom.
    ''' </summary>
    Public Property CustomSurfaceInterval As Double
        Get
            Return _customsurfaceinterval
        End Get
        Set(value As Double)
            If _customsurfaceinterval <> value Then
                _customsurfaceinterval = value
                NotifyPropertyChanged("CustomSurfaceInterval")
                Recompute()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes the preset's inputs (when there is one) and the last dive and start time of the dive
    ''' planned; computes nothing.
    ''' </summary>
    Friend Sub ApplyNewInputs(preset As ScheduleModifier_Repetitive, lastdive As RepetitiveDiveData, divestarted As Date)
        If preset IsNot Nothing Then
            _isenabled = preset.IsEnabled
            _datasource = preset.DataSource
            _customlastgroup = preset.CustomLastGroup
            _customsurfaceinterval = preset.CustomSurfaceInterval
        End If
        lastdivedata = lastdive
        Me.divestarted = divestarted
    End Sub

    ''' <summary>
    ''' A changed input recomputes the editor from L0, which computes the modifiers first.
    ''' </summary>
    Private Sub Recompute()
        editor.UpdateOutputs_L0_FromTable()
    End Sub

#End Region
#Region " Outputs "

    ''' <summary>
    ''' The selected table takes repetitive dives into account (FamilyDetail.RepetitiveAccountedTables).
    ''' </summary>
    Public ReadOnly Property IsAccounted As Boolean
    Public ReadOnly Property LastGroup As String = ""
    Public ReadOnly Property SurfaceInterval As Double = Double.NaN

    ''' <summary>
    ''' DCIEM repetitive factor read for the last group and the surface interval.
    ''' </summary>
    Public ReadOnly Property LD_RepetitionFactorVal As Double = Double.NaN

    ''' <summary>
    ''' Norwegian group after the surface interval; "-" when the interval cleared the group.
    ''' </summary>
    Public ReadOnly Property AdjustedGroup As String = ""

    Public ReadOnly Property Penality As Double = Double.NaN
    Public ReadOnly Property EffectiveBottomTime As Double = Double.NaN
    Public ReadOnly Property DiveIsRepetitive As Boolean
    Public ReadOnly Property RepetitiveError As Boolean

    Private ReadOnly Property tablemanager As DecoTableManager
        Get
            Return editor.profile.DecoTableManager
        End Get
    End Property

    ''' <summary>
    ''' Reads what depends on the table alone: the last group, the surface interval and the
    ''' factor (DCIEM) or adjusted group (Norwegian).
    ''' </summary>
    Friend Sub ComputeOutputs_FromTable()
        _IsAccounted = _isenabled AndAlso tablemanager.FamilyDetail.RepetitiveAccountedTables.Contains(tablemanager.SelectedTable)

        If DataSource = RepetitiveDataSource.Custom Then
            _LastGroup = CustomLastGroup
            _SurfaceInterval = CustomSurfaceInterval
        ElseIf lastdivedata IsNot Nothing Then
            _LastGroup = lastdivedata.LastGroup
            Dim start As Date = divestarted
            If start = Nothing Then
                If TypeOf editor.profile Is Planning Then
                    start = DirectCast(editor.profile, Planning).StartTime
                Else
                    start = Now
                End If
            End If
            _SurfaceInterval = (start - lastdivedata.LastSurfaceReached).TotalMinutes
        Else
            _LastGroup = ""
            _SurfaceInterval = Double.NaN
        End If
        If _LastGroup Is Nothing Then _LastGroup = ""

        _LD_RepetitionFactorVal = Double.NaN
        _AdjustedGroup = ""
        If IsAccounted AndAlso Not String.IsNullOrWhiteSpace(LastGroup) Then
            Select Case tablemanager.Family
                Case TableFamily.DCIEM_Ft, TableFamily.DCIEM_M
                    Dim factor As String = ""
                    tablemanager.TableData_DCIEMRepetitive.GetFactor(LastGroup, SurfaceInterval, factor, _LD_RepetitionFactorVal)
                Case TableFamily.Norwegian
                    tablemanager.TableData_NorwegianRepetitive.GetAjustedGroup(LastGroup, SurfaceInterval, _AdjustedGroup)
            End Select
        End If

        NotifyPropertyChanged("IsAccounted")
        NotifyPropertyChanged("LastGroup")
        NotifyPropertyChanged("SurfaceInterval")
        NotifyPropertyChanged("LD_RepetitionFactorVal")
        NotifyPropertyChanged("AdjustedGroup")
    End Sub

    ''' <summary>
    ''' Penalty and effective bottom time of a dive at this table depth. A dive that is not
    ''' repetitive (off, table not accounted, no last group, or the interval cleared it) keeps its
    ''' bottom time. A last group that the repetitive table does not list is an error.
    ''' </summary>
    Friend Sub OutputUpdate_PenalityAndEBT(tabledepth As String, bottomtime As Double)
        _Penality = Double.NaN
        _EffectiveBottomTime = bottomtime
        _RepetitiveError = False

        If IsAccounted AndAlso Not String.IsNullOrWhiteSpace(LastGroup) Then
            Select Case tablemanager.Family
                Case TableFamily.DCIEM_Ft, TableFamily.DCIEM_M
                    If Not tablemanager.TableData_DCIEMRepetitive.groups.Contains(LastGroup) Then
                        ApplyError()
                    ElseIf Not Double.IsNaN(LD_RepetitionFactorVal) Then
                        _EffectiveBottomTime = bottomtime * LD_RepetitionFactorVal
                    End If
                Case TableFamily.Norwegian
                    If String.IsNullOrEmpty(AdjustedGroup) Then
                        ApplyError()
                    ElseIf AdjustedGroup <> "-" Then
                        tablemanager.TableData_NorwegianRepetitive.GetPenality(tabledepth, AdjustedGroup, _Penality)
                        If Double.IsNaN(Penality) Then
                            ApplyError()
                        Else
                            _EffectiveBottomTime = bottomtime + Penality
                        End If
                    End If
            End Select
        End If

        NotifyPropertyChanged("Penality")
        NotifyPropertyChanged("EffectiveBottomTime")
        NotifyPropertyChanged("RepetitiveError")
    End Sub

    Private Sub ApplyError()
        _EffectiveBottomTime = Double.NaN
        _RepetitiveError = True
    End Sub

    ''' <summary>
    ''' The dive is repetitive when the last dive still counts: a factor (DCIEM) or a penalty
    ''' (Norwegian) was found.
    ''' </summary>
    Friend Sub OutputUpdate_DiveIsRepetitive()
        _DiveIsRepetitive = Not RepetitiveError AndAlso (Not Double.IsNaN(LD_RepetitionFactorVal) OrElse Not Double.IsNaN(Penality))
        NotifyPropertyChanged("DiveIsRepetitive")
    End Sub

    Friend Sub ResetOutputs_L2()
        _Penality = Double.NaN
        _EffectiveBottomTime = Double.NaN
        _DiveIsRepetitive = False
        _RepetitiveError = False
        NotifyPropertyChanged("Penality")
        NotifyPropertyChanged("EffectiveBottomTime")
        NotifyPropertyChanged("DiveIsRepetitive")
        NotifyPropertyChanged("RepetitiveError")
    End Sub

#End Region
#Region " Xml "

    ''' <summary>
    ''' Saves the inputs; the last dive record and start time come from the dive.
    ''' </summary>
    Friend Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement
        Dim node As XmlElement = xmlDoc.CreateElement(nodename)
        XmlUtilities.AppendChild(xmlDoc, node, IsEnabled, "IsEnabled")
        XmlUtilities.AppendChild(xmlDoc, node, CInt(DataSource), "DataSource")
        XmlUtilities.AppendChild(xmlDoc, node, CustomLastGroup, "CustomLastGroup")
        XmlUtilities.AppendChild(xmlDoc, node, CustomSurfaceInterval, "CustomSurfaceInterval")
        Return node
    End Function

    Friend Sub LoadFromXmlNode(node As XmlNode)
        Dim element As XmlElement = node
        _isenabled = XmlUtilities.LoadElement_Boolean(element, "IsEnabled", False)
        _datasource = CType(XmlUtilities.LoadElement_Integer(element, "DataSource", CInt(RepetitiveDataSource.FromData)), RepetitiveDataSource)
        _customlastgroup = XmlUtilities.LoadElement_String(element, "CustomLastGroup", "")
        _customsurfaceinterval = XmlUtilities.LoadElement_Double(element, "CustomSurfaceInterval", 0)
    End Sub

#End Region
End Class
