' Loads one decompression table from an XML string resource into a DataSet, where the first table
' holds in-water rows and the second holds surface-decompression rows, and answers lookups against
' them. The constructor must succeed first: it fills the table fields and a sorted list of
' distinct depths, and every other method reads those fields, falling back to empty, NaN or the
' GetString70 text when they are missing. Callers pick a depth from the sorted list, fetch the
' matching rows by depth and time, and pass them to BuildDecoSteps. BuildDecoSteps turns the step
' columns into DecoStep objects, then appends safety, chamber and final ascent steps.
Imports DecoLibrary
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports App.Resources

''' <summary>
''' Each constant's value is the same text as its name, so a table or family can be identified by a
''' plain string.
''' </summary>
Public Class Tables
    Public Const DCIEM_ft As String = "DCIEM_ft"
    Public Const DCIEM_m As String = "DCIEM_m"
    Public Const Norwegian As String = "Norwegian"
    Public Const MT92 As String = "MT92"
    Public Const McDermott As String = "McDermott"
    Public Const USN As String = "USN"
    Public Const None As String = "None"
    Public Const Chamber As String = "Chamber"
    Public Const Saturation As String = "Saturation"
End Class

Namespace Global.DiveDecompression
    ''' <summary>
    ''' Wraps one named table resource; column positions come from _firstStepColumn, and row and
    ''' column names are compared against resource strings.
    ''' </summary>
    Friend Class DecoSchedule2


        Private _tableName As String
        ''' <summary>
        ''' Index of the first column that holds a step time; the columns before it describe the
        ''' row. It is 4 for the Norwegian family and 3 for all others.
        ''' </summary>
        Private _firstStepColumn As Integer
        Private _dataSet As DataSet
        Private _mainTable As DataTable
        Private _surfaceTable As DataTable
        ''' <summary>
        ''' Distinct depth texts of the main table, in ascending order. It stays Nothing if the
        ''' constructor fails before filling it.
        ''' </summary>
        Private _depths As List(Of String)
        ''' <summary>
        ''' Returns an empty collection when _depths was never built, so callers can enumerate it
        ''' without a null check.
        ''' </summary>
        Friend ReadOnly Property Candidates() As ReadOnlyCollection(Of String)
            Get
                If Me._depths IsNot Nothing Then
                    Return Me._depths.AsReadOnly
                Else
                    Dim emptyList As New List(Of String)
                    Return emptyList.AsReadOnly
                End If
            End Get
        End Property

        Friend Sub New(tableName As String, family As TableFamily)

            _tableName = tableName
            If family = TableFamily.Norwegian Then
                _firstStepColumn = 4
            Else
                _firstStepColumn = 3
            End If

            Try
                ' The resource is looked up by the table name passed in and assigned to a String,
                ' so it must be XML text; a missing or non-string resource throws and is caught
                ' below.
                Dim xml As String = TableResources.ResourceManager.GetObject(Me._tableName)
                Dim reader As StringReader = New StringReader(xml)
                _dataSet = New DataSet()
                _dataSet.ReadXml(reader)
                ' A data set with fewer than two tables throws here, which leaves _surfaceTable
                ' and _depths unset.
                _mainTable = _dataSet.Tables(0)
                _surfaceTable = _dataSet.Tables(1)
                Dim depthText As String
                Dim depthValue As Double
                Dim lastDepth As Double = 0
                _depths = New List(Of String)
                For Each row As DataRow In _mainTable.Rows
                    depthText = CStr(row.Item(StringResources.GetString64()))
                    ' The GetString65 marker row is given infinite depth, so it is kept after
                    ' every numeric depth.
                    If depthText = StringResources.GetString65() Then
                        depthValue = Double.PositiveInfinity
                    Else
                        depthValue = DecoStringUtilities.ParseInvariantDouble(depthText)
                    End If
                    ' Only a depth strictly greater than the last kept one is added, so repeated
                    ' rows add their depth once and the list stays ascending; for example, rows
                    ' 12, 12, 15, 9, 18 give 12, 15, 18.
                    If depthValue > lastDepth Then
                        _depths.Add(depthText)
                        lastDepth = depthValue
                    End If
                Next row
            Catch ex As Exception
                ' Any load failure only shows a message, and the object stays usable with whatever
                ' fields were already set.
                MessageBox.Show(StringResources.GetString66())
            End Try
        End Sub

        ''' <summary>
        ''' Builds a DataTable.Select filter from the depth and time text placed between resource
        ''' fragments and returns the first match. It returns Nothing when no row matches or when
        ''' the filter text makes Select throw.
        ''' </summary>
        Friend Function FindMainRow(depth As String, time As String) As DataRow
            Dim foundRow As DataRow = Nothing
            Try
                foundRow = _mainTable.Select((StringResources.GetString67() & depth) + StringResources.GetString68() & time & StringResources.GetString69()).FirstOrDefault()
            Catch ex As Exception
                foundRow = Nothing
            End Try
            Return foundRow
        End Function

        ''' <summary>
        ''' Uses the same filter as FindMainRow but runs it against the surface table.
        ''' </summary>
        Friend Function FindSecondaryRow(depth As String, time As String) As DataRow
            Dim foundRow As DataRow = Nothing
            Try
                foundRow = _surfaceTable.Select(((StringResources.GetString67() & depth) + StringResources.GetString68() & time) + StringResources.GetString69()).FirstOrDefault()
            Catch ex As Exception
                foundRow = Nothing
            End Try
            Return foundRow
        End Function
        ''' <summary>
        ''' Walks Candidates in ascending order and returns the first depth at or above the
        ''' requested one, after passing over skipCount qualifying depths; previousDepth ends as the
        ''' candidate just before the chosen one. For example, with candidates 9, 12, 15, 18, depth
        ''' 10 and skipCount 1: 9 is too shallow, 12 qualifies but is skipped, and 15 is returned
        ''' with previousDepth 12.
        ''' </summary>
        Friend Sub SelectCandidate(ByVal depth As Double, ByVal skipCount As Integer, ByRef depthText As String, ByRef depthValue As Double, ByRef notFound As Boolean, Optional ByRef previousDepth As Double = Double.NaN)
            Try

                Dim skipped As Integer = 0
                For Each candidate As String In Me.Candidates
                    Dim candidateDepth As Double = DecoStringUtilities.ParseInvariantDouble(candidate)

                    ' If it is 6 mbar overpressure surface then
                    If candidate = StringResources.GetString65() Then
                        ' The marker row ends the search at once with infinite depth, whatever
                        ' skipCount is.
                        depthText = candidate
                        depthValue = Double.PositiveInfinity
                        notFound = False
                        Return
                    End If

                    ' Get the first depth that is more than the inputed depth
                    If candidateDepth >= depth Then
                        If skipCount > skipped Then
                            skipped += 1
                            ' Not enough sub surface stops so proceed to the next depth.
                            previousDepth = candidateDepth
                        Else
                            depthText = candidate
                            depthValue = candidateDepth
                            notFound = False
                            Return
                        End If
                    End If
                    ' Updated for every candidate, so previousDepth always trails the candidate
                    ' about to be examined.
                    previousDepth = candidateDepth
                Next
            Catch ex As Exception
            End Try

            ' No match found
            depthText = StringResources.GetString70()
            ' Reached when no candidate qualifies or when anything throws, and every ByRef output
            ' is reset to the not-found state.
            depthValue = Double.NaN
            notFound = True
            previousDepth = Double.NaN
        End Sub

        ''' <summary>
        ''' Uses the same skip-and-select scheme as SelectCandidate, but over the GetString71 values
        ''' of the main rows at one depth, in table order, compared against minimum. These values
        ''' are not sorted or de-duplicated, so the first qualifying value in row order wins.
        ''' </summary>
        Friend Sub SelectRowCandidate(ByVal depth As String, ByVal minimum As Double, ByVal skipCount As Integer, ByRef valueText As String, ByRef value As Double, ByRef notFound As Boolean, Optional ByRef previousValue As Double = Double.NaN)
            Try

                ' The list is empty for a blank depth or missing columns, and the loop then falls
                ' through to not-found.
                Dim values As List(Of String) = RowValuesFor(depth)
                Dim skipped As Integer = 0

                For Each candidate As String In values
                    Dim candidateValue As Double = DecoStringUtilities.ParseInvariantDouble(candidate)

                    'This should not happen, but: If it is 6 mbar overpressure surface then
                    If candidate = StringResources.GetString65() Then
                        valueText = candidate
                        value = Double.PositiveInfinity
                        notFound = False
                        Return
                    End If

                    ' The maximum depth is always an empty row in the table. But since we check for the "NextDouble"
                    ' rather then the depth returned for lower stops, this is not generally a problem. 
                    ' Get the first depth that is more than the inputed depth
                    If candidateValue >= minimum Then
                        If skipCount > skipped Then
                            skipped += 1
                            previousValue = candidateValue
                        Else
                            valueText = candidate
                            value = candidateValue
                            notFound = False
                            Return
                        End If
                    End If
                    previousValue = candidateValue
                Next
            Catch
            End Try

            ' No match found
            valueText = StringResources.GetString70()
            ' Reached when no value qualifies or any step throws, and every ByRef output is reset.
            value = Double.NaN
            notFound = True
            previousValue = Double.NaN
        End Sub


        ''' <summary>
        ''' Collects the GetString71 cell of every main row whose GetString64 cell equals depth, in
        ''' table order. It returns an empty list when the depth is blank or the table or either
        ''' column is absent.
        ''' </summary>
        Friend Function RowValuesFor(depth As String) As List(Of String)
            Dim values As New List(Of String)

            If String.IsNullOrWhiteSpace(depth) Then
                Return values
            End If

            If _mainTable IsNot Nothing AndAlso
                _mainTable.Columns.Count >= 2 AndAlso
                _mainTable.Columns.Contains(StringResources.GetString64()) AndAlso
                _mainTable.Columns.Contains(StringResources.GetString71()) Then

                For Each item In _mainTable.Rows
                    Dim row = CType(item, DataRow)
                    If row(StringResources.GetString64()) = depth Then
                        values.Add(CStr(row.Item(StringResources.GetString71())))
                    End If
                Next
            End If
            Return values
        End Function


        ''' <summary>
        ''' First tries an exact Select match using the GetString72 fragment. If nothing matches, it
        ''' scans the rows at that depth for the first whose lowercased GetString73 cell sorts at or
        ''' after the lowercased time. That comparison is ordinal on the text, character by
        ''' character, not numeric.
        ''' </summary>
        Friend Function LookupStopValue(depth As String, time As String) As Double
            Dim valueText As String = StringResources.GetString70()

            Try

                Dim foundRow As DataRow = _mainTable.Select((StringResources.GetString67() & depth) + StringResources.GetString72() & time & StringResources.GetString69()).FirstOrDefault()

                If foundRow IsNot Nothing Then
                    'We found a specific row with the given depth
                    valueText = CStr(foundRow.Item(StringResources.GetString71()))
                    Return DecoStringUtilities.ParseInvariantDouble(valueText)
                Else
                    'No exact match, loop for the first row at or beyond the given value.
                    Dim lowerTime As String = time.ToLower

                    For Each row As DataRow In _mainTable.Rows
                        If row(StringResources.GetString64()) = depth AndAlso
                           String.Compare(row.Item(StringResources.GetString73()).ToString.ToLower, lowerTime, StringComparison.Ordinal) >= 0 Then

                            valueText = CStr(row.Item(StringResources.GetString71()))
                            Return DecoStringUtilities.ParseInvariantDouble(valueText)
                        End If
                    Next
                End If
            Catch ex As Exception
                ' On any exception the result becomes whatever ParseInvariantDouble returns for
                ' the GetString70 text, the same as when no row matches.
                valueText = StringResources.GetString70()
            End Try
            Return DecoStringUtilities.ParseInvariantDouble(valueText)
        End Function


        ''' <summary>
        ''' Converts the text from FindPreviousValue into a number: the marker text becomes positive
        ''' infinity, blank text becomes NaN, and anything else is parsed. A blank depth returns NaN
        ''' without a lookup.
        ''' </summary>
        Friend Function ResolveDepthValue(depth As String, stepIndex As Integer) As Double
            If String.IsNullOrWhiteSpace(depth) Then
                Return Double.NaN
            End If

            ' if the depth is not in the table, return NaN
            Dim valueText As String = Me.FindPreviousValue(depth, stepIndex)
            If valueText = StringResources.GetString65() Then
                Return Double.PositiveInfinity
            ElseIf String.IsNullOrWhiteSpace(valueText) Then
                Return Double.NaN
            Else
                Return DecoStringUtilities.ParseInvariantDouble(valueText)
            End If
        End Function
        ''' <summary>
        ''' Walks the main rows at the given depth in table order and records the GetString71 value
        ''' of each row that has no positive step time. At the first row that does have one, it
        ''' returns the value stepIndex+1 entries back in that record. For example, if rows A and B
        ''' have no stops and C has one, stepIndex 0 gives B, 1 gives A, and 2 gives GetString70. If
        ''' no row at that depth has a stop, it returns the last matching row's value.
        ''' </summary>
        Private Function FindPreviousValue(depth As String, stepIndex As Integer) As String
            Dim value As String = StringResources.GetString70()

            Dim previousValues As New List(Of String)

            ' Requires the table, enough columns to reach _firstStepColumn, and both named
            ' columns; otherwise it returns the GetString70 text.
            If _mainTable Is Nothing OrElse
               _mainTable.Columns.Count < Me._firstStepColumn OrElse
               Not _mainTable.Columns.Contains(StringResources.GetString64()) OrElse
               Not _mainTable.Columns.Contains(StringResources.GetString71()) Then
                Return value
            End If

            For Each row As DataRow In _mainTable.Rows
                If row(StringResources.GetString64()) = depth Then
                    ' Only deal with 1st table for now
                    value = CStr(row.Item(StringResources.GetString71()))
                    For column As Integer = Me._firstStepColumn To _mainTable.Columns.Count - 1
                        ' Columns whose name contains GetString74 are ignored, so they never count
                        ' as a stop.
                        If Not _mainTable.Columns.Item(column).ColumnName().Contains(StringResources.GetString74()) Then
                            ' Null or blank cells count as zero time and do not end the scan.
                            Dim cellText As String = If(row.IsNull(column), String.Empty, CStr(row(column)))
                            Dim stepTime As Double = If(String.IsNullOrWhiteSpace(cellText), 0, DecoStringUtilities.ParseInvariantDouble(cellText))
                            If stepTime > 0 Then
                                ' With too few earlier stop-free rows to step back stepIndex+1
                                ' places, it returns the GetString70 text instead of indexing out
                                ' of range.
                                If previousValues.Count = 0 OrElse
                                    previousValues.Count <= stepIndex Then
                                    Return StringResources.GetString70()
                                Else
                                    Dim index As Integer = previousValues.Count - 1 - stepIndex
                                    Return previousValues.Item(index)
                                End If
                            End If
                        End If
                    Next
                    ' No times found, remember this value
                    previousValues.Add(value)
                End If
            Next

            ' Only use this if no deco times are needed. 
            Return value
        End Function

        ''' <summary>
        ''' Uses the same filter as FindMainRow and returns the matched row's GetString73 cell, or
        ''' the GetString70 text when there is no match or Select throws.
        ''' </summary>
        Friend Function LookupRowName(depth As String, time As String) As String
            Dim name As String = StringResources.GetString70()
            Try
                Dim foundRow As DataRow = _mainTable.Select((StringResources.GetString67() & depth) + StringResources.GetString68() & time & StringResources.GetString69()).FirstOrDefault()
                If foundRow IsNot Nothing Then
                    Return CStr(foundRow.Item(StringResources.GetString73()))
                End If
            Catch ex As Exception
                name = StringResources.GetString70()
            End Try
            Return name
        End Function

        ''' <summary>
        ''' Returns the GetString70 text for a null row, or when the GetString73 column is missing
        ''' or its value cannot be read as a string.
        ''' </summary>
        Friend Function ReadRowName(row As DataRow) As String
            If row Is Nothing Then
                Return StringResources.GetString70()
            End If

            Try
                Return CStr(row.Item(StringResources.GetString73()))
            Catch ex As Exception
                Return StringResources.GetString70()
            End Try
        End Function

        ''' <summary>
        ''' Reads the optional GetString75 column and sets each flag when the marker text contains
        ''' that flag's substring, so both flags can be true at once. A null row, a missing column,
        ''' DBNull or blank text leaves both flags false.
        ''' </summary>
        Friend Function ReadStopFlags(row As DataRow) As StopFlags
            Dim flags As New StopFlags
            If Not row Is Nothing Then
                Dim marker As String = String.Empty
                If row.Table.Columns.Contains(StringResources.GetString75()) Then
                    Dim cell As Object = row.Item(StringResources.GetString75())
                    If Not cell Is DBNull.Value Then
                        marker = CType(cell, String)
                    End If
                End If


                If Not String.IsNullOrWhiteSpace(marker) Then
                    If marker.Contains(StringResources.GetString76()) Then
                        flags.SecondMarker = True
                    Else
                        flags.SecondMarker = False
                    End If
                    If marker.Contains(StringResources.GetString77()) Then
                        flags.FirstMarker = True
                    Else
                        flags.FirstMarker = False
                    End If
                    Return flags
                End If
            End If
            flags.SecondMarker = False
            flags.FirstMarker = False
            Return flags
        End Function

        ''' <summary>
        ''' Both fields default to False, which ReadStopFlags also sets explicitly on every path.
        ''' </summary>
        Public Structure StopFlags
            Friend FirstMarker As Boolean
            Friend SecondMarker As Boolean
        End Structure

        ''' <summary>
        ''' Clears the caller's list and refills it in this order: main steps, an optional safety
        ''' stop, surface steps with optional chamber steps, then a final ascent. Exceptions while
        ''' reading main or surface steps are swallowed, so the list may hold only the steps built
        ''' so far.
        ''' </summary>
        Friend Sub BuildDecoSteps(steps As List(Of DecoStep), mainRow As DataRow, surfaceRow As DataRow, addSafetyStop As Boolean, addSurfaceStop As Boolean, manager As DecoTableManager, useSecondStopTime As Boolean, maxDepth As Double)

            steps.Clear()

            Try
                For Each mainStep In Me.ReadMainSteps(mainRow)
                    steps.Add(mainStep)
                Next
            Catch ex As Exception

            End Try

            ' Add the safety stop, if needed
            If addSafetyStop Then
                Dim stopTime As Double
                ' The caller chooses between the two safety-stop durations configured in
                ' manager.FamilyDetail.
                If useSecondStopTime Then
                    stopTime = manager.FamilyDetail.SafetyStopTime2
                Else
                    stopTime = manager.FamilyDetail.SafetyStopTime1
                End If
                ' When there are no main steps, a travel step from maxDepth to the safety depth is
                ' added first. Its time is distance divided by water ascent speed; for example,
                ' maxDepth 30, safety depth 5 and speed 10 give 2.5.
                If steps.Count = 0 Then
                    ' add a new step
                    Dim ascentTime As Double = (maxDepth - manager.FamilyDetail.SafetyStopDepth) / manager.FamilyDetail.WaterAscentSpeed
                    Dim safetyStep As DecoStep = New DecoStep(StringResources.GetString74(), manager.FamilyDetail.SafetyStopDepth, ascentTime, StringResources.GetString70(), False)
                    steps.Add(safetyStep)
                    safetyStep = New DecoStep(StringResources.GetString78(), manager.FamilyDetail.SafetyStopDepth, stopTime, StringResources.GetString70(), False)
                    steps.Add(safetyStep)

                ElseIf steps.Count = 1 AndAlso steps.First.Name.ToLower.Contains(StringResources.GetString79()) Then

                    ' Division binds before subtraction, so the single step loses the travel time
                    ' from the safety depth to the surface before it is moved to the safety depth.
                    ' For example, time 3, safety depth 5 and speed 10 give 2.5.
                    Dim remainingTime As Double = steps.First.Time - manager.FamilyDetail.SafetyStopDepth / manager.FamilyDetail.WaterAscentSpeed
                    steps.First.SetDepthAndTime(manager.FamilyDetail.SafetyStopDepth, remainingTime)
                    Dim safetyStep As DecoStep = New DecoStep(StringResources.GetString78(), manager.FamilyDetail.SafetyStopDepth, stopTime, StringResources.GetString70(), False)
                    steps.Add(safetyStep)
                End If
            End If

            ' Add surface stops
            Try
                Dim surfaceSteps As List(Of DecoStep) = Me.ReadSurfaceSteps(surfaceRow)
                If surfaceSteps.Count > 0 Then
                    For Each surfaceStep In surfaceSteps
                        steps.Add(surfaceStep)
                    Next

                    ' Chamber steps are inserted only when the caller asks for them and the
                    ' manager allows it.
                    If addSurfaceStop And manager.SurfaceStopAllowed Then
                        Dim lastStep As DecoStep = Nothing
                        If steps.Last.Name.ToLower.Contains(StringResources.GetString79()) Or
                           steps.Last.Name.ToLower.Contains(StringResources.GetString80()) Then
                            lastStep = steps.Last()
                            steps.Remove(lastStep)
                        End If
                        ' The removed step is the same object as the last surface step, so
                        ' removing it from surfaceSteps makes the gas check look at the two
                        ' surface steps before it. A count above two keeps at least two entries
                        ' for that indexing.
                        If surfaceSteps.Count > 2 Then
                            If Not lastStep Is Nothing Then
                                surfaceSteps.Remove(lastStep)
                            End If
                            If surfaceSteps(surfaceSteps.Count - 1).Gas = StringResources.GetString81() And
                                surfaceSteps(surfaceSteps.Count - 2).Gas = StringResources.GetString81() Then

                                ' When both of those steps use GetString81 gas, an extra step at
                                ' depth 12 for time 5 with GetString83 gas is placed before the
                                ' chamber step.
                                Dim extraStep As New DecoStep(StringResources.GetString82(), 12, 5, StringResources.GetString83(), True)
                                steps.Add(extraStep)
                            End If
                        End If

                        ' Every chamber insertion ends with this step at depth 12 for time 15,
                        ' marked as surface decompression.
                        Dim chamberStep As New DecoStep(StringResources.GetString82(), 12, 15, StringResources.GetString81(), True)
                        steps.Add(chamberStep)

                        If Not lastStep Is Nothing Then
                            steps.Add(lastStep)
                        End If
                    End If
                End If
            Catch

            End Try

            ' Add ascent to the surface
            If steps.Count = 0 OrElse steps.Last.Depth = 0 Then
                ' No final ascent is needed when the list is empty or already ends at depth zero.
                Return
            End If

            Dim ascentDuration As Double
            ' The ascent speed follows the last step's surface-decompression flag, and the ascent
            ' step copies that step's gas and flag. For example, depth 12 at a speed of 6 gives 2.
            If steps.Last.SurfaceDecompression Then
                ascentDuration = steps.Last.Depth / manager.FamilyDetail.ChamberAscentSpeed
            Else
                ascentDuration = steps.Last.Depth / manager.FamilyDetail.WaterAscentSpeed
            End If
            Dim ascentStep = New DecoStep(StringResources.GetString84(), 0, ascentDuration, steps.Last.Gas, steps.Last.SurfaceDecompression)
            steps.Add(ascentStep)
        End Sub

        ''' <summary>
        ''' Turns each step column whose cell is not GetString85 into a DecoStep. The column name is
        ''' split on underscores into name, depth and gas, so a name shaped X_9_Y gives name X,
        ''' depth 9 and gas Y. Names with fewer than three parts are ignored.
        ''' </summary>
        Private Function ReadMainSteps(row As DataRow) As List(Of DecoStep)
            Dim result As New List(Of DecoStep)
            ' A null row or a row with two or fewer cells gives an empty list.
            If _mainTable Is Nothing Or row Is Nothing OrElse
               row.ItemArray.Count <= 2 Then
                Return result
            End If

            Dim pendingDepth As Boolean = False
            ' Loop all Columns
            For column As Integer = _firstStepColumn To row.ItemArray.Count - 1
                If row.[Item](column).ToString <> StringResources.GetString85() Then
                    Dim parts As String() = _mainTable.Columns(column).ColumnName.Split("_"c)
                    If parts.Count >= 3 Then
                        Dim stepTime As Double = DecoStringUtilities.ParseInvariantDouble(CStr(row.Item(column)))
                        Dim stepName As String = parts(0)
                        ' Names that contain GetString82 or GetString86 are reduced to exactly
                        ' that text, so variant column names produce the same step name.
                        If stepName.Contains(StringResources.GetString82()) Then
                            stepName = StringResources.GetString82()
                        ElseIf stepName.Contains(StringResources.GetString86()) Then
                            stepName = StringResources.GetString86()
                        End If
                        Dim newStep As DecoStep = New DecoStep(stepName, 0, stepTime, parts(2), False)
                        ' A step whose depth part was GetString87 keeps depth 0 until the next
                        ' accepted column, and then takes that column's depth.
                        If pendingDepth Then
                            result.Last.SetDepth(DecoStringUtilities.ParseInvariantDouble(parts(1)))
                            pendingDepth = False
                        End If
                        If parts(1) = StringResources.GetString87() Then
                            pendingDepth = True
                        Else
                            newStep.SetDepth(DecoStringUtilities.ParseInvariantDouble(parts(1)))
                        End If
                        result.Add(newStep)
                    End If
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Parses the surface table the same way as ReadMainSteps, but starts at column 2, takes
        ''' each depth directly from the column name, and marks every step as surface decompression.
        ''' </summary>
        Private Function ReadSurfaceSteps(row As DataRow) As List(Of DecoStep)
            Dim result As New List(Of DecoStep)

            If _surfaceTable Is Nothing Or row Is Nothing OrElse
               row.ItemArray.Count <= 2 Then
                Return result
            End If

            For column As Integer = 2 To row.ItemArray.Count - 1
                If row.[Item](column).ToString <> StringResources.GetString85() Then
                    Dim parts As String() = _surfaceTable.Columns(column).ColumnName.Split("_"c)
                    If parts.Count >= 3 Then
                        Dim stepTime As Double = DecoStringUtilities.ParseInvariantDouble(CStr(row.Item(column)))
                        Dim stepName As String = parts(0)
                        If stepName.Contains(StringResources.GetString82()) Then
                            stepName = StringResources.GetString82()
                        ElseIf stepName.Contains(StringResources.GetString86()) Then
                            stepName = StringResources.GetString86()
                        End If
                        Dim newStep As DecoStep = New DecoStep(stepName, DecoStringUtilities.ParseInvariantDouble(parts(1)), stepTime, parts(2), True)
                        result.Add(newStep)
                    End If
                End If
            Next
            Return result
        End Function
    End Class
End Namespace
