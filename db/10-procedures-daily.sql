-- Booth status, booths free on a market day, a vendor's late fee and a booth's coordinates.
--
-- Callers (src/): clsBoothStatus.vb (MRA_BoothStatus), clsQuickBoothRental.vb, .6.vb, .7.vb, .14.vb
-- (MRA_GetAllAvailableBooths*, MRA_ShowAvailableBooths), clsVendors.vb GetVendorLateFee
-- (MRA_VendorLateFeeAmount), clsVendorDirectory.vb VD_GetLatAndLong (spGetLatLong).
-- Callers read only the first result set, by column index.
--
-- Arguments that every booth list takes:
--   market day      text as the app sends it, e.g. 12/19/2026 (a time part is ignored)
--   booth number    '' = every booth; otherwise booth numbers separated by commas
--                   (MRA_GetAllAvailableBooths matches them exactly: its caller counts the rows
--                   of a re-check against the booths it asked for; the other lists also take a
--                   single value as the start of the booth numbers)
--   part            '' = every part (outside booths: parts 8 and 9), a part id or a part description
--   booths not in   '' or the booths already picked: A1,A2 or 'A1','A2'
--   second day      '' or a second market day; the booth must then be free on both days
--
-- A booth is taken on a day when it has, for that day:
--   an active BoothRentalDates row (not absent) or an active DailyRentals row, or, unless an
--   OnHoldSpaces row made it available that day and it was not rented again, a weekly,
--   combined weekly, monthly or combined monthly rental covering that weekday, or a
--   reservation: a reserved weekly booking of the same weekday within spm_num_MaxReservedWeeks
--   weeks before, or a reserved (combined) monthly booking of that weekday within
--   spm_num_MaxReservedMonths months before (the period lists of 11-procedures-periods.sql take
--   both limits as arguments). MRA_FillBookedBooths applies this rule for every booth list.
--
-- Daily, weekly and monthly rates come from DailyRentalCharges, WeeklyRentalCharges and
-- MonthlyRentalCharges, column <Mon><Ddd> of the market day (e.g. drc_cur_DecSatCharge).

-- Fills #Booked (MarketDate, BoothNumber, RentalType, VendorId, Charge) with the bookings of
-- every day in #Days (MarketDate, NextDate); the caller creates both tables. RentalType is the
-- RentalType id (1 daily, 2 monthly, 3 weekly, 4 combined monthly, 5 combined weekly, 6 quick
-- daily); a booth may appear more than once for a day. @Weeks and @Months are the reservation
-- limits (NULL: spm_num_MaxReservedWeeks and spm_num_MaxReservedMonths of Sysparms).
-- Used by the booth lists below and by the period procedures (11-procedures-periods.sql).
CREATE PROCEDURE MRA_FillBookedBooths
    @Weeks int = NULL,
    @Months int = NULL
AS
BEGIN
    IF @Weeks IS NULL
        SET @Weeks = ISNULL((SELECT MAX(spm_num_MaxReservedWeeks) FROM Sysparms), 0)
    IF @Months IS NULL
        SET @Months = ISNULL((SELECT MAX(spm_num_MaxReservedMonths) FROM Sysparms), 0)

    INSERT INTO #Booked (MarketDate, BoothNumber, RentalType, VendorId, Charge)
    SELECT D.MarketDate, R.brd_txt_BoothNumber, ISNULL(R.brd_num_RentalType, 1), ISNULL(R.brd_num_VendorId, 0),
           ISNULL(R.brd_cur_RentalCharges, 0)
    FROM #Days D
    INNER JOIN BoothRentalDates R ON R.brd_dtm_RentalDate >= D.MarketDate AND R.brd_dtm_RentalDate < D.NextDate
    WHERE R.brd_num_DeletionLog = 0 AND R.brd_bln_Absentee = 0

    INSERT INTO #Booked (MarketDate, BoothNumber, RentalType, VendorId, Charge)
    SELECT D.MarketDate, R.drn_txt_BoothNumber, 1, ISNULL(R.drn_num_VendorId, 0), ISNULL(R.drn_cur_RentalCharges, 0)
    FROM #Days D
    INNER JOIN DailyRentals R ON R.drn_dtm_RentalDay >= D.MarketDate AND R.drn_dtm_RentalDay < D.NextDate
    WHERE R.drn_num_DeletionLog = 0
      AND NOT EXISTS (SELECT 1 FROM #Booked K WHERE K.MarketDate = D.MarketDate AND K.BoothNumber = R.drn_txt_BoothNumber)

    INSERT INTO #Booked (MarketDate, BoothNumber, RentalType, VendorId, Charge)
    SELECT D.MarketDate, R.wrn_txt_BoothNumber, 3, ISNULL(R.wrn_num_VendorId, 0),
           CASE WHEN R.wrn_dtm_RentalWeekday >= D.MarketDate THEN ISNULL(R.wrn_cur_RentalCharges, 0) ELSE 0 END
    FROM #Days D
    INNER JOIN WeeklyRentals R
        ON (R.wrn_dtm_RentalWeekday >= D.MarketDate AND R.wrn_dtm_RentalWeekday < D.NextDate)
        OR (R.wrn_bln_BoothReserved = 1 AND @Weeks > 0 AND DATEPART(dw, R.wrn_dtm_RentalWeekday) = DATEPART(dw, D.MarketDate)
            AND R.wrn_dtm_RentalWeekday < D.MarketDate AND R.wrn_dtm_RentalWeekday >= DATEADD(d, -7 * @Weeks, D.MarketDate))
    WHERE R.wrn_num_DeletionLog = 0
      AND NOT EXISTS (SELECT 1 FROM OnHoldSpaces H
                      WHERE H.ohs_txt_BoothNumber = R.wrn_txt_BoothNumber AND H.ohs_bln_Rented = 0 AND H.ohs_bln_Deleted = 0
                        AND H.ohs_dtm_OnHoldDay >= D.MarketDate AND H.ohs_dtm_OnHoldDay < D.NextDate)
      AND NOT EXISTS (SELECT 1 FROM #Booked K WHERE K.MarketDate = D.MarketDate AND K.BoothNumber = R.wrn_txt_BoothNumber)

    INSERT INTO #Booked (MarketDate, BoothNumber, RentalType, VendorId, Charge)
    SELECT D.MarketDate, R.cwr_txt_BoothNumber, 5, ISNULL(R.cwr_num_VendorId, 0), 0
    FROM #Days D
    INNER JOIN CombinedWeeklyRentals R
        ON ((DATEPART(dw, D.MarketDate) = 1 AND R.cwr_bln_Sunday = 1) OR (DATEPART(dw, D.MarketDate) = 2 AND R.cwr_bln_Monday = 1)
            OR (DATEPART(dw, D.MarketDate) = 3 AND R.cwr_bln_Tuesday = 1) OR (DATEPART(dw, D.MarketDate) = 4 AND R.cwr_bln_Wednesday = 1)
            OR (DATEPART(dw, D.MarketDate) = 5 AND R.cwr_bln_Thursday = 1) OR (DATEPART(dw, D.MarketDate) = 6 AND R.cwr_bln_Friday = 1)
            OR (DATEPART(dw, D.MarketDate) = 7 AND R.cwr_bln_Saturday = 1))
       AND ((R.cwr_dtm_RentalStartDate < D.NextDate AND R.cwr_dtm_RentalEndDate >= D.MarketDate)
            OR (R.cwr_bln_BoothReserved = 1 AND @Weeks > 0 AND R.cwr_dtm_RentalEndDate < D.MarketDate
                AND R.cwr_dtm_RentalEndDate >= DATEADD(d, -7 * @Weeks, D.MarketDate)))
    WHERE R.cwr_bln_Deleted = 0
      AND NOT EXISTS (SELECT 1 FROM OnHoldSpaces H
                      WHERE H.ohs_txt_BoothNumber = R.cwr_txt_BoothNumber AND H.ohs_bln_Rented = 0 AND H.ohs_bln_Deleted = 0
                        AND H.ohs_dtm_OnHoldDay >= D.MarketDate AND H.ohs_dtm_OnHoldDay < D.NextDate)
      AND NOT EXISTS (SELECT 1 FROM #Booked K WHERE K.MarketDate = D.MarketDate AND K.BoothNumber = R.cwr_txt_BoothNumber)

    INSERT INTO #Booked (MarketDate, BoothNumber, RentalType, VendorId, Charge)
    SELECT D.MarketDate, R.mrn_txt_BoothNumber, 2, ISNULL(R.mrn_num_VendorId, 0),
           CASE WHEN R.mrn_dtm_RentalEndDate >= D.MarketDate THEN ISNULL(R.mrn_cur_RentalCharges, 0) ELSE 0 END
    FROM #Days D
    INNER JOIN MonthlyRentals R
        ON ((DATEPART(dw, D.MarketDate) = 1 AND R.mrn_bln_Sunday = 1) OR (DATEPART(dw, D.MarketDate) = 2 AND R.mrn_bln_Monday = 1)
            OR (DATEPART(dw, D.MarketDate) = 3 AND R.mrn_bln_Tuesday = 1) OR (DATEPART(dw, D.MarketDate) = 4 AND R.mrn_bln_Wednesday = 1)
            OR (DATEPART(dw, D.MarketDate) = 5 AND R.mrn_bln_Thursday = 1) OR (DATEPART(dw, D.MarketDate) = 6 AND R.mrn_bln_Friday = 1)
            OR (DATEPART(dw, D.MarketDate) = 7 AND R.mrn_bln_Saturday = 1))
       AND ((R.mrn_dtm_RentalStartDate < D.NextDate AND R.mrn_dtm_RentalEndDate >= D.MarketDate)
            OR (R.mrn_bln_BoothReserved = 1 AND @Months > 0
                AND R.mrn_txt_RentalYearMonth < LEFT(CONVERT(varchar(8), D.MarketDate, 112), 6)
                AND R.mrn_txt_RentalYearMonth >= LEFT(CONVERT(varchar(8), DATEADD(m, -@Months, D.MarketDate), 112), 6)))
    WHERE R.mrn_bln_Deleted = 0
      AND NOT EXISTS (SELECT 1 FROM OnHoldSpaces H
                      WHERE H.ohs_txt_BoothNumber = R.mrn_txt_BoothNumber AND H.ohs_bln_Rented = 0 AND H.ohs_bln_Deleted = 0
                        AND H.ohs_dtm_OnHoldDay >= D.MarketDate AND H.ohs_dtm_OnHoldDay < D.NextDate)
      AND NOT EXISTS (SELECT 1 FROM #Booked K WHERE K.MarketDate = D.MarketDate AND K.BoothNumber = R.mrn_txt_BoothNumber)

    INSERT INTO #Booked (MarketDate, BoothNumber, RentalType, VendorId, Charge)
    SELECT D.MarketDate, R.cmr_txt_BoothNumber, 4, ISNULL(R.cmr_num_VendorId, 0), 0
    FROM #Days D
    INNER JOIN CombinedMonthlyRentals R
        ON ((DATEPART(dw, D.MarketDate) = 1 AND R.cmr_bln_Sunday = 1) OR (DATEPART(dw, D.MarketDate) = 2 AND R.cmr_bln_Monday = 1)
            OR (DATEPART(dw, D.MarketDate) = 3 AND R.cmr_bln_Tuesday = 1) OR (DATEPART(dw, D.MarketDate) = 4 AND R.cmr_bln_Wednesday = 1)
            OR (DATEPART(dw, D.MarketDate) = 5 AND R.cmr_bln_Thursday = 1) OR (DATEPART(dw, D.MarketDate) = 6 AND R.cmr_bln_Friday = 1)
            OR (DATEPART(dw, D.MarketDate) = 7 AND R.cmr_bln_Saturday = 1))
       AND ((R.cmr_dtm_RentalStartDate < D.NextDate AND R.cmr_dtm_RentalEndDate >= D.MarketDate)
            OR (R.cmr_bln_BoothReserved = 1 AND @Months > 0
                AND R.cmr_txt_RentalYearMonth < LEFT(CONVERT(varchar(8), D.MarketDate, 112), 6)
                AND R.cmr_txt_RentalYearMonth >= LEFT(CONVERT(varchar(8), DATEADD(m, -@Months, D.MarketDate), 112), 6)))
    WHERE R.cmr_bln_Deleted = 0
      AND NOT EXISTS (SELECT 1 FROM OnHoldSpaces H
                      WHERE H.ohs_txt_BoothNumber = R.cmr_txt_BoothNumber AND H.ohs_bln_Rented = 0 AND H.ohs_bln_Deleted = 0
                        AND H.ohs_dtm_OnHoldDay >= D.MarketDate AND H.ohs_dtm_OnHoldDay < D.NextDate)
      AND NOT EXISTS (SELECT 1 FROM #Booked K WHERE K.MarketDate = D.MarketDate AND K.BoothNumber = R.cmr_txt_BoothNumber)
END
GO

-- Booth map of a layout part for one day (Booth_Status, Booth_Status_WithVenBal).
-- Arguments: @SearchByDate market day, @LayoutPart part id ('' = all parts).
-- One row per booth of the part, by booth number:
--   0 BoothNumber  1 RentalType (RentalType id; NULL = available, shown as "A")
--   2 VendorName (the renter; for a booth made available that day the vendor who gave it up)
--   3 BoothType  4 Price (the booking's rental charge, 0 when free)
--   5 BalanceDue (the renter's balance due, -ven_cur_OnAccount, 0 when free)
CREATE PROCEDURE MRA_BoothStatus
    @SearchByDate nvarchar(100) = '',
    @LayoutPart nvarchar(100) = ''
AS
BEGIN
    DECLARE @Day datetime

    SET @Day = CONVERT(datetime, CONVERT(varchar(10), CONVERT(datetime, ISNULL(@SearchByDate, '')), 101))
    SET @LayoutPart = ISNULL(@LayoutPart, '')

    SELECT brd_dtm_RentalDate AS MarketDate, brd_dtm_RentalDate AS NextDate INTO #Days FROM BoothRentalDates WHERE 1 = 0
    INSERT INTO #Days (MarketDate, NextDate) VALUES (@Day, DATEADD(d, 1, @Day))
    SELECT brd_dtm_RentalDate AS MarketDate, brd_txt_BoothNumber AS BoothNumber, brd_num_RentalType AS RentalType,
           brd_num_VendorId AS VendorId, brd_cur_RentalCharges AS Charge
    INTO #Booked FROM BoothRentalDates WHERE 1 = 0
    EXEC MRA_FillBookedBooths

    SELECT BoothNumber, MIN(RentalType) AS RentalType, MIN(VendorId) AS VendorId, MAX(Charge) AS Charge
    INTO #Status
    FROM #Booked
    GROUP BY BoothNumber

    INSERT INTO #Status (BoothNumber, RentalType, VendorId, Charge)
    SELECT H.ohs_txt_BoothNumber, CONVERT(int, NULL), MAX(H.ohs_num_VendorID), 0
    FROM OnHoldSpaces H
    WHERE H.ohs_dtm_OnHoldDay >= @Day AND H.ohs_dtm_OnHoldDay < DATEADD(d, 1, @Day)
      AND H.ohs_bln_Rented = 0 AND H.ohs_bln_Deleted = 0
      AND NOT EXISTS (SELECT 1 FROM #Status S WHERE S.BoothNumber = H.ohs_txt_BoothNumber)
    GROUP BY H.ohs_txt_BoothNumber

    SELECT L.lay_txt_BoothNumber AS BoothNumber,
           S.RentalType AS RentalType,
           ISNULL(V.ven_txt_VendorName, '') AS VendorName,
           L.lay_txt_BoothType AS BoothType,
           CONVERT(money, ISNULL(S.Charge, 0)) AS Price,
           CONVERT(money, CASE WHEN S.RentalType IS NULL THEN 0 ELSE ISNULL(-V.ven_cur_OnAccount, 0) END) AS BalanceDue
    FROM Layouts L
    LEFT JOIN #Status S ON S.BoothNumber = L.lay_txt_BoothNumber
    LEFT JOIN Vendors V ON V.ven_seq_VendorId = S.VendorId
    WHERE @LayoutPart = '' OR @LayoutPart = 'All Parts'
       OR CONVERT(varchar(20), L.lay_num_PartId) = @LayoutPart
       OR L.lay_num_PartId IN (SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = @LayoutPart)
    ORDER BY L.lay_txt_BoothNumber

    DROP TABLE #Status
    DROP TABLE #Booked
    DROP TABLE #Days
END
GO

-- The booth lists below in one: the booths free on the market day (and the second day), by
-- booth number, in the layout of @List:
--   1 MRA_GetAllAvailableBooths: booth numbers matched exactly, BoothNumber, BoothType, Price
--   2 MRA_GetAllAvailableBoothsMulti and the lists like it: BoothNumber, BoothType (at most 10
--     characters), Price, Price1 (daily rates of the two days), First6, Nsf, AppFee (0)
--   3 MRA_ShowAvailableBooths: BoothNumber, Description
--   4 MRA_GetAllAvailableBoothsOutSideBooths: '' = parts 8 and 9 (not 'All Parts'); BoothNumber,
--     Description (booth type, at most 10 characters), WeeklyRate, DailyRate, Amount (0),
--     MonthlyRate, Amount1 (0), the rates of the first day
CREATE PROCEDURE MRA_ListAvailableBooths
    @List int,
    @MarketDay nvarchar(100),
    @BoothNumber nvarchar(4000),
    @LayoutPart nvarchar(100),
    @BoothNotIn nvarchar(4000),
    @MarketDay1 nvarchar(100)
AS
BEGIN
    DECLARE @Day datetime
    DECLARE @Day1 datetime
    DECLARE @Booths nvarchar(4000)
    DECLARE @NotIn nvarchar(4000)
    DECLARE @Column varchar(10)
    DECLARE @Column1 varchar(10)
    DECLARE @sql nvarchar(1000)

    SET @Day = CONVERT(datetime, CONVERT(varchar(10), CONVERT(datetime, ISNULL(@MarketDay, '')), 101))
    SET @Day1 = @Day
    IF ISNULL(@MarketDay1, '') <> ''
        SET @Day1 = CONVERT(datetime, CONVERT(varchar(10), CONVERT(datetime, @MarketDay1), 101))
    SET @BoothNumber = ISNULL(@BoothNumber, '')
    SET @Booths = ',' + REPLACE(REPLACE(@BoothNumber, '''', ''), ' ', '') + ','
    SET @NotIn = ',' + REPLACE(REPLACE(ISNULL(@BoothNotIn, ''), '''', ''), ' ', '') + ','
    SET @LayoutPart = ISNULL(@LayoutPart, '')
    SET @Column = SUBSTRING('JanFebMarAprMayJunJulAugSepOctNovDec', DATEPART(m, @Day) * 3 - 2, 3)
        + SUBSTRING('SunMonTueWedThuFriSat', DATEPART(dw, @Day) * 3 - 2, 3)
    SET @Column1 = SUBSTRING('JanFebMarAprMayJunJulAugSepOctNovDec', DATEPART(m, @Day1) * 3 - 2, 3)
        + SUBSTRING('SunMonTueWedThuFriSat', DATEPART(dw, @Day1) * 3 - 2, 3)

    SELECT brd_dtm_RentalDate AS MarketDate, brd_dtm_RentalDate AS NextDate INTO #Days FROM BoothRentalDates WHERE 1 = 0
    INSERT INTO #Days (MarketDate, NextDate) VALUES (@Day, DATEADD(d, 1, @Day))
    IF @Day1 <> @Day
        INSERT INTO #Days (MarketDate, NextDate) VALUES (@Day1, DATEADD(d, 1, @Day1))
    SELECT brd_dtm_RentalDate AS MarketDate, brd_txt_BoothNumber AS BoothNumber, brd_num_RentalType AS RentalType,
           brd_num_VendorId AS VendorId, brd_cur_RentalCharges AS Charge
    INTO #Booked FROM BoothRentalDates WHERE 1 = 0
    EXEC MRA_FillBookedBooths

    -- Rates: 1 daily of the day, 2 daily of the second day, 3 weekly, 4 monthly.
    SELECT 0 AS Kind, drc_txt_BoothType AS BoothType, drc_cur_JanSunCharge AS Rate INTO #Rates FROM DailyRentalCharges WHERE 1 = 0
    SET @sql = 'INSERT INTO #Rates (Kind, BoothType, Rate)'
        + ' SELECT 1, drc_txt_BoothType, drc_cur_' + @Column + 'Charge FROM DailyRentalCharges'
        + ' UNION ALL SELECT 2, drc_txt_BoothType, drc_cur_' + @Column1 + 'Charge FROM DailyRentalCharges'
        + ' UNION ALL SELECT 3, wrc_txt_BoothType, wrc_cur_' + @Column + 'Charge FROM WeeklyRentalCharges'
        + ' UNION ALL SELECT 4, mrc_txt_BoothType, mrc_cur_' + @Column + 'Charge FROM MonthlyRentalCharges'
    EXEC (@sql)

    SELECT L.lay_txt_BoothNumber AS BoothNumber,
           L.lay_txt_BoothType AS BoothType,
           ISNULL(B.btp_txt_BoothDescription, L.lay_txt_BoothType) AS Description,
           CONVERT(money, ISNULL(R.Rate, 0)) AS Price,
           CONVERT(money, ISNULL(R1.Rate, 0)) AS Price1,
           CONVERT(money, ISNULL(W.Rate, 0)) AS WeeklyRate,
           CONVERT(money, ISNULL(M.Rate, 0)) AS MonthlyRate
    INTO #Free
    FROM Layouts L
    LEFT JOIN BoothTypes B ON B.btp_txt_BoothType = L.lay_txt_BoothType
    LEFT JOIN #Rates R ON R.Kind = 1 AND R.BoothType = L.lay_txt_BoothType
    LEFT JOIN #Rates R1 ON R1.Kind = 2 AND R1.BoothType = L.lay_txt_BoothType
    LEFT JOIN #Rates W ON W.Kind = 3 AND W.BoothType = L.lay_txt_BoothType
    LEFT JOIN #Rates M ON M.Kind = 4 AND M.BoothType = L.lay_txt_BoothType
    WHERE ((@LayoutPart = '' AND (@List <> 4 OR L.lay_num_PartId IN (8, 9)))
           OR (@LayoutPart = 'All Parts' AND @List <> 4)
           OR CONVERT(varchar(20), L.lay_num_PartId) = @LayoutPart
           OR L.lay_num_PartId IN (SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = @LayoutPart))
      AND ((@List = 1 AND @Booths = ',,')
           OR (@List <> 1 AND (@BoothNumber = '' OR L.lay_txt_BoothNumber LIKE @BoothNumber + '%'))
           OR @Booths LIKE '%,' + REPLACE(L.lay_txt_BoothNumber, ' ', '') + ',%')
      AND @NotIn NOT LIKE '%,' + REPLACE(L.lay_txt_BoothNumber, ' ', '') + ',%'
      AND NOT EXISTS (SELECT 1 FROM #Booked K WHERE K.BoothNumber = L.lay_txt_BoothNumber)

    IF @List = 1
        SELECT BoothNumber, BoothType, Price FROM #Free ORDER BY BoothNumber
    IF @List = 2
        SELECT BoothNumber, LEFT(BoothType, 10) AS BoothType, Price, Price1,
               CONVERT(money, 0) AS First6, CONVERT(money, 0) AS Nsf, CONVERT(money, 0) AS AppFee
        FROM #Free ORDER BY BoothNumber
    IF @List = 3
        SELECT BoothNumber, Description FROM #Free ORDER BY BoothNumber
    IF @List = 4
        SELECT BoothNumber, LEFT(BoothType, 10) AS Description, WeeklyRate, Price AS DailyRate, CONVERT(money, 0) AS Amount,
               MonthlyRate, CONVERT(money, 0) AS Amount1
        FROM #Free ORDER BY BoothNumber

    DROP TABLE #Free
    DROP TABLE #Rates
    DROP TABLE #Booked
    DROP TABLE #Days
END
GO

-- Booths free on a market day with their daily rate (ListAvailableBooths, and the re-check
-- before every quick booth rental: RecheckBoothAvailablity asks for a comma list of booths and
-- needs exactly one row per booth of the list that is still free).
-- Arguments: market day, booth numbers (exact), part, booths not in.
-- Result, by booth number: 0 BoothNumber  1 BoothType  2 Price (daily rate of the day)
CREATE PROCEDURE MRA_GetAllAvailableBooths
    @MarketDay nvarchar(100) = '',
    @BoothNumber nvarchar(4000) = '',
    @LayoutPart nvarchar(100) = '',
    @BoothNotIn nvarchar(4000) = ''
AS
BEGIN
    EXEC MRA_ListAvailableBooths 1, @MarketDay, @BoothNumber, @LayoutPart, @BoothNotIn, ''
END
GO

-- Booths free on a market day and on a second one (ListAvailableBoothsMulti).
-- Arguments: market day, booth number, part, booths not in, second market day ('' = the same day).
-- Result, by booth number: 0 BoothNumber  1 BoothType (at most 10 characters)
--   2 Price (daily rate of the first day)  3 Price1 (daily rate of the second day)
--   4 First6  5 Nsf  6 AppFee (fees this database keeps no rates for: 0)
CREATE PROCEDURE MRA_GetAllAvailableBoothsMulti
    @MarketDay nvarchar(100) = '',
    @BoothNumber nvarchar(4000) = '',
    @LayoutPart nvarchar(100) = '',
    @BoothNotIn nvarchar(4000) = '',
    @MarketDay1 nvarchar(100) = ''
AS
BEGIN
    EXEC MRA_ListAvailableBooths 2, @MarketDay, @BoothNumber, @LayoutPart, @BoothNotIn, @MarketDay1
END
GO

-- Same arguments and result as MRA_GetAllAvailableBoothsMulti (ListAvailableBoothsDaily).
CREATE PROCEDURE MRA_GetAllAvailableBoothsDaily
    @MarketDay nvarchar(100) = '',
    @BoothNumber nvarchar(4000) = '',
    @LayoutPart nvarchar(100) = '',
    @BoothNotIn nvarchar(4000) = '',
    @MarketDay1 nvarchar(100) = ''
AS
BEGIN
    EXEC MRA_ListAvailableBooths 2, @MarketDay, @BoothNumber, @LayoutPart, @BoothNotIn, @MarketDay1
END
GO

-- MRA_GetAllAvailableBoothsDaily for market 1, which passes a trailing slab number (2). This
-- database keeps one daily rate per booth type and day, so the slab does not change the rates.
CREATE PROCEDURE MRA_GetAllAvailableBoothsDailySlabwise
    @MarketDay nvarchar(100) = '',
    @BoothNumber nvarchar(4000) = '',
    @LayoutPart nvarchar(100) = '',
    @BoothNotIn nvarchar(4000) = '',
    @MarketDay1 nvarchar(100) = '',
    @Slab int = 0
AS
BEGIN
    EXEC MRA_ListAvailableBooths 2, @MarketDay, @BoothNumber, @LayoutPart, @BoothNotIn, @MarketDay1
END
GO

-- Booths free on a market day (and a second one) with their description (ShowAvailableBooths).
-- Arguments: market day, booth number, part, booths not in, second market day.
-- Result, by booth number: 0 BoothNumber  1 Description (booth type description, else the type)
CREATE PROCEDURE MRA_ShowAvailableBooths
    @MarketDay nvarchar(100) = '',
    @BoothNumber nvarchar(4000) = '',
    @LayoutPart nvarchar(100) = '',
    @BoothNotIn nvarchar(4000) = '',
    @MarketDay1 nvarchar(100) = ''
AS
BEGIN
    EXEC MRA_ListAvailableBooths 3, @MarketDay, @BoothNumber, @LayoutPart, @BoothNotIn, @MarketDay1
END
GO

-- Outside booths (parts 8 and 9) free on a market day (and a second one) with their rates
-- (ListAvailableBoothsOutsideBooths, called by parameter name).
-- Result, by booth number: 0 BoothNumber  1 Description (booth type, at most 10 characters)
--   2 WeeklyRate  3 DailyRate  4 Amount  5 MonthlyRate  6 Amount1
--   (rates of the first day; the two amounts are fees this database keeps no rates for: 0)
CREATE PROCEDURE MRA_GetAllAvailableBoothsOutSideBooths
    @SearchByDate nvarchar(100) = '',
    @BoothNumber nvarchar(4000) = '',
    @LayoutPart nvarchar(100) = '',
    @BoothNotIn nvarchar(4000) = '',
    @SearchByDate1 nvarchar(100) = ''
AS
BEGIN
    EXEC MRA_ListAvailableBooths 4, @SearchByDate, @BoothNumber, @LayoutPart, @BoothNotIn, @SearchByDate1
END
GO

-- A vendor's late fee (GetVendorLateFee: EXEC MRA_VendorLateFeeAmount <vendor id>; GetVendorDue
-- and the payments split the answer on ':'). Always one row:
--   0 LateFeeAmount (money, never NULL)
--   1 PaymentDueDate, mm/dd/yyyy text without ':' (stored as the payment's arc_dtm_PaymentDueDate):
--     the earliest due date of the vendor's open receipts, else the last day of this month
--   2 DateAccrued: mm/dd/yyyy from which the fee runs, or 'Zero' when there is no fee
-- Sysparms: spm_bln_ApplyLateFee, spm_num_Day (days after the bill date a receipt without its
-- own due date falls due), spm_num_GracePeriod (days after the due date before the fee runs),
-- spm_num_LateFeeAmount (an amount when spm_bln_FixedAmount is set, else a percentage of the
-- balance due), spm_bln_FlatFee (charged once; otherwise once for every month begun since the
-- fee started to run). The fees already charged on the vendor's receipts billed since the fee
-- started to run are taken off, never below 0. No fee for a vendor with ven_bln_ExemptLateFee or
-- without a balance due.
CREATE PROCEDURE MRA_VendorLateFeeAmount
    @VendorId bigint = 0
AS
BEGIN
    DECLARE @Today datetime
    DECLARE @Apply int
    DECLARE @DueDays int
    DECLARE @Grace int
    DECLARE @Amount money
    DECLARE @Fixed int
    DECLARE @Flat int
    DECLARE @Exempt int
    DECLARE @Balance money
    DECLARE @Due datetime
    DECLARE @Late datetime
    DECLARE @Months int
    DECLARE @Fee money
    DECLARE @Charged money
    DECLARE @Accrued varchar(10)

    SET @Today = CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 101))
    SET @Apply = (SELECT COUNT(*) FROM Sysparms WHERE spm_bln_ApplyLateFee = 1)
    SET @DueDays = ISNULL((SELECT MAX(spm_num_Day) FROM Sysparms), 0)
    SET @Grace = ISNULL((SELECT MAX(spm_num_GracePeriod) FROM Sysparms), 0)
    SET @Amount = ISNULL((SELECT MAX(spm_num_LateFeeAmount) FROM Sysparms), 0)
    SET @Fixed = (SELECT COUNT(*) FROM Sysparms WHERE spm_bln_FixedAmount = 1)
    SET @Flat = (SELECT COUNT(*) FROM Sysparms WHERE spm_bln_FlatFee = 1)
    SET @Exempt = (SELECT COUNT(*) FROM Vendors WHERE ven_seq_VendorId = @VendorId AND ven_bln_ExemptLateFee = 1)
    SET @Balance = ISNULL((SELECT -ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = @VendorId), 0)
    SET @Due = (SELECT MIN(ISNULL(arc_dtm_PaymentDueDate, DATEADD(d, @DueDays, arc_dtm_BillDate)))
                FROM AccountReceipts
                WHERE arc_num_VendorId = @VendorId AND arc_bln_IsOpen = 1 AND arc_bln_Deleted = 0)
    SET @Fee = 0
    SET @Accrued = 'Zero'

    IF @Due IS NULL
        SET @Due = DATEADD(d, -1, DATEADD(m, 1, CONVERT(datetime, LEFT(CONVERT(varchar(8), @Today, 112), 6) + '01')))
    ELSE
    BEGIN
        SET @Due = CONVERT(datetime, CONVERT(varchar(10), @Due, 101))
        SET @Late = DATEADD(d, @Grace, @Due)
        IF @Apply > 0 AND @Exempt = 0 AND @Balance > 0 AND @Today > @Late
        BEGIN
            IF @Fixed > 0
                SET @Fee = @Amount
            ELSE
                SET @Fee = ROUND(@Balance * @Amount / 100, 2)
            IF @Flat = 0
            BEGIN
                SET @Months = (DATEPART(yy, @Today) * 12 + DATEPART(m, @Today)) - (DATEPART(yy, @Late) * 12 + DATEPART(m, @Late))
                IF DATEPART(d, @Today) >= DATEPART(d, @Late)
                    SET @Months = @Months + 1
                SET @Fee = @Fee * @Months
            END
            SET @Charged = ISNULL((SELECT SUM(arc_cur_LateFeeAmount) FROM AccountReceipts
                                   WHERE arc_num_VendorId = @VendorId AND arc_bln_Deleted = 0
                                     AND arc_dtm_BillDate >= @Late), 0)
            SET @Fee = @Fee - @Charged
            IF @Fee < 0
                SET @Fee = 0
            IF @Fee > 0
                SET @Accrued = CONVERT(varchar(10), @Late, 101)
        END
    END

    SELECT CONVERT(money, ISNULL(@Fee, 0)) AS LateFeeAmount,
           CONVERT(varchar(10), @Due, 101) AS PaymentDueDate,
           @Accrued AS DateAccrued
END
GO

-- A booth's map coordinates (VendorDirectory_GetLatAndLong: answers "lat,long", or "0" when no row).
-- Result: 0 Latitude  1 Longitude; no row when the booth is unknown or has no coordinates.
CREATE PROCEDURE spGetLatLong
    @BoothNo nvarchar(50) = ''
AS
BEGIN
    SELECT lay_num_Latitude AS Latitude, lay_num_Longitude AS Longitude
    FROM Layouts
    WHERE lay_txt_BoothNumber = @BoothNo
      AND lay_num_Latitude IS NOT NULL AND lay_num_Longitude IS NOT NULL
END
GO
