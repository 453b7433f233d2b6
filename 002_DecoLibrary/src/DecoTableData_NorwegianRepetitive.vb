''' <summary>
''' Loads two lookup tables for repetitive dives from an embedded XML resource. The first table maps
''' a previous dive group and a surface interval to an adjusted group, and the second maps a depth
''' and an adjusted group to a penalty value. The constructor fills both tables and the `groups`
''' list. `GetAjustedGroup` returns a column name of the first table, and `GetPenality` uses its
''' `adjustedgroup` argument as a column name of the second table, so the first call's result can
''' feed the second. Failures are caught and turned into empty results rather than thrown.
''' </summary>
Friend Class DecoTableData_NorwegianRepetitive

    Dim table_groupadjusment As DataTable
    Dim table_penalities As DataTable
    Friend groups As New List(Of String)

    Friend Sub New()
        Try
            Dim xml As String = My.Resources.Norwegian_Repetitive
            Dim sr As New IO.StringReader(xml)
            Dim DS As New DataSet
            DS.ReadXml(sr)
            table_groupadjusment = DS.Tables(0)
            table_penalities = DS.Tables(1)
            ' Group names keep the row order of the first table, and any duplicate rows are kept
            ' as well.
            For Each row As DataRow In table_groupadjusment.Rows
                groups.Add(row("Group"))
            Next
        Catch ex As Exception
            ' If loading fails, the tables stay Nothing, so later lookups throw inside their own
            ' Try blocks and fall back to their empty results.
            DecoTableData.ShowLoadError("Unable to load RepetitiveTable from DecoLibrary.RepetitiveTable_Penality")
        End Try
    End Sub

    Friend Sub GetAjustedGroup(lastdivegroup As String, surfaceinterval As Double, ByRef result As String)
        If String.IsNullOrWhiteSpace(lastdivegroup) Then
            result = ""
            Exit Sub
        End If

        Try
            For Each row As DataRow In table_groupadjusment.Rows
                ' The group match ignores case, and only the first matching row is used.
                If row("Group").ToLower = lastdivegroup.ToLower Then
                    ' Column 0 holds the group, and each later column is one adjusted group whose
                    ' cell holds an interval bound. The first nonzero bound greater than the
                    ' surface interval picks its column. For example, with bounds 0.5, 1.5 and 3
                    ' and an interval of 2, the column holding 3 is returned.
                    For i As Integer = 1 To table_groupadjusment.Columns.Count - 1
                        Dim time As Double = DecoStringUtilities.StringToDouble(row(i))
                        If time = 0 Then
                            Continue For
                        End If
                        If surfaceinterval < time Then
                            result = table_groupadjusment.Columns(i).ColumnName
                            Exit Sub
                        End If
                    Next
                    ' "-" means the interval was not below any nonzero bound in the matched row.
                    result = "-"
                    Exit Sub
                End If
            Next
        Catch ex As Exception
        End Try
        ' Reached when no row matches the group or when an exception was swallowed.
        result = ""
    End Sub

    Friend Sub GetPenality(tabledepth As String, adjustedgroup As String, ByRef result As Double)
        Dim strpenality As String = ""
        Try
            ' Single quotes are doubled so the depth text cannot end the filter string early. The
            ' match is a text equality on the Depth column.
            Dim rows() As DataRow = table_penalities.Select("Depth = '" & Replace(tabledepth, "'", "''") & "'")
            Dim row As DataRow = rows.FirstOrDefault
            If row IsNot Nothing Then
                ' An adjusted group that is not a column name throws here, which leaves the
                ' penalty text empty.
                strpenality = row(adjustedgroup)
            End If
        Catch ex As Exception
            strpenality = ""
        End Try

        result = DecoStringUtilities.StringToDouble(strpenality)
    End Sub
End Class
