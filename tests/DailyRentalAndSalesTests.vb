Imports System.Globalization

' Market days and free booths, renting booths for a day, outside booths,
' selling other items and shopper admission tickets. Data: vendors 5000-5999;
' booths, parts, items, categories, users' names and PCs start with K. Booths rent at $25.00
' today and $20.00 tomorrow.
Public Class DailyRentalAndSalesTests
    ''' <summary>
    ''' Today's date in the MM/dd/yyyy form that Shown gives. It is worked out once, when the class
    ''' is first used, and sent as RentalDate and MarketDay. Answers and the dates read back through
    ''' Text are compared against it.
    ''' </summary>
    Private Shared ReadOnly Day As String = Shown(Date.Today)
    ''' <summary>
    ''' Tomorrow in the same form. AddBooths prices every booth type at 20 on this day and at 25 on
    ''' Day.
    ''' </summary>
    Private Shared ReadOnly NextDay As String = Shown(Date.Today.AddDays(1))

    ' The open days of the market's window (less an excluded date), the parts and the booth
    ' tax; the window's length follows the market id or name.
    <Fact>
    Public Sub MarketDetailsListTheDaysPartsAndTax()
        ' This part gets no booths. It only has to appear in the part list that makes up the
        ' second ':' field of the answer.
        Db.Rows("INSERT INTO PARTS (prt_txt_PartDescription) VALUES ('KDetailPart')")
        ' Three days ahead falls inside every window checked below, since the shortest is 7 days.
        ' So each AssertDays call must leave this date out.
        Dim closed = Date.Today.AddDays(3)
        ' Exclude is 1 and Add is 0, which marks the date as closed. The Finally block deletes it
        ' again by date.
        Db.Rows("INSERT INTO ExclusiveDates (exd_dtm_ExclusiveDate, exd_bln_Exclude, exd_bln_Add) VALUES (@d, 1, 0)", "@d", closed)
        Try
            ' The tax setting makes 6.5 the third ':' field. It is parsed with the invariant
            ' culture, so the decimal point is always '.'.
            Db.Rows("UPDATE SysParms SET spm_bln_RentalTaxable = 1, spm_num_RentalTaxPercentage = 6.5")
            ' The answer is split into three fields: the day list, the part list and the tax
            ' percentage.
            Dim details = Post("GetMarketDetails").Split(":"c)
            AssertDays(details(0), 7, closed)
            Assert.StartsWith("All Parts,", details(1))
            Assert.Contains("KDetailPart", details(1).Split(","c))
            Assert.Equal(6.5D, Decimal.Parse(details(2), CultureInfo.InvariantCulture))
            ' With the default market id and name, the Multi and outside-booth variants list 14
            ' days instead of 7.
            AssertDays(Post("GetMarketDetailsMulti"), 14, closed)
            AssertDays(Post("GetMarketDetailsOutSideBooths"), 14, closed)
            ' Market id 3 widens both GetMarketDetails and GetMarketDetailsMulti to 30 days.
            ' WithMarket puts the previous id back afterwards.
            WithMarket(3, Sub()
                              AssertDays(Post("GetMarketDetails"), 30, closed)
                              AssertDays(Post("GetMarketDetailsMulti"), 30, closed)
                          End Sub)
            ' Market id 50 gives GetMarketDetailsMulti a window of 60 days.
            WithMarket(50, Sub() AssertDays(Post("GetMarketDetailsMulti"), 60, closed))
            ' This runs after WithMarket has restored the id, so the 60-day windows below follow
            ' from the market name alone.
            Db.Rows("UPDATE SysParms SET spm_txt_MarketName = 'SOLMEVIA Flea Market'")
            AssertDays(Post("GetMarketDetails"), 60, closed)
            AssertDays(Post("GetMarketDetailsOutSideBooths"), 60, closed)
        Finally
            ' Puts back the name and tax values these tests start from, even when an assertion
            ' above failed.
            Db.Rows("UPDATE SysParms SET spm_txt_MarketName = 'Market', spm_bln_RentalTaxable = 0, spm_num_RentalTaxPercentage = 0")
            Db.Rows("DELETE FROM ExclusiveDates WHERE exd_dtm_ExclusiveDate = @d", "@d", closed)
        End Try
    End Sub

    ' The next market day is today, or else the first open day after it.
    <Fact>
    Public Sub NextMarketDayIsTheFirstOpenDay()
        ' Every weekday flag is 1 here, as the Finally block below leaves them, so today counts as
        ' a market day.
        Assert.Equal(Day, Post("GetNextMarketDay"))
        Assert.Equal(Day, Post("GetNextMarketDayShop"))
        ' Only this day's weekday is opened below, so today and tomorrow are closed. For example,
        ' if today is a Monday, only the Wednesday flag is set and both methods answer Wednesday's
        ' date.
        Dim open = Date.Today.AddDays(2)
        Try
            ' Closes all seven weekdays before one is reopened.
            Db.Rows("UPDATE SysParms SET spm_bln_Sunday = 0, spm_bln_Monday = 0, spm_bln_Tuesday = 0, spm_bln_Wednesday = 0, " &
                    "spm_bln_Thursday = 0, spm_bln_Friday = 0, spm_bln_Saturday = 0")
            ' DayOfWeek.ToString gives the English weekday name, such as "Wednesday", which
            ' completes the flag's column name.
            Db.Rows("UPDATE SysParms SET spm_bln_" & open.DayOfWeek.ToString() & " = 1")
            Assert.Equal(Shown(open), Post("GetNextMarketDay"))
            Assert.Equal(Shown(open), Post("GetNextMarketDayShop"))
        Finally
            ' Reopens all seven days, the state the first two asserts of this test rely on.
            Db.Rows("UPDATE SysParms SET spm_bln_Sunday = 1, spm_bln_Monday = 1, spm_bln_Tuesday = 1, spm_bln_Wednesday = 1, " &
                    "spm_bln_Thursday = 1, spm_bln_Friday = 1, spm_bln_Saturday = 1")
        End Try
    End Sub

    ' The booths of a part free on a day (and on a second one) with each list's fields, and
    ' each list's answer when none is free.
    <Fact>
    Public Sub ListsTheFreeBoothsOfAPart()
        ' Three booths of type KLT in one part, each renting at 25 today and 20 tomorrow.
        AddBooths("KListPart", "KLT", "K101", "K102", "K103")
        ' K102 is taken for tomorrow only, by a vendor with no receipt. That is enough to remove
        ' it from tomorrow's lists.
        Db.Rows("INSERT INTO DailyRentals (drn_txt_BoothNumber, drn_txt_BoothType, drn_num_VendorId, drn_dtm_RentalDay, drn_cur_RentalCharges) " &
                "VALUES ('K102', 'KLT', 5100, @d, 20)", "@d", Date.Today.AddDays(1))
        ' Today all three booths are free. Each entry is number, type and today's price.
        Assert.Equal({"K101|KLT|$25.00", "K102|KLT|$25.00", "K103|KLT|$25.00"},
                     Entries(Post("ListAvailableBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "")))
        ' Tomorrow K102 drops out, and the price shown becomes tomorrow's 20.
        Assert.Equal({"K101|KLT|$20.00", "K103|KLT|$20.00"},
                     Entries(Post("ListAvailableBooths", "MarketDay", NextDay, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "")))
        ' BoothNotIn is a comma list of booths to leave out. Here only K101 remains.
        Assert.Equal({"K101|KLT|$25.00"}, Entries(Post("ListAvailableBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "K102,K103")))
        ' With an empty part name, a booth number alone selects that booth.
        Assert.Equal({"K103|KLT|$25.00"}, Entries(Post("ListAvailableBooths", "MarketDay", Day, "BoothNumber", "K103", "PartName", "", "BoothNotIn", "")))
        ' The two-day lists have seven fields: three zero amounts, then the first day's rent (25)
        ' and the second day's (20). K102 is missing because it is taken on the second day.
        Dim both = {"K101|KLT|$0.00|$0.00|$0.00|$25.00|$20.00", "K103|KLT|$0.00|$0.00|$0.00|$25.00|$20.00"}
        Assert.Equal(both, Entries(Post("ListAvailableBoothsMulti", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "", "MarketDay1", NextDay)))
        Assert.Equal(both, Entries(Post("ListAvailableBoothsDaily", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "", "MarketDay1", NextDay)))
        ' Market id 1 does not change the Daily list.
        WithMarket(1, Sub() Assert.Equal(both, Entries(Post("ListAvailableBoothsDaily", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "", "MarketDay1", NextDay))))
        ' A booth number over 7 characters is listed unpadded
        AddBooths("KLongPart", "KLT2", "K104LONG")
        Assert.Equal({"K104LONG|KLT2|$0.00|$0.00|$0.00|$25.00|$20.00"},
                     Entries(Post("ListAvailableBoothsDaily", "MarketDay", Day, "BoothNumber", "", "PartName", "KLongPart", "BoothNotIn", "", "MarketDay1", NextDay)))
        ' ShowAvailableBooths pairs each booth with its type description, which AddBooths makes
        ' from the type plus " booth".
        Assert.Equal({"K101|KLT booth", "K103|KLT booth"},
                     Entries(Post("ShowAvailableBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "", "MarketDay1", NextDay)))
        ' With MarketDay1 empty, the outside list shows four zero amounts and today's rent. K102
        ' is listed because it is taken only tomorrow, and K103 is left out through BoothNotIn.
        Assert.Equal({"K101|KLT|$0.00|$0.00|$0.00|$0.00|$25.00", "K102|KLT|$0.00|$0.00|$0.00|$0.00|$25.00"},
                     Entries(Post("ListAvailableBoothsOutSideBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KListPart", "BoothNotIn", "K103", "MarketDay1", "")))

        ' When nothing is free, ListAvailableBooths and ListAvailableBoothsDaily answer "No Spaces
        ' Available", while the other three lists answer "False".
        Assert.Equal("No Spaces Available", Post("ListAvailableBooths", "MarketDay", NextDay, "BoothNumber", "K102", "PartName", "", "BoothNotIn", ""))
        Assert.Equal("False", Post("ListAvailableBoothsMulti", "MarketDay", Day, "BoothNumber", "K102", "PartName", "", "BoothNotIn", "", "MarketDay1", NextDay))
        Assert.Equal("No Spaces Available", Post("ListAvailableBoothsDaily", "MarketDay", Day, "BoothNumber", "K102", "PartName", "", "BoothNotIn", "", "MarketDay1", NextDay))
        Assert.Equal("False", Post("ShowAvailableBooths", "MarketDay", Day, "BoothNumber", "K102", "PartName", "", "BoothNotIn", "", "MarketDay1", NextDay))
        Assert.Equal("False", Post("ListAvailableBoothsOutSideBooths", "MarketDay", NextDay, "BoothNumber", "K102", "PartName", "", "BoothNotIn", "", "MarketDay1", ""))
    End Sub

    ' A booth and an item paid by card; the booth is then taken, and a re-check of it answers
    ' "0" (none free) or "-1" (some taken) without writing anything.
    <Fact>
    Public Sub RentsABoothForTheDay()
        ' Qbor takes the vendor from the booth name: "K201" gives "201", and so vendor "5201".
        AddBooths("KQborPart", "KQT", "K201", "K202")
        AddVendor(5201)
        ' A taxable item charging 5.00. Its id is returned as text for the RentalChargeId field.
        Dim item = AddItem("KQbor Table", 5D, True)
        ' Two of the item at 5.00 with payment mode "3". The authorisation travels in the
        ' ChequeNumber field.
        Dim receipt = Qbor("K201", "KPC201", item, "2", "5.00", "3", "KAUTH201")
        ' The rental charge is 25, the other charge is 2 × 5.00 = 10.00, and 35.00 is paid. The
        ' authorisation is stored as the receipt's reference number, and the name is the "K5201"
        ' that Qbor sends.
        Assert.Equal({"5201|K5201|6|25.00|10.00|35.00|KAUTH201"},
                     Texts("SELECT arc_num_VendorId, arc_txt_VendorName, arc_num_RentalType, arc_cur_RentalChg, arc_cur_OtherChg, arc_cur_Paid, arc_txt_VersignRefNo " &
                           "FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", receipt))
        Assert.Equal({"K201|" & Day & "|6|25.00|5201"}, Booked(receipt))
        ' The booth is written both to BoothRentalDates (through Booked) and to DailyRentals, each
        ' row tied to the receipt.
        Assert.Equal({"K201|" & Day & "|25.00"},
                     Texts("SELECT drn_txt_BoothNumber, drn_dtm_RentalDay, drn_cur_RentalCharges FROM DailyRentals WHERE drn_num_AccountReceiptId = @r", "@r", receipt))
        ' An item sold without a booth is stored with the booth text "None" and with the "KRef"
        ' reference that Qbor sends.
        Assert.Equal({item & "|2|5.00|None|KRef"}, Items(receipt))
        ' The payment row keeps the full 35.00, the authorisation as transaction id, and the
        ' "KSALE" type that Qbor always sends.
        Assert.Equal({"35.00|3|KAUTH201|KSALE"},
                     Texts("SELECT pay_cur_AmountPaid, pay_num_ModeOfPayment, pay_txt_VerisignTransactionId, pay_txt_VerisignTransactionType FROM Payments WHERE pay_num_AccountReceiptId = @r", "@r", receipt))
        Assert.Equal({"K202|KQT|$25.00"}, Entries(Post("ListAvailableBooths", "MarketDay", Day, "BoothNumber", "", "PartName", "KQborPart", "BoothNotIn", "")))
        ' Booth_Status is asked by part id, so the id is looked up from the part's description.
        Dim part = Db.Value("SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = 'KQborPart'").ToString()
        ' One entry per booth of the part, separated by ";" with " : " between fields. The rented
        ' K201 shows 6, its vendor name and $25.00, while the free K202 shows "A", a blank name
        ' and $0.00.
        Assert.Equal("6 : K201 : K5201 : $25.00 : KQT;A : K202 :  : $0.00 : KQT;", Post("Booth_Status", "RentalDate", Day, "PartId", part))

        ' K201 is now taken, so the re-check of this single booth answers "0".
        Assert.Equal("0", Qbor("K201", "KPC202", "", "", "", "1", ""))
        ' Qbor takes the vendor from the first booth, which here is "5202". One of the two booths
        ' is taken, so the answer is "-1".
        Assert.Equal("-1", Qbor("K202,K201", "KPC202", "", "", "", "1", ""))
        ' Neither re-check wrote a receipt under its PC name.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM AccountReceipts WHERE arc_txt_PCName = 'KPC202'")))
    End Sub

    ' With the market checking renters in, the booth rented is checked in even when the vendor
    ' is in already at a booth whose number holds this one's.
    <Fact>
    Public Sub ChecksTheRentedBoothIn()
        AddBooths("KCheckInPart", "KIT", "K211")
        AddVendor(5211)
        ' The vendor is already checked in today at K2110, a number that starts with K211. This
        ' check-in is in place before the rental.
        Db.Rows("INSERT INTO VendorCheckIn (vci_num_VendorId, vci_dtm_CheckInDate, vci_txt_BoothNumber) VALUES (5211, @d, 'K2110')", "@d", Date.Now)
        Try
            ' The Try/Finally turns check-in off again even if the save throws.
            Db.Rows("UPDATE SysParms SET spm_bln_CheckInVendor = 1")
            ' The answer is not checked. Only the row added to VendorCheckIn matters here.
            Qbor("K211", "KPC211", "", "", "", "1", "")
        Finally
            Db.Rows("UPDATE SysParms SET spm_bln_CheckInVendor = 0")
        End Try
        ' Both rows must exist. Ordered as text, "K211" sorts before "K2110".
        Assert.Equal({"K211", "K2110"}, Texts("SELECT vci_txt_BoothNumber FROM VendorCheckIn WHERE vci_num_VendorId = 5211 ORDER BY 1"))
    End Sub

    ' Booths for several days with an item given back ("(x)" is a negative charge) for the
    ' booth rented tomorrow; both booths are then taken on their days.
    <Fact>
    Public Sub RentsBoothsForSeveralDays()
        AddBooths("KDailyPart", "KDT", "K301", "K302")
        AddVendor(5301)
        Dim item = AddItem("KDaily Chair", 2.5D, False)
        ' A booking list entry is booth:type:day:$charge and each entry ends with ';'. The item is
        ' given back at "(2.50)" and tied to K302 through OtherItemBooths.
        Dim receipt = SaveDaily("Save_QBOR_Daily", 5301, "KPC301", "K301:KDT:" & Day & ":$25.00;K302:KDT:" & NextDay & ":$20.00;", item, "2", "(2.50)",
                                "OtherItemBooths", "K302", "CCTransactionType", "")
        ' Rental is 25 + 20 = 45.00, other is 2 × -2.50 = -5.00, and the amount paid is 45 - 5 =
        ' 40.00.
        Assert.Equal({"5301|1|45.00|-5.00|40.00"}, Totals(receipt))
        Assert.Equal({"K301|" & Day & "|1|25.00|5301", "K302|" & NextDay & "|1|20.00|5301"}, Booked(receipt))
        Assert.Equal({item & "|2|-2.50|K302|KRef"}, Items(receipt))
        ' The item row takes the day of its booth, K302 tomorrow, rather than the receipt's
        ' RentalDate.
        Assert.Equal(NextDay, Texts("SELECT dor_dtm_RentalDay FROM DailyOtherRentals WHERE dor_num_AccountRecieptId = @r", "@r", receipt)(0))
        Assert.Equal({"40.00|1"}, Paid(receipt))
        ' K301 is taken today and K302 tomorrow, so no booth of the part is free on both days.
        Assert.Equal("False", Post("ListAvailableBoothsMulti", "MarketDay", Day, "BoothNumber", "", "PartName", "KDailyPart", "BoothNotIn", "", "MarketDay1", NextDay))
    End Sub

    ' Booths for two days and an item, partly paid: the payment goes to the days in turn and
    ' the rest is owed on the vendor's account.
    <Fact>
    Public Sub RentsBoothsWithAPartPayment()
        AddBooths("KPayPart", "KPT", "K401")
        AddVendor(5401)
        Dim item = AddItem("KPay Bag", 5D, False)
        ' K401 for both days (25 + 20) plus one item at 5, with only $30.00 of the 50.00 paid.
        Dim receipt = SaveDaily("Save_QBOR_Daily_With_Payments", 5401, "KPC401", "K401:KPT:" & Day & ":$25.00;K401:KPT:" & NextDay & ":$20.00;", item, "1", "5",
                                "OtherItemBooths", "K401", "CCTransactionType", "", "PaidAmount", "$30.00")
        Assert.Equal({"5401|1|45.00|5.00|30.00"}, Totals(receipt))
        Assert.Equal({"K401|" & Day & "|1|25.00|5401", "K401|" & NextDay & "|1|20.00|5401"}, Booked(receipt))
        Assert.Equal({item & "|1|5.00|K401|KRef"}, Items(receipt))
        ' The 30.00 is spread over the rows in order. Today's 25 is paid in full, tomorrow's 20
        ' gets the remaining 5, and the item gets 0.00. Sorting by DailyRent descending fixes the
        ' row order as 25, 20, 5.
        Assert.Equal({"KPT|" & Day & "|25.00|25.00", "KPT|" & NextDay & "|5.00|20.00", "KPay Bag|" & Day & "|0.00|5.00"},
                     Texts("SELECT psd_txt_BoothType, psd_dtm_MarketDate, psd_cur_AmountPaid, psd_cur_DailyRent FROM PaymentbyServiceDate " &
                           "WHERE psd_num_AccountReceiptId = @r ORDER BY psd_cur_DailyRent DESC", "@r", receipt))
        Assert.Equal({"30.00|1"}, Paid(receipt))
        ' 50.00 charged less 30.00 paid leaves the vendor at -20 on account. Amounts owed are kept
        ' as negative numbers.
        Assert.Equal(-20D, CDec(Db.Value("SELECT ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = 5401")))
    End Sub

    ' Booths for two days paid by cheque (Save_QBOR_Multi).
    <Fact>
    Public Sub RentsBoothsForSeveralDaysByCheque()
        AddBooths("KMultiPart", "KMT", "K451")
        AddVendor(5451)
        ' The single-booth and item fields are empty, so the booths come only from BookingList.
        ' Mode "2" is sent with cheque number K7001.
        Dim receipt = Post("Save_QBOR_Multi", "VendorId", "5451", "VendorName", "K5451", "RentalDate", Day, "PCName", "KPC451", "UserId", "1",
                           "BoothNumber", "", "BoothCharge", "", "RentalChargeId", "", "Quantity", "", "ItemCharge", "", "ModeOfPayment", "2",
                           "ChequeNumber", "K7001", "Reference", "", "BookingList", "K451:KMT:" & Day & ":$25.00;K451:KMT:" & NextDay & ":$20.00;")
        ' Both days are paid in full: 25 + 20 = 45.00, with rental type 6.
        Assert.Equal({"5451|6|45.00|0.00|45.00"}, Totals(receipt))
        Assert.Equal({"K451|" & Day & "|6|25.00|5451", "K451|" & NextDay & "|6|20.00|5451"}, Booked(receipt))
        ' The cheque number is kept as the payment's instrument number.
        Assert.Equal({"45.00|2|K7001"},
                     Texts("SELECT pay_cur_AmountPaid, pay_num_ModeOfPayment, pay_txt_InstrumentNo FROM Payments WHERE pay_num_AccountReceiptId = @r", "@r", receipt))
    End Sub

    ' The web methods re-check every booked booth first and save nothing when one is taken;
    ' an empty booking list sells the items alone (Save_QBOR_Multi answers "0" for it).
    <Fact>
    Public Sub SavesCheckTheBookingsFirst()
        AddBooths("KCheckPart", "KCT", "K481", "K482")
        AddVendor(5481)
        Dim item = AddItem("KCheck Pen", 1D, False)
        ' K481 is already booked today for this vendor, with no receipt. The list below puts it
        ' after the free K482, so the check must look past the first booth.
        Db.Rows("INSERT INTO BoothRentalDates (brd_txt_BoothNumber, brd_num_VendorId, brd_num_RentalType, brd_dtm_RentalDate) VALUES ('K481', 5481, 1, @d)", "@d", Date.Today)
        Dim taken = "K482:KCT:" & Day & ":$25.00;K481:KCT:" & Day & ":$25.00;"
        Assert.Equal("0", SaveDaily("Save_QBOR_Daily", 5481, "KPC481", taken, "", "", "", "OtherItemBooths", "", "CCTransactionType", ""))
        Assert.Equal("0", SaveDaily("Save_QBOR_Daily_With_Payments", 5481, "KPC481", taken, "", "", "", "OtherItemBooths", "", "CCTransactionType", "", "PaidAmount", "0"))
        Assert.Equal("0", SaveDaily("Save_QBOR_Daily_OutSideBooths", 5481, "KPC481", taken, "", "", "", "OtherItemBooths", "", "CCTransactionType", "", "VenPaidAmt", "0"))
        ' Save_QBOR_Multi is sent only the shared fields, with no extra ones.
        Assert.Equal("0", SaveDaily("Save_QBOR_Multi", 5481, "KPC481", taken, "", "", ""))
        ' An item alone, with an empty booking list, still answers "0" from Save_QBOR_Multi.
        Assert.Equal("0", SaveDaily("Save_QBOR_Multi", 5481, "KPC481", "", item, "1", "1"))
        ' With no booths, Qbor falls back to vendor 5481, and Save_QBOR answers an empty string.
        Assert.Equal("", Qbor("", "KPC481", "", "", "", "1", ""))
        ' No vendor with id 5999 was ever added.
        Assert.Equal("Invalid Vendor ID", SaveDaily("Save_QBOR_Daily", 5999, "KPC481", "K482:KCT:" & Day & ":$25.00;", "", "", "", "OtherItemBooths", "", "CCTransactionType", ""))
        ' None of the seven calls above wrote a receipt under KPC481.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM AccountReceipts WHERE arc_txt_PCName = 'KPC481'")))
        ' An item no longer sold is an error, not a receipt
        Assert.Equal("SELECT: OTHER RENTAL CHARGES", SaveDaily("Save_QBOR_Daily", 5481, "KPC483", "", "999999", "1", "1.00", "OtherItemBooths", "", "CCTransactionType", ""))
        Assert.Equal("SELECT: OTHER RENTAL CHARGES", SaveDaily("Save_QBOR_Daily_With_Payments", 5481, "KPC483", "", "999999", "1", "1.00", "OtherItemBooths", "", "CCTransactionType", "", "PaidAmount", "1"))
        Assert.Equal("SELECT: OTHER RENTAL CHARGES", SaveDaily("Save_QBOR_Daily_OutSideBooths", 5481, "KPC483", "", "999999", "1", "1.00", "OtherItemBooths", "", "CCTransactionType", "", "VenPaidAmt", "1"))

        ' Three of the item at 1.00 with no booking list.
        Dim receipt = SaveDaily("Save_QBOR_Daily", 5481, "KPC482", "", item, "3", "1.00", "OtherItemBooths", "", "CCTransactionType", "")
        ' The rental charge is 0.00, and other charges and paid are both 3 × 1.00 = 3.00.
        Assert.Equal({"5481|1|0.00|3.00|3.00"}, Totals(receipt))
        Assert.Empty(Booked(receipt))
        Assert.Equal({item & "|3|1.00|None|KRef"}, Items(receipt))
        ' The payment category is 3, the same value AddItem stores as the item's category.
        Assert.Equal({"3.00|3"}, Texts("SELECT pay_cur_AmountPaid, pay_num_Category FROM Payments WHERE pay_num_AccountReceiptId = @r", "@r", receipt))
    End Sub

    ' An outside booth's vendor is found by the booth's name; the booth, made available
    ' tomorrow, is rented for that day with a part payment.
    <Fact>
    Public Sub RentsAnOutsideBooth()
        AddBooths("KOutPart", "KOT", "K501", "K502")
        ' The vendor's name is "K501", the same text as the booth's number.
        AddVendor(5501, "K501")
        ' The vendor is found by its name, and an unknown name answers "0".
        Assert.Equal("5501", Post("GetVendorIdByVendorNameForOutSideBooths", "StrVendorName", "K501"))
        Assert.Equal("0", Post("GetVendorIdByVendorNameForOutSideBooths", "StrVendorName", "K599"))
        ' K501 is on hold tomorrow for another vendor (5502, rental type 2), yet the next assert
        ' still lists it.
        Db.Rows("INSERT INTO OnHoldSpaces (ohs_num_VendorID, ohs_txt_BoothNumber, ohs_dtm_OnHoldDay, ohs_num_RentalType) VALUES (5502, 'K501', @d, 2)", "@d", Date.Today.AddDays(1))
        ' The lambda asks again on each call, so the list can be compared before and after the
        ' rental.
        Dim outside = Function() Entries(Post("ListAvailableBoothsOutSideBooths", "MarketDay", NextDay, "BoothNumber", "", "PartName", "KOutPart", "BoothNotIn", "", "MarketDay1", ""))
        Assert.Equal({"K501|KOT|$0.00|$0.00|$0.00|$0.00|$20.00", "K502|KOT|$0.00|$0.00|$0.00|$0.00|$20.00"}, outside())
        ' Tomorrow's 20.00 with only 15 paid.
        Dim receipt = SaveDaily("Save_QBOR_Daily_OutSideBooths", 5501, "KPC501", "K501:KOT:" & NextDay & ":$20.00;", "", "", "",
                                "OtherItemBooths", "", "CCTransactionType", "", "VenPaidAmt", "15")
        Assert.Equal({"5501|1|20.00|0.00|15.00"}, Totals(receipt))
        ' The receipt stays open, since 20 - 15 = 5 remains owed.
        Assert.Equal(True, Db.Value("SELECT arc_bln_IsOpen FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", receipt))
        Assert.Equal({"K501|" & NextDay & "|1|20.00|5501"}, Booked(receipt))
        ' The unpaid 5 is put on the vendor's account as -5.
        Assert.Equal(-5D, CDec(Db.Value("SELECT ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = 5501")))
        ' The other vendor's hold on K501 is now marked rented.
        Assert.Equal(True, Db.Value("SELECT ohs_bln_Rented FROM OnHoldSpaces WHERE ohs_txt_BoothNumber = 'K501'"))
        ' K501 has left the outside list for tomorrow.
        Assert.Equal({"K502|KOT|$0.00|$0.00|$0.00|$0.00|$20.00"}, outside())
    End Sub

    ' With booth tax on, each daily rental row keeps its own booth's tax, the receipt shows
    ' the balance owed before it, and an outside booth's tax is owed on the account too.
    <Fact>
    Public Sub DailyRentalsKeepEachBoothsTax()
        ' Eight booths, two for each of the four saves below.
        AddBooths("KTaxPart", "KTT", "K801", "K802", "K803", "K804", "K805", "K806", "K807", "K808")
        For Each vendor In {5801, 5803, 5805, 5807}
            AddVendor(vendor)
        Next
        ' These two vendors start owing 20, which feeds arc_cur_PriorBalance and the outside-booth
        ' account.
        Db.Rows("UPDATE Vendors SET ven_cur_OnAccount = -20 WHERE ven_seq_VendorId IN (5803, 5807)")
        ' Books the first booth today at 25 and the second tomorrow at 20.
        Dim twoDays = Function(first As String, second As String) first & ":KTT:" & Day & ":$25.00;" & second & ":KTT:" & NextDay & ":$20.00;"
        Db.Rows("UPDATE SysParms SET spm_bln_RentalTaxable = 1, spm_num_RentalTaxPercentage = 10")
        Try
            ' Qbor charges 25 per booth, and 10% of 25 is 2.50 on each row. The vendor 5801 comes
            ' from "K801".
            Assert.Equal({"2.50", "2.50"}, Taxes(Qbor("K801,K802", "KPC801", "", "", "", "1", "")))
            Dim receipt = SaveDaily("Save_QBOR_Daily", 5803, "KPC803", twoDays("K803", "K804"), "", "", "", "OtherItemBooths", "", "CCTransactionType", "")
            ' Each day keeps its own tax: 10% of 25 = 2.50 and 10% of 20 = 2.00.
            Assert.Equal({"2.50", "2.00"}, Taxes(receipt))
            ' The prior balance is shown as 20 while the account holds -20. The receipt id is sent
            ' as an Integer here.
            Assert.Equal(20D, CDec(Db.Value("SELECT arc_cur_PriorBalance FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", CInt(receipt))))
            ' 49.50 covers the 45 rent plus the 4.50 tax.
            Assert.Equal({"2.50", "2.00"}, Taxes(SaveDaily("Save_QBOR_Daily_With_Payments", 5805, "KPC805", twoDays("K805", "K806"), "", "", "", "OtherItemBooths", "", "CCTransactionType", "", "PaidAmount", "49.50")))
            ' Outside booths: 20 owed + 40 rent + 4 tax - 50 paid.
            Assert.Equal({"2.00", "2.00"}, Taxes(SaveDaily("Save_QBOR_Daily_OutSideBooths", 5807, "KPC807", "K807:KTT:" & NextDay & ":$20.00;K808:KTT:" & NextDay & ":$20.00;", "", "", "",
                                                        "OtherItemBooths", "", "CCTransactionType", "", "VenPaidAmt", "50")))
            Assert.Equal(-14D, CDec(Db.Value("SELECT ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = 5807")))
        Finally
            Db.Rows("UPDATE SysParms SET spm_bln_RentalTaxable = 0, spm_num_RentalTaxPercentage = 0")
        End Try
    End Sub

    ' Markets named by id in SysParms stamp their sales with their own time zone.
    <Fact>
    Public Sub StampsSalesWithTheMarketsTimeZone()
        ' Two booths, one item and one category give each kind of sale something to sell.
        AddBooths("KZonePart", "KZT", "K551", "K552")
        AddVendor(5551)
        Dim item = AddItem("KZone Cup", 1D, False)
        Dim category = AddCategory("KZone Kid", 1D)
        ' The ticket sale below uses user 5551, so that user must exist.
        Db.Rows("INSERT INTO Users (usr_num_UserId, usr_txt_Name) VALUES (5551, 'KZone')")
        ' Each call pairs a market id with the zone its stamp is checked against. The PC name
        ' finds the row.
        InZone(90, "America/Los_Angeles", "KPC551", Function() Qbor("K551", "KPC551", "", "", "", "1", ""))
        InZone(5, "America/New_York", "KPC552", Function() SaveDaily("Save_QBOR_Daily", 5551, "KPC552", "", item, "1", "1", "OtherItemBooths", "", "CCTransactionType", ""))
        InZone(10, "America/Chicago", "KPC553", Function() SaveDaily("Save_QBOR_Multi", 5551, "KPC553", "K552:KZT:" & Day & ":$25.00;", "", "", ""))
        InZone(17, "America/Chicago", "KPC554",
               Function() SaveDaily("Save_QBOR_Daily_OutSideBooths", 5551, "KPC554", "", item, "1", "1", "OtherItemBooths", "", "CCTransactionType", "", "VenPaidAmt", "1"))
        InZone(16, "America/New_York", "KPC555",
               Function() Post("QOR_ItemSave", "UserId", "1", "VendorName", "KZone", "PCName", "KPC555", "RentalChargeId", item, "Quantity", "1", "ItemCharge", "1",
                               "ModeOfPayment", "1", "ChequeNumber", "", "Reference", ""))
        ' A ticket sale writes no receipt, so its time is read from ShopperAdmissionTicket by
        ' terminal name instead.
        InZone(18, "America/New_York", "KPC556",
               Function() Post("ShopperAdmissionTicketSaveTicket", "UserId", "5551", "PCname", "KPC556", "SACategoryID", category, "Quantity", "1",
                               "SACategoryCharge", "1", "ReasonForNegativeQty", "", "ZipCode", ""),
               "SELECT stk_dtm_Time FROM ShopperAdmissionTicket WHERE stk_txt_Terminal = @pc")
    End Sub

    ' Items with their daily charge and taxable flag, then the tax rate; a sale (one item
    ' given back) goes to the walk-in vendor of SysParms.
    <Fact>
    Public Sub SellsOtherItemsToTheWalkInVendor()
        AddVendor(5601)
        Dim table = AddItem("KSale Table", 5D, True)
        Dim chair = AddItem("KSale Chair", 2.5D, False)
        Try
            ' The walk-in vendor becomes 5601, and taxable other items are taxed at 8%.
            Db.Rows("UPDATE SysParms SET spm_num_VendorId = 5601, spm_bln_OtherRentalTaxable = 1, spm_num_OtherRentalTaxPercentage = 8")
            Assert.Equal("5601", Post("QuickDailyVendorId"))
            Dim list = Post("QOR_ItemsList")
            ' Each entry is id: description: 0: $charge: taxable flag, separated by ';'. The chair
            ' (not taxable) comes directly before the table (taxable).
            Assert.Contains(chair & ": KSale Chair: 0: $2.50: 0;" & table & ": KSale Table: 0: $5.00: 1", list)
            ' The list ends with "--" followed by the tax percentage.
            Assert.EndsWith("--8", list)
            Assert.Equal(list, Post("QOR_ItemsList_Daily"))
            ' The other charge is 2 × 5.00 - 1 × 2.50 = 7.50. Only the table is taxable, so the
            ' tax is 10.00 × 8% = 0.80 and the total is 8.30.
            Dim sale = Post("QOR_ItemSave", "UserId", "1", "VendorName", "KShopper", "PCName", "KPC601", "RentalChargeId", table & "," & chair,
                            "Quantity", "2,1", "ItemCharge", "5.00,(2.50)", "ModeOfPayment", "1", "ChequeNumber", "", "Reference", "KRef")
            ' The receipt id is the first ':' field of the answer.
            Dim receipt = sale.Split(":"c)(0)
            Assert.Equal(receipt & ":$7.50:$0.80:$8.30", sale)
            ' The receipt goes to walk-in vendor 5601, while the VendorName sent, "KShopper", is
            ' stored as the name.
            Assert.Equal({"5601|KShopper|6|0.00|7.50|0.80|8.30"},
                         Texts("SELECT arc_num_VendorId, arc_txt_VendorName, arc_num_RentalType, arc_cur_RentalChg, arc_cur_OtherChg, arc_cur_SalesTaxAmount, arc_cur_Paid " &
                               "FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", receipt))
            Assert.Equal({chair & "|1|-2.50|None|KRef", table & "|2|5.00|None|KRef"}, Items(receipt))
            ' The tax is kept per item row: 0.00 for the chair and 0.80 for the table.
            Assert.Equal({"0.00", "0.80"}, Texts("SELECT dor_cur_SalesTax FROM DailyOtherRentals WHERE dor_num_AccountRecieptId = @r AND dor_num_VendorId = 5601 ORDER BY dor_cur_SalesTax", "@r", receipt))
            Assert.Equal({"8.30|1"}, Paid(receipt))
        Finally
            Db.Rows("UPDATE SysParms SET spm_num_VendorId = 0, spm_bln_OtherRentalTaxable = 0, spm_num_OtherRentalTaxPercentage = 0")
        End Try
    End Sub

    ' With no items at all both lists answer "False" and the tax percentage.
    <Fact>
    Public Sub ItemListsWithoutItems()
        ' Every item row is copied into a DataTable before the delete, so the Finally block can
        ' restore all of them.
        Dim items = Db.Rows("SELECT * FROM OtherRentalCharges")
        Db.Rows("DELETE FROM OtherRentalCharges")
        Try
            ' With no items, the answer is "False", then "--", then the tax percentage 0.
            Assert.Equal("False--0", Post("QOR_ItemsList"))
            Assert.Equal("False--0", Post("QOR_ItemsList_Daily"))
        Finally
            ' Each row is inserted again with its original id. IDENTITY_INSERT is switched on and
            ' off in the same batch as the insert.
            For Each row As DataRow In items.Rows
                Dim values As New List(Of Object)
                For Each column As DataColumn In items.Columns
                    ' Parameter names and values alternate, "@column" then its value, which is the
                    ' form every other Db call here uses.
                    values.AddRange({"@" & column.ColumnName, row(column)})
                Next
                Db.Rows("SET IDENTITY_INSERT OtherRentalCharges ON; INSERT INTO OtherRentalCharges (" &
                        String.Join(", ", items.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)) & ") VALUES (" &
                        String.Join(", ", items.Columns.Cast(Of DataColumn)().Select(Function(c) "@" & c.ColumnName)) & "); SET IDENTITY_INSERT OtherRentalCharges OFF",
                        values.ToArray())
            Next
        End Try
    End Sub

    ' The categories with the day's charge (or the day's special fee), a ticket sold with a
    ' category given back ("(x)"), the user's next ticket number and the zip flag.
    <Fact>
    Public Sub SellsShopperTickets()
        Dim adult = AddCategory("KAdult", 3D)
        Dim child = AddCategory("KChild", 1.5D)
        ' Today's special fee of 4.25 for the adult category replaces the 3.00 set by AddCategory.
        Db.Rows("INSERT INTO ShopperSpecialFees (spf_num_ShopperCategoryID, spf_dtm_SpecialDate, spf_bln_SpecialMarketday, spf_cur_charge) VALUES (@c, @d, 1, 4.25)",
                "@c", CInt(adult), "@d", Date.Today)
        ' The user's ticket number starts at 7.
        Db.Rows("INSERT INTO Users (usr_num_UserId, usr_txt_Name, usr_num_TicketNo) VALUES (5701, 'KSeller', 7)")
        Dim charges = Post("ShopperLoadCategoryCharges", "TransDate", Day).Split(";"c)
        Assert.Contains(adult & ": KAdult: 0: $4.25", charges)
        Assert.Contains(child & ": KChild: 0: $1.50", charges)
        ' AddCategory only sets today's weekday column, so tomorrow the adult charge is $0.00.
        Assert.Contains(adult & ": KAdult: 0: $0.00", Post("ShopperLoadCategoryCharges", "TransDate", NextDay).Split(";"c))

        ' The answer is the next ticket number, 7 + 1 = 8, and the total from the charges sent: 2
        ' × 3.00 - 1 × 1.50 = 7.50. The special 4.25 plays no part in this.
        Assert.Equal("8:$7.50", Post("ShopperAdmissionTicketSaveTicket", "UserId", "5701", "PCname", "KPC701", "SACategoryID", adult & "," & child,
                                     "Quantity", "2,-1", "SACategoryCharge", "3.00,(1.50)", "ReasonForNegativeQty", "KRefund", "ZipCode", "12345"))
        Dim ticket = Db.Rows("SELECT stk_seq_TicketID, stk_dtm_Date, stk_num_TotalCharge, stk_num_TicketNo, stk_txt_ReasonForNegativeQty, stk_txt_Zipcode " &
                             "FROM ShopperAdmissionTicket WHERE stk_num_UserID = 5701").Rows(0)
        ' Skip(1) drops the ticket id. The date, total, number, reason and zip then compare as
        ' text.
        Assert.Equal({Day, "7.50", "8", "KRefund", "12345"}, ticket.ItemArray.Skip(1).Select(AddressOf Text))
        ' The returned child row keeps count -1 and charge -1.50. Ordering by count puts it first.
        Assert.Equal({child & "|-1.00|-1.50", adult & "|2.00|3.00"},
                     Texts("SELECT stc_num_CategoryID, stc_num_Count, stc_cur_Charge FROM ShopperTicketCategoryCharge WHERE stc_num_TicketID = @t ORDER BY stc_num_Count",
                           "@t", ticket(0)))
        ' The user's stored ticket number has moved from 7 to 8.
        Assert.Equal(8, Db.Value("SELECT usr_num_TicketNo FROM Users WHERE usr_num_UserId = 5701"))

        ' Zip tracking is off in Sysparms1 to begin with, and the Finally block below leaves it
        ' off again.
        Assert.Equal("False", Post("GetShopperZip"))
        Try
            Db.Rows("UPDATE Sysparms1 SET spm_bln_TrackShoppersZip = 1")
            Assert.Equal("True", Post("GetShopperZip"))
        Finally
            Db.Rows("UPDATE Sysparms1 SET spm_bln_TrackShoppersZip = 0")
        End Try
    End Sub

    ' With no active category the charges answer "False".
    <Fact>
    Public Sub NoShopperCategories()
        ' Only the ids active now are kept, so the Finally block reactivates exactly those and no
        ' categories that were already inactive.
        Dim active = Db.Rows("SELECT shc_seq_CategoryId FROM ShopperCategories WHERE shc_bln_Deactive = 0").Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(0))).ToArray()
        Db.Rows("UPDATE ShopperCategories SET shc_bln_Deactive = 1")
        Try
            Assert.Equal("False", Post("ShopperLoadCategoryCharges", "TransDate", Day))
        Finally
            For Each id In active
                Db.Rows("UPDATE ShopperCategories SET shc_bln_Deactive = 0 WHERE shc_seq_CategoryId = @c", "@c", id)
            Next
        End Try
    End Sub

    Private Shared Function Shown(d As Date) As String
        ' The month comes first and is zero-padded. The invariant culture keeps the '/' separators
        ' on any machine.
        Return d.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
    End Function

    ' The charge column of a day, e.g. drc_cur_DecTueCharge.
    Private Shared Function DayColumn(prefix As String, d As Date) As String
        ' "MMMddd" is the month abbreviation followed by the weekday abbreviation, so a Tuesday in
        ' December gives drc_cur_DecTueCharge.
        Return prefix & d.ToString("MMMddd", CultureInfo.InvariantCulture) & "Charge"
    End Function

    Private Shared Sub AddBooths(part As String, type As String, ParamArray booths() As String)
        Db.Rows("INSERT INTO PARTS (prt_txt_PartDescription) VALUES (@p)", "@p", part)
        Db.Rows("INSERT INTO BoothTypes (btp_txt_BoothType, btp_txt_BoothDescription, btp_num_BoothTypeCategory) VALUES (@t, @d, 1)", "@t", type, "@d", type & " booth")
        ' Only today's and tomorrow's columns are filled, with 25 and 20. Every other day's charge
        ' for the type is left unset.
        Db.Rows("INSERT INTO DailyRentalCharges (drc_txt_BoothType, " & DayColumn("drc_cur_", Date.Today) & ", " & DayColumn("drc_cur_", Date.Today.AddDays(1)) & ") VALUES (@t, 25, 20)", "@t", type)
        For Each booth In booths
            ' Each booth's part id is looked up by the part's description, so the part must be
            ' inserted first, as it is above.
            Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_txt_BoothType, lay_num_PartId) SELECT @b, @t, prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = @p",
                    "@b", booth, "@t", type, "@p", part)
        Next
    End Sub

    Private Shared Sub AddVendor(id As Integer, Optional name As String = Nothing)
        ' The default name is "K" plus the id, such as "K5201", the same name Qbor and SaveDaily
        ' send.
        Db.Rows("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName) VALUES (@v, @n)", "@v", id, "@n", If(name, "K" & id))
    End Sub

    ' An other-rental item of category 3; answers its id.
    Private Shared Function AddItem(description As String, charge As Decimal, taxable As Boolean) As String
        Db.Rows("INSERT INTO OtherRentalCharges (orc_txt_Description, orc_cur_DailyCharge, orc_num_OtherItemCategory, orc_bln_SalesTaxable) VALUES (@d, @c, 3, @t)",
                "@d", description, "@c", charge, "@t", taxable)
        ' The id is looked up by description, so each item added by these tests has its own
        ' description.
        Return Db.Value("SELECT orc_seq_otherRentalChargeId FROM OtherRentalCharges WHERE orc_txt_Description = @d", "@d", description).ToString()
    End Function

    ' A shopper category charging this amount today; answers its id.
    Private Shared Function AddCategory(description As String, charge As Decimal) As String
        Db.Rows("INSERT INTO ShopperCategories (shc_txt_Categorydesc, shc_num_Priority, " & DayColumn("shc_cur_", Date.Today) & ") VALUES (@d, 1, @c)",
                "@d", description, "@c", charge)
        Return Db.Value("SELECT shc_seq_CategoryId FROM ShopperCategories WHERE shc_txt_Categorydesc = @d", "@d", description).ToString()
    End Function

    Private Shared Sub WithMarket(id As Integer, action As Action)
        ' The previous market id is read first and written back in the Finally block, even when
        ' the action fails.
        Dim before = Db.Value("SELECT spm_int_MarketID FROM SysParms")
        Try
            Db.Rows("UPDATE SysParms SET spm_int_MarketID = @m", "@m", id)
            action()
        Finally
            Db.Rows("UPDATE SysParms SET spm_int_MarketID = @m", "@m", before)
        End Try
    End Sub

    ' Save_QBOR of today's booths (charge 25 each) by vendor 5000 + the number in the booth's name.
    Private Shared Function Qbor(booths As String, pc As String, item As String, quantity As String, charge As String, mode As String, authorisation As String) As String
        ' An empty list uses vendor 5481. Otherwise characters 1 to 3 of the first booth are used,
        ' so "K801,K802" gives "5801".
        Dim vendor = If(booths = "", "5481", "5" & booths.Substring(1, 3))
        ' One "25" is sent per comma-separated booth, so "K801,K802" gives "25,25". The
        ' authorisation goes in ChequeNumber.
        Return Post("Save_QBOR", "VendorId", vendor, "VendorName", "K" & vendor, "RentalDate", Day, "PCName", pc, "UserId", "1",
                    "BoothNumber", booths, "BoothCharge", String.Join(",", booths.Split(","c).Select(Function(b) "25")), "RentalChargeId", item,
                    "Quantity", quantity, "ItemCharge", charge, "ModeOfPayment", mode, "ChequeNumber", authorisation, "Reference", "KRef", "CCTransactionType", "KSALE")
    End Function

    ' The fields the Save_QBOR_Daily* and Save_QBOR_Multi methods share (cash), then the method's own.
    Private Shared Function SaveDaily(method As String, vendor As Integer, pc As String, bookings As String, item As String, quantity As String, charge As String,
                                      ParamArray more() As String) As String
        ' Names and values alternate. The single-booth fields stay empty, so the booths travel
        ' only in BookingList, and payment mode "1" is always sent.
        Dim fields As New List(Of String) From {"VendorId", vendor.ToString(), "VendorName", "K" & vendor, "RentalDate", Day, "PCName", pc, "UserId", "1",
            "BoothNumber", "", "BoothCharge", "", "RentalChargeId", item, "Quantity", quantity, "ItemCharge", charge, "ModeOfPayment", "1", "ChequeNumber", "",
            "Reference", "KRef", "BookingList", bookings}
        ' The method's own name/value pairs are appended after the shared ones.
        fields.AddRange(more)
        Return Post(method, fields.ToArray())
    End Function

    ' A sale made for a market id is stamped with the time of day in that market's zone.
    Private Shared Sub InZone(market As Integer, zone As String, pc As String, sale As Func(Of String),
                              Optional stamp As String = "SELECT arc_dtm_SystemTime FROM AccountReceipts WHERE arc_txt_PCName = @pc")
        ' The sale runs under the market id, and its answer must begin with digits, the receipt or
        ' ticket number.
        WithMarket(market, Sub() Assert.Matches("^[0-9]+", sale()))
        ' The expected local time is now in the named zone. The stamp must fall between five
        ' minutes before it and one minute after.
        Dim local = TimeZoneInfo.ConvertTime(Date.Now, TimeZoneInfo.FindSystemTimeZoneById(zone))
        Assert.InRange(CDate(Db.Value(stamp, "@pc", pc)), local.AddMinutes(-5), local.AddMinutes(1))
    End Sub

    Private Shared Function Totals(id As String) As String()
        Return Texts("SELECT arc_num_VendorId, arc_num_RentalType, arc_cur_RentalChg, arc_cur_OtherChg, arc_cur_Paid FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", "@r", id)
    End Function

    Private Shared Function Booked(receipt As String) As String()
        ' Rows are ordered by day, then by booth, so a two-day booking reads today first.
        Return Texts("SELECT brd_txt_BoothNumber, brd_dtm_RentalDate, brd_num_RentalType, brd_cur_RentalCharges, brd_num_VendorId FROM BoothRentalDates " &
                     "WHERE brd_num_AccountReceiptId = @r ORDER BY brd_dtm_RentalDate, brd_txt_BoothNumber", "@r", receipt)
    End Function

    Private Shared Function Items(receipt As String) As String()
        ' Ordering by unit price puts a given-back item (a negative price) first.
        Return Texts("SELECT dor_num_OtherRentalChargeId, dor_num_Quantity, dor_cur_UnitPrice, dor_txt_BoothNumber, dor_txt_Reference FROM DailyOtherRentals " &
                     "WHERE dor_num_AccountRecieptId = @r ORDER BY dor_cur_UnitPrice", "@r", receipt)
    End Function

    Private Shared Function Taxes(receipt As String) As String()
        ' Ordered like Booked, so each tax lines up with its day and booth.
        Return Texts("SELECT drn_cur_SalesTax FROM DailyRentals WHERE drn_num_AccountReceiptId = @r ORDER BY drn_dtm_RentalDay, drn_txt_BoothNumber", "@r", receipt)
    End Function

    Private Shared Function Paid(receipt As String) As String()
        Return Texts("SELECT pay_cur_AmountPaid, pay_num_ModeOfPayment FROM Payments WHERE pay_num_AccountReceiptId = @r", "@r", receipt)
    End Function

    ' Rows as text, fields joined by "|": amounts with two decimals, days as MM/dd/yyyy.
    Private Shared Function Texts(sql As String, ParamArray values() As Object) As String()
        For i = 1 To values.Length - 1 Step 2
            ' Values at odd positions that are numeric strings, such as a receipt id "123", become
            ' Integers. Parameter names at even positions are never touched.
            If TypeOf values(i) Is String AndAlso Integer.TryParse(CStr(values(i)), Nothing) Then values(i) = CInt(values(i))
        Next
        Return Db.Rows(sql, values).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(AddressOf Text))).ToArray()
    End Function

    Private Shared Function Text(value As Object) As String
        ' Decimals always get two places, so 25D gives "25.00" and -2.5D gives "-2.50". Dates go
        ' through Shown, and everything else is converted with the invariant culture.
        If TypeOf value Is Decimal Then Return CDec(value).ToString("0.00", CultureInfo.InvariantCulture)
        If TypeOf value Is Date Then Return Shown(CDate(value))
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ' A booth list's entries (";") with their fields (":") trimmed and joined by "|".
    Private Shared Function Entries(answer As String) As String()
        ' "K101: KLT: $25.00" becomes "K101|KLT|$25.00". An answer without ';' yields one entry.
        Return answer.Split(";"c).Select(Function(e) String.Join("|", e.Split(":"c).Select(Function(f) f.Trim()))).ToArray()
    End Function

    ' The day list of a market-details answer holds the market's window of days but the closed one.
    Private Shared Sub AssertDays(details As String, days As Integer, closed As Date)
        ' Counts `days` dates up from today and drops the closed date. For example, 7 days with
        ' the closed date at today + 3 leaves six dates.
        Dim expected = Enumerable.Range(0, days).Select(Function(i) Date.Today.AddDays(i)).Where(Function(d) d <> closed).Select(AddressOf Shown)
        ' The answer's dates are sorted after parsing, so the order they arrive in does not
        ' matter. Only the first ':' field is read.
        Assert.Equal(expected, details.Split(":"c)(0).Split(","c).OrderBy(Function(s) Date.ParseExact(s, "MM/dd/yyyy", CultureInfo.InvariantCulture)))
    End Sub
End Class
