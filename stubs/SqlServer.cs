// Stand-in for SQL Server, which cannot be had on this machine and which no served package replaces. It is not
// SQL Server: it listens on 127.0.0.1, answers the TDS handshake without TLS, takes one SQL login, creates its tables
// from a CREATE TABLE script, keeps their rows in memory and runs for real the few statements that
// SaveLargFileToSQLBLOB.aspx sends through sp_executesql. Any other statement gets an error.
// Run: mono Stubs.exe PORT USER PASSWORD SCRIPT
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace Stubs
{
    public class SqlServer
    {
        private readonly TcpListener listener;
        private readonly string user, password;
        private readonly Dictionary<string, Table> tables = new Dictionary<string, Table>(StringComparer.OrdinalIgnoreCase);
        private readonly List<TcpClient> clients = new List<TcpClient>();

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        /// <summary>Port 0 takes a free port.</summary>
        public SqlServer(int port, string user, string password, string scriptPath)
        {
            this.user = user;
            this.password = password;
            foreach (Match m in Regex.Matches(File.ReadAllText(scriptPath), @"CREATE\s+TABLE\s+(\S+)\s*\(((?:[^()]|\([^()]*\))*)\)", RegexOptions.IgnoreCase))
            {
                Table t = new Table();
                foreach (string column in Regex.Split(m.Groups[2].Value, @",(?![^()]*\))"))
                    t.Columns.Add(column.Trim().Split(' ', '\t', '\r', '\n')[0]);
                tables[Name(m.Groups[1].Value)] = t;
            }
            listener = new TcpListener(IPAddress.Loopback, port);
        }

        public static void Main(string[] args)
        {
            SqlServer server = new SqlServer(int.Parse(args[0]), args[1], args[2], args[3]);
            server.Start();
            Console.WriteLine("SQL Server stand-in on 127.0.0.1," + server.Port);
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start()
        {
            listener.Start();
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        TcpClient c = listener.AcceptTcpClient();
                        lock (clients) clients.Add(c);
                        new Thread(() => Serve(c)) { IsBackground = true }.Start();
                    }
                }
                catch (SocketException) { }
                catch (ObjectDisposedException) { }
            }) { IsBackground = true }.Start();
        }

        /// <summary>Stops listening and drops every connection.</summary>
        public void Stop()
        {
            listener.Stop();
            lock (clients) foreach (TcpClient c in clients) c.Close();
        }

        private class Table
        {
            public readonly List<string> Columns = new List<string>();
            public readonly List<object[]> Rows = new List<object[]>();
            public int Index(string column)
            {
                int i = Columns.FindIndex(c => string.Equals(c, column, StringComparison.OrdinalIgnoreCase));
                if (i < 0) throw new SqlError(207, "Invalid column name '" + column + "'.");
                return i;
            }
        }

        private class SqlError : Exception
        {
            public readonly int Number;
            public SqlError(int number, string message) : base(message) { Number = number; }
        }

        private static string Name(string table) { return Regex.Replace(table, @"^(\[?dbo\]?\.)|[\[\]]", ""); }

        private Table Find(string name)
        {
            Table t;
            if (!tables.TryGetValue(Name(name), out t)) throw new SqlError(208, "Invalid object name '" + name + "'.");
            return t;
        }

        // ---------------------------------------------------------------- TDS

        private void Serve(TcpClient client)
        {
            try
            {
                using (client)
                {
                    NetworkStream s = client.GetStream();
                    byte type;
                    byte[] login = null;
                    while ((type = Read(s, out byte[] body)) != 0)
                    {
                        if (type == 0x12) Send(s, PreloginResponse());
                        else if (type == 0x10)
                        {
                            login = body;
                            if (!LoginAccepted(body)) { Send(s, Error(18456, "Login failed for user '" + LoginUser(body) + "'.", 14, 0x02)); return; }
                            Send(s, LoginResponse());
                        }
                        else if (login == null) return;
                        else if (type == 0x03) Send(s, Rpc(body));
                        else if (type == 0x01) Send(s, Batch(body));
                        else if (type == 0x06) Send(s, Done(0xFD, 0x20, 0));
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            catch (SocketException) { }
        }

        /// <summary>Reads one message (its packets up to the end-of-message bit); 0 when the client has gone.</summary>
        private static byte Read(Stream s, out byte[] body)
        {
            MemoryStream m = new MemoryStream();
            byte type = 0;
            byte[] header = new byte[8];
            do
            {
                if (!Fill(s, header)) { body = null; return 0; }
                type = header[0];
                byte[] payload = new byte[((header[2] << 8) | header[3]) - 8];
                if (!Fill(s, payload)) { body = null; return 0; }
                m.Write(payload, 0, payload.Length);
            } while ((header[1] & 0x01) == 0);
            body = m.ToArray();
            return type;
        }

        private static bool Fill(Stream s, byte[] b)
        {
            for (int n = 0, r; n < b.Length; n += r)
                if ((r = s.Read(b, n, b.Length - n)) <= 0) return false;
            return true;
        }

        /// <summary>Sends a reply as tabular-result packets of at most 4096 bytes.</summary>
        private static void Send(Stream s, byte[] data)
        {
            int id = 1;
            for (int at = 0; at == 0 || at < data.Length; at += 4088)
            {
                int n = Math.Min(4088, data.Length - at);
                byte[] p = new byte[n + 8];
                p[0] = 0x04;
                p[1] = (byte)(at + n >= data.Length ? 0x01 : 0x00);
                p[2] = (byte)((n + 8) >> 8);
                p[3] = (byte)(n + 8);
                p[6] = (byte)id++;
                Buffer.BlockCopy(data, at, p, 8, n);
                s.Write(p, 0, p.Length);
            }
        }

        private static byte[] PreloginResponse()
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
            byte[][] values = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 0x02 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
            MemoryStream m = new MemoryStream();
            int offset = values.Length * 5 + 1;
            for (int i = 0; i < values.Length; i++)
            {
                m.Write(new byte[] { (byte)i, (byte)(offset >> 8), (byte)offset, 0, (byte)values[i].Length }, 0, 5);
                offset += values[i].Length;
            }
            m.WriteByte(0xFF);
            foreach (byte[] v in values) m.Write(v, 0, v.Length);
            return m.ToArray();
        }

        private static string LoginString(byte[] login, int at)
        {
            int offset = BitConverter.ToUInt16(login, at), length = BitConverter.ToUInt16(login, at + 2) * 2;
            return Encoding.Unicode.GetString(login, offset, length);
        }

        private static string LoginUser(byte[] login) { return LoginString(login, 40); }

        private bool LoginAccepted(byte[] login)
        {
            int offset = BitConverter.ToUInt16(login, 44), length = BitConverter.ToUInt16(login, 46) * 2;
            byte[] p = new byte[length];
            for (int i = 0; i < length; i++)
            {
                int b = login[offset + i] ^ 0xA5;
                p[i] = (byte)(((b << 4) | (b >> 4)) & 0xFF);
            }
            return LoginUser(login) == user && Encoding.Unicode.GetString(p) == password;
        }

        private static byte[] LoginResponse()
        {
            Tokens t = new Tokens();
            t.EnvChange(1, "RenveRioExamples");
            t.EnvChange(2, "us_english");
            t.EnvChange(4, "4096");
            t.Byte(0xE3).UShort(8).Byte(7).Byte(5).Bytes(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }).Byte(0);
            byte[] name = Encoding.Unicode.GetBytes("SQL Server stand-in");
            t.Byte(0xAD).UShort(1 + 4 + 1 + name.Length + 4).Byte(1).Bytes(new byte[] { 0x74, 0, 0, 4 })
                .Byte((byte)(name.Length / 2)).Bytes(name).Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
            return t.Done(0xFD, 0, 0).ToArray();
        }

        private static byte[] Error(int number, string message, byte severity, ushort doneStatus)
        {
            Tokens t = new Tokens();
            byte[] text = Encoding.Unicode.GetBytes(message), server = Encoding.Unicode.GetBytes("stand-in");
            t.Byte(0xAA).UShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4).Int(number).Byte(1).Byte(severity)
                .UShort(message.Length).Bytes(text).Byte((byte)(server.Length / 2)).Bytes(server).Byte(0).Int(1);
            return t.Done(0xFE, doneStatus, 0).ToArray();
        }

        private static byte[] Done(byte token, ushort status, long count) { return new Tokens().Done(token, status, count).ToArray(); }

        private class Tokens : MemoryStream
        {
            public Tokens Byte(int b) { WriteByte((byte)b); return this; }
            public Tokens UShort(int v) { return Byte(v).Byte(v >> 8); }
            public Tokens Int(int v) { Write(BitConverter.GetBytes(v), 0, 4); return this; }
            public Tokens Bytes(byte[] b) { Write(b, 0, b.Length); return this; }
            public Tokens EnvChange(int type, string value)
            {
                byte[] v = Encoding.Unicode.GetBytes(value);
                return Byte(0xE3).UShort(3 + v.Length).Byte(type).Byte(value.Length).Bytes(v).Byte(0);
            }
            public Tokens Done(byte token, ushort status, long count)
            {
                Byte(token).UShort(status).UShort(0);
                Write(BitConverter.GetBytes(count), 0, 8);
                return this;
            }
        }

        // ---------------------------------------------------------------- requests

        private class Param
        {
            public string Name;
            public bool Output;
            public byte[] TypeInfo;
            public object Value;
        }

        private byte[] Batch(byte[] body)
        {
            int at = BitConverter.ToInt32(body, 0);
            return Execute(Encoding.Unicode.GetString(body, at, body.Length - at), new List<Param>());
        }

        private byte[] Rpc(byte[] body)
        {
            int at = BitConverter.ToInt32(body, 0);
            int nameLength = BitConverter.ToUInt16(body, at);
            at += 2;
            if (nameLength != 0xFFFF || BitConverter.ToUInt16(body, at) != 10)
                return Error(2812, "Only sp_executesql is supported by the stand-in.", 16, 0x02);
            at += 4;
            List<Param> ps = new List<Param>();
            try
            {
                while (at < body.Length)
                {
                    Param p = new Param();
                    int n = body[at++];
                    p.Name = Encoding.Unicode.GetString(body, at, n * 2);
                    at += n * 2;
                    p.Output = (body[at++] & 0x01) != 0;
                    int start = at;
                    p.Value = Value(body, ref at, out int typeEnd);
                    p.TypeInfo = body.Skip(start).Take(typeEnd - start).ToArray();
                    ps.Add(p);
                }
            }
            catch (NotSupportedException e) { return Error(8000, e.Message, 16, 0x02); }
            return Execute((string)ps[0].Value, ps.Skip(2).ToList());
        }

        /// <summary>Reads a TYPE_INFO and its value; typeEnd is where the TYPE_INFO ends.</summary>
        private static object Value(byte[] b, ref int at, out int typeEnd)
        {
            byte type = b[at++];
            if (type == 0x26)
            {
                at++;
                typeEnd = at;
                int n = b[at++];
                at += n;
                return n == 0 ? null : n == 8 ? (object)BitConverter.ToInt64(b, at - 8) : n == 4 ? BitConverter.ToInt32(b, at - 4) : n == 2 ? BitConverter.ToInt16(b, at - 2) : b[at - 1];
            }
            if (type != 0xE7 && type != 0xA5) throw new NotSupportedException("Parameter type 0x" + type.ToString("X2") + " is not supported by the stand-in.");
            int max = BitConverter.ToUInt16(b, at);
            at += type == 0xE7 ? 7 : 2;
            typeEnd = at;
            byte[] data;
            if (max == 0xFFFF)
            {
                ulong total = BitConverter.ToUInt64(b, at);
                at += 8;
                if (total == ulong.MaxValue) return null;
                MemoryStream m = new MemoryStream();
                for (int n; (n = BitConverter.ToInt32(b, at)) != 0; at += 4 + n) m.Write(b, at + 4, n);
                at += 4;
                data = m.ToArray();
            }
            else
            {
                int n = BitConverter.ToUInt16(b, at);
                at += 2;
                if (n == 0xFFFF) return null;
                data = b.Skip(at).Take(n).ToArray();
                at += n;
            }
            return type == 0xE7 ? (object)Encoding.Unicode.GetString(data) : data;
        }

        private const string W = @"\s+WHERE\s+(\w+)\s*=\s*(@\w+)\s*$";

        private byte[] Execute(string sql, List<Param> ps)
        {
            sql = sql.Trim();
            Tokens t = new Tokens();
            Match m;
            try
            {
                lock (tables)
                {
                    if ((m = Regex.Match(sql, @"^SELECT\s+COUNT\(\*\)\s+FROM\s+(\S+)" + W, RegexOptions.IgnoreCase)).Success)
                    {
                        int count = Where(Find(m.Groups[1].Value), m.Groups[2].Value, Arg(ps, m.Groups[3].Value)).Count();
                        t.Byte(0x81).UShort(1).Int(0).UShort(1).Byte(0x26).Byte(4).Byte(0);
                        t.Byte(0xD1).Byte(4).Int(count).Done(0xFF, 0x11, 1);
                    }
                    else if ((m = Regex.Match(sql, @"^INSERT\s+INTO\s+(\S+)\s*\(([^)]*)\)\s*VALUES\s*\(([^)]*)\)\s*$", RegexOptions.IgnoreCase)).Success)
                    {
                        Table table = Find(m.Groups[1].Value);
                        string[] columns = m.Groups[2].Value.Split(','), values = m.Groups[3].Value.Split(',');
                        if (columns.Length != values.Length) throw new SqlError(109, "There are more columns in the INSERT statement than values specified in the VALUES clause.");
                        object[] row = new object[table.Columns.Count];
                        for (int i = 0; i < columns.Length; i++) row[table.Index(columns[i].Trim())] = Expression(values[i], ps);
                        table.Rows.Add(row);
                        t.Done(0xFF, 0x11, 1);
                    }
                    else if ((m = Regex.Match(sql, @"^UPDATE\s+(\S+)\s+SET\s+(\w+)\s*=\s*(.+?)" + W, RegexOptions.IgnoreCase)).Success)
                    {
                        Table table = Find(m.Groups[1].Value);
                        int c = table.Index(m.Groups[2].Value);
                        object v = Expression(m.Groups[3].Value, ps);
                        object[][] rows = Where(table, m.Groups[4].Value, Arg(ps, m.Groups[5].Value)).ToArray();
                        foreach (object[] row in rows) row[c] = v;
                        t.Done(0xFF, 0x11, rows.Length);
                    }
                    else if ((m = Regex.Match(sql, @"^UPDATE\s+(\S+)\s+SET\s+(\w+)\s*\.WRITE\s*\(\s*(@\w+)\s*,\s*(@\w+)\s*,\s*(@\w+)\s*\)" + W, RegexOptions.IgnoreCase)).Success)
                    {
                        Table table = Find(m.Groups[1].Value);
                        int c = table.Index(m.Groups[2].Value);
                        byte[] bytes = (byte[])Arg(ps, m.Groups[3].Value);
                        object offset = Arg(ps, m.Groups[4].Value), length = Arg(ps, m.Groups[5].Value);
                        object[][] rows = Where(table, m.Groups[6].Value, Arg(ps, m.Groups[7].Value)).ToArray();
                        foreach (object[] row in rows) row[c] = Write((byte[])row[c], bytes, offset, length);
                        t.Done(0xFF, 0x11, rows.Length);
                    }
                    else if ((m = Regex.Match(sql, @"^SELECT\s+(@\w+)\s*=\s*DataLength\s*\(\s*(\w+)\s*\)\s+FROM\s+(\S+)" + W, RegexOptions.IgnoreCase)).Success)
                    {
                        Table table = Find(m.Groups[3].Value);
                        int c = table.Index(m.Groups[2].Value);
                        Param target = ps.FirstOrDefault(p => string.Equals(p.Name, m.Groups[1].Value, StringComparison.OrdinalIgnoreCase));
                        if (target == null) throw new SqlError(137, "Must declare the scalar variable \"" + m.Groups[1].Value + "\".");
                        object[][] rows = Where(table, m.Groups[4].Value, Arg(ps, m.Groups[5].Value)).ToArray();
                        foreach (object[] row in rows)
                            target.Value = row[c] == null ? null : (object)(row[c] is string ? ((string)row[c]).Length * 2 : ((byte[])row[c]).Length);
                        t.Done(0xFF, 0x11, rows.Length);
                    }
                    else if ((m = Regex.Match(sql, @"^SELECT\s+SUBSTRING\s*\(\s*(\w+)\s*,\s*(@\w+)\s*,\s*(@\w+)\s*\)\s+FROM\s+(\S+)" + W, RegexOptions.IgnoreCase)).Success)
                    {
                        Table table = Find(m.Groups[4].Value);
                        int c = table.Index(m.Groups[1].Value);
                        object start = Arg(ps, m.Groups[2].Value), length = Arg(ps, m.Groups[3].Value);
                        object[][] rows = Where(table, m.Groups[5].Value, Arg(ps, m.Groups[6].Value)).ToArray();
                        t.Byte(0x81).UShort(1).Int(0).UShort(1).Byte(0xA5).UShort(0xFFFF).Byte(0);
                        foreach (object[] row in rows)
                        {
                            byte[] v = Substring((byte[])row[c], start, length);
                            t.Byte(0xD1);
                            if (v == null) { t.Int(-1).Int(-1); continue; }
                            t.Int(v.Length).Int(0);
                            if (v.Length > 0) t.Int(v.Length).Bytes(v);
                            t.Int(0);
                        }
                        t.Done(0xFF, 0x11, rows.Length);
                    }
                    else throw new SqlError(102, "Statement not supported by the SQL Server stand-in: " + sql);
                }
            }
            catch (SqlError e) { return Error(e.Number, e.Message, 16, 0x02); }
            catch (InvalidCastException) { return Error(206, "Operand type clash.", 16, 0x02); }
            t.Byte(0x79).Int(0);
            ushort ordinal = 2;
            foreach (Param p in ps)
            {
                ordinal++;
                if (!p.Output) continue;
                byte[] name = Encoding.Unicode.GetBytes(p.Name);
                t.Byte(0xAC).UShort(ordinal).Byte(p.Name.Length).Bytes(name).Byte(0x01).Int(0).UShort(0).Bytes(p.TypeInfo);
                if (p.TypeInfo[0] != 0x26) throw new NotSupportedException("Only int output parameters are supported.");
                if (p.Value == null) t.Byte(0); else t.Byte(4).Int(Convert.ToInt32(p.Value));
            }
            return t.Done(0xFE, 0, 0).ToArray();
        }

        private static object Arg(List<Param> ps, string name)
        {
            Param p = ps.FirstOrDefault(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
            if (p == null) throw new SqlError(137, "Must declare the scalar variable \"" + name + "\".");
            return p.Value;
        }

        /// <summary>A parameter or a literal: NULL, 0x hex, 'text', N'text' or a whole number.</summary>
        private static object Expression(string e, List<Param> ps)
        {
            e = e.Trim();
            Match m;
            if (e.StartsWith("@")) return Arg(ps, e);
            if (e.Equals("NULL", StringComparison.OrdinalIgnoreCase)) return null;
            if ((m = Regex.Match(e, "^0x([0-9A-Fa-f]*)$")).Success)
            {
                string hex = m.Groups[1].Value.Length % 2 == 1 ? "0" + m.Groups[1].Value : m.Groups[1].Value;
                return Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();
            }
            if ((m = Regex.Match(e, "^N?'((?:[^']|'')*)'$")).Success) return m.Groups[1].Value.Replace("''", "'");
            if ((m = Regex.Match(e, @"^-?\d+$")).Success) return int.Parse(e);
            throw new SqlError(102, "Incorrect syntax near '" + e + "'.");
        }

        private static IEnumerable<object[]> Where(Table table, string column, object value)
        {
            int c = table.Index(column);
            return table.Rows.Where(r => r[c] != null && value != null &&
                (r[c] is string && value is string ? string.Equals((string)r[c], (string)value, StringComparison.OrdinalIgnoreCase) : r[c].Equals(value)));
        }

        /// <summary>column .WRITE(bytes, offset, length): replaces length bytes at offset; a NULL offset appends, a NULL length cuts at offset.</summary>
        private static byte[] Write(byte[] current, byte[] bytes, object offset, object length)
        {
            if (current == null) throw new SqlError(5302, "Mutator '.WRITE' on 'FileData' cannot be called on a null value.");
            if (bytes == null) bytes = new byte[0];
            if (offset == null) return current.Concat(bytes).ToArray();
            int at = Convert.ToInt32(offset);
            if (at < 0 || at > current.Length) throw new SqlError(7124, "The offset and length specified in the WRITE method exceed the size of the column.");
            if (length != null && Convert.ToInt32(length) < 0) throw new SqlError(7125, "The length in the WRITE method must not be negative.");
            int end = length == null ? current.Length : Math.Min(current.Length, at + Convert.ToInt32(length));
            return current.Take(at).Concat(bytes).Concat(current.Skip(end)).ToArray();
        }

        /// <summary>SUBSTRING(value, start, length): start counts from 1, and a start below 1 shortens what is returned.</summary>
        private static byte[] Substring(byte[] value, object start, object length)
        {
            if (value == null || start == null || length == null) return null;
            int s = Convert.ToInt32(start), n = Convert.ToInt32(length);
            if (n < 0) throw new SqlError(537, "Invalid length parameter passed to the substring function.");
            int from = Math.Max(s, 1), to = (int)Math.Min((long)s + n, value.Length + 1L);
            return to <= from ? new byte[0] : value.Skip(from - 1).Take(to - from).ToArray();
        }
    }
}
