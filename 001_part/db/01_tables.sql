-- The TMS database: tables. Loaded in file-name order with 02_procedures.sql and 03_seed.sql.
-- RowStatus: 'A' active, 'C' closed (served), 'X' cancelled or removed.
-- Dates are written 'yyyy-MM-dd HH:mm:ss'; a time of day alone is kept on 1900-01-01.

CREATE TABLE tbl_Outlet (
    OutletID int IDENTITY(1,1) PRIMARY KEY,
    OutletCode nvarchar(10) NOT NULL UNIQUE,
    OutletName nvarchar(50) NOT NULL,
    OutletChineseName nvarchar(50),
    Location nvarchar(50),
    Phone nvarchar(20),
    WebBooking bit NOT NULL DEFAULT 0,          -- 1: takes bookings from the online-booking site
    AllowDoubleBooking bit NOT NULL DEFAULT 0,  -- 0: one active reservation a table and meal period
    RowStatus char(1) NOT NULL DEFAULT 'A',
    LastModifiedTime datetime NOT NULL DEFAULT (GETDATE())
);
GO
-- MealPeriodCode: 0 lunch, 1 tea, 2 dinner.
CREATE TABLE tbl_MealPeriod (
    MealPeriodCode smallint NOT NULL PRIMARY KEY,
    MealPeriodName nvarchar(20) NOT NULL,
    StartTime datetime NOT NULL,
    EndTime datetime NOT NULL
);
GO
-- The floor plan. TableShape: 0 rectangle, 1 oval, 2 diamond; TableAlignment: the flags of
-- ResvFunc.TableAlignment (0 both sides, 2 short sides, 4 top, 8 left, 16 bottom, 32 right, 11 long sides).
CREATE TABLE tbl_OutletTable (
    OutletTableID int IDENTITY(1,1) PRIMARY KEY,
    OutletID int NOT NULL REFERENCES tbl_Outlet(OutletID),
    TableNo nvarchar(10) NOT NULL,
    SectionID smallint NOT NULL DEFAULT 0,
    Capacity smallint NOT NULL,
    TableShape smallint NOT NULL DEFAULT 0,
    TableAlignment smallint NOT NULL DEFAULT 0,
    PosX int NOT NULL DEFAULT 0,
    PosY int NOT NULL DEFAULT 0,
    Width int NOT NULL DEFAULT 60,
    Height int NOT NULL DEFAULT 60,
    IsBlocked bit NOT NULL DEFAULT 0,
    RowStatus char(1) NOT NULL DEFAULT 'A',
    UNIQUE (OutletID, TableNo)
);
GO
CREATE TABLE tbl_RaceDay (
    RaceDayID int IDENTITY(1,1) PRIMARY KEY,
    RaceDate datetime NOT NULL UNIQUE,
    Venue nvarchar(30) NOT NULL,
    RaceType nvarchar(10) NOT NULL,             -- Day or Night
    NoOfRaces smallint NOT NULL,
    FirstRaceTime datetime,
    RowStatus char(1) NOT NULL DEFAULT 'A'
);
GO
-- The outlets open on a race day, and for which meal periods.
CREATE TABLE tbl_RaceDayOutlet (
    RaceDayOutletID int IDENTITY(1,1) PRIMARY KEY,
    RaceDayID int NOT NULL REFERENCES tbl_RaceDay(RaceDayID),
    OutletID int NOT NULL REFERENCES tbl_Outlet(OutletID),
    MealPeriodCode smallint NOT NULL REFERENCES tbl_MealPeriod(MealPeriodCode),
    OpenTime datetime NOT NULL,
    CloseTime datetime NOT NULL
);
GO
-- PendingStatus: 'P' pending (made through ResvFunc, not yet confirmed), 'C' confirmed.
-- ConfirmStatus: the guest's answer (1 accepted, 0 wait). ReceiveSMS / ReceiveEmail: 'YES' or 'NO'.
-- DYAccountNo '99999999': a guest without an account.
CREATE TABLE tbl_Reservation (
    ReserveID int IDENTITY(1,1) PRIMARY KEY,
    OutletID int NOT NULL REFERENCES tbl_Outlet(OutletID),
    ReserveDate datetime NOT NULL,
    ReserveTime datetime,
    MealPeriodCode smallint NOT NULL,
    ReserveType nvarchar(10),
    ReserveCode nvarchar(10),
    ReserveCover smallint NOT NULL DEFAULT 0,
    NoOfAdult smallint NOT NULL DEFAULT 0,
    NoOfChildren smallint NOT NULL DEFAULT 0,
    ShareTable smallint NOT NULL DEFAULT 0,
    WebResvID int,
    WebReserveNo nvarchar(20),
    WebLoginID nvarchar(20),
    ConfirmNo nvarchar(20),
    DYAccountNo nvarchar(20),
    HolderNo nvarchar(20),
    RewriteCardNo nvarchar(20),
    DYSalutation nvarchar(10),
    DYFirstName nvarchar(50),
    DYLastName nvarchar(50),
    DYChineseName nvarchar(50),
    ContactPerson nvarchar(50),
    ContactPhone nvarchar(20),
    DYTelMobile nvarchar(20),
    DYTelBiz nvarchar(20),
    DYTelHome nvarchar(20),
    DYFax nvarchar(20),
    Email nvarchar(100),
    ReceiveSMS nvarchar(3),
    ReceiveEmail nvarchar(3),
    SMSContact nvarchar(20),
    TableType1 nvarchar(10),
    TableType2 nvarchar(10),
    TableType3 nvarchar(10),
    TableType4 nvarchar(10),
    TableType5 nvarchar(10),
    CPL1 nvarchar(20),
    CPL2 nvarchar(20),
    CPL3 nvarchar(20),
    Remark nvarchar(255),
    PendingStatus char(1) NOT NULL DEFAULT 'C',
    ConfirmStatus smallint NOT NULL DEFAULT 0,
    ConfirmRef1 nvarchar(30),
    ConfirmRef2 nvarchar(30),
    ConfirmRef3 nvarchar(30),
    ConfirmRemark nvarchar(255),
    ArrivalTime datetime,
    CancelCode nvarchar(10),
    CancelReason nvarchar(255),
    RowStatus char(1) NOT NULL DEFAULT 'A',
    CreateTime datetime NOT NULL DEFAULT (GETDATE()),
    LastModifiedTime datetime NOT NULL DEFAULT (GETDATE())
);
GO
CREATE INDEX ix_Reservation_WebResvID ON tbl_Reservation (WebResvID);
GO
-- The tables of a reservation.
CREATE TABLE tbl_ReservationTable (
    ReserveTableID int IDENTITY(1,1) PRIMARY KEY,
    ReserveID int NOT NULL REFERENCES tbl_Reservation(ReserveID),
    TableNo nvarchar(10),
    SectionID smallint NOT NULL DEFAULT 0,
    ReserveCover smallint NOT NULL DEFAULT 0,
    OccupiedCover smallint NOT NULL DEFAULT 0,
    WebResvID int
);
GO
CREATE TABLE tbl_Payment (
    PaymentID int IDENTITY(1,1) PRIMARY KEY,
    ReserveID int NOT NULL REFERENCES tbl_Reservation(ReserveID),
    PayTypeCode nvarchar(10) NOT NULL,
    Amount decimal(12,2) NOT NULL,
    RefNo1 nvarchar(30),
    RefNo2 nvarchar(30),
    RefNo3 nvarchar(30),
    RefNo4 nvarchar(30),
    Remarks nvarchar(255)
);
GO
-- An outlet's configured allotments: per table cover and meal-period time (on 1900-01-01).
CREATE TABLE tbl_OutletAllotment (
    OutletAllotmentID int IDENTITY(1,1) PRIMARY KEY,
    OutletID int NOT NULL REFERENCES tbl_Outlet(OutletID),
    TableCover int NOT NULL,
    MPTime datetime NOT NULL,
    Allotment int NOT NULL,
    AllotmentType int NOT NULL DEFAULT 0
);
GO
-- The allotments of a date, as the web set them (ChangeAllotment); a reset takes tbl_OutletAllotment's.
CREATE TABLE tbl_Allotment (
    AllotmentID int IDENTITY(1,1) PRIMARY KEY,
    OutletID int NOT NULL REFERENCES tbl_Outlet(OutletID),
    AllotDate datetime NOT NULL,
    TableCover int NOT NULL,
    MPTime datetime NOT NULL,
    RemainAllotment int NOT NULL,
    AllotmentType int NOT NULL DEFAULT 0,
    LastModifiedTime datetime NOT NULL DEFAULT (GETDATE())
);
GO
-- The web reference settings (sp_WebTMS_GetWebRefInfo).
CREATE TABLE tbl_WebRefInfo (
    ParaName nvarchar(30) NOT NULL PRIMARY KEY,
    ParaValue nvarchar(255) NOT NULL DEFAULT ''
);
GO
-- The queue of local changes sent back to the web: Type resv_cancel or mark_arrival, naming the row
-- TableName.FieldName = FieldID. Status: 'N' new, 'R' to retry, 'S' sent, 'F' failed.
CREATE TABLE tbl_WebUpdate (
    WebUpdateID int IDENTITY(1,1) PRIMARY KEY,
    OutletID int NOT NULL REFERENCES tbl_Outlet(OutletID),
    TableName nvarchar(50) NOT NULL,
    FieldName nvarchar(50) NOT NULL,
    FieldID nvarchar(20) NOT NULL,
    Type nvarchar(20) NOT NULL,
    Status char(1) NOT NULL DEFAULT 'N',
    RetryTime int NOT NULL DEFAULT 0,
    CreateTime datetime NOT NULL DEFAULT (GETDATE()),
    LastModifiedTime datetime NOT NULL DEFAULT (GETDATE())
);
GO
