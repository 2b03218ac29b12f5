-- The TMS database: stored procedures (called by ResvFunc through DBServer, and by WebUpdateTimer).

-- All active outlets.
CREATE PROCEDURE sp_GetOutletInfo
AS
BEGIN
    SET NOCOUNT ON;
    SELECT OutletID, OutletCode, OutletName, OutletChineseName, Location, Phone, WebBooking
    FROM tbl_Outlet
    WHERE RowStatus = 'A'
    ORDER BY OutletCode;
END
GO

-- The website's static table config: the meal periods, with their start and end times.
CREATE PROCEDURE sp_GetSystemConfig
AS
BEGIN
    SET NOCOUNT ON;
    SELECT MealPeriodCode, MealPeriodName, StartTime, EndTime
    FROM tbl_MealPeriod
    ORDER BY MealPeriodCode;
END
GO

-- An agent's reservations (made under its web login) with a reserve date in the range.
CREATE PROCEDURE sp_RALLELIA_GetResvByLoginID
    @StartDate datetime,
    @EndDate datetime,
    @WebLoginID nvarchar(20)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT r.ReserveID, r.ConfirmNo, o.OutletCode, o.OutletName, r.ReserveDate, r.ReserveTime,
           r.MealPeriodCode, r.ReserveCover, r.NoOfAdult, r.NoOfChildren, r.DYSalutation, r.DYFirstName,
           r.DYLastName, r.ContactPhone, r.PendingStatus, r.RowStatus, r.LastModifiedTime
    FROM tbl_Reservation r
    INNER JOIN tbl_Outlet o ON o.OutletID = r.OutletID
    WHERE r.WebLoginID = @WebLoginID AND r.ReserveDate >= @StartDate AND r.ReserveDate <= @EndDate
    ORDER BY r.ReserveDate, r.ReserveTime, r.ReserveID;
END
GO

-- The race meetings.
CREATE PROCEDURE sp_RALLELIA_GetRaceSchedule
AS
BEGIN
    SET NOCOUNT ON;
    SELECT RaceDayID, RaceDate, Venue, RaceType, NoOfRaces, FirstRaceTime
    FROM tbl_RaceDay
    WHERE RowStatus = 'A'
    ORDER BY RaceDate;
END
GO

-- The outlets open on a race day, per meal period.
CREATE PROCEDURE sp_RALLELIA_GetRaceDayOutletInfo
    @RaceDate datetime
AS
BEGIN
    SET NOCOUNT ON;
    SELECT d.RaceDate, d.Venue, d.RaceType, o.OutletCode, o.OutletName, o.WebBooking,
           ro.MealPeriodCode, m.MealPeriodName, ro.OpenTime, ro.CloseTime
    FROM tbl_RaceDayOutlet ro
    INNER JOIN tbl_RaceDay d ON d.RaceDayID = ro.RaceDayID
    INNER JOIN tbl_Outlet o ON o.OutletID = ro.OutletID
    INNER JOIN tbl_MealPeriod m ON m.MealPeriodCode = ro.MealPeriodCode
    WHERE d.RaceDate = @RaceDate AND d.RowStatus = 'A' AND o.RowStatus = 'A'
    ORDER BY o.OutletCode, ro.MealPeriodCode;
END
GO

-- An outlet's reservations and their tables for a date and meal period, changed after @LastModifiedTime
-- (cancelled ones included, so a caller that polls sees them go).
CREATE PROCEDURE sp_RALLELIA_GetOutletStat
    @OutletCode nvarchar(10),
    @ReserveDate datetime,
    @MealPeriodCode smallint,
    @LastModifiedTime datetime
AS
BEGIN
    SET NOCOUNT ON;
    SELECT r.ReserveID, r.ConfirmNo, rt.TableNo, rt.SectionID, rt.ReserveCover, rt.OccupiedCover,
           r.ReserveCover AS TotalCover, r.ReserveTime, r.PendingStatus, r.ArrivalTime, r.RowStatus,
           r.LastModifiedTime
    FROM tbl_Reservation r
    INNER JOIN tbl_Outlet o ON o.OutletID = r.OutletID
    LEFT JOIN tbl_ReservationTable rt ON rt.ReserveID = r.ReserveID
    WHERE o.OutletCode = @OutletCode AND r.ReserveDate = @ReserveDate
      AND r.MealPeriodCode = @MealPeriodCode AND r.LastModifiedTime > @LastModifiedTime
    ORDER BY rt.TableNo, r.ReserveID;
END
GO

-- An outlet's floor plan for a date and meal period. TableStatus: 'B' blocked, 'R' reserved, 'F' free.
CREATE PROCEDURE sp_RALLELIA_GetFloorPlan
    @OutletCode nvarchar(10),
    @MealPeriodCode smallint,
    @ReserveDate datetime
AS
BEGIN
    SET NOCOUNT ON;
    SELECT t.TableNo, t.SectionID, t.Capacity, t.TableShape, t.TableAlignment, t.PosX, t.PosY,
           t.Width, t.Height, t.IsBlocked, b.ReserveID, b.ReserveCover, b.OccupiedCover,
           CASE WHEN t.IsBlocked = 1 THEN 'B' WHEN b.ReserveID IS NULL THEN 'F' ELSE 'R' END AS TableStatus
    FROM tbl_OutletTable t
    INNER JOIN tbl_Outlet o ON o.OutletID = t.OutletID
    LEFT JOIN (SELECT r.OutletID, rt.TableNo, rt.ReserveID, rt.ReserveCover, rt.OccupiedCover
               FROM tbl_ReservationTable rt
               INNER JOIN tbl_Reservation r ON r.ReserveID = rt.ReserveID
               WHERE r.RowStatus = 'A' AND r.ReserveDate = @ReserveDate AND r.MealPeriodCode = @MealPeriodCode) b
           ON b.OutletID = t.OutletID AND b.TableNo = t.TableNo
    WHERE o.OutletCode = @OutletCode AND o.RowStatus = 'A' AND t.RowStatus = 'A'
    ORDER BY t.SectionID, t.TableNo;
END
GO

-- The web reference settings, as name/value rows.
CREATE PROCEDURE sp_WebTMS_GetWebRefInfo
AS
BEGIN
    SET NOCOUNT ON;
    SELECT ParaName, ParaValue FROM tbl_WebRefInfo;
END
GO

-- The active outlets that take web bookings.
CREATE PROCEDURE sp_WebTMS_GetWebBookingOutlet
AS
BEGIN
    SET NOCOUNT ON;
    SELECT OutletID, OutletCode, OutletName
    FROM tbl_Outlet
    WHERE RowStatus = 'A' AND WebBooking = 1
    ORDER BY OutletCode;
END
GO

-- The reservation made for a web reservation, if any.
CREATE PROCEDURE sp_WebTMS_GetResvByWebResvID
    @WebResvID int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT ReserveID, OutletID, WebResvID, DYAccountNo, RowStatus
    FROM tbl_Reservation
    WHERE WebResvID = @WebResvID;
END
GO

-- The queued local changes still to send to the web, oldest first.
CREATE PROCEDURE sp_WebTMS_GetResvInfo
    @RetryTime int
AS
BEGIN
    SET NOCOUNT ON;
    SELECT WebUpdateID, OutletID, TableName, FieldName, FieldID, Type, Status, RetryTime
    FROM tbl_WebUpdate
    WHERE Status IN ('N', 'R') AND RetryTime < @RetryTime
    ORDER BY WebUpdateID;
END
GO

-- Marks a queued change: 'S' sent, 'R' to retry, 'F' failed; each failure counts in RetryTime.
CREATE PROCEDURE sp_WebTMS_UpdateResvInfo
    @WebUpdateID int,
    @Status char(1)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE tbl_WebUpdate
    SET Status = @Status,
        RetryTime = RetryTime + CASE WHEN @Status = 'S' THEN 0 ELSE 1 END,
        LastModifiedTime = GETDATE()
    WHERE WebUpdateID = @WebUpdateID;
END
GO
