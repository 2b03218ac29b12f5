using System;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;
using TMSWebSvcObj;

[System.Web.Services.WebServiceAttribute(Namespace = "http://www.tablebooking.example/")]
[System.Web.Services.WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
public class WebTMSServices : System.Web.Services.WebService {       
    private WebSvcObjClass _oTMSWeb;

    public WebTMSServices()
    {
        try
        {
            string strLogPath = "";
            _oTMSWeb = new WebSvcObjClass();
            if (_oTMSWeb.InitStatus() == 0)
            {
                _oTMSWeb = null;
            }
            else
            {
                DBServer.SetConnection(_oTMSWeb.GetConnectionString(Global.ConnectionKey));
                strLogPath = _oTMSWeb.GetLogPath();
                Log.LogPath = strLogPath;
            }
            if (Global.WebTMSServer == null)
            {
                WebUpdateTimer oTMSServer = new WebUpdateTimer(this);
                if (oTMSServer == null)
                {
                    throw (new Exception("Fail to create webTMSServer (null)"));
                }
                Global.WebTMSServer = oTMSServer;
                Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "webTMSServer is created and ready for WebTMS request.");    
            }
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ep.Message.ToString()));
        }
    }

    /// <summary>
    /// User Login
    /// </summary>
    /// <param name="userName">Login Name</param>
    /// <param name="password">Password</param>
    /// <param name="sessionID">Return the session ID for the succesful login</param>
    /// <returns>Return 0: Login Success; Error Code: Login Fail , see Error Code.txt</returns>
    [WebMethod]
    public long Login(string userName, string password, ref string sessionID)
    {
        long lReturn = -1;
        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("User Access: " +  Convert.ToString(userName.ToString())));
            lReturn = _oTMSWeb.WebLogin(userName, password, ref sessionID);
            return lReturn;
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + userName.ToString() + ">> Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + userName.ToString() + ">> Return: " + Convert.ToString(lReturn)));
        }
    }

    /// <summary>
    /// Logs out from the webTMSServer, as user is no longer require it,
    /// and would like to free up the resource for other user to logon instead of relying on session time out.
    /// </summary>
    /// <param name="sessionID">Session ID</param>
    /// <returns>Return 0: Logout Success. ; Error Code: Logout Fail, see Error Code.txt</returns>
    [WebMethod]
    public long Logout(string sessionID)
    {
        long lReturn = -1;
        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("Session ID: " + Convert.ToString(sessionID.ToString())));
            lReturn = _oTMSWeb.WebLogout(sessionID);
            return lReturn;
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lReturn)));
        }
    }

    /// <summary>
    /// Extends the current session for another webTMSSessionTimeout.
    /// </summary>
    /// <param name="sessionID">Session ID</param>
    /// <returns>Return 0: Success extends the session. ; Error Code: Fail to extends the session,  see Error Code.txt</returns>
    [WebMethod]
    public long ExtendSession(string sessionID)
    {
        long lReturn = -1;
        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("Session ID: " + Convert.ToString(sessionID.ToString())));
            lReturn = _oTMSWeb.WebExtendSession(sessionID);
            return lReturn;
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lReturn)));
        }
    }

    /// <summary>
    /// Creates a reservation in the TMS.
    /// </summary>
    /// <param name="sessionID">Session ID</param>
    /// <param name="resv">Reservation Resv object. <br />
    /// ▪ outletCode is required. <br />
    /// ▪ reserveCode is optional, it is depending on different merchant.<br />
    /// ▪ salutation is optional. <br />
    /// ▪ noOfChildren , this field can use to record the minmium spending if the system is setup to auto calculate minimum spending based on no of covers.<br />
    /// ▪ a value of "1" means [Accepted], otherwise, it is [Wait].</param>
    /// <param name="resvTable">Array of ResvTable object. </param>
    /// <param name="reserveID">Return reserveID for successful creation of reservation. </param>
    /// <param name="accountNo">Return accountNo for successful creation of reservation. </param>
    /// <returns>Return 0: Success create the reservation; Error Code: Fail to creates reservation, use errStr to get the error message. </returns>
    [WebMethod]
    [XmlInclude(typeof(Resv))]
    [XmlInclude(typeof(ResvTable))]
    public long CreateResv(string sessionID, Resv resv, ResvTable[] resvTable, ref int reserveID, ref string accountNo)
    {
        int iReturn = 0;
        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("Session ID: " + Convert.ToString(sessionID.ToString())));
                        
            //Cannot pass the class within class as parameter. So copy the value by the value within the parameter into a new class and pass to WebTMSServer.
            TMSWebSvcObj.Resv oResv = new ResvClass();
            oResv.OutletCode = resv.outletCode;
            oResv.ReserveDate = resv.reserveDate;
            oResv.ReserveTime = resv.reserveTime;
            oResv.ReserveType = resv.reserveType;
            oResv.WebResvID = resv.webResvID;
            oResv.WebReserveNo = resv.webReserveNo;
            oResv.Salutation = resv.salutation;
            oResv.FirstName = resv.firstName;
            oResv.LastName = resv.lastName;
            oResv.ChineseName = resv.chineseName;
            oResv.ContactPerson = resv.contactPerson;
            oResv.ContactPhone = resv.contactPhone;
            oResv.PhoneMobile = resv.phoneMobile;
            oResv.PhoneBusiness = resv.phoneBusiness;
            oResv.PhoneHome = resv.phoneHome;
            oResv.ReceiveSMS = resv.receiveSMS;
            oResv.ReceiveEmail = resv.receiveEmail;
            oResv.SMSContact = resv.smsContact;
            oResv.ReserveCode = resv.reserveCode;
            oResv.Fax = resv.fax;
            oResv.Email = resv.email;
            oResv.Remark = resv.remark;
            oResv.AccountNo = resv.accountNo;
            oResv.MealPeriodCode = resv.mealPeriodCode;
            oResv.ConfimStatus = resv.arrivalStatus;
            oResv.NoOfChildren = resv.noOfChildren;
            oResv.NoOfAdult = resv.noOfAdult;
            TMSWebSvcObj.ResvTable[] oResvTable = new TMSWebSvcObj.ResvTable[resvTable.Length];
            ResvTable resvTableItem = new ResvTable();
            for (int i = 0; i < resvTable.Length; i++)
            {
                resvTableItem = resvTable[i];
                oResvTable[i] = new TMSWebSvcObj.ResvTableClass();
                oResvTable[i].WebResvID = resvTableItem.webResvID;
                oResvTable[i].ReserveCover = resvTableItem.reserveCover;
                oResvTable[i].OccupiedCover = resvTableItem.occupiedCover;
                oResvTable[i].SectionID = resvTableItem.sectionID; 
            }
            iReturn = _oTMSWeb.WebTMSCreateResv(sessionID, oResv, oResvTable, ref reserveID, ref accountNo);
            return iReturn;
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(iReturn)));
        }
    }

    /// <summary>
    /// Update a reservation to the TMS.
    /// This function must send back the current webresvID that entered TMS table.
    /// Inside the tWeb_ResvTable, remaintained in that reservation should be removed.
    /// The updated information should be updated and sent it.
    /// </summary>
    /// <param name="sessionID">Session ID</param>
    /// <param name="webResvID">web Reservation ID</param>
    /// <param name="resv">Reservation Resv object</param>
    /// <param name="resvTable">Array of ResvTable object</param>
    [XmlInclude(typeof(Resv))]
    [XmlInclude(typeof(ResvTable))]
    [WebMethod]
    public long UpdateResv(string sessionID, string webResvID, Resv resv, ResvTable[] resvTable)
    {
        long lReturn = -1;
        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("Session ID: " + Convert.ToString(sessionID.ToString())));

            //Cannot pass the class within class as parameter. So copy the value by the value within the parameter into a new class and pass to WebTMSServer.
            TMSWebSvcObj.Resv oResv = new ResvClass();
            TMSWebSvcObj.ResvTable[] oResvTable = null;
            oResv.OutletCode = resv.outletCode;
            oResv.ReserveDate = resv.reserveDate;
            oResv.ReserveTime = resv.reserveTime;
            oResv.ReserveType = resv.reserveType;
            oResv.WebResvID = resv.webResvID;
            oResv.WebReserveNo = resv.webReserveNo;
            oResv.Salutation = resv.salutation;
            oResv.FirstName = resv.firstName;
            oResv.LastName = resv.lastName;
            oResv.ChineseName = resv.chineseName;
            oResv.ContactPerson = resv.contactPerson;
            oResv.ContactPhone = resv.contactPhone;
            oResv.PhoneMobile = resv.phoneMobile;
            oResv.PhoneBusiness = resv.phoneBusiness;
            oResv.PhoneHome = resv.phoneHome;
            oResv.ReceiveSMS = resv.receiveSMS;
            oResv.ReceiveEmail = resv.receiveEmail;
            oResv.SMSContact = resv.smsContact;
            oResv.ReserveCode = resv.reserveCode;
            oResv.Fax = resv.fax;
            oResv.Email = resv.email;
            oResv.Remark = resv.remark;
            oResv.ConfimStatus = resv.arrivalStatus;
            if (resvTable != null && resvTable.Length > 0)
            {
                oResvTable = new TMSWebSvcObj.ResvTable[resvTable.Length];
                for (int i = 0; i < resvTable.Length; i++)
                {
                    oResvTable[i] = new TMSWebSvcObj.ResvTableClass();
                    oResvTable[i].WebResvID = resvTable[i].webResvID;
                    oResvTable[i].ReserveCover = resvTable[i].reserveCover;
                    oResvTable[i].OccupiedCover = resvTable[i].occupiedCover;
                    oResvTable[i].SectionID = resvTable[i].sectionID;
                }          
            }
            lReturn = _oTMSWeb.WebTMSUpdateResv(sessionID, webResvID, oResv, oResvTable);
            return lReturn;
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lReturn)));
        }
    }

    /// <summary>
    /// Cancels a reservation.
    /// </summary>
    /// <param name="sessionID">Session ID</param>
    /// <param name="webResvID">Web Reservation ID</param>
    /// <param name="cancelCode">Reason Code for cancellation</param>
    /// <param name="cancelReason">Cancellation reason in Text</param>
    /// <returns>Refer to RetCode</returns>
    [WebMethod]
    public long CancelResv(string sessionID, string webResvID, string cancelCode, string cancelReason)
    {
        long lReturn = -1;
        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("Session ID: " + Convert.ToString(sessionID.ToString())));
            lReturn = _oTMSWeb.WebTMSCancelResv(sessionID, webResvID, cancelCode, cancelReason);
            return lReturn;
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lReturn)));
        }
    }

    /// <summary>
    /// Change Allotment in TMS or Reset Allotment to configuration as per allotmentType value passed in allotTable. 
    /// </summary>
    /// <param name="sessionID">Session ID</param>
    /// <param name="resvDate">Reservation Date</param>
    /// <param name="allotTable">Array of AllotTable object.</param>
    /// <param name="bNew">True: Update, False: Reset</param>
    /// <returns>0: Update/Reset Allotment successfully; -1: Update/Reset Allotment unsuccessfully</returns>
    [XmlInclude(typeof(AllotTable))]
    [WebMethod]
    public long ChangeAllotment(string sessionID, DateTime resvDate, AllotTable[] allotTable, Boolean bNew)
    {
        long lReturn = -1;
        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("Session ID: " + Convert.ToString(sessionID.ToString())));
            TMSWebSvcObj.AllotTable[] oAllotTable = new TMSWebSvcObj.AllotTable[allotTable.Length];
            AllotTable allotTableItem = new AllotTable();
            for (int i = 0; i < allotTable.Length; i++)
            {
                allotTableItem = allotTable[i];
                oAllotTable[i] = new TMSWebSvcObj.AllotTableClass();
                oAllotTable[i].TableCover = allotTableItem.tableCover;
                oAllotTable[i].RemainAllotment = allotTableItem.remainAllotment;
                oAllotTable[i].AllotmentType = allotTableItem.allotmentType;
                oAllotTable[i].MPTime = allotTableItem.mpTime;
                oAllotTable[i].OutletCode = allotTableItem.outletCode;
            }
            lReturn = _oTMSWeb.WebTMSChangeAllotment(sessionID, resvDate.Date, oAllotTable, bNew);
            return lReturn;
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", ("<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lReturn)));
        }
    }

    /// <summary>
    /// This is not for public to use.
    /// </summary>
    [WebMethod]
    public long GetWebAllotMent(DateTime dtWebDate, string sMerchantID, string sOutletCode, string sWebServiceURL, string sUser, string sPwd, long lConnectTimeout, long lSendTimeout, long lReceiveTimeout)
    {
        long lReturn = -1;
        try
        {
            lReturn = _oTMSWeb.GetAllotmentDataWebTMS(dtWebDate, sMerchantID, sOutletCode, sWebServiceURL, sUser, sPwd, Convert.ToInt32(lConnectTimeout), Convert.ToInt32(lSendTimeout), Convert.ToInt32(lReceiveTimeout));
            return lReturn;
        }
        catch (Exception ep)
        {
            Log.WriteAllotMentLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", (" Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteAllotMentLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", (" Return: " + Convert.ToString(lReturn)));
        }
    }

    /// <summary>
    /// This is not for Web to use, This is to reset the timer with the webresvtimethread.
    /// </summary>
    [WebMethod]
    public long SetWebResvTimeThread(string sessionID, string sMerchantID, string sOutletCode, string sUrl, string sLogin, string sPWD)
    {
        long lReturn = -1;
        try
        {
            lReturn = _oTMSWeb.SetWebResvTimeThread(sessionID, sMerchantID, sOutletCode, sUrl, sLogin, sPWD);
            return lReturn;
        }
        catch (Exception ep)
        {
            Log.WriteLog(Log.Type.EXCEP, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", (" Exception: " + Convert.ToString(ep.Message.ToString())));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", (" Return: " + Convert.ToString(lReturn)));
        }
    }

}
