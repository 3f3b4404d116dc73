Imports System.Globalization

' Booth status map, mark absent, cancel a booking; vendor balance, vendors with balances,
' payments on account and the card terminal's results. Vendors 4000-4999, booths J...
Public Class BoothStatusAndPaymentTests
    ''' <summary>
    ''' Today's date as month/day/year with four-digit year in invariant culture, the form in which
    ''' every BoothDate and RentalDate argument below is sent.
    ''' </summary>
    Private Shared ReadOnly Day As String = Date.Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
    ''' <summary>
    ''' Fixed card-terminal fields as name=value pairs joined by '&amp;'. Terminal splits them into
    ''' alternating names and values and then appends the order, amount and status of each call.
    ''' </summary>
    Private Const Form As String = "TranID=JT1&OpenEdgeTransType=SALE&CardType=VISA&CardNumber=1111&EntryLegend=CHIP&EntryMethod=EMV&approvalCode=A1&ResponseCode=00&ResponseMessage=OK&ReceiptMessage=R&PCName=JDev&UserName=JUser&Card=VISA&AIDName=A&TVR=T&ATC=C&TSI=S&RESPCD=00&strTotalAmt=5.00"

    <Fact>
    Public Sub BoothStatusMapsBookedAndFreeBooths()
        ' Two booths on a new part, with only JS1 booked. The expected status has one ';'-ended
        ' entry per booth: the booked one starts with its rental type 1 and the free one starts
        ' with A and has no vendor name.
        Dim part = NewPart("JPart13", "JS1", "JS2")
        Vendor(4001, "J Status", -40)
        Book("JS1", 4001, 1)
        Assert.Equal("1 : JS1 : J Status : $25.00 : JType;A : JS2 :  : $0.00 : JType;", Post("Booth_Status", "RentalDate", Day, "PartId", part))
        ' The WithVenBal variant shows the vendor's balance owed, 40 from the -40 on account, in
        ' place of the booking's $25 rent.
        Assert.Equal("1 : JS1 : J Status : $40.00 : JType;A : JS2 :  : $0.00 : JType;", Post("Booth_Status_WithVenBal", "RentalDate", Day, "PartId", part))
    End Sub

    <Fact>
    Public Sub MarkAbsenteeRefundsTheBookingAndFreesTheBooth()
        Dim part = NewPart("JPart14", "JA1")
        Vendor(4002, "J Absent", -40)
        Dim booking = Book("JA1", 4002, 1)
        Dim receipt = MarkAbsent(4902, "JA1", "FALSE")

        Dim row = Db.Rows("SELECT arc_cur_RentalChg, arc_cur_SalesTaxAmount, arc_cur_PriorBalance, arc_bln_Absentee, arc_bln_refund, arc_num_VendorId FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", receipt).Rows(0)
        ' The absentee receipt carries the booking's rent and tax negated (-25, -2) as a refund,
        ' with the prior balance given as 40, the positive of the -40 on account.
        Assert.Equal(New Object() {-25D, -2D, 40D, True, True, 4002}, row.ItemArray)
        ' The refund of rent and tax comes off the balance due: 40 - 25 - 2.
        Assert.Equal(-13D, Balance(4002))
        ' The booking is not removed: its booth-date row and its daily rental row are both marked
        ' with deletion log 1.
        Assert.Equal(1, CInt(Db.Value("SELECT brd_num_DeletionLog FROM BoothRentalDates WHERE brd_txt_BoothNumber = 'JA1'")))
        Assert.Equal(1, CInt(Db.Value("SELECT drn_num_DeletionLog FROM DailyRentals WHERE drn_txt_BoothNumber = 'JA1'")))
        ' The freed booth is put on hold, linking the absentee receipt to the original booking
        ' receipt with the same negated rent and tax.
        row = Db.Rows("SELECT ohs_num_AccountReceiptId, ohs_num_OriginalReceiptID, ohs_num_VendorID, ohs_cur_RentalCharges, ohs_cur_SalesTax FROM OnHoldSpaces WHERE ohs_txt_BoothNumber = 'JA1'").Rows(0)
        Assert.Equal(New Object() {receipt, booking, 4002, -25D, -2D}, row.ItemArray)
        ' After marking absent, the booth shows A with $0.00 but still names the vendor, unlike
        ' the free booth in the first test.
        Assert.Equal("A : JA1 : J Absent : $0.00 : JType;", Post("Booth_Status", "RentalDate", Day, "PartId", part))
    End Sub

    <Fact>
    Public Sub MarkAbsenteeZeroesTheRefundAndWritesTheAuditTrail()
        NewPart("JPart14z", "JZ1")
        Vendor(4003, "J Zero Refund", -40)
        Book("JZ1", 4003, 1)
        ' With the audit trail setting on and ZeroOutRefund 'true', the receipt keeps zero rent
        ' and tax and the balance stays at -40. WithSettings puts the setting back afterwards.
        WithSettings("SysParms", {"spm_bln_MakeAuditTrailReport", True},
            Sub()
                Dim receipt = MarkAbsent(4903, "JZ1", "true")
                Dim row = Db.Rows("SELECT arc_cur_RentalChg, arc_cur_SalesTaxAmount FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", receipt).Rows(0)
                Assert.Equal(New Object() {0D, 0D}, row.ItemArray)
                Assert.Equal(-40D, Balance(4003))
                row = Db.Rows("SELECT Bma_num_AccountReceiptId, Bma_txt_BoothType, Bma_txt_RentalType, Bma_txt_UserName, Bma_txt_MadeAvailableType FROM BoothMadeAvailable WHERE Bma_txt_BoothNumber = 'JZ1'").Rows(0)
                ' The audit row's booth type is the booth type plus the first two letters of
                ' today's English weekday name, e.g. JType-Mo on a Monday. The user name J4903
                ' comes from User, which names each user 'J' plus the id.
                Assert.Equal(New Object() {receipt, "JType-" & Date.Today.DayOfWeek.ToString().Substring(0, 2), "Daily", "J4903", "Absent"}, row.ItemArray)
            End Sub)
    End Sub

    <Fact>
    Public Sub MarkAbsenteeOfAWeeklyBookingKeepsItAsAbsent()
        Dim part = NewPart("JPart14w", "JW1")
        Vendor(4004, "J Weekly", -40)
        Book("JW1", 4004, 3)
        ' Before marking absent, the weekly booking shows its rental type 3 and the $25 rent.
        Assert.Equal("3 : JW1 : J Weekly : $25.00 : JType;", Post("Booth_Status", "RentalDate", Day, "PartId", part))

        MarkAbsent(4904, "JW1", "FALSE")
        ' A weekly booking is not deleted: the booth-date row is flagged absentee with deletion
        ' log 0, and the weekly row records today as the absent day.
        Dim row = Db.Rows("SELECT brd_bln_Absentee, brd_num_DeletionLog FROM BoothRentalDates WHERE brd_txt_BoothNumber = 'JW1'").Rows(0)
        Assert.Equal(New Object() {True, 0}, row.ItemArray)
        Assert.Equal(Date.Today, CDate(Db.Value("SELECT wrn_dtm_AbsentDay FROM WeeklyRentals WHERE wrn_txt_BoothNumber = 'JW1'")))
        Assert.Equal("A : JW1 : J Weekly : $0.00 : JType;", Post("Booth_Status", "RentalDate", Day, "PartId", part))
    End Sub

    <Fact>
    Public Sub DeleteBookedBoothsCancelsTheBooking()
        Dim part = NewPart("JPart15", "JD1")
        Vendor(4005, "J Cancel", -40)
        Dim booking = Book("JD1", 4005, 6)
        ' The call below is posted directly, so the user row is added here, where MarkAbsent and
        ' Pay add it themselves.
        User(4905)
        ' The cancel answers with the new receipt id. CInt would throw if it answered with an
        ' error label instead.
        Dim receipt = CInt(Post("DeleteBookedBooths", "UserId", "4905", "PCName", "JDev", "BoothNumber", "JD1", "BoothDate", Day))

        Dim row = Db.Rows("SELECT arc_cur_RentalChg, arc_cur_PriorBalance, arc_bln_Absentee, arc_bln_refund, arc_txt_PCName FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", receipt).Rows(0)
        ' Unlike an absentee receipt, the cancellation receipt has zero rent, is flagged as a
        ' refund but not as absentee, and keeps the PC name that was sent.
        Assert.Equal(New Object() {0D, 40D, False, True, "JDev"}, row.ItemArray)
        Assert.Equal(1, CInt(Db.Value("SELECT brd_num_DeletionLog FROM BoothRentalDates WHERE brd_txt_BoothNumber = 'JD1'")))
        ' The original daily row gets deletion log 1, and a second daily row filed under the
        ' cancellation receipt gets log 2.
        Assert.Equal(1, CInt(Db.Value("SELECT drn_num_DeletionLog FROM DailyRentals WHERE drn_num_AccountReceiptId = @r", "@r", booking)))
        Assert.Equal(2, CInt(Db.Value("SELECT drn_num_DeletionLog FROM DailyRentals WHERE drn_num_AccountReceiptId = @r", "@r", receipt)))
        ' A cancelled booth shows A with an empty vendor name, as a free booth does.
        Assert.Equal("A : JD1 :  : $0.00 : JType;", Post("Booth_Status", "RentalDate", Day, "PartId", part))
    End Sub

    <Fact>
    Public Sub BoothJobsAnswerTheirErrorLabels()
        NewPart("JPart14e", "JE1", "JE2")
        Vendor(4006, "J Errors", 0)
        Book("JE1", 4006, 1)
        ' No booking on the booth that day (JE2), or none at that exact time (JE1 is booked at midnight).
        For Each booth In {"JE2", "JE1"}
            Dim at = If(booth = "JE1", Day & " 10:00", Day)
            Assert.Equal("Booth Data Error", Post("MarkAbsentee", "UserId", "4906", "PCName", "JDev", "BoothNumber", booth, "Status", "Absent", "BoothDate", at, "ZeroOutRefund", "FALSE"))
            Assert.Equal("Booth Data Error", Post("DeleteBookedBooths", "UserId", "4906", "PCName", "JDev", "BoothNumber", booth, "BoothDate", at))
        Next
        ' A non-numeric user id gives the vendor-name error label, even with a booth and date that
        ' are booked.
        Assert.Equal("Invalid Vendor Name/Prior Balance", Post("MarkAbsentee", "UserId", "J", "PCName", "JDev", "BoothNumber", "JE1", "Status", "Absent", "BoothDate", Day, "ZeroOutRefund", "FALSE"))
        Assert.Equal("Invalid Vendor Name/Prior Balance", Post("DeleteBookedBooths", "UserId", "J", "PCName", "JDev", "BoothNumber", "JE1", "BoothDate", Day))
        ' None of the failed calls above may leave a refund receipt for the vendor.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM AccountReceipts WHERE arc_num_VendorId = 4006 AND arc_bln_refund = 1")))
    End Sub

    <Fact>
    Public Sub GetVendorDueShowsBoothsAndBalance()
        Vendor(4010, "J Due", -40.5D)
        Vendor(4011, "J Nothing", 0)
        NewPart("JPart16", "JV1")
        Book("JV1", 4010, 1)
        ' Fields are separated by ':': name, booked booths, balance, late fee, total and a flag.
        ' The flag is False here and True in the late-fee test, where each vendor has an open
        ' receipt.
        Assert.Equal("J Due:JV1:$40.50:$0.00:$40.50:False", Post("GetVendorDue", "Vendor_ID", "4010"))
        ' A vendor with no booking today gets fixed text in the booth field and zero amounts.
        Assert.Equal("J Nothing:No Booths booked for this day:$0.00:$0.00:$0.00:False", Post("GetVendorDue", "Vendor_ID", "4011"))
        Assert.Equal("There are no Vendor in database by this ID", Post("GetVendorDue", "Vendor_ID", "4999"))
        ' Zero, non-numeric and negative ids all get the invalid-code message, while the unknown
        ' positive id 4999 above gets its own message.
        For Each id In {"0", "abc", "-3"}
            Assert.Equal("Invalid Customer code; Please enter a valid Customer code", Post("GetVendorDue", "Vendor_ID", id))
        Next
    End Sub

    <Fact>
    Public Sub LateFeeFollowsTheSettingsAndTheOpenReceipts()
        ' 4020 is due a month and 5 days ago, 4021 the same but exempt, 4022 due 3 days ago (in the grace period).
        Vendor(4020, "J Late", -100)
        Vendor(4021, "J Exempt", -100)
        Vendor(4022, "J Recent", -100)
        ' Only 4021 is exempt. The other two differ only by due date.
        Db.Rows("UPDATE Vendors SET ven_bln_ExemptLateFee = 1 WHERE ven_seq_VendorId = 4021")
        Dim due = Date.Today.AddMonths(-1).AddDays(-5)
        For Each v In {4020, 4021, 4022}
            ' Each vendor gets one open $100 receipt whose bill date and due date are the same
            ' day.
            Db.Rows("INSERT INTO AccountReceipts (arc_num_VendorId, arc_dtm_BillDate, arc_cur_RentalChg, arc_bln_IsOpen, arc_dtm_PaymentDueDate) VALUES (@v, @d, 100, 1, @d)",
                    "@v", v, "@d", If(v = 4022, Date.Today.AddDays(-3), due))
        Next
        ' A flat fixed fee of $10 after a 5-day grace period. The columns are restored when the
        ' lambda returns, including the two changed again inside it.
        WithSettings("SysParms", {"spm_bln_ApplyLateFee", True, "spm_num_GracePeriod", 5, "spm_num_LateFeeAmount", 10, "spm_bln_FixedAmount", True, "spm_bln_FlatFee", True},
            Sub()
                ' Only 4020 is charged: 4021 is exempt and 4022 is within the grace period, so
                ' both show $0.00 and a total equal to the balance.
                Assert.Equal("J Late:No Booths booked for this day:$100.00:$10.00:$110.00:True", Post("GetVendorDue", "Vendor_ID", "4020"))
                Assert.Equal("J Exempt:No Booths booked for this day:$100.00:$0.00:$100.00:True", Post("GetVendorDue", "Vendor_ID", "4021"))
                Assert.Equal("J Recent:No Booths booked for this day:$100.00:$0.00:$100.00:True", Post("GetVendorDue", "Vendor_ID", "4022"))
                ' 10% of the balance for each month begun since the fee runs (a month ago): 2 x $10.
                Db.Rows("UPDATE SysParms SET spm_bln_FixedAmount = 0, spm_bln_FlatFee = 0")
                Assert.Equal("J Late:No Booths booked for this day:$100.00:$20.00:$120.00:True", Post("GetVendorDue", "Vendor_ID", "4020"))

                ' A payment takes the late fee and the open receipt's due date (mm/dd/yyyy survives the split on ':').
                Dim answer = Pay(4020, "50", 1, "", 4920).Split(":"c)
                ' The answer is receipt id, new balance and due date. With the $20 fee taken
                ' first, 100 + 20 - 50 leaves $70.00.
                Assert.Equal({"$70.00", due.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)}, answer.Skip(1))
                Dim row = Db.Rows("SELECT arc_cur_Paid, arc_cur_LateFeeAmount, arc_dtm_PaymentDueDate FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", CInt(answer(0))).Rows(0)
                ' The payment receipt records the $50 paid, the $20 fee and the open receipt's due
                ' date.
                Assert.Equal(New Object() {50D, 20D, due}, row.ItemArray)
                ' The fee is added to the balance before the payment comes off: -100 - 20 + 50 =
                ' -70.
                Assert.Equal(-70D, Balance(4020))
                ' The fee taken with the payment is not charged again: 2 x 10% of $70 less the $20 charged.
                Assert.Equal("J Late:No Booths booked for this day:$70.00:$0.00:$70.00:True", Post("GetVendorDue", "Vendor_ID", "4020"))
            End Sub)
    End Sub

    <Fact>
    Public Sub VendorsWithBalancesAreListed()
        Vendor(4030, "J Owes", -12.5D)
        Vendor(4031, "J Credit", 5)
        Vendor(4032, "J Settled", 0)
        ' The vendor is named the same as booth JO1, which is what makes it an outside vendor in
        ' the list below.
        Vendor(4033, "JO1", -7)
        NewPart("JPart17", "JO1")
        ' Entries are 'id: name: amount' separated by ';'. An amount owed shows as positive and a
        ' credit in parentheses.
        Dim due = Post("PaymentsDue").Split(";"c)
        Assert.Contains("4030: J Owes: $12.50", due)
        Assert.Contains("4031: J Credit: ($5.00)", due)
        ' A vendor with zero balance is left out.
        Assert.DoesNotContain(due, Function(v) v.StartsWith("4032:"))
        ' Outside booths: vendors named as a booth.
        Dim outside = Post("OutsidePaymentsDue").Split(";"c)
        Assert.Contains("4033: JO1: $7.00", outside)
        ' A vendor that is not named after a booth does not appear among the outside vendors.
        Assert.DoesNotContain(outside, Function(v) v.StartsWith("4030:"))
        For Each method In {"AllVendorWithBalance", "ActiveVendorWithBalance"}
            ' The two balance lists use œ between fields and æ between entries.
            Assert.Contains("4030œ J Owesœ $12.50", Post(method).Split("æ"c))
        Next
    End Sub

    <Fact>
    Public Sub CashAndCheckPaymentsLowerTheBalance()
        Vendor(4040, "J Cash", -40)
        ' Last day of the current month as M/d/yyyy without leading zeros: the first of this
        ' month, plus one month, less one day.
        Dim monthEnd = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(1).AddDays(-1).ToString("M/d/yyyy", CultureInfo.InvariantCulture)
        Dim answer = Pay(4040, "15", 1, "", 4940).Split(":"c)
        ' With no open receipt, the due date answered is the month end. The balance is 40 - 15 =
        ' 25.
        Assert.Equal({"$25.00", monthEnd}, answer.Skip(1))
        Dim row = Db.Rows("SELECT arc_num_VendorId, arc_cur_Paid, arc_cur_PriorBalance, arc_bln_payment, arc_bln_IsOpen, arc_txt_PCName, pay_cur_AmountPaid, pay_num_ModeOfPayment, pay_txt_InstrumentNo " &
                          "FROM AccountReceipts INNER JOIN Payments ON pay_num_AccountReceiptId = arc_seq_AccountReceiptId WHERE arc_seq_AccountReceiptId = @r", "@r", CInt(answer(0))).Rows(0)
        ' Cash is mode 1, and the empty instrument is stored as '0'. The PC name is the device id,
        ' 'JDev' plus the user id. The receipt is a payment and is not open.
        Assert.Equal(New Object() {4040, 15D, 40D, True, False, "JDev4940", 15D, 1, "0"}, row.ItemArray)

        ' Mode 2 with instrument J1001 overpays: -25 + 30 = +5 credit, shown as ($5.00).
        answer = Pay(4040, "30", 2, "J1001", 4941).Split(":"c)
        Assert.Equal("($5.00)", answer(1))
        Assert.Equal("J1001", CStr(Db.Value("SELECT pay_txt_InstrumentNo FROM Payments WHERE pay_num_AccountReceiptId = @r", "@r", CInt(answer(0)))))
        Assert.Equal(5D, Balance(4040))
    End Sub

    <Fact>
    Public Sub CardPaymentIsLinkedToTheTerminalsResult()
        Vendor(4050, "J Card", -20)
        WithSettings("SysParms", {"spm_txt_AndroidCCURL", "https://j.example/pay", "spm_txt_AndroidCCToken", "JTOK", "spm_txt_GatewayType", "EDGEEXPRESS"},
            Sub() WithSettings("Sysparms1", {"spm_vch_ExgeExpressTerminalID", "JTERM", "spm_vch_ExgeExpressXWebId", "JXWEB", "spm_vch_ExgeExpressAuthID", "JAUTH", "spm_vch_ApiSecret", "JSEC", "spm_vch_ApiKey", "JKEY"},
                Sub()
                    ' The answer joins URL, token and gateway with the Sysparms1 values in this
                    ' order: XWeb id, terminal id, auth id, secret, key, all separated by §.
                    Assert.Equal("https://j.example/pay§JTOK§EDGEEXPRESS§JXWEB§JTERM§JAUTH§JSEC§JKEY", Post("GetCCDetails"))
                    ' The approved terminal result is stored first, so the payment below can be
                    ' tied to its order id.
                    Assert.Equal("1", Terminal("JORD50", "20.00", "APPROVED"))
                    ' With online card charging off on the devices the payment is tied to the terminal's row.
                    Db.Rows("INSERT INTO AndroidLicenseSettings (adr_bln_OnlineCC) VALUES (0)")
                    Try
                        ' A mode 3 card payment with order JORD50 as its instrument. Paying the
                        ' full $20 leaves $0.00.
                        Dim answer = Pay(4050, "20", 3, "JORD50", 4950, "SALE").Split(":"c)
                        Assert.Equal("$0.00", answer(1))
                        Dim row = Db.Rows("SELECT arc_txt_VersignRefNo, pay_txt_VerisignTransactionId, pay_txt_VerisignTransactionType, pay_num_ModeOfPayment, pay_bln_Balance " &
                                          "FROM AccountReceipts INNER JOIN Payments ON pay_num_AccountReceiptId = arc_seq_AccountReceiptId WHERE arc_seq_AccountReceiptId = @r", "@r", CInt(answer(0))).Rows(0)
                        ' The order id lands in both reference fields, and the SALE transaction
                        ' type and card mode 3 are kept.
                        Assert.Equal(New Object() {"JORD50", "JORD50", "SALE", 3, True}, row.ItemArray)
                        row = Db.Rows("SELECT vfs_num_AccountReceipts, vfs_num_VendorID, vfs_txt_ProcessStatus, vfs_cur_Amount FROM VerifoneUnsaved WHERE vfs_txt_OrderID = 'JORD50'").Rows(0)
                        ' The terminal's row now points at the new receipt and vendor, with status
                        ' Completed and the amount 20.
                        Assert.Equal(New Object() {CInt(answer(0)), 4050, "Completed", 20D}, row.ItemArray)
                    Finally
                        ' Removed in Finally, so later tests see no device setting row even when
                        ' an assertion above fails.
                        Db.Rows("DELETE FROM AndroidLicenseSettings")
                    End Try
                    Db.Rows("UPDATE SysParms SET spm_txt_AndroidCCURL = NULL")
                    ' With no card URL, the answer is just '0'. The outer WithSettings restores
                    ' the URL afterwards.
                    Assert.Equal("0", Post("GetCCDetails"))
                End Sub))
    End Sub

    <Fact>
    Public Sub SaveVerifoneUnsavedRecordsDeclinesAndFailures()
        Assert.Equal("1", Terminal("JORD51", "9.00", "DECLINED"))
        Dim row = Db.Rows("SELECT vfs_txt_ProcessStatus, vfs_txt_TVR, vfs_txt_ApprovedTotal, vfs_txt_Pcname, vfs_txt_TransType FROM VerifoneUnsaved WHERE vfs_txt_OrderID = 'JORD51'").Rows(0)
        ' A declined result is still written, as Failed, with an empty TVR and approved total. PC
        ' name JDev comes from the form, and the transaction type is 'Payment' rather than the
        ' form's SALE.
        Assert.Equal(New Object() {"Failed", "", "", "JDev", "Payment"}, row.ItemArray)
        ' An amount the table cannot take: the row is not written and the answer is "0".
        Assert.Equal("0", Terminal("JORD52", "J", "APPROVED"))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM VerifoneUnsaved WHERE vfs_txt_OrderID = 'JORD52'")))
    End Sub

    <Fact>
    Public Sub PaymentsFollowTheMarketsBranches()
        Vendor(4060, "J Market 14", -30)
        Vendor(4061, "J Market 8", -30)
        Vendor(4062, "J Market 50", -100)
        ' An open $30 receipt of rental type 2, billed a week ago, for vendor 4060 only.
        Db.Rows("INSERT INTO AccountReceipts (arc_num_VendorId, arc_dtm_BillDate, arc_cur_RentalChg, arc_num_RentalType, arc_bln_IsOpen) VALUES (4060, @d, 30, 2, 1)", "@d", Date.Today.AddDays(-7))
        WithSettings("SysParms", {"spm_int_MarketID", 14, "spm_txt_GatewayType", "EDGEEXPRESS"},
            Sub()
                ' Market 14: the payment takes the rental type of the receipt it pays; paid in full, the open receipts close.
                Dim receipt = CInt(Pay(4060, "30", 1, "", 4960).Split(":"c)(0))
                Assert.Equal(2, CInt(Db.Value("SELECT arc_num_RentalType FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", receipt)))
                Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM AccountReceipts WHERE arc_num_VendorId = 4060 AND arc_bln_IsOpen = 1")))
                ' Market 8: no due date on the payment, and its own note.
                Db.Rows("UPDATE SysParms SET spm_int_MarketID = 8")
                receipt = CInt(Pay(4061, "10", 1, "", 4961).Split(":"c)(0))
                Dim row = Db.Rows("SELECT arc_dtm_PaymentDueDate, arc_mem_Notes FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", receipt).Rows(0)
                ' The column comes back as DBNull, not Nothing, so the assertion compares against
                ' DBNull.Value.
                Assert.Equal(DBNull.Value, row(0))
                Assert.StartsWith("Payment made from ", CStr(row(1)))
                ' Market 50: a card payment carries the card fee (3%) as an other charge when devices do not charge online.
                Db.Rows("UPDATE SysParms SET spm_int_MarketID = 50")
                ' A zero-priced other charge in category 7 to carry the card fee. Its id is then
                ' set as the fee item below.
                Db.Rows("INSERT INTO OtherRentalCharges (orc_txt_Description, orc_num_OtherItemCategory, orc_cur_DailyCharge) VALUES ('JCC Fee', 7, 0)")
                Dim item = Db.Value("SELECT MAX(orc_seq_otherRentalChargeId) FROM OtherRentalCharges WHERE orc_txt_Description = 'JCC Fee'")
                WithSettings("Sysparms1", {"spm_bln_ApplyCCporcessingFeepercentage", True, "spm_dbl_CCFeeinPercentage", 3.0, "spm_int_OtherItemIDforCCFee", item},
                    Sub()
                        Try
                            Db.Rows("INSERT INTO AndroidLicenseSettings (adr_bln_OnlineCC) VALUES (0)")
                            ' A $100 card payment with a 3% fee: 100 x 3% = $3, taken as an other
                            ' charge on top, and the balance answered is $0.00.
                            Dim answer = Pay(4062, "100", 3, "JORD60", 4962, "SALE").Split(":"c)
                            Assert.Equal("$0.00", answer(1))
                            row = Db.Rows("SELECT arc_cur_Paid, arc_cur_OtherChg, arc_bln_payment, dor_num_VendorId, dor_num_OtherRentalChargeId, dor_cur_UnitPrice, dor_num_Category, dor_txt_Reference " &
                                          "FROM AccountReceipts INNER JOIN DailyOtherRentals ON dor_num_AccountRecieptId = arc_seq_AccountReceiptId WHERE arc_seq_AccountReceiptId = @r", "@r", CInt(answer(0))).Rows(0)
                            ' The receipt records 100 + 3 = 103 paid and the $3 as other charge,
                            ' and is not flagged as a payment. The daily other-rental line carries
                            ' the vendor, item, $3 unit price, category 7 and reference 'CC
                            ' Charge'.
                            Assert.Equal(New Object() {103D, 3D, False, 4062, item, 3D, 7, "CC Charge"}, row.ItemArray)
                            ' With no URL, token or keys set, only the gateway and the fee
                            ' percentage 3 appear. The percentage comes as a ninth §-separated
                            ' field, one more than in the card test.
                            Assert.Equal("§§EDGEEXPRESS§§§§§§3", Post("GetCCDetails"))
                        Finally
                            Db.Rows("DELETE FROM AndroidLicenseSettings")
                        End Try
                    End Sub)
            End Sub)
    End Sub

    <Fact>
    Public Sub MakeCashPaymentsChecksItsInput()
        Vendor(4070, "J Input", -10)
        ' This overload adds no user row and sends user '0', so these calls exercise only the
        ' input checks.
        Assert.Equal("Please enter a valid Vendor ID", Pay("0", "5", "0"))
        Assert.Equal("Please enter a valid Vendor ID", Pay("abc", "5", "0"))
        Assert.Equal("Please enter a valid Amount", Pay("4070", "0", "0"))
        Assert.Equal("Please enter a valid Amount", Pay("4070", "J", "0"))
        ' Unlike '0' and 'abc', '4070x' gets the message asking for a numeric id.
        Assert.Equal("Please enter a valid numeric Vendor ID", Pay("4070x", "5", "0"))
        Assert.Equal("There are no Vendor by this ID", Pay("4999", "5", "0"))
        ' A non-numeric user id gets the receipt-insert error label back as the answer.
        Assert.Equal("INSERT: ACCOUNT RECEIPTS", Pay("4070", "5", "J"))
        ' None of these calls may leave a receipt or change the balance.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM AccountReceipts WHERE arc_num_VendorId = 4070")))
        Assert.Equal(-10D, Balance(4070))
    End Sub

    ' A part of its own holding the given booths (booth type JType, with a $25 rate for today).
    Private Shared Function NewPart(name As String, ParamArray booths() As String) As String
        Db.Rows("INSERT INTO PARTS (prt_txt_PartDescription) VALUES (@n)", "@n", name)
        ' The part id is read back by its description, so each test passes a part name of its own.
        Dim part = Db.Value("SELECT MAX(prt_seq_PartId) FROM PARTS WHERE prt_txt_PartDescription = @n", "@n", name)
        For Each booth In booths
            Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_txt_BoothType, lay_num_PartId) VALUES (@b, 'JType', @p)", "@b", booth, "@p", part)
        Next
        ' The rate column is named after today's month and weekday in English, e.g.
        ' drc_cur_JanMonCharge.
        Dim rate = "drc_cur_" & Date.Today.ToString("MMM", CultureInfo.InvariantCulture) & Date.Today.DayOfWeek.ToString().Substring(0, 3) & "Charge"
        ' The JType row is inserted only when none exists, so all calls share one row.
        If Db.Value("SELECT COUNT(*) FROM DailyRentalCharges WHERE drc_txt_BoothType = 'JType'") = 0 Then
            Db.Rows("INSERT INTO DailyRentalCharges (drc_txt_BoothType, " & rate & ") VALUES ('JType', 25)")
        End If
        Return CStr(part)
    End Function

    ' Books the booth for the vendor today, $25 and $2 tax, as rental type 1, 3 or 6; returns the receipt id.
    Private Shared Function Book(booth As String, vendor As Integer, rentalType As Integer) As Integer
        Db.Rows("INSERT INTO AccountReceipts (arc_num_VendorId, arc_dtm_BillDate, arc_cur_RentalChg, arc_cur_SalesTaxAmount, arc_num_RentalType) VALUES (@v, @d, 25, 2, @t)",
                "@v", vendor, "@d", Date.Today, "@t", rentalType)
        ' The receipt id is read back as the highest id for the vendor, which is the row just
        ' inserted as long as nothing else adds one for that vendor in between.
        Dim receipt = CInt(Db.Value("SELECT MAX(arc_seq_AccountReceiptId) FROM AccountReceipts WHERE arc_num_VendorId = @v", "@v", vendor))
        Db.Rows("INSERT INTO BoothRentalDates (brd_num_AccountReceiptId, brd_num_VendorId, brd_txt_BoothNumber, brd_txt_BoothType, brd_num_Category, brd_num_RentalType, brd_dtm_RentalDate, brd_cur_RentalCharges) " &
                "VALUES (@r, @v, @b, 'JType', 1, @t, @d, 25)", "@r", receipt, "@v", vendor, "@b", booth, "@t", rentalType, "@d", Date.Today)
        ' Rental type 3 is filed as a weekly rental and any other type as a daily rental. The
        ' Booth_Status and MarkAbsentee assertions depend on which table holds the booking.
        If rentalType = 3 Then
            Db.Rows("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday, wrn_num_AccountReceiptId, wrn_cur_RentalCharges, wrn_cur_SalesTax, wrn_num_Category) " &
                    "VALUES (@b, 'JType', @v, @d, @r, 25, 2, 1)", "@b", booth, "@v", vendor, "@d", Date.Today, "@r", receipt)
        Else
            Db.Rows("INSERT INTO DailyRentals (drn_txt_BoothNumber, drn_txt_BoothType, drn_num_VendorId, drn_dtm_RentalDay, drn_num_AccountReceiptId, drn_cur_RentalCharges, drn_cur_SalesTax, drn_num_Category) " &
                    "VALUES (@b, 'JType', @v, @d, @r, 25, 2, 1)", "@b", booth, "@v", vendor, "@d", Date.Today, "@r", receipt)
        End If
        Return receipt
    End Function

    Private Shared Function Balance(vendor As Integer) As Decimal
        Return CDec(Db.Value("SELECT ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = @v", "@v", vendor))
    End Function

    Private Shared Sub Vendor(id As Integer, name As String, onAccount As Decimal)
        Db.Rows("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_cur_OnAccount) VALUES (@i, @n, @a)", "@i", id, "@n", name, "@a", onAccount)
    End Sub

    ' The receipts a user writes are found again by user and second, so each call below has a user of its own.
    Private Shared Sub User(id As Integer)
        Db.Rows("INSERT INTO Users (usr_num_UserId, usr_txt_Name, usr_bln_active) VALUES (@i, @n, 1)", "@i", id, "@n", "J" & id)
    End Sub

    ''' <summary>
    ''' Returns the receipt id the job answers with. CInt throws if the answer is an error label
    ''' instead.
    ''' </summary>
    Private Shared Function MarkAbsent(userId As Integer, booth As String, zeroOutRefund As String) As Integer
        User(userId)
        Return CInt(Post("MarkAbsentee", "UserId", CStr(userId), "PCName", "JDev", "BoothNumber", booth, "Status", "Absent", "BoothDate", Day, "ZeroOutRefund", zeroOutRefund))
    End Function

    ''' <summary>
    ''' Each payment gets a user row of its own and device id 'JDev' plus the user id, which comes
    ''' back as the receipt's PC name.
    ''' </summary>
    Private Shared Function Pay(vendor As Integer, amount As String, mode As Integer, instrument As String, userId As Integer, Optional cardType As String = "") As String
        User(userId)
        Return Post("MakeCashPayments", "Vendor_ID", CStr(vendor), "VendorName", "", "Paid_Amount", amount, "PaidMode", CStr(mode), "InstrumentNo", instrument,
                    "UserID", CStr(userId), "DeviceID", "JDev" & userId, "CCTransactionType", cardType)
    End Function

    ''' <summary>
    ''' Takes raw strings so that invalid ids, amounts and users can be sent. It adds no user row.
    ''' </summary>
    Private Shared Function Pay(vendor As String, amount As String, user As String) As String
        Return Post("MakeCashPayments", "Vendor_ID", vendor, "VendorName", "", "Paid_Amount", amount, "PaidMode", "1", "InstrumentNo", "",
                    "UserID", user, "DeviceID", "JDev", "CCTransactionType", "")
    End Function

    Private Shared Function Terminal(order As String, amount As String, status As String) As String
        Dim fields As New List(Of String)
        ' Splitting on '&' and then on '=' turns each pair into a name followed by its value, the
        ' same alternating shape as the fields appended below.
        For Each pair In Form.Split("&"c)
            fields.AddRange(pair.Split("="c))
        Next
        fields.AddRange({"OrderID", order, "Amount", amount, "ProcessStatus", status})
        Return Post("SaveVerifoneUnsaved", fields.ToArray())
    End Function

    ' Runs body with columns of the one SysParms / Sysparms1 row set, then puts the old values back.
    Private Shared Sub WithSettings(table As String, settings() As Object, body As Action)
        ' settings alternates column name and value: even indexes are names, odd ones are values,
        ' e.g. {"a", 1, "b", 2} gives names a, b and values 1, 2.
        Dim names = Enumerable.Range(0, settings.Length \ 2).Select(Function(i) CStr(settings(2 * i))).ToArray()
        ' The current values of those columns are read from the first row before anything changes,
        ' so they can be written back.
        Dim old = Db.Rows("SELECT " & String.Join(", ", names) & " FROM " & table).Rows(0).ItemArray
        Try
            SetRow(table, names, Enumerable.Range(0, names.Length).Select(Function(i) settings(2 * i + 1)).ToArray())
            body()
        Finally
            ' Restored in Finally, so a failing assertion in body does not leave the settings
            ' changed for later tests. Nested calls restore in reverse order.
            SetRow(table, names, old)
        End Try
    End Sub

    Private Shared Sub SetRow(table As String, names() As String, values() As Object)
        Dim args As New List(Of Object)
        For i = 0 To names.Length - 1
            ' Parameters are named @v0, @v1 and so on, in the order of names.
            args.AddRange({"@v" & i, values(i)})
        Next
        ' There is no WHERE clause, so every row of the table is set to these values.
        Db.Rows("UPDATE " & table & " SET " & String.Join(", ", names.Select(Function(n, i) n & " = @v" & i)), args.ToArray())
    End Sub
End Class
