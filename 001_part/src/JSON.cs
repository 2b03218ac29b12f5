/*
 * Turns JSON text into a Member and normalizes its fields. Empty string properties become a single
 * space. String date fields are parsed into DateTime fields, some with a type flag. A Base64
 * picture is passed to Global.SaveImage, and a missing cancel code gets a default. Any exception
 * is logged, and the method returns whatever member holds at that point: null if deserialization
 * threw or produced null, or a partly normalized object if a later step threw.
 */
using System;
using System.Reflection;
using System.Web;
using Newtonsoft.Json;

public static class JSON
{
	
    public static Member Json2Member(string jsonText)
    {
        Member member = null;
        try
        {
            member = (Member)JsonConvert.DeserializeObject(jsonText, typeof(Member));

            //将 member 中为 '' 的资料设置为 ' '
            Type type = member.GetType();
            System.Reflection.PropertyInfo[] pi = type.GetProperties();
            foreach (System.Reflection.PropertyInfo p in pi)
            {
                // Only properties whose type name is String are touched, and null values stay
                // null, so the later null checks on the Str date fields still work; for example ""
                // becomes " " while null is left as null.
                if (p.PropertyType.Name == "String" && p.GetValue(member, null) != null && p.GetValue(member, null).ToString() == "")
                {
                    p.SetValue(member, " ", null);

                }
            }

            // A missing date or "0000-00-00" maps to 1900-01-01 with type 0, and a real date is
            // parsed with type 7; an unparseable string makes Convert.ToDateTime throw
            // FormatException, which ends in the catch below.
            if (member.StrDateOfBirth == null || member.StrDateOfBirth == "0000-00-00")
            {
                member.DateOfBirth = Convert.ToDateTime("1900-01-01");
                member.DateOfBirthType = 0;
            }
            else
            {
                member.DateOfBirth = Convert.ToDateTime(member.StrDateOfBirth);
                member.DateOfBirthType = 7;
            }

            if (member.StrAnniversaryDate == null || member.StrAnniversaryDate == "0000-00-00")
            {
                member.AnniversaryDate = Convert.ToDateTime("1900-01-01");
                member.AnniversaryDateType = 0;
            }
            else
            {
                // If AnniversaryDateType already arrived as 7, the deserialized AnniversaryDate is
                // kept and StrAnniversaryDate is not parsed.
                if (member.AnniversaryDateType != 7)
                {
                    member.AnniversaryDate = Convert.ToDateTime(member.StrAnniversaryDate);
                    member.AnniversaryDateType = 7;
                }
            }

            // The expiry date carries no type flag, so only the date itself is set.
            if (member.StrGMExpiryDate == null || member.StrGMExpiryDate == "0000-00-00")
            {
                member.GMExpiryDate = Convert.ToDateTime("1900-01-01");
            }
            else
            {
                member.GMExpiryDate = Convert.ToDateTime(member.StrGMExpiryDate);
            }


            if (member.Base64MemberPicture != null)
            {
                // Malformed Base64 throws here, and the catch then skips the cancel-code default
                // below.
                member.MemberPicture = Global.SaveImage(Convert.FromBase64String(member.Base64MemberPicture));
            }

            if (member.fcancelCode == null)
            {
                member.fcancelCode = "S201";//未取消
            }
        }
        catch (Exception ex)
        {
            // The tag is built as "[Type-Method]", giving "[JSON-Json2Member]" here.
            Log.WriteLog(Log.Type.Error, "[" + MethodBase.GetCurrentMethod().DeclaringType.Name + "-" + MethodBase.GetCurrentMethod().Name + "]", "Exception: " + Convert.ToString(ex.Message.ToString()));
        }

        return member;
    }
}
