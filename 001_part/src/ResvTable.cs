/*
 * Describes one table's seating state for a reservation: its section, table number, seat capacity,
 * covers already occupied and covers reserved, plus a status code, all held as unchecked property
 * values.
 */
using System;
using System.Web;

/// <summary>
/// Summary description for AvailableTable
/// </summary>
public class ResvTable
{
    private string _webResvID = null;
    private short _sectionID = 0;
    private string _tableNo = null;
    private short _capacity = 0;
    private short _occupiedCover = 0;
    private short _reserveCover = 0;
    /// <summary>
    /// ReturnStatus is an Int64 while the seat counts are shorts; all of them start at 0.
    /// </summary>
    private Int64 _returnStatus = 0;

    public ResvTable()
    {
    }

    public string webResvID { get { return _webResvID; } set { _webResvID = value; } }

    public short sectionID { get { return _sectionID; } set { _sectionID = value; } }

    public short reserveCover { get { return _reserveCover; } set { _reserveCover = value; } }

    public short occupiedCover { get { return _occupiedCover; } set { _occupiedCover = value; } }

    public Int64 ReturnStatus { get { return _returnStatus; } set { _returnStatus = value; } }

    public short Capacity { get { return _capacity; } set { _capacity = value; } }

    public string TableNo { get { return _tableNo; } set { _tableNo = value; } }
}
