Imports System.Data.SqlClient
Imports DataStorageLibrary

Namespace P001
  ''' <summary>
  ''' SqlDbUtilities against the SQL Server stand-in (stubs/SqlServer), which tests/run.sh starts on a
  ''' free port and names in SQLSERVER_STANDIN_PORT. Each test uses a database of its own.
  ''' </summary>
  Public Class SqlDbUtilitiesTests
    Private Const CreateDives As String = "CREATE TABLE Dives (ID INTEGER PRIMARY KEY, Site NVARCHAR(50), Depth FLOAT)"
    Private Const InsertDive As String = "INSERT INTO Dives (ID, Site, Depth) VALUES (@ID, @Site, @Depth)"
    Private ReadOnly conn As String

    Public Sub New()
      Dim port = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT")
      If String.IsNullOrEmpty(port) Then Throw New InvalidOperationException("SQLSERVER_STANDIN_PORT is not set: run the tests with tests/run.sh, which starts the SQL Server stand-in.")
      conn = "Data Source=127.0.0.1," & port & ";Initial Catalog=Dives" & Guid.NewGuid().ToString("N") &
             ";User ID=diver;Password=stand-in;Connect Timeout=5"
      SqlDbUtilities.ExecuteNonQuery(conn, CreateDives)
    End Sub

    Private Sub AddDive(id As Integer, site As String, depth As Double)
      SqlDbUtilities.ExecuteNonQuery(conn, InsertDive, New List(Of SqlParameter) From {
        New SqlParameter("@ID", id), New SqlParameter("@Site", site), New SqlParameter("@Depth", depth)})
    End Sub

    <Fact>
    Public Sub NonQueryWithoutParametersCreatesTableAndInsertsRows()
      SqlDbUtilities.ExecuteNonQuery(conn, "CREATE TABLE Log (ID INTEGER PRIMARY KEY, Note NVARCHAR(20))")
      SqlDbUtilities.ExecuteNonQuery(conn, "INSERT INTO Log DEFAULT VALUES")
      SqlDbUtilities.ExecuteNonQuery(conn, "INSERT INTO Log DEFAULT VALUES")
      Assert.Equal(2, SqlDbUtilities.ExecuteScalar(conn, "SELECT COUNT(*) FROM Log"))
    End Sub

    <Fact>
    Public Sub NonQueryWithParametersStoresTheirValues()
      AddDive(7, "Wreck of the Ann", 31.5)
      Dim t = SqlDbUtilities.GetDataTable(conn, "SELECT ID, Site, Depth FROM Dives")
      Assert.Equal(1, t.Rows.Count)
      Assert.Equal(New Object() {7, "Wreck of the Ann", 31.5}, t.Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub ScalarIsTheFirstColumnOfTheFirstRow()
      AddDive(1, "Reef", 12.0)
      AddDive(2, "Wall", 40.25)
      Assert.Equal(40.25, SqlDbUtilities.ExecuteScalar(conn, "SELECT MAX(Depth), MIN(Depth) FROM Dives"))
    End Sub

    <Fact>
    Public Sub ScalarIsNothingWhenNoRowComesBack()
      Assert.Null(SqlDbUtilities.ExecuteScalar(conn, "SELECT Site FROM Dives"))
    End Sub

    <Fact>
    Public Sub DataTableHoldsEveryRowWithColumnNamesAndTypes()
      AddDive(1, "Reef", 12.0)
      AddDive(2, "Wall", 40.25)
      Dim t = SqlDbUtilities.GetDataTable(conn, "SELECT ID, Site, Depth FROM Dives ORDER BY ID")
      Assert.Equal({"ID", "Site", "Depth"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
      Assert.Equal({GetType(Integer), GetType(String), GetType(Double)}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType).ToArray())
      Assert.Equal({"Reef", "Wall"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("Site")).ToArray())
    End Sub

    <Fact>
    Public Sub SqlErrorReachesTheCaller()
      Assert.Throws(Of SqlException)(Sub() SqlDbUtilities.GetDataTable(conn, "SELECT Site FROM NoSuchTable"))
    End Sub

    <Fact>
    Public Sub ParameterisedStatementThatFailsReachesTheCaller()
      AddDive(1, "Reef", 12.0)
      Assert.Throws(Of SqlException)(Sub() AddDive(1, "Reef again", 14.0))
      Assert.Equal("Reef", SqlDbUtilities.ExecuteScalar(conn, "SELECT Site FROM Dives"))
    End Sub
  End Class
End Namespace
