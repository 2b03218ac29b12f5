// Stand-in for the TMS server component's reservation, table and allotment types (TMSWeb.SvcObj.dll, a COM DLL).
using System;

namespace TMSWebSvcObj
{
    public class Resv
    {
        public string OutletCode { get; set; }
        public DateTime ReserveDate { get; set; }
        public DateTime ReserveTime { get; set; }
        public string ReserveType { get; set; }
        public string ReserveCode { get; set; }
        public string WebResvID { get; set; }
        public string WebReserveNo { get; set; }
        public string WebLoginID { get; set; }
        public int MealPeriodCode { get; set; }
        public short ShareTable { get; set; }
        public short ConfimStatus { get; set; }
        public short NoOfAdult { get; set; }
        public short NoOfChildren { get; set; }
        public string AccountNo { get; set; }
        public string HolderNo { get; set; }
        public string RewriteCardNo { get; set; }
        public string Salutation { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string ChineseName { get; set; }
        public string ContactPerson { get; set; }
        public string ContactPhone { get; set; }
        public string PhoneMobile { get; set; }
        public string PhoneBusiness { get; set; }
        public string PhoneHome { get; set; }
        public bool ReceiveSMS { get; set; }
        public bool ReceiveEmail { get; set; }
        public string SMSContact { get; set; }
        public string Fax { get; set; }
        public string Email { get; set; }
        public string Remark { get; set; }
        public string TableType1 { get; set; }
        public string TableType2 { get; set; }
        public string TableType3 { get; set; }
        public string TableType4 { get; set; }
        public string TableType5 { get; set; }
        public string CPL1 { get; set; }
        public string CPL2 { get; set; }
        public string CPL3 { get; set; }
    }

    public class ResvClass : Resv { }

    public class ResvTable
    {
        public string WebResvID { get; set; }
        public short SectionID { get; set; }
        public short ReserveCover { get; set; }
        public short OccupiedCover { get; set; }
    }

    public class ResvTableClass : ResvTable { }

    public class AllotTable
    {
        public string OutletCode { get; set; }
        public DateTime MPTime { get; set; }
        public int TableCover { get; set; }
        public int RemainAllotment { get; set; }
        public int AllotmentType { get; set; }
    }

    public class AllotTableClass : AllotTable { }
}
