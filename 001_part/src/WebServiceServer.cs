/*
 * Calls a remote member service over HTTP GET. The constructor opens the application's
 * configuration, and Login reads a session ID from its AppSettings. GetRecord and SetRecord build
 * a query string from paired key and value arrays, append it to Url, and read the UTF-8 response
 * body. Each then runs the body through JSON.Json2Member to get the error code and record fields.
 * Url has to be set before either call, since every request address starts with it.
 */
using System.Configuration;
using System.Web.Configuration;
using System.Text;
using System.IO;
using System.Net;
using System.Web;

public class WebServiceServer
{
    /// <summary>
    /// Server URL
    /// </summary>
    private string _sUrl;

    /// <summary>
    /// Proxy setting for server URL
    /// </summary>
    private System.Net.WebProxy _Proxy;

    /// <summary>
    /// Server configuration file
    /// </summary>
    private Configuration _config;

    public WebServiceServer()
    {
        // Opens the web.config of the running application by its virtual path; Login reads its
        // settings from this object.
        _config = WebConfigurationManager.OpenWebConfiguration(HttpRuntime.AppDomainAppVirtualPath);
    }

    public int Login(string sftype,
                     string merchantID,
                     string slogin,
                     string pwd,
                     out string sessionID)
    {
        // The settings indexer returns null when the "SessionID" key is absent, so reading Value
        // then throws NullReferenceException.
        sessionID = _config.AppSettings.Settings["SessionID"].Value;
        return 0;
    }

    public int Logout(string sessionID,
                      string sftype)
    {
        return 0;
    }

    public int GetRecord(string sessionID,
                         string sftype,
                         string merchantID,
                         out string swebmemID,
                         out string stype,
                         out string sjsonText,
                         out string sCancelCode,
                         out string sCancelReason)
    {
        int errCode = -1;

        // Keys and values are paired by index, so both arrays must keep the same length and order;
        // the result looks like interfaces=gtms&sessionID=S1&MerchantID=M1.
        string[] sKeyArray = { "interfaces", "sessionID", "MerchantID" };
        string[] sValueArray = { "gtms", sessionID, merchantID };

        //To concat the url
        StringBuilder argString = new StringBuilder(sKeyArray[0] + "=" + sValueArray[0]);

        for (int i = 1; i < sKeyArray.Length; i++)
        {
            argString.Append("&" + sKeyArray[i] + "=" + sValueArray[i]);
        }

        // The query is joined with "/?", so a Url that already ends in "/" produces a double slash
        // before the query.
        string url = _sUrl + "/?" + argString;
        HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);

        request.Method = "get";

        // GetResponse throws WebException on network failure or an error status; it is not caught
        // here, so it reaches the caller.
        HttpWebResponse response = (HttpWebResponse)request.GetResponse();
        StreamReader readerPost = new StreamReader(response.GetResponseStream(), Encoding.UTF8);

        sjsonText = readerPost.ReadToEnd();
        readerPost.Close();

        Member member = null;
        member = JSON.Json2Member(sjsonText);

        // Every out parameter must be assigned on all paths, so defaults are set first; if
        // Json2Member returns null, the caller gets -1, null strings and an empty web member ID.
        stype = null;
        sCancelCode = null;
        sCancelReason = null;
        swebmemID = "";
        if (member != null)
        {
            stype = member.fType;
            sCancelCode = member.fcancelCode;
            sCancelReason = member.fcancelReason;
            swebmemID = member.fWebMemID;
            // The returned code comes from ferrCode in the response body, not from the HTTP
            // status.
            errCode = member.ferrCode;
        }

        return errCode;
    }

    public int SetRecord(string sessionID,
                         string sftype,
                         string merchantID,
                         string swebmemID,
                         string stype,
                         int istatus)
    {
        int errCode = -1;

        string[] sKey = { "interfaces", "sessionID", "MerchantID", "webmemID", "type", "status" };
        // The same index pairing as in GetRecord, with istatus sent as its decimal string.
        string[] svalue = { "stms", sessionID, merchantID, swebmemID, stype, istatus.ToString() };

        //To concat the url
        StringBuilder argString = new StringBuilder(sKey[0] + "=" + svalue[0]);

        for (int i = 1; i < sKey.Length; i++)
        {
            argString.Append("&" + sKey[i] + "=" + svalue[i]);
        }

        string url = _sUrl + "/?" + argString;
        HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);

        request.Method = "get";

        HttpWebResponse response = (HttpWebResponse)request.GetResponse();
        StreamReader readerPost = new StreamReader(response.GetResponseStream(), Encoding.UTF8);

        string sjsonText = readerPost.ReadToEnd();
        readerPost.Close();

        Member member = null;
        member = JSON.Json2Member(sjsonText);

        // Only the error code is read back; -1 is returned when the body yields no member.
        if (member != null)
        {
            errCode = member.ferrCode;
        }

        return errCode;
    }

    /// <summary>
    /// URL property.
    /// </summary>
    public string Url
    {
        get
        {
            return _sUrl;
        }
        set
        {
            _sUrl = value;
        }
    }

    /// <summary>
    /// Proxy setting property.
    /// </summary>
    public System.Net.WebProxy Proxy
    {
        get
        {
            return _Proxy;
        }
        set
        {
            _Proxy = value;
        }
    }

}
