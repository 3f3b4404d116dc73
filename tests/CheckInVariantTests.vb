Imports System.Globalization
Imports System.Threading

' The Weltarex, Symeto and Coliseum check-ins, on vendors 3001-3299 and booths H<n><x> of
' type HV, whose charges today are 12.00 a week (wrc) and 7.00 a monthly entry (awrc).
Public Class CheckInVariantTests
    ''' <summary>
    ''' Invariant culture keeps the month and weekday abbreviations, and the number text compared in
    ''' the asserts, the same on any machine.
    ''' </summary>
    Private Shared ReadOnly En As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' xUnit builds a new instance for every test, so the shared lock and productId make the
    ''' seeding below run only once per process, even if constructors overlap.
    ''' </summary>
    Private Shared ReadOnly SetupLock As New Object
    Private Shared productId As Integer

    Public Sub New()
        SyncLock SetupLock
            If productId <> 0 Then Return
            ' The charge columns are named after today's month and weekday. On a Tuesday in March,
            ' for example, the inserts set wrc_cur_MarTueCharge to 12 and awrc_cur_MarTueCharge to
            ' 7.
            Dim day = Date.Today.ToString("MMM", En) & Date.Today.ToString("ddd", En)
            Db.Rows("INSERT INTO BoothTypes (btp_txt_BoothType, btp_txt_BoothDescription, btp_num_BoothTypeCategory) VALUES ('HV', 'H booth', 1)")
            Db.Rows("INSERT INTO WeeklyRentalCharges (wrc_txt_BoothType, wrc_cur_" & day & "Charge, awrc_cur_" & day & "Charge) VALUES ('HV', 12, 7)")
            ' The monthly charge row is given only a booth type; its charges stay at column
            ' defaults.
            Db.Rows("INSERT INTO MonthlyRentalCharges (mrc_txt_BoothType) VALUES ('HV')")
            Db.Rows("INSERT INTO Products (prd_txt_ProductDescr, prd_num_CategoryId) VALUES ('HProduct', 1)")
            ' The product ID is read back by its description, for use in the vendor products and
            ' rentals the tests insert.
            productId = CInt(Db.Value("SELECT prd_seq_ProductId FROM Products WHERE prd_txt_ProductDescr = 'HProduct'"))
        End SyncLock
    End Sub

    ' Booked (B), reserved weekly (R) and reserved-only (RO) booths listed, checked in with one
    ' payment on one weekly receipt, and gone from the list.
    <Fact>
    Public Sub WeltarexChecksInBookedAndReservedBoothsWithPayment()
        ' H1B is a daily booking and H1O a weekly one. H1O ends in O, so its receipt is marked
        ' reserved-only, and the list below shows it as RO.
        Vendor(3001, "HWelt A", 0D, "H1B", 1, "H1O", 3)
        Db.Rows("INSERT INTO VendorProducts (vpr_num_VendorId, vpr_num_ProductId, vpr_num_Priority) VALUES (3001, @p, 0)", "@p", productId)
        Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_txt_BoothType, lay_num_PartId) VALUES ('H1R', 'HV', 0)")
        ' H1R gets a reserved weekly rental from exactly a week ago, charged 25, with no booking
        ' today; the list offers it as R.
        Db.Rows("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday, wrn_num_ProductId, wrn_bln_BoothReserved, wrn_cur_RentalCharges) " &
                "VALUES ('H1R', 'HV', 3001, @d, @p, 1, 25)", "@d", Date.Today.AddDays(-7), "@p", productId)
        ' The reserve limit is raised to four weeks for this test, and the Finally puts back
        ' whatever value it held before.
        Dim weeks = Db.Value("SELECT spm_num_MaxReservedWeeks FROM SysParms")
        Try
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedWeeks = 4")
            Dim list = Post("GetVendorListForCheckIn_Weltarex", "VendorName", "HWelt", "OrderingStatus", "0")
            Assert.Contains("H1B: 3001: HWelt A: B;", list)
            Assert.Contains("H1O: 3001: HWelt A: RO;", list)
            Assert.Contains("H1R: 3001: HWelt A: R;", list)

            ' Starting a fresh second before the check-in keeps this receipt's time apart from any
            ' receipt the same device wrote earlier.
            NewSecond()
            Assert.Equal("Vendor Checked in Successfully", Welt("3001", "BŒH1BŒ0æRŒH1RŒ25æROŒH1OŒ10", "40"))
            Dim receipt = ReceiptOf(3001, "HDEV1")
            ' The rental charge of 35 equals the two weekly rows re-rented below, 10 and 25. The
            ' receipt's rental type is 3, and the 40 paid is recorded in full.
            Assert.Equal({35D, 40D, 3D}, {CDec(receipt("arc_cur_RentalChg")), CDec(receipt("arc_cur_Paid")), CDec(receipt("arc_num_RentalType"))})
            Dim id = receipt("arc_seq_AccountReceiptId")
            Assert.Equal("H1O 10.0000,H1R 25.0000", Joined("SELECT wrn_txt_BoothNumber, wrn_cur_RentalCharges FROM WeeklyRentals WHERE wrn_num_AccountReceiptId = @r AND wrn_bln_rented = 1", id))
            Assert.Equal("H1O 3,H1R 3", Joined("SELECT brd_txt_BoothNumber, brd_num_RentalType FROM BoothRentalDates WHERE brd_num_AccountReceiptId = @r", id))
            ' The service-date rows carry only the 35 charged, while the payments row records the
            ' full 40.
            Assert.Equal(35D, CDec(Db.Value("SELECT SUM(psd_cur_AmountPaid) FROM PaymentbyServiceDate WHERE psd_num_AccountReceiptId = @r", "@r", id)))
            Assert.Equal("40.0000", Joined("SELECT pay_cur_AmountPaid FROM Payments WHERE pay_num_AccountReceiptId = @r", id))
            ' (the booked booth's rental type is taken by position from an unordered list: not checked)
            Assert.Equal("H1B,H1O,H1R", Joined("SELECT vci_txt_BoothNumber FROM VendorCheckIn WHERE vci_num_VendorId = @r", 3001))
            ' Both reserved booths are recorded with rental type W.
            Assert.Equal("H1O W,H1R W", Joined("SELECT vci_txt_BoothNumber, vci_txt_RentalType FROM VendorCheckIn WHERE vci_num_VendorId = @r AND vci_txt_RentalType = 'W'", 3001))
            ' Starting from 0, paying 40 against 35 leaves 5 in the vendor's favour, stored as a
            ' positive OnAccount.
            Assert.Equal(5D, Balance(3001))
            Assert.Equal("True", Joined("SELECT cpl_bln_Status FROM CheckInPaymentLog WHERE cpl_int_VendorID = @r", 3001))

            ' Once checked in, the vendor drops out of the check-in list.
            Assert.DoesNotContain("HWelt A", Post("GetVendorListForCheckIn_Weltarex", "VendorName", "HWelt", "OrderingStatus", "0"))
        Finally
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedWeeks = @w", "@w", weeks)
        End Try
    End Sub

    <Fact>
    Public Sub WeltarexChecksIdsBookingsAndTheMarketDay()
        Vendor(3002, "HWelt B", 0D, "H1C", 1)
        ' The three ID checks give distinct messages: letters only, digits mixed with letters, and
        ' a numeric ID with no vendor.
        Assert.Equal("Please enter a valid Vendor ID", Welt("abc", "BŒH1CŒ0", "0"))
        Assert.Equal("Please enter a valid numeric Vendor ID", Welt("12x", "BŒH1CŒ0", "0"))
        Assert.Equal("There are no Vendor by this ID", Welt("3999", "BŒH1CŒ0", "0"))
        ' On a closed market day the check-in is refused, and the next assert shows that no
        ' check-in row is written.
        ClosedToday(Sub() Assert.Equal("Today is not a Market Day..!", Welt("3002", "BŒH1CŒ0", "0")))
        Assert.Equal("", CheckIns(3002))
        ' By booth (option 2)
        Assert.Equal("Booth Not Booked For Today", Post("CheckInVendor_Weltarex", "SearchValue", "H1Z", "DeviceID", "HDEV1", "OptionToken", "2",
                                                         "PaymentAmt", "0", "SelectedBoothsInfo", "", "StrUserID", "1"))
    End Sub

    ' The list and the details for a market other than 2, 7 and 12 (no charges), by vendor and by booth.
    <Fact>
    Public Sub SymetoListsAndDetailsTodaysBookings()
        ' A balance of -15 shows as $15.00 at the head of the details.
        Vendor(3101, "HSym A", -15D, "H2D", 1, "H2O", 3)
        Dim list = Post("GetVendorListForCheckIn_Symeto", "VendorName", "HSym A", "OrderingStatus", "0")
        Assert.Contains("H2D: 3101: HSym A;", list)
        Assert.Contains("H2O: 3101: HSym A;", list)
        ' Option 1 searches by vendor ID and returns the balance and name, then "---", then each
        ' booth with its type and rental period. Option 2 takes a booth number and returns only
        ' that booth.
        Dim details = Post("GetCheckInDetails_Symeto", "SearchValue", "3101", "OptionToken", "1")
        Assert.StartsWith("$15.00:HSym A---", details)
        Assert.Contains("H2D: HV: Daily;", details)
        Assert.Contains("H2O: HV: Weekly;", details)
        Assert.Equal("$15.00:HSym A---H2D: HV: Daily;", Post("GetCheckInDetails_Symeto", "SearchValue", "H2D", "OptionToken", "2"))

        ' A vendor without bookings does not get another vendor's booths in its list, and its
        ' details report that nothing is booked.
        Vendor(3102, "HSym B", 0D)
        Assert.DoesNotContain("H2O", Post("GetVendorListForCheckIn_Symeto", "VendorName", "HSym B", "OrderingStatus", "0"))
        Assert.Equal("Please enter a valid numeric Vendor ID", Post("GetCheckInDetails_Symeto", "SearchValue", "abc", "OptionToken", "1"))
        Assert.Equal("Invaild Vendor Id", Post("GetCheckInDetails_Symeto", "SearchValue", "3999", "OptionToken", "1"))
        Assert.Equal("No Booths Booked", Post("GetCheckInDetails_Symeto", "SearchValue", "3102", "OptionToken", "1"))
        ClosedToday(Sub() Assert.Equal("Today is not a Market Day", Post("GetCheckInDetails_Symeto", "SearchValue", "3101", "OptionToken", "1")))
    End Sub

    ' Markets 2, 7 and 12 show today's weekly charge for weekly and reserved-only booths and the monthly
    ' entry fee for monthly ones.
    <Fact>
    Public Sub SymetoShowsChargesForMarkets2_7_12()
        ' H2P ends in P, so it sits on a reserved-only receipt like H2O above.
        Vendor(3103, "HSym C", 0D, "H2W", 3, "H2M", 2, "H2P", 3)
        ' The charges shown depend on the market ID, so it is switched to 12 only for these calls
        ' and restored afterwards.
        WithMarketId(12, Sub()
                             Dim list = Post("GetVendorListForCheckIn_Symeto", "VendorName", "HSym C", "OrderingStatus", "0")
                             Assert.Contains("H2W: 3103: HSym C: $12.00;", list)
                             Assert.Contains("H2M: 3103: HSym C: $7.00;", list)
                             ' A reserved-only weekly booth lists at $0.00, but its details show
                             ' the weekly charge, and the details total includes it: 12 + 7 + 12 =
                             ' 31.
                             Assert.Contains("H2P: 3103: HSym C: $0.00;", list)
                             Dim details = Post("GetCheckInDetails_Symeto", "SearchValue", "3103", "OptionToken", "1")
                             Assert.Contains("H2W: HV: Weekly: $12.00;", details)
                             Assert.Contains("H2M: HV: Monthly: $7.00;", details)
                             Assert.Contains("H2P: HV: Weekly: $12.00;", details)
                             Assert.EndsWith("---$31.00", details)
                         End Sub)
    End Sub

    ' Every kind of booking, and a booth reserved from last month's monthly rental, checked in on the one
    ' payment receipt; the excluded booth left out.
    <Fact>
    Public Sub SymetoChecksInEveryBookingOnThePaymentReceipt()
        ' Rental types 1 to 4 cover every kind of booking; H3X is a daily booking that the
        ' check-in below excludes.
        Vendor(3104, "HSym D", -50D, "H3D", 1, "H3M", 2, "H3W", 3, "H3C", 4, "H3X", 1)
        ' H3R comes only from last month's monthly rental, reserved for today's weekday, with no
        ' booking this month. Under the limit set below it still counts as the vendor's.
        Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_txt_BoothType, lay_num_PartId) VALUES ('H3R', 'HV', 0)")
        Db.Rows("INSERT INTO MonthlyRentals (mrn_txt_BoothType, mrn_txt_BoothNumber, mrn_num_VendorId, mrn_txt_RentalYearMonth, mrn_bln_" & Date.Today.DayOfWeek.ToString() &
                ", mrn_bln_BoothReserved, mrn_num_ProductId) VALUES ('HV', 'H3R', 3104, @m, 1, 1, @p)", "@m", Date.Today.AddMonths(-1).ToString("yyyyMM", En), "@p", productId)
        Dim months = Db.Value("SELECT spm_num_MaxReservedMonths FROM SysParms")
        Try
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedMonths = 2")
            ' A booth reserved two months ago and booked by the week since is no longer the vendor's
            Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_txt_BoothType, lay_num_PartId) VALUES ('H3Q', 'HV', 0)")
            Db.Rows("INSERT INTO MonthlyRentals (mrn_txt_BoothType, mrn_txt_BoothNumber, mrn_num_VendorId, mrn_txt_RentalYearMonth, mrn_bln_" & Date.Today.DayOfWeek.ToString() &
                    ", mrn_bln_BoothReserved, mrn_num_ProductId) VALUES ('HV', 'H3Q', 3104, @m, 1, 1, @p)", "@m", Date.Today.AddMonths(-2).ToString("yyyyMM", En), "@p", productId)
            Db.Rows("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday, wrn_num_ProductId) VALUES ('H3Q', 'HV', 3999, @d, @p)",
                    "@d", Date.Today, "@p", productId)
            Dim list = Post("GetVendorListForCheckIn_Symeto", "VendorName", "HSym D", "OrderingStatus", "0")
            Assert.Contains("H3R: 3104: HSym D;", list)
            Assert.DoesNotContain("H3Q", list)
            Dim details = Post("GetCheckInDetails_Symeto", "SearchValue", "3104", "OptionToken", "1")
            Assert.Contains("H3R: HV: Monthly;", details)
            Assert.DoesNotContain("H3Q", details)
            ' A market day a week ago with a daily rent of 20 and 5 paid leaves 15 owed. After the
            ' check-in, that 15 is expected to be paid from this receipt.
            Db.Rows("INSERT INTO PaymentbyServiceDate (psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, " &
                    "psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, psd_num_Category) VALUES (3104, 'HV', 'D', 'B', 1, 5, @d, 1, 20, 1)", "@d", Date.Today.AddDays(-7))
            NewSecond()
            ' The excluded booth is passed as a quoted SQL literal.
            Assert.Equal("True", Sym("3104", "30", "'H3X'"))
        Finally
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedMonths = @m", "@m", months)
        End Try
        Dim receipt = ReceiptOf(3104, "HDEV3")
        ' The whole 30 paid is recorded as recovery, and the receipt is flagged as a payment.
        Assert.Equal({30D, 30D}, {CDec(receipt("arc_cur_Paid")), CDec(receipt("arc_cur_RecoveryAmount"))})
        Assert.True(CBool(receipt("arc_bln_payment")))
        Dim id = receipt("arc_seq_AccountReceiptId")
        ' Each booking type maps to a check-in code: daily D, monthly M, weekly W and combined
        ' monthly C-M. The reserved booth H3R checks in as M, and the excluded H3X is absent.
        Assert.Equal("H3C C-M,H3D D,H3M M,H3R M,H3W W", CheckIns(3104))
        Assert.Equal("H3C,H3D,H3M,H3R,H3W", Joined("SELECT vci_txt_BoothNumber FROM VendorCheckIn WHERE vci_int_ReceiptID = @r", id))
        Assert.Equal("30.0000", Joined("SELECT pay_cur_AmountPaid FROM Payments WHERE pay_num_AccountReceiptId = @r", id))
        ' What a week-old market day still owed is paid on that day
        Dim owed = Db.Rows("SELECT psd_dtm_MarketDate, psd_cur_AmountPaid FROM PaymentbyServiceDate WHERE psd_num_AccountReceiptId = @r", "@r", id).Rows(0)
        Assert.Equal({Date.Today.AddDays(-7), 15D}, {CDate(owed(0)), CDec(owed(1))})
        ' -50 plus the 30 paid gives -20.
        Assert.Equal(-20D, Balance(3104))
    End Sub

    ' No payment: no receipt (receipt id 0); nothing booked; closed day; bad id.
    <Fact>
    Public Sub SymetoCheckInWithoutPaymentAndItsInputChecks()
        Vendor(3105, "HSym E", 0D, "H3E", 1)
        Vendor(3106, "HSym F", 0D)
        ' A closed day returns "False" and writes nothing.
        ClosedToday(Sub() Assert.Equal("False", Sym("3105", "0", "")))
        Assert.Equal("", CheckIns(3105))
        ' A non-numeric vendor ID throws instead of returning a message.
        Assert.ThrowsAny(Of Exception)(Function() Sym("abc", "0", ""))
        ' With nothing paid the check-in still succeeds, but its row has receipt ID 0 and no
        ' receipt is written from this device.
        Assert.Equal("True", Sym("3105", "0", ""))
        Assert.Equal("H3E D", CheckIns(3105))
        Assert.Equal(0, CInt(Db.Value("SELECT vci_int_ReceiptID FROM VendorCheckIn WHERE vci_num_VendorId = 3105")))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM AccountReceipts WHERE arc_num_VendorId = 3105 AND arc_txt_PCName = 'HDEV3'")))
        ' A vendor with no bookings also returns "True" and gets no check-in rows.
        Assert.Equal("True", Sym("3106", "0", ""))
        Assert.Equal("", CheckIns(3106))
    End Sub

    ' A monthly booth checked in by number: the day's entry fee paid as an other rental.
    <Fact>
    Public Sub SymetoChecksInAMonthlyBoothWithItsEntryFee()
        ' The 7.00 entry fee item is present only for the calls in this block.
        WithEntryFee(Sub()
                         Vendor(3107, "HSym G", 0D, "H4M", 2)
                         NewSecond()
                         ' Checking the monthly booth in by number pays the 7.00 entry fee as an
                         ' other rental. A second attempt on the same booth, an unknown booth and
                         ' a closed day each return "false".
                         Assert.Equal("true", Post("Symeto_CheckInBooth", "BoothNumber", "H4M", "DeviceId", "HDEV4", "PaymentAmount", "7", "PaidAmount", "7", "UserId", "1"))
                         EntryFeePaid(3107, "HDEV4", "H4M")
                         Assert.Equal("false", Post("Symeto_CheckInBooth", "BoothNumber", "H4M", "DeviceId", "HDEV4", "PaymentAmount", "7", "PaidAmount", "7", "UserId", "1"))
                         Assert.Equal("false", Post("Symeto_CheckInBooth", "BoothNumber", "H4Z", "DeviceId", "HDEV4", "PaymentAmount", "7", "PaidAmount", "7", "UserId", "1"))
                         Vendor(3108, "HSym H", 0D, "H4N", 2)
                         ClosedToday(Sub() Assert.Equal("false", Post("Symeto_CheckInBooth", "BoothNumber", "H4N", "DeviceId", "HDEV4", "PaymentAmount", "7", "PaidAmount", "7", "UserId", "1")))
                         Assert.Equal("", CheckIns(3108))
                     End Sub)
    End Sub

    ' Daily and monthly booths of a vendor; a second call finds the monthly booth checked in and
    ' must leave the next vendor's weekly check-in working.
    <Fact>
    Public Sub ColiseumChecksInDailyMonthlyAndWeeklyBookings()
        ' The vendor's daily and monthly booths both check in; the second call returns "false" and
        ' adds no rows.
        WithEntryFee(Sub()
                         Vendor(3201, "HCol A", 0D, "H5D", 1, "H5M", 2)
                         NewSecond()
                         Assert.Equal("true", Col("3201", "HDEV5", "7"))
                         Assert.Equal("H5D D,H5M M", CheckIns(3201))
                         EntryFeePaid(3201, "HDEV5", "H5M")
                         Assert.Equal("false", Col("3201", "HDEV5", "7"))
                         Assert.Equal("H5D D,H5M M", CheckIns(3201))

                         Vendor(3202, "HCol B", -5D, "H5W", 3)
                         ' H5W's weekly booking is reserved-only, charged 12 and tied to the
                         ' receipt the Vendor helper created for it.
                         Db.Rows("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday, wrn_num_ProductId, wrn_bln_BoothReserved, " &
                                 "wrn_num_AccountReceiptId, wrn_num_BookingLog, wrn_cur_RentalCharges, wrn_num_Category, wrn_num_NoOfCardPass, wrn_bln_ReservedOnly) " &
                                 "VALUES ('H5W', 'HV', 3202, @d, @p, 1, @r, 1, 12, 1, 1, 1)", "@d", Date.Today, "@p", productId, "@r", ReceiptOf(3202, "H5W")("arc_seq_AccountReceiptId"))
                         NewSecond()
                         ' Paying the 12 charge leaves the -5 balance as it was. The old weekly
                         ' row is retired with deletion log 1, and a new rented row and booth date
                         ' row are written on the new receipt.
                         Assert.Equal("true", Col("3202", "HDEV6", "12"))
                         Dim receipt = ReceiptOf(3202, "HDEV6")
                         Assert.Equal({12D, 12D}, {CDec(receipt("arc_cur_RentalChg")), CDec(receipt("arc_cur_Paid"))})
                         Dim id = receipt("arc_seq_AccountReceiptId")
                         Assert.Equal("1 False,0 True", Joined("SELECT wrn_num_DeletionLog, wrn_bln_rented FROM WeeklyRentals WHERE wrn_num_VendorId = 3202 ORDER BY wrn_seq_WeeklyRentalId", Nothing))
                         Assert.Equal("H5W", Joined("SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_num_AccountReceiptId = @r", id))
                         Assert.Equal("H5W 0,H5W 1", Joined("SELECT brd_txt_BoothNumber, brd_num_DeletionLog FROM BoothRentalDates WHERE brd_num_VendorId = @r", 3202))
                         Assert.Equal("H5W", Joined("SELECT brd_txt_BoothNumber FROM BoothRentalDates WHERE brd_num_AccountReceiptId = @r", id))
                         Assert.Equal("12.0000", Joined("SELECT psd_cur_AmountPaid FROM PaymentbyServiceDate WHERE psd_num_AccountReceiptId = @r", id))
                         Assert.Equal("12.0000", Joined("SELECT pay_cur_AmountPaid FROM Payments WHERE pay_num_AccountReceiptId = @r", id))
                         Assert.Equal("H5W W", CheckIns(3202))
                         Assert.Equal(-5D, Balance(3202))

                         ' Nothing paid: the charge is added to what the vendor already owes. The
                         ' vendor's other booth H5YY, checked in already, is not this booth.
                         Vendor(3206, "HCol F", -5D, "H5Y", 3)
                         Db.Rows("INSERT INTO VendorCheckIn (vci_num_VendorId, vci_dtm_CheckInDate, vci_txt_BoothNumber) VALUES (3206, @d, 'H5YY')", "@d", Date.Now)
                         Db.Rows("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday, wrn_num_ProductId, wrn_bln_BoothReserved, " &
                                 "wrn_num_AccountReceiptId, wrn_num_BookingLog, wrn_cur_RentalCharges, wrn_num_Category, wrn_num_NoOfCardPass, wrn_bln_ReservedOnly) " &
                                 "VALUES ('H5Y', 'HV', 3206, @d, @p, 1, @r, 1, 12, 1, 1, 1)", "@d", Date.Today, "@p", productId, "@r", ReceiptOf(3206, "H5Y")("arc_seq_AccountReceiptId"))
                         NewSecond()
                         ' Paying 0 adds the 12 charge to the 5 already owed, giving -17.
                         Assert.Equal("true", Col("3206", "HDEV8", "0"))
                         Assert.Equal(-17D, Balance(3206))
                     End Sub)
    End Sub

    <Fact>
    Public Sub ColiseumChecksInABoothAndChecksItsInput()
        WithEntryFee(Sub()
                         ' H6M and H6Q are the same vendor's monthly booths; H6N and the vendor
                         ' without bookings serve the failure cases.
                         Vendor(3203, "HCol C", 0D, "H6M", 2, "H6Q", 2)
                         Vendor(3204, "HCol D", 0D, "H6N", 2)
                         Vendor(3205, "HCol E", 0D)
                         NewSecond()
                         Assert.Equal("true", Post("Coliseum_CheckInBooth", "BoothNumber", "H6M", "DeviceId", "HDEV7", "PaymentAmount", "7", "UserId", "1"))
                         EntryFeePaid(3203, "HDEV7", "H6M")
                         Assert.Equal("false", Post("Coliseum_CheckInBooth", "BoothNumber", "H6M", "DeviceId", "HDEV7", "PaymentAmount", "7", "UserId", "1"))
                         ' The vendor's check-in takes in and charges the other booth alone
                         NewSecond()
                         ' The vendor check-in from another device then takes only H6Q, because
                         ' H6M was already checked in by number, and charges its single entry fee.
                         Assert.Equal("true", Col("3203", "HDEV9", "7"))
                         EntryFeePaid(3203, "HDEV9", "H6Q")
                         Assert.Equal("H6M M,H6Q M", CheckIns(3203))
                         Assert.Equal("false", Post("Coliseum_CheckInBooth", "BoothNumber", "H6Z", "DeviceId", "HDEV7", "PaymentAmount", "7", "UserId", "1"))
                         ClosedToday(Sub()
                                         Assert.Equal("false", Post("Coliseum_CheckInBooth", "BoothNumber", "H6N", "DeviceId", "HDEV7", "PaymentAmount", "7", "UserId", "1"))
                                         Assert.Equal("false", Col("3204", "HDEV7", "7"))
                                     End Sub)
                         Assert.Equal("", CheckIns(3204))
                         ' A non-numeric vendor ID throws rather than returning "false".
                         Assert.ThrowsAny(Of Exception)(Function() Col("abc", "HDEV7", "7"))
                         ' Nothing booked: nothing to take
                         Assert.Equal("true", Col("3205", "HDEV7", "7"))
                         ' For a vendor with nothing booked, no receipt is written at all.
                         Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM AccountReceipts WHERE arc_num_VendorId = 3205")))
                     End Sub)
    End Sub

    ' A vendor with a balance and today's bookings (booth, rental type: 1 daily, 2 monthly, 3 weekly,
    ' 4 combined monthly); booths ending in O or P are on a reserved-only receipt.
    Private Shared Sub Vendor(id As Integer, name As String, balance As Decimal, ParamArray bookings() As Object)
        ' Each booking gets its own layout row, a receipt whose device name is the booth number,
        ' and a booth rental date row for today charged 10 with the given rental type. ReceiptOf
        ' finds that receipt again by booth.
        Db.Rows("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_cur_OnAccount) VALUES (@v, @n, @b)", "@v", id, "@n", name, "@b", balance)
        ' bookings is read in pairs, with the booth at i and the rental type at i + 1.
        For i = 0 To bookings.Length - 1 Step 2
            Dim booth = CStr(bookings(i))
            Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_txt_BoothType, lay_num_PartId) VALUES (@b, 'HV', 0)", "@b", booth)
            Db.Rows("INSERT INTO AccountReceipts (arc_num_VendorId, arc_txt_VendorName, arc_txt_PCName, arc_bln_ReservedOnly) VALUES (@v, @n, @b, @o)",
                    "@v", id, "@n", name, "@b", booth, "@o", booth.EndsWith("O") OrElse booth.EndsWith("P"))
            Db.Rows("INSERT INTO BoothRentalDates (brd_num_AccountReceiptId, brd_num_VendorId, brd_txt_BoothNumber, brd_txt_BoothType, brd_num_Category, brd_num_RentalType, " &
                    "brd_dtm_RentalDate, brd_cur_RentalCharges) VALUES (@r, @v, @b, 'HV', 1, @t, @d, 10)", "@r", ReceiptOf(id, booth)("arc_seq_AccountReceiptId"),
                    "@v", id, "@b", booth, "@t", bookings(i + 1), "@d", Date.Today)
        Next
    End Sub

    ' The one receipt written for a vendor from a device (or, for a booking, named after its booth).
    Private Shared Function ReceiptOf(vendor As Integer, device As String) As DataRow
        ' The device name column serves as the lookup key, holding either a check-in's device or
        ' the booth name written by the Vendor helper. Anything other than exactly one match fails
        ' the test.
        Dim rows = Db.Rows("SELECT * FROM AccountReceipts WHERE arc_num_VendorId = @v AND arc_txt_PCName = @d", "@v", vendor, "@d", device)
        Assert.Equal(1, rows.Rows.Count)
        Return rows.Rows(0)
    End Function

    ' A monthly booth's entry fee (7.00): an other-item receipt, its payment and service-date row.
    Private Shared Sub EntryFeePaid(vendor As Integer, device As String, booth As String)
        ' The fee receipt has 7 as its other charge and 7 paid. Its monthly other rental names the
        ' booth, its service-date row has type O, and the booth is checked in as M.
        Dim receipt = ReceiptOf(vendor, device)
        Assert.Equal({7D, 7D}, {CDec(receipt("arc_cur_OtherChg")), CDec(receipt("arc_cur_Paid"))})
        Dim id = receipt("arc_seq_AccountReceiptId")
        Assert.Equal(booth & " 7.0000", Joined("SELECT mor_txt_BoothNumber, mor_cur_UnitPrice FROM MonthlyOtherRentals WHERE mor_num_AccountRecieptId = @r", id))
        Assert.Equal("O 7.0000", Joined("SELECT psd_txt_Type, psd_cur_AmountPaid FROM PaymentbyServiceDate WHERE psd_num_AccountReceiptId = @r", id))
        Assert.Equal("7.0000", Joined("SELECT pay_cur_AmountPaid FROM Payments WHERE pay_num_AccountReceiptId = @r", id))
        Assert.Contains(booth & " M", CheckIns(vendor))
    End Sub

    ' Rows as "a b" joined by commas, sorted; @r is the value given
    Private Shared Function Joined(sql As String, value As Object) As String
        ' With Nothing, no parameter is bound, so SQL without @r runs as it is.
        Dim rows = If(value Is Nothing, Db.Rows(sql), Db.Rows(sql, "@r", value)).AsEnumerable()
        ' Each row becomes its columns in invariant form joined by spaces, such as "H1O 10.0000".
        Dim items = rows.Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) Convert.ToString(v, En))))
        ' Results are sorted by ordinal comparison unless the SQL orders them, so the expected
        ' strings must list rows in that order.
        Return String.Join(",", If(sql.Contains("ORDER BY"), items, items.OrderBy(Function(s) s, StringComparer.Ordinal)))
    End Function

    Private Shared Function CheckIns(vendor As Integer) As String
        Return Joined("SELECT vci_txt_BoothNumber, vci_txt_RentalType FROM VendorCheckIn WHERE vci_num_VendorId = @r", vendor)
    End Function

    ''' <summary>
    ''' The raw OnAccount value is read, so a vendor who owes 17 reads as -17.
    ''' </summary>
    Private Shared Function Balance(vendor As Integer) As Decimal
        Return CDec(Db.Value("SELECT ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = @v", "@v", vendor))
    End Function

    Private Shared Function Welt(vendor As String, booths As String, paid As String) As String
        ' Option 1 checks in by vendor ID from device HDEV1 as user 1.
        Return Post("CheckInVendor_Weltarex", "SearchValue", vendor, "DeviceID", "HDEV1", "OptionToken", "1", "PaymentAmt", paid, "SelectedBoothsInfo", booths, "StrUserID", "1")
    End Function

    Private Shared Function Sym(vendor As String, paid As String, excluded As String) As String
        ' The same amount is sent as both payment amount and paid amount, and these check-ins come
        ' from HDEV3.
        Return Post("Symeto_CheckInVendor", "VendorId", vendor, "DeviceId", "HDEV3", "PaymentAmount", paid, "PaidAmount", paid, "UserId", "1", "BoothExcluded", excluded)
    End Function

    Private Shared Function Col(vendor As String, device As String, paid As String) As String
        Return Post("Coliseum_CheckInVendor", "VendorId", vendor, "DeviceId", device, "PaymentAmount", paid, "UserId", "1")
    End Function

    ' Receipts are found again by the second they were written in: each starts in a second of its own.
    Private Shared Sub NewSecond()
        ' The sleep ends about 50 ms past the next second boundary; at 300 ms into a second it
        ' sleeps 750 ms.
        Thread.Sleep(1050 - Date.Now.Millisecond)
    End Sub

    Private Shared Sub ClosedToday(action As Action)
        ' The SysParms flag for today's weekday, such as spm_bln_Tuesday, is set to 0 for the
        ' action and then to 1, not back to its earlier value.
        Dim day = "spm_bln_" & Date.Today.DayOfWeek.ToString()
        Try
            Db.Rows("UPDATE SysParms SET " & day & " = 0")
            action()
        Finally
            Db.Rows("UPDATE SysParms SET " & day & " = 1")
        End Try
    End Sub

    ' The other item a monthly booth's entry fee is sold as, while the test runs
    Private Shared Sub WithEntryFee(action As Action)
        ' The fee item is inserted only when none exists, and deleted only if this call added it.
        Dim added = CInt(Db.Value("SELECT COUNT(*) FROM OtherRentalCharges WHERE orc_txt_Description = 'Daily Entry Fee'")) = 0
        Try
            If added Then Db.Rows("INSERT INTO OtherRentalCharges (orc_txt_Description, orc_cur_DailyCharge, orc_num_OtherItemCategory) VALUES ('Daily Entry Fee', 7, 1)")
            action()
        Finally
            If added Then Db.Rows("DELETE FROM OtherRentalCharges WHERE orc_txt_Description = 'Daily Entry Fee'")
        End Try
    End Sub

    Private Shared Sub WithMarketId(id As Integer, action As Action)
        ' The market ID is saved first and written back in the Finally, even when the action
        ' fails.
        Dim market = Db.Value("SELECT spm_int_MarketID FROM SysParms")
        Try
            Db.Rows("UPDATE SysParms SET spm_int_MarketID = @m", "@m", id)
            action()
        Finally
            Db.Rows("UPDATE SysParms SET spm_int_MarketID = @m", "@m", market)
        End Try
    End Sub
End Class
