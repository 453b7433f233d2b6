// Stand-in for Microsoft SQL Server (see Program.cs): one client connection, from pre-login to
// the last request.
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

public sealed class Session
{
    // Token types and DONE status bits of TDS.
    private const int DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
    private const int DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttn = 0x20;
    private const int CmdSelect = 0xC1, CmdOther = 0xC3;
    private const int ProcExecuteSql = 10;

    private readonly TcpClient _client;
    private readonly Engine _engine;
    private PacketStream _io;
    private string _database = "master";

    public Session(TcpClient client, Engine engine)
    {
        _client = client;
        _engine = engine;
    }

    public void Run()
    {
        try
        {
            using (_client)
            {
                _io = new PacketStream(_client.GetStream());
                while (_io.Read() is { } message)
                {
                    switch (message.Type)
                    {
                        case 0x12: PreLogin(); break;
                        case 0x10: Login(message.Data); break;
                        case 0x01: Batch(message.Data); break;
                        case 0x03: Rpc(message.Data); break;
                        case 0x06: Attention(); break;
                        default:
                            Reply(w => Error(w, DONE, $"The SQL Server stand-in serves no TDS message of type 0x{message.Type:X2}."));
                            break;
                    }
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        catch (Exception e)
        {
            // A request that this stand-in cannot read ends only its own connection.
            Console.Error.WriteLine("SqlServerStandIn: " + e.Message);
        }
    }

    private void Reply(Action<TdsWriter> body)
    {
        var w = new TdsWriter();
        body(w);
        _io.Send(w.ToArray());
    }

    /// <summary>Answers with the server version and "encryption not supported", so that nothing is encrypted.</summary>
    private void PreLogin()
    {
        var options = new (byte Token, byte[] Data)[]
        {
            (0x00, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }),   // VERSION 15.0.2000
            (0x01, new byte[] { 0x02 }),                      // ENCRYPTION: not supported
            (0x02, new byte[] { 0x00 }),                      // INSTOPT
            (0x03, Array.Empty<byte>()),                      // THREADID
            (0x04, new byte[] { 0x00 }),                      // MARS off
        };
        var w = new TdsWriter();
        int offset = options.Length * 5 + 1;
        foreach (var (token, data) in options)
        {
            w.Byte(token);
            w.Byte(offset >> 8); w.Byte(offset);              // big-endian offset and length
            w.Byte(data.Length >> 8); w.Byte(data.Length);
            offset += data.Length;
        }
        w.Byte(0xFF);
        foreach (var (_, data) in options) w.Bytes(data);
        _io.Send(w.ToArray());
    }

    /// <summary>Takes the packet size and database from LOGIN7 and acknowledges the login.</summary>
    private void Login(byte[] data)
    {
        var r = new TdsReader(data);
        int packetSize = BitConverter.ToInt32(data, 8);
        int dbOffset = BitConverter.ToUInt16(data, 68), dbLength = BitConverter.ToUInt16(data, 70);
        if (dbLength > 0)
        {
            r.Pos = dbOffset;
            _database = r.Unicode(dbLength);
        }
        if (packetSize >= 512 && packetSize <= 32767) _io.PacketSize = packetSize;
        Reply(w =>
        {
            EnvChange(w, 1, _database, "master");
            EnvChange(w, 2, "us_english", "");
            w.Token(0xE3, t =>
            {
                t.Byte(7);                                                   // collation: Latin1_General_CI_AS
                t.Byte(5); t.Bytes(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 });
                t.Byte(0);
            });
            w.Token(0xAD, t =>                                               // LOGINACK
            {
                t.Byte(1);                                                   // interface: T-SQL
                t.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });              // TDS 7.4
                t.BVarChar("Microsoft SQL Server");
                t.Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
            });
            EnvChange(w, 4, _io.PacketSize.ToString(), "4096");
            w.Done(DONE, 0, 0, 0);
        });
    }

    private static void EnvChange(TdsWriter w, int type, string now, string before) =>
        w.Token(0xE3, t => { t.Byte(type); t.BVarChar(now); t.BVarChar(before); });

    private void Batch(byte[] data)
    {
        var r = new TdsReader(data);
        r.SkipAllHeaders();
        string sql = r.Unicode((data.Length - r.Pos) / 2);
        Reply(w => Execute(w, sql, null, DONE));
    }

    /// <summary>Serves sp_executesql: the statement, its parameter declarations, then the values.</summary>
    private void Rpc(byte[] data)
    {
        Reply(w =>
        {
            string sql;
            var values = new Dictionary<string, object>();
            try
            {
                var r = new TdsReader(data);
                r.SkipAllHeaders();
                int nameLength = r.UShort();
                bool isExecuteSql = nameLength == 0xFFFF
                    ? r.UShort() == ProcExecuteSql
                    : string.Equals(r.Unicode(nameLength).Trim('[', ']'), "sp_executesql", StringComparison.OrdinalIgnoreCase);
                if (!isExecuteSql) throw new NotSupportedException("The SQL Server stand-in serves no procedure but sp_executesql.");
                r.UShort();                                                  // option flags
                var list = new List<(string, object)>();
                while (!r.AtEnd && r.Pos < data.Length)
                {
                    string name = r.BVarChar();
                    r.Byte();                                                // status flags
                    list.Add((name, r.TypedValue()));
                }
                sql = list.Count > 0 ? list[0].Item2 as string : null;
                if (sql == null) throw new NotSupportedException("sp_executesql was called without a statement.");
                for (int i = 2; i < list.Count; i++) values[list[i].Item1] = list[i].Item2;
            }
            catch (Exception e) when (e is NotSupportedException or ArgumentException)
            {
                Error(w, DONEPROC, e.Message);
                return;
            }
            Execute(w, sql, values, DONEINPROC);
            w.Byte(0x79); w.Int(0);                                          // RETURNSTATUS 0
            w.Done(DONEPROC, 0, 0, 0);
        });
    }

    private void Attention() => Reply(w => w.Done(DONE, DoneAttn, 0, 0));

    /// <summary>Runs the SQL and writes each result set and then the count of changed rows.</summary>
    private void Execute(TdsWriter w, string sql, Dictionary<string, object> values, int doneToken)
    {
        var output = new TdsWriter();
        int changed;
        try
        {
            changed = _engine.Execute(_database, sql, values, result =>
            {
                Results.Write(output, result);
                output.Done(doneToken, DoneMore | DoneCount, CmdSelect, result.Rows.Count);
            });
        }
        catch (EngineException e)
        {
            Error(w, doneToken, e.Message);
            return;
        }
        w.Bytes(output.ToArray());
        bool last = doneToken == DONE;
        w.Done(doneToken, (last ? 0 : DoneMore) | (changed >= 0 ? DoneCount : 0), CmdOther, Math.Max(changed, 0));
    }

    /// <summary>Writes an ERROR token of severity 16 (a SqlException for the caller) and its DONE.</summary>
    private static void Error(TdsWriter w, int doneToken, string message)
    {
        w.Token(0xAA, t =>
        {
            t.Int(50000);                                                    // number
            t.Byte(1);                                                       // state
            t.Byte(16);                                                      // class
            t.UsVarChar(message);
            t.BVarChar("SqlServerStandIn");
            t.BVarChar("");
            t.Int(1);                                                        // line
        });
        w.Done(doneToken, DoneError, 0, 0);
    }
}
