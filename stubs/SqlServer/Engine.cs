// Stand-in for Microsoft SQL Server: the T-SQL subset of Program.cs, run on SQLite (Mono.Data.Sqlite).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServer
{
    /// <summary>An error raised to the client as an ERROR token (a SqlException there).</summary>
    class SqlFault : Exception
    {
        public int Number;
        public SqlFault(int number, string message) : base(message) { Number = number; }
    }

    /// <summary>A stored procedure read from the schema: its parameters and its statements.</summary>
    class Procedure
    {
        public string Name;
        public List<string[]> Params = new List<string[]>();   // name, declared type, default text (or null)
        public List<string> Body;
    }

    /// <summary>An argument of a call: named ("@x") or positional (Name null).</summary>
    class Arg
    {
        public string Name;
        public object Value;
        public Arg(string name, object value) { Name = string.IsNullOrEmpty(name) ? null : name; Value = value; }
    }

    /// <summary>One session's SQLite connection and the statement runner.</summary>
    class Engine : IDisposable
    {
        /// <summary>One request runs at a time, so SQLite never meets two writers.</summary>
        public static readonly object Gate = new object();
        /// <summary>
        /// Procedures are kept in a static table shared by every session and filled by Load; they
        /// never reach the SQLite file. SQL Server stores them in the database.
        /// </summary>
        static readonly Dictionary<string, Procedure> Procs = new Dictionary<string, Procedure>(StringComparer.OrdinalIgnoreCase);
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        const RegexOptions RO = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        static readonly Regex GoRx = new Regex(@"^\s*GO\s*$", RegexOptions.IgnoreCase | RegexOptions.Multiline);
        static readonly Regex ProcRx = new Regex(@"^\s*CREATE\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bAS\b(.*)$", RO);
        static readonly Regex ParamRx = new Regex(@"^@(\w+)\s+(\w+(?:\s*\([^)]*\))?)\s*(?:=\s*(.*?))?\s*(?:OUT|OUTPUT)?$", RO);
        static readonly Regex BeginEndRx = new Regex(@"^\s*BEGIN\b(.*)\bEND\s*;?\s*$", RO);
        static readonly Regex ExecRx = new Regex(@"^EXEC(?:UTE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*)$", RO);
        static readonly Regex ReturnRx = new Regex(@"^RETURN(?:\s+\(?\s*(-?\d+)\s*\)?)?$", RO);
        static readonly Regex TopRx = new Regex(@"^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+|@\w+)\s*\)?", RO);
        static readonly Regex VarRx = new Regex(@"(?<![@\w])@\w+");
        static readonly Regex[] From = {
            new Regex(@"\bGETDATE\s*\(\s*\)", RegexOptions.IgnoreCase),
            new Regex(@"\bISNULL\s*\(", RegexOptions.IgnoreCase),
            new Regex(@"\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", RegexOptions.IgnoreCase),
            new Regex(@"@@ROWCOUNT\b", RegexOptions.IgnoreCase),
            new Regex(@"(?:\[dbo\]|\bdbo)\.", RegexOptions.IgnoreCase),
            new Regex(@"\bSET\s+NOCOUNT\s+(?:ON|OFF)\b", RegexOptions.IgnoreCase),
        };
        static readonly string[] To = { "datetime('now','localtime')", "IFNULL(", "last_insert_rowid()", "changes()", "", "" };
        static readonly Regex IdentityRx = new Regex(@"\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s*(?:NOT\s+NULL\s+)?PRIMARY\s+KEY", RegexOptions.IgnoreCase);
        static readonly Regex TextTypeRx = new Regex(@"\b(?:n?varchar|n?char|n?text)\b(?:\s*\(\s*\w+\s*\))?", RegexOptions.IgnoreCase);

        SqliteConnection _conn;
        int _session;

        public Engine(string dbFile, int session)
        {
            _session = session;
            _conn = new SqliteConnection("Data Source=" + dbFile);
            _conn.Open();
        }

        public void Dispose() { _conn.Dispose(); }

        /// <summary>Makes the database file afresh from the folder's *.sql files, in name order.</summary>
        public static void Load(string dir, string dbFile)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(dbFile));
            File.Delete(dbFile);
            string[] files = Directory.GetFiles(dir, "*.sql");
            Array.Sort(files, StringComparer.Ordinal);
            using (Engine e = new Engine(dbFile, 0))
            {
                foreach (string file in files)
                {
                    foreach (string batch in GoRx.Split(File.ReadAllText(file)))
                    {
                        try
                        {
                            Match m = ProcRx.Match(StripComments(batch));
                            if (m.Success)
                                AddProc(m);
                            else
                                e.Run(SplitStatements(batch), new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), new Reply(), 0);
                        }
                        catch (Exception ex)
                        {
                            throw new Exception(Path.GetFileName(file) + ": " + ex.Message + " in: " + batch.Trim());
                        }
                    }
                }
            }
            Console.WriteLine("Loaded " + files.Length + " file(s), " + Procs.Count + " procedure(s)");
        }

        static void AddProc(Match m)
        {
            Procedure p = new Procedure();
            p.Name = m.Groups[1].Value;
            string head = m.Groups[2].Value.Trim();
            if (head.StartsWith("(") && head.EndsWith(")"))
                head = head.Substring(1, head.Length - 2);
            foreach (string part in SplitOutside(head, ','))
            {
                if (part.Trim().Length == 0) continue;
                Match pm = ParamRx.Match(part.Trim());
                if (!pm.Success) throw new Exception("bad parameter '" + part.Trim() + "' of " + p.Name);
                p.Params.Add(new[] { "@" + pm.Groups[1].Value, pm.Groups[2].Value.ToLowerInvariant(), pm.Groups[3].Success ? pm.Groups[3].Value : null });
            }
            string body = m.Groups[3].Value;
            Match be = BeginEndRx.Match(body);
            p.Body = SplitStatements(be.Success ? be.Groups[1].Value : body);
            Procs[p.Name] = p;
        }

        /// <summary>Runs statements; gives the RETURN value, or null when they ran to the end.</summary>
        public int? Run(List<string> statements, Dictionary<string, object> vars, Reply reply, int depth)
        {
            foreach (string s in statements)
            {
                // Only RETURN and EXEC are handled here. Every other statement, DECLARE or IF
                // included, goes to SQLite as written, and statements are split only at ';',
                // whereas T-SQL needs no separator.
                string t = From[5].Replace(s, "").Trim();
                if (t.Length == 0) continue;
                Match m = ReturnRx.Match(t);
                if (m.Success)
                    return m.Groups[1].Success ? int.Parse(m.Groups[1].Value) : 0;
                m = ExecRx.Match(t);
                if (m.Success)
                {
                    int status = Call(m.Groups[1].Value, ParseArgs(m.Groups[2].Value, vars), reply, depth + 1);
                    if (depth == 0)
                        reply.ProcEnd(status, true);
                    continue;
                }
                Execute(t, vars, reply, depth > 0);
            }
            return null;
        }

        /// <summary>Calls a procedure of the schema, or sp_executesql; gives its return status.</summary>
        public int Call(string name, List<Arg> args, Reply reply, int depth)
        {
            Console.WriteLine("[" + _session + "] EXEC " + name + " " + Describe(args));
            Dictionary<string, object> vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                // The statement and the parameter declarations come first, by position; then the values.
                if (args.Count == 0 || !(args[0].Value is string))
                    throw new SqlFault(214, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'.");
                // The declaration text in the second argument is never read. Named values bind by
                // their names and positional ones become @p2, @p3 and so on, whereas SQL Server
                // matches positional values to the declared parameters in order.
                for (int i = 2; i < args.Count; i++)
                    vars[args[i].Name ?? ("@p" + i)] = Norm(args[i].Value);
                return Run(SplitStatements((string)args[0].Value), vars, reply, depth) ?? 0;
            }
            Procedure p;
            if (!Procs.TryGetValue(name, out p))
                throw new SqlFault(2812, "Could not find stored procedure '" + name + "'.");
            for (int i = 0; i < args.Count; i++)
            {
                string[] decl = null;
                if (args[i].Name == null)
                {
                    if (i >= p.Params.Count) throw new SqlFault(8144, "Procedure or function " + name + " has too many arguments specified.");
                    decl = p.Params[i];
                }
                else
                {
                    decl = p.Params.Find(d => d[0].Equals(args[i].Name, StringComparison.OrdinalIgnoreCase));
                    if (decl == null) throw new SqlFault(8145, args[i].Name + " is not a parameter for procedure " + name + ".");
                }
                vars[decl[0]] = Coerce(args[i].Value, decl[1]);
            }
            foreach (string[] d in p.Params)
            {
                if (vars.ContainsKey(d[0])) continue;
                if (d[2] == null)
                    throw new SqlFault(201, "Procedure or function '" + name + "' expects parameter '" + d[0] + "', which was not supplied.");
                vars[d[0]] = Coerce(Literal(d[2]), d[1]);
            }
            return Run(p.Body, vars, reply, depth) ?? 0;
        }

        /// <summary>Runs one statement on SQLite: a result set, or a row count.</summary>
        void Execute(string statement, Dictionary<string, object> vars, Reply reply, bool inProc)
        {
            string sql = Translate(statement);
            if (sql.Trim().Length == 0) return;
            using (SqliteCommand cmd = _conn.CreateCommand())
            {
                cmd.CommandText = sql;
                HashSet<string> used = new HashSet<string>();
                MapCode(sql, code => { foreach (Match v in VarRx.Matches(code)) used.Add(v.Value); return code; });
                foreach (string v in used)
                {
                    object value;
                    if (!vars.TryGetValue(v, out value))
                        throw new SqlFault(137, "Must declare the scalar variable \"" + v + "\".");
                    cmd.Parameters.Add(new SqliteParameter(v, value));
                }
                try
                {
                    using (SqliteDataReader r = cmd.ExecuteReader())
                    {
                        if (r.FieldCount == 0)
                        {
                            reply.Count(r.RecordsAffected, Command(sql), inProc);
                            return;
                        }
                        Column[] cols = new Column[r.FieldCount];
                        for (int i = 0; i < cols.Length; i++)
                            cols[i] = new Column(r.GetName(i), r.GetDataTypeName(i));
                        List<object[]> rows = new List<object[]>();
                        while (r.Read())
                        {
                            object[] row = new object[cols.Length];
                            for (int i = 0; i < cols.Length; i++)
                                row[i] = r.IsDBNull(i) ? DBNull.Value : r.GetValue(i);
                            rows.Add(row);
                        }
                        foreach (Column c in cols)
                            c.Settle(rows, Array.IndexOf(cols, c));
                        reply.Rows(cols, rows, inProc);
                    }
                }
                catch (SqliteException e)
                {
                    // Every SQLite error comes out as number 50000 with SQLite's message, not the
                    // number SQL Server would raise, such as 2627 for a duplicate key.
                    throw new SqlFault(50000, e.Message.Replace("\r", "").Replace("\n", ": "));
                }
            }
        }

        static byte Command(string sql)
        {
            string w = sql.TrimStart().Split(' ', '\t', '\r', '\n')[0].ToUpperInvariant();
            return w == "INSERT" ? (byte)0xC3 : w == "DELETE" ? (byte)0xC4 : w == "UPDATE" ? (byte)0xC5 : (byte)0;
        }

        /// <summary>The T-SQL idioms of the subset in SQLite's words.</summary>
        static string Translate(string stmt)
        {
            bool createTable = Regex.IsMatch(stmt, @"^\s*CREATE\s+TABLE\b", RegexOptions.IgnoreCase);
            string sql = MapCode(stmt, code =>
            {
                for (int i = 0; i < From.Length; i++)
                    code = From[i].Replace(code, To[i]);
                if (createTable)
                {
                    code = IdentityRx.Replace(code, "INTEGER PRIMARY KEY AUTOINCREMENT");
                    code = TextTypeRx.Replace(code, "$0 COLLATE NOCASE");
                }
                return code;
            });
            Match top = TopRx.Match(sql);
            if (top.Success)
                sql = top.Groups[1].Value + sql.Substring(top.Length).TrimEnd().TrimEnd(';') + " LIMIT " + top.Groups[2].Value;
            return sql;
        }

        /// <summary>Applies f to the text outside '...' literals; an N before a literal is dropped.</summary>
        static string MapCode(string sql, Func<string, string> f)
        {
            StringBuilder sb = new StringBuilder();
            int i = 0;
            while (i < sql.Length)
            {
                int q = sql.IndexOf('\'', i);
                string code = f(q < 0 ? sql.Substring(i) : sql.Substring(i, q - i));
                if (q < 0) { sb.Append(code); break; }
                if (Regex.IsMatch(code, @"(^|[^\w@#])N$", RegexOptions.IgnoreCase))
                    code = code.Substring(0, code.Length - 1);
                sb.Append(code);
                int end = q + 1;
                while (end < sql.Length && (sql[end] != '\'' || (end + 1 < sql.Length && sql[end + 1] == '\'')))
                    end += sql[end] == '\'' ? 2 : 1;
                sb.Append(sql, q, Math.Min(end + 1, sql.Length) - q);
                i = end + 1;
            }
            return sb.ToString();
        }

        static string StripComments(string sql)
        {
            return Regex.Replace(sql, @"('(?:[^']|'')*')|--[^\n]*|/\*.*?\*/", m => m.Groups[1].Success ? m.Value : " ", RegexOptions.Singleline);
        }

        /// <summary>Statements split at ';' outside literals and brackets, comments removed.</summary>
        public static List<string> SplitStatements(string sql)
        {
            return SplitOutside(StripComments(sql), ';');
        }

        static List<string> SplitOutside(string s, char sep)
        {
            List<string> parts = new List<string>();
            int depth = 0, start = 0;
            bool quoted = false;
            for (int i = 0; i < s.Length; i++)
            {
                char c = s[i];
                if (c == '\'') quoted = !quoted;
                else if (quoted) continue;
                else if (c == '(' || c == '[') depth++;
                else if (c == ')' || c == ']') depth--;
                else if (c == sep && depth == 0)
                {
                    parts.Add(s.Substring(start, i - start));
                    start = i + 1;
                }
            }
            parts.Add(s.Substring(start));
            return parts;
        }

        /// <summary>EXEC's arguments: [@param =] @var | number | 'text' | NULL.</summary>
        static List<Arg> ParseArgs(string text, Dictionary<string, object> vars)
        {
            List<Arg> args = new List<Arg>();
            foreach (string part in SplitOutside(text, ','))
            {
                string a = part.Trim();
                if (a.Length == 0) continue;
                Match m = Regex.Match(a, @"^(@\w+)\s*=\s*(.*)$", RegexOptions.Singleline);
                string name = m.Success ? m.Groups[1].Value : null;
                string v = m.Success ? m.Groups[2].Value.Trim() : a;
                object value;
                if (v.StartsWith("@"))
                {
                    if (!vars.TryGetValue(v, out value))
                        throw new SqlFault(137, "Must declare the scalar variable \"" + v + "\".");
                }
                else
                    value = Literal(v);
                args.Add(new Arg(name, value));
            }
            return args;
        }

        static object Literal(string v)
        {
            v = v.Trim();
            if (v.Equals("NULL", StringComparison.OrdinalIgnoreCase)) return DBNull.Value;
            if (v.StartsWith("N'", StringComparison.OrdinalIgnoreCase)) v = v.Substring(1);
            if (v.StartsWith("'") && v.EndsWith("'") && v.Length >= 2) return v.Substring(1, v.Length - 2).Replace("''", "'");
            long l;
            if (long.TryParse(v, NumberStyles.Integer, Inv, out l)) return l;
            double d;
            if (double.TryParse(v, NumberStyles.Float, Inv, out d)) return d;
            throw new SqlFault(102, "Incorrect syntax near '" + v + "'.");
        }

        /// <summary>A value as SQLite keeps it: whole numbers as long, dates as text, bit as 0/1.</summary>
        public static object Norm(object v)
        {
            // SQL Server keeps datetime, bit and uniqueidentifier as their own types; here they
            // come back as text or whole numbers.
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is DateTime) return DateText((DateTime)v);
            if (v is bool) return (bool)v ? 1L : 0L;
            if (v is byte || v is short || v is int || v is long) return Convert.ToInt64(v);
            if (v is float || v is double || v is decimal) return Convert.ToDouble(v, Inv);
            if (v is char || v is Guid) return v.ToString();
            return v;
        }

        /// <summary>A value turned to a procedure parameter's declared type.</summary>
        static object Coerce(object v, string type)
        {
            v = Norm(v);
            if (v is DBNull) return v;
            try
            {
                if (type.Contains("int")) return Convert.ToInt64(v, Inv);
                if (type == "bit")
                    return v is string ? (((string)v).Trim() == "1" || ((string)v).Trim().Equals("true", StringComparison.OrdinalIgnoreCase) ? 1L : 0L) : (Convert.ToDouble(v, Inv) != 0 ? 1L : 0L);
                if (type.Contains("date") || type.Contains("time"))
                    return DateText(DateTime.Parse(Convert.ToString(v, Inv), Inv));
                if (Regex.IsMatch(type, "^(decimal|numeric|money|smallmoney|float|real)")) return Convert.ToDouble(v, Inv);
                // Text keeps its full length, whereas SQL Server cuts a longer value down to the
                // parameter's declared varchar or char length.
                return Convert.ToString(v, Inv);
            }
            catch (FormatException)
            {
                throw new SqlFault(245, "Conversion failed when converting the value '" + v + "' to data type " + type + ".");
            }
        }

        public static string DateText(DateTime d)
        {
            return d.ToString(d.Millisecond != 0 ? "yyyy-MM-dd HH:mm:ss.fff" : "yyyy-MM-dd HH:mm:ss", Inv);
        }

        public static string Describe(List<Arg> args)
        {
            List<string> parts = new List<string>();
            foreach (Arg a in args)
            {
                string v = a.Value is DBNull || a.Value == null ? "NULL" : Convert.ToString(Norm(a.Value), Inv);
                if (v.Length > 60) v = v.Substring(0, 60) + "...";
                parts.Add((a.Name != null ? a.Name + "=" : "") + v.Replace("\n", " ").Replace("\r", ""));
            }
            return string.Join(", ", parts);
        }
    }
}
