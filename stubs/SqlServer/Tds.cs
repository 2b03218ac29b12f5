// Stand-in for Microsoft SQL Server: the TDS side (MS-TDS 7.4) of one client connection.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServer
{
    /// <summary>One client: PRELOGIN, LOGIN7, then SQL batches and RPC requests, one at a time.</summary>
    class Session
    {
        /// <summary>
        /// Non-Unicode text parameters are decoded with code page 1252 alone. SQL Server instead
        /// uses the code page of each parameter's own collation.
        /// </summary>
        static readonly Encoding Ansi = Encoding.GetEncoding(1252);   // the code page of the collation sent at login
        TcpClient _client;
        NetworkStream _s;
        int _id;
        string _dbFile;
        Engine _engine;
        int _packetSize = 4096;

        public Session(TcpClient client, int id, string dbFile)
        {
            _client = client;
            _id = id;
            _dbFile = dbFile;
        }

        public void Run()
        {
            try
            {
                _s = _client.GetStream();
                byte type;
                byte[] msg;
                while ((msg = Read(out type)) != null)
                {
                    if (type == 18) Send(PreLogin());
                    else if (type == 16) Login(msg);
                    else if (type == 1) Batch(msg);
                    else if (type == 3) Rpc(msg);
                    else if (type == 6)
                    {
                        // Attention gets an acknowledging DONE at once. Requests here run to
                        // completion one after another, so nothing is ever interrupted, unlike SQL
                        // Server, which cancels the request that is running.
                        Reply r = new Reply();
                        r.Done(Reply.DONE, 0x20, 0, 0);
                        Send(r.ToArray());
                    }
                    else
                    {
                        // Other request types, such as bulk load or transaction manager requests,
                        // get this error, whereas SQL Server serves them.
                        Reply r = new Reply();
                        r.Error(50000, "Requests of type " + type + " are not supported by the stand-in.");
                        r.Done(Reply.DONE, 2, 0, 0);
                        Send(r.ToArray());
                    }
                }
            }
            catch (IOException) { }
            catch (Exception e) { Console.WriteLine("[" + _id + "] " + e); }
            finally
            {
                if (_engine != null) _engine.Dispose();
                _client.Close();
            }
        }

        /// <summary>Options VERSION, ENCRYPTION (not supported), INSTOPT (ok), MARS (off).</summary>
        static byte[] PreLogin()
        {
            return new byte[] {
                0, 0, 21, 0, 6,   1, 0, 27, 0, 1,   2, 0, 28, 0, 1,   4, 0, 29, 0, 1,   0xFF,
                13, 0, 0x07, 0xD0, 0, 0,   2,   0,   0 };
        }

        void Login(byte[] m)
        {
            // Any user name and password are accepted, and the database name is never checked. SQL
            // Server would fail the login for a wrong password or for a database the login cannot
            // open. Here an empty database name becomes TMS rather than the login's default
            // database.
            int size = BitConverter.ToInt32(m, 8);
            string user = Field(m, 40), db = Field(m, 68);
            if (db.Length == 0) db = "TMS";
            _engine = new Engine(_dbFile, _id);
            Console.WriteLine("[" + _id + "] login " + user + ", database " + db);
            Reply r = new Reply();
            r.EnvChange(1, db, "master");
            r.Collation();
            r.LoginAck();
            if (size >= 512 && size <= 32767)
            {
                r.EnvChange(4, size.ToString(CultureInfo.InvariantCulture), _packetSize.ToString(CultureInfo.InvariantCulture));
                Send(FinishDone(r));
                _packetSize = size;
            }
            else
                Send(FinishDone(r));
        }

        static byte[] FinishDone(Reply r)
        {
            r.Done(Reply.DONE, 0, 0, 0);
            return r.ToArray();
        }

        static string Field(byte[] m, int at)
        {
            return Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2);
        }

        /// <summary>ALL_HEADERS' length, which SQL batches and RPC requests start with.</summary>
        static int Headers(byte[] m)
        {
            int n = m.Length >= 4 ? BitConverter.ToInt32(m, 0) : 0;
            return n >= 4 && n <= m.Length ? n : 0;
        }

        void Batch(byte[] m)
        {
            int h = Headers(m);
            string sql = Encoding.Unicode.GetString(m, h, m.Length - h);
            Console.WriteLine("[" + _id + "] SQL " + OneLine(sql));
            Reply r = new Reply();
            try
            {
                // All sessions share the Engine.Gate lock, so every batch and call across
                // connections runs one at a time, while SQL Server runs sessions concurrently.
                lock (Engine.Gate)
                    _engine.Run(Engine.SplitStatements(sql), new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), r, 0);
                r.Done(Reply.DONE, 0, 0, 0);
            }
            catch (Exception e)
            {
                Fail(r, e, Reply.DONE);
            }
            Send(r.ToArray());
        }

        void Rpc(byte[] m)
        {
            Buf b = new Buf(m, Headers(m));
            Reply r = new Reply();
            try
            {
                while (b.Pos < m.Length)
                {
                    ushort len = b.U16();
                    string name = len != 0xFFFF ? b.Str(len) : b.U16() == 10 ? "sp_executesql" : "(procedure id)";
                    b.U16();   // option flags
                    List<Arg> args = new List<Arg>();
                    while (b.Pos < m.Length && m[b.Pos] != 0x80 && m[b.Pos] != 0xFF)
                    {
                        string pname = b.Str(b.U8());
                        b.U8();   // status flags
                        args.Add(new Arg(pname, ReadValue(b)));
                    }
                    int status;
                    lock (Engine.Gate)
                        status = _engine.Call(name, args, r, 1);
                    if (b.Pos < m.Length) b.Pos++;   // the separator of the next call in the request
                    r.ProcEnd(status, b.Pos < m.Length);
                }
            }
            catch (Exception e)
            {
                Fail(r, e, Reply.DONEPROC);
            }
            Send(r.ToArray());
        }

        void Fail(Reply r, Exception e, byte doneToken)
        {
            SqlFault f = e as SqlFault;
            Console.WriteLine("[" + _id + "] error: " + e.Message);
            r.Error(f != null ? f.Number : 50000, e.Message);
            r.Done(doneToken, 2, 0, 0);
        }

        static string OneLine(string s)
        {
            s = Regex.Replace(s, @"\s+", " ").Trim();
            return s.Length > 200 ? s.Substring(0, 200) + "..." : s;
        }

        /// <summary>A parameter's TYPE_INFO and value (the types SqlClient sends), as a .NET value or DBNull.</summary>
        static object ReadValue(Buf b)
        {
            byte t = b.U8();
            switch (t)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6F:                      // INTN, BITN, FLTN, DATETIMN
                    {
                        b.U8();
                        int len = b.U8();
                        if (len == 0) return DBNull.Value;
                        if (t == 0x26) return len == 1 ? b.U8() : len == 2 ? (short)b.U16() : len == 4 ? b.I32() : b.I64();
                        if (t == 0x68) return b.U8() != 0;
                        if (t == 0x6D) return len == 4 ? BitConverter.ToSingle(b.Bytes(4), 0) : BitConverter.ToDouble(b.Bytes(8), 0);
                        return new DateTime(1900, 1, 1).AddDays(b.I32()).AddTicks((long)Math.Round(b.U32() * 10000000.0 / 300) / 10000 * 10000);
                    }
                case 0x6A: case 0x6C:                                            // DECIMALN, NUMERICN
                    {
                        b.U8();
                        b.U8();
                        byte scale = b.U8();
                        int len = b.U8();
                        if (len == 0) return DBNull.Value;
                        bool positive = b.U8() == 1;
                        byte[] mag = new byte[16];
                        Array.Copy(b.Bytes(len - 1), mag, len - 1);
                        return new decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), !positive, scale);
                    }
                case 0xA7: case 0xAF: case 0xE7: case 0xEF:                      // varchar, char, nvarchar, nchar
                    {
                        ushort max = b.U16();
                        b.Bytes(5);                                              // collation
                        byte[] data;
                        if (max == 0xFFFF)
                            data = b.Plp();
                        else
                        {
                            ushort len = b.U16();
                            data = len == 0xFFFF ? null : b.Bytes(len);
                        }
                        if (data == null) return DBNull.Value;
                        return (t >= 0xE7 ? Encoding.Unicode : Ansi).GetString(data);
                    }
                case 0x23: case 0x63:                                            // text, ntext
                    {
                        b.I32();
                        b.Bytes(5);                                              // collation
                        int len = b.I32();
                        if (len == -1) return DBNull.Value;
                        return (t == 0x63 ? Encoding.Unicode : Ansi).GetString(b.Bytes(len));
                    }
                default:
                    // Parameters of any other TDS type, such as varbinary, uniqueidentifier or
                    // datetime2, are refused here, where SQL Server accepts them.
                    throw new SqlFault(50000, "Parameters of TDS type 0x" + t.ToString("X2") + " are not supported by the stand-in.");
            }
        }

        byte[] Read(out byte type)
        {
            type = 0;
            MemoryStream ms = new MemoryStream();
            while (true)
            {
                byte[] h = ReadExact(8);
                if (h == null) return null;
                if (ms.Length == 0) type = h[0];
                byte[] body = ReadExact(((h[2] << 8) | h[3]) - 8);
                if (body == null) return null;
                ms.Write(body, 0, body.Length);
                if ((h[1] & 1) != 0) return ms.ToArray();
            }
        }

        byte[] ReadExact(int n)
        {
            byte[] buf = new byte[n];
            for (int got = 0; got < n; )
            {
                int k = _s.Read(buf, got, n - got);
                if (k <= 0) return null;
                got += k;
            }
            return buf;
        }

        /// <summary>Sends a reply (packet type 4) in packets of the agreed size.</summary>
        void Send(byte[] data)
        {
            int max = _packetSize - 8, off = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - off);
                bool last = off + n >= data.Length;
                _s.Write(new byte[] { 4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, id++, 0 }, 0, 8);
                _s.Write(data, off, n);
                off += n;
            } while (off < data.Length);
        }
    }

    /// <summary>Reads the little-endian fields of a request.</summary>
    class Buf
    {
        byte[] _b;
        public int Pos;
        public Buf(byte[] b, int pos) { _b = b; Pos = pos; }
        public byte[] Bytes(int n)
        {
            if (Pos + n > _b.Length) throw new SqlFault(50000, "The request ends too early.");
            byte[] r = new byte[n];
            Array.Copy(_b, Pos, r, 0, n);
            Pos += n;
            return r;
        }
        public byte U8() { return Bytes(1)[0]; }
        public ushort U16() { return BitConverter.ToUInt16(Bytes(2), 0); }
        public int I32() { return BitConverter.ToInt32(Bytes(4), 0); }
        public uint U32() { return BitConverter.ToUInt32(Bytes(4), 0); }
        public long I64() { return BitConverter.ToInt64(Bytes(8), 0); }
        public string Str(int chars) { return Encoding.Unicode.GetString(Bytes(chars * 2)); }
        /// <summary>A PLP value: total length (all ones for NULL), then chunks up to a zero length.</summary>
        public byte[] Plp()
        {
            if (BitConverter.ToUInt64(Bytes(8), 0) == ulong.MaxValue) return null;
            MemoryStream ms = new MemoryStream();
            for (uint n = U32(); n != 0; n = U32())
                ms.Write(Bytes((int)n), 0, (int)n);
            return ms.ToArray();
        }
    }

    /// <summary>A result column and the TDS type it is sent as, from its declared type or its values.</summary>
    class Column
    {
        static readonly Regex DateRx = new Regex(@"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$");
        public string Name;
        string _decl;
        public byte Type, Size, Precision, Scale;

        public Column(string name, string decl) { Name = name; _decl = (decl ?? "").ToLowerInvariant(); }

        public void Settle(List<object[]> rows, int index)
        {
            string d = _decl;
            if (d.Length == 0)
            {
                bool any = false, ints = true, nums = true, dates = true, small = true;
                foreach (object[] row in rows)
                {
                    object v = row[index];
                    if (v is DBNull) continue;
                    any = true;
                    bool isInt = v is long || v is int || v is short || v is byte;
                    ints &= isInt;
                    nums &= isInt || v is double || v is float || v is decimal;
                    dates &= v is DateTime || (v is string && DateRx.IsMatch((string)v));
                    if (isInt) small &= Convert.ToInt64(v) >= int.MinValue && Convert.ToInt64(v) <= int.MaxValue;
                }
                d = !any ? "nvarchar" : ints ? (small ? "int" : "bigint") : nums ? "float" : dates ? "datetime" : "nvarchar";
            }
            if (d.StartsWith("tinyint")) Set(0x26, 1);
            else if (d.StartsWith("smallint")) Set(0x26, 2);
            else if (d.StartsWith("bigint")) Set(0x26, 8);
            else if (d.Contains("int")) Set(0x26, 4);
            else if (d == "bit") Set(0x68, 1);
            else if (d.StartsWith("float") || d.StartsWith("real") || d.StartsWith("double")) Set(0x6D, 8);
            else if (d.StartsWith("decimal") || d.StartsWith("numeric") || d.Contains("money"))
            {
                // Decimal and numeric values always go out with the 17-byte length, where SQL
                // Server picks 5, 9, 13 or 17 bytes from the precision. Money is sent as
                // decimal(19,4) rather than as SQL Server's own money type.
                Set(0x6A, 17);
                Match m = Regex.Match(d, @"\((\d+)\s*(?:,\s*(\d+))?\)");
                Precision = (byte)(d.Contains("money") ? 19 : m.Success ? int.Parse(m.Groups[1].Value) : 18);
                Scale = (byte)(d.Contains("money") ? 4 : m.Success && m.Groups[2].Success ? int.Parse(m.Groups[2].Value) : 0);
            }
            else if (d.Contains("date") || d.Contains("time")) Set(0x6F, 8);
            else Set(0xE7, 0);
        }

        void Set(byte type, byte size) { Type = type; Size = size; }
    }

    /// <summary>The tokens of one reply, gathered before they are sent.</summary>
    class Reply
    {
        public const byte DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static readonly byte[] CollationBytes = { 0x09, 0x04, 0xD0, 0x00, 0x34 };   // Latin1_General CI_AS, code page 1252
        MemoryStream _ms = new MemoryStream();
        BinaryWriter _w;

        public Reply() { _w = new BinaryWriter(_ms, Encoding.Unicode); }

        public byte[] ToArray() { _w.Flush(); return _ms.ToArray(); }

        public void Done(byte token, ushort status, ushort cmd, long count)
        {
            _w.Write(token);
            _w.Write(status);
            _w.Write(cmd);
            _w.Write(count);
        }

        /// <summary>A statement's row count (negative: none), then more to come.</summary>
        public void Count(int n, byte cmd, bool inProc)
        {
            Done(inProc ? DONEINPROC : DONE, (ushort)(n >= 0 ? 0x11 : 0x01), cmd, Math.Max(n, 0));
        }

        public void ProcEnd(int status, bool more)
        {
            _w.Write((byte)0x79);
            _w.Write(status);
            Done(DONEPROC, (ushort)(more ? 1 : 0), 0, 0);
        }

        public void Error(int number, string message)
        {
            Token(0xAA, w =>
            {
                w.Write(number);
                w.Write((byte)1);
                w.Write((byte)16);
                w.Write((ushort)message.Length);
                w.Write(Encoding.Unicode.GetBytes(message));
                BVarChar(w, "SqlServerStandIn");
                BVarChar(w, "");
                w.Write(1);
            });
        }

        public void EnvChange(byte type, string now, string before)
        {
            Token(0xE3, w => { w.Write(type); BVarChar(w, now); BVarChar(w, before); });
        }

        public void Collation()
        {
            Token(0xE3, w => { w.Write((byte)7); w.Write((byte)5); w.Write(CollationBytes); w.Write((byte)0); });
        }

        public void LoginAck()
        {
            Token(0xAD, w =>
            {
                w.Write((byte)1);
                w.Write(new byte[] { 0x74, 0, 0, 4 });   // TDS 7.4
                BVarChar(w, "Microsoft SQL Server");
                w.Write(new byte[] { 13, 0, 0x07, 0xD0 });
            });
        }

        /// <summary>COLMETADATA, the rows, and a DONE with the count.</summary>
        public void Rows(Column[] cols, List<object[]> rows, bool inProc)
        {
            _w.Write((byte)0x81);
            _w.Write((ushort)cols.Length);
            foreach (Column c in cols)
            {
                _w.Write(0);               // user type
                // Every column is marked nullable, whereas SQL Server reports each column's real
                // nullability.
                _w.Write((ushort)1);       // nullable
                _w.Write(c.Type);
                // Text columns always go as nvarchar(max) with PLP values, whatever their declared
                // type and length, unlike SQL Server, which sends varchar, char, nvarchar or nchar
                // with the declared length.
                if (c.Type == 0xE7) { _w.Write((ushort)0xFFFF); _w.Write(CollationBytes); }
                else _w.Write(c.Size);
                if (c.Type == 0x6A) { _w.Write(c.Precision); _w.Write(c.Scale); }
                BVarChar(_w, c.Name);
            }
            foreach (object[] row in rows)
            {
                _w.Write((byte)0xD1);
                for (int i = 0; i < cols.Length; i++)
                    Value(cols[i], row[i]);
            }
            Done(inProc ? DONEINPROC : DONE, 0x11, 0xC1, rows.Count);
        }

        void Value(Column c, object v)
        {
            bool isNull = v is DBNull;
            if (c.Type == 0xE7)
            {
                if (isNull) { _w.Write(ulong.MaxValue); return; }
                byte[] s = Encoding.Unicode.GetBytes(v is DateTime ? Engine.DateText((DateTime)v) : Convert.ToString(v, Inv));
                _w.Write((ulong)s.Length);
                if (s.Length > 0) { _w.Write(s.Length); _w.Write(s); }
                _w.Write(0);
                return;
            }
            if (isNull) { _w.Write((byte)0); return; }
            _w.Write(c.Size);
            switch (c.Type)
            {
                case 0x26:
                    _w.Write(BitConverter.GetBytes(Convert.ToInt64(v, Inv)), 0, c.Size);
                    break;
                case 0x68:
                    _w.Write((byte)(Convert.ToDouble(v, Inv) != 0 ? 1 : 0));
                    break;
                case 0x6D:
                    _w.Write(Convert.ToDouble(v, Inv));
                    break;
                case 0x6A:
                    {
                        decimal d = Math.Round(Convert.ToDecimal(v, Inv), c.Scale);
                        decimal whole = decimal.Truncate(Math.Abs(d) * (decimal)Math.Pow(10, c.Scale));
                        int[] bits = decimal.GetBits(whole);
                        _w.Write((byte)(d < 0 ? 0 : 1));
                        _w.Write(bits[0]);
                        _w.Write(bits[1]);
                        _w.Write(bits[2]);
                        _w.Write(0);
                        break;
                    }
                case 0x6F:
                    {
                        DateTime d = v is DateTime ? (DateTime)v : DateTime.Parse(Convert.ToString(v, Inv), Inv);
                        _w.Write((d.Date - new DateTime(1900, 1, 1)).Days);
                        _w.Write((uint)Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000));
                        break;
                    }
            }
        }

        /// <summary>A token with a USHORT length before its body.</summary>
        void Token(byte token, Action<BinaryWriter> body)
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms, Encoding.Unicode);
            body(w);
            w.Flush();
            _w.Write(token);
            _w.Write((ushort)ms.Length);
            _w.Write(ms.ToArray());
        }

        static void BVarChar(BinaryWriter w, string s)
        {
            w.Write((byte)s.Length);
            w.Write(Encoding.Unicode.GetBytes(s));
        }
    }
}
