Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text
Imports System.Web


''' <summary>
''' All members are shared, so the one field below is shared by every caller in the process. The
''' date-check routines at the end feed GetNextMarketDayShop, and ShopperLoadCategoryCharges builds
''' the charge list whose formatting ShopperAdmissionTicket_Save parses back.
''' </summary>
Public Class clsShoperAdmission

    ''' <summary>
    ''' CheckExcludedMarketDayShop sets this on every call, True when an exclude row exists and
    ''' False otherwise. GetNextMarketDayShop resets it just before that call and reads it right
    ''' after, so the value only means something directly after the check.
    ''' </summary>
    Public Shared m_IsExcluded As Boolean = False  'If Today's market day is excluded from normal dates or not

    ' METHOD:           ShopperLoadCategoryCharges
    '
    ' DESCRIPTION:      This function will load charges for all the 
    '                   categories .
    Public Shared Function ShopperLoadCategoryCharges(ByVal TransDate As Date) As String

        Dim objDB As New clsDBFunctions
        Dim sSQL As String
        Dim strResult As String
        Dim cmdSage As SqlCommand
        Dim strSQL As New StringBuilder()
        cmdSage = New SqlCommand()
        Dim ds As New DataSet()
        Dim strShopperCategoryID As String = String.Empty
        Dim strShopperCategoryDesc As String = String.Empty
        Dim strShopperCharge As String = String.Empty
        Dim strTicketDate As String = "0"
        Dim strColumn As String = String.Empty
        Dim strChargeName As String = String.Empty
        Dim blnIsExclude As Boolean
        Dim Marketid As String


        Marketid = clsGeneral.FetchMarketID()               'Get the Market ID


        blnIsExclude = False

        ' The charge column is picked by month and weekday abbreviations. For example, a Friday in
        ' March gives "shc_cur_MarFriCharge" in an English culture. Weekday and WeekdayName both
        ' use Sunday as the first day, so the name matches the real day.
        strColumn = "shc_cur_" & MonthName(Month(TransDate), True) & WeekdayName(Weekday(TransDate, FirstDayOfWeek.Sunday), True, FirstDayOfWeek.Sunday) & "Charge"


        Try
            strSQL.Clear()
            ' Any row here marks TransDate as an added market date. That flag decides which kind
            ' of special-fee row is looked up for each category below.
            strSQL.Append(" SELECT * FROM ExclusiveDates WHERE exd_dtm_ExclusiveDate='" & TransDate.Date.ToString("yyyy/MM/dd") & "' and exd_bln_Add='True' ")
            objDB.SQLQuery = strSQL.ToString()
            cmdSage.CommandText = strSQL.ToString()
            objDB.GetDataSet(ds, cmdSage)
            If ds.Tables(0).Rows.Count > 0 Then
                blnIsExclude = True
            End If
            ds.Dispose()  'Clean up datase
            strSQL.Clear()
            ' Only active categories are read, and the third column is the month/weekday charge
            ' chosen above.
            strSQL.Append(" SELECT shc_seq_CategoryId, shc_txt_Categorydesc, " & strColumn & " FROM ShopperCategories where shc_bln_Deactive='False' ")
            ' Market 6 lists categories by priority and every other market lists them by
            ' description. This order becomes the order of the entries in the returned string.
            If Marketid.Equals("6") Then
                strSQL.Append(" order by shc_num_Priority ")
            Else
                strSQL.Append(" order by shc_txt_Categorydesc ")
            End If
            objDB.SQLQuery = strSQL.ToString()
            cmdSage.CommandText = strSQL.ToString()
            objDB.GetDataSet(ds, cmdSage)
            If ds.Tables(0).Rows.Count > 0 Then
                For i As Int32 = 0 To ds.Tables(0).Rows.Count - 1

                    strShopperCategoryID = ds.Tables(0).Rows(i).Item(0).ToString()

                    strShopperCategoryDesc = ds.Tables(0).Rows(i).Item(1).ToString()

                    ' FormatCurrency is called with the parentheses option on, so a negative base
                    ' charge comes out wrapped in parentheses. ShopperAdmissionTicket_Save turns
                    ' that form back into a minus sign.
                    strShopperCharge = FormatCurrency(ds.Tables(0).Rows(i).Item(2).ToString(), 2, TriState.True, TriState.True, TriState.True)
                    Dim dsSpecialFee As New DataSet
                    'get the charge against the category 
                    strSQL.Clear()
                    ' On an added date the fee row must have spf_bln_SpecialMarketday False, and
                    ' on other dates True. If a row exists for this category and date, its first
                    ' value replaces the base charge.
                    If blnIsExclude Then
                        strSQL.Append("SELECT spf_cur_charge FROM ShopperSpecialFees WHERE spf_bln_SpecialMarketday = 'False' AND spf_num_ShopperCategoryID = " & Integer.Parse(strShopperCategoryID) & " AND spf_dtm_SpecialDate =  CONVERT(VarChar,'" & TransDate & "', 121)")
                    Else
                        strSQL.Append("SELECT spf_cur_charge FROM ShopperSpecialFees WHERE spf_bln_SpecialMarketday = 'True' AND spf_num_ShopperCategoryID = " & Integer.Parse(strShopperCategoryID) & " AND spf_dtm_SpecialDate =  CONVERT(VarChar,'" & TransDate & "', 121)")
                    End If
                    objDB.SQLQuery = strSQL.ToString()
                    cmdSage.CommandText = strSQL.ToString()
                    objDB.GetDataSet(dsSpecialFee, cmdSage)
                    If dsSpecialFee.Tables(0).Rows.Count > 0 Then
                        strShopperCharge = FormatCurrency(dsSpecialFee.Tables(0).Rows(0).Item(0).ToString(), 2, TriState.True, TriState.True, TriState.True)
                    End If
                    ' Each entry is "id: description: 0: charge;", for example "3: Adult: 0:
                    ' $2.00;". The middle field is always "0" because strTicketDate is never
                    ' changed.
                    strChargeName = strChargeName & strShopperCategoryID & ": " & strShopperCategoryDesc & ": " & strTicketDate & ": " & strShopperCharge & ";"
                Next

            Else
                ' With no active categories the caller gets the text "False" instead of a list.
                sSQL = "False"
                Return sSQL
            End If
        Catch ex As Exception
            ' Only the message is carried into the new exception. The original exception type and
            ' stack trace are not.
            Throw New Exception(ex.Message)
        End Try
        ' This drops the trailing ";". The string cannot be empty here because the no-rows case
        ' returned earlier.
        strChargeName = strChargeName.Substring(0, strChargeName.Length - 1)

        strResult = strChargeName
        Return strResult
    End Function

    ' METHOD:           ShopperAdmissionTicket_Save
    '
    ' DESCRIPTION:      This function saves a shopper admission ticket
    '                   and its category charges.

    Public Shared Function ShopperAdmissionTicket_Save(ByVal UserId As String, ByVal PCname As String, ByVal SACategoryID As String, _
                                                         ByVal Quantity As String, ByVal SACategoryCharge As String, ByVal ReasonForNegativeQty As String, Optional ByVal ZipCode As String = "") As String

        ' SACategoryID, Quantity and SACategoryCharge are parallel comma lists: the same index in
        ' each describes one category. On success the result is "ticketNumber:formattedTotal". If
        ' a step fails, only a fixed label or text naming that step is returned.
        Dim arrSACategoryID As String()
        Dim strSACategoryCharge As String()
        Dim arrQuantity As String()
        Dim dtmTodayDate As Date
        Dim Marketid As String


        Dim dsData As New DataSet
        Dim x As Integer  'loop control
        Dim lngMaxTicketNo As Long
        Dim strReceiptId As String
        Dim objDb As New clsDBFunctions
        Dim dblTotalCharge As Double
        Dim strResult As String
        Dim cmdSage As SqlCommand
        Dim strSQL As New StringBuilder()
        cmdSage = New SqlCommand()

        'create split arrays
        arrSACategoryID = SACategoryID.Split(",")
        ' Charges may arrive in the parenthesized negative form produced by FormatCurrency. The
        ' loop below strips the first and last characters and prefixes a minus, so "(2.50)"
        ' becomes "-2.50".
        strSACategoryCharge = SACategoryCharge.Split(",")
        arrQuantity = Quantity.Split(",")


        Marketid = clsGeneral.FetchMarketID()

        'charges shown in parentheses are converted to negative values
        For x = 0 To strSACategoryCharge.Length - 1

            If strSACategoryCharge(x).Contains("(") Then
                strSACategoryCharge(x) = strSACategoryCharge(x).Substring(1, strSACategoryCharge(x).Length - 2)
                strSACategoryCharge(x) = "-" & strSACategoryCharge(x)
            End If

        Next

        'reset accumulator
        dblTotalCharge = 0.0

        ' The total is the sum of charge times quantity, indexed by the category list. The charge
        ' and quantity lists need at least as many entries, otherwise indexing throws outside any
        ' Try. For example, charges "2.00,(1.00)" with quantities "3,1" give 6 - 1 = 5.
        For x = 0 To arrSACategoryID.Length - 1
            dblTotalCharge = dblTotalCharge + (CDbl(strSACategoryCharge(x)) * CDbl(arrQuantity(x)))
        Next


        strReceiptId = String.Empty

        ' dtmTodayDate becomes the ticket time. Markets 90, 5, 18 and 10 replace it with the time
        ' in their zone, while dtToday stays the server's local date.
        dtmTodayDate = DateTime.Now

        Dim dtToday As Date = DateAndTime.Today

        If Marketid.Equals("90") Then
            dtmTodayDate = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Pacific Standard Time"))
        ElseIf Marketid.Equals("5") Or Marketid.Equals("18") Then
            dtmTodayDate = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Eastern Standard Time"))
        ElseIf Marketid.Equals("10") Then
            dtmTodayDate = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Central Standard Time"))
        End If

        ' This reads the user's stored ticket number plus one, so a stored value of 41 gives
        ' ticket 42.
        lngMaxTicketNo = GetShopperTicketNoUserWise(Long.Parse(UserId))

        ' Only the last 25 characters of the terminal name are kept.
        If PCname.Length > 25 Then
            PCname = Microsoft.VisualBasic.Right(PCname, 25)
        End If

        Try

            strSQL.Clear()
            ' The reason, terminal and (below) zip code are sent as parameters. The dates, total,
            ' user and ticket number are written into the SQL text using the current culture's
            ' formatting.
            cmdSage.Parameters.AddWithValue("@ReasonForNegativeQty", ReasonForNegativeQty)
            cmdSage.Parameters.AddWithValue("@Terminal", PCname)
            ' The two branches differ only in whether the stk_txt_Zipcode column is written.
            If ZipCode = "" Then
                strSQL.Append(" INSERT INTO ShopperAdmissionTicket (stk_dtm_Date, stk_num_TotalCharge, ")
                strSQL.Append(" stk_num_UserID, stk_num_TicketNo, stk_bln_QbTransfer, ")
                strSQL.Append(" stk_txt_ReasonForNegativeQty, stk_txt_Terminal, stk_dtm_Time,stk_bln_FreeTicket) ")
                strSQL.Append(" VALUES ('" & dtToday & "', " & dblTotalCharge & ", ")
                strSQL.Append(CInt(UserId) & ", " & lngMaxTicketNo & ", '" & False & "', ")
                strSQL.Append("@ReasonForNegativeQty, @Terminal,'" & dtmTodayDate & "','" & False & "')")

                objDb.SQLQuery = strSQL.ToString()
                cmdSage.CommandText = strSQL.ToString()
                objDb.ExecuteQuery(cmdSage)
            Else
                cmdSage.Parameters.AddWithValue("@Zipcode", ZipCode)
                strSQL.Append(" INSERT INTO ShopperAdmissionTicket (stk_dtm_Date, stk_num_TotalCharge, ")
                strSQL.Append(" stk_num_UserID, stk_num_TicketNo, stk_bln_QbTransfer, ")
                strSQL.Append(" stk_txt_ReasonForNegativeQty, stk_txt_Terminal, stk_dtm_Time,stk_bln_FreeTicket,stk_txt_Zipcode) ")
                strSQL.Append(" VALUES ('" & dtToday & "', " & dblTotalCharge & ", ")
                strSQL.Append(CInt(UserId) & ", " & lngMaxTicketNo & ", '" & False & "', ")
                strSQL.Append("@ReasonForNegativeQty, @Terminal,'" & dtmTodayDate & "','" & False & "', @Zipcode)")

                objDb.SQLQuery = strSQL.ToString()
                cmdSage.CommandText = strSQL.ToString()
                objDb.ExecuteQuery(cmdSage)
            End If
            ' The parameters are cleared so the later statements run on cmdSage without them.
            cmdSage.Parameters.Clear()


        Catch excDB As Exception
            ' After any failure, no later step runs and the caller receives only this label.
            strReceiptId = "INSERT: ShopperAdmissionTicket"
            GoTo MsgExit
        End Try

        '--- Retrieve receipt number of entry just inserted
        Try

            ' The new row is found by the same date, ticket number and time values that were just
            ' inserted.
            strSQL.Clear()
            strSQL.Append(" SELECT stk_seq_TicketID ")
            strSQL.Append(" FROM ShopperAdmissionTicket ")
            strSQL.Append(" WHERE stk_dtm_Date = ")
            strSQL.Append(" CONVERT(VarChar,'" & dtToday & "', 121) ")
            strSQL.Append(" AND stk_num_TicketNo = ")
            strSQL.Append(" " & lngMaxTicketNo & " ")
            strSQL.Append(" AND stk_dtm_Time = ")
            strSQL.Append(" CONVERT(VarChar,'" & dtmTodayDate & "', 121) ")

            objDb.SQLQuery = strSQL.ToString()
            objDb.GetDataSet(dsData, cmdSage)

            If dsData.Tables(0).Rows.Count > 0 Then
                strReceiptId = dsData.Tables(0).Rows(0).Item(0).ToString()
            Else
                ' If no row is found, this text reaches CLng in the category loop. That conversion
                ' throws, and the loop's Catch returns "ShopperTicketCategoryCharge".
                strReceiptId = "No Receipt Id Available"
            End If
        Catch excDB As Exception
            strReceiptId = "No Receipt Id Available"
            GoTo MsgExit
        End Try

        ' One child row is written per category. Quantity and charge are written with the
        ' invariant culture so the decimal separator is always a dot.
        For x = 0 To arrSACategoryID.Length - 1

            Try

                strSQL.Clear()
                strSQL.Append(" INSERT INTO ShopperTicketCategoryCharge ")
                strSQL.Append(" (stc_num_TicketID, stc_num_CategoryID, stc_num_Count,stc_cur_Charge) ")
                strSQL.Append(" VALUES (" & CLng(strReceiptId) & ",")
                strSQL.Append(CLng(arrSACategoryID(x)) & ", ")
                strSQL.Append(CDbl(arrQuantity(x)).ToString(CultureInfo.InvariantCulture) & ",")
                strSQL.Append(CDbl(strSACategoryCharge(x)).ToString(CultureInfo.InvariantCulture) & ")")

                objDb.SQLQuery = strSQL.ToString()
                cmdSage.CommandText = strSQL.ToString()
                objDb.ExecuteQuery(cmdSage)
            Catch excDB As Exception
                strReceiptId = "ShopperTicketCategoryCharge"
                ' Rows already written for this ticket stay in place when a later category insert
                ' fails.
                GoTo MsgExit
            End Try
        Next

        Try
            '--- Update User table for user and increment iTicket Number
            strSQL.Clear()
            strSQL.Append(" UPDATE Users ")
            ' The stored number has not changed yet, so this call returns the same value as
            ' lngMaxTicketNo. The user's stored number is therefore set to the ticket just used,
            ' for example 41 becomes 42.
            strSQL.Append(" SET usr_num_TicketNo = " & GetShopperTicketNoUserWise(CLng(UserId)) & "")
            strSQL.Append(" WHERE usr_num_UserId = " & CInt(UserId) & " ")
            ' This runs before the UPDATE executes, so it still returns the ticket number just
            ' saved. It overwrites the receipt id, so a success result looks like "42:$5.00".
            strReceiptId = GetShopperTicketNoUserWise(CLng(UserId))
            objDb.SQLQuery = strSQL.ToString()
            cmdSage.CommandText = strSQL.ToString()
            objDb.ExecuteQuery(cmdSage)
        Catch excDB As Exception
            strReceiptId = "UPDATE: USERS FOR TICKET NUMBER"
            GoTo MsgExit
        End Try
        strResult = strReceiptId & ":" & FormatCurrency(dblTotalCharge.ToString(), 2, TriState.True, TriState.True, TriState.True)
        Return strResult

' All failure paths jump here and return strReceiptId as it was set in the failing Catch.
MsgExit:

        strResult = strReceiptId
        Return strResult

    End Function

    ''' <summary>
    ''' Returns the stored usr_num_TicketNo plus one. When the user has no row, the value is first
    ''' raised from 0 to 1 and then incremented again, so the result is 2.
    ''' </summary>
    Public Shared Function GetShopperTicketNoUserWise(ByVal UserID As Int64) As Int64


        '-- Get Max Ticket No from Users Table
        Dim objDB As New clsDBFunctions
        Dim lngResult As Long
        Dim lngTicketNo As Long

        Dim cmdSage As SqlCommand
        Dim strSQL As New StringBuilder()
        cmdSage = New SqlCommand()
        Dim ds As New DataSet()
        lngTicketNo = 0

        Try
            strSQL.Clear()
            strSQL.Append(" SELECT usr_num_TicketNo from Users where usr_num_UserId=" & UserID & "")
            objDB.SQLQuery = strSQL.ToString()
            cmdSage.CommandText = strSQL.ToString()
            objDB.GetDataSet(ds, cmdSage)
            If ds.Tables(0).Rows.Count > 0 Then
                lngTicketNo = ds.Tables(0).Rows(0).Item(0)
            Else
                lngTicketNo = lngTicketNo + 1
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        lngResult = lngTicketNo + 1
        Return lngResult
    End Function

    ' ---------------------------------------------------------------
    'GET THE NEXT MARKET DAY

    Public Shared Function GetNextMarketDayShop() As String

        Dim objDB As New clsDBFunctions
        Dim ds As New DataSet
        Dim lngResult As String
        Dim intDateCtr As Integer
        Dim intMktdayCtr As Integer
        ' Only indexes 1 to 7 are filled: index 1 is today and indexes 2 to 7 are each following
        ' day.
        Dim strDates(30) As String
        Dim strDateSplitArray() As String
        Dim strNextMarketDate As String = String.Empty
        Dim cmdDays As SqlCommand
        Dim strSQL As New StringBuilder()
        Dim strNextMarketdayList As String = String.Empty
        cmdDays = New SqlCommand()

        Try

            intDateCtr = 0
            intMktdayCtr = 0

            'initialize array with future dates starting with today
            strDates(1) = Format(Now(), "MM/dd/yyyy")

            'load dates for the next week
            For intDateCtr = 2 To 7
                ' Each date is built from the previous entry's string, so all seven share the
                ' "MM/dd/yyyy" text form.
                strDates(intDateCtr) = Format(DateAdd("d", 1, strDates(intDateCtr - 1)), "MM/dd/yyyy")
            Next intDateCtr

            strSQL.Clear()
            'retrieve marketdays
            strSQL.Append(" SELECT Mktday FROM VW_MarketDays ORDER BY Mktday ")

            objDB.SQLQuery = strSQL.ToString()
            cmdDays.CommandText = strSQL.ToString()
            objDB.GetDataSet(ds, cmdDays)

            If ds.Tables(0).Rows.Count > 0 Then

                'loop through marketdays
                For intMktdayCtr = 0 To ds.Tables(0).Rows.Count - 1

                    'loop through next 7 dates
                    For intDateCtr = 1 To 7

                        'looking for marketday dates within the next 7 days
                        If Weekday(CDate(strDates(intDateCtr)), FirstDayOfWeek.Sunday) = ds.Tables(0).Rows(intMktdayCtr).Item(0).ToString Or CheckAdditionalMarketDayShop(strDates(intDateCtr).ToString) = True Then


                            Dim position As Integer
                            ' All entries have the same fixed-length text form, so finding the
                            ' date anywhere in the list means it is already there. This check
                            ' keeps a date matched by several rows from being added twice.
                            position = strNextMarketdayList.IndexOf(strDates(intDateCtr).ToString())

                            ' The shared flag is cleared before the check and read straight after
                            ' it. An excluded date is therefore skipped even when its weekday
                            ' matches.
                            m_IsExcluded = False
                            CheckExcludedMarketDayShop(strDates(intDateCtr))
                            If Not m_IsExcluded And position < 0 Then
                                strNextMarketdayList = strNextMarketdayList & strDates(intDateCtr) & ","
                            End If

                        End If
                    Next intDateCtr

                Next intMktdayCtr

                If strNextMarketdayList <> "" Then
                    strNextMarketdayList = Left(strNextMarketdayList, Len(strNextMarketdayList) - 1)
                    strDateSplitArray = strNextMarketdayList.Split(",")
                    ' Dates are collected in market-day row order, not date order, so they are
                    ' sorted by their parsed dates. For example, on a Thursday with rows 4
                    ' (Wednesday) and 7 (Saturday), the list is built as next Wednesday then
                    ' Saturday, and the sort puts Saturday first.
                    Array.Sort(strDateSplitArray, Function(a As String, b As String) CDate(a).CompareTo(CDate(b)))

                    ' The earliest qualifying date is returned. If nothing qualifies within the
                    ' seven days, the result stays an empty string.
                    strNextMarketDate = strDateSplitArray(0).ToString
                End If


            Else
                'no market days
                strNextMarketDate = "There are no Market Days Set for the Flea Market"
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objDB = Nothing
        End Try
        lngResult = strNextMarketDate

        Return lngResult
    End Function

    ''' <summary>
    ''' Sets m_IsExcluded to True when ExclusiveDates has an exclude row whose mm/dd/yyyy text
    ''' equals the given day's text. The row's style-101 text must also not be below today's
    ''' style-101 text.
    ''' </summary>
    Public Shared Sub CheckExcludedMarketDayShop(ByVal strMarketDay As String)

        Dim objDB As New clsDBFunctions
        Dim ds As New DataSet
        Dim strSQL As New StringBuilder
        Dim cmdExcludedDates As New SqlCommand
        strSQL.Clear()
        strSQL.Append(" SELECT exd_dtm_ExclusiveDate FROM ExclusiveDates WHERE CONVERT(VARCHAR(10), exd_dtm_ExclusiveDate, 101) = CONVERT(VARCHAR(10), @MarketDay, 101) and " & _
        " CONVERT(VARCHAR(10), exd_dtm_ExclusiveDate, 101) >= CONVERT(VARCHAR(10), GETDATE(), 101) " & _
                    " and exd_bln_Exclude='True'")
        ' The day is passed as a string, and SQL Server converts it to a date for the style-101
        ' comparison.
        cmdExcludedDates.Parameters.AddWithValue("@MarketDay", strMarketDay)

        objDB.SQLQuery = strSQL.ToString()
        cmdExcludedDates.CommandText = strSQL.ToString()
        objDB.GetDataSet(ds, cmdExcludedDates)
        If ds.Tables(0).Rows.Count > 0 Then
            m_IsExcluded = True
        Else
            m_IsExcluded = False
        End If

    End Sub

    ''' <summary>
    ''' Uses the same date-text matching as CheckExcludedMarketDayShop but returns the answer
    ''' directly. A row counts only when it is marked as added and not excluded.
    ''' </summary>
    Public Shared Function CheckAdditionalMarketDayShop(ByVal strMarketDay As String) As Boolean

        Dim objDB As New clsDBFunctions
        Dim ds As New DataSet
        Dim strSQL As New StringBuilder
        Dim cmdExcludedDates As New SqlCommand

        strSQL.Clear()
        strSQL.Append(" SELECT exd_dtm_ExclusiveDate FROM ExclusiveDates WHERE CONVERT(VARCHAR(10), exd_dtm_ExclusiveDate, 101) = CONVERT(VARCHAR(10), @MarketDay, 101) and " & _
        " CONVERT(VARCHAR(10), exd_dtm_ExclusiveDate, 101) >= CONVERT(VARCHAR(10), GETDATE(), 101) " & _
                    " and exd_bln_Exclude='False' and exd_bln_Add='True'")
        cmdExcludedDates.Parameters.AddWithValue("@MarketDay", strMarketDay)

        objDB.SQLQuery = strSQL.ToString()
        cmdExcludedDates.CommandText = strSQL.ToString()
        objDB.GetDataSet(ds, cmdExcludedDates)
        If ds.Tables(0).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
