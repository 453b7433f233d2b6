' Loads decompression tables stored as XML text in the project resources into DataSets and answers
' dive-planning lookups against them. DecoTableData holds a water table and a surface table for
' one table family. Its constructor builds an ascending depth list. GetScheduleDepth and
' GetScheduleBottomTime round a dive up to the table's own key strings, and GetWaterSchedule and
' GetSurfaceSchedule fetch the matching rows. GetDecoSteps then turns those rows into an ordered
' DecoStep list by parsing column headers. DecoTableData_DCIEMRepetitive reads a separate
' repetitive table: it maps a previous group and surface interval to a factor, and a depth and
' factor to a no-decompression limit.
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
''' <summary>
''' If the constructor's load fails, the tables stay Nothing or half filled. Most lookups below then
''' fall back to empty strings, NaN or Nothing instead of throwing.
''' </summary>
Friend Class DecoTableData

    Private name As String
    ''' <summary>
    ''' First water-table column that holds a deco step time. Earlier columns are key data and are
    ''' never turned into steps. GetNoD also requires at least this many columns.
    ''' </summary>
    Private waterdecostepstartindex As Integer

    Private dataset1 As DataSet
    Private table_water As DataTable
    Private table_surface As DataTable

    ''' <summary>
    ''' Distinct depth strings, kept exactly as written in the table and in ascending order. Stays
    ''' Nothing if loading fails before the depth loop.
    ''' </summary>
    Private _depthlist As List(Of String)
    ''' <summary>
    ''' Callers get a read-only view. They get an empty list instead of Nothing when no depths were
    ''' built, so GetScheduleDepth simply reports out of range.
    ''' </summary>
    Friend ReadOnly Property Depthlist As ReadOnlyCollection(Of String)
        Get
            If Me._depthlist IsNot Nothing Then
                Return Me._depthlist.AsReadOnly
            Else
                Return New List(Of String)().AsReadOnly
            End If
        End Get
    End Property

    ''' <summary>
    ''' Filled by GetRestrictions from the markers in a row's Exceptions column.
    ''' </summary>
    Public Structure ScheduleRestrictions
        Friend ShouldBeAvoided As Boolean
        Friend BottomTimeRestriction As Boolean
    End Structure

#Region "Initialize"

    ''' <summary>
    ''' filename is the resource key of the table XML. family only moves the first deco step column:
    ''' one column later for Norwegian tables.
    ''' </summary>
    Friend Sub New(ByVal filename As String, ByVal family As TableFamily)

        name = filename
        If family = TableFamily.Norwegian Then
            waterdecostepstartindex = 4
        Else
            waterdecostepstartindex = 3
        End If

        Try
            ' A missing resource gives Nothing, and StringReader then throws
            ' ArgumentNullException, which lands in the Catch below.
            Dim mystring As String = CType(My.Resources.ResourceManager.GetObject(name), String)
            Dim stringreader As New StringReader(mystring)
            dataset1 = New DataSet()
            dataset1.ReadXml(stringreader, System.Data.XmlReadMode.InferTypedSchema)

            ' Table order in the XML matters: the first table is used as water schedules and the
            ' second as surface schedules.
            table_water = dataset1.Tables(0)
            table_surface = dataset1.Tables(1)

            Dim previousdepthval As Double = 0
            Dim currentdepthval As Double
            Dim currentdepthstr As String

            ' A depth is added only when strictly greater than the last one kept. The repeated
            ' depth of each bottom-time row therefore collapses to one entry, and the rows must
            ' already be sorted. For example, 9, 9, 12, 12, Unlimited gives "9", "12",
            ' "Unlimited"; a shallower depth after a deeper one would be dropped.
            Me._depthlist = New List(Of String)

            'get list of depths
            For Each row As DataRow In Me.table_water.Rows
                currentdepthstr = CType(row.Item("Depth"), String)
                If currentdepthstr = "Unlimited" Then
                    currentdepthval = Double.PositiveInfinity
                Else
                    currentdepthval = DecoStringUtilities.StringToDouble(currentdepthstr)
                End If
                If currentdepthval > previousdepthval Then
                    Me._depthlist.Add(currentdepthstr)
                    previousdepthval = currentdepthval
                End If
            Next
        Catch ex As Exception
            ' Fields assigned before the failure keep their values, so the object may be only
            ' partly loaded.
            ShowLoadError("Unable to load DecoTable from DecoLibrary.DecoTable")
        End Try

    End Sub

    ''' <summary>
    ''' The WPF message of a failed table load, in a method of its own so that the constructors
    ''' that catch the failure also compile where WPF is absent (Mono): there the call throws.
    ''' </summary>
    Friend Shared Sub ShowLoadError(message As String)
        MessageBox.Show(message)
    End Sub

#End Region

#Region "Get Schedules"

    ''' <summary>
    ''' Both keys must equal the table text exactly, as returned in resultstr by GetScheduleDepth
    ''' and GetScheduleBottomTime. Returns the first matching row, or Nothing when none matches or
    ''' the table is not loaded.
    ''' </summary>
    Friend Function GetWaterSchedule(ByVal tabledepth As String, ByVal tablebottomtime As String) As DataRow

        Dim result As DataRow = Nothing

        Try
            result = Me.table_water.Select("Depth = '" & tabledepth & "' AND BottomTime = '" & tablebottomtime & "'").FirstOrDefault
        Catch ex As Exception
            result = Nothing
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Uses the same keys as GetWaterSchedule, so both calls fetch the two halves of one dive's
    ''' schedule.
    ''' </summary>
    Friend Function GetSurfaceSchedule(ByVal tabledepth As String, ByVal tablebottomtime As String) As DataRow

        Dim result As DataRow = Nothing

        Try
            result = Me.table_surface.Select("Depth = '" & tabledepth & "' AND BottomTime = '" & tablebottomtime & "'").FirstOrDefault
        Catch ex As Exception
            result = Nothing
        End Try

        Return result

    End Function

#End Region

#Region "Get Depths and Bottom Time Values"

    ''' <summary>
    ''' Rounds the depth up to the first listed depth at or above it, then moves a further
    ''' `increments` entries deeper. resultinferiorvalue ends on the entry just before the chosen
    ''' one. With depths 9, 12, 15 and a depth of 10: increments 0 gives "12" with inferior 9, and
    ''' increments 1 gives "15" with inferior 12.
    ''' </summary>
    Friend Sub GetScheduleDepth(ByVal equivalentairdepth As Double,
                          ByVal increments As Integer,
                          ByRef resultstr As String,
                          ByRef resultval As Double,
                          ByRef resultoutofrange As Boolean,
                          Optional ByRef resultinferiorvalue As Double = Double.NaN) 'rounds-up to nearest value in list

        Try

            Dim incrementcounter As Integer = 0

            For Each strval As String In Me.Depthlist

                Dim temp As Double = DecoStringUtilities.StringToDouble(strval)

                ' "Unlimited" ends the search at once, ignoring any increments still to skip.
                ' resultinferiorvalue keeps the previous depth.
                If strval = "Unlimited" Then
                    resultstr = strval
                    resultval = Double.PositiveInfinity
                    resultoutofrange = False
                    Exit Sub
                ElseIf temp >= equivalentairdepth Then
                    ' Each skipped entry becomes the new inferior value, so the final inferior is
                    ' the entry right before the chosen one.
                    If increments > incrementcounter Then
                        incrementcounter += 1
                        resultinferiorvalue = temp
                    Else
                        resultstr = strval
                        resultval = temp
                        resultoutofrange = False
                        Exit Sub
                    End If
                Else
                    resultinferiorvalue = temp
                End If

            Next

        Catch ex As Exception
            'in case error occurs, proceed to out of range and return empty string and NAN value
        End Try

        ' Reached when every depth is shallower, when increments runs past the end of the list, or
        ' on error. All four outputs are then reset together.
        resultstr = ""
        resultval = Double.NaN
        resultoutofrange = True
        resultinferiorvalue = Double.NaN

    End Sub

    ''' <summary>
    ''' Same rounding as GetScheduleDepth, applied to the bottom times of one depth in row order.
    ''' tabledepth must match the table's Depth text exactly.
    ''' </summary>
    Friend Sub GetScheduleBottomTime(ByVal tabledepth As String,
                               ByVal bottomtime As Double,
                              ByVal increments As Integer,
                              ByRef resultstr As String,
                              ByRef resultval As Double,
                              ByRef resultoutofrange As Boolean,
                              Optional ByRef resultinferiorvalue As Double = Double.NaN)

        Try

            Dim btlist As List(Of String) = Me.GetListOfBottomTimes(tabledepth)
            Dim incrementcounter As Integer = 0

            For Each strval As String In btlist

                Dim temp As Double = DecoStringUtilities.StringToDouble(strval)

                If strval = "Unlimited" Then
                    resultstr = strval
                    resultval = Double.PositiveInfinity
                    resultoutofrange = False
                    Exit Sub
                ElseIf temp >= bottomtime Then
                    If increments > incrementcounter Then
                        incrementcounter += 1
                        resultinferiorvalue = temp
                    Else
                        resultstr = strval
                        resultval = temp
                        resultoutofrange = False
                        Exit Sub
                    End If
                Else
                    resultinferiorvalue = temp
                End If

            Next

        Catch ex As Exception
            'in case error occurs, proceed to out of range and return empty string and NAN value
        End Try

        resultstr = ""
        resultval = Double.NaN
        resultoutofrange = True
        resultinferiorvalue = Double.NaN

    End Sub

    ''' <summary>
    ''' Returns the BottomTime strings of every row whose Depth text equals tabledepth, in table row
    ''' order. Returns an empty list for a blank depth, an unloaded table or missing columns.
    ''' </summary>
    Friend Function GetListOfBottomTimes(ByVal tabledepth As String) As List(Of String)

        Dim result As New List(Of String)

        If String.IsNullOrWhiteSpace(tabledepth) Then
            Return result
        End If

        If Me.table_water IsNot Nothing AndAlso Me.table_water.Columns.Count >= 2 Then
            If Me.table_water.Columns.Contains("Depth") _
                 AndAlso Me.table_water.Columns.Contains("BottomTime") Then
                For Each dr As DataRow In Me.table_water.Rows
                    ' Compares the cell Object with the String through late binding. The depth
                    ' list and this comparison both rely on the table's original text.
                    If dr.Item("Depth") = tabledepth Then
                        result.Add(CType(dr.Item("BottomTime"), String))
                    End If
                Next
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns the bottom time of the row at this depth whose RepGroup equals group. Failing that,
    ''' it returns the first row at that depth whose group sorts at or after it, ignoring case. With
    ''' groups A, C and E and a request for "B", the row with group C is used.
    ''' </summary>
    Friend Function GetScheduleBottomTimeValFromGroup(ByVal tabledepth As String, ByVal group As String) As Double

        Dim resultstr As String = ""

        Dim row As DataRow

        Try

            row = Me.table_water.Select("Depth = '" & tabledepth & "' AND RepGroup = '" & group & "'").FirstOrDefault

            If row IsNot Nothing Then
                resultstr = CType(row.Item("BottomTime"), String)
                GetScheduleBottomTimeValFromGroup = DecoStringUtilities.StringToDouble(resultstr)
                Exit Function
            Else

                ' The fallback scans rows in table order, so it relies on groups rising with
                ' bottom time within each depth.
                Dim groupcomparison As String = group.ToLower

                For Each searchrow As DataRow In Me.table_water.Rows

                    If searchrow.Item("Depth") = tabledepth Then
                        If String.Compare(searchrow.Item("RepGroup").ToString.ToLower, groupcomparison, StringComparison.Ordinal) >= 0 Then
                            'thanks to Z letter for helping me save code with this condition
                            resultstr = CType(searchrow.Item("BottomTime"), String)
                            GetScheduleBottomTimeValFromGroup = DecoStringUtilities.StringToDouble(resultstr)
                            Exit Function
                        End If
                    End If

                Next searchrow
            End If

        Catch ex As Exception
            resultstr = ""
        End Try

        ' Reached when no row at the depth has a group at or after the requested one, or on error.
        ' The empty string is then handed to StringToDouble.
        GetScheduleBottomTimeValFromGroup = DecoStringUtilities.StringToDouble(resultstr)

    End Function

    ''' <summary>
    ''' Converts GetNoD's string into a number: "Unlimited" becomes positive infinity, and an empty
    ''' result or a blank depth becomes NaN.
    ''' </summary>
    Friend Function GetNoDLimit(ByVal tabledepth As String, ByVal increments As Integer) As Double

        If String.IsNullOrWhiteSpace(tabledepth) Then
            Return Double.NaN
        End If

        Dim nodstr As String = Me.GetNoD(tabledepth, increments)

        If nodstr = "Unlimited" Then
            Return Double.PositiveInfinity
        ElseIf String.IsNullOrWhiteSpace(nodstr) Then
            Return Double.NaN
        Else
            Return DecoStringUtilities.StringToDouble(nodstr)
        End If

    End Function

    ''' <summary>
    ''' Walks the rows at one depth in order and records the bottom times of rows whose deco columns
    ''' show no positive stop. At the first row that needs a stop, it returns a recorded time,
    ''' stepping back `increments` rows from the last no-stop row. For times 100, 150, 200 with no
    ''' stop and 250 with a stop: increments 0 gives "200", increments 1 gives "150", and increments
    ''' 3 gives "".
    ''' </summary>
    Private Function GetNoD(ByVal tabledepth As String, ByVal increments As Integer) As String

        'get par/table data
        Dim result As String = ""

        Dim bottomtimehistory As New List(Of String)

        ' Guards against tables with fewer columns than this family's key columns.
        If Me.table_water IsNot Nothing AndAlso Me.table_water.Columns.Count >= Me.waterdecostepstartindex Then
            ' <- statement is important in case different versions of tables are being used
            If Me.table_water.Columns.Contains("Depth") _
                     AndAlso Me.table_water.Columns.Contains("BottomTime") Then
                For Each dr As DataRow In Me.table_water.Rows
                    If dr.Item("Depth") = tabledepth Then
                        result = CType(dr.Item("BottomTime"), String)

                        ' Travel columns hold ascent times, not stops, so they never make a row
                        ' count as requiring decompression.
                        For y As Integer = Me.waterdecostepstartindex To (Me.table_water.Columns.Count - 1)
                            'check for non travel-time column and positive step value
                            If Not Me.table_water.Columns.Item(y).ColumnName.Contains("Travel") _
                                AndAlso Not dr.IsNull(y) _
                                AndAlso DecoStringUtilities.StringToDouble(CType(dr.Item(y), String)) > 0 Then

                                ' An empty history means even the shortest bottom time needs a
                                ' stop. That case, and a step back past the start of the history,
                                ' both return "".
                                If bottomtimehistory.Count = 0 OrElse bottomtimehistory.Count <= increments Then
                                    result = ""
                                Else
                                    Dim index As Integer = bottomtimehistory.Count - 1 - increments
                                    result = bottomtimehistory.Item(index)
                                End If
                                Return result
                            End If
                        Next

                        'if a positive step value is not found yet
                        'add previous result to bottomtimehistory
                        bottomtimehistory.Add(result)
                    End If
                Next
            End If
        End If

        ' If no row at the depth ever needs a stop, this is the last row's bottom time and
        ' increments has no effect. If no row matches, it is "".
        GetNoD = result

    End Function

    ''' <summary>
    ''' Returns the RepGroup of the row matching both key strings exactly, or "" when there is no
    ''' such row or on error.
    ''' </summary>
    Friend Function GetScheduleGroup(ByVal tabledepth As String, ByVal tablebottomtime As String) As String

        Dim result As String = ""

        Try
            Dim row As DataRow
            row = Me.table_water.Select("Depth = '" & tabledepth &
                                        "' AND BottomTime = '" & tablebottomtime & "'").FirstOrDefault
            If row IsNot Nothing Then
                result = CType(row.Item("RepGroup"), String)
            End If
        Catch ex As Exception
            result = ""
        End Try

        Return result

    End Function

    ''' <summary>
    ''' The Try also catches a DBNull or otherwise non-convertible RepGroup. The GoTo sends that
    ''' case to the same "" result as a Nothing row.
    ''' </summary>
    Friend Function GetScheduleGroup(ByVal dr As DataRow) As String

        Dim result As String

        If dr IsNot Nothing Then
            Try
                result = CType(dr.Item("RepGroup"), String)
            Catch ex As Exception
                GoTo free
            End Try
            Return result
        End If
free:
        Return ""

    End Function

    Friend Function GetRestrictions(ByVal dr As DataRow) As ScheduleRestrictions
        Dim result As New ScheduleRestrictions

        If dr IsNot Nothing Then

            Dim exceptionstring As String = String.Empty

            If dr.Table.Columns.Contains("Exceptions") Then
                Dim value As Object = dr.Item("Exceptions")
                If Not value Is DBNull.Value Then
                    exceptionstring = CStr(value)
                End If
            End If

            If Not String.IsNullOrWhiteSpace(exceptionstring) Then
                If exceptionstring.Contains("/") Then
                    result.BottomTimeRestriction = True
                Else
                    result.BottomTimeRestriction = False
                End If
                If exceptionstring.Contains("*") Then
                    result.ShouldBeAvoided = True
                Else
                    result.ShouldBeAvoided = False
                End If

                Return result
            End If

        End If

        result.BottomTimeRestriction = False
        result.ShouldBeAvoided = False

        Return result

    End Function

#End Region

#Region "Get DecoSteps"

    ''' <summary>
    ''' Clears and refills the caller's list in this order: water steps, an optional safety stop,
    ''' surface steps with optional O2 stops, and finally a move to the surface. tabledepthval is
    ''' only used to time the travel to a safety stop when the water schedule has no steps.
    ''' </summary>
    Friend Sub GetDecoSteps(ByVal steplist As List(Of DecoStep),
                            ByVal waterschedulerow As DataRow, ByVal surfaceschedulerow As DataRow,
                            ByVal safetystop As Boolean, surfacestop As Boolean,
                            ByVal tablemanager As DecoTableManager,
                            ByVal multilevel As Boolean, ByVal tabledepthval As Double)

        steplist.Clear()

        'water deco steps
        Try
            Dim result As List(Of DecoStep) = Me.GetWaterDecoSteps(waterschedulerow)
            For Each st As DecoStep In result
                steplist.Add(st)
            Next
        Catch ex As Exception
            ' Water-step failures reach the caller, by which point steplist has already been
            ' cleared.
            Throw
        End Try

        'safety stop
        If safetystop Then

            Dim sstime As Double
            Dim tablesstime As Double
            Dim ssstep As DecoStep

            ' Multilevel dives take the family's second safety stop time; other dives take the
            ' first.
            If multilevel Then
                tablesstime = tablemanager.FamilyDetail.SafetyStopTime2()
            Else
                tablesstime = tablemanager.FamilyDetail.SafetyStopTime1()
            End If

            ' With no water steps, a travel step is added from the table depth to the stop depth.
            ' Its time is the depth difference divided by the water ascent speed; for example, 18
            ' to 6 at 9 gives 1.33. The safety stop follows.
            If steplist.Count = 0 Then
                sstime = (tabledepthval - tablemanager.FamilyDetail.SafetyStopDepth) / tablemanager.FamilyDetail.WaterAscentSpeed
                ssstep = New DecoStep("Travel", tablemanager.FamilyDetail.SafetyStopDepth, sstime, "", False)
                steplist.Add(ssstep)
                ssstep = New DecoStep("Safety Stop", tablemanager.FamilyDetail.SafetyStopDepth, tablesstime, "", False)
                steplist.Add(ssstep)
            ElseIf steplist.Count = 1 Then

                ' A single travel step is retargeted to the stop depth. Its time is cut by the
                ' time it would take to ascend the stop depth; for example, 2.0 − 5/10 = 1.5. With
                ' two or more water steps, or a single non-travel step, no safety stop is added.
                If steplist.First.Name.ToLower.Contains("travel") Then
                    sstime = steplist.First.Time - tablemanager.FamilyDetail.SafetyStopDepth / tablemanager.FamilyDetail.WaterAscentSpeed
                    steplist.First.SetDepthAndTime(tablemanager.FamilyDetail.SafetyStopDepth, sstime)
                    ssstep = New DecoStep("Safety Stop", tablemanager.FamilyDetail.SafetyStopDepth, tablesstime, "", False)
                    steplist.Add(ssstep)
                End If

            End If

        End If

        'surface deco steps
        Try
            Dim result As List(Of DecoStep) = Me.GetSurfaceDecoSteps(surfaceschedulerow)

            If result.Count > 0 Then

                For Each st As DecoStep In result
                    steplist.Add(st)
                Next

                ' Both flags must hold: the caller's request and the manager's permission.
                If surfacestop And tablemanager.SurfaceStopAllowed Then

                    Dim travelstep As DecoStep = Nothing
                    ' A trailing travel or move step is held back so that the added stops come
                    ' before it. It is re-added after them.
                    If steplist.Last.Name.ToLower.Contains("travel") Or steplist.Last.Name.ToLower.Contains("move") Then
                        travelstep = steplist.Last
                        steplist.Remove(travelstep)
                    End If

                    'o2 stop if needed
                    If result.Count > 2 Then
                        If travelstep IsNot Nothing Then
                            result.Remove(travelstep)
                        End If
                        If result.Item(result.Count - 1).Gas = "O2" And result.Item(result.Count - 2).Gas = "O2" Then
                            ' When the last two surface stops are both on O2, an extra 5-unit Air
                            ' stop at 12 is inserted before the 15-unit O2 stop.
                            Dim o2stop As New DecoStep("Stop", 12, 5, "Air", True)
                            steplist.Add(o2stop)
                        End If
                    End If

                    Dim o2surfstop As New DecoStep("Stop", 12, 15, "O2", True)
                    steplist.Add(o2surfstop)

                    If travelstep IsNot Nothing Then
                        steplist.Add(travelstep)
                    End If

                End If

            End If

        Catch ex As Exception

        End Try

        ' Time is depth divided by the chamber ascent speed for surface decompression steps, and
        ' by the water ascent speed otherwise. The gas and flag are copied from the last step, so
        ' a last stop at 12 with chamber speed 6 gives a 2-unit move on the same gas.
        If steplist.Count <> 0 AndAlso steplist.Last.Depth <> 0 Then
            Dim speedterm As Double
            If steplist.Last.SurfaceDecompression = True Then
                speedterm = steplist.Last.Depth / tablemanager.FamilyDetail.ChamberAscentSpeed
            Else
                speedterm = steplist.Last.Depth / tablemanager.FamilyDetail.WaterAscentSpeed
            End If
            Dim surfstep As New DecoStep("Move To Surface", 0, speedterm, steplist.Last.Gas, steplist.Last.SurfaceDecompression)
            steplist.Add(surfstep)
        End If

    End Sub

    ''' <summary>
    ''' Each water column from the family's start index is named kind_depth_gas. Every non-"0" cell
    ''' with such a header becomes a step, with Stop and Break names normalised. Columns whose
    ''' header has fewer than three parts are ignored.
    ''' </summary>
    Private Function GetWaterDecoSteps(ByVal schedrow As DataRow) As List(Of DecoStep)
        Dim result As New List(Of DecoStep)
        ' A row with two or fewer items has no step columns, so an empty list is returned.
        If Me.table_water Is Nothing Or schedrow Is Nothing OrElse schedrow.ItemArray.Count <= 2 Then
            Return result
        End If

        Dim firststep As Boolean = False

        For x As Integer = waterdecostepstartindex To schedrow.ItemArray.Count - 1
            If Not schedrow.Item(x).ToString = "0" Then
                Dim headerparts() As String = Me.table_water.Columns.Item(x).ColumnName.Split(New Char() {"_"c})
                If headerparts.Count >= 3 Then

                    Dim steptime As Double = DecoStringUtilities.StringToDouble(CType(schedrow.Item(x), String))

                    Dim st As String
                    st = headerparts(0)
                    If st.Contains("Stop") Then
                        st = "Stop"
                    ElseIf st.Contains("Break") Then
                        st = "Break"
                    End If

                    Dim nextstep As New DecoStep(st, 0, steptime, headerparts(2), False)

                    ' A "First" depth is only known once the next step appears, so that step's
                    ' depth is written back onto it. With "Stop_First_Air" and "Stop_9_Air" both
                    ' non-zero, both steps end up at 9. A "First" step with no later step keeps
                    ' depth 0.
                    If firststep Then
                        result.Last.SetDepth(DecoStringUtilities.StringToDouble(headerparts(1)))
                        firststep = False
                    End If

                    If headerparts(1) = "First" Then
                        firststep = True
                    Else
                        nextstep.SetDepth(DecoStringUtilities.StringToDouble(headerparts(1)))
                    End If
                    result.Add(nextstep)
                End If
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Surface columns start at index 2 and carry their depth directly in the header, so no
    ''' deferred "First" handling is needed here.
    ''' </summary>
    Private Function GetSurfaceDecoSteps(ByVal schedrow As DataRow) As List(Of DecoStep)
        Dim result As New List(Of DecoStep)
        If Me.table_surface Is Nothing Or schedrow Is Nothing OrElse schedrow.ItemArray.Count <= 2 Then
            Return result
        End If

        For x As Integer = 2 To schedrow.ItemArray.Count - 1
            If Not schedrow.Item(x).ToString = "0" Then
                Dim headerparts() As String = Me.table_surface.Columns.Item(x).ColumnName.Split(New Char() {"_"c})
                If headerparts.Count >= 3 Then

                    Dim steptime As Double = DecoStringUtilities.StringToDouble(CType(schedrow.Item(x), String))

                    Dim st As String
                    st = headerparts(0)
                    If st.Contains("Stop") Then
                        st = "Stop"
                    ElseIf st.Contains("Break") Then
                        st = "Break"
                    End If

                    ' Marking these steps as surface decompression makes GetDecoSteps use the
                    ' chamber ascent speed for the final move.
                    Dim nextstep As New DecoStep(st, DecoStringUtilities.StringToDouble(headerparts(1)), steptime, headerparts(2), True)

                    result.Add(nextstep)
                End If

            End If
        Next

        Return result
    End Function

#End Region

End Class
''' <summary>
''' Loads the repetitive-dive resource. The first table maps a previous group and surface interval
''' to a factor, and a second table maps depth and factor to a no-decompression limit.
''' </summary>
Friend Class DecoTableData_DCIEMRepetitive

    Private table_factors As DataTable
    Private table_nod As DataTable

    ''' <summary>
    ''' Group names in factor-table row order, filled by the constructor. The list stays empty if
    ''' loading fails.
    ''' </summary>
    Friend groups As New List(Of String)

    Friend Sub New(ByVal ft As Boolean)

        Try
            Dim mystring As String = My.Resources.DCIEM_Repetitive
            Dim stringreader As New StringReader(mystring)
            Dim dataset1 As New DataSet()
            dataset1.ReadXml(stringreader)

            Me.table_factors = dataset1.Tables(0)
            ' ft chooses which no-decompression table is used: Tables(1) when True and Tables(2)
            ' when False.
            If ft Then
                Me.table_nod = dataset1.Tables(1)
            Else
                Me.table_nod = dataset1.Tables(2)
            End If

            For Each row As DataRow In Me.table_factors.Rows
                Me.groups.Add(CType(row.Item("Group"), String))
            Next
        Catch ex As Exception
            DecoTableData.ShowLoadError("Unable to load RepetitiveTable from DecoLibrary.RepetitiveTable_Factor")
        End Try

    End Sub

    ''' <summary>
    ''' Finds the row of lastdivegroup and returns the factor from the first column whose time limit
    ''' is greater than the surface interval. Columns must therefore rise in time. A blank group, no
    ''' such column or an error gives "" and NaN.
    ''' </summary>
    Friend Sub GetFactor(ByVal lastdivegroup As String, ByVal surfaceinterval As Double,
                         ByRef resultstr As String, ByRef resultval As Double)

        If String.IsNullOrWhiteSpace(lastdivegroup) Then
            resultstr = ""
            resultval = Double.NaN
            Exit Sub
        End If

        Try
            For Each row As DataRow In Me.table_factors.Rows
                If row.Item("Group") = lastdivegroup Then
                    For x As Integer = 1 To Me.table_factors.Columns.Count - 1
                        Dim colhead As String = Me.table_factors.Columns(x).ColumnName
                        ' The header character before index 1 is skipped. The text up to "m" is
                        ' hours and the text after it is minutes, so a header like "h2m30" gives
                        ' 60*2+30 = 150. A header without "m" makes Substring throw, which ends in
                        ' the empty result.
                        Dim m As Integer = colhead.IndexOf("m")
                        Dim hourstr As String = colhead.Substring(1, m - 1)
                        Dim minutestr As String = colhead.Substring(m + 1)
                        Dim timelimit As Double = 60 * DecoStringUtilities.StringToDouble(hourstr) + DecoStringUtilities.StringToDouble(minutestr)
                        If Not timelimit = 0 Then
                            ' An interval exactly equal to a limit falls through to the next
                            ' column.
                            If surfaceinterval < timelimit Then
                                resultstr = CType(row.Item(x), String)
                                resultval = DecoStringUtilities.StringToDouble(resultstr)
                                Exit Sub
                            End If
                        End If
                    Next
                End If
            Next

        Catch ex As Exception

        End Try

        resultstr = ""
        resultval = Double.NaN

    End Sub

    ''' <summary>
    ''' Scans depth rows in table order and starts at the first whose depth is at or beyond
    ''' tabledepthval; with rows 9, 12, 15 and a depth of 10, the search starts at 12. Each column
    ''' header minus its first character is read as a factor, and the cell under the equal factor is
    ''' returned. NaN is returned when nothing matches.
    ''' </summary>
    Friend Sub GetNoDLimit(ByVal tabledepthval As Double, ByVal tablefactorval As Double, ByRef result As Double)

        If Double.IsNaN(tablefactorval) Then
            result = Double.NaN
            Exit Sub
        End If

        Try
            For Each row As DataRow In Me.table_nod.Rows
                ' If a chosen row has no matching factor column, the scan carries on into the
                ' following deeper rows.
                If DecoStringUtilities.StringToDouble(CType(row.Item("Depth"), String)) >= tabledepthval Then
                    For x As Integer = 1 To Me.table_nod.Columns.Count - 1
                        Dim colfactorstring As String = Me.table_nod.Columns.Item(x).ColumnName
                        Dim colfactorval As Double = DecoStringUtilities.StringToDouble(colfactorstring.Substring(1))
                        ' Uses exact equality of the parsed numbers, so the factor must parse to
                        ' the same value as the column header.
                        If colfactorval = tablefactorval Then
                            result = DecoStringUtilities.StringToDouble(CType(row.Item(x), String))
                            Exit Sub
                        End If
                    Next x
                End If
            Next row
        Catch ex As Exception

        End Try

        result = Double.NaN

    End Sub

End Class
