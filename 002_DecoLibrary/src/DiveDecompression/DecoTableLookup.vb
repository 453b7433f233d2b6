' Loads two DataTables from an XML string resource and answers lookups in two steps.
' FindDepthColumn turns a factor and a time into a column name of the first table.
' LookupNumericValue reads that column from the matching row of the second table and parses it as
' a number. Both tables are filled only in the constructor and only read afterwards.
Option Explicit On

Imports DecoLibrary
Imports System.IO
Imports App.Resources

Namespace Global.DiveDecompression

    Friend Class DecoTableLookup

#Region "Private Fields"

        Private ReadOnly m_SRTableAllFactors As DataTable
        Private ReadOnly m_ReferenceTable As DataTable
#End Region

#Region "Friend Fields"
        Friend _keyNames As List(Of String)
#End Region

#Region "Constructor"

        Friend Sub New()
            _keyNames = New List(Of String)
            Try

                Dim _xml As String = My.Resources.DecoTableFactor
                Dim _sr As New StringReader(_xml)

                Dim _DataSet As New DataSet
                _DataSet.ReadXml(_sr)

                ' Table order in the XML matters: table 0 is scanned by FindDepthColumn and table
                ' 1 is queried by LookupNumericValue. If loading throws, both fields stay Nothing,
                ' and each later lookup fails inside its own Try and yields the GetString70 value.
                Me.m_SRTableAllFactors = _DataSet.Tables(0)
                Me.m_ReferenceTable = _DataSet.Tables(1)

                For Each row As DataRow In Me.m_SRTableAllFactors.Rows
                    _keyNames.Add(CStr(row.Item(StringResources.GetString88())))
                Next

            Catch ex As Exception
                System.Windows.MessageBox.Show(StringResources.GetString91())
            End Try
        End Sub

#End Region

#Region "Friend Method"

        Friend Sub FindDepthColumn(ByVal factor As String, ByVal time As Double, ByRef weightConstant As String)
            If String.IsNullOrWhiteSpace(factor) Then
                weightConstant = StringResources.GetString70()
                Exit Sub
            End If

            Try

                For Each row As DataRow In Me.m_SRTableAllFactors.Rows
                    ' Both sides are lowercased, so the factor matches regardless of case; only
                    ' the first matching row is examined, because every path inside it exits.
                    If row.Item(StringResources.GetString88()).ToLower = factor.ToLower Then
                        'it's the right factor
                        For i As Integer = 1 To Me.m_SRTableAllFactors.Columns.Count - 1
                            ' Column 0 is skipped, zero cells are ignored, and the first column
                            ' from left to right whose value is strictly greater than time wins.
                            ' For cells 10, 0, 25 and time 20, the result is the column holding
                            ' 25; with time 25 that column would not be chosen.
                            Dim weight As Double = DecoStringUtilities.ParseInvariantDouble(CStr(row.Item(i)))
                            If weight <> 0 Then
                                If time < weight Then
                                    'we found the weight
                                    weightConstant = Me.m_SRTableAllFactors.Columns.Item(i).ColumnName
                                    Exit Sub
                                End If
                            End If
                        Next
                        'we don't have the right weight constant
                        weightConstant = StringResources.GetString93()
                        'we found the right factor, we search a weight constant only one time
                        Exit Sub
                    End If
                Next

            Catch
                'Do nothing
            End Try
            weightConstant = StringResources.GetString70()
        End Sub

        Friend Sub LookupNumericValue(ByVal factor As String, ByVal weightConstant As String, ByRef maxBottomTime As Double)

            Dim maxBT As String = StringResources.GetString70()

            Try
                ' The filter is built by concatenation, so a factor that forms an invalid
                ' expression, or a weightConstant that names no column, throws and leaves the
                ' GetString70 value.
                Dim _rows() As DataRow = Me.m_ReferenceTable.Select(StringResources.GetString67() & factor & StringResources.GetString69())
                Dim _row As DataRow = _rows.FirstOrDefault
                If Not _row Is Nothing Then
                    maxBT = CStr(_row(weightConstant))
                End If
            Catch
                maxBT = StringResources.GetString70()
            End Try

            maxBottomTime = DecoStringUtilities.ParseInvariantDouble(maxBT)

        End Sub
#End Region

    End Class

End Namespace
