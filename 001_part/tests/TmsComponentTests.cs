/*
 * Drives the hosted site's reservation, allotment, session and table-lock methods end to end, and
 * checks both the SOAP results and the rows they leave in the database. Call picks the .asmx from
 * the namespace. Resv, WebTable, Tables and Payment build the argument elements, and Result and
 * Out read a Response's return code and its named out-parameters. Each test logs in, works on a
 * random far-off day from FreeDay so that seed rows and repeated runs don't collide, then reads
 * the tables directly through Db.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

/// <summary>The TMS component's jobs through WebTMSServices.asmx and ResvFunc.asmx of the hosted site, and the rules they rest on.</summary>
public class TmsComponentTests
{
    /// <summary>
    /// Call sends W to WebTMSServices.asmx and any other namespace to ResvFunc.asmx. Argument
    /// elements from E are built in the same namespace as their method.
    /// </summary>
    const string W = "http://www.tablebooking.example/", F = "http://www.quameza.com.hk/";
    const string AgentPwd = "86b52717f4892b9669ebc6ea3ab381f8";   // md5("agent01"), as server.ini holds it
    /// <summary>
    /// One Random serves every test. This is workable because the assembly turns off parallel test
    /// runs.
    /// </summary>
    static readonly Random Rnd = new Random();

    /// <summary>A day that no seed row and no other run uses, so runs against one database don't meet.</summary>
    static DateTime FreeDay()
    {
        // Picks one of 20000 days from the base date, a span of about 55 years, so two runs seldom
        // pick the same day.
        return new DateTime(2030, 1, 1).AddDays(Rnd.Next(20000));
    }

    static XElement Call(string ns, string method, params object[] args)
    {
        return Host.Call(ns == W ? "WebTMSServices.asmx" : "ResvFunc.asmx", ns, method, args);
    }

    static long Result(XElement r)
    {
        // The first child of a Response is the method's return code, read as a long. In these
        // tests 0 is success, and -1, 61006 and the -5000x codes are refusals.
        return (long)r.Elements().First();
    }

    static string Out(XElement r, string name)
    {
        // Out-parameters come back beside the result in the Response's namespace. A missing one
        // gives null.
        return (string)r.Element(r.Name.Namespace + name);
    }

    static XElement E(string ns, string name, params object[] content)
    {
        return new XElement((XNamespace)ns + name, content);
    }

    static string Login(string ns, string user, string pwd)
    {
        XElement r = Call(ns, "Login", "userName", user, "password", pwd, "sessionID", "");
        Assert.Equal(0, Result(r));
        return Out(r, "sessionID");
    }

    static XElement[] Resv(string ns, string webResvID, string webLoginID, string outlet, DateTime day, int meal, string lastName, int adults)
    {
        // Sets the reservation time to half past twelve on the day. A null webResvID, webLoginID
        // or outlet becomes an empty element rather than being left out.
        return new[] { E(ns, "webResvID", webResvID), E(ns, "webLoginID", webLoginID), E(ns, "outletCode", outlet), E(ns, "reserveDate", day),
            E(ns, "mealPeriodCode", meal), E(ns, "reserveTime", day.AddHours(12.5)), E(ns, "lastName", lastName), E(ns, "noOfAdult", adults) };
    }

    static XElement WebTable(int web, int cover)
    {
        // Builds one web table line with section 1 and no occupied covers. CreateResv sums the
        // reserveCover values, so lines of 4 and 6 give the 10 covers that the test reads back.
        return E(W, "ResvTable", E(W, "webResvID", web), E(W, "sectionID", 1), E(W, "reserveCover", cover), E(W, "occupiedCover", 0));
    }

    static XElement[] Tables(params string[] tableNos)
    {
        // Every requested table asks for 2 covers; only the table numbers differ.
        return tableNos.Select(t => E(F, "ResvTable", E(F, "reserveCover", 2), E(F, "TableNo", t))).ToArray();
    }

    static XElement[] Payment(string type, string amount, string ref2, string remarks)
    {
        // refNo2 carries a comma and the remarks a semicolon, so the stored payment row shows
        // whether these texts arrive whole.
        return new[] { E(F, "Payment", E(F, "payTypeCode", type), E(F, "amount", amount), E(F, "refNo1", "R1"), E(F, "refNo2", ref2), E(F, "remarks", remarks)) };
    }

    static XElement CreatePending(string session, DateTime day, string login, params string[] tableNos)
    {
        // Books 2 adults at JADE in meal period 0 with an 800.5 deposit. The service fills
        // reserveID 0 and the empty confirmNo, and Out reads them back from the Response.
        return Call(F, "CreatePendingResv", "sessionID", session, "resv", Resv(F, null, login, "JADE", day, 0, "Chan", 2),
            "resvTable", Tables(tableNos), "payment", Payment("DEP", "800.5", "AUTH, 77", "Deposit; by card"), "reserveID", 0, "confirmNo", "");
    }

    static XElement Check(string session, DateTime day, int isToLock, params string[] tableNos)
    {
        // As the lock test shows, isToLock 1 holds the tables for the session, while 0 only checks
        // them.
        return Call(F, "CheckTableAvailability", "sessionID", session, "outletCode", "JADE", "reserveDate", day, "mealPeriodCode", 0,
            "isToLock", isToLock, "resvTable", Tables(tableNos));
    }

    static DataTable Db(string sql, params object[] args)
    {
        string ini = File.ReadAllLines(Path.Combine(Host.Root, "site", "server.ini")).First(l => l.StartsWith(Global.ConnectionKey + "="));
        using (SqlConnection conn = new SqlConnection(ini.Substring(Global.ConnectionKey.Length + 1)))
        {
            SqlCommand cmd = new SqlCommand(sql, conn);
            // Arguments come as name/value pairs, the same way Host.Call takes them.
            for (int i = 0; i < args.Length; i += 2) cmd.Parameters.AddWithValue((string)args[i], args[i + 1]);
            DataTable t = new DataTable();
            // SqlDataAdapter.Fill opens the closed connection and closes it again once it has
            // finished.
            new SqlDataAdapter(cmd).Fill(t);
            return t;
        }
    }

    [Fact]
    public void WebTmsServicesCreatesUpdatesAndCancelsAReservation()
    {
        string s = Login(W, "WEBTMS", "webtms");
        // Next's upper bound is exclusive, so the web reservation ID falls between 100000 and
        // 999998.
        int web = Rnd.Next(100000, 999999);
        DateTime day = FreeDay();
        XElement r = Call(W, "CreateResv", "sessionID", s, "resv", Resv(W, web.ToString(), null, "JADE", day, 2, "Cheung", 0),
            "resvTable", new[] { WebTable(web, 4), WebTable(web, 6) }, "reserveID", 0, "accountNo", "");
        Assert.Equal(0, Result(r));
        // A request with an empty accountNo is answered with 99999999.
        Assert.Equal("99999999", Out(r, "accountNo"));
        string id = Out(r, "reserveID");
        Assert.Equal(10, Convert.ToInt32(Db("SELECT ReserveCover FROM tbl_Reservation WHERE ReserveID = @id", "@id", id).Rows[0][0]));

        // The update sends a new last name and a single 8-cover table, and leaves the outlet
        // empty.
        r = Call(W, "UpdateResv", "sessionID", s, "webResvID", web.ToString(), "resv", Resv(W, web.ToString(), null, null, day, 2, "Cheung-Lee", 0),
            "resvTable", new[] { WebTable(web, 8) });
        Assert.Equal(0, Result(r));
        DataRow row = Db("SELECT ReserveCover, DYLastName FROM tbl_Reservation WHERE ReserveID = @id", "@id", id).Rows[0];
        // The boxed cover value is a short because the column maps to smallint. The single table
        // row left afterwards shows that the update replaced both earlier tables.
        Assert.Equal(new object[] { (short)8, "Cheung-Lee" }, row.ItemArray);
        Assert.Single(Db("SELECT TableNo FROM tbl_ReservationTable WHERE ReserveID = @id", "@id", id).Rows.Cast<DataRow>());

        Assert.Equal(0, Result(Call(W, "CancelResv", "sessionID", s, "webResvID", web.ToString(), "cancelCode", "C01", "cancelReason", "Guest request")));
        // A cancel sets RowStatus to X, and a second cancel of the same booking is refused with
        // -1.
        Assert.Equal("X", Db("SELECT RowStatus FROM tbl_Reservation WHERE ReserveID = @id", "@id", id).Rows[0][0]);
        Assert.Equal(-1, Result(Call(W, "CancelResv", "sessionID", s, "webResvID", web.ToString(), "cancelCode", "C01", "cancelReason", "again")));
        Assert.Equal(0, Result(Call(W, "Logout", "sessionID", s)));
    }

    [Fact]
    public void ChangeAllotmentSetsTheDateThenResetsItToTheConfiguration()
    {
        string s = Login(W, "WEBTMS", "webtms");
        DateTime day = FreeDay();
        XElement allot = E(W, "AllotTable", E(W, "tableCover", 4), E(W, "remainAllotment", 1), E(W, "allotmentType", 1),
            E(W, "mpTime", day.AddHours(12)), E(W, "outletCode", "JADE"));
        const string remain = "SELECT a.RemainAllotment FROM tbl_Allotment a INNER JOIN tbl_Outlet o ON o.OutletID = a.OutletID " +
            "WHERE o.OutletCode = 'JADE' AND a.AllotDate = @d ORDER BY a.MPTime, a.TableCover";
        // bNew true stores the allotment as sent, which is one row of 4-cover tables with 1 left.
        Assert.Equal(0, Result(Call(W, "ChangeAllotment", "sessionID", s, "resvDate", day, "allotTable", allot, "bNew", true)));
        Assert.Equal(new object[] { 1 }, Db(remain, "@d", day).Rows.Cast<DataRow>().Select(x => x[0]));
        Assert.Equal(0, Result(Call(W, "ChangeAllotment", "sessionID", s, "resvDate", day, "allotTable", allot, "bNew", false)));
        // bNew false replaces that row with the outlet's configured rows, ordered by time and then
        // by cover, leaving 3, 2 and 1.
        Assert.Equal(new object[] { 3, 2, 1 }, Db(remain, "@d", day).Rows.Cast<DataRow>().Select(x => x[0]));
        Call(W, "Logout", "sessionID", s);
    }

    [Fact]
    public void GetWebAllotMentAndSetWebResvTimeThreadCheckTheirArgumentsAgainstTheDatabase()
    {
        DataTable refs = Db("SELECT ParaName, ParaValue FROM tbl_WebRefInfo");
        // Returns the first tbl_WebRefInfo value with that name. A name with no row makes the [0]
        // index throw IndexOutOfRangeException.
        Func<string, string> val = n => (string)refs.Select("ParaName = '" + n + "'")[0]["ParaValue"];
        // The endpoint and login for the online booking come straight from the database, and each
        // of the three timeouts is 10000.
        Func<string, XElement> allot = outlet => Call(W, "GetWebAllotMent", "dtWebDate", DateTime.Today, "sMerchantID", val("WebTMSMerchantID"),
            "sOutletCode", outlet, "sWebServiceURL", val("WebTMSSvrRef"), "sUser", val("WebTMSLoginID"), "sPwd", val("WebTMSLoginPasswd"),
            "lConnectTimeout", 10000, "lSendTimeout", 10000, "lReceiveTimeout", 10000);
        Assert.Equal(0, Result(allot("JADE")));
        Assert.Equal(-1, Result(allot("BAR")));   // no web booking
        // The call passes an empty sessionID and is still expected to answer 0.
        Assert.Equal(0, Result(Call(W, "SetWebResvTimeThread", "sessionID", "", "sMerchantID", val("WebTMSMerchantID"), "sOutletCode", "BUFF",
            "sUrl", val("WebTMSSvrRef"), "sLogin", val("WebTMSLoginID"), "sPWD", val("WebTMSLoginPasswd"))));
    }

    [Fact]
    public void APendingReservationIsStoredWithItsPaymentsConfirmedAndListed()
    {
        string a = Login(F, "AGENT01", AgentPwd);
        DateTime day = FreeDay();
        // A random login ID lets RetrieveResvByWebLogin below find only this booking.
        string login = "T" + Rnd.Next(1000000);
        XElement r = CreatePending(a, day, login, "T03");
        Assert.Equal(0, Result(r));
        string id = Out(r, "reserveID");
        // The confirmation number is C followed by the reserve ID padded to six digits, so an ID
        // of 42 gives C000042.
        Assert.Equal("C" + int.Parse(id).ToString("000000"), Out(r, "confirmNo"));
        DataRow pay = Db("SELECT PayTypeCode, Amount, RefNo1, RefNo2, Remarks FROM tbl_Payment WHERE ReserveID = @id", "@id", id).Rows[0];
        // The text "800.5" must come back as the decimal 800.5, and both reference texts must come
        // back unchanged.
        Assert.Equal(new object[] { "DEP", 800.5m, "R1", "AUTH, 77", "Deposit; by card" }, pay.ItemArray);

        Assert.Equal(0, Result(Call(F, "ConfirmPendingResv", "sessionID", a, "reserveID", id, "ref1", "V1", "ref2", "V2", "ref3", "V3", "remark", "ok")));
        XElement[] rows = Host.Rows(Call(F, "RetrieveResvByWebLogin", "startDate", day, "endDate", day, "loginID", login));
        Assert.Equal("C", (string)rows.Single().Element("PendingStatus"));
        rows = Host.Rows(Call(F, "GetOutletStatistics", "outletCode", "JADE", "reserveDate", day, "mealPeriodCode", 0,
            "lastModifiedTime", new DateTime(2000, 1, 1), "retFullSet", true));
        Assert.Equal("T03", (string)rows.Single().Element("TableNo"));
        // A booking that is already confirmed can no longer be cancelled as pending, so the call
        // gives -1.
        Assert.Equal(-1, Result(Call(F, "CancelPendingResv", "sessionID", a, "reserveID", id, "cancelCode", "C02", "cancelReason", "confirmed already")));
        Call(F, "Logout", "sessionID", a);
    }

    [Fact]
    public void CancelPendingResvCancelsAPendingReservation()
    {
        string a = Login(F, "AGENT01", AgentPwd);
        string id = Out(CreatePending(a, FreeDay(), "AGENT01", "T04"), "reserveID");
        Assert.Equal(0, Result(Call(F, "CancelPendingResv", "sessionID", a, "reserveID", id, "cancelCode", "C02", "cancelReason", "Changed plans")));
        Assert.Equal("X", Db("SELECT RowStatus FROM tbl_Reservation WHERE ReserveID = @id", "@id", id).Rows[0][0]);
        // A cancelled pending booking can't be confirmed either.
        Assert.Equal(-1, Result(Call(F, "ConfirmPendingResv", "sessionID", a, "reserveID", id, "ref1", "", "ref2", "", "ref3", "", "remark", "")));
        Call(F, "Logout", "sessionID", a);
    }

    [Fact]
    public void AnUnknownWrongOrEndedSessionIsRefused()
    {
        // 61006 is the refusal for an unknown session, here an empty sessionID.
        Assert.Equal(61006, Result(Call(W, "ExtendSession", "sessionID", "")));
        XElement r = Call(W, "Login", "userName", "WEBTMS", "password", "wrong", "sessionID", "");
        Assert.NotEqual(0, Result(r));
        // A failed login gives a non-zero code and no session ID.
        Assert.True(string.IsNullOrEmpty(Out(r, "sessionID")));

        string s = Login(F, "AGENT01", AgentPwd);
        Assert.Equal(0, Result(Call(F, "ExtendSession", "sessionID", s)));
        Assert.Equal(0, Result(Call(F, "Logout", "sessionID", s)));
        // Once logged out, the session is refused with 61006 by both services, and even a second
        // Logout is refused.
        Assert.Equal(61006, Result(Check(s, FreeDay(), 1, "T01")));
        Assert.Equal(61006, Result(Call(W, "CancelResv", "sessionID", s, "webResvID", "5001", "cancelCode", "C01", "cancelReason", "x")));
        Assert.Equal(61006, Result(Call(F, "Logout", "sessionID", s)));
    }

    [Fact]
    public void ATableLockedByOneSessionIsRefusedToAnotherUntilReleased()
    {
        string a = Login(F, "AGENT01", AgentPwd), b = Login(W, "WEBTMS", "webtms");
        DateTime day = FreeDay();
        // b, the WEBTMS session, locks T01 first so that a's request below meets a table already
        // held.
        Assert.Equal(0, Result(Check(b, day, 1, "T01")));

        XElement r = Check(a, day, 1, "T01", "T02", "T05", "T99");
        // The whole call gives -50001 here, and each table element carries its own status.
        Assert.Equal(-50001, Result(r));
        XElement[] tables = r.Element(r.Name.Namespace + "resvTable").Elements().ToArray();
        Assert.Equal(new[] { "T01", "T02", "T05", "T99" }, tables.Select(t => Out(t, "TableNo")));
        // T01, held by b, gives -50001. T02 is free, so a now locks it and it gives 0. T05 gives
        // -50002, and T99 gives -50003 with capacity 0.
        Assert.Equal(new long[] { -50001, 0, -50002, -50003 }, tables.Select(t => (long)t.Element(t.Name.Namespace + "ReturnStatus")));
        Assert.Equal(new[] { 4, 4, 2, 0 }, tables.Select(t => (int)t.Element(t.Name.Namespace + "Capacity")));

        Assert.Equal(-50001, Result(Check(b, day, 0, "T02")));     // a took T02
        // a's pending booking fails on T01 while b still holds the lock.
        Assert.Equal(-50001, Result(CreatePending(a, day, "AGENT01", "T01")));
        Assert.Equal(0, Result(Check(b, day, 1, "T01")));          // its own lock
        Call(W, "Logout", "sessionID", b);
        // After b logs out, a can book both T01 and T02.
        Assert.Equal(0, Result(CreatePending(a, day, "AGENT01", "T01", "T02")));
        Assert.Equal(-50002, Result(Check(a, day, 0, "T01")));     // reserved now
        Call(F, "Logout", "sessionID", a);
    }
}
