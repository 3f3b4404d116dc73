' Supports daily vendor check-in against booth rentals in SQL Server. Every query is built as text
' and run through clsDBFunctions, with the same text set both on its SQLQuery property and on a
' SqlCommand's CommandText before GetDataSet is called. GetVendorListForCheckIn_Weltarex reads
' week settings from Sysparms. It then unions today's booked booths, reserved weekly booths and
' reserved-only receipts that are not yet in VendorCheckIn, and flattens them into one delimited
' string. ProcessVendorCheckIN checks the market day and the vendor, then inserts one
' VendorCheckIN row per booked booth not yet checked in. ApplicableRentalMonth maps a date onto a
' rental month using MonthEndingDates, and LogFileNamePart makes a device ID usable in a log file
' name.
Imports System.Configuration
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Text
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.collections
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Math
Imports System.Globalization.CultureInfo
Imports System.Security.Cryptography
''' <summary>
''' Date        : July 2012
''' Description : Check In functionality
''' </summary>
Partial Public Class clsCheckIn

#Region "Validate Candidate Reservation Date given by user to become a Reservation "

    ''' <summary>
    ''' ApplicableRentalMonth
    ''' Date        : July 2012
    ''' Description : Its validate the Rental Months against the Rental Days
    ''' </summary>
    ''' <param name="p_dtRentalDate">RentalDate</param>
    ''' <param name="p_blnMonthEndDate">MonthEndDate</param>
    ''' <returns>The applicable rental date according to the month end dates</returns>
    Private Shared Function ApplicableRentalMonth(ByVal p_dtRentalDate As Date, ByVal p_blnMonthEndDate As Boolean) As Date
        ' p_RentalMonth starts as the default Date. It is returned unchanged when the blnMonthEnd
        ' path finds no MonthEndingDates row for the previous month.
        Dim p_RentalMonth As New Date
        Dim p_MonthEndSql As New System.Text.StringBuilder
        Dim p_objClsFunctions As clsDBFunctions
        Dim p_Ds As DataSet
        Dim p_MonthEndCommand As SqlCommand

        p_objClsFunctions = New clsDBFunctions
        p_MonthEndCommand = New SqlCommand
        p_Ds = New DataSet

        ' When p_blnMonthEndDate is False, the rental date is returned as given.
        If p_blnMonthEndDate Then
            p_MonthEndSql.Clear()
            ' The key is the previous month's six-character yyyyMM value. Month-end dates can fall
            ' after the calendar month end, so the previous month's close is checked first.
            p_MonthEndSql.Append("SELECT med_dtm_MonthEndDate FROM MonthEndingDates " & _
                              "WHERE med_txt_YearMonth = " & "'" & Format(DateAdd("m", -1, p_dtRentalDate), "yyyyMM") & "'")

            p_objClsFunctions.SQLQuery = p_MonthEndSql.ToString
            p_MonthEndCommand.CommandText = p_MonthEndSql.ToString
            p_objClsFunctions.GetDataSet(p_Ds, p_MonthEndCommand)

            ' Only the first returned row is read. Its month-end date becomes the fallback result
            ' if the later lookup for the current month finds nothing.
            If p_Ds.Tables(0).Rows.Count > 0 Then
                p_RentalMonth = p_Ds.Tables(0).Rows(0)("med_dtm_MonthEndDate")

                ' If the previous month closes on or after the rental date, the date still belongs
                ' to that month. For example, a rental on the 3rd, when the previous month closed
                ' on the 5th, yields the 3rd of the previous month. The value passes through an
                ' MM/dd/yyyy string before being converted back to Date.
                If p_Ds.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                    p_RentalMonth = p_Ds.Tables(0).Rows(0)("med_dtm_MonthEndDate")

                    If p_Ds.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                        p_RentalMonth = Format(DateAdd("m", -1, p_dtRentalDate), "MM/dd/yyyy")
                    End If
                Else
                    p_Ds.Dispose()
                    p_MonthEndSql.Clear()

                    p_MonthEndSql.Append("SELECT med_dtm_MonthEndDate FROM MonthEndingDates WHERE med_txt_YearMonth = " & "'" & Format(p_dtRentalDate, "yyyyMM") & "'")

                    p_objClsFunctions.SQLQuery = p_MonthEndSql.ToString
                    p_MonthEndCommand.CommandText = p_MonthEndSql.ToString
                    p_Ds = New DataSet
                    p_objClsFunctions.GetDataSet(p_Ds, p_MonthEndCommand)

                    If p_Ds.Tables(0).Rows.Count > 0 Then
                        If p_Ds.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                            p_RentalMonth = p_dtRentalDate
                        Else
                            ' The date is past the current month's close, so it moves into the
                            ' next month. DateAdd clamps the day to the target month's length, so
                            ' the 31st becomes the 30th in a 30-day month.
                            p_RentalMonth = DateAdd("m", 1, p_dtRentalDate)
                        End If

                    End If
                End If
            End If

            p_Ds.Dispose()
        Else
            p_RentalMonth = p_dtRentalDate
        End If
        ApplicableRentalMonth = p_RentalMonth
    End Function
#End Region

#Region "Get Vendor List from Weltarex"

    ''' <summary>
    ''' Description : Get the Vendor List With Check-in Details
    ''' </summary>
    ''' <param name="VendorName">Vendor Name</param>
    ''' <param name="OrderingStatus">Order of Vendor List</param>
    Public Shared Function GetVendorListForCheckIn_Weltarex(ByVal VendorName As String, ByVal OrderingStatus As String) As String

        Dim p_Ds As DataSet
        Dim p_objClsFunctions As clsDBFunctions
        Dim p_Command As SqlCommand
        Dim p_VendorID As String = String.Empty
        Dim p_BoothNumber As String = String.Empty
        Dim p_VendorName As String = String.Empty
        Dim p_RentAmount As String = String.Empty
        Dim p_returnString As String = String.Empty
        Dim p_Amount As String = String.Empty
        Dim p_Amount2 As String = String.Empty

        Dim p_AppSettings As NameValueCollection = ConfigurationManager.AppSettings
        p_objClsFunctions = New clsDBFunctions
        p_Ds = New DataSet
        p_Command = New SqlCommand

        Dim p_MonthlyBooking As Integer
        Dim p_WeeklyBooking As Integer
        Dim p_WeeklyReserved As Integer
        Dim p_WeekEndDay As Integer
        Dim SQLstr As String
        Dim p_SysParmsDs As DataSet
        p_SysParmsDs = New DataSet
        Dim p_stSysParams As String = String.Empty
        ' Values are read by ordinal, so this column order matters. Columns 2–8 are the
        ' Sunday–Saturday flags, 9 MaxReservedWeeks, 10 MaxReservedMonths, 11 MaxBookingWeeks and
        ' 12 WeekEndDay. Only the first row is used.
        SQLstr = "SELECT spm_bln_CombMonthBookingEndDate," + _
                       "spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday," + _
                       "spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths, " +
                        " spm_num_MaxBookingWeeks," + _
                       "spm_num_WeekEndDay FROM Sysparms"

        p_objClsFunctions.SQLQuery = SQLstr
        p_Command.CommandText = SQLstr

        p_objClsFunctions.GetDataSet(p_SysParmsDs, p_Command)

        If p_SysParmsDs.Tables(0).Rows.Count > 0 Then

            ' Builds a list of Sunday-based day numbers (1–7) for the enabled day flags. For
            ' example, only Sunday and Saturday enabled gives "1,7".
            p_stSysParams = IIf(p_SysParmsDs.Tables(0).Rows(0)(2), 1 & ",", "").ToString + IIf(p_SysParmsDs.Tables(0).Rows(0)(3), 2 & ",", "").ToString + IIf(p_SysParmsDs.Tables(0).Rows(0)(4), 3 & ",", "").ToString + IIf(p_SysParmsDs.Tables(0).Rows(0)(5), 4 & ",", "").ToString + IIf(p_SysParmsDs.Tables(0).Rows(0)(6), 5 & ",", "").ToString + IIf(p_SysParmsDs.Tables(0).Rows(0)(7), 6 & ",", "").ToString + IIf(p_SysParmsDs.Tables(0).Rows(0)(8), 7, "").ToString

            ' A NULL setting converts to an empty string and is treated as 0.
            If p_SysParmsDs.Tables(0).Rows(0)(9).ToString = "" Then
                p_WeeklyReserved = 0
            Else
                p_WeeklyReserved = CInt(p_SysParmsDs.Tables(0).Rows(0)(9))
            End If

            If p_SysParmsDs.Tables(0).Rows(0)(10).ToString = "" Then
                p_MonthlyBooking = 0
            Else
                p_MonthlyBooking = CInt(p_SysParmsDs.Tables(0).Rows(0)(10))
            End If

            If p_SysParmsDs.Tables(0).Rows(0)(11).ToString = "" Then
                p_WeeklyBooking = 0
            Else
                p_WeeklyBooking = CInt(p_SysParmsDs.Tables(0).Rows(0)(11))
            End If

            If p_SysParmsDs.Tables(0).Rows(0)(12).ToString = "" Then
                p_WeekEndDay = 0
            Else
                p_WeekEndDay = CInt(p_SysParmsDs.Tables(0).Rows(0)(12))
            End If

        End If

        p_SysParmsDs.Clear()

        ' Any failure while building, running or reading the query returns "No Vendor", the same
        ' text as an empty result.
        Try


            Dim marketShortName As String = clsGeneral.FetchMarketName()
            Dim p_StrSql2 As New System.Text.StringBuilder
            p_StrSql2.Clear()
            ' The three branches are wrapped in a derived table so that one ORDER BY applies to
            ' the whole union. The column names come from the first branch, so brd_txt_BoothNumber
            ' also sorts the weekly rows.
            p_StrSql2.Append(" select * from ( ")

            ' Branch 'B': today's booth rental dates on paid receipts (ReservedOnly False).
            ' Deleted, absentee and vacation rows are left out, as are booths that already have a
            ' VendorCheckIn row today.
            p_StrSql2.Append(" SELECT brd_txt_BoothNumber, ven_seq_VendorId, ven_txt_VendorName")
            p_StrSql2.Append(" , RentalType.ren_txt_Description,'B' as BoothStatus ")
            p_StrSql2.Append(" FROM Vendors ")
            p_StrSql2.Append(" INNER JOIN BoothRentaldates ON ven_seq_VendorId = brd_num_VendorId ")
            p_StrSql2.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
            p_StrSql2.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
            ' Prefix match with quotes doubled; an empty VendorName matches every vendor.
            p_StrSql2.Append(" WHERE ven_txt_VendorName LIKE '" & Replace(VendorName, "'", "''") & "%' ")
            p_StrSql2.Append(" AND brd_num_DeletionLog = 0 ")
            p_StrSql2.Append(" AND brd_bln_Absentee = 0 ")
            p_StrSql2.Append(" AND brd_bln_Vacation = 0 ")
            p_StrSql2.Append(" AND brd_dtm_RentalDate = CONVERT(VARCHAR(10), GETDATE(), 101) ")
            p_StrSql2.Append(" AND brd_txt_BoothNumber NOT IN ")
            ' The check-in exclusion is by booth number only, whichever vendor checked in.
            p_StrSql2.Append(" (SELECT vci_txt_boothnumber FROM VendorCheckIn WHERE CONVERT(VARCHAR(10), vci_dtm_CheckInDate, 101) = CONVERT(VARCHAR(10), GETDATE(), 101)) ")
            p_StrSql2.Append(" and arc_bln_ReservedOnly='False' ")

            Dim currentDate As String = DateTime.Now.Date.ToString("MM/dd/yyyy")
            ' Moves back to the first day of the current week. On a Wednesday with WeekEndDay 1,
            ' Weekday(Wed, Monday) is 3, giving −2 days (Monday). Otherwise Weekday(Wed, Sunday)
            ' is 4, giving −3 days (Sunday).
            Dim weekStartDate As DateTime = DateAdd(DateInterval.Day, CInt(0 - Weekday(DateTime.Now, _
                                   IIf(p_WeekEndDay = 1, 2, 1)) + 1), DateTime.Now)

            Dim p_firstDay As String = weekStartDate.ToString("MM/dd/yyyy")
            Dim intWeekday As Integer = Weekday(DateTime.Now, FirstDayOfWeek.Sunday)
            ' Branch 'R': reserved weekly rentals whose reservation still covers today and that
            ' have not been replaced by a later booking for the same booth.
            p_StrSql2.Append(" UNION all SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, ven_seq_VendorId,ven_txt_VendorName,'Weekly' as ren_txt_Description,'R' as BoothStatus")
            p_StrSql2.Append(" FROM Products,Vendors,WeeklyRentals AS ResW WHERE  wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")
            ' Excludes booths already checked in today for a booth, not for an other item.
            p_StrSql2.Append(" VendorCheckIn WHERE  Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & currentDate & "' AND vci_bln_OtherItem='False') ")
            p_StrSql2.Append(" AND Vendors.ven_seq_VendorId=ResW.wrn_num_VendorId And Products.prd_seq_ProductId = wrn_num_ProductId AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" & currentDate & "' ")
            ' The reservation's week start must be before this week's start and, plus
            ' 7×p_WeeklyReserved days, reach it. With 3 weeks, a reservation week starting 14 days
            ' earlier qualifies (14 ≤ 21), but one 28 days earlier does not. A value of 0 admits
            ' nothing. The reserved weekday must also equal today's.
            p_StrSql2.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & p_firstDay & "' AND DateAdd(d," & (7 * p_WeeklyReserved) & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & p_firstDay & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" + Weekday(CDate(currentDate), FirstDayOfWeek.Sunday).ToString + "' ")
            ' Booths placed on hold for today, and not yet rented or deleted, are left out.
            p_StrSql2.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & currentDate & "' ")
            ' Left out if a combined monthly rental, from the month after the reserved week up to
            ' the current month, covers today. The BETWEEN tests with identical bounds reduce to
            ' equality.
            p_StrSql2.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
            p_StrSql2.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
            p_StrSql2.Append(" AND cmr_txt_RentalYearMonth <= " & "'" & DateTime.Now.ToString("yyyyMM") & "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & currentDate & "' AND '" & currentDate & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & currentDate & "' AND '" & currentDate & "') OR (cmr_dtm_RentalStartdate<='" & currentDate & "' AND cmr_dtm_RentalEnddate>='" & currentDate & "'))) ")
            ' Left out if a later weekly rental on the same weekday has already started by this
            ' week, so the reservation has been taken up.
            p_StrSql2.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
            p_StrSql2.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & p_firstDay & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
            ' Left out if a later combined weekly rental flags today's weekday. The column name is
            ' built from WeekdayName, for example cwr_bln_Wednesday.
            p_StrSql2.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
            p_StrSql2.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(CDate(currentDate), FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & p_firstDay & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
            ' Left out if a monthly rental, from the month after the reservation to the current
            ' month, covers today and its weekday flag for today is set.
            p_StrSql2.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" & DateTime.Now.ToString("yyyyMM") & "' AND ")
            p_StrSql2.Append(" mrn_bln_" & WeekdayName(Weekday(CDate(currentDate), FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & currentDate & "' AND '" & currentDate & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & currentDate & "' AND '" & currentDate & "') OR  ")
            ' Left out if a daily rental for today exists on the reserved weekday after the
            ' reserved week.
            p_StrSql2.Append(" (mrn_dtm_RentalStartdate<='" & currentDate & "' AND mrn_dtm_RentalEnddate>='" & currentDate & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
            p_StrSql2.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" & currentDate & "' AND drn_num_DeletionLog = 0)  ")
            ' Grouping collapses the rows multiplied by the Products join into one row per booth
            ' and vendor.
            p_StrSql2.Append(" GROUP BY wrn_txt_BoothNumber,ven_txt_VendorName,wrn_txt_BoothType,ven_seq_VendorId")

            p_StrSql2.Append(" Union all ")
            ' Branch 'RO': the same filters as branch 'B', but for receipts marked reserved-only.
            p_StrSql2.Append(" SELECT brd_txt_BoothNumber, ven_seq_VendorId, ven_txt_VendorName")
            p_StrSql2.Append(" , RentalType.ren_txt_Description,'RO' as BoothStatus ")
            p_StrSql2.Append(" FROM Vendors ")
            p_StrSql2.Append(" INNER JOIN BoothRentaldates ON ven_seq_VendorId = brd_num_VendorId ")
            p_StrSql2.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
            p_StrSql2.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
            p_StrSql2.Append(" WHERE ven_txt_VendorName LIKE '" & Replace(VendorName, "'", "''") & "%' ")
            p_StrSql2.Append(" AND brd_num_DeletionLog = 0 ")
            p_StrSql2.Append(" AND brd_bln_Absentee = 0 ")
            p_StrSql2.Append(" AND brd_bln_Vacation = 0 ")
            p_StrSql2.Append(" AND brd_dtm_RentalDate = CONVERT(VARCHAR(10), GETDATE(), 101) ")
            p_StrSql2.Append(" AND brd_txt_BoothNumber NOT IN ")
            p_StrSql2.Append(" (SELECT vci_txt_boothnumber FROM VendorCheckIn WHERE CONVERT(VARCHAR(10), vci_dtm_CheckInDate, 101) = CONVERT(VARCHAR(10), GETDATE(), 101)) ")
            p_StrSql2.Append(" and arc_bln_ReservedOnly='True' ")

            p_StrSql2.Append(" )as ddd ")

            ' "0" sorts by booth and "1" by vendor ID; any other value sorts by name. A Nothing
            ' value throws here and is caught, returning "No Vendor".
            If OrderingStatus.Equals("0") Then
                p_StrSql2.Append(" ORDER BY brd_txt_BoothNumber ")
            ElseIf OrderingStatus.Equals("1") Then
                p_StrSql2.Append(" ORDER BY ven_seq_VendorId ")
            Else
                p_StrSql2.Append(" ORDER BY ven_txt_VendorName ")
            End If

            p_objClsFunctions.SQLQuery = p_StrSql2.ToString
            p_Command.CommandText = p_StrSql2.ToString

            p_objClsFunctions.GetDataSet(p_Ds, p_Command)

            If p_Ds.Tables(0).Rows.Count > 0 Then

                ' Each row is appended as "booth: vendorId: vendorName: X;", so a non-empty result
                ' always ends with a semicolon.
                For c As Integer = 0 To p_Ds.Tables(0).Rows.Count - 1

                    p_BoothNumber = p_Ds.Tables(0).Rows(c).Item(0).ToString
                    p_VendorID = p_Ds.Tables(0).Rows(c).Item(1).ToString
                    p_VendorName = p_Ds.Tables(0).Rows(c).Item(2).ToString

                    ' For a market whose name contains this literal, X is a currency string chosen
                    ' by comparing column 4 (BoothStatus) with "Monthly" or "Weekly", with a
                    ' formatted zero otherwise. FormatCurrency uses the current culture's symbol.
                    If marketShortName.Contains("Coliseum") Then
                        If p_Ds.Tables(0).Rows(c).Item(4).ToString.Equals("Monthly") Then

                            p_Amount = p_Ds.Tables(0).Rows(c).Item(3).ToString
                            p_RentAmount = FormatCurrency(p_Amount, 2, , True, True)

                        ElseIf p_Ds.Tables(0).Rows(c).Item(4).ToString.Equals("Weekly") Then
                            p_Amount2 = p_Ds.Tables(0).Rows(c).Item(4).ToString
                            p_RentAmount = FormatCurrency(p_Amount2, 2, , True, True)

                        Else
                            p_RentAmount = FormatCurrency("0.00", 2, , True, True)
                        End If

                        p_returnString = p_returnString & p_BoothNumber & ": " & p_VendorID & ": " & p_VendorName & ": " & p_RentAmount + ";"
                    Else
                        ' For other markets, X is the branch status: B, R or RO.
                        p_returnString = p_returnString & p_BoothNumber & ": " & p_VendorID & ": " & p_VendorName & ": " & p_Ds.Tables(0).Rows(c).Item(4).ToString + ";"

                    End If
                Next
            Else
                p_returnString = "No Vendor"
            End If
        Catch ex As Exception
            p_returnString = "No Vendor"
        End Try
        GetVendorListForCheckIn_Weltarex = p_returnString
    End Function

#End Region

#Region "Process VendorCheckIN"

    ''' <summary>
    ''' Description : Insert records in Check-in Vendors table when Vendor Check-in
    ''' </summary>
    ''' <param name="VendorID">Vendor ID</param>
    ''' <param name="DeviceID">Device ID</param>
    Public Shared Function ProcessVendorCheckIN(ByVal VendorID As String, ByVal DeviceID As String) As String
        Dim reservedBooths() As String
        Dim LogString As String = String.Empty
        Dim p_RentalTypeInitial As String = String.Empty
        Dim p_ReceiptNumber As String = String.Empty
        Dim p_Ds As DataSet
        Dim p_objClsFunctions As clsDBFunctions
        Dim p_SCinOut As SqlCommand
        p_objClsFunctions = New clsDBFunctions
        p_Ds = New DataSet
        p_SCinOut = New SqlCommand
        Dim rentalType() As String
        Dim rentalTypes As String = String.Empty
        Dim p_BookedBooths As String = String.Empty

        Dim p_Sid As New System.Text.StringBuilder
        Dim p_BoothInserted As String = String.Empty
        Dim LogPath As String = String.Empty
        Dim DisplayString As NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Dim ValidVendor As String = String.Empty
        Dim p_Index As Integer = 0
        Try

            ' The market day is checked with a Sunday-based weekday (1–7). A result of zero or
            ' less stops the check-in before any vendor lookup.
            If clsGeneral.ValidateMarketDay(Weekday(Now(), FirstDayOfWeek.Sunday)) <= 0 Then  ' If its not a Market Day or Special Market, Check-in not allowed
                Return "Today is not a Market Day..!"
            End If

            ' A non-numeric VendorID that passes this check makes CInt throw below; the outer
            ' Catch returns the error text.
            ValidVendor = clsGeneral.ValidateVendorID(VendorID)

            If ValidVendor = "False" Or ValidVendor = String.Empty Then
                Return "There are no Vendor by this ID"
            Else
                ' Booked booths and rental types come back as comma lists. They are paired by
                ' position, so rentalType(p_Index) must line up with reservedBooths(p_Index). A
                ' shorter type list throws inside the inner Try.
                p_BookedBooths = ClsTransactions.GetBookedBooths(CInt(VendorID))
                rentalTypes = ClsTransactions.GetRentalType(CInt(VendorID))
                rentalType = Split(rentalTypes, ",")
                p_ReceiptNumber = CheckIfAlreadyCheckedIN(CInt(VendorID))
                If (Len(p_BookedBooths) > 0) Then
                    reservedBooths = p_BookedBooths.Split(","c)
                Else
                    Return "There are no Booths booked for this Vendor for Check In"
                End If

                ' Rows inserted for earlier booths stay in place when a later insert fails,
                ' because the inner Catch returns at once.
                For p_Index = 0 To reservedBooths.GetUpperBound(0)

                    Try

                        ' A booth counts as already checked in when it is one of the booths in
                        ' the list from CheckIfAlreadyCheckedIN. Such booths are skipped instead
                        ' of being inserted again.
                        If Array.IndexOf(p_ReceiptNumber.Split(","c), reservedBooths(p_Index)) < 0 Then

                            ' The rental type is reduced to its initials before storing in
                            ' vci_txt_RentalType.
                            p_RentalTypeInitial = ClsTransactions.GetRentalTypeInitials(rentalType(p_Index))
                            p_Sid.Clear()

                            p_Sid.Append(" INSERT INTO VendorCheckIN (vci_num_VendorId, vci_dtm_CheckInDate, ")
                            p_Sid.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                            ' The check-in time is the database server's GetDate(). DeviceID is
                            ' cut to 18 characters and has its quotes doubled.
                            p_Sid.Append(" VALUES (" & CInt(VendorID) & ", GetDate(), ")
                            p_Sid.Append(" '" & Replace(reservedBooths(p_Index), "'", "''") & "', '" & Replace(p_RentalTypeInitial, "'", "''") & "', '" & Replace(Left(DeviceID, 18), "'", "''") & "') ")

                            p_objClsFunctions.SQLQuery = p_Sid.ToString
                            p_SCinOut.CommandText = p_Sid.ToString

                            ' The INSERT is run through GetDataSet, and the same p_Ds is reused
                            ' for each booth.
                            p_objClsFunctions.GetDataSet(p_Ds, p_SCinOut)

                            'Logging if Check-in Successful
                            p_BoothInserted = p_BoothInserted & reservedBooths(p_Index) & ","

                        End If
                    Catch ex As Exception
                        ' The log file is "MobilRental Log\MRA_<device>_<MON>" under the LogFile
                        ' app setting. Each device therefore gets one file per month abbreviation,
                        ' for example MRA_TAB01_MAR.
                        LogPath = "MobilRental Log" & "\" & "MRA_" & LogFileNamePart(DeviceID) & "_" & Format(Now, "MMM").ToUpper()
                        LogString = "CHECK-IN: Check-in unsuccessful. Insertion into VendorCheckIn failed. " +
                                          "[" + VendorID + ", " + reservedBooths(p_Index) + ", " + p_RentalTypeInitial + ", " + Left(DeviceID, 18) + "]"
                        clsGeneral.LogEntry(LogString, DisplayString("LogFile") & LogPath)

                        ' The first failed booth ends processing and returns the exception message
                        ' to the caller.
                        Return "Error while Checking In the Vendor " & ex.Message
                    End Try
                Next


                ' Nothing inserted means every booked booth was already in the checked-in list.
                If p_BoothInserted.Length = 0 Then
                    Return "The Vendor has already Checked In"
                End If

                Return "Vendor Checked in Successfully"


            End If

        Catch ex As Exception
            Return "Error while Checking In the Vendor " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Each character that is invalid in a file name is replaced with an underscore, keeping the
    ''' length. "Tab/01" becomes "Tab_01", and Nothing becomes an empty string, so a device ID
    ''' cannot add folder levels to the log path.
    ''' </summary>
    Private Shared Function LogFileNamePart(ByVal p_Value As String) As String
        If p_Value Is Nothing Then Return String.Empty
        Dim p_InvalidChars() As Char = System.IO.Path.GetInvalidFileNameChars()
        Dim p_Name As New System.Text.StringBuilder(p_Value.Length)
        For Each p_Char As Char In p_Value
            If Array.IndexOf(p_InvalidChars, p_Char) >= 0 Then
                p_Name.Append("_"c)
            Else
                p_Name.Append(p_Char)
            End If
        Next
        Return p_Name.ToString
    End Function

#End Region

End Class
