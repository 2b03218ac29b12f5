/*
 * Holds one member or guest record as a flat set of properties that Newtonsoft.Json writes and
 * reads, with each JSON key set by a JsonProperty attribute rather than taken from the C# name.
 * Every property is a plain get/set over its own private field, with no validation, conversion or
 * cross-field logic, so whatever a caller or the deserializer stores comes back unchanged. Dates
 * appear twice: a string property carries the JSON value, and a DateTime twin is marked
 * JsonIgnore. Nothing here copies between the two, so callers must convert and assign each side
 * themselves. Several integer fields are also JsonIgnore and never travel through JSON.
 */
using System;
using System.Web;
using Newtonsoft.Json;
/// <summary>
/// The class has no constructor. A new instance starts with null strings, zero in every numeric
/// field and default(DateTime) in every date field. Deserialization overwrites only the keys
/// present in the JSON and leaves the rest at those defaults.
/// </summary>
public class Member
{
    /// <summary>
    /// Held as an int, so a JSON number outside the Int32 range cannot be stored here and fails
    /// during deserialization instead of wrapping around.
    /// </summary>
    int _ConsumeCnt;
    [JsonProperty(PropertyName = "ConsumeCnt")]
    public int ConsumeCnt
    {
        get { return _ConsumeCnt; }
        set { _ConsumeCnt = value; }
    }

    /// <summary>
    /// Stored as a double, so amounts are binary approximations. Summing many of them can drift by
    /// tiny fractions; for example, 0.1 + 0.2 yields 0.30000000000000004, so compare or round with
    /// care.
    /// </summary>
    double _ConsumeAmt;
    [JsonProperty(PropertyName = "ConsumeAmt")]
    public double ConsumeAmt
    {
        get { return _ConsumeAmt; }
        set { _ConsumeAmt = value; }
    }

    /// <summary>
    /// Also a double, with the same rounding behaviour as ConsumeAmt. No code here ties it to
    /// ConsumeCnt or ConsumeAmt, so any relation among the three must be kept by callers.
    /// </summary>
    double _ConsumeUnit;
    [JsonProperty(PropertyName = "ConsumeUnit")]
    public double ConsumeUnit
    {
        get { return _ConsumeUnit; }
        set { _ConsumeUnit = value; }
    }

    /// <summary>
    /// Serialized under its own C# name. A missing key leaves it null, not empty, so readers should
    /// handle both null and empty.
    /// </summary>
    string _PPCMemberNo;
    [JsonProperty(PropertyName = "PPCMemberNo")]
    public string PPCMemberNo
    {
        get { return _PPCMemberNo; }
        set { _PPCMemberNo = value; }
    }

    /// <summary>
    /// Carries the JSON key GMExpiryDate, which is the C# name of the DateTime property below. Code
    /// that builds or reads JSON by hand must use this string property's key, not the DateTime one.
    /// This class never parses the text.
    /// </summary>
    string _sGMExpiryDate;
    [JsonProperty(PropertyName = "GMExpiryDate")]
    public string StrGMExpiryDate
    {
        get { return _sGMExpiryDate; }
        set { _sGMExpiryDate = value; }
    }

    /// <summary>
    /// JsonIgnore keeps this out of JSON in both directions. After deserialization it stays
    /// default(DateTime) until a caller parses StrGMExpiryDate into it, and setting it changes
    /// nothing that gets serialized.
    /// </summary>
    DateTime _GMExpiryDate;
    [JsonIgnore]
    public DateTime GMExpiryDate
    {
        get { return _GMExpiryDate; }
        set { _GMExpiryDate = value; }
    }

    string _GMCardNo;
    [JsonProperty(PropertyName = "GMCardNo")]
    public string GMCardNo
    {
        get { return _GMCardNo; }
        set { _GMCardNo = value; }
    }

    string _GMCardType;
    [JsonProperty(PropertyName = "GMCardType")]
    public string GMCardType
    {
        get { return _GMCardType; }
        set { _GMCardType = value; }
    }

    string _GMFirstName;
    [JsonProperty(PropertyName = "GMFirstName")]
    public string GMFirstName
    {
        get { return _GMFirstName; }
        set { _GMFirstName = value; }
    }

    string _GMLastName;
    [JsonProperty(PropertyName = "GMLastName")]
    public string GMLastName
    {
        get { return _GMLastName; }
        set { _GMLastName = value; }
    }

    /// <summary>
    /// Pref16 down to Pref1 are sixteen independent string slots declared in descending order. Each
    /// has its own key, and a key absent from the input leaves that slot null without affecting the
    /// others.
    /// </summary>
    string _Pref16;
    [JsonProperty(PropertyName = "Pref16")]
    public string Pref16
    {
        get { return _Pref16; }
        set { _Pref16 = value; }
    }
    string _Pref15;
    [JsonProperty(PropertyName = "Pref15")]
    public string Pref15
    {
        get { return _Pref15; }
        set { _Pref15 = value; }
    }
    string _Pref14;
    [JsonProperty(PropertyName = "Pref14")]
    public string Pref14
    {
        get { return _Pref14; }
        set { _Pref14 = value; }
    }
    string _Pref13;
    [JsonProperty(PropertyName = "Pref13")]
    public string Pref13
    {
        get { return _Pref13; }
        set { _Pref13 = value; }
    }
    string _Pref12;
    [JsonProperty(PropertyName = "Pref12")]
    public string Pref12
    {
        get { return _Pref12; }
        set { _Pref12 = value; }
    }
    string _Pref11;
    [JsonProperty(PropertyName = "Pref11")]
    public string Pref11
    {
        get { return _Pref11; }
        set { _Pref11 = value; }
    }
    string _Pref10;
    [JsonProperty(PropertyName = "Pref10")]
    public string Pref10
    {
        get { return _Pref10; }
        set { _Pref10 = value; }
    }
    string _Pref9;
    [JsonProperty(PropertyName = "Pref9")]
    public string Pref9
    {
        get { return _Pref9; }
        set { _Pref9 = value; }
    }
    string _Pref8;
    [JsonProperty(PropertyName = "Pref8")]
    public string Pref8
    {
        get { return _Pref8; }
        set { _Pref8 = value; }
    }
    string _Pref7;
    [JsonProperty(PropertyName = "Pref7")]
    public string Pref7
    {
        get { return _Pref7; }
        set { _Pref7 = value; }
    }
    string _Pref6;
    [JsonProperty(PropertyName = "Pref6")]
    public string Pref6
    {
        get { return _Pref6; }
        set { _Pref6 = value; }
    }
    string _Pref5;
    [JsonProperty(PropertyName = "Pref5")]
    public string Pref5
    {
        get { return _Pref5; }
        set { _Pref5 = value; }
    }
    string _Pref4;
    [JsonProperty(PropertyName = "Pref4")]
    public string Pref4
    {
        get { return _Pref4; }
        set { _Pref4 = value; }
    }
    string _Pref3;
    [JsonProperty(PropertyName = "Pref3")]
    public string Pref3
    {
        get { return _Pref3; }
        set { _Pref3 = value; }
    }
    string _Pref2;
    [JsonProperty(PropertyName = "Pref2")]
    public string Pref2
    {
        get { return _Pref2; }
        set { _Pref2 = value; }
    }
    string _Pref1;
    [JsonProperty(PropertyName = "Pref1")]
    public string Pref1
    {
        get { return _Pref1; }
        set { _Pref1 = value; }
    }

    /// <summary>
    /// Marked JsonIgnore, so this id exists only in memory. A value set here is lost on a JSON
    /// round trip, and deserialized objects always start with 0.
    /// </summary>
    int _UpdateUserID;
    [JsonIgnore]
    public int UpdateUserID
    {
        get { return _UpdateUserID; }
        set { _UpdateUserID = value; }
    }

    /// <summary>
    /// DYGuestInfo5 down to DYGuestInfo1 are five separate string slots, each mapped one-to-one to
    /// a key of the same name.
    /// </summary>
    string _DYGuestInfo5;
    [JsonProperty(PropertyName = "DYGuestInfo5")]
    public string DYGuestInfo5
    {
        get { return _DYGuestInfo5; }
        set { _DYGuestInfo5 = value; }
    }

    string _DYGuestInfo4;
    [JsonProperty(PropertyName = "DYGuestInfo4")]
    public string DYGuestInfo4
    {
        get { return _DYGuestInfo4; }
        set { _DYGuestInfo4 = value; }
    }
    string _DYGuestInfo3;
    [JsonProperty(PropertyName = "DYGuestInfo3")]
    public string DYGuestInfo3
    {
        get { return _DYGuestInfo3; }
        set { _DYGuestInfo3 = value; }
    }
    string _DYGuestInfo2;
    [JsonProperty(PropertyName = "DYGuestInfo2")]
    public string DYGuestInfo2
    {
        get { return _DYGuestInfo2; }
        set { _DYGuestInfo2 = value; }
    }
    string _DYGuestInfo1;
    [JsonProperty(PropertyName = "DYGuestInfo1")]
    public string DYGuestInfo1
    {
        get { return _DYGuestInfo1; }
        set { _DYGuestInfo1 = value; }
    }

    /// <summary>
    /// A short, so only values from -32768 to 32767 fit; a JSON number beyond that range fails to
    /// deserialize. Unlike DateOfBirthType further down, this type value is serialized.
    /// </summary>
    short _AnniversaryDateType;
    [JsonProperty(PropertyName = "AnniversaryDateType")]
    public short AnniversaryDateType
    {
        get { return _AnniversaryDateType; }
        set { _AnniversaryDateType = value; }
    }

    /// <summary>
    /// Ignored by JSON like the other DateTime twins. The key AnniversaryDate belongs to
    /// StrAnniversaryDate below, so the two must be kept in step by hand.
    /// </summary>
    DateTime _AnniversaryDate;
    [JsonIgnore]
    public DateTime AnniversaryDate
    {
        get { return _AnniversaryDate; }
        set { _AnniversaryDate = value; }
    }

    /// <summary>
    /// Declared after its DateTime twin, while the expiry-date pair above is declared string first.
    /// The attribute, not the order, decides which one owns the key.
    /// </summary>
    string _sAnniversaryDate;
    [JsonProperty(PropertyName = "AnniversaryDate")]
    public string StrAnniversaryDate
    {
        get { return _sAnniversaryDate; }
        set { _sAnniversaryDate = value; }
    }



    string _SMSArrivalAlert;
    [JsonProperty(PropertyName = "SMSArrivalAlert")]
    public string SMSArrivalAlert
    {
        get { return _SMSArrivalAlert; }
        set { _SMSArrivalAlert = value; }
    }

    /// <summary>
    /// Both hierarchy ids are ints that default to 0 when their keys are absent, so 0 cannot be
    /// told apart from a missing value after deserialization.
    /// </summary>
    int _HierID;
    [JsonProperty(PropertyName = "HierID")]
    public int HierID
    {
        get { return _HierID; }
        set { _HierID = value; }
    }
    int _HierGroupID;
    [JsonProperty(PropertyName = "HierGroupID")]
    public int HierGroupID
    {
        get { return _HierGroupID; }
        set { _HierGroupID = value; }
    }

    /// <summary>
    /// Flags such as NoShow, BlackList, ReceiveEmail and ReceiveSMS are kept as free text with no
    /// conversion. Any string passes through, so code that tests them must agree with the sender on
    /// the exact representation.
    /// </summary>
    string _NoShow;
    [JsonProperty(PropertyName = "NoShow")]
    public string NoShow
    {
        get { return _NoShow; }
        set { _NoShow = value; }
    }

    string _SpouseName;
    [JsonProperty(PropertyName = "SpouseName")]
    public string SpouseName
    {
        get { return _SpouseName; }
        set { _SpouseName = value; }
    }

    string _MaritalStatus;
    [JsonProperty(PropertyName = "MaritalStatus")]
    public string MaritalStatus
    {
        get { return _MaritalStatus; }
        set { _MaritalStatus = value; }
    }


    /// <summary>
    /// Watch the crossed names: this property writes the key MemberPicture, while the C# property
    /// named MemberPicture below writes MemberPictureFile. Renaming either key, or reading by C#
    /// name instead of key, swaps the picture data with the file value.
    /// </summary>
    string _sBase64MemberPicture;
    [JsonProperty(PropertyName = "MemberPicture")]
    public string Base64MemberPicture
    {
        get { return _sBase64MemberPicture; }
        set { _sBase64MemberPicture = value; }
    }
    /// <summary>
    /// Holds whatever the MemberPictureFile key carries. Nothing here checks that it refers to
    /// anything or that it agrees with Base64MemberPicture.
    /// </summary>
    string _MemberPicture;
    [JsonProperty(PropertyName = "MemberPictureFile")]
    public string MemberPicture
    {
        get { return _MemberPicture; }
        set { _MemberPicture = value; }
    }

    string _BlackList;
    [JsonProperty(PropertyName = "BlackList")]
    public string BlackList
    {
        get { return _BlackList; }
        set { _BlackList = value; }
    }

    string _ReceiveEmail;
    [JsonProperty(PropertyName = "ReceiveEmail")]
    public string ReceiveEmail
    {
        get { return _ReceiveEmail; }
        set { _ReceiveEmail = value; }
    }

    string _DYPrefLang;
    [JsonProperty(PropertyName = "DYPrefLang")]
    public string DYPrefLang
    {
        get { return _DYPrefLang; }
        set { _DYPrefLang = value; }
    }

    string _ReceiveSMS;
    [JsonProperty(PropertyName = "ReceiveSMS")]
    public string ReceiveSMS
    {
        get { return _ReceiveSMS; }
        set { _ReceiveSMS = value; }
    }
    string _AlertMsg;
    [JsonProperty(PropertyName = "AlertMsg")]
    public string AlertMsg
    {
        get { return _AlertMsg; }
        set { _AlertMsg = value; }
    }

    /// <summary>
    /// Serialized string form of the update time. UpdateDT below is JsonIgnore and is not derived
    /// from this text.
    /// </summary>
    string _sUpdateDT;
    [JsonProperty(PropertyName = "UpdateDT")]
    public string StrUpdateDT
    {
        get { return _sUpdateDT; }
        set { _sUpdateDT = value; }
    }

    /// <summary>
    /// Not serialized; it remains default(DateTime) on a deserialized object until a caller sets
    /// it.
    /// </summary>
    DateTime _UpdateDT;
    [JsonIgnore]
    public DateTime UpdateDT
    {
        get { return _UpdateDT; }
        set { _UpdateDT = value; }
    }


    string _DYResident;
    [JsonProperty(PropertyName = "DYResident")]
    public string DYResident
    {
        get { return _DYResident; }
        set { _DYResident = value; }
    }
    /// <summary>
    /// RefNo4 down to RefNo1 are four independent string slots, declared in descending order like
    /// the other numbered groups.
    /// </summary>
    string _RefNo4;
    [JsonProperty(PropertyName = "RefNo4")]
    public string RefNo4
    {
        get { return _RefNo4; }
        set { _RefNo4 = value; }
    }
    string _RefNo3;
    [JsonProperty(PropertyName = "RefNo3")]
    public string RefNo3
    {
        get { return _RefNo3; }
        set { _RefNo3 = value; }
    }
    string _RefNo2;
    [JsonProperty(PropertyName = "RefNo2")]
    public string RefNo2
    {
        get { return _RefNo2; }
        set { _RefNo2 = value; }
    }
    string _RefNo1;
    [JsonProperty(PropertyName = "RefNo1")]
    public string RefNo1
    {
        get { return _RefNo1; }
        set { _RefNo1 = value; }
    }

    /// <summary>
    /// GTT5Value down to GTT1Value are five string slots. Each key is the property name unchanged,
    /// so renaming a property here without its attribute does not change the JSON.
    /// </summary>
    string _GTT5Value;
    [JsonProperty(PropertyName = "GTT5Value")]
    public string GTT5Value
    {
        get { return _GTT5Value; }
        set { _GTT5Value = value; }
    }
    string _GTT4Value;
    [JsonProperty(PropertyName = "GTT4Value")]
    public string GTT4Value
    {
        get { return _GTT4Value; }
        set { _GTT4Value = value; }
    }
    string _GTT3Value;
    [JsonProperty(PropertyName = "GTT3Value")]
    public string GTT3Value
    {
        get { return _GTT3Value; }
        set { _GTT3Value = value; }
    }
    string _GTT2Value;
    [JsonProperty(PropertyName = "GTT2Value")]
    public string GTT2Value
    {
        get { return _GTT2Value; }
        set { _GTT2Value = value; }
    }
    string _GTT1Value;
    [JsonProperty(PropertyName = "GTT1Value")]
    public string GTT1Value
    {
        get { return _GTT1Value; }
        set { _GTT1Value = value; }
    }

    /// <summary>
    /// DYInfo4 down to DYInfo1 are four separate string slots, each under its own key.
    /// </summary>
    string _DYInfo4;
    [JsonProperty(PropertyName = "DYInfo4")]
    public string DYInfo4
    {
        get { return _DYInfo4; }
        set { _DYInfo4 = value; }
    }
    string _DYInfo3;
    [JsonProperty(PropertyName = "DYInfo3")]
    public string DYInfo3
    {
        get { return _DYInfo3; }
        set { _DYInfo3 = value; }
    }
    string _DYInfo2;
    [JsonProperty(PropertyName = "DYInfo2")]
    public string DYInfo2
    {
        get { return _DYInfo2; }
        set { _DYInfo2 = value; }
    }
    string _DYInfo1;
    [JsonProperty(PropertyName = "DYInfo1")]
    public string DYInfo1
    {
        get { return _DYInfo1; }
        set { _DYInfo1 = value; }
    }

    string _DYNationality;
    [JsonProperty(PropertyName = "DYNationality")]
    public string DYNationality
    {
        get { return _DYNationality; }
        set { _DYNationality = value; }
    }
    /// <summary>
    /// DYAddress6 down to DYAddress1 give six address slots. There is no combined address property,
    /// so callers join or split the parts themselves.
    /// </summary>
    string _DYAddress6;
    [JsonProperty(PropertyName = "DYAddress6")]
    public string DYAddress6
    {
        get { return _DYAddress6; }
        set { _DYAddress6 = value; }
    }
    string _DYAddress5;
    [JsonProperty(PropertyName = "DYAddress5")]
    public string DYAddress5
    {
        get { return _DYAddress5; }
        set { _DYAddress5 = value; }
    }
    string _DYAddress4;
    [JsonProperty(PropertyName = "DYAddress4")]
    public string DYAddress4
    {
        get { return _DYAddress4; }
        set { _DYAddress4 = value; }
    }
    string _DYAddress3;
    [JsonProperty(PropertyName = "DYAddress3")]
    public string DYAddress3
    {
        get { return _DYAddress3; }
        set { _DYAddress3 = value; }
    }
    string _DYAddress2;
    [JsonProperty(PropertyName = "DYAddress2")]
    public string DYAddress2
    {
        get { return _DYAddress2; }
        set { _DYAddress2 = value; }
    }
    string _DYAddress1;
    [JsonProperty(PropertyName = "DYAddress1")]
    public string DYAddress1
    {
        get { return _DYAddress1; }
        set { _DYAddress1 = value; }
    }

    string _DYPosition;
    [JsonProperty(PropertyName = "DYPosition")]
    public string DYPosition
    {
        get { return _DYPosition; }
        set { _DYPosition = value; }
    }

    string _DYCompanyName;
    [JsonProperty(PropertyName = "DYCompanyName")]
    public string DYCompanyName
    {
        get { return _DYCompanyName; }
        set { _DYCompanyName = value; }
    }

    /// <summary>
    /// Serialized as a JSON number, unlike the string-valued ReceiveEmail and ReceiveSMS flags. A
    /// short holds -32768 to 32767, and an absent key leaves 0.
    /// </summary>
    short _AcceptPromotion;
    [JsonProperty(PropertyName = "AcceptPromotion")]
    public short AcceptPromotion
    {
        get { return _AcceptPromotion; }
        set { _AcceptPromotion = value; }
    }

    /// <summary>
    /// JsonIgnore means this outlet id never leaves or enters through JSON. It is 0 on every
    /// freshly deserialized instance.
    /// </summary>
    int _CreateOutletID;
    [JsonIgnore]
    public int CreateOutletID
    {
        get { return _CreateOutletID; }
        set { _CreateOutletID = value; }
    }

    /// <summary>
    /// String form of the merge time under the key MergeDT. The DateTime property below carries the
    /// same C# name but no key.
    /// </summary>
    string _sMergeDT;
    [JsonProperty(PropertyName = "MergeDT")]
    public string StrMergeDT
    {
        get { return _sMergeDT; }
        set { _sMergeDT = value; }
    }

    DateTime _MergeDT;
    [JsonIgnore]
    public DateTime MergeDT
    {
        get { return _MergeDT; }
        set { _MergeDT = value; }
    }

    /// <summary>
    /// Another short, numeric in JSON. A value given as a string or as an out-of-range number does
    /// not fit the type.
    /// </summary>
    short _DYGuestType;
    [JsonProperty(PropertyName = "DYGuestType")]
    public short DYGuestType
    {
        get { return _DYGuestType; }
        set { _DYGuestType = value; }
    }

    string _DYEmail2;
    [JsonProperty(PropertyName = "DYEmail2")]
    public string DYEmail2
    {
        get { return _DYEmail2; }
        set { _DYEmail2 = value; }
    }
    string _DYFax;
    [JsonProperty(PropertyName = "DYFax")]
    public string DYFax
    {
        get { return _DYFax; }
        set { _DYFax = value; }
    }
    string _DYTelMobile;
    [JsonProperty(PropertyName = "DYTelMobile")]
    public string DYTelMobile
    {
        get { return _DYTelMobile; }
        set { _DYTelMobile = value; }
    }
    string _DYTelBiz;
    [JsonProperty(PropertyName = "DYTelBiz")]
    public string DYTelBiz
    {
        get { return _DYTelBiz; }
        set { _DYTelBiz = value; }
    }
    string _DYTelHome;
    [JsonProperty(PropertyName = "DYTelHome")]
    public string DYTelHome
    {
        get { return _DYTelHome; }
        set { _DYTelHome = value; }
    }
    /// <summary>
    /// Kept as a string even though ConsumeAmt holds a similar figure as a double. Any arithmetic
    /// on it requires parsing first, and the class does not keep the two consistent.
    /// </summary>
    string _DYTotalSpending;
    [JsonProperty(PropertyName = "DYTotalSpending")]
    public string DYTotalSpending
    {
        get { return _DYTotalSpending; }
        set { _DYTotalSpending = value; }
    }
    string _DYUsageFreq;
    [JsonProperty(PropertyName = "DYUsageFreq")]
    public string DYUsageFreq
    {
        get { return _DYUsageFreq; }
        set { _DYUsageFreq = value; }
    }
    string _DYChineseName;
    [JsonProperty(PropertyName = "DYChineseName")]
    public string DYChineseName
    {
        get { return _DYChineseName; }
        set { _DYChineseName = value; }
    }
    string _DYFirstName;
    [JsonProperty(PropertyName = "DYFirstName")]
    public string DYFirstName
    {
        get { return _DYFirstName; }
        set { _DYFirstName = value; }
    }
    string _DYLastName;
    [JsonProperty(PropertyName = "DYLastName")]
    public string DYLastName
    {
        get { return _DYLastName; }
        set { _DYLastName = value; }
    }
    string _DYSalutation;
    [JsonProperty(PropertyName = "DYSalutation")]
    public string DYSalutation
    {
        get { return _DYSalutation; }
        set { _DYSalutation = value; }
    }
    string _DYHolderNo;
    [JsonProperty(PropertyName = "DYHolderNo")]
    public string DYHolderNo
    {
        get { return _DYHolderNo; }
        set { _DYHolderNo = value; }
    }
    string _DYAccountNo;
    [JsonProperty(PropertyName = "DYAccountNo")]
    public string DYAccountNo
    {
        get { return _DYAccountNo; }
        set { _DYAccountNo = value; }
    }
    string _DYMemCategory;
    [JsonProperty(PropertyName = "DYMemCategory")]
    public string DYMemCategory
    {
        get { return _DYMemCategory; }
        set { _DYMemCategory = value; }
    }
    string _DYMemStatus;
    [JsonProperty(PropertyName = "DYMemStatus")]
    public string DYMemStatus
    {
        get { return _DYMemStatus; }
        set { _DYMemStatus = value; }
    }
    string _DYMemType;
    [JsonProperty(PropertyName = "DYMemType")]
    public string DYMemType
    {
        get { return _DYMemType; }
        set { _DYMemType = value; }
    }

    /// <summary>
    /// ContactPhone and ContactPerson are independent of the DYTel* phone fields and the name
    /// fields above; no member copies one set into the other.
    /// </summary>
    string _ContactPhone;
    [JsonProperty(PropertyName = "ContactPhone")]
    public string ContactPhone
    {
        get { return _ContactPhone; }
        set { _ContactPhone = value; }
    }
    string _ContactPerson;
    [JsonProperty(PropertyName = "ContactPerson")]
    public string ContactPerson
    {
        get { return _ContactPerson; }
        set { _ContactPerson = value; }
    }

    /// <summary>
    /// Like UpdateUserID, this id is JsonIgnore and exists only on the in-memory object.
    /// </summary>
    int _UserID;
    [JsonIgnore]
    public int UserID
    {
        get { return _UserID; }
        set { _UserID = value; }
    }

    /// <summary>
    /// Text form of the creation time, serialized under CreateDT. The ignored CreateDT property
    /// below must be filled separately.
    /// </summary>
    string _sCreateDT;
    [JsonProperty(PropertyName = "CreateDT")]
    public string StrCreateDT
    {
        get { return _sCreateDT; }
        set { _sCreateDT = value; }
    }

    DateTime _CreateDT;
    [JsonIgnore]
    public DateTime CreateDT
    {
        get { return _CreateDT; }
        set { _CreateDT = value; }
    }

    string _Note;
    [JsonProperty(PropertyName = "Note")]
    public string Note
    {
        get { return _Note; }
        set { _Note = value; }
    }
    string _Email;
    [JsonProperty(PropertyName = "Email")]
    public string Email
    {
        get { return _Email; }
        set { _Email = value; }
    }

    /// <summary>
    /// Marked JsonIgnore, unlike AnniversaryDateType, so a JSON round trip keeps StrDateOfBirth but
    /// resets this to 0.
    /// </summary>
    short _DateOfBirthType;
    [JsonIgnore]
    public short DateOfBirthType
    {
        get { return _DateOfBirthType; }
        set { _DateOfBirthType = value; }
    }

    /// <summary>
    /// Not serialized. The DateOfBirth key belongs to StrDateOfBirth below, which is the only birth
    /// date that travels through JSON.
    /// </summary>
    DateTime _DateOfBirth;
    [JsonIgnore]
    public DateTime DateOfBirth
    {
        get { return _DateOfBirth; }
        set { _DateOfBirth = value; }
    }
    string _sDateOfBirth;
    [JsonProperty(PropertyName = "DateOfBirth")]
    public string StrDateOfBirth
    {
        get { return _sDateOfBirth; }
        set { _sDateOfBirth = value; }
    }

    string _Gender;
    [JsonProperty(PropertyName = "Gender")]
    public string Gender
    {
        get { return _Gender; }
        set { _Gender = value; }
    }
    string _GuestNo;
    [JsonProperty(PropertyName = "GuestNo")]
    public string GuestNo
    {
        get { return _GuestNo; }
        set { _GuestNo = value; }
    }

    /// <summary>
    /// DBServerID and GuestID are serialized ints. An absent key leaves 0, so code that looks a
    /// record up by these should treat 0 as unset.
    /// </summary>
    int _DBServerID;
    [JsonProperty(PropertyName = "DBServerID")]
    public int DBServerID
    {
        get { return _DBServerID; }
        set { _DBServerID = value; }
    }

    int _GuestID;
    [JsonProperty(PropertyName = "GuestID")]
    public int GuestID
    {
        get { return _GuestID; }
        set { _GuestID = value; }
    }

    /// <summary>
    /// A plain string with no fixed set of values enforced here, so the meaning of each status is
    /// up to the code that reads it.
    /// </summary>
    string _RowStatus;
    [JsonProperty(PropertyName = "RowStatus")]
    public string RowStatus
    {
        get { return _RowStatus; }
        set { _RowStatus = value; }
    }

    /// <summary>
    /// The f-prefixed properties map to the lower-camel keys webmemID, type, cancelCode,
    /// cancelReason and errCode, unlike the other keys, which repeat the property name. The exact
    /// spelling in each attribute is what appears in the JSON.
    /// </summary>
    string _fWebMemID;
    [JsonProperty(PropertyName = "webmemID")]
    public string fWebMemID
    {
        get { return _fWebMemID; }
        set { _fWebMemID = value; }
    }

    string _fType;
    [JsonProperty(PropertyName = "type")]
    public string fType
    {
        get { return _fType; }
        set { _fType = value; }
    }
    string _fcancelCode;
    [JsonProperty(PropertyName = "cancelCode")]
    public string fcancelCode
    {
        get { return _fcancelCode; }
        set { _fcancelCode = value; }
    }
    string _fcancelReason;
    [JsonProperty(PropertyName = "cancelReason")]
    public string fcancelReason
    {
        get { return _fcancelReason; }
        set { _fcancelReason = value; }
    }
    /// <summary>
    /// An int that is 0 when errCode is absent, so a missing code and a code of 0 look the same
    /// after deserialization.
    /// </summary>
    int _ferrCode;
    [JsonProperty(PropertyName = "errCode")]
    public int ferrCode
    {
        get { return _ferrCode; }
        set { _ferrCode = value; }
    }
}
