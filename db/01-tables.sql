-- Tables and the view the web service uses (T-SQL, SQL Server 2008 or later).

-- AccountReceipts: receipt header, one row per transaction; the id is read back by date, time and user
CREATE TABLE AccountReceipts (
    arc_seq_AccountReceiptId     int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    arc_num_VendorId             int NULL,
    arc_txt_VendorName           varchar(100) NULL,
    arc_num_UserId               int NULL,
    arc_txt_PCName               varchar(50) NULL,
    arc_dtm_BillDate             datetime NULL,
    arc_dtm_SystemDate           datetime NULL,
    arc_dtm_SystemTime           datetime NULL,
    arc_txt_VersignRefNo         varchar(100) NULL,
    arc_num_RentalType           int NULL,
    arc_cur_PriorBalance         money NOT NULL DEFAULT 0,
    arc_cur_RentalChg            money NOT NULL DEFAULT 0,
    arc_cur_OtherChg             money NOT NULL DEFAULT 0,
    arc_cur_SalesTaxAmount       money NOT NULL DEFAULT 0,
    arc_cur_SecondTaxAmount      money NOT NULL DEFAULT 0,
    arc_cur_LateFeeAmount        money NOT NULL DEFAULT 0,
    arc_cur_RecoveryAmount       money NOT NULL DEFAULT 0,
    arc_cur_DiscountAmount       money NOT NULL DEFAULT 0,
    arc_cur_DepositAmt           money NOT NULL DEFAULT 0,
    arc_cur_ChangeAmount         money NOT NULL DEFAULT 0,
    arc_cur_Paid                 money NOT NULL DEFAULT 0,
    arc_bln_IsOpen               bit NOT NULL DEFAULT 0,
    arc_bln_payment              bit NOT NULL DEFAULT 0,
    arc_bln_Absentee             bit NOT NULL DEFAULT 0,
    arc_bln_refund               bit NOT NULL DEFAULT 0,
    arc_bln_Deleted              bit NOT NULL DEFAULT 0,
    arc_bln_ReservedOnly         bit NOT NULL DEFAULT 0,
    arc_mem_Notes                varchar(max) NULL,
    arc_mem_GlobalAbsenteeReason varchar(max) NULL,
    arc_dtm_PaymentDueDate       datetime NULL
)
GO

-- AndroidDeviceAccess: module switches per device, 0/1
CREATE TABLE AndroidDeviceAccess (
    ada_txt_DeviceName           varchar(50) NOT NULL PRIMARY KEY,
    ada_bln_DailyRental          int NOT NULL DEFAULT 0,
    ada_bln_MarketWalktrhough    int NOT NULL DEFAULT 0,
    ada_bln_OutSideBooths        int NOT NULL DEFAULT 0,
    ada_bln_ShopperAdmission     int NOT NULL DEFAULT 0,
    ada_bln_WeeklyRental         int NOT NULL DEFAULT 0,
    ada_bln_CreateVendor         int NOT NULL DEFAULT 0,
    ada_bln_MonthlyRental        int NOT NULL DEFAULT 0,
    ada_bln_CombinedWeeklyRental int NOT NULL DEFAULT 0,
    ada_bln_CheckIn              int NOT NULL DEFAULT 0,
    ada_bln_Payments             int NOT NULL DEFAULT 0,
    ada_bln_QDR                  int NOT NULL DEFAULT 0,
    ada_bln_QOR                  int NOT NULL DEFAULT 0,
    ada_bln_VendorNotes          int NOT NULL DEFAULT 0,
    ada_bln_AvailableBooths      int NOT NULL DEFAULT 0,
    ada_bln_BoothStatus          int NOT NULL DEFAULT 0
)
GO

-- AndroidLicenseSettings: licensed modules, 0/1 (stays empty)
CREATE TABLE AndroidLicenseSettings (
    adr_bln_DailyRental           int NOT NULL DEFAULT 0,
    adr_bln_MarketWalktrhough     int NOT NULL DEFAULT 0,
    adr_bln_OutSideBooths         int NOT NULL DEFAULT 0,
    adr_bln_ShopperAdmission      int NOT NULL DEFAULT 0,
    adr_bln_MgntReports           int NOT NULL DEFAULT 0,
    adr_bln_Rfid                  int NOT NULL DEFAULT 0,
    adr_bln_OnlineCC              int NOT NULL DEFAULT 0,
    adr_bln_MonthlyRental         int default 0 not null,
    adr_bln_WeeklyRental          int default 0 not null,
    adr_bln_CreateVendor          int default 0 not null,
    adr_bln_CombinedWeeklyRental  int default 0 not null,
    adr_bln_CombinedMonthlyRental int default 0 not null
)
GO

-- BoothMadeAvailable: audit of booths made available
CREATE TABLE BoothMadeAvailable (
    Bma_num_AccountReceiptId  int NULL,
    Bma_txt_BoothType         varchar(60) NULL,
    Bma_txt_BoothNumber       varchar(50) NULL,
    Bma_txt_RentalType        varchar(50) NULL,
    Bma_dtm_Date              datetime NULL,
    Bma_num_UserId            int NULL,
    Bma_txt_UserName          varchar(50) NULL,
    Bma_txt_MadeAvailableType varchar(50) NULL
)
GO

-- BoothRentalDates: one row per booth and rented day; brd_num_DeletionLog 0 = active
CREATE TABLE BoothRentalDates (
    brd_num_AccountReceiptId int NULL,
    brd_num_VendorId         int NULL,
    brd_txt_BoothNumber      varchar(50) NULL,
    brd_txt_BoothType        varchar(50) NULL,
    brd_num_Category         int NULL,
    brd_num_ProductId        int NULL,
    brd_num_RentalType       int NULL,
    brd_dtm_RentalDate       datetime NULL,
    brd_dtm_RentalStartDate  datetime NULL,
    brd_cur_RentalCharges    money NULL,
    brd_num_DeletionLog      int NULL DEFAULT 0,
    brd_bln_BoothReserved    bit NOT NULL DEFAULT 0,
    brd_bln_Absentee         bit NOT NULL DEFAULT 0,
    brd_bln_Vacation         bit NOT NULL DEFAULT 0
)
GO

-- BoothTypes: the tax flags are 0/1 numbers
CREATE TABLE BoothTypes (
    btp_txt_BoothType                varchar(50) NOT NULL PRIMARY KEY,
    btp_txt_BoothDescription         varchar(100) NULL,
    btp_num_BoothTypeCategory        int NULL,
    btp_bln_SalesTaxApplicable       int NOT NULL DEFAULT 0,
    btp_bln_SecondLevelTaxApplicable int NOT NULL DEFAULT 0
)
GO

-- Categories: product categories
CREATE TABLE Categories (
    cat_seq_CategoryId    int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    cat_txt_CategoryDescr varchar(100) NULL
)
GO

-- CheckInPaymentLog: as the code creates it when missing
CREATE TABLE CheckInPaymentLog (
    cpl_int_VendorID             int NULL,
    cpl_cur_PaymentAmount        money default 0.00,
    cpl_vch_DeviceID             nvarchar(50) NULL,
    cpl_vch_UserID               nvarchar(20) NULL,
    cpl_vch_SelectedBoothsString nvarchar(max) NULL,
    cpl_dtm_DateTime             datetime Default GETDATE(),
    cpl_bln_Status               bit Default 0
)
GO

-- CombinedMonthlyCharges: monthly rate per booth type for combined monthly rentals
CREATE TABLE CombinedMonthlyCharges (
    cmc_txt_BoothType varchar(50) NOT NULL PRIMARY KEY,
    cmc_cur_JanCharge money NOT NULL DEFAULT 0,
    cmc_cur_FebCharge money NOT NULL DEFAULT 0,
    cmc_cur_MarCharge money NOT NULL DEFAULT 0,
    cmc_cur_AprCharge money NOT NULL DEFAULT 0,
    cmc_cur_MayCharge money NOT NULL DEFAULT 0,
    cmc_cur_JunCharge money NOT NULL DEFAULT 0,
    cmc_cur_JulCharge money NOT NULL DEFAULT 0,
    cmc_cur_AugCharge money NOT NULL DEFAULT 0,
    cmc_cur_SepCharge money NOT NULL DEFAULT 0,
    cmc_cur_OctCharge money NOT NULL DEFAULT 0,
    cmc_cur_NovCharge money NOT NULL DEFAULT 0,
    cmc_cur_DecCharge money NOT NULL DEFAULT 0
)
GO

-- CombinedMonthlyOtherRentals: other items charged with a combined monthly rental
CREATE TABLE CombinedMonthlyOtherRentals (
    cmo_num_VendorId            int NULL,
    cmo_num_OtherRentalChargeId int NULL,
    cmo_dtm_RentalDay           datetime NULL,
    cmo_num_Quantity            int NULL,
    cmo_num_AccountRecieptId    int NULL,
    cmo_cur_UnitPrice           money NULL,
    cmo_cur_UnitRentalPrice     money NULL,
    cmo_num_Category            int NULL,
    cmo_txt_Reference           varchar(100) NULL,
    cmo_txt_BoothNumber         varchar(50) NULL
)
GO

-- CombinedMonthlyRentals: booths rented by the month on chosen weekdays
CREATE TABLE CombinedMonthlyRentals (
    cmr_txt_BoothNumber      varchar(50) NULL,
    cmr_txt_BoothType        varchar(50) NULL,
    cmr_num_VendorId         int NULL,
    cmr_num_AccountReceiptId int NULL,
    cmr_txt_RentalYearMonth  varchar(6) NULL,
    cmr_dtm_RentalStartDate  datetime NULL,
    cmr_dtm_RentalEndDate    datetime NULL,
    cmr_bln_Sunday           bit NOT NULL DEFAULT 0,
    cmr_bln_Monday           bit NOT NULL DEFAULT 0,
    cmr_bln_Tuesday          bit NOT NULL DEFAULT 0,
    cmr_bln_Wednesday        bit NOT NULL DEFAULT 0,
    cmr_bln_Thursday         bit NOT NULL DEFAULT 0,
    cmr_bln_Friday           bit NOT NULL DEFAULT 0,
    cmr_bln_Saturday         bit NOT NULL DEFAULT 0,
    cmr_bln_BoothReserved    bit NOT NULL DEFAULT 0,
    cmr_bln_Deleted          bit NOT NULL DEFAULT 0,
    cmr_dtm_AbsentDay        datetime NOT NULL DEFAULT '19000101',
    cmr_cur_SalesTax         money NULL
)
GO

-- CombinedWeeklyCharges: monthly rate per booth type for combined weekly rentals (read by the procedures)
CREATE TABLE CombinedWeeklyCharges (
    cwc_txt_BoothType varchar(50) NOT NULL PRIMARY KEY,
    cwc_cur_JanCharge money NOT NULL DEFAULT 0,
    cwc_cur_FebCharge money NOT NULL DEFAULT 0,
    cwc_cur_MarCharge money NOT NULL DEFAULT 0,
    cwc_cur_AprCharge money NOT NULL DEFAULT 0,
    cwc_cur_MayCharge money NOT NULL DEFAULT 0,
    cwc_cur_JunCharge money NOT NULL DEFAULT 0,
    cwc_cur_JulCharge money NOT NULL DEFAULT 0,
    cwc_cur_AugCharge money NOT NULL DEFAULT 0,
    cwc_cur_SepCharge money NOT NULL DEFAULT 0,
    cwc_cur_OctCharge money NOT NULL DEFAULT 0,
    cwc_cur_NovCharge money NOT NULL DEFAULT 0,
    cwc_cur_DecCharge money NOT NULL DEFAULT 0
)
GO

-- CombinedWeeklyRentals: booths rented by the week on chosen weekdays
CREATE TABLE CombinedWeeklyRentals (
    cwr_txt_BoothNumber      varchar(50) NULL,
    cwr_txt_BoothType        varchar(50) NULL,
    cwr_num_VendorId         int NULL,
    cwr_num_AccountReceiptId int NULL,
    cwr_dtm_RentalWeekday    datetime NULL,
    cwr_dtm_RentalStartDate  datetime NULL,
    cwr_dtm_RentalEndDate    datetime NULL,
    cwr_bln_Sunday           bit NOT NULL DEFAULT 0,
    cwr_bln_Monday           bit NOT NULL DEFAULT 0,
    cwr_bln_Tuesday          bit NOT NULL DEFAULT 0,
    cwr_bln_Wednesday        bit NOT NULL DEFAULT 0,
    cwr_bln_Thursday         bit NOT NULL DEFAULT 0,
    cwr_bln_Friday           bit NOT NULL DEFAULT 0,
    cwr_bln_Saturday         bit NOT NULL DEFAULT 0,
    cwr_bln_BoothReserved    bit NOT NULL DEFAULT 0,
    cwr_bln_Deleted          bit NOT NULL DEFAULT 0,
    cwr_dtm_AbsentDay        datetime NOT NULL DEFAULT '19000101',
    cwr_cur_SalesTax         money NULL
)
GO

-- CouponData: coupons shown for booths
CREATE TABLE CouponData (
    cpn_num_CouponID   int NOT NULL PRIMARY KEY,
    cpn_txt_CouponInfo varchar(500) NULL,
    cpn_dtm_ExpiryDate datetime NULL
)
GO

-- DailyOtherRentals: other items sold for a day
CREATE TABLE DailyOtherRentals (
    dor_num_VendorId            int NULL,
    dor_num_OtherRentalChargeId int NULL,
    dor_dtm_RentalDay           datetime NULL,
    dor_num_Quantity            int NULL,
    dor_num_AccountRecieptId    int NULL,
    dor_cur_UnitPrice           money NULL,
    dor_cur_UnitRentalPrice     money NULL,
    dor_cur_SalesTax            money NOT NULL DEFAULT 0,
    dor_cur_SecLevelTax         money NOT NULL DEFAULT 0,
    dor_num_Category            int NULL,
    dor_txt_Reference           varchar(100) NULL,
    dor_txt_BoothNumber         varchar(50) NULL
)
GO

-- DailyPayments: daily payments of monthly vendors
CREATE TABLE DailyPayments (
    dlp_num_AccountReceiptId int NULL,
    dlp_dtm_RentalDay        datetime NULL,
    dlp_txt_ItemType         varchar(5) NULL,
    dlp_num_RentalId         int NULL,
    dlp_cur_Amount           money NULL,
    dlp_cur_PaidAmt          money NULL
)
GO

-- DailyRentalCharges: daily rate per booth type, month and weekday
CREATE TABLE DailyRentalCharges (
    drc_txt_BoothType    varchar(50) NOT NULL PRIMARY KEY,
    drc_cur_JanSunCharge money NOT NULL DEFAULT 0,
    drc_cur_JanMonCharge money NOT NULL DEFAULT 0,
    drc_cur_JanTueCharge money NOT NULL DEFAULT 0,
    drc_cur_JanWedCharge money NOT NULL DEFAULT 0,
    drc_cur_JanThuCharge money NOT NULL DEFAULT 0,
    drc_cur_JanFriCharge money NOT NULL DEFAULT 0,
    drc_cur_JanSatCharge money NOT NULL DEFAULT 0,
    drc_cur_FebSunCharge money NOT NULL DEFAULT 0,
    drc_cur_FebMonCharge money NOT NULL DEFAULT 0,
    drc_cur_FebTueCharge money NOT NULL DEFAULT 0,
    drc_cur_FebWedCharge money NOT NULL DEFAULT 0,
    drc_cur_FebThuCharge money NOT NULL DEFAULT 0,
    drc_cur_FebFriCharge money NOT NULL DEFAULT 0,
    drc_cur_FebSatCharge money NOT NULL DEFAULT 0,
    drc_cur_MarSunCharge money NOT NULL DEFAULT 0,
    drc_cur_MarMonCharge money NOT NULL DEFAULT 0,
    drc_cur_MarTueCharge money NOT NULL DEFAULT 0,
    drc_cur_MarWedCharge money NOT NULL DEFAULT 0,
    drc_cur_MarThuCharge money NOT NULL DEFAULT 0,
    drc_cur_MarFriCharge money NOT NULL DEFAULT 0,
    drc_cur_MarSatCharge money NOT NULL DEFAULT 0,
    drc_cur_AprSunCharge money NOT NULL DEFAULT 0,
    drc_cur_AprMonCharge money NOT NULL DEFAULT 0,
    drc_cur_AprTueCharge money NOT NULL DEFAULT 0,
    drc_cur_AprWedCharge money NOT NULL DEFAULT 0,
    drc_cur_AprThuCharge money NOT NULL DEFAULT 0,
    drc_cur_AprFriCharge money NOT NULL DEFAULT 0,
    drc_cur_AprSatCharge money NOT NULL DEFAULT 0,
    drc_cur_MaySunCharge money NOT NULL DEFAULT 0,
    drc_cur_MayMonCharge money NOT NULL DEFAULT 0,
    drc_cur_MayTueCharge money NOT NULL DEFAULT 0,
    drc_cur_MayWedCharge money NOT NULL DEFAULT 0,
    drc_cur_MayThuCharge money NOT NULL DEFAULT 0,
    drc_cur_MayFriCharge money NOT NULL DEFAULT 0,
    drc_cur_MaySatCharge money NOT NULL DEFAULT 0,
    drc_cur_JunSunCharge money NOT NULL DEFAULT 0,
    drc_cur_JunMonCharge money NOT NULL DEFAULT 0,
    drc_cur_JunTueCharge money NOT NULL DEFAULT 0,
    drc_cur_JunWedCharge money NOT NULL DEFAULT 0,
    drc_cur_JunThuCharge money NOT NULL DEFAULT 0,
    drc_cur_JunFriCharge money NOT NULL DEFAULT 0,
    drc_cur_JunSatCharge money NOT NULL DEFAULT 0,
    drc_cur_JulSunCharge money NOT NULL DEFAULT 0,
    drc_cur_JulMonCharge money NOT NULL DEFAULT 0,
    drc_cur_JulTueCharge money NOT NULL DEFAULT 0,
    drc_cur_JulWedCharge money NOT NULL DEFAULT 0,
    drc_cur_JulThuCharge money NOT NULL DEFAULT 0,
    drc_cur_JulFriCharge money NOT NULL DEFAULT 0,
    drc_cur_JulSatCharge money NOT NULL DEFAULT 0,
    drc_cur_AugSunCharge money NOT NULL DEFAULT 0,
    drc_cur_AugMonCharge money NOT NULL DEFAULT 0,
    drc_cur_AugTueCharge money NOT NULL DEFAULT 0,
    drc_cur_AugWedCharge money NOT NULL DEFAULT 0,
    drc_cur_AugThuCharge money NOT NULL DEFAULT 0,
    drc_cur_AugFriCharge money NOT NULL DEFAULT 0,
    drc_cur_AugSatCharge money NOT NULL DEFAULT 0,
    drc_cur_SepSunCharge money NOT NULL DEFAULT 0,
    drc_cur_SepMonCharge money NOT NULL DEFAULT 0,
    drc_cur_SepTueCharge money NOT NULL DEFAULT 0,
    drc_cur_SepWedCharge money NOT NULL DEFAULT 0,
    drc_cur_SepThuCharge money NOT NULL DEFAULT 0,
    drc_cur_SepFriCharge money NOT NULL DEFAULT 0,
    drc_cur_SepSatCharge money NOT NULL DEFAULT 0,
    drc_cur_OctSunCharge money NOT NULL DEFAULT 0,
    drc_cur_OctMonCharge money NOT NULL DEFAULT 0,
    drc_cur_OctTueCharge money NOT NULL DEFAULT 0,
    drc_cur_OctWedCharge money NOT NULL DEFAULT 0,
    drc_cur_OctThuCharge money NOT NULL DEFAULT 0,
    drc_cur_OctFriCharge money NOT NULL DEFAULT 0,
    drc_cur_OctSatCharge money NOT NULL DEFAULT 0,
    drc_cur_NovSunCharge money NOT NULL DEFAULT 0,
    drc_cur_NovMonCharge money NOT NULL DEFAULT 0,
    drc_cur_NovTueCharge money NOT NULL DEFAULT 0,
    drc_cur_NovWedCharge money NOT NULL DEFAULT 0,
    drc_cur_NovThuCharge money NOT NULL DEFAULT 0,
    drc_cur_NovFriCharge money NOT NULL DEFAULT 0,
    drc_cur_NovSatCharge money NOT NULL DEFAULT 0,
    drc_cur_DecSunCharge money NOT NULL DEFAULT 0,
    drc_cur_DecMonCharge money NOT NULL DEFAULT 0,
    drc_cur_DecTueCharge money NOT NULL DEFAULT 0,
    drc_cur_DecWedCharge money NOT NULL DEFAULT 0,
    drc_cur_DecThuCharge money NOT NULL DEFAULT 0,
    drc_cur_DecFriCharge money NOT NULL DEFAULT 0,
    drc_cur_DecSatCharge money NOT NULL DEFAULT 0
)
GO

-- DailyRentals: booths rented for a day; drn_num_DeletionLog 0 = active
CREATE TABLE DailyRentals (
    drn_txt_BoothNumber      varchar(50) NULL,
    drn_txt_BoothType        varchar(50) NULL,
    drn_num_VendorId         int NULL,
    drn_dtm_RentalDay        datetime NULL,
    drn_num_ProductId        int NULL,
    drn_num_AccountReceiptId int NULL,
    drn_num_DeletionLog      int NULL DEFAULT 0,
    drn_cur_RentalCharges    money NULL,
    drn_cur_SalesTax         money NULL,
    drn_cur_SecLevelTax      money NOT NULL DEFAULT 0,
    drn_num_Category         int NULL,
    drn_bln_CloseOut         bit NOT NULL DEFAULT 0
)
GO

-- DiscountPlans: discount plans given to every new vendor (market 18)
CREATE TABLE DiscountPlans (
    dpl_seq_Id int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

-- ExclusiveDates: days the market is closed (exclude) or opens in addition (add)
CREATE TABLE ExclusiveDates (
    exd_dtm_ExclusiveDate datetime NOT NULL PRIMARY KEY,
    exd_bln_Exclude       bit NOT NULL DEFAULT 0,
    exd_bln_Add           bit NOT NULL DEFAULT 0
)
GO

-- Layouts: booths
CREATE TABLE Layouts (
    lay_txt_BoothNumber varchar(50) NOT NULL PRIMARY KEY,
    lay_txt_BoothType   varchar(50) NULL,
    lay_num_PartId      int NULL,
    lay_num_CouponID    int NULL,
    lay_bln_AllowAds    bit NOT NULL DEFAULT 0,
    lay_dtm_AbsentDay   datetime NULL,
    lay_num_Latitude    decimal(9,6) NULL,
    lay_num_Longitude   decimal(9,6) NULL
)
GO

-- License: read by position: 0 key, 1 value (stays empty)
CREATE TABLE License (
    lic_txt_Key   nvarchar(100) NOT NULL,
    lic_txt_Value nvarchar(100) NULL
)
GO

-- MarketWalkthrough: walk-throughs; the id is MAX+1, inserted by the code
CREATE TABLE MarketWalkthrough (
    mwt_seq_WalkthroughID       int NOT NULL PRIMARY KEY,
    mwt_num_UserId              int NULL,
    mwt_dtm_TransactionDateTime datetime NULL,
    mwc_dtm_CompletedDateTime   datetime NULL,
    mwc_txt_WalkthroughStatus   varchar(20) NULL,
    mwt_txt_DeviceID            varchar(50) NULL,
    mwt_bln_Sync                bit NOT NULL DEFAULT 0,
    mwt_txt_MRUpdateStatus      varchar(20) NULL,
    mwt_dtm_SynchronizationDate datetime NULL
)
GO

-- MarketWalkThroughCounterFitObservations: observations and violations of a walk-through
CREATE TABLE MarketWalkThroughCounterFitObservations (
    mwo_Seq_ObservationID       int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    mwo_num_WalkthroughID       int NULL,
    mwo_txt_BoothNumber         varchar(50) NULL,
    mwo_num_VendorId            int NULL,
    mwo_txt_VendorName          varchar(100) NULL,
    mwo_num_ProductId           int NULL,
    mwo_num_ProducName          varchar(100) NULL,
    mwo_mem_WalthroughNotes     varchar(max) NULL,
    mwo_txt_CounterfitWarning   varchar(50) NULL,
    mwo_txt_VerificationID      varchar(50) NULL,
    mwo_txt_PhotoFile           varbinary(max) NULL,
    mwo_bln_Sync                bit NOT NULL DEFAULT 0,
    mwo_dtm_SynchronizationDate datetime NULL,
    mwo_num_UserId              int NULL,
    mwo_num_OtherItemID         int NULL
)
GO

-- MonthEndingDates: end date of each rental month, yyyyMM
CREATE TABLE MonthEndingDates (
    med_txt_YearMonth    varchar(6) NOT NULL PRIMARY KEY,
    med_dtm_MonthEndDate datetime NULL
)
GO

-- MonthlyOtherRentals: other items charged with a monthly rental
CREATE TABLE MonthlyOtherRentals (
    mor_num_VendorId            int NULL,
    mor_num_OtherRentalChargeId int NULL,
    mor_txt_RentalYearMonth     varchar(6) NULL,
    mor_num_Quantity            int NULL,
    mor_num_AccountRecieptId    int NULL,
    mor_bln_Reserved            bit NOT NULL DEFAULT 0,
    mor_cur_UnitPrice           money NULL,
    mor_cur_SalesTax            money NULL,
    mor_cur_SecLevelTax         money NULL,
    mor_cur_UnitRentalPrice     money NULL,
    mor_txt_Reference           varchar(100) NULL,
    mor_num_Category            int NULL,
    mor_txt_BoothNumber         varchar(50) NULL
)
GO

-- MonthlyRentalCharges: monthly rate per booth type, month and weekday
CREATE TABLE MonthlyRentalCharges (
    mrc_txt_BoothType    varchar(50) NOT NULL PRIMARY KEY,
    mrc_cur_JanSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_JanMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_JanTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_JanWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_JanThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_JanFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_JanSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_FebSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_FebMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_FebTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_FebWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_FebThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_FebFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_FebSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_MarSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_MarMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_MarTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_MarWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_MarThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_MarFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_MarSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_AprSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_AprMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_AprTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_AprWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_AprThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_AprFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_AprSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_MaySunCharge money NOT NULL DEFAULT 0,
    mrc_cur_MayMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_MayTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_MayWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_MayThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_MayFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_MaySatCharge money NOT NULL DEFAULT 0,
    mrc_cur_JunSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_JunMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_JunTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_JunWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_JunThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_JunFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_JunSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_JulSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_JulMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_JulTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_JulWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_JulThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_JulFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_JulSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_AugSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_AugMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_AugTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_AugWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_AugThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_AugFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_AugSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_SepSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_SepMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_SepTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_SepWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_SepThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_SepFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_SepSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_OctSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_OctMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_OctTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_OctWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_OctThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_OctFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_OctSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_NovSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_NovMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_NovTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_NovWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_NovThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_NovFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_NovSatCharge money NOT NULL DEFAULT 0,
    mrc_cur_DecSunCharge money NOT NULL DEFAULT 0,
    mrc_cur_DecMonCharge money NOT NULL DEFAULT 0,
    mrc_cur_DecTueCharge money NOT NULL DEFAULT 0,
    mrc_cur_DecWedCharge money NOT NULL DEFAULT 0,
    mrc_cur_DecThuCharge money NOT NULL DEFAULT 0,
    mrc_cur_DecFriCharge money NOT NULL DEFAULT 0,
    mrc_cur_DecSatCharge money NOT NULL DEFAULT 0
)
GO

-- MonthlyRentals: booths rented by the month on chosen weekdays
CREATE TABLE MonthlyRentals (
    mrn_txt_BoothType             varchar(50) NULL,
    mrn_txt_BoothNumber           varchar(50) NULL,
    mrn_num_VendorId              int NULL,
    mrn_txt_RentalYearMonth       varchar(6) NULL,
    mrn_bln_Sunday                bit NOT NULL DEFAULT 0,
    mrn_bln_Monday                bit NOT NULL DEFAULT 0,
    mrn_bln_Tuesday               bit NOT NULL DEFAULT 0,
    mrn_bln_Wednesday             bit NOT NULL DEFAULT 0,
    mrn_bln_Thursday              bit NOT NULL DEFAULT 0,
    mrn_bln_Friday                bit NOT NULL DEFAULT 0,
    mrn_bln_Saturday              bit NOT NULL DEFAULT 0,
    mrn_num_ProductId             int NULL,
    mrn_bln_BoothReserved         bit NOT NULL DEFAULT 0,
    mrn_num_AccountReceiptId      int NULL,
    mrn_num_DeletionLog           int NULL DEFAULT 0,
    mrn_num_BookingLog            int NULL,
    mrn_cur_RentalCharges         money NULL,
    mrn_cur_SalesTax              money NULL,
    mrn_cur_SecLevelTax           money NULL,
    mrn_dtm_RentalStartDate       datetime NULL,
    mrn_bln_DoNotRenew            bit NOT NULL DEFAULT 0,
    mrn_num_Category              int NULL,
    mrn_dtm_RentalEndDate         datetime NULL,
    mrn_dtm_OriginalRentalEndDate datetime NULL,
    mrn_dtm_UpdatedEndDate        datetime NULL,
    mrn_bln_Deleted               bit NOT NULL DEFAULT 0,
    mrn_bln_Transferred           bit NOT NULL DEFAULT 0,
    mrn_num_TransferRentalID      int NULL,
    mrn_bln_ReservedOnly          bit NOT NULL DEFAULT 0,
    mrn_bln_rented                bit NOT NULL DEFAULT 0,
    mrn_num_OriginalReceiptID     int NULL,
    mrn_num_NoofCardPass          int NULL,
    mrn_bln_Absentee              bit NOT NULL DEFAULT 0,
    mrn_dtm_AbsentDay             datetime NOT NULL DEFAULT '19000101'
)
GO

-- OnHoldSpaces: booths made available for a day after an absence
CREATE TABLE OnHoldSpaces (
    ohs_num_VendorID          int NULL,
    ohs_num_AccountReceiptId  int NULL,
    ohs_txt_BoothNumber       varchar(50) NULL,
    ohs_dtm_OnHoldDay         datetime NULL,
    ohs_num_RentalType        int NULL,
    ohs_txt_BoothType         varchar(50) NULL,
    ohs_cur_RentalCharges     money NULL,
    ohs_cur_SalesTax          money NULL,
    ohs_cur_SecLevelTax       money NULL,
    ohs_num_Category          int NULL,
    ohs_num_OriginalReceiptID int NULL,
    ohs_bln_Rented            bit NOT NULL DEFAULT 0,
    ohs_bln_Deleted           bit NOT NULL DEFAULT 0
)
GO

-- OtherRentalCharges: other items, fees and fines
CREATE TABLE OtherRentalCharges (
    orc_seq_otherRentalChargeId   int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    orc_txt_Description           varchar(100) NULL,
    orc_cur_DailyCharge           money NULL,
    orc_cur_WeeklyCharge          money NULL,
    orc_cur_MonthlyCharge         money NULL,
    orc_cur_CombinedWeeklyCharge  money NULL,
    orc_cur_CombinedMonthlyCharge money NULL,
    orc_num_OtherItemCategory     int NULL,
    orc_bln_SalesTaxable          bit NOT NULL DEFAULT 0,
    orc_num_CutOffViolations      int NULL
)
GO

-- PARTS: parts of the market layout; 8 and 9 are the outside booths
CREATE TABLE PARTS (
    prt_seq_PartId          int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    prt_txt_PartDescription varchar(50) NULL
)
GO

-- PaymentbyServiceDate: payments split by market day
CREATE TABLE PaymentbyServiceDate (
    psd_num_AccountReceiptId int NULL,
    psd_num_VendorID         int NULL,
    psd_txt_BoothType        varchar(100) NULL,
    psd_txt_RentalType       varchar(10) NULL,
    psd_txt_Type             varchar(5) NULL,
    psd_num_ModeofPayment    int NULL,
    psd_cur_AmountPaid       money NULL,
    psd_dtm_DatePaid         datetime NULL,
    psd_dtm_SystemDate       datetime NULL,
    psd_dtm_MarketDate       datetime NULL,
    psd_num_NoOfSpaces       int NULL,
    psd_cur_DailyRent        money NULL,
    psd_num_Category         int NULL,
    psd_cur_Discount         money NULL,
    psd_bln_AdvancePayment   bit NULL
)
GO

-- Payments: payments of a receipt
CREATE TABLE Payments (
    pay_num_AccountReceiptId        int NULL,
    pay_cur_AmountPaid              money NULL,
    pay_dtm_DatePaid                datetime NULL,
    pay_dtm_systemdate              datetime NULL,
    pay_num_ModeOfPayment           int NULL,
    pay_txt_InstrumentNo            varchar(50) NULL,
    pay_txt_VerisignTransactionId   varchar(100) NULL,
    pay_txt_VerisignTransactionType varchar(50) NULL,
    pay_num_Category                int NULL,
    pay_bln_Balance                 bit NOT NULL DEFAULT 0,
    Pay_int_EarnedPoints            int NULL,
    Pay_int_RewardPointCost         int NULL
)
GO

-- Products: products; MISCELLANEOUS is the fallback
CREATE TABLE Products (
    prd_seq_ProductId    int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    prd_txt_ProductDescr varchar(100) NULL,
    prd_num_CategoryId   int NULL
)
GO

-- RegisteredDevices: devices allowed to log in
CREATE TABLE RegisteredDevices (
    reg_txt_mac           varchar(50) NOT NULL PRIMARY KEY,
    reg_txt_pcname        varchar(50) NULL,
    reg_bln_allow         bit NOT NULL DEFAULT 0,
    reg_dtm_regdate       datetime NULL,
    reg_txt_DeviceModules varchar(200) NULL
)
GO

-- RentalType: rental types 1-7
CREATE TABLE RentalType (
    ren_num_RentalTypeId int NOT NULL PRIMARY KEY,
    ren_txt_Description  varchar(50) NULL
)
GO

-- RevenueCode: revenue categories of the other items
CREATE TABLE RevenueCode (
    rev_seq_CategoryID  int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    rev_txt_Description varchar(100) NULL
)
GO

-- RewardPointsSettings: reward points per rental type
CREATE TABLE RewardPointsSettings (
    rwp_num_rentaltypeid       int NOT NULL PRIMARY KEY,
    rwp_bln_allowrewardspoints bit NOT NULL DEFAULT 0,
    rwp_cur_RewardCost         money NULL
)
GO

-- ShopperAdmissionTicket: shopper admission tickets; the id is read back by date, ticket number and time
CREATE TABLE ShopperAdmissionTicket (
    stk_seq_TicketID             int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    stk_dtm_Date                 datetime NULL,
    stk_num_TotalCharge          money NULL,
    stk_num_UserID               int NULL,
    stk_num_TicketNo             int NULL,
    stk_bln_QbTransfer           bit NOT NULL DEFAULT 0,
    stk_txt_ReasonForNegativeQty varchar(200) NULL,
    stk_txt_Terminal             varchar(50) NULL,
    stk_dtm_Time                 datetime NULL,
    stk_bln_FreeTicket           bit NOT NULL DEFAULT 0,
    stk_txt_Zipcode              varchar(10) NULL
)
GO

-- ShopperCategories: shopper ticket categories with a charge per month and weekday
CREATE TABLE ShopperCategories (
    shc_seq_CategoryId   int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    shc_txt_Categorydesc varchar(100) NULL,
    shc_bln_Deactive     bit NOT NULL DEFAULT 0,
    shc_num_Priority     int NULL,
    shc_cur_JanSunCharge money NOT NULL DEFAULT 0,
    shc_cur_JanMonCharge money NOT NULL DEFAULT 0,
    shc_cur_JanTueCharge money NOT NULL DEFAULT 0,
    shc_cur_JanWedCharge money NOT NULL DEFAULT 0,
    shc_cur_JanThuCharge money NOT NULL DEFAULT 0,
    shc_cur_JanFriCharge money NOT NULL DEFAULT 0,
    shc_cur_JanSatCharge money NOT NULL DEFAULT 0,
    shc_cur_FebSunCharge money NOT NULL DEFAULT 0,
    shc_cur_FebMonCharge money NOT NULL DEFAULT 0,
    shc_cur_FebTueCharge money NOT NULL DEFAULT 0,
    shc_cur_FebWedCharge money NOT NULL DEFAULT 0,
    shc_cur_FebThuCharge money NOT NULL DEFAULT 0,
    shc_cur_FebFriCharge money NOT NULL DEFAULT 0,
    shc_cur_FebSatCharge money NOT NULL DEFAULT 0,
    shc_cur_MarSunCharge money NOT NULL DEFAULT 0,
    shc_cur_MarMonCharge money NOT NULL DEFAULT 0,
    shc_cur_MarTueCharge money NOT NULL DEFAULT 0,
    shc_cur_MarWedCharge money NOT NULL DEFAULT 0,
    shc_cur_MarThuCharge money NOT NULL DEFAULT 0,
    shc_cur_MarFriCharge money NOT NULL DEFAULT 0,
    shc_cur_MarSatCharge money NOT NULL DEFAULT 0,
    shc_cur_AprSunCharge money NOT NULL DEFAULT 0,
    shc_cur_AprMonCharge money NOT NULL DEFAULT 0,
    shc_cur_AprTueCharge money NOT NULL DEFAULT 0,
    shc_cur_AprWedCharge money NOT NULL DEFAULT 0,
    shc_cur_AprThuCharge money NOT NULL DEFAULT 0,
    shc_cur_AprFriCharge money NOT NULL DEFAULT 0,
    shc_cur_AprSatCharge money NOT NULL DEFAULT 0,
    shc_cur_MaySunCharge money NOT NULL DEFAULT 0,
    shc_cur_MayMonCharge money NOT NULL DEFAULT 0,
    shc_cur_MayTueCharge money NOT NULL DEFAULT 0,
    shc_cur_MayWedCharge money NOT NULL DEFAULT 0,
    shc_cur_MayThuCharge money NOT NULL DEFAULT 0,
    shc_cur_MayFriCharge money NOT NULL DEFAULT 0,
    shc_cur_MaySatCharge money NOT NULL DEFAULT 0,
    shc_cur_JunSunCharge money NOT NULL DEFAULT 0,
    shc_cur_JunMonCharge money NOT NULL DEFAULT 0,
    shc_cur_JunTueCharge money NOT NULL DEFAULT 0,
    shc_cur_JunWedCharge money NOT NULL DEFAULT 0,
    shc_cur_JunThuCharge money NOT NULL DEFAULT 0,
    shc_cur_JunFriCharge money NOT NULL DEFAULT 0,
    shc_cur_JunSatCharge money NOT NULL DEFAULT 0,
    shc_cur_JulSunCharge money NOT NULL DEFAULT 0,
    shc_cur_JulMonCharge money NOT NULL DEFAULT 0,
    shc_cur_JulTueCharge money NOT NULL DEFAULT 0,
    shc_cur_JulWedCharge money NOT NULL DEFAULT 0,
    shc_cur_JulThuCharge money NOT NULL DEFAULT 0,
    shc_cur_JulFriCharge money NOT NULL DEFAULT 0,
    shc_cur_JulSatCharge money NOT NULL DEFAULT 0,
    shc_cur_AugSunCharge money NOT NULL DEFAULT 0,
    shc_cur_AugMonCharge money NOT NULL DEFAULT 0,
    shc_cur_AugTueCharge money NOT NULL DEFAULT 0,
    shc_cur_AugWedCharge money NOT NULL DEFAULT 0,
    shc_cur_AugThuCharge money NOT NULL DEFAULT 0,
    shc_cur_AugFriCharge money NOT NULL DEFAULT 0,
    shc_cur_AugSatCharge money NOT NULL DEFAULT 0,
    shc_cur_SepSunCharge money NOT NULL DEFAULT 0,
    shc_cur_SepMonCharge money NOT NULL DEFAULT 0,
    shc_cur_SepTueCharge money NOT NULL DEFAULT 0,
    shc_cur_SepWedCharge money NOT NULL DEFAULT 0,
    shc_cur_SepThuCharge money NOT NULL DEFAULT 0,
    shc_cur_SepFriCharge money NOT NULL DEFAULT 0,
    shc_cur_SepSatCharge money NOT NULL DEFAULT 0,
    shc_cur_OctSunCharge money NOT NULL DEFAULT 0,
    shc_cur_OctMonCharge money NOT NULL DEFAULT 0,
    shc_cur_OctTueCharge money NOT NULL DEFAULT 0,
    shc_cur_OctWedCharge money NOT NULL DEFAULT 0,
    shc_cur_OctThuCharge money NOT NULL DEFAULT 0,
    shc_cur_OctFriCharge money NOT NULL DEFAULT 0,
    shc_cur_OctSatCharge money NOT NULL DEFAULT 0,
    shc_cur_NovSunCharge money NOT NULL DEFAULT 0,
    shc_cur_NovMonCharge money NOT NULL DEFAULT 0,
    shc_cur_NovTueCharge money NOT NULL DEFAULT 0,
    shc_cur_NovWedCharge money NOT NULL DEFAULT 0,
    shc_cur_NovThuCharge money NOT NULL DEFAULT 0,
    shc_cur_NovFriCharge money NOT NULL DEFAULT 0,
    shc_cur_NovSatCharge money NOT NULL DEFAULT 0,
    shc_cur_DecSunCharge money NOT NULL DEFAULT 0,
    shc_cur_DecMonCharge money NOT NULL DEFAULT 0,
    shc_cur_DecTueCharge money NOT NULL DEFAULT 0,
    shc_cur_DecWedCharge money NOT NULL DEFAULT 0,
    shc_cur_DecThuCharge money NOT NULL DEFAULT 0,
    shc_cur_DecFriCharge money NOT NULL DEFAULT 0,
    shc_cur_DecSatCharge money NOT NULL DEFAULT 0
)
GO

-- ShopperSpecialFees: shopper charges on special days
CREATE TABLE ShopperSpecialFees (
    spf_num_ShopperCategoryID int NULL,
    spf_dtm_SpecialDate       datetime NULL,
    spf_bln_SpecialMarketday  bit NOT NULL DEFAULT 0,
    spf_cur_charge            money NULL
)
GO

-- ShopperTicketCategoryCharge: categories of a shopper ticket
CREATE TABLE ShopperTicketCategoryCharge (
    stc_num_TicketID   int NULL,
    stc_num_CategoryID int NULL,
    stc_num_Count      decimal(10,2) NULL,
    stc_cur_Charge     money NULL
)
GO

-- SysParms: market settings, one row
CREATE TABLE SysParms (
    spm_txt_MarketName                     varchar(100) NULL,
    spm_txt_Address                        varchar(100) NULL,
    spm_txt_Telephone                      varchar(100) NULL,
    spm_txt_Fax                            varchar(100) NULL,
    spm_txt_EmailAddr                      varchar(100) NULL,
    spm_mem_DefaultRentalNotes             varchar(max) NULL,
    spm_bln_Sunday                         bit NOT NULL DEFAULT 0,
    spm_bln_Monday                         bit NOT NULL DEFAULT 0,
    spm_bln_Tuesday                        bit NOT NULL DEFAULT 0,
    spm_bln_Wednesday                      bit NOT NULL DEFAULT 0,
    spm_bln_Thursday                       bit NOT NULL DEFAULT 0,
    spm_bln_Friday                         bit NOT NULL DEFAULT 0,
    spm_bln_Saturday                       bit NOT NULL DEFAULT 0,
    spm_num_WeekEndDay                     int NULL,
    spm_num_DefaultRentalType              int NULL,
    spm_txt_RentalTypesWR                  varchar(50) NULL,
    spm_num_MaxAdvBookingDaysWR            int NULL,
    spm_num_MaxBookingWeeksWR              int NULL,
    spm_num_MaxBookingMonthsWR             int NULL,
    spm_num_MaxReservedWeeks               int NULL,
    spm_num_MaxReservedMonths              int NULL,
    spm_num_MaxBookingWeeks                int NULL,
    spm_num_MaxBookingMonths               int NULL,
    spm_bln_WeeklyBookingEndDate           bit NOT NULL DEFAULT 0,
    spm_bln_MonthlyBookingEndDate          bit NOT NULL DEFAULT 0,
    spm_bln_CombMonthBookingEndDate        bit NOT NULL DEFAULT 0,
    spm_bln_AllowVenVacation               bit NOT NULL DEFAULT 0,
    spm_bln_CheckInVendor                  bit NOT NULL DEFAULT 0,
    spm_bln_SaveCreditCardInfo             bit NOT NULL DEFAULT 0,
    spm_bln_PayBySpace                     bit NOT NULL DEFAULT 0,
    spm_bln_RentalTaxable                  bit NOT NULL DEFAULT 0,
    spm_num_RentalTaxPercentage            decimal(9,4) NULL,
    spm_bln_RentalSecondTaxable            bit NOT NULL DEFAULT 0,
    spm_num_RentalSecondTaxPercentage      decimal(9,4) NULL,
    spm_txt_SecondTaxName                  varchar(50) NULL,
    spm_bln_ApplyRentalTaxOnSecond         bit NOT NULL DEFAULT 0,
    spm_bln_OtherRentalTaxable             bit NOT NULL DEFAULT 0,
    spm_num_OtherRentalTaxPercentage       decimal(9,4) NULL,
    spm_bln_OtherRentalSecondTaxable       bit NOT NULL DEFAULT 0,
    spm_num_OtherRentalSecondTaxPercentage decimal(9,4) NULL,
    spm_bln_ApplyOtherRentalTaxOnSecond    bit NOT NULL DEFAULT 0,
    spm_num_CloseOutVenId                  int NULL,
    spm_bln_ApplyLateFee                   bit NOT NULL DEFAULT 0,
    spm_num_Day                            int NULL,
    spm_bln_DisplaySpecificDate            bit NOT NULL DEFAULT 0,
    spm_num_GracePeriod                    int NULL,
    spm_num_LateFeeAmount                  decimal(18,2) NULL,
    spm_bln_FixedAmount                    bit NOT NULL DEFAULT 0,
    spm_bln_FlatFee                        bit NOT NULL DEFAULT 0,
    spm_bln_DefaultRevenueCategory         bit NOT NULL DEFAULT 0,
    spm_txt_AndroidCCURL                   varchar(500) NULL,
    spm_txt_AndroidCCToken                 varchar(500) NULL,
    spm_txt_GatewayType                    varchar(50) NULL,
    spm_int_RFIDReadDistance               int NULL,
    spm_num_VendorId                       int NULL,
    spm_bln_SpecifyVendorId                bit NOT NULL DEFAULT 0,
    spm_bln_MakeAuditTrailReport           bit NOT NULL DEFAULT 0,
    spm_num_CutOffViolations               int NULL,
    spm_bln_ApplyViolationFine             bit NOT NULL DEFAULT 0,
    spm_num_ViolationRevCat                int NULL,
    spm_bln_AllowVendorPointsSystem        bit NOT NULL DEFAULT 0,
    spm_int_MarketID                       int default 0 not null
)
GO

-- Sysparms1: more market settings (card gateway), one row
CREATE TABLE Sysparms1 (
    spm_vch_ExgeExpressTerminalID          varchar(200) NOT NULL DEFAULT '',
    spm_vch_ExgeExpressXWebId              varchar(200) NOT NULL DEFAULT '',
    spm_vch_ExgeExpressAuthID              varchar(200) NOT NULL DEFAULT '',
    spm_vch_ApiSecret                      varchar(200) NOT NULL DEFAULT '',
    spm_vch_ApiKey                         varchar(200) NOT NULL DEFAULT '',
    spm_bln_ApplyCCporcessingFeepercentage bit NOT NULL DEFAULT 0,
    spm_dbl_CCFeeinPercentage              float NOT NULL DEFAULT 0,
    spm_int_OtherItemIDforCCFee            int NOT NULL DEFAULT 0,
    spm_bln_TrackShoppersZip               bit NOT NULL DEFAULT 0
)
GO

-- Users: users; the password is stored obfuscated
CREATE TABLE Users (
    usr_num_UserId   int NOT NULL PRIMARY KEY,
    usr_txt_Name     varchar(50) NULL,
    usr_txt_Password varchar(50) NULL,
    usr_bln_active   bit NOT NULL DEFAULT 0,
    usr_num_TicketNo int NOT NULL DEFAULT 0
)
GO

-- VendorCheckIn: vendor check-ins
CREATE TABLE VendorCheckIn (
    vci_num_VendorId        int NULL,
    vci_dtm_CheckInDate     datetime NULL,
    vci_txt_BoothNumber     varchar(50) NULL,
    vci_txt_RentalType      varchar(50) NULL,
    vci_txt_PCName          varchar(50) NULL,
    vci_bln_RentalRenewal   bit NOT NULL DEFAULT 0,
    vci_int_ReceiptID       int NULL,
    vci_bln_CheckedInStatus bit NOT NULL DEFAULT 0,
    vci_bln_OtherItem       bit NOT NULL DEFAULT 0
)
GO

-- VendorDiscountPlans: discount plans of a vendor
CREATE TABLE VendorDiscountPlans (
    vpl_num_VendorId int NULL,
    vpl_num_PlanId   int NULL
)
GO

-- VendorNotes: notes on vendors
CREATE TABLE VendorNotes (
    vno_seq_NotesId   int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    vno_num_VendorId  int NULL,
    vno_dtm_EntryDate datetime NULL,
    vno_mem_Notes     varchar(max) NULL,
    vno_num_UserId    int NULL
)
GO

-- VendorProducts: products of a vendor; priority 0 is the main one
CREATE TABLE VendorProducts (
    vpr_num_VendorId  int NULL,
    vpr_num_ProductId int NULL,
    vpr_num_Priority  int NULL
)
GO

-- Vendors: vendors; the id is MAX+1 or the client's, inserted by the code; a negative ven_cur_OnAccount is owed
CREATE TABLE Vendors (
    ven_seq_VendorId                  int NOT NULL PRIMARY KEY,
    ven_txt_VendorName                varchar(100) NULL,
    ven_txt_CompanyName               varchar(100) NULL,
    ven_txt_Address1                  varchar(100) NULL,
    ven_txt_Address2                  varchar(100) NULL,
    ven_txt_city                      varchar(50) NULL,
    ven_txt_state                     varchar(50) NULL,
    ven_num_countrycode               int NULL,
    ven_txt_ZipCode                   varchar(10) NULL,
    ven_txt_TelePhone                 varchar(20) NULL,
    ven_txt_CellPhone                 varchar(20) NULL,
    ven_txt_phoneextension            varchar(20) NULL,
    ven_txt_fax                       varchar(20) NULL,
    ven_txt_EmailAddr                 varchar(100) NULL,
    ven_txt_website                   varchar(100) NULL,
    ven_txt_DriverLicenseNo           varchar(50) NULL,
    ven_dtm_DriverLicenseExpiryDate   datetime NULL,
    ven_dtm_VendorSinceDate           datetime NULL,
    ven_txt_AccountType               varchar(20) NULL,
    ven_bln_InActive                  bit NOT NULL DEFAULT 0,
    ven_bln_PublicVendor              bit NOT NULL DEFAULT 0,
    ven_bln_ExcludeAutoMonthlyRenewal bit NOT NULL DEFAULT 0,
    ven_bln_ExemptSalesTax            bit NOT NULL DEFAULT 0,
    ven_bln_ExemptSecondTax           bit NOT NULL DEFAULT 0,
    ven_bln_ExemptLateFee             bit NOT NULL DEFAULT 0,
    ven_bln_ExemptResaleNo            bit NOT NULL DEFAULT 0,
    ven_bln_Hold                      bit NOT NULL DEFAULT 0,
    ven_bln_RewardVendorPoints        bit NOT NULL DEFAULT 0,
    ven_mem_Comments                  varchar(max) NULL,
    ven_cur_OnAccount                 money NOT NULL DEFAULT 0,
    ven_txt_RfidCode                  varchar(50) NULL,
    ven_txt_LicensePhotoFile          varbinary(max) NULL
)
GO

-- VerifoneUnsaved: card transactions as the gateway answered them
CREATE TABLE VerifoneUnsaved (
    vfs_dtm_PayDate            datetime NULL,
    vfs_dtm_TransTime          datetime NULL,
    vfs_cur_Amount             money NULL,
    vfs_txt_UserID             varchar(50) NULL,
    vfs_txt_ProcessStatus      varchar(20) NULL,
    vfs_txt_TransType          varchar(20) NULL,
    vfs_txt_Pcname             varchar(100) NULL,
    vfs_txt_Card               varchar(100) NULL,
    vfs_txt_TerminalID         varchar(100) NULL,
    vfs_txt_TranID             varchar(100) NULL,
    vfs_txt_OrderID            varchar(100) NULL,
    vfs_txt_OpenEdgeTranseType varchar(100) NULL,
    vfs_txt_CardType           varchar(100) NULL,
    vfs_txt_CardNumber         varchar(100) NULL,
    vfs_txt_EntryLegend        varchar(100) NULL,
    vfs_txt_EntryMethod        varchar(100) NULL,
    vfs_txt_ApprovalCode       varchar(100) NULL,
    vfs_txt_ResponseCode       varchar(100) NULL,
    vfs_txt_AIDName            varchar(100) NULL,
    vfs_txt_TVR                varchar(100) NULL,
    vfs_txt_ATC                varchar(100) NULL,
    vfs_txt_TSI                varchar(100) NULL,
    vfs_txt_RESPCD             varchar(100) NULL,
    vfs_txt_ApprovedTotal      varchar(100) NULL,
    vfs_txt_ResponseMessage    varchar(max) NULL,
    vfs_txt_ReceiptResponse    varchar(max) NULL,
    vfs_num_AccountReceipts    int NULL,
    vfs_num_VendorID           int NULL
)
GO

-- WeeklyRentalCharges: weekly rate (wrc) and daily entry fee of monthly vendors (awrc) per booth type, month and weekday
CREATE TABLE WeeklyRentalCharges (
    wrc_txt_BoothType     varchar(50) NOT NULL PRIMARY KEY,
    wrc_cur_JanSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JanMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JanTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JanWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JanThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JanFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JanSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_FebSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_FebMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_FebTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_FebWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_FebThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_FebFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_FebSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MarSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MarMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MarTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MarWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MarThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MarFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MarSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AprSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AprMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AprTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AprWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AprThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AprFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AprSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MaySunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MayMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MayTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MayWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MayThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MayFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_MaySatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JunSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JunMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JunTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JunWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JunThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JunFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JunSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JulSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JulMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JulTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JulWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JulThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JulFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_JulSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AugSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AugMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AugTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AugWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AugThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AugFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_AugSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_SepSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_SepMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_SepTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_SepWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_SepThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_SepFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_SepSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_OctSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_OctMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_OctTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_OctWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_OctThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_OctFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_OctSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_NovSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_NovMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_NovTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_NovWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_NovThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_NovFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_NovSatCharge  money NOT NULL DEFAULT 0,
    wrc_cur_DecSunCharge  money NOT NULL DEFAULT 0,
    wrc_cur_DecMonCharge  money NOT NULL DEFAULT 0,
    wrc_cur_DecTueCharge  money NOT NULL DEFAULT 0,
    wrc_cur_DecWedCharge  money NOT NULL DEFAULT 0,
    wrc_cur_DecThuCharge  money NOT NULL DEFAULT 0,
    wrc_cur_DecFriCharge  money NOT NULL DEFAULT 0,
    wrc_cur_DecSatCharge  money NOT NULL DEFAULT 0,
    awrc_cur_JanSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_JanMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_JanTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_JanWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_JanThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_JanFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_JanSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_FebSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_FebMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_FebTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_FebWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_FebThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_FebFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_FebSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_MarSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_MarMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_MarTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_MarWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_MarThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_MarFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_MarSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_AprSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_AprMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_AprTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_AprWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_AprThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_AprFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_AprSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_MaySunCharge money NOT NULL DEFAULT 0,
    awrc_cur_MayMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_MayTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_MayWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_MayThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_MayFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_MaySatCharge money NOT NULL DEFAULT 0,
    awrc_cur_JunSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_JunMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_JunTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_JunWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_JunThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_JunFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_JunSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_JulSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_JulMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_JulTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_JulWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_JulThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_JulFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_JulSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_AugSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_AugMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_AugTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_AugWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_AugThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_AugFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_AugSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_SepSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_SepMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_SepTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_SepWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_SepThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_SepFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_SepSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_OctSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_OctMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_OctTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_OctWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_OctThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_OctFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_OctSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_NovSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_NovMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_NovTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_NovWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_NovThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_NovFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_NovSatCharge money NOT NULL DEFAULT 0,
    awrc_cur_DecSunCharge money NOT NULL DEFAULT 0,
    awrc_cur_DecMonCharge money NOT NULL DEFAULT 0,
    awrc_cur_DecTueCharge money NOT NULL DEFAULT 0,
    awrc_cur_DecWedCharge money NOT NULL DEFAULT 0,
    awrc_cur_DecThuCharge money NOT NULL DEFAULT 0,
    awrc_cur_DecFriCharge money NOT NULL DEFAULT 0,
    awrc_cur_DecSatCharge money NOT NULL DEFAULT 0
)
GO

-- WeeklyRentals: booths rented by the week, one row per rented day; wrn_num_DeletionLog 0 = active
CREATE TABLE WeeklyRentals (
    wrn_seq_WeeklyRentalId    int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    wrn_txt_BoothNumber       varchar(50) NULL,
    wrn_txt_BoothType         varchar(50) NULL,
    wrn_num_VendorId          int NULL,
    wrn_dtm_RentalWeekday     datetime NULL,
    wrn_num_ProductId         int NULL,
    wrn_bln_BoothReserved     bit NOT NULL DEFAULT 0,
    wrn_num_AccountReceiptId  int NULL,
    wrn_num_DeletionLog       int NULL DEFAULT 0,
    wrn_num_BookingLog        int NULL,
    wrn_cur_RentalCharges     money NULL,
    wrn_cur_SalesTax          money NULL,
    wrn_cur_secLevelTax       money NULL,
    wrn_bln_DoNotRenew        bit NOT NULL DEFAULT 0,
    wrn_num_Category          int NULL,
    wrn_bln_rented            bit NOT NULL DEFAULT 0,
    wrn_num_OriginalReceiptID int NULL,
    wrn_bln_Absentee          bit NOT NULL DEFAULT 0,
    wrn_bln_ReservedOnly      bit NOT NULL DEFAULT 0,
    wrn_num_NoOfCardPass      int NULL,
    wrn_dtm_AbsentDay         datetime NOT NULL DEFAULT '19000101'
)
GO

-- Zipcode: zip codes
CREATE TABLE Zipcode (
    zip_txt_ZipCode     varchar(10) NOT NULL PRIMARY KEY,
    zip_txt_City        varchar(50) NULL,
    zip_txt_State       varchar(50) NULL,
    zip_txt_StateCode   varchar(5) NULL,
    zip_num_CountryCode int NULL
)
GO

-- VW_MarketDays: one row per open weekday of the market, 1 = Sunday ... 7 = Saturday
CREATE VIEW VW_MarketDays AS
SELECT 1 AS Mktday FROM SysParms WHERE spm_bln_Sunday = 1
UNION ALL
SELECT 2 AS Mktday FROM SysParms WHERE spm_bln_Monday = 1
UNION ALL
SELECT 3 AS Mktday FROM SysParms WHERE spm_bln_Tuesday = 1
UNION ALL
SELECT 4 AS Mktday FROM SysParms WHERE spm_bln_Wednesday = 1
UNION ALL
SELECT 5 AS Mktday FROM SysParms WHERE spm_bln_Thursday = 1
UNION ALL
SELECT 6 AS Mktday FROM SysParms WHERE spm_bln_Friday = 1
UNION ALL
SELECT 7 AS Mktday FROM SysParms WHERE spm_bln_Saturday = 1
GO
