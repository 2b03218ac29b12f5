using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

// The test classes call the hosted site one after another, so the first request to WebTMSServices.asmx comes alone.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

/// <summary>SOAP calls to the site that 001_part/start.sh hosts, and the folders it deploys.</summary>
static class Host
{
    public const string Site = "http://127.0.0.1:8780/WebTMS/";
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";

    /// <summary>Calls method with (name, value) pairs as its arguments; gives its Response element.</summary>
    public static XElement Call(string asmx, string ns, string method, params object[] args)
    {
        XNamespace n = ns;
        XElement request = new XElement(n + method);
        for (int i = 0; i < args.Length; i += 2)
        {
            request.Add(new XElement(n + (string)args[i], args[i + 1]));
        }
        using (WebClient client = new WebClient())
        {
            client.Encoding = Encoding.UTF8;
            client.Headers["Content-Type"] = "text/xml; charset=utf-8";
            client.Headers["SOAPAction"] = "\"" + ns + method + "\"";
            string reply = client.UploadString(Site + asmx, new XElement(Soap + "Envelope", new XElement(Soap + "Body", request)).ToString());
            return XDocument.Parse(reply).Root.Element(Soap + "Body").Element(n + (method + "Response"));
        }
    }

    /// <summary>The rows of a DataSet the response carries, or null when the method gave none.</summary>
    public static XElement[] Rows(XElement response)
    {
        XElement gram = response.Descendants((XNamespace)"urn:schemas-microsoft-com:xml-diffgram-v1" + "diffgram").FirstOrDefault();
        return gram == null ? null : gram.Elements().Elements().ToArray();
    }

    /// <summary>out/webtms of the checkout: site/ and log/ as start.sh lays them out.</summary>
    public static string Root
    {
        get
        {
            DirectoryInfo d = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!Directory.Exists(Path.Combine(d.FullName, "out", "webtms")))
            {
                d = d.Parent;
            }
            return Path.Combine(d.FullName, "out", "webtms");
        }
    }

    /// <summary>A file's text, read beside the writer that holds it open; "" until it is written.</summary>
    public static string ReadShared(string path)
    {
        if (!File.Exists(path)) return "";
        using (StreamReader reader = new StreamReader(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
        {
            return reader.ReadToEnd();
        }
    }
}
