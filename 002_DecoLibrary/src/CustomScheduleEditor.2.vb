Imports System.ComponentModel
Imports System.Xml
Imports DataStorageLibrary

Public Class CustomScheduleEditor
    Inherits ObservableObject
    Implements IXmlObject
    Public Event ScheduleComputed As EventHandler

#Region "Parent data linkers"
    Friend ReadOnly Property parent As DiveProfile
    Private ReadOnly Property decotablemanager As DecoTableManager
        Get
            Return parent.DecoTableManager
        End Get
    End Property

    Private ReadOnly Property divingtabledata As DecoTableData
        Get
            Return parent.DecoTableManager.DivingTableData
        End Get
    End Property
#End Region

    Private _customdepthindex As Integer = 0 ' Index of the input depth, if dropdown selection is used. You must use depth index and bottom time index when applying input from other profile.
    Public Property CustomDepthIndex As Integer
        Get
            Return _customdepthindex
        End Get
        Set(value As Integer)
            ' The recompute only runs when the index actually changes, so setting the same index
            ' again does not refresh the schedule or raise ScheduleComputed.
            If _customdepthindex <> value Then
                _customdepthindex = value
                UpdateOutputSchedule_FromDepth()
                Me.NotifyPropertyChanged("CustomDepthIndex")
            End If
        End Set
    End Property

    Private _custombottomtimeindex As Integer = 0 ' Index of the input bottom time, if dropdown selection is used. You must use depth index and bottom time index when applying input from other profile.
    Public Property CustomBottomTimeIndex As Integer
        Get
            Return _custombottomtimeindex
        End Get
        Set(value As Integer)
            If _custombottomtimeindex <> value Then
                _custombottomtimeindex = value
                UpdateOutputSchedule_FromBottomTime()
                Me.NotifyPropertyChanged("CustomBottomTimeIndex")
            End If
        End Set
    End Property

    'Liste aggiornate delle bt calcolate da tabelle
    Private _tablevalue_bottomtimes As New List(Of String)
    Public ReadOnly Property TableValue_BottomTimes As ObjectModel.ReadOnlyCollection(Of String)
        Get
            Return _tablevalue_bottomtimes.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property TableValue_Depths As ObjectModel.ReadOnlyCollection(Of String)
        Get
            If divingtabledata Is Nothing OrElse divingtabledata.Depthlist Is Nothing OrElse divingtabledata.Depthlist.Count = 0 Then
                Return New List(Of String)().AsReadOnly 'readonly memberwrapper
            Else
                Return divingtabledata.Depthlist
            End If
        End Get
    End Property

    Public ReadOnly Property DecoSchedule As New DecoSchedule

    Public Sub New(parentprofile As DiveProfile)
        parent = parentprofile
    End Sub

    Friend Sub ApplyNewInputs(preset As CustomScheduleEditor) 'Applica input da una tabella verso un'altra, utilizzato in fase di switch tra tabelle diverse (ad esempio, applicando ru rull voluto).
        ' This writes the backing fields directly, with no recompute and no change notification.
        ' The caller must run UpdateOutputSchedule_FromDepth afterwards, or the schedule stays on
        ' the old selection.
        _customdepthindex = preset.CustomDepthIndex
        _custombottomtimeindex = preset.CustomBottomTimeIndex
    End Sub

    'Metodi "principali" dell'editor: calcolo tabelle
    Public Sub InitOutputSchedule(tabledepth As String, tablebt As String)
        'All'avvio del programma, tenta un primo calcolo della tabella in base ai parametri di default, onde eviare crash per deferenziazione di oggetti Nothing o mancanza di dati
        If decotablemanager.Family < TableFamily.None AndAlso divingtabledata.Depthlist.Count > 0 AndAlso divingtabledata.Depthlist.Contains(tabledepth) Then
            _customdepthindex = divingtabledata.Depthlist.IndexOf(tabledepth)
            NotifyPropertyChanged("CustomDepthIndex")

            DecoSchedule.TableDepth = divingtabledata.Depthlist(CustomDepthIndex)
            DecoSchedule.TableDepthVal = DecoStringUtilities.StringToDouble(DecoSchedule.TableDepth)

            ' A new list replaces the field, so read-only wrappers handed out earlier still show
            ' the old list. The notification makes bindings fetch the new one.
            _tablevalue_bottomtimes = divingtabledata.GetListOfBottomTimes(DecoSchedule.TableDepth)

            NotifyPropertyChanged("TableValue_BottomTimes")

            'Carica bottom time, solo dopo averle trovato.
            If TableValue_BottomTimes.Count > 0 Then
                _custombottomtimeindex = 0
                ' A bottom time not found at this depth falls back to the first entry.
                If TableValue_BottomTimes.Contains(tablebt) Then _custombottomtimeindex = TableValue_BottomTimes.IndexOf(tablebt)
                NotifyPropertyChanged("CustomBottomTimeIndex")

                DecoSchedule.TableBottomTime = TableValue_BottomTimes(CustomBottomTimeIndex)
                DecoSchedule.TableBottomTimeVal = DecoStringUtilities.StringToDouble(DecoSchedule.TableBottomTime)


                'Ottiene i valori di TTS, Gruppo, Restricted, No D. LLimit
                DecoSchedule.NoDLimit1 = divingtabledata.GetNoDLimit(DecoSchedule.TableDepth, 0)
                ' Only the first no-decompression limit is filled here, and NaN marks the second
                ' as absent.
                DecoSchedule.NoDLimit2 = Double.NaN

                Dim tabledivedata As DataRow = divingtabledata.GetWaterSchedule(DecoSchedule.TableDepth, DecoSchedule.TableBottomTime) ' output, serve dopo, ma ne avra bisogno decodatalist per capire le successive decos.


                DecoSchedule.RepetitionGroup = divingtabledata.GetScheduleGroup(tabledivedata)

                Dim restr As DecoTableData.ScheduleRestrictions = divingtabledata.GetRestrictions(tabledivedata)
                DecoSchedule.BottomTimeRestriction = restr.BottomTimeRestriction
                DecoSchedule.ShouldBeAvoided = restr.ShouldBeAvoided

                Dim tablesurfacedata As DataRow = divingtabledata.GetSurfaceSchedule(DecoSchedule.TableDepth, DecoSchedule.TableBottomTime)

                'Carica le decosteps in maniera semplice
                divingtabledata.GetDecoSteps(DecoSchedule.Steps, tabledivedata, tablesurfacedata, parent.ScheduleEditor.IncludeSafetyStop, parent.ScheduleEditor.AddSurfaceStop, decotablemanager, False, DecoSchedule.TableDepthVal)

                If (decotablemanager.Family = TableFamily.Norwegian) Then
                    Dim totaldecotime As Double = 0 ' minuti
                    If DecoSchedule.Decompression Then
                        For Each i As DecoStep In DecoSchedule.Steps
                            totaldecotime += i.Time
                        Next
                    End If
                    DecoSchedule.IsStrenuous = (DecoSchedule.TableDepthVal > 30) Or (totaldecotime > 15)
                Else DecoSchedule.IsStrenuous = False
                End If


                'Aggiorna UI
                DecoSchedule.NotifyDecoStepsChange()

            End If
        End If
    End Sub

    Public Sub UpdateOutputSchedule_FromDepth() 'Core algorithm of this program. Updates output from input.
        ' Families ordered at or after None skip the table lookup, and the schedule is reset
        ' instead.
        If decotablemanager.Family < TableFamily.None Then
            ' An out-of-range index is set to 0 through the field, so the property setter and its
            ' recompute do not run again.
            If CustomDepthIndex < 0 Or CustomDepthIndex > (TableValue_Depths.Count - 1) Then
                _customdepthindex = 0
                NotifyPropertyChanged("CustomDepthIndex")
            End If

            'Carica depth come stringa e ottiene lista di bt
            If divingtabledata.Depthlist.Count > 0 Then
                DecoSchedule.TableDepth = divingtabledata.Depthlist(CustomDepthIndex)
            Else DecoSchedule.TableDepth = 0
            End If
            DecoSchedule.TableDepthVal = DecoStringUtilities.StringToDouble(DecoSchedule.TableDepth)

            ' The bottom-time list is replaced before the bottom-time step runs, so the old index
            ' is checked against the new depth's list. For example, index 5 with only 3 times at
            ' the new depth falls back to 0.
            _tablevalue_bottomtimes = divingtabledata.GetListOfBottomTimes(DecoSchedule.TableDepth)

            NotifyPropertyChanged("TableValue_BottomTimes")
            UpdateOutputSchedule_FromBottomTime()
        Else
            DecoSchedule.ResetDecoSchedule(True)
            RaiseEvent ScheduleComputed(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' ScheduleComputed is raised once on every call, whichever branch runs. The depth path relies
    ''' on this and does not raise the event itself.
    ''' </summary>
    Friend Sub UpdateOutputSchedule_FromBottomTime() 'Tentativo per fix caricamenti duplicati (roba strana). 1652 - 1685
        If (decotablemanager.Family < TableFamily.None) Then
            If (CustomBottomTimeIndex < 0) Or (CustomBottomTimeIndex > (TableValue_BottomTimes.Count - 1)) Then
                _custombottomtimeindex = 0
                NotifyPropertyChanged("CustomBottomTimeIndex")
            End If

            'Carica bt come stringa
            If TableValue_BottomTimes.Count > 0 Then
                DecoSchedule.TableBottomTime = TableValue_BottomTimes(CustomBottomTimeIndex)
            Else DecoSchedule.TableBottomTime = 0
            End If
            DecoSchedule.TableBottomTimeVal = DecoStringUtilities.StringToDouble(DecoSchedule.TableBottomTime)
            'Ottiene i valori di TTS, Gruppo, Restricted, No D. LLimit
            DecoSchedule.NoDLimit1 = divingtabledata.GetNoDLimit(DecoSchedule.TableDepth, 0)
            DecoSchedule.NoDLimit2 = Double.NaN

            Dim tabledivedata As DataRow = divingtabledata.GetWaterSchedule(DecoSchedule.TableDepth, DecoSchedule.TableBottomTime)

            DecoSchedule.RepetitionGroup = divingtabledata.GetScheduleGroup(tabledivedata)

            Dim restr As DecoTableData.ScheduleRestrictions = divingtabledata.GetRestrictions(tabledivedata)
            DecoSchedule.BottomTimeRestriction = restr.BottomTimeRestriction
            DecoSchedule.ShouldBeAvoided = restr.ShouldBeAvoided

            Dim tablesurfacedata As DataRow = divingtabledata.GetSurfaceSchedule(DecoSchedule.TableDepth, DecoSchedule.TableBottomTime)

            'Carica decoschedule

            divingtabledata.GetDecoSteps(DecoSchedule.Steps, tabledivedata, tablesurfacedata, parent.ScheduleEditor.IncludeSafetyStop, parent.ScheduleEditor.AddSurfaceStop, decotablemanager, False, DecoSchedule.TableDepthVal)

            ' On the Norwegian tables a dive is strenuous when the depth is over 30 or the summed
            ' stop time is over 15 minutes. For example, depth 27 with stops of 3, 6 and 9 minutes
            ' totals 18 and counts as strenuous.
            If (decotablemanager.Family = TableFamily.Norwegian) Then
                Dim totaldecotime As Double = 0 ' minuti
                ' Stop times are summed only for decompression dives, so otherwise only the depth
                ' test applies.
                If DecoSchedule.Decompression Then
                    For Each i As DecoStep In DecoSchedule.Steps
                        totaldecotime += i.Time
                    Next
                End If
                If (DecoSchedule.TableDepthVal > 30) Or (totaldecotime > 15) Then
                    DecoSchedule.IsStrenuous = True
                Else DecoSchedule.IsStrenuous = False
                End If
            Else DecoSchedule.IsStrenuous = False
            End If

            'Carica dati nella proprietà DecoSchedule, che viene poi letta dal resto del programma, per essere posta nelle tabelle.

            'Aggiorna UI
            DecoSchedule.NotifyDecoStepsChange()
        Else
            DecoSchedule.ResetDecoSchedule(True)
        End If
        RaiseEvent ScheduleComputed(Me, Nothing)
    End Sub

#Region "XML IO"
    Friend ReadOnly Property XmlLoadingFailed As Boolean Implements IXmlObject.XmlLoadingFailed
    Friend Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements IXmlObject.CreateXmlNode
        Dim node As XmlElement = xmlDoc.CreateElement(nodename)

        ' Only the two indices are saved, not the depth or bottom-time strings. After loading,
        ' they select whatever entries sit at those positions in the table loaded then.
        XmlUtilities.AppendChild(xmlDoc, node, CustomDepthIndex, "CustomDepthIndex")
        XmlUtilities.AppendChild(xmlDoc, node, CustomBottomTimeIndex, "CustomBottomTimeIndex")

        Return node
    End Function

    Friend Sub LoadFromXmlNode(node As XmlNode) Implements IXmlObject.LoadFromXmlNode
        ' The flag is reset on every load. A Nothing node sets it and leaves both indices
        ' unchanged.
        _XmlLoadingFailed = False
        If node Is Nothing Then
            _XmlLoadingFailed = True
            Exit Sub
        End If

        ' Indices are restored without a recompute or notification, and a missing element falls
        ' back to 0. They are checked against the current lists only at the next update.
        _customdepthindex = XmlUtilities.LoadElement_Integer(node, "CustomDepthIndex", 0)
        _custombottomtimeindex = XmlUtilities.LoadElement_Integer(node, "CustomBottomTimeIndex", 0)

    End Sub
#End Region
End Class
