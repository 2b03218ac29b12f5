// Stand-in for the TMS server component (TMSWeb.SvcObj.dll, a COM DLL): reads its server.ini; the members WebTMSServices and ResvFunc call.
using System;
using System.Collections.Generic;
using System.IO;

namespace TMSWebSvcObj
{
    public class WebSvcObjClass
    {
        private readonly Dictionary<string, string> _settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly string _iniFolder;
        private readonly bool _iniFound;

        /// <summary>Loads server.ini from the application's base folder (the site root when hosted).</summary>
        public WebSvcObjClass()
        {
            _iniFolder = AppDomain.CurrentDomain.BaseDirectory;
            string iniPath = Path.Combine(_iniFolder, "server.ini");
            _iniFound = File.Exists(iniPath);
            if (!_iniFound) return;
            foreach (string line in File.ReadAllLines(iniPath))
            {
                string text = line.Trim();
                int eq = text.IndexOf('=');
                if (eq <= 0 || text.StartsWith(";") || text.StartsWith("[")) continue;
                _settings[text.Substring(0, eq).Trim()] = text.Substring(eq + 1).Trim();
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

        // The members below are finished in the TMS component issue.
        public int WebLogin(string userName, string password, ref string sessionID) { throw Todo(); }
        public int WebLogout(string sessionID) { throw Todo(); }
        public int WebExtendSession(string sessionID) { throw Todo(); }
        public int WebTMSCreateResv(string sessionID, Resv resv, ResvTable[] resvTable, ref int reserveID, ref string accountNo) { throw Todo(); }
        public int WebTMSUpdateResv(string sessionID, string webResvID, Resv resv, ResvTable[] resvTable) { throw Todo(); }
        public int WebTMSCancelResv(string sessionID, string webResvID, string cancelCode, string cancelReason) { throw Todo(); }
        public int WebTMSChangeAllotment(string sessionID, DateTime resvDate, AllotTable[] allotTable, bool bNew) { throw Todo(); }
        public int GetAllotmentDataWebTMS(DateTime webDate, string merchantID, string outletCode, string webServiceURL, string user, string pwd, int connectTimeout, int sendTimeout, int receiveTimeout) { throw Todo(); }
        public int SetWebResvTimeThread(string sessionID, string merchantID, string outletCode, string url, string login, string pwd) { throw Todo(); }
        public string GetBeginTag() { throw Todo(); }
        public string GetCloseTag() { throw Todo(); }
        public int WebCreateResv(string sessionID, Resv resv, ref string resvInfo, string paymentInfo, ref int reserveID, ref string confirmNo) { throw Todo(); }
        public int WebCheckTableAvail(string sessionID, string outletCode, DateTime reserveDate, int mealPeriodCode, int isToLock, ref string resvInfo) { throw Todo(); }
        public int WebConfirmPendingResv(string sessionID, int reserveID, string ref1, string ref2, string ref3, string remark) { throw Todo(); }
        public int WebCancelPendingResv(string sessionID, int reserveID, string cancelCode, string cancelReason) { throw Todo(); }

        private static Exception Todo()
        {
            return new NotImplementedException("finished in the TMS component issue");
        }
    }
}
