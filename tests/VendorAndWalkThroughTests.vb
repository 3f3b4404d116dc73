Imports System.Globalization

' Vendor notes and licence photo, shopper vendor directory, create or edit a vendor,
' market walk-through, violation fines. Vendors 7001-7499, booths, products and names N...
Public Class VendorAndWalkThroughTests
    ''' <summary>
    ''' One client is shared by every test; Listed posts through it directly so it can check the
    ''' HTTP status and read the raw XML body.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient()
    ''' <summary>
    ''' Month, day and four-digit year with leading zeros, formatted in the invariant culture so the
    ''' expected strings match the dates in the answers on any machine culture.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)

    ' A note saved is listed newest first, a deleted one is gone; unknown vendors and empty notes.
    <Fact>
    Public Sub KeepsVendorNotes()
        ' The vendor has no notes yet, so the next line expects GetVendorNotes to answer with only
        ' the vendor's name.
        AddVendor(7001, "Nnote Ann")
        AddUser(7001, "Nnoter")
        Assert.Equal("Nnote Ann", Post("GetVendorNotes", "Vendor_ID", "7001"))
        Assert.Equal("Vendor Notes Saved Successfully", Post("InsertVendorNotes", "Vendor_ID", "7001", "VendorNotes", "Late again", "StrImage", "", "UserName", "Nnoter"))
        Assert.Equal("Vendor Notes Saved Successfully", Post("InsertVendorNotes", "Vendor_ID", "7001", "VendorNotes", "Paid up", "StrImage", "", "UserName", "Nnoter"))
        ' The ids are read in ascending order, so ids(0) is the "Late again" note and ids(1) is
        ' "Paid up".
        Dim ids = Db.Rows("SELECT vno_seq_NotesId FROM VendorNotes WHERE vno_num_VendorId = 7001 ORDER BY vno_seq_NotesId").AsEnumerable().Select(Function(r) CStr(r(0))).ToArray()
        ' The expected answer lists ids(1) first, which shows newest-first order; each entry is
        ' "id::vendor name::date::text::user name ;; ".
        Assert.Equal(ids(1) & "::Nnote Ann::" & Today & "::Paid up::Nnoter ;; " & ids(0) & "::Nnote Ann::" & Today & "::Late again::Nnoter ;; ",
                     Post("GetVendorNotes", "Vendor_ID", "7001"))
        ' "1" reports the deletion; the listing that follows keeps only the newer note.
        Assert.Equal("1", Post("DeleteVendorNotes", "Seq_ID", ids(0)))
        Assert.Equal(ids(1) & "::Nnote Ann::" & Today & "::Paid up::Nnoter ;; ", Post("GetVendorNotes", "Vendor_ID", "7001"))
        ' A Seq_ID with a trailing comma answers "0", and the count on the next line confirms that
        ' nothing was deleted.
        Assert.Equal("0", Post("DeleteVendorNotes", "Seq_ID", ids(1) & ","))
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM VendorNotes WHERE vno_num_VendorId = 7001")))

        ' An unknown vendor answers "1" for both the read and the insert; an empty note for a
        ' known vendor answers "2", and the count below shows that neither wrote a row.
        Assert.Equal("1", Post("GetVendorNotes", "Vendor_ID", "7499"))
        Assert.Equal("1", Post("InsertVendorNotes", "Vendor_ID", "7499", "VendorNotes", "x", "StrImage", "", "UserName", "Nnoter"))
        Assert.Equal("2", Post("InsertVendorNotes", "Vendor_ID", "7001", "VendorNotes", "", "StrImage", "", "UserName", "Nnoter"))
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM VendorNotes WHERE vno_num_VendorId IN (7001, 7499)")))
    End Sub

    ' Market 7 keeps the licence photo sent with a note, other markets don't; with no market id
    ' at all (no SysParms row) the note is still saved.
    <Fact>
    Public Sub KeepsTheLicencePhotoForMarket7()
        ' The market id is still the default 0 here, which the Finally below restores after the
        ' market 7 case.
        AddVendor(7002, "Nphoto Bo")
        AddUser(7002, "Nphoter")
        Assert.Equal("Vendor Notes Saved Successfully", Post("InsertVendorNotes", "Vendor_ID", "7002", "VendorNotes", "No photo", "StrImage", "TnBob3Rv", "UserName", "Nphoter"))
        ' The photo part before "§" is empty because the image sent with the note was not kept;
        ' the vendor name follows the separator.
        Assert.Equal("§Nphoto Bo", Post("LoadBusLicensePhoto", "VerNo", "7002"))
        Try
            ' Every SysParms row is set to market 7, so the next note's image is stored.
            Db.Rows("UPDATE SysParms SET spm_int_MarketID = 7")
            Assert.Equal("Vendor Notes Saved Successfully", Post("InsertVendorNotes", "Vendor_ID", "7002", "VendorNotes", "Photo", "StrImage", "TnBob3Rv", "UserName", "Nphoter"))
            ' Now the photo part is the image sent with the "Photo" note.
            Assert.Equal("TnBob3Rv§Nphoto Bo", Post("LoadBusLicensePhoto", "VerNo", "7002"))
        Finally
            ' Runs even when an assert fails, so later tests see market 0 again.
            Db.Rows("UPDATE SysParms SET spm_int_MarketID = 0")
        End Try
        ' Empties SysParms; the returned Sub, called in the Finally, puts the rows back even if
        ' the insert fails.
        Dim putBack = SetAside("SysParms")
        Try
            Assert.Equal("Vendor Notes Saved Successfully", Post("InsertVendorNotes", "Vendor_ID", "7002", "VendorNotes", "No market", "StrImage", "", "UserName", "Nphoter"))
        Finally
            putBack()
        End Try
        ' Three notes were saved: without a photo, with one, and with no SysParms row at all.
        Assert.Equal(3, CInt(Db.Value("SELECT COUNT(*) FROM VendorNotes WHERE vno_num_VendorId = 7002")))
        ' An unknown vendor gets this fixed message rather than an empty photo and name.
        Assert.Equal("There are no Photos of Busniess License Number", Post("LoadBusLicensePhoto", "VerNo", "7499"))
    End Sub

    ' The vendors, products and companies at the market today (not absent ones), searched by
    ' name, product and company; a booth's coordinates.
    <Fact>
    Public Sub ShowsShoppersTodaysVendors()
        ' Bob's company is an empty string, not NULL, and Cy's company belongs to a booking marked
        ' absent.
        AddVendor(7101, "Nshop Ann", "Nshop Crafts")
        AddVendor(7102, "Nshop Bob", "")
        AddVendor(7103, "Nshop Cy", "Nshop Absent")
        Dim honey = AddProduct("Nshoney", "Nshfood")
        Dim jam = AddProduct("Nshjam", "Nshfood")
        ' Soap is never booked, so it must not appear in the product list below.
        AddProduct("Nshsoap", "Nshcare")
        Book(7101, "N101", honey)
        Book(7102, "N102", jam)
        ' The absentee flag keeps 7103 and its company out of every directory answer.
        Book(7103, "N103", honey, absent:=True)
        ' N101 has coordinates, N102 has a layout row with NULLs, and N103 has no layout row at
        ' all.
        Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_num_Latitude, lay_num_Longitude) VALUES ('N101', 33.5, -117.25), ('N102', NULL, NULL)")

        ' Each row is "company|vendor id"; only Ann's company qualifies, since Bob's is empty and
        ' Cy is absent.
        Assert.Equal({"Nshop Crafts|7101"}, Listed("VendorDirectory_CompanySearch", "CompanyName", "Nshop"))
        ' Product_Name is "product:category"; the part "Nsh" catches both honey and jam in
        ' Nshfood, so rows are "booth|vendor name|vendor id" for the two present vendors.
        Assert.Equal({"N101|Nshop Ann|7101", "N102|Nshop Bob|7102"}, Listed("VendorDirectory_SearchVendorByProduct", "Product_Name", "Nsh:Nshfood", "FilterData", ""))
        ' With the full product name Nshjam, only Bob's booking is returned, even with the
        ' vendor-name filter set.
        Assert.Equal({"N102|Nshop Bob|7102"}, Listed("VendorDirectory_SearchVendorByProduct", "Product_Name", "Nshjam:Nshfood", "FilterData", "Nshop"))
        ' Rows are "product|category", in this order: Nshjam before Nshoney.
        Assert.Equal({"Nshjam|Nshfood", "Nshoney|Nshfood"}, Listed("VendorDirectory_ProductsList", "Product_Name", "Nsh"))
        Assert.Equal({"Nshop Ann|7101", "Nshop Bob|7102"}, Listed("VendorDirectory_VendorsList", "Vendor_Name", "Nshop"))
        Assert.Empty(Listed("VendorDirectory_VendorsList", "Vendor_Name", "Nnobody"))
        Assert.Empty(Listed("VendorDirectory_ProductsList", "Product_Name", "Nshsoap"))
        ' Latitude and longitude come back with six decimals, joined by a comma.
        Assert.Equal("33.500000,-117.250000", Post("VendorDirectory_GetLatAndLong", "BoothNumber", "N101"))
        ' NULL coordinates and an unknown booth (next line) both answer "0".
        Assert.Equal("0", Post("VendorDirectory_GetLatAndLong", "BoothNumber", "N102"))
        Assert.Equal("0", Post("VendorDirectory_GetLatAndLong", "BoothNumber", "N199"))
    End Sub

    ' The market's open days; "0" when none is open.
    <Fact>
    Public Sub ListsTheMarketDays()
        ' With all seven day flags on, the days are joined by ", " from Sunday to Saturday.
        Assert.Equal("Sunday, Monday, Tuesday, Wednesday, Thursday, Friday, Saturday", Post("MarketDays"))
        Try
            Db.Rows("UPDATE SysParms SET spm_bln_Monday = 0, spm_bln_Tuesday = 0, spm_bln_Wednesday = 0, spm_bln_Thursday = 0, spm_bln_Friday = 0")
            Assert.Equal("Sunday, Saturday", Post("MarketDays"))
            Db.Rows("UPDATE SysParms SET spm_bln_Sunday = 0, spm_bln_Saturday = 0")
            Assert.Equal("0", Post("MarketDays"))
        Finally
            ' Turns every day back on for the other tests, whatever the asserts did.
            Db.Rows("UPDATE SysParms SET spm_bln_Sunday = 1, spm_bln_Monday = 1, spm_bln_Tuesday = 1, spm_bln_Wednesday = 1, " &
                    "spm_bln_Thursday = 1, spm_bln_Friday = 1, spm_bln_Saturday = 1")
        End Try
    End Sub

    ' A vendor created with its address and products reads back; an edit saves over it.
    <Fact>
    Public Sub CreatesAndEditsAVendor()
        ' The product lands in category Nvfood; Nvcraft is added next with no products.
        AddProduct("Nvhoney", "Nvfood")
        Db.Rows("INSERT INTO Categories (cat_txt_CategoryDescr) VALUES ('Nvcraft')")
        ' The create answer splits on "À": 0 is the specify-vendor-id flag, 1 the states as
        ' "code,name", 2 the categories and 3 the products, each list split on "Ÿ".
        Dim create = Post("GetDetailsForVendorCreate").Split("À"c)
        Assert.Equal("False", create(0))
        Assert.Contains("CA,California", create(1).Split("Ÿ"c))
        Assert.Contains("Nvcraft", create(2).Split("Ÿ"c))
        Assert.Contains("Nvhoney", create(3).Split("Ÿ"c))

        ' ProductString holds "product:category" entries joined by "Ÿ"; Nvjam does not exist yet,
        ' and the check on the Products table below shows the save created it under Nvfood.
        Assert.Equal("Saved:7201", SaveVendor("7201", "Nvendor Ann", "1 Main St", "Nville", "CA,California", "N9001", "Nvhoney:NvfoodŸNvjam:Nvfood", "Nvjam:Nvfood"))
        ' Fields joined by "À" are name, address, zip, city, state, phones, licence number,
        ' expiry, the products, then the primary product; each product shows as a space, the name
        ' padded to 20 characters, " : ", and the category, e.g. "Nvjam" plus 15 spaces.
        Assert.Equal("Nvendor AnnÀ1 Main StÀN9001ÀNvilleÀCA,CaliforniaÀ555-1000À555-2000ÀNDL1À12/31/2030À" &
                     " Nvhoney             : NvfoodŸ Nvjam               : NvfoodÀNvjam", Sorted(Post("GetVendorDetails", "strVendorID", "7201")))
        ' Confirms the new product took the category named in its entry.
        Assert.Equal("Nvfood", CStr(Db.Value("SELECT cat_txt_CategoryDescr FROM Products JOIN Categories ON cat_seq_CategoryId = prd_num_CategoryId WHERE prd_txt_ProductDescr = 'Nvjam'")))

        ' The edit replaces the whole product list, so only Nvhoney remains, now shown under
        ' Nvcraft.
        Assert.Equal("Saved:7201", SaveVendor("7201", "Nvendor Ann B", "2 Side St", "Ntown", "NV,Nevada", "N9002", "Nvhoney:Nvcraft", "Nvhoney:Nvcraft"))
        Assert.Equal("Nvendor Ann BÀ2 Side StÀN9002ÀNtownÀNV,NevadaÀ555-1000À555-2000ÀNDL1À12/31/2030À" &
                     " Nvhoney             : NvcraftÀNvhoney", Post("GetVendorDetails", "strVendorID", "7201"))
        ' The edit updated the existing row and did not add a second vendor 7201.
        Assert.Equal(1, CInt(Db.Value("SELECT COUNT(*) FROM Vendors WHERE ven_seq_VendorId = 7201")))
        ' An empty product string and an empty primary product are still accepted as a save.
        Assert.Equal("Saved:7201", SaveVendor("7201", "Nvendor Ann B", "2 Side St", "Ntown", "NV,Nevada", "N9002", "", ""))

        Try
            ' The flag is read back as the first create field; the Finally turns it off again.
            Db.Rows("UPDATE SysParms SET spm_bln_SpecifyVendorId = 1")
            Assert.Equal("True", Post("GetDetailsForVendorCreate").Split("À"c)(0))
        Finally
            Db.Rows("UPDATE SysParms SET spm_bln_SpecifyVendorId = 0")
        End Try
        ' A numeric but unknown id answers "Details Not Found", while a non-numeric id answers
        ' "ERROR".
        Assert.Equal("Details Not Found", Post("GetVendorDetails", "strVendorID", "7499"))
        Assert.Equal("ERROR", Post("GetVendorDetails", "strVendorID", "abc"))
    End Sub

    ' A vendor created without an id takes the next one, 1 on an empty Vendors table.
    <Fact>
    Public Sub GivesTheFirstVendorAnId()
        ' Vendors is emptied so that the highest existing id cannot decide the new one.
        Dim putBack = SetAside("Vendors")
        Try
            ' An empty id takes the next id, which is 1 on an empty table.
            Assert.Equal("Saved:1", SaveVendor("", "Nfirst Vendor", "", "", "", "", "Nvfirst:Nvfood", "Nvfirst:Nvfood"))
            Assert.Equal("Nfirst Vendor", CStr(Db.Value("SELECT ven_txt_VendorName FROM Vendors WHERE ven_seq_VendorId = 1")))
            ' An id of "0" is also treated as no id and gets 2, one above the vendor just made.
            Assert.Equal("Saved:2", SaveVendor("0", "Nsecond Vendor", "", "", "", "", "Nvfirst:Nvfood", "Nvfirst:Nvfood"))
        Finally
            ' The test's vendors and their product rows are removed before the saved vendors are
            ' reinserted, so restored ids do not clash.
            Db.Rows("DELETE FROM Vendors")
            Db.Rows("DELETE FROM VendorProducts WHERE vpr_num_VendorId IN (1, 2)")
            putBack()
        End Try
    End Sub

    ' A walk-through started, observations with a violation and a photo saved, listed, counted
    ' per vendor and booth, the photo read back, then the walk completed.
    <Fact>
    Public Sub WalksTheMarket()
        ' Dee has the lowest id but sorts last by name, and she is never booked.
        AddVendor(7301, "Nwalk Ann")
        AddVendor(7302, "Nwalk Bob")
        AddVendor(7300, "Nwalk Dee")
        AddUser(7301, "Nwalker")
        ' The device's address maps to a PC name; the header stores that name, not the address, as
        ' the check after the header save shows.
        Db.Rows("INSERT INTO RegisteredDevices (reg_txt_mac, reg_txt_pcname, reg_bln_allow) VALUES ('NW:01', 'Nwtablet', 1)")
        Dim product = AddProduct("Nwgoods", "Nwcat")
        Book(7301, "N301", product)
        Book(7302, "N302", product)
        ' Gives Bob a vendor product; its description is what the tablet observation row records
        ' as the product name.
        Db.Rows("INSERT INTO VendorProducts (vpr_num_VendorId, vpr_num_ProductId, vpr_num_Priority) VALUES (7302, @p, 0)", "@p", product)
        Try
            ' The item's own cut-off is 3, but Violation also sets the market cut-off to 4 and
            ' turns fines on.
            Violation("Nwno permit", 3, 4)
            Dim reasons = Post("LoadMarketWalkThroughResons").Split("§"c)
            ' The reasons list starts with a placeholder entry, followed by the violation items.
            Assert.Equal("--Select---", reasons(0))
            Assert.Contains("Nwno permit", reasons)
            ' The setup answer is the market cut-off, "§", then the fines flag, i.e. the 4 from
            ' SysParms rather than the item's 3.
            Assert.Equal("4§ True", Post("LoadWalkThroughSetupDetails"))

            ' The expected walk id is one above the highest existing one, or 1 when the table is
            ' empty.
            Dim walk = CInt(Db.Value("SELECT ISNULL(MAX(mwt_seq_WalkthroughID), 0) + 1 FROM MarketWalkthrough"))
            ' An empty WalkID starts a new walk and answers with its id.
            Assert.Equal(CStr(walk), Post("SaveWalkThroughHeader", "Str_MW_UserID", "7301", "strAndroidDevId", "NW:01", "WalkID", ""))
            Assert.Equal("Nwtablet", CStr(Db.Value("SELECT mwt_txt_DeviceID FROM MarketWalkthrough WHERE mwt_seq_WalkthroughID = @w", "@w", walk)))
            ' The list starts with this walk: id, walker name, start date, an empty end date and
            ' Pending, fields separated by "<> ".
            Assert.StartsWith(walk & "<> Nwalker<> " & Today & "<> <> Pending;", Post("LoadMarketWalkThroughs"))
            ' The walker's vendor list: "id : name;", by id (SortOrder 1) or else by name.
            Dim vendors = Function(order As String) Post("LoadAllVendors", "SortOrder", order).Split(";"c).Where(Function(v) {"7300", "7301", "7302"}.Contains(v.Split(" "c)(0))).ToArray()
            ' Only the three test vendors are kept from the full list; order "1" sorts them by id.
            Assert.Equal({"7300 : Nwalk Dee", "7301 : Nwalk Ann", "7302 : Nwalk Bob"}, vendors("1"))
            ' Any other order sorts by name, so Dee moves from first to last.
            Assert.Equal({"7301 : Nwalk Ann", "7302 : Nwalk Bob", "7300 : Nwalk Dee"}, vendors("2"))

            ' Each save answers with the vendor's observation count on this walk so far, 1 then 2.
            For count = 1 To 2
                Assert.Equal(CStr(count), Post("SaveWalkThroughObservationDetails", "WalkID", CStr(walk), "StrVenId", "7301", "StrVendorName", "Nwalk Ann",
                                               "StrBoothNum", "N301", "StrViolation", "Nwno permit", "StrMRNotes", "No permit " & count, "StrImage", "TnBob3Rv", "Str_MW_UserID", "7301"))
            Next
            ' From the tablet: notes œ warning œ name œ serial œ - œ photo œ vendor œ verification id œ booth, saved twice.
            Dim entry = String.Join("œ", {"Dirty booth", "NCF1", "Nwalk Bob", "0", "", "TnBob3RvMg==", "7302", "NVER7", "N302"}) & ";"
            For i = 1 To 2
                ' The same entry is posted twice; the row check after the loop still finds one
                ' observation for vendor 7302.
                Assert.Equal("True", Post("SaveWalkThroughData", "StringList", entry, "Str_MW_UserID", "7301", "strAndroidDevId", "NW:01", "Iscompleted", "True", "WalkID", CStr(walk)))
            Next
            ' The columns are walk id, notes, warning, verification id and product name, joined by
            ' spaces.
            Assert.Equal({walk & " Dirty booth NCF1 NVER7 Nwgoods"},
                         Db.Rows("SELECT mwo_num_WalkthroughID, mwo_mem_WalthroughNotes, mwo_txt_CounterfitWarning, mwo_txt_VerificationID, mwo_num_ProducName " &
                                 "FROM MarketWalkThroughCounterFitObservations WHERE mwo_num_VendorId = 7302").AsEnumerable().Select(Function(r) String.Join(" ", r.ItemArray)))

            ' Each booked booth is one ";"-separated entry whose fourth field is the vendor's
            ' observation count: 2 for Ann and 1 for Bob.
            Dim listed = Post("LoadWalkThroughData").Split(";"c)
            Assert.Contains("N301<> 7301<> Nwalk Ann<> 2<>  <> 0<> <> <>0", listed)
            Assert.Contains("N302<> 7302<> Nwalk Bob<> 1<>  <> 0<> <> <>0", listed)

            ' Descending order puts the newest observation first in seqs(0).
            Dim seqs = Db.Rows("SELECT mwo_Seq_ObservationID FROM MarketWalkThroughCounterFitObservations WHERE mwo_num_VendorId = 7301 ORDER BY 1 DESC").AsEnumerable().Select(Function(r) CStr(r(0))).ToArray()
            ' Notes come newest first, each "date<> booth<> violation<> Y<> observation id§".
            Assert.Equal(String.Concat(seqs.Select(Function(s) Today & "<> N301<> Nwno permit<> Y<> " & s & "§")), Post("LoadWalkThroughNotes", "VendorId", "7301", "BoothNum", "N301"))
            ' The photo answer for the newest observation is image, notes "No permit 2", booth,
            ' vendor name and violation, separated by "§".
            Assert.Equal("TnBob3Rv§No permit 2§N301§Nwalk Ann§Nwno permit", Post("LoadMarketWalkThroughPhoto", "SerNo", seqs(0)))
            ' Unknown observation ids and unknown vendor-booth pairs get fixed messages instead of
            ' empty answers.
            Assert.Equal("There are no Photos of WalkThroughs", Post("LoadMarketWalkThroughPhoto", "SerNo", "999999"))
            Assert.Equal("There are no records of WalkThroughs", Post("LoadWalkThroughNotes", "VendorId", "7499", "BoothNum", "N399"))

            ' Posting the existing walk id completes that walk and answers with an empty string.
            Assert.Equal("", Post("SaveWalkThroughHeader", "Str_MW_UserID", "7301", "strAndroidDevId", "NW:01", "WalkID", CStr(walk)))
            ' The same walk now carries today as its end date and the status Completed.
            Assert.StartsWith(walk & "<> Nwalker<> " & Today & "<> " & Today & "<> Completed;", Post("LoadMarketWalkThroughs"))
        Finally
            ' Undoes what Violation wrote to SysParms.
            Db.Rows("UPDATE SysParms SET spm_num_ViolationRevCat = 0, spm_num_CutOffViolations = 0, spm_bln_ApplyViolationFine = 0")
        End Try
    End Sub

    ' With monthly reservations kept for a month, a booth reserved last month for today's
    ' weekday is on the walk list without a booking today; so is a booth reserved weekly.
    <Fact>
    Public Sub ListsBoothsReservedFromLastMonth()
        AddVendor(7303, "Nwalk Cy")
        ' This month as yyyyMM; the reservation row inserted next is stamped with last month
        ' instead.
        Dim month = Date.Today.ToString("yyyyMM", CultureInfo.InvariantCulture)
        ' The weekday column is built from today's DayOfWeek name, so the reservation always
        ' covers today's weekday.
        Db.Rows("INSERT INTO MonthlyRentals (mrn_txt_BoothNumber, mrn_num_VendorId, mrn_txt_RentalYearMonth, mrn_bln_" & Date.Today.DayOfWeek.ToString() & ", mrn_bln_BoothReserved) " &
                "VALUES ('N303', 7303, @m, 1, 1)", "@m", Date.Today.AddMonths(-1).ToString("yyyyMM", CultureInfo.InvariantCulture))
        ' A month-end row for this month is inserted only if missing, and "added" makes the
        ' Finally delete only a row this test made.
        Dim added = Db.Value("SELECT med_txt_YearMonth FROM MonthEndingDates WHERE med_txt_YearMonth = @m", "@m", month) Is Nothing
        ' The month end is the first of the month, plus one month, minus one day, e.g. the 28th or
        ' 29th for February.
        If added Then Db.Rows("INSERT INTO MonthEndingDates (med_txt_YearMonth, med_dtm_MonthEndDate) VALUES (@m, @d)", "@m", month, "@d", New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(1).AddDays(-1))
        Try
            ' With no reserved months kept, last month's reservation does not put N303 on the
            ' list.
            Assert.DoesNotContain("N303<> 7303<> Nwalk Cy<> 0<>  <> 0<> <> <>0", Post("LoadWalkThroughData").Split(";"c))
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedMonths = 1")
            ' Keeping reservations for one month lists N303 for Cy with an observation count of 0.
            Assert.Contains("N303<> 7303<> Nwalk Cy<> 0<>  <> 0<> <> <>0", Post("LoadWalkThroughData").Split(";"c))
            ' Booked by the week for today since, the booth is no longer held for the vendor
            Db.Rows("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday) VALUES ('N303', 'NT', 7399, @d)", "@d", Date.Today)
            ' Another vendor's weekly booking for today takes the booth, so Cy's entry drops off
            ' the list.
            Assert.DoesNotContain("N303<> 7303<> Nwalk Cy<> 0<>  <> 0<> <> <>0", Post("LoadWalkThroughData").Split(";"c))

            ' A booth reserved weekly last week, with weekly reservations kept for two weeks
            AddVendor(7304, "Nwalk Di")
            ' The weekly reservation is dated exactly seven days back, the same weekday as today.
            Db.Rows("INSERT INTO WeeklyRentals (wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday, wrn_bln_BoothReserved) " &
                    "VALUES ('N304', 'NT', 7304, @d, 1)", "@d", Date.Today.AddDays(-7))
            ' Monthly keeping is switched off again, so only the weekly reservation can list N304.
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedMonths = 0, spm_num_MaxReservedWeeks = 2, spm_num_MaxBookingWeeks = 1")
            Assert.Contains("N304<> 7304<> Nwalk Di<> 0<>  <> 0<> <> <>0", Post("LoadWalkThroughData").Split(";"c))
        Finally
            ' Runs even when an assert fails, resetting all three reservation settings.
            Db.Rows("UPDATE SysParms SET spm_num_MaxReservedMonths = 0, spm_num_MaxReservedWeeks = 0, spm_num_MaxBookingWeeks = 0")
            If added Then Db.Rows("DELETE FROM MonthEndingDates WHERE med_txt_YearMonth = @m", "@m", month)
        End Try
    End Sub

    ' A fine for a violation writes the receipt, the other-rental and payment rows and raises
    ' the vendor's balance; the item's details and cut-off, and the answers for unknown items.
    <Fact>
    Public Sub FinesAVendorForAViolation()
        ' Ann starts with -10 on account, which the fine's expected balance builds on.
        AddVendor(7401, "Nfine Ann", -10D)
        AddUser(7401, "Nfiner")
        Try
            ' The fine item charges 25 and has its own cut-off of 2, in the revenue category
            ' "Nfviolations".
            Dim item = Violation("Nflitter", 25D, 2)
            Dim category = CInt(Db.Value("SELECT orc_num_OtherItemCategory FROM OtherRentalCharges WHERE orc_seq_otherRentalChargeId = @i", "@i", item))
            ' A second item in the same category, with no cut-off set, gives the empty cut-off
            ' answer checked below.
            Db.Rows("INSERT INTO OtherRentalCharges (orc_txt_Description, orc_cur_DailyCharge, orc_num_OtherItemCategory) VALUES ('Nfnocutoff', 1, @c)", "@c", category)
            ' Details are item id, charge as currency with two decimals, category id and category
            ' name, separated by "§".
            Assert.Equal(item & "§$25.00§" & category & "§Nfviolations", Post("GetOtherItemDetails", "OtherItemName", "Nflitter"))
            Assert.Equal("2", Post("GetItemViolationCutOff", "OtherItemName", "Nflitter"))
            Assert.Equal("", Post("GetItemViolationCutOff", "OtherItemName", "Nfnocutoff"))
            Assert.Equal("", Post("GetItemViolationCutOff", "OtherItemName", "Nfunknown"))
            ' An unknown item answers an error message for its details but an empty string for its
            ' cut-off.
            Assert.StartsWith("Error occurred", Post("GetOtherItemDetails", "OtherItemName", "Nfunknown"))

            ' A 25 charge with 5 paid in mode 1 and no card fields.
            Dim answer = Post("SaveMarketWalkThroughFine", "OtherItemID", CStr(item), "OtherItemCatID", CStr(category), "VendorID", "7401", "BoothNum", "N401",
                              "OtherItemCharge", "25", "PaidAmount", "5", "UserId", "7401", "DeviceID", "NF:01", "PaymentMode", "1",
                              "Str_VerisignTransactionId", "", "Str_VerisignTransactionType", "", "Str_InstrumentNo", "").Split("§"c)
            Dim receipt = CInt(Db.Value("SELECT arc_seq_AccountReceiptId FROM AccountReceipts WHERE arc_num_VendorId = 7401"))
            ' The answer is "True", the new receipt id and the prior balance, which is 10 for an
            ' on-account value of -10.
            Assert.Equal({"True", CStr(receipt), "10"}, answer)
            ' The receipt holds the name, charge 25, paid 5, prior balance 10, recovery 25, rental
            ' type 1, device and user.
            Assert.Equal("Nfine Ann 25.00 5.00 10.00 25.00 1 NF:01 7401", Row("SELECT arc_txt_VendorName, arc_cur_OtherChg, arc_cur_Paid, arc_cur_PriorBalance, arc_cur_RecoveryAmount, arc_num_RentalType, arc_txt_PCName, arc_num_UserId FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", receipt))
            ' One daily other-rental row at unit price 25, tied to the receipt and booth.
            Assert.Equal($"{item} 1 25.00 {category} N401", Row("SELECT dor_num_OtherRentalChargeId, dor_num_Quantity, dor_cur_UnitPrice, dor_num_Category, dor_txt_BoothNumber FROM DailyOtherRentals WHERE dor_num_AccountRecieptId = @r", receipt))
            Assert.StartsWith("Violation Fine From ", CStr(Db.Value("SELECT dor_txt_Reference FROM DailyOtherRentals WHERE dor_num_AccountRecieptId = @r", "@r", receipt)))
            ' The payment row for this non-card payment has the balance flag False.
            Assert.Equal("5.00 1 False", Row("SELECT pay_cur_AmountPaid, pay_num_ModeOfPayment, pay_bln_Balance FROM Payments WHERE pay_num_AccountReceiptId = @r", receipt))
            ' -10 - 25 + 5 = -30: the charge lowers the on-account value and the payment raises
            ' it.
            Assert.Equal(-30D, CDec(Db.Value("SELECT ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = 7401")))
        Finally
            Db.Rows("UPDATE SysParms SET spm_num_ViolationRevCat = 0, spm_num_CutOffViolations = 0, spm_bln_ApplyViolationFine = 0")
        End Try
    End Sub

    ' A fine paid by card (online card payments off, EdgeExpress gateway) is tied to the card
    ' transaction's VerifoneUnsaved record.
    <Fact>
    Public Sub TiesACardFineToItsCardRecord()
        AddVendor(7402, "Nfine Bob")
        AddUser(7402, "Ncarder")
        ' A card record with no receipt yet, which the fine's transaction id must find and fill.
        Db.Rows("INSERT INTO VerifoneUnsaved (vfs_txt_OrderID, vfs_cur_Amount) VALUES ('NORD1', 12)")
        Try
            Dim item = Violation("Nclitter", 12D, 2)
            Db.Rows("UPDATE SysParms SET spm_txt_GatewayType = 'EDGEEXPRESS'")
            ' The online card setting is off; the Finally deletes this row again.
            Db.Rows("INSERT INTO AndroidLicenseSettings (adr_bln_OnlineCC) VALUES (0)")
            ' The category id is passed as "0" and the full 12 is paid by mode 3, with the card
            ' transaction fields filled.
            Dim answer = Post("SaveMarketWalkThroughFine", "OtherItemID", CStr(item), "OtherItemCatID", "0", "VendorID", "7402", "BoothNum", "N402",
                              "OtherItemCharge", "12", "PaidAmount", "12", "UserId", "7402", "DeviceID", "NF:02", "PaymentMode", "3",
                              "Str_VerisignTransactionId", "NORD1", "Str_VerisignTransactionType", "Sale", "Str_InstrumentNo", "1111")
            Dim receipt = CInt(Db.Value("SELECT arc_seq_AccountReceiptId FROM AccountReceipts WHERE arc_num_VendorId = 7402"))
            ' With a 0 starting balance, the answer's last field is 0.
            Assert.Equal("True§" & receipt & "§0", answer)
            ' The card transaction id, type and instrument number are stored with the payment, and
            ' the balance flag is True here.
            Assert.Equal("12.00 3 NORD1 Sale 1111 True", Row("SELECT pay_cur_AmountPaid, pay_num_ModeOfPayment, pay_txt_VerisignTransactionId, pay_txt_VerisignTransactionType, pay_txt_InstrumentNo, pay_bln_Balance FROM Payments WHERE pay_num_AccountReceiptId = @r", receipt))
            ' The card record now carries the receipt id and the vendor id.
            Assert.Equal(receipt & " 7402", Row("SELECT vfs_num_AccountReceipts, vfs_num_VendorID FROM VerifoneUnsaved WHERE vfs_txt_OrderID = 'NORD1' AND vfs_num_AccountReceipts = @r", receipt))
            ' 0 - 12 + 12 leaves the on-account value at 0.
            Assert.Equal(0D, CDec(Db.Value("SELECT ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = 7402")))
        Finally
            Db.Rows("DELETE FROM AndroidLicenseSettings")
            Db.Rows("UPDATE SysParms SET spm_txt_GatewayType = '', spm_num_ViolationRevCat = 0, spm_num_CutOffViolations = 0, spm_bln_ApplyViolationFine = 0")
        End Try
    End Sub

    ''' <summary>
    ''' When company is Nothing, NULL is stored; an empty string, as in the directory test, is
    ''' stored as an empty company.
    ''' </summary>
    Private Shared Sub AddVendor(id As Integer, name As String, Optional onAccount As Decimal = 0D, Optional company As String = Nothing)
        Db.Rows("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_cur_OnAccount, ven_txt_CompanyName) VALUES (@id, @name, @balance, @company)",
                "@id", id, "@name", name, "@balance", onAccount, "@company", If(company, CObj(DBNull.Value)))
    End Sub

    ''' <summary>
    ''' A third String argument selects this overload, so a test can give a company without an
    ''' on-account value.
    ''' </summary>
    Private Shared Sub AddVendor(id As Integer, name As String, company As String)
        AddVendor(id, name, 0D, company)
    End Sub

    ''' <summary>
    ''' Inserts an active user whose id matches the vendor in each test; the name is what notes and
    ''' walks show as the user.
    ''' </summary>
    Private Shared Sub AddUser(id As Integer, name As String)
        Db.Rows("INSERT INTO Users (usr_num_UserId, usr_txt_Name, usr_bln_active) VALUES (@id, @name, 1)", "@id", id, "@name", name)
    End Sub

    ' A product in a category (made when new); returns the product's id.
    Private Shared Function AddProduct(description As String, category As String) As Integer
        ' A category is created only once, so several products can share it across calls.
        If Db.Value("SELECT cat_seq_CategoryId FROM Categories WHERE cat_txt_CategoryDescr = @c", "@c", category) Is Nothing Then
            Db.Rows("INSERT INTO Categories (cat_txt_CategoryDescr) VALUES (@c)", "@c", category)
        End If
        ' The insert-select takes the category id by its description.
        Db.Rows("INSERT INTO Products (prd_txt_ProductDescr, prd_num_CategoryId) SELECT @d, cat_seq_CategoryId FROM Categories WHERE cat_txt_CategoryDescr = @c", "@d", description, "@c", category)
        ' The id is found by description, so each test uses product descriptions of its own.
        Return CInt(Db.Value("SELECT prd_seq_ProductId FROM Products WHERE prd_txt_ProductDescr = @d", "@d", description))
    End Function

    ' A booth booked for today, daily.
    Private Shared Sub Book(vendorId As Integer, booth As String, productId As Integer, Optional absent As Boolean = False)
        ' Every booking is daily (rental type 1) for today, with booth type NT and a charge of 10.
        Db.Rows("INSERT INTO BoothRentalDates (brd_num_VendorId, brd_txt_BoothNumber, brd_txt_BoothType, brd_num_ProductId, brd_num_RentalType, brd_dtm_RentalDate, brd_cur_RentalCharges, brd_bln_Absentee) " &
                "VALUES (@vendor, @booth, 'NT', @product, 1, @day, 10, @absent)", "@vendor", vendorId, "@booth", booth, "@product", productId, "@day", Date.Today, "@absent", absent)
    End Sub

    ' A violation item in a revenue category of its own, made the market's violation category
    ' (cut-off 4, fines applied); returns the item's id.
    Private Shared Function Violation(description As String, charge As Decimal, cutOff As Integer) As Integer
        ' The first two characters plus "violations", e.g. "Nflitter" gives "Nfviolations"; the
        ' description needs at least two characters.
        Dim category = description.Substring(0, 2) & "violations"
        Db.Rows("INSERT INTO RevenueCode (rev_txt_Description) VALUES (@c)", "@c", category)
        Dim categoryId = CInt(Db.Value("SELECT rev_seq_CategoryID FROM RevenueCode WHERE rev_txt_Description = @c", "@c", category))
        ' Each call points SysParms at the newest category; the callers reset these settings in
        ' their Finally blocks.
        Db.Rows("UPDATE SysParms SET spm_num_ViolationRevCat = @c, spm_num_CutOffViolations = 4, spm_bln_ApplyViolationFine = 1", "@c", categoryId)
        Db.Rows("INSERT INTO OtherRentalCharges (orc_txt_Description, orc_cur_DailyCharge, orc_num_OtherItemCategory, orc_num_CutOffViolations) VALUES (@d, @charge, @c, @cut)",
                "@d", description, "@charge", charge, "@c", categoryId, "@cut", cutOff)
        ' The item's id is looked up by description, so each caller passes a new description.
        Return CInt(Db.Value("SELECT orc_seq_otherRentalChargeId FROM OtherRentalCharges WHERE orc_txt_Description = @d", "@d", description))
    End Function

    Private Shared Function SaveVendor(id As String, name As String, address As String, city As String, state As String, zip As String, products As String, primary As String) As String
        ' Phones, licence number and expiry are fixed, and they read back unchanged in the vendor
        ' details.
        Return Post("SaveVendorDetails", "Vendor_ID", id, "Vendor_Name", name, "Vendor_Address", address, "Vendor_City", city, "Vendor_State", state,
                    "Vendor_ZipCode", zip, "Vendor_Telephone", "555-1000", "Vendor_CellPhone", "555-2000", "Vendor_DLNum", "NDL1", "Vendor_DLExp", "12/31/2030",
                    "ProductString", products, "Primary", primary)
    End Function

    ' GetVendorDetails with its product entries (field 9) in order.
    Private Shared Function Sorted(details As String) As String
        ' Field 9 holds the products joined by "Ÿ", and their order in the answer is not fixed.
        Dim fields = details.Split("À"c)
        ' Only the product field is sorted, ordinally; a shorter answer such as an error message
        ' passes through unchanged.
        If fields.Length > 9 Then fields(9) = String.Join("Ÿ", fields(9).Split("Ÿ"c).OrderBy(Function(p) p, StringComparer.Ordinal))
        Return String.Join("À", fields)
    End Function

    ' The rows of an XmlDocument answer, each row's values joined by "|"; none for an empty document.
    Private Shared Function Listed(method As String, ParamArray fields() As String) As String()
        ' Fields come as name, value pairs; the integer division drops a trailing unpaired name,
        ' e.g. 4 fields give 2 pairs.
        Dim form = Enumerable.Range(0, fields.Length \ 2).Select(Function(i) New KeyValuePair(Of String, String)(fields(2 * i), fields(2 * i + 1)))
        ' Blocks on the task, so a failed post surfaces as an exception in the test.
        Dim answer = Client.PostAsync(Service.Url & "/" & method, New FormUrlEncodedContent(form)).Result
        Dim body = answer.Content.ReadAsStringAsync().Result
        ' A failed status fails the test with the method name and the body, so the error text is
        ' visible.
        Assert.True(answer.IsSuccessStatusCode, method & ": " & body)
        ' An answer without a DataSet root means no rows and yields an empty array.
        If Not body.Contains("<NewDataSet") Then Return {}
        ' Each child of the root is one row, with its values joined in element order.
        Return XDocument.Parse(body).Root.Elements().Select(Function(t) String.Join("|", t.Elements().Select(Function(e) e.Value))).ToArray()
    End Function

    ' One row's values joined by spaces (money with two decimals).
    Private Shared Function Row(sql As String, id As Integer) As String
        ' Only the first row is read; decimals print with two places (25 gives "25.00") and other
        ' values as strings, e.g. Booleans as "True" or "False".
        Return String.Join(" ", Db.Rows(sql, "@r", id).Rows(0).ItemArray.Select(Function(v) If(TypeOf v Is Decimal, CDec(v).ToString("0.00", CultureInfo.InvariantCulture), CStr(v))))
    End Function

    ' Takes every row out of a table; the Sub returned puts them back.
    Private Shared Function SetAside(table As String) As Action
        ' The rows are copied into memory before the table is emptied.
        Dim saved = Db.Rows("SELECT * FROM " & table)
        Db.Rows("DELETE FROM " & table)
        Return Sub()
                   For Each r As DataRow In saved.Rows
                       ' Columns that are NULL in a row are left out of its insert.
                       Dim columns = saved.Columns.Cast(Of DataColumn)().Where(Function(c) Not IsDBNull(r(c))).ToArray()
                       ' Each saved row is inserted with one parameter per remaining column, named
                       ' after the column.
                       Db.Rows("INSERT INTO " & table & " (" & String.Join(", ", columns.Select(Function(c) c.ColumnName)) & ") VALUES (" &
                               String.Join(", ", columns.Select(Function(c) "@" & c.ColumnName)) & ")",
                               columns.SelectMany(Function(c) New Object() {"@" & c.ColumnName, r(c)}).ToArray())
                   Next
               End Sub
    End Function
End Class
