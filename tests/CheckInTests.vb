''' <summary>
''' Exercises the check-in actions by seeding vendors, products, receipts and today's booth bookings
''' with SQL, posting an action name with field/value pairs, and comparing the returned text or the
''' VendorCheckIn rows written. Each test uses its own ids in the 27xx range and booth numbers
''' starting with G, so prefix searches such as "Gcheck" or "Gorder" match only that test's vendors.
''' Tests that change SysParms undo the change in a Finally block (read distance and reserved weeks
''' back to 0, market days back to open, the market name to its saved value), so later tests see the
''' usual setup. The helpers at the bottom build rows and reshape answers into arrays that
''' assertions can compare directly.
''' </summary>
Public Class CheckInTests
    <Fact>
    Public Sub GetVendorForCheckInChecksTheVendorId()
        ' Three bad inputs map to two different answers: a word or zero gives the first message,
        ' while digits followed by a letter give the numeric one.
        Assert.Equal("Please enter a valid Vendor ID", Post("GetVendorForCheckIn", "Vendor_ID", "abc"))
        Assert.Equal("Please enter a valid Vendor ID", Post("GetVendorForCheckIn", "Vendor_ID", "0"))
        Assert.Equal("Please enter a valid numeric Vendor ID", Post("GetVendorForCheckIn", "Vendor_ID", "12x"))
    End Sub

    ' A vendor found by the start of the name and by the RFID tag (leading zeros dropped).
    <Fact>
    Public Sub FindsAVendorByNameAndRfidTag()
        ' The balance is stored as -12.5, and the search below shows it as $12.50, so the sign
        ' does not appear in the answer.
        AddVendor(2701, "Gfinder Ann", -12.5D, "4711")
        Assert.Equal("2701: Gfinder Ann: $12.50;", Post("LastNameSearch", "LastName", "Gfind"))
        Assert.Equal("No Vendors with the name found", Post("LastNameSearch", "LastName", "Gnobody"))
        ' The stored tag is "4711", so the leading zeros of "004711" must be ignored to find
        ' vendor 2701; an unknown tag answers an empty string rather than a message.
        Assert.Equal("2701", Post("GetVendorIDForRFID", "strRFID", "004711"))
        Assert.Equal("", Post("GetVendorIDForRFID", "strRFID", "4712"))
        Try
            ' The reset in Finally runs even when the assertion fails, so other tests still read a
            ' distance of 0.
            Db.Rows("UPDATE SysParms SET spm_int_RFIDReadDistance = 7")
            Assert.Equal("7", Post("GetRFIDReadDistance"))
        Finally
            Db.Rows("UPDATE SysParms SET spm_int_RFIDReadDistance = 0")
        End Try
    End Sub

    ' Listed, shown, checked in once with each booth's own rental type, then gone from the lists.
    <Fact>
    Public Sub ChecksAVendorInOnce()
        AddVendor(2702, "Gcheck Bob", -5D)
        AddProduct(2702, "Gproduct2")
        ' Rental types 1, 3 and 2 are chosen out of booth order so the mapping to Daily, Weekly
        ' and Monthly can be read off per booth below.
        Book(2702, "G201", "GT", 1)
        Book(2702, "G202", "GT", 3)
        Book(2702, "G203", "GT", 2)
        ' The answer is name, booths, rental types and products separated by semicolons, with the
        ' lists comma-joined; the types line up with the booths, so G202 carries 3.
        Assert.Equal("Gcheck Bob;G201,G202,G203;1,3,2;Gproduct2", Post("GetVendorForCheckIn", "Vendor_ID", "2702"))
        Assert.Equal("G201: 2702: Gcheck Bob;G202: 2702: Gcheck Bob;G203: 2702: Gcheck Bob;",
                     Post("GetVendorListForCheckIn", "VendorName", "Gcheck", "OrderingStatus", "0"))
        Dim details = Post("GetCheckInDetails", "SearchValue", "2702", "OptionToken", "1")
        ' The -5 balance is shown as $5.00 before the "---" that separates it from the booth
        ' entries.
        Assert.StartsWith("$5.00:Gcheck Bob---", details)
        ' Booths sorts the entries, which shows that type 1 is Daily, 3 is Weekly and 2 is
        ' Monthly.
        Assert.Equal({"G201: GT: Daily", "G202: GT: Weekly", "G203: GT: Monthly"}, Booths(details))
        ' OptionToken "2" treats the search value as a booth number and returns only that booth,
        ' still headed by the vendor's balance and name.
        Assert.Equal("$5.00:Gcheck Bob---G202: GT: Weekly;", Post("GetCheckInDetails", "SearchValue", "G202", "OptionToken", "2"))
        Assert.Equal("", Post("GetCheckInDetails", "SearchValue", "2702", "OptionToken", "3"))

        ' One VendorCheckIn row is written per booked booth, with D, W or M for the rental type
        ' and the posted device id.
        Assert.Equal("Vendor Checked in Successfully", Post("CheckInVendor", "SearchValue", "2702", "DeviceID", "GDEV2", "OptionToken", "1"))
        Assert.Equal({"G201 D GDEV2", "G202 W GDEV2", "G203 M GDEV2"}, CheckIns(2702))
        ' A second attempt is refused whether it names the vendor or one of the vendor's booths.
        Assert.Equal("The Vendor has already Checked In", Post("CheckInVendor", "SearchValue", "2702", "DeviceID", "GDEV2", "OptionToken", "1"))
        Assert.Equal("The Vendor has already Checked In", Post("CheckInVendor", "SearchValue", "G202", "DeviceID", "GDEV2", "OptionToken", "2"))
        ' The refused calls added no rows.
        Assert.Equal(3, CheckIns(2702).Length)
        ' Once checked in, the vendor's booths no longer count as open, and the vendor drops out
        ' of the check-in list.
        Assert.Equal("No Booths Booked", Post("GetCheckInDetails", "SearchValue", "2702", "OptionToken", "1"))
        Assert.Equal("No Vendor", Post("GetVendorListForCheckIn", "VendorName", "Gcheck", "OrderingStatus", "0"))
    End Sub

    ' A booth checked in by its number; a booth whose number starts another's is still its own.
    <Fact>
    Public Sub ChecksABoothInByItsNumber()
        AddVendor(2703, "Gbooth Cy", 0D)
        Book(2703, "G31", "GT", 1)
        ' G310 starts with G31, so checking in G310 by booth must not match G31 as well.
        Book(2703, "G310", "GT", 3)
        Assert.Equal("Vendor Checked in Successfully", Post("CheckInVendor", "SearchValue", "G310", "DeviceID", "GDEV3", "OptionToken", "2"))
        Assert.Equal({"G310 W GDEV3"}, CheckIns(2703))
        Assert.Equal("The Vendor has already Checked In", Post("CheckInVendor", "SearchValue", "G310", "DeviceID", "GDEV3", "OptionToken", "2"))
        ' A vendor-wide check-in still succeeds while some booths are open and adds only G31,
        ' leaving the existing G310 row alone.
        Assert.Equal("Vendor Checked in Successfully", Post("CheckInVendor", "SearchValue", "2703", "DeviceID", "GDEV3", "OptionToken", "1"))
        Assert.Equal({"G31 D GDEV3", "G310 W GDEV3"}, CheckIns(2703))
        Assert.Equal("Booth Not Booked For Today", Post("CheckInVendor", "SearchValue", "G399", "DeviceID", "GDEV3", "OptionToken", "2"))
    End Sub

    ' OrderingStatus "0" orders the list by booth, "1" by vendor id, anything else by name.
    <Fact>
    Public Sub OrdersTheCheckInList()
        AddVendor(2706, "Gorder Cat", 0D)
        AddVendor(2707, "Gorder Ann", 0D)
        AddVendor(2708, "Gorder Bea", 0D)
        ' Booth numbers, ids and names are arranged so that each ordering gives a different
        ' sequence: by booth 2706, 2708, 2707; by name Ann, Bea, Cat, which is 2707, 2708, 2706.
        Book(2706, "G601", "GT", 1)
        Book(2707, "G603", "GT", 1)
        Book(2708, "G602", "GT", 1)
        Assert.Equal({"2706", "2708", "2707"}, ListedIds("0"))
        Assert.Equal({"2706", "2707", "2708"}, ListedIds("1"))
        Assert.Equal({"2707", "2708", "2706"}, ListedIds("2"))
    End Sub

    ' The code's own answers for unknown vendors, vendors without booths and bad input.
    <Fact>
    Public Sub AnswersUnknownVendorsAndVendorsWithoutBooths()
        AddVendor(2709, "Gnobooth Di", 0D)
        Assert.Equal("Invalid Vendor ID", Post("GetVendorForCheckIn", "Vendor_ID", "2999"))
        ' The texts differ between actions for the same unknown id, and the assertions must match
        ' each one character for character.
        Assert.Equal("Invaild Vendor Id", Post("GetCheckInDetails", "SearchValue", "2999", "OptionToken", "1"))
        ' With OptionToken "1" a booth-like value is checked as a vendor id and rejected as not
        ' numeric.
        Assert.Equal("Please enter a valid numeric Vendor ID", Post("GetCheckInDetails", "SearchValue", "G1", "OptionToken", "1"))
        Assert.Equal("Booth Not Booked For Today", Post("GetCheckInDetails", "SearchValue", "G999", "OptionToken", "2"))
        Assert.Equal("No Booths Booked", Post("GetCheckInDetails", "SearchValue", "2709", "OptionToken", "1"))
        Assert.Equal("There are no Vendor by this ID", Post("CheckInVendor", "SearchValue", "2999", "DeviceID", "GDEV", "OptionToken", "1"))
        Assert.Equal("There are no Booths booked for this Vendor for Check In", Post("CheckInVendor", "SearchValue", "2709", "DeviceID", "GDEV", "OptionToken", "1"))
        Assert.Equal("Please enter a valid Vendor ID", Post("CheckInVendor", "SearchValue", "abc", "DeviceID", "GDEV", "OptionToken", "1"))
        Assert.Equal("Please enter a valid numeric Vendor ID", Post("CheckInVendor", "SearchValue", "12x", "DeviceID", "GDEV", "OptionToken", "1"))
        ' OptionToken "3" answers "No Vendor" here, whereas the details action answers an empty
        ' string for the same token.
        Assert.Equal("No Vendor", Post("CheckInVendor", "SearchValue", "2709", "DeviceID", "GDEV", "OptionToken", "3"))
        ' None of the refused calls wrote a check-in row.
        Assert.Equal(0, CheckIns(2709).Length)
    End Sub

    ' Nothing is shown or checked in on a day the market is closed.
    <Fact>
    Public Sub RefusesCheckInWhenTheMarketIsClosed()
        AddVendor(2715, "Gclosed Ed", 0D)
        Book(2715, "G151", "GT", 1)
        Try
            ' All seven weekday flags are cleared, so today counts as closed whichever day the
            ' test runs.
            SetMarketDays(0)
            Assert.Equal("Today is not a Market Day", Post("GetCheckInDetails", "SearchValue", "2715", "OptionToken", "1"))
            Assert.Equal("Today is not a Market Day", Post("GetCheckInDetails_Belvilio", "SearchValue", "2715", "OptionToken", "1"))
            ' CheckInVendor reports the closed day with its own wording, ending in "..!".
            Assert.Equal("Today is not a Market Day..!", Post("CheckInVendor", "SearchValue", "2715", "DeviceID", "GDEV", "OptionToken", "1"))
            Assert.Equal("Today is not a Market Day..!", Post("CheckInVendor", "SearchValue", "G151", "DeviceID", "GDEV", "OptionToken", "2"))
            Assert.Equal(0, CheckIns(2715).Length)
        Finally
            ' Every day is reopened, which the other tests rely on to see today as a market day.
            SetMarketDays(1)
        End Try
    End Sub

    ' Booked (B), reserved-only (RO) and reserved from last week (R) booths with their charges.
    <Fact>
    Public Sub ShowsEachBoothsStatusForBelvilio()
        AddVendor(2710, "Gbel Flo", -3D)
        ' Sets the charge of booth type GBT for today's month and weekday to 15.
        Db.Rows("INSERT INTO WeeklyRentalCharges (wrc_txt_BoothType, " & ChargeColumn("wrc") & ") VALUES ('GBT', 15)")
        ' G701's receipt is not reserved-only, so it shows as B with $0.00; G702's reserved-only
        ' receipt shows as RO with the $15.00 charge.
        Book(2710, "G701", "GBT", 1, Receipt(2710, False))
        Book(2710, "G702", "GBT", 3, Receipt(2710, True))
        Dim productId = AddProduct(2710, "Gproduct7")
        ' G703 has no booking for today, only a WeeklyRentals reservation dated a week ago; it is
        ' listed as R once a reservation that old is accepted.
        Db.Rows("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday, wrn_num_ProductId, wrn_bln_BoothReserved) " &
                "VALUES ('G703', 'GBT', 2710, @day, @product, 1)", "@day", Date.Today.AddDays(-7), "@product", productId)
        Try
            ' A limit of 1 week lets last week's reservation for G703 count.
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedWeeks = 1")
            Dim details = Post("GetCheckInDetails_Belvilio", "SearchValue", "2710", "OptionToken", "1")
            Assert.StartsWith("$3.00:Gbel Flo---", details)
            Assert.Equal({"G701: GBT: Daily: B: $0.00", "G702: GBT: Weekly: RO: $15.00", "G703: GBT: Weekly: R: $15.00"}, Booths(details))
            ' Searching by booth gives two spaces before the status ("Weekly:  R"), unlike the
            ' vendor search, and the expected text keeps that spacing.
            Assert.Equal("$3.00:Gbel Flo---G703: GBT: Weekly:  R: $15.00;", Post("GetCheckInDetails_Belvilio", "SearchValue", "G703", "OptionToken", "2"))
        Finally
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedWeeks = 0")
        End Try
        ' This runs after the Finally block has put MaxReservedWeeks back to 0.
        Assert.Equal("Vendor Checked in Successfully", Post("CheckInVendor", "SearchValue", "2710", "DeviceID", "GDEV7", "OptionToken", "1"))
        ' After check-in, the Belvilio details action answers with this message instead of the
        ' booth list.
        Assert.Equal("Vendor Already Checked In", Post("GetCheckInDetails_Belvilio", "SearchValue", "2710", "OptionToken", "1"))
    End Sub

    ' A market whose name contains "Coliseum" shows today's charge of each booth.
    <Fact>
    Public Sub ShowsChargesForAColiseumMarket()
        AddVendor(2711, "Gcol Gus", 0D)
        ' Today's charge is 15 in the wrc table's column and 40 in the awrc column for booth type
        ' GCT.
        Db.Rows("INSERT INTO WeeklyRentalCharges (wrc_txt_BoothType, " & ChargeColumn("wrc") & ", " & ChargeColumn("awrc") & ") VALUES ('GCT', 15, 40)")
        Dim receiptId = Receipt(2711, False)
        ' G801 is Monthly (type 2) and is charged the awrc value of $40.00; G802 is Weekly (type
        ' 3) and is charged the wrc value of $15.00.
        Book(2711, "G801", "GCT", 2, receiptId)
        Book(2711, "G802", "GCT", 3, receiptId)
        ' The current name is saved so the Finally block can restore it exactly.
        Dim name = Db.Value("SELECT spm_txt_MarketName FROM SysParms")
        Try
            Db.Rows("UPDATE SysParms SET spm_txt_MarketName = @name", "@name", "Grand Coliseum")
            Assert.Equal("G801: 2711: Gcol Gus: $40.00;G802: 2711: Gcol Gus: $15.00;",
                         Post("GetVendorListForCheckIn", "VendorName", "Gcol", "OrderingStatus", "0"))
            Dim details = Post("GetCheckInDetails", "SearchValue", "2711", "OptionToken", "1")
            ' For this market the details end with a total after a second "---": 40 + 15 = $55.00.
            Assert.EndsWith("---$55.00", details)
            ' The total is cut off first, because Booths takes everything after the first "---"
            ' and would otherwise include it.
            Assert.Equal({"G801: GCT: Monthly: $40.00", "G802: GCT: Weekly: $15.00"}, Booths(details.Substring(0, details.LastIndexOf("---"))))
            details = Post("GetCheckInDetails_Belvilio", "SearchValue", "2711", "OptionToken", "1")
            ' The Belvilio action, given the same receipt that is not reserved-only, gives each
            ' booth $0.00 and a total of $0.00, as with G701 above.
            Assert.EndsWith("---$0.00", details)
            Assert.Equal({"G801: GCT: Monthly: $0.00", "G802: GCT: Weekly: $0.00"}, Booths(details.Substring(0, details.LastIndexOf("---"))))
        Finally
            Db.Rows("UPDATE SysParms SET spm_txt_MarketName = @name", "@name", name)
        End Try
    End Sub

    ' A held vendor is reported with the comment, released, then reported not held.
    <Fact>
    Public Sub ReleasesAVendorOnHold()
        AddVendor(2712, "Ghold Hal", 0D)
        Db.Rows("UPDATE Vendors SET ven_bln_Hold = 1, ven_mem_Comments = @c WHERE ven_seq_VendorId = 2712", "@c", "Gkeys not returned")
        AddVendor(2713, "Gfree Ida", 0D)
        ' The answer is the hold flag, then the comment, each followed by a semicolon.
        Assert.Equal("True;Gkeys not returned;", Post("CheckOnHoldVendor", "Vendor_ID", "2712"))
        Assert.Equal("True", Post("ReleaseOnHoldVendor", "Vendor_ID", "2712"))
        ' Releasing clears the flag but keeps the comment.
        Assert.Equal("False;Gkeys not returned;", Post("CheckOnHoldVendor", "Vendor_ID", "2712"))
        Assert.False(CBool(Db.Value("SELECT ven_bln_Hold FROM Vendors WHERE ven_seq_VendorId = 2712")))
        ' A vendor without a comment gets two spaces in its place; an unknown vendor gets only
        ' "False", with no comment part.
        Assert.Equal("False;  ;", Post("CheckOnHoldVendor", "Vendor_ID", "2713"))
        Assert.Equal("False", Post("CheckOnHoldVendor", "Vendor_ID", "2998"))
    End Sub

    ' The kiosk card lists today's booths of the product with their coupons.
    <Fact>
    Public Sub ShowsTheKioskCard()
        AddVendor(2714, "Gkiosk Jo", 0D)
        Db.Rows("UPDATE Vendors SET ven_txt_CompanyName = 'Gkiosk Co' WHERE ven_seq_VendorId = 2714")
        Dim mainProduct = AddProduct(2714, "Gproduct9")
        ' Vendor id 0 leaves this product unlinked, so it is not the vendor's main product.
        Dim otherProduct = AddProduct(0, "Gproduct8")
        Book(2714, "G901", "GT", 1, Nothing, mainProduct)
        Book(2714, "G902", "GT", 1, Nothing, otherProduct)
        ' The coupon expires tomorrow, so it is still valid today.
        Db.Rows("INSERT INTO CouponData (cpn_num_CouponID, cpn_txt_CouponInfo, cpn_dtm_ExpiryDate) VALUES (2714, 'Gten off', @day)", "@day", Date.Today.AddDays(1))
        Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_txt_BoothType, lay_num_CouponID, lay_bln_AllowAds) VALUES ('G901', 'GT', 2714, 1)")
        ' An empty Product selects the vendor's main product, which limits the card to G901 and
        ' that booth's coupon as "booth -- info".
        Assert.Equal("Gkiosk Jo;G901;Gproduct9;Gkiosk Co;G901 -- Gten off ;", Post("GetVendorData", "Vendor_ID", "2714", "Product", ""))
        ' Naming another product selects G902, which has no layout coupon, so a single space
        ' stands in the coupon place.
        Assert.Equal("Gkiosk Jo;G902;Gproduct8;Gkiosk Co; ;", Post("GetVendorData", "Vendor_ID", "2714", "Product", "Gproduct8"))
        Assert.Equal("", Post("GetVendorData", "Vendor_ID", "2997", "Product", ""))
        Assert.Equal("Please enter a valid Vendor ID", Post("GetVendorData", "Vendor_ID", "abc", "Product", ""))
        Assert.Equal("Please enter a valid numeric Vendor ID", Post("GetVendorData", "Vendor_ID", "12x", "Product", ""))
    End Sub

    ''' <summary>
    ''' A missing RFID tag is stored as DBNull; CObj gives both operands of If a common Object type.
    ''' </summary>
    Private Shared Sub AddVendor(id As Integer, name As String, onAccount As Decimal, Optional rfid As String = Nothing)
        Db.Rows("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_cur_OnAccount, ven_txt_RfidCode) VALUES (@id, @name, @balance, @rfid)",
                "@id", id, "@name", name, "@balance", onAccount, "@rfid", If(rfid, CObj(DBNull.Value)))
    End Sub

    ' A product, the vendor's main one unless vendorId is 0; returns its id.
    Private Shared Function AddProduct(vendorId As Integer, description As String) As Integer
        Db.Rows("INSERT INTO Products (prd_txt_ProductDescr) VALUES (@d)", "@d", description)
        ' The id is read back by description, so each test must use a description no other row
        ' has.
        Dim id = CInt(Db.Value("SELECT prd_seq_ProductId FROM Products WHERE prd_txt_ProductDescr = @d", "@d", description))
        If vendorId <> 0 Then
            ' Priority 0 is the value the kiosk test relies on to make this the main product when
            ' Product is empty.
            Db.Rows("INSERT INTO VendorProducts (vpr_num_VendorId, vpr_num_ProductId, vpr_num_Priority) VALUES (@v, @p, 0)", "@v", vendorId, "@p", id)
        End If
        Return id
    End Function

    Private Shared Function Receipt(vendorId As Integer, reservedOnly As Boolean) As Integer
        Db.Rows("INSERT INTO AccountReceipts (arc_num_VendorId, arc_bln_ReservedOnly) VALUES (@v, @r)", "@v", vendorId, "@r", reservedOnly)
        ' Reading the vendor's highest receipt id returns the row just inserted, as long as ids
        ' increase.
        Return CInt(Db.Value("SELECT MAX(arc_seq_AccountReceiptId) FROM AccountReceipts WHERE arc_num_VendorId = @v", "@v", vendorId))
    End Function

    ' A booth booked for today.
    Private Shared Sub Book(vendorId As Integer, booth As String, boothType As String, rentalType As Integer,
                            Optional receiptId As Object = Nothing, Optional productId As Object = Nothing)
        ' Every booking is dated today with a charge of 10; an omitted receipt or product is
        ' written as NULL.
        Db.Rows("INSERT INTO BoothRentalDates (brd_num_AccountReceiptId, brd_num_VendorId, brd_txt_BoothNumber, brd_txt_BoothType, brd_num_ProductId, brd_num_RentalType, brd_dtm_RentalDate, brd_cur_RentalCharges) " &
                "VALUES (@receipt, @vendor, @booth, @type, @product, @rental, @day, 10)",
                "@receipt", If(receiptId, DBNull.Value), "@vendor", vendorId, "@booth", booth, "@type", boothType,
                "@product", If(productId, DBNull.Value), "@rental", rentalType, "@day", Date.Today)
    End Sub

    ' Today's charge column, e.g. wrc_cur_DecTueCharge.
    Private Shared Function ChargeColumn(prefix As String) As String
        ' The invariant culture keeps English month and day abbreviations, so the column name does
        ' not depend on the machine's locale.
        Return prefix & "_cur_" & Date.Today.ToString("MMMddd", Globalization.CultureInfo.InvariantCulture) & "Charge"
    End Function

    Private Shared Sub SetMarketDays(open As Integer)
        ' All seven flags get the same value, so the market is either open every day or closed
        ' every day.
        Db.Rows("UPDATE SysParms SET spm_bln_Sunday = @o, spm_bln_Monday = @o, spm_bln_Tuesday = @o, spm_bln_Wednesday = @o, " &
                "spm_bln_Thursday = @o, spm_bln_Friday = @o, spm_bln_Saturday = @o", "@o", open)
    End Sub

    ' The "booth: ..." entries after "---" of a details answer, sorted.
    Private Shared Function Booths(details As String) As String()
        ' If there is no "---", IndexOf gives -1 and the text is taken from its third character;
        ' sorting makes the result independent of the order of the answer.
        Return details.Substring(details.IndexOf("---") + 3).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(b) b).ToArray()
    End Function

    ' "booth type device" of each VendorCheckIn row of the vendor, by booth.
    Private Shared Function CheckIns(vendorId As Integer) As String()
        ' Joining the row's items with spaces gives entries such as "G201 D GDEV2".
        Return Db.Rows("SELECT vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName FROM VendorCheckIn WHERE vci_num_VendorId = @v ORDER BY vci_txt_BoothNumber", "@v", vendorId) _
            .AsEnumerable().Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    Private Shared Function ListedIds(orderingStatus As String) As String()
        ' The second field of each "booth: id: name" entry is the vendor id, and the answer's own
        ' order is kept so the ordering tests can check it.
        Return Post("GetVendorListForCheckIn", "VendorName", "Gorder", "OrderingStatus", orderingStatus) _
            .Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(entry) entry.Split(":"c)(1).Trim()).ToArray()
    End Function
End Class
