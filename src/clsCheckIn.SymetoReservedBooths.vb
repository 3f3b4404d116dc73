Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.HttpContext
Imports System.Text


Partial Public Class clsCheckIn

    ''' <summary>
    ''' Checks a vendor in on today's reserved booths that are not checked in yet and reports
    ''' whether every insert went through. It reads the Sysparms settings first. It then builds a
    ''' UNION ALL query with up to three parts: weekly reserved bookings, booth rental dates on
    ''' reserved-only receipts, and, when spm_num_MaxReservedMonths is above zero, monthly reserved
    ''' bookings. Each row returned becomes one VendorCheckIn insert on a connection the method
    ''' opens itself. Symeto_CheckInVendor calls it after the rental check-ins and passes the
    ''' receipt number it got, which is empty when nothing was paid.
    ''' </summary>
    Private Shared Function SymetoCheckInReservedBooths(ByVal SearchValue As Integer, ByVal BoothExcluded As String, ByVal DeviceId As String, ByVal strActRcptID As String) As Boolean
        Dim connection As New SqlConnection(_connStr)
        ' ---------------------------------------------------
        ' Checks the vendor in on all of today's reserved
        ' booths that are not checked in yet.
        ' ---------------------------------------------------
        Dim MyDB As New clsDBFunctions
        Dim MyDataSet As New DataSet
        Dim MyCommand As New SqlCommand

        Dim rowCount As Integer = 0

        Dim SQL As New StringBuilder
        Dim SQL2 As New StringBuilder

        Dim strCheckdate As String
        Dim strWeekDate As String
        Dim strFormat As String = "MM/dd/yyyy"
        Dim intWeek As Integer
        Dim intWeekEnd As Integer
        Dim BlnCarriedOnCurrMon As Boolean
        Dim BlnCarriedOnNextMon As Boolean
        Dim AdvMonths As Integer
        Dim intRecords As Integer

        Dim strSQL As String = String.Empty
        Dim dsSysparms As New DataSet
        Dim intMaxRsvdWeeks As Integer

        Dim strMonth As String = String.Empty
        Dim strMonthAbbr As String = Today.ToString("MMM")
        Dim strDayAbbr As String = Today.ToString("ddd")
        Dim strServed As String = String.Empty
        Dim strCurrentMonth As String = String.Empty
        Dim strCurrentMonth2 As String = String.Empty
        Dim strBoothNumber As String = String.Empty
        Dim strRentalType As String = String.Empty



        strSQL = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths, " & _
               " spm_num_MaxBookingWeeks,spm_num_WeekEndDay FROM Sysparms"

        MyDB.SQLQuery = strSQL
        MyCommand.CommandText = strSQL
        MyDB.GetDataSet(dsSysparms, MyCommand)

        ' With no Sysparms row every setting stays 0 or False, so the weekly window is empty and
        ' the monthly part is skipped. Items are read by position, so the indexes must follow the
        ' SELECT column order.
        If dsSysparms.Tables(0).Rows.Count > 0 Then

            strMonth = IIf(dsSysparms.Tables(0).Rows(0).Item(2), CStr(1) & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(3), CStr(2) & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(4), CStr(3) & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(5), CStr(4) & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(6), CStr(5) & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(7), CStr(6) & ",", "") & IIf(dsSysparms.Tables(0).Rows(0).Item(8), 7, "")
            ' An empty (NULL) value becomes 0 so the arithmetic and comparisons below still work.
            If dsSysparms.Tables(0).Rows(0).Item(9).ToString = "" Then
                intMaxRsvdWeeks = 0
            Else
                intMaxRsvdWeeks = dsSysparms.Tables(0).Rows(0).Item(9)
            End If

            If dsSysparms.Tables(0).Rows(0).Item(10).ToString = "" Then
                AdvMonths = 0
            Else
                AdvMonths = dsSysparms.Tables(0).Rows(0).Item(10)
            End If

            If dsSysparms.Tables(0).Rows(0).Item(11).ToString = "" Then
                intRecords = 0
            Else
                intRecords = dsSysparms.Tables(0).Rows(0).Item(11)
            End If

            If dsSysparms.Tables(0).Rows(0).Item(12).ToString = "" Then
                intWeekEnd = 0
            Else
                intWeekEnd = dsSysparms.Tables(0).Rows(0).Item(12)
            End If

            ' Column 1 is spm_bln_MonthlyBookingEndDate. It picks strCurrentMonth, which bounds
            ' the monthly searches for other bookings.
            If dsSysparms.Tables(0).Rows(0).Item(1).ToString = "" Then
                BlnCarriedOnNextMon = False
            Else
                BlnCarriedOnNextMon = dsSysparms.Tables(0).Rows(0).Item(1)
            End If


            ' Column 0 is spm_bln_CombMonthBookingEndDate. It picks strCurrentMonth2, which is
            ' used only against CombinedMonthlyRentals.
            If dsSysparms.Tables(0).Rows(0).Item(0).ToString = "" Then
                BlnCarriedOnCurrMon = False
            Else
                BlnCarriedOnCurrMon = dsSysparms.Tables(0).Rows(0).Item(0)
            End If


        End If
        ' The settings have already been copied into locals, so emptying the dataset loses
        ' nothing.
        dsSysparms.Clear()


        Dim strMarketID As String
        strMarketID = clsGeneral.FetchMarketID()

        Try
            ' Today's date with no time, as mm/dd/yyyy text. It is spliced into the SQL as a
            ' literal in many date comparisons.
            strCheckdate = Date.Now.Date.ToString("MM/dd/yyyy")
            ' Start of the current week. The week starts on Monday when spm_num_WeekEndDay is 1
            ' and on Sunday otherwise. For example, on a Wednesday with a Monday start, Weekday
            ' returns 3, so 2 days are subtracted.
            strWeekDate = DateAdd(DateInterval.Day, (-Weekday(DateTime.Now, CInt(IIf(intWeekEnd = 1, FirstDayOfWeek.Monday, FirstDayOfWeek.Sunday))) + 1), DateTime.Now).ToString("MM/dd/yyyy")
            ' Sunday-based day number, 1 = Sunday to 7 = Saturday. SQL DatePart(dw) gives the same
            ' numbers only while the session's DATEFIRST is 7. It also picks the full day name for
            ' the mrn_bln_, cmr_bln_ and cwr_bln_ column names.
            intWeek = Weekday(DateTime.Now, FirstDayOfWeek.Sunday)


            Dim CurrentMonth, CurrentWeek As String
            Dim SQLReserved As New StringBuilder
            Dim reservedBooths As New StringBuilder

            SQLReserved.Clear()

            ' Booths on reserved-only receipts that are rented for today. Their status is 'RO' and
            ' the weekly ones are 'R'.
            SQLReserved.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'RO' as BoothStatus   ")
            CurrentMonth = Today.ToString("MMM")
            CurrentWeek = Today.ToString("ddd")
            ' The column name comes from the current culture's month and day abbreviations, for
            ' example wrc_cur_JanMonCharge in English. The query fails if no such column exists.
            SQLReserved.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & CurrentMonth & CurrentWeek & "Charge, '0.00') as RentalCharge ")
            SQLReserved.Append(" ,    0.00 as Charge2")
            SQLReserved.Append(" FROM BoothRentalDates ")

            SQLReserved.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
            SQLReserved.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
            SQLReserved.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
            ' SearchValue is an Integer, so only its digits reach this literal.
            SQLReserved.Append(" WHERE brd_num_VendorId = '" & CStr(SearchValue) & "'")
            SQLReserved.Append(" AND brd_num_DeletionLog = 0 ")

            SQLReserved.Append(" AND brd_bln_Vacation = 0 ")
            SQLReserved.Append(" AND brd_bln_Absentee = 0 ")
            ' Comparing style-101 text ignores the time, so any time on today's date matches.
            SQLReserved.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
            SQLReserved.Append(" and arc_bln_ReservedOnly='True' ")
            ' Booths this vendor already checked in today are left out, so running this again does
            ' not insert them twice.
            SQLReserved.Append(" and BoothRentalDates.brd_txt_BoothNumber not in " & "(select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCheckdate & "') ")


            ' The reserved-only query is copied so it can serve both as a NOT IN subquery in the
            ' weekly part and as its own UNION branch.
            reservedBooths.Append(SQLReserved)

            ' The outer select fixes the weekly part at six columns, with charges as 0.00. Every
            ' UNION ALL branch must return the same number of columns in the same order.
            SQL.Append(" Select brd_txt_BoothNumber,brd_txt_BoothType,ren_txt_Description,BoothStatus,0.00 as RentalCharge,0.00 as Charge2 from ( ")

            'Check for WEEKLY Reserved Booths
            SQL.Append(" SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, wrn_txt_BoothType AS brd_txt_BoothType,'Weekly' as ren_txt_Description,'R' as BoothStatus ")

            ' Products is joined through the WHERE clause further down (prd_seq_ProductId =
            ' wrn_num_ProductId).
            SQL.Append(" FROM Products,WeeklyRentals AS ResW WHERE  wrn_num_VendorId  =  '" & CStr(SearchValue) & "' AND wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")

            ' Check-ins flagged as other items do not block a weekly booth here.
            SQL.Append(" VendorCheckIn WHERE vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCheckdate & "' AND vci_bln_OtherItem='False') ")


            ' The booking must still be reserved, and today must not be its recorded absent day.
            SQL.Append(" AND  Products.prd_seq_ProductId = wrn_num_ProductId AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" & strCheckdate & "' ")

            ' A booking counts while its week start is before this week's start and that start
            ' plus 7 × spm_num_MaxReservedWeeks days reaches this week's start. For example, 3
            ' weeks gives a 21-day window, and 0 weeks gives no weekly rows. Only bookings on
            ' today's weekday count.
            SQL.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & strWeekDate & "' AND DateAdd(d," & 7 * intMaxRsvdWeeks & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & strWeekDate & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" & Weekday(CDate(strCheckdate), FirstDayOfWeek.Sunday) & "' ")


            ' A booth on hold for today and not rented is left out.
            SQL.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & strCheckdate & "' ")
            ' Drops a booth that has a combined monthly rental from the month after the booking
            ' whose start-to-end range includes today. A BETWEEN with the same value at both ends
            ' is an equality test.
            SQL.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
            SQL.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
            SQL.Append(" AND cmr_txt_RentalYearMonth <= '" & DateTime.Now.ToString("yyyyMM") & "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & strCheckdate & "' AND '" & strCheckdate & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & strCheckdate & "' AND '" & strCheckdate & "') OR (cmr_dtm_RentalStartdate<='" & strCheckdate & "' AND cmr_dtm_RentalEnddate>='" & strCheckdate & "'))) ")
            ' Drops a booth with a later weekly booking on the same weekday whose week starts no
            ' later than this week.
            SQL.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
            SQL.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & strWeekDate & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
            ' Drops a booth with a later combined weekly rental that has today's day flag set and
            ' starts no later than this week.
            SQL.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
            SQL.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(CDate(strCheckdate), FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & strWeekDate & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
            ' Drops a booth with a monthly rental that has today's day flag set and covers today.
            SQL.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" & DateTime.Now.ToString("yyyyMM") & "' AND ")
            SQL.Append(" mrn_bln_" & WeekdayName(Weekday(CDate(strCheckdate), FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & strCheckdate & "' AND '" & strCheckdate & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & strCheckdate & "' AND '" & strCheckdate & "') OR  ")
            ' Drops a booth with a daily rental for today that falls on the booking's weekday.
            SQL.Append(" (mrn_dtm_RentalStartdate<='" & strCheckdate & "' AND mrn_dtm_RentalEnddate>='" & strCheckdate & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
            SQL.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" & strCheckdate & "' AND drn_num_DeletionLog = 0)  ")


            ' This check has no other-item filter, so any check-in of the booth today by this
            ' vendor excludes it.
            SQL.Append(" and wrn_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCheckdate & "') ")

            ' UNION ALL keeps duplicates. Dropping booths that the reserved-only branch already
            ' returns keeps each booth in only one branch.
            SQL.Append(" and wrn_txt_BoothNumber not in (SELECT brd_txt_BoothNumber from (")
            SQL.Append(reservedBooths)
            SQL.Append(")as x)")

            ' Grouping collapses the repeated rows a booth can get from the joins into one row per
            ' booth and type.
            SQL.Append(" GROUP BY wrn_txt_BoothNumber,wrn_txt_BoothType, wrn_txt_BoothType")
            ' The inner join drops weekly bookings whose booth type has no WeeklyRentalCharges
            ' row.
            SQL.Append(" ) as ResX inner join WeeklyRentalCharges on wrc_txt_BoothType=ResX.brd_txt_BoothType")

            SQL.Append(" UNION all ")
            SQL.Append(SQLReserved)

            'Check for MONTHLY Reserved Booths
            Dim MonthSql As New StringBuilder

            ' Monthly bookings are added only when spm_num_MaxReservedMonths is above zero.
            ' Otherwise MonthSql stays empty and appending it adds nothing.
            If AdvMonths > 0 Then

                ' The first six characters of yyyyMMdd are yyyyMM. This form compares correctly as
                ' text against the rental year-month columns.
                strCurrentMonth = Left(ApplicableRentalMonth(CDate(strCheckdate), BlnCarriedOnNextMon).ToString("yyyyMMdd"), 6)

                strCurrentMonth2 = Left(ApplicableRentalMonth(CDate(strCheckdate), BlnCarriedOnCurrMon).ToString("yyyyMMdd"), 6)

                ' In a UNION the column names come from the first branch, so the BoothType alias
                ' here has no effect on the result.
                MonthSql.Append(" UNION ALL SELECT distinct mrn_txt_BoothNumber AS brd_txt_BoothNumber, mrn_txt_BoothType AS BoothType, 'Monthly' as ren_txt_Description,'R' AS BoothStatus,0.00 as RentalCharge,0.00 as Charge2 ")
                MonthSql.Append(" FROM MonthlyRentals AS ResM INNER JOIN MonthlyRentalCharges ON mrc_txt_BoothType = mrn_txt_BoothType  WHERE ")
                MonthSql.Append(" mrn_num_VendorId = '" & SearchValue & "' ")

                MonthSql.Append(" AND mrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM VendorCheckIn WHERE vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCheckdate & "' AND vci_bln_OtherItem='False' ) ")

                MonthSql.Append(" AND mrn_bln_BoothReserved='True' AND mrn_dtm_AbsentDay <> '" & strCheckdate & "'")

                MonthSql.Append(" and mrn_bln_Deleted='False' ")

                ' The reserved month must be earlier than the applicable month.
                MonthSql.Append(" AND mrn_txt_RentalYearMonth<'" & strCurrentMonth & "' ")

                ' WeekdayName gives today's full day name in the current culture, for example
                ' mrn_bln_Monday. It selects the day column that must be set.
                MonthSql.Append(" AND mrn_bln_Deleted='False' AND mrn_bln_" & WeekdayName(intWeek, False, FirstDayOfWeek.Sunday) & " = 'True' ")
                ' dateadd adds spm_num_MaxReservedMonths to the first day of the rental month.
                ' Style 121 cut to 7 characters gives yyyy-mm, and removing the dash gives yyyyMM.
                ' For example, month 11 plus 2 gives month 1 of the next year. The reservation
                ' still counts while that month is not earlier than the applicable month.
                MonthSql.Append(" AND replace(convert(varchar(7),dateadd(m," & AdvMonths & " ,mrn_txt_RentalYearMonth+'01'),121),'-','') >='" & strCurrentMonth & "'")
                ' A booth on hold for today and not rented is left out.
                MonthSql.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & strCheckdate & "' AND ohs_txt_BoothNumber=ResM.mrn_txt_BoothNumber)")
                ' Each NOT IN that follows drops a booth that has another booking on today's
                ' weekday between the end of the reserved period and the applicable month. The
                ' kinds checked are combined monthly, weekly, combined weekly, monthly and daily.
                MonthSql.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                MonthSql.Append(" ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE cmr_txt_BoothNumber = ResM.mrn_txt_BoothNumber ")
                MonthSql.Append(" AND cmr_bln_" & WeekdayName(intWeek, False, FirstDayOfWeek.Sunday) & " = 'True' AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(m," & AdvMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                MonthSql.Append(" AND cmr_txt_RentalYearMonth <='" & strCurrentMonth2 & "' AND cmr_bln_Deleted='False')")


                MonthSql.Append("AND ResM.mrn_txt_BoothNumber NOT IN ")
                MonthSql.Append("(SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND wrn_num_DeletionLog = 0")
                MonthSql.Append(" AND dbo.GetDatetoYM(wrn_dtm_RentalWeekday, 'm', 0)  >= replace(convert(varchar(7),dateadd(m," & AdvMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','')")
                MonthSql.Append(" AND dbo.GetDatetoYM(wrn_dtm_RentalWeekday, 'm', 0)  <='" & strCurrentMonth & "'")
                MonthSql.Append("AND DatePart(dw,wrn_dtm_RentalWeekDay) = " & intWeek & " )")

                MonthSql.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                MonthSql.Append(" (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND cwr_bln_Deleted='False'")
                MonthSql.Append(" AND dbo.GetDatetoYM(cwr_dtm_RentalWeekDay, 'd', 0)  >= replace(convert(varchar(7),dateadd(m," & AdvMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                MonthSql.Append(" AND dbo.GetDatetoYM(cwr_dtm_RentalWeekDay, 'd', 0)  <= '" & strCurrentMonth & "'")
                MonthSql.Append(" AND cwr_bln_" & WeekdayName(intWeek, False, FirstDayOfWeek.Sunday) & " = 'True' )")


                MonthSql.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                MonthSql.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND mrn_bln_Deleted='False'")
                MonthSql.Append(" AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(m," & AdvMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                MonthSql.Append(" AND mrn_txt_RentalYearMonth <='" & strCurrentMonth & "'")
                MonthSql.Append(" AND mrn_bln_" & WeekdayName(intWeek, False, FirstDayOfWeek.Sunday) & " = 'True' ) ")

                MonthSql.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                MonthSql.Append(" (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND drn_num_DeletionLog = 0 AND DatePart(dw,drn_dtm_Rentalday)=" & intWeek & "")
                MonthSql.Append(" AND dbo.GetDatetoYM(drn_dtm_RentalDay, 'm', 0) >= replace(convert(varchar(7),dateadd(m," & AdvMonths & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                MonthSql.Append(" AND dbo.GetDatetoYM(drn_dtm_RentalDay, 'm', 0) <='" & strCurrentMonth & "' AND drn_num_DeletionLog = 0 )")


                ' The GROUP BY includes the charge column, whose name is built from the same
                ' culture abbreviations as the reserved-only branch. Together with DISTINCT, this
                ' removes repeats from the charges join.
                MonthSql.Append(" GROUP BY mrn_txt_BoothNumber, mrn_num_VendorId, mrn_txt_BoothType, mrn_dtm_RentalStartDate,mrn_num_category,mrc_cur_" & _
                                    strMonthAbbr & strDayAbbr & "Charge")

            End If

            SQL.Append(MonthSql)

            ' One timestamp is taken for all inserts, so every booth checked in by this call gets
            ' the same check-in time.
            Dim d As DateTime = Now

            SQL2.Append("Select * from (")
            SQL2.Append(SQL)
            SQL2.Append(") as x")
            If Len(BoothExcluded) > 0 Then
                SQL2.Append(" where brd_txt_BoothNumber not in (" & BoothExcluded & ")")
            End If

            MyDB.SQLQuery = SQL2.ToString
            MyCommand.CommandText = SQL.ToString

            MyDB.GetDataSet(MyDataSet, MyCommand)


            If connection.State = ConnectionState.Open Then
                connection.Close()
            End If
            ' The inserts run on this connection. MyCommand is reused and now bound to it.
            connection.Open()
            MyCommand.Connection = connection

            Try
                ' With no rows nothing is inserted and the method still returns True.
                If MyDataSet.Tables(0).Rows.Count > 0 Then

                    For rowCount = 0 To MyDataSet.Tables(0).Rows.Count - 1

                        ' Column 0 is the booth number and column 2 is the rental description, the
                        ' same positions in every UNION branch.
                        strBoothNumber = MyDataSet.Tables(0).Rows(rowCount).Item(0).ToString

                        strRentalType = MyDataSet.Tables(0).Rows(rowCount).Item(2).ToString
                        ' Weekly and monthly bookings are stored as W and M. Reserved-only rows
                        ' keep their RentalType description unchanged.
                        If strRentalType.Equals("Weekly") Then
                            strRentalType = "W"
                        ElseIf strRentalType.Equals("Monthly") Then
                            strRentalType = "M"
                        End If

                        ' The caller passes an empty receipt number when nothing was paid. It is
                        ' stored as "0" instead.
                        If strActRcptID = "" Then
                            strActRcptID = "0"
                        End If

                        ' The query text is no longer needed, so the builder is reused for the
                        ' insert statement.
                        SQL.Clear()

                        SQL.Append(" INSERT INTO VendorCheckIN ")
                        SQL.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                        SQL.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName,vci_int_ReceiptID) ")
                        SQL.Append(" VALUES ")
                        SQL.Append(" (@VendorId, @CheckInDate, ")
                        SQL.Append(" @BoothNumber, @RentalTypeInitial, @PCName, @ReceiptID) ")

                        MyCommand.CommandText = SQL.ToString
                        MyCommand.CommandType = CommandType.Text

                        MyCommand.Parameters.AddWithValue("@VendorId", SearchValue)
                        MyCommand.Parameters.AddWithValue("@CheckInDate", d)
                        MyCommand.Parameters.AddWithValue("@BoothNumber", strBoothNumber)
                        MyCommand.Parameters.AddWithValue("@RentalTypeInitial", strRentalType)
                        MyCommand.Parameters.AddWithValue("@PCName", DeviceId)
                        MyCommand.Parameters.AddWithValue("@ReceiptID", strActRcptID)

                        MyCommand.ExecuteNonQuery()
                        ' Parameters are cleared after each insert so the next row can add the
                        ' same names again. There is no transaction, so rows inserted before a
                        ' failure stay.
                        MyCommand.Parameters.Clear()


                    Next rowCount
                End If
                Return True
            Catch ex As Exception
                ' A failure while inserting returns False. Finally still closes the connection.
                Return False
            Finally
                connection.Close()
            End Try
        Catch ex As Exception
            ' Errors while building or running the lookup query land here and return False.
            Return False
        End Try
        Return SymetoCheckInReservedBooths
    End Function

End Class
