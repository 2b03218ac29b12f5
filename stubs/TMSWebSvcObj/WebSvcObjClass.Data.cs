// Stand-in for the TMS server component (TMSWeb.SvcObj.dll, a COM DLL): reservations, tables, payments and allotments in the TMS database.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;

namespace TMSWebSvcObj
{
    public partial class WebSvcObjClass
    {
        const string NoAccount = "99999999";

        /// <summary>Stores a reservation from the web with its tables; gives its ReserveID and account number.</summary>
        public int WebTMSCreateResv(string sessionID, Resv resv, ResvTable[] resvTable, ref int reserveID, ref string accountNo)
        {
            if (!Touch(sessionID)) return ErrSession;
            int cover = 0;
            foreach (ResvTable t in resvTable ?? new ResvTable[0]) cover += t.ReserveCover;
            using (SqlConnection conn = Open())
            {
                int outletID;
                int check = CheckResv(conn, resv, ref cover, out outletID);
                if (check != 0) return check;
                string account = string.IsNullOrEmpty(resv.AccountNo) ? NoAccount : resv.AccountNo;
                int id = InsertResv(conn, resv, outletID, cover, "C", resv.ConfimStatus, account);
                foreach (ResvTable t in resvTable ?? new ResvTable[0])
                    InsertTable(conn, id, null, t.SectionID, t.ReserveCover, t.OccupiedCover, t.WebResvID);
                reserveID = id;
                accountNo = account;
                return 0;
            }
        }

        /// <summary>Updates the active reservation of the web reservation; its tables are replaced when some are given.</summary>
        public int WebTMSUpdateResv(string sessionID, string webResvID, Resv resv, ResvTable[] resvTable)
        {
            if (!Touch(sessionID)) return ErrSession;
            using (SqlConnection conn = Open())
            {
                object id = Scalar(conn, "SELECT ReserveID FROM tbl_Reservation WHERE WebResvID = @w AND RowStatus = 'A';", "@w", WebID(webResvID));
                if (id == null) return -1;
                object outletID = null;
                if (!string.IsNullOrEmpty(resv.OutletCode))
                {
                    outletID = OutletID(conn, resv.OutletCode);
                    if (outletID == null) return ErrData;
                }
                object cover = null;
                if (resvTable != null && resvTable.Length > 0)
                {
                    int sum = 0;
                    Exec(conn, "DELETE FROM tbl_ReservationTable WHERE ReserveID = @id;", "@id", id);
                    foreach (ResvTable t in resvTable)
                    {
                        InsertTable(conn, Convert.ToInt32(id), null, t.SectionID, t.ReserveCover, t.OccupiedCover, t.WebResvID);
                        sum += t.ReserveCover;
                    }
                    cover = sum;
                }
                bool dated = resv.ReserveDate.Year > 1900;
                Exec(conn, "UPDATE tbl_Reservation SET OutletID = ISNULL(@outlet, OutletID), ReserveDate = ISNULL(@date, ReserveDate), " +
                    "ReserveTime = ISNULL(@time, ReserveTime), ReserveType = ISNULL(@type, ReserveType), ReserveCode = ISNULL(@code, ReserveCode), " +
                    "ReserveCover = ISNULL(@cover, ReserveCover), WebReserveNo = ISNULL(@no, WebReserveNo), DYSalutation = ISNULL(@sal, DYSalutation), " +
                    "DYFirstName = ISNULL(@first, DYFirstName), DYLastName = ISNULL(@last, DYLastName), DYChineseName = ISNULL(@chinese, DYChineseName), " +
                    "ContactPerson = ISNULL(@person, ContactPerson), ContactPhone = ISNULL(@phone, ContactPhone), DYTelMobile = ISNULL(@mobile, DYTelMobile), " +
                    "DYTelBiz = ISNULL(@biz, DYTelBiz), DYTelHome = ISNULL(@home, DYTelHome), DYFax = ISNULL(@fax, DYFax), Email = ISNULL(@email, Email), " +
                    "SMSContact = ISNULL(@sms, SMSContact), Remark = ISNULL(@remark, Remark), ReceiveSMS = @rsms, ReceiveEmail = @remail, " +
                    "ConfirmStatus = @confirm, LastModifiedTime = GETDATE() WHERE ReserveID = @id;",
                    "@outlet", outletID, "@date", dated ? (object)resv.ReserveDate.Date : null, "@time", dated ? (object)TimeOf(resv) : null,
                    "@type", resv.ReserveType, "@code", resv.ReserveCode, "@cover", cover, "@no", resv.WebReserveNo, "@sal", resv.Salutation,
                    "@first", resv.FirstName, "@last", resv.LastName, "@chinese", resv.ChineseName, "@person", resv.ContactPerson,
                    "@phone", resv.ContactPhone, "@mobile", resv.PhoneMobile, "@biz", resv.PhoneBusiness, "@home", resv.PhoneHome,
                    "@fax", resv.Fax, "@email", resv.Email, "@sms", resv.SMSContact, "@remark", resv.Remark, "@rsms", YesNo(resv.ReceiveSMS),
                    "@remail", YesNo(resv.ReceiveEmail), "@confirm", resv.ConfimStatus, "@id", id);
                return 0;
            }
        }

        /// <summary>Cancels the active reservation of the web reservation (RowStatus X).</summary>
        public int WebTMSCancelResv(string sessionID, string webResvID, string cancelCode, string cancelReason)
        {
            if (!Touch(sessionID)) return ErrSession;
            using (SqlConnection conn = Open())
            {
                return Exec(conn, "UPDATE tbl_Reservation SET RowStatus = 'X', CancelCode = @code, CancelReason = @reason, LastModifiedTime = GETDATE() " +
                    "WHERE WebResvID = @w AND RowStatus = 'A';", "@code", cancelCode, "@reason", cancelReason, "@w", WebID(webResvID)) > 0 ? 0 : -1;
            }
        }

        /// <summary>bNew: the given allotments of the date; else the date's allotments of the named outlets back to their configuration.</summary>
        public int WebTMSChangeAllotment(string sessionID, DateTime resvDate, AllotTable[] allotTable, bool bNew)
        {
            if (!Touch(sessionID)) return ErrSession;
            DateTime date = resvDate.Date;
            using (SqlConnection conn = Open())
            {
                Dictionary<string, object> outlets = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (AllotTable a in allotTable)
                {
                    object id = a.OutletCode == null ? null : OutletID(conn, a.OutletCode);
                    if (id == null) return -1;
                    outlets[a.OutletCode] = id;
                }
                if (outlets.Count == 0) return -1;
                if (bNew)
                {
                    foreach (AllotTable a in allotTable)
                        SetAllotment(conn, outlets[a.OutletCode], date, a.TableCover, date + a.MPTime.TimeOfDay, a.RemainAllotment, a.AllotmentType);
                    return 0;
                }
                foreach (object id in outlets.Values)
                {
                    Exec(conn, "DELETE FROM tbl_Allotment WHERE OutletID = @o AND AllotDate = @d;", "@o", id, "@d", date);
                    foreach (DataRow r in Query(conn, "SELECT TableCover, MPTime, Allotment, AllotmentType FROM tbl_OutletAllotment WHERE OutletID = @o;", "@o", id).Rows)
                        SetAllotment(conn, id, date, Convert.ToInt32(r["TableCover"]), date + Convert.ToDateTime(r["MPTime"]).TimeOfDay,
                            Convert.ToInt32(r["Allotment"]), Convert.ToInt32(r["AllotmentType"]));
                }
                return 0;
            }
        }

        /// <summary>0 when the arguments are the web reference of the database and one of its web-booking outlets; no web call.</summary>
        public int GetAllotmentDataWebTMS(DateTime webDate, string merchantID, string outletCode, string webServiceURL, string user, string pwd, int connectTimeout, int sendTimeout, int receiveTimeout)
        {
            return WebRefMatches(merchantID, outletCode, webServiceURL, user, pwd) ? 0 : -1;
        }

        /// <summary>As GetAllotmentDataWebTMS: the arguments checked against the database; no session, no web call.</summary>
        public int SetWebResvTimeThread(string sessionID, string merchantID, string outletCode, string url, string login, string pwd)
        {
            return WebRefMatches(merchantID, outletCode, url, login, pwd) ? 0 : -1;
        }

        /// <summary>A pending reservation with its tables (tag text, each given back with its status) and payments.</summary>
        public int WebCreateResv(string sessionID, Resv resv, ref string resvInfo, string paymentInfo, ref int reserveID, ref string confirmNo)
        {
            if (!Touch(sessionID)) return ErrSession;
            List<List<string>> tables = ParseTagged(resvInfo);
            int cover = 0;
            foreach (List<string> t in tables) cover += ToInt(Field(t, 4));
            using (SqlConnection conn = Open())
            {
                int outletID;
                int check = CheckResv(conn, resv, ref cover, out outletID);
                if (check != 0) return check;
                if (tables.Count == 0) return ErrTableNo;
                int[] sections = new int[tables.Count];
                for (int i = 0; i < tables.Count; i++)
                {
                    int status = TableStatus(conn, sessionID, resv.OutletCode, resv.ReserveDate, resv.MealPeriodCode, tables[i], false, out sections[i]);
                    if (status != 0 && check == 0) check = status;
                }
                resvInfo = Tagged(tables);
                if (check != 0) return check;
                string account = string.IsNullOrEmpty(resv.AccountNo) ? NoAccount : resv.AccountNo;
                int id = InsertResv(conn, resv, outletID, cover, "P", 0, account);
                for (int i = 0; i < tables.Count; i++)
                {
                    InsertTable(conn, id, Field(tables[i], 0), sections[i], ToInt(Field(tables[i], 4)), ToInt(Field(tables[i], 3)), null);
                    Unlock(LockKey(resv.OutletCode, resv.ReserveDate, resv.MealPeriodCode, Field(tables[i], 0)), sessionID);
                }
                foreach (List<string> p in ParseTagged(paymentInfo))
                {
                    double amount;
                    double.TryParse(Field(p, 1), NumberStyles.Float, CultureInfo.CurrentCulture, out amount);
                    Exec(conn, "INSERT INTO tbl_Payment (ReserveID, PayTypeCode, Amount, RefNo1, RefNo2, RefNo3, RefNo4, Remarks) VALUES (@id, @type, @amount, @r1, @r2, @r3, @r4, @remarks);",
                        "@id", id, "@type", Field(p, 0), "@amount", amount, "@r1", Field(p, 2), "@r2", Field(p, 3), "@r3", Field(p, 4), "@r4", Field(p, 5), "@remarks", Field(p, 6));
                }
                reserveID = id;
                confirmNo = ConfirmNo(id);
                return 0;
            }
        }

        /// <summary>Per table of the tag text: 0 free, -50001 locked by another session, -50002 blocked or reserved, -50003 not found.</summary>
        public int WebCheckTableAvail(string sessionID, string outletCode, DateTime reserveDate, int mealPeriodCode, int isToLock, ref string resvInfo)
        {
            if (!Touch(sessionID)) return ErrSession;
            List<List<string>> tables = ParseTagged(resvInfo);
            if (tables.Count == 0) return ErrTableNo;
            int result = 0, section;
            using (SqlConnection conn = Open())
            {
                foreach (List<string> t in tables)
                {
                    int status = TableStatus(conn, sessionID, outletCode, reserveDate, mealPeriodCode, t, isToLock != 0, out section);
                    if (status != 0 && result == 0) result = status;
                }
            }
            resvInfo = Tagged(tables);
            return result;
        }

        /// <summary>Confirms a pending reservation with its three references and remark.</summary>
        public int WebConfirmPendingResv(string sessionID, int reserveID, string ref1, string ref2, string ref3, string remark)
        {
            if (!Touch(sessionID)) return ErrSession;
            using (SqlConnection conn = Open())
            {
                return Exec(conn, "UPDATE tbl_Reservation SET PendingStatus = 'C', ConfirmRef1 = @r1, ConfirmRef2 = @r2, ConfirmRef3 = @r3, ConfirmRemark = @remark, " +
                    "LastModifiedTime = GETDATE() WHERE ReserveID = @id AND PendingStatus = 'P' AND RowStatus = 'A';",
                    "@r1", ref1, "@r2", ref2, "@r3", ref3, "@remark", remark, "@id", reserveID) > 0 ? 0 : -1;
            }
        }

        /// <summary>Cancels a reservation that is still pending.</summary>
        public int WebCancelPendingResv(string sessionID, int reserveID, string cancelCode, string cancelReason)
        {
            if (!Touch(sessionID)) return ErrSession;
            using (SqlConnection conn = Open())
            {
                return Exec(conn, "UPDATE tbl_Reservation SET RowStatus = 'X', CancelCode = @code, CancelReason = @reason, LastModifiedTime = GETDATE() " +
                    "WHERE ReserveID = @id AND PendingStatus = 'P' AND RowStatus = 'A';", "@code", cancelCode, "@reason", cancelReason, "@id", reserveID) > 0 ? 0 : -1;
            }
        }

        /// <summary>The outlet, reserve date, meal period and cover (the tables', else the guests') of a new reservation.</summary>
        int CheckResv(SqlConnection conn, Resv resv, ref int cover, out int outletID)
        {
            object id = string.IsNullOrEmpty(resv.OutletCode) ? null : OutletID(conn, resv.OutletCode);
            outletID = id == null ? 0 : Convert.ToInt32(id);
            if (id == null) return ErrData;
            if (resv.ReserveDate.Year <= 1900) return ErrReserveDate;
            if (Scalar(conn, "SELECT MealPeriodCode FROM tbl_MealPeriod WHERE MealPeriodCode = @m;", "@m", resv.MealPeriodCode) == null) return ErrMealPeriod;
            if (cover <= 0) cover = resv.NoOfAdult + resv.NoOfChildren;
            return cover > 0 ? 0 : ErrCover;
        }

        /// <summary>One table of the tag text (TableNo, status, capacity, occupied, reserved): its status and capacity written into it.</summary>
        int TableStatus(SqlConnection conn, string sessionID, string outletCode, DateTime reserveDate, int mealPeriodCode, List<string> table, bool isToLock, out int section)
        {
            while (table.Count < 5) table.Add("");
            DataTable t = Query(conn, "SELECT t.SectionID, t.Capacity, t.IsBlocked FROM tbl_OutletTable t INNER JOIN tbl_Outlet o ON o.OutletID = t.OutletID " +
                "WHERE o.OutletCode = @o AND o.RowStatus = 'A' AND t.TableNo = @t AND t.RowStatus = 'A';", "@o", outletCode, "@t", table[0]);
            int status = ErrTableNotFound;
            section = 0;
            if (t.Rows.Count > 0)
            {
                section = Convert.ToInt32(t.Rows[0]["SectionID"]);
                table[2] = Convert.ToString(t.Rows[0]["Capacity"]);
                status = Convert.ToBoolean(t.Rows[0]["IsBlocked"]) || Scalar(conn, "SELECT rt.ReserveID FROM tbl_ReservationTable rt " +
                    "INNER JOIN tbl_Reservation r ON r.ReserveID = rt.ReserveID INNER JOIN tbl_Outlet o ON o.OutletID = r.OutletID " +
                    "WHERE o.OutletCode = @o AND rt.TableNo = @t AND r.ReserveDate = @d AND r.MealPeriodCode = @m AND r.RowStatus = 'A';",
                    "@o", outletCode, "@t", table[0], "@d", reserveDate.Date, "@m", mealPeriodCode) != null
                    ? ErrTableBlocked : Lock(LockKey(outletCode, reserveDate, mealPeriodCode, table[0]), sessionID, isToLock);
            }
            table[1] = status.ToString();
            return status;
        }

        int InsertResv(SqlConnection conn, Resv r, int outletID, int cover, string pending, int confirmStatus, string account)
        {
            int id = Convert.ToInt32(Scalar(conn, "INSERT INTO tbl_Reservation (OutletID, ReserveDate, ReserveTime, MealPeriodCode, ReserveType, ReserveCode, ReserveCover, " +
                "NoOfAdult, NoOfChildren, ShareTable, WebResvID, WebReserveNo, WebLoginID, DYAccountNo, HolderNo, RewriteCardNo, DYSalutation, DYFirstName, " +
                "DYLastName, DYChineseName, ContactPerson, ContactPhone, DYTelMobile, DYTelBiz, DYTelHome, DYFax, Email, ReceiveSMS, ReceiveEmail, SMSContact, " +
                "TableType1, TableType2, TableType3, TableType4, TableType5, CPL1, CPL2, CPL3, Remark, PendingStatus, ConfirmStatus) VALUES (@outlet, @date, @time, " +
                "@meal, @type, @code, @cover, @adult, @child, @share, @web, @webno, @login, @account, @holder, @card, @sal, @first, @last, @chinese, @person, @phone, " +
                "@mobile, @biz, @home, @fax, @email, @rsms, @remail, @sms, @t1, @t2, @t3, @t4, @t5, @cpl1, @cpl2, @cpl3, @remark, @pending, @confirm); SELECT SCOPE_IDENTITY();",
                "@outlet", outletID, "@date", r.ReserveDate.Date, "@time", TimeOf(r), "@meal", r.MealPeriodCode, "@type", r.ReserveType, "@code", r.ReserveCode,
                "@cover", cover, "@adult", r.NoOfAdult, "@child", r.NoOfChildren, "@share", r.ShareTable, "@web", WebID(r.WebResvID), "@webno", r.WebReserveNo,
                "@login", r.WebLoginID, "@account", account, "@holder", r.HolderNo, "@card", r.RewriteCardNo, "@sal", r.Salutation, "@first", r.FirstName,
                "@last", r.LastName, "@chinese", r.ChineseName, "@person", r.ContactPerson, "@phone", r.ContactPhone, "@mobile", r.PhoneMobile,
                "@biz", r.PhoneBusiness, "@home", r.PhoneHome, "@fax", r.Fax, "@email", r.Email, "@rsms", YesNo(r.ReceiveSMS), "@remail", YesNo(r.ReceiveEmail),
                "@sms", r.SMSContact, "@t1", r.TableType1, "@t2", r.TableType2, "@t3", r.TableType3, "@t4", r.TableType4, "@t5", r.TableType5,
                "@cpl1", r.CPL1, "@cpl2", r.CPL2, "@cpl3", r.CPL3, "@remark", r.Remark, "@pending", pending, "@confirm", confirmStatus));
            Exec(conn, "UPDATE tbl_Reservation SET ConfirmNo = @no WHERE ReserveID = @id;", "@no", ConfirmNo(id), "@id", id);
            return id;
        }

        void InsertTable(SqlConnection conn, int reserveID, string tableNo, int section, int reserveCover, int occupiedCover, string webResvID)
        {
            Exec(conn, "INSERT INTO tbl_ReservationTable (ReserveID, TableNo, SectionID, ReserveCover, OccupiedCover, WebResvID) VALUES (@id, @t, @s, @rc, @oc, @w);",
                "@id", reserveID, "@t", tableNo, "@s", section, "@rc", reserveCover, "@oc", occupiedCover, "@w", WebID(webResvID));
        }

        void SetAllotment(SqlConnection conn, object outletID, DateTime date, int cover, DateTime mpTime, int remain, int type)
        {
            Exec(conn, "DELETE FROM tbl_Allotment WHERE OutletID = @o AND AllotDate = @d AND TableCover = @c AND MPTime = @t; " +
                "INSERT INTO tbl_Allotment (OutletID, AllotDate, TableCover, MPTime, RemainAllotment, AllotmentType) VALUES (@o, @d, @c, @t, @r, @type);",
                "@o", outletID, "@d", date, "@c", cover, "@t", mpTime, "@r", remain, "@type", type);
        }

        bool WebRefMatches(string merchantID, string outletCode, string url, string login, string pwd)
        {
            using (SqlConnection conn = Open())
            {
                Dictionary<string, string> refs = new Dictionary<string, string>();
                foreach (DataRow r in Query(conn, "SELECT ParaName, ParaValue FROM tbl_WebRefInfo;").Rows)
                    refs[Convert.ToString(r["ParaName"])] = Convert.ToString(r["ParaValue"]);
                string[] given = { merchantID, url, login, pwd }, names = { "WebTMSMerchantID", "WebTMSSvrRef", "WebTMSLoginID", "WebTMSLoginPasswd" };
                for (int i = 0; i < names.Length; i++)
                    if (!refs.ContainsKey(names[i]) || refs[names[i]] != given[i]) return false;
                return Scalar(conn, "SELECT OutletID FROM tbl_Outlet WHERE OutletCode = @o AND RowStatus = 'A' AND WebBooking = 1;", "@o", outletCode) != null;
            }
        }

        object OutletID(SqlConnection conn, string outletCode)
        {
            return Scalar(conn, "SELECT OutletID FROM tbl_Outlet WHERE OutletCode = @o AND RowStatus = 'A';", "@o", outletCode);
        }

        static DateTime TimeOf(Resv r)
        {
            return r.ReserveDate.Date + r.ReserveTime.TimeOfDay;
        }

        static string ConfirmNo(int reserveID)
        {
            return "C" + reserveID.ToString("000000");
        }

        static string YesNo(bool value)
        {
            return value ? "YES" : "NO";
        }

        static object WebID(string webResvID)
        {
            int id;
            return int.TryParse(webResvID, out id) ? (object)id : null;
        }

        static int ToInt(string text)
        {
            int value;
            return int.TryParse(text, out value) ? value : 0;
        }

        SqlConnection Open()
        {
            SqlConnection conn = new SqlConnection(_connection);
            conn.Open();
            return conn;
        }

        static SqlCommand Command(SqlConnection conn, string sql, object[] args)
        {
            SqlCommand cmd = new SqlCommand(sql, conn);
            for (int i = 0; i < args.Length; i += 2)
                cmd.Parameters.AddWithValue((string)args[i], args[i + 1] ?? DBNull.Value);
            return cmd;
        }

        static int Exec(SqlConnection conn, string sql, params object[] args)
        {
            using (SqlCommand cmd = Command(conn, sql, args)) return cmd.ExecuteNonQuery();
        }

        static object Scalar(SqlConnection conn, string sql, params object[] args)
        {
            using (SqlCommand cmd = Command(conn, sql, args))
            {
                object value = cmd.ExecuteScalar();
                return value is DBNull ? null : value;
            }
        }

        static DataTable Query(SqlConnection conn, string sql, params object[] args)
        {
            DataTable table = new DataTable();
            using (SqlCommand cmd = Command(conn, sql, args)) new SqlDataAdapter(cmd).Fill(table);
            return table;
        }
    }
}
