/*
 * Holds process-wide static settings shared by every request in the application domain, plus a
 * helper that writes picture bytes to disk under the site folder.
 */
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Net.Mail;

/// <summary>
/// Summary description for Global
/// </summary>
public static class Global
{
    /// <summary>
    /// Plain field behind ConnectionString; the property adds no checks, so any assignment, null
    /// included, is kept as is.
    /// </summary>
    public static string _ConnStr = "";

    public static string ConnectionString { get { return _ConnStr; } set { _ConnStr = value; } }
    public static string _ConnectionKey = "CONNECTION_KEY_PLACEHOLDER";
    public static string ConnectionKey { get { return _ConnectionKey; } set { _ConnectionKey = value; } }

    public static WebUpdateTimer _webTMSServer;
    public static WebUpdateTimer WebTMSServer { get { return _webTMSServer; } set { _webTMSServer = value; } }

    /// <summary>
    /// Saves a member's picture under the site's MemberPicture folder and returns its file name.
    /// </summary>
    public static string SaveImage(byte[] image)
    {
        // Format "N" gives 32 hex digits with no hyphens, so each call produces a fresh name and
        // earlier pictures are not overwritten in practice.
        string sFileName = System.Guid.NewGuid().ToString("N") + ".jpg";
        string sDir = System.IO.Path.Combine(HttpRuntime.AppDomainAppPath, "MemberPicture");
        // Does nothing when MemberPicture already exists, so repeated saves need no existence
        // check.
        System.IO.Directory.CreateDirectory(sDir);
        System.IO.File.WriteAllBytes(System.IO.Path.Combine(sDir, sFileName), image);
        return sFileName;
    }

}
