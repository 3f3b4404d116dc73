' Builds a text list of booth spaces that can be rented monthly over a requested period. It
' returns "No Spaces Available" when nothing matches, and "False" when the second stage throws.
' The one shared function first turns an optional part description into its id and reads system
' parameters for reservation limits, vacation and week-ending rules. It then expands the selected
' market days into concrete market dates with GetDateRangeForMonth and GetThisMonthMarketDays.
' From those dates it derives charge-column expressions and a week-position number, and hands
' everything to a stored procedure as a single command string. Each returned row is formatted into
' colon-separated fields. One clsDBFunctions instance and one SqlCommand serve every query, and
' CommandText is set again before each GetDataSet call.
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class clsQuickBoothRental

    ''' <summary>
    ''' Takes start and end period strings, pipe-separated day names (strSelectedMarketDays) with
    ''' their codes, a booth number, a part description and a booth exclusion value, and returns the
    ''' formatted list. The outcome is one of three: the list, the literal "No Spaces Available", or
    ''' "False". It is an empty string when the period starts and ends on one day that has no market
    ''' dates. Errors in the part lookup are rethrown, not turned into "False".
    ''' </summary>
    Public Shared Function ListAvailabelBoothsMonthly(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal strSelectedMarketDayCodes As String, ByVal strSelectedMarketDays As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim WeekEndingDay As String
        Dim MonthStartArray(), MonthEndArray() As String
        Dim StartDate As DateTime
        Dim flgLastWeek As Boolean
        ' The same helper and command object are reused for all four queries below, so each query
        ' must set both SQLQuery and CommandText before GetDataSet.
        Dim objclsDBFunctions As New clsDBFunctions
        Dim objDsRentalPeriods As New DataSet
        Dim objDSMkts As New DataSet
        Dim objcmd As New SqlCommand
        Dim sbQuery As New StringBuilder
        ' The seven day flags stay strings of "0" or "1" because they are concatenated straight
        ' into the procedure call as unquoted numeric arguments.
        Dim DayMonCount As String = "0"
        Dim MonDayCount As String = "0"
        Dim TueDayCount As String = "0"
        Dim WedDayCount As String = "0"
        Dim ThuDayCount As String = "0"
        Dim FriDayCount As String = "0"
        Dim SatDayCount As String = "0"
        Dim strlastmonth As String = ""
        Dim strSpace As String = ""
        Dim strPrice As String = ""
        ' Becomes "1" when the system parameters allow vendor vacations; it is passed to the
        ' procedure as a numeric flag.
        Dim strvacationdates As String = "0"
        Dim strBoothNumber As String = ""
        Dim CmbMonth1 As String = ""

        Dim MarketMonths As String
        Dim PreMonth As String = ""
        Dim BookingAvalString As String
        Dim selmonth As String = ""
        Dim completeresult As String = ""

        Dim ComCharge As String = ""
        Dim strComparative As String = ""
        Dim strorderby As String = ""
        Dim AvailChargString As String = ""
        Dim VacChargString As String = ""
        Dim ComForAvailCharge As String = ""
        Dim AutoCheckInVend As String = "0"
        Dim availabelmonths As String = ""


        Try
            ' An empty part description means no part filter. Otherwise the description is looked
            ' up and PartName is overwritten with the matching part id, or with String.Empty when
            ' no row matches. From this point the variable holds an id rather than a description.
            If Not PartName.Equals("") Then
                sbQuery.Clear()
                ' Single quotes in the description are doubled so the text stays one SQL string
                ' literal.
                sbQuery.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = '" & PartName.Replace("'", "''") & "' ")
                objclsDBFunctions.SQLQuery = sbQuery.ToString()
                objcmd.CommandText = sbQuery.ToString()
                objclsDBFunctions.GetDataSet(objDSMkts, objcmd)
                If objDSMkts.Tables(0).Rows.Count > 0 Then
                    PartName = objDSMkts.Tables(0).Rows(0).Item(0).ToString()
                Else
                    PartName = String.Empty
                End If
                objDSMkts.Dispose()
            End If
        Catch objException As Exception
            ' Only the message survives the rethrow, so the caller loses the original exception
            ' type and stack.
            Throw New Exception(objException.Message)
        Finally
            connection.Close()
        End Try

        Try
            sbQuery.Clear()
            ' Reads the system parameter row. Below, only the reservation periods, the vacation
            ' flag, the week-ending day and the seven market-day flags are taken from the first
            ' returned row.
            sbQuery.Append(" Select Sysparms.spm_bln_Sunday As Sunday, Sysparms.spm_bln_Monday As Monday, Sysparms.spm_bln_Tuesday As Tuesday, Sysparms.spm_bln_Wednesday As Wednesday, Sysparms.spm_bln_Thursday As Thursday, Sysparms.spm_bln_Friday As Friday, Sysparms.spm_bln_Saturday As Saturday, ")
            sbQuery.Append(" spm_txt_RentalTypesWR As RentalTypes, spm_num_DefaultRentalType As DefaultRentalType, spm_num_MaxAdvBookingDaysWR As AdvanceBookingDays, spm_num_MaxBookingWeeksWR As AdvanceBookingWeeks, spm_num_MaxBookingMonthsWR As AdvanceBookingMonths, ")
            sbQuery.Append(" spm_num_MaxReservedWeeks As WeeklyReservationPeriod, spm_num_MaxReservedMonths As MonthlyReservationPeriod, ")
            sbQuery.Append(" spm_bln_WeeklyBookingEndDate AS ApplyMonthEndDateForWeekly, spm_bln_MonthlyBookingEndDate AS ApplyMonthEndDateForMonthly, spm_bln_CombMonthBookingEndDate AS ApplyMonthEndDateForCombinedMonthly, ")
            sbQuery.Append(" spm_num_WeekEndDay As WeekEndingDay, spm_bln_AllowVenVacation As AllowVendorVacation, spm_bln_CheckInVendor As AutoVendorCheckInForSameDayBookings, spm_bln_SaveCreditCardInfo As SaveCreditCardDetails, spm_bln_PayBySpace As PayBySpace, ")
            sbQuery.Append(" spm_bln_RentalTaxable AS ApplySalesTax, spm_num_RentalTaxPercentage AS SalesTaxPercentage, spm_bln_RentalSecondTaxable AS ApplySecondLevelTax, spm_num_RentalSecondTaxPercentage AS SecondLevelTaxPercentage, spm_txt_SecondTaxName AS SecondLevelTaxName, spm_bln_ApplyRentalTaxOnSecond AS ApplySalesTaxOnSecondLevelTax, ")
            sbQuery.Append(" spm_bln_OtherRentalTaxable AS ApplyOtherRentalSalesTax, spm_num_OtherRentalTaxPercentage AS OtherRentalSalesTaxPercentage, spm_bln_OtherRentalSecondTaxable AS ApplyOtherRentalSecondLevelTax, spm_num_OtherRentalSecondTaxPercentage AS OtherRentalSecondLevelTaxPercentage, spm_bln_ApplyOtherRentalTaxOnSecond AS ApplyOtherRentalSalesTaxOnSecondLevelTax, spm_num_CloseOutVenId As CloseOutVendorID ")
            sbQuery.Append(" From Sysparms, Sysparms1 ")
            objclsDBFunctions.SQLQuery = sbQuery.ToString()
            objcmd.CommandText = sbQuery.ToString()
            objclsDBFunctions.GetDataSet(objDsRentalPeriods, objcmd)

            If objDsRentalPeriods.Tables(0).Rows.Count > 0 Then
                ' Commas are replaced with spaces before these values are concatenated unquoted
                ' into the procedure call, where a comma would shift every later argument.
                strlastmonth = objDsRentalPeriods.Tables(0).Rows(0).Item("WeeklyReservationPeriod").ToString.Replace(",", " ") 'spm_num_MaxReservedWeeks
                PreMonth = objDsRentalPeriods.Tables(0).Rows(0).Item("MonthlyReservationPeriod").ToString.Replace(",", " ") 'spm_num_MaxReservedMonths
                If objDsRentalPeriods.Tables(0).Rows(0).Item("AllowVendorVacation").ToString.Replace(",", " ") = "True" Then 'spm_bln_AllowVenVacation
                    strvacationdates = "1"
                End If
                ' A stored value of 1 means weeks end on Sunday, and any other value is treated as
                ' Saturday. The choice decides how StartDayCount is numbered further down.
                If objDsRentalPeriods.Tables(0).Rows(0).Item("WeekEndingDay").ToString.Replace(",", " ") = "1" Then
                    WeekEndingDay = "SUNDAY"
                Else
                    WeekEndingDay = "SATURDAY"
                End If

                If objDsRentalPeriods.Tables(0).Rows(0).Item("Monday").ToString.Replace(",", " ") = "True" Then 'spm_bln_monday
                    If selmonth = "" Then
                        selmonth = "MONDAY"
                        completeresult = "2"
                    End If
                Else
                    selmonth += "|MONDAY"
                    completeresult += ",2"
                End If

                ' Each enabled day appends its name to selmonth with a pipe and its number to
                ' completeresult with a comma, numbering Sunday as 1 through Saturday as 7. The
                ' first enabled day starts both lists without a separator.
                If objDsRentalPeriods.Tables(0).Rows(0).Item("Tuesday").ToString.Replace(",", " ") = "True" Then 'spm_bln_tuesday
                    If selmonth = "" Then
                        selmonth = "TUESDAY"
                        completeresult = "3"
                    Else
                        selmonth += "|TUESDAY"
                        completeresult += ",3"
                    End If
                End If
                If objDsRentalPeriods.Tables(0).Rows(0).Item("Wednesday").ToString.Replace(",", " ") = "True" Then 'spm_bln_wednesday
                    If selmonth = "" Then
                        selmonth = "WEDNESDAY"
                        completeresult = "4"
                    Else
                        selmonth += "|WEDNESDAY"
                        completeresult += ",4"
                    End If
                End If
                If objDsRentalPeriods.Tables(0).Rows(0).Item("Thursday").ToString.Replace(",", " ") = "True" Then 'spm_bln_thursday
                    If selmonth = "" Then
                        selmonth = "THURSDAY"
                        completeresult = "5"
                    Else
                        selmonth += "|THURSDAY"
                        completeresult += ",5"
                    End If
                End If
                If objDsRentalPeriods.Tables(0).Rows(0).Item("Friday").ToString.Replace(",", " ") = "True" Then 'spm_bln_friday
                    If selmonth = "" Then
                        selmonth = "FRIDAY"
                        completeresult = "6"
                    Else
                        selmonth += "|FRIDAY"
                        completeresult += ",6"
                    End If
                End If
                If objDsRentalPeriods.Tables(0).Rows(0).Item("Saturday").ToString.Replace(",", " ") = "True" Then 'spm_bln_saturday
                    If selmonth = "" Then
                        selmonth = "SATURDAY"
                        completeresult = "7"
                    Else
                        selmonth += "|SATURDAY"
                        completeresult += ",7"
                    End If
                End If
                If objDsRentalPeriods.Tables(0).Rows(0).Item("Sunday").ToString.Replace(",", " ") = "True" Then 'spm_bln_sunday
                    If selmonth = "" Then
                        selmonth = "SUNDAY"
                        completeresult = "1"
                    Else
                        selmonth += "|SUNDAY"
                        completeresult += ",1"
                    End If
                End If

            End If




            ' Day names are compared in upper case, so the input's letter case does not matter,
            ' and unrecognised names set no flag. Each flag is set by the day listed in the
            ' branch, not by its name: MONDAY sets DayMonCount, TUESDAY sets MonDayCount and so
            ' on, until SUNDAY sets SatDayCount. For example "Tuesday|Saturday" sets MonDayCount
            ' and FriDayCount to "1".
            Dim testing() As String = strSelectedMarketDays.ToString.Split("|")
            Dim testingId As String = strSelectedMarketDayCodes
            For k = 0 To testing.Length - 1
                If testing(k).ToString.ToUpper = "MONDAY" Then
                    DayMonCount = "1"

                ElseIf testing(k).ToString.ToUpper = "TUESDAY" Then
                    MonDayCount = "1"
                ElseIf testing(k).ToString.ToUpper = "WEDNESDAY" Then
                    TueDayCount = "1"
                ElseIf testing(k).ToString.ToUpper = "THURSDAY" Then
                    WedDayCount = "1"
                ElseIf testing(k).ToString.ToUpper = "FRIDAY" Then
                    ThuDayCount = "1"
                ElseIf testing(k).ToString.ToUpper = "SATURDAY" Then
                    FriDayCount = "1"
                ElseIf testing(k).ToString.ToUpper = "SUNDAY" Then
                    SatDayCount = "1"
                End If
            Next

            'GET the monthly end date criteria
            sbQuery.Clear()
            ' The monthly end-date rule is read in its own query. When the table has no rows,
            ' bApplyEndDateForMonthly keeps its default of False.
            sbQuery.Append("select spm_bln_MonthlyBookingEndDate FROM SysParms")
            objclsDBFunctions.SQLQuery = sbQuery.ToString
            objcmd.CommandText = sbQuery.ToString()
            Dim objdsGetEndDateTypeforMonth As New DataSet
            Dim bApplyEndDateForMonthly As Boolean
            objclsDBFunctions.GetDataSet(objdsGetEndDateTypeforMonth, objcmd)
            If objdsGetEndDateTypeforMonth.Tables(0).Rows.Count > 0 Then
                ' The column value is converted implicitly to Boolean, so a database null here
                ' throws and the function ends with "False".
                bApplyEndDateForMonthly = objdsGetEndDateTypeforMonth.Tables(0).Rows(0).Item(0)
            End If

            ' GetDateRangeForMonth returns the resolved start and end joined by "$". The start is
            ' also passed round-tripped through CDate and CStr. The two halves replace the
            ' caller's period strings, so every later date comes from this result.
            MarketMonths = GetDateRangeForMonth(testingId, bApplyEndDateForMonthly, CStr(CDate(cboRentalStartPeriod)), cboRentalStartPeriod, cboRentalEndPeriod)
            ' If the result has no "$", IndexOf gives -1 and Substring throws, which the Catch
            ' below turns into "False".
            cboRentalStartPeriod = MarketMonths.Substring(0, MarketMonths.IndexOf("$"))
            cboRentalEndPeriod = MarketMonths.Substring(MarketMonths.IndexOf("$") + 1)

            ' Only the text before the first hyphen of each period string is used as a date. A
            ' string with no hyphen is used whole.
            MonthStartArray = cboRentalStartPeriod.ToString().Split("-")

            MonthEndArray = cboRentalEndPeriod.ToString().Split("-")
            Dim ThisMonthDays As String
            ' When the period starts and ends on the same day, that day is checked for market
            ' dates. If it has none, flgLastWeek skips all later work and the function returns the
            ' initial empty string. When the days differ, flgLastWeek keeps its default of False.
            If Convert.ToDateTime(MonthStartArray(0).ToString()) = Convert.ToDateTime(MonthEndArray(0).ToString()) Then
                StartDate = Convert.ToDateTime(MonthStartArray(0).ToString())
                ThisMonthDays = GetThisMonthMarketDays(StartDate, StartDate, strSelectedMarketDays)
                If ThisMonthDays = "" Then
                    flgLastWeek = True
                Else
                    flgLastWeek = False
                End If
            End If

            If Not flgLastWeek Then
                Dim strDays As String = ""
                Dim StartDayCount As String = "0"
                Dim strNewDate As String
                Dim CountSelectQuery As String = ""
                Dim AllMarketDates() As String
                Dim dtrWEStartDAte As Date = Convert.ToDateTime(MonthStartArray.GetValue(0).ToString())
                Dim dtrWEEndDate As Date = Convert.ToDateTime(MonthEndArray.GetValue(0).ToString())
                ' Steps through the period a week at a time and joins each week's dates with
                ' commas. A week with no market dates adds nothing to the list.
                While dtrWEStartDAte <= dtrWEEndDate
                    strNewDate = GetThisMonthMarketDays(dtrWEStartDAte, dtrWEEndDate, strSelectedMarketDays)
                    If strNewDate <> "" Then
                        If strDays = "" Then
                            strDays = strNewDate
                        Else
                            strDays = strDays & "," & strNewDate
                        End If
                    End If

                    ' Advancing by seven days visits each week start up to and including the end
                    ' date. For example a start on the 1st and an end on the 28th gives calls for
                    ' the 1st, 8th, 15th and 22nd.
                    dtrWEStartDAte = dtrWEStartDAte.AddDays(7)
                End While

                Dim AllMarketDatesValue As String = ""
                Dim AllSunDates As String = "0", AllMonDates As String = "0", AllTueDates As String = "0", AllWedDates As String = "0", AllThuDates As String = "0", AllFriDates As String = "0", AllSatDates As String = "0"
                Dim orderby As String = ""
                Dim ordebyval As String = ""
                ' If no week produced a date, strDays is empty and Split returns one empty
                ' element. CDate on it throws, so the function returns "False" rather than "No
                ' Spaces Available".
                AllMarketDates = strDays.Split(",")
                For i As Integer = 0 To AllMarketDates.Length - 1
                    If AllMarketDatesValue = "" Then
                        AllMarketDatesValue = "'" & AllMarketDates.GetValue(i).ToString().Trim() & "'"
                        ' Charge column names combine the abbreviated month and weekday from the
                        ' current culture's formats. For example a Friday in March gives
                        ' mrc_cur_MarFriCharge. orderby becomes a "+" sum of these names and is
                        ' passed to the procedure as one quoted string.
                        orderby = "mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                    Else
                        AllMarketDatesValue += ",'" & AllMarketDates.GetValue(i).ToString().Trim() & "'"
                        If orderby = "" Then
                            orderby = orderby & "+mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                        Else
                            Dim sCheckOrderBy = orderby
                            ordebyval = "mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                            ' The Contains check adds each month and weekday column to orderby
                            ' only once. Four Fridays in March therefore contribute a single
                            ' mrc_cur_MarFriCharge.
                            If Not sCheckOrderBy.Contains(ordebyval) Then
                                orderby = orderby & "+mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                            End If
                        End If
                    End If

                    ' Every market date is also sorted into a per-weekday accumulator that starts
                    ' at "0". Its duplicate check is keyed on the month prefix within that
                    ' weekday, so each month is added once per weekday. These branches match only
                    ' when the "ddd" format yields three-letter English abbreviations.
                    If CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd").ToUpper.Equals("SUN") Then
                        If Not AllSunDates.Contains("mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM")) Then
                            AllSunDates = AllSunDates & "+mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                        End If
                    ElseIf CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd").ToUpper.Equals("MON") Then
                        If Not AllMonDates.Contains("mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM")) Then
                            AllMonDates = AllMonDates & "+mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                        End If
                    ElseIf CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd").ToUpper.Equals("TUE") Then
                        If Not AllTueDates.Contains("mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM")) Then
                            AllTueDates = AllTueDates & "+mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                        End If
                    ElseIf CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd").ToUpper.Equals("WED") Then
                        If Not AllWedDates.Contains("mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM")) Then
                            AllWedDates = AllWedDates & "+mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                        End If
                    ElseIf CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd").ToUpper.Equals("THU") Then
                        If Not AllThuDates.Contains("mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM")) Then
                            AllThuDates = AllThuDates & "+mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                        End If
                    ElseIf CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd").ToUpper.Equals("FRI") Then
                        If Not AllFriDates.Contains("mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM")) Then
                            AllFriDates = AllFriDates & "+mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge"
                        End If
                    ElseIf CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd").ToUpper.Equals("SAT") Then
                        If Not AllSatDates.Contains("mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM")) Then
                            ' Saturday terms alone are wrapped in parentheses. Saturdays in March
                            ' and April, for example, give
                            ' "0+(mrc_cur_MarSatCharge)+(mrc_cur_AprSatCharge)".
                            AllSatDates = AllSatDates & "+(mrc_cur_" + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("MMM") + CDate(AllMarketDates.GetValue(i).ToString().Trim()).ToString("ddd") + "Charge)"
                        End If
                    End If
                Next
                ' Produces seven aliased select expressions for the procedure. A weekday with no
                ' market dates contributes "0 as" its alias, so all seven aliases are always
                ' present.
                CountSelectQuery = AllSunDates + " as SunCharge, " + AllMonDates + " as MonCharge, " + AllTueDates + " as TueCharge, " + AllWedDates + " as WedCharge, " + AllThuDates + " as ThuCharge, " + AllFriDates + " as FriCharge, " + AllSatDates + " as SatCharge"
                ' First and last refer to the order the weekly loop produced, not to a sort.
                Dim MarketOrderFirstDate As DateTime = Convert.ToDateTime(AllMarketDates.GetValue(0).ToString())
                Dim MarketOrderLastDate As DateTime = Convert.ToDateTime(AllMarketDates.GetValue(AllMarketDates.Length - 1).ToString())
                ' StartDayCount is the position of the first market date's weekday within a week
                ' that ends on WeekEndingDay. With a Saturday end, Sunday is 1 and Saturday is 7.
                ' With a Sunday end, Monday is 1 and Sunday is 7. For example a first date on a
                ' Wednesday with weeks ending Sunday gives 3. DayOfWeek names are fixed enum
                ' names, so one branch always matches.
                If MarketOrderFirstDate.DayOfWeek.ToString.ToUpper = "MONDAY" Then
                    If WeekEndingDay = "SUNDAY" Then
                        StartDayCount = "1"
                    ElseIf WeekEndingDay = "SATURDAY" Then
                        StartDayCount = "2"
                    End If
                ElseIf MarketOrderFirstDate.DayOfWeek.ToString.ToUpper = "TUESDAY" Then
                    If WeekEndingDay = "SUNDAY" Then
                        StartDayCount = "2"
                    ElseIf WeekEndingDay = "SATURDAY" Then
                        StartDayCount = "3"
                    End If
                ElseIf MarketOrderFirstDate.DayOfWeek.ToString.ToUpper = "WEDNESDAY" Then
                    If WeekEndingDay = "SUNDAY" Then
                        StartDayCount = "3"
                    ElseIf WeekEndingDay = "SATURDAY" Then
                        StartDayCount = "4"
                    End If
                ElseIf MarketOrderFirstDate.DayOfWeek.ToString.ToUpper = "THURSDAY" Then
                    If WeekEndingDay = "SUNDAY" Then
                        StartDayCount = "4"
                    ElseIf WeekEndingDay = "SATURDAY" Then
                        StartDayCount = "5"
                    End If
                ElseIf MarketOrderFirstDate.DayOfWeek.ToString.ToUpper = "FRIDAY" Then
                    If WeekEndingDay = "SUNDAY" Then
                        StartDayCount = "5"
                    ElseIf WeekEndingDay = "SATURDAY" Then
                        StartDayCount = "6"
                    End If
                ElseIf MarketOrderFirstDate.DayOfWeek.ToString.ToUpper = "SATURDAY" Then
                    If WeekEndingDay = "SUNDAY" Then
                        StartDayCount = "6"
                    ElseIf WeekEndingDay = "SATURDAY" Then
                        StartDayCount = "7"
                    End If
                ElseIf MarketOrderFirstDate.DayOfWeek.ToString.ToUpper = "SUNDAY" Then
                    If WeekEndingDay = "SUNDAY" Then
                        StartDayCount = "7"
                    ElseIf WeekEndingDay = "SATURDAY" Then
                        StartDayCount = "1"
                    End If
                End If


                Dim strSelectDates As String = ""
                Dim strTotDates As String = ""
                Dim strTotalRows As String = ""
                Dim dtFrom As String = ""
                Dim dtTo As String = ""
                Dim arrDates As String = ""
                Dim arrDatesLast As String = ""
                Dim strStartDate As String = ""
                Dim strEndDate As String = ""
                Dim MonthStart As String = ""
                strSelectDates = strDays
                strTotDates = AllMarketDatesValue
                ' The number of market dates goes to the procedure unquoted, alongside the quoted
                ' comma-separated list of the same dates in strTotDates.
                strTotalRows = AllMarketDates.Length.ToString
                ' The quotes added here become part of the argument values: they are doubled when
                ' the call string is built, so the procedure receives them as text.
                dtFrom = "'" & MonthStartArray.GetValue(0).ToString().Trim & "'"
                dtTo = "'" & MonthEndArray.GetValue(0).ToString().Trim & "'"

                arrDates = "'" & AllMarketDates.GetValue(0).ToString().Trim & "'"
                arrDatesLast = "'" & AllMarketDates.GetValue(AllMarketDates.Length - 1).ToString().Trim & "'"

                ' Builds a quoted six-character year-month key from the first market date, such as
                ' the four-digit year followed by 03 for March. The line below does the same for
                ' the last date.
                strStartDate = "'" & Convert.ToDateTime(AllMarketDates.GetValue(0).ToString()).ToString("yyyy") & Convert.ToDateTime(AllMarketDates.GetValue(0).ToString()).ToString("MM") & "'"
                strEndDate = "'" & Convert.ToDateTime(AllMarketDates.GetValue(AllMarketDates.Length - 1).ToString()).ToString("yyyy") & Convert.ToDateTime(AllMarketDates.GetValue(AllMarketDates.Length - 1).ToString()).ToString("MM") & "'"
                MonthStart = StartDayCount
                ' An empty exclusion value becomes two quote characters. After the doubling below,
                ' the procedure receives that two-character text instead of an empty string.
                If BoothNotIn = "" Then
                    BoothNotIn = "''"
                End If
                BookingAvalString = ""
                ' The procedure takes its arguments by position, so their order here must match
                ' its parameter list. The text arguments are wrapped in quotes with inner quotes
                ' doubled. The counts, reservation periods, StartDayCount, vacation flag and the
                ' seven day flags are placed unquoted. orderby, PartName and CountSelectQuery are
                ' inserted as they are.
                BookingAvalString = "SPR_MR_GetAvailableBoothsMonthly '" + arrDates.Replace("'", "''").Trim + "','" + arrDatesLast.Replace("'", "''").Trim + "','" + dtFrom.Replace("'", "''") + "','" + dtTo.Replace("'", "''") + "','" + strStartDate.Replace("'", "''").Trim + "','" + strEndDate.Replace("'", "''").Trim + "','" + strTotDates.Replace("'", "''") + "'," + strTotalRows + ",'" + strSelectedMarketDayCodes.Replace("'", "''") + "','" + orderby + "'," + strlastmonth + "," + PreMonth + "," + MonthStart + "," + strvacationdates + "," + DayMonCount + "," + MonDayCount + "," + TueDayCount + "," + WedDayCount + "," + ThuDayCount + "," + FriDayCount + "," + SatDayCount + ",'" + BoothNumber.Replace("'", "''") + "','" + PartName + "','" + BoothNotIn.Replace("'", "''") + "','" + CountSelectQuery + "'"
                objclsDBFunctions.SQLQuery = BookingAvalString.ToString()
                objcmd.CommandText = BookingAvalString.ToString()
                objclsDBFunctions.GetDataSet(objDSMkts, objcmd)

                ' Each row is expected to hold the booth number in column 0, the space text in
                ' column 1 and the price in column 2. Columns 4 to 10 hold charges and column 11
                ' holds the auto check-in flag; column 3 is not read.
                If objDSMkts.Tables(0).Rows.Count > 0 Then
                    For i As Integer = 0 To objDSMkts.Tables(0).Rows.Count - 1
                        ' The booth number is padded with spaces to at least seven characters. The
                        ' space text below is cut to 15 characters and padded to at least ten.
                        strBoothNumber = objDSMkts.Tables(0).Rows(i).Item(0).ToString() & Space(Math.Max(0, 7 - Len(objDSMkts.Tables(0).Rows(i).Item(0).ToString)))
                        strSpace = Left(objDSMkts.Tables(0).Rows(i).Item(1).ToString(), 15) & Space(Math.Max(0, 10 - Len(Left(objDSMkts.Tables(0).Rows(i).Item(1).ToString(), 15))))
                        ' The price is right-aligned by prefixing spaces up to ten characters and
                        ' formatted as currency with two decimals. Negative values are shown in
                        ' parentheses, digits are grouped, and the current culture's currency
                        ' symbol is used.
                        strPrice = Space(10 - Len(objDSMkts.Tables(0).Rows(i).Item(2).ToString)) & FormatCurrency(objDSMkts.Tables(0).Rows(i).Item(2).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        CmbMonth1 = FormatCurrency(objDSMkts.Tables(0).Rows(i).Item(4).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        ComCharge = FormatCurrency(objDSMkts.Tables(0).Rows(i).Item(5).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        ComForAvailCharge = FormatCurrency(objDSMkts.Tables(0).Rows(i).Item(6).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        strComparative = FormatCurrency(objDSMkts.Tables(0).Rows(i).Item(7).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        AvailChargString = FormatCurrency(objDSMkts.Tables(0).Rows(i).Item(8).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        VacChargString = FormatCurrency(objDSMkts.Tables(0).Rows(i).Item(9).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        strorderby = FormatCurrency(objDSMkts.Tables(0).Rows(i).Item(10).ToString, 2, TriState.UseDefault, TriState.True, TriState.True)
                        If Not String.IsNullOrEmpty(objDSMkts.Tables(0).Rows(i).Item(11).ToString) Then
                            ' Only a value reading "TRUE" in any letter case yields "1". Other
                            ' non-empty values and empty values both yield "0".
                            AutoCheckInVend = IIf(objDSMkts.Tables(0).Rows(i).Item(11).ToString.ToUpper.Equals("TRUE"), "1", "0")
                        Else
                            AutoCheckInVend = "0"
                        End If
                        ' Each booth becomes one record of colon-separated fields: booth, space,
                        ' price, two fixed "0.00" values, the price again, another "0.00", the
                        ' seven formatted charges and the check-in flag. Records end with ";".
                        availabelmonths = availabelmonths & strBoothNumber & ": " & strSpace & ": " & strPrice & ": 0.00: 0.00:" & strPrice & ":0.00:" & CmbMonth1 & ":" & ComCharge & ":" & ComForAvailCharge & ":" & strComparative & ":" & AvailChargString & ":" & VacChargString & ":" & strorderby & ":" & AutoCheckInVend & ";"
                    Next i
                    ' Drops the final ";" so records are separated, not terminated, by semicolons.
                    availabelmonths = Left(availabelmonths, Len(availabelmonths) - 1)
                Else
                    availabelmonths = "No Spaces Available"
                End If
            End If
        Catch ex As Exception
            ' Any failure in the lookup, date or formatting steps collapses to the literal "False"
            ' and the exception message is discarded, so callers must test for this value before
            ' parsing.
            availabelmonths = "False"
        Finally
            objclsDBFunctions = Nothing
        End Try
        Return availabelmonths
    End Function

End Class
