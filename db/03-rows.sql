-- Rows the web service cannot run without. Vendors, booths, parts, prices, users and devices
-- are the market's own data and are not here; License and AndroidLicenseSettings stay empty.

-- The one SysParms row: open every weekday, weeks from Sunday to Saturday (spm_num_WeekEndDay 7),
-- daily rentals by default, no booking limits beyond the current week or month, no reservations,
-- taxes, late fees, card gateway or market-specific behaviour (spm_int_MarketID 0).
INSERT INTO SysParms (
    spm_txt_MarketName, spm_txt_Address, spm_txt_Telephone, spm_txt_Fax, spm_txt_EmailAddr, spm_mem_DefaultRentalNotes,
    spm_bln_Sunday, spm_bln_Monday, spm_bln_Tuesday, spm_bln_Wednesday, spm_bln_Thursday, spm_bln_Friday, spm_bln_Saturday,
    spm_num_WeekEndDay, spm_num_DefaultRentalType, spm_txt_RentalTypesWR,
    spm_num_MaxAdvBookingDaysWR, spm_num_MaxBookingWeeksWR, spm_num_MaxBookingMonthsWR,
    spm_num_MaxReservedWeeks, spm_num_MaxReservedMonths, spm_num_MaxBookingWeeks, spm_num_MaxBookingMonths,
    spm_bln_WeeklyBookingEndDate, spm_bln_MonthlyBookingEndDate, spm_bln_CombMonthBookingEndDate,
    spm_bln_AllowVenVacation, spm_bln_CheckInVendor, spm_bln_SaveCreditCardInfo, spm_bln_PayBySpace,
    spm_bln_RentalTaxable, spm_num_RentalTaxPercentage, spm_bln_RentalSecondTaxable, spm_num_RentalSecondTaxPercentage,
    spm_txt_SecondTaxName, spm_bln_ApplyRentalTaxOnSecond,
    spm_bln_OtherRentalTaxable, spm_num_OtherRentalTaxPercentage, spm_bln_OtherRentalSecondTaxable,
    spm_num_OtherRentalSecondTaxPercentage, spm_bln_ApplyOtherRentalTaxOnSecond, spm_num_CloseOutVenId,
    spm_bln_ApplyLateFee, spm_num_Day, spm_bln_DisplaySpecificDate, spm_num_GracePeriod, spm_num_LateFeeAmount,
    spm_bln_FixedAmount, spm_bln_FlatFee, spm_bln_DefaultRevenueCategory,
    spm_txt_AndroidCCURL, spm_txt_AndroidCCToken, spm_txt_GatewayType,
    spm_int_RFIDReadDistance, spm_num_VendorId, spm_bln_SpecifyVendorId, spm_bln_MakeAuditTrailReport,
    spm_num_CutOffViolations, spm_bln_ApplyViolationFine, spm_num_ViolationRevCat, spm_bln_AllowVendorPointsSystem,
    spm_int_MarketID)
VALUES (
    'Market', '', '', '', '', '',
    1, 1, 1, 1, 1, 1, 1,
    7, 1, '',
    0, 0, 0,
    0, 0, 0, 0,
    0, 0, 0,
    0, 0, 0, 0,
    0, 0, 0, 0,
    '', 0,
    0, 0, 0,
    0, 0, 0,
    0, 0, 0, 0, 0,
    0, 0, 0,
    '', '', '',
    0, 0, 0, 0,
    0, 0, 0, 0,
    0)
GO

-- The one Sysparms1 row: no card gateway keys, no card fee.
INSERT INTO Sysparms1 (
    spm_vch_ExgeExpressTerminalID, spm_vch_ExgeExpressXWebId, spm_vch_ExgeExpressAuthID, spm_vch_ApiSecret, spm_vch_ApiKey,
    spm_bln_ApplyCCporcessingFeepercentage, spm_dbl_CCFeeinPercentage, spm_int_OtherItemIDforCCFee, spm_bln_TrackShoppersZip)
VALUES ('', '', '', '', '', 0, 0, 0, 0)
GO

-- Rental types as the code numbers them (GetRentalTypeInitials: D, M, W, C-M, C-W, QDR, E);
-- 'Monthly', 'Weekly' and 'Combined Monthly' are matched by the code word for word.
INSERT INTO RentalType (ren_num_RentalTypeId, ren_txt_Description) VALUES (1, 'Daily')
INSERT INTO RentalType (ren_num_RentalTypeId, ren_txt_Description) VALUES (2, 'Monthly')
INSERT INTO RentalType (ren_num_RentalTypeId, ren_txt_Description) VALUES (3, 'Weekly')
INSERT INTO RentalType (ren_num_RentalTypeId, ren_txt_Description) VALUES (4, 'Combined Monthly')
INSERT INTO RentalType (ren_num_RentalTypeId, ren_txt_Description) VALUES (5, 'Combined Weekly')
INSERT INTO RentalType (ren_num_RentalTypeId, ren_txt_Description) VALUES (6, 'Quick Daily Rental')
INSERT INTO RentalType (ren_num_RentalTypeId, ren_txt_Description) VALUES (7, 'E')
GO
