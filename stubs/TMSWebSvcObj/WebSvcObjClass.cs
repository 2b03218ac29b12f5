// Stand-in for the TMS server component (TMSWeb.SvcObj.dll, a COM DLL): reads its server.ini; sessions, table locks and the tag text.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace TMSWebSvcObj
{
    public partial class WebSvcObjClass
    {
        // Codes of ResvFunc.TMSError (negative) and the unknown or expired session.
        const int ErrSession = 61006;
        const int ErrTableLocked = -50001, ErrTableBlocked = -50002, ErrTableNotFound = -50003;
        const int ErrReserveDate = -60002, ErrMealPeriod = -60004, ErrCover = -60005, ErrTableNo = -60009, ErrData = -60010;
        const string BeginTag = "[#", CloseTag = "#]";
        static readonly TimeSpan LockTime = TimeSpan.FromMinutes(2);

        class Session { public string User; public DateTime LastUse; }
        class TableLock { public string SessionID; public DateTime Until; }

        // Shared by every instance in the process: the web service makes a new instance per request.
        static readonly object Gate = new object();
        static readonly Dictionary<string, Session> Sessions = new Dictionary<string, Session>();
        static readonly Dictionary<string, TableLock> Locks = new Dictionary<string, TableLock>(StringComparer.OrdinalIgnoreCase);

        private readonly Dictionary<string, string> _settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, string> _users = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly string _iniFolder;
        private readonly bool _iniFound;
        private string _connection = "";

        /// <summary>Loads server.ini from the application's base folder (the site root when hosted).</summary>
        public WebSvcObjClass()
        {
            _iniFolder = AppDomain.CurrentDomain.BaseDirectory;
            string iniPath = Path.Combine(_iniFolder, "server.ini");
            _iniFound = File.Exists(iniPath);
            if (!_iniFound) return;
            string section = "";
            foreach (string line in File.ReadAllLines(iniPath))
            {
                string text = line.Trim();
                if (text.StartsWith("[")) section = text.Trim('[', ']');
                int eq = text.IndexOf('=');
                if (eq <= 0 || text.StartsWith(";") || text.StartsWith("[")) continue;
                string key = text.Substring(0, eq).Trim(), value = text.Substring(eq + 1).Trim();
                if (section.Equals("Users", StringComparison.OrdinalIgnoreCase)) _users[key] = value;
                else _settings[key] = value;
                if (section.Equals("Database", StringComparison.OrdinalIgnoreCase) && _connection == "") _connection = value;
            }
        }

        /// <summary>0 when server.ini is missing, 1 when it was loaded.</summary>
        public int InitStatus()
        {
            return _iniFound ? 1 : 0;
        }

        /// <summary>This month's folder (yyyyMM) under the ini's LogPath, taken from the ini's folder when relative.</summary>
        public string GetLogPath()
        {
            string root = Setting("LogPath").Replace('\\', Path.DirectorySeparatorChar);
            return Path.Combine(Path.GetFullPath(Path.Combine(_iniFolder, root)), DateTime.Now.ToString("yyyyMM"));
        }

        /// <summary>The connection string that server.ini holds under the key.</summary>
        public string GetConnectionString(string key)
        {
            return Setting(key);
        }

        private string Setting(string name)
        {
            string value;
            return _settings.TryGetValue(name, out value) ? value : "";
        }

        /// <summary>0 and a new session for a user of server.ini with its password; -1 otherwise.</summary>
        public int WebLogin(string userName, string password, ref string sessionID)
        {
            string expected;
            if (userName == null || !_users.TryGetValue(userName, out expected) || expected != password) return -1;
            lock (Gate)
            {
                sessionID = Guid.NewGuid().ToString("N");
                Sessions[sessionID] = new Session { User = userName, LastUse = DateTime.Now };
            }
            return 0;
        }

        /// <summary>Ends the session and frees its table locks.</summary>
        public int WebLogout(string sessionID)
        {
            if (!Touch(sessionID)) return ErrSession;
            lock (Gate)
            {
                Sessions.Remove(sessionID);
                foreach (string key in new List<string>(Locks.Keys))
                    if (Locks[key].SessionID == sessionID) Locks.Remove(key);
            }
            return 0;
        }

        /// <summary>Gives the session another time-out from now.</summary>
        public int WebExtendSession(string sessionID)
        {
            return Touch(sessionID) ? 0 : ErrSession;
        }

        /// <summary>True for a live session, whose idle time then starts again; an expired one is dropped.</summary>
        private bool Touch(string sessionID)
        {
            int minutes;
            if (!int.TryParse(Setting("SessionTimeout"), out minutes)) minutes = 5;
            lock (Gate)
            {
                Session s;
                if (sessionID == null || !Sessions.TryGetValue(sessionID, out s)) return false;
                if (DateTime.Now - s.LastUse > TimeSpan.FromMinutes(minutes))
                {
                    Sessions.Remove(sessionID);
                    return false;
                }
                s.LastUse = DateTime.Now;
                return true;
            }
        }

        public string GetBeginTag()
        {
            return BeginTag;
        }

        public string GetCloseTag()
        {
            return CloseTag;
        }

        /// <summary>The rows of the tag text: rows split by ';', values by ',', each value between the tags.</summary>
        static List<List<string>> ParseTagged(string text)
        {
            List<List<string>> rows = new List<List<string>>();
            Regex rx = new Regex(Regex.Escape(BeginTag) + "(.*?)" + Regex.Escape(CloseTag) + "(?=[,;]|$)", RegexOptions.Singleline);
            foreach (Match m in rx.Matches(text ?? ""))
            {
                if (rows.Count == 0 || text[m.Index - 1] == ';') rows.Add(new List<string>());
                rows[rows.Count - 1].Add(m.Groups[1].Value);
            }
            return rows;
        }

        static string Tagged(List<List<string>> rows)
        {
            StringBuilder sb = new StringBuilder();
            foreach (List<string> row in rows)
            {
                if (sb.Length > 0) sb.Append(';');
                for (int i = 0; i < row.Count; i++)
                    sb.Append(i > 0 ? "," : "").Append(BeginTag).Append(row[i]).Append(CloseTag);
            }
            return sb.ToString();
        }

        static string Field(List<string> row, int i)
        {
            return i < row.Count ? row[i] : "";
        }

        static string LockKey(string outletCode, DateTime reserveDate, int mealPeriodCode, string tableNo)
        {
            return outletCode + "|" + reserveDate.ToString("yyyy-MM-dd") + "|" + mealPeriodCode + "|" + tableNo;
        }

        /// <summary>-50001 when another session holds a live lock on the table, else 0; isToLock takes the lock for this session.</summary>
        static int Lock(string key, string sessionID, bool isToLock)
        {
            lock (Gate)
            {
                TableLock l;
                if (Locks.TryGetValue(key, out l) && l.Until > DateTime.Now && l.SessionID != sessionID) return ErrTableLocked;
                if (isToLock) Locks[key] = new TableLock { SessionID = sessionID, Until = DateTime.Now + LockTime };
                return 0;
            }
        }

        static void Unlock(string key, string sessionID)
        {
            lock (Gate)
            {
                TableLock l;
                if (Locks.TryGetValue(key, out l) && l.SessionID == sessionID) Locks.Remove(key);
            }
        }
    }
}
