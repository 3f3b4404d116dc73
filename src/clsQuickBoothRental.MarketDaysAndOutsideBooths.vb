' Builds the text strings a booth-rental page splits apart: rows of available booths with padded,
' currency-formatted rates, comma-separated lists of upcoming market dates, and the month a rental
' is charged to. Most methods run SQL through clsDBFunctions by setting the same text on SQLQuery
' and on a SqlCommand before calling GetDataSet. The outside-booth listing instead opens its own
' SqlConnection for a stored procedure. The monthly listing runs two procedures in order and feeds
' values from the first into the second. GetMarketDaysAndParts reads the shared m_IsExcluded flag,
' so it resets the flag before each CheckExcludedMarketDay call.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Text
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class clsQuickBoothRental

#Region "Variable Declaration"
#End Region

#Region "QuickBooth Rental Functions"

    ''' <summary>
    ''' Returns booth rows separated by ";", each split by ":". Returns "No Spaces Available" when
    ''' the second procedure gives no rows, and "False" when the second step throws.
    ''' </summary>
    Public Shared Function ListAvailabelBoothsCMonthlyFirstMonday(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal PartName As String, ByVal BoothNotIn As String) As String

        Dim FindBoothsRS As System.Data.DataSet
        Dim LayoutPartID As String = ""
        ' MID stays 0 unless the first procedure runs, which sets it to 3. It is passed unquoted
        ' as the last argument of the second procedure.
        Dim MID As Short = 0
        Dim dbTemp As clsDBFunctions

        Dim SQL As String
        Dim sSQL As String
        Dim SqlcmdAcct = New SqlClient.SqlCommand

        Dim strPartID As String = ""

        Dim strBoothNumber As String = ""

        Dim trace As String = ""
        Dim strMonth As String = ""

        Dim strYear As String = ""
        Dim strSpace As String = ""
        Dim strMarketDate As String = ""

        Dim strMarketYear As String = ""

        Dim strbpt_uids As String = ""
        Dim strIsExclude As String = "0"

        Dim i As Integer
        ' MarketID is a String compared with the number 50 by implicit conversion. For any other
        ' market the first block is skipped, so the second procedure still runs, but with six
        ' empty strings and MID 0.
        Dim MarketID As String = clsGeneral.FetchMarketID

        dbTemp = New clsDBFunctions

        FindBoothsRS = New System.Data.DataSet

        Try

            If MarketID = 50 Then
                ' Both periods have single quotes doubled and are trimmed before being embedded as
                ' quoted procedure arguments.
                sSQL = "SPR_MR_GetAvailableBoothsCombinedMonthlyDates_FirstMonday '" & cboRentalStartPeriod.Replace("'", "''").Trim & "','" & cboRentalEndPeriod.Replace("'", "''").Trim & "'"

                dbTemp.SQLQuery = sSQL.ToString()
                SqlcmdAcct.CommandText = sSQL.ToString()

                dbTemp.GetDataSet(FindBoothsRS, SqlcmdAcct)

                If (FindBoothsRS.Tables(0).Rows.Count > 0) Then
                    ' Each pass overwrites the six values, so only the last row reaches the second
                    ' procedure. With no rows they stay empty.
                    For i = 0 To FindBoothsRS.Tables(0).Rows.Count - 1
                        strPartID = FindBoothsRS.Tables(0).Rows(i).Item(0).ToString
                        strYear = FindBoothsRS.Tables(0).Rows(i).Item(1).ToString
                        strMarketYear = FindBoothsRS.Tables(0).Rows(i).Item(2).ToString
                        strMarketDate = FindBoothsRS.Tables(0).Rows(i).Item(3).ToString
                        strMonth = FindBoothsRS.Tables(0).Rows(i).Item(4).ToString
                        strbpt_uids = FindBoothsRS.Tables(0).Rows(i).Item(5).ToString
                    Next
                End If

                MID = 3

            End If

        Catch ex As Exception

            ' Rethrows as a plain Exception carrying only the message, so callers see neither the
            ' original exception type nor an inner exception.
            Throw New Exception(ex.Message)

        Finally

        End Try

        Try

            sSQL = ""

            ' Six quoted, quote-doubled values followed by MID. With MID 3 the command text ends
            ' in ",3".
            SQL = "SPR_MR_GetAvailableBoothsCombinedMonthly_FirstMonday '" & strPartID.Replace("'", "''") & "','" & strYear.Replace("'", "''") & "','" & strMarketYear.Replace("'", "''") & "','" & strMarketDate.Replace("'", "''") & "','" & strMonth.Replace("'", "''") & "','" & strbpt_uids.Replace("'", "''") & "'," & MID

            dbTemp.SQLQuery = SQL.ToString()
            SqlcmdAcct.CommandText = SQL.ToString()

            dbTemp.GetDataSet(FindBoothsRS, SqlcmdAcct)
            If (FindBoothsRS.Tables(0).Rows.Count > 0) Then

                For i = 0 To FindBoothsRS.Tables(0).Rows.Count - 1

                    ' Pads the booth number to 7 characters, so a 3-character number gets 4
                    ' spaces. A number longer than 7 gets no padding.
                    strBoothNumber = FindBoothsRS.Tables(0).Rows(i).Item(0).ToString + Space(Math.Max(0, 7 - Len(FindBoothsRS.Tables(0).Rows(i).Item(0).ToString)))

                    ' Cuts the text to 15 characters but pads it to 10. Text of 11 to 15
                    ' characters gets no padding.
                    strSpace = Left(FindBoothsRS.Tables(0).Rows(i).Item(6).ToString, 15) + Space(Math.Max(0, 10 - Len(Left(FindBoothsRS.Tables(0).Rows(i).Item(6).ToString, 15))))
                    ' Left-pads by 10 minus the length of the raw column 8 text, then formats it
                    ' as currency with 2 decimals, parentheses for negatives and digit grouping.
                    ' Raw "25" gives 8 spaces plus "$25.00" under a US culture. There is no
                    ' Math.Max guard here, so raw text longer than 10 characters makes Space
                    ' throw, and the Catch below turns that into "False".
                    trace = Space(10 - Len(FindBoothsRS.Tables(0).Rows(i).Item(8).ToString)) + FormatCurrency(FindBoothsRS.Tables(0).Rows(i).Item(8).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)

                    If Not String.IsNullOrEmpty(FindBoothsRS.Tables(0).Rows(i).Item(4).ToString) Then
                        ' Column 4 counts as excluded only when its text is "TRUE" in any letter
                        ' case. Any other non-empty text gives "0".
                        strIsExclude = IIf(FindBoothsRS.Tables(0).Rows(i).Item(4).ToString.ToUpper.Equals("TRUE"), "1", "0")
                    Else
                        strIsExclude = "0"
                    End If


                    ' Each row is booth, space text, rate, two fixed zero fields, the rate again,
                    ' then fixed zero and dollar-zero fields ending in ":0". Every row ends with
                    ' ";".
                    LayoutPartID = LayoutPartID + strBoothNumber + ": " + strSpace + ": " + trace + ": 0.00: 0.00:" + trace + ": 0.00  : $0.00 :$0.00 :$0.00  :$0.00 :$0.00  :$0.00 :$0.00  :0;"

                Next

                ' Drops the trailing ";". The loop ran at least once here, so the string is never
                ' empty.
                LayoutPartID = Left(LayoutPartID, Len(LayoutPartID) - 1)

            Else
                LayoutPartID = "No Spaces Available"
            End If

            Return LayoutPartID

        Catch ex As Exception
            ' The Return inside the Try means the final Return is reached only through this Catch,
            ' so it always returns "False".
            LayoutPartID = "False"
        Finally

            dbTemp = Nothing

        End Try

        Return LayoutPartID

    End Function

    ''' <summary>
    ''' Works out which month a rental falls in, using the cut-off dates in MonthEndingDates. When
    ''' p_blnMonthEndDate is False, the date comes back unchanged.
    ''' </summary>
    Public Shared Function ApplicableRentalMonth(ByVal p_dtRentalDate As DateTime, ByVal p_blnMonthEndDate As Boolean) As DateTime

        Dim sb As New StringBuilder
        Dim dbTemp As New clsDBFunctions
        Dim resultset1 As New DataSet
        Dim resultset2 As New DataSet
        Dim dtApplicabledate As DateTime

        Dim dbTempCmd As New SqlClient.SqlCommand

        If p_blnMonthEndDate Then

            sb.Clear()
            ' Looks up the previous month's cut-off by its yyyyMM key. DateAdd clamps to the end
            ' of a shorter month, so the 31st maps to the last day of the month before.
            sb.Append(" SELECT med_dtm_MonthEndDate FROM MonthEndingDates WHERE med_txt_YearMonth = '" & Format(DateAdd("m", -1, p_dtRentalDate), "yyyyMM") & "' ")

            dbTemp.SQLQuery = sb.ToString()
            dbTempCmd.CommandText = sb.ToString()

            dbTemp.GetDataSet(resultset1, dbTempCmd)

            ' If the previous month has no row, dtApplicabledate keeps the default DateTime value
            ' and that is returned.
            If resultset1.Tables(0).Rows.Count > 0 Then

                dtApplicabledate = resultset1.Tables(0).Rows(0)("med_dtm_MonthEndDate")

                ' A rental on or before the previous month's cut-off still belongs to that earlier
                ' month.
                If resultset1.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                    dtApplicabledate = resultset1.Tables(0).Rows(0)("med_dtm_MonthEndDate")

                    If resultset1.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then

                        ' The result here is one month before the rental date. Formatting it to
                        ' MM/dd/yyyy and converting back drops the time of day.
                        dtApplicabledate = Format(DateAdd("m", -1, p_dtRentalDate), "MM/dd/yyyy")

                    End If
                Else

                    sb.Clear()
                    ' A rental after the previous cut-off is then checked against the current
                    ' month's cut-off.
                    sb.Append(" SELECT med_dtm_MonthEndDate FROM MonthEndingDates WHERE med_txt_YearMonth = '" & Format(p_dtRentalDate, "yyyyMM") & "' ")

                    dbTemp.SQLQuery = sb.ToString()
                    dbTempCmd.CommandText = sb.ToString()

                    dbTemp.GetDataSet(resultset2, dbTempCmd)

                    If resultset2.Tables(0).Rows.Count > 0 Then

                        ' Example: with a current cut-off on the 25th, a rental on the 20th keeps
                        ' its own date, while one on the 27th moves a month later. If the current
                        ' month has no row, the previous month's cut-off date is returned.
                        If resultset2.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                            dtApplicabledate = p_dtRentalDate

                        Else

                            ' DateAdd keeps the time of day and clamps to the last day of a
                            ' shorter month.
                            dtApplicabledate = DateAdd("m", 1, p_dtRentalDate)

                        End If

                    End If

                    resultset2.Dispose()

                End If

            End If

            resultset1.Dispose()

        Else
            dtApplicabledate = p_dtRentalDate
        End If

        Return dtApplicabledate

    End Function

    '==================================================================================================================
    'Sub Name     : GetThisWeekMarketDays
    'Purpose      : This function gets the days of the week that fall within the current selected week based on the 
    '               passed in market day week start
    '==================================================================================================================
    Public Shared Function GetThisWeekMarketDays(ByVal dtmWeekStartDate As DateTime, ByVal hidSelectedMarketDays As String) As String

        ' Entries are split on "|" and compared with upper-case English day names from
        ' DayOfWeek.ToString, so they must look like "SATURDAY". That comparison does not depend
        ' on culture.
        Dim arrMarketDays() As String = hidSelectedMarketDays.ToString.Split(Chr(124))
        Dim arrExcludedDate As Array = Nothing

        Dim dtmExcludedDate As DateTime
        Dim strResultingMarketDays As String = ""

        Dim strSQL As String = ""
        Dim strExDates As String = ""
        Dim blnMatch As Boolean = False
        Dim i, x, j As Integer

        Dim dbTemp As New clsDBFunctions
        Dim rsData As New DataSet

        Dim cmd As New SqlCommand

        Try

            ' Gets dates flagged for exclusion from today onward. Both sides go through style 101
            ' text (mm/dd/yyyy), so only the date parts are compared.
            strSQL = "Select * From ExclusiveDates Where exd_bln_Exclude = 1 And CONVERT(DATETIME,CONVERT(VARCHAR,exd_dtm_ExclusiveDate,101),101) >= CONVERT(DATETIME,CONVERT(VARCHAR,getdate(),101),101) ORDER BY exd_dtm_ExclusiveDate"
            dbTemp.SQLQuery = strSQL.ToString
            cmd.CommandText = strSQL.ToString

            dbTemp.GetDataSet(rsData, cmd)
            If rsData.Tables(0).Rows.Count > 0 Then
                For i = 0 To rsData.Tables(0).Rows.Count - 1
                    If strExDates = "" Then
                        ' Dates are joined as short-date strings with commas and parsed back later
                        ' with Convert.ToDateTime. Both steps use the current culture.
                        strExDates = Convert.ToDateTime(rsData.Tables(0).Rows(i).Item("exd_dtm_ExclusiveDate")).ToShortDateString
                    Else
                        strExDates = strExDates & "," & Convert.ToDateTime(rsData.Tables(0).Rows(i).Item("exd_dtm_ExclusiveDate")).ToShortDateString
                    End If
                Next
            End If

            rsData.Dispose()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            rsData.Dispose()
        End Try

        If strExDates.ToString <> "" Then
            arrExcludedDate = strExDates.ToString.Split(Chr(44))        ''Chr(44) -> comma ',' separator
        End If

        ' Checks exactly seven days from the start date and skips any before today. Example: with
        ' a Monday start, today a Wednesday and "SATURDAY|SUNDAY", it returns that Saturday and
        ' Sunday joined by ", ", minus excluded dates.
        For i = 0 To 6
            If dtmWeekStartDate.AddDays(i) >= Date.Today Then
                For x = 0 To arrMarketDays.Length - 1
                    ' A day name listed twice in the input adds the same date twice.
                    If dtmWeekStartDate.AddDays(i).DayOfWeek.ToString.ToUpper = arrMarketDays.GetValue(x).ToString Then

                        If Not arrExcludedDate Is Nothing Then
                            blnMatch = False
                            For j = 0 To arrExcludedDate.Length - 1
                                dtmExcludedDate = Convert.ToDateTime(arrExcludedDate.GetValue(j).ToString)
                                ' Matches the candidate and the excluded date by their short-date
                                ' text, so time of day is ignored.
                                If dtmWeekStartDate.AddDays(i).ToShortDateString = dtmExcludedDate.ToShortDateString Then
                                    blnMatch = True
                                    Exit For
                                End If
                            Next

                            If Not blnMatch Then
                                If strResultingMarketDays = "" Then
                                    strResultingMarketDays = dtmWeekStartDate.AddDays(i).ToShortDateString
                                Else
                                    strResultingMarketDays = strResultingMarketDays & ", " & dtmWeekStartDate.AddDays(i).ToShortDateString
                                End If
                            End If
                        Else

                            If strResultingMarketDays = "" Then
                                strResultingMarketDays = dtmWeekStartDate.AddDays(i).ToShortDateString
                            Else
                                strResultingMarketDays = strResultingMarketDays & ", " & dtmWeekStartDate.AddDays(i).ToShortDateString
                            End If

                        End If
                    End If
                Next

            End If
        Next

        Return strResultingMarketDays

    End Function

    '==================================================================================================================
    'Sub Name     : GetThisMonthMarketDays
    'Purpose      : This function gets the days of the week that fall within the current selected month based on the 
    '               passed in market day week start
    ''' <summary>
    ''' ' This function gets the days of the week that fall within the current selected month based on the
    ''' passed in market day week start
    ''' </summary>
    ''' <param name="dtmWeekStartDate"></param>
    ''' <param name="hidSelectedMarketDays"></param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    '==================================================================================================================
    Public Shared Function GetThisMonthMarketDays(ByVal dtmWeekStartDate As DateTime, ByVal dtmWeekEndDate As DateTime, ByVal hidSelectedMarketDays As String) As String

        ' Shares the weekly method's exclusion lookup and seven-day loop. The only difference is
        ' that dates after dtmWeekEndDate are dropped.
        Dim arrMarketDays() As String = hidSelectedMarketDays.ToString.Split(Chr(124))        ''Chr 124 -> vertical line '|' separator
        Dim arrExcludedDate As Array = Nothing

        Dim dtmExcludedDate As DateTime
        Dim strResultingMarketDays As String = ""

        Dim strSQL As String = ""
        Dim strExDates As String = ""
        Dim blnMatch As Boolean = False
        Dim i, x, j As Integer

        Dim dbTemp As New clsDBFunctions
        Dim rsData As New DataSet

        Dim cmd As New SqlCommand

        Try

            strSQL = "Select * From ExclusiveDates Where exd_bln_Exclude = 1 And CONVERT(DATETIME,CONVERT(VARCHAR,exd_dtm_ExclusiveDate,101),101) >= CONVERT(DATETIME,CONVERT(VARCHAR,getdate(),101),101) ORDER BY exd_dtm_ExclusiveDate"
            dbTemp.SQLQuery = strSQL.ToString
            cmd.CommandText = strSQL.ToString

            dbTemp.GetDataSet(rsData, cmd)
            If rsData.Tables(0).Rows.Count > 0 Then
                For i = 0 To rsData.Tables(0).Rows.Count - 1
                    If strExDates = "" Then
                        strExDates = Convert.ToDateTime(rsData.Tables(0).Rows(i).Item("exd_dtm_ExclusiveDate")).ToShortDateString
                    Else
                        strExDates = strExDates & "," & Convert.ToDateTime(rsData.Tables(0).Rows(i).Item("exd_dtm_ExclusiveDate")).ToShortDateString
                    End If
                Next
            End If

            rsData.Dispose()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            rsData.Dispose()
        End Try

        If strExDates.ToString <> "" Then
            arrExcludedDate = strExDates.ToString.Split(Chr(44))        ''Chr(44) -> comma ',' separator
        End If

        ' Only seven days from the start are examined whatever the end date is. The end date can
        ' shorten that range but never extend it.
        For i = 0 To 6
            If dtmWeekStartDate.AddDays(i) >= Date.Today Then
                For x = 0 To arrMarketDays.Length - 1
                    If dtmWeekStartDate.AddDays(i).DayOfWeek.ToString.ToUpper = arrMarketDays.GetValue(x).ToString Then
                        If Not arrExcludedDate Is Nothing Then
                            blnMatch = False
                            For j = 0 To arrExcludedDate.Length - 1
                                dtmExcludedDate = Convert.ToDateTime(arrExcludedDate.GetValue(j).ToString)
                                If dtmWeekStartDate.AddDays(i).ToShortDateString = dtmExcludedDate.ToShortDateString Then
                                    blnMatch = True
                                    Exit For
                                End If
                            Next

                            ' CDate of the short-date text removes the time, so a market day on
                            ' the end date's calendar day passes when the end date is midnight or
                            ' later that day.
                            If Not blnMatch AndAlso CDate(dtmWeekStartDate.AddDays(i).ToShortDateString) <= dtmWeekEndDate Then
                                If strResultingMarketDays = "" Then
                                    strResultingMarketDays = dtmWeekStartDate.AddDays(i).ToShortDateString
                                Else
                                    strResultingMarketDays = strResultingMarketDays & ", " & dtmWeekStartDate.AddDays(i).ToShortDateString
                                End If
                            End If

                        Else
                            If CDate(dtmWeekStartDate.AddDays(i).ToShortDateString) <= dtmWeekEndDate Then
                                If strResultingMarketDays = "" Then
                                    strResultingMarketDays = dtmWeekStartDate.AddDays(i).ToShortDateString
                                Else
                                    strResultingMarketDays = strResultingMarketDays & ", " & dtmWeekStartDate.AddDays(i).ToShortDateString
                                End If
                            End If
                        End If
                    End If
                Next

            End If
        Next

        Return strResultingMarketDays

    End Function


    ' Lists all available booths to be rented out inside or outside the retail space
    ''' <summary>
    ''' Lists all available booths to be rented out inside or outside the retail space
    ''' </summary>
    ''' <param name="MarketDay">search by marketday</param>
    ''' <param name="BoothNumber">search by Booth Number</param>
    ''' <param name="PartName">search by Part Name ( indoor or outdoor )</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Shared Function ListAvailableBoothsOutsideBooths(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String, ByVal MarketDay1 As String) As String
        ' The connection uses the class-level _connStr and is opened only for the stored procedure
        ' call.
        Dim connection As New SqlConnection(_connStr)

        Dim FindBoothsRS As New DataSet
        Dim dbTemp As New clsDBFunctions
        Dim rsData1 As New DataSet
        Dim daData As System.Data.SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim sb As New StringBuilder
        Dim listavaiablebooth2 As String = String.Empty
        Dim strMasterLocationID As String = String.Empty
        Dim strMasterLocationDescription As String = String.Empty

        Dim strMonthlyRate As String = String.Empty
        Dim strWeeklyRate As String = String.Empty
        Dim strDailyRate As String = String.Empty
        Dim trace As String
        Dim trace1 As String = String.Empty
        Dim i As Integer

        Try
            ' An empty PartName passes through empty. Otherwise the description is swapped for its
            ' part ID, or for an empty string when no part matches.
            If PartName.Equals("") Then

            Else

                sb.Clear()
                sb.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = '" & PartName.Replace("'", "''") & "' ")
                dbTemp.SQLQuery = sb.ToString()
                cmd.CommandText = sb.ToString()

                dbTemp.GetDataSet(rsData1, cmd)

                If rsData1.Tables(0).Rows.Count > 0 Then

                    ' When several parts share a description, the first row's ID is used.
                    PartName = rsData1.Tables(0).Rows(0).Item(0).ToString

                Else
                    PartName = String.Empty
                End If

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            dbTemp = Nothing
            ' Closes the connection before it is reopened for the procedure call below.
            connection.Close()
        End Try
        ' Open sits outside any Try, so a connection failure reaches the caller unwrapped.
        connection.Open()
        cmd.Connection = connection

        Try
            cmd.CommandText = "MRA_GetAllAvailableBoothsOutSideBooths"
            cmd.CommandType = CommandType.StoredProcedure
            ' Allows the procedure up to 150 seconds.
            cmd.CommandTimeout = 150
            cmd.Parameters.AddWithValue("@SearchByDate", MarketDay)
            cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
            cmd.Parameters.AddWithValue("@LayoutPart", PartName)
            cmd.Parameters.AddWithValue("@BoothNotIn", BoothNotIn)
            cmd.Parameters.AddWithValue("@SearchByDate1", MarketDay1)

            daData = New System.Data.SqlClient.SqlDataAdapter
            daData.SelectCommand = cmd
            daData.Fill(FindBoothsRS) ' executes the SQL
            ' Clearing the parameters leaves cmd reusable. The fill has already consumed them.
            cmd.Parameters.Clear()

            If FindBoothsRS.Tables(0).Rows.Count > 0 Then

                For i = 0 To FindBoothsRS.Tables(0).Rows.Count - 1

                    ' Uses the same fixed-width rules as the monthly listing: IDs padded to 7
                    ' characters, descriptions cut to 15 and padded to 10. Longer IDs and
                    ' descriptions get no padding.
                    strMasterLocationID = FindBoothsRS.Tables(0).Rows(i).Item(0).ToString + Space(Math.Max(0, 7 - Len(FindBoothsRS.Tables(0).Rows(i).Item(0).ToString)))
                    strMasterLocationDescription = Left(FindBoothsRS.Tables(0).Rows(i).Item(1).ToString, 15) + Space(Math.Max(0, 10 - Len(Left(FindBoothsRS.Tables(0).Rows(i).Item(1).ToString, 15))))
                    ' Column 4 is padded to 10 and currency-formatted, like the monthly listing.
                    ' The other rates use column 5 at width 10, columns 2 and 3 at width 15, and
                    ' column 6 at width 10. Raw text longer than the width makes Space throw, and
                    ' the Catch rethrows it.
                    trace = Space(10 - Len(FindBoothsRS.Tables(0).Rows(i).Item(4).ToString)) + FormatCurrency(FindBoothsRS.Tables(0).Rows(i).Item(4).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                    strMonthlyRate = Space(10 - Len(FindBoothsRS.Tables(0).Rows(i).Item(5).ToString)) + FormatCurrency(FindBoothsRS.Tables(0).Rows(i).Item(5).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                    strWeeklyRate = Space(15 - Len(FindBoothsRS.Tables(0).Rows(i).Item(2).ToString)) + FormatCurrency(FindBoothsRS.Tables(0).Rows(i).Item(2).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                    strDailyRate = Space(15 - Len(FindBoothsRS.Tables(0).Rows(i).Item(3).ToString)) + FormatCurrency(FindBoothsRS.Tables(0).Rows(i).Item(3).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                    trace1 = Space(10 - Len(FindBoothsRS.Tables(0).Rows(i).Item(6).ToString)) + FormatCurrency(FindBoothsRS.Tables(0).Rows(i).Item(6).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)

                    ' Field order is ID, description, column 4, monthly, column 6, weekly, daily.
                    ' The first five fields are followed by ": " and the weekly and daily fields
                    ' by a bare ":". Rows end with ";".
                    listavaiablebooth2 = listavaiablebooth2 & strMasterLocationID & ": " & strMasterLocationDescription & ": " & trace & ": " & strMonthlyRate & ": " & trace1 & ":" & strWeeklyRate & ":" & strDailyRate & ";"
                Next

                ' Removes the trailing ";" from the last row.
                listavaiablebooth2 = Left(listavaiablebooth2, Len(listavaiablebooth2) - 1)
            Else
                ' No rows gives "False", unlike the monthly listing's "No Spaces Available".
                listavaiablebooth2 = "False"
            End If

            Return listavaiablebooth2
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally

            connection.Close()                      ' !!!!!!!!!!! ALWAYS close the connection in the FINALLY block !!!!!!!!!!!

        End Try

    End Function

    '==================================================================================================================
    'Sub Name     : GetMarketDaysAndParts
    'Purpose      : This function gets the upcoming market days, the layout parts and the booth tax rate
    '==================================================================================================================
    Public Shared Function GetMarketDaysAndParts() As String

        Dim rsData As DataSet
        Dim intRow, intDay As Integer
        Dim dbTemp As clsDBFunctions
        Dim strTaxable, strTaxRate As String
        Dim cmd As SqlCommand
        Dim sbParts, sb As StringBuilder
        Dim arrTaxes() As String
        Dim strBoothTaxes As String
        ' Indexes 0 to 30. Index 0 is never used, and dates fill from index 1.
        Dim arrDates(30) As String
        Dim strParts As String = String.Empty
        Dim strMarketDays As String = String.Empty

        dbTemp = New clsDBFunctions
        rsData = New DataSet
        cmd = New SqlCommand
        sb = New StringBuilder
        sbParts = New StringBuilder

        intDay = 0
        intRow = 0
        strBoothTaxes = String.Empty
        strTaxable = String.Empty
        strTaxRate = String.Empty

        ' GetBoothTaxes is split on ":". The rate in the second field is used only when the first
        ' field is exactly "True", otherwise "0.00". This runs outside the Try, so its failures
        ' reach the caller unwrapped.
        strBoothTaxes = ClsTransactions.GetBoothTaxes()
        arrTaxes = strBoothTaxes.Split(":"c)
        strTaxable = arrTaxes(0)
        If strTaxable.Equals("True") Then
            strTaxRate = arrTaxes(1)
        Else
            strTaxRate = "0.00"
        End If

        Try
            ' Element 1 holds today's date, and each later element adds one day to the one before.
            arrDates(1) = Format(Now, "MM/dd/yyyy")

            Dim rsMarket As New DataSet
            Dim intDays As Integer

            sb.Clear()
            sb.Append(" SELECT spm_txt_MarketName,spm_int_MarketID FROM sysparms ")
            dbTemp.SQLQuery = sb.ToString()
            cmd.CommandText = sb.ToString()

            dbTemp.GetDataSet(rsMarket, cmd)

            If rsMarket.Tables(0).Rows.Count > 0 Then
                ' Only the first sysparms row is read. One specific market name, or market ID "4",
                ' gives 60 days and enlarges the array to match. IDs "3", "13" and "8" give 30, 21
                ' and 28 days. Anything else, or no row, gives 7. The name test runs first.
                If rsMarket.Tables(0).Rows(intRow).Item(0).ToString.Equals("SOLMEVIA Flea Market") Then
                    ReDim Preserve arrDates(60)
                    intDays = 60
                ElseIf rsMarket.Tables(0).Rows(intRow).Item(1).ToString.Equals("3") Then
                    intDays = 30
                ElseIf rsMarket.Tables(0).Rows(intRow).Item(1).ToString.Equals("13") Then
                    intDays = 21
                ElseIf rsMarket.Tables(0).Rows(intRow).Item(1).ToString.Equals("8") Then
                    intDays = 28
                ElseIf rsMarket.Tables(0).Rows(intRow).Item(1).ToString.Equals("4") Then
                    ReDim Preserve arrDates(60)
                    intDays = 60
                Else
                    intDays = 7
                End If
            Else
                intDays = 7
            End If

            ' Fills indexes 2 to intDays, so the window is intDays consecutive days starting
            ' today. Seven days covers today plus six.
            For intDay = 2 To intDays
                arrDates(intDay) = Format(DateAdd("d", 1, arrDates(intDay - 1)), "MM/dd/yyyy")
            Next

            sb.Clear()
            sb.Append(" SELECT Mktday FROM VW_MarketDays ORDER BY Mktday ")
            dbTemp.SQLQuery = sb.ToString()
            cmd.CommandText = sb.ToString()

            dbTemp.GetDataSet(rsData, cmd)

            If rsData.Tables(0).Rows.Count > 0 Then

                For intRow = 0 To rsData.Tables(0).Rows.Count - 1
                    For intDay = 1 To intDays
                        ' Weekday counts Sunday as 1 and is compared with Mktday. Or evaluates
                        ' both sides, so CheckAdditionalMarketDay runs for every date on every
                        ' Mktday row. An additional market day qualifies whatever its weekday.
                        If Weekday(CDate(arrDates(intDay)), FirstDayOfWeek.Sunday) = rsData.Tables(0).Rows(intRow).Item(0).ToString Or CheckAdditionalMarketDay(arrDates(intDay).ToString) Then
                            ' Each date is tested once per Mktday row. The IndexOf check keeps a
                            ' date from being added twice.
                            Dim intPos As Integer = strMarketDays.IndexOf(arrDates(intDay).ToString)
                            ' CheckExcludedMarketDay reports through the shared m_IsExcluded.
                            ' Resetting it first keeps an earlier date's result from carrying
                            ' over.
                            m_IsExcluded = False
                            CheckExcludedMarketDay(arrDates(intDay))
                            If Not m_IsExcluded And intPos < 0 Then
                                ' Dates are grouped by Mktday row, not listed in calendar order.
                                ' With rows 1 and 7, all Sundays come first, then Saturdays. Any
                                ' additional market days are added during the first row's pass.
                                strMarketDays = strMarketDays & arrDates(intDay) & ","
                            End If
                        End If
                    Next
                Next

                If strMarketDays <> "" Then
                    ' Drops the trailing comma. The check leaves an empty list as an empty string.
                    strMarketDays = Left(strMarketDays, Len(strMarketDays) - 1)
                End If
            Else
                ' With no market days in the view, this message fills the dates part of the
                ' result.
                strMarketDays = "There are no Market Days Set for the Flea Market"
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            dbTemp = Nothing
        End Try

        intRow = 0
        dbTemp = Nothing
        dbTemp = New clsDBFunctions
        ' Parts start with "All Parts,", and each description is added with a trailing comma that
        ' is never trimmed.
        strParts = "All Parts,"

        sbParts.Clear()
        sbParts.Append(" SELECT prt_txt_PartDescription AS PartName, prt_seq_PartId AS PartID FROM PARTS ")
        dbTemp.SQLQuery = sbParts.ToString()

        Try
            cmd.CommandText = sbParts.ToString()

            dbTemp.GetDataSet(rsData, cmd)

            If rsData.Tables(0).Rows.Count > 0 Then
                For intRow = 0 To rsData.Tables(0).Rows.Count - 1
                    strParts = strParts & rsData.Tables(0).Rows(intRow).Item(0).ToString & ","
                Next
            End If

        Catch ex As Exception
            ' A parts failure replaces the dates part with this message, and the parts stay "All
            ' Parts,".
            strMarketDays = "System was not able to get the Layout Parts for the Defined Market"
        End Try

        ' Result is dates, parts and tax rate joined by ":". Example: two dates, one part "A" and
        ' rate 7.00 give "d1,d2:All Parts,A,:7.00". MM/dd/yyyy dates contain no colon, so the
        ' split stays intact.
        Return strMarketDays & ":" & strParts & ":" & strTaxRate.Trim

    End Function

#End Region

End Class
