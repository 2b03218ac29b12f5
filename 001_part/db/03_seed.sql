-- The TMS database: seed data. Every start of the SQL Server stand-in begins from it.

INSERT INTO tbl_Outlet (OutletCode, OutletName, OutletChineseName, Location, Phone, WebBooking, AllowDoubleBooking, RowStatus, LastModifiedTime) VALUES
    ('JADE', 'Jade Garden', N'翡翠軒', 'Stand 3, Level 2', '2100 0001', 1, 0, 'A', '2026-11-01 09:00:00'),
    ('BUFF', 'Panorama Buffet', N'全景自助餐', 'Stand 1, Level 5', '2100 0002', 1, 0, 'A', '2026-11-01 09:00:00'),
    ('BAR', 'Members Bar', N'會員酒吧', 'Stand 2, Level 1', '2100 0003', 0, 1, 'A', '2026-11-01 09:00:00'),
    ('GRILL', 'Old Grill', N'舊扒房', 'Stand 4, Level 1', '2100 0004', 1, 0, 'X', '2026-11-01 09:00:00');
GO
INSERT INTO tbl_MealPeriod (MealPeriodCode, MealPeriodName, StartTime, EndTime) VALUES
    (0, 'Lunch', '1900-01-01 11:30:00', '1900-01-01 15:00:00'),
    (1, 'Tea', '1900-01-01 15:00:00', '1900-01-01 17:30:00'),
    (2, 'Dinner', '1900-01-01 18:00:00', '1900-01-01 23:00:00');
GO
INSERT INTO tbl_OutletTable (OutletID, TableNo, SectionID, Capacity, TableShape, TableAlignment, PosX, PosY, Width, Height, IsBlocked) VALUES
    (1, 'T01', 1, 4, 0, 0, 20, 20, 80, 60, 0),
    (1, 'T02', 1, 4, 1, 0, 120, 20, 80, 80, 0),
    (1, 'T03', 1, 6, 0, 11, 220, 20, 120, 60, 0),
    (1, 'T04', 2, 10, 1, 0, 20, 140, 140, 140, 0),
    (1, 'T05', 2, 2, 2, 2, 200, 140, 50, 50, 1),
    (2, 'B01', 1, 4, 0, 0, 20, 20, 80, 60, 0),
    (2, 'B02', 1, 4, 0, 4, 120, 20, 80, 60, 0),
    (2, 'B03', 1, 8, 0, 11, 20, 120, 160, 60, 0),
    (3, 'M01', 1, 2, 2, 8, 20, 20, 50, 50, 0),
    (3, 'M02', 1, 2, 2, 32, 90, 20, 50, 50, 0);
GO
INSERT INTO tbl_RaceDay (RaceDate, Venue, RaceType, NoOfRaces, FirstRaceTime, RowStatus) VALUES
    ('2026-12-20 00:00:00', 'North Course', 'Day', 10, '2026-12-20 12:45:00', 'A'),
    ('2026-12-23 00:00:00', 'City Course', 'Night', 9, '2026-12-23 18:45:00', 'A'),
    ('2027-01-01 00:00:00', 'North Course', 'Day', 10, '2027-01-01 12:30:00', 'A'),
    ('2026-12-27 00:00:00', 'North Course', 'Day', 10, '2026-12-27 12:45:00', 'X');
GO
INSERT INTO tbl_RaceDayOutlet (RaceDayID, OutletID, MealPeriodCode, OpenTime, CloseTime) VALUES
    (1, 1, 0, '2026-12-20 11:30:00', '2026-12-20 15:00:00'),
    (1, 1, 2, '2026-12-20 18:00:00', '2026-12-20 22:30:00'),
    (1, 2, 0, '2026-12-20 11:00:00', '2026-12-20 15:30:00'),
    (2, 2, 2, '2026-12-23 18:00:00', '2026-12-23 23:00:00'),
    (2, 3, 2, '2026-12-23 18:30:00', '2026-12-23 23:30:00'),
    (3, 1, 0, '2027-01-01 11:30:00', '2027-01-01 15:00:00'),
    (3, 4, 0, '2027-01-01 11:30:00', '2027-01-01 15:00:00');
GO
INSERT INTO tbl_Reservation (OutletID, ReserveDate, ReserveTime, MealPeriodCode, ReserveType, ReserveCover, NoOfAdult, NoOfChildren,
        WebResvID, WebReserveNo, WebLoginID, ConfirmNo, DYAccountNo, DYSalutation, DYFirstName, DYLastName, ContactPhone, DYTelMobile,
        Email, ReceiveSMS, ReceiveEmail, Remark, PendingStatus, ConfirmStatus, ArrivalTime, CancelCode, CancelReason, RowStatus,
        CreateTime, LastModifiedTime) VALUES
    (1, '2026-12-20 00:00:00', '2026-12-20 12:30:00', 0, 'PHONE', 4, 3, 1, NULL, NULL, 'AGENT01', 'C000001', 'A10001', 'Mr', 'Tai Man', 'Chan',
        '91234567', '91234567', 'tm.chan@example.com', 'YES', 'NO', 'Window seat', 'C', 1, NULL, NULL, NULL, 'A', '2026-12-01 10:00:00', '2026-12-01 10:00:00'),
    (1, '2026-12-20 00:00:00', '2026-12-20 13:00:00', 0, 'PHONE', 6, 6, 0, NULL, NULL, 'AGENT02', 'C000002', 'A10002', 'Ms', 'Mei Ling', 'Wong',
        '92345678', '92345678', NULL, 'NO', 'NO', NULL, 'C', 1, NULL, NULL, NULL, 'A', '2026-12-02 11:00:00', '2026-12-10 09:30:00'),
    (2, '2026-12-20 00:00:00', '2026-12-20 12:00:00', 0, 'WEB', 4, 2, 2, 5001, 'W5001', NULL, 'C000003', '99999999', 'Mr', 'Ka Ho', 'Lee',
        '93456789', NULL, 'kh.lee@example.com', 'YES', 'YES', 'No. of children: 2', 'C', 1, NULL, NULL, NULL, 'A', '2026-12-03 08:00:00', '2026-12-03 08:00:00'),
    (1, '2026-12-20 00:00:00', '2026-12-20 19:00:00', 2, 'PHONE', 8, 8, 0, NULL, NULL, 'AGENT01', 'C000004', 'A10001', 'Mr', 'Tai Man', 'Chan',
        '91234567', '91234567', NULL, 'YES', 'NO', 'Birthday dinner', 'P', 0, NULL, NULL, NULL, 'A', '2026-12-04 15:00:00', '2026-12-04 15:00:00'),
    (2, '2026-12-23 00:00:00', '2026-12-23 19:30:00', 2, 'WEB', 2, 2, 0, 5002, 'W5002', NULL, 'C000005', 'A10003', 'Mrs', 'Siu Fong', 'Ho',
        '94567890', NULL, NULL, 'NO', 'NO', NULL, 'C', 1, NULL, 'C01', 'Guest request', 'X', '2026-12-05 09:00:00', '2026-12-11 16:00:00'),
    (1, '2026-12-13 00:00:00', '2026-12-13 12:00:00', 0, 'WEB', 2, 2, 0, 5003, 'W5003', NULL, 'C000006', 'A10004', 'Mr', 'Chi Keung', 'Ng',
        '95678901', NULL, NULL, 'NO', 'NO', NULL, 'C', 1, '2026-12-13 12:05:00', NULL, NULL, 'A', '2026-12-06 09:00:00', '2026-12-13 12:05:00'),
    (1, '2026-12-13 00:00:00', '2026-12-13 19:00:00', 2, 'WEB', 3, 3, 0, 5004, 'W5004', NULL, 'C000007', '99999999', 'Ms', 'Wing Yan', 'Lam',
        '96789012', NULL, NULL, 'NO', 'NO', NULL, 'C', 1, NULL, NULL, NULL, 'A', '2026-12-06 10:00:00', '2026-12-13 19:20:00'),
    (3, '2026-12-23 00:00:00', '2026-12-23 20:00:00', 2, 'PHONE', 2, 2, 0, NULL, NULL, 'AGENT01', 'C000008', 'A10001', 'Mr', 'Tai Man', 'Chan',
        '91234567', '91234567', NULL, 'YES', 'NO', NULL, 'C', 1, NULL, NULL, NULL, 'A', '2026-12-07 12:00:00', '2026-12-07 12:00:00');
GO
INSERT INTO tbl_ReservationTable (ReserveID, TableNo, SectionID, ReserveCover, OccupiedCover, WebResvID) VALUES
    (1, 'T01', 1, 4, 0, NULL),
    (2, 'T03', 1, 6, 0, NULL),
    (3, 'B01', 1, 4, 0, 5001),
    (4, 'T04', 2, 8, 0, NULL),
    (5, 'B02', 1, 2, 0, 5002),
    (6, 'T01', 1, 2, 2, 5003),
    (7, 'T02', 1, 3, 0, 5004),
    (8, 'M01', 1, 2, 0, NULL);
GO
INSERT INTO tbl_Payment (ReserveID, PayTypeCode, Amount, RefNo1, RefNo2, RefNo3, RefNo4, Remarks) VALUES
    (1, 'FULL', 1200.50, 'VISA-1234', NULL, NULL, NULL, 'Paid in full'),
    (4, 'DEP', 500.00, 'CHQ-778899', NULL, NULL, NULL, 'Deposit');
GO
INSERT INTO tbl_OutletAllotment (OutletID, TableCover, MPTime, Allotment, AllotmentType) VALUES
    (1, 4, '1900-01-01 12:00:00', 3, 0),
    (1, 4, '1900-01-01 19:00:00', 2, 0),
    (1, 10, '1900-01-01 19:00:00', 1, 0),
    (2, 4, '1900-01-01 12:00:00', 4, 0),
    (2, 8, '1900-01-01 19:00:00', 1, 0);
GO
INSERT INTO tbl_Allotment (OutletID, AllotDate, TableCover, MPTime, RemainAllotment, AllotmentType, LastModifiedTime) VALUES
    (1, '2026-12-20 00:00:00', 4, '2026-12-20 12:00:00', 2, 0, '2026-12-01 10:00:00');
GO
-- The web reference: the online-booking service's stand-in (stubs/WebBookingService) on this host, polled every 5 s.
INSERT INTO tbl_WebRefInfo (ParaName, ParaValue) VALUES
    ('WebTMSSvrRef', 'http://127.0.0.1:8780/WebBooking/WebServiceServer.asmx'),
    ('WebTMSLoginID', 'TMSWEB'),
    ('WebTMSLoginPasswd', 'tmsweb01'),
    ('WebTMSPollPeriod', '5000'),
    ('WebTMSProxy', ''),
    ('WebTMSMerchantID', '1001');
GO
-- Local changes queued for the web: a cancelled web reservation, an arrival, an arrival undone (of 5004,
-- which the web no longer holds: its sends fail, are marked R and then F).
INSERT INTO tbl_WebUpdate (OutletID, TableName, FieldName, FieldID, Type, Status, RetryTime) VALUES
    (2, 'tbl_Reservation', 'ReserveID', '5', 'resv_cancel', 'N', 0),
    (1, 'tbl_Reservation', 'ReserveID', '6', 'mark_arrival', 'N', 0),
    (1, 'tbl_Reservation', 'ReserveID', '7', 'mark_arrival', 'N', 0);
GO
