// Stands in for SQL Server: the TDS 7.4 conversation with one client (as the managed SqlClient of Mono speaks it):
// PRELOGIN (answered without encryption), LOGIN7 (any login is accepted), SQL batches, RPC calls
// (sp_executesql and stored procedures by name), transaction manager requests and attention.
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// Each request is handled to its end before the next message is read, so an attention only gets
/// its acknowledgement after the work it would cancel in SQL Server is already done.
/// </summary>
enum ColKind { Int, BigInt, SmallInt, TinyInt, Bit, Float, Real, Decimal, Money, DateTime, NVarChar, NVarCharMax, VarBinary, VarBinaryMax, Guid }

sealed class ColumnInfo
{
    public string Name;
    public ColKind Kind;
    public byte Precision = 38, Scale;
    public bool Identity;
    public ColumnInfo(string name, ColKind kind) { Name = name; Kind = kind; }
}

// A T-SQL error as the server reports it: number, severity and message.
sealed class SqlError : Exception
{
    public int Number;
    public byte Class;
    public bool Reported; // already sent to the client by a nested batch
    public SqlError(int number, string message, byte severity = 16) : base(message) { Number = number; Class = severity; }
}

interface IResultSink
{
    void ResultSet(List<ColumnInfo> columns, List<object[]> rows, bool inProc, bool count);
    void Done(long? rows, bool inProc);
    void Info(string message);
    void Fail(SqlError error);
}

// One RPC parameter or result value as it travels: name, value (long, double, decimal, string, byte[], DateTime, Guid, bool or null).
sealed class RpcParam
{
    public string Name;
    public object Value;
    public bool Output;
    public byte Type;
}

sealed class TdsSession : IResultSink
{
    const byte EnvDatabase = 1, EnvLanguage = 2, EnvPacketSize = 4, EnvCollation = 7, EnvBeginTran = 8, EnvCommitTran = 9, EnvRollbackTran = 10;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly MemoryStream output = new MemoryStream();
    int packetSize = 4096;
    Session session;
    bool error;

    public TdsSession(TcpClient client)
    {
        this.client = client;
        stream = client.GetStream();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                byte[] message;
                byte type, status;
                if (mars) { if (!ReadMars(out message, out type, out status)) break; }
                else if ((message = ReadMessage(out type, out status)) == null) break;
                Handle(message, type, status);
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        catch (Exception e) { Console.Error.WriteLine("session: " + e); }
        finally
        {
            session?.Dispose();
            client.Close();
        }
    }

    void Handle(byte[] message, byte type, byte status)
    {
        if ((status & 0x18) != 0) session?.Reset();
        switch (type)
        {
            case 0x12: Prelogin(message); break;
            case 0x10: Login(message); break;
            case 0x01: Batch(message); break;
            case 0x03: Rpc(message); break;
            case 0x0E: TransactionManager(message); break;
            case 0x06: WriteDone(0xFD, 0x20, null); Flush(); break;
            default: Fail(new SqlError(50000, "Unsupported TDS packet type " + type)); WriteDone(0xFD, 0x02, null); Flush(); break;
        }
    }

    byte[] ReadMessage(out byte type, out byte status)
    {
        type = 0; status = 0;
        var data = new MemoryStream();
        var header = new byte[8];
        bool first = true;
        while (true)
        {
            if (!ReadExactly(header, 8)) return null;
            if (first) { type = header[0]; status = header[1]; first = false; }
            int length = (header[2] << 8) | header[3];
            var body = new byte[length - 8];
            if (!ReadExactly(body, body.Length)) return null;
            data.Write(body, 0, body.Length);
            if ((header[1] & 0x01) != 0) return data.ToArray();
        }
    }

    bool ReadExactly(byte[] buffer, int count)
    {
        int done = 0;
        while (done < count)
        {
            int n = stream.Read(buffer, done, count - done);
            if (n <= 0) return false;
            done += n;
        }
        return true;
    }

    // ---- MARS: the session multiplexing protocol (SMP) carries each command's TDS packets in its own channel.
    sealed class Channel
    {
        public MemoryStream Incoming = new MemoryStream();
        public uint SendSeq, ClientWindow = 4, ReceivedSeq;
        public Queue<(uint, byte[])> Outgoing = new Queue<(uint, byte[])>();
    }

    bool mars, marsAfterLogin; // SqlClient switches to SMP once the login is answered
    readonly Dictionary<int, Channel> channels = new Dictionary<int, Channel>();
    int currentSid;

    bool ReadMars(out byte[] message, out byte type, out byte status)
    {
        message = null; type = 0; status = 0;
        var header = new byte[16];
        while (true)
        {
            if (!ReadExactly(header, 16)) return false;
            byte flags = header[1];
            int sid = BitConverter.ToUInt16(header, 2);
            int length = BitConverter.ToInt32(header, 4);
            uint seq = BitConverter.ToUInt32(header, 8), window = BitConverter.ToUInt32(header, 12);
            var payload = new byte[length - 16];
            if (!ReadExactly(payload, payload.Length)) return false;
            if (!channels.TryGetValue(sid, out var ch)) channels[sid] = ch = new Channel();
            if (window > ch.ClientWindow) ch.ClientWindow = window;
            if ((flags & 0x04) != 0) { channels.Remove(sid); continue; }
            if ((flags & 0x08) != 0)
            {
                ch.ReceivedSeq = seq;
                SendSmp(sid, 0x02, ch.SendSeq, ch.ReceivedSeq + 4, new byte[0]);
                ch.Incoming.Write(payload, 0, payload.Length);
                if (TakeMessage(ch, out message, out type, out status)) { currentSid = sid; return true; }
            }
            SendQueued(sid, ch);
        }
    }

    // A complete TDS message (packets up to end of message) from a channel's bytes, if one is there.
    static bool TakeMessage(Channel ch, out byte[] message, out byte type, out byte status)
    {
        message = null; type = 0; status = 0;
        byte[] data = ch.Incoming.ToArray();
        var body = new MemoryStream();
        int p = 0;
        while (p + 8 <= data.Length)
        {
            int length = (data[p + 2] << 8) | data[p + 3];
            if (p + length > data.Length) return false;
            if (body.Length == 0) { type = data[p]; status = data[p + 1]; }
            body.Write(data, p + 8, length - 8);
            bool last = (data[p + 1] & 0x01) != 0;
            p += length;
            if (last)
            {
                message = body.ToArray();
                ch.Incoming = new MemoryStream();
                ch.Incoming.Write(data, p, data.Length - p);
                return true;
            }
        }
        return false;
    }

    void SendSmp(int sid, byte flags, uint seq, uint window, byte[] payload)
    {
        var h = new byte[16 + payload.Length];
        h[0] = 0x53; h[1] = flags;
        BitConverter.GetBytes((ushort)sid).CopyTo(h, 2);
        BitConverter.GetBytes(h.Length).CopyTo(h, 4);
        BitConverter.GetBytes(seq).CopyTo(h, 8);
        BitConverter.GetBytes(window).CopyTo(h, 12);
        payload.CopyTo(h, 16);
        stream.Write(h, 0, h.Length);
    }

    // Sends a channel's packets as far as the client's window allows; the rest waits for its acknowledgement.
    void SendQueued(int sid, Channel ch)
    {
        while (ch.Outgoing.Count > 0 && ch.Outgoing.Peek().Item1 <= ch.ClientWindow)
        {
            var (seq, packet) = ch.Outgoing.Dequeue();
            SendSmp(sid, 0x08, seq, ch.ReceivedSeq + 4, packet);
        }
        stream.Flush();
    }

    void Flush(byte type = 0x04)
    {
        byte[] data = output.ToArray();
        output.SetLength(0);
        int max = packetSize - 8, offset = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - offset);
            bool last = offset + n >= data.Length;
            var packet = new byte[n + 8];
            packet[0] = type;
            packet[1] = (byte)(last ? 1 : 0);
            packet[2] = (byte)((n + 8) >> 8);
            packet[3] = (byte)(n + 8);
            // Bytes 4 and 5 of the header, the server process id, stay zero in every packet. SQL
            // Server puts the connection's session id there.
            packet[6] = id++;
            Buffer.BlockCopy(data, offset, packet, 8, n);
            if (mars) { var ch = channels[currentSid]; ch.Outgoing.Enqueue((++ch.SendSeq, packet)); }
            else stream.Write(packet, 0, packet.Length);
            offset += n;
        } while (offset < data.Length);
        if (mars) SendQueued(currentSid, channels[currentSid]);
        else stream.Flush();
    }

    // ---- writing tokens
    void B(byte v) => output.WriteByte(v);
    void U16(int v) { B((byte)v); B((byte)(v >> 8)); }
    void I32(int v) { U16(v & 0xFFFF); U16((v >> 16) & 0xFFFF); }
    void I64(long v) { I32((int)v); I32((int)(v >> 32)); }
    void Bytes(byte[] v) => output.Write(v, 0, v.Length);
    void BVarChar(string s) { s ??= ""; B((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    void UsVarChar(string s) { s ??= ""; U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    void EnvChange(byte kind, byte[] newValue, byte[] oldValue)
    {
        B(0xE3);
        U16(1 + 1 + newValue.Length + 1 + oldValue.Length);
        B(kind);
        B((byte)newValue.Length); Bytes(newValue);
        B((byte)oldValue.Length); Bytes(oldValue);
    }

    void EnvChange(byte kind, string newValue, string oldValue)
    {
        B(0xE3);
        U16(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2);
        B(kind);
        BVarChar(newValue);
        BVarChar(oldValue);
    }

    // curcmd 0xC1 (SELECT) counts rows read; SqlClient adds only other commands' counts to RecordsAffected.
    void WriteDone(byte token, int status, long? count, int curcmd = 0xC3)
    {
        B(token);
        U16(status | (count.HasValue ? 0x10 : 0));
        U16(count.HasValue ? curcmd : 0);
        I64(count ?? 0);
    }

    void Message(byte token, int number, byte state, byte severity, string text)
    {
        const string server = "SQLSTANDIN";
        B(token);
        U16(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4);
        // Every error and info message carries state 1, an empty procedure name and line number 1.
        // SQL Server reports the real state, the procedure and the line within the batch.
        I32(number); B(state); B(severity); UsVarChar(text); BVarChar(server); BVarChar(""); I32(1);
    }

    // ---- IResultSink
    public void ResultSet(List<ColumnInfo> columns, List<object[]> rows, bool inProc, bool count)
    {
        B(0x81);
        U16(columns.Count);
        foreach (var c in columns)
        {
            I32(0);
            U16(c.Identity ? 0x0011 : 0x0009); // nullable always: SqlClient reads a non-nullable INTN without its length
            TypeInfo(c);
            BVarChar(c.Name);
        }
        foreach (var row in rows)
        {
            B(0xD1);
            for (int i = 0; i < columns.Count; i++) Value(columns[i], row[i]);
        }
        WriteDone(inProc ? (byte)0xFF : (byte)0xFD, 0x01, count ? rows.Count : null, 0xC1);
    }

    public void Done(long? rows, bool inProc) => WriteDone(inProc ? (byte)0xFF : (byte)0xFD, 0x01, rows);

    public void Info(string message) => Message(0xAB, 0, 1, 0, message);

    public void Fail(SqlError e)
    {
        error = true;
        Message(0xAA, e.Number, 1, e.Class, e.Message);
    }

    void TypeInfo(ColumnInfo c)
    {
        switch (c.Kind)
        {
            case ColKind.Int: B(0x26); B(4); break;
            case ColKind.BigInt: B(0x26); B(8); break;
            case ColKind.SmallInt: B(0x26); B(2); break;
            case ColKind.TinyInt: B(0x26); B(1); break;
            case ColKind.Bit: B(0x68); B(1); break;
            case ColKind.Float: B(0x6D); B(8); break;
            case ColKind.Real: B(0x6D); B(4); break;
            case ColKind.Decimal: B(0x6A); B(17); B(c.Precision); B(c.Scale); break;
            case ColKind.Money: B(0x6E); B(8); break;
            case ColKind.DateTime: B(0x6F); B(8); break;
            case ColKind.NVarChar: B(0xE7); U16(8000); Bytes(Collation); break;
            case ColKind.NVarCharMax: B(0xE7); U16(0xFFFF); Bytes(Collation); break;
            case ColKind.VarBinary: B(0xA5); U16(8000); break;
            case ColKind.VarBinaryMax: B(0xA5); U16(0xFFFF); break;
            case ColKind.Guid: B(0x24); B(16); break;
        }
    }

    void Value(ColumnInfo c, object v)
    {
        switch (c.Kind)
        {
            case ColKind.Int: if (v == null) B(0); else { B(4); I32((int)Convert.ToInt64(v)); } break;
            case ColKind.BigInt: if (v == null) B(0); else { B(8); I64(Convert.ToInt64(v)); } break;
            case ColKind.SmallInt: if (v == null) B(0); else { B(2); U16((short)Convert.ToInt64(v)); } break;
            case ColKind.TinyInt: if (v == null) B(0); else { B(1); B((byte)Convert.ToInt64(v)); } break;
            case ColKind.Bit: if (v == null) B(0); else { B(1); B((byte)(Convert.ToDouble(v) != 0 ? 1 : 0)); } break;
            case ColKind.Float: if (v == null) B(0); else { B(8); I64(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v))); } break;
            case ColKind.Real: if (v == null) B(0); else { B(4); I32(BitConverter.SingleToInt32Bits(Convert.ToSingle(v))); } break;
            case ColKind.Money:
                if (v == null) B(0);
                else
                {
                    long m = (long)Math.Round(Convert.ToDecimal(v) * 10000m);
                    B(8); I32((int)(m >> 32)); I32((int)m);
                }
                break;
            case ColKind.Decimal:
                if (v == null) B(0);
                else
                {
                    decimal d = Math.Round(Convert.ToDecimal(v), c.Scale);
                    var unscaled = new System.Numerics.BigInteger(Math.Abs(d) * Pow10(c.Scale));
                    var mag = new byte[16];
                    var raw = unscaled.ToByteArray();
                    Array.Copy(raw, mag, Math.Min(raw.Length, 16));
                    B(17); B((byte)(d < 0 ? 0 : 1)); Bytes(mag);
                }
                break;
            case ColKind.DateTime:
                if (v == null) B(0);
                else
                {
                    DateTime t = (DateTime)v;
                    var origin = new DateTime(1900, 1, 1);
                    int days = (int)Math.Floor((t - origin).TotalDays);
                    long ticks = (long)Math.Round((t - origin.AddDays(days)).TotalMilliseconds * 0.3);
                    if (ticks >= 25920000) { days++; ticks = 0; }
                    B(8); I32(days); I32((int)ticks);
                }
                break;
            case ColKind.NVarChar:
                if (v == null) U16(0xFFFF);
                else { var b = Encoding.Unicode.GetBytes((string)v); U16(b.Length); Bytes(b); }
                break;
            case ColKind.VarBinary:
                if (v == null) U16(0xFFFF);
                else { var b = (byte[])v; U16(b.Length); Bytes(b); }
                break;
            case ColKind.NVarCharMax:
            case ColKind.VarBinaryMax:
                if (v == null) I64(-1);
                else
                {
                    var b = v as byte[] ?? Encoding.Unicode.GetBytes((string)v);
                    I64(b.Length);
                    if (b.Length > 0) { I32(b.Length); Bytes(b); }
                    I32(0);
                }
                break;
            case ColKind.Guid:
                if (v == null) B(0); else { B(16); Bytes(((Guid)v).ToByteArray()); }
                break;
        }
    }

    static decimal Pow10(int n) { decimal r = 1; for (int i = 0; i < n; i++) r *= 10; return r; }

    // ---- requests
    void Prelogin(byte[] request)
    {
        bool wantsMars = false;
        for (int i = 0; i + 5 <= request.Length && request[i] != 0xFF; i += 5)
        {
            int offset0 = (request[i + 1] << 8) | request[i + 2], length0 = (request[i + 3] << 8) | request[i + 4];
            if (request[i] == 4 && length0 > 0 && offset0 < request.Length) wantsMars = request[offset0] == 1;
        }
        // Options: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (as the client asks).
        byte[][] values = { new byte[] { 11, 0, 0x0C, 0x38, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { (byte)(wantsMars ? 1 : 0) } };
        int offset = values.Length * 5 + 1;
        for (int i = 0; i < values.Length; i++)
        {
            B((byte)i); B((byte)(offset >> 8)); B((byte)offset); B((byte)(values[i].Length >> 8)); B((byte)values[i].Length);
            offset += values[i].Length;
        }
        B(0xFF);
        foreach (var v in values) Bytes(v);
        Flush();
        marsAfterLogin = wantsMars;
    }

    void Login(byte[] m)
    {
        int requested = BitConverter.ToInt32(m, 8);
        string database = LoginString(m, 68);
        // Integrated security sends an SSPI token here; like SQL logins, it is accepted as it is.
        session = new Session(database);
        if (requested >= 512 && requested <= 32767) packetSize = requested;
        EnvChange(EnvDatabase, string.IsNullOrEmpty(database) ? "master" : database, "master");
        EnvChange(EnvCollation, Collation, new byte[0]);
        EnvChange(EnvLanguage, "us_english", "");
        EnvChange(EnvPacketSize, packetSize.ToString(), "4096");
        // LOGINACK: interface SQL, TDS 7.4, program name, server version 11.0.3128.
        var name = "Microsoft SQL Server";
        B(0xAD); U16(1 + 4 + 1 + name.Length * 2 + 4);
        B(1); B(0x74); B(0); B(0); B(4); BVarChar(name); B(11); B(0); B(0x0C); B(0x38);
        WriteDone(0xFD, 0, null);
        int saved = packetSize;
        packetSize = 4096;
        Flush();
        packetSize = saved;
        mars = marsAfterLogin;
    }

    static string LoginString(byte[] m, int at)
    {
        int offset = BitConverter.ToUInt16(m, at), length = BitConverter.ToUInt16(m, at + 2);
        if (length == 0 || offset + length * 2 > m.Length) return "";
        return Encoding.Unicode.GetString(m, offset, length * 2);
    }

    static int SkipAllHeaders(byte[] m)
    {
        if (m.Length < 4) return 0;
        int total = BitConverter.ToInt32(m, 0);
        return total >= 4 && total <= m.Length ? total : 0;
    }

    void Batch(byte[] m)
    {
        int start = SkipAllHeaders(m);
        string sql = Encoding.Unicode.GetString(m, start, m.Length - start);
        error = false;
        long before = session.TransactionId;
        session.ExecuteBatch(sql, this, null);
        TransactionEnvChange(before);
        WriteDone(0xFD, error ? 0x02 : 0, null);
        Flush();
    }

    void TransactionEnvChange(long before)
    {
        long after = session.TransactionId;
        if (before == after) return;
        if (before != 0) EnvChange(session.LastEndWasCommit ? EnvCommitTran : EnvRollbackTran, new byte[0], BitConverter.GetBytes(before));
        if (after != 0) EnvChange(EnvBeginTran, BitConverter.GetBytes(after), new byte[0]);
    }

    void TransactionManager(byte[] m)
    {
        int p = SkipAllHeaders(m);
        int request = BitConverter.ToUInt16(m, p);
        long before = session.TransactionId;
        error = false;
        try
        {
            switch (request)
            {
                case 5: session.BeginTransaction(); break;
                case 7: session.Commit(); break;
                case 8: session.Rollback(null); break;
                // A save-transaction request succeeds without creating a savepoint, and the
                // rollback request ignores any savepoint name the client sends. SQL Server marks
                // or rolls back to the named savepoint.
                case 9: break;
                default: throw new SqlError(50000, "Unsupported transaction manager request " + request);
            }
        }
        catch (SqlError e) { Fail(e); }
        TransactionEnvChange(before);
        WriteDone(0xFD, error ? 0x02 : 0, null);
        Flush();
    }

    void Rpc(byte[] m)
    {
        int p = SkipAllHeaders(m);
        long before = session.TransactionId;
        error = false;
        while (p < m.Length)
        {
            string name;
            int nameLength = BitConverter.ToUInt16(m, p); p += 2;
            if (nameLength == 0xFFFF)
            {
                int id = BitConverter.ToUInt16(m, p); p += 2;
                name = id switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", _ => "proc#" + id };
            }
            else { name = Encoding.Unicode.GetString(m, p, nameLength * 2); p += nameLength * 2; }
            p += 2; // option flags
            var parameters = new List<RpcParam>();
            while (p < m.Length && m[p] != 0x80 && m[p] != 0xFF && m[p] != 0xFE)
                parameters.Add(ReadParam(m, ref p));
            if (p < m.Length) p++;
            RunRpc(name, parameters);
        }
        TransactionEnvChange(before);
        Flush();
    }

    void RunRpc(string name, List<RpcParam> parameters)
    {
        int status = 0;
        List<RpcParam> outputs = null;
        try
        {
            if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                string stmt = parameters.Count > 0 ? Convert.ToString(parameters[0].Value) : "";
                var values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                var declared = parameters.Count > 1 ? Convert.ToString(parameters[1].Value) : "";
                foreach (var prm in parameters.Skip(2)) values[prm.Name] = prm.Value;
                outputs = parameters.Skip(2).Where(x => x.Output).ToList();
                session.ExecuteBatch(stmt, this, new Scope(values, declared, true));
                foreach (var o in outputs) o.Value = session.LastScope?.Get(o.Name);
            }
            else
            {
                outputs = parameters.Where(x => x.Output).ToList();
                status = session.CallProcedure(name, parameters, this);
            }
        }
        catch (SqlError e) { if (!e.Reported) Fail(e); }
        B(0x79); I32(status);
        if (outputs != null)
        {
            int ordinal = 0;
            foreach (var o in outputs)
            {
                // The returned type comes from the output value itself, with text widened to
                // nvarchar(max). SQL Server returns the type the parameter was declared with.
                var col = Session.ColumnFor(o.Value);
                // The ordinal counts only the output parameters, starting at 0. In SQL Server it
                // is the parameter's position in the original RPC call.
                B(0xAC); U16(ordinal++); BVarChar(o.Name); B(1); I32(0); U16(0x0009);
                if (col.Kind == ColKind.NVarChar) col.Kind = ColKind.NVarCharMax;
                TypeInfo(col);
                Value(col, o.Value);
            }
        }
        WriteDone(0xFE, error ? 0x02 : 0, null);
    }

    // ---- reading RPC parameters (TYPE_INFO and value as the client sends them)
    static RpcParam ReadParam(byte[] m, ref int p)
    {
        var prm = new RpcParam();
        int nameLength = m[p++];
        prm.Name = Encoding.Unicode.GetString(m, p, nameLength * 2); p += nameLength * 2;
        prm.Output = (m[p++] & 0x01) != 0;
        byte type = m[p++];
        prm.Type = type;
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    p++; // max length
                    int len = m[p++];
                    prm.Value = len == 0 ? null : Fixed(type, m, p, len);
                    p += len;
                    break;
                }
            case 0x6A: case 0x6C:
                {
                    p++; byte precision = m[p++]; byte scale = m[p++];
                    int len = m[p++];
                    if (len == 0) { prm.Value = null; break; }
                    bool positive = m[p] == 1;
                    var mag = new byte[len];
                    Array.Copy(m, p + 1, mag, 0, len - 1);
                    var big = new System.Numerics.BigInteger(mag);
                    decimal d = (decimal)big / Pow10(scale);
                    prm.Value = positive ? d : -d;
                    p += len;
                    break;
                }
            case 0x28:
                {
                    int len = m[p++];
                    prm.Value = len == 0 ? null : new DateTime(1, 1, 1).AddDays(m[p] | (m[p + 1] << 8) | (m[p + 2] << 16));
                    p += len;
                    break;
                }
            case 0x29: case 0x2A: case 0x2B:
                {
                    byte scale = m[p++];
                    int len = m[p++];
                    if (len == 0) { prm.Value = null; break; }
                    int timeLength = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    long units = 0;
                    for (int i = timeLength - 1; i >= 0; i--) units = (units << 8) | m[p + i];
                    long ticks = units * (long)Math.Pow(10, 7 - scale);
                    if (type == 0x29) prm.Value = new DateTime(1900, 1, 1).AddTicks(ticks);
                    else
                    {
                        int days = m[p + timeLength] | (m[p + timeLength + 1] << 8) | (m[p + timeLength + 2] << 16);
                        var t = new DateTime(1, 1, 1).AddDays(days).AddTicks(ticks);
                        // The offset is folded into a plain DateTime, so the result no longer
                        // carries it. SQL Server keeps a datetimeoffset value.
                        if (type == 0x2B) t = t.AddMinutes(BitConverter.ToInt16(m, p + timeLength + 3));
                        prm.Value = t;
                    }
                    p += len;
                    break;
                }
            case 0xE7: case 0xA7: case 0xEF: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = BitConverter.ToUInt16(m, p); p += 2;
                    bool text = type != 0xA5 && type != 0xAD;
                    if (text) p += 5;
                    byte[] data;
                    if (max == 0xFFFF) data = ReadPlp(m, ref p);
                    else
                    {
                        int len = BitConverter.ToUInt16(m, p); p += 2;
                        if (len == 0xFFFF) data = null;
                        else { data = new byte[len]; Array.Copy(m, p, data, 0, len); p += len; }
                    }
                    // Single-byte text is always decoded as Latin-1, and the collation bytes
                    // skipped above are ignored. SQL Server uses the code page of the collation
                    // the client sent.
                    prm.Value = data == null ? null : !text ? data : (type == 0xE7 || type == 0xEF) ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                    break;
                }
            case 0x63: case 0x23: case 0x22:
                {
                    p += 4;
                    if (type != 0x22) p += 5;
                    int len = BitConverter.ToInt32(m, p); p += 4;
                    if (len < 0) { prm.Value = null; break; }
                    var data = new byte[len]; Array.Copy(m, p, data, 0, len); p += len;
                    prm.Value = type == 0x63 ? Encoding.Unicode.GetString(data) : type == 0x23 ? Encoding.Latin1.GetString(data) : data;
                    break;
                }
            case 0x30: prm.Value = (long)m[p]; p += 1; break;
            case 0x34: prm.Value = (long)BitConverter.ToInt16(m, p); p += 2; break;
            case 0x38: prm.Value = (long)BitConverter.ToInt32(m, p); p += 4; break;
            case 0x7F: prm.Value = BitConverter.ToInt64(m, p); p += 8; break;
            case 0x32: prm.Value = m[p] != 0; p += 1; break;
            case 0x3E: prm.Value = BitConverter.ToDouble(m, p); p += 8; break;
            case 0x3B: prm.Value = (double)BitConverter.ToSingle(m, p); p += 4; break;
            case 0x3D: prm.Value = Fixed(0x6F, m, p, 8); p += 8; break;
            // Any other type, such as XML or a table-valued parameter, fails the call with error
            // 50000. SQL Server accepts those types.
            default: throw new SqlError(50000, "Unsupported parameter type 0x" + type.ToString("X2"));
        }
        return prm;
    }

    static byte[] ReadPlp(byte[] m, ref int p)
    {
        long total = BitConverter.ToInt64(m, p); p += 8;
        if (total == -1) return null;
        var data = new MemoryStream();
        while (true)
        {
            int chunk = BitConverter.ToInt32(m, p); p += 4;
            if (chunk == 0) break;
            data.Write(m, p, chunk); p += chunk;
        }
        return data.ToArray();
    }

    static object Fixed(byte type, byte[] m, int p, int len)
    {
        switch (type)
        {
            case 0x26: return len == 1 ? m[p] : len == 2 ? BitConverter.ToInt16(m, p) : len == 4 ? BitConverter.ToInt32(m, p) : BitConverter.ToInt64(m, p);
            case 0x68: return m[p] != 0;
            case 0x6D: return len == 4 ? BitConverter.ToSingle(m, p) : BitConverter.ToDouble(m, p);
            case 0x6E:
                if (len == 4) return BitConverter.ToInt32(m, p) / 10000m;
                return (((long)BitConverter.ToInt32(m, p) << 32) | BitConverter.ToUInt32(m, p + 4)) / 10000m;
            case 0x6F:
                if (len == 4) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, p)).AddMinutes(BitConverter.ToUInt16(m, p + 2));
                return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, p)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, p + 4) / 0.3));
            case 0x24: var g = new byte[16]; Array.Copy(m, p, g, 0, 16); return new Guid(g);
        }
        return null;
    }
}
