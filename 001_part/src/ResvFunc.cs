/*
 * Exposes restaurant reservation operations as SOAP web methods. Each method logs entry, then
 * either forwards to one shared WebSvcObjClass instance or runs a stored procedure, and logs its
 * result in a finally block. The constructor creates that instance and copies its log path into
 * Log; if its InitStatus returns 0 the field is left null, so every later call through it throws
 * and each method's catch turns that into -1 or a null DataSet. The reservation and table calls
 * turn ResvTable and Payment arrays into tagged text, with records split by ';' and fields by ','.
 * SetResvInfo parses the text the DLL hands back into new ResvTable objects. The DataSet methods
 * build a Hashtable of stored-procedure parameters, point DBServer at the connection string the
 * DLL returns for Global.ConnectionKey, and return null when the result has no tables.
 */
using System;
using System.Data;
using System.Collections;
using System.Xml.Serialization;
using System.Reflection;
using System.Data.SqlClient;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;
using TMSWebSvcObj;



/// <summary>
///
/// - Web services => restaurant transaction .
///
/// </summary>

[WebService(Namespace = "http://www.quameza.com.hk/")]
[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
public class ResvFunc : System.Web.Services.WebService
{
    /// <summary>
    /// Shared gateway for the login, session, reservation and table calls, and the source of the
    /// tag strings and the connection string used below; the constructor leaves it null when
    /// InitStatus returns 0.
    /// </summary>
    private TMSWebSvcObj.WebSvcObjClass _oTMSWeb;

    //-----Macro Data Access Module-------------
    private DBServer _oDB;

    //-------------------------------------------
    private string sConn;

    //-------------------------------------------
    public ResvFunc()
    {
        try
        {
            // Despite its name, this variable ends up holding the log path read from the DLL, not
            // an error message.
            string sErrMsg = "";

            //Create an object from TMSWeb.SvcObj.dll
            //- it will invoke DLL's constructor => will load the server.ini => initialize log path
            _oTMSWeb = new TMSWebSvcObj.WebSvcObjClass();

            //- Invoke InitStatus() to check wheter Server.ini exists or not
            if (_oTMSWeb.InitStatus() == 0)
            {
                // With the object discarded, Log.LogPath is not set here, and every later method
                // fails with a null reference inside its try block, returning -1 or null to the
                // client.
                _oTMSWeb = null;
            }
            else
            {
                // Stored in the static Log.LogPath, which is reached through the type and so is
                // shared by every instance of this service rather than held per request.
                sErrMsg = _oTMSWeb.GetLogPath();

                //- assign log path into Log.class
                Log.LogPath = sErrMsg;
            }
        }
        catch (Exception ex)
        {
            // Construction failures are only logged and the service object is still created; if
            // GetLogPath throws, _oTMSWeb stays set but the log path is not assigned.
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ex.Message.ToString()));
        }
    }

    //------------------------------------------------
    // GENERAL
    //------------------------------------------------

    /// <summary>
    /// Login to web service => must be in order to use other other services
    /// </summary>
    /// <param name="userName">user name</param>
    /// <param name="password">md5(password)</param>
    /// <returns>Return session id if login success</returns>
    [WebMethod()]
    public long Login(string userName, string password, ref string sessionID)
    {
        // -1 is the failure value this method returns; on success it is replaced by WebLogin's
        // result, and the finally block logs whichever value is sent back.
        long lRet = -1;

        try
        {
            // Logged before the call, so an attempt that throws still leaves the user name in the
            // log.
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "User Access: " + Convert.ToString(userName.ToString()));
            //Invoke _oTMSWeb.WebLogin() => return 0 = login fail, but session id if login succes
            lRet = _oTMSWeb.WebLogin(userName, password, ref sessionID);

            // WebLogin also writes the session ID into the caller's ref argument; the
            // session-based methods below take that ID.
            return lRet;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "<<" + userName.ToString() + ">> Exception: " + Convert.ToString(ex.Message.ToString()));
            lRet = -1;
            return lRet;
        }
        finally
        {
            // Runs after either return, so both the success and the failure path write a Return
            // line carrying the value the client receives.
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + userName.ToString() + ">> Return: " + Convert.ToString(lRet));
        }
    }

    /// <summary>
    /// Logout web service => all session resources will be cleared off => session id invalid after logout
    /// </summary>
    /// <param name="sessionID">session return by Login</param>
    /// <returns>if return -1 => logout fail</returns>
    [WebMethod()]
    public long Logout(string sessionID)
    {
        long lRet = -1;

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Session ID: " + Convert.ToString(sessionID.ToString()));

            // Whatever WebLogout returns is passed back unchanged; only an exception is mapped to
            // -1 here.
            lRet = _oTMSWeb.WebLogout(sessionID);

            return lRet;
        }
        catch (Exception ex)
        {
            // The catch and the finally both read sessionID again, so the session ID appears on
            // the error line and on the Return line.
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ex.Message.ToString()));
            lRet = -1;
            return lRet;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lRet));
        }
    }

    /// <summary>
    /// Extend session if session idle more than 5 mins => session will auto-expired if truely idle more than 5 mins
    /// </summary>
    /// <param name="sessionID">session return by Login</param>
    /// <returns>if return -1 => extend session fail</returns>
    [WebMethod()]
    public long ExtendSession(string sessionID)
    {
        long lRet = -1;

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Session ID: " + Convert.ToString(sessionID.ToString()));

            // The DLL's result is returned as is; this method adds no check of its own and maps
            // only exceptions to -1.
            lRet = _oTMSWeb.WebExtendSession(sessionID);

            return lRet;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ex.Message.ToString()));
            lRet = -1;
            return lRet;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lRet));
        }
    }

    //------------------------------------------------
    // Pending Reservation
    //------------------------------------------------

    ///<summary>
    /// Create pending reservation
    /// - reservation will be made with confirm mode => status = pending => no payment information <= handle by CSO
    ///</summary>
    /// <param name="sessionID">session return by Login</param>
    /// <param name="reserve">Reservation table (e.g. name, address, phone number, email, tbl reserve info , ..., etc)</param>
    /// <param name="resvTable">Reservation tables array (e.g. tbl status)</param>
    /// <param name="payment">PaymentList array (e.g. Deposit / Fully Paid with type of credit card, cheque, ..., etc)</param>
    /// <param name="reserveID">reservation id ONLY applicable to phone booking => allow agent to cancel reservation if further change</param>
    /// <param name="confirmNo">reservation confirmation number => allow agent to report to guest</param>
    /// <returns>if negative => reserve result error</returns>

    [System.Xml.Serialization.XmlInclude(typeof(Resv))]
    [System.Xml.Serialization.XmlInclude(typeof(ResvTable))]
    [WebMethod()]
    public long CreatePendingResv(string sessionID, Resv resv, ResvTable[] resvTable, Payment[] payment, ref int reserveID, ref string confirmNo)
    {
        string sResvInfo = "";
        string sPaymentInfo = "";
        // Declared int while the method returns long; the value is widened on return.
        int lRet = 0;

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Session ID: " + Convert.ToString(sessionID.ToString()));

            //- insert reservation => pending status
            sResvInfo = GetResvInfo(resvTable);
            // An empty string means GetResvInfo failed, which includes an empty or null resvTable
            // array: with no records its Substring(1) throws and the helper returns "". The
            // reservation is then never sent and -1 is returned.
            if (sResvInfo == "")
            {
                lRet = -1;
                return lRet;
            }

            //- insert payment info
            sPaymentInfo = GetPaymentInfo(payment);
            // The same holds for payments. An empty or null payment array also yields "" and -1,
            // so a pending reservation must carry at least one Payment entry.
            if (sPaymentInfo == "")
            {
                lRet = -1;
                return lRet;
            }

            //- call external DLL
            TMSWebSvcObj.Resv theReserve = new TMSWebSvcObj.Resv();

            // Each Resv field is copied one to one into the DLL's own Resv type. A field added to
            // Resv must also be copied here, or the DLL never receives it.
            theReserve.AccountNo = resv.accountNo;

            //- page 1.2
            theReserve.ChineseName = resv.chineseName;

            //- page 2.2
            theReserve.ContactPerson = resv.contactPerson;
            theReserve.ContactPhone = resv.contactPhone;
            theReserve.CPL1 = resv.cpl1;
            theReserve.CPL2 = resv.cpl2;
            theReserve.CPL3 = resv.cpl3;
            theReserve.Email = resv.email;
            theReserve.Fax = resv.fax;
            theReserve.FirstName = resv.firstName;
            theReserve.HolderNo = resv.holderNo;
            theReserve.LastName = resv.lastName;
            theReserve.MealPeriodCode = resv.mealPeriodCode;
            theReserve.NoOfAdult = resv.noOfAdult;
            theReserve.NoOfChildren = resv.noOfChildren;
            theReserve.OutletCode = resv.outletCode;
            theReserve.PhoneBusiness = resv.phoneBusiness;
            theReserve.PhoneHome = resv.phoneHome;
            theReserve.PhoneMobile = resv.phoneMobile;

            //- page 1.1
            theReserve.ReceiveSMS = resv.receiveSMS;
            theReserve.Remark = resv.remark;
            theReserve.ReserveDate = resv.reserveDate;
            theReserve.ReserveTime = resv.reserveTime;
            theReserve.Salutation = resv.salutation;
            theReserve.ShareTable = resv.shareTable;

            //- page 2.1
            theReserve.TableType1 = resv.tableType1;
            theReserve.TableType2 = resv.tableType2;
            theReserve.TableType3 = resv.tableType3;
            theReserve.TableType4 = resv.tableType4;
            theReserve.TableType5 = resv.tableType5;
            theReserve.WebLoginID = resv.webLoginID;
            theReserve.RewriteCardNo = resv.rewriteCardNo;
            theReserve.SMSContact = resv.smsContact;
            theReserve.ReserveType = resv.reserveType;

            // sResvInfo is passed by ref, so it goes in as the encoded table list and may come
            // back changed. reserveID and confirmNo are filled by the DLL and flow straight out to
            // the client through this method's own ref parameters.
            lRet = _oTMSWeb.WebCreateResv(sessionID, theReserve, ref sResvInfo, sPaymentInfo, ref reserveID, ref confirmNo);

            resvTable = SetResvInfo(sResvInfo);

            return lRet;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ex.Message.ToString()));
            return -1;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lRet));
        }
    }

    /// <summary>
    /// Serializes payments into one string. Records are joined by ';', and each record's seven
    /// fields are joined by ',' in the fixed order payTypeCode, amount, refNo1, refNo2, refNo3,
    /// refNo4, remarks. Every field is wrapped in the DLL's begin and close tags. SetPaymentInfo
    /// reads fields back by that same position, so the two orders must stay in step.
    /// </summary>
    private string GetPaymentInfo(Payment[] oPaymentList)
    {
        int i = 0;
        string sBeginTag = "";
        string sCloseTag = "";
        string sPlainText = "";
        Payment oPayment = new Payment();

        try
        {
            // The tags are fetched from the DLL on every call rather than cached, so a null
            // _oTMSWeb makes this throw and the method return "".
            sBeginTag = _oTMSWeb.GetBeginTag().ToString();
            sCloseTag = _oTMSWeb.GetCloseTag().ToString();

            i = 0;
            for (i = 0; i < oPaymentList.Length; i++)
            {
                oPayment = oPaymentList[i];

                // Each record starts with ';'. Field values must not contain ';' or ',' because
                // the parsers split on those characters. For example, if the tags were B and E, a
                // payment with code CC, amount 500 and empty references and remarks becomes
                // ";BCCE,B500E,BE,BE,BE,BE,BE".
                sPlainText += ";" + sBeginTag + Convert.ToString(oPayment.payTypeCode) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oPayment.amount) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oPayment.refNo1) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oPayment.refNo2) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oPayment.refNo3) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oPayment.refNo4) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oPayment.remarks) + sCloseTag;
            }

            // Drops the leading ';' of the first record. With no payments sPlainText is still "",
            // so Substring(1) throws ArgumentOutOfRangeException and the catch returns "", which
            // CreatePendingResv treats as failure.
            sPlainText = sPlainText.Substring(1);

            return sPlainText;
        }
        catch (Exception)
        {
            // Any failure, including a null array, collapses to "" and the cause is not logged.
            return "";
        }
    }

    /// <summary>
    /// Inverse of GetPaymentInfo: splits the text on ';' into records and on ',' into fields,
    /// strips the tags, and assigns each field by its position k. Returns a new array with one
    /// Payment per nonempty record, or null if any step throws.
    /// </summary>
    private Payment[] SetPaymentInfo(string sPaymentInfo)
    {
        int i = 0;
        int k = 0;
        string sBeginTag = "";
        string sCloseTag = "";
        string sPlainText = "";
        Payment[] sPayments = null;
        Payment oPayment = null;
        string sValue = "";

        try
        {
            sBeginTag = _oTMSWeb.GetBeginTag().ToString();
            sCloseTag = _oTMSWeb.GetCloseTag().ToString();

            sPlainText = sPaymentInfo;

            // RemoveEmptyEntries skips empty records, such as the one after a trailing ';', so the
            // array length counts only the nonempty records.
            string[] pArrOfStr = sPlainText.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            sPayments = new Payment[pArrOfStr.Length];

            i = 0;
            for (i = 0; i < pArrOfStr.Length; i++)
            {
                oPayment = new Payment();

                // Empty fields are dropped too, which would shift every later position. The
                // wrapping tags keep an empty value from becoming an empty entry, as long as the
                // tags themselves are nonempty.
                string[] arrInner = pArrOfStr[i].Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

                k = 0;

                for (k = 0; k < arrInner.Length; k++)
                {
                    // Replace removes every occurrence of each tag, so if a value itself contains
                    // the tag text, that text is stripped from the value as well.
                    sValue = arrInner[k].Replace(sBeginTag, "").Replace(sCloseTag, "");

                    switch (k)
                    {
                        case 0:
                            oPayment.payTypeCode = sValue.ToString();
                            break;
                        case 1:
                            // Non-numeric text, including an empty amount, makes Convert.ToInt64
                            // throw, and the whole method then returns null rather than a partial
                            // array.
                            oPayment.amount = Convert.ToInt64(sValue);
                            break;
                        case 2:
                            oPayment.refNo1 = sValue.ToString();
                            break;
                        case 3:
                            oPayment.refNo2 = sValue.ToString();
                            break;
                        case 4:
                            oPayment.refNo3 = sValue.ToString();
                            break;
                        case 5:
                            oPayment.refNo4 = sValue.ToString();
                            break;
                        case 6:
                            oPayment.remarks = sValue.ToString();
                            break;
                        // Fields past the seventh are ignored. A record with fewer fields leaves
                        // the remaining Payment members at their defaults.
                        default:
                            break;
                    }
                }

                sPayments[i] = oPayment;
            }

            return sPayments;
        }
        catch (Exception)
        {
            return null;
        }
    }

    //------------------------------------------------
    // Check Table Availability
    //------------------------------------------------
    /// <summary>
    /// Check table availability in busy schedule => automatically lock table for 2 mins wait if confirm booking
    /// </summary>
    /// <param name="sessionID">session return by Login</param>
    /// <param name="outletCode">outlet code => HK0001, HK0003</param>
    /// <param name="reserveDate">reservation date</param>
    /// <param name="mealPeriodCode">0=lunch, 1=tea, 2=dinner</param>
    /// <param name="isToLock">false = for checking purpose only</param>
    /// <param name="resvTable">Single dimension array of TMSWebSvcObj._ResvTable</param>
    /// <returns>
    /// 0 = status ok
    /// *** NEGATIVE ***
    /// -50001 => already locked by other session
    /// -50002 => already blocked => closed or reserved
    /// -50003 => not found
    /// output single dimension array of TMSWebSvcObj._ResvTable
    /// </returns>

    [System.Xml.Serialization.XmlInclude(typeof(ResvTable))]
    [WebMethod()]
    public long CheckTableAvailability(string sessionID, string outletCode, DateTime reserveDate, int mealPeriodCode, int isToLock, ref ResvTable[] resvTable)
    {
        // Stays -1 only on the exception path; otherwise it holds the DLL's result.
        long lRet = -1;
        string sOutputValue = "";
        ResvTable[] oResvTable = null;

        try
        {
            // Logged before any work, so the session ID is recorded even when encoding or the DLL
            // call throws.
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Session ID: " + Convert.ToString(sessionID.ToString()));

            //- find all tables with status for specific outlet
            oResvTable = resvTable;
            // The caller's tables are encoded with -1 in each status field and sent as the request
            // list. Unlike CreatePendingResv, an empty result ("") is not rejected here and is
            // still passed to the DLL.
            sOutputValue = GetResvInfo(oResvTable);

            // sOutputValue is passed by ref, so the DLL can replace the request text with its
            // reply. isToLock is forwarded as the int the client sent.
            lRet = _oTMSWeb.WebCheckTableAvail(sessionID, outletCode, reserveDate, mealPeriodCode, isToLock, ref sOutputValue);

            // The reply is parsed into new ResvTable objects, whose ReturnStatus carries each
            // table's result. The ref parameter then points at the new array, and becomes null if
            // the reply cannot be parsed.
            resvTable = SetResvInfo(sOutputValue);

            return lRet;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ex.Message.ToString()));
            lRet = -1;
            return lRet;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lRet));
        }
    }

    /// <summary>
    /// Encodes tables as ';'-separated records of five tagged fields in this order: TableNo, a
    /// status slot, Capacity, occupiedCover, reserveCover. The order matches the switch in
    /// SetResvInfo, which reads the second field into ReturnStatus.
    /// </summary>
    private string GetResvInfo(ResvTable[] oResvTables)
    {
        int i = 0;
        string sBeginTag = "";
        string sCloseTag = "";
        string sPlainText = "";
        string sTemp = "";
        ResvTable oResvTable = new ResvTable();

        try
        {
            // The same -1 goes in the status slot of every outgoing record, so any ReturnStatus
            // already on the input tables is not sent.
            sTemp = "-1";

            sBeginTag = _oTMSWeb.GetBeginTag().ToString();
            sCloseTag = _oTMSWeb.GetCloseTag().ToString();

            i = 0;
            for (i = 0; i < oResvTables.Length; i++)
            {
                oResvTable = oResvTables[i];

                // For example, if the tags were B and E, table A1 with capacity 4, 1 occupied
                // cover and 2 reserved covers becomes ";BA1E,B-1E,B4E,B1E,B2E".
                sPlainText += ";" + sBeginTag + Convert.ToString(oResvTable.TableNo) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(sTemp) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oResvTable.Capacity) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oResvTable.occupiedCover) + sCloseTag
                    + "," + sBeginTag + Convert.ToString(oResvTable.reserveCover) + sCloseTag;
            }

            // Removes the leading ';'. An empty array leaves "" here, Substring(1) throws, and the
            // method returns "".
            sPlainText = sPlainText.Substring(1);

            return sPlainText;
        }
        catch (Exception)
        {
            return "";
        }
    }

    /// <summary>
    /// Parses the DLL's table text into one new ResvTable per nonempty record, reading fields by
    /// position: 0 TableNo, 1 ReturnStatus, 2 Capacity, 3 occupiedCover, 4 reserveCover. Any
    /// conversion failure discards the whole result and returns null.
    /// </summary>
    private ResvTable[] SetResvInfo(string sResvTablesInfo)
    {
        int i = 0;
        int k = 0;
        string sBeginTag = "";
        string sCloseTag = "";
        string sPlainText = "";
        ResvTable[] sResvTables = null;
        ResvTable oResvTable = null;
        string sValue = "";

        try
        {
            sBeginTag = _oTMSWeb.GetBeginTag().ToString();
            sCloseTag = _oTMSWeb.GetCloseTag().ToString();

            sPlainText = sResvTablesInfo;

            // An empty input string gives no records and so a zero-length array, not null. A null
            // input throws, and the method returns null.
            string[] pArrOfStr = sPlainText.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            sResvTables = new ResvTable[pArrOfStr.Length];

            i = 0;
            for (i = 0; i < pArrOfStr.Length; i++)
            {
                oResvTable = new ResvTable();

                string[] arrInner = pArrOfStr[i].Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

                k = 0;

                for (k = 0; k < arrInner.Length; k++)
                {
                    sValue = arrInner[k].Replace(sBeginTag, "").Replace(sCloseTag, "");

                    switch (k)
                    {
                        case 0:
                            oResvTable.TableNo = sValue.ToString();
                            break;
                        case 1:
                            // Parsed as Int64, so a reply status such as -50001 is kept as a
                            // negative number for the client to compare.
                            oResvTable.ReturnStatus = Convert.ToInt64(sValue);
                            break;
                        case 2:
                            // The Int16 conversion throws on non-numeric text or on values outside
                            // -32768 to 32767, and that one bad field turns the whole result into
                            // null.
                            oResvTable.Capacity = Convert.ToInt16(sValue);
                            break;
                        case 3:
                            oResvTable.occupiedCover = Convert.ToInt16(sValue);
                            break;
                        case 4:
                            oResvTable.reserveCover = Convert.ToInt16(sValue);
                            break;
                        // Fields beyond the fifth are ignored.
                        default:
                            break;
                    }

                }

                sResvTables[i] = oResvTable;
            }

            return sResvTables;
        }
        catch (Exception)
        {
            return null;
        }
    }

    //------------------------------------------------
    // Confirm Pending Reservation
    //------------------------------------------------

    /// <summary>
    /// Confirm pending reservation
    /// - confirm booking AFTER agent update reference number => later can update other references number for other payment <= handle by CSO
    /// </summary>
    /// <param name="sessionID">session return by Login</param>
    /// <param name="reserveID"> reservation id</param>
    /// <param name="ref1">reference number 1</param>
    /// <param name="ref2">reference number 2</param>
    /// <param name="ref3">reference number 3</param>
    /// <param name="remark">confirm remark</param>
    /// <returns>
    /// 0 = confirm booking ok
    /// NEGATIVE = error (ref 1, ? etc)
    /// </returns>
    [WebMethod()]
    public long ConfirmPendingResv(string sessionID, int reserveID, string ref1, string ref2, string ref3, string remark)
    {
        long lRet = -1;

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Session ID: " + Convert.ToString(sessionID.ToString()));

            // The three references and the remark are passed on unchanged. Whatever
            // WebConfirmPendingResv returns is sent back, and only an exception maps to -1.
            lRet = _oTMSWeb.WebConfirmPendingResv(sessionID, reserveID, ref1, ref2, ref3, remark);

            return lRet;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ex.Message.ToString()));
            lRet = -1;
            return lRet;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lRet));
        }
    }

    //------------------------------------------------
    // Cancel Pending Reservation
    //------------------------------------------------
    /// <summary>
    /// Cancel pending reservation before confirm any payment
    /// </summary>
    /// <param name="sessionID">session return by Login</param>
    /// <param name="reserveID">reservation id</param>
    /// <param name="cancelCode">tbl74:ChildCode</param>
    /// <param name="cancelReason">cancel remark</param>
    /// <returns>0 = success , else =failure</returns>

    [WebMethod()]
    public long CancelPendingResv(string sessionID, int reserveID, string cancelCode, string cancelReason)
    {
        long lRet = -1;

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Session ID: " + Convert.ToString(sessionID.ToString()));

            // cancelCode and cancelReason are forwarded as given; the DLL's result is returned as
            // is.
            lRet = _oTMSWeb.WebCancelPendingResv(sessionID, reserveID, cancelCode, cancelReason);

            return lRet;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Exception: " + Convert.ToString(ex.Message.ToString()));
            lRet = -1;
            return lRet;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + sessionID.ToString() + ">> Return: " + Convert.ToString(lRet));
        }
    }

    //------------------------------------------------
    // Retrieve Outlet Info
    //------------------------------------------------
    /// <summary>
    /// Retrive all outlet list => for website static table page => retrieve basic outlet info only
    /// </summary>
    /// <returns>Dataset if success </returns>
    [WebMethod()]
    public DataSet RetrieveOutletInfo()
    {
        DataSet ds = null;

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access ...");

            //------ Create and assign connection
            DBServer.SetConnection(_oTMSWeb.GetConnectionString(Global.ConnectionKey));

            //------ Call sp
            ds = DBServer.RunSPRnDataSet("sp_GetOutletInfo");

            //------ Check dataset return
            if (ds.Tables.Count > 0)
            {
                // Only the table count is checked, so a DataSet holding tables with no rows still
                // counts as a success.
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Dataset");
            }
            else
            {
                // An empty result is turned into an exception so that the catch below logs it at
                // ERROR level and returns null.
                throw new Exception("Return: Empty");
            }

            return ds;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ex.Message.ToString()));
            ds = null;
            return ds;
        }
        finally
        {
            // This line runs on every path, including failures, so "Access Success" in the log
            // does not mean data was returned.
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access Success");
        }
    }

    //------------------------------------------------
    // Retrieve Reservation by Agent ID
    //------------------------------------------------
    /// <summary>
    /// Retrive all reservation info by login id
    /// </summary>
    /// <param name="startDate"> start date</param>
    /// <param name="endDate"> end date</param>
    /// <param name="loginID"> login id</param>
    /// <returns>Dataset if Succes</returns>


    [WebMethod()]
    public DataSet RetrieveResvByWebLogin(DateTime startDate, DateTime endDate, string loginID)
    {
        DataSet ds = new DataSet();
        // Maps each stored-procedure parameter name to its encoded value and type, which is handed
        // to DBServer.RunSPRnDataSet.
        Hashtable htSPParam = new Hashtable();
        string sTempValue = "";

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Login ID: "
                + Convert.ToString(loginID.ToString()) + "Access .. ");

            //------ Check parameter in
            sTempValue = startDate.ToString() + "[@@@##@@@]" + startDate.GetType().ToString();
            // Each parameter value is stored as the value's text, the marker "[@@@##@@@]", and the
            // .NET type name, so a DateTime ends in "[@@@##@@@]System.DateTime".
            // DateTime.ToString() follows the server's current culture, so the date text depends
            // on that setting.
            htSPParam.Add("@StartDate", sTempValue);

            sTempValue = endDate.ToString() + "[@@@##@@@]" + endDate.GetType().ToString();
            htSPParam.Add("@EndDate", sTempValue);

            sTempValue = loginID.ToString() + "[@@@##@@@]" + loginID.GetType().ToString();
            htSPParam.Add("WebLoginID", sTempValue);

            //------ Create and assign connection
            DBServer.SetConnection(_oTMSWeb.GetConnectionString(Global.ConnectionKey));

            //------ Call sp
            ds = DBServer.RunSPRnDataSet("sp_RALLELIA_GetResvByLoginID", htSPParam);

            //------ Check dataset return
            if (ds.Tables.Count > 0)
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + loginID.ToString() + ">> Return: Dataset");
            }
            else
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<" + loginID.ToString() + ">> Return: Empty");
                // An empty result is logged at INFO and returns null directly, without going
                // through the catch.
                return null;
            }

            return ds;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "<<"
                + loginID.ToString() + ">> Exception: " + Convert.ToString(ex.Message.ToString()));
            return null;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "<<"
                + loginID.ToString() + ">> Access Success");
        }
    }

    //--------------------------------------------------
    // Retrieve Race Schedule
    //--------------------------------------------------

    [WebMethod()]
    public DataSet RetrieveRaceSchedule()
    {
        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access ...");

            DataSet ds = new DataSet();

            //------ Create and assign connection
            DBServer.SetConnection(_oTMSWeb.GetConnectionString(Global.ConnectionKey));

            //------ Call sp
            ds = DBServer.RunSPRnDataSet("sp_RALLELIA_GetRaceSchedule");

            //------ Check DataSet return
            if (ds.Tables.Count > 0)
            {
                // Unlike RetrieveOutletInfo, an empty result here is returned as null with an INFO
                // log rather than raised as an error.
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Dataset");
                return ds;
            }
            else
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Empty");
                return null;
            }
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ex.Message.ToString()));
            // A failed connection lookup or stored-procedure call also ends here with null, so the
            // client cannot tell an error from an empty schedule.
            return null;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access: Success");
        }
    }

    //------------------------------------------------
    // Retrieve Race Meeting Outlet Info
    //------------------------------------------------

    [WebMethod()]
    public DataSet RetrieveRaceMeetingOutletInfo(DateTime MeetingDate)
    {
        DataSet ds = null;
        Hashtable htSPParam = new Hashtable();
        string sTempValue = "";

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access ...");

            //------ Check parameter in
            sTempValue = MeetingDate.ToShortDateString() + "[@@@##@@@]" + MeetingDate.GetType().ToString();
            // ToShortDateString drops the time part, so only the date of MeetingDate reaches
            // @RaceDate; its text format still follows the current culture.
            htSPParam.Add("@RaceDate", sTempValue);

            //------ Create and assign connection
            DBServer.SetConnection(_oTMSWeb.GetConnectionString(Global.ConnectionKey));

            //------ Call sp
            ds = DBServer.RunSPRnDataSet("sp_RALLELIA_GetRaceDayOutletInfo", htSPParam);

            //------ Check dataset return
            if (ds.Tables.Count > 0)
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Dataset");
            }
            else
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Empty");
                // No tables is reported as null at INFO level, the same as in
                // RetrieveRaceSchedule.
                return null;
            }

            return ds;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ex.Message.ToString()));
            ds = null;
            return ds;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access Success");
        }
    }

    /// <summary>
    /// Retrive all reservation statistics by outlet code
    /// </summary>
    /// <param name="outletCode">outlet code</param>
    /// <param name="reserveDate">reservation date</param>
    /// <param name="mealPeriodCode">
    /// 0 = lunch
    /// 1 = tea 
    /// 2 = dinner
    /// </param>
    /// <returns> records</returns>

    [WebMethod()]
    public DataSet GetOutletStatistics(string outletCode, DateTime reserveDate, Int16 mealPeriodCode, DateTime lastModifiedTime, bool retFullSet)
    {
        DataSet ds = new DataSet();
        Hashtable htSPParam = new Hashtable();
        string sTempValue = "";

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access ...");

            //------ Check parameter in
            sTempValue = outletCode.ToString() + "[@@@##@@@]" + outletCode.GetType().ToString();
            // GetType() on a string gives System.String. A null outletCode throws at ToString(),
            // and the catch returns null.
            htSPParam.Add("@OutletCode", sTempValue);

            sTempValue = reserveDate.ToString() + "[@@@##@@@]" + reserveDate.GetType().ToString();
            htSPParam.Add("@ReserveDate", sTempValue);

            sTempValue = mealPeriodCode.ToString() + "[@@@##@@@]" + mealPeriodCode.GetType().ToString();
            // mealPeriodCode is Int16, so its encoded type name is System.Int16, not System.Int32.
            htSPParam.Add("@MealPeriodCode", sTempValue);

            sTempValue = lastModifiedTime.ToString() + "[@@@##@@@]" + lastModifiedTime.GetType().ToString();
            // lastModifiedTime is sent in full through ToString(), time included, unlike the
            // date-only @RaceDate above.
            htSPParam.Add("@LastModifiedTime", sTempValue);

            //------ Create and assign connection
            DBServer.SetConnection(_oTMSWeb.GetConnectionString(Global.ConnectionKey));

            //------ Call sp
            ds = DBServer.RunSPRnDataSet("sp_RALLELIA_GetOutletStat", htSPParam);

            //------ Check dataset return
            if (ds.Tables.Count > 0)
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Dataset");
                return ds;
            }
            else
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Empty");
                return null;
            }
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ex.Message.ToString()));
            // Exceptions and empty results both reach the client as null; only the log tells them
            // apart.
            ds = null;
            return ds;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access Success");
        }
    }

    //------------------------------------------------
    // Retrieve Outlet Floor Plan
    //------------------------------------------------

    /// <summary>
    /// Retrieve all specific floorplan by outlet code
    /// </summary>
    /// <param name="outletCode">outlet code</param>
    /// <param name="reserveDate">reserve date</param>
    /// <param name="mealPeriodCode">meal period</param>
    /// <returns>records</returns>
    [WebMethod()]
    public DataSet GetOutletFloorPlan(string outletCode, DateTime reserveDate, Int16 mealPeriodCode)
    {
        DataSet ds = new DataSet();
        Hashtable htSPParam = new Hashtable();
        string sTempValue = "";

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access ...");

            //------ Check parameter in
            sTempValue = outletCode.ToString() + "[@@@##@@@]" + outletCode.GetType().ToString();
            // These parameters are added in a different order from GetOutletStatistics. A
            // Hashtable does not keep insertion order anyway.
            htSPParam.Add("@OutletCode", sTempValue);

            sTempValue = mealPeriodCode.ToString() + "[@@@##@@@]" + mealPeriodCode.GetType().ToString();
            htSPParam.Add("@MealPeriodCode", sTempValue);

            sTempValue = reserveDate.ToString() + "[@@@##@@@]" + reserveDate.GetType().ToString();
            htSPParam.Add("@ReserveDate", sTempValue);

            //------ Create and assign connection
            DBServer.SetConnection(_oTMSWeb.GetConnectionString(Global.ConnectionKey));

            //------ Call sp
            ds = DBServer.RunSPRnDataSet("sp_RALLELIA_GetFloorPlan", htSPParam);

            //------ Check dataset return
            if (ds.Tables.Count > 0)
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Dataset");
                // A DataSet is returned as soon as it has at least one table, even if that table
                // has no rows.
                return ds;
            }
            else
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Empty");
                return null;
            }
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name
                + "]", "Exception: " + Convert.ToString(ex.Message.ToString()));
            ds = null;
            return ds;
        }
        finally
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name
                + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access Success");
        }
    }

    //------------------------------------------------
    // Get System Config
    //------------------------------------------------
    /// <summary>
    /// Get website static table config => show mealperiod info limited
    /// </summary>
    /// <returns> dataset if success</returns>
    [WebMethod()]
    public DataSet GetSystemConfig()
    {
        DataSet ds = null;

        try
        {
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access ...");

            //------ Create and assign connection
            DBServer.SetConnection(_oTMSWeb.GetConnectionString(Global.ConnectionKey));

            //------ Call sp
            ds = DBServer.RunSPRnDataSet("sp_GetSystemConfig");

            //------ Check dataset return
            if (ds.Tables.Count > 0)
            {
                Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Return: Dataset");
            }
            else
            {
                // As in RetrieveOutletInfo, an empty result is raised so it is logged at ERROR
                // level, and the client receives null.
                throw new Exception("Return: Empty");
            }

            return ds;
        }
        catch (Exception ex)
        {
            Log.WriteLog(Log.Type.ERROR, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ex.Message.ToString()));
            ds = null;
            return ds;
        }
        finally
        {
            // Runs on every path, so this line also appears after a failure.
            Log.WriteLog(Log.Type.INFO, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + ":" + MethodBase.GetCurrentMethod().Name + "]", "Access Success");
        }
    }

    //---------------------------------------------
    // Const
    //---------------------------------------------
    public enum TMSError
    {
        /// <summary>
        /// These values are positive; the failure codes listed for CheckTableAvailability are these
        /// numbers negated, for example -50001 for ERR_TABLE_ALREADY_LOCKED.
        /// </summary>
        ERR_TABLE_ALREADY_LOCKED = 50001,
        ERR_TABLE_ALREADY_BLOCKED = 50002,
        ERR_TABLE_NOT_FOUND = 50003,

        ERR_DOUBLE_BOOKING_IS_NOT_ALLOWED_THIS_OUTLET = 50004,
        ERR_NO_RACE_SCHEDULE = 50005,

        /// <summary>
        /// The 6000x group starts a separate range from the 5000x table codes; codes added to
        /// either group must not collide with an existing number.
        /// </summary>
        ERR_ACCOUNT_NO_MISSING = 60001,
        ERR_RESERVE_DATE_MISSING = 60002,
        ERR_RESERVE_TIME_MISSING = 60003,
        ERR_MEAL_PERIOD_MISSING = 60004,
        ERR_RESERVE_COVER_MISSING = 60005,
        ERR_RESERVE_TYPE_MISSING = 60006,
        ERR_RESERVE_MODE_MISSING = 60007,
        ERR_HOLDER_NO_MISSING = 60008,
        ERR_TABLE_NO_MISSING = 60009,
        ERR_DATA_MISSING = 60010,
        ERR_TABLE_NOT_ALREADY_FOR_ON_COURSE_BOOLING = 60011,
        ERR_TABLE_NOT_ALREADY_FOR_PHONE_BOOKING = 60012,
        ERR_TABLE_NO_NOT_EXIST = 60013,
        ERR_DUPLICATED_TABLE_NO_IN_CURRENT_FLOORPLAN = 60014

    }

    /// <summary>
    /// Members take the implicit values 0, 1 and 2 in declaration order, so reordering or inserting
    /// members changes their numbers.
    /// </summary>
    public enum TableShape
    {
        rectangle,
        oval,
        diamond
    }

    public enum TableAlignment
    {
        /// <summary>
        /// bothSides is 0, so it is the value when no side bit is set.
        /// </summary>
        bothSides = 0x0000,
        longSides = 0x000B,
        shortSides = 0x0002,
        /// <summary>
        /// top, left, bottom and right are the single bits 4, 8, 16 and 32 and can be combined with
        /// |; for example, top | bottom is 20.
        /// </summary>
        top = 0x0004,
        left = 0x0008,
        bottom = 0x0010,
        right = 0x0020,
    }

}
