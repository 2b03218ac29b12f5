/*
 * Holds one payment entry: a pay type code, an amount, up to four reference strings and remarks.
 * Each is a plain get/set property with no validation, so null strings and zero or negative
 * amounts are stored as given.
 */
using System.Web;

public class Payment
{
    private string _payTypeCode;
    /// <summary>
    /// The amount is held as a double, so values such as 0.1 are binary approximations. No rounding
    /// is applied here.
    /// </summary>
    private double _amount;
    private string _refNo1;
    private string _refNo2;
    private string _refNo3;
    private string _refNo4;
    private string _remarks;

    public string payTypeCode
    {
        get { return _payTypeCode; }
        set { _payTypeCode = value; }
    }
    public double amount
    {
        get { return _amount; }
        set { _amount = value; }
    }
    public string refNo1
    {
        get { return _refNo1; }
        set { _refNo1 = value; }
    }
    public string refNo2
    {
        get { return _refNo2; }
        set { _refNo2 = value; }
    }
    public string refNo3
    {
        get { return _refNo3; }
        set { _refNo3 = value; }
    }
    public string refNo4
    {
        get { return _refNo4; }
        set { _refNo4 = value; }
    }
    public string remarks
    {
        get { return _remarks; }
        set { _remarks = value; }
    }
}
