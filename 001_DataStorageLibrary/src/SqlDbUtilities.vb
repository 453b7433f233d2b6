' Runs one SQL command per call against SQL Server. Each shared method opens its own connection
' from the given string, and disposes both it and the command before returning. Callers choose a
' method by the result they need: nothing, a single value, or a filled DataTable.
Imports System.Data.SqlClient

Public Class SqlDbUtilities
  Public Shared Sub ExecuteNonQuery(ByVal ConnectionString As String, ByVal CommandText As String)
    Using conn As New SqlConnection(ConnectionString)
      conn.Open()
      Using comm As New SqlCommand(CommandText, conn)
        comm.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  Public Shared Sub ExecuteNonQuery(ByVal ConnectionString As String, ByVal CommandText As String, Parameters As List(Of SqlParameter))
    Using conn As New SqlConnection(ConnectionString)
      conn.Open()
      Using comm As New SqlCommand(CommandText, conn)
        ' The list must not be Nothing, and each parameter is added in list order.
        For Each p In Parameters
          comm.Parameters.Add(p)
        Next
        comm.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  Public Shared Function ExecuteScalar(ByVal ConnectionString As String, ByVal CommandText As String) As Object
    Using conn As New SqlConnection(ConnectionString)
      conn.Open()
      Using comm As New SqlCommand(CommandText, conn)
        ' Gives the first column of the first row, or Nothing when the query returns no rows.
        Return comm.ExecuteScalar()
      End Using
    End Using
  End Function

  Public Shared Function GetDataTable(ByVal ConnectionString As String, ByVal CommandText As String) As DataTable
    Using conn As New SqlConnection(ConnectionString)
      conn.Open()
      Using comm As New SqlCommand(CommandText, conn)
        Using da As New SqlDataAdapter(comm)
          Dim result As New DataTable
          da.Fill(result)
          Return result
        End Using
      End Using
    End Using
  End Function

End Class
