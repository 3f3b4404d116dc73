Imports clsGeneralLibrary
Imports clsDBConnectionObj
Imports System.Data
Imports System.Web.Mail
Imports System.Web
Imports System.Text
Imports System.Data.SqlClient
Imports System.Net.Dns
Imports System.Web.HttpServerUtility
Imports System.Math
Imports Microsoft.VisualBasic

Partial Public Class clsQuickBoothRental

    ''' <summary>
    ''' Returns one delimited text listing the booths free for a weekly rental over the chosen
    ''' weeks. It maps PartName from a description to its id, reads the market settings from
    ''' Sysparms, turns the selected day names into seven 0/1 flags, expands the weeks between the
    ''' two period starts into market dates with GetThisWeekMarketDays, builds per-month and
    ''' per-weekday charge column expressions, and passes all of it to
    ''' SPR_MR_GetAvailableBoothsWeekly. The result is "" when a single week has no market dates,
    ''' "No Spaces Available" when no rows come back, "False" on any error after the part lookup,
    ''' and otherwise ';'-separated records.
    ''' </summary>
    Public Shared Function ListAvailabelBoothsWeekly(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal strSelectedMarketDayCodes As String, ByVal strSelectedMarketDays As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim MarketDays As String()
        Dim strWeekEndDay As String
        Dim strStartPeriodArray As String()
        Dim strEndPeriodArray As String()
        Dim ds As DataSet
        Dim DataSet As DataSet
        Dim strStartDate As Date
        Dim strFirstWeekMarketDays As String
        Dim IsMarketDayWithinSinglePeriodWeek As Boolean
        Dim strListMarketDayCode As String
        Dim objDB As clsDBFunctions
        Dim cmd As SqlCommand
        Dim strSQL As StringBuilder
        Dim strMonFlag As String = "0"
        Dim strTueFlag As String = "0"
        Dim strWedFlag As String = "0"
        Dim strThurFlag As String = "0"
        Dim strFriFlag As String = "0"
        Dim strSatFlag As String = "0"
        Dim strSunFlag As String = "0"
        Dim strVendorVacation As String = "0"
        Dim lngMinRentalTypes As String = ""
        Dim strSQLQuery As StringBuilder = New StringBuilder
        Dim strWeeklyReservationPeriod As String
        Dim strMonthlyReservationPeriod As String
        Dim StrMarketDayCodes As String
        Dim strListBoothVendor As String
        Dim strChk As String
        Dim strPartName As String
        Dim strBoothNumber As String
        Dim strSalesTax As String
        Dim strSecondLevelTax As String
        Dim strOtherRentalSalesTax As String
        Dim strOtherRentalSecondTax As String
        Dim strMaxSpaces As String
        Dim StrAvailableSpacesLeft As String
        Dim strMaxSpacesDefault As String
        Dim StrTotalDW As String

        objDB = New clsDBFunctions
        DataSet = New DataSet
        ds = New DataSet
        cmd = New SqlCommand
        strWeeklyReservationPeriod = ""
        strMonthlyReservationPeriod = ""
        StrMarketDayCodes = ""
        strListBoothVendor = ""
        strBoothNumber = ""
        strPartName = ""
        strMaxSpaces = ""
        strSalesTax = ""
        strSecondLevelTax = ""
        strOtherRentalSalesTax = ""
        strOtherRentalSecondTax = ""
        strMaxSpacesDefault = ""
        StrAvailableSpacesLeft = ""
        StrTotalDW = ""
        strChk = "0"
        strSQL = New StringBuilder

        '---------------------------------------------------------------------------
        ' Check partname to DB 
        '---------------------------------------------------------------------------
        Try
            ' PartName arrives as a part description. If it is Nothing, Equals throws
            ' NullReferenceException here, and the Catch below turns that into a plain Exception.
            If Not PartName.Equals("") Then
                strSQL.Clear()
                ' Quotes in the description are doubled so it stays one SQL string literal. When
                ' several parts share the description, only the first id returned is used.
                strSQL.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = '" & PartName.Replace("'", "''") & "' ")
                objDB.SQLQuery = strSQL.ToString
                cmd.CommandText = strSQL.ToString
                objDB.GetDataSet(ds, cmd)
                If ds.Tables(0).Rows.Count > 0 Then
                    ' From here on PartName holds the part id as text, or empty text when no part
                    ' has that description. This is the value later passed to the stored
                    ' procedure.
                    PartName = ds.Tables(0).Rows(0).Item(0).ToString
                Else
                    PartName = String.Empty
                End If
                ds.Dispose()
            End If
        Catch ex As Exception
            ' Only the message survives, so callers get a plain Exception without the original
            ' type or stack. Unlike failures in the block below, a failure here is not turned into
            ' "False".
            Throw New Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        Try

            '---------------------------------------------------------------------------
            ' Get all rental details from the system parameters
            '---------------------------------------------------------------------------
            strSQLQuery.Clear()

            strSQLQuery.Append(" Select Sysparms.spm_bln_Sunday As Sunday, Sysparms.spm_bln_Monday As Monday, Sysparms.spm_bln_Tuesday As Tuesday, Sysparms.spm_bln_Wednesday As Wednesday, Sysparms.spm_bln_Thursday As Thursday, Sysparms.spm_bln_Friday As Friday, Sysparms.spm_bln_Saturday As Saturday, ")
            strSQLQuery.Append(" spm_txt_RentalTypesWR As RentalTypes, spm_num_DefaultRentalType As DefaultRentalType, spm_num_MaxAdvBookingDaysWR As AdvanceBookingDays, spm_num_MaxBookingWeeksWR As AdvanceBookingWeeks, spm_num_MaxBookingMonthsWR As AdvanceBookingMonths, ")
            strSQLQuery.Append(" spm_num_MaxReservedWeeks As WeeklyReservationPeriod, spm_num_MaxReservedMonths As MonthlyReservationPeriod, ")
            strSQLQuery.Append(" spm_bln_WeeklyBookingEndDate AS ApplyMonthEndDateForWeekly, spm_bln_MonthlyBookingEndDate AS ApplyMonthEndDateForMonthly, spm_bln_CombMonthBookingEndDate AS ApplyMonthEndDateForCombinedMonthly, ")
            strSQLQuery.Append(" spm_num_WeekEndDay As WeekEndingDay, spm_bln_AllowVenVacation As AllowVendorVacation, spm_bln_CheckInVendor As AutoVendorCheckInForSameDayBookings, spm_bln_SaveCreditCardInfo As SaveCreditCardDetails, spm_bln_PayBySpace As PayBySpace, ")
            strSQLQuery.Append(" spm_bln_RentalTaxable AS ApplySalesTax, spm_num_RentalTaxPercentage AS SalesTaxPercentage, spm_bln_RentalSecondTaxable AS ApplySecondLevelTax, spm_num_RentalSecondTaxPercentage AS SecondLevelTaxPercentage, spm_txt_SecondTaxName AS SecondLevelTaxName, spm_bln_ApplyRentalTaxOnSecond AS ApplySalesTaxOnSecondLevelTax, ")
            strSQLQuery.Append(" spm_bln_OtherRentalTaxable AS ApplyOtherRentalSalesTax, spm_num_OtherRentalTaxPercentage AS OtherRentalSalesTaxPercentage, spm_bln_OtherRentalSecondTaxable AS ApplyOtherRentalSecondLevelTax, spm_num_OtherRentalSecondTaxPercentage AS OtherRentalSecondLevelTaxPercentage, spm_bln_ApplyOtherRentalTaxOnSecond AS ApplyOtherRentalSalesTaxOnSecondLevelTax, spm_num_CloseOutVenId As CloseOutVendorID ")
            ' The two tables have no join condition, so the row count is the product of their
            ' rows, and only row 0 is read below.
            strSQLQuery.Append(" From Sysparms, Sysparms1 ")
            objDB.SQLQuery = strSQLQuery.ToString
            cmd.CommandText = strSQLQuery.ToString
            objDB.GetDataSet(DataSet, cmd)                      ' pass dataset as reference

            '---------------------------------------------------------------------------
            ' Create Marketday list from System Paramater
            '---------------------------------------------------------------------------
            If DataSet.Tables(0).Rows.Count > 0 Then
                ' Both periods are spliced unquoted into the procedure's argument list at the call
                ' below. A comma is swapped for a space because it would otherwise start a new
                ' argument there.
                strWeeklyReservationPeriod = DataSet.Tables(0).Rows(0).Item("WeeklyReservationPeriod").ToString.Replace(",", " ")
                strMonthlyReservationPeriod = DataSet.Tables(0).Rows(0).Item("MonthlyReservationPeriod").ToString.Replace(",", " ")
                '--------------------------------------------------------
                ' Get vendor vacation flag from the system parameters
                '--------------------------------------------------------
                If DataSet.Tables(0).Rows(0).Item("AllowVendorVacation").ToString.Replace(",", " ") = "True" Then strVendorVacation = "1"
                '-------------------------------------------------------

                '<option value='2'>Monday</option>
                '<option value='3'>Tuesday</option>
                '<option value='4'>Wednesday</option>
                '<option value='5'>Thursday</option>
                '<option value='6'>Friday</option>
                '<option value='7'>Saturday</option>
                '<option value='1'>Sunday</option>
                If DataSet.Tables(0).Rows(0).Item("WeekEndingDay").ToString.Replace(",", " ") = "1" Then
                    strWeekEndDay = "SUNDAY"
                Else
                    strWeekEndDay = "SATURDAY"
                End If

                'Build MarketDay list and codes 
                If DataSet.Tables(0).Rows(0).Item("Monday").ToString.Replace(",", " ") = "True" Then
                    If StrMarketDayCodes = "" Then
                        StrMarketDayCodes = "MONDAY"
                        lngMinRentalTypes = "2"
                    End If
                Else
                    StrMarketDayCodes = StrMarketDayCodes & "|" & "MONDAY"
                    lngMinRentalTypes = lngMinRentalTypes & "," & "2"
                End If
                ' From here on, each enabled day is appended to a '|'-joined name list and to a
                ' ','-joined list of its number, with Sunday as 1 through Saturday as 7, as in the
                ' options above. The first enabled day starts both lists without a separator.
                If DataSet.Tables(0).Rows(0).Item("Tuesday").ToString.Replace(",", " ") = "True" Then
                    If StrMarketDayCodes = "" Then
                        StrMarketDayCodes = "TUESDAY"
                        lngMinRentalTypes = "3"
                    Else
                        StrMarketDayCodes = StrMarketDayCodes & "|" & "TUESDAY"
                        lngMinRentalTypes = lngMinRentalTypes & "," & "3"
                    End If
                End If
                If DataSet.Tables(0).Rows(0).Item("Wednesday").ToString.Replace(",", " ") = "True" Then
                    If StrMarketDayCodes = "" Then
                        StrMarketDayCodes = "WEDNESDAY"
                        lngMinRentalTypes = "4"
                    Else
                        StrMarketDayCodes = StrMarketDayCodes & "|" & "WEDNESDAY"
                        lngMinRentalTypes = lngMinRentalTypes & "," & "4"
                    End If
                End If
                If DataSet.Tables(0).Rows(0).Item("Thursday").ToString.Replace(",", " ") = "True" Then
                    If StrMarketDayCodes = "" Then
                        StrMarketDayCodes = "THURSDAY"
                        lngMinRentalTypes = "5"
                    Else
                        StrMarketDayCodes = StrMarketDayCodes & "|" & "THURSDAY"
                        lngMinRentalTypes = lngMinRentalTypes & "," & "5"
                    End If
                End If
                If DataSet.Tables(0).Rows(0).Item("Friday").ToString.Replace(",", " ") = "True" Then
                    If StrMarketDayCodes = "" Then
                        StrMarketDayCodes = "FRIDAY"
                        lngMinRentalTypes = "6"
                    Else
                        StrMarketDayCodes = StrMarketDayCodes & "|" & "FRIDAY"
                        lngMinRentalTypes = lngMinRentalTypes & "," & "6"
                    End If
                End If
                If DataSet.Tables(0).Rows(0).Item("Saturday").ToString.Replace(",", " ") = "True" Then
                    If StrMarketDayCodes = "" Then
                        StrMarketDayCodes = "SATURDAY"
                        lngMinRentalTypes = "7"
                    Else
                        StrMarketDayCodes = StrMarketDayCodes & "|" & "SATURDAY"
                        lngMinRentalTypes = lngMinRentalTypes & "," & "7"
                    End If
                End If
                If DataSet.Tables(0).Rows(0).Item("Sunday").ToString.Replace(",", " ") = "True" Then
                    If StrMarketDayCodes = "" Then
                        StrMarketDayCodes = "SUNDAY"
                        lngMinRentalTypes = "1"
                    Else
                        StrMarketDayCodes = StrMarketDayCodes & "|" & "SUNDAY"
                        lngMinRentalTypes = lngMinRentalTypes & "," & "1"
                    End If
                End If

            End If


            '---------------------------------------------------------------------------
            ' Split marketday which is comma(|) saparated to convert in to flag
            ' flag is check to process for given market day 
            '---------------------------------------------------------------------------
            MarketDays = strSelectedMarketDays.ToString().Split("|"c)
            strListMarketDayCode = strSelectedMarketDayCodes

            ' Each '|'-separated name in strSelectedMarketDays is matched regardless of case and
            ' sets its day flag to "1". Unknown names and repeats change nothing, and days not
            ' named keep "0". Example: "Monday|friday" sets strMonFlag and strFriFlag. The seven
            ' flags go to the procedure as separate unquoted arguments.
            For iCount As Integer = 0 To MarketDays.Length - 1
                If MarketDays(iCount).ToString.ToUpper = "MONDAY" Then
                    strMonFlag = "1"
                ElseIf MarketDays(iCount).ToString.ToUpper = "TUESDAY" Then
                    strTueFlag = "1"
                ElseIf MarketDays(iCount).ToString.ToUpper = "WEDNESDAY" Then
                    strWedFlag = "1"
                ElseIf MarketDays(iCount).ToString.ToUpper = "THURSDAY" Then
                    strThurFlag = "1"
                ElseIf MarketDays(iCount).ToString.ToUpper = "FRIDAY" Then
                    strFriFlag = "1"
                ElseIf MarketDays(iCount).ToString.ToUpper = "SATURDAY" Then
                    strSatFlag = "1"
                ElseIf MarketDays(iCount).ToString.ToUpper = "SUNDAY" Then
                    strSunFlag = "1"
                End If

            Next

            '---------------------------------------------------------------------------
            ' Split period to check only one week included in it 
            ' If both period belongs to given week then no need to execute for loop 
            ' else need to check more than one week involve in it 
            ' If involve more than on week then need to create list of week 
            ' where two week start date included 
            ' So need to implement for loop from start week date to end week of given date 
            ' i.e include week endind day also.
            '--------------------------------------------------------------------------
            strStartPeriodArray = cboRentalStartPeriod.ToString().Split("-"c)
            ' Each period string is split on '-', and only the text before the first hyphen is
            ' used, parsed as a date in the current culture. The date part therefore must not be
            ' written with hyphens, and text that cannot be parsed throws and ends in "False".
            strEndPeriodArray = cboRentalEndPeriod.ToString().Split("-"c)

            ' When both periods start on the same date, that week's market dates are fetched once.
            ' If there are none, the flag becomes True, everything below is skipped, and the
            ' method returns an empty string. When the start dates differ, the flag keeps its
            ' default False and the multi-week path runs.
            If Convert.ToDateTime(strStartPeriodArray(0).ToString()) = Convert.ToDateTime(strEndPeriodArray(0).ToString()) Then
                strStartDate = Convert.ToDateTime(strStartPeriodArray(0).ToString())
                strFirstWeekMarketDays = GetThisWeekMarketDays(strStartDate, strSelectedMarketDays)

                If strFirstWeekMarketDays = "" Then
                    IsMarketDayWithinSinglePeriodWeek = True
                Else
                    IsMarketDayWithinSinglePeriodWeek = False
                End If
            End If

            '---------------------------------------------------------------------------
            ' if IsMarketDayWithinSinglePeriodWeek = True then period within one week
            ' if IsMarketDayWithinSinglePeriodWeek = False then period involve within two week
            '---------------------------------------------------------------------------
            If IsMarketDayWithinSinglePeriodWeek = False Then
                Dim weekMarketDays As String = ""
                Dim WeekDay As String = "0"
                Dim strLoopLastDate As Date
                Dim strLoopStartDate As DateTime

                strLoopStartDate = Convert.ToDateTime(strStartPeriodArray.GetValue(0).ToString())
                strLoopLastDate = Convert.ToDateTime(strEndPeriodArray.GetValue(0).ToString())
                ' Steps one week at a time from the first period's start date up to and including
                ' the last one's, joining each week's result from GetThisWeekMarketDays with
                ' commas. Example: starts on the 1st and the 15th give three calls, for the 1st,
                ' 8th and 15th. A week that yields an empty string leaves an empty entry, which
                ' CDate below cannot parse, so the method then returns "False".
                While strLoopStartDate <= strLoopLastDate
                    If weekMarketDays = "" Then
                        weekMarketDays = GetThisWeekMarketDays(strLoopStartDate, strSelectedMarketDays)
                    Else
                        weekMarketDays = weekMarketDays & "," & GetThisWeekMarketDays(strLoopStartDate, strSelectedMarketDays)
                    End If
                    strLoopStartDate = strLoopStartDate.AddDays(7)
                End While

                Dim strMarketDays As String
                strMarketDays = ""
                Dim arrMarketDays As String()
                arrMarketDays = weekMarketDays.Split(","c)
                Dim Charge_Charge As String = ""
                Dim strSunCount As String = "0"
                Dim strMonCount As String = "0"
                Dim strTueCount As String = "0"
                Dim strWedCount As String = "0"
                Dim strThuCount As String = "0"
                Dim strFriCount As String = "0"
                Dim strSatCount As String = "0"
                Dim strMarketDayCharges As String = ""

                'Get the Week Days, also format each date for SQL to convert
                For iLoop As Integer = 0 To arrMarketDays.Length - 1
                    ' Builds two things from the trimmed dates. One is a quoted list of the form
                    ' 'd1','d2'. The other is Charge_Charge, a '+'-joined sum of column names
                    ' built from each date's month and day abbreviations, for example
                    ' wrc_cur_MarMonCharge for a Monday in March. The abbreviations come from the
                    ' current culture, so they take this English form only under an English
                    ' culture.
                    If strMarketDays = "" Then
                        strMarketDays = "'" + arrMarketDays.GetValue(iLoop).ToString.Trim + "'"
                        Charge_Charge = "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    Else
                        strMarketDays = strMarketDays + ",'" + arrMarketDays.GetValue(iLoop).ToString.Trim + "'"
                        Charge_Charge = Charge_Charge & "+" & "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    End If
                    ' Each date is also added to its weekday's sum. Each sum starts at "0", so a
                    ' weekday with no dates stays the expression 0. Example: two Mondays in March
                    ' make strMonCount "0+wrc_cur_MarMonCharge+wrc_cur_MarMonCharge", counting
                    ' that column twice. The comparisons with "SUN" and the others also depend on
                    ' English abbreviations.
                    If CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd").ToUpper().Equals("SUN") Then
                        strSunCount = strSunCount & "+" & "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    ElseIf CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd").ToUpper().Equals("MON") Then
                        strMonCount = strMonCount & "+" & "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    ElseIf CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd").ToUpper().Equals("TUE") Then
                        strTueCount = strTueCount & "+" & "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    ElseIf CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd").ToUpper().Equals("WED") Then
                        strWedCount = strWedCount & "+" & "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    ElseIf CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd").ToUpper().Equals("THU") Then
                        strThuCount = strThuCount & "+" & "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    ElseIf CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd").ToUpper().Equals("FRI") Then
                        strFriCount = strFriCount & "+" & "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    ElseIf CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd").ToUpper().Equals("SAT") Then
                        strSatCount = strSatCount & "+" & "wrc_cur_" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("MMM") & "" & CDate(arrMarketDays.GetValue(iLoop).ToString.Trim()).ToString("ddd") + "Charge"
                    End If
                Next

                ' Joins the seven sums into a select-list fragment such as "0 as SunCharge,
                ' 0+wrc_cur_MarMonCharge as MonCharge, ...", which is passed to the procedure as
                ' one string argument.
                strMarketDayCharges = strSunCount & " as SunCharge, " & strMonCount & " as MonCharge, " & strTueCount & " as TueCharge, " & strWedCount & " as WedCharge, " & strThuCount & " as ThuCharge, " & strFriCount & " as FriCharge, " & strSatCount & " as SatCharge"

                Dim CurrentDate As Date
                Dim NextDate As Date
                ' CurrentDate is the first entry of the date list. Only its weekday is used below.
                CurrentDate = Convert.ToDateTime(arrMarketDays.GetValue(0).ToString)
                NextDate = Convert.ToDateTime(arrMarketDays.GetValue(arrMarketDays.Length - 1).ToString)


                '----------------------------------------------------------
                ' Check selected area should include week end area or not.
                '----------------------------------------------------------
                If CurrentDate.DayOfWeek.ToString.ToUpper = "MONDAY" Then
                    If strWeekEndDay = "SUNDAY" Then
                        WeekDay = "1"
                    ElseIf strWeekEndDay = "SATURDAY" Then
                        WeekDay = "2"
                    End If
                ElseIf CurrentDate.DayOfWeek.ToString.ToUpper = "TUESDAY" Then
                    If strWeekEndDay = "SUNDAY" Then
                        WeekDay = "2"
                    ElseIf strWeekEndDay = "SATURDAY" Then
                        WeekDay = "3"
                    End If
                ElseIf CurrentDate.DayOfWeek.ToString.ToUpper = "WEDNESDAY" Then
                    If strWeekEndDay = "SUNDAY" Then
                        WeekDay = "3"
                    ElseIf strWeekEndDay = "SATURDAY" Then
                        WeekDay = "4"
                    End If
                ElseIf CurrentDate.DayOfWeek.ToString.ToUpper = "THURSDAY" Then
                    If strWeekEndDay = "SUNDAY" Then
                        WeekDay = "4"
                    ElseIf strWeekEndDay = "SATURDAY" Then
                        WeekDay = "5"
                    End If
                ElseIf CurrentDate.DayOfWeek.ToString.ToUpper = "FRIDAY" Then
                    If strWeekEndDay = "SUNDAY" Then
                        WeekDay = "5"
                    ElseIf strWeekEndDay = "SATURDAY" Then
                        WeekDay = "6"
                    End If
                ElseIf CurrentDate.DayOfWeek.ToString.ToUpper = "SATURDAY" Then
                    If strWeekEndDay = "SUNDAY" Then
                        WeekDay = "6"
                    ElseIf strWeekEndDay = "SATURDAY" Then
                        WeekDay = "7"
                    End If
                ElseIf CurrentDate.DayOfWeek.ToString.ToUpper = "SUNDAY" Then
                    If strWeekEndDay = "SUNDAY" Then
                        WeekDay = "7"
                    ElseIf strWeekEndDay = "SATURDAY" Then
                        WeekDay = "1"
                    End If
                End If

                Dim strStDate As String = ""
                Dim strArdays As String = ""
                Dim strNoOfDays As String = ""
                Dim strStartPdate As String = ""
                Dim strEndPdate As String = ""
                Dim strStartDayOfWeek As String = ""
                Dim strEndDayOfWeek As String = ""
                Dim strStYearMonth As String = ""
                Dim strEnYearMonth As String = ""
                Dim strWeekDayNo As String = ""

                strStDate = weekMarketDays
                strArdays = strMarketDays
                ' The number of entries in the date list across all weeks. For example, three
                ' weeks with Monday and Friday selected give 6.
                strNoOfDays = arrMarketDays.Length.ToString
                ' These values already carry their own single quotes. The call below doubles those
                ' quotes again inside a quoted argument, so the procedure receives the text with
                ' the quotes included: a date text d arrives as 'd'.
                strStartPdate = "'" & strStartPeriodArray.GetValue(0).ToString.Trim + "'"
                strEndPdate = "'" & strEndPeriodArray.GetValue(0).ToString.Trim + "'"
                strStartDayOfWeek = "'" & arrMarketDays.GetValue(0).ToString.Trim + "'"                         'Start Day of week
                strEndDayOfWeek = "'" & arrMarketDays.GetValue(arrMarketDays.Length - 1).ToString.Trim + "'"       'End Day of week
                ' Year and month of the first and last market date as six digits in quotes, in the
                ' form 'yyyyMM', for example ending in 03 for March.
                strStYearMonth = "'" & CStr(Convert.ToDateTime(arrMarketDays.GetValue(0).ToString).ToString("yyyy")) + Convert.ToDateTime(arrMarketDays.GetValue(0).ToString).ToString("MM") & "'"
                strEnYearMonth = "'" & CStr(Convert.ToDateTime(arrMarketDays.GetValue(arrMarketDays.Length - 1).ToString).ToString("yyyy")) + Convert.ToDateTime(arrMarketDays.GetValue(arrMarketDays.Length - 1).ToString).ToString("MM") & "'"
                strWeekDayNo = WeekDay

                ' An empty exclusion list becomes two quote characters. The call below doubles
                ' them, so the procedure receives '' rather than empty text.
                If BoothNotIn = "" Then
                    BoothNotIn = "''"
                End If


                'Check for Available Booths
                Dim strSQLState As String = ""
                ' The procedure is called by name without EXEC, which T-SQL accepts because the
                ' name is the first statement of the batch. Arguments are positional, so their
                ' order must match the procedure's parameter list. Text arguments are quoted with
                ' inner quotes doubled. The reservation periods, count, WeekDay and flags go
                ' unquoted. Charge_Charge and strMarketDayCharges are quoted without doubling and
                ' hold only column names, digits and the words shown above.
                strSQLState = "SPR_MR_GetAvailableBoothsWeekly '" + strStartDayOfWeek.Replace("'", "''").Trim + "','" + strEndDayOfWeek.Replace("'", "''").Trim + "','" + strStartPdate.Replace("'", "''") + "','" + strEndPdate.Replace("'", "''") + "','" + strStYearMonth.Replace("'", "''") + "','" + strEnYearMonth.Replace("'", "''") + "','" + strArdays.Replace("'", "''") + "'," + strNoOfDays + ",'" + strSelectedMarketDayCodes.Replace("'", "''") + "','" + Charge_Charge + "'," + strWeeklyReservationPeriod + "," + strMonthlyReservationPeriod + "," + strWeekDayNo + "," + strVendorVacation + "," + strMonFlag + "," + strTueFlag + "," + strWedFlag + "," + strThurFlag + "," + strFriFlag + "," + strSatFlag + "," + strSunFlag + ",'" + BoothNumber.Replace("'", "''") + "','" + PartName.Replace("'", "''") + "','" + (BoothNotIn.Replace("'", "''")) + "','" + strMarketDayCharges + "'"

                objDB.SQLQuery = strSQLState.ToString
                cmd.CommandText = strSQLState.ToString

                ' ds is refilled with the procedure's first result table. Its columns are read by
                ' position: 0 is the booth number, 1 the part name, 2 and 4 to 10 amounts, and 11
                ' a true/false value.
                objDB.GetDataSet(ds, cmd)

                If ds.Tables(0).Rows.Count > 0 Then
                    For strLoopVendor As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        ' Pads the booth number with spaces to seven characters. A value longer
                        ' than seven gives Space a negative count, which throws and ends in
                        ' "False".
                        strBoothNumber = ds.Tables(0).Rows(strLoopVendor).Item(0).ToString() & Space((7 - Len(ds.Tables(0).Rows(strLoopVendor).Item(0).ToString)))
                        ' Cuts the part name to 15 characters and pads it to at least 10. Math.Max
                        ' keeps the count from going negative for names of 11 to 15 characters.
                        ' Example: "Jewelry" gets three spaces.
                        strPartName = Left(ds.Tables(0).Rows(strLoopVendor).Item(1).ToString, 15) & Space(Math.Max(0, 10 - Len(Left(ds.Tables(0).Rows(strLoopVendor).Item(1).ToString, 15))))
                        ' Right-aligns column 2 in ten characters, but the padding is counted on
                        ' the raw text rather than the formatted amount. For example, raw "12.5"
                        ' (4 characters) gets six spaces. Raw text over ten characters makes Space
                        ' throw. FormatCurrency applies two decimals, parentheses for negatives
                        ' and digit grouping in the current culture's currency format.
                        strMaxSpaces = Space((10 - Len(ds.Tables(0).Rows(strLoopVendor).Item(2).ToString))) & FormatCurrency(ds.Tables(0).Rows(strLoopVendor).Item(2).ToString, 2, , True, True)
                        ' A database null here arrives as empty text, which FormatCurrency cannot
                        ' convert to a number. It then throws and the method returns "False".
                        strSalesTax = FormatCurrency(ds.Tables(0).Rows(strLoopVendor).Item(4).ToString, 2, , True, True)
                        strSecondLevelTax = FormatCurrency(ds.Tables(0).Rows(strLoopVendor).Item(5).ToString, 2, , True, True)
                        strOtherRentalSalesTax = FormatCurrency(ds.Tables(0).Rows(strLoopVendor).Item(6).ToString, 2, , True, True)
                        strOtherRentalSecondTax = FormatCurrency(ds.Tables(0).Rows(strLoopVendor).Item(7).ToString, 2, , True, True)
                        strMaxSpacesDefault = FormatCurrency(ds.Tables(0).Rows(strLoopVendor).Item(8).ToString, 2, , True, True)
                        StrAvailableSpacesLeft = FormatCurrency(ds.Tables(0).Rows(strLoopVendor).Item(9).ToString, 2, , True, True)
                        StrTotalDW = FormatCurrency(ds.Tables(0).Rows(strLoopVendor).Item(10).ToString, 2, , True, True)
                        ' Column 11 becomes "1" only when its text equals true in any letter case.
                        ' Empty or null gives "0".
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(strLoopVendor).Item(11).ToString) Then
                            strChk = CStr(IIf(ds.Tables(0).Rows(strLoopVendor).Item(11).ToString.ToUpper.Equals("TRUE"), "1", "0"))
                        Else
                            strChk = "0"
                        End If

                        ' Each booth record has 15 fields joined by ':', some followed by a space,
                        ' and ends with ';'. The fields are: booth, part, the column-2 amount, two
                        ' fixed 0.00, the column-2 amount again, a fixed 0.00, the four tax
                        ' amounts, columns 8, 9 and 10, and the flag. Fields keep their padding,
                        ' so readers of this string must trim them.
                        strListBoothVendor = strListBoothVendor & strBoothNumber _
                        & ": " & strPartName & ": " & strMaxSpaces & ": " & "0.00" & ": " & "0.00:" _
                        & strMaxSpaces & ":" & "0.00:" & strSalesTax & ":" _
                        & strSecondLevelTax & ":" & strOtherRentalSalesTax & ":" & strOtherRentalSecondTax & ":" _
                        & strMaxSpacesDefault & ":" & StrAvailableSpacesLeft & ":" & StrTotalDW & ":" _
                        & strChk & ";"

                    Next

                    ' Drops the trailing ';' after the last record. At least one record exists in
                    ' this branch, so the length is never zero here.
                    strListBoothVendor = Left(strListBoothVendor, Len(strListBoothVendor) - 1)

                Else

                    ' With no rows the result is this literal message rather than an empty list,
                    ' so callers must test for it before splitting.
                    strListBoothVendor = "No Spaces Available"

                End If
            End If
        Catch ex As Exception
            ' Any failure after the part lookup is reported only as the text "False". This covers
            ' an unparseable date, a formatting error or a database error.
            strListBoothVendor = "False"
        Finally
            objDB = Nothing

        End Try
        Return strListBoothVendor
    End Function
End Class
