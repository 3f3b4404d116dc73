-- Booths free for a whole rental period (weekly, combined weekly, monthly, combined monthly).
--
-- The web service calls these by bare name with positional arguments (the period lists of
-- clsQuickBoothRental and its market days and outside booths). The four period procedures
-- share one argument list of 25 values and one result layout:
--
--   Arguments (text arguments that the caller quotes twice arrive with their quotes, e.g. '12/19/2026'):
--    1 first market date  2 last market date  3 period start  4 period end  5 start yyyyMM  6 end yyyyMM
--    7 market dates as a list of quoted dates: '12/19/2026','12/20/2026'   8 number of market dates
--    9 market-day codes  10 charge expression over the charge table, e.g. wrc_cur_DecSatCharge+wrc_cur_DecSunCharge
--   11 weeks a weekly booking stays reserved (spm_num_MaxReservedWeeks)
--   12 months a monthly booking stays reserved (spm_num_MaxReservedMonths)
--   13 weekday position of the first date  14 vendor vacation allowed  15-21 Monday..Sunday selected
--   22 booth number: '' or the start of the booth numbers  23 part id ('' = all parts)
--   24 booths to leave out: '' or 'A1','A2' (A1,A2 also works)
--   25 per-weekday charge select list (not needed here)
--   Only 7, 10, 11, 12, 22, 23 and 24 decide the answer; the market-date list is the period.
--
--   Result, one row per booth that is free on every market date of the list, by booth number:
--    0 BoothNumber  1 BoothType (at most 10 characters)  2 Charge for the period  3 BoothDescription
--    4 SalesTax (with the sales tax on the second-level tax)  5 SecondLevelTax
--    6 OtherRentalSalesTax  7 OtherRentalSecondTax (no other items in a booth list: 0)
--    8 ChargePerDay  9 MarketDays  10 Total (charge and taxes)
--   11 AutoCheckIn: 'True' when same-day bookings check the vendor in and the first date is today
--
-- A booth is taken on a market date by the rule of MRA_FillBookedBooths (10-procedures-daily.sql),
-- with the reserved weeks and months of arguments 11 and 12.
--
-- The charge expression and the date list are built by the service from dates, never from the
-- client's text; only they go into the dynamic SQL. The client's booth, part and exclusion
-- values are used as parameters in static SQL.

-- The four period procedures in one: @ChargeTable and @Prefix name the charge table and its
-- column prefix (WeeklyRentalCharges wrc, CombinedWeeklyCharges cwc, MonthlyRentalCharges mrc,
-- CombinedMonthlyCharges cmc); the other arguments are those of the same name above.
CREATE PROCEDURE SPR_MR_ListAvailableBooths
    @ChargeTable varchar(50),
    @Prefix varchar(3),
    @MarketDates varchar(max),
    @ChargeColumns varchar(max),
    @WeeklyReservationPeriod int,
    @MonthlyReservationPeriod int,
    @BoothNumber varchar(100),
    @PartId varchar(50),
    @BoothNotIn varchar(max)
AS
BEGIN
    DECLARE @sql varchar(max)
    DECLARE @Today datetime
    DECLARE @FirstDate datetime
    DECLARE @DayCount int
    DECLARE @RentalTaxable int
    DECLARE @SalesTaxPct decimal(9, 4)
    DECLARE @SecondTaxable int
    DECLARE @SecondTaxPct decimal(9, 4)
    DECLARE @TaxOnSecond int
    DECLARE @CheckInVendor int
    DECLARE @AutoCheckIn varchar(5)

    SET @WeeklyReservationPeriod = ISNULL(@WeeklyReservationPeriod, 0)
    SET @MonthlyReservationPeriod = ISNULL(@MonthlyReservationPeriod, 0)
    SET @BoothNumber = ISNULL(@BoothNumber, '')
    SET @PartId = ISNULL(@PartId, '')
    SET @BoothNotIn = ISNULL(@BoothNotIn, '')
    SET @ChargeColumns = ISNULL(@ChargeColumns, '')
    IF LEFT(@ChargeColumns, 1) = '+'
        SET @ChargeColumns = '0' + @ChargeColumns
    IF @ChargeColumns = ''
        SET @ChargeColumns = '0'

    SELECT brd_dtm_RentalDate AS MarketDate INTO #MarketDates FROM BoothRentalDates WHERE 1 = 0
    IF ISNULL(@MarketDates, '') <> ''
    BEGIN
        SET @sql = 'INSERT INTO #MarketDates (MarketDate) SELECT CONVERT(datetime, ' + REPLACE(@MarketDates, ',', ') UNION ALL SELECT CONVERT(datetime, ') + ')'
        EXEC (@sql)
    END

    SELECT wrc_txt_BoothType AS BoothType, wrc_cur_JanSunCharge AS Charge INTO #BoothCharges FROM WeeklyRentalCharges WHERE 1 = 0
    SET @sql = 'INSERT INTO #BoothCharges (BoothType, Charge) SELECT ' + @Prefix + '_txt_BoothType, ISNULL(' + @ChargeColumns + ', 0) FROM ' + @ChargeTable
    EXEC (@sql)

    SELECT DISTINCT CONVERT(datetime, CONVERT(varchar(10), MarketDate, 101)) AS MarketDate INTO #Dates FROM #MarketDates
    SELECT MarketDate, DATEADD(d, 1, MarketDate) AS NextDate INTO #Days FROM #Dates
    SELECT brd_dtm_RentalDate AS MarketDate, brd_txt_BoothNumber AS BoothNumber, brd_num_RentalType AS RentalType,
           brd_num_VendorId AS VendorId, brd_cur_RentalCharges AS Charge
    INTO #Booked FROM BoothRentalDates WHERE 1 = 0
    EXEC MRA_FillBookedBooths @WeeklyReservationPeriod, @MonthlyReservationPeriod

    SET @Today = CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 101))
    SET @FirstDate = (SELECT MIN(MarketDate) FROM #Days)
    SET @DayCount = (SELECT COUNT(*) FROM #Days)
    SET @RentalTaxable = ISNULL((SELECT CASE WHEN spm_bln_RentalTaxable = 1 THEN 1 ELSE 0 END FROM Sysparms), 0)
    SET @SalesTaxPct = ISNULL((SELECT spm_num_RentalTaxPercentage FROM Sysparms), 0)
    SET @SecondTaxable = ISNULL((SELECT CASE WHEN spm_bln_RentalSecondTaxable = 1 THEN 1 ELSE 0 END FROM Sysparms), 0)
    SET @SecondTaxPct = ISNULL((SELECT spm_num_RentalSecondTaxPercentage FROM Sysparms), 0)
    SET @TaxOnSecond = ISNULL((SELECT CASE WHEN spm_bln_ApplyRentalTaxOnSecond = 1 THEN 1 ELSE 0 END FROM Sysparms), 0)
    SET @CheckInVendor = ISNULL((SELECT CASE WHEN spm_bln_CheckInVendor = 1 THEN 1 ELSE 0 END FROM Sysparms), 0)
    IF @CheckInVendor = 1 AND @FirstDate = @Today
        SET @AutoCheckIn = 'True'
    ELSE
        SET @AutoCheckIn = 'False'

    SELECT L.lay_txt_BoothNumber AS BoothNumber,
           LEFT(L.lay_txt_BoothType, 10) AS BoothType,
           C.Charge AS Charge,
           ISNULL(B.btp_txt_BoothDescription, '') AS BoothDescription,
           CASE WHEN @RentalTaxable = 1 AND B.btp_bln_SalesTaxApplicable = 1
                THEN CONVERT(decimal(12, 2), C.Charge * @SalesTaxPct / 100) ELSE 0 END AS SalesTax,
           CASE WHEN @SecondTaxable = 1 AND B.btp_bln_SecondLevelTaxApplicable = 1
                THEN CONVERT(decimal(12, 2), C.Charge * @SecondTaxPct / 100) ELSE 0 END AS SecondLevelTax,
           CASE WHEN @TaxOnSecond = 1 AND @SecondTaxable = 1 AND B.btp_bln_SecondLevelTaxApplicable = 1
                THEN CONVERT(decimal(12, 2), CONVERT(decimal(12, 2), C.Charge * @SecondTaxPct / 100) * @SalesTaxPct / 100) ELSE 0 END AS TaxOnSecond
    INTO #Available
    FROM Layouts L
    INNER JOIN BoothTypes B ON B.btp_txt_BoothType = L.lay_txt_BoothType
    INNER JOIN #BoothCharges C ON C.BoothType = L.lay_txt_BoothType
    WHERE (@PartId = '' OR CONVERT(varchar(20), L.lay_num_PartId) = @PartId)
      AND (@BoothNumber = '' OR L.lay_txt_BoothNumber LIKE @BoothNumber + '%')
      AND ',' + REPLACE(REPLACE(@BoothNotIn, '''', ''), ' ', '') + ',' NOT LIKE '%,' + REPLACE(L.lay_txt_BoothNumber, ' ', '') + ',%'
      AND EXISTS (SELECT 1 FROM #Days)
      AND NOT EXISTS (SELECT 1 FROM #Booked K WHERE K.BoothNumber = L.lay_txt_BoothNumber)

    SELECT BoothNumber,
           BoothType,
           CONVERT(money, Charge) AS Charge,
           BoothDescription,
           CONVERT(money, SalesTax + TaxOnSecond) AS SalesTax,
           CONVERT(money, SecondLevelTax) AS SecondLevelTax,
           CONVERT(money, 0) AS OtherRentalSalesTax,
           CONVERT(money, 0) AS OtherRentalSecondTax,
           CONVERT(money, CONVERT(decimal(12, 2), Charge / @DayCount)) AS ChargePerDay,
           @DayCount AS MarketDays,
           CONVERT(money, Charge + SalesTax + TaxOnSecond + SecondLevelTax) AS Total,
           @AutoCheckIn AS AutoCheckIn
    FROM #Available
    ORDER BY BoothNumber
END
GO

-- Weekly: charge = one WeeklyRentalCharges day rate per market date (wrc_cur_<Mon><Ddd>Charge).

CREATE PROCEDURE SPR_MR_GetAvailableBoothsWeekly
    @FirstMarketDate varchar(50) = '',
    @LastMarketDate varchar(50) = '',
    @PeriodStart varchar(50) = '',
    @PeriodEnd varchar(50) = '',
    @StartYearMonth varchar(50) = '',
    @EndYearMonth varchar(50) = '',
    @MarketDates varchar(max) = '',
    @MarketDateCount int = 0,
    @MarketDayCodes varchar(100) = '',
    @ChargeColumns varchar(max) = '',
    @WeeklyReservationPeriod int = 0,
    @MonthlyReservationPeriod int = 0,
    @StartDayPosition int = 0,
    @AllowVacation int = 0,
    @Monday int = 0,
    @Tuesday int = 0,
    @Wednesday int = 0,
    @Thursday int = 0,
    @Friday int = 0,
    @Saturday int = 0,
    @Sunday int = 0,
    @BoothNumber varchar(100) = '',
    @PartId varchar(50) = '',
    @BoothNotIn varchar(max) = '',
    @DayChargeColumns varchar(max) = ''
AS
BEGIN
    EXEC SPR_MR_ListAvailableBooths 'WeeklyRentalCharges', 'wrc', @MarketDates, @ChargeColumns,
        @WeeklyReservationPeriod, @MonthlyReservationPeriod, @BoothNumber, @PartId, @BoothNotIn
END
GO

-- Combined weekly: charge = one CombinedWeeklyCharges rate per week, by month (cwc_cur_<Mon>Charge).

CREATE PROCEDURE SPR_MR_GetAvailableBoothsCombinedWeekly
    @FirstMarketDate varchar(50) = '',
    @LastMarketDate varchar(50) = '',
    @PeriodStart varchar(50) = '',
    @PeriodEnd varchar(50) = '',
    @StartYearMonth varchar(50) = '',
    @EndYearMonth varchar(50) = '',
    @MarketDates varchar(max) = '',
    @MarketDateCount int = 0,
    @MarketDayCodes varchar(100) = '',
    @ChargeColumns varchar(max) = '',
    @WeeklyReservationPeriod int = 0,
    @MonthlyReservationPeriod int = 0,
    @StartDayPosition int = 0,
    @AllowVacation int = 0,
    @Monday int = 0,
    @Tuesday int = 0,
    @Wednesday int = 0,
    @Thursday int = 0,
    @Friday int = 0,
    @Saturday int = 0,
    @Sunday int = 0,
    @BoothNumber varchar(100) = '',
    @PartId varchar(50) = '',
    @BoothNotIn varchar(max) = '',
    @DayChargeColumns varchar(max) = ''
AS
BEGIN
    EXEC SPR_MR_ListAvailableBooths 'CombinedWeeklyCharges', 'cwc', @MarketDates, @ChargeColumns,
        @WeeklyReservationPeriod, @MonthlyReservationPeriod, @BoothNumber, @PartId, @BoothNotIn
END
GO

-- Monthly: charge = one MonthlyRentalCharges rate per month and weekday (mrc_cur_<Mon><Ddd>Charge).

CREATE PROCEDURE SPR_MR_GetAvailableBoothsMonthly
    @FirstMarketDate varchar(50) = '',
    @LastMarketDate varchar(50) = '',
    @PeriodStart varchar(50) = '',
    @PeriodEnd varchar(50) = '',
    @StartYearMonth varchar(50) = '',
    @EndYearMonth varchar(50) = '',
    @MarketDates varchar(max) = '',
    @MarketDateCount int = 0,
    @MarketDayCodes varchar(100) = '',
    @ChargeColumns varchar(max) = '',
    @WeeklyReservationPeriod int = 0,
    @MonthlyReservationPeriod int = 0,
    @StartDayPosition int = 0,
    @AllowVacation int = 0,
    @Monday int = 0,
    @Tuesday int = 0,
    @Wednesday int = 0,
    @Thursday int = 0,
    @Friday int = 0,
    @Saturday int = 0,
    @Sunday int = 0,
    @BoothNumber varchar(100) = '',
    @PartId varchar(50) = '',
    @BoothNotIn varchar(max) = '',
    @DayChargeColumns varchar(max) = ''
AS
BEGIN
    EXEC SPR_MR_ListAvailableBooths 'MonthlyRentalCharges', 'mrc', @MarketDates, @ChargeColumns,
        @WeeklyReservationPeriod, @MonthlyReservationPeriod, @BoothNumber, @PartId, @BoothNotIn
END
GO

-- Combined monthly: charge = one CombinedMonthlyCharges rate per month (cmc_cur_<Mon>Charge).

CREATE PROCEDURE SPR_MR_GetAvailableBoothsCombinedMonthly
    @FirstMarketDate varchar(50) = '',
    @LastMarketDate varchar(50) = '',
    @PeriodStart varchar(50) = '',
    @PeriodEnd varchar(50) = '',
    @StartYearMonth varchar(50) = '',
    @EndYearMonth varchar(50) = '',
    @MarketDates varchar(max) = '',
    @MarketDateCount int = 0,
    @MarketDayCodes varchar(100) = '',
    @ChargeColumns varchar(max) = '',
    @WeeklyReservationPeriod int = 0,
    @MonthlyReservationPeriod int = 0,
    @StartDayPosition int = 0,
    @AllowVacation int = 0,
    @Monday int = 0,
    @Tuesday int = 0,
    @Wednesday int = 0,
    @Thursday int = 0,
    @Friday int = 0,
    @Saturday int = 0,
    @Sunday int = 0,
    @BoothNumber varchar(100) = '',
    @PartId varchar(50) = '',
    @BoothNotIn varchar(max) = '',
    @DayChargeColumns varchar(max) = ''
AS
BEGIN
    EXEC SPR_MR_ListAvailableBooths 'CombinedMonthlyCharges', 'cmc', @MarketDates, @ChargeColumns,
        @WeeklyReservationPeriod, @MonthlyReservationPeriod, @BoothNumber, @PartId, @BoothNotIn
END
GO

-- Combined monthly for the market that runs its months from the first Monday (MarketID 50).
-- The first procedure turns the chosen start and end months ("December 2026" or a date) into one
-- row; the service keeps the last row it gets and hands its six values to the second one:
--   0 PartId ('' = all parts)  1 FromYearMonth  2 ThruYearMonth (yyyyMM of the chosen months)
--   3 FromDate: the first Monday of the start month, or today when that is later (MM/dd/yyyy)
--   4 ThruDate: the day before the first Monday of the month after the end month (MM/dd/yyyy)
--   5 BoothTypes ('' = all)
-- No row comes back when the start month is empty.

CREATE PROCEDURE SPR_MR_GetAvailableBoothsCombinedMonthlyDates_FirstMonday
    @StartPeriod varchar(50) = '',
    @EndPeriod varchar(50) = ''
AS
BEGIN
    DECLARE @Start datetime
    DECLARE @End datetime
    DECLARE @FromDate datetime
    DECLARE @ThruDate datetime
    DECLARE @Today datetime

    SET @StartPeriod = ISNULL(@StartPeriod, '')
    SET @EndPeriod = ISNULL(@EndPeriod, '')
    IF @EndPeriod = ''
        SET @EndPeriod = @StartPeriod
    SET @Today = CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 101))

    IF @StartPeriod <> ''
    BEGIN
        IF @StartPeriod LIKE '%/%'
            SET @Start = CONVERT(datetime, @StartPeriod)
        ELSE
            SET @Start = CONVERT(datetime, '1 ' + @StartPeriod)
        IF @EndPeriod LIKE '%/%'
            SET @End = CONVERT(datetime, @EndPeriod)
        ELSE
            SET @End = CONVERT(datetime, '1 ' + @EndPeriod)

        SET @Start = CONVERT(datetime, LEFT(CONVERT(varchar(8), @Start, 112), 6) + '01')
        SET @End = CONVERT(datetime, LEFT(CONVERT(varchar(8), DATEADD(m, 1, @End), 112), 6) + '01')
        SET @FromDate = DATEADD(d, CASE DATEPART(dw, @Start) WHEN 1 THEN 1 WHEN 2 THEN 0 ELSE 9 - DATEPART(dw, @Start) END, @Start)
        SET @ThruDate = DATEADD(d, CASE DATEPART(dw, @End) WHEN 1 THEN 0 WHEN 2 THEN -1 ELSE 8 - DATEPART(dw, @End) END, @End)
        IF @FromDate < @Today
            SET @FromDate = @Today
    END

    SELECT '' AS PartId,
           LEFT(CONVERT(varchar(8), @Start, 112), 6) AS FromYearMonth,
           LEFT(CONVERT(varchar(8), DATEADD(m, -1, @End), 112), 6) AS ThruYearMonth,
           CONVERT(varchar(10), @FromDate, 101) AS FromDate,
           CONVERT(varchar(10), @ThruDate, 101) AS ThruDate,
           '' AS BoothTypes
    FROM Sysparms
    WHERE @Start IS NOT NULL
END
GO

-- Booths free from FromDate through ThruDate, priced by CombinedMonthlyCharges for every month
-- from FromYearMonth through ThruYearMonth. The arguments are the six values of the procedure
-- above, then the market code (3 for MarketID 50, 0 otherwise, when the six are empty and no row
-- comes back). A booth is taken when any rental of any kind lies in the span, or a reserved
-- weekly or (combined) monthly booking still holds it at FromDate (Sysparms reservation limits).
-- Result: 0 BoothNumber  1 BoothType  2 BoothDescription  3 FromDate  4 IsExcluded ('False')
--         5 ThruDate  6 Space (booth type, at most 10 characters)  7 Months  8 Charge

CREATE PROCEDURE SPR_MR_GetAvailableBoothsCombinedMonthly_FirstMonday
    @PartId varchar(50) = '',
    @FromYearMonth varchar(50) = '',
    @ThruYearMonth varchar(50) = '',
    @FromDate varchar(50) = '',
    @ThruDate varchar(50) = '',
    @BoothTypes varchar(max) = '',
    @MarketCode int = 0
AS
BEGIN
    DECLARE @From datetime
    DECLARE @ThruNext datetime
    DECLARE @FirstMonth int
    DECLARE @LastMonth int
    DECLARE @ReservedWeeks int
    DECLARE @ReservedMonths int
    DECLARE @WeekReservedFrom datetime
    DECLARE @FromMonth varchar(6)
    DECLARE @MonthReservedFrom varchar(6)

    SET @PartId = ISNULL(@PartId, '')
    IF ISNULL(@FromDate, '') <> '' AND ISNULL(@ThruDate, '') <> '' AND ISNULL(@FromYearMonth, '') <> '' AND ISNULL(@ThruYearMonth, '') <> ''
    BEGIN
        SET @From = CONVERT(datetime, @FromDate)
        SET @ThruNext = DATEADD(d, 1, CONVERT(datetime, @ThruDate))
        -- Months counted from year 0, so that month k of the year is (index % 12) + 1.
        SET @FirstMonth = CONVERT(int, LEFT(@FromYearMonth, 4)) * 12 + CONVERT(int, RIGHT(@FromYearMonth, 2)) - 1
        SET @LastMonth = CONVERT(int, LEFT(@ThruYearMonth, 4)) * 12 + CONVERT(int, RIGHT(@ThruYearMonth, 2)) - 1
    END
    SET @ReservedWeeks = ISNULL((SELECT spm_num_MaxReservedWeeks FROM Sysparms), 0)
    SET @ReservedMonths = ISNULL((SELECT spm_num_MaxReservedMonths FROM Sysparms), 0)
    SET @WeekReservedFrom = DATEADD(d, -7 * @ReservedWeeks, @From)
    SET @FromMonth = LEFT(CONVERT(varchar(8), @From, 112), 6)
    SET @MonthReservedFrom = LEFT(CONVERT(varchar(8), DATEADD(m, -@ReservedMonths, @From), 112), 6)

    -- Each month's charge counts once for every time that month lies between the two months:
    -- (@LastMonth - k) / 12 - (@FirstMonth - 1 - k) / 12 for month k + 1.
    SELECT L.lay_txt_BoothNumber AS BoothNumber,
           L.lay_txt_BoothType AS BoothType,
           ISNULL(B.btp_txt_BoothDescription, '') AS BoothDescription,
           CONVERT(varchar(10), @From, 101) AS FromDate,
           'False' AS IsExcluded,
           CONVERT(varchar(10), DATEADD(d, -1, @ThruNext), 101) AS ThruDate,
           LEFT(L.lay_txt_BoothType, 10) AS SpaceText,
           @LastMonth - @FirstMonth + 1 AS Months,
           CONVERT(money, ISNULL(C.cmc_cur_JanCharge, 0) * ((@LastMonth - 0) / 12 - (@FirstMonth - 1) / 12)
                        + ISNULL(C.cmc_cur_FebCharge, 0) * ((@LastMonth - 1) / 12 - (@FirstMonth - 2) / 12)
                        + ISNULL(C.cmc_cur_MarCharge, 0) * ((@LastMonth - 2) / 12 - (@FirstMonth - 3) / 12)
                        + ISNULL(C.cmc_cur_AprCharge, 0) * ((@LastMonth - 3) / 12 - (@FirstMonth - 4) / 12)
                        + ISNULL(C.cmc_cur_MayCharge, 0) * ((@LastMonth - 4) / 12 - (@FirstMonth - 5) / 12)
                        + ISNULL(C.cmc_cur_JunCharge, 0) * ((@LastMonth - 5) / 12 - (@FirstMonth - 6) / 12)
                        + ISNULL(C.cmc_cur_JulCharge, 0) * ((@LastMonth - 6) / 12 - (@FirstMonth - 7) / 12)
                        + ISNULL(C.cmc_cur_AugCharge, 0) * ((@LastMonth - 7) / 12 - (@FirstMonth - 8) / 12)
                        + ISNULL(C.cmc_cur_SepCharge, 0) * ((@LastMonth - 8) / 12 - (@FirstMonth - 9) / 12)
                        + ISNULL(C.cmc_cur_OctCharge, 0) * ((@LastMonth - 9) / 12 - (@FirstMonth - 10) / 12)
                        + ISNULL(C.cmc_cur_NovCharge, 0) * ((@LastMonth - 10) / 12 - (@FirstMonth - 11) / 12)
                        + ISNULL(C.cmc_cur_DecCharge, 0) * ((@LastMonth - 11) / 12 - (@FirstMonth - 12) / 12)) AS Charge
    FROM Layouts L
    INNER JOIN BoothTypes B ON B.btp_txt_BoothType = L.lay_txt_BoothType
    INNER JOIN CombinedMonthlyCharges C ON C.cmc_txt_BoothType = L.lay_txt_BoothType
    WHERE @From IS NOT NULL AND @From < @ThruNext AND @FirstMonth <= @LastMonth
      AND (@PartId = '' OR CONVERT(varchar(20), L.lay_num_PartId) = @PartId)
      AND NOT EXISTS (SELECT 1 FROM BoothRentalDates
                      WHERE brd_txt_BoothNumber = L.lay_txt_BoothNumber AND brd_num_DeletionLog = 0
                        AND brd_dtm_RentalDate >= @From AND brd_dtm_RentalDate < @ThruNext)
      AND NOT EXISTS (SELECT 1 FROM DailyRentals
                      WHERE drn_txt_BoothNumber = L.lay_txt_BoothNumber AND drn_num_DeletionLog = 0
                        AND drn_dtm_RentalDay >= @From AND drn_dtm_RentalDay < @ThruNext)
      AND NOT EXISTS (SELECT 1 FROM WeeklyRentals
                      WHERE wrn_txt_BoothNumber = L.lay_txt_BoothNumber AND wrn_num_DeletionLog = 0
                        AND ((wrn_dtm_RentalWeekday >= @From AND wrn_dtm_RentalWeekday < @ThruNext)
                             OR (wrn_bln_BoothReserved = 1 AND wrn_dtm_RentalWeekday < @From AND wrn_dtm_RentalWeekday >= @WeekReservedFrom)))
      AND NOT EXISTS (SELECT 1 FROM CombinedWeeklyRentals
                      WHERE cwr_txt_BoothNumber = L.lay_txt_BoothNumber AND cwr_bln_Deleted = 0
                        AND ((cwr_dtm_RentalStartDate < @ThruNext AND cwr_dtm_RentalEndDate >= @From)
                             OR (cwr_bln_BoothReserved = 1 AND cwr_dtm_RentalEndDate < @From AND cwr_dtm_RentalEndDate >= @WeekReservedFrom)))
      AND NOT EXISTS (SELECT 1 FROM MonthlyRentals
                      WHERE mrn_txt_BoothNumber = L.lay_txt_BoothNumber AND mrn_bln_Deleted = 0
                        AND ((mrn_dtm_RentalStartDate < @ThruNext AND mrn_dtm_RentalEndDate >= @From)
                             OR (mrn_bln_BoothReserved = 1 AND mrn_txt_RentalYearMonth < @FromMonth AND mrn_txt_RentalYearMonth >= @MonthReservedFrom)))
      AND NOT EXISTS (SELECT 1 FROM CombinedMonthlyRentals
                      WHERE cmr_txt_BoothNumber = L.lay_txt_BoothNumber AND cmr_bln_Deleted = 0
                        AND ((cmr_dtm_RentalStartDate < @ThruNext AND cmr_dtm_RentalEndDate >= @From)
                             OR (cmr_bln_BoothReserved = 1 AND cmr_txt_RentalYearMonth < @FromMonth AND cmr_txt_RentalYearMonth >= @MonthReservedFrom)))
    ORDER BY L.lay_txt_BoothNumber
END
GO
