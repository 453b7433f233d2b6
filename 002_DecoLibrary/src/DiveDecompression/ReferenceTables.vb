' Loads lookup tables from one XML resource: the first table maps row names to values by time
' columns, and a constructor flag chooses the second or third table as a depth-by-time grid. The
' constructor also records each row name. Each lookup scans rows and columns in table order and
' returns the first match, with NaN and the GetString70 text when nothing matches or anything
' throws.
Imports DecoLibrary
Imports System.IO
Imports System.Windows
Imports App.Resources

Namespace Global.DiveDecompression
    Friend Class ReferenceTables
        Private _timeTable As DataTable
        Private _secondaryTable As DataTable

        ''' <summary>
        ''' Holds the GetString88 value of every time-table row, in table order, filled by the
        ''' constructor.
        ''' </summary>
        Friend _rowNames As New List(Of String)

        Friend Sub New(useFirstTable As Boolean)
            Try
                Dim xml As String = TableResources.LookUpTables()
                Dim reader As StringReader = New StringReader(xml)
                Dim tableSet As DataSet = New DataSet()
                tableSet.ReadXml(reader)
                _timeTable = tableSet.Tables(0)
                If useFirstTable Then
                    _secondaryTable = tableSet.Tables(1)
                Else
                    _secondaryTable = tableSet.Tables(2)
                End If

                For Each row As DataRow In _timeTable.Rows
                    ' Just make sure all table names are added to the list
                    _rowNames.Add(CStr(row.Item(StringResources.GetString88())))
                Next
            Catch
                ' A load failure only shows a message, which leaves the tables unset so later
                ' lookups throw internally and return NaN.
                MessageBox.Show(StringResources.GetString89())
            End Try
        End Sub

        ''' <summary>
        ''' Gets the value of the first time column whose time is greater than the given time.
        ''' </summary>
        Friend Sub FindColumnAboveTime(rowName As String, time As Double, ByRef valueText As String, ByRef value As Double)
            If String.IsNullOrWhiteSpace(rowName) Then
                valueText = StringResources.GetString70()
                value = Double.NaN
            Else
                Try
                    For Each row As DataRow In _timeTable.Rows
                        If row.Item(StringResources.GetString88()) = rowName Then
                            For column As Integer = 1 To _timeTable.Columns.Count - 1
                                Dim text As String = _timeTable.Columns(column).ColumnName

                                ' The column name is read as minutes from index 1 up to the
                                ' GetString90 separator and seconds after it, and column 0 is
                                ' skipped. For example, minutes 2 and seconds 30 give 150, which a
                                ' time of 120 matches.
                                Dim separator As Integer = text.IndexOf(StringResources.GetString90())
                                Dim min As String = text.Substring(1, separator - 1)
                                Dim sec As String = text.Substring(separator + 1)

                                Dim columnTime As Double = 60 * DecoStringUtilities.ParseInvariantDouble(min) + DecoStringUtilities.ParseInvariantDouble(sec)
                                ' Columns whose time works out to zero are skipped and never
                                ' match.
                                If columnTime <> 0 Then
                                    If time < columnTime Then
                                        text = CStr(row.Item(column))
                                        valueText = text
                                        value = DecoStringUtilities.ParseInvariantDouble(text)
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    Next
                Catch

                End Try
                ' Reached when no row or column matches or when parsing throws; a column name
                ' without the separator makes Substring throw and ends up here.
                valueText = StringResources.GetString70()
                value = Double.NaN
            End If
        End Sub

        ''' <summary>
        ''' Gets the value for the first row at or below the given depth, in the column of the given time.
        ''' </summary>
        Friend Sub LookupSecondaryValue(depth As Double, time As Double, ByRef value As Double)
            ' Scans rows in table order for the first whose GetString64 depth is at least the
            ' given depth, then looks for a column whose name after its first character parses
            ' exactly equal to time. If that row has no such column, later rows are tried. For
            ' example, with depth rows 10, 15 and 20, a depth of 12 is looked up in row 15 first.
            If Double.IsNaN(time) Then
                value = Double.NaN
            Else
                Try
                    For Each row As DataRow In _secondaryTable.Rows
                        If DecoStringUtilities.ParseInvariantDouble(CStr(row.Item(StringResources.GetString64()))) >= depth Then
                            For column As Integer = 1 To _secondaryTable.Columns.Count - 1
                                If DecoStringUtilities.ParseInvariantDouble(_secondaryTable.Columns(column).ColumnName.Substring(1)) = time Then
                                    value = DecoStringUtilities.ParseInvariantDouble(CStr(row.Item(column)))
                                    Exit Sub
                                End If
                            Next
                        End If
                    Next
                Catch

                End Try
                ' Reached when no row and column pair matches or a parse throws.
                value = Double.NaN
            End If
        End Sub

    End Class

End Namespace
