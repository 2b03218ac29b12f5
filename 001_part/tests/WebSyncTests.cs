/*
 * Checks the timer-driven passes that sync the hosted site with the online-booking service, using
 * both sides' logs and the database. Started sends a request to WebTMSServices so that the timer
 * runs, and takes the time stamp of the latest init line in the TMS log. Since cuts a log from
 * that line, Web and Acks keep the service's log lines that sort at or after the stamp, and
 * WaitFor polls for up to about three minutes. Synced waits until all nine web records of the seed
 * are acknowledged, which several tests rely on.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

/// <summary>WebUpdateTimer's passes through the hosted site against the online-booking stand-in (stubs/WebBookingService):
/// its web records (App_Data/webbooking.xml) and the queue of local changes of the seed (001_part/db).</summary>
public class WebSyncTests
{
    /// <summary>
    /// The online-booking service's folder sits beside out/webtms.
    /// </summary>
    static string WebFolder { get { return Path.Combine(Host.Root, "..", "webbooking"); } }

    static string Log(string prefix)
    {
        // Each log is the prefix plus today's yyyyMMdd, placed in the current yyyyMM folder under
        // log/.
        return Host.ReadShared(Path.Combine(Host.Root, "log", DateTime.Now.ToString("yyyyMM"), prefix + DateTime.Now.ToString("yyyyMMdd") + ".log"));
    }

    /// <summary>Starts the timer (the first request to WebTMSServices does) and gives the time of its start in the TMS log.</summary>
    static string Started()
    {
        Host.Call("WebTMSServices.asmx", "http://www.tablebooking.example/", "ExtendSession", "sessionID", "");
        // Takes the first two space-separated fields before "[I]" from the last init line. If the
        // timer never wrote that line, Last throws.
        return Regex.Matches(Log("TMS_"), @"(\S+ \S+) \[I\] \[WebUpdateTimer-\.ctor\]\tWebTMSServer Init Success").Cast<Match>().Last().Groups[1].Value;
    }

    /// <summary>A log's text from the timer's start on.</summary>
    static string Since(string prefix)
    {
        string log = Log(prefix);
        // LastIndexOf finds the latest start, so earlier runs in the same day's log are skipped.
        // With no start line it returns -1 and Substring throws.
        return log.Substring(log.LastIndexOf("[WebUpdateTimer-.ctor]\tWebTMSServer Init Success"));
    }

    /// <summary>The stand-in's log lines written since the time.</summary>
    static string[] Web(string since)
    {
        // Keeps a line when its text sorts at or after since in ordinal order. This relies on both
        // logs writing the time stamp at the start of the line in the same format.
        return Host.ReadShared(Path.Combine(WebFolder, "log", "WebServiceServer.log")).Split('\n').Where(l => string.CompareOrdinal(l, since) >= 0).ToArray();
    }

    /// <summary>Each SetRecord the stand-in received since the time: "recID eType status webResvID accountNo", by recID.</summary>
    static string[] Acks(string since)
    {
        // Takes the five fields of each SetRecord line, joins them with spaces and sorts by recID
        // as a number. An empty accountNo leaves a trailing space, as in "2 allotment_new 0 0 ".
        return Web(since).Select(l => Regex.Match(l, @"SetRecord\(.*, recID=(\d+), eType=(\S*), status=(\S*), webResvID=(\d+), accountNo=([^,]*),"))
            .Where(m => m.Success).Select(m => string.Join(" ", m.Groups.Cast<Group>().Skip(1))).OrderBy(s => int.Parse(s.Split(' ')[0])).ToArray();
    }

    static void WaitFor(Func<bool> done)
    {
        // Checks once a second for up to 180 tries, then asserts one last time, so a success on
        // the final try still passes.
        for (int i = 0; i < 180 && !done(); i++) Thread.Sleep(1000);
        Assert.True(done());
    }

    static DataTable Db(string sql, object value)
    {
        string ini = File.ReadAllLines(Path.Combine(Host.Root, "site", "server.ini")).First(l => l.StartsWith(Global.ConnectionKey + "="));
        using (SqlConnection conn = new SqlConnection(ini.Substring(Global.ConnectionKey.Length + 1)))
        {
            SqlCommand cmd = new SqlCommand(sql, conn);
            cmd.Parameters.AddWithValue("@p", value);
            DataTable t = new DataTable();
            new SqlDataAdapter(cmd).Fill(t);
            return t;
        }
    }

    /// <summary>Waits for the main passes to have taken all 9 web records of merchant 1001; gives the timer's start.</summary>
    static string Synced()
    {
        string since = Started();
        // Nine acknowledgements, one for each web record, mean the main pass has worked through
        // the whole seed.
        WaitFor(() => Acks(since).Length >= 9);
        return since;
    }

    [Fact]
    public void MainPassAppliesEachWebRecordAcknowledgesItAndSendsTheQueueBack()
    {
        string since = Synced();
        // Every record is acknowledged in recID order with its type, and only record 8, the
        // resv_transfer, comes back with status 1.
        Assert.Equal(new[] { "1 resv_new 0 6001 A20001", "2 allotment_new 0 0 ", "3 resv_new 0 6001 A20001", "4 allotment_update 0 0 ",
            "5 resv_update 0 6001 ", "6 allotment_delete 0 0 ", "7 resv_delete 0 6001 ", "8 resv_transfer 1 0 ", "9 resv_new 0 5001 " }, Acks(since));

        // Created, updated (the time it lacked kept from the row), then cancelled.
        DataRow r = Db("SELECT RowStatus, CancelCode, ContactPhone, Remark, ReserveTime FROM tbl_Reservation WHERE WebResvID = @p", 6001).Rows[0];
        Assert.Equal(new object[] { "X", "W01", "98760000", "No. of children: 1", new DateTime(2027, 1, 1, 12, 30, 0) }, r.ItemArray);
        // Set, updated, then reset to BUFF's configuration.
        Assert.Equal(new object[] { 4, 1 }, Db("SELECT RemainAllotment FROM tbl_Allotment WHERE OutletID = 2 AND AllotDate = @p ORDER BY TableCover",
            new DateTime(2026, 12, 23)).Rows.Cast<DataRow>().Select(x => x[0]));

        string[] web = Web(since);
        // The queue of local changes is sent out: a cancel for 5002 at BUFF and a status change
        // for 5003 at JADE, each answered with 0.
        Assert.Contains(web, l => l.Contains(" CancelResv(") && l.Contains("webResvID=5002, merchantID=1001, outletCode=BUFF) = 0"));
        Assert.Contains(web, l => l.Contains(" SetResvStatus(") && l.Contains("webResvID=5003, merchantID=1001, outletCode=JADE, status=1) = 0"));
        // Of the queued rows, only FieldIDs 5 and 6 end with Status S.
        Assert.Equal(new object[] { "5", "6" }, Db("SELECT FieldID FROM tbl_WebUpdate WHERE Status = @p ORDER BY WebUpdateID", "S").Rows.Cast<DataRow>().Select(x => x[0]));
        // A pass ends by logging out of both the component and the service.
        Assert.Contains("TMSSvc.Logout(", Since("TMS_"));
        Assert.Contains("WebTMS WebServiceServer.Logout(", Since("TMS_"));
    }

    [Fact]
    public void AWrongWebPasswordEndsThePassAndTheTimerRunsAgain()
    {
        string file = Path.Combine(WebFolder, "site", "App_Data", "webbooking.xml");
        // Keeps the file's original text so that finally can put the password back.
        string data = File.ReadAllText(file);
        Started();
        // Later checks read only what the log gains after this point.
        int from = Log("TMS_").Length;
        try
        {
            File.WriteAllText(file, data.Replace("password=\"tmsweb01\"", "password=\"changed01\""));
            // With the changed password the service's login fails, and the enquiry thread logs
            // this as an exception.
            WaitFor(() => Log("TMS_").Substring(from).Contains("[WebUpdateTimer-WebTranEnquiryThread]\tException: Login Failed(-1)"));
        }
        finally
        {
            File.WriteAllText(file, data);
        }
        from = Log("TMS_").Length;
        // A new logout line written after the password is restored shows that the timer went
        // through another pass.
        WaitFor(() => Log("TMS_").Substring(from).Contains("WebTMS WebServiceServer.Logout("));
    }

    [Fact]
    public void AllotmentPassAsksForEachWebBookingOutletAndDay()
    {
        Started();
        // The allotment pass writes to its own log file, and its logout marks the end of a pass.
        WaitFor(() => Since("TMS_AllotMent_").Contains("TMSSvcAlm.Logout("));
        string log = Since("TMS_AllotMent_");
        for (int day = 0; day < 2; day++)   // AllotMentDateRange of Web.config
        {
            // The expected text uses DateTime's default ToString, so it must match the way the log
            // writes WebDate.
            foreach (string outlet in new[] { "BUFF", "JADE" })
                Assert.Contains("GetAllotMentRecord(WebDate=" + DateTime.Today.AddDays(day) + ", outletCode=" + outlet + ")", log);
        }
        Assert.DoesNotContain("outletCode=BAR", log);
        // No GetAllotMentRecord call in the pass may return a negative value.
        Assert.DoesNotContain("GetAllotMentRecord return -", log);
    }

    [Fact]
    public void SetTimePassCallsTheComponentForEachWebBookingOutlet()
    {
        Started();
        // Two successful returns are needed, one for each web-booking outlet.
        WaitFor(() => Regex.Matches(Since("TMS_"), @"\[WebTMSServices:SetWebResvTimeThread\]\t Return: 0").Count >= 2);
        Assert.DoesNotContain("[WebTMSServices:SetWebResvTimeThread]\t Return: -", Since("TMS_"));
    }

    [Fact]
    public void TheChildCountIsTakenFromTheRemark()
    {
        Synced();
        Assert.Equal((short)2, Db("SELECT NoOfChildren FROM tbl_Reservation WHERE WebResvID = @p", 6001).Rows[0][0]);   // "No. of children: 2, a high chair please"
        Assert.Contains("Remark is Null", Since("TMS_"));   // resv_delete carries no remark
    }

    [Fact]
    public void ThePhoneIsMaskedInTheLog()
    {
        Synced();
        string log = Since("TMS_");
        // Only the first four digits of the phone are logged, and the rest are written as X.
        Assert.Contains("resv.contactPhone=9876XXXXXXX", log);
        // Neither phone number of record 6001 may appear in full anywhere in the log.
        Assert.DoesNotContain("98765432", log);
        Assert.DoesNotContain("98760000", log);
    }

    [Fact]
    public void AFailedSendIsMarkedRThenFAfterRetryTimeTriesAndNotSentAgain()
    {
        string since = Synced();   // 5 passes: the 3 tries of RetryTime are over
        // Record 7's queued change ends with status F after 3 tries.
        Assert.Equal(new object[] { "F", 3 }, Db("SELECT Status, RetryTime FROM tbl_WebUpdate WHERE FieldID = @p", "7").Rows[0].ItemArray);
        string log = Since("TMS_");
        // Tries 0 and 1 log the retry message and the last try logs the failure, so the service
        // sees exactly three calls.
        Assert.Contains("unmark_arrival with WebResvID = 5004 Failed(-4) and will be Retried (0)!", log);
        Assert.Contains("unmark_arrival with WebResvID = 5004 Failed(-4) and will be Retried (1)!", log);
        Assert.Contains("unmark_arrival with WebResvID = 5004 Failed!(-4)", log);
        Assert.Equal(3, Web(since).Count(l => l.Contains("webResvID=5004, merchantID=1001, outletCode=JADE, status=0) = -4")));
    }

    [Fact]
    public void ARepeatedResvNewCreatesNothing()
    {
        Synced();
        // Records 1 and 3 both carry resv_new for 6001 and record 9 carries one for 5001, yet each
        // web ID still has a single row.
        Assert.Equal(1, Db("SELECT ReserveID FROM tbl_Reservation WHERE WebResvID = @p", 6001).Rows.Count);
        Assert.Equal(1, Db("SELECT ReserveID FROM tbl_Reservation WHERE WebResvID = @p", 5001).Rows.Count);
    }
}
