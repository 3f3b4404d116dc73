' Builds a semicolon-separated list of vendors who still have to check in today, and uses the
' given text as a vendor-name prefix filter. The function first reads the Sysparms row for the
' week-start setting, reservation lengths and booking-end flags. It then assembles one large UNION
' ALL query from four branches: placed booth rentals for today, reserved-only booth rentals,
' reserved monthly rentals (only when the monthly reservation length is above zero) and reserved
' weekly rentals still inside their reservation window. Each branch leaves out booths already
' checked in today. The rows are written out as colon-separated entries, with a charge added in
' three markets, or "No Vendor" when the query finds nothing or throws.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Collections.Specialized
Imports System.Configuration


''' <summary>
''' clsCheckIn class is for CheckIn functionalities
''' </summary>
Partial Public Class clsCheckIn

#Region "Functions"
    ''' <summary>
    ''' Function is used to Fetch information of Rental Vendor
    ''' </summary>
    ''' <param name="VendorName">Holds Vendor Name</param>
    ''' <returns>
    ''' Returns record in string format
    ''' </returns>
    Public Shared Function GetVendorListForCheckIn_Symeto(ByVal VendorName As String, ByVal OrderingStatus As String) As String
        ' Accumulates the returned text; each vendor row adds one entry ending in a semicolon.
        Dim lstgetVendorList As String = String.Empty
        Dim results As NameValueCollection
        results = ConfigurationManager.AppSettings
        Dim strSQLString As String = String.Empty
        Dim db As New clsDBFunctions
        Dim ds As New DataSet
        Dim oCmd As New SqlCommand
        Dim oSB As New StringBuilder
        Dim strWeekDay, strRentalMonth, strBoothNumber, strRentalDate, strVendorID, strVendorName, strBoothType, strCharge As String
        Dim bSunday, bMonday, bTuesday, bWednesday, bThursday, bFriday As Boolean
        Dim bSaturday As Boolean
        Dim strFormat As String
        Dim strTomorrowWday As String = String.Empty
        Dim dtmTomorrowMonth As Date
        strRentalDate = String.Empty
        strWeekDay = String.Empty
        strCharge = String.Empty
        strFormat = "MM/dd/yyyy"
        Dim strWeekendDay As String = String.Empty
        Dim dtsWeekedDay As New DataSet
        Dim strWeekEndDays As String = String.Empty
        ' Today's month and weekday abbreviations, e.g. "Mar" and "Wed" under an English culture,
        ' are joined into the mrc_cur_ charge column name used in the monthly GROUP BY.
        strRentalMonth = Today.ToString("MMM")
        strWeekDay = Today.ToString("ddd")
        Dim strStartDate As String = String.Empty
        Dim intMonthlyEndDays As Integer
        Dim intReservableWeeks, intMonthly_bef_Days As Integer
        Dim bMonthlyBookingEndDate As Boolean
        Dim bCombMonthlyBookingEndDate As Boolean
        Dim intWeekEndday As Integer
        ' The column order fixes the item indexes read below: 0 and 1 are the booking-end flags, 2
        ' to 8 are the Sunday to Saturday flags, and 9 to 12 are the numeric settings. Only the
        ' first row is read.
        strSQLString = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths, " & _
        " spm_num_MaxBookingWeeks,spm_num_WeekEndDay FROM Sysparms"

        db.SQLQuery = strSQLString

        oCmd.CommandText = strSQLString
        db.GetDataSet(dtsWeekedDay, oCmd)

        ' When Sysparms has no row, every setting keeps its default of 0 or False, which later
        ' skips the monthly branch and empties the weekly window.
        If dtsWeekedDay.Tables(0).Rows.Count > 0 Then
            ' Lists the day numbers 1 (Sunday) to 7 (Saturday) whose flag is set, e.g. Monday and
            ' Saturday give "2,7", while Monday alone gives "2," with a trailing comma.
            strWeekendDay = IIf(CBool(dtsWeekedDay.Tables(0).Rows(0).Item(2)) = True, CStr(1) & ",", "") & IIf(CBool(dtsWeekedDay.Tables(0).Rows(0).Item(3)) = True, CStr(2) & ",", "") & IIf(CBool(dtsWeekedDay.Tables(0).Rows(0).Item(4)) = True, CStr(3) & ",", "") & IIf(CBool(dtsWeekedDay.Tables(0).Rows(0).Item(5)) = True, CStr(4) & ",", "") & IIf(CBool(dtsWeekedDay.Tables(0).Rows(0).Item(6)) = True, CStr(5) & ",", "") & IIf(CBool(dtsWeekedDay.Tables(0).Rows(0).Item(7)) = True, CStr(6) & ",", "") & IIf(CBool(dtsWeekedDay.Tables(0).Rows(0).Item(8)) = True, 7, "")
            ' A DBNull value gives an empty ToString, so an unset column becomes 0 instead of
            ' making CInt throw; the same pattern repeats for the following settings.
            If dtsWeekedDay.Tables(0).Rows(0).Item(9).ToString = "" Then
                intReservableWeeks = 0
            Else
                ' Item 9 sets how many weeks a weekly reservation stays listed; it feeds the 7 ×
                ' weeks window in the weekly branch.
                intReservableWeeks = CInt(dtsWeekedDay.Tables(0).Rows(0).Item(9))
            End If
            If dtsWeekedDay.Tables(0).Rows(0).Item(10).ToString = "" Then
                intMonthlyEndDays = 0
            Else
                ' Item 10 becomes intMonthlyEndDays, which is both the switch for the monthly
                ' branch and the number of months added to each monthly rental month.
                intMonthlyEndDays = CInt(dtsWeekedDay.Tables(0).Rows(0).Item(10))
            End If
            If dtsWeekedDay.Tables(0).Rows(0).Item(11).ToString = "" Then
                intMonthly_bef_Days = 0
            Else
                intMonthly_bef_Days = CInt(dtsWeekedDay.Tables(0).Rows(0).Item(11))
            End If
            If dtsWeekedDay.Tables(0).Rows(0).Item(12).ToString = "" Then
                intWeekEndday = 0
            Else
                ' Item 12 chooses the first day of the week for the current week start: 1 means
                ' Monday, and any other value means Sunday.
                intWeekEndday = CInt(dtsWeekedDay.Tables(0).Rows(0).Item(12))
            End If

            ' Empty flags count as False; the two flags are passed to ApplicableRentalMonth to get
            ' the two cut-off months.
            If dtsWeekedDay.Tables(0).Rows(0).Item(1).ToString = "" Then
                bMonthlyBookingEndDate = False
            Else
                bMonthlyBookingEndDate = CBool(dtsWeekedDay.Tables(0).Rows(0).Item(1))
            End If
            If dtsWeekedDay.Tables(0).Rows(0).Item(0).ToString = "" Then
                bCombMonthlyBookingEndDate = False
            Else
                bCombMonthlyBookingEndDate = CBool(dtsWeekedDay.Tables(0).Rows(0).Item(0))
            End If

        End If
        ' The settings are already copied into locals, so the rows can be dropped.
        dtsWeekedDay.Clear()
        Try
            Dim strMarketID, strCurrentDate As String
            Dim strMonth, strWeekDays As String
            ' The market ID decides whether charge columns are queried and whether charges are
            ' written into the result.
            strMarketID = clsGeneral.FetchMarketID()
            Dim dtm As Date
            dtm = Date.Now.Date
            strCurrentDate = dtm.ToString("MM/dd/yyyy")
            ' Steps back to the first day of the current week, e.g. on a Wednesday Weekday returns
            ' 4 with Sunday first, and -4+1 = -3 days gives Sunday; with Monday first it returns
            ' 3, giving Monday.
            dtmTomorrowMonth = DateAdd(DateInterval.Day, -Weekday(DateTime.Now, IIf(intWeekEndday = 1, FirstDayOfWeek.Monday, FirstDayOfWeek.Sunday)) + 1, Date.Now)
            strTomorrowWday = dtmTomorrowMonth.ToString("MM/dd/yyyy")
            ' Today's weekday with Sunday as 1, used in DatePart(dw, ...) comparisons and, through
            ' WeekdayName, to pick day columns such as mrn_bln_Wednesday.
            Dim iCurrentWDay As Integer = Weekday(DateTime.Now, FirstDayOfWeek.Sunday)

            Dim sbRez As New StringBuilder
            Dim sbRez1 As New StringBuilder
            Dim sbRez2 As New StringBuilder
            Dim sb As New StringBuilder
            sbRez.Clear()
            ' This branch selects reserved-only booth rentals for today, with charges fixed at
            ' 0.00 and status 'RO'. Its six columns must line up with every other branch of the
            ' UNION ALL.
            sbRez.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber ,brd_num_VendorId AS VendorID,ven_txt_VendorName   ")
            strMonth = Today.ToString("MMM")
            strWeekDays = Today.ToString("ddd")
            sbRez.Append(" ,    0.00 as WeekRentalCharge ")
            sbRez.Append(" ,    0.00 ")
            'Symeto- Reserved vendor-here reserved vendors are fetching only
            sbRez.Append(" ,'RO' as BoothStatus ")
            sbRez.Append(" FROM BoothRentalDates ")
            sbRez.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
            sbRez.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
            sbRez.Append(" INNER JOIN VENDORS ON ven_seq_VendorId=brd_num_VendorId ")
            sbRez.Append(" WHERE brd_num_DeletionLog = 0 ")
            sbRez.Append(" AND brd_bln_Vacation = 0 ")
            sbRez.Append(" AND brd_bln_Absentee = 0 ")
            ' Both sides are formatted as mm/dd/yyyy text, so the time of day on the rental date
            ' is ignored.
            sbRez.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
            sbRez.Append(" and arc_bln_ReservedOnly='True' ")
            ' Converting the check-in through style 101 drops its time, so any check-in made today
            ' removes the booth from the list.
            sbRez.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where  Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCurrentDate & "') ")
            sbRez1.Append(sbRez)
            oSB.Clear()

            'Symeto-Reserved, placed vendors

            oSB.Append(" SELECT  brd_txt_BoothNumber, ven_seq_VendorId, ven_txt_VendorName")
            ' Markets 2, 7 and 12 read today's two charge columns, named from month and weekday,
            ' e.g. awrc_cur_MarWedCharge and wrc_cur_MarWedCharge. Other markets get zero
            ' placeholders so the column count stays the same.
            If strMarketID.Equals("2") Or strMarketID.Equals("7") Or strMarketID.Equals("12") Then
                oSB.Append(" , ISNULL(WeeklyRentalCharges.awrc_cur_" & strMonth & strWeekDays & "Charge, '0.00') as charge1 ")
                oSB.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & strMonth & strWeekDays & "Charge, '0.00') charge2 ")
            Else
                oSB.Append(" , 0.00 as charge1, 0.00 as charge2 ")
            End If
            ' The rental type description is the sixth column; the output loop reads it to choose
            ' which charge to show.
            oSB.Append(" , RentalType.ren_txt_Description ")
            oSB.Append(" FROM Vendors ")
            oSB.Append(" INNER JOIN BoothRentaldates ON ven_seq_VendorId = brd_num_VendorId ")
            ' The charge table is joined only where its columns are selected, so other markets do
            ' not lose booths that have no WeeklyRentalCharges row.
            If strMarketID.Equals("2") Or strMarketID.Equals("7") Or strMarketID.Equals("12") Then
                oSB.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
            End If
            oSB.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
            oSB.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
            ' Single quotes are doubled so the name stays inside the literal. The trailing %
            ' matches names that start with the given text, and an empty name matches every
            ' vendor. The whole list is filtered on the name again below.
            oSB.Append(" WHERE ven_txt_VendorName LIKE '" + Replace(VendorName, "'", "''") & "%' ")
            oSB.Append(" AND brd_num_DeletionLog = 0 ")
            oSB.Append(" AND brd_bln_Absentee = 0 ")
            oSB.Append(" AND brd_bln_Vacation = 0 ")
            ' Comparing the datetime column with the date text matches rental dates stored at
            ' midnight of today.
            oSB.Append(" AND brd_dtm_RentalDate = CONVERT(VARCHAR(10), GETDATE(), 101) ")
            oSB.Append(" AND brd_txt_BoothNumber NOT IN ")
            oSB.Append(" (SELECT vci_txt_boothnumber FROM VendorCheckIn WHERE CONVERT(VARCHAR(10), vci_dtm_CheckInDate, 101) = CONVERT(VARCHAR(10), GETDATE(), 101)) ")
            ' 'False' keeps this branch apart from the reserved-only branch appended next, so a
            ' receipt shows up in only one of the two.
            oSB.Append(" and arc_bln_ReservedOnly='False' ")
            oSB.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where  Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCurrentDate & "') ")
            ' UNION ALL keeps duplicate rows, so each branch has to exclude checked-in booths on
            ' its own.
            oSB.Append(" UNION all ")
            oSB.Append(sbRez)

            'Symeto-Monthly Vendors
            Dim sbTemp As New StringBuilder
            Dim strbeforedate As String = ""
            Dim strCurrentMOnth As String = ""
            Dim dtm1 As Date
            ' When intMonthlyEndDays is 0, sbTemp stays empty and the weekly branch follows the
            ' placed and reserved-only ones directly.
            If intMonthlyEndDays > 0 Then
                dtm1 = ApplicableRentalMonth(strCurrentDate, bMonthlyBookingEndDate)
                ' The first six characters of yyyyMMdd give the yyyyMM form stored in the rental
                ' month columns.
                strbeforedate = Left(dtm1.ToString("yyyyMMdd"), 6)
                dtm1 = ApplicableRentalMonth(strCurrentDate, bCombMonthlyBookingEndDate)
                strCurrentMOnth = Left(dtm1.ToString("yyyyMMdd"), 6)
                ' The leading UNION ALL attaches this branch to the rows already in oSB.
                sbTemp.Append(" UNION ALL SELECT distinct mrn_txt_BoothNumber AS BoothNo,mrn_num_VendorId AS VendorID, ven_txt_VendorName,0.00,0.00 ,'R' AS BoothStatus")
                sbTemp.Append(" FROM MonthlyRentals AS ResM INNER JOIN VENDORS ON VENDORS.ven_seq_VendorId=mrn_num_VendorId INNER JOIN MonthlyRentalCharges ON mrc_txt_BoothType = mrn_txt_BoothType  WHERE ")
                sbTemp.Append("  mrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM VendorCheckIn WHERE  Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCurrentDate & "' AND vci_bln_OtherItem='False' ) ")
                sbTemp.Append(" AND mrn_bln_BoothReserved='True' AND mrn_dtm_AbsentDay <> '" + strCurrentDate + "'")

                sbTemp.Append(" and mrn_bln_Deleted='False' ")
                ' A reserved month counts only while it lies before strbeforedate and the month
                ' plus intMonthlyEndDays reaches it. For rental month 202401 and 2 months, dateadd
                ' gives 2024-03-01, the 7-character style 121 text is 2024-03, and dropping the
                ' dash gives 202403. The row therefore stays while strbeforedate is 202402 or
                ' 202403.
                sbTemp.Append(" AND mrn_txt_RentalYearMonth<'" + strbeforedate + "' ")
                sbTemp.Append(" AND mrn_bln_Deleted='False' AND mrn_bln_" & WeekdayName(iCurrentWDay, False, FirstDayOfWeek.Sunday) & " = 'True' ")
                sbTemp.Append(" AND replace(convert(varchar(7),dateadd(m," & intMonthlyEndDays & " ,mrn_txt_RentalYearMonth+'01'),121),'-','') >='" + strbeforedate + "'")
                ' A booth on hold today that is not yet rented is left out.
                sbTemp.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" + strCurrentDate + "' AND ohs_txt_BoothNumber=ResM.mrn_txt_BoothNumber)")
                ' The next five subqueries drop the reservation once the booth is booked again for
                ' today's weekday, from rental month plus intMonthlyEndDays up to the cut-off
                ' month. The combined monthly check uses strCurrentMOnth as its upper bound, and
                ' the others use strbeforedate.
                sbTemp.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                sbTemp.Append(" ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE cmr_txt_BoothNumber = ResM.mrn_txt_BoothNumber ")
                sbTemp.Append(" AND cmr_bln_" & WeekdayName(iCurrentWDay, False, FirstDayOfWeek.Sunday) & " = 'True' AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(m," & intMonthlyEndDays & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                sbTemp.Append(" AND cmr_txt_RentalYearMonth <='" + strCurrentMOnth + "' AND cmr_bln_Deleted='False')")
                sbTemp.Append("AND ResM.mrn_txt_BoothNumber NOT IN ")
                sbTemp.Append("(SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND wrn_num_DeletionLog = 0")
                sbTemp.Append(" AND dbo.GetDatetoYM(wrn_dtm_RentalWeekday, 'm', 0)  >=replace(convert(varchar(7),dateadd(m," & intMonthlyEndDays & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','')")
                sbTemp.Append(" AND dbo.GetDatetoYM(wrn_dtm_RentalWeekday, 'm', 0)  <='" + strbeforedate + "'")
                sbTemp.Append("AND DatePart(dw,wrn_dtm_RentalWeekDay) = " & CStr(iCurrentWDay) & " )")
                sbTemp.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                sbTemp.Append(" (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND cwr_bln_Deleted='False'")
                sbTemp.Append(" AND dbo.GetDatetoYM(cwr_dtm_RentalWeekDay, 'd', 0)  >= replace(convert(varchar(7),dateadd(m," & intMonthlyEndDays & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                sbTemp.Append(" AND dbo.GetDatetoYM(cwr_dtm_RentalWeekDay, 'd', 0)  <= '" + strbeforedate + "'")

                sbTemp.Append(" AND cwr_bln_" & WeekdayName(iCurrentWDay, False, FirstDayOfWeek.Sunday) & " = 'True' )")
                'get monthly rentals
                sbTemp.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                sbTemp.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND mrn_bln_Deleted='False'")
                sbTemp.Append(" AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(m," & intMonthlyEndDays & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                sbTemp.Append(" AND mrn_txt_RentalYearMonth <='" + strbeforedate + "'")

                sbTemp.Append(" AND mrn_bln_" & WeekdayName(iCurrentWDay, False, FirstDayOfWeek.Sunday) & " = 'True' ) ")
                sbTemp.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                sbTemp.Append(" (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND drn_num_DeletionLog = 0 AND DatePart(dw,drn_dtm_Rentalday)=" & CStr(iCurrentWDay) & "")
                sbTemp.Append(" AND dbo.GetDatetoYM(drn_dtm_RentalDay, 'm', 0) >=replace(convert(varchar(7),dateadd(m," & intMonthlyEndDays & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                sbTemp.Append(" AND dbo.GetDatetoYM(drn_dtm_RentalDay, 'm', 0) <='" + strbeforedate + "' AND drn_num_DeletionLog = 0 )")
                ' Grouping collapses repeated rows. The mrc_cur_ column named from today's month
                ' and weekday must exist in MonthlyRentalCharges for the query to run.
                sbTemp.Append(" GROUP BY mrn_txt_BoothNumber, mrn_num_VendorId, mrn_txt_BoothType, mrn_dtm_RentalStartDate,mrn_num_category,mrc_cur_" & strRentalMonth & strWeekDay & "Charge,ven_txt_VendorName")
            End If
            oSB.Append(sbTemp)
            oSB.Append(" UNION all ")
            'Symeto-Weekly Vendor
            oSB.Append(" Select brd_txt_BoothNumber,VendorID, ven_txt_VendorName,0.00,0.00,BoothStatus from ( ")
            oSB.Append(" SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, wrn_txt_BoothType AS brd_txt_BoothType,'Weekly' as ren_txt_Description,'R' as BoothStatus,wrn_num_VendorId as VendorID ")
            oSB.Append(" FROM WeeklyRentals AS ResW WHERE   wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")
            oSB.Append(" VendorCheckIn WHERE  Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCurrentDate & "' AND vci_bln_OtherItem='False') ")
            oSB.Append(" AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" + strCurrentDate + "' ")
            ' A reservation is listed while the date from the dbo.WEEKDAY expression is before
            ' strTomorrowWday and no more than 7 × intReservableWeeks days earlier. With 2 weeks,
            ' dates 1 to 14 days before strTomorrowWday qualify; with 0 weeks none can. The rental
            ' weekday must also match today's.
            oSB.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & strTomorrowWday & "' AND DateAdd(d," & CStr(7 * intReservableWeeks) & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & strTomorrowWday & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" & CStr(Weekday(CDate(strCurrentDate), FirstDayOfWeek.Sunday)) & "' ")

            oSB.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" + strCurrentDate + "' ")
            ' Later bookings of the same booth drop the reservation. These are combined monthly or
            ' monthly rentals covering today from the week after the reserved day, weekly or
            ' combined weekly rentals from that week up to strTomorrowWday, and a daily rental for
            ' today.
            oSB.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
            oSB.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
            ' BETWEEN with the same date on both ends is an equality test. Together with the third
            ' condition, it matches rentals that start today, end today or span today.
            oSB.Append(" AND cmr_txt_RentalYearMonth <= '" + System.DateTime.Now.ToString("yyyyMM") + "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & strCurrentDate & "' AND '" & strCurrentDate & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & strCurrentDate & "' AND '" & strCurrentDate & "') OR (cmr_dtm_RentalStartdate<='" & strCurrentDate & "' AND cmr_dtm_RentalEnddate>='" & strCurrentDate & "'))) ")
            oSB.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
            oSB.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & strTomorrowWday & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
            oSB.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
            oSB.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(CDate(strCurrentDate), FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & strTomorrowWday & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
            oSB.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" + System.DateTime.Now.ToString("yyyyMM") + "' AND ")
            oSB.Append(" mrn_bln_" & WeekdayName(Weekday(CDate(strCurrentDate), FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & strCurrentDate & "' AND '" & strCurrentDate & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & strCurrentDate & "' AND '" & strCurrentDate & "') OR  ")
            oSB.Append(" (mrn_dtm_RentalStartdate<='" & strCurrentDate & "' AND mrn_dtm_RentalEnddate>='" & strCurrentDate & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
            oSB.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" + strCurrentDate + "' AND drn_num_DeletionLog = 0)  ")
            oSB.Append(" and wrn_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where  Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" + strCurrentDate + "') ")
            'Symeto
            oSB.Append(" and wrn_txt_BoothNumber not in (SELECT brd_txt_BoothNumber from (")
            oSB.Append("SELECT BoothRentalDates.brd_txt_BoothNumber ,brd_num_VendorId AS VendorID  ,0.00   as WeekRentalCharge    ,'RO' as BoothStatus FROM BoothRentalDates")
            oSB.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType")
            oSB.Append(" WHERE brd_num_DeletionLog = 0  AND brd_bln_Vacation = 0  AND brd_bln_Absentee = 0  AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12)")
            oSB.Append(", GETDATE(), 101)  and arc_bln_ReservedOnly='True'  and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where ")
            oSB.Append(" Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strCurrentDate & "') )as x)")
            oSB.Append(" GROUP BY wrn_txt_BoothNumber,wrn_txt_BoothType, wrn_txt_BoothType,wrn_num_VendorId")
            ' The inner join keeps only weekly rentals whose booth type has a WeeklyRentalCharges
            ' row, and the Vendors join supplies the name.
            oSB.Append(" ) as ResX inner join WeeklyRentalCharges on wrc_txt_BoothType=ResX.brd_txt_BoothType")
            oSB.Append(" inner join Vendors on ven_seq_VendorId=Resx.VendorID")
            ' OrderingStatus "0" sorts by booth, "1" by vendor ID, and any other value by vendor
            ' name.
            If OrderingStatus.Equals("0") Then
                sbRez2.Append(" ORDER BY brd_txt_BoothNumber ")
            ElseIf OrderingStatus.Equals("1") Then
                sbRez2.Append(" ORDER BY ven_seq_VendorId ")
            Else
                sbRez2.Append(" ORDER BY ven_txt_VendorName ")
            End If

            ' The union is wrapped so the name filter and sort apply to all branches. The prefix
            ' goes in as the @VendorName parameter with a trailing %, e.g. "Sm" becomes "Sm%".
            sb.Append("Select * from (")
            sb.Append(oSB)
            sb.Append(") As x WHERE ven_txt_VendorName LIKE @VendorName ")
            oCmd.Parameters.AddWithValue("@VendorName", VendorName & "%")
            sb.Append(sbRez2)

            ' db.SQLQuery receives the wrapped, ordered text, while oCmd.CommandText holds the
            ' bare union and oCmd carries the @VendorName parameter.
            db.SQLQuery = sb.ToString()

            oCmd.CommandText = oSB.ToString()
            db.GetDataSet(ds, oCmd)

            ' Zero rows give "No Vendor" rather than an empty string.
            If ds.Tables(0).Rows.Count > 0 Then
                For intCount As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    strBoothNumber = ds.Tables(0).Rows(intCount).Item(0).ToString()
                    strVendorID = ds.Tables(0).Rows(intCount).Item(1).ToString()
                    ' Semicolons are removed from names because they separate entries in the
                    ' result.
                    strVendorName = Replace(ds.Tables(0).Rows(intCount).Item(2).ToString(), ";", "")
                    If strMarketID.Equals("2") Or strMarketID.Equals("7") Or strMarketID.Equals("12") Then
                        ' Item 5 holds the rental type description for placed rows and 'RO' or 'R'
                        ' for reserved rows, so reserved rows always show a zero charge. The
                        ' Equals test is case-sensitive.
                        If ds.Tables(0).Rows(intCount).Item(5).ToString.Equals("Monthly") Then
                            ' FormatCurrency uses the current culture with two decimals, a leading
                            ' zero, parentheses for negatives and digit grouping, e.g. 1234.5
                            ' becomes $1,234.50 under en-US.
                            strCharge = FormatCurrency(ds.Tables(0).Rows(intCount).Item(3).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        ElseIf ds.Tables(0).Rows(intCount).Item(5).ToString.Equals("Weekly") Then
                            strCharge = FormatCurrency(ds.Tables(0).Rows(intCount).Item(4).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        Else
                            strCharge = FormatCurrency("0.00", 2, TriState.UseDefault, TriState.True, TriState.True)
                        End If

                        ' Each entry is booth, vendor ID, name and charge joined by ": ", e.g.
                        ' "A12: 45: Green Farm: $12.50;", so the list ends in a semicolon.
                        lstgetVendorList = lstgetVendorList & strBoothNumber & ": " & strVendorID & ": " & strVendorName & ": " & strCharge & ";"
                    Else
                        lstgetVendorList = lstgetVendorList & strBoothNumber & ": " & strVendorID & ": " & strVendorName & ";"
                    End If
                Next
            Else
                lstgetVendorList = "No Vendor"
            End If

        Catch ex As Exception
            ' Any exception gives the same "No Vendor" text as an empty result; the stack trace is
            ' kept only in a local variable.
            Dim strError As String
            strError = ex.StackTrace
            lstgetVendorList = "No Vendor"
        End Try

        ' Assigning to the function name sets the return value.
        GetVendorListForCheckIn_Symeto = lstgetVendorList

    End Function

#End Region

End Class
