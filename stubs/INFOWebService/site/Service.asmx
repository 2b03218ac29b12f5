<%@ WebService Language="C#" Class="INFOWebService.Service" %>
// Stand-in for the INFO system's web service (Service.asmx): GetItemDetails answers the item rows of reservation GUIDs from App_Data/items.xml once the list's checksum matches.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Text;
using System.Web.Services;

namespace INFOWebService
{
    [WebService(Namespace = "http://quameza.com/infowebservices/")]
    public class Service : WebService
    {
        // The list's last element is the checksum of the others joined by ",".
        [WebMethod]
        public string GetItemDetails(string[] resvGUIDList, ref DataSet dsData)
        {
            dsData = null;
            if (resvGUIDList == null || resvGUIDList.Length < 2)
                return "No reservation GUID is given";
            int n = resvGUIDList.Length - 1;
            string body = string.Join(",", resvGUIDList, 0, n);
            if (CheckSumXor(body, ConfigurationManager.AppSettings["ChecksumKey"]) != resvGUIDList[n])
                return "Checksum mismatch: the reservation GUID list is refused";

            DataSet all = new DataSet();
            all.ReadXml(Server.MapPath("~/App_Data/items.xml"));
            var guids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < n; i++) guids.Add(resvGUIDList[i].Trim());
            DataTable items = all.Tables[0].Clone();
            foreach (DataRow row in all.Tables[0].Rows)
                if (guids.Contains((string)row[0])) items.ImportRow(row);
            if (items.Rows.Count == 0)
                return "No item is found for the reservation GUID(s): " + body;
            dsData = new DataSet("ItemDetails");
            dsData.Tables.Add(items);
            return "";
        }

        // The same XOR as the client: the key's UTF-16 bytes are folded over the body's, block by block.
        static string CheckSumXor(string body, string key)
        {
            byte[] b = Encoding.Unicode.GetBytes(body);
            byte[] k = Encoding.Unicode.GetBytes(key ?? "");
            if (b.Length == 0 || k.Length == 0) return null;
            for (int pos = 0; ; pos += k.Length)
                for (int i = 0; i < k.Length; i++)
                {
                    k[i] = (byte)(b[pos + i] ^ k[i]);
                    if (pos + i >= b.Length - 1) return BitConverter.ToString(k).Replace("-", "");
                }
        }
    }
}
