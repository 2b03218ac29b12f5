/*
 * Plain data holder for one table allotment record. Each property reads and writes its backing
 * field directly, with no checks, so values such as a negative remaining count pass through
 * unchanged.
 */
using System;
using System.Web;

public class AllotTable
{
    private int _tableCover;		//桌型
    private int _remainAllotment;   //剩餘桌數
    private int _allotmentType;	//分配方式
    private DateTime _mpTime;		//分配時間
    private string _outletCode;	//場次號

    /// <summary>
    /// The empty constructor leaves the int fields at 0, mpTime at DateTime.MinValue and outletCode
    /// null until the caller sets them.
    /// </summary>
    public AllotTable ()
	{}
    
    public int tableCover
    {
        get{
            return _tableCover;
        }
        set{
            _tableCover = value;
        }
    }
    public int remainAllotment
    {
        get{
            return _remainAllotment;
        }
        set{
            _remainAllotment = value;
        }
    }
    public int allotmentType
    {
        get{
            return _allotmentType;
        }
        set{
            _allotmentType = value;
        }
    }
    public DateTime mpTime
    {
        get{
            return _mpTime;
        }
        set{
            _mpTime = value;
        }
    }
    public string outletCode
    {
        get{
            return _outletCode;
        }
        set{
            _outletCode = value;
        }
    }
}
