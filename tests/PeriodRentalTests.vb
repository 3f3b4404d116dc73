Imports System.Globalization

' Weekly, combined-weekly, monthly and combined-monthly rentals: the periods offered, the
' booths free for a period, and the bookings, read back by check-in, booth status and balance due.
' Booths W<n><m> of part WPart (type WType, category 1, no taxes); each test lists and books its own
' booths through the BoothNumber filter "W<n>".
Public Class PeriodRentalTests
    ''' <summary>
    ''' Invariant culture keeps month and day names in English and dates in slash form whatever the
    ''' machine's culture is, so the column names and period strings built from them match.
    ''' </summary>
    Private Shared ReadOnly En As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly SetupLock As New Object
    ''' <summary>
    ''' Id of WPart, shared by every instance; zero means the shared rows have not been inserted
    ''' yet.
    ''' </summary>
    Private Shared partId As Integer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test; the lock and the
    ''' partId check make the inserts happen once, even if two constructors run at the same time.
    ''' </summary>
    Public Sub New()
        SyncLock SetupLock
            ' Returning from inside SyncLock still releases the lock.
            If partId <> 0 Then Return
            Db.Rows("INSERT INTO PARTS (prt_txt_PartDescription) VALUES ('WPart')")
            ' The new part's id is read back by its description.
            partId = CInt(Db.Value("SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = 'WPart'"))
            Db.Rows("INSERT INTO BoothTypes (btp_txt_BoothType, btp_txt_BoothDescription, btp_num_BoothTypeCategory) VALUES ('WType', 'W booth', 1)")
            ' A booth type with no monthly or combined-monthly rates, listed before WType
            Db.Rows("INSERT INTO BoothTypes (btp_txt_BoothType, btp_txt_BoothDescription, btp_num_BoothTypeCategory) VALUES ('VType', 'V booth', 1)")
            ' Ten booths, two for each test, so each test's BoothNumber prefix ("W1" to "W5") sees
            ' only its own pair.
            For Each booth In {"W11", "W12", "W21", "W22", "W31", "W32", "W41", "W42", "W51", "W52"}
                Db.Rows("INSERT INTO Layouts (lay_txt_BoothNumber, lay_txt_BoothType, lay_num_PartId) VALUES (@b, 'WType', @p)", "@b", booth, "@p", partId)
            Next
            ' Day rates: weekly 5.00 a market day, monthly 20.00 a weekday a month; combined rates:
            ' 30.00 a week, 100.00 a month, in every month
            Dim months = Enumerable.Range(1, 12).Select(Function(m) New Date(2000, m, 1).ToString("MMM", En)).ToArray()
            ' The 2nd to the 8th of that January run Sunday to Saturday, so this gives Sun to Sat;
            ' crossed with the months, they name columns such as wrc_cur_JanSunCharge.
            Dim days = Enumerable.Range(2, 7).Select(Function(d) New Date(2000, 1, d).ToString("ddd", En)).ToArray()
            ' That is 12 × 7 = 84 day-rate columns each for the weekly and monthly tables, set by
            ' one UPDATE per table.
            SetCharges("WeeklyRentalCharges", "wrc", months.SelectMany(Function(m) days.Select(Function(d) m & d)), 5D)
            SetCharges("MonthlyRentalCharges", "mrc", months.SelectMany(Function(m) days.Select(Function(d) m & d)), 20D)
            ' The combined tables have one column per month, such as cwc_cur_JanCharge.
            SetCharges("CombinedWeeklyCharges", "cwc", months, 30D)
            SetCharges("CombinedMonthlyCharges", "cmc", months, 100D)
        End SyncLock
    End Sub

    ' The market week (Sunday to Saturday) and the month offered first, and how far ahead they reach.
    <Fact>
    Public Sub OffersThePeriodsFromTheCurrentWeekAndMonth()
        ' Computed once, so every expectation in this test uses the same first month.
        Dim month = FirstMonth()
        ' With both booking limits at zero, the weekly answer starts with the current week only,
        ' then "ÑAll Parts,", and WPart is among the parts listed.
        Assert.StartsWith(Week(0) & "ÑAll Parts,", Post("GetMarketDetailsWeekly"))
        Assert.Contains("WPart,", Post("GetMarketDetailsWeekly"))
        Assert.StartsWith(month & "ÑAll Parts,", Post("GetMarketDetailsMonthly"))
        Assert.StartsWith(month & "ÑAll Parts,", Post("GetMarketDetailsCMonthly"))
        ' The combined-monthly answer ends with a 0.00 field and seven True flags.
        Assert.EndsWith("Ñ0.00ÑTrue,True,True,True,True,True,True", Post("GetMarketDetailsCMonthly"))
        ' LoadEndPeroid for today gives a single period: the current week for both weekly kinds
        ' and FirstMonth for both monthly kinds.
        Assert.Equal(Week(0), Periods("Weekly", Date.Today))
        Assert.Equal(Week(0), Periods("CWeekly", Date.Today))
        Assert.Equal(month, Periods("Monthly", Date.Today))
        Assert.Equal(month, Periods("CMonthly", Date.Today))
        Try
            ' These limits are global, so the Finally block puts them back to zero for the other
            ' tests.
            Db.Rows("UPDATE SysParms SET spm_num_MaxBookingWeeks = 1, spm_num_MaxBookingMonths = 2")
            ' One extra week gives this week and next, joined by "à".
            Assert.Equal(Week(0) & "à" & Week(1), Periods("CWeekly", Date.Today))
            Dim first = FirstDay(month)
            ' Two extra months give three consecutive months from the first one offered; for
            ' example, starting at May gives May, June and July.
            Assert.Equal(String.Join("à", {0, 1, 2}.Select(Function(n) first.AddMonths(n).ToString("MMMM yyyy", En))), Periods("Monthly", Date.Today))
            ' A limit never set is no limit beyond the first month
            Db.Rows("UPDATE SysParms SET spm_num_MaxBookingMonths = NULL")
            Assert.Equal(month, Periods("CMonthly", Date.Today))
        Finally
            Db.Rows("UPDATE SysParms SET spm_num_MaxBookingWeeks = 0, spm_num_MaxBookingMonths = 0")
        End Try
    End Sub

    ' An excluded market day is left out of the months offered, the weekly price and the booking.
    <Fact>
    Public Sub LeavesExcludedDatesOut()
        ' This is the 1st of the month two months ahead, past FirstMonth's cutoff; the excluded
        ' day below is its 10th.
        Dim later = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(2)
        ' Weekday counts Sunday as 1, so this is the coming Sunday; on a Wednesday (4) it adds 4
        ' days.
        Dim nextWeek = Date.Today.AddDays(8 - Weekday(Date.Today))
        Try
            Db.Rows("INSERT INTO ExclusiveDates (exd_dtm_ExclusiveDate, exd_bln_Exclude, exd_bln_Add) VALUES (@d, 1, 0)", "@d", later.AddDays(9))
            Db.Rows("INSERT INTO ExclusiveDates (exd_dtm_ExclusiveDate, exd_bln_Exclude, exd_bln_Add) VALUES (@d, 1, 0)", "@d", nextWeek.AddDays(1))
            ' The month that contains an excluded day is still offered, and alone, since the
            ' limits are zero.
            Assert.Equal(later.ToString("MMMM yyyy", En), Periods("Monthly", later))

            ' Next week's Monday is excluded: of Monday and Tuesday only Tuesday is priced and booked
            Assert.Equal({"W51 $5.00", "W52 $5.00"}, List("ListAvailabelBoothsWeekly", Week(1), Week(1), "MONDAY|TUESDAY", "W5"))
            ' The booking list has one entry per day, separated by ";", both for Week(1); the only
            ' stored weekday is the Tuesday, nextWeek plus 2.
            Dim receipt = Save("Save_Weekly", 6051, "W51:Mon:$5.00:" & Week(1) & ";W51:Tue:$5.00:" & Week(1), "MONDAY|TUESDAY", "WDEV51")
            Assert.Equal({nextWeek.AddDays(2)}, Db.Rows("SELECT wrn_dtm_RentalWeekday FROM WeeklyRentals WHERE wrn_num_AccountReceiptId = @r", "@r", receipt) _
                .AsEnumerable().Select(Function(r) CDate(r(0))).ToArray())
        Finally
            ' Both exclusions are removed by date, so later listings and periods see none.
            Db.Rows("DELETE FROM ExclusiveDates WHERE exd_dtm_ExclusiveDate IN (@a, @b)", "@a", later.AddDays(9), "@b", nextWeek.AddDays(1))
        End Try
    End Sub

    ' A booth listed for this week's market day, booked weekly, then taken, checked in and due.
    <Fact>
    Public Sub BooksABoothWeekly()
        ' The upper-case English day name, such as "WEDNESDAY"; ListText turns it into a day code.
        Dim day = Date.Today.DayOfWeek.ToString().ToUpper()
        ' One market day at the weekly day rate comes to 5.00 for each booth.
        Assert.Equal({"W11 $5.00", "W12 $5.00"}, List("ListAvailabelBoothsWeekly", Week(0), Week(0), day, "W1"))
        ' A booking entry reads booth:day:price:period.
        Dim receipt = Save("Save_Weekly", 6011, "W11:" & Date.Today.ToString("ddd", En) & ":$5.00:" & Week(0), day, "WDEV11")

        ' Row passes values through Text, so dates come back as yyyy-MM-dd and money with four
        ' decimals ("5.0000").
        Assert.Equal({"W11", "WType", "6011", Stamp(Date.Today), "5.0000", "True"},
                     Row("SELECT wrn_txt_BoothNumber, wrn_txt_BoothType, wrn_num_VendorId, wrn_dtm_RentalWeekday, wrn_cur_RentalCharges, wrn_bln_BoothReserved FROM WeeklyRentals WHERE wrn_num_AccountReceiptId = @r", receipt))
        ' Rental type 3 marks the weekly booking in every table checked here, and the whole charge
        ' is paid at once.
        Assert.Equal({"6011", "3", "5.0000", "5.0000"},
                     Row("SELECT arc_num_VendorId, arc_num_RentalType, arc_cur_RentalChg, arc_cur_Paid FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", receipt))
        Assert.Equal({"W11", Stamp(Date.Today), "3", "5.0000"},
                     Row("SELECT brd_txt_BoothNumber, brd_dtm_RentalDate, brd_num_RentalType, brd_cur_RentalCharges FROM BoothRentalDates WHERE brd_num_AccountReceiptId = @r", receipt))
        Assert.Equal({"W", "B", Stamp(Date.Today), "5.0000"},
                     Row("SELECT psd_txt_RentalType, psd_txt_Type, psd_dtm_MarketDate, psd_cur_AmountPaid FROM PaymentbyServiceDate WHERE psd_num_AccountReceiptId = @r", receipt))
        ' Payment mode 1 comes from SaveFields.
        Assert.Equal({"5.0000", "1"}, Row("SELECT pay_cur_AmountPaid, pay_num_ModeOfPayment FROM Payments WHERE pay_num_AccountReceiptId = @r", receipt))

        ' Once booked, W11 is gone from the W1 list.
        Assert.Equal({"W12 $5.00"}, List("ListAvailabelBoothsWeekly", Week(0), Week(0), day, "W1"))
        Assert.Equal("No Spaces Available", ListText("ListAvailabelBoothsWeekly", Week(0), Week(0), day, "W11"))
        ' BoothNotIn drops W12, the only free W1 booth, so nothing is left.
        Assert.Equal("No Spaces Available", ListText("ListAvailabelBoothsWeekly", Week(0), Week(0), day, "W1", "'W12'"))
        ' The check-in answer is name;booth;rental type;.
        Assert.Equal("W Vendor 6011;W11;3;", Post("GetVendorForCheckIn", "Vendor_ID", "6011"))
        Assert.Contains("3 : W11 : W Vendor 6011 : $5.00 : WType;", BoothStatus(Date.Today))
        Assert.StartsWith("W Vendor 6011:W11:", Post("GetVendorDue", "Vendor_ID", "6011"))
    End Sub

    ' A booth booked combined-weekly for this week and next, one row a week at the weekly rate.
    <Fact>
    Public Sub BooksABoothCombinedWeekly()
        Dim day = Date.Today.DayOfWeek.ToString().ToUpper()
        ' Two weeks at the combined weekly rate of 30.00 come to 60.00 for each booth.
        Assert.Equal({"W21 $60.00", "W22 $60.00"}, List("ListAvailabelBoothsCombinedWeekly", Week(0), Week(1), day, "W2"))
        ' The period runs from the Sunday of Week(0) to the Saturday of Week(1).
        Dim receipt = Save("Save_CWeekly", 6021, "W21:" & Date.Today.ToString("ddd", En) & ":$60.00:" & Week(0).Split("-"c)(0) & "-" & Week(1).Split("-"c)(1), day, "WDEV21")

        ' This week's Sunday; each weekly row stores its week's Sunday as RentalWeekday and that
        ' week's date for today's weekday as its start and end.
        Dim weekStart = Date.Today.AddDays(1 - Weekday(Date.Today))
        ' The day-flag column is named from DayOfWeek's English name, such as cwr_bln_Wednesday;
        ' the two rows are ordered by week.
        Assert.Equal({"W21", "6021", Stamp(weekStart), Stamp(Date.Today), Stamp(Date.Today), "True", "True", "False",
                      "W21", "6021", Stamp(weekStart.AddDays(7)), Stamp(Date.Today.AddDays(7)), Stamp(Date.Today.AddDays(7)), "True", "True", "False"},
                     Row("SELECT cwr_txt_BoothNumber, cwr_num_VendorId, cwr_dtm_RentalWeekday, cwr_dtm_RentalStartDate, cwr_dtm_RentalEndDate, cwr_bln_" & Date.Today.DayOfWeek.ToString() &
                         ", cwr_bln_BoothReserved, cwr_bln_Deleted FROM CombinedWeeklyRentals WHERE cwr_num_AccountReceiptId = @r ORDER BY cwr_dtm_RentalWeekday", receipt))
        Assert.Equal({"5", "60.0000", "60.0000"}, Row("SELECT arc_num_RentalType, arc_cur_RentalChg, arc_cur_Paid FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", receipt))
        ' The 60.00 is split by week into two rental dates of 30.00 each.
        Assert.Equal({Stamp(Date.Today), "30.0000", Stamp(Date.Today.AddDays(7)), "30.0000"},
                     Row("SELECT brd_dtm_RentalDate, brd_cur_RentalCharges FROM BoothRentalDates WHERE brd_num_AccountReceiptId = @r ORDER BY brd_dtm_RentalDate", receipt))
        Assert.Equal({"C-W", "C-W"}, Row("SELECT psd_txt_RentalType FROM PaymentbyServiceDate WHERE psd_num_AccountReceiptId = @r", receipt))

        Assert.Equal({"W22 $60.00"}, List("ListAvailabelBoothsCombinedWeekly", Week(0), Week(1), day, "W2"))
        Assert.Equal("W Vendor 6021;W21;5;", Post("GetVendorForCheckIn", "Vendor_ID", "6021"))
        ' Next week's status shows rental type 5 at that week's 30.00.
        Assert.Contains("5 : W21 : W Vendor 6021 : $30.00 : WType;", BoothStatus(Date.Today.AddDays(7)))
    End Sub

    ' A booth booked monthly on one weekday of the first month offered.
    <Fact>
    Public Sub BooksABoothMonthly()
        Dim month = FirstMonth()
        Dim day = Date.Today.DayOfWeek.ToString().ToUpper()
        ' The monthly rate is 20.00 for one weekday across the whole month.
        Assert.Equal({"W31 $20.00", "W32 $20.00"}, List("ListAvailabelBoothsMonthly", month, month, day, "W3"))
        Dim receipt = Save("Save_Monthly", 6031, "W31:" & Date.Today.ToString("ddd", En) & ":$20.00:" & MonthDates(month), day, "WDEV31")

        Dim first = FirstDay(month)
        ' RentalYearMonth is the yyyyMM of the month's first day.
        Assert.Equal({"W31", first.ToString("yyyyMM"), "20.0000", "True"},
                     Row("SELECT mrn_txt_BoothNumber, mrn_txt_RentalYearMonth, mrn_cur_RentalCharges, mrn_bln_" & Date.Today.DayOfWeek.ToString() &
                         " FROM MonthlyRentals WHERE mrn_num_AccountReceiptId = @r", receipt))
        Assert.Equal({"2", "20.0000"}, Row("SELECT arc_num_RentalType, arc_cur_Paid FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", receipt))
        Assert.Equal({"W32 $20.00"}, List("ListAvailabelBoothsMonthly", month, month, day, "W3"))
        ' Status is checked on the month's first market day from today onward.
        Assert.Contains("2 : W31 : W Vendor 6031 :", BoothStatus(MarketDays(month).First()))

        ' An other item that is no longer sold fails the save and takes the booking back with it
        Db.Rows("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName) VALUES (6032, 'W Vendor 6032')")
        ' The fields are built by hand because Save would assert on a receipt id.
        Dim fields = SaveFields(6032, "W32:" & Date.Today.ToString("ddd", En) & ":$20.00:" & MonthDates(month), day, "WDEV32")
        ' Filling the item fields by name keeps their positions in SaveFields free to change; the
        ' save must then fail, leaving no MonthlyRentals row for vendor 6032 and W32 still free.
        fields(Array.IndexOf(fields, "RentalChargeId") + 1) = "999999"
        fields(Array.IndexOf(fields, "Quantity") + 1) = "1"
        fields(Array.IndexOf(fields, "ItemCharge") + 1) = "5"
        Assert.Equal("Transaction Error", Post("Save_Monthly", fields))
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM MonthlyRentals WHERE mrn_num_VendorId = 6032")))
        Assert.Equal({"W32 $20.00"}, List("ListAvailabelBoothsMonthly", month, month, day, "W3"))
    End Sub

    ' A booth booked combined-monthly, one row for the month at the monthly rate; the first-Monday
    ' market (MarketID 50) lists the month from its first Monday and leaves the booth out too.
    <Fact>
    Public Sub BooksABoothCombinedMonthly()
        Dim month = FirstMonth()
        Dim day = Date.Today.DayOfWeek.ToString().ToUpper()
        ' The combined monthly rate is 100.00 for the month.
        Assert.Equal({"W41 $100.00", "W42 $100.00"}, List("ListAvailabelBoothsCMonthly", month, month, day, "W4"))
        Dim receipt = Save("Save_CMonthly", 6041, "W41:" & Date.Today.ToString("ddd", En) & ":$100.00:" & MonthDates(month), day, "WDEV41")

        Dim first = FirstDay(month)
        ' The stored start and end are the first and last of these dates, and one type-4
        ' BoothRentalDates row is written per date.
        Dim dates = MarketDays(month)
        Assert.Equal({"W41", "WType", "6041", first.ToString("yyyyMM"), Stamp(dates.First()), Stamp(dates.Last()), "True", "True", "False"},
                     Row("SELECT cmr_txt_BoothNumber, cmr_txt_BoothType, cmr_num_VendorId, cmr_txt_RentalYearMonth, cmr_dtm_RentalStartDate, cmr_dtm_RentalEndDate, cmr_bln_" &
                         Date.Today.DayOfWeek.ToString() & ", cmr_bln_BoothReserved, cmr_bln_Deleted FROM CombinedMonthlyRentals WHERE cmr_num_AccountReceiptId = @r", receipt))
        Assert.Equal({"4", "100.0000", "100.0000"}, Row("SELECT arc_num_RentalType, arc_cur_RentalChg, arc_cur_Paid FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @r", receipt))
        Assert.Equal(dates.Length, CInt(Db.Value("SELECT COUNT(*) FROM BoothRentalDates WHERE brd_num_AccountReceiptId = @r AND brd_num_RentalType = 4", "@r", receipt)))
        ' The service-date rows together add up to the month's 100.00; their count is not checked.
        Assert.Equal("100.0000", CDec(Db.Value("SELECT SUM(psd_cur_AmountPaid) FROM PaymentbyServiceDate WHERE psd_num_AccountReceiptId = @r", "@r", receipt)).ToString("0.0000", En))

        Assert.Equal({"W42 $100.00"}, List("ListAvailabelBoothsCMonthly", month, month, day, "W4"))
        Assert.Contains("4 : W41 : W Vendor 6041 :", BoothStatus(dates.First()))
        ' With MarketID 0, the first-Monday list answers "No Spaces Available" even though W42 is
        ' free; an empty PartName covers all parts.
        Assert.Equal("No Spaces Available", Post("ListAvailabelBoothsCMonthlyFirstMonday", "cboRentalStartPeriod", month, "cboRentalEndPeriod", month, "PartName", "", "BoothNotIn", ""))
        Try
            ' With MarketID 50, free W42 appears in a padded line of colon-separated fields, and
            ' booked W41 does not.
            Db.Rows("UPDATE SysParms SET spm_int_MarketID = 50")
            Dim booths = Post("ListAvailabelBoothsCMonthlyFirstMonday", "cboRentalStartPeriod", month, "cboRentalEndPeriod", month, "PartName", "", "BoothNotIn", "")
            Assert.Contains("W42    : WType     :   $100.00: 0.00: 0.00:  $100.00:", booths)
            Assert.DoesNotContain("W41 ", booths)
        Finally
            Db.Rows("UPDATE SysParms SET spm_int_MarketID = 0")
        End Try
    End Sub

    ' The savers' own answers: an unknown vendor, a booth with no layout; neither leaves a receipt.
    <Fact>
    Public Sub RefusesUnknownVendorsAndBooths()
        Dim day = Date.Today.DayOfWeek.ToString().ToUpper()
        Dim entry = ":" & Date.Today.ToString("ddd", En) & ":$5.00:" & Week(0)
        ' Vendor 6998 has no Vendors row, so the save answers "Invalid Vendor ID".
        Assert.Equal("Invalid Vendor ID", Post("Save_Weekly", SaveFields(6998, "W12" & entry, day, "WDEV98")))
        Db.Rows("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName) VALUES (6099, 'W Vendor 6099')")
        ' W99 has no Layouts row, and both combined savers answer "Transaction Error".
        Assert.Equal("Transaction Error", Post("Save_CWeekly", SaveFields(6099, "W99" & entry, day, "WDEV99")))
        Assert.Equal("Transaction Error", Post("Save_CMonthly", SaveFields(6099, "W99" & entry, day, "WDEV99")))
        ' Neither refusal leaves a receipt for either vendor.
        Assert.Equal(0, CInt(Db.Value("SELECT COUNT(*) FROM AccountReceipts WHERE arc_num_VendorId IN (6998, 6099)")))
    End Sub

    ''' <summary>
    ''' Inserts WType's row, then sets every named column to the amount in one UPDATE with a single
    ''' parameter; the table and prefix are pasted into the SQL, and only the constructor's
    ''' constants are passed.
    ''' </summary>
    Private Shared Sub SetCharges(table As String, prefix As String, names As IEnumerable(Of String), amount As Decimal)
        Db.Rows("INSERT INTO " & table & " (" & prefix & "_txt_BoothType) VALUES ('WType')")
        Db.Rows("UPDATE " & table & " SET " & String.Join(", ", names.Select(Function(n) prefix & "_cur_" & n & "Charge = @a")) &
                " WHERE " & prefix & "_txt_BoothType = 'WType'", "@a", amount)
    End Sub

    ' "MM/dd/yyyy-MM/dd/yyyy" of the market week n weeks from this one (weeks end on Saturday).
    Private Shared Function Week(n As Integer) As String
        ' Since Sunday is 1, subtracting Weekday − 1 steps back to this week's Sunday (on a
        ' Wednesday, 4, that is today − 3), then 7 days per week n; the end is six days later, a
        ' Saturday.
        Dim start = Date.Today.AddDays(1 - Weekday(Date.Today) + 7 * n)
        Return start.ToString("MM/dd/yyyy", En) & "-" & start.AddDays(6).ToString("MM/dd/yyyy", En)
    End Function

    ' The first month offered: this one until its 4th, then the next.
    Private Shared Function FirstMonth() As String
        Dim first = New Date(Date.Today.Year, Date.Today.Month, 1)
        ' On the 4th, first + 3 equals today rather than coming before it, so the current month is
        ' kept; from the 5th on, the next month is returned.
        Return If(first.AddDays(3) < Date.Today, first.AddMonths(1), first).ToString("MMMM yyyy", En)
    End Function

    Private Shared Function FirstDay(month As String) As Date
        ' Turns the "MMMM yyyy" text that FirstMonth and Periods use back into the 1st of that
        ' month.
        Return Date.ParseExact(month, "MMMM yyyy", En)
    End Function

    ' The month's dates from today on that fall on today's weekday.
    Private Shared Function MarketDays(month As String) As Date()
        Dim first = FirstDay(month)
        ' Walks every day of the month; in a month already under way, days before today drop out,
        ' and the result is empty if no matching day is left.
        Return Enumerable.Range(0, Date.DaysInMonth(first.Year, first.Month)).Select(Function(n) first.AddDays(n)) _
            .Where(Function(d) d.DayOfWeek = Date.Today.DayOfWeek AndAlso d >= Date.Today).ToArray()
    End Function

    ' The month's first and last day; the first written short, as the app may send it.
    Private Shared Function MonthDates(month As String) As String
        Dim first = FirstDay(month)
        ' The first day plus one month minus one day gives the last day; for example, June gives
        ' "6/1/yyyy-06/30/yyyy".
        Return first.ToString("M/d/yyyy", En) & "-" & first.AddMonths(1).AddDays(-1).ToString("MM/dd/yyyy", En)
    End Function

    Private Shared Function Periods(rentalType As String, day As Date) As String
        ' The transaction date is sent as MM/dd/yyyy.
        Return Post("LoadEndPeroid", "strRentaltype", rentalType, "Loc_TransDate", day.ToString("MM/dd/yyyy", En))
    End Function

    Private Shared Function ListText(method As String, start As String, last As String, days As String, booth As String, Optional notIn As String = "") As String
        ' DayOfWeek numbers Sunday as 0, so adding 1 gives Weekday's codes; for example,
        ' "MONDAY|TUESDAY" becomes "2,3".
        Dim codes = String.Join(",", days.Split("|"c).Select(Function(d) CInt([Enum].Parse(GetType(DayOfWeek), d, True)) + 1))
        ' Every listing is limited to part WPart.
        Return Post(method, "cboRentalStartPeriod", start, "cboRentalEndPeriod", last, "strSelectedMarketDayCodes", codes,
                    "strSelectedMarketDays", days, "BoothNumber", booth, "PartName", "WPart", "BoothNotIn", notIn)
    End Function

    ' "booth price" of each booth listed.
    Private Shared Function List(method As String, start As String, last As String, days As String, booth As String) As String()
        ' Entries are split on ";" and fields on ":", taking field 0 (the booth) and field 2 (the
        ' price); "No Spaces Available" has no field 2, which is why those answers are read
        ' through ListText.
        Return ListText(method, start, last, days, booth).Split(";"c).Select(Function(entry) entry.Split(":"c)) _
            .Select(Function(f) f(0).Trim() & " " & f(2).Trim()).ToArray()
    End Function

    ' Books through the web method as the app does and returns the receipt id it answers.
    Private Shared Function Save(method As String, vendorId As Integer, bookingList As String, days As String, device As String) As Integer
        ' The vendor row is inserted first, since the savers refuse unknown vendors.
        Db.Rows("INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName) VALUES (@v, @n)", "@v", vendorId, "@n", "W Vendor " & vendorId)
        Dim answer = Post(method, SaveFields(vendorId, bookingList, days, device))
        ' Any answer that is not all digits, such as an error message, fails the test here.
        Assert.Matches("^[0-9]+$", answer)
        Return CInt(answer)
    End Function

    Private Shared Function SaveFields(vendorId As Integer, bookingList As String, days As String, device As String) As String()
        ' The fourth colon field of the booking list is the period; its two dates are sent as
        ' RentalDate joined by "ü".
        Dim dates = bookingList.Split(":"c)(3).Split("-"c)
        ' Name and value pairs; the item fields stay blank, so nothing else is sold unless a
        ' caller fills them in, as the monthly test does.
        Return {"VendorId", vendorId.ToString(), "VendorName", "W Vendor " & vendorId, "RentalDate", dates(0) & "ü" & dates(1), "PCName", device,
                "UserId", "1", "BoothNumber", bookingList.Split(":"c)(0), "BoothCharge", bookingList.Split(":"c)(2), "RentalChargeId", "",
                "Quantity", "", "ItemCharge", "", "ModeOfPayment", "1", "ChequeNumber", "", "Reference", "", "BookingList", bookingList,
                "hidSelectedMarketDays", days, "StrQORBoothNo", "", "CCTransactionType", ""}
    End Function

    ' All values of the rows, row after row, as text.
    Private Shared Function Row(sql As String, receipt As Integer) As String()
        ' Flattens every row into one array, so a two-row result compares against a single
        ' expected list, as in the combined-weekly check.
        Return Db.Rows(sql, "@r", receipt).AsEnumerable().SelectMany(Function(r) r.ItemArray.Select(Function(v) Text(v))).ToArray()
    End Function

    Private Shared Function Text(value As Object) As String
        If TypeOf value Is Date Then Return Stamp(CDate(value))
        If TypeOf value Is Decimal Then Return CDec(value).ToString("0.0000", En)
        Return Convert.ToString(value, En)
    End Function

    Private Shared Function Stamp(day As Date) As String
        Return day.ToString("yyyy-MM-dd", En)
    End Function

    Private Shared Function BoothStatus(day As Date) As String
        ' Booth status is asked per date and for WPart's id, set by the constructor.
        Return Post("Booth_Status", "RentalDate", day.ToString("MM/dd/yyyy", En), "PartId", partId.ToString())
    End Function
End Class
