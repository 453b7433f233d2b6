// Stand-in for Microsoft SQL Server (see Program.cs): the SQL itself runs in SQLite, one in-memory
// database per database name, kept for as long as the stand-in runs. Requests run one at a time.
using System.Globalization;
using System.Data.Common;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public sealed class EngineException : Exception
{
    public EngineException(string message) : base(message) { }
}

/// <summary>One result set: column names with the declared type SQLite gives (or null), and the rows.</summary>
public sealed class ResultSet
{
    public readonly List<(string Name, string DeclaredType)> Columns = new();
    public readonly List<object[]> Rows = new();
}

public sealed class Engine
{
    private readonly Dictionary<string, SqliteConnection> _databases = new(StringComparer.OrdinalIgnoreCase);
    private readonly object _gate = new();

    /// <summary>Runs the SQL with its named values; hands on each result set; returns the rows changed, or -1.</summary>
    public int Execute(string database, string sql, Dictionary<string, object> values, Action<ResultSet> onResult)
    {
        lock (_gate)
        {
            if (!_databases.TryGetValue(database, out var conn))
            {
                conn = new SqliteConnection("Data Source=:memory:");
                conn.Open();
                _databases[database] = conn;
            }
            try
            {
                using var cmd = conn.CreateCommand();
                cmd.CommandText = sql;
                if (values != null)
                    foreach (var (name, value) in values)
                        cmd.Parameters.AddWithValue(name, ToSqlite(value));
                using var reader = cmd.ExecuteReader();
                var results = new List<ResultSet>();
                do
                {
                    if (reader.FieldCount == 0) continue;
                    var result = new ResultSet();
                    for (int i = 0; i < reader.FieldCount; i++)
                        result.Columns.Add((reader.GetName(i), DeclaredType(reader, i)));
                    while (reader.Read())
                    {
                        var row = new object[reader.FieldCount];
                        for (int i = 0; i < row.Length; i++)
                            row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                        result.Rows.Add(row);
                    }
                    results.Add(result);
                } while (reader.NextResult());
                reader.Close();
                results.ForEach(onResult);
                return reader.RecordsAffected;
            }
            catch (SqliteException e)
            {
                throw new EngineException(e.Message);
            }
            catch (InvalidOperationException e)
            {
                throw new EngineException(e.Message);
            }
        }
    }

    /// <summary>The column's declared type, when it comes straight from a table column.</summary>
    private static string DeclaredType(SqliteDataReader reader, int i)
    {
        var schema = reader.GetColumnSchema()[i];
        return schema.BaseColumnName != null ? schema.DataTypeName : null;
    }

    private static object ToSqlite(object value) => value switch
    {
        null => DBNull.Value,
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture).TrimEnd('.'),
        _ => value,
    };
}
