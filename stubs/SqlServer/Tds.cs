// Stand-in for Microsoft SQL Server: the TDS protocol side (PRELOGIN, LOGIN7, SQL batch, RPC sp_executesql,
// transaction manager requests, attention) as System.Data.SqlClient (Mono's) speaks it over TCP, unencrypted.
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

// A result set, ready to be written as COLMETADATA + ROW tokens.
class ResultSet { public List<string> Names = new(); public List<T> Types = new(); public List<object[]> Rows = new(); }

// Writes the token stream of one response.
class TokenWriter
{
    public MemoryStream M = new();
    public bool InRpc;
    void B(byte b) => M.WriteByte(b);
    void U16(int v) { B((byte)v); B((byte)(v >> 8)); }
    void I32(int v) => M.Write(BitConverter.GetBytes(v));
    void I64(long v) => M.Write(BitConverter.GetBytes(v));
    void BVar(string s) { B((byte)s.Length); M.Write(Encoding.Unicode.GetBytes(s)); }
    void UsVar(string s) { U16(s.Length); M.Write(Encoding.Unicode.GetBytes(s)); }
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    public void LoginAck(uint tdsVersion, int packetSize)
    {
        // The login reply always names master as the current database, whatever database the
        // LOGIN7 request asks for. SQL Server instead switches to the requested database and
        // reports that name in this ENVCHANGE.
        EnvChange(1, Encoding.Unicode.GetBytes("master"), Encoding.Unicode.GetBytes("master"), true);
        EnvChange(7, Collation, Array.Empty<byte>(), false);
        EnvChange(4, Encoding.Unicode.GetBytes(packetSize.ToString()), Encoding.Unicode.GetBytes("4096"), true);
        var name = "Microsoft SQL Server";
        B(0xAD); U16(1 + 4 + 1 + name.Length * 2 + 4); B(1);
        B((byte)(tdsVersion >> 24)); B((byte)(tdsVersion >> 16)); B((byte)(tdsVersion >> 8)); B((byte)tdsVersion);
        BVar(name); B(15); B(0); B(0x07); B(0xD0);
        Done(0xFD, 0, 0, 0);
    }

    // ENVCHANGE; string values carry a character count, byte values a byte count.
    public void EnvChange(int type, byte[] nv, byte[] ov, bool chars)
    {
        B(0xE3); U16(1 + 2 + nv.Length + ov.Length); B((byte)type);
        B((byte)(chars ? nv.Length / 2 : nv.Length)); M.Write(nv);
        B((byte)(chars ? ov.Length / 2 : ov.Length)); M.Write(ov);
    }

    public void Done(int token, int status, int curCmd, long count) { B((byte)token); U16(status); U16(curCmd); I64(count); }
    public void StmtDone(int curCmd, long count) => Done(InRpc ? 0xFF : 0xFD, 0x11, curCmd, count);
    public void Final(bool error)
    {
        // The RETURNSTATUS token always carries 0. SQL Server returns the actual return value of
        // the procedure it ran.
        if (InRpc) { B(0x79); I32(0); Done(0xFE, error ? 2 : 0, 0, 0); }
        else Done(0xFD, error ? 2 : 0, 0, 0);
    }

    public void Error(int number, string msg, int cls = 16)
    {
        var srv = "STANDIN";
        B(0xAA); U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + srv.Length * 2 + 1 + 4);
        I32(number); B(1); B((byte)cls); UsVar(msg); BVar(srv); BVar(""); I32(1);
    }

    public void Result(ResultSet rs)
    {
        int n = rs.Types.Count;
        B(0x81); U16(n);
        for (int i = 0; i < n; i++)
        {
            // Every column goes out with user type 0 and flags that mark it nullable, even one
            // declared NOT NULL. SQL Server sets the nullable flag from the column's definition.
            I32(0); U16(1);
            var t = rs.Types[i];
            switch (t.K)
            {
                case 'i': B(0x26); B(4); break;
                case 'l': B(0x26); B(8); break;
                case 'x': B(0x68); B(1); break;
                case 'f': B(0x6D); B(8); break;
                case 'd': B(0x6C); B(17); B((byte)Math.Max(t.P, 1)); B((byte)t.S); break;
                case 't': B(0x6F); B(8); break;
                case 'b': B(0xA5); U16(0xFFFF); break;
                // Every string column is described as nvarchar(max), and binary columns as
                // varbinary(max), whatever length they were declared with. SQL Server sends each
                // column's declared type and length.
                default: B(0xE7); U16(0xFFFF); M.Write(Collation); break;
            }
            BVar(rs.Names[i] ?? "");
        }
        foreach (var row in rs.Rows)
        {
            B(0xD1);
            for (int i = 0; i < n; i++) Value(rs.Types[i], row[i]);
        }
    }

    void Value(T t, object v)
    {
        switch (t.K)
        {
            case 'i': if (v == null) B(0); else { B(4); I32((int)v); } break;
            case 'l': if (v == null) B(0); else { B(8); I64((long)v); } break;
            case 'x': if (v == null) B(0); else { B(1); B((byte)((bool)v ? 1 : 0)); } break;
            case 'f': if (v == null) B(0); else { B(8); M.Write(BitConverter.GetBytes((double)v)); } break;
            case 'd':
                if (v == null) { B(0); break; }
                var d = Math.Round((decimal)v, t.S, MidpointRounding.AwayFromZero);
                B(17); B((byte)(d < 0 ? 0 : 1));
                var bits = decimal.GetBits(Math.Abs(d));
                var mag = new System.Numerics.BigInteger(new decimal(bits[0], bits[1], bits[2], false, 0));
                int sc = (bits[3] >> 16) & 0xFF;
                mag *= System.Numerics.BigInteger.Pow(10, t.S - sc);
                var bytes = new byte[16]; var mb = mag.ToByteArray(); Array.Copy(mb, bytes, Math.Min(16, mb.Length));
                M.Write(bytes); break;
            case 't':
                if (v == null) { B(0); break; }
                var dt = (DateTime)v; var b0 = new DateTime(1900, 1, 1);
                B(8); I32((int)(dt.Date - b0).TotalDays); I32((int)Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3)); break;
            default:
                if (v == null) { I64(-1); break; }
                var data = v as byte[] ?? Encoding.Unicode.GetBytes((string)v);
                I64(data.Length); if (data.Length > 0) { I32(data.Length); M.Write(data); }
                I32(0); break;
        }
    }
}

// One client connection.
class TdsConnection
{
    readonly NetworkStream s;
    readonly Session ses;
    int packetSize = 4096;
    public TdsConnection(TcpClient c, Engine e) { s = c.GetStream(); ses = new Session(e); }

    byte[] ReadExact(int n)
    {
        var b = new byte[n]; int o = 0;
        while (o < n) { int r = s.Read(b, o, n - o); if (r <= 0) throw new EndOfStreamException(); o += r; }
        return b;
    }

    (int type, int status, byte[] data) ReadMessage()
    {
        var ms = new MemoryStream(); int type, status, first = -1;
        while (true)
        {
            var h = ReadExact(8); type = h[0]; status = h[1];
            if (first < 0) first = status;
            int len = (h[2] << 8) | h[3];
            ms.Write(ReadExact(len - 8));
            if ((status & 1) != 0) break;
        }
        return (type, first, ms.ToArray());
    }

    void Send(byte[] data)
    {
        int max = packetSize - 8, off = 0; byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - off);
            // The two SPID bytes of the header are always zero. SQL Server puts the session id of
            // the connection there.
            var h = new byte[] { 4, (byte)(off + n >= data.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, id++, 0 };
            s.Write(h); s.Write(data, off, n); off += n;
        } while (off < data.Length);
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, d) = ReadMessage();
                if ((status & 0x18) != 0) ses.Reset();
                var w = new TokenWriter();
                switch (type)
                {
                    case 18: Send(PreLogin()); continue;
                    case 16:
                        uint ver = BitConverter.ToUInt32(d, 4);
                        int ps = BitConverter.ToInt32(d, 8); var w0 = new TokenWriter();
                        // LOGIN7 is answered with LOGINACK without reading the user name or
                        // password, so any credentials are accepted. SQL Server checks them and
                        // refuses a failed login with error 18456.
                        w0.LoginAck(ver, ps <= 0 ? 4096 : ps); Send(w0.M.ToArray()); packetSize = ps <= 512 ? 4096 : ps; continue;
                    // Attention is acknowledged at once. Each request runs to its end before the
                    // next message is read, so nothing is cancelled here, whereas SQL Server stops
                    // the request it is running.
                    case 6: w.Done(0xFD, 0x20, 0, 0); break;
                    case 1: ses.RunBatch(Encoding.Unicode.GetString(d, Headers(d), d.Length - Headers(d)), null, w); break;
                    // Any exception raised while decoding or running the RPC is reported as error
                    // 50000. SQL Server gives each error its own number.
                    case 3: try { Rpc(d, w); } catch (Exception ex) when (ex is not IOException) { Console.Error.WriteLine("[sqlserver] " + ex.Message); w = new TokenWriter { InRpc = true }; w.Error(50000, ex.Message); w.Final(true); } break;
                    case 14: Tm(d, w); break;
                    default: w.Error(50000, "Unsupported request " + type); w.Final(true); break;
                }
                Send(w.M.ToArray());
            }
        }
        catch (EndOfStreamException) { }
        catch (IOException) { }
        catch (Exception ex) { Console.Error.WriteLine(ex); }
        finally { ses.Close(); s.Dispose(); }
    }

    static int Headers(byte[] d) => d.Length >= 4 && BitConverter.ToInt32(d, 0) is int n && n >= 4 && n <= d.Length && n < 1000 ? n : 0;

    static byte[] PreLogin()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
        var opts = new (byte tok, byte[] val)[] { (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, Array.Empty<byte>()), (4, new byte[] { 0 }) };
        var ms = new MemoryStream(); int off = opts.Length * 5 + 1;
        foreach (var o in opts) { ms.WriteByte(o.tok); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off); ms.WriteByte(0); ms.WriteByte((byte)o.val.Length); off += o.val.Length; }
        ms.WriteByte(0xFF);
        foreach (var o in opts) ms.Write(o.val);
        return ms.ToArray();
    }

    void Tm(byte[] d, TokenWriter w)
    {
        int p = Headers(d); int req = BitConverter.ToUInt16(d, p);
        try
        {
            // The transaction descriptor is always 1, where SQL Server gives each transaction its
            // own. Request types other than begin, commit and rollback, such as save point
            // requests, are answered with DONE and do nothing.
            var desc = BitConverter.GetBytes(1L);
            if (req == 5) { ses.Begin(); w.EnvChange(8, desc, Array.Empty<byte>(), false); }
            else if (req == 7) { ses.Commit(); w.EnvChange(9, Array.Empty<byte>(), desc, false); }
            else if (req == 8) { ses.Rollback(); w.EnvChange(10, Array.Empty<byte>(), desc, false); }
            w.Done(0xFD, 0, 0, 0);
        }
        catch (Exception ex) { w.Error(50000, ex.Message); w.Final(true); }
    }

    // RPC: sp_executesql @stmt, @params, @p1.. (other procedures by name run as EXEC with named arguments).
    void Rpc(byte[] d, TokenWriter w)
    {
        w.InRpc = true;
        int p = Headers(d); string proc = null; int id = 0;
        int nl = BitConverter.ToUInt16(d, p); p += 2;
        if (nl == 0xFFFF) { id = BitConverter.ToUInt16(d, p); p += 2; } else { proc = Encoding.Unicode.GetString(d, p, nl * 2); p += nl * 2; }
        p += 2; // option flags
        var pars = new List<(string name, object val, T type)>();
        while (p < d.Length && d[p] != 0x80 && d[p] != 0xFF)
        {
            int l = d[p++]; string name = Encoding.Unicode.GetString(d, p, l * 2); p += l * 2; p++; // status
            var (v, t) = ReadParam(d, ref p); pars.Add((name, v, t));
        }
        if (id == 10 || (proc != null && proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase)))
        {
            var sql = (string)pars[0].val;
            var vars = new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase);
            var decl = pars.Count > 1 ? pars[1].val as string : null;
            var declTypes = Engine.ParseParamDecl(decl);
            for (int i = 2; i < pars.Count; i++)
            {
                var nm = pars[i].name.TrimStart('@').ToUpperInvariant();
                var t = declTypes.TryGetValue(nm, out var dt) ? dt : pars[i].type;
                vars[nm] = new Var { Type = t, Value = Conv.To(pars[i].val, pars[i].type, t) };
            }
            ses.RunBatch(sql, vars, w);
        }
        else
        {
            var sb = new StringBuilder("EXEC " + proc);
            var vars = new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < pars.Count; i++)
            {
                var nm = "RPCARG" + i; vars[nm] = new Var { Type = pars[i].type, Value = pars[i].val };
                sb.Append(i == 0 ? " " : ", ").Append(pars[i].name.Length > 0 ? pars[i].name + "=" : "").Append("@" + nm);
            }
            ses.RunBatch(sb.ToString(), vars, w);
        }
    }

    static (object, T) ReadParam(byte[] d, ref int p)
    {
        int type = d[p++];
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x6E: case 0x24:
                {
                    p++; int len = d[p++];
                    if (len == 0) return (null, type == 0x6F ? T.DateTime : T.Int);
                    var v = d.AsSpan(p, len); p += len;
                    switch (type)
                    {
                        case 0x26: return len == 8 ? (BitConverter.ToInt64(v), T.BigInt) : len == 4 ? ((long)BitConverter.ToInt32(v), T.Int) : len == 2 ? ((long)BitConverter.ToInt16(v), T.Int) : ((long)v[0], T.Int);
                        case 0x68: return ((long)v[0], T.Bit);
                        case 0x6D: return (len == 8 ? BitConverter.ToDouble(v) : BitConverter.ToSingle(v), T.Float);
                        case 0x6F:
                            var dt = new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v[4..]) / 0.3));
                            return (Conv.Iso(dt), T.DateTime);
                        case 0x24: return (new Guid(v).ToString().ToUpperInvariant(), T.Str(36));
                        case 0x6E: return ((double)(len == 8 ? ((long)BitConverter.ToInt32(v) << 32 | BitConverter.ToUInt32(v[4..])) : BitConverter.ToInt32(v)) / 10000.0, T.Dec(19, 4));
                        default: return (null, T.Int);
                    }
                }
            case 0x6A: case 0x6C:
                {
                    p++; int prec = d[p++], sc = d[p++]; int len = d[p++]; var t = T.Dec(prec, sc);
                    if (len == 0) return (null, t);
                    bool pos = d[p] == 1; var mag = new System.Numerics.BigInteger(d.AsSpan(p + 1, len - 1), true); p += len;
                    var val = (decimal)mag / (decimal)Math.Pow(10, sc); if (!pos) val = -val;
                    return (sc == 0 ? (object)(long)val : (double)val, t);
                }
            case 0xE7: case 0xA7: case 0xEF: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = BitConverter.ToUInt16(d, p); p += 2;
                    bool bin = type == 0xA5 || type == 0xAD;
                    if (!bin) p += 5;
                    byte[] data;
                    if (max == 0xFFFF)
                    {
                        long total = BitConverter.ToInt64(d, p); p += 8;
                        if (total == -1) return (null, bin ? T.Bin : T.Str(-1));
                        var ms = new MemoryStream();
                        while (true) { int cl = BitConverter.ToInt32(d, p); p += 4; if (cl == 0) break; ms.Write(d, p, cl); p += cl; }
                        data = ms.ToArray();
                    }
                    else
                    {
                        int len = BitConverter.ToUInt16(d, p); p += 2;
                        if (len == 0xFFFF) return (null, bin ? T.Bin : T.Str(-1));
                        data = d.AsSpan(p, len).ToArray(); p += len;
                    }
                    if (bin) return (data, T.Bin);
                    var s = type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                    return (s, T.Str(-1));
                }
            case 0x63: case 0x23: case 0x22: // ntext, text, image
                {
                    p += 4; if (type != 0x22) p += 5;
                    int len = BitConverter.ToInt32(d, p); p += 4;
                    if (len < 0) return (null, type == 0x22 ? T.Bin : T.Str(-1));
                    var data = d.AsSpan(p, len).ToArray(); p += len;
                    if (type == 0x22) return (data, T.Bin);
                    return (type == 0x63 ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data), T.Str(-1));
                }
            case 0x2A: // datetime2
                {
                    int sc = d[p++]; int len = d[p++]; if (len == 0) return (null, T.DateTime);
                    int tl = len - 3; long ticks = 0; for (int i = tl - 1; i >= 0; i--) ticks = ticks << 8 | d[p + i];
                    int days = d[p + tl] | d[p + tl + 1] << 8 | d[p + tl + 2] << 16; p += len;
                    var dt = new DateTime(1, 1, 1).AddDays(days).AddTicks(ticks * (long)Math.Pow(10, 7 - sc));
                    return (Conv.Iso(dt), T.DateTime);
                }
            default: throw new Exception("Unsupported parameter type 0x" + type.ToString("X2"));
        }
    }
}
