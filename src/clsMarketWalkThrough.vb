Imports Microsoft.VisualBasic
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports clsGeneral

''' <summary>
''' Groups shared functions that read and write market walk-through records through clsDBFunctions.
''' Each loader builds SQL text, fills a DataSet through GetDataSet and flattens the rows into one
''' delimited string for the caller. The save functions run INSERT, UPDATE and DELETE statements
''' through ExecuteQuery and report success as a Boolean or as a delimited string.
''' </summary>
Public Class clsMarketWalkThrough
    ''' <summary>
    ''' Read once, when the class is first touched, from the "ConnectionString" entry of the
    ''' configuration file. If that entry is missing, ToString fails and type initialization throws.
    ''' </summary>
    Private Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    ''' <summary>
    ''' A single SqlConnection built from that string and shared by every caller of the class,
    ''' because it is Shared.
    ''' </summary>
    Private Shared connection As New SqlConnection(_connStr)


    ''' <summary>
    ''' Returns the ten most recent walk-through headers as "MWId&lt;&gt; UserName&lt;&gt;
    ''' TransDate&lt;&gt; CompleteDate&lt;&gt; Status;" records. It returns a fixed message when
    ''' there are no rows, and the exception text when the query fails.
    ''' </summary>
    Public Shared Function LoadMarketWalkThrough() As String

        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As String = String.Empty
        Dim Str_Result As String = String.Empty
        Dim RecCount As Integer = 0
        Dim MWId As String = String.Empty
        Dim UserName As String = String.Empty
        Dim TransDate As String = String.Empty
        Dim CompleteDate As String = String.Empty
        Dim Status As String = String.Empty
        Try
            ' "order by 3" sorts on the third selected column, the transaction date-time, so TOP
            ' 10 keeps the newest walk-throughs. The inner join leaves out headers whose user id
            ' has no Users row.
            Str = "Select top 10 mwt_seq_WalkthroughID as MWId,usr_txt_Name as UserName, mwt_dtm_TransactionDateTime as TransTime,mwc_dtm_CompletedDateTime as CompleteTime, mwc_txt_WalkthroughStatus as Status from MarketWalkthrough INNER JOIN Users ON mwt_num_UserId=usr_num_UserId order by 3 desc "
            Mdm.SQLQuery = Str
            SMCmd.CommandText = Str
            Mdm.GetDataSet(DSRecord, SMCmd)
            If DSRecord.Tables(0).Rows.Count > 0 Then

                For RecCount = 0 To DSRecord.Tables(0).Rows.Count - 1
                    MWId = DSRecord.Tables(0).Rows(RecCount).Item(0).ToString
                    UserName = DSRecord.Tables(0).Rows(RecCount).Item(1).ToString
                    TransDate = Format(DSRecord.Tables(0).Rows(RecCount).Item(2), "MM/dd/yyyy")
                    ' A NULL completed time becomes an empty string through ToString, so it skips
                    ' Format and leaves CompleteDate empty. A walk-through that is still pending
                    ' shows a blank completion column.
                    If Trim(DSRecord.Tables(0).Rows(RecCount).Item(3).ToString) <> "" Then

                        CompleteDate = Format(DSRecord.Tables(0).Rows(RecCount).Item(3), "MM/dd/yyyy")
                    Else
                        CompleteDate = DSRecord.Tables(0).Rows(RecCount).Item(3).ToString
                    End If

                    Status = DSRecord.Tables(0).Rows(RecCount).Item(4).ToString

                    ' Both dates are already "MM/dd/yyyy", which is exactly 10 characters with no
                    ' spaces, so the Replace and Left(…, 10) leave them unchanged. Fields are
                    ' separated by "<> " and every record ends with ";", including the last one.
                    Str_Result = Str_Result & MWId & "<> " & UserName & "<> " & Left(Replace(TransDate, " ", "  "), 10) & "<> " & Left(Replace(CompleteDate, " ", "  "), 10) & "<> " & Status & ";"
                Next
            Else
                ' The no-rows message is returned in place of data, so callers must tell it apart
                ' from a record list, which always contains "<> ".
                Str_Result = "There are no records of WalkThroughs"
            End If
        Catch ex As Exception
            ' Any exception, including a DataSet with no tables, is turned into this message, so
            ' the function never throws to its caller.
            Str_Result = "Error occurred while accessing Market WalkThrough " & vbCrLf & ex.Message
        Finally
            Mdm = Nothing
        End Try
        Return Str_Result
    End Function
    ''' <summary>
    ''' Builds today's walk-through worksheet, one record per booth. It covers the booths rented for
    ''' today plus the reserved booths from getReservedBooths that are not already in that list.
    ''' Each record also carries the number of violations already recorded for that booth and
    ''' vendor.
    ''' </summary>
    Public Shared Function LoadWalkThroughData() As String
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As String = String.Empty
        Dim Str_Result As String = String.Empty
        Dim RecCount As Integer = 0
        Dim strBoothNum As String = String.Empty
        Dim strVenID As String = String.Empty
        Dim strVenName As String = String.Empty
        Dim strCounterfiltWarning As String = String.Empty

        Dim intWalkID As String = String.Empty
        Dim strVerId As String = String.Empty
        Dim strObservtn As String = String.Empty
        Dim strImage As String = String.Empty
        Dim strModified As String = String.Empty

        Dim strRenBooths As String = String.Empty
        Dim SqlCommand As String = String.Empty

        Try
            ' Today's rented booths are BoothRentalDates rows for DateTime.Today that are not
            ' deleted and not marked absent. The constant columns (0, '' and 0) give this query
            ' the same nine-column shape as the reserved-booth query, so the two can be joined
            ' with UNION ALL.
            Str = "select  distinct  BoothRentalDates.brd_txt_BoothNumber as BoothNum,BoothRentalDates.brd_num_VendorId AS VenID,ven_txt_VendorName as VenName, (0) as mwo_txt_CounterfitWarning,('') as mwo_txt_VerificationID,(0) as  WalkThroughId ,('') as PendingObservation ,('') as  ImgMw ,0 as Modified  FROM Vendors inner join BoothRentaldates inner join  Products on prd_seq_ProductId=brd_num_ProductId on brd_num_VendorId=ven_seq_VendorId left JOIN DailyRentals ON DailyRentals.drn_txt_BoothNumber=BoothRentalDates.brd_txt_BoothNumber where brd_dtm_RentalDate='" & DateTime.Today & "' and brd_num_DeletionLog=0 and brd_bln_Absentee='false' "

            ' Returns an empty string when neither reservation limit in Sysparms is positive.
            ' Otherwise it returns a UNION query that yields boothnumber and vendorID columns.
            strRenBooths = getReservedBooths()
            ' The reserved query is wrapped as derived tables x and y, and its booths that already
            ' appear in today's rental query (z) are filtered out. This keeps a booth from being
            ' listed twice when it is both reserved and rented today. Today's rentals are then
            ' appended and the whole set is sorted by booth number.
            SqlCommand = "select boothnumber as BoothNum,vendorID as VenID,ven_txt_VendorName as VenName,(0) as mwo_txt_CounterfitWarning,('') as mwo_txt_VerificationID,(0) as  WalkThroughId ,('') as PendingObservation ,('') as  ImgMw ,0 as Modified from(select boothnumber,vendorID from(" & strRenBooths & ")  as x  )as y inner join Vendors on y.vendorid=ven_seq_VendorId where boothnumber not in  (select BoothNum from (" & Str & ") as z) union all " & Str & "  order by BoothNum"
            ' With no reserved booths there is no reserved query to join: today's rented booths alone.
            If strRenBooths = "" Then SqlCommand = Str & "  order by BoothNum"

            Mdm.SQLQuery = SqlCommand
            SMCmd.CommandText = SqlCommand
            ' A CommandTimeout of 0 lets the large nested query run with no time limit instead of
            ' the default 30 seconds.
            SMCmd.CommandTimeout = 0
            Mdm.GetDataSet(DSRecord, SMCmd)
            If DSRecord.Tables(0).Rows.Count > 0 Then

                For RecCount = 0 To DSRecord.Tables(0).Rows.Count - 1

                    strBoothNum = DSRecord.Tables(0).Rows(RecCount).Item(0).ToString
                    strVenID = DSRecord.Tables(0).Rows(RecCount).Item(1).ToString
                    strVenName = DSRecord.Tables(0).Rows(RecCount).Item(2).ToString
                    ' The count query always returns one row, so the value is a number such as "0"
                    ' or "3" and is never blank. Val turns a non-numeric vendor id into 0.
                    strCounterfiltWarning = GetViolationCountByVendorIDBooth(Val(strVenID), strBoothNum)

                    strVerId = DSRecord.Tables(0).Rows(RecCount).Item(4).ToString
                    intWalkID = DSRecord.Tables(0).Rows(RecCount).Item(5).ToString
                    strObservtn = DSRecord.Tables(0).Rows(RecCount).Item(6).ToString
                    strImage = DSRecord.Tables(0).Rows(RecCount).Item(7).ToString
                    strModified = DSRecord.Tables(0).Rows(RecCount).Item(8).ToString

                    ' Blank fields are sent as a single space so that no field is empty. The first
                    ' five fields are followed by "<> " but the last four by "<>" with no space,
                    ' so a parser that splits on the separator must allow for both forms. Commas
                    ' are removed from vendor names.
                    Str_Result = Str_Result & strBoothNum & "<> " & strVenID & "<> " & Replace(strVenName, ",", "") & "<> " & IIf(strCounterfiltWarning = "", " ", strCounterfiltWarning) & "<> " & IIf(strVerId = "", " ", strVerId) & "<> " & IIf(intWalkID = "", " ", intWalkID) & "<>" & IIf(strObservtn = "", " ", strObservtn) & "<>" & IIf(strImage = "", " ", strImage) & "<>" & IIf(strModified = "", " ", strModified) & ";"

                Next

            Else
                Str_Result = "There are no records of WalkThroughs"
            End If
        Catch ex As Exception
            Str_Result = "Error occurred while accessing Market WalkThrough Details " & vbCrLf & ex.Message
        Finally
            Mdm = Nothing
        End Try
        Return Str_Result
    End Function
    ''' <summary>
    ''' Builds, without running it, the SQL that selects booths still held for today by an earlier
    ''' reservation. It reads the Sysparms settings and the next month-end, then appends one SELECT
    ''' per reservation kind (monthly, weekly, combined weekly, combined monthly), each joined by
    ''' "UNION ". Each SELECT leaves out booths that were rented to someone else after the
    ''' reservation.
    ''' </summary>
    Private Shared Function getReservedBooths() As String
        Dim ReserveWeekly As Boolean
        Dim ReserveMonthly As Boolean

        Dim MaxReservedWeeks As Integer
        Dim MaxReservedMonths As Integer
        Dim MaxBookingWeeks As Integer
        Dim MaxWeekEndDay As Integer

        Dim WkFromDate As Date
        Dim WkToDate As Date
        Dim WeekDaysList As String = String.Empty
        Dim PrvWkBeforeMnList As String = String.Empty
        Dim PrvWkBeforeMnListCmw As String = String.Empty
        Dim PrvWkBeforeMnListCmo As String = String.Empty
        Dim cwDateList As String
        Dim mrDateList As String
        Dim cmDateList As String
        Dim exMr As Boolean
        Dim fcDate As Date
        Dim dateFormat As String
        Dim ConObj As New clsDBFunctions
        Dim SCom As New SqlClient.SqlCommand
        Dim DtsSql As New DataSet
        Dim SQLQuery As String = String.Empty

        Dim Days As Object
        Dim Day1 As Integer
        Dim Wd As Integer
        Dim pday As Integer

        WkFromDate = DateTime.Today

        dateFormat = "MM/dd/yyyy"

        '#################################################################generate sql for selecting  elligble booths for walk through
        'First get the syparaeters settings for monthly/weekly bookings

        SQLQuery = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths, " & _
           " spm_num_MaxBookingWeeks,spm_num_WeekEndDay FROM Sysparms"

        ConObj.SQLQuery = SQLQuery
        SCom.CommandText = SQLQuery
        ConObj.GetDataSet(DtsSql, SCom)

        If DtsSql.Tables(0).Rows.Count > 0 Then

            ' The first two Sysparms columns set ReserveMonthly and ReserveWeekly. These only
            ' decide whether the month-end year-month or the current month bounds the
            ' combined-monthly checks further down.
            ReserveMonthly = DtsSql.Tables(0).Rows(0).Item(0)
            ReserveWeekly = DtsSql.Tables(0).Rows(0).Item(1)

            ' Turns the seven day flags into a list of weekday numbers, with Sunday as 1. For
            ' example, Sunday and Saturday set gives "1,7", while Sunday and Monday set gives
            ' "1,2," with a trailing comma. The list is used in SQL IN (...) clauses and in InStr
            ' checks.
            WeekDaysList = IIf(DtsSql.Tables(0).Rows(0).Item(2), 1 & ",", "") & IIf(DtsSql.Tables(0).Rows(0).Item(3), 2 & ",", "") & IIf(DtsSql.Tables(0).Rows(0).Item(4), 3 & ",", "") & IIf(DtsSql.Tables(0).Rows(0).Item(5), 4 & ",", "") & IIf(DtsSql.Tables(0).Rows(0).Item(6), 5 & ",", "") & IIf(DtsSql.Tables(0).Rows(0).Item(7), 6 & ",", "") & IIf(DtsSql.Tables(0).Rows(0).Item(8), 7, "")
            ' A NULL limit becomes 0 through the empty ToString check. A 0 limit switches off the
            ' matching reservation kind, and when both reservation limits are 0 the method returns
            ' "".
            If DtsSql.Tables(0).Rows(0).Item(9).ToString = "" Then
                MaxReservedWeeks = 0
            Else
                MaxReservedWeeks = DtsSql.Tables(0).Rows(0).Item(9)
            End If
            If DtsSql.Tables(0).Rows(0).Item(10).ToString = "" Then
                MaxReservedMonths = 0
            Else
                MaxReservedMonths = DtsSql.Tables(0).Rows(0).Item(10)
            End If
            If DtsSql.Tables(0).Rows(0).Item(11).ToString = "" Then
                MaxBookingWeeks = 0
            Else
                MaxBookingWeeks = DtsSql.Tables(0).Rows(0).Item(11)
            End If
            If DtsSql.Tables(0).Rows(0).Item(12).ToString = "" Then
                MaxWeekEndDay = 0
            Else
                MaxWeekEndDay = DtsSql.Tables(0).Rows(0).Item(12)
            End If
        Else
            ' No setting in sysparam table.
        End If
        ' Clearing the rows keeps Tables(0) from still holding the settings row when the month-end
        ' query fills the same DataSet.
        DtsSql.Clear()
        '###########################################################################################################################


        SQLQuery = "SELECT med_dtm_MonthEndDate,med_txt_YearMonth FROM MonthEndingDates WHERE med_dtm_MonthEndDate>='" & Format(WkFromDate, "MM/dd/yyy") & "' ORDER BY convert(numeric,med_txt_YearMonth)"
        ConObj.SQLQuery = SQLQuery
        SCom.CommandText = SQLQuery
        ConObj.GetDataSet(DtsSql, SCom)
        ' The month-end query is ordered by the numeric year-month, so row 0 is the earliest
        ' month-end on or after today. With no such row, the month bounds stay empty strings.
        If DtsSql.Tables(0).Rows.Count > 0 Then

            ' InStr looks for today's weekday digit in the list. For example, Saturday is 7, which
            ' is found in "1,7". On a listed market day the current year-month is used whenever it
            ' is earlier than the next month-end's year-month; otherwise, and on non-market days,
            ' the month-end's year-month becomes the target month.
            If InStr(WeekDaysList, Weekday(WkFromDate, FirstDayOfWeek.Sunday)) <> 0 Then
                If CLng(Format(WkFromDate, "yyyyMM")) < CLng(DtsSql.Tables(0).Rows(0).Item(1)) Then


                    PrvWkBeforeMnList = Left(WkFromDate.ToString("yyyyMMdd"), 6)
                Else
                    PrvWkBeforeMnList = DtsSql.Tables(0).Rows(0).Item(1)
                End If

            Else
                PrvWkBeforeMnList = DtsSql.Tables(0).Rows(0).Item(1)

            End If

            ' When the flag is off, the bound falls back to the current yyyyMM taken from the
            ' first six characters of the yyyyMMdd text.
            If ReserveWeekly = True Then
                PrvWkBeforeMnListCmw = PrvWkBeforeMnList
            Else
                PrvWkBeforeMnListCmw = Left(WkFromDate.ToString("yyyyMMdd"), 6)
            End If

            If ReserveMonthly = True Then
                PrvWkBeforeMnListCmo = PrvWkBeforeMnList
            Else
                PrvWkBeforeMnListCmo = Left(WkFromDate.ToString("yyyyMMdd"), 6)
            End If


        End If
        DtsSql.Clear()


        fcDate = WkFromDate
        WkToDate = WkFromDate


        ' fcDate and WkToDate are both today, so each of the three OR branches reduces to a rental
        ' period that covers today. The lists restrict later rentals to those active today.
        cwDateList = " AND ((cwr_dtm_RentalStartDate BETWEEN  '" & fcDate & "' AND '" & WkToDate & "') OR (cwr_dtm_RentalEndDate BETWEEN '" & fcDate & "' AND '" & WkToDate & "') OR " & _
            "(cwr_dtm_RentalStartdate<='" & fcDate & "' AND cwr_dtm_RentalEnddate>='" & WkToDate & "'))"
        mrDateList = " AND ((mrn_dtm_RentalStartDate BETWEEN  '" & fcDate & "' AND '" & WkToDate & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & fcDate & "' AND '" & WkToDate & "') OR " & _
           "(mrn_dtm_RentalStartdate<='" & fcDate & "' AND mrn_dtm_RentalEnddate>='" & WkToDate & "'))"
        cmDateList = " AND ((cmr_dtm_RentalStartDate BETWEEN  '" & fcDate & "' AND '" & WkToDate & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & fcDate & "' AND '" & WkToDate & "') OR " & _
           "(cmr_dtm_RentalStartdate<='" & fcDate & "' AND cmr_dtm_RentalEnddate>='" & WkToDate & "'))"
        exMr = False

        ' Only the two reservation limits decide whether any SQL is built. Each of them guarantees
        ' at least one appended SELECT, so the trailing "UNION " trimmed at the end is always
        ' present.
        If MaxReservedMonths > 0 Or MaxReservedWeeks > 0 Then
            ' The branches below append to SQLQuery, which still holds the month-end query.
            SQLQuery = ""

            ' Appending "," lets Split end in an empty entry. Wd counts the market days up to the
            ' first empty entry, so "1,7" gives Days {"1","7",""} and Wd = 2. pday takes the first
            ' market day, so the list needs at least one flag set for the Integer assignment to
            ' succeed.
            Days = Split(WeekDaysList & ",", ",")
            pday = Days(0)
            Wd = 0
            For Day1 = 0 To UBound(Days)
                If Days(Day1) <> "" Then
                    Wd = Wd + 1
                Else

                    Exit For
                End If
            Next

            ' The reservation window converts the yyyyMM rental month to MM/01/yyyy and adds
            ' MaxReservedMonths. With a limit of 2, a reservation two months before the target
            ' month still qualifies, and one three months before does not.
            If MaxReservedMonths > 0 Then 'find monthly reservered booths for the selected week end

                ' The column name is built from today's weekday name, for example
                ' mrn_bln_Wednesday, so only monthly rentals booked for this weekday qualify.
                ' Booths marked absent today or put on hold unrented today are dropped. The clause
                ' appended next removes booths that, from the month after the reservation onward,
                ' went to weekly, combined, daily or later monthly rentals.
                SQLQuery = "SELECT mrn_txt_boothNumber as boothnumber,mrn_num_VendorId as vendorID from Monthlyrentals as MR WHERE mrn_bln_" & _
                                WeekdayName(Weekday(WkFromDate, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & "='true' and mrn_bln_BoothReserved='true' and mrn_bln_Deleted='False' and mrn_txt_rentalyearMonth<'" & PrvWkBeforeMnList & "' and " & _
                                "left(convert(varchar,dateadd(m," & MaxReservedMonths & ",right(mrn_txt_RentalyearMonth,2) + '/01/' +left(mrn_txt_RentalyearMonth,4)),112),6)>='" & PrvWkBeforeMnList & "' AND mrn_dtm_AbsentDay<>'" & WkFromDate & "' AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & WkFromDate & "' AND ohs_txt_BoothNumber=MR.mrn_txt_BoothNumber)"

                'find monthly reservered booths for the selected week end that are not Weekly and combined monthly rented for the selected month for reservation

                SQLQuery = SQLQuery & " and mrn_txt_BoothNumber not in (select wrn_txt_BoothNumber  from WeeklyRentals WHERE wrn_txt_BoothNumber=MR.mrn_txt_BoothNumber and left(convert(varchar,wrn_dtm_RentalWeekday,112),6)>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and left(convert(varchar,wrn_dtm_RentalWeekday,112),6)<='" & Format(WkFromDate, "yyyyMM") & "' and dbo.WEEKDAY(wrn_dtm_rentalWeekday,1)=" & Weekday(WkFromDate, FirstDayOfWeek.Sunday) & ") and mrn_txt_BoothNumber not in (select cmr_txt_BoothNumber from CombinedMonthlyRentals WHERE  cmr_bln_Deleted='False' and cmr_txt_rentalyearMonth>= left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and cmr_txt_rentalyearmonth<='" & PrvWkBeforeMnListCmo & "' and cmr_txt_BoothNumber=MR.mrn_txt_BoothNumber ) and mrn_txt_BoothNumber NOT IN (select cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=MR.mrn_txt_BoothNumber and  cwr_bln_Deleted='False' and Left(Convert(Varchar,dateadd(d," & pday & ",cwr_dtm_RentalWeekday),112),6)>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and Left(Convert(Varchar,dateadd(d," & pday & ",cwr_dtm_rentalWeekday),112),6)<='" & Format(WkFromDate, "yyyyMM") & "') and mrn_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=MR.mrn_txt_BoothNUmber AND drn_num_deletionlog=0 and  drn_dtm_Rentalday='" & Format(WkFromDate, "MM/dd/yyyy") & "' AND drn_bln_CloseOut='False') and mrn_txt_BoothNumber not in (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=MR.mrn_txt_BoothNumber and mrn_txt_rentalyearmonth>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and mrn_txt_RentalYearMonth<='" & PrvWkBeforeMnList & "' and mrn_bln_Deleted='False' and mrn_bln_" & Format(WkFromDate, "dddd") & "='True') UNION "

            End If

            ' Weekly reservations are aligned to the start of their week: Sunday-based when
            ' MaxWeekEndDay is 7, otherwise Monday-based. For a Wednesday, Weekday with Sunday
            ' first is 4, and -4+1 moves back 3 days to Sunday. A reservation qualifies when its
            ' week starts before this week and is within MaxReservedWeeks weeks of it.
            If MaxBookingWeeks > 0 Then
                'Find weekly reserved booths for future months
                SQLQuery = SQLQuery & "SELECT wrn_txt_BoothNUmber as  boothnumber,wrn_num_VendorId as vendorID FROM WeeklyRentals AS WR WHERE wrn_bln_Boothreserved='True' and wrn_num_deletionlog=0 and dbo.weekday(wrn_dtm_rentalWeekday,1)=" & Weekday(WkFromDate, FirstDayOfWeek.Sunday) & " and dateadd(d,-dbo.weekday(wrn_dtm_Rentalweekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday) <'" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "'" & " and dateadd(ww," & MaxReservedWeeks & ",dateadd(d,-dbo.weekday(wrn_dtm_rentalWeekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)) >='" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "'  AND wrn_dtm_AbsentDay<>'" & WkFromDate & "'" & " AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & WkFromDate & "' AND ohs_txt_BoothNumber=WR.wrn_txt_BoothNumber)"


                ' Leaves out weekly reservations whose booth has since been taken. That covers
                ' monthly rentals for today's weekday, combined weekly rentals up to this week's
                ' start, today's open daily rentals, combined monthly rentals up to the Cmo month,
                ' and later weekly rentals on the same weekday. The date lists restrict the
                ' monthly and combined matches to rentals active today.
                SQLQuery = SQLQuery & "  and wrn_txt_BoothNumber not in ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=WR.wrn_txt_BoothNUmber and mrn_bln_Deleted='False' and " & _
                    "mrn_txt_RentalyearMonth>=Left(Convert(Varchar,dateadd(WW,1,dateadd(d,-dbo.weekday(WR.wrn_dtm_RentalWeekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ")+1,WR.wrn_dtm_rentalWeekday)),112),6) and mrn_txt_rentalyearmonth <='" & PrvWkBeforeMnList & "' and mrn_bln_" & Format(WkFromDate, "dddd") & "='True'" & mrDateList & ") and wrn_txt_BoothNumber" & _
                     " not in (select cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=WR.wrn_txt_BoothNumber and cwr_bln_Deleted='False' and " & _
                     " cwr_dtm_RentalWeekday>=dateadd(WW,1,DateAdd(d, -dbo.Weekday(WR.wrn_dtm_rentalWeekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ") + 1, WR.wrn_dtm_rentalWeekday)) and cwr_dtm_rentalWeekday<='" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "'" & cwDateList & ") and wrn_txt_BoothNumber NOT IN" & _
                     "(select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=WR.wrn_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(WkFromDate, dateFormat) & "' AND drn_bln_CloseOut='False')" & _
                     " and wrn_txt_BoothNumber NOT IN (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and " & _
                     " cmr_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(ww,1,dateadd(d,-dbo.weekday(WR.wrn_dtm_rentalWeekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ")+1,WR.wrn_dtm_rentalWeekday)),112),6) and cmr_txt_rentalyearMonth<='" & PrvWkBeforeMnListCmo & "'" & cmDateList & " and cmr_txt_boothNumber=WR.wrn_txt_BoothNumber) and wrn_txt_BoothNumber NOT IN (Select wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber=WR.wrn_txt_BoothNUmber and " & _
                     " wrn_num_Deletionlog=0 and dbo.Weekday(wrn_dtm_RentalWeekday,1)=" & Weekday(WkFromDate, FirstDayOfWeek.Sunday) & " and wrn_dtm_RentalWeekday>=Dateadd(WW,1,WR.wrn_dtm_RentalWeekday) and wrn_dtm_RentalWeekday<='" & Format(WkFromDate, dateFormat) & "') UNION "

            End If
            ' Combined weekly reservations must carry today's day flag, start in an earlier week
            ' and still be inside MaxReservedWeeks weeks.
            If MaxReservedWeeks > 0 Then

                SQLQuery = SQLQuery & " select cwr_txt_BoothNUmber  as  boothnumber,cwr_num_VendorId as vendorID FROM CombinedWeeklyRentals AS CW WHERE cwr_bln_Deleted='False' and cwr_bln_BoothReserved='true' and cwr_bln_" & Format(WkFromDate, "dddd") & "='True' and cwr_dtm_rentalWeekday<'" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "' and dateadd(ww," & MaxReservedWeeks & ",cwr_dtm_rentalweekday) >= '" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "'  AND cwr_dtm_AbsentDay<>'" & WkFromDate & "' AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & WkFromDate & "' AND ohs_txt_BoothNumber=CW.cwr_txt_BoothNumber)"

                ' Later monthly and combined monthly rentals are bounded by the month of the day
                ' Wd days after the week start. With a Sunday start and Wd 2, that is Tuesday's
                ' month. Daily rentals are checked up to the week start plus 6 days, only on
                ' market weekdays.
                If Not exMr Then
                    'Not exist a combine weekly rental reservations and weekly rentals and monthly rentals for the current month. The select statement is to find the weekly boothnumber that are not rented for month end ,that should be determined.

                    SQLQuery = SQLQuery & " and cwr_txt_boothNumber NOT IN ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=CW.cwr_txt_BoothNUmber and mrn_bln_Deleted='False' and " & _
                     " mrn_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and mrn_txt_RentalyearMonth<='" & Format(DateAdd("d", Wd, DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate)), "yyyyMM") & "'" & mrDateList & ") and cwr_txt_BoothNumber" & _
                     " not in (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CW.cwr_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_dtm_Rentalday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)" & _
                     " and drn_dtm_rentalDay <='" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 7, WkFromDate), dateFormat) & "' and drn_bln_CloseOut='False' AND dbo.weekday(drn_dtm_Rentalday,1) in (" & WeekDaysList & ")) and cwr_txt_BoothNumber NOT IN " & _
                     " (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and cmr_txt_rentalyearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and cmr_txt_rentalyearMonth<='" & Format(DateAdd("d", Wd, DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate)), "yyyyMM") & "'" & cmDateList & " and cmr_txt_boothNumber=CW.cwr_txt_BoothNumber) and cwr_txt_boothNumber NOT IN " & _
                    " (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_num_deletionlog=0 and wrn_txt_BoothNumber=CW.cwr_txt_boothNumber and " & _
                    " dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)>=dateadd(ww,1,CW.cwr_dtm_rentalWeekday) and dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)<='" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "')" & " and cwr_txt_BoothNumber NOT IN (SELECT cwr_txt_BoothNumber FROM COmbinedWeeklyRentals WHERE cwr_bln_Deleted='False' and cwr_dtm_RentalWeekday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)and cwr_dtm_RentalWeekday<='" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "'" & cwDateList & " and cwr_txt_BoothNumber=CW.cwr_txt_BoothNumber) UNION "

                ElseIf exMr Then

                    ' Unlike the other branch, this one checks daily rentals on every weekday. Its
                    ' last exclusion counts only later combined weekly rentals that carry today's
                    ' day flag and started on or before today.
                    SQLQuery = SQLQuery & " and cwr_txt_boothNumber NOT IN ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=CW.cwr_txt_BoothNUmber and mrn_bln_Deleted='False' and " & _
                      " mrn_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and mrn_txt_RentalyearMonth<='" & Format(DateAdd("d", Wd, DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate)), "yyyyMM") & "'" & mrDateList & ") and cwr_txt_BoothNumber not in (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CW.cwr_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_bln_CloseOut='False' AND drn_dtm_Rentalday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)" & _
                      " and drn_dtm_rentalDay <='" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 7, WkFromDate), dateFormat) & "') and cwr_txt_BoothNumber NOT IN " & _
                      " (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and cmr_txt_rentalyearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and cmr_txt_rentalyearMonth<='" & Format(DateAdd("d", Wd, DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate)), "yyyyMM") & "'" & cmDateList & " and cmr_txt_boothNumber=CW.cwr_txt_BoothNumber) and cwr_txt_boothNumber NOT IN " & _
                     " (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_num_deletionlog=0 and wrn_txt_BoothNumber=CW.cwr_txt_boothNumber and " & _
                     " dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)>=dateadd(ww,1,CW.cwr_dtm_rentalWeekday) and dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(MaxWeekEndDay = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)<='" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "')" & " and cwr_txt_BoothNumber NOT IN (SELECT cwr_txt_BoothNumber FROM COmbinedWeeklyRentals WHERE cwr_bln_Deleted='False' and cwr_dtm_RentalWeekday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)and cwr_dtm_RentalWeekday<='" & Format(DateAdd("d", -Weekday(WkFromDate, IIf(MaxWeekEndDay = 7, 1, 2)) + 1, WkFromDate), dateFormat) & "' and cwr_txt_BoothNumber=CW.cwr_txt_BoothNumber and cwr_bln_" & Format(WkFromDate, "dddd") & "='True' " & " AND cwr_dtm_RentalStartDate<='" & WkFromDate & "') UNION "

                End If

            End If
            If MaxReservedMonths > 0 Then  'Find Monthly reserved rentals for future month(s) 

                ' Combined monthly reservations use the Cmo year-month, in the same reservation
                ' window as monthly rentals, and must carry today's day flag.
                SQLQuery = SQLQuery & " SELECT cmr_txt_BoothNumber as  boothnumber,cmr_num_VendorId as vendorID FROM CombinedMonthlyRentals AS CM where cmr_bln_BoothReserved='true' and cmr_bln_Deleted='False' and cmr_txt_RentalyearMonth<'" & PrvWkBeforeMnListCmo & "' and " & _
                 "left(convert(varchar,dateadd(m," & MaxReservedMonths & ",right(cmr_txt_rentalyearMonth,2) + '/01/' +left(cmr_txt_rentalyearMonth,4)),112),6) >='" & PrvWkBeforeMnListCmo & "' and cmr_bln_" & Format(WkFromDate, "dddd") & "='True' AND cmr_dtm_AbsentDay<>'" & WkFromDate & "'" & " AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & WkFromDate & "' AND ohs_txt_BoothNumber=CM.cmr_txt_BoothNumber)"


                ' Two daily-rental exclusions together drop any booth with a daily rental today,
                ' whether or not it is closed out. Later monthly, weekly, combined weekly and
                ' combined monthly rentals from the month after the reservation also remove the
                ' booth.
                SQLQuery = SQLQuery & " and cmr_txt_BoothNumber not in ( select mrn_txt_BoothNumber FROM MonthlyRentals " & _
            "WHERE mrn_txt_BoothNumber=CM.cmr_txt_BoothNUmber and mrn_bln_Deleted='False' and mrn_txt_RentalyearMonth>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and mrn_txt_RentalyearMonth <= '" & PrvWkBeforeMnList & "')" & _
            " and cmr_txt_BoothNumber not in (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE left(convert(varchar,wrn_dtm_RentalWeekday,112),6)>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and left(convert(varchar,wrn_dtm_RentalWeekday,112),6) <='" & Format(WkFromDate, "yyyyMM") & "' and wrn_txt_BoothNumber=CM.cmr_txt_BoothNumber)" & _
            " and cmr_txt_BoothNumber NOT IN (select cwr_txt_BoothNumber  FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=CM.cmr_txt_BoothNumber and cwr_bln_Deleted='False' and Left(Convert(Varchar,dateadd(d," & pday & ",cwr_dtm_RentalWeekday),112),6)>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and Left(Convert(Varchar,dateadd(d," & pday & ",cwr_dtm_rentalWeekday),112),6)<='" & Format(WkFromDate, "yyyyMM") & "')" & _
            " and cmr_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE  drn_txt_BoothNumber=CM.cmr_txt_BoothNUmber AND drn_bln_CloseOut='False' AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(WkFromDate, dateFormat) & "')" & _
            " and cmr_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CM.cmr_txt_BoothNUmber AND drn_bln_CloseOut='True' AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(WkFromDate, dateFormat) & "')" & _
            "  and cmr_txt_BoothNumber NOT IN (SELECT cmr_txt_BoothNumber FROM COmbinedMOnthlyRentals WHERE cmr_bln_Deleted='False' and cmr_txt_BoothNumber=CM.cmr_txt_BoothNumber and cmr_txt_RentalYearMonth >=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and cmr_txt_rentalyearmonth<='" & PrvWkBeforeMnListCmo & "')" & _
            "  UNION "

            End If
            ' Each appended SELECT ends with "UNION " (6 characters), so removing the last six
            ' characters leaves a valid query.
            SQLQuery = Left(SQLQuery, Len(SQLQuery) - 6)

            getReservedBooths = SQLQuery
        Else
            ' An empty result tells LoadWalkThroughData to use today's rentals alone.
            getReservedBooths = ""
        End If


        getReservedBooths = getReservedBooths
    End Function
    ''' <summary>
    ''' Fetches one observation by its numeric id. The id is the last field of each
    ''' LoadMarketWalkThroughNotes record.
    ''' </summary>
    Public Shared Function LoadMarketWalkThroughPhoto(ByVal SerNo As String) As String
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As String = String.Empty
        Dim Str_Result As String = String.Empty

        Try
            ' Int64.Parse throws on a non-numeric SerNo, which the Catch turns into the error
            ' text. A NULL photo becomes '' in SQL, so the first field is then blank instead of
            ' Base64 text.
            Str = "select  case when mwo_txt_PhotoFile IS NULL then '' else  dbo.f_BinaryToBase64(mwo_txt_PhotoFile) end as ImagetoShow,mwo_mem_WalthroughNotes,mwo_txt_BoothNumber,mwo_txt_VendorName,(select orc_txt_Description from OtherRentalCharges where orc_seq_otherRentalChargeId =  MarketWalkThroughCounterFitObservations.mwo_num_OtherItemID) as Violation FROM MarketWalkThroughCounterFitObservations where mwo_Seq_ObservationID =" & Int64.Parse(SerNo) & ""

            Mdm.SQLQuery = Str
            SMCmd.CommandText = Str
            Mdm.GetDataSet(DSRecord, SMCmd)
            If DSRecord.Tables(0).Rows.Count > 0 Then

                ' The five fields are joined by "§" in this order: Base64 photo, notes, booth,
                ' vendor name, violation description.
                Str_Result = DSRecord.Tables(0).Rows(0).Item(0).ToString & "§" & DSRecord.Tables(0).Rows(0).Item(1).ToString & "§" & DSRecord.Tables(0).Rows(0).Item(2).ToString & "§" & DSRecord.Tables(0).Rows(0).Item(3).ToString & "§" & DSRecord.Tables(0).Rows(0).Item(4).ToString

            Else
                Str_Result = "There are no Photos of WalkThroughs"
            End If
        Catch ex As Exception
            Str_Result = "Error occurred while accessing Market WalkThrough Photo " & vbCrLf & ex.Message
        Finally
            Mdm = Nothing
        End Try
        Return Str_Result
    End Function
    ''' <summary>
    ''' Lists every counterfeit observation for the vendor, newest id first. Each record is
    ''' "date&lt;&gt; booth&lt;&gt; violation&lt;&gt; Y|N&lt;&gt; observationId§". Y means the photo
    ''' column holds data.
    ''' </summary>
    Public Shared Function LoadMarketWalkThroughNotes(ByVal VendorID As Long, ByVal BoothNum As String) As String
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As String = String.Empty
        Dim Str_Result As String = String.Empty
        Dim RecCount As Integer = 0
        Dim SeqNo As String = String.Empty
        Dim BoothNumber As String = String.Empty
        Dim VendorName As String = String.Empty
        Dim Violation As String = String.Empty
        Dim WalkThrDate As String = String.Empty
        Dim Photo As String = String.Empty
        Dim ImageToShow As String = String.Empty


        Try
            ' The inner join drops observations whose violation id has no OtherRentalCharges row.
            Str = "select mwo_dtm_SynchronizationDate as MWDate,mwo_txt_BoothNumber as BoothNum,orc_txt_Description as Violation,(CASE WHEN datalength(mwo_txt_PhotoFile)>0 THEN 'Y' ELSE 'N' END ) as Photo,mwo_Seq_ObservationID as SeqNo  from MarketWalkThroughCounterFitObservations inner join OtherRentalCharges on orc_seq_otherRentalChargeId=mwo_num_OtherItemID where mwo_num_VendorId=" & VendorID & " order by SeqNo Desc"
            Mdm.SQLQuery = Str
            SMCmd.CommandText = Str
            Mdm.GetDataSet(DSRecord, SMCmd)
            If DSRecord.Tables(0).Rows.Count > 0 Then

                For RecCount = 0 To DSRecord.Tables(0).Rows.Count - 1
                    WalkThrDate = Format(DSRecord.Tables(0).Rows(RecCount).Item(0), "MM/dd/yyy")
                    BoothNumber = DSRecord.Tables(0).Rows(RecCount).Item(1).ToString
                    Violation = DSRecord.Tables(0).Rows(RecCount).Item(2).ToString
                    Photo = DSRecord.Tables(0).Rows(RecCount).Item(3).ToString
                    ImageToShow = DSRecord.Tables(0).Rows(RecCount).Item(4).ToString

                    ' ImageToShow holds the observation id, not image data; the caller passes it
                    ' back to LoadMarketWalkThroughPhoto to fetch the picture.
                    Str_Result = Str_Result & WalkThrDate & "<> " & BoothNumber & "<> " & Violation & "<> " & Photo & "<> " & ImageToShow & "§"
                Next

            Else
                Str_Result = "There are no records of WalkThroughs"
            End If
        Catch ex As Exception
            Str_Result = "Error occurred while accessing Market WalkThrough Details " & vbCrLf & ex.Message
        Finally
            Mdm = Nothing
        End Try
        Return Str_Result
    End Function

    'set up functions for walk through
    Public Shared Function LoadWalkThroughSetupDetails() As String
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As String = String.Empty
        Dim Str_Result As String = String.Empty
        Dim RecCount As Integer
        Dim CutOff As String = String.Empty
        Dim ApplyFine As String = String.Empty

        ' No Try block is used here, so a database failure propagates to the caller instead of
        ' becoming a message. The result is "CutOff§ ApplyFine". Several Sysparms rows would be
        ' concatenated with no separator between them.
        Str = "select spm_num_CutOffViolations as CutOff,spm_bln_ApplyViolationFine as ApplyFine from sysparms"
        Mdm.SQLQuery = Str
        SMCmd.CommandText = Str
        Mdm.GetDataSet(DSRecord, SMCmd)
        If DSRecord.Tables(0).Rows.Count > 0 Then
            For RecCount = 0 To DSRecord.Tables(0).Rows.Count - 1
                CutOff = DSRecord.Tables(0).Rows(RecCount).Item(0).ToString
                ApplyFine = DSRecord.Tables(0).Rows(RecCount).Item(1).ToString
                Str_Result = Str_Result & CutOff & "§ " & ApplyFine
            Next
        Else
            Str_Result = "Error Loading WalkTHrough Details"
        End If


        Return Str_Result
    End Function
    ''' <summary>
    ''' Saves a whole walk-through sent as one string: records are split by ";" and fields by "œ".
    ''' Each record inserts, deletes or updates one observation, depending on whether it carries
    ''' notes and whether its stored walk-through id matches this one. The header row is then
    ''' inserted or updated. It returns False on any exception.
    ''' </summary>
    Public Shared Function SaveWalkThroughData(ByVal StringList As String, ByVal Str_MW_UserID As String, ByVal strAndroidDevId As String, ByVal IsTransPending As String, ByVal WalkID As String) As Boolean
        Dim blnSavewalkThruObservation As Boolean
        Dim ConObj As New clsDBFunctions
        Dim Result As Boolean
        Dim Intcount As Integer = 0
        Dim strErrString As String = String.Empty
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DsTemp As New DataSet
        Dim StrQuery As String = String.Empty
        Dim StrVerId As String = String.Empty
        Dim StrObservtn As String = String.Empty
        Dim StrModified As String = String.Empty
        Dim NumWalkthroughID As Long = 0
        Dim i As Integer = 0
        Dim StrBooth As String = String.Empty
        Dim strVenId As String = String.Empty
        Dim StrVendorName As String = String.Empty
        Dim StrVendorNo As String = String.Empty
        Dim lngExistingSerNum As Long = 0
        Dim longSingleItem As String = String.Empty
        Dim StrBlWrkThroghId As String = String.Empty
        Dim dateNwTime As Date = Date.Now

        Dim walkTime() As String
        Dim walkThru() As String
        Dim PhotoBs64 As Byte()
        Dim CurrDate As DateTime = System.DateTime.Today
        Dim CurrTime As DateTime = TimeOfDay

        Dim blnSaveWalkThroughData As Boolean = False
        Dim blnIsSyncPending As Boolean = False
        Dim objSqlParam As New SqlClient.SqlParameter
        Dim objSqlParamPic As New SqlClient.SqlParameter
        Try
            ' "True" marks the walk-through as still pending. Any other value makes the header
            ' "Completed" and stamps its completed time with the current time.
            If IsTransPending.Trim = "True" Then
                blnIsSyncPending = False
            Else
                blnIsSyncPending = True
            End If

            StrBlWrkThroghId = StringList.ToString
            StrBlWrkThroghId = StrBlWrkThroghId.Trim

            ' Trailing separators produce empty entries, which the loop skips.
            walkTime = StrBlWrkThroghId.Split(";"c)

            ' An empty WalkID starts a new walk-through numbered max+1; the header is inserted
            ' after the loop, so the observations are written before their header exists.
            If WalkID = "" Then
                NumWalkthroughID = GetMaxWalkthroughID()
                blnSavewalkThruObservation = False
            Else
                NumWalkthroughID = Convert.ToInt64(Val(WalkID.ToString.Trim))
                blnSavewalkThruObservation = True
            End If

            For iCount As Integer = 0 To walkTime.Length - 1
                If walkTime(iCount) <> "" Then
                    ' Field layout used below: 0 notes, 1 warning text (stored as the counterfeit
                    ' warning), 2 vendor name, 3 stored walk-through id, 5 Base64 photo, 6 vendor
                    ' number, 7 verification id, 8 booth. A record needs at least 9 fields.
                    walkThru = walkTime(iCount).Split("œ"c)
                    StrObservtn = ""
                    StrVenId = ""
                    StrVendorName = ""
                    StrModified = ""
                    StrVendorNo = ""
                    StrVerId = ""
                    StrBooth = ""
                    i = 0
                    longSingleItem = ""
                    Dim k As Integer = walkThru.Length
                    If walkThru(3).ToString.Trim <> "" Or walkThru(3).ToString.Trim <> "0" Then
                        lngExistingSerNum = Convert.ToInt64(Val(walkThru(3).ToString.Trim))
                    End If
                    ' Case one: there are notes, and the record belongs to another walk-through or
                    ' is new. Any observation already stored today for this booth and vendor is
                    ' deleted first, so a resubmission replaces the row instead of duplicating it.
                    If walkThru(0).Trim.ToString.Equals("") = False And NumWalkthroughID <> lngExistingSerNum Then
                        StrObservtn = walkThru(0).ToString.Trim
                        StrVenId = walkThru(1).ToString.Trim
                        StrVendorName = walkThru(2).ToString.Trim
                        PhotoBs64 = Convert.FromBase64String(walkThru(5).ToString.Trim)
                        StrVendorNo = walkThru(6).ToString.Trim
                        StrVerId = walkThru(7).ToString.Trim
                        StrBooth = walkThru(8).ToString.Trim
                        GetVendorProductDet(Convert.ToInt64(StrVendorNo), i, longSingleItem)
                        ' The one parameter object is reused for every record. Clearing the
                        ' command's parameters after each run detaches it, since a SqlParameter
                        ' may belong to only one collection at a time.
                        objSqlParam.SqlDbType = SqlDbType.Binary
                        objSqlParam.ParameterName = "pic"
                        objSqlParam.Value = PhotoBs64
                        ' The delete matches the synchronization date, which is today's date, so
                        ' only observations saved today for this booth and vendor are replaced.
                        StrQuery = " delete from MarketWalkThroughCounterFitObservations where mwo_dtm_SynchronizationDate='" & CurrDate & "' and "
                        StrQuery = StrQuery & " mwo_txt_BoothNumber='" & Replace(Trim(StrBooth), "'", "''") & "' and mwo_num_VendorId =" & Val(Convert.ToInt64(StrVendorNo.ToString)) & ""
                        ConObj.SQLQuery = StrQuery
                        ConObj.ExecuteQuery()

                        StrQuery = " INSERT INTO MarketWalkThroughCounterFitObservations (mwo_num_WalkthroughID, mwo_txt_BoothNumber,mwo_num_VendorId, "
                        StrQuery = StrQuery & " mwo_txt_VendorName, mwo_num_ProductId, mwo_num_ProducName,mwo_mem_WalthroughNotes,mwo_txt_CounterfitWarning, "
                        StrQuery = StrQuery & " mwo_txt_VerificationID, mwo_txt_PhotoFile, mwo_bln_Sync, "
                        StrQuery = StrQuery & " mwo_dtm_SynchronizationDate, mwo_num_UserId) "


                        StrQuery = StrQuery & " VALUES (" & NumWalkthroughID & ", '" & Replace(StrBooth.Trim, "'", "''") & "', " & Convert.ToInt64(StrVendorNo) & ", "

                        StrQuery = StrQuery & "'" & Replace(StrVendorName, "'", "''") & "'," & i & ",'" & Replace(longSingleItem, "'", "''") & "','" & Replace(StrObservtn, "'", "''") & "','" & Replace(StrVenId, "'", "''") & "', "

                        StrQuery = StrQuery & "'" & Replace(StrVerId, "'", "''") & "',@pic,'" & True & "',"
                        StrQuery = StrQuery & "'" & CurrDate & "'," & Convert.ToInt64(Str_MW_UserID) & ")"

                        SMCmd = New SqlClient.SqlCommand(StrQuery)
                        SMCmd.Parameters.Add(objSqlParam)
                        ConObj.SQLQuery = StrQuery
                        ConObj.ExecuteQuery(SMCmd)
                        SMCmd.Parameters.Clear()
                        Result = True
                    ElseIf walkThru(0).Trim.ToString.Equals("") = True And NumWalkthroughID = lngExistingSerNum Then
                        If Val(Convert.ToInt64(WalkID.ToString)) > 0 Then

                            StrVendorNo = walkThru(6).ToString.Trim
                            StrBooth = walkThru(8).ToString.Trim
                            StrQuery = " delete from MarketWalkThroughCounterFitObservations where  mwo_num_WalkthroughID=" & Val(Convert.ToInt64(WalkID.ToString)) & " and "
                            StrQuery = StrQuery & " mwo_txt_BoothNumber='" & Replace(Trim(StrBooth), "'", "''") & "' and mwo_num_VendorId =" & Val(Convert.ToInt64(StrVendorNo.ToString)) & ""
                            ConObj.SQLQuery = StrQuery
                            ConObj.ExecuteQuery()
                            Result = True
                        End If
                    ElseIf walkThru(0).Trim.ToString.Equals("") = False And NumWalkthroughID = lngExistingSerNum Then
                        ' Case three: notes on an observation of this walk-through. It updates the
                        ' notes, photo and user in place, keyed by walk-through, booth and vendor.
                        If Val(Convert.ToInt64(WalkID.ToString)) > 0 Then
                            StrVendorNo = walkThru(6).ToString.Trim
                            StrBooth = walkThru(8).ToString.Trim
                            StrObservtn = walkThru(0).ToString.Trim
                            StrQuery = ""
                            PhotoBs64 = Convert.FromBase64String(walkThru(5).ToString.Trim)
                            objSqlParamPic.SqlDbType = SqlDbType.Binary
                            objSqlParamPic.ParameterName = "pic1"
                            objSqlParamPic.Value = PhotoBs64
                            StrQuery = " update MarketWalkThroughCounterFitObservations set mwo_num_UserId=" & Convert.ToInt64(Str_MW_UserID) & ",mwo_mem_WalthroughNotes='" & Replace(StrObservtn, "'", "''") & "'" & ", mwo_txt_PhotoFile=@pic1 where  mwo_num_WalkthroughID=" & Val(Convert.ToInt64(WalkID.ToString)) & " and "
                            StrQuery = StrQuery & " mwo_txt_BoothNumber='" & Replace(Trim(StrBooth), "'", "''") & "' and mwo_num_VendorId =" & Val(Convert.ToInt64(StrVendorNo.ToString)) & ""
                            SMCmd = New SqlClient.SqlCommand(StrQuery)
                            SMCmd.Parameters.Add(objSqlParamPic)
                            ConObj.SQLQuery = StrQuery
                            ConObj.ExecuteQuery(SMCmd)
                            SMCmd.Parameters.Clear()
                            Result = True
                        End If
                    End If
                End If
            Next

            ' A new walk-through gets its header here. The completed time column is written only
            ' for completed walk-throughs, so it stays NULL while the walk-through is pending.
            If blnSavewalkThruObservation = False Then
                StrQuery = ""
                StrQuery = " INSERT INTO MarketWalkthrough (mwt_seq_WalkthroughID, mwt_num_UserId,mwt_dtm_TransactionDateTime, "
                If blnIsSyncPending = True Then
                    StrQuery = StrQuery & " mwc_dtm_CompletedDateTime, "
                End If
                StrQuery = StrQuery & " mwc_txt_WalkthroughStatus, mwt_txt_DeviceID,mwt_bln_Sync,"
                StrQuery = StrQuery & " mwt_txt_MRUpdateStatus) "
                StrQuery = StrQuery & " VALUES (" & NumWalkthroughID & ", " & Convert.ToInt64(Str_MW_UserID) & ", '" & dateNwTime & "', "
                If blnIsSyncPending = True Then
                    StrQuery = StrQuery & " '" & dateNwTime & "', "
                End If
                StrQuery = StrQuery & "'" & IIf(blnIsSyncPending = False, "Pending", "Completed") & "','" & Replace(GetTabletName(strAndroidDevId), "'", "''") & "','" & True & "',"
                StrQuery = StrQuery & "'" & "MRUpdated" & "')"
                ConObj.SQLQuery = StrQuery
                ConObj.ExecuteQuery()
                Result = True
            Else
                StrQuery = ""
                ' An existing header gets its status and sync time refreshed, and a completed time
                ' as well when it is completed.
                StrQuery = " update MarketWalkthrough set "
                If blnIsSyncPending = True Then
                    StrQuery = StrQuery & "  mwc_dtm_CompletedDateTime = '" & dateNwTime & "', "
                End If
                StrQuery = StrQuery & " mwc_txt_WalkthroughStatus='" & IIf(blnIsSyncPending = False, "Pending", "Completed") & "' ,"
                StrQuery = StrQuery & "mwt_dtm_SynchronizationDate = '" & dateNwTime & "' "
                StrQuery = StrQuery & " where mwt_seq_WalkthroughID = " & Val(WalkID) & " "
                ConObj.SQLQuery = StrQuery
                ConObj.ExecuteQuery()
                Result = True
            End If


        Catch ex As Exception
            ' The message is kept only locally; the caller receives False.
            strErrString = "Error occurred while Saving the Market WalkThrough Details " & vbCrLf & ex.Message
            Result = False
            ex.Message.ToString()
        Finally
            ConObj = Nothing
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Inserts one observation with the violation resolved by name. It then returns how many
    ''' observations the vendor now has for that violation, or the error text on failure.
    ''' </summary>
    Public Shared Function SaveWalkThroughObservationDetails(ByVal WalkID As String, ByVal StrVenId As String, _
    ByVal StrVendorName As String, ByVal StrBoothNum As String, ByVal StrViolation As String, ByVal StrMRNotes As String, ByVal StrImage As String, _
    ByVal Str_MW_UserID As String) As String
        Dim lngViolationID As Long
        Dim ConObj As New clsDBFunctions
        Dim Result As Boolean = False
        Dim Intcount As Integer = 0
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DsTemp As New DataSet
        Dim StrQuery As String = String.Empty
        Dim StrModified As String = String.Empty
        Dim NumWalkthroughID As Long = 0
        Dim i As Integer = 0
        Dim lngExistingSerNum As Long = 0
        Dim longSingleItem As String = String.Empty
        Dim dateNwTime As Date = Date.Now

        Dim PhotoBs64 As Byte()
        Dim CurrDate As DateTime = System.DateTime.Today
        Dim CurrTime As DateTime = TimeOfDay

        Dim blnIsSyncPending As Boolean = False
        Dim objSqlParam As New SqlClient.SqlParameter
        Dim strOuptTransId As String = String.Empty

        Try

            NumWalkthroughID = Convert.ToInt64(Val(WalkID.ToString.Trim))
            PhotoBs64 = Convert.FromBase64String(StrImage)
            ' Both lookups leave 0 (and an empty product name) when nothing matches, so the row is
            ' still inserted with a violation id of 0.
            GetVendorProductDet(Convert.ToInt64(StrVenId), i, longSingleItem)
            GetViolationID(lngViolationID, StrViolation)
            objSqlParam.SqlDbType = SqlDbType.Binary
            objSqlParam.ParameterName = "pic"
            objSqlParam.Value = PhotoBs64

            StrQuery = ""
            StrQuery = " INSERT INTO MarketWalkThroughCounterFitObservations (mwo_num_WalkthroughID, mwo_txt_BoothNumber,mwo_num_VendorId, "
            StrQuery = StrQuery & " mwo_txt_VendorName, mwo_num_ProductId, mwo_num_ProducName,mwo_mem_WalthroughNotes,mwo_txt_CounterfitWarning, "
            StrQuery = StrQuery & " mwo_txt_VerificationID,mwo_bln_Sync, "
            ' The photo column and the @pic parameter are added only when an image was sent, so an
            ' observation without a picture leaves the column NULL.
            If Trim(StrImage) <> "" Then
                StrQuery = StrQuery & "mwo_txt_PhotoFile,"
            End If
            StrQuery = StrQuery & " mwo_dtm_SynchronizationDate, mwo_num_UserId,mwo_num_OtherItemID) "


            StrQuery = StrQuery & " VALUES (" & NumWalkthroughID & ", '" & Replace(StrBoothNum.Trim, "'", "''") & "', " & Convert.ToInt64(StrVenId) & ", "

            StrQuery = StrQuery & "'" & Replace(StrVendorName, "'", "''") & "'," & i & ",'" & Replace(longSingleItem, "'", "''") & "','" & Replace(StrMRNotes, "'", "''") & "','" & "Warning" & "', "

            StrQuery = StrQuery & "'" & StrModified & "','" & True & "',"
            If Trim(StrImage) <> "" Then
                StrQuery = StrQuery & "@pic,"
            End If
            ' The counterfeit warning column always receives the literal "Warning".
            StrQuery = StrQuery & "'" & CurrDate & "'," & Convert.ToInt64(Str_MW_UserID) & "," & lngViolationID & ")"

            SMCmd = New SqlClient.SqlCommand(StrQuery)
            If Trim(StrImage) <> "" Then
                SMCmd.Parameters.Add(objSqlParam)
            End If
            ConObj.SQLQuery = StrQuery
            ConObj.ExecuteQuery(SMCmd)
            SMCmd.Parameters.Clear()
            Result = True
            If Result = True Then
                StrQuery = ""
                ' The count covers every walk-through, not just this one, and includes the row
                ' just inserted. Under Option Strict Off the Long is converted to text for the
                ' return value.
                StrQuery = "select COUNT(*) from MarketWalkThroughCounterFitObservations where mwo_num_VendorId =" & Convert.ToInt64(StrVenId) & " and mwo_num_OtherItemID =" & lngViolationID & ""

            End If
            ConObj.SQLQuery = StrQuery
            SMCmd.CommandText = StrQuery
            ConObj.GetDataSet(DsTemp, SMCmd)
            If DsTemp.Tables(0).Rows.Count > 0 Then
                strOuptTransId = Convert.ToInt64(DsTemp.Tables(0).Rows(0).Item(0))
            Else
                strOuptTransId = 0
            End If
            DsTemp.Dispose()

        Catch ex As Exception
            strOuptTransId = "Error occurred while Saving the Market WalkThrough Details " & vbCrLf & ex.Message
            Result = False
            ex.Message.ToString()
        Finally
            ConObj = Nothing
        End Try

        Return strOuptTransId
    End Function
    ''' <summary>
    ''' Opens or closes a walk-through header. An empty WalkID inserts a Pending header and returns
    ''' its new id; otherwise the header is marked Completed and an empty string is returned.
    ''' </summary>
    Public Shared Function SaveWalkThroughHeader(ByVal Str_MW_UserID As String, ByVal strAndroidDevId As String, ByVal WalkID As String) As String
        Dim ConObj As New clsDBFunctions
        Dim Result As Boolean
        Dim Intcount As Integer = 0
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DsTemp As New DataSet
        Dim Str As String = String.Empty
        Dim NumWalkthroughID As Long = 0
        Dim dateNwTime As Date = Date.Now
        Dim StrBlTranId As String = String.Empty
        Dim CurrDate As DateTime = System.DateTime.Today
        Dim CurrTime As DateTime = TimeOfDay

        Try
            If WalkID.Trim = "" Then
                Str = ""
                Str = " INSERT INTO MarketWalkthrough (mwt_seq_WalkthroughID, mwt_num_UserId,mwt_dtm_TransactionDateTime, "
                Str = Str & " mwc_txt_WalkthroughStatus, mwt_txt_DeviceID,mwt_bln_Sync,"
                Str = Str & " mwt_txt_MRUpdateStatus) "
                Str = Str & " VALUES (" & GetMaxWalkthroughID() & ", " & Convert.ToInt64(Str_MW_UserID) & ", '" & dateNwTime & "', "
                ' Both calls run before the insert executes, so they return the same max+1 value
                ' and the returned id matches the inserted row.
                StrBlTranId = GetMaxWalkthroughID()
                Str = Str & "'Pending','" & Replace(GetTabletName(strAndroidDevId), "'", "''") & "','" & True & "',"
                Str = Str & "'" & "MRUpdated" & "')"
                ConObj.SQLQuery = Str
                ConObj.ExecuteQuery()
                Result = True
            Else
                ' Closing stamps both the completed time and the sync time with the same current
                ' time.
                Str = ""
                Str = " update MarketWalkthrough set "
                Str = Str & "  mwc_dtm_CompletedDateTime = '" & dateNwTime & "', "
                Str = Str & " mwc_txt_WalkthroughStatus='" & "Completed" & "' ,"
                Str = Str & "mwt_dtm_SynchronizationDate = '" & dateNwTime & "' "
                Str = Str & " where mwt_seq_WalkthroughID = " & Val(WalkID) & " "
                ConObj.SQLQuery = Str
                ConObj.ExecuteQuery()
                Result = True

            End If


        Catch ex As Exception
            StrBlTranId = "Error occurred while Loading Other Item Details " & vbCrLf & ex.Message
            Result = False
            ex.Message.ToString()
        Finally
            ConObj = Nothing
        End Try

        Return StrBlTranId
    End Function
    ''' <summary>
    ''' Records a paid violation fine in this order: account receipt, daily other-rental line,
    ''' vendor balance, then payment. When payment mode "3" applies, it may also update the Verifone
    ''' unsaved table. It returns "True§receiptId§priorBalance", or error text.
    ''' </summary>
    Public Shared Function SaveMarketWalkThroughFine(ByVal OtherItemID As String, ByVal OtherItemCatID As String, ByVal VendorID As String, ByVal BoothNum As String, ByVal OtherItemCharge As String, ByVal PaidAmount As String _
                                                    , ByVal UserId As String, ByVal DeviceID As String, ByVal PaymentMode As String, ByVal Str_VerisignTransactionId As String, ByVal Str_VerisignTransactionType As String, ByVal Str_InstrumentNo As String) As String
        Dim OutputMsg As String
        Dim ConObj As New clsDBFunctions
        Dim StrQuery As String = ""
        Dim sc As New SqlClient.SqlCommand
        Dim ds As New DataSet
        Dim StrVendorName As String = String.Empty
        Dim ReceiptedDate As String = Format(Now(), "MM/dd/yyyy")
        Dim ReceiptedTime As Date = TimeOfDay
        Dim OnAccount As Double = 0
        Dim blnChkIsCheck As Boolean = False
        Dim BTRewardsCost As Decimal
        Dim NumARCId As Long
        Dim strQuery1 As String = String.Empty
        Dim tempds As New DataSet
        Dim blnOnlineCC As String

        ' blnChkIsCheck is written to pay_bln_Balance in the payment row.
        If PaymentMode.Trim.ToString.Equals("3") Then
            blnChkIsCheck = True
        Else
            blnChkIsCheck = False
        End If

        Try
            StrQuery = "  "
            ConObj.SQLQuery = StrQuery.ToString
            sc.CommandText = StrQuery.ToString
            ConObj.GetDataSet(ds, sc)
            If OtherItemID.Trim <> "" Then
                OnAccount = 0

                StrQuery = " Select ven_cur_OnAccount,ven_txt_VendorName from Vendors where ven_seq_VendorId='" & Replace(VendorID, "'", "''") & "' "
                ConObj.SQLQuery = StrQuery.ToString
                sc.CommandText = StrQuery.ToString
                ConObj.GetDataSet(ds, sc)

                ' The stored on-account value is negated to give the prior balance. A missing
                ' vendor makes Rows(0) throw, so nothing is written and the error text is
                ' returned.
                OnAccount = ds.Tables(0).Rows(0).Item(0) * -1
                StrVendorName = ds.Tables(0).Rows(0).Item(1)
                ds.Dispose()

                StrQuery = ""
                StrQuery = " INSERT INTO Accountreceipts (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate,arc_cur_RentalChg,arc_cur_OtherChg,arc_cur_Paid,arc_num_UserId,  "
                StrQuery = StrQuery & " arc_cur_PriorBalance, arc_cur_RecoveryAmount,arc_num_RentalType,arc_dtm_SystemDate,arc_txt_PCName,arc_dtm_SystemTime)"
                StrQuery = StrQuery & " VALUES (" & Val(VendorID) & ", '" & Replace(StrVendorName, "'", "''") & "', '" & ReceiptedDate & "',0, " & Val(OtherItemCharge) & ", " & Val(PaidAmount) & ", " & Val(UserId) & ", "
                StrQuery = StrQuery & "" & OnAccount & "," & Val(OtherItemCharge) & ",1" & ",'" & ReceiptedDate & "','" & Replace(DeviceID, "'", "''") & "','" & ReceiptedTime & "')"
                ConObj.SQLQuery = StrQuery
                ConObj.ExecuteQuery()

                ' The receipt id is found again by date, time, user and device. This relies on
                ' ReceiptedTime being the exact value just inserted.
                NumARCId = clsGeneral.GetAccountReceiptIDByPcName(ReceiptedDate, ReceiptedTime, UserId, DeviceID)

                StrQuery = ""
                ' One unit of the violation item is billed at its charge, tied to the receipt and
                ' the booth.
                StrQuery = " INSERT INTO DailyOtherRentals (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_RentalDay,dor_num_Quantity,dor_num_AccountRecieptId,  "
                StrQuery = StrQuery & " dor_cur_UnitPrice, dor_cur_UnitRentalPrice,dor_num_Category,dor_txt_Reference,dor_txt_BoothNumber)"
                StrQuery = StrQuery & " VALUES (" & Val(VendorID) & ", " & Val(OtherItemID) & ", '" & ReceiptedDate & "', 1, " & NumARCId & ", "
                StrQuery = StrQuery & "" & Val(OtherItemCharge) & "," & Val(OtherItemCharge) & ", " & Val(OtherItemCatID) & " ,'Violation Fine From MobilRental','" & Replace(BoothNum, "'", "''") & "')"
                ConObj.SQLQuery = StrQuery
                ConObj.ExecuteQuery()



                StrQuery = ""
                ' The new stored value is -(prior + charge - paid). For example, stored -20 gives
                ' prior 20; with a charge of 50 and 30 paid, 20 + 20 = 40, and -40 is stored.
                StrQuery = " Update Vendors set ven_cur_OnAccount=" & Val(-1) * (OnAccount + (Val(OtherItemCharge) - Val(PaidAmount)))
                StrQuery = StrQuery & " where ven_seq_VendorId=" & Val(VendorID) & ""
                ConObj.SQLQuery = StrQuery
                ConObj.ExecuteQuery()

                BTRewardsCost = 0
                ' A positive reward cost adds earned points and cost columns to the payment row;
                ' otherwise those columns are left out.
                BTRewardsCost = clsGeneral.GetBTRewardPointsCost(1, NumARCId)

                StrQuery = ""
                If BTRewardsCost > 0 Then
                    StrQuery = ""
                    StrQuery = " INSERT INTO Payments (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid,pay_num_ModeOfPayment,pay_dtm_systemdate,pay_txt_VerisignTransactionId,pay_txt_VerisignTransactionType,pay_txt_InstrumentNo,pay_bln_Balance, Pay_int_EarnedPoints, Pay_int_RewardPointCost)  "
                    StrQuery = StrQuery & " VALUES (" & NumARCId & ", " & Val(PaidAmount) & ", '" & ReceiptedDate & "'," & Val(PaymentMode) & " , "
                    ' Points are the paid amount times the cost, rounded. For example, 30 paid at
                    ' a cost of 2 earns 60 points and stores a cost of 2.
                    StrQuery = StrQuery & "'" & ReceiptedDate & "','" & Replace(Str_VerisignTransactionId, "'", "''") & "','" & Replace(Str_VerisignTransactionType, "'", "''") & "','" & Replace(Str_InstrumentNo, "'", "''") & "','" & blnChkIsCheck & "'," & CInt(Math.Round(PaidAmount * BTRewardsCost)) & " , " & Convert.ToInt32(Math.Round(BTRewardsCost)) & " )"
                Else
                    StrQuery = ""
                    StrQuery = " INSERT INTO Payments (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid,pay_num_ModeOfPayment,pay_dtm_systemdate,pay_txt_VerisignTransactionId,pay_txt_VerisignTransactionType,pay_txt_InstrumentNo,pay_bln_Balance)  "
                    StrQuery = StrQuery & " VALUES (" & NumARCId & ", " & Val(PaidAmount) & ", '" & ReceiptedDate & "'," & Val(PaymentMode) & " , "
                    StrQuery = StrQuery & "'" & ReceiptedDate & "','" & Replace(Str_VerisignTransactionId, "'", "''") & "','" & Replace(Str_VerisignTransactionType, "'", "''") & "','" & Replace(Str_InstrumentNo, "'", "''") & "','" & blnChkIsCheck & "' )"
                End If
                ConObj.SQLQuery = StrQuery
                ConObj.ExecuteQuery()

            End If

            ds.Dispose()

            'Condition to check if the Payment Mode is Credit Card
            'and if Payment is done through VeriSign then the payment is updated in the Verifone Unsaved Table.
            If Trim(PaymentMode) = "3" Then
                ' When AndroidLicenseSettings has no row, the setting defaults to 1, so the
                ' Verifone update is skipped.
                strQuery1 = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"
                ConObj.SQLQuery = strQuery1
                sc.CommandText = strQuery1
                ConObj.GetDataSet(tempds, sc)
                If tempds.Tables(0).Rows.Count > 0 Then
                    blnOnlineCC = tempds.Tables(0).Rows(0).Item(0).ToString
                Else
                    blnOnlineCC = 1
                End If
                If blnOnlineCC = 0 Then  ' Check if Online Credit card is Disabled in the Convenience Menu
                    clsPayments.UpdateVerifoneUnsavedTable(NumARCId, VendorID, Str_VerisignTransactionId)
                End If
            End If

            ' OnAccount is the negated balance from before this fine, not the updated one.
            OutputMsg = "True" & "§" & NumARCId & "§" & OnAccount
        Catch ex As Exception
            OutputMsg = "Error occurred while Saving the Market WalkThrough Fine " & vbCrLf & ex.Message
        End Try
        Return OutputMsg
    End Function
    ''' <summary>
    ''' Looks up a violation item by description and returns "id§charge§categoryId§categoryName". If
    ''' nothing matches, Rows(0) throws and the error text is returned.
    ''' </summary>
    Public Shared Function GetOtherItemDetails(ByVal OtherItemName As String) As String
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As String = String.Empty
        Dim Str_Result As String = String.Empty
        Dim OtherItemcatid As String
        Dim OtherItemCharge As String
        Dim OtherItemID As String
        Dim OtherItemCategory As String
        Try
            Str = " Select orc_seq_otherRentalChargeId,orc_cur_DailyCharge,orc_num_OtherItemCategory,rev_txt_Description from OtherRentalCharges inner join RevenueCode on rev_seq_CategoryID=orc_num_OtherItemCategory where orc_txt_Description='" & Replace(OtherItemName, "'", "''") & "' "
            Mdm.SQLQuery = Str
            SMCmd.CommandText = Str
            Mdm.GetDataSet(DSRecord, SMCmd)

            OtherItemID = DSRecord.Tables(0).Rows(0).Item(0)
            ' The charge is formatted as culture currency with 2 decimals, a leading zero,
            ' parentheses for negatives and digit grouping. Under en-US, 1234.5 becomes
            ' "$1,234.50".
            OtherItemCharge = FormatCurrency(DSRecord.Tables(0).Rows(0).Item(1), 2, TriState.True, TriState.True, TriState.True)
            OtherItemcatid = DSRecord.Tables(0).Rows(0).Item(2)
            OtherItemCategory = DSRecord.Tables(0).Rows(0).Item(3)
            Str_Result = OtherItemID & "§" & OtherItemCharge & "§" & OtherItemcatid & "§" & OtherItemCategory
            DSRecord.Dispose()
        Catch ex As Exception
            Str_Result = "Error occurred while Saving the Market WalkThrough Details " & vbCrLf & ex.Message
        End Try

        Return Str_Result
    End Function
    ''' <summary>
    ''' Returns one more than the highest walk-through id. An empty table gives a NULL max, which
    ''' leaves 0 and returns 1.
    ''' </summary>
    Private Shared Function GetMaxWalkthroughID() As Long
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim MaxWalkthroughID As Long
        Dim NewWalkthroughID As Long
        Dim Str As New System.Text.StringBuilder

        MaxWalkthroughID = 0

        Str.Clear()
        Str.Append("Select Max(mwt_seq_WalkthroughID) as MaxMW_ID from MarketWalkthrough")
        Mdm.SQLQuery = Str.ToString
        SMCmd.CommandText = Str.ToString
        Mdm.GetDataSet(DSRecord, SMCmd)
        If Not (DSRecord.Tables(0).Rows(0).IsNull(0)) Then
            MaxWalkthroughID = Convert.ToInt64(DSRecord.Tables(0).Rows(0).Item(0))
        End If
        DSRecord.Dispose()
        NewWalkthroughID = MaxWalkthroughID + 1
        GetMaxWalkthroughID = NewWalkthroughID
    End Function
    ''' <summary>
    ''' Sets the ByRef outputs to the first product row for the vendor, or to 0 and "" when the
    ''' vendor has none. Without an ORDER BY, the first row is whichever the database returns.
    ''' </summary>
    Private Shared Sub GetVendorProductDet(ByVal NumVendorId As Long, ByRef numProdID As Long, ByRef StrProdName As String)

        Dim ConObj As New clsDBFunctions
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DS As New DataSet
        Dim StrQuery As New System.Text.StringBuilder
        numProdID = 0
        StrProdName = ""
        StrQuery.Clear()
        StrQuery.Append("select  vv.vpr_num_ProductId ,  ps.prd_txt_ProductDescr from VendorProducts vv,Products ps where ps.prd_seq_ProductId=vv.vpr_num_ProductId and vv.vpr_num_VendorId = " & Val(NumVendorId) & "")
        ConObj.SQLQuery = StrQuery.ToString
        SMCmd.CommandText = StrQuery.ToString
        ConObj.GetDataSet(DS, SMCmd)
        If DS.Tables(0).Rows.Count > 0 Then
            numProdID = Convert.ToInt64(DS.Tables(0).Rows(0).Item(0))
            StrProdName = DS.Tables(0).Rows(0).Item(1)
        End If
        DS.Dispose()
    End Sub
    ''' <summary>
    ''' Matches the trimmed description only among items in Sysparms' violation revenue category; it
    ''' leaves 0 when none matches.
    ''' </summary>
    Private Shared Sub GetViolationID(ByRef NumViolationID As Long, ByVal StrViolation As String)

        Dim ConObj As New clsDBFunctions
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DS As New DataSet
        Dim StrQuery As New System.Text.StringBuilder
        NumViolationID = 0
        StrQuery.Clear()
        StrQuery.Append("select orc_seq_otherRentalChargeId from " &
        " OtherRentalCharges where orc_num_OtherItemCategory in (select spm_num_ViolationRevCat from Sysparms)" &
        " and orc_txt_Description= '" & Replace(Trim(StrViolation), "'", "''") & "'")
        ConObj.SQLQuery = StrQuery.ToString
        SMCmd.CommandText = StrQuery.ToString
        ConObj.GetDataSet(DS, SMCmd)
        If DS.Tables(0).Rows.Count > 0 Then
            NumViolationID = Convert.ToInt64(DS.Tables(0).Rows(0).Item(0))
        End If
        DS.Dispose()

    End Sub
    ''' <summary>
    ''' Counts the vendor's observations at this booth across all walk-throughs. COUNT(*) always
    ''' returns one row, so the Else branch keeps 0 only defensively.
    ''' </summary>
    Private Shared Function GetViolationCountByVendorIDBooth(ByVal NumVendorID As Long, ByVal StBoothNo As String) As Long
        Dim intVoiolCount As Long
        Dim ConObj As New clsDBFunctions
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DS As New DataSet
        Dim StrQuery As New System.Text.StringBuilder
        intVoiolCount = 0
        StrQuery.Clear()
        StrQuery.Append("select count(*) from  MarketWalkThroughCounterFitObservations " & _
        " where  mwo_txt_BoothNumber ='" & Replace(Trim(StBoothNo), "'", "''") & "' " & _
        " and mwo_num_VendorId= " & Val(NumVendorID) & "")
        ConObj.SQLQuery = StrQuery.ToString
        SMCmd.CommandText = StrQuery.ToString
        ConObj.GetDataSet(DS, SMCmd)
        If DS.Tables(0).Rows.Count > 0 Then
            intVoiolCount = Convert.ToInt64(DS.Tables(0).Rows(0).Item(0))
        Else
            intVoiolCount = 0
        End If
        DS.Dispose()
        GetViolationCountByVendorIDBooth = intVoiolCount
    End Function
    ''' <summary>
    ''' Maps a device id to its registered name, or "" for an unregistered device.
    ''' </summary>
    Private Shared Function GetTabletName(ByVal StrDeviceId As String) As String
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As New System.Text.StringBuilder
        Dim StrTabName As String = ""

        Str.Clear()
        Str.Append("Select reg_txt_pcname from RegisteredDevices where reg_txt_mac='" & Replace(StrDeviceId, "'", "''") & "'")
        Mdm.SQLQuery = Str.ToString
        SMCmd.CommandText = Str.ToString
        Mdm.GetDataSet(DSRecord, SMCmd)
        If DSRecord.Tables(0).Rows.Count > 0 Then StrTabName = DSRecord.Tables(0).Rows(0).Item(0)
        DSRecord.Dispose()
        GetTabletName = StrTabName
    End Function
    ''' <summary>
    ''' Decodes Base64 text into an Image.
    ''' </summary>
    Private Shared Function Base64ToImage(ByVal base64string As String) As Image

        ' Convert Base64 String to byte[]
        Dim imageBytes() As Byte
        Dim strConvertBase As String
        Dim ms As New MemoryStream()

        ' Spaces are turned back into "+", so text whose plus signs arrived as spaces, as URL form
        ' decoding produces, still decodes.
        strConvertBase = base64string.Replace(" ", "+")
        imageBytes = Convert.FromBase64String(strConvertBase)

        ms = New MemoryStream(imageBytes)

        Dim img As Image
        ' Image.FromStream needs its stream to stay open for the life of the image, so ms is not
        ' disposed here.
        img = System.Drawing.Image.FromStream(ms)
        Return img
    End Function
    ''' <summary>
    ''' Returns the violation descriptions as one "§"-joined list that begins with a "--Select---"
    ''' placeholder entry.
    ''' </summary>
    Public Shared Function LoadMarketWalkThroughResons() As String
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As String = String.Empty
        Dim Str_Name As String = String.Empty
        Dim Str_Result As String = String.Empty
        Dim RecCount As Integer = 0

        Try
            ' The "=" subquery needs Sysparms to yield a single value; several rows raise a SQL
            ' error, which the Catch turns into the error text.
            Str = "select orc_txt_Description, orc_seq_otherRentalChargeId from OtherRentalCharges where orc_num_OtherItemCategory=(select spm_num_ViolationRevCat from Sysparms)"
            Mdm.SQLQuery = Str
            SMCmd.CommandText = Str
            Mdm.GetDataSet(DSRecord, SMCmd)
            If DSRecord.Tables(0).Rows.Count > 0 Then
                ' Because the result starts non-empty with the placeholder, every name is appended
                ' after a "§".
                Str_Result = "--Select---"

                For RecCount = 0 To DSRecord.Tables(0).Rows.Count - 1

                    Str_Name = DSRecord.Tables(0).Rows(RecCount).Item(0).ToString.Trim()
                    If (Str_Result.ToString <> "" Or Str_Result.ToString.Trim <> "") Then
                        Str_Result = Str_Result & "§" & Str_Name
                    Else
                        Str_Result = Str_Name
                    End If
                Next

            Else
                Str_Result = "There are no records of WalkThroughs Reson"
            End If
        Catch ex As Exception
            Str_Result = "Error occurred while accessing Market WalkThrough Reason " & vbCrLf & ex.Message
        Finally
            Mdm = Nothing
        End Try
        Return Str_Result
    End Function
    ''' <summary>
    ''' Returns the cut-off count for the first item with this description, "" when none exists, or
    ''' the error text on failure.
    ''' </summary>
    Public Shared Function GetItemViolationCutOff(ByVal OtherItemName As String) As String
        Dim Mdm As New clsDBFunctions()
        Dim SMCmd As New SqlClient.SqlCommand
        Dim DSRecord As New DataSet
        Dim Str As String = String.Empty
        Dim Str_Result As String = String.Empty
        Dim RecCount As Integer = 0
        Try
            Str = "select orc_num_CutOffViolations from OtherRentalCharges where orc_txt_Description= '" & Replace(OtherItemName, "'", "''") & "'"
            Mdm.SQLQuery = Str
            SMCmd.CommandText = Str
            Mdm.GetDataSet(DSRecord, SMCmd)
            If DSRecord.Tables(0).Rows.Count > 0 Then
                ' A NULL cut-off becomes "" through ToString.
                Str_Result = DSRecord.Tables(0).Rows(RecCount).Item(0).ToString.Trim()
            Else
                Str_Result = ""
            End If
        Catch ex As Exception
            Str_Result = "Error occurred while getting the Cut Off details for the Item " & vbCrLf & ex.Message
        Finally
            Mdm = Nothing
        End Try
        Return Str_Result
    End Function
End Class
