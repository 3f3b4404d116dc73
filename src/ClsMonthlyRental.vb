Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Text
Imports System.Web.HttpContext
Imports System.Web

Public Class ClsMonthlyRental

    Public Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
    Public Shared connection As New SqlConnection(_connStr)
    Public Shared m_IsExcluded As Boolean = False

    '******************Monthly ********************************
    ''' <summary>
    ''' Loads End Peroid for Monthly Renewals
    ''' </summary>
    Public Shared Function LoadEndPeroidMonthly(ByVal strRentaltype As String, ByVal Loc_TransDate As Date) As String
        ' Builds the list of months a monthly booking can start in. It reads the week-ending days
        ' and the booking horizon from Sysparms. It then walks forward month by month from
        ' Loc_TransDate until a month holds a week-ending day that counts, and starts the list
        ' with that month, or with the next one once the found month's first days have passed.
        ' MaxBookingMonths further months follow, all joined by "à". Only the rental types
        ' "Monthly" and "CMonthly" produce names; any other type returns an empty string.
        Dim ds As New DataSet
        Dim WeekArray(30) As String
        Dim intWeekEnd As Integer
        Dim Eligible As Boolean = False
        Dim Exclude As Boolean = False
        Dim Endmonth As Boolean = False
        Dim arrWkStrings As String = String.Empty
        Dim currentWeekEndDate As Date
        Dim LastWeekEndDate As Date
        Dim Entry As Date
        Dim lastday As Integer
        Dim monthend As String
        Dim MarketId As String
        Dim DbObj As New clsDBFunctions
        Dim sSql As String = String.Empty
        Dim cmdMonthlyEndPeriod As New SqlCommand
        Dim sqlSBmth As New StringBuilder
        Dim stbMonth As New Text.StringBuilder
        Dim months As New StringBuilder
        Dim MaxBookingMonths As Integer

        ' The market ID is read once. Inside the month walk it decides whether exclusive dates are
        ' taken into account at all.
        MarketId = clsGeneral.FetchMarketID

        '**** For having Multiple Weekend Days****

        sqlSBmth.Clear()
        ' One Sysparms row is expected and only the first row is read. It supplies the week-end
        ' day, the booking horizon and the seven per-day week-ending flags, Sunday to Saturday.
        sqlSBmth.Append("select spm_num_WeekEndDay,spm_num_MaxBookingMonths,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday from Sysparms ")
        DbObj.SQLQuery = sqlSBmth.ToString
        cmdMonthlyEndPeriod.CommandText = sqlSBmth.ToString
        ' The settings row is loaded into ds through DbObj. With no row the day list stays empty
        ' and the horizon stays 0.
        DbObj.GetDataSet(ds, cmdMonthlyEndPeriod)
        If ds.Tables(0).Rows.Count > 0 Then
            ' An empty first column leaves intWeekEnd at its default of 0 instead of failing the
            ' integer conversion.
            If String.IsNullOrEmpty(ds.Tables(0).Rows(0).Item(0).ToString) Then
            Else
                intWeekEnd = CType(ds.Tables(0).Rows(0)("spm_num_WeekEndDay"), Integer)
            End If
            ' A booking horizon that is not configured counts as 0, which later yields exactly one
            ' month name.
            If String.IsNullOrEmpty(ds.Tables(0).Rows(0).Item("spm_num_MaxBookingMonths").ToString) Then
                MaxBookingMonths = 0
            Else
                MaxBookingMonths = CType(ds.Tables(0).Rows(0)("spm_num_MaxBookingMonths"), Integer)
            End If
            ' Turns the seven day flags into Weekday codes, Sunday 1 to Saturday 7, each followed
            ' by a comma. For example, only Saturday and Sunday set gives "1,7,". Every flag
            ' column must hold a value that converts to Boolean, or the call throws here.
            arrWkStrings = IIf(CType(ds.Tables(0).Rows(0)("spm_bln_Sunday"), Boolean), CType(1, String) & ",", "") & _
            IIf(CType(ds.Tables(0).Rows(0)("spm_bln_Monday"), Boolean), CType(2, String) & ",", "") & _
            IIf(CType(ds.Tables(0).Rows(0)("spm_bln_Tuesday"), Boolean), CType(3, String) & ",", "") & _
            IIf(CType(ds.Tables(0).Rows(0)("spm_bln_Wednesday"), Boolean), CType(4, String) & ",", "") & _
            IIf(CType(ds.Tables(0).Rows(0)("spm_bln_Thursday"), Boolean), CType(5, String) & ",", "") & _
            IIf(CType(ds.Tables(0).Rows(0)("spm_bln_Friday"), Boolean), CType(6, String) & ",", "") & _
            IIf(CType(ds.Tables(0).Rows(0)("spm_bln_Saturday"), Boolean), CType(7, String) & ",", "")
            If arrWkStrings <> "" Then
                ' Drops the trailing comma, so "1,7," becomes "1,7". An empty list is left
                ' untouched because Len - 1 would be negative.
                arrWkStrings = Mid(arrWkStrings, 1, Len(arrWkStrings) - 1)

            End If
        End If
        ds.Dispose()

        'Week Ending Days, Sunday =1, Monday=2, Tuesday=3, Wednesday=4,Thursday=5,Friday=6,Saturday=7
        WeekArray = Split(arrWkStrings & ",", ",")
        ' Only the two monthly rental types are handled. For any other type the method skips
        ' straight to returning the still empty builder.
        If Eligible = False And (strRentaltype = "Monthly" Or strRentaltype = "CMonthly") Then
            ' Endmonth starts True and means that no usable week-ending day has been found yet.
            ' Any match in the day scan below sets it False, which stops the month walk.
            Endmonth = True
            ' Days in the transaction's month, picked by Choose on the month number. February
            ' takes 29 in a year divisible by 4 and 28 otherwise, so month 2 of such a year yields
            ' 29 and LastWeekEndDate becomes the 29th.
            lastday = Choose(DateAndTime.Month(Loc_TransDate), 31, IIf(DateAndTime.Year(Loc_TransDate) Mod 4 = 0, 29, 28), 31, 30, 31, 30, 31, 31, 30, 31, 30, 31)
            ' The first month is scanned from the transaction date itself to its last day. Days
            ' earlier in that month are never looked at.
            currentWeekEndDate = Loc_TransDate
            LastWeekEndDate = DateSerial(Year(Loc_TransDate), Month(Loc_TransDate), lastday)
            ' Outer loop: one pass per calendar month until a month with at least one usable
            ' week-ending day is found.
            Do

                ' The builder and command are reused for each month's query; clearing first keeps
                ' the previous month's SQL out.
                sqlSBmth.Clear()
                ' Reads exclusive dates flagged for exclusion inside the scanned range. The two
                ' range dates go into the SQL text in the current culture's date format.
                sqlSBmth.Append("SELECT exd_dtm_ExclusiveDate FROM ExclusiveDates WHERE exd_dtm_ExclusiveDate >='" & currentWeekEndDate & "' ")
                sqlSBmth.Append(" AND exd_dtm_Exclusivedate<='" & LastWeekEndDate & "'  AND exd_bln_Exclude='True' ")
                DbObj.SQLQuery = sqlSBmth.ToString
                cmdMonthlyEndPeriod.CommandText = sqlSBmth.ToString
                DbObj.GetDataSet(ds, cmdMonthlyEndPeriod)

                ' Exclude only says that the range holds at least one excluded date. The per-day
                ' Select below decides which individual days are excluded.
                If ds.Tables(0).Rows.Count > 0 Then
                    Exclude = True
                Else
                    Exclude = False
                End If
                ' For market ID 50, exclusive dates are ignored and every weekday in the
                ' week-ending list counts.
                If MarketId = 50 Then
                    Exclude = False
                End If


                ' Checks each day of the range. A day counts when its Weekday code is in the
                ' week-ending list and, if the range has exclusions, it is not one of them. A
                ' single counting day is enough to end the walk.
                Do While currentWeekEndDate <= LastWeekEndDate
                    If Exclude Then
                        Dim foundRow() As DataRow
                        ' DataTable.Select with a #MM/dd/yyyy# date literal matches the current
                        ' day against the excluded dates loaded for this range. No match means the
                        ' day is usable.
                        foundRow = ds.Tables(0).Select("exd_dtm_ExclusiveDate = #" & Format(currentWeekEndDate, "MM/dd/yyyy") & "#")
                        If foundRow.Length = 0 Then
                            For I = 0 To UBound(WeekArray) - 1
                                ' Weekday returns 1 for Sunday through 7 for Saturday, the same
                                ' numbering the code list was built with.
                                If Weekday(currentWeekEndDate) = CInt(WeekArray(I)) Then
                                    Endmonth = False
                                End If
                            Next
                        End If
                    Else
                        For I = 0 To UBound(WeekArray) - 1
                            If Weekday(currentWeekEndDate) = CInt(WeekArray(I)) Then
                                Endmonth = False
                            End If
                        Next
                    End If
                    ' Steps one calendar day at a time, so every day up to and including
                    ' LastWeekEndDate is checked.
                    currentWeekEndDate = DateAdd("d", 1, currentWeekEndDate)
                Loop
                ' A usable day ends the walk with LastWeekEndDate still set to that month's last
                ' day. The month list below starts from that month.
                If Endmonth = False Then
                    Exit Do
                Else
                    ' Otherwise the walk moves to the whole next month by adding one month to the
                    ' month's last day. For example, from the 31st of a 31-day month it goes to
                    ' the next month, whose last day is then recomputed with Choose.
                    Entry = DateAdd("m", 1, LastWeekEndDate)
                    ' Later months are scanned from their 1st, unlike the first month, which
                    ' starts at the transaction date.
                    currentWeekEndDate = DateSerial(Year(Entry), Month(Entry), 1)
                    LastWeekEndDate = DateSerial(Year(Entry), Month(Entry), Choose(DateAndTime.Month(Entry), 31, IIf(DateAndTime.Year(Entry) Mod 4 = 0, 29, 28), 31, 30, 31, 30, 31, 31, 30, 31, 30, 31))
                End If
            Loop
            ' The 1st of the month that held a usable week-ending day.
            Entry = DateSerial(Year(LastWeekEndDate), Month(LastWeekEndDate), 1)
            ' Of the three tests, the +3 one is the weakest, so the month is skipped once its 4th
            ' day is in the past. With the 1st as Entry, a call on the 4th keeps this month and a
            ' call on the 5th offers the next month first.
            If ((Entry.AddDays(5) < Today.Date) Or (Entry.AddDays(4) < Today.Date) Or (Entry.AddDays(3) < Today.Date)) Then
                Entry = Entry.AddMonths(1)
            End If
            ' With a horizon of N, the list holds N + 1 names because the loop runs from 0 to N
            ' inclusive. For example, a horizon of 2 gives the found month and the two months
            ' after it.
            If MaxBookingMonths > 0 Then
                For I = 0 To MaxBookingMonths
                    If months.Length > 0 Then
                        ' "à" separates the month names, so callers must split on that character;
                        ' no separator precedes the first name.
                        months.Append("à")
                    End If
                    ' Names come out as the full month name and four-digit year in the current
                    ' culture, for example "June" followed by the year.
                    months.Append(Format(Entry, "MMMM yyyy"))
                    Entry = DateAdd("m", 1, Entry)
                Next
            Else
                ' With no horizon configured, only the found month is offered.
                months.Append(Format(Entry, "MMMM yyyy"))
            End If
        End If
        ' Empty when the rental type is not monthly.
        monthend = months.ToString
        Return monthend

    End Function


    ''' <summary>
    ''' Gathers what a monthly booking screen needs into one string of four parts joined by "Ñ". The
    ''' parts are: the start months from LoadEndPeroidMonthly or an error text; the part names led
    ''' by "All Parts", each followed by a comma; the booth tax value; and the seven
    ''' Sunday-to-Saturday market day flags joined by commas. Read errors for parts or day flags
    ''' replace the first part with a message instead of failing; errors in the first block are
    ''' rethrown.
    ''' </summary>
    Public Shared Function GetMarketDaysAndPartsMonthly() As String
        Dim ds As New DataSet
        Dim i As Integer = 0
        Dim DbObj As clsDBFunctions
        Dim strMsg As String = String.Empty
        Dim j As Integer = 0
        Dim strRegistrationFeeInfo As String = String.Empty
        Dim strRegistrationFeeName As String = String.Empty
        Dim strWithTax As String = String.Empty
        Dim strMarketDaysAndParts As String
        Dim arrTransDates(30) As String
        Dim midDate As String = String.Empty
        ' One SqlCommand serves every query in this method; only its CommandText changes between
        ' reads.
        Dim Cmd As New SqlCommand

        DbObj = New clsDBFunctions
        Dim sbSql As StringBuilder = New StringBuilder
        Dim sbSQLRet As StringBuilder = New StringBuilder
        Dim sStr() As String

        ' GetBoothTaxes answers "flag:value". The value is passed on only when the flag is the
        ' text "True"; otherwise "0.00" is used. For example, "True:7.5" gives "7.5" and
        ' "False:7.5" gives "0.00".
        strRegistrationFeeInfo = ClsTransactions.GetBoothTaxes()
        sStr = strRegistrationFeeInfo.Split(":")
        strRegistrationFeeName = sStr(0)
        If strRegistrationFeeName.Equals("True") Then
            strWithTax = sStr(1)
        Else
            strWithTax = "0.00"
        End If

        Try
            arrTransDates(1) = Format(Now, "MM/dd/yyyy")
            ' Getting the Market Name
            sbSQLRet.Clear()
            ' Adds spm_int_MarketID to sysparms, defaulting to 0 and not null, when the column is
            ' missing, so later reads of the market ID find it. COL_LENGTH is NULL only while the
            ' column is absent, so the ALTER takes effect once even though the statement runs on
            ' every call.
            sbSQLRet.Append(" IF COL_LENGTH('sysparms', 'spm_int_MarketID') IS NULL ")
            sbSQLRet.Append(" BEGIN alter table sysparms add spm_int_MarketID int default 0 not null End ")
            DbObj.SQLQuery = sbSQLRet.ToString()
            Cmd.CommandText = sbSQLRet.ToString()
            DbObj.ExecuteQuery(Cmd)

            Dim dsMarket As New DataSet
            sbSQLRet.Clear()
            sbSQLRet.Append(" SELECT spm_txt_MarketName,spm_int_MarketID FROM sysparms ")
            DbObj.SQLQuery = sbSQLRet.ToString()
            Cmd.CommandText = sbSQLRet.ToString()
            DbObj.GetDataSet(dsMarket, Cmd)

            ' Get the market days
            sbSQLRet.Clear()
            ' The market days view only decides whether any market day exists. The month list
            ' itself comes from LoadEndPeroidMonthly.
            sbSQLRet.Append(" SELECT Mktday FROM VW_MarketDays ORDER BY Mktday ")
            DbObj.SQLQuery = sbSQLRet.ToString()
            Cmd.CommandText = sbSQLRet.ToString()
            DbObj.GetDataSet(ds, Cmd)

            If ds.Tables(0).Rows.Count > 0 Then
                ' Asks for the monthly list as of today. The MM/dd/yyyy text is converted back to
                ' a Date for the parameter.
                strMsg = LoadEndPeroidMonthly("Monthly", Format(Now, "MM/dd/yyyy"))
                If strMsg <> "" Then
                    strMsg = Left(strMsg, Len(strMsg))
                End If
            Else
                ' With no market days, the month list is replaced by this message, but the parts
                ' and day flags below are still read and returned.
                strMsg = "There are no Market Days Set for the Flea Market"
            End If
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message of the database error.
            Throw New Exception(ex.Message)
        Finally
            DbObj = Nothing
        End Try


        '------------------------------------------------------------------
        '''''Get the all the Parts ''''''''''''''''''''''''''''''''''''''''
        j = 0
        ' A fresh database helper is used for the parts read, after the one above was released in
        ' the Finally block.
        DbObj = Nothing
        DbObj = New clsDBFunctions
        ' midDate collects the part list. It starts as "All Parts," and each part name adds itself
        ' and a comma, so parts A and B give "All Parts,A,B,".
        midDate = "All Parts,"
        sbSql.Clear()

        sbSql.Append(" SELECT prt_txt_PartDescription AS PartName, prt_seq_PartId AS PartID FROM PARTS ")
        DbObj.SQLQuery = sbSql.ToString()

        Try

            Cmd.CommandText = sbSql.ToString
            ' Reuses the same DataSet and command as the market-day read; only the first table is
            ' read.
            DbObj.GetDataSet(ds, Cmd)

            If ds.Tables(0).Rows.Count > 0 Then

                For j = 0 To ds.Tables(0).Rows.Count - 1
                    midDate = midDate + ds.Tables(0).Rows(j).Item(0).ToString + ","
                Next
            End If
        Catch ex As Exception
            ' A failure here overwrites the month list in the first part with this message, while
            ' midDate keeps at least "All Parts,".
            strMsg = "System was not able to get the Layout Parts for the Defined Market"
        End Try

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        ds.Dispose()
        DbObj = Nothing
        DbObj = New clsDBFunctions

        Dim strMarketDaysInEn As String = ""

        sbSql.Clear()
        ' Day flags in Sunday-to-Saturday order; they become the fourth part of the answer.
        sbSql.Append(" SELECT spm_bln_Sunday, spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday FROM SysParms ")
        DbObj.SQLQuery = sbSql.ToString()

        Try
            Cmd.CommandText = sbSql.ToString
            DbObj.GetDataSet(ds, Cmd)
            If ds.Tables(0).Rows.Count > 0 Then ' This query returns 7 columns 
                For j = 0 To ds.Tables(0).Rows.Count - 1
                    ' Each flag's text form is kept as it comes from the data row. With several
                    ' SysParms rows, the last row's flags remain.
                    strMarketDaysInEn = ds.Tables(0).Rows(j).Item(0).ToString + "," + ds.Tables(0).Rows(j).Item(1).ToString + "," + ds.Tables(0).Rows(j).Item(2).ToString + "," + ds.Tables(0).Rows(j).Item(3).ToString + "," + ds.Tables(0).Rows(j).Item(4).ToString + "," + ds.Tables(0).Rows(j).Item(5).ToString + "," + ds.Tables(0).Rows(j).Item(6).ToString
                Next
            End If


        Catch ex As Exception
            ' As above, the message replaces the month list in the first part, and the day part
            ' stays empty.
            strMsg = "System was not able to get the Market Days"
        End Try


        ' The order of the parts is fixed. Callers split on "Ñ" and can rely on four entries even
        ' when a read failed.
        strMarketDaysAndParts = strMsg + "Ñ" + midDate + "Ñ" + strWithTax.Trim() + "Ñ" + strMarketDaysInEn

        Return (strMarketDaysAndParts)

    End Function


    ''' <summary>
    ''' Saves a monthly booth booking paid on the device. It writes the AccountReceipts row first
    ''' and reads its ID back by date, time, user and PC name. Then, in one transaction, it writes
    ''' per booked booth and month a MonthlyRentals row with its BoothRentalDates, OnHoldSpaces and
    ''' PaymentbyServiceDate rows, then the other rental items, the Payments row and the receipt
    ''' totals. BookingList entries look like "booth:day:$charge:start-end" joined by ";". Returns
    ''' the receipt ID, "Invalid Vendor ID" or "Transaction Error".
    ''' </summary>
    Public Shared Function Save_Monthly(ByVal VendorId As String, ByVal VendorName As String, _
                                  ByVal RentalDate As String, _
                                    ByVal hidSelectedMarketDays As String, _
                                   ByVal strSelectedMarketDays As String, _
                                   ByVal PCName As String, _
                                   ByVal UserId As String, _
                                   ByVal BoothNumber As String, _
                                   ByVal BoothCharge As String, _
                                   ByVal RentalChargeId As String, _
                                   ByVal Quantity As String, _
                                   ByVal ItemCharge As String, _
                                   ByVal ModeOfPayment As String, _
                                   ByVal ChequeNumber As String, _
                                   ByVal Reference As String, _
                                   ByVal BookingList As String, _
                                   ByVal StrQORBoothNo As String, _
                                   ByVal CCTransactionType As String) As String
        ' A local connection with the same name as the shared field. The transaction below runs on
        ' it, and it is closed on both the commit path and the rollback path.
        Dim connection As New SqlConnection(_connStr)

        ' AppSettings supplies the "LogFile" folder prefix put in front of every log file name in
        ' this method.
        Dim config = System.Configuration.ConfigurationManager.AppSettings
        Dim strStringReferences() As String
        Dim strItemCharge() As String
        Dim tempRentalItem() As String
        Dim strQty() As String
        Dim arrBoothCharge() As String
        Dim strBoothNumber() As String
        Dim Loc_RM_Category As String = String.Empty
        Dim Payamount As Double = 0
        Dim prodid As String = String.Empty
        Dim strLogFile As String = String.Empty
        Dim DbObj As New clsDBFunctions
        Dim Loc_RM_OtherChargeCategory As String = String.Empty
        Dim Loc_RM_OtherChargeDescription As String = String.Empty    ' Holds other charge Description from the DB
        Dim strOtherRentalItemsTaxable() As String
        Dim strOtherRentalItemTaxes As String = String.Empty
        Dim strOtherRentalDefaultName As String = String.Empty
        Dim strOtherRentalDefaultPercentage As Double = 0
        Dim blnVerisignTransaction As Boolean
        Dim Loc_RM_AccountReceiptID As String
        Dim Loc_RM_SecLevelTax As Double = 0
        Dim sbSQL As StringBuilder = New StringBuilder
        Dim Cmd As New SqlCommand
        Dim dsRentalItemDetails As New DataSet
        Dim cmd2 As New SqlCommand
        Dim Loc_Todays_Date As DateTime = Date.Now
        Dim Loc_RM_TransDate As Date = Date.Today
        Dim Loc_RM_TransTime As Date = TimeOfDay
        Dim str1 As String = String.Empty
        Dim strMemo As String
        Dim vitualMarket As String
        Dim OtherRentalTotal As Double = 0.0
        Dim OtherRentalNetTotal As Double = 0.0
        Dim OtherPaidTotal As Double = 0.0
        Dim OtherRentalTax As Double
        Dim strMarketDayExceptions As String = ""
        Dim onAccount As Double = 0.0
        Dim dt1 As New DataSet
        Dim Loc_RM_SalesTaxTotal As Double = 0
        Dim sqlTrans As SqlTransaction
        Dim boothTaxAmt As Double
        Dim boothTaxAmtSllevelTax As Double
        Dim boothTaxAmtWithoutSLevelTax As Double
        Dim boothPriceTotal As Double
        Dim bookedBoothCharge As Double
        Dim monthId As String
        Dim monthlyBookingEndDate As Boolean
        Dim strLoc_RM_StartDateEndDate() As String
        Dim strLoc_RentalDates() As String

        ' The item lists are parallel: position i of RentalChargeId, Quantity, ItemCharge and
        ' StrQORBoothNo all describe the same other rental item.
        tempRentalItem = RentalChargeId.Split(",")
        strItemCharge = ItemCharge.Split(",")
        strQty = Quantity.Split(",")
        strStringReferences = StrQORBoothNo.Split(",")

        ' Item charges given in brackets are negative amounts
        For n As Integer = 0 To strItemCharge.Length - 1
            ' Bracketed amounts are negative. "(5.00)" loses its first and last characters and
            ' gains a minus sign, becoming "-5.00".
            If strItemCharge(n).Contains("(") Then
                strItemCharge(n) = strItemCharge(n).Substring(1, strItemCharge(n).Length - 2)
                strItemCharge(n) = "-" & strItemCharge(n)
            End If
        Next
        ' Stored as the receipt's notes in the final AccountReceipts update.
        strMemo = "Payment made from mobile device"

        ' Keeps only the last 25 characters of the PC name. The same shortened text is used for
        ' the receipt row, the receipt ID lookup, the log names and the check-in row.
        If PCName.Length > 25 Then
            PCName = Right(PCName, 25)
        End If

        Loc_RM_AccountReceiptID = String.Empty
        blnVerisignTransaction = False
        ' Mode "3" is the card path, as the comment further down says. It decides which reference
        ' column the receipt and payment rows use and the payment's balance flag.
        If ModeOfPayment.Trim().ToString.Equals("3") Then
            blnVerisignTransaction = True
        Else
            blnVerisignTransaction = False
        End If

        ' Comma-separated short dates of excluded market days from today on. The list is passed to
        ' every GetThisWeekMarketDays call below.
        strMarketDayExceptions = GetExcludedMarketDays()

        sbSQL.Clear()
        sbSQL.Append(" select ven_seq_VendorId,ven_cur_OnAccount ")
        sbSQL.Append(" FROM Vendors ")
        sbSQL.Append(" WHERE ven_seq_VendorId = '" & SqlString(VendorId) & "'")
        DbObj.SQLQuery = sbSQL.ToString()
        ' Reads the vendor's on-account balance. A missing vendor ends the call with "Invalid
        ' Vendor ID" before anything is written.
        DbObj.GetDataSet(dsRentalItemDetails, Cmd)
        If dsRentalItemDetails.Tables(0).Rows.Count > 0 Then
            ' Val reads the leading number of the balance, so an empty value reads as 0.
            onAccount = Val(dsRentalItemDetails.Tables(0).Rows(0)(1))

        Else
            Save_Monthly = "Invalid Vendor ID"
            Exit Function
        End If

        ' The product ID goes unquoted into every MonthlyRentals and BoothRentalDates row, so it
        ' must be numeric text.
        prodid = ClsTransactions.GetProductIdByVendorId(VendorId)
        Try
            sbSQL.Clear()
            sbSQL.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_num_UserId, ")
            sbSQL.Append(" arc_cur_PriorBalance, arc_num_RentalType, arc_txt_PCName, ")
            ' Card payments get an extra reference column. The column list and the values list are
            ' built under the same test so that they line up.
            If ModeOfPayment.Equals("3") Then
                sbSQL.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime,arc_txt_VersignRefNo) ")
            Else
                sbSQL.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime) ")
            End If

            ' The prior balance is stored as the negated on-account amount, so 25 on account is
            ' stored as -25. Rental type 2 marks the receipt as monthly. CInt fails on a
            ' non-numeric UserId, which lands in the Catch below.
            sbSQL.Append(" VALUES ('" & SqlString(VendorId) & "', " & CInt(UserId) & ", " & _
                Val(onAccount * -1) & ", 2, '" & SqlString(PCName) & "', ")

            If ModeOfPayment.Equals("3") Then

                'For payments with Credit Cards we will use the verisign reference id from the input rather than the values from  check or cash.
                sbSQL.Append("'" & Loc_RM_TransDate & "','" & Loc_RM_TransDate & "','" & Loc_RM_TransTime & "','" & SqlString(ChequeNumber) & "')")
            Else
                sbSQL.Append("'" & Loc_RM_TransDate & "','" & Loc_RM_TransDate & "','" & Loc_RM_TransTime & "')")
            End If

            DbObj.SQLQuery = sbSQL.ToString()
            Cmd.CommandText = sbSQL.ToString()
            ' Runs on its own, outside the transaction opened later, so the receipt is in the
            ' database before GetAccountReceiptIDByPcName looks for it.
            DbObj.ExecuteQuery(Cmd)

        Catch ex As Exception
            Loc_RM_AccountReceiptID = "Transaction Error"
            ' Log files are named per PC and month: folder, PC name and the upper-case month
            ' abbreviation.
            strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into AccountReceipts unsuccessful. [" & VendorId & ", " & _
                UserId & ", " & PCName & ", " & Loc_RM_TransDate & ", " & Loc_RM_TransDate & ", " & Loc_RM_TransTime & "]", config("LogFile") & strLogFile)

            Save_Monthly = Loc_RM_AccountReceiptID
            Exit Function
        End Try

        ' Finds the receipt just written by bill date, system time, user and PC name. The text "0"
        ' means it was not found, and the save stops before the transaction starts.
        Loc_RM_AccountReceiptID = clsGeneral.GetAccountReceiptIDByPcName(Loc_RM_TransDate, Loc_RM_TransTime, UserId, PCName)

        If String.Equals("0", Loc_RM_AccountReceiptID) Then
            Save_Monthly = "Transaction Error"
            Exit Function
        End If

        ' From here on, every write uses cmd2 on this connection inside sqlTrans, while reads
        ' still go through DbObj and Cmd.
        connection.Open()

        ' cmd2 carries the transaction, so every write that must be undone together has to run
        ' through it.
        cmd2.Connection = connection
        sqlTrans = connection.BeginTransaction
        cmd2.Transaction = sqlTrans

        Try
            strBoothNumber = BoothNumber.Split(",")
            arrBoothCharge = BoothCharge.Split(",")
            Dim strMonStartEndDates As String = ""
            Dim loc_marketDaysString As String = ""
            Dim arrRentalDates() As String = RentalDate.Split("ü")
            Dim partid As String = "1"
            Dim boothNumberBookedCount As Integer = 0
            Dim strMarketDaysDaysArray() As String = strSelectedMarketDays.Split("|")
            Dim m_books As String = BookingList.ToString()
            m_books = m_books.Trim()
            ' Each ";" part of BookingList is one booking. Blank parts, such as the one a trailing
            ' ";" leaves, are skipped below.
            Dim arrRegDates() As String = m_books.Split(";")

            ' An empty BookingList skips the booth rows entirely, and only other items and the
            ' payment are saved.
            If Not BookingList.ToString().Equals("") Then
                boothTaxAmt = 0
                boothTaxAmtSllevelTax = 0
                boothTaxAmtWithoutSLevelTax = 0
                boothPriceTotal = 0

                Dim bookedBoothNumber As String = ""
                Dim boothtype As String = ""
                Dim boothTypeCategory As String = ""
                Dim strboothTypes As String = ""
                Dim strboothTax As String = ""
                Dim strsectax As String = ""
                Dim bookedDay As String
                Dim bookedDayName As String

                sbSQL.Clear()
                ' Builds three parallel comma lists ordered by booth type: names, sales-tax flags
                ' and second-level-tax flags. GetSalesTax and GetSecondLevelTax find a type's flag
                ' at the same position as its name. Commas inside values are replaced by spaces so
                ' that the positions stay aligned.
                sbSQL.Append(" Select btp_txt_BoothType, btp_txt_BoothDescription, btp_num_BoothTypeCategory, btp_bln_SalesTaxApplicable, btp_bln_SecondLevelTaxApplicable From BoothTypes BT ")
                sbSQL.Append(" ORDER BY btp_txt_BoothType")
                DbObj.SQLQuery = sbSQL.ToString()
                Cmd.CommandText = sbSQL.ToString()
                DbObj.GetDataSet(dsRentalItemDetails, Cmd)
                If dsRentalItemDetails.Tables(0).Rows.Count > 0 Then
                    For ncTab As Integer = 0 To dsRentalItemDetails.Tables(0).Rows.Count - 1
                        ' The first row starts each list and later rows add a comma and their
                        ' value. Two types A and B therefore give "A,B" in the name list and their
                        ' two flags in the same order in the flag lists.
                        If strboothTypes = "" Then
                            strboothTypes = dsRentalItemDetails.Tables(0).Rows(ncTab)("btp_txt_BoothType").ToString.Replace(",", " ")
                            strboothTax = dsRentalItemDetails.Tables(0).Rows(ncTab)("btp_bln_SalesTaxApplicable").ToString.Replace(",", " ")
                            strsectax = dsRentalItemDetails.Tables(0).Rows(ncTab)("btp_bln_SecondLevelTaxApplicable").ToString.Replace(",", " ")
                        Else
                            strboothTypes = strboothTypes + "," + dsRentalItemDetails.Tables(0).Rows(ncTab)("btp_txt_BoothType").ToString.Replace(",", " ")
                            strboothTax = strboothTax + "," + dsRentalItemDetails.Tables(0).Rows(ncTab)("btp_bln_SalesTaxApplicable").ToString.Replace(",", " ")
                            strsectax = strsectax + "," + dsRentalItemDetails.Tables(0).Rows(ncTab)("btp_bln_SecondLevelTaxApplicable").ToString.Replace(",", " ")
                        End If

                    Next

                End If

                dsRentalItemDetails.Dispose()
                Dim checkin As String = ""
                Dim checkout As String = ""
                Dim bookedDates As String = ""
                For cnt As Integer = 0 To arrRegDates.Length - 1
                    ' Fields by position: 0 the booth, 1 a three-letter day such as "Sat", 2 the
                    ' charge such as "$45.00", 3 the "start-end" dates. A part with fewer than
                    ' four fields throws here, which rolls back the whole save.
                    Dim arrBkgBooth() As String = arrRegDates(cnt).Split(":")
                    If Not arrBkgBooth(0).Trim().ToString.Equals("") Then
                        ' Array brief: booth number is 0, day is 1, charge is 2, dates are 3
                        bookedBoothNumber = arrBkgBooth(0).ToString.Trim()
                        bookedDay = arrBkgBooth(1).ToString.Trim()
                        ' Strips "$" before parsing. A non-numeric charge throws and rolls back
                        ' the save.
                        bookedBoothCharge = Convert.ToDouble(arrBkgBooth(2).ToString.Replace("$", ""))
                        bookedDates = arrBkgBooth(3).ToString.Trim()
                        sbSQL.Clear()
                        ' Booth type and category come from the Layouts row of the booked booth
                        ' number, joined to its BoothTypes row.
                        sbSQL.Append(" Select btp_txt_BoothType, btp_num_BoothTypeCategory From BoothTypes inner join Layouts on btp_txt_BoothType=lay_txt_BoothType ")
                        sbSQL.Append(" where lay_txt_BoothNumber ='" + SqlString(bookedBoothNumber) + "'")
                        DbObj.SQLQuery = sbSQL.ToString()
                        Cmd.CommandText = sbSQL.ToString()
                        DbObj.GetDataSet(dsRentalItemDetails, Cmd)
                        If dsRentalItemDetails.Tables(0).Rows.Count > 0 Then
                            boothtype = dsRentalItemDetails.Tables(0).Rows(0).Item("btp_txt_BoothType")
                            boothTypeCategory = dsRentalItemDetails.Tables(0).Rows(0).Item("btp_num_BoothTypeCategory")
                        End If
                        dsRentalItemDetails.Dispose()

                        ' The payment's category is the category of the first booked booth.
                        If Loc_RM_Category = "" Then
                            Loc_RM_Category = boothTypeCategory
                        End If

                        ' One flag per weekday for the MonthlyRentals row. Only the booked day is
                        ' set to "1" by the Select Case below.
                        Dim objMarketDaysMon As String = "0"
                        Dim objMarketDaysTue As String = "0"
                        Dim objMarketDaysWed As String = "0"
                        Dim objMarketDaysThu As String = "0"
                        Dim objMarketDaysFri As String = "0"
                        Dim objMarketDaysSat As String = "0"
                        Dim objMarketDaysSun As String = "0"

                        If bookedDay <> "" Then
                            bookedDayName = bookedDay
                            ' Maps the day abbreviation to the upper-case full name, which
                            ' GetThisWeekMarketDays compares with DayOfWeek names. It also sets
                            ' monthId to the day code, 1 for Sunday to 7 for Saturday, that
                            ' GetDateRangeForMonth takes. An abbreviation outside the seven cases
                            ' keeps its text and leaves monthId as it was.
                            Select Case bookedDayName
                                Case "Sun"
                                    bookedDayName = "SUNDAY"
                                    objMarketDaysSun = "1"
                                    monthId = "1"
                                Case "Mon"
                                    bookedDayName = "MONDAY"
                                    objMarketDaysMon = "1"
                                    monthId = "2"
                                Case "Tue"
                                    bookedDayName = "TUESDAY"
                                    objMarketDaysTue = "1"
                                    monthId = "3"
                                Case "Wed"
                                    bookedDayName = "WEDNESDAY"
                                    objMarketDaysWed = "1"
                                    monthId = "4"
                                Case "Thu"
                                    bookedDayName = "THURSDAY"
                                    objMarketDaysThu = "1"
                                    monthId = "5"
                                Case "Fri"
                                    bookedDayName = "FRIDAY"
                                    objMarketDaysFri = "1"
                                    monthId = "6"
                                Case "Sat"
                                    bookedDayName = "SATURDAY"
                                    objMarketDaysSat = "1"
                                    monthId = "7"
                            End Select
                            ' Counts booked booths. The count is stored as each MonthlyRentals
                            ' row's booking log, so the first booth's months get 1 and the second
                            ' booth's months get 2.
                            boothNumberBookedCount = boothNumberBookedCount + 1

                            Dim monthCharge As String = "0.00"
                            Dim strNoOfCardPass As String = "0"
                            ' checkin is the text before the first "-". For checkout, Mid's
                            ' 1-based start at IndexOf + 1 still includes the "-", which Replace
                            ' then removes. "A-B" therefore gives "A" and "B", so the dates
                            ' themselves must not contain "-".
                            checkin = bookedDates.Substring(0, bookedDates.IndexOf("-"))
                            checkout = Replace(Mid(bookedDates, bookedDates.IndexOf("-") + 1), "-", "")
                            ' Splitting on "-" leaves one element each here, the whole date text.
                            Dim startDate() As String = checkin.ToString().Split("-")
                            Dim endDate() As String = checkout.ToString().Split("-")

                            ''''''''''''''''''''' Seasonal Rentals End Date management '''''''''''''
                            Dim sSqlSB As New StringBuilder
                            Dim dsEndDate As New DataSet
                            sSqlSB.Clear()
                            ' Read once per booking; the flag changes how GetDateRangeForMonth
                            ' bounds the booked period.
                            sSqlSB.Append("select spm_bln_MonthlyBookingEndDate FROM SysParms")
                            DbObj.SQLQuery = sSqlSB.ToString()
                            Cmd.CommandText = sSqlSB.ToString()
                            DbObj.GetDataSet(dsEndDate, Cmd)
                            If dsEndDate.Tables(0).Rows.Count > 0 Then
                                monthlyBookingEndDate = dsEndDate.Tables(0).Rows(0).Item(0)
                            End If

                            strMonStartEndDates = ""
                            ' GetDateRangeForMonth answers "start$end". Both start parameters
                            ' carry the booking's first date, and the end parameter carries its
                            ' last date.
                            Dim calculateDateRange As String = clsQuickBoothRental.GetDateRangeForMonth(monthId, monthlyBookingEndDate, Convert.ToDateTime(startDate.GetValue(0).ToString()), Convert.ToDateTime(startDate.GetValue(0).ToString()), Convert.ToDateTime(endDate.GetValue(0).ToString()))
                            ' Splits the answer at "$" into two dates, using the current culture's
                            ' conversion.
                            Dim curBookingStart As Date = calculateDateRange.Substring(0, calculateDateRange.IndexOf("$"))
                            Dim curBookingend As Date = calculateDateRange.Substring(calculateDateRange.IndexOf("$") + 1)

                            ' Steps a week at a time. Each GetThisWeekMarketDays call looks at the
                            ' seven days from its start, so with one booked day name it adds at
                            ' most one date per step; a month of Saturdays gives four or five
                            ' dates.
                            While curBookingStart <= curBookingend
                                If strMonStartEndDates = "" Then
                                    strMonStartEndDates = GetThisWeekMarketDays(curBookingStart, bookedDayName, strMarketDayExceptions)
                                Else
                                    strMonStartEndDates = strMonStartEndDates + "," + GetThisWeekMarketDays(curBookingStart, bookedDayName, strMarketDayExceptions)
                                End If
                                curBookingStart = curBookingStart.AddDays(7)
                            End While

                            ' The booked dates in order; the first and last ones mark which months
                            ' are saved.
                            strLoc_RM_StartDateEndDate = strMonStartEndDates.ToString().Split(",")

                            ' The earliest and latest booked dates, converted from the short date
                            ' text.
                            Dim BookingEndDate As Date = strLoc_RM_StartDateEndDate(0)
                            Dim EndBookingEndDate As Date = strLoc_RM_StartDateEndDate(strLoc_RM_StartDateEndDate.Length - 1)

                            ' yyyyMM text compares in calendar order, so this runs once per month,
                            ' from the month of the first booked date to the month of the last,
                            ' inclusive.
                            While Format(BookingEndDate, "yyyyMM") <= Format(EndBookingEndDate, "yyyyMM")
                                ' Recomputes the range for the current month from its date, then
                                ' lists the booked weekday's dates inside it.
                                Dim calculateDateRangeNew As String = clsQuickBoothRental.GetDateRangeForMonth(monthId, monthlyBookingEndDate, (BookingEndDate), (BookingEndDate), (BookingEndDate))
                                Dim curBookingStartNew As Date = calculateDateRangeNew.Substring(0, calculateDateRangeNew.IndexOf("$"))
                                Dim curBookingendNew As Date = calculateDateRangeNew.Substring(calculateDateRangeNew.IndexOf("$") + 1)

                                loc_marketDaysString = ""
                                While curBookingStartNew <= curBookingendNew
                                    If loc_marketDaysString = "" Then
                                        ' Dates of the booked weekday in this month's range, in
                                        ' ascending order.
                                        loc_marketDaysString = (GetThisWeekMarketDays(curBookingStartNew, bookedDayName, strMarketDayExceptions))
                                    Else
                                        loc_marketDaysString = loc_marketDaysString + "," + (GetThisWeekMarketDays(curBookingStartNew, bookedDayName, strMarketDayExceptions))
                                    End If
                                    curBookingStartNew = curBookingStartNew.AddDays(7)
                                End While
                                ' A month without market dates writes nothing and moves on to the
                                ' next month.
                                If loc_marketDaysString <> "" Then
                                    strLoc_RentalDates = loc_marketDaysString.Split(",")
                                    ' The month's first market date. It prices the month, becomes
                                    ' the rental start date of every row written for the month
                                    ' and, when it is today, triggers the vendor check-in.
                                    Dim tempDateArr As Date = Convert.ToDateTime(strLoc_RentalDates.GetValue(0).ToString())
                                    ' The month is priced by its first date only. The answer is
                                    ' the charge text for this booth type, that date's weekday and
                                    ' the month its week ends in.
                                    monthCharge = GetMonthlyRentalBoothPrice(boothtype, tempDateArr.ToString(), strboothTypes)
                                    'Getting sales tax parameters from sysparms
                                    sbSQL.Clear()
                                    ' Tax rates and switches come from Sysparms and are read again
                                    ' for every month saved.
                                    sbSQL.Append(" select spm_num_RentalTaxPercentage, spm_bln_RentalTaxable, spm_num_RentalSecondTaxPercentage, spm_bln_RentalSecondTaxable, spm_bln_ApplyRentalTaxOnSecond ")
                                    sbSQL.Append(" FROM sysparms ")
                                    DbObj.SQLQuery = sbSQL.ToString()
                                    DbObj.GetDataSet(dsRentalItemDetails, Cmd)
                                    Dim rentaltax As Double = 0
                                    Dim taxapplicable As Boolean = False
                                    Dim rentalSecondTax As Double = 0
                                    Dim secondtaxapplicable As Boolean = False
                                    Dim applysecondLvlTaxOnSalesTax As Boolean = False

                                    If dsRentalItemDetails.Tables(0).Rows.Count > 0 Then
                                        rentaltax = Val(dsRentalItemDetails.Tables(0).Rows(0).Item("spm_num_RentalTaxPercentage"))
                                        taxapplicable = Val(dsRentalItemDetails.Tables(0).Rows(0).Item("spm_bln_RentalTaxable")) <> 0
                                        rentalSecondTax = Val(dsRentalItemDetails.Tables(0).Rows(0).Item("spm_num_RentalSecondTaxPercentage"))
                                        secondtaxapplicable = Val(dsRentalItemDetails.Tables(0).Rows(0).Item("spm_bln_RentalSecondTaxable")) <> 0
                                        applysecondLvlTaxOnSalesTax = Val(dsRentalItemDetails.Tables(0).Rows(0).Item("spm_bln_ApplyRentalTaxOnSecond")) <> 0

                                    End If


                                    ' Tax chain: sales tax on the charge, second-level tax on the
                                    ' charge, then sales tax on the second-level tax added to the
                                    ' sales tax. For example, a charge of 100 at 6 percent sales
                                    ' tax and 2 percent second level, with tax on tax, gives 6.12
                                    ' + 2.00 = 8.12 of tax.
                                    boothTaxAmt = GetSalesTax(Convert.ToDouble(monthCharge), boothtype, rentaltax, taxapplicable, strboothTypes, strboothTax)

                                    boothTaxAmtSllevelTax = GetSecondLevelTax(Convert.ToDouble(monthCharge), boothtype, rentalSecondTax, secondtaxapplicable, strboothTypes, strsectax)
                                    boothTaxAmtWithoutSLevelTax = GetSalesTaxOnSecondLevelTax(boothTaxAmtSllevelTax, rentaltax, applysecondLvlTaxOnSalesTax)
                                    boothTaxAmt = boothTaxAmt + boothTaxAmtWithoutSLevelTax
                                    boothPriceTotal = Convert.ToDouble(monthCharge) + boothTaxAmt + boothTaxAmtSllevelTax

                                    ' Running totals for the Payments row and the receipt update:
                                    ' charges go into Payamount, and both kinds of tax go into
                                    ' Loc_RM_SalesTaxTotal.
                                    Payamount = Payamount + Convert.ToDouble(monthCharge)
                                    Loc_RM_SalesTaxTotal = Loc_RM_SalesTaxTotal + boothTaxAmt + boothTaxAmtSllevelTax
                                    'Inserting Into MonthlyRentals and BoothRentalDates
                                    sbSQL.Clear()
                                    ' One row per booth and month, holding the yyyyMM month, the
                                    ' booked day flag, the charge and both taxes. The start date
                                    ' is the first market date, and all three end date columns
                                    ' take the last one.
                                    sbSQL.Append("INSERT INTO MonthlyRentals (")
                                    sbSQL.Append(" mrn_txt_BoothType, ")
                                    sbSQL.Append(" mrn_txt_BoothNumber, ")
                                    sbSQL.Append(" mrn_num_VendorId, ")
                                    sbSQL.Append(" mrn_txt_RentalYearMonth, ")
                                    sbSQL.Append(" mrn_bln_Sunday, ")
                                    sbSQL.Append(" mrn_bln_Monday, ")
                                    sbSQL.Append(" mrn_bln_Tuesday, ")
                                    sbSQL.Append(" mrn_bln_Wednesday, ")
                                    sbSQL.Append(" mrn_bln_Thursday, ")
                                    sbSQL.Append(" mrn_bln_Friday, ")
                                    sbSQL.Append(" mrn_bln_Saturday, ")
                                    sbSQL.Append(" mrn_num_ProductId, ")
                                    sbSQL.Append(" mrn_bln_BoothReserved, ")
                                    sbSQL.Append(" mrn_num_AccountReceiptId, ")
                                    sbSQL.Append(" mrn_num_DeletionLog, ")
                                    sbSQL.Append(" mrn_num_BookingLog, ")
                                    sbSQL.Append(" mrn_cur_RentalCharges, ")
                                    sbSQL.Append(" mrn_cur_SalesTax, ")
                                    sbSQL.Append(" mrn_cur_SecLevelTax, ")
                                    sbSQL.Append(" mrn_dtm_RentalStartDate, ")
                                    sbSQL.Append(" mrn_bln_DoNotRenew, ")
                                    sbSQL.Append(" mrn_num_Category, ")
                                    sbSQL.Append(" mrn_dtm_RentalEndDate, ")
                                    sbSQL.Append(" mrn_dtm_OriginalRentalEndDate, ")
                                    sbSQL.Append(" mrn_dtm_UpdatedEndDate, ")
                                    sbSQL.Append(" mrn_bln_deleted, ")
                                    sbSQL.Append(" mrn_bln_Transferred, ")
                                    sbSQL.Append(" mrn_num_TransferRentalID, ")
                                    sbSQL.Append(" mrn_bln_ReservedOnly, ")
                                    sbSQL.Append(" mrn_bln_rented, ")
                                    sbSQL.Append(" mrn_num_OriginalReceiptID, ")
                                    sbSQL.Append(" mrn_num_NoofCardPass, ")
                                    sbSQL.Append(" mrn_bln_Absentee) ")
                                    sbSQL.Append(" VALUES (")
                                    sbSQL.Append(" '" & boothtype & "',")
                                    sbSQL.Append(" '" & SqlString(bookedBoothNumber) & "',")
                                    sbSQL.Append(" '" & SqlString(VendorId) & "',")
                                    ' The month comes from BookingEndDate, which after the first
                                    ' pass is always the 1st of the month being saved.
                                    sbSQL.Append(" '" & Format(BookingEndDate, "yyyyMM") & "',")
                                    sbSQL.Append(" '" & objMarketDaysSun & "',")
                                    sbSQL.Append(" '" & objMarketDaysMon & "',")
                                    sbSQL.Append(" '" & objMarketDaysTue & "',")
                                    sbSQL.Append(" '" & objMarketDaysWed & "',")
                                    sbSQL.Append(" '" & objMarketDaysThu & "',")
                                    sbSQL.Append(" '" & objMarketDaysFri & "',")
                                    sbSQL.Append(" '" & objMarketDaysSat & "',")
                                    ' The product ID and receipt ID go in unquoted, so both must
                                    ' be numeric text.
                                    sbSQL.Append(" " & prodid & ",")
                                    ' partid is "1" for every row and lands in the reserved flag
                                    ' column.
                                    sbSQL.Append(" '" & partid & "',")
                                    sbSQL.Append(" " & Loc_RM_AccountReceiptID & ",")
                                    sbSQL.Append(" 0,")
                                    sbSQL.Append(" " & boothNumberBookedCount.ToString() & ",")
                                    sbSQL.Append(" " & monthCharge & ",")
                                    sbSQL.Append(" " & boothTaxAmt.ToString() & ",")
                                    sbSQL.Append(" " & boothTaxAmtSllevelTax.ToString() & ",")
                                    sbSQL.Append(" '" & tempDateArr.Date & "',")
                                    sbSQL.Append(" 0,")
                                    sbSQL.Append(" " & boothTypeCategory & ",")
                                    ' The last market date of the month fills the end, original
                                    ' end and updated end columns alike.
                                    sbSQL.Append(" '" & strLoc_RentalDates(strLoc_RentalDates.Length - 1) & "',")
                                    sbSQL.Append(" '" & strLoc_RentalDates(strLoc_RentalDates.Length - 1) & "',")
                                    sbSQL.Append(" '" & strLoc_RentalDates(strLoc_RentalDates.Length - 1) & "',")
                                    sbSQL.Append(" 0,")
                                    sbSQL.Append(" 0,")
                                    sbSQL.Append(" 0,")
                                    sbSQL.Append(" 0,")
                                    sbSQL.Append(" 0,")
                                    sbSQL.Append(" null,")
                                    ' Card passes are stored as 0.
                                    sbSQL.Append(" " & strNoOfCardPass & ",")
                                    sbSQL.Append(" 0")
                                    sbSQL.Append(" )")

                                    cmd2.CommandText = sbSQL.ToString()
                                    cmd2.ExecuteNonQuery()

                                    ' One set of rows per market date of the month, all inside the
                                    ' same transaction as the MonthlyRentals row.
                                    For b As Integer = 0 To strLoc_RentalDates.Length - 1
                                        ' Insert Into BoothRentalDates for the current month
                                        sbSQL.Clear()
                                        sbSQL.Append("INSERT INTO BoothRentalDates (")
                                        sbSQL.Append(" brd_num_AccountReceiptId, ")
                                        sbSQL.Append(" brd_num_Category, ")
                                        sbSQL.Append(" brd_dtm_RentalDate, ")
                                        sbSQL.Append(" brd_txt_BoothNumber, ")
                                        sbSQL.Append(" brd_num_DeletionLog, ")
                                        sbSQL.Append(" brd_num_VendorId, ")
                                        sbSQL.Append(" brd_num_ProductId, ")
                                        sbSQL.Append(" brd_num_RentalType, ")
                                        sbSQL.Append(" brd_txt_BoothType, ")
                                        sbSQL.Append(" brd_cur_RentalCharges, ")
                                        sbSQL.Append(" brd_dtm_RentalStartDate, ")
                                        sbSQL.Append(" brd_bln_BoothReserved, ")
                                        sbSQL.Append(" brd_bln_Absentee, ")
                                        sbSQL.Append(" brd_bln_Vacation) ")
                                        sbSQL.Append(" VALUES (")
                                        sbSQL.Append(" " & Loc_RM_AccountReceiptID & ",")
                                        sbSQL.Append(" " & boothTypeCategory & ",")
                                        ' Each date is written as the short date text
                                        ' GetThisWeekMarketDays produced.
                                        sbSQL.Append(" '" & strLoc_RentalDates(b).ToString() & "',")
                                        sbSQL.Append(" '" & SqlString(bookedBoothNumber) & "',")
                                        sbSQL.Append(" 0,")
                                        sbSQL.Append(" '" & SqlString(VendorId) & "',")
                                        sbSQL.Append(" " & prodid & ",")
                                        sbSQL.Append(" 2,")
                                        sbSQL.Append(" '" & boothtype & "',")
                                        ' Every date row carries the full month charge; only
                                        ' PaymentbyServiceDate splits the charge across the dates.
                                        sbSQL.Append(" " & monthCharge & ",")
                                        sbSQL.Append(" '" & tempDateArr.ToString() & "',")
                                        sbSQL.Append(" '" & partid & "',")
                                        sbSQL.Append(" 0,")
                                        sbSQL.Append(" 0")
                                        sbSQL.Append(" )")

                                        cmd2.CommandText = sbSQL.ToString()
                                        cmd2.ExecuteNonQuery()

                                        'for updating onHoldSpaces as rented
                                        sbSQL.Clear()
                                        ' Marks a held space as rented when booth, type and day
                                        ' all match. When nothing is on hold, no rows change and
                                        ' the save goes on.
                                        sbSQL.Append(" UPDATE OnHoldSpaces SET ohs_bln_Rented = 1 Where ohs_txt_BoothNumber = '" & SqlString(bookedBoothNumber) & "' AND ohs_txt_BoothType = '" & boothtype & "' AND ohs_dtm_OnHoldDay = '" & strLoc_RentalDates(b).ToString() & "'")
                                        cmd2.CommandText = sbSQL.ToString()
                                        cmd2.ExecuteNonQuery()
                                        ' entry into PaymentByServiceDate table
                                        sbSQL.Clear()
                                        sbSQL.Append(" INSERT INTO PaymentbyServiceDate ")
                                        sbSQL.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                                        sbSQL.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                                        sbSQL.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                                        sbSQL.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")
                                        sbSQL.Append(" VALUES ")
                                        sbSQL.Append(" (@AccountReceiptId, @VendorId, @BoothType, @RentalType, ")
                                        sbSQL.Append(" @Type, @ModeOfPayment, @AmountPaid, @DatePaid, ")
                                        sbSQL.Append(" @SystemDate, @MarketDate, @NoOfSpaces, @DailyRent, ")
                                        sbSQL.Append(" @Category, @Discount, @AdvancePayFlag) ")

                                        ' Parameters are added on each pass and cleared after the
                                        ' insert, because cmd2 is reused by every statement in the
                                        ' transaction.
                                        cmd2.Parameters.AddWithValue("@AccountReceiptId", Loc_RM_AccountReceiptID)
                                        cmd2.Parameters.AddWithValue("@VendorId", VendorId)
                                        cmd2.Parameters.AddWithValue("@BoothType", boothtype)
                                        cmd2.Parameters.AddWithValue("@RentalType", "M")
                                        cmd2.Parameters.AddWithValue("@Type", "B")
                                        cmd2.Parameters.AddWithValue("@ModeOfPayment", ModeOfPayment)
                                        ' The month charge is spread evenly over its market dates,
                                        ' so 100 over 4 Saturdays records 25 for each date.
                                        cmd2.Parameters.AddWithValue("@AmountPaid", CDbl(monthCharge) / strLoc_RentalDates.Length)
                                        cmd2.Parameters.AddWithValue("@DatePaid", Now.Date)
                                        cmd2.Parameters.AddWithValue("@SystemDate", Now.Date)
                                        cmd2.Parameters.AddWithValue("@MarketDate", strLoc_RentalDates(b).ToString())
                                        cmd2.Parameters.AddWithValue("@NoOfSpaces", 1)
                                        cmd2.Parameters.AddWithValue("@DailyRent", CDbl(monthCharge) / strLoc_RentalDates.Length)
                                        cmd2.Parameters.AddWithValue("@Category", boothTypeCategory)
                                        cmd2.Parameters.AddWithValue("@Discount", 0)
                                        cmd2.Parameters.AddWithValue("@AdvancePayFlag", False)

                                        cmd2.CommandText = sbSQL.ToString()
                                        cmd2.CommandType = CommandType.Text
                                        cmd2.ExecuteNonQuery()
                                        cmd2.Parameters.Clear()
                                    Next
                                    strLoc_RentalDates = Nothing

                                    ' Vendor check in for a booking that starts today
                                    sbSQL.Clear()
                                    ' Check-in happens only when Sysparms enables it and the
                                    ' month's first market date is today.
                                    sbSQL.Append(" Select spm_bln_CheckInVendor from sysparms")
                                    DbObj.SQLQuery = sbSQL.ToString()
                                    Cmd.CommandText = sbSQL.ToString()
                                    DbObj.GetDataSet(dsRentalItemDetails, Cmd)
                                    Try
                                        ' Any error in this check-in block is swallowed, so it
                                        ' never stops the booking.
                                        If dsRentalItemDetails.Tables(0).Rows.Count > 0 AndAlso dsRentalItemDetails.Tables(0).Rows(0)(0) = True Then
                                            ' Only the month's first date is compared with today,
                                            ' so a month whose later date is today gets no
                                            ' check-in.
                                            If tempDateArr = Now.Date Then
                                                sbSQL.Clear()
                                                sbSQL.Append(" INSERT INTO VendorCheckIN ")
                                                sbSQL.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                                                sbSQL.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName,vci_bln_RentalRenewal,vci_int_ReceiptID) ")
                                                sbSQL.Append(" VALUES ")
                                                sbSQL.Append(" (@VendorId, @CheckInDate, ")
                                                sbSQL.Append(" @BoothNumber, @RentalTypeInitial, @PCName, @FromRR, @ReceiptID) ")
                                                cmd2.CommandText = sbSQL.ToString()
                                                cmd2.CommandType = CommandType.Text
                                                ' The check-in runs on cmd2 and so is part of the
                                                ' transaction; a later failure rolls it back with
                                                ' the booking.
                                                cmd2.Parameters.AddWithValue("@VendorId", VendorId)
                                                cmd2.Parameters.AddWithValue("@CheckInDate", tempDateArr)
                                                cmd2.Parameters.AddWithValue("@BoothNumber", bookedBoothNumber)
                                                cmd2.Parameters.AddWithValue("@RentalTypeInitial", "M")
                                                cmd2.Parameters.AddWithValue("@PCName", PCName)
                                                cmd2.Parameters.AddWithValue("@FromRR", True)
                                                cmd2.Parameters.AddWithValue("@ReceiptID", Loc_RM_AccountReceiptID)
                                                cmd2.ExecuteNonQuery()
                                                cmd2.Parameters.Clear()
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                                ' Moves to the next month's 1st. Adding a month to, say, the 15th
                                ' gives the 15th of the next month, and the day is then reset to 1
                                ' so the next pass covers that whole month.
                                BookingEndDate = BookingEndDate.AddMonths(1)
                                BookingEndDate = New Date(BookingEndDate.Year, BookingEndDate.Month, 1)
                            End While ' monthly while loop end
                        End If
                    End If
                Next
            End If

            If Not String.IsNullOrEmpty(RentalChargeId) Then

                ' GetOtherItemTaxes answers "name:percent", and the percent applies to every
                ' taxable item. An answer without ":" throws at the lookup of the second element
                ' and rolls back the save.
                strOtherRentalItemTaxes = clsQuickOtherItem.GetOtherItemTaxes()
                strOtherRentalItemsTaxable = strOtherRentalItemTaxes.Split(":")
                strOtherRentalDefaultName = strOtherRentalItemsTaxable(0)
                strOtherRentalDefaultPercentage = strOtherRentalItemsTaxable(1)

                ' Each item index must also exist in ItemCharge and Quantity, or the lookup throws
                ' and the save rolls back.
                For i As Integer = 0 To tempRentalItem.Length - 1
                    OtherRentalTax = 0.0
                    Dim strOtherRentalTaxableAmount As Double = 0.0
                    ' The amount before tax is charge × quantity, converted implicitly from text.
                    ' Negative charges from brackets reduce the total.
                    Dim strOtherRentalWithOutTaxAmount As Double = strItemCharge(i) * strQty(i)

                    If clsQuickBoothRental.GetOtherItemIsTaxable(tempRentalItem(i)) Then
                        ' For example, charge 10, quantity 2 and 7 percent give 20 + 1.40 = 21.40.
                        OtherRentalTax = (Val(strOtherRentalDefaultPercentage) / 100) * strOtherRentalWithOutTaxAmount
                        strOtherRentalTaxableAmount = strOtherRentalWithOutTaxAmount + OtherRentalTax
                    Else
                        OtherRentalTax = 0.0
                        strOtherRentalTaxableAmount = strOtherRentalWithOutTaxAmount
                    End If
                    ' OtherPaidTotal sums the item tax, OtherRentalTotal the amounts before tax,
                    ' and OtherRentalNetTotal the amounts with tax.
                    OtherPaidTotal = OtherPaidTotal + OtherRentalTax
                    OtherRentalTotal = OtherRentalTotal + strOtherRentalWithOutTaxAmount
                    OtherRentalNetTotal = OtherRentalNetTotal + strOtherRentalTaxableAmount

                    Try
                        sbSQL.Clear()
                        sbSQL.Append(" SELECT orc_num_otheritemcategory,orc_txt_Description ")
                        sbSQL.Append(" FROM OtherRentalCharges ")
                        ' An item ID with no OtherRentalCharges row stops the save and rolls back
                        ' everything written in the transaction so far.
                        sbSQL.Append(" WHERE orc_seq_otherRentalChargeId = '" & SqlString(tempRentalItem(i)) & "'")
                        DbObj.SQLQuery = sbSQL.ToString()
                        DbObj.GetDataSet(dsRentalItemDetails, Cmd)
                        If dsRentalItemDetails.Tables(0).Rows.Count > 0 Then
                            Loc_RM_OtherChargeCategory = dsRentalItemDetails.Tables(0).Rows(0)(0).ToString()
                            Loc_RM_OtherChargeDescription = dsRentalItemDetails.Tables(0).Rows(0)(1).ToString()
                        Else
                            Loc_RM_OtherChargeCategory = "No Category Available"
                            Loc_RM_AccountReceiptID = "Transaction Error"
                            GoTo RollbackTransaction
                        End If
                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try

                    Try
                        sbSQL.Clear()
                        sbSQL.Append(" INSERT INTO MonthlyOtherRentals ")
                        sbSQL.Append(" (mor_num_VendorId, mor_num_OtherRentalChargeId, mor_txt_RentalYearMonth, ")
                        sbSQL.Append(" mor_num_Quantity, mor_num_AccountRecieptId, mor_cur_UnitPrice, ")
                        sbSQL.Append(" mor_cur_SalesTax, mor_cur_SecLevelTax, mor_cur_UnitRentalPrice, ")
                        sbSQL.Append(" mor_txt_Reference, mor_num_Category, mor_txt_BoothNumber) ")
                        ' Items are booked for the current month, the yyyyMM of today. The
                        ' second-level tax column gets Loc_RM_SecLevelTax, which stays 0 in this
                        ' method.
                        sbSQL.Append(" VALUES ('" & SqlString(VendorId) & "','" & SqlString(tempRentalItem(i)) & "', '" & Format(Loc_RM_TransDate, "yyyyMM") & "',")
                        sbSQL.Append(" '" & SqlString(strQty(i)) & "', '" & Loc_RM_AccountReceiptID & "', '" & SqlString(strItemCharge(i)) & "', ")
                        sbSQL.Append(" '" & OtherRentalTax & "', '" & Loc_RM_SecLevelTax & "', '" & SqlString(strItemCharge(i)) & "', ")
                        ' The booth reference is the item's entry in StrQORBoothNo, or "None" when
                        ' that entry is blank or missing.
                        If i >= 0 And i < strStringReferences.Length Then

                            sbSQL.Append(" '" & SqlString(Reference) & "', '" & Loc_RM_OtherChargeCategory & "', '" & IIf(strStringReferences(i).Trim().ToString().Equals(""), "None", SqlString(strStringReferences(i))) & "') ")

                        Else
                            sbSQL.Append(" '" & SqlString(Reference) & "', '" & Loc_RM_OtherChargeCategory & "', 'None') ")
                        End If

                        ' Runs inside the transaction, like the booth rows.
                        cmd2.CommandText = sbSQL.ToString()
                        cmd2.ExecuteNonQuery()

                        ' entry into PaymentByServiceDate table
                        sbSQL.Clear()
                        sbSQL.Append(" INSERT INTO PaymentbyServiceDate ")
                        sbSQL.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                        sbSQL.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                        sbSQL.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                        sbSQL.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")

                        sbSQL.Append(" VALUES ")

                        sbSQL.Append(" (@AccountReceiptId, @VendorId, @BoothType, @RentalType, ")
                        sbSQL.Append(" @Type, @ModeOfPayment, @AmountPaid, @DatePaid, ")
                        sbSQL.Append(" @SystemDate, @MarketDate, @NoOfSpaces, @DailyRent, ")
                        sbSQL.Append(" @Category, @Discount, @AdvancePayFlag) ")

                        cmd2.Parameters.AddWithValue("@AccountReceiptId", Loc_RM_AccountReceiptID)
                        cmd2.Parameters.AddWithValue("@VendorId", VendorId)
                        ' The item's description goes into the booth type column of its
                        ' payment-by-date row.
                        cmd2.Parameters.AddWithValue("@BoothType", Loc_RM_OtherChargeDescription)
                        cmd2.Parameters.AddWithValue("@RentalType", "M")
                        cmd2.Parameters.AddWithValue("@Type", "B")
                        cmd2.Parameters.AddWithValue("@ModeOfPayment", ModeOfPayment)
                        ' AmountPaid is charge × quantity without tax. The market date is today
                        ' and the quantity is stored as the number of spaces.
                        cmd2.Parameters.AddWithValue("@AmountPaid", CDbl(strItemCharge(i) * strQty(i)))
                        cmd2.Parameters.AddWithValue("@DatePaid", Now.Date)
                        cmd2.Parameters.AddWithValue("@SystemDate", Now.Date)
                        cmd2.Parameters.AddWithValue("@MarketDate", Now.Date)
                        cmd2.Parameters.AddWithValue("@NoOfSpaces", strQty(i))
                        cmd2.Parameters.AddWithValue("@DailyRent", strItemCharge(i))
                        cmd2.Parameters.AddWithValue("@Category", Loc_RM_OtherChargeCategory)
                        cmd2.Parameters.AddWithValue("@Discount", 0)
                        cmd2.Parameters.AddWithValue("@AdvancePayFlag", False)

                        cmd2.CommandText = sbSQL.ToString()
                        cmd2.CommandType = CommandType.Text
                        cmd2.ExecuteNonQuery()
                        cmd2.Parameters.Clear()

                    Catch ex As Exception
                        ' Any failure in the two item inserts marks the save as failed, logs the
                        ' values and jumps to the rollback.
                        Loc_RM_AccountReceiptID = "Transaction Error"
                        strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
                        clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " & UserId & ". Insertion into DailyOtherRentals unsuccessful. [" & VendorId & ", " & _
                            RentalChargeId & ", " & Loc_RM_TransDate & ", " & Quantity & ", " & Loc_RM_AccountReceiptID & ", " & ItemCharge & ", " & OtherRentalTax & ", " & _
                            Loc_RM_SecLevelTax & ", " & ItemCharge & ", " & Reference & ", " & Loc_RM_OtherChargeCategory & ", " & BoothNumber & "]", config("LogFile") & strLogFile)

                        GoTo RollbackTransaction
                    End Try

                Next

            End If


            ''''*********************calculate Loyalty Points Cost,Affect only on Payments Table ****************************''
            Try
                ' A Decimal cost; the rounding below turns it into whole points.
                Dim Price As Decimal
                Price = 0
                ' Rental type 2 asks for the monthly cost. A positive value adds the two point
                ' columns to the payment row.
                Price = clsGeneral.GetBTRewardPointsCost(2, Loc_RM_AccountReceiptID)
                sbSQL.Clear()

                sbSQL.Append(" INSERT INTO Payments ")

                sbSQL.Append(" (pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                ' Card payments store ChequeNumber in the card transaction column and other
                ' payments in the instrument column; the value bound is ChequeNumber either way.
                If Trim(ModeOfPayment) = "3" Then
                    sbSQL.Append(" pay_txt_VerisignTransactionId, pay_num_ModeOfPayment,pay_txt_VerisignTransactionType,")
                Else
                    sbSQL.Append("pay_txt_InstrumentNo, pay_num_ModeOfPayment, pay_txt_VerisignTransactionType,")
                End If
                sbSQL.Append(" pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category,pay_bln_Balance")
                ' The column list and the values list must add the two point columns under the
                ' same Price test so that they line up.
                If Price > 0 Then
                    sbSQL.Append(" , Pay_int_EarnedPoints, Pay_int_RewardPointCost)")
                Else
                    sbSQL.Append(" )")
                End If


                ' Paid amount = booth charges + all booth taxes + other items with their tax.
                ' FormatCurrency gives two digits in the culture's currency form.
                sbSQL.Append(" VALUES ('" & FormatCurrency(Val(Payamount + Loc_RM_SalesTaxTotal) + Val(OtherRentalNetTotal), 2, , TriState.True, TriState.True) & "','" & Loc_RM_TransDate & "',")
                sbSQL.Append(" '" & SqlString(ChequeNumber) & "','" & SqlString(ModeOfPayment) & "','" & SqlString(CCTransactionType) & "',")
                If BookingList.ToString().Equals("") Then
                    ' Without booths, the payment's category is that of the last other item read.
                    Loc_RM_Category = Loc_RM_OtherChargeCategory
                End If
                ' pay_bln_Balance gets the card flag as "True" or "False".
                sbSQL.Append(" '" & Loc_RM_AccountReceiptID & "','" & Loc_RM_TransDate & "', " & Loc_RM_Category & ",'" & blnVerisignTransaction & "'")
                If Price > 0 Then
                    ' Earned points = round(total × Price), so 120.50 paid at a Price of 2 gives
                    ' 241. The stored point cost is Price rounded to a whole number.
                    sbSQL.Append(" ," & CInt(Math.Round((Payamount + Loc_RM_SalesTaxTotal + OtherRentalNetTotal) * Convert.ToDouble(Price))) & ", " & Convert.ToInt32(Math.Round(Price)) & ")")
                Else
                    sbSQL.Append(" )")
                End If

                ' Runs on the transaction command. A failure logs the amounts and rolls back.
                cmd2.CommandText = sbSQL.ToString()
                cmd2.ExecuteNonQuery()


            Catch ex As Exception
                Loc_RM_AccountReceiptID = "Transaction Error"
                strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
                clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Payments unsuccessful. [" & Val(Payamount + Loc_RM_SalesTaxTotal) + Val(OtherRentalNetTotal) & ", " & Loc_RM_TransDate & ", " & ChequeNumber & ", " & ModeOfPayment & ", " & Loc_RM_AccountReceiptID & ", " & Loc_RM_TransDate & ", " & Loc_RM_Category & "]", config("LogFile") & strLogFile)
                GoTo RollbackTransaction
            End Try


            '' Sales tax totals on the receipt
            Try
                sbSQL.Clear()
                ' Completes and closes the receipt with the totals. This update is inside the
                ' transaction, while the receipt row itself was inserted before it.
                sbSQL.Append(" UPDATE AccountReceipts ")
                sbSQL.Append(" SET arc_num_VendorId = '" & SqlString(VendorId) & "',")
                ' Single quotes in the vendor name are doubled inline.
                sbSQL.Append(" arc_txt_VendorName = '" & Replace(VendorName, "'", "''") & "',")
                sbSQL.Append(" arc_cur_RentalChg = '" & Payamount & "',")
                sbSQL.Append(" arc_cur_OtherChg = '" & OtherRentalTotal & "',")
                ' The receipt's sales tax is the booth taxes plus the item taxes.
                sbSQL.Append(" arc_cur_SalesTaxAmount = '" & FormatCurrency(Val(Loc_RM_SalesTaxTotal + OtherPaidTotal), 2, , TriState.True, TriState.True) & "',")
                sbSQL.Append(" arc_cur_Paid = '" & FormatCurrency(Val(Payamount + Loc_RM_SalesTaxTotal) + Val(OtherRentalNetTotal), 2, , TriState.True, TriState.True) & "',")
                ' 0 marks the receipt as closed.
                sbSQL.Append(" arc_bln_IsOpen = 0 ,")
                sbSQL.Append(" arc_mem_Notes = '" & strMemo & "'")
                sbSQL.Append(" WHERE arc_seq_AccountReceiptId = '" & Loc_RM_AccountReceiptID & "'")
                cmd2.CommandText = sbSQL.ToString()
                cmd2.ExecuteNonQuery()

            Catch ex As Exception
                Loc_RM_AccountReceiptID = "Transaction Error"

                strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
                clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Updation into Account Receipts unsuccessful. [" & VendorId & ", " & _
                    Replace(VendorName, "'", "''") & ", " & Payamount & ", " & OtherRentalNetTotal & ", " & Val(Loc_RM_SalesTaxTotal + OtherPaidTotal) & ", " & _
                    Val(Payamount + Loc_RM_SalesTaxTotal) + Val(OtherRentalNetTotal) & ", " & strMemo & "," & Loc_RM_AccountReceiptID & "]", config("LogFile") & strLogFile)
                GoTo RollbackTransaction
            End Try

            ' For card payments, reads the online card setting. Only a value of 0 passes the
            ' receipt to clsPayments.
            If Trim(ModeOfPayment) = "3" Then
                str1 = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"
                DbObj.SQLQuery = str1
                Cmd.CommandText = str1
                DbObj.GetDataSet(dt1, Cmd)
                If dt1.Tables(0).Rows.Count > 0 Then
                    vitualMarket = dt1.Tables(0).Rows(0).Item(0).ToString()
                Else
                    ' No settings row counts as 1, which leaves the receipt with the local card
                    ' handling.
                    vitualMarket = 1
                End If
                If vitualMarket = 0 Then
                    clsPayments.UpdateVerifoneUnsavedTable(Loc_RM_AccountReceiptID, VendorId, ChequeNumber)
                End If
            End If

            ' Commit happens only after every write has succeeded. The returned text is then the
            ' numeric receipt ID.
            sqlTrans.Commit()
            connection.Close()
            Save_Monthly = Loc_RM_AccountReceiptID
            Exit Function

        Catch ex As Exception
            ' Any other error, such as a malformed BookingList entry or a failed date conversion,
            ' ends here and falls through to the rollback.
            Loc_RM_AccountReceiptID = "Transaction Error"
        End Try

' Reached by GoTo from the failure paths and by falling out of the outer Catch. It returns the
' receipt ID text, which is "Transaction Error" on those paths.
RollbackTransaction:
        sqlTrans.Rollback()
        connection.Close()
        Save_Monthly = Loc_RM_AccountReceiptID
    End Function

    ''' <summary>
    ''' Saves a combined-monthly booking: one CombinedMonthlyRentals row per booth and month holding
    ''' all the booked market days, charged once a month at the booth type's CombinedMonthlyCharges
    ''' rate, with its BoothRentalDates, PaymentbyServiceDate, CombinedMonthlyOtherRentals, Payments
    ''' and AccountReceipts rows. Takes the arguments of Save_Monthly (BookingList entries
    ''' "booth:day:$charge:start-end") and returns the new AccountReceiptId or the error text.
    ''' </summary>
    Public Shared Function Save_CMonthly(ByVal VendorId As String, ByVal VendorName As String, _
                                  ByVal RentalDate As String, _
                                    ByVal hidSelectedMarketDays As String, _
                                   ByVal strSelectedMarketDays As String, _
                                   ByVal PCName As String, _
                                   ByVal UserId As String, _
                                   ByVal BoothNumber As String, _
                                   ByVal BoothCharge As String, _
                                   ByVal RentalChargeId As String, _
                                   ByVal Quantity As String, _
                                   ByVal ItemCharge As String, _
                                   ByVal ModeOfPayment As String, _
                                   ByVal ChequeNumber As String, _
                                   ByVal Reference As String, _
                                   ByVal BookingList As String, _
                                   ByVal StrQORBoothNo As String, _
                                   ByVal CCTransactionType As String) As String

        Dim DbObj As New clsDBFunctions
        Dim Cmd As New SqlCommand
        Dim dsData As New DataSet
        ' Month rows collected before anything is written; SaveRentalRows later taxes and stores
        ' them.
        Dim rows As New List(Of RentalRow)
        Dim strBoothTypes As String = ""
        Dim blnCombMonthEndDate As Boolean = False

        Try
            ' Booth types in the order GetCombinedMonthlyRentalBoothPrice matches its charge rows
            DbObj.SQLQuery = " SELECT btp_txt_BoothType FROM BoothTypes ORDER BY btp_txt_BoothType "
            DbObj.GetDataSet(dsData, Cmd)
            For Each drType As DataRow In dsData.Tables(0).Rows
                ' A comma list of type names, with commas replaced by spaces, in the same type
                ' order as the "|"-joined charge rows of GetCombinedMonthlyRentalBoothPrice.
                strBoothTypes = strBoothTypes & If(strBoothTypes = "", "", ",") & drType(0).ToString.Replace(",", " ")
            Next
            DbObj.SQLQuery = " SELECT spm_bln_CombMonthBookingEndDate FROM SysParms "
            DbObj.GetDataSet(dsData, Cmd)
            If dsData.Tables(0).Rows.Count > 0 Then
                ' DBNull counts as not set.
                blnCombMonthEndDate = IsFlagSet(dsData.Tables(0).Rows(0)(0))
            End If

            ' Nothing means a booked booth has no layout. Nothing has been written yet at that
            ' point.
            Dim bookings As List(Of RentalRow) = GetBookings(BookingList, BoothNumber, hidSelectedMarketDays, RentalDate)
            If bookings Is Nothing Then
                Return "Transaction Error"
            End If
            For Each booking As RentalRow In bookings
                ' Day codes such as "17" for Sunday and Saturday go to GetDateRangeForMonth. The
                ' booth's first date is passed as both start parameters and its last date as the
                ' end; the answer is "start$end".
                Dim strRange As String = clsQuickBoothRental.GetDateRangeForMonth(GetDayCodes(booking.MarketDays), blnCombMonthEndDate, _
                    Format(booking.FromDate, "MM/dd/yyyy"), Format(booking.FromDate, "MM/dd/yyyy"), Format(booking.ToDate, "MM/dd/yyyy"))
                ' rowMonth is the row being filled. It is replaced whenever a date falls in a new
                ' month.
                Dim rowMonth As RentalRow = Nothing
                ' One row per month of the booked market days
                For Each dtDate As Date In MarketDates(CDate(strRange.Substring(0, strRange.IndexOf("$"))), CDate(strRange.Substring(strRange.IndexOf("$") + 1)), booking.MarketDays)
                    ' MarketDates yields ascending dates, so each month's dates are contiguous and
                    ' a change of yyyyMM starts a new row.
                    If rowMonth Is Nothing OrElse Format(rowMonth.Period, "yyyyMM") <> Format(dtDate, "yyyyMM") Then
                        ' A clone of the booking with its own empty date list, so the months of
                        ' one booth do not share dates.
                        rowMonth = booking.ForDates(New List(Of Date))
                        rowMonth.Period = dtDate
                        ' Charged once per month, at the rate for the month of that month's first
                        ' market date.
                        rowMonth.Charge = CDbl(GetCombinedMonthlyRentalBoothPrice(booking.BoothType, dtDate, dtDate, strBoothTypes))
                        rows.Add(rowMonth)
                    End If
                    rowMonth.Dates.Add(dtDate)
                Next
            Next
        Catch ex As Exception
            ' Any failure here, such as bad date text or a failed price lookup, returns before the
            ' receipt is written.
            Return "Transaction Error"
        End Try

        ' 4 selects the combined-monthly tables and receipt rental type in SaveRentalRows.
        Return SaveRentalRows(4, rows, VendorId, VendorName, PCName, UserId, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, StrQORBoothNo, CCTransactionType)
    End Function

    ''' <summary>
    ''' A booked booth (from GetBookings: FromDate and ToDate bound the booked period) or one rental
    ''' row to save (Dates are its market dates, Period its first date, week start or month).
    ''' </summary>
    Friend Class RentalRow
        Public BoothNumber As String
        Public BoothType As String
        ''' <summary>
        ''' Category as text. SaveRentalRows converts it with Val, so text that is not numeric is
        ''' stored as 0.
        ''' </summary>
        Public Category As String
        ''' <summary>
        ''' Upper-case full day names joined by "|", such as "SUNDAY|SATURDAY", as GetDayNames
        ''' builds them.
        ''' </summary>
        Public MarketDays As String
        Public FromDate As Date
        Public ToDate As Date
        Public Period As Date
        ''' <summary>
        ''' Ascending market dates of the row. SaveRentalRows takes the first as the start and the
        ''' last as the end, so a saved row needs at least one date.
        ''' </summary>
        Public Dates As New List(Of Date)
        ''' <summary>
        ''' Charge for the whole row; SaveRentalRows divides it evenly over Dates.
        ''' </summary>
        Public Charge As Double
        ''' <summary>
        ''' Both tax fields are filled by SaveRentalRows, not by the callers.
        ''' </summary>
        Public SalesTax As Double
        Public SecLevelTax As Double

        ''' <summary>
        ''' MemberwiseClone copies the fields shallowly, so the clone would share the Dates list
        ''' with the original. Replacing it with dtDates keeps each row's dates separate.
        ''' </summary>
        Public Function ForDates(ByVal dtDates As List(Of Date)) As RentalRow
            Dim row As RentalRow = DirectCast(MemberwiseClone(), RentalRow)
            row.Dates = dtDates
            Return row
        End Function
    End Class

    ''' <summary>
    ''' Reads the booths of a BookingList ("booth:day:$charge:start-end;...", the entries Save_Monthly
    ''' takes), merged per booth, with booth type and category. A day field naming no weekday falls
    ''' back to hidSelectedMarketDays ("SATURDAY|SUNDAY"), a missing dates field to RentalDate, and an
    ''' empty BookingList to the booths of BoothNumber. Returns Nothing when a booth has no layout.
    ''' </summary>
    Friend Shared Function GetBookings(ByVal BookingList As String, ByVal BoothNumber As String, ByVal hidSelectedMarketDays As String, ByVal RentalDate As String) As List(Of RentalRow)
        Dim bookings As New List(Of RentalRow)
        Dim strEntries() As String

        ' With no BookingList, each booth of BoothNumber becomes an entry holding only field 0, so
        ' its days and dates come from the fallbacks below.
        If String.IsNullOrEmpty(BookingList) OrElse BookingList.Trim = "" Then
            strEntries = (BoothNumber & "").Split(",")
        Else
            strEntries = BookingList.Split(";")
        End If
        For Each strEntry As String In strEntries
            ' Fields: 0 the booth, 1 the day, 2 the charge, which is not read here, and 3 the
            ' dates.
            Dim fields() As String = strEntry.Split(":")
            Dim strBooth As String = fields(0).Trim
            ' A day field that names no weekday gives "" and triggers the hidSelectedMarketDays
            ' fallback.
            Dim strDays As String = GetDayNames(If(fields.Length > 1, fields(1), ""))
            Dim dates As List(Of Date) = GetDates(If(fields.Length > 3, fields(3), ""))

            If strDays = "" Then strDays = GetDayNames(hidSelectedMarketDays & "")
            If dates.Count = 0 Then dates = GetDates(RentalDate & "")
            ' Entries without a booth, days or dates are skipped rather than failing the save.
            If strBooth = "" Or strDays = "" Or dates.Count = 0 Then Continue For

            ' Entries for the same booth merge into one booking.
            Dim booking As RentalRow = bookings.Find(Function(b) b.BoothNumber = strBooth)
            If booking Is Nothing Then
                ' The answer is "type: category". Splitting at the last ": " lets the type itself
                ' contain ": ", so "A: B: 3" gives type "A: B" and category "3".
                Dim strTypeCategory As String = ClsTransactions.GetBoothTypeBoothCategory(strBooth)
                ' An empty answer means the booth has no layout, and the whole list is rejected.
                If strTypeCategory = "" Then Return Nothing
                booking = New RentalRow
                booking.BoothNumber = strBooth
                booking.BoothType = strTypeCategory.Substring(0, strTypeCategory.LastIndexOf(": "))
                booking.Category = strTypeCategory.Substring(strTypeCategory.LastIndexOf(": ") + 2)
                booking.FromDate = dates.Min
                booking.ToDate = dates.Max
                booking.MarketDays = strDays
                bookings.Add(booking)
            Else
                ' A later entry can only widen the period: the earlier FromDate and the later
                ' ToDate win.
                If dates.Min < booking.FromDate Then booking.FromDate = dates.Min
                If dates.Max > booking.ToDate Then booking.ToDate = dates.Max
                ' The union of the day sets, put back into Sunday-first order without repeats by
                ' GetDayNames.
                booking.MarketDays = GetDayNames(booking.MarketDays & "|" & strDays)
            End If
        Next
        Return bookings
    End Function

    ' Weekday names (SUNDAY..SATURDAY, joined by "|") of the days named in the text by at least
    ' their first three letters or by their code 1 (Sunday) .. 7, e.g. "Sat", "SATURDAY|SUNDAY", "1,7"
    Private Shared Function GetDayNames(ByVal strDays As String) As String
        Dim strNames As String = ""
        ' Days are visited in DayOfWeek order, so the output always starts with Sunday and lists
        ' each day at most once. "SATURDAY|SUNDAY" comes back as "SUNDAY|SATURDAY".
        For intDay As Integer = 0 To 6
            Dim strDay As String = CType(intDay, DayOfWeek).ToString.ToUpper
            For Each strToken As String In strDays.ToUpper.Split("|"c, ","c, " "c)
                ' Only the first three letters are compared, so "SATX" also means Saturday. Tokens
                ' shorter than three letters match only as codes, so empty tokens never match.
                If (strToken.Trim.Length >= 3 AndAlso strDay.StartsWith(strToken.Trim.Substring(0, 3))) OrElse strToken.Trim = (intDay + 1).ToString Then
                    strNames = strNames & If(strNames = "", "", "|") & strDay
                    Exit For
                End If
            Next
        Next
        Return strNames
    End Function

    ' Dates in a text such as "06/01/2025-06/30/2025" or "06/01/2025ü06/30/2025"
    Private Shared Function GetDates(ByVal strDates As String) As List(Of Date)
        Dim dates As New List(Of Date)
        ' Splitting on "-", "ü" and "," means a date must not use "-" inside itself. Parts that
        ' are not dates are dropped, and times are cut off.
        For Each strDate As String In strDates.Split("-"c, "ü"c, ","c)
            If IsDate(strDate.Trim) Then dates.Add(CDate(strDate.Trim).Date)
        Next
        Return dates
    End Function

    ' Day codes 1 (Sunday) .. 7 (Saturday) of "SATURDAY|SUNDAY", as GetDateRangeForMonth takes them
    Private Shared Function GetDayCodes(ByVal strMarketDays As String) As String
        Dim strCodes As String = ""
        For intDay As Integer = 0 To 6
            ' Pipes around both sides stop one name from matching inside another.
            ' "SATURDAY|SUNDAY" gives "17", with no separator between codes.
            If ("|" & strMarketDays & "|").Contains("|" & CType(intDay, DayOfWeek).ToString.ToUpper & "|") Then
                strCodes = strCodes & (intDay + 1).ToString
            End If
        Next
        Return strCodes
    End Function

    ''' <summary>
    ''' Market dates from dtFrom to dtTo that fall on the given days ("SATURDAY|SUNDAY"), are not
    ''' before today and are not excluded market days.
    ''' </summary>
    Friend Shared Function MarketDates(ByVal dtFrom As Date, ByVal dtTo As Date, ByVal strMarketDays As String) As List(Of Date)
        Dim dates As New List(Of Date)
        ' Commas around the list let a date match only as a whole entry. The list and the test
        ' below both use ToShortDateString, so they agree under the same culture.
        Dim strExcluded As String = "," & GetExcludedMarketDays() & ","
        Dim dtDate As Date = dtFrom.Date

        ' Past days are never returned: the walk starts at today when dtFrom is earlier, and a
        ' dtTo before that start gives an empty list.
        If dtDate < Date.Today Then dtDate = Date.Today
        While dtDate <= dtTo
            ' A date counts when its upper-case day name is one of the "|"-joined market days and
            ' it is not an excluded date.
            If ("|" & strMarketDays & "|").Contains("|" & dtDate.DayOfWeek.ToString.ToUpper & "|") _
                AndAlso Not strExcluded.Contains("," & dtDate.ToShortDateString & ",") Then
                dates.Add(dtDate)
            End If
            dtDate = dtDate.AddDays(1)
        End While
        Return dates
    End Function

    ' True for a bit or 0/1 column that is set
    Friend Shared Function IsFlagSet(ByVal value As Object) As Boolean
        ' DBNull is false; bit and 0/1 values convert through CBool.
        Return Not IsDBNull(value) AndAlso CBool(value)
    End Function

    ' Amount of a device text such as "$12.50" or "(3)" (brackets are negative)
    Private Shared Function GetAmount(ByVal strValue As String) As Double
        ' "$1,250.00" becomes 1250. Val stops at the first character it cannot read, so "12abc"
        ' gives 12 and a blank gives 0.
        strValue = (strValue & "").Trim.Replace("$", "").Replace(",", "")
        If strValue.StartsWith("(") Then
            ' "(3)" becomes -3; Trim removes every leading and trailing bracket.
            Return -Val(strValue.Trim("("c, ")"c))
        End If
        Return Val(strValue)
    End Function

    ' Sets the named parameters (name, value, name, value, ...) and runs the statement
    Private Shared Sub ExecuteStatement(ByVal cmd As SqlCommand, ByVal strSQL As String, ByVal ParamArray nameValues() As Object)
        ' Clearing first drops parameters left over from an earlier statement on the same command.
        cmd.Parameters.Clear()
        cmd.CommandText = strSQL
        cmd.CommandType = CommandType.Text
        ' Reads name and value pairs; a last name without a value is ignored.
        For intIndex As Integer = 0 To nameValues.Length - 2 Step 2
            cmd.Parameters.AddWithValue(nameValues(intIndex), nameValues(intIndex + 1))
        Next
        cmd.ExecuteNonQuery()
        ' Clearing afterwards lets the command be reused with no stale parameters.
        cmd.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Saves weekly (RentalTypeId 3: one WeeklyRentals row per market date), combined-weekly (5: one
    ''' CombinedWeeklyRentals row per week) or combined-monthly (4: one CombinedMonthlyRentals row per
    ''' month) rows as Save_Monthly saves monthly ones: the receipt, then in one transaction the
    ''' rental rows, BoothRentalDates, OnHoldSpaces, PaymentbyServiceDate and same-day VendorCheckIN
    ''' per market date, the other items, and the payment. Returns the new AccountReceiptId, "Invalid
    ''' Vendor ID" or "Transaction Error" (the receipt is then removed again).
    ''' </summary>
    Friend Shared Function SaveRentalRows(ByVal RentalTypeId As Integer, ByVal rows As List(Of RentalRow), _
                                   ByVal VendorId As String, ByVal VendorName As String, ByVal PCName As String, ByVal UserId As String, _
                                   ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, _
                                   ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, _
                                   ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String

        Dim config = System.Configuration.ConfigurationManager.AppSettings
        Dim DbObj As New clsDBFunctions
        Dim Cmd As New SqlCommand
        Dim dsData As New DataSet
        ' Rental type initials from ClsTransactions. They tag the log lines and fill the rental
        ' type columns of PaymentbyServiceDate and VendorCheckIN.
        Dim strRentalType As String = ClsTransactions.GetRentalTypeInitials(RentalTypeId)
        Dim strLogFile As String
        Dim Loc_RM_TransDate As Date = Date.Today
        Dim Loc_RM_TransTime As Date = TimeOfDay
        ' "0" until the receipt lookup; the same text from the lookup means the receipt was not
        ' found.
        Dim Loc_RM_AccountReceiptID As String = "0"
        ' Mode "3" decides the payment reference column, whether the receipt gets a reference
        ' value, and the payment's balance flag.
        Dim blnVerisignTransaction As Boolean = ModeOfPayment.Trim.Equals("3")
        ' Val reads the leading number, so "12" gives 12 and text that does not start with a
        ' number gives 0.
        Dim intVendorId As Integer = CInt(Val(VendorId))
        ' The mode is bound as a number in PaymentbyServiceDate and Payments.
        Dim intMode As Integer = CInt(Val(ModeOfPayment))
        Dim onAccount As Double
        Dim prodid As Integer
        Dim strBoothTypes As String = ""
        Dim strBoothTax As String = ""
        Dim strSecTax As String = ""
        Dim rentaltax, rentalSecondTax As Double
        Dim taxapplicable, secondtaxapplicable, applysecondLvlTaxOnSalesTax, blnCheckInVendor As Boolean
        Dim Payamount As Double = 0
        Dim Loc_RM_SalesTaxTotal As Double = 0
        Dim OtherRentalTotal As Double = 0
        Dim OtherPaidTotal As Double = 0
        Dim Loc_RM_Category As String = ""
        ' Appending "" turns Nothing into an empty string before Split, so each list has at least
        ' one element.
        Dim tempRentalItem() As String = (RentalChargeId & "").Split(",")
        Dim strQty() As String = (Quantity & "").Split(",")
        Dim strItemCharge() As String = (ItemCharge & "").Split(",")
        Dim strStringReferences() As String = (StrQORBoothNo & "").Split(",")
        ' Per-item arrays sized from the item ID list. They are filled during preparation so that
        ' the transaction only writes.
        Dim itemQty(tempRentalItem.Length - 1), itemPrice(tempRentalItem.Length - 1), itemTax(tempRentalItem.Length - 1) As Double
        Dim itemCategory(tempRentalItem.Length - 1), itemDescription(tempRentalItem.Length - 1) As String
        ' Items are saved only when RentalChargeId holds non-blank text.
        Dim blnOtherItems As Boolean = Not String.IsNullOrEmpty(RentalChargeId) AndAlso RentalChargeId.Trim <> ""

        If PCName.Length > 25 Then
            PCName = Right(PCName, 25)
        End If
        ' The same per-PC, per-month log name as in Save_Monthly, without the folder prefix.
        strLogFile = "MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper

        ' The parameter is added for the vendor read and cleared afterwards, since Cmd is reused
        ' for later reads.
        Cmd.Parameters.AddWithValue("@VendorId", intVendorId)
        DbObj.SQLQuery = " SELECT ven_cur_OnAccount FROM Vendors WHERE ven_seq_VendorId = @VendorId "
        DbObj.GetDataSet(dsData, Cmd)
        Cmd.Parameters.Clear()
        If dsData.Tables(0).Rows.Count = 0 Then
            Return "Invalid Vendor ID"
        End If
        ' ToString first, so a DBNull balance reads as 0.
        onAccount = Val(dsData.Tables(0).Rows(0)(0).ToString)
        ' A save with neither rental rows nor items is an error before any write.
        If rows.Count = 0 And Not blnOtherItems Then
            Return "Transaction Error"
        End If

        ' Preparation: every lookup and amount is worked out before the receipt is written, so a
        ' failure here writes nothing.
        Try
            ' The product ID is written into every rental and date row.
            prodid = ClsTransactions.GetProductIdByVendorId(intVendorId)

            ' Taxes of the rental rows, as Save_Monthly works them out
            DbObj.SQLQuery = " SELECT btp_txt_BoothType, btp_bln_SalesTaxApplicable, btp_bln_SecondLevelTaxApplicable FROM BoothTypes ORDER BY btp_txt_BoothType "
            DbObj.GetDataSet(dsData, Cmd)
            For Each drType As DataRow In dsData.Tables(0).Rows
                ' Parallel lists in booth type order, as GetSalesTax and GetSecondLevelTax expect;
                ' the flags keep the text form the data row gives them.
                strBoothTypes = strBoothTypes & If(strBoothTypes = "", "", ",") & drType(0).ToString.Replace(",", " ")
                strBoothTax = strBoothTax & If(strBoothTax = "", "", ",") & drType(1).ToString
                strSecTax = strSecTax & If(strSecTax = "", "", ",") & drType(2).ToString
            Next
            DbObj.SQLQuery = " SELECT spm_num_RentalTaxPercentage, spm_bln_RentalTaxable, spm_num_RentalSecondTaxPercentage, spm_bln_RentalSecondTaxable, spm_bln_ApplyRentalTaxOnSecond, spm_bln_CheckInVendor FROM Sysparms "
            DbObj.GetDataSet(dsData, Cmd)
            If dsData.Tables(0).Rows.Count > 0 Then
                rentaltax = Val(dsData.Tables(0).Rows(0)(0).ToString)
                ' DBNull flags count as off. With no Sysparms row, all rates stay 0 and all
                ' switches off.
                taxapplicable = IsFlagSet(dsData.Tables(0).Rows(0)(1))
                rentalSecondTax = Val(dsData.Tables(0).Rows(0)(2).ToString)
                secondtaxapplicable = IsFlagSet(dsData.Tables(0).Rows(0)(3))
                applysecondLvlTaxOnSalesTax = IsFlagSet(dsData.Tables(0).Rows(0)(4))
                blnCheckInVendor = IsFlagSet(dsData.Tables(0).Rows(0)(5))
            End If
            ' The same tax chain as in Save_Monthly, per row: sales tax, second-level tax, then
            ' sales tax on the second-level tax added to the sales tax.
            For Each row As RentalRow In rows
                row.SalesTax = GetSalesTax(row.Charge, row.BoothType, rentaltax, taxapplicable, strBoothTypes, strBoothTax)
                row.SecLevelTax = GetSecondLevelTax(row.Charge, row.BoothType, rentalSecondTax, secondtaxapplicable, strBoothTypes, strSecTax)
                row.SalesTax = row.SalesTax + GetSalesTaxOnSecondLevelTax(row.SecLevelTax, rentaltax, applysecondLvlTaxOnSalesTax)
                Payamount = Payamount + row.Charge
                Loc_RM_SalesTaxTotal = Loc_RM_SalesTaxTotal + row.SalesTax + row.SecLevelTax
                ' The payment category is the first row's category, or the first item's category
                ' when there are no rows.
                If Loc_RM_Category = "" Then Loc_RM_Category = row.Category
            Next

            ' Other items: amounts, tax and category, as Save_Monthly works them out
            If blnOtherItems Then
                Dim strOtherRentalItemsTaxable() As String = clsQuickOtherItem.GetOtherItemTaxes().Split(":")
                ' A tax answer without ":" gives a percent of 0.
                Dim strOtherRentalDefaultPercentage As Double = Val(If(strOtherRentalItemsTaxable.Length > 1, strOtherRentalItemsTaxable(1), "0"))
                For i As Integer = 0 To tempRentalItem.Length - 1
                    ' Missing quantity or charge entries count as 0, and brackets make an amount
                    ' negative, as GetAmount reads them.
                    itemQty(i) = GetAmount(If(i < strQty.Length, strQty(i), "0"))
                    itemPrice(i) = GetAmount(If(i < strItemCharge.Length, strItemCharge(i), "0"))
                    ' The item ID passes through Val and CLng, so a non-numeric ID becomes 0.
                    If clsQuickBoothRental.GetOtherItemIsTaxable(CLng(Val(tempRentalItem(i)))) Then
                        ' For example, price 10, quantity 2 and 7 percent give a tax of 1.40.
                        itemTax(i) = (strOtherRentalDefaultPercentage / 100) * itemPrice(i) * itemQty(i)
                    End If
                    ' Each lookup adds the parameter and clears it right after, because Cmd serves
                    ' every read.
                    Cmd.Parameters.AddWithValue("@ItemId", CInt(Val(tempRentalItem(i))))
                    DbObj.SQLQuery = " SELECT orc_num_otheritemcategory, orc_txt_Description FROM OtherRentalCharges WHERE orc_seq_otherRentalChargeId = @ItemId "
                    DbObj.GetDataSet(dsData, Cmd)
                    Cmd.Parameters.Clear()
                    If dsData.Tables(0).Rows.Count = 0 Then
                        ' An unknown item stops the save before anything is written.
                        Return "Transaction Error"
                    End If
                    itemCategory(i) = dsData.Tables(0).Rows(0)(0).ToString
                    itemDescription(i) = dsData.Tables(0).Rows(0)(1).ToString
                    ' Totals before tax and of tax; the receipt and the payment both use them.
                    OtherRentalTotal = OtherRentalTotal + itemPrice(i) * itemQty(i)
                    OtherPaidTotal = OtherPaidTotal + itemTax(i)
                    If Loc_RM_Category = "" Then Loc_RM_Category = itemCategory(i)
                Next
            End If
        Catch ex As Exception
            clsGeneral.LogEntry("SAVE_" & strRentalType & ": UserId: " & UserId & ". Preparing the rental unsuccessful. [" & VendorId & "] " & ex.Message, config("LogFile") & strLogFile)
            Return "Transaction Error"
        End Try

        ' The total paid, rounded to two decimals: charges + booth taxes + items + item taxes. For
        ' example, 100 + 8.12 + 20 + 1.40 = 129.52.
        Dim dblPaid As Double = Math.Round(Payamount + Loc_RM_SalesTaxTotal + OtherRentalTotal + OtherPaidTotal, 2)

        ' The connection is disposed at End Using on every path, including the early returns
        ' inside it.
        Using conn As New SqlConnection(_connStr)
            Dim cmd2 As New SqlCommand
            Dim sqlTrans As SqlTransaction = Nothing

            Try
                conn.Open()
                ' This first insert runs without a transaction, as the comment below explains.
                cmd2.Connection = conn
                ' The receipt is committed first: GetAccountReceiptIDByPcName and GetBTRewardPointsCost
                ' read it back on connections of their own
                ExecuteStatement(cmd2, " INSERT INTO AccountReceipts (arc_num_VendorId, arc_txt_VendorName, arc_num_UserId, arc_cur_PriorBalance, " & _
                    " arc_num_RentalType, arc_txt_PCName, arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime, arc_txt_VersignRefNo, " & _
                    " arc_cur_RentalChg, arc_cur_OtherChg, arc_cur_SalesTaxAmount, arc_cur_Paid, arc_bln_IsOpen, arc_bln_ReservedOnly, arc_mem_Notes) " & _
                    " VALUES (@VendorId, @VendorName, @UserId, @PriorBalance, @RentalType, @PCName, @BillDate, @SystemDate, @SystemTime, @VersignRefNo, " & _
                    " @RentalChg, @OtherChg, @SalesTaxAmount, @Paid, 0, 0, @Notes) ", _
                    "@VendorId", intVendorId, "@VendorName", VendorName & "", "@UserId", CInt(Val(UserId)), "@PriorBalance", onAccount * -1, _
                    "@RentalType", RentalTypeId, "@PCName", PCName, "@BillDate", Loc_RM_TransDate, _
                    "@SystemDate", CStr(Loc_RM_TransDate), "@SystemTime", CStr(Loc_RM_TransTime), _
                    "@VersignRefNo", IIf(blnVerisignTransaction, ChequeNumber & "", DBNull.Value), _
                    "@RentalChg", Payamount, "@OtherChg", OtherRentalTotal, "@SalesTaxAmount", Math.Round(Loc_RM_SalesTaxTotal + OtherPaidTotal, 2), _
                    "@Paid", dblPaid, "@Notes", "Payment made from mobile device")
            Catch ex As Exception
                ' Only the failed insert was attempted, so the call simply reports the error.
                clsGeneral.LogEntry("SAVE_" & strRentalType & ": UserId: " & UserId & ". Insertion into AccountReceipts unsuccessful. [" & VendorId & ", " & _
                    UserId & ", " & PCName & ", " & Loc_RM_TransDate & ", " & Loc_RM_TransTime & "] " & ex.Message, config("LogFile") & strLogFile)
                Return "Transaction Error"
            End Try

            ' The same lookup as in Save_Monthly: the receipt just inserted is found by date,
            ' time, user and PC name.
            Loc_RM_AccountReceiptID = clsGeneral.GetAccountReceiptIDByPcName(Loc_RM_TransDate, Loc_RM_TransTime, UserId, PCName)
            If String.Equals("0", Loc_RM_AccountReceiptID) Then
                Return "Transaction Error"
            End If
            ' From here on the ID must be numeric text; it is bound as an integer in every row.
            Dim intReceiptId As Integer = CInt(Loc_RM_AccountReceiptID)

            Try
                ' A positive cost fills the two point columns of the payment; otherwise they are
                ' set to NULL.
                Dim Price As Decimal = clsGeneral.GetBTRewardPointsCost(RentalTypeId, Loc_RM_AccountReceiptID)
                Dim intBookingLog As Integer = 0
                Dim strDayColumns As String = ""
                Dim strDayValues As String = ""

                ' Builds "#bln_Sunday, #bln_Monday, …" and "@Sunday, @Monday, …" once. The "#" is
                ' later replaced by the table prefix in the combined inserts.
                For intDay As Integer = 0 To 6
                    strDayColumns = strDayColumns & "#bln_" & CType(intDay, DayOfWeek).ToString & ", "
                    strDayValues = strDayValues & "@" & CType(intDay, DayOfWeek).ToString & ", "
                Next

                ' All rental, date, item and payment writes after this point share one
                ' transaction.
                sqlTrans = conn.BeginTransaction
                cmd2.Transaction = sqlTrans

                For Each row As RentalRow In rows
                    ' Booking log numbers count the rows 1, 2, 3 in order; only WeeklyRentals
                    ' stores the number.
                    intBookingLog = intBookingLog + 1
                    ' Each row needs at least one date; its first and last dates become the start
                    ' and the end.
                    Dim dtStart As Date = row.Dates(0)
                    Dim dtEnd As Date = row.Dates(row.Dates.Count - 1)

                    ' Weekly: one WeeklyRentals row per RentalRow, with its first date as the
                    ' rental weekday.
                    If RentalTypeId = 3 Then
                        ExecuteStatement(cmd2, " INSERT INTO WeeklyRentals (wrn_txt_BoothType, wrn_txt_BoothNumber, wrn_num_NoOfCardPass, wrn_num_VendorId, " & _
                            " wrn_dtm_RentalWeekday, wrn_num_ProductId, wrn_bln_BoothReserved, wrn_num_AccountReceiptId, wrn_num_DeletionLog, wrn_num_BookingLog, " & _
                            " wrn_cur_RentalCharges, wrn_cur_SalesTax, wrn_cur_secLevelTax, wrn_bln_DoNotRenew, wrn_num_Category, wrn_bln_rented, " & _
                            " wrn_num_OriginalReceiptID, wrn_bln_Absentee, wrn_bln_ReservedOnly) " & _
                            " VALUES (@BoothType, @BoothNumber, 0, @VendorId, @RentalWeekDay, @ProductId, 1, @AccountReceiptId, 0, @BookingLog, " & _
                            " @RentalCharges, @SalesTax, @SecLevelTax, 0, @Category, 0, NULL, 0, 0) ", _
                            "@BoothType", row.BoothType, "@BoothNumber", row.BoothNumber, "@VendorId", intVendorId, "@RentalWeekDay", dtStart, _
                            "@ProductId", prodid, "@AccountReceiptId", intReceiptId, "@BookingLog", intBookingLog, "@RentalCharges", row.Charge, _
                            "@SalesTax", row.SalesTax, "@SecLevelTax", row.SecLevelTax, "@Category", CInt(Val(row.Category)))
                    Else
                        ' Combined rentals: one row per week (5) or month (4) flagging the booked market days
                        Dim strPrefix As String = If(RentalTypeId = 4, "cmr_", "cwr_")
                        ' Name and value pairs for ExecuteStatement: the seven day flags first,
                        ' then the shared fields.
                        Dim dayValues As New List(Of Object)
                        For intDay As Integer = 0 To 6
                            dayValues.Add("@" & CType(intDay, DayOfWeek).ToString)
                            ' Each day parameter is True when the row's market days name that day,
                            ' so "SUNDAY|SATURDAY" sets @Sunday and @Saturday.
                            dayValues.Add(("|" & row.MarketDays & "|").Contains("|" & CType(intDay, DayOfWeek).ToString.ToUpper & "|"))
                        Next
                        ' The period is bound as yyyyMM text for monthly rows and as a date for
                        ' weekly ones.
                        dayValues.AddRange(New Object() {"@BoothNumber", row.BoothNumber, "@BoothType", row.BoothType, "@VendorId", intVendorId, _
                            "@AccountReceiptId", intReceiptId, "@Period", IIf(RentalTypeId = 4, Format(row.Period, "yyyyMM"), row.Period), _
                            "@StartDate", dtStart, "@EndDate", dtEnd, "@SalesTax", row.SalesTax})
                        ' Once "#" is replaced, the columns read cmr_txt_BoothNumber and so on for
                        ' type 4, and cwr_txt_BoothNumber and so on otherwise.
                        ExecuteStatement(cmd2, (" INSERT INTO " & If(RentalTypeId = 4, "CombinedMonthlyRentals", "CombinedWeeklyRentals") & _
                            " (#txt_BoothNumber, #txt_BoothType, #num_VendorId, #num_AccountReceiptId, " & If(RentalTypeId = 4, "#txt_RentalYearMonth", "#dtm_RentalWeekday") & ", " & _
                            " #dtm_RentalStartDate, #dtm_RentalEndDate, " & strDayColumns & "#bln_BoothReserved, #bln_Deleted, #cur_SalesTax) " & _
                            " VALUES (@BoothNumber, @BoothType, @VendorId, @AccountReceiptId, @Period, @StartDate, @EndDate, " & strDayValues & "1, 0, @SalesTax) ").Replace("#", strPrefix), _
                            dayValues.ToArray)
                    End If

                    ' Per market date: a BoothRentalDates row, the on-hold update and a
                    ' PaymentbyServiceDate row, each carrying the row's daily share.
                    For Each dtDate As Date In row.Dates
                        ' The row charge is spread evenly, so a month charge of 120 over 4 dates
                        ' gives 30 per date.
                        Dim dblDailyRent As Double = row.Charge / row.Dates.Count

                        ' The rental type column gets RentalTypeId here, and the type initials in
                        ' PaymentbyServiceDate.
                        ExecuteStatement(cmd2, " INSERT INTO BoothRentalDates (brd_num_AccountReceiptId, brd_num_Category, brd_dtm_RentalDate, brd_txt_BoothNumber, " & _
                            " brd_num_DeletionLog, brd_num_VendorId, brd_num_ProductId, brd_num_RentalType, brd_txt_BoothType, brd_cur_RentalCharges, " & _
                            " brd_dtm_RentalStartDate, brd_bln_BoothReserved, brd_bln_Absentee, brd_bln_Vacation) " & _
                            " VALUES (@AccountReceiptId, @Category, @RentalDate, @BoothNumber, 0, @VendorId, @ProductId, @RentalType, @BoothType, " & _
                            " @RentalCharges, @RentalStartDate, 1, 0, 0) ", _
                            "@AccountReceiptId", intReceiptId, "@Category", CInt(Val(row.Category)), "@RentalDate", dtDate, "@BoothNumber", row.BoothNumber, _
                            "@VendorId", intVendorId, "@ProductId", prodid, "@RentalType", RentalTypeId, "@BoothType", row.BoothType, _
                            "@RentalCharges", dblDailyRent, "@RentalStartDate", dtStart)

                        ' Marks a held space as rented when booth, type and day match; no match
                        ' changes nothing.
                        ExecuteStatement(cmd2, " UPDATE OnHoldSpaces SET ohs_bln_Rented = 1 WHERE ohs_txt_BoothNumber = @BoothNumber AND ohs_txt_BoothType = @BoothType AND ohs_dtm_OnHoldDay = @OnHoldDay ", _
                            "@BoothNumber", row.BoothNumber, "@BoothType", row.BoothType, "@OnHoldDay", dtDate)

                        ExecuteStatement(cmd2, " INSERT INTO PaymentbyServiceDate (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, " & _
                            " psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, psd_dtm_SystemDate, psd_dtm_MarketDate, " & _
                            " psd_num_NoOfSpaces, psd_cur_DailyRent, psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) " & _
                            " VALUES (@AccountReceiptId, @VendorId, @BoothType, @RentalType, 'B', @ModeOfPayment, @AmountPaid, @DatePaid, @SystemDate, " & _
                            " @MarketDate, 1, @DailyRent, @Category, 0, @AdvancePayFlag) ", _
                            "@AccountReceiptId", intReceiptId, "@VendorId", intVendorId, "@BoothType", row.BoothType, "@RentalType", strRentalType, _
                            "@ModeOfPayment", intMode, "@AmountPaid", dblDailyRent, "@DatePaid", Loc_RM_TransDate, "@SystemDate", Loc_RM_TransDate, _
                            "@MarketDate", dtDate, "@DailyRent", dblDailyRent, "@Category", CInt(Val(row.Category)), "@AdvancePayFlag", False)
                    Next

                    ' Vendor check in for a booking that holds today
                    If blnCheckInVendor AndAlso row.Dates.Contains(Date.Today) Then
                        ' Check-in, dated today, for any row whose dates include today.
                        ExecuteStatement(cmd2, " INSERT INTO VendorCheckIN (vci_num_VendorId, vci_dtm_CheckInDate, vci_txt_BoothNumber, vci_txt_RentalType, " & _
                            " vci_txt_PCName, vci_bln_RentalRenewal, vci_int_ReceiptID) " & _
                            " VALUES (@VendorId, @CheckInDate, @BoothNumber, @RentalTypeInitial, @PCName, 1, @ReceiptID) ", _
                            "@VendorId", intVendorId, "@CheckInDate", Date.Today, "@BoothNumber", row.BoothNumber, "@RentalTypeInitial", strRentalType, _
                            "@PCName", PCName, "@ReceiptID", intReceiptId)
                    End If
                Next

                If blnOtherItems Then
                    ' Combined-monthly items go to CombinedMonthlyOtherRentals, weekly ones to DailyOtherRentals
                    Dim strPrefix As String = If(RentalTypeId = 4, "cmo_", "dor_")
                    ' One item row and one payment-by-date row per item.
                    For i As Integer = 0 To tempRentalItem.Length - 1
                        Dim strItemBooth As String = "None"
                        ' A blank or missing booth reference gives "None".
                        If i < strStringReferences.Length AndAlso strStringReferences(i).Trim <> "" Then strItemBooth = strStringReferences(i).Trim

                        ' Items are dated today, and UnitPrice fills both price columns.
                        Dim itemValues As New List(Of Object)(New Object() {"@VendorId", intVendorId, "@ItemId", CInt(Val(tempRentalItem(i))), _
                            "@RentalDay", Loc_RM_TransDate, "@Quantity", CInt(itemQty(i)), "@AccountReceiptId", intReceiptId, "@UnitPrice", itemPrice(i), _
                            "@Category", CInt(Val(itemCategory(i))), "@Reference", Reference & "", "@BoothNumber", strItemBooth})
                        ' Only the weekly item table takes tax columns, so @SalesTax is bound only
                        ' then; the monthly statement has no such placeholder.
                        If RentalTypeId <> 4 Then itemValues.AddRange(New Object() {"@SalesTax", itemTax(i)})
                        ExecuteStatement(cmd2, (" INSERT INTO " & If(RentalTypeId = 4, "CombinedMonthlyOtherRentals", "DailyOtherRentals") & _
                            " (#num_VendorId, #num_OtherRentalChargeId, #dtm_RentalDay, #num_Quantity, #num_AccountRecieptId, #cur_UnitPrice, " & _
                            " #cur_UnitRentalPrice, #num_Category, #txt_Reference, #txt_BoothNumber" & If(RentalTypeId = 4, ") ", ", #cur_SalesTax, #cur_SecLevelTax) ") & _
                            " VALUES (@VendorId, @ItemId, @RentalDay, @Quantity, @AccountReceiptId, @UnitPrice, @UnitPrice, @Category, @Reference, @BoothNumber" & _
                            If(RentalTypeId = 4, ") ", ", @SalesTax, 0) ")).Replace("#", strPrefix), itemValues.ToArray)

                        ' Items get type 'O' in PaymentbyServiceDate, with today as the market
                        ' date; AmountPaid is price × quantity without tax.
                        ExecuteStatement(cmd2, " INSERT INTO PaymentbyServiceDate (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, " & _
                            " psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, psd_dtm_SystemDate, psd_dtm_MarketDate, " & _
                            " psd_num_NoOfSpaces, psd_cur_DailyRent, psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) " & _
                            " VALUES (@AccountReceiptId, @VendorId, @BoothType, @RentalType, 'O', @ModeOfPayment, @AmountPaid, @DatePaid, @SystemDate, " & _
                            " @MarketDate, @NoOfSpaces, @DailyRent, @Category, 0, @AdvancePayFlag) ", _
                            "@AccountReceiptId", intReceiptId, "@VendorId", intVendorId, "@BoothType", itemDescription(i), "@RentalType", strRentalType, _
                            "@ModeOfPayment", intMode, "@AmountPaid", itemPrice(i) * itemQty(i), "@DatePaid", Loc_RM_TransDate, "@SystemDate", Loc_RM_TransDate, _
                            "@MarketDate", Loc_RM_TransDate, "@NoOfSpaces", CInt(itemQty(i)), "@DailyRent", itemPrice(i), "@Category", CInt(Val(itemCategory(i))), _
                            "@AdvancePayFlag", False)
                    Next
                End If

                ' The payment, with the loyalty points it earns
                ExecuteStatement(cmd2, " INSERT INTO Payments (pay_cur_AmountPaid, pay_dtm_DatePaid, " & _
                    If(blnVerisignTransaction, "pay_txt_VerisignTransactionId", "pay_txt_InstrumentNo") & ", pay_num_ModeOfPayment, pay_txt_VerisignTransactionType, " & _
                    " pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category, pay_bln_Balance, Pay_int_EarnedPoints, Pay_int_RewardPointCost) " & _
                    " VALUES (@AmountPaid, @DatePaid, @InstrumentNo, @ModeOfPayment, @TransactionType, @AccountReceiptId, @SystemDate, @Category, @Balance, @EarnedPoints, @RewardPointCost) ", _
                    "@AmountPaid", dblPaid, "@DatePaid", Loc_RM_TransDate, "@InstrumentNo", ChequeNumber & "", "@ModeOfPayment", intMode, _
                    "@TransactionType", CCTransactionType & "", "@AccountReceiptId", intReceiptId, "@SystemDate", Loc_RM_TransDate, _
                    "@Category", CInt(Val(Loc_RM_Category)), "@Balance", blnVerisignTransaction, _
                    "@EarnedPoints", IIf(Price > 0, CInt(Math.Round(dblPaid * Convert.ToDouble(Price))), DBNull.Value), _
                    "@RewardPointCost", IIf(Price > 0, Convert.ToInt32(Math.Round(Price)), DBNull.Value))

                ' Commit happens after the payment row, the last write of the transaction.
                sqlTrans.Commit()
            Catch ex As Exception
                ' Any write failure logs the amounts, rolls back, and then deletes the receipt
                ' that was committed before the transaction, so a failed save leaves no receipt
                ' behind.
                clsGeneral.LogEntry("SAVE_" & strRentalType & ": UserId: " & UserId & ". Saving receipt " & Loc_RM_AccountReceiptID & " unsuccessful. [" & VendorId & ", " & _
                    Payamount & ", " & Loc_RM_SalesTaxTotal & ", " & OtherRentalTotal & "] " & ex.Message, config("LogFile") & strLogFile)
                Try
                    ' The rollback has its own Try, so a failed rollback does not stop the receipt
                    ' delete.
                    If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
                Catch exUndo As Exception
                End Try
                Try
                    ' A new command on the same connection, free of the rolled-back transaction. A
                    ' failure here is ignored and the call still reports the error.
                    ExecuteStatement(New SqlCommand("", conn), " DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ", "@AccountReceiptId", intReceiptId)
                Catch exUndo As Exception
                End Try
                Return "Transaction Error"
            End Try
        End Using

        ' Card payments taken outside the device's own online card processing
        If blnVerisignTransaction Then
            Try
                DbObj.SQLQuery = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"
                DbObj.GetDataSet(dsData, Cmd)
                ' Only a present but unset online card flag passes the receipt to clsPayments; a
                ' missing settings row leaves it alone.
                If dsData.Tables(0).Rows.Count > 0 AndAlso Not IsFlagSet(dsData.Tables(0).Rows(0)(0)) Then
                    clsPayments.UpdateVerifoneUnsavedTable(Loc_RM_AccountReceiptID, VendorId, ChequeNumber)
                End If
            Catch ex As Exception
                ' This runs after the commit, so a failure only logs, and the receipt ID is still
                ' returned.
                clsGeneral.LogEntry("SAVE_" & strRentalType & ": UserId: " & UserId & ". Updating VerifoneUnsaved for receipt " & Loc_RM_AccountReceiptID & " unsuccessful. " & ex.Message, config("LogFile") & strLogFile)
            End Try
        End If

        ' On success, the numeric receipt ID as text.
        Return Loc_RM_AccountReceiptID
    End Function

    ' Doubles single quotes so the value can stand inside a SQL string literal
    Private Shared Function SqlString(ByVal value As String) As String
        ' For example, "it's" becomes "it''s".
        Return Replace(value, "'", "''")
    End Function

#Region "Booth Charges"


    ''' <summary>
    ''' Lists the exclusive dates marked for exclusion from today on, in ascending order, as short
    ''' date strings joined by commas. Both sides of the date test are cut to the day through style
    ''' 101 text, so an exclusion dated today still counts. Any error returns whatever was built,
    ''' usually an empty string.
    ''' </summary>
    Private Shared Function GetExcludedMarketDays() As String

        Dim strReturnValue As String = ""
        Dim sSql As New StringBuilder
        Dim DbObj As New clsDBFunctions
        Dim dsO As New DataSet
        Dim Cmd As New SqlCommand
        Dim index As Integer = 0

        Try
            sSql.Clear()
            sSql.Append(" Select * From ExclusiveDates Where exd_bln_Exclude = 1 And CONVERT(DATETIME, Convert(VARCHAR, exd_dtm_ExclusiveDate, 101), 101) >= CONVERT(DATETIME,CONVERT(VARCHAR,getdate(),101),101) ORDER BY exd_dtm_ExclusiveDate")
            DbObj.SQLQuery = sSql.ToString()
            Cmd.CommandText = sSql.ToString()
            DbObj.GetDataSet(dsO, Cmd)
            ' The first date starts the list, and each later date adds a comma and itself.
            If dsO.Tables(0).Rows.Count > 0 Then
                For index = 0 To dsO.Tables(0).Rows.Count - 1
                    If strReturnValue = "" Then
                        strReturnValue = Convert.ToDateTime(dsO.Tables(0).Rows(index)("exd_dtm_ExclusiveDate")).ToShortDateString
                    Else
                        strReturnValue = strReturnValue + "," + Convert.ToDateTime(dsO.Tables(0).Rows(index)("exd_dtm_ExclusiveDate")).ToShortDateString
                    End If
                Next
            End If
            dsO.Dispose()

        Catch ex As Exception
        End Try
        ' Empty when nothing is excluded or the read failed.
        GetExcludedMarketDays = strReturnValue

    End Function

#Region "Monthly Booth Charge"


    ''' <summary>
    ''' Shows all dates for this Month 
    ''' </summary>
    ''' <param name="dtmMonthStartDate"></param>
    ''' <returns></returns>
    Public Shared Function GetThisMonthMarketDays(ByVal dtmMonthStartDate As DateTime, _
                                                  ByVal hidSelectedMarketDays As String, _
                                                  ByVal hidExcludedMarketDays As String) As String


        Dim arrExcludedDates() As String = {Nothing}
        Dim arrSelectedDates() As String
        Dim dtExcludedDate As Date
        Dim strReturnValue As String = ""


        ' Selected days must be upper-case full names such as "SATURDAY|SUNDAY" to match the
        ' DayOfWeek text below.
        arrSelectedDates = hidSelectedMarketDays.Split("|")

        Dim blnIsExcludedDate As Boolean = False

        If hidExcludedMarketDays.ToString() <> "" Then
            arrExcludedDates = hidExcludedMarketDays.Split(",")
        End If
        Dim k As Integer, m As Integer

        ' Looks only at the seven days from dtmMonthStartDate and skips any day before today.
        For mm = 0 To 6
            If dtmMonthStartDate.AddDays(mm) >= Date.Today Then
                For m = 0 To arrSelectedDates.Length - 1
                    Dim dtmCurrentDate As Date = dtmMonthStartDate.AddDays(mm)

                    ' Dates come out in day order; a day named twice in the selection is listed
                    ' twice.
                    If dtmCurrentDate.DayOfWeek.ToString().ToUpper() = arrSelectedDates.GetValue(m).ToString Then
                        If Not arrExcludedDates Is Nothing Then
                            blnIsExcludedDate = False

                            For k = 0 To arrExcludedDates.Length - 1
                                Try
                                    ' Entries that do not convert to a date are skipped by the
                                    ' empty Catch.
                                    dtExcludedDate = Convert.ToDateTime(arrExcludedDates.GetValue(k).ToString)
                                    dtmCurrentDate = dtmMonthStartDate.AddDays(mm)
                                    If dtmCurrentDate.ToShortDateString() = dtExcludedDate.ToShortDateString() Then
                                        blnIsExcludedDate = True
                                        Exit For
                                    End If
                                Catch ex As Exception

                                End Try
                            Next

                            If blnIsExcludedDate = False Then
                                If strReturnValue = "" Then
                                    dtmCurrentDate = (dtmMonthStartDate.AddDays(mm))
                                    strReturnValue = dtmCurrentDate.ToShortDateString()
                                Else
                                    dtmCurrentDate = (dtmMonthStartDate.AddDays(mm))
                                    strReturnValue = strReturnValue + "," + dtmCurrentDate.ToShortDateString()
                                End If
                            Else
                                If strReturnValue = "" Then
                                    dtmCurrentDate = (dtmMonthStartDate.AddDays(mm))
                                    strReturnValue = dtmCurrentDate.ToShortDateString()
                                Else
                                    dtmCurrentDate = (dtmMonthStartDate.AddDays(mm))
                                    strReturnValue = strReturnValue + "," + dtmCurrentDate.ToShortDateString()
                                End If
                            End If
                        End If

                    End If
                Next m
            End If
        Next mm




        ' Comma-joined short dates; empty when no selected day falls in those seven days.
        GetThisMonthMarketDays = strReturnValue

    End Function

#End Region

#Region "Weekly Booth Charge"


    ''' <summary>
    ''' GetThisWeekMarketDays, based on the market day if it is excluded, 
    ''' it will read the value 
    ''' and pass the market days based on the configuration
    ''' </summary>
    ''' <param name="dtmWeekStartDate"></param>
    ''' <returns>comma separated market dates of the week</returns>
    ''' <remarks></remarks>
    Public Shared Function GetThisWeekMarketDays(ByVal dtmWeekStartDate As DateTime, _
                                                 ByVal hidSelectedMarketDays As String, _
                                                 ByVal hidExcludedMarketDays As String) As String

        Dim arrExcludedDates() As String = {Nothing}
        Dim arrSelectedDates() As String
        Dim dtExcludedDate As Date
        Dim strRetunValue As String = ""

        ' Selected days must be upper-case full names split by "|", as GetThisMonthMarketDays also
        ' requires.
        arrSelectedDates = hidSelectedMarketDays.Split("|")

        Dim blnIsExcludedDate As Boolean = False

        If hidExcludedMarketDays.ToString() <> "" Then
            arrExcludedDates = hidExcludedMarketDays.Split(",")
        End If
        Dim k As Integer, m As Integer


        ' Seven days from dtmWeekStartDate; days before today are left out, so a week that started
        ' earlier returns only its remaining days. For example, a Wednesday start with
        ' "SATURDAY|SUNDAY" gives that Saturday, then Sunday.
        For mm = 0 To 6
            If dtmWeekStartDate.AddDays(mm) >= Date.Today Then
                For m = 0 To arrSelectedDates.Length - 1
                    Dim dtmCurrentDate As Date = dtmWeekStartDate.AddDays(mm)

                    ' Each of the seven dates has a different weekday, so a day name listed once
                    ' yields at most one date per call; Save_Monthly's weekly stepping relies on
                    ' this.
                    If dtmCurrentDate.DayOfWeek.ToString().ToUpper() = arrSelectedDates.GetValue(m).ToString Then

                        If Not arrExcludedDates Is Nothing Then
                            blnIsExcludedDate = False

                            For k = 0 To arrExcludedDates.Length - 1
                                Try
                                    ' Entries that do not convert to a date are skipped by the
                                    ' empty Catch.
                                    dtExcludedDate = Convert.ToDateTime(arrExcludedDates.GetValue(k).ToString)
                                    dtmCurrentDate = dtmWeekStartDate.AddDays(mm)

                                    If dtmCurrentDate.ToShortDateString() = dtExcludedDate.ToShortDateString() Then
                                        ' found dtExcludedDate = dtmCurrentDate
                                        blnIsExcludedDate = True
                                        Exit For
                                    End If
                                Catch ex As Exception

                                End Try
                            Next

                            If blnIsExcludedDate = False Then
                                If strRetunValue = "" Then
                                    dtmCurrentDate = (dtmWeekStartDate.AddDays(mm))
                                    strRetunValue = dtmCurrentDate.ToShortDateString()
                                Else
                                    dtmCurrentDate = (dtmWeekStartDate.AddDays(mm))
                                    strRetunValue = strRetunValue + "," + dtmCurrentDate.ToShortDateString()
                                End If
                            Else
                                If strRetunValue = "" Then
                                    dtmCurrentDate = (dtmWeekStartDate.AddDays(mm))
                                    strRetunValue = dtmCurrentDate.ToShortDateString()
                                Else
                                    dtmCurrentDate = (dtmWeekStartDate.AddDays(mm))
                                    strRetunValue = strRetunValue + "," + dtmCurrentDate.ToShortDateString()
                                End If
                            End If
                        End If
                    End If
                Next m
            End If
        Next mm
        ' Comma-joined short dates in day order.
        GetThisWeekMarketDays = strRetunValue
    End Function
#End Region

#End Region

#Region "Sales Tax"
    ' Returns sales tax
    Private Shared Function GetSalesTax(ByVal dblRent As Double, _
                                            ByVal strBoothType As String, _
                                            ByVal dblSalesTaxPercentage As Double, _
                                            ByVal blnApplySalesTax As Boolean, _
                                            ByVal strSessionBoothType As String, _
                                            ByVal strSessionBoothTypeApplySalesTax As String) As Double
        ' Tax applies only when the global switch is on and the booth type's entry in the flag
        ' list is the text "1". The type is found case-insensitively at the same position in the
        ' type list, and the first match decides.
        GetSalesTax = 0.0
        Dim strTmpSalesTax As String = "0.00"

        If blnApplySalesTax = True Then 'rental is set app

            Dim arrSessionBoothType() As String
            Dim arrSessionBoothTypeApplySalesTax() As String

            ' Both lists must be in the same order, as the save methods build them from one
            ' ordered BoothTypes read.
            arrSessionBoothType = strSessionBoothType.Split(",")
            arrSessionBoothTypeApplySalesTax = strSessionBoothTypeApplySalesTax.Split(",")
            Dim i As Integer

            For i = 0 To arrSessionBoothType.Length - 1
                If strBoothType.ToUpper = arrSessionBoothType.GetValue(i).ToString().ToUpper() Then
                    If arrSessionBoothTypeApplySalesTax.GetValue(i).ToString() = "1" Then
                        ' For example, a rent of 100 at 6 percent gives 6.
                        GetSalesTax = dblRent * (dblSalesTaxPercentage / 100)
                    End If
                    Exit For
                End If
            Next
        End If

        ' The "0.00" format rounds to two decimals, so 45 at 7.25 percent gives 3.2625, which
        ' becomes 3.26.
        strTmpSalesTax = String.Format("{0:#########0.00}", GetSalesTax)
        GetSalesTax = Convert.ToDouble(strTmpSalesTax)
    End Function


#End Region

#Region "2nd sales tax"
    ' Returns sales level tax
    Private Shared Function GetSecondLevelTax(ByVal dblRent As Double, _
                                            ByVal strBoothType As String, _
                                            ByVal dblRentalSecondTaxPercentage As Double, _
                                            ByVal blnApplySecondLevelTax As Boolean, _
                                            ByVal strSessionBoothType As String, _
                                            ByVal strSessionBoothTypeApplySecondLevelTax As String) As Double
        ' Uses the same lookup as GetSalesTax, against the second-level flag list. The loop does
        ' not stop at a match, so every entry of the type is checked.
        GetSecondLevelTax = 0.0
        Dim strTmpSecondLevelTax As String = "0.00"
        Dim dblSecondLevelTaxPercentage As Double = dblRentalSecondTaxPercentage
        If (blnApplySecondLevelTax) Then 'Second level tax rental is set app
            Dim arrSessionBoothType() As String
            Dim arrSessionBoothTypeApplySalesTax() As String

            arrSessionBoothType = strSessionBoothType.Split(",")
            arrSessionBoothTypeApplySalesTax = strSessionBoothTypeApplySecondLevelTax.Split(",")
            Dim i As Integer
            For i = 0 To arrSessionBoothType.Length - 1
                If strBoothType.ToUpper = arrSessionBoothType.GetValue(i).ToString().ToUpper() Then
                    If arrSessionBoothTypeApplySalesTax.GetValue(i).ToString() = "1" Then
                        ' For example, a rent of 100 at 2 percent gives 2.
                        GetSecondLevelTax = dblRent * (dblSecondLevelTaxPercentage / 100)

                    End If
                End If
            Next
        End If
        ' Rounded to two decimals through the same text format.
        strTmpSecondLevelTax = String.Format("{0:#########0.00}", GetSecondLevelTax)
        GetSecondLevelTax = Convert.ToDouble(strTmpSecondLevelTax)
    End Function
#End Region
#Region "Tax on Tax"
    ''' <summary>
    ''' Sales tax charged on the second-level tax when the Sysparms switch is on; otherwise 0. For
    ''' example, 2.00 of second-level tax at 6 percent gives 0.12. The result is rounded to two
    ''' decimals through text formatting.
    ''' </summary>
    Private Shared Function GetSalesTaxOnSecondLevelTax(ByVal dblSecondLevelTax As Double, _
                                            ByVal dblSalesTaxPercentage As Double, _
                         ByVal blnApplySalesTaxOnSecondLevelTax As Boolean) As Double
        GetSalesTaxOnSecondLevelTax = 0.0
        Dim strTmpSalesTax As String = "0.00"

        If blnApplySalesTaxOnSecondLevelTax = True Then
            GetSalesTaxOnSecondLevelTax = dblSecondLevelTax * (dblSalesTaxPercentage / 100)
        End If

        ' Trancuate Sales Tax to 2 decimal points
        strTmpSalesTax = String.Format("{0:#########0.00}", GetSalesTaxOnSecondLevelTax)
        GetSalesTaxOnSecondLevelTax = Convert.ToDouble(strTmpSalesTax)
    End Function

#End Region

#Region "Monthly Rental Booth Price"
    ''' <summary>
    ''' Prices a monthly booking from MonthlyRentalCharges. For each date in the comma list, it
    ''' takes the charge for the booth type, the date's weekday and the month of the week-ending day
    ''' that closes the date's week, and it returns the sum as text. Save_Monthly passes a single
    ''' date, so the result is one month's charge. strBoothTypes must list the types in BoothTypes
    ''' order.
    ''' </summary>
    Private Shared Function GetMonthlyRentalBoothPrice(ByVal strBoothType As String, ByVal strSelectedRentalDates As String, ByVal strBoothTypes As String) As String
        Dim DbObj As clsDBFunctions
        Dim BoothPrice As Double = 0
        Dim boothRate() As String
        Dim dsTable As DataSet = New DataSet
        Dim sdate As Date
        Dim i As Integer
        Dim y As Integer
        Dim cmdDayOfWeek As SqlCommand
        Dim strDayOfWeek As String = ""
        Dim week As String = ""
        Dim strWeekEndDay As String = ""
        Dim MonthSqlQuery As New StringBuilder
        Dim sunday As String
        Dim monday As String
        Dim tuesday As String
        Dim wednesday As String
        Dim thursday As String
        Dim friday As String
        Dim saturday As String
        Dim rentalDatesArray() As String
        Dim startbotypeMon() As String
        Dim boothTypesMon() As String
        Dim monthname As Integer

        cmdDayOfWeek = New SqlCommand
        DbObj = New clsDBFunctions

        ' Getting the Market day ( sunday / saturday )
        MonthSqlQuery.Clear()
        ' The week-end day decides which day closes each week for the month choice below.
        MonthSqlQuery.Append(" Select spm_num_WeekEndDay as WeekEndingDay From sysparms ")
        DbObj.SQLQuery = MonthSqlQuery.ToString()
        cmdDayOfWeek.CommandText = MonthSqlQuery.ToString()
        DbObj.GetDataSet(dsTable, cmdDayOfWeek)
        If dsTable.Tables(0).Rows.Count > 0 Then

            ' A week-end day of 1 means Sunday; any other value means Saturday.
            If dsTable.Tables(0).Rows(0).Item("WeekEndingDay").ToString.Replace(",", " ") = "1" Then
                strWeekEndDay = "SUNDAY"
            Else
                strWeekEndDay = "SATURDAY"

            End If

        End If

        dsTable.Dispose()
        ' Booth type names in BoothTypes order; index y here lines up with row y of the charge
        ' query.
        startbotypeMon = strBoothTypes.Split(",")
        monday = ""
        wednesday = ""
        thursday = ""
        friday = ""
        tuesday = ""
        saturday = ""
        sunday = ""

        ' Prices each date in the list and adds the charges up.
        rentalDatesArray = strSelectedRentalDates.ToString().Split(",")
        For i = 0 To rentalDatesArray.Length - 1

            ' The weekday picks which of the seven day lists supplies the charge.
            strDayOfWeek = (Convert.ToDateTime(rentalDatesArray.GetValue(i).ToString())).DayOfWeek.ToString().ToUpper()
            sdate = Convert.ToDateTime(rentalDatesArray.GetValue(i).ToString())
            ' Moves forward to the week-ending day, or stays if the date already falls on it. Its
            ' month chooses the charge column, so a Thursday the 30th whose week ends on Saturday
            ' the 1st is priced at the next month's rate.
            While sdate.DayOfWeek.ToString().ToUpper() <> strWeekEndDay
                sdate = sdate.AddDays(1)
            End While
            monthname = sdate.Month()
            MonthSqlQuery.Clear()
            ' The LEFT JOIN keeps one row per booth type in type order, so row y lines up with
            ' position y of strBoothTypes.
            MonthSqlQuery.Append(" Select * From BoothTypes LEFT JOIN MonthlyRentalCharges ON mrc_txt_BoothType = btp_txt_BoothType ")
            MonthSqlQuery.Append(" ORDER BY btp_txt_BoothType")
            DbObj.SQLQuery = MonthSqlQuery.ToString()
            cmdDayOfWeek.CommandText = MonthSqlQuery.ToString()
            DbObj.GetDataSet(dsTable, cmdDayOfWeek)

            If dsTable.Tables(0).Rows.Count > 0 Then
                For y = 0 To dsTable.Tables(0).Rows.Count - 1
                    ' Per weekday, one entry per booth type holding its twelve monthly charges,
                    ' January to December, joined by commas; the entries are joined by "|".
                    If monday = "" Then
                        monday = dsTable.Tables(0).Rows(y).Item("mrc_cur_JanMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecMonCharge").ToString.Replace(",", " ")
                    Else
                        monday = monday + "|" + dsTable.Tables(0).Rows(y).Item("mrc_cur_JanMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovMonCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecMonCharge").ToString.Replace(",", " ")
                    End If

                    If tuesday = "" Then
                        tuesday = dsTable.Tables(0).Rows(y).Item("mrc_cur_JanTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecTueCharge").ToString.Replace(",", " ")
                    Else
                        tuesday = tuesday + "|" + dsTable.Tables(0).Rows(y).Item("mrc_cur_JanTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovTueCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecTueCharge").ToString.Replace(",", " ")
                    End If

                    If wednesday = "" Then
                        wednesday = dsTable.Tables(0).Rows(y).Item("mrc_cur_JanWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecWedCharge").ToString.Replace(",", " ")
                    Else
                        wednesday = wednesday + "|" + dsTable.Tables(0).Rows(y).Item("mrc_cur_JanWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovWedCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecWedCharge").ToString.Replace(",", " ")
                    End If

                    If thursday = "" Then
                        thursday = dsTable.Tables(0).Rows(y).Item("mrc_cur_JanThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecThuCharge").ToString.Replace(",", " ")
                    Else
                        thursday = thursday + "|" + dsTable.Tables(0).Rows(y).Item("mrc_cur_JanThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovThuCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecThuCharge").ToString.Replace(",", " ")
                    End If

                    If friday = "" Then
                        friday = dsTable.Tables(0).Rows(y).Item("mrc_cur_JanFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecFriCharge").ToString.Replace(",", " ")
                    Else
                        friday = friday + "|" + dsTable.Tables(0).Rows(y).Item("mrc_cur_JanFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MayFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovFriCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecFriCharge").ToString.Replace(",", " ")
                    End If

                    If saturday = "" Then
                        saturday = dsTable.Tables(0).Rows(y).Item("mrc_cur_JanSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MaySatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecSatCharge").ToString.Replace(",", " ")
                    Else
                        saturday = saturday + "|" + dsTable.Tables(0).Rows(y).Item("mrc_cur_JanSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MaySatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovSatCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecSatCharge").ToString.Replace(",", " ")
                    End If

                    If sunday = "" Then
                        sunday = dsTable.Tables(0).Rows(y).Item("mrc_cur_JanSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MaySunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecSunCharge").ToString.Replace(",", " ")
                    Else
                        sunday = sunday + "|" + dsTable.Tables(0).Rows(y).Item("mrc_cur_JanSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_FebSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MarSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AprSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_MaySunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JunSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_JulSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_AugSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_SepSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_OctSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_NovSunCharge").ToString.Replace(",", " ") + "," _
                            + dsTable.Tables(0).Rows(y).Item("mrc_cur_DecSunCharge").ToString.Replace(",", " ")
                    End If
                Next
            End If

            ' The date's weekday name selects the list; these are upper-case DayOfWeek names.
            If strDayOfWeek = "MONDAY" Then
                week = monday.ToString()
            ElseIf strDayOfWeek = "TUESDAY" Then
                week = tuesday.ToString()
            ElseIf strDayOfWeek = "WEDNESDAY" Then
                week = wednesday.ToString()
            ElseIf strDayOfWeek = "THURSDAY" Then
                week = thursday.ToString()
            ElseIf strDayOfWeek = "FRIDAY" Then
                week = friday.ToString()
            ElseIf strDayOfWeek = "SATURDAY" Then
                week = saturday.ToString()
            ElseIf strDayOfWeek = "SUNDAY" Then
                week = sunday.ToString()
            End If

            ' boothRate(y) holds the twelve charges of the y-th booth type.
            boothRate = week.Split("|")
            For y = 0 To startbotypeMon.Length - 1

                ' The type is compared case-insensitively, and the first match is used.
                If strBoothType.ToUpper = startbotypeMon.GetValue(y).ToString().ToUpper() Then
                    boothTypesMon = boothRate.GetValue(y).ToString().Split(",")
                    ' The month number is 1-based, so monthname - 1 selects the column; month 7
                    ' reads the seventh charge.
                    BoothPrice = BoothPrice + Convert.ToDouble((boothTypesMon.GetValue(monthname - 1)).ToString())
                    Exit For
                End If
            Next
        Next
        ' The sum as text, "0" when the type was not found.
        GetMonthlyRentalBoothPrice = BoothPrice.ToString
    End Function
#End Region

#Region "Get Combined Monthly Rental Booth Price"

    ''' <summary>
    ''' Gives the combined-monthly charge for a booth type from CombinedMonthlyCharges, which holds
    ''' one twelve-month row per booth type in type order. The loop takes the charge for the month
    ''' of dtmRentalStartWeek for the matching type, and Exit While then ends the walk, so the
    ''' result is a single month's charge as text. Save_CMonthly passes the same date twice. A type
    ''' not in strBoothTypes gives "0".
    ''' </summary>
    Private Shared Function GetCombinedMonthlyRentalBoothPrice(ByVal strBoothType As String, ByVal dtmRentalStartWeek As DateTime, ByVal dtmRentalEndWeek As DateTime, ByVal strBoothTypes As String)
        Dim BoothPrice As Double = 0
        Dim boothtype() As String = strBoothTypes.Split(",")
        Dim dsTable As DataSet
        Dim i As Integer
        Dim ArrBC() As String
        Dim monthname As Integer
        Dim bookingChargeArray() As String

        Dim cmdComboMonthly As New SqlCommand

        Dim MonthSqlQuery As New StringBuilder
        Dim DbObj1 As clsDBFunctions

        Dim strMonCharges As String = ""

        DbObj1 = New clsDBFunctions
        dsTable = New DataSet

        MonthSqlQuery.Clear()
        ' The LEFT JOIN keeps one row per booth type in name order, matching the order of
        ' strBoothTypes.
        MonthSqlQuery.Append(" Select * From BoothTypes LEFT JOIN CombinedMonthlyCharges ON cmc_txt_BoothType = btp_txt_BoothType ")
        MonthSqlQuery.Append(" ORDER BY btp_txt_BoothType")
        DbObj1.SQLQuery = MonthSqlQuery.ToString()
        cmdComboMonthly.CommandText = MonthSqlQuery.ToString()
        DbObj1.GetDataSet(dsTable, cmdComboMonthly)

        If dsTable.Tables(0).Rows.Count > 0 Then
            For i = 0 To dsTable.Tables(0).Rows.Count - 1
                If strMonCharges = "" Then
                    ' Twelve charges, January to December, per booth type joined by commas; the
                    ' types are joined by "|".
                    strMonCharges = dsTable.Tables(0).Rows(i).Item("cmc_cur_JanCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_FebCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_MarCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_AprCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_MayCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_JunCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_JulCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_AugCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_SepCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_OctCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_NovCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_DecCharge").ToString.Replace(",", " ")
                Else
                    strMonCharges = strMonCharges + "|" + dsTable.Tables(0).Rows(i).Item("cmc_cur_JanCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_FebCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_MarCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_AprCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_MayCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_JunCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_JulCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_AugCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_SepCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_OctCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_NovCharge").ToString.Replace(",", " ") + "," _
                        + dsTable.Tables(0).Rows(i).Item("cmc_cur_DecCharge").ToString.Replace(",", " ")
                End If
            Next
        End If

        dsTable.Dispose()

        ' Weekly steps from the start date; a match ends the loop after one charge.
        While dtmRentalStartWeek <= dtmRentalEndWeek

            monthname = dtmRentalStartWeek.Month

            ' Splits the charge text into one entry per booth type.
            bookingChargeArray = (strMonCharges.ToString()).Split("|")
            For i = 0 To boothtype.Length - 1
                If strBoothType.ToUpper = boothtype.GetValue(i).ToString().ToUpper() Then
                    ArrBC = bookingChargeArray.GetValue(i).ToString().Split(",")
                    ' The month number is 1-based, so a date in March reads the third charge.
                    BoothPrice = BoothPrice + Convert.ToDouble(ArrBC.GetValue(monthname - 1).ToString())
                    Exit While
                End If
            Next

            dtmRentalStartWeek = dtmRentalStartWeek.AddDays(7)
        End While

        ' Returned as text, "0" when nothing matched.
        GetCombinedMonthlyRentalBoothPrice = BoothPrice.ToString
    End Function


#End Region

End Class
