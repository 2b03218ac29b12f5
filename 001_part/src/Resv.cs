/*
 * Carries the details of one table reservation, such as outlet, date, time, party size, guest
 * names, contact numbers and preferences, as a plain property bag with no logic of its own. Every
 * property reads and writes its backing field directly with no validation, so callers must check
 * values themselves. Strings start as null, numbers and flags at zero or false, and the two
 * DateTime fields at DateTime.MinValue because they have no initializer.
 */
using System;
using System.Web;

/// <summary>
/// Summary description for Reserve
/// </summary>
public class Resv
{
    private string _webResvID = null;
    private string _webReserveNo = null;
    /// <summary>
    /// Defaults to false and is not linked to whether email has been set.
    /// </summary>
    private bool _receiveEmail = false;
    private string _reserveCode = null;
    private string _outletCode = null;
    /// <summary>
    /// Date and time are kept as two separate DateTime values; nothing here ties the date part of
    /// reserveTime to reserveDate.
    /// </summary>
    private DateTime _reserveDate;
    private int _mealPeriodCode = 0;
    private DateTime _reserveTime;
    /// <summary>
    /// A short rather than a bool, and the class puts no limit on it, so any number in the short
    /// range can be stored.
    /// </summary>
    private short _shareTable = 0;
    private string _accountNo = null;
    private string _holderNo = null;
    private string _salutation = null;
    private string _firstName = null;
    private string _lastName = null;
    private string _chineseName = null;
    private string _contactPerson = null;
    private string _contactPhone = null;
    private string _phoneMobile = null;
    private string _phoneBusiness = null;
    private string _phoneHome = null;
    /// <summary>
    /// receiveSMS and smsContact are independent; setting one neither sets nor checks the other.
    /// </summary>
    private bool _receiveSMS = false;
    private string _fax = null;
    private string _email = null;
    /// <summary>
    /// Adult and child counts are separate shorts, each bounded only by the short range of -32768
    /// to 32767; negative counts are not rejected.
    /// </summary>
    private short _noOfAdult = 0;
    private short _noOfChildren = 0;
    /// <summary>
    /// Five parallel table-type slots; slots that are never assigned stay null.
    /// </summary>
    private string _tableType1 = null;
    private string _tableType2 = null;
    private string _tableType3 = null;
    private string _tableType4 = null;
    private string _tableType5 = null;
    private string _remark = null;
    private string _cpl1 = null;
    private string _cpl2 = null;
    private string _cpl3 = null;
    private string _webLoginID = null;
    private string _rewriteCardNo = null;
    private string _smsContact = null;
    private string _reserveType = null;
    /// <summary>
    /// Starts at 0 like the other numeric fields; no meaning is attached to its values here.
    /// </summary>
    private short _arrivalStatus = 0;

    public string reserveCode { get { return _reserveCode; } set { _reserveCode = value; } }

    public bool receiveEmail { get { return _receiveEmail; } set { _receiveEmail = value; } }

    public string webReserveNo { get { return _webReserveNo; } set { _webReserveNo = value; } }
    public string webResvID { get { return _webResvID; } set { _webResvID = value; } }
    public string webLoginID { get { return _webLoginID; } set { _webLoginID = value; } }
    public string rewriteCardNo { get { return _rewriteCardNo; } set { _rewriteCardNo = value; } }
    public string outletCode { get { return _outletCode; } set { _outletCode = value; } }
    public DateTime reserveDate { get { return _reserveDate; } set { _reserveDate = value; } }
    public int mealPeriodCode { get { return _mealPeriodCode; } set { _mealPeriodCode = value; } }
    public DateTime reserveTime { get { return _reserveTime; } set { _reserveTime = value; } }
    public short shareTable { get { return _shareTable; } set { _shareTable = value; } }
    public string reserveType { get { return _reserveType; } set { _reserveType = value; } }
    public string accountNo { get { return _accountNo; } set { _accountNo = value; } }
    public string holderNo { get { return _holderNo; } set { _holderNo = value; } }
    public string salutation { get { return _salutation; } set { _salutation = value; } }
    public string firstName { get { return _firstName; } set { _firstName = value; } }
    public string lastName { get { return _lastName; } set { _lastName = value; } }
    public string chineseName { get { return _chineseName; } set { _chineseName = value; } }
    public string contactPerson { get { return _contactPerson; } set { _contactPerson = value; } }
    public string contactPhone { get { return _contactPhone; } set { _contactPhone = value; } }
    public string phoneMobile { get { return _phoneMobile; } set { _phoneMobile = value; } }
    public string phoneBusiness { get { return _phoneBusiness; } set { _phoneBusiness = value; } }
    public string phoneHome { get { return _phoneHome; } set { _phoneHome = value; } }
    public bool receiveSMS { get { return _receiveSMS; } set { _receiveSMS = value; } }
    public string smsContact { get { return _smsContact; } set { _smsContact = value; } }
    public string fax { get { return _fax; } set { _fax = value; } }
    public string email { get { return _email; } set { _email = value; } }
    public short noOfAdult { get { return _noOfAdult; } set { _noOfAdult = value; } }
    public short noOfChildren { get { return _noOfChildren; } set { _noOfChildren = value; } }
    public string tableType1 { get { return _tableType1; } set { _tableType1 = value; } }
    public string tableType2 { get { return _tableType2; } set { _tableType2 = value; } }
    public string tableType3 { get { return _tableType3; } set { _tableType3 = value; } }
    public string tableType4 { get { return _tableType4; } set { _tableType4 = value; } }
    public string tableType5 { get { return _tableType5; } set { _tableType5 = value; } }
    public string remark { get { return _remark; } set { _remark = value; } }
    public string cpl1 { get { return _cpl1; } set { _cpl1 = value; } }
    public string cpl2 { get { return _cpl2; } set { _cpl2 = value; } }
    public string cpl3 { get { return _cpl3; } set { _cpl3 = value; } }
    public short arrivalStatus { get { return _arrivalStatus; } set { _arrivalStatus = value; } }
}
