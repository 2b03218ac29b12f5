/*
 * Calls the hosted site's retrieve and query methods over SOAP and checks the DataSet rows they
 * return against the seed data, then checks DBServer's typed-text parameters and Log's level
 * filter directly in process. Each SOAP test builds its request with Host.Call, takes the diffgram
 * rows with Host.Rows and projects one column with Col, so that row order and membership can be
 * compared. The log tests read files that the site or Log may still hold open, so they go through
 * Host.ReadShared.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

/// <summary>Service.asmx and ResvFunc.asmx's retrieve jobs through the hosted site, on the seed data of 001_part/db.</summary>
public class RetrieveTests
{
    const string Ns = "http://www.quameza.com.hk/";

    /// <summary>
    /// Gives the text of one child element for each row, and null where a row lacks that column. A
    /// null rows array, which Host.Rows gives when the reply carries no DataSet, throws here rather
    /// than in the assertion.
    /// </summary>
    static string[] Col(XElement[] rows, string column)
    {
        return rows.Select(r => (string)r.Element(column)).ToArray();
    }

    [Fact]
    public void HelloWorldAnswers()
    {
        XElement r = Host.Call("Service.asmx", "http://tempuri.org/", "HelloWorld");
        // HelloWorld's Response holds one result element, so Single reads it and also checks that
        // it is the only one.
        Assert.Equal("Hello World", (string)r.Elements().Single());
    }

    [Fact]
    public void RetrieveOutletInfoListsActiveOutlets()
    {
        XElement[] rows = Host.Rows(Host.Call("ResvFunc.asmx", Ns, "RetrieveOutletInfo"));
        // Assert.Equal on arrays compares order as well as contents, so the service must return
        // the outlets in this order.
        Assert.Equal(new[] { "BAR", "BUFF", "JADE" }, Col(rows, "OutletCode"));
    }

    [Fact]
    public void GetSystemConfigListsTheMealPeriods()
    {
        XElement[] rows = Host.Rows(Host.Call("ResvFunc.asmx", Ns, "GetSystemConfig"));
        Assert.Equal(new[] { "Lunch", "Tea", "Dinner" }, Col(rows, "MealPeriodName"));
    }

    [Fact]
    public void RetrieveResvByWebLoginGivesTheLoginsReservationsInRange()
    {
        // DateTime arguments become XElement content, which writes them in XML date-time form.
        XElement[] rows = Host.Rows(Host.Call("ResvFunc.asmx", Ns, "RetrieveResvByWebLogin",
            "startDate", new DateTime(2026, 12, 1), "endDate", new DateTime(2026, 12, 22), "loginID", "AGENT01"));
        // Contains and DoesNotContain leave the row order and any other rows free. Only these four
        // confirmation numbers are pinned.
        Assert.Contains("C000001", Col(rows, "ConfirmNo"));
        Assert.Contains("C000004", Col(rows, "ConfirmNo"));
        Assert.DoesNotContain("C000008", Col(rows, "ConfirmNo"));   // 23 December: after the range
        Assert.DoesNotContain("C000002", Col(rows, "ConfirmNo"));   // another login's
    }

    [Fact]
    public void RetrieveRaceScheduleListsActiveRaceDays()
    {
        XElement[] rows = Host.Rows(Host.Call("ResvFunc.asmx", Ns, "RetrieveRaceSchedule"));
        Assert.Equal(new[] { "North Course", "City Course", "North Course" }, Col(rows, "Venue"));
    }

    [Fact]
    public void RetrieveRaceMeetingOutletInfoGivesThatDaysOutlets()
    {
        XElement[] rows = Host.Rows(Host.Call("ResvFunc.asmx", Ns, "RetrieveRaceMeetingOutletInfo", "MeetingDate", new DateTime(2026, 12, 23)));
        Assert.Equal(new[] { "BAR", "BUFF" }, Col(rows, "OutletCode"));
    }

    [Fact]
    public void GetOutletStatisticsGivesReservationsChangedSinceTheTime()
    {
        // Only rows changed after lastModifiedTime should come back, so a seed row last changed
        // before that time must drop out.
        XElement[] rows = Host.Rows(Host.Call("ResvFunc.asmx", Ns, "GetOutletStatistics", "outletCode", "JADE",
            "reserveDate", new DateTime(2026, 12, 20), "mealPeriodCode", 0, "lastModifiedTime", new DateTime(2026, 12, 5), "retFullSet", true));
        Assert.Contains("C000002", Col(rows, "ConfirmNo"));
        Assert.DoesNotContain("C000001", Col(rows, "ConfirmNo"));   // last changed 1 December
    }

    [Fact]
    public void GetOutletFloorPlanGivesEachTablesStatus()
    {
        XElement[] rows = Host.Rows(Host.Call("ResvFunc.asmx", Ns, "GetOutletFloorPlan", "outletCode", "JADE",
            "reserveDate", new DateTime(2026, 12, 20), "mealPeriodCode", 0));
        // Single fails if a table number is missing or repeated, so each table must come back as
        // exactly one row. Its status is compared as text.
        Assert.Equal("R", (string)rows.Single(r => (string)r.Element("TableNo") == "T01").Element("TableStatus"));
        Assert.Equal("B", (string)rows.Single(r => (string)r.Element("TableNo") == "T05").Element("TableStatus"));
        Assert.Equal(5, rows.Length);
    }

    [Fact]
    public void ACallIsWrittenToTheDaysTmsLog()
    {
        // A fresh GUID as the login makes the log line unique to this call, so lines from an
        // earlier run can't pass the check.
        string login = Guid.NewGuid().ToString("N");
        Host.Call("ResvFunc.asmx", Ns, "RetrieveResvByWebLogin", "startDate", DateTime.Today, "endDate", DateTime.Today, "loginID", login);
        // The path follows the site's log layout: a yyyyMM folder under log/ holding
        // TMS_yyyyMMdd.log. The call and this line must fall on the same day.
        string log = Path.Combine(Host.Root, "log", DateTime.Now.ToString("yyyyMM"), "TMS_" + DateTime.Now.ToString("yyyyMMdd") + ".log");
        Assert.Contains("[ResvFunc:RetrieveResvByWebLogin]\t<<" + login + ">> Return: Dataset", Host.ReadShared(log));
    }

    [Fact]
    public void DBServerTurnsTypedTextIntoParameters()
    {
        // Takes the connection string from the deployed server.ini, the text after
        // "ConnectionKey=", so DBServer uses the same database as the site.
        string ini = File.ReadAllLines(Path.Combine(Host.Root, "site", "server.ini")).First(l => l.StartsWith(Global.ConnectionKey + "="));
        DBServer.SetConnection(ini.Substring(Global.ConnectionKey.Length + 1));
        Hashtable ht = new Hashtable();
        // Each value is the value's text, then the separator, then the .NET type name the
        // parameter should take.
        ht.Add("@OutletCode", "BUFF[@@@##@@@]System.String");
        ht.Add("@MealPeriodCode", "0[@@@##@@@]System.Int64");
        // The date text uses the current culture's default DateTime format.
        ht.Add("@ReserveDate", new DateTime(2026, 12, 20).ToString() + "[@@@##@@@]System.DateTime");
        DataSet ds = DBServer.RunSPRnDataSet("sp_RALLELIA_GetFloorPlan", ht);
        Assert.Equal("R", ds.Tables[0].Select("TableNo = 'B01'")[0]["TableStatus"]);

        ht["@OutletCode"] = "[@@@##@@@]System.String";   // an empty value text leaves no type: no data set
        Assert.Null(DBServer.RunSPRnDataSet("sp_RALLELIA_GetFloorPlan", ht));
    }

    [Fact]
    public void LogWritesOnlyTypesFromItsLevelUp()
    {
        // A new temp folder whose last part is the yyyyMM name keeps this log apart from the
        // site's logs and from other runs.
        string dir = Path.Combine(Path.GetTempPath(), "webtms-tests-" + Guid.NewGuid().ToString("N"), DateTime.Now.ToString("yyyyMM"));
        Log.LogPath = dir;
        // With the level at Warning, the DEBUG and INFO writes must be dropped and the PROCESS and
        // EXCEP writes kept.
        Log.LogLevels = (int)Log.Type.Warning;
        try
        {
            Log.WriteLog(Log.Type.DEBUG, "[T]", "dropped debug");
            Log.WriteLog(Log.Type.INFO, "[T]", "dropped info");
            Log.WriteLog(Log.Type.PROCESS, "[T]", "kept process");
            Log.WriteLog(Log.Type.EXCEP, "[T]", "kept exception");
        }
        finally
        {
            // Log's settings are static and are seen by every later test in the process, so the
            // level is reset in finally even when a write throws.
            Log.LogLevels = 0;
        }
        string text = Host.ReadShared(Path.Combine(dir, "TMS_" + DateTime.Now.ToString("yyyyMMdd") + ".log"));
        // "dropped" appears only in the two filtered messages, so one check covers both of them.
        Assert.DoesNotContain("dropped", text);
        Assert.Contains("[I] [T]\tkept process", text);     // PROCESS (4) is written at Info
        Assert.Contains("[E] [T]\tkept exception", text);
    }
}
