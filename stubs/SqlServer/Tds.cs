// Stand-in for SQL Server, protocol side: TDS 7.4 as Mono's SqlClient speaks it (PRELOGIN without encryption, LOGIN7 with a
// SQL login or Integrated Security through SPNEGO/NTLM, MARS over SMP, SQL batches, RPC with sp_executesql, transaction
// manager requests). Every login is accepted. Statements run through Engine (SQLite underneath).
using System.Net.Sockets;
using System.Text;

sealed class TdsConnection
{
    readonly NetworkStream net;
    readonly Server server;
    bool smp, marsRequested;
    Session session;
    readonly Dictionary<ushort, MemoryStream> pending = new();
    readonly Dictionary<ushort, uint> sendSeq = new();
    readonly Dictionary<ushort, uint> recvSeq = new();
    string database;
    const int PacketSize = 4096;

    public TdsConnection(TcpClient c, Server s) { net = c.GetStream(); server = s; }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (sid, type, msg) = ReadMessage();
                if (msg == null) return;
                Handle(sid, type, msg);
            }
        }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { session?.Dispose(); net.Dispose(); }
    }

    // ---- framing ----
    byte[] ReadExact(int n)
    {
        var b = new byte[n];
        int got = 0;
        while (got < n)
        {
            int r = net.Read(b, got, n - got);
            if (r <= 0) throw new EndOfStreamException();
            got += r;
        }
        return b;
    }

    (ushort sid, byte type, byte[] msg) ReadMessage()
    {
        while (true)
        {
            ushort sid = 0;
            byte[] packet;
            if (smp)
            {
                var h = ReadExact(16);
                byte flags = h[1];
                sid = BitConverter.ToUInt16(h, 2);
                int len = BitConverter.ToInt32(h, 4);
                uint seq = BitConverter.ToUInt32(h, 8);
                var payload = ReadExact(len - 16);
                if ((flags & 0x08) == 0)
                {
                    if ((flags & 0x01) != 0) { sendSeq[sid] = 0; recvSeq[sid] = 0; }
                    continue; // SYN, ACK, FIN
                }
                recvSeq[sid] = seq;
                SendSmp(sid, 0x02, Array.Empty<byte>());
                packet = payload;
            }
            else
            {
                var h = ReadExact(8);
                int len = (h[2] << 8) | h[3];
                packet = new byte[len];
                Array.Copy(h, packet, 8);
                Array.Copy(ReadExact(len - 8), 0, packet, 8, len - 8);
            }
            if (!pending.TryGetValue(sid, out var buf)) pending[sid] = buf = new MemoryStream();
            buf.Write(packet, 8, packet.Length - 8);
            if ((packet[1] & 0x01) != 0)
            {
                pending.Remove(sid);
                return (sid, packet[0], buf.ToArray());
            }
        }
    }

    void SendSmp(ushort sid, byte flags, byte[] payload)
    {
        uint seq = sendSeq.GetValueOrDefault(sid);
        if ((flags & 0x08) != 0) sendSeq[sid] = ++seq;
        var h = new byte[16];
        h[0] = 0x53; h[1] = flags;
        BitConverter.GetBytes(sid).CopyTo(h, 2);
        BitConverter.GetBytes(16 + payload.Length).CopyTo(h, 4);
        BitConverter.GetBytes(seq).CopyTo(h, 8);
        BitConverter.GetBytes(recvSeq.GetValueOrDefault(sid) + 4).CopyTo(h, 12);
        net.Write(h);
        net.Write(payload);
    }

    void Send(ushort sid, byte type, byte[] data)
    {
        int off = 0, id = 1;
        do
        {
            int n = Math.Min(PacketSize - 8, data.Length - off);
            var p = new byte[n + 8];
            p[0] = type;
            p[1] = (byte)(off + n >= data.Length ? 1 : 0);
            p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
            p[6] = (byte)id++;
            Array.Copy(data, off, p, 8, n);
            if (smp) SendSmp(sid, 0x08, p); else net.Write(p);
            off += n;
        } while (off < data.Length);
        net.Flush();
    }

    // ---- messages ----
    void Handle(ushort sid, byte type, byte[] msg)
    {
        switch (type)
        {
            case 18: PreLogin(sid, msg); break;
            case 16: Login(sid, msg); break;
            // An SSPI message that continues the NTLM exchange is not checked: the login completes
            // as soon as one arrives. SQL Server verifies the client's NTLM response before it
            // logs the client in.
            case 17: LoginDone(sid); break;
            case 1: Batch(sid, msg); break;
            case 3: Rpc(sid, msg); break;
            case 14: Transaction(sid, msg); break;
            case 6: { var w = new TokenWriter(); w.Done(0x20, 0); Send(sid, 4, w.ToArray()); break; }
            default: throw new IOException("unknown packet type " + type);
        }
    }

    void PreLogin(ushort sid, byte[] msg)
    {
        byte mars = 0;
        for (int i = 0; msg[i] != 0xFF; i += 5)
            if (msg[i] == 4) mars = msg[(msg[i + 1] << 8) | msg[i + 2]];
        var opts = new (byte, byte[])[] { (0, new byte[] { 15, 0, 0x07, 0xd0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, Array.Empty<byte>()), (4, new[] { mars }) };
        var head = new MemoryStream(); var data = new MemoryStream();
        int off = opts.Length * 5 + 1;
        foreach (var (tok, v) in opts)
        {
            head.WriteByte(tok);
            int o = off + (int)data.Length;
            head.WriteByte((byte)(o >> 8)); head.WriteByte((byte)o);
            head.WriteByte((byte)(v.Length >> 8)); head.WriteByte((byte)v.Length);
            data.Write(v);
        }
        head.WriteByte(0xFF);
        head.Write(data.ToArray());
        Send(sid, 4, head.ToArray());
        marsRequested = mars == 1;
    }

    static string Field(byte[] m, int at)
    {
        int ib = BitConverter.ToUInt16(m, at), cch = BitConverter.ToUInt16(m, at + 2);
        return Encoding.Unicode.GetString(m, ib, cch * 2);
    }

    void Login(ushort sid, byte[] m)
    {
        database = Field(m, 68);
        // A login that names no database opens master here. SQL Server opens the login's default
        // database instead.
        if (string.IsNullOrEmpty(database)) database = "master";
        int cbSspi = BitConverter.ToUInt16(m, 80);
        if ((m[25] & 0x80) != 0 && cbSspi > 0)
        {
            Send(sid, 4, Ntlm.ChallengeToken());
            return;
        }
        LoginDone(sid);
    }

    void LoginDone(ushort sid)
    {
        var w = new TokenWriter();
        try
        {
            session = server.Open(database);
        }
        catch (Exception e)
        {
            w.Error(4060, "Cannot open database \"" + database + "\" requested by the login. " + e.Message);
            w.Done(0x02, 0);
            Send(sid, 4, w.ToArray());
            return;
        }
        w.EnvChange(1, database, "master");
        w.EnvCollation();
        w.LoginAck();
        // The packet size reported is always 4096, whatever size the client asked for in LOGIN7.
        // SQL Server normally grants the requested size.
        w.EnvChange(4, PacketSize.ToString(), PacketSize.ToString());
        w.Done(0, 0);
        Send(sid, 4, w.ToArray());
        smp = marsRequested;
    }

    static int SkipHeaders(byte[] m) => BitConverter.ToInt32(m, 0);

    void Batch(ushort sid, byte[] m)
    {
        int off = SkipHeaders(m);
        string sql = Encoding.Unicode.GetString(m, off, m.Length - off);
        var w = new TokenWriter();
        session.Execute(sql, new Dictionary<string, object>(), w, false);
        Send(sid, 4, w.ToArray());
    }

    void Transaction(ushort sid, byte[] m)
    {
        int off = SkipHeaders(m);
        int req = BitConverter.ToUInt16(m, off);
        session.Transact(req);
        var w = new TokenWriter();
        if (req == 5) w.EnvTransaction(8, true);
        else if (req == 7) w.EnvTransaction(9, false);
        else if (req == 8) w.EnvTransaction(10, false);
        w.Done(0, 0);
        Send(sid, 4, w.ToArray());
    }

    void Rpc(ushort sid, byte[] m)
    {
        var r = new BinaryReader(new MemoryStream(m));
        r.BaseStream.Position = SkipHeaders(m);
        var w = new TokenWriter();
        ushort nameLen = r.ReadUInt16();
        // Only procedure id 10 is recognised here. Any other id becomes sp_unknown, whereas SQL
        // Server runs the other numbered system procedures, such as sp_prepare and sp_execute.
        string proc = nameLen == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "sp_unknown") : Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2));
        r.ReadUInt16();
        var pars = new List<(string name, object value)>();
        while (r.BaseStream.Position < m.Length)
        {
            int nl = r.ReadByte();
            string name = Encoding.Unicode.GetString(r.ReadBytes(nl * 2));
            r.ReadByte();
            pars.Add((name, TypeCodec.ReadParam(r)));
        }
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var vars = new Dictionary<string, object>();
            foreach (var p in pars.Skip(2)) vars[p.name.TrimStart('@').ToLowerInvariant()] = p.value;
            session.Execute(pars.Count > 0 ? (string)pars[0].value : "", vars, w, true);
        }
        else
        {
            session.ExecuteProcedure(proc, pars, w);
        }
        // The return status is always 0, and no output parameter values are sent back. SQL Server
        // returns the procedure's own status and the values of its OUTPUT parameters.
        w.ReturnStatus(0);
        w.DoneProc();
        Send(sid, 4, w.ToArray());
    }
}

static class Ntlm
{
    static byte[] Der(byte tag, byte[] content)
    {
        var o = new MemoryStream();
        o.WriteByte(tag);
        int n = content.Length;
        if (n < 128) o.WriteByte((byte)n);
        else if (n < 256) { o.WriteByte(0x81); o.WriteByte((byte)n); }
        else { o.WriteByte(0x82); o.WriteByte((byte)(n >> 8)); o.WriteByte((byte)n); }
        o.Write(content);
        return o.ToArray();
    }

    static byte[] Av(ushort id, byte[] v) => BitConverter.GetBytes(id).Concat(BitConverter.GetBytes((ushort)v.Length)).Concat(v).ToArray();

    // An SSPI token (0xED) holding a SPNEGO NegTokenResp (accept-incomplete, NTLM) with an NTLM CHALLENGE.
    public static byte[] ChallengeToken()
    {
        uint flags = 0x1 | 0x4 | 0x10 | 0x20 | 0x200 | 0x8000 | 0x10000 | 0x80000 | 0x800000 | 0x2000000 | 0x20000000 | 0x40000000 | 0x80000000;
        var target = Encoding.Unicode.GetBytes("WORKGROUP");
        long filetime = DateTime.UtcNow.ToFileTimeUtc();
        var info = Av(2, target).Concat(Av(1, Encoding.Unicode.GetBytes("SQLSTUB"))).Concat(Av(4, Encoding.Unicode.GetBytes("local")))
            .Concat(Av(3, Encoding.Unicode.GetBytes("sqlstub.local"))).Concat(Av(7, BitConverter.GetBytes(filetime))).Concat(Av(0, Array.Empty<byte>())).ToArray();
        var c = new MemoryStream();
        var bw = new BinaryWriter(c);
        bw.Write(Encoding.ASCII.GetBytes("NTLMSSP\0")); bw.Write(2);
        bw.Write((ushort)target.Length); bw.Write((ushort)target.Length); bw.Write(56);
        bw.Write(flags); bw.Write(Guid.NewGuid().ToByteArray(), 0, 8); bw.Write(new byte[8]);
        bw.Write((ushort)info.Length); bw.Write((ushort)info.Length); bw.Write(56 + target.Length);
        bw.Write(new byte[] { 6, 1, 0xb1, 0x1d, 0, 0, 0, 0x0f }); bw.Write(target); bw.Write(info);
        var oid = Convert.FromHexString("060a2b06010401823702020a");
        var resp = Der(0xa1, Der(0x30, Der(0xa0, new byte[] { 0x0a, 1, 1 }).Concat(Der(0xa1, oid)).Concat(Der(0xa2, Der(0x04, c.ToArray()))).ToArray()));
        return new byte[] { 0xED }.Concat(BitConverter.GetBytes((ushort)resp.Length)).Concat(resp).ToArray();
    }
}
