<%@ WebService Language="C#" Class="WebBookingService.WebServiceServer" %>
// Stand-in for the online-booking site's SOAP service (WebTMSSvrRef): Login, GetRecord, SetRecord, CancelResv, SetResvStatus, Logout over the web records of App_Data/webbooking.xml, each call written to its own log.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Xml.Serialization;

namespace WebBookingService
{
    [WebService(Namespace = WebServiceServer.Ns)]
    public class WebServiceServer : WebService
    {
        public const string Ns = "http://www.tablebooking.example/webbooking/";
        const int Refused = -1, BadSession = -2, NoRecord = -3, NoResv = -4;

        static readonly object Gate = new object();
        static Data _data;                                                  // the queue, loaded once an application run
        static readonly Dictionary<string, int> Sessions = new Dictionary<string, int>();   // session ID -> merchant

        // Login reads the merchants from the data file at each call, so a changed password counts at once.
        [WebMethod]
        public int Login(string type, int merchantID, string login, string password, ref string sessionID)
        {
            lock (Gate)
            {
                Merchant m = Load().Merchants.FirstOrDefault(x => x.merchantID == merchantID);
                int status = Refused;
                sessionID = "";
                if (m != null && m.login == login && m.password == password)
                {
                    sessionID = Guid.NewGuid().ToString("N");
                    Sessions[sessionID] = merchantID;
                    status = 0;
                }
                return Write(status, "Login(type={0}, merchantID={1}, login={2}, password={3}) sessionID={4}", type, merchantID, login, new string('*', (password ?? "").Length), sessionID);
            }
        }

        // The merchant and outlet's oldest record not yet acknowledged; recID 0 when there is none.
        [WebMethod]
        public int GetRecord(string sessionID, string type, int merchantID, string outletCode, ref int recID, ref string eType, ref resvArray webResv, ref ResvTable[] resvTable, ref string cancelCode, ref string cancelReason, ref DateTime resvDate, ref AllotTable[] allotTable)
        {
            lock (Gate)
            {
                Record r = Merchant(sessionID) == merchantID ? Queue().Records.FirstOrDefault(x => x.merchantID == merchantID && x.outletCode == outletCode && x.ackStatus == null) : null;
                int status = Merchant(sessionID) == merchantID ? 0 : BadSession;
                recID = r == null ? 0 : r.recID;
                eType = r == null ? "" : r.eType;
                webResv = r == null ? null : r.webResv;
                resvTable = r == null ? null : r.resvTable;
                cancelCode = r == null ? null : r.cancelCode;
                cancelReason = r == null ? null : r.cancelReason;
                resvDate = r == null ? DateTime.MinValue : r.resvDate;
                allotTable = r == null ? null : r.allotTable;
                return Write(status, "GetRecord(sessionID={0}, type={1}, merchantID={2}, outletCode={3}) recID={4}, eType={5}", sessionID, type, merchantID, outletCode, recID, eType);
            }
        }

        // Acknowledges a record of the session's merchant with the TMS's status, webResvID and accountNo.
        [WebMethod]
        public int SetRecord(string sessionID, string type, int recID, string eType, string status, int webResvID, string accountNo, string message)
        {
            lock (Gate)
            {
                int merchant = Merchant(sessionID);
                Record r = Queue().Records.FirstOrDefault(x => x.recID == recID && x.merchantID == merchant);
                if (r != null)
                {
                    r.ackStatus = status;
                    r.ackWebResvID = webResvID;
                    r.ackAccountNo = accountNo;
                }
                return Write(merchant == 0 ? BadSession : r == null ? NoRecord : 0, "SetRecord(sessionID={0}, type={1}, recID={2}, eType={3}, status={4}, webResvID={5}, accountNo={6}, message={7})", sessionID, type, recID, eType, status, webResvID, accountNo, message);
            }
        }

        // The TMS cancelled a web reservation of the outlet.
        [WebMethod]
        public int CancelResv(string sessionID, string type, int webResvID, int merchantID, string outletCode)
        {
            lock (Gate)
            {
                WebReservation w = Find(sessionID, webResvID, merchantID, outletCode);
                if (w != null) w.cancelled = true;
                return Write(Merchant(sessionID) != merchantID ? BadSession : w == null ? NoResv : 0, "CancelResv(sessionID={0}, type={1}, webResvID={2}, merchantID={3}, outletCode={4})", sessionID, type, webResvID, merchantID, outletCode);
            }
        }

        // The TMS marked a web reservation's guest arrived (1) or not (0).
        [WebMethod]
        public int SetResvStatus(string sessionID, string type, int webResvID, int merchantID, string outletCode, int status)
        {
            lock (Gate)
            {
                WebReservation w = Find(sessionID, webResvID, merchantID, outletCode);
                if (w != null) w.arrivalStatus = status;
                return Write(Merchant(sessionID) != merchantID ? BadSession : w == null ? NoResv : 0, "SetResvStatus(sessionID={0}, type={1}, webResvID={2}, merchantID={3}, outletCode={4}, status={5})", sessionID, type, webResvID, merchantID, outletCode, status);
            }
        }

        [WebMethod]
        public int Logout(string sessionID, string type)
        {
            lock (Gate)
            {
                bool known = sessionID != null && Sessions.Remove(sessionID);
                return Write(known ? 0 : BadSession, "Logout(sessionID={0}, type={1})", sessionID, type);
            }
        }

        static int Merchant(string sessionID)
        {
            int merchant;
            return sessionID != null && Sessions.TryGetValue(sessionID, out merchant) ? merchant : 0;
        }

        // A web reservation the site holds: listed in the data, or carried by one of its records.
        static WebReservation Find(string sessionID, int webResvID, int merchantID, string outletCode)
        {
            if (Merchant(sessionID) != merchantID) return null;
            Data d = Queue();
            WebReservation w = d.Reservations.FirstOrDefault(x => x.webResvID == webResvID && x.merchantID == merchantID);
            if (w == null && d.Records.Any(x => x.webResv != null && x.webResv.webResvID == webResvID && x.merchantID == merchantID && x.outletCode == outletCode))
            {
                w = new WebReservation { webResvID = webResvID, merchantID = merchantID, outletCode = outletCode };
                d.Reservations.Add(w);
            }
            return w != null && w.outletCode == outletCode ? w : null;
        }

        static Data Queue()
        {
            if (_data == null)
            {
                _data = Load();
                Write(0, "Loaded {0} records from {1}", _data.Records.Count, DataFile);
            }
            return _data;
        }

        static string DataFile { get { return Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "webbooking.xml"); } }

        static Data Load()
        {
            using (FileStream f = File.OpenRead(DataFile))
            {
                return (Data)new XmlSerializer(typeof(Data)).Deserialize(f);
            }
        }

        // One line a call: the time, what was received and what was answered.
        static int Write(int status, string format, params object[] args)
        {
            string file = Path.GetFullPath(Path.Combine(HttpRuntime.AppDomainAppPath, ConfigurationManager.AppSettings["LogFile"]));
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.AppendAllText(file, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + string.Format(format, args) + " = " + status + Environment.NewLine);
            return status;
        }
    }

    [XmlRoot("WebBooking", Namespace = WebServiceServer.Ns)]
    public class Data
    {
        [XmlElement("Merchant")] public List<Merchant> Merchants = new List<Merchant>();
        [XmlElement("Reservation")] public List<WebReservation> Reservations = new List<WebReservation>();
        [XmlElement("Record")] public List<Record> Records = new List<Record>();
    }

    public class Merchant
    {
        [XmlAttribute] public int merchantID;
        [XmlAttribute] public string login;
        [XmlAttribute] public string password;
    }

    public class WebReservation
    {
        [XmlAttribute] public int webResvID;
        [XmlAttribute] public int merchantID;
        [XmlAttribute] public string outletCode;
        [XmlIgnore] public bool cancelled;
        [XmlIgnore] public int arrivalStatus;
    }

    // A web record as GetRecord hands it out, and the acknowledgement SetRecord gave it.
    public class Record
    {
        [XmlAttribute] public int recID;
        [XmlAttribute] public int merchantID;
        [XmlAttribute] public string outletCode;
        [XmlAttribute] public string eType;
        public resvArray webResv;
        public ResvTable[] resvTable;
        public string cancelCode;
        public string cancelReason;
        public DateTime resvDate;
        public AllotTable[] allotTable;
        [XmlIgnore] public string ackStatus;
        [XmlIgnore] public int ackWebResvID;
        [XmlIgnore] public string ackAccountNo;
    }

    public class resvArray
    {
        public int webResvID;
        public string webReserveNo;
        public string outletCode;
        public DateTime reserveDate;
        public DateTime reserveTime;
        public string reserveType;
        public string reserveCode;
        public string salutation;
        public string firstName;
        public string lastName;
        public string contactPhone;
        public string email;
        public string remark;
        public string accountNo;
        public int arrivalStatus;
    }

    public class ResvTable
    {
        public int webResvID;
        public int sectionID;
        public int reserveCover;
        public int occupiedCover;
    }

    public class AllotTable
    {
        public string outletCode;
        public DateTime mpTime;
        public int tableCover;
        public int remainAllotment;
        public int allotmentType;
    }
}
