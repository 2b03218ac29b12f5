using System;
using System.Data;
using System.Data.SqlClient;
using System.Net;

using Microsoft.ApplicationBlocks.Data;

/// <summary>
/// Every field is static, so a second instance reloads settings into the same fields and overwrites
/// the shared proxy and timer references.
/// </summary>
public class WebUpdateTimer
{
	/// <summary>
	/// Retry limit for outbound updates; passed to sp_WebTMS_GetResvInfo and compared with each
	/// queued row's own RetryTime.
	/// </summary>
	private static int _retryTime;
	private static string _login;
	private static string _pwd;
	private static string _url;
	/// <summary>
	/// Enquiry period, 30000 unless a WebTMSPollPeriod row overrides it; it is also the first delay
	/// of all three timers.
	/// </summary>
	private static long _loopPeriod;
	/// <summary>
	/// Read in minutes from AllotMentLoopPeriod and multiplied to milliseconds in the constructor;
	/// a value of zero or less leaves the allotment timer uncreated.
	/// </summary>
	private static long _loopPeriodAllotMent;
	/// <summary>
	/// Fixed at 30000 in the constructor, so the set-reservation-time timer is always created.
	/// </summary>
	private static long _loopPeriodSetResvTime;
	private static string _proxy;
	private static string _merchantID;
	/// <summary>
	/// Proxy used by the enquiry callback for login, record exchange, cancellations, arrival marks
	/// and logout; it carries its own cookie container.
	/// </summary>
	private static WebTMS.WebServiceServer _webTMS;
	private static WebTMS.WebServiceServer _webTMSAllotMent;
	private static WebTMS.WebServiceServer _webTMSSetResvTime;
	private static System.Threading.Timer _webTranEnquiry;
	private static System.Threading.Timer _getWebAllotMent;
	private static System.Threading.Timer _webSetResvTime;
	private static System.Threading.TimerCallback _webTranEnquiryThread;
	private static System.Threading.TimerCallback _webTranEnquiryThread1;
	private static System.Threading.TimerCallback _webSetResvTimeThread;
	/// <summary>
	/// TMSSvc, TMSSvcAlm and TMSSvcSRT all refer to the single WebTMSServices object passed to the
	/// constructor.
	/// </summary>
	private static WebTMSServices TMSSvc;
	private static WebTMSServices TMSSvcAlm;
	private static WebTMSServices TMSSvcSRT;
	private static string _tmsLogin;
	private static string _tmsPwd;
	/// <summary>
	/// Web session ID filled by Login in the enquiry callback and passed to every later web call of
	/// that run; the allotment callback also clears it and writes it into its log text.
	/// </summary>
	private static string _sessionID;
	/// <summary>
	/// Number of consecutive days, starting today, that the allotment callback requests per outlet.
	/// </summary>
	private static int _allotMentDateRange;
	/// <summary>
	/// These three timeouts are passed through to GetWebAllotMent after the constructor raises each
	/// to at least 10000.
	/// </summary>
	private static int _ConnectTimeout;
	private static int _SendTimeout;
	private static int _ReceiveTimeout;

	/// <summary>
	/// Loads settings, builds proxies and starts the timers. Any exception is written to both the
	/// main and the allotment log and not rethrown, so the object is still created but the steps
	/// after the failing one, including timer start-up, do not run.
	/// </summary>
	public WebUpdateTimer(WebTMSServices tmsSvc)
	{
		try
		{
			#region Web Reference Info
			DataSet WebRefInfoSet = new DataSet();
			//Web Reference Info

			System.Configuration.Configuration config = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(System.Web.HttpRuntime.AppDomainAppVirtualPath);
			_retryTime = Convert.ToInt32(config.AppSettings.Settings["RetryTime"].Value);
			_tmsLogin = config.AppSettings.Settings["TMSLogin"].Value;
			_tmsPwd = config.AppSettings.Settings["TMSPwd"].Value;
			_allotMentDateRange = Convert.ToInt32(config.AppSettings.Settings["AllotMentDateRange"].Value);
			_loopPeriodAllotMent = Convert.ToInt32(config.AppSettings.Settings["AllotMentLoopPeriod"].Value);
			_ConnectTimeout = Convert.ToInt32(config.AppSettings.Settings["ConnectTimeout"].Value);
			_SendTimeout = Convert.ToInt32(config.AppSettings.Settings["SendTimeout"].Value);
			_ReceiveTimeout = Convert.ToInt32(config.AppSettings.Settings["ReceiveTimeout"].Value);
			// Hard-coded, so the check before starting the third timer always passes.
			_loopPeriodSetResvTime = 30000;

			// Minutes to milliseconds: a setting of 15 gives 15*60*1000 = 900000.
			_loopPeriodAllotMent = _loopPeriodAllotMent*60*1000;

			// Each timeout is raised to a floor of 10000: a configured 5000 becomes 10000, while
			// 20000 stays as it is.
			if (_ConnectTimeout < 10000)
			{
				_ConnectTimeout = 10000;
			}
			if (_SendTimeout < 10000)
			{
				_SendTimeout = 10000;
			}
			if (_ReceiveTimeout < 10000)
			{
				_ReceiveTimeout = 10000;
			}

			// Defaults used when the parameter table lacks a row; _proxy and _merchantID get no
			// default here.
			_login = "";
			_pwd = "";
			_url = "";
			_loopPeriod = 30000; //30 seconds lar
			// Each returned row is a ParaName/ParaValue pair; names are matched exactly and
			// case-sensitively, unknown names are ignored, and if a name repeats the last row's
			// value wins.
			WebRefInfoSet = SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_GetWebRefInfo");

			if (WebRefInfoSet.Tables.Count > 0)
			{
				for (int WebRefInfoLoopIndex = 0; WebRefInfoLoopIndex < WebRefInfoSet.Tables[0].Rows.Count; WebRefInfoLoopIndex++)
				{
					if (WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaName"].ToString().Equals("WebTMSSvrRef"))
					{
						_url = WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaValue"].ToString();
					}
					else if (WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaName"].ToString().Equals("WebTMSLoginID"))
					{
						_login = WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaValue"].ToString();
					}
					else if (WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaName"].ToString().Equals("WebTMSLoginPasswd"))
					{
						_pwd = WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaValue"].ToString();
					}
					else if (WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaName"].ToString().Equals("WebTMSPollPeriod"))
					{
						// A non-numeric poll period makes Convert.ToInt64 throw, which aborts the
						// rest of the constructor.
						_loopPeriod = Convert.ToInt64(WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaValue"].ToString());
					}
					else if (WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaName"].ToString().Equals("WebTMSProxy"))
					{
						_proxy = WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaValue"].ToString();
					}
					else if (WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaName"].ToString().Equals("WebTMSMerchantID"))
					{
						_merchantID = WebRefInfoSet.Tables[0].Rows[WebRefInfoLoopIndex]["ParaValue"].ToString();
					}
				}
			}
			#endregion

			// These are process-wide ServicePointManager settings: the Expect: 100-continue
			// handshake is turned off and the per-host connection limit is raised for all HTTP
			// requests in the process.
			ServicePointManager.Expect100Continue = false;
			ServicePointManager.DefaultConnectionLimit = 30000;

			// Three proxies share the URL and proxy settings but each gets its own
			// CookieContainer, so cookies set for one are not sent by another.
			_webTMS=new WebTMS.WebServiceServer();
			_webTMS.CookieContainer=new System.Net.CookieContainer();
			_webTMS.Url=_url;
			if (_proxy.Length > 0)
			{
				// The second WebProxy argument bypasses the proxy for local addresses.
				_webTMS.Proxy = new WebProxy(@_proxy, true);
			}

			_webTMSAllotMent = new WebTMS.WebServiceServer();
			_webTMSAllotMent.CookieContainer = new System.Net.CookieContainer();
			_webTMSAllotMent.Url = _url;
			if (_proxy.Length > 0)
			{
				_webTMSAllotMent.Proxy = new WebProxy(@_proxy, true);
			}
			_webTMSSetResvTime = new WebTMS.WebServiceServer();
			_webTMSSetResvTime.CookieContainer = new System.Net.CookieContainer();
			_webTMSSetResvTime.Url = _url;
			if (_proxy.Length > 0)
			{
				_webTMSSetResvTime.Proxy = new WebProxy(@_proxy, true);
			}
			// All three fields hold the same object, so calls from different timer callbacks reach
			// one WebTMSServices instance.
			TMSSvc=tmsSvc;
			TMSSvcAlm=tmsSvc;
			TMSSvcSRT=tmsSvc;

			// A Timer built from just a callback does not fire until Change gives it a due time.
			_webTranEnquiryThread = new System.Threading.TimerCallback(WebTranEnquiryThread);
			_webTranEnquiry = new System.Threading.Timer(_webTranEnquiryThread);
			// First enquiry runs after _loopPeriod; the periodic part is superseded by the
			// callback's own Change calls.
			_webTranEnquiry.Change(_loopPeriod, _loopPeriod);
			if (_loopPeriodAllotMent > 0)
			{
				_webTranEnquiryThread1 = new System.Threading.TimerCallback(GetWebAllotMentThread);
				_getWebAllotMent = new System.Threading.Timer(_webTranEnquiryThread1);
				// The first allotment run is delayed by the enquiry period, not the allotment
				// period; later runs follow _loopPeriodAllotMent via the callback's finally block.
				_getWebAllotMent.Change(_loopPeriod, _loopPeriodAllotMent);
			}
			if (_loopPeriodSetResvTime > 0)
			{
				_webSetResvTimeThread = new System.Threading.TimerCallback(SetWebResvTimeThread);
				_webSetResvTime = new System.Threading.Timer(_webSetResvTimeThread);
				_webSetResvTime.Change(_loopPeriod, _loopPeriodSetResvTime);
			}

			// Success is recorded in both logs because the allotment callback writes to its own
			// log.
			Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "WebTMSServer Init Success");
			Log.WriteAllotMentLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "WebTMSServer Init Success");
		}
		catch(Exception e)
		{
			Log.WriteLog(Log.Type.ERROR, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + e.Message);
			Log.WriteAllotMentLog(Log.Type.ERROR, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + e.Message);
		}
	}

	/// <summary>
	/// One enquiry run: web login, then (if an outlet table was returned) TMS login, one GetRecord
	/// per outlet applied through TMSSvc and acknowledged with SetRecord, TMS logout, then the
	/// outbound queue pushed to the web, then web logout. Any exception ends the run at that point;
	/// the catch logs it and logs out whichever sessions were opened.
	/// </summary>
	private void WebTranEnquiryThread(object stateInfo)
	{
		System.DateTime resvDate = new System.DateTime();
		int status;
		string temp;
		int webResvID;
		int vStatus=0;
		// Change(-1, -1) stops the timer; together with the re-arm in the finally block this keeps
		// a single run in progress at a time.
		_webTranEnquiry.Change(-1, -1);
		temp = "";
		webResvID=0;
		vStatus=0;
		string eType="";
		string accountNo="";
		int recID=0;
		int resvNo=0;
		int webUpdateID;
		string tmsSessionID="";
		// Cleared before login so the catch block only attempts a web logout when Login has filled
		// in a session ID.
		_sessionID="";

		try
		{
			try
			{
				WebTMS.resvArray webResv;
				WebTMS.ResvTable[] resv_table;
				WebTMS.AllotTable[] allot_table;
				string cancelCode;
				string cancelReason;
				Resv resv;
				DataSet oData;
				DataSet OutletDetails=new DataSet();

				// The merchant ID is parsed from its string form on each call; a non-zero status
				// is turned into an exception so the catch can clean up.
				status = _webTMS.Login("TMS", Convert.ToInt32(_merchantID), _login, _pwd, ref _sessionID);
				if (status!=0)
				{
					throw new Exception("Login Failed(" + Convert.ToString(status) + ")");
				}
				Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "WebTMS Login Success (" + Convert.ToString(_sessionID) + ")");
				// If this returns no table, the TMS login and inbound import are skipped but the
				// outbound queue is still processed under the web session.
				OutletDetails=SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_GetWebBookingOutlet");
				if (OutletDetails.Tables.Count>0)
				{
					// The TMS session ID comes back by ref into the local tmsSessionID, which the
					// catch block uses for logout.
					status = Convert.ToInt32(TMSSvc.Login(_tmsLogin,_tmsPwd,ref tmsSessionID));
					if (status!=0)
					{
						throw new Exception("TMSSvc.Login Failed(" + Convert.ToString(status) + ")");
					}
					Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "TMS Login Success (" + Convert.ToString(tmsSessionID) + ")");

					// Each outlet gets exactly one GetRecord per run, so a backlog of several
					// records at one outlet is drained one per tick.
					for (int ODLoopIndex = 0; ODLoopIndex < OutletDetails.Tables[0].Rows.Count; ODLoopIndex++)
					{
						string vOutletCode;

						vOutletCode=OutletDetails.Tables[0].Rows[ODLoopIndex]["OutletCode"].ToString();
						// These outputs are reset per outlet so a record's data from the previous
						// outlet cannot be reused here.
						webResv=null;
						resv_table=null;
						allot_table=null;
						cancelCode=null;
						cancelReason=null;
						resv = new Resv();
						ResvTable[] rt=null;
						AllotTable[] at=null;

						Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> GetRecord(_sessionID=" + _sessionID + ", outletCode=" + vOutletCode + ")");
						// GetRecord returns a status code and fills the ref arguments; a recID
						// greater than zero means a record was handed out.
						status = _webTMS.GetRecord(_sessionID, "TMS", Convert.ToInt32(_merchantID), vOutletCode, ref recID, ref eType, ref webResv, ref resv_table, ref cancelCode, ref cancelReason, ref resvDate, ref allot_table);
						Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> GetRecord return " + Convert.ToString(status) + " with recID = " + recID.ToString());

						// SetRecord below runs whenever a record was handed out, even if
						// GetRecord's status was non-zero and no TMS call was made.
						if (recID > 0)
						{
							// Fields start as null so that anything missing from the web data logs
							// as "null" and can be filled from the database in the resv_update
							// case.
							resv.accountNo=null;
							resv.contactPhone=null;
							resv.email=null;
							resv.firstName=null;
							resv.lastName=null;
							resv.outletCode=null;
							resv.remark=null;
							resv.reserveType=null;
							resv.salutation=null;
							resv.webReserveNo=null;
							resv.webResvID=null;
							resv.reserveCode=null;

							if (webResv!=null)
							{
								resv.accountNo=webResv.accountNo;
								resv.contactPhone=webResv.contactPhone;
								resv.email=webResv.email;
								resv.firstName=webResv.firstName;
								resv.lastName=webResv.lastName;
								resv.outletCode=webResv.outletCode;
								resv.remark=webResv.remark;
								try
								{
									// The child count is parsed from the remark: "... No. of
									// children: 3 ..." first matches "No. of children: 3", then
									// the digit pattern yields "3", giving 3; with no such phrase
									// the match value is "" and the count is 0.
									System.Text.RegularExpressions.Regex regChildren = new System.Text.RegularExpressions.Regex(@"\d{1,}");
									string childString = regChildren.Match(new System.Text.RegularExpressions.Regex(@"No. of children: \d{1,}").Match(webResv.remark).Groups[0].Value).Groups[0].Value;
									resv.noOfChildren = childString == "" ? Convert.ToInt16("0") : Convert.ToInt16(childString);
								}
								catch(Exception)
								{
									Log.WriteLog(Log.Type.DEBUG, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> Remark is Null " );
								}

								resv.reserveDate=webResv.reserveDate;
								resv.reserveTime=webResv.reserveTime;
								resv.reserveType=webResv.reserveType;
								resv.salutation=webResv.salutation;
								resv.webReserveNo=webResv.webReserveNo;
								// The web ID is kept as a string here and parsed back with
								// Convert.ToInt32 in the switch below.
								resv.webResvID=Convert.ToString(webResv.webResvID);
								resv.reserveCode=webResv.reserveCode;
								resv.arrivalStatus = Convert.ToInt16(webResv.arrivalStatus);
							}

							if ((resv_table!=null) && (resv_table.Length>0))
							{
								// Web table rows are copied into the local ResvTable type that
								// TMSSvc takes; the Int16 conversions throw on out-of-range
								// values, which aborts the run.
								rt=new ResvTable[resv_table.Length];
								for (int ofloop=0; ofloop<resv_table.Length; ofloop++)
								{
									rt[ofloop] = new ResvTable();
									rt[ofloop].occupiedCover=Convert.ToInt16(resv_table[ofloop].occupiedCover);
									rt[ofloop].reserveCover=Convert.ToInt16(resv_table[ofloop].reserveCover);
									rt[ofloop].webResvID=Convert.ToString(resv_table[ofloop].webResvID);
									rt[ofloop].sectionID=Convert.ToInt16(resv_table[ofloop].sectionID);
								}
							}

							if ((allot_table!=null) && (allot_table.Length>0))
							{
								// Allotment rows are copied the same way into the local AllotTable
								// type used by ChangeAllotment.
								at=new AllotTable[allot_table.Length];
								for (int ofloop=0; ofloop<allot_table.Length; ofloop++)
								{
									at[ofloop]=new AllotTable();
									at[ofloop].allotmentType=allot_table[ofloop].allotmentType;
									at[ofloop].mpTime=allot_table[ofloop].mpTime;
									at[ofloop].outletCode=allot_table[ofloop].outletCode;
									at[ofloop].remainAllotment=allot_table[ofloop].remainAllotment;
									at[ofloop].tableCover=allot_table[ofloop].tableCover;
								}
							}

							#region Generate data For logFile

							// Builds one semicolon-separated debug line describing the whole
							// record, including each table and allotment row numbered from 1.
							temp="recID=" + Convert.ToString(recID);
							temp=temp + ";type=" + eType;
							temp=temp + ";resv.outletCode=" + (resv.outletCode==null ? "null" : resv.outletCode);
							temp=temp + ";resv.resvDate=" + Convert.ToString(resv.reserveDate);
							temp=temp + ";resv.reserveTime=" + Convert.ToString(resv.reserveTime);
							temp=temp + ";resv.reserveType=" + (resv.reserveType==null ? "null" : resv.reserveType);
							temp=temp + ";resv.WebResvID=" + (resv.webResvID==null ? "null" : resv.webResvID);
							temp=temp + ";resv.WebReserveNo=" + (resv.webReserveNo==null ? "null" : resv.webReserveNo);
							temp=temp + ";resv.salutation=" + (resv.salutation==null ? "null" : resv.salutation);
							temp=temp + ";resv.firstName=" + (resv.firstName==null ? "null" : resv.firstName);
							temp=temp + ";resv.lastName=" + (resv.lastName==null ? "null" : resv.lastName);
							// Only the first four characters of the phone are logged: "91234567"
							// logs as "9123XXXXXXX", and "12" as "12XXXXXXX".
							temp=temp + ";resv.contactPhone=" + (resv.contactPhone==null || resv.contactPhone=="" ? "null" : resv.contactPhone.Substring(0, System.Math.Min(4, resv.contactPhone.Length)) + "XXXXXXX");
							temp=temp + ";resv.fax=" + (resv.fax==null ? "null" : resv.fax);
							temp=temp + ";resv.email=" + (resv.email==null ? "null" : resv.email);
							temp=temp + ";resv.remark=" + (resv.remark==null ? "null" : resv.remark);
							temp=temp + ";resv.accountNo=" + (resv.accountNo==null ? "null" : resv.accountNo);
							temp=temp + ";resv.reserveCode=" + Convert.ToString(resv.reserveCode);

							#region ResvTable
							if ((rt!=null) && (rt.Length>0))
							{
								for (int ofloop=0; ofloop<rt.Length; ofloop++)
								{
									temp=temp + ";resvTable[" + Convert.ToString(ofloop+1) + "].webResvID=" + (rt[ofloop].webResvID==null ? "null" : rt[ofloop].webResvID);
									temp=temp + ";resvTable[" + Convert.ToString(ofloop+1) + "].occupiedCover=" + Convert.ToString(rt[ofloop].occupiedCover);
									temp=temp + ";resvTable[" + Convert.ToString(ofloop+1) + "].reserveCover=" + Convert.ToString(rt[ofloop].reserveCover);
									temp=temp + ";resvTable[" + Convert.ToString(ofloop+1) + "].sectionID=" + Convert.ToString(rt[ofloop].sectionID);
								}
							}
							else
							{
								temp = temp + ";resvTable=nothing";
							}
							#endregion
							temp=temp + ";cancelCode=" + (cancelCode==null ? "null" : cancelCode);
							temp=temp + ";cancelReason=" + (cancelReason==null ? "null" : cancelReason);

							#region AllotTable
							temp=temp + ";resvDate=" + Convert.ToString(resvDate);
							if ((at!=null) && (at.Length>0))
							{
								for (int ofloop=0; ofloop<at.Length; ofloop++)
								{
									temp=temp + ";allotTable[" + Convert.ToString(ofloop+1) + "].allotmentType=" + Convert.ToString(at[ofloop].allotmentType);
									temp=temp + ";allotTable[" + Convert.ToString(ofloop+1) + "].mpTime=" + Convert.ToString(at[ofloop].mpTime);
									temp=temp + ";allotTable[" + Convert.ToString(ofloop+1) + "].outletCode=" + (at[ofloop].outletCode==null ? "null" : Convert.ToString(at[ofloop].outletCode));
									temp=temp + ";allotTable[" + Convert.ToString(ofloop+1) + "].remainAllotment=" + Convert.ToString(at[ofloop].remainAllotment);
									temp=temp + ";allotTable[" + Convert.ToString(ofloop+1) + "].tableCover=" + Convert.ToString(at[ofloop].tableCover);
								}
							}
							else
							{
								temp = temp + ";allotTable=nothing";
							}
							#endregion
							Log.WriteLog(Log.Type.DEBUG, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> Data From GetRecord :: " + Convert.ToString(temp));
							#endregion
							if(status==0)
							{
								// vStatus becomes the status reported back through SetRecord;
								// webResvID and accountNo are reported with it.
								switch(eType)
								{
									case "resv_new":
										oData=new DataSet();
										webResvID=Convert.ToInt32(resv.webResvID);
										// If this web reservation already exists locally, success
										// is reported with the stored account number instead of
										// creating it a second time.
										oData=SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_GetResvByWebResvID", webResvID);
										vStatus=-1;
										if (oData.Tables.Count>0 && oData.Tables[0].Rows.Count>0)
										{
											vStatus=0;
											accountNo=oData.Tables[0].Rows[0]["DYAccountNo"].ToString();
											// This stored account value is reported back as an
											// empty string.
											if (accountNo=="99999999")
											{
												accountNo="";
											}
										}
										if(vStatus==-1)
										{
											// CreateResv returns its status and fills resvNo and
											// accountNo by ref; the account number then goes into
											// SetRecord.
											vStatus=Convert.ToInt32(TMSSvc.CreateResv(tmsSessionID, resv, rt, ref resvNo, ref accountNo));
										}
										break;
									case "resv_update":
										oData=new DataSet();
										webResvID=Convert.ToInt32(resv.webResvID);
										accountNo="";
										// Looks up the active local row for this web ID to fill in
										// what the web update left out.
										oData=SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), CommandType.Text, "Select * From tbl_Reservation Where RowStatus='A' And WebResvID=" + webResvID.ToString());
										if (oData.Tables.Count>0 && oData.Tables[0].Rows.Count>0)
										{
											DataRow resvRow=oData.Tables[0].Rows[0];
											// Fill rules: reserveDate and reserveType are always
											// taken from the database, reserveTime only when the
											// web value is DateTime.MinValue, the other web fields
											// only when null, and the name, contact and phone
											// extras always from the database.
											if (resv.outletCode==null)
											{
												resv.outletCode=vOutletCode;
											}
											resv.reserveDate=Convert.ToDateTime(resvRow["ReserveDate"].ToString());
											if (resv.reserveTime==DateTime.MinValue)
											{
												resv.reserveTime=Convert.ToDateTime(resvRow["ReserveTime"].ToString());
											}
											resv.reserveType=resvRow["ReserveType"].ToString();
											if (resv.salutation==null)
											{
												resv.salutation=resvRow["DYSalutation"].ToString();
											}
											if (resv.firstName==null)
											{
												resv.firstName=resvRow["DYFirstName"].ToString();
											}
											if (resv.lastName==null)
											{
												resv.lastName=resvRow["DYLastName"].ToString();
											}
											if (resv.contactPhone==null)
											{
												resv.contactPhone=resvRow["ContactPhone"].ToString();
											}
											if (resv.email==null)
											{
												resv.email=resvRow["Email"].ToString();
											}
											if (resv.remark==null)
											{
												resv.remark="";
											}
											if (resv.accountNo==null)
											{
												resv.accountNo=resvRow["DYAccountNo"].ToString();
											}
											resv.chineseName=resvRow["DYChineseName"].ToString();
											resv.contactPerson=resvRow["ContactPerson"].ToString();
											resv.phoneMobile=resvRow["DYTelMobile"].ToString();
											resv.phoneBusiness=resvRow["DYTelBiz"].ToString();
											resv.phoneHome=resvRow["DYTelHome"].ToString();
											// Only a stored value equal to "YES" turns the flag
											// on; NULL or any other text leaves it false.
											if (resvRow.IsNull("ReceiveSMS"))
											{
												resv.receiveSMS=false;
											}
											else
											{
												resv.receiveSMS=resvRow["ReceiveSMS"].Equals("YES");
											}
											if (resvRow.IsNull("ReceiveEmail"))
											{
												resv.receiveEmail=false;
											}
											else
											{
												resv.receiveEmail=resvRow["ReceiveEmail"].Equals("YES");
											}
											resv.fax=resvRow["DYFax"].ToString();
											// When the web sent no table rows, a single row is
											// built carrying the stored ReserveCover so UpdateResv
											// still gets a cover count.
											if (rt==null)
											{
												rt=new ResvTable[1];
												rt[0]=new ResvTable();
												rt[0].webResvID=resv.webResvID;
												rt[0].reserveCover=Convert.ToInt16(resvRow["ReserveCover"]);
											}
										}
										// UpdateResv is called even when no local row was found,
										// in which case only the web data is sent.
										vStatus=Convert.ToInt32(TMSSvc.UpdateResv(tmsSessionID, resv.webResvID, resv, rt));
										break;
									case "resv_delete":
										webResvID=Convert.ToInt32(resv.webResvID);
										accountNo="";
										// Cancellation passes the web-supplied cancel code and
										// reason straight through.
										vStatus=Convert.ToInt32(TMSSvc.CancelResv(tmsSessionID, resv.webResvID, cancelCode, cancelReason));
										break;
									case "allotment_new":
									case "allotment_update":
										// Allotment records have no reservation, so SetRecord gets
										// 0 and an empty account; new and update pass true to
										// ChangeAllotment, delete passes false.
										webResvID=0;
										accountNo="";
										vStatus=Convert.ToInt32(TMSSvc.ChangeAllotment(tmsSessionID, resvDate, at, true));
										break;
									case "allotment_delete":
										webResvID=0;
										accountNo="";
										vStatus=Convert.ToInt32(TMSSvc.ChangeAllotment(tmsSessionID, resvDate, at, false));
										break;
									default:
										vStatus = 1;			// Invalid Type detected
										break;
								}
							}

							temp="SetRecord(_sessionID=" + _sessionID + ", recID=" + Convert.ToString(recID) + ", type=" + eType + ", status=" + Convert.ToString(vStatus) + ", webResvID=" + Convert.ToString(webResvID) + ", accountNo=" + accountNo + ")";
							Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> " + Convert.ToString(temp));
							// The outcome is sent as text; the final argument is always an empty
							// string.
							status = _webTMS.SetRecord(_sessionID, "TMS", recID, eType, Convert.ToString(vStatus), webResvID, accountNo, "");
							Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> " + Convert.ToString("SetRecord return " + status.ToString()));
						}
					}

					Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "TMSSvc.Logout(" + Convert.ToString(tmsSessionID) + ")");
					// The TMS session is closed before the outbound phase, which uses only the web
					// session.
					status = Convert.ToInt32(TMSSvc.Logout(tmsSessionID));
					if (status!=0)
					{
						throw new Exception("TMSSvc.Logout Failed(" + Convert.ToString(status) + ")");
					}
				}

				// Outbound phase: each queued row names a source table, key field, key value,
				// outlet, update type, retry count and WebUpdateID.
				DataSet NextResvInfo = SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_GetResvInfo", _retryTime);
				if (NextResvInfo.Tables.Count>0)
				{
					Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> No. of Update need to send back to web TMS = " + NextResvInfo.Tables[0].Rows.Count.ToString());

					for (int ri = 0; ri < NextResvInfo.Tables[0].Rows.Count; ri++)
					{
						DataSet ResvInfo=new DataSet();
						// Resolves the queued OutletID to the outlet code that the web calls
						// expect.
						ResvInfo = SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), CommandType.Text, "Select * From tbl_Outlet Where RowStatus='A' And OutletID=@OutletID", new SqlParameter("@OutletID", NextResvInfo.Tables[0].Rows[ri]["OutletID"]));
						string strTableName = NextResvInfo.Tables[0].Rows[ri]["TableName"].ToString();
						string strFieldName = NextResvInfo.Tables[0].Rows[ri]["FieldName"].ToString();
						string strFieldID = NextResvInfo.Tables[0].Rows[ri]["FieldID"].ToString();
						string strOutletCode = ResvInfo.Tables[0].Rows[0]["OutletCode"].ToString();
						int strTRetryTime = Convert.ToInt32(NextResvInfo.Tables[0].Rows[ri]["RetryTime"].ToString());
						string strType = NextResvInfo.Tables[0].Rows[ri]["Type"].ToString();
						webUpdateID = Convert.ToInt32(NextResvInfo.Tables[0].Rows[ri]["WebUpdateID"].ToString());
						string camType = strType;

						DataSet dSet=new DataSet();
						// The table and field names come from the queue row and are placed into
						// the SQL text; only the key value is passed as a parameter.
						dSet = SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), CommandType.Text, "Select * From " + strTableName + " Where " + strFieldName + " = @FieldID", new SqlParameter("@FieldID", strFieldID));

						if (dSet.Tables.Count>0)
						{
							// The web reservation ID is read from the first row returned.
							webResvID = Convert.ToInt32(dSet.Tables[0].Rows[0]["WebResvID"].ToString());
							// A cancellation is only sent when the local row has RowStatus "X";
							// otherwise no call is made and status keeps the value left by the
							// previous call, which then decides the outcome below.
							if (strType == "resv_cancel" )
							{
								Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "prepare " + camType + " for WebResvID=" + Convert.ToString(webResvID));
								if (dSet.Tables[0].Rows[0]["RowStatus"].ToString() == "X")
								{
									status=_webTMS.CancelResv(_sessionID, "TMS", webResvID, Convert.ToInt32(_merchantID), strOutletCode);
								}
							}
							else  if (strType == "mark_arrival")
							{
								// Arrival sync applies to rows with RowStatus "A" or "C": a NULL
								// ArrivalTime sends status 0 and is logged as unmark_arrival, any
								// arrival time sends 1; other row statuses are marked successful
								// without a web call.
								if(dSet.Tables[0].Rows[0]["RowStatus"].ToString() == "A" || dSet.Tables[0].Rows[0]["RowStatus"].ToString() == "C")
								{
									if (dSet.Tables[0].Rows[0]["ArrivalTime"] == System.DBNull.Value)
									{
										camType = "unmark_arrival";
										Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "prepare " + camType + " for WebResvID=" + Convert.ToString(webResvID));
										status = _webTMS.SetResvStatus(_sessionID, "TMS", webResvID, Convert.ToInt32(_merchantID), strOutletCode, Convert.ToInt32(0));
									}
									else
									{
										Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "prepare " + camType + " for WebResvID=" + Convert.ToString(webResvID));
										status = _webTMS.SetResvStatus(_sessionID, "TMS", webResvID, Convert.ToInt32(_merchantID), strOutletCode, Convert.ToInt32(1));
									}
								}
								else
								{
									status = 0;
								}
							}
							// Retry bookkeeping: with _retryTime 3, a row whose RetryTime is 1
							// gives 2 < 3 and is marked 'R' for another try, while RetryTime 2
							// gives 3 < 3 false and is marked 'F'; a zero status marks 'S'.
							if (status!=0)
							{
								if (strTRetryTime + 1 < _retryTime)
								{
									SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_UpdateResvInfo", webUpdateID, 'R');
									Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", camType + " with WebResvID = " + Convert.ToString(webResvID) + " Failed(" + Convert.ToString(status) + ") and will be Retried (" + strTRetryTime.ToString() + ")!");
								}
								else
								{
									SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_UpdateResvInfo", webUpdateID, 'F');
									Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", camType + " with WebResvID = " + Convert.ToString(webResvID) + " Failed!(" + Convert.ToString(status) + ")");
								}
							}
							else
							{
								SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_UpdateResvInfo", webUpdateID, 'S');
								Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", camType + " with WebResvID = " + Convert.ToString(webResvID) + " Success!");
							}
						}
					}
				}

				// A failed web logout is thrown so that the catch tries the logout again.
				status = _webTMS.Logout(_sessionID, "TMS");
				if (status!=0)
				{
					throw new Exception("Logout Failed(" + Convert.ToString(status) + ")");
				}
				Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "WebTMS WebServiceServer.Logout(" + Convert.ToString(_sessionID) + ") Success");
			}
			catch(Exception e)
			{
				// Cleanup logs out whichever sessions hold an ID; its own failures are logged
				// inside the nested try so nothing escapes into the timer thread.
				try
				{
					Log.WriteLog(Log.Type.ERROR, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(e.Message.ToString()));
					if ((tmsSessionID!=null) && (tmsSessionID!=""))
					{
						TMSSvc.Logout(tmsSessionID);
						Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "TMSSvc.Logout(" + Convert.ToString(tmsSessionID) + ")");
					}
					if ((_sessionID!=null) && (_sessionID!=""))
					{
						_webTMS.Logout(_sessionID, "TMS");
						Log.WriteLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "WebTMS WebServiceServer.Logout(" + Convert.ToString(_sessionID) + ")");
					}
				}
				catch(Exception ee)
				{
					Log.WriteLog(Log.Type.ERROR, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ee.Message.ToString()));
				}
			}
		}
		finally
		{
			// Re-arms the timer whether the run succeeded or not; the next run disables it again
			// on entry.
			_webTranEnquiry.Change(_loopPeriod, _loopPeriod);
		}
	}
	/// <summary>
	/// One allotment run: TMS login, then for each day from today over _allotMentDateRange days and
	/// each booking outlet, a GetWebAllotMent call that receives the web credentials and timeouts,
	/// then TMS logout. Per-call statuses are only logged; an exception ends the run, and the catch
	/// logs out the TMS session if one was opened.
	/// </summary>
	private void GetWebAllotMentThread(object stateInfo)
	{
		_getWebAllotMent.Change(-1, -1);
		int status;
		string temp = "";
		// This clears the static session ID shared with the enquiry callback; in this method it
		// appears only in log text.
		_sessionID="";
		try
		{
			try
			{
				DataSet OutletDetails = new DataSet();
				DateTime dtWebDate;
				OutletDetails = SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_GetWebBookingOutlet");
				if (OutletDetails.Tables.Count > 0)
				{
					// The TMS session ID comes back by ref into temp, which the logout and the
					// catch block use.
					status = Convert.ToInt32(TMSSvcAlm.Login(_tmsLogin, _tmsPwd, ref temp));
					if (status != 0)
					{
						throw new Exception("TMSSvcAlm.Login Failed(" + Convert.ToString(status) + ")");
					}
					Log.WriteAllotMentLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "TMS Login Success (" + Convert.ToString(temp) + ")");
					// With a range of 3 the dates are today, tomorrow and the day after, each at
					// midnight; a range of zero or less makes no GetWebAllotMent calls but still
					// logs in and out.
					for (int i = 0; i < _allotMentDateRange; i++)
					{
						DateTime dtNow = DateTime.Now;
						DateTime dateDate = dtNow.Date;

						dtWebDate = dateDate.AddDays((double)i);
						for (int od = 0; od < OutletDetails.Tables[0].Rows.Count; od++)
						{
							string vOutletCode;
							vOutletCode = OutletDetails.Tables[0].Rows[od]["OutletCode"].ToString();
							Log.WriteAllotMentLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> GetAllotMentRecord(WebDate=" + dtWebDate + ", outletCode=" + vOutletCode + ")");
							// A non-zero result is logged and the loop continues with the next
							// outlet.
							status = (int)TMSSvcAlm.GetWebAllotMent(dtWebDate, _merchantID, vOutletCode, _url, _login, _pwd, _ConnectTimeout, _SendTimeout, _ReceiveTimeout);
							Log.WriteAllotMentLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "<<" + _sessionID.ToString() + ">> GetAllotMentRecord return " + Convert.ToString(status));
						}
					}
					Log.WriteAllotMentLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "TMSSvcAlm.Logout(" + Convert.ToString(temp) + ")");
					// A failed logout is thrown so the catch block tries it once more.
					status = Convert.ToInt32(TMSSvcAlm.Logout(temp));
					if (status != 0)
					{
						throw new Exception("TMSSvc.Logout Failed(" + Convert.ToString(status) + ")");
					}
				}
			}
			catch (Exception e)
			{
				try
				{
					Log.WriteAllotMentLog(Log.Type.ERROR, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(e.Message.ToString()));
					if ((temp != null) && (temp != ""))
					{
						TMSSvcAlm.Logout(temp);
						Log.WriteAllotMentLog(Log.Type.PROCESS, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "TMSSvcAlm.Logout(" + Convert.ToString(temp) + ")");
					}
				}
				catch (Exception ee)
				{
					Log.WriteAllotMentLog(Log.Type.ERROR, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ee.Message.ToString()));
				}
			}
		}
		finally
		{
			// Next run follows one full allotment period after this one ends.
			_getWebAllotMent.Change(_loopPeriodAllotMent, _loopPeriodAllotMent);
		}
	}
	/// <summary>
	/// One set-reservation-time run: for every booking outlet, TMSSvcSRT.SetWebResvTimeThread is
	/// called with the web URL and credentials. No login happens in this callback, and errors go to
	/// the main log.
	/// </summary>
	private void SetWebResvTimeThread(object stateInfo)
	{
		_webSetResvTime.Change(-1, -1);
		// temp stays an empty string and is passed as the first argument of every call.
		string temp = "";
		try
		{
			try
			{
				DataSet OutletDetails = new DataSet();
				OutletDetails = SqlHelper.ExecuteDataset(DBServer.GetConnectionString(), "sp_WebTMS_GetWebBookingOutlet");
				if (OutletDetails.Tables.Count > 0)
				{
					// The try wraps the whole loop, so an exception at one outlet skips the
					// remaining outlets until the next run.
					for (int od = 0; od < OutletDetails.Tables[0].Rows.Count; od++)
					{
						string vOutletCode;
						vOutletCode = OutletDetails.Tables[0].Rows[od]["OutletCode"].ToString();
						TMSSvcSRT.SetWebResvTimeThread(temp, _merchantID, vOutletCode, _url, _login, _pwd);
					}
				}
			}
			catch (Exception e)
			{
				try
				{
					Log.WriteLog(Log.Type.ERROR, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(e.Message.ToString()));
				}
				catch (Exception ee)
				{
					Log.WriteLog(Log.Type.ERROR, "[" + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + System.Reflection.MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ee.Message.ToString()));
				}
			}
		}
		finally
		{
			// Next run follows 30000 after this one ends, independent of the enquiry period.
			_webSetResvTime.Change(_loopPeriodSetResvTime, _loopPeriodSetResvTime);
		}
	}
}
