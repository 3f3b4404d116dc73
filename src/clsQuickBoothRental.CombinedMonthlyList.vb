' Finds the booths that can be rented for a combined-monthly period and returns them as one
' delimited text list. The shared method first turns a cancelled booth's part description into its
' part id, then reads the system parameters for reservation periods, vendor vacation and the
' week-ending day. It swaps the requested range for the one GetDateRangeForMonth returns and
' collects that range's market dates week by week through GetThisMonthMarketDays. From those dates
' it derives month charge columns and the first market day's position in the week, then calls
' SPR_MR_GetAvailableBoothsCombinedMonthly and formats each returned row into a colon-separated
' record.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Text

Partial Public Class clsQuickBoothRental


    ''' <summary>
    ''' Returns semicolon-joined booth records, "No Spaces Available" when the procedure finds no
    ''' rows, "False" when any step after the part lookup throws, or an empty string when the
    ''' single-date range has no market day. strSelectedMarketDays is a pipe-separated list of day
    ''' names. Only the text before the first "-" of each period is read as a date.
    ''' </summary>
    Public Shared Function ListAvailabelBoothsCMonthly(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal strSelectedMarketDayCodes As String, ByVal strSelectedMarketDays As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        ' Per-day flags, passed to the procedure as numbers: "1" when that day is among the
        ' selected market days, otherwise "0". WeekBook is the Monday flag.
        Dim WeekBook As String = "0"
        Dim Advancebooktuesday As String = "0"
        Dim Advancebookwed As String = "0"
        Dim Advancebookthur As String = "0"
        Dim Advancebookfri As String = "0"
        Dim Advancebooksat As String = "0"
        Dim AdvancebookSunday As String = "0"
        ' Becomes "1" only when the AllowVendorVacation parameter is True.
        Dim VenueBoothSt As String = "0"
        Dim s2 As String = ""
        Dim Builder As New StringBuilder
        Dim clsDB As New clsDBFunctions
        Dim ds1 As New DataSet()
        Dim ds2 As New DataSet()
        Dim ds3 As New DataSet()
        Dim cmd As New SqlCommand
        Dim EventYear As String = ""
        Dim EventToYear As String = ""
        Dim WeekendRental As String = ""
        Dim availableRoom As String = ""
        Dim NewBooth As String = ""
        Dim BoothSz As String = ""
        Dim MarketPrice As String = ""
        Dim dayprice As String = ""
        Dim Monthlyprice As String = ""
        Dim Charge6 As String = ""
        Dim Charge7 As String = ""
        Dim Charge8 As String = ""
        Dim Charge9 As String = ""
        Dim Charge10 As String = ""
        ' Reset on every row, so one booth's availability never carries over to the next.
        Dim AvailableFlag As String = "0"
        Dim PartBuilder As New StringBuilder
        Dim str(), endstr() As String
        Dim WeekendofEvent As Boolean
        Dim weekEndday As String
        Dim ApplyEndofDayForCombined As Boolean
        Dim thisdate As DateTime
        Dim ThisMonthMarketDays As String
        Dim strMarketDayCodes As String
        Dim StartMonthDate As String
        Dim ss1 As String

        '******* Cancelled Booth Partname sending To Get the PartID
        Try
            ' An empty PartName skips the lookup and reaches the procedure as an empty value.
            If Not PartName.Equals("") Then
                PartBuilder.Clear()
                ' Quotes in the description are doubled so the value stays inside the SQL literal.
                PartBuilder.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = '" & PartName.Replace("'", "''") & "' ")
                clsDB.SQLQuery = PartBuilder.ToString
                cmd.CommandText = PartBuilder.ToString

                clsDB.GetDataSet(ds2, cmd)

                ' After this, PartName holds the first matching part id, or an empty string when
                ' no part has that description.
                If ds2.Tables(0).Rows.Count > 0 Then
                    PartName = ds2.Tables(0).Rows(0)(0).ToString
                Else
                    PartName = String.Empty
                End If

                ds2.Dispose()
            End If

        Catch ex As Exception
            ' Failures here reach the caller as a new exception with the same message, unlike the
            ' main block below, which returns "False".
            Throw New Exception(ex.Message)
        Finally
            ' Runs even when PartName was empty and no query was made.
            connection.Close()
        End Try

        Try
            Builder.Clear()
            ' Reads every day flag and the booking, tax and vendor settings, but only the
            ' reservation periods, vendor vacation, week-ending day and day flags are used below.
            Builder.Append(" Select Sysparms.spm_bln_Sunday As Sunday, Sysparms.spm_bln_Monday As Monday, Sysparms.spm_bln_Tuesday As Tuesday, Sysparms.spm_bln_Wednesday As Wednesday, Sysparms.spm_bln_Thursday As Thursday, Sysparms.spm_bln_Friday As Friday, Sysparms.spm_bln_Saturday As Saturday, ")
            Builder.Append(" spm_txt_RentalTypesWR As RentalTypes, spm_num_DefaultRentalType As DefaultRentalType, spm_num_MaxAdvBookingDaysWR As AdvanceBookingDays, spm_num_MaxBookingWeeksWR As AdvanceBookingWeeks, spm_num_MaxBookingMonthsWR As AdvanceBookingMonths, ")
            Builder.Append(" spm_num_MaxReservedWeeks As WeeklyReservationPeriod, spm_num_MaxReservedMonths As MonthlyReservationPeriod, ")
            Builder.Append(" spm_bln_WeeklyBookingEndDate AS ApplyMonthEndDateForWeekly, spm_bln_MonthlyBookingEndDate AS ApplyMonthEndDateForMonthly, spm_bln_CombMonthBookingEndDate AS ApplyMonthEndDateForCombinedMonthly, ")
            Builder.Append(" spm_num_WeekEndDay As WeekEndingDay, spm_bln_AllowVenVacation As AllowVendorVacation, spm_bln_CheckInVendor As AutoVendorCheckInForSameDayBookings, spm_bln_SaveCreditCardInfo As SaveCreditCardDetails, spm_bln_PayBySpace As PayBySpace, ")
            Builder.Append(" spm_bln_RentalTaxable AS ApplySalesTax, spm_num_RentalTaxPercentage AS SalesTaxPercentage, spm_bln_RentalSecondTaxable AS ApplySecondLevelTax, spm_num_RentalSecondTaxPercentage AS SecondLevelTaxPercentage, spm_txt_SecondTaxName AS SecondLevelTaxName, spm_bln_ApplyRentalTaxOnSecond AS ApplySalesTaxOnSecondLevelTax, ")
            Builder.Append(" spm_bln_OtherRentalTaxable AS ApplyOtherRentalSalesTax, spm_num_OtherRentalTaxPercentage AS OtherRentalSalesTaxPercentage, spm_bln_OtherRentalSecondTaxable AS ApplyOtherRentalSecondLevelTax, spm_num_OtherRentalSecondTaxPercentage AS OtherRentalSecondLevelTaxPercentage, spm_bln_ApplyOtherRentalTaxOnSecond AS ApplyOtherRentalSalesTaxOnSecondLevelTax, spm_num_CloseOutVenId As CloseOutVendorID ")
            ' Sysparms and Sysparms1 are cross-joined, so the first row pairs the first row of
            ' each table.
            Builder.Append(" From Sysparms, Sysparms1 ")
            clsDB.SQLQuery = Builder.ToString
            cmd.CommandText = Builder.ToString

            clsDB.GetDataSet(ds1, cmd)

            If ds1.Tables(0).Rows.Count > 0 Then
                ' Both periods are later put into the procedure call unquoted, so they must read
                ' as numbers; commas are replaced with spaces first.
                EventYear = ds1.Tables(0).Rows(0)("WeeklyReservationPeriod").ToString.Replace(",", " ") ' ReservationperiodWeekly
                EventToYear = ds1.Tables(0).Rows(0)("MonthlyReservationPeriod").ToString.Replace(",", " ") ' MonthlyReservationPeriod
                ' The flag is compared as text, so it must read exactly "True".
                If ds1.Tables(0).Rows(0)("AllowVendorVacation").ToString.Replace(",", " ") = "True" Then
                    VenueBoothSt = "1"
                End If
                ' A WeekEndingDay of 1 means weeks end on Sunday; any other value means Saturday.
                ' With no parameter row, weekEndday stays Nothing and the week-position flag below
                ' stays "0".
                If ds1.Tables(0).Rows(0)("WeekEndingDay").ToString.Replace(",", " ") = "1" Then
                    weekEndday = "SUNDAY"
                Else
                    weekEndday = "SATURDAY"
                End If
                If ds1.Tables(0).Rows(0)("Monday").ToString.Replace(",", " ") = "True" Then
                    If WeekendRental = "" Then
                        WeekendRental = "MONDAY"
                        s2 = "2"
                    End If
                Else
                    WeekendRental += "|MONDAY"
                    s2 += ",2"
                End If

                ' From Tuesday on, each day flagged True is appended to WeekendRental as a
                ' pipe-separated name and to s2 as its day code, Sunday being 1 and Saturday 7.
                If ds1.Tables(0).Rows(0)("Tuesday").ToString.Replace(",", " ") = "True" Then
                    If WeekendRental = "" Then
                        WeekendRental = "TUESDAY"
                        s2 = "3"
                    Else
                        WeekendRental += "|TUESDAY"
                        s2 += ",3"
                    End If
                End If
                If ds1.Tables(0).Rows(0)("Wednesday").ToString.Replace(",", " ") = "True" Then
                    If WeekendRental = "" Then
                        WeekendRental = "WEDNESDAY"
                        s2 = "4"
                    Else
                        WeekendRental += "|WEDNESDAY"
                        s2 += ",4"
                    End If
                End If

                If ds1.Tables(0).Rows(0)("Thursday").ToString.Replace(",", " ") = "True" Then
                    If WeekendRental = "" Then
                        WeekendRental = "THURSDAY"
                        s2 = "5"
                    Else

                        WeekendRental += "|THURSDAY"
                        s2 += ",5"
                    End If
                End If

                If ds1.Tables(0).Rows(0)("Friday").ToString.Replace(",", " ") = "True" Then
                    If WeekendRental = "" Then
                        WeekendRental = "FRIDAY"
                        s2 = "6"
                    Else
                        WeekendRental += "|FRIDAY"
                        s2 += ",6"
                    End If
                End If

                If ds1.Tables(0).Rows(0)("Saturday").ToString.Replace(",", " ") = "True" Then
                    If WeekendRental = "" Then
                        WeekendRental = "SATURDAY"
                        s2 = "7"
                    Else
                        WeekendRental += "|SATURDAY"
                        s2 += ",7"
                    End If
                End If

                If ds1.Tables(0).Rows(0)("Sunday").ToString.Replace(",", " ") = "True" Then
                    If WeekendRental = "" Then
                        WeekendRental = "SUNDAY"
                        s2 = "1"
                    Else
                        WeekendRental += "|SUNDAY"
                        s2 += ",1"
                    End If
                End If
            End If


            ' str is reused here for the selected day names and later for the split start period.
            str = strSelectedMarketDays.ToString.Split("|")
            strMarketDayCodes = strSelectedMarketDayCodes

            Dim k As Integer

            ' Names are matched case-insensitively; unknown names set no flag, and a repeated name
            ' just sets the same flag again.
            For k = 0 To str.Length() - 1
                If str(k).ToString.ToUpper = "MONDAY" Then
                    WeekBook = "1"
                ElseIf str(k).ToString.ToUpper = "TUESDAY" Then
                    Advancebooktuesday = "1"
                ElseIf str(k).ToString.ToUpper = "WEDNESDAY" Then
                    Advancebookwed = "1"
                ElseIf str(k).ToString.ToUpper = "THURSDAY" Then
                    Advancebookthur = "1"
                ElseIf str(k).ToString.ToUpper = "FRIDAY" Then
                    Advancebookfri = "1"
                ElseIf str(k).ToString.ToUpper = "SATURDAY" Then
                    Advancebooksat = "1"
                ElseIf str(k).ToString.ToUpper = "SUNDAY" Then
                    AdvancebookSunday = "1"
                End If
            Next k

            Builder.Clear()
            ' A separate read of the combined-monthly end-date setting, which decides how
            ' GetDateRangeForMonth builds the range.
            Builder.Append("select spm_bln_CombMonthBookingEndDate FROM SysParms")
            clsDB.SQLQuery = Builder.ToString
            cmd.CommandText = Builder.ToString
            clsDB.GetDataSet(ds3, cmd)
            If ds3.Tables(0).Rows.Count > 0 Then
                ' The value is converted implicitly to Boolean; a NULL throws and the outer Catch
                ' returns "False". With no row the setting stays False.
                ApplyEndofDayForCombined = ds3.Tables(0).Rows(0)(0)
            End If

            ' The result must have the form start$end; without a "$", IndexOf returns -1,
            ' Substring throws, and the function returns "False".
            StartMonthDate = GetDateRangeForMonth(strMarketDayCodes, ApplyEndofDayForCombined, CDate(cboRentalStartPeriod), cboRentalStartPeriod, cboRentalEndPeriod)
            cboRentalStartPeriod = StartMonthDate.Substring(0, StartMonthDate.IndexOf("$"))
            cboRentalEndPeriod = StartMonthDate.Substring(StartMonthDate.IndexOf("$") + 1)

            ' Only element 0 of each split is read as a date, so any text after a "-" is ignored.
            str = cboRentalStartPeriod.ToString.Split("-")
            endstr = cboRentalEndPeriod.ToString.Split("-")

            ' When the range is one day, it counts as having no event if that day has no selected
            ' market day; with two distinct dates WeekendofEvent keeps its default False.
            If Convert.ToDateTime(str(0).ToString) = Convert.ToDateTime(endstr(0).ToString) Then
                thisdate = Convert.ToDateTime(str(0).ToString)
                ThisMonthMarketDays = GetThisMonthMarketDays(thisdate, thisdate, strSelectedMarketDays)
                ' In that case the whole lookup is skipped and the function returns availableRoom
                ' still empty.
                If ThisMonthMarketDays = "" Then
                    WeekendofEvent = True
                Else
                    WeekendofEvent = False
                End If

            End If

            ' The section below does the procedure call and the formatting of its rows.
            If WeekendofEvent = False Then
                Dim tempFromDate As String
                tempFromDate = ""
                Dim MondayRentalFlag As String
                MondayRentalFlag = "0"
                Dim weekstartDate As DateTime
                Dim weekEnddate1 As DateTime
                weekstartDate = Convert.ToDateTime(str.GetValue(0).ToString)
                weekEnddate1 = Convert.ToDateTime(endstr.GetValue(0).ToString)

                ' Steps in whole weeks from the range start. Each call covers from the current
                ' step to the fixed range end, and the results are joined with commas into one
                ' date list.
                While weekstartDate <= weekEnddate1

                    If tempFromDate = "" Then
                        ' An empty result from any call leaves an empty entry in the list, and
                        ' CDate on that entry later throws, giving "False".
                        tempFromDate = GetThisMonthMarketDays(weekstartDate, weekEnddate1, strSelectedMarketDays)
                    Else
                        tempFromDate = tempFromDate + "," + GetThisMonthMarketDays(weekstartDate, weekEnddate1, strSelectedMarketDays)
                    End If
                    weekstartDate = weekstartDate.AddDays(7)
                End While

                Dim SqlStr As String
                Dim strarray() As String
                Dim CMColunName As String
                Dim CMMonthCharges As String
                Dim JanMonth, FebMonth, MarMonth, AprMonth, MayMonth, JunMonth As String
                Dim JulMonth, AugMonth, SepMonth, OctMonth, NovMonth, DecMonth As String
                SqlStr = ""
                ' strarray holds the market dates in the order they were gathered; its first and
                ' last entries become the first and last market dates sent to the procedure.
                strarray = tempFromDate.Split(",")
                CMColunName = ""
                CMMonthCharges = ""
                JanMonth = "0"
                FebMonth = "0"
                MarMonth = "0"
                AprMonth = "0"
                MayMonth = "0"
                JunMonth = "0"
                JulMonth = "0"
                AugMonth = "0"
                SepMonth = "0"
                OctMonth = "0"
                NovMonth = "0"
                DecMonth = "0"
                Dim advancebooking As Integer
                ' One pass builds three values: the quoted date list (SqlStr), the distinct month
                ' charge columns summed with "+" (CMColunName), and one column name per calendar
                ' month for the charge select list.
                For advancebooking = 0 To strarray.Length() - 1

                    If SqlStr = "" Then
                        SqlStr = "'" & strarray.GetValue(advancebooking).ToString.Trim() & "'"
                        ' For example, market dates in March and April give CMColunName
                        ' "cmc_cur_MarCharge+cmc_cur_AprCharge". "MMM" follows the current
                        ' culture, so the column names assume English month abbreviations.
                        CMColunName = "cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                    Else
                        SqlStr = SqlStr + ",'" & strarray.GetValue(advancebooking).ToString.Trim() & "'"

                        If CMColunName = "" Then
                            CMColunName = "cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                        Else
                            ' The Contains check stops a month from being added twice when several
                            ' dates fall in it.
                            If Not CMColunName.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge") Then
                                CMColunName = CMColunName + "+cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                            End If
                        End If
                    End If

                    ' The month tests compare against English abbreviations, so under another
                    ' culture no test matches and every month stays "0".
                    If CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("JAN") Then
                        If Not JanMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            JanMonth = "cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("FEB") Then
                        If Not FebMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            FebMonth = "cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("MAR") Then
                        If Not MarMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            MarMonth = "cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("APR") Then
                        If Not AprMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            AprMonth = "cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("MAY") Then
                        If Not MayMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            MayMonth = "cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("JUN") Then
                        If Not JunMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            JunMonth = "cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("JUL") Then
                        If Not JulMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            ' From July on the column name is wrapped in parentheses; January to
                            ' June are not.
                            JulMonth = "(cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge)"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("AUG") Then
                        If Not AugMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            AugMonth = "(cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge)"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("SEP") Then
                        If Not SepMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            SepMonth = "(cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge)"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("OCT") Then
                        If Not OctMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            OctMonth = "(cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge)"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("NOV") Then
                        If Not NovMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            NovMonth = "(cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge)"
                        End If
                    ElseIf CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM").ToUpper.Equals("DEC") Then
                        If Not DecMonth.Contains("cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM")) Then
                            DecMonth = "(cmc_cur_" + CDate(strarray.GetValue(advancebooking).ToString.Trim()).ToString("MMM") + "Charge)"
                        End If
                    End If

                Next
                ' Builds a select-list fragment with one entry per month. For dates only in March
                ' it reads "0 as JanCharge, 0 as FebCharge, cmc_cur_MarCharge as MarCharge, …, 0
                ' as DecCharge".
                CMMonthCharges = JanMonth + " as JanCharge, " + FebMonth + " as FebCharge, " + MarMonth + " as MarCharge, " + AprMonth + " as AprCharge, " + MayMonth + " as MayCharge, " + JunMonth + " as JunCharge, " + JulMonth + " as JulCharge, " + AugMonth + " as AugCharge, " + SepMonth + " as SepCharge, " + OctMonth + " as OctCharge, " + NovMonth + " as NovCharge, " + DecMonth + " as DecCharge "

                Dim lReDateFrom, lReDateTo As DateTime
                ' The first and last entries of the gathered list; only the from-date drives the
                ' week-position flag below.
                lReDateFrom = Convert.ToDateTime(strarray.GetValue(0).ToString())
                lReDateTo = Convert.ToDateTime(strarray.GetValue(strarray.Length() - 1).ToString())

                ' MondayRentalFlag becomes the first market day's position in a week ending on
                ' weekEndday. A Sunday-ending week numbers Monday 1 to Sunday 7; a Saturday-ending
                ' week numbers Sunday 1 to Saturday 7. For example, a Wednesday start with weeks
                ' ending Saturday gives "4". DayOfWeek.ToString gives the English enum name under
                ' any culture.
                If CDate(lReDateFrom).DayOfWeek.ToString.ToUpper = "MONDAY" Then
                    If weekEndday = "SUNDAY" Then
                        MondayRentalFlag = "1"
                    ElseIf weekEndday = "SATURDAY" Then
                        MondayRentalFlag = "2"
                    End If
                ElseIf CDate(lReDateFrom).DayOfWeek.ToString.ToUpper = "TUESDAY" Then
                    If weekEndday = "SUNDAY" Then
                        MondayRentalFlag = "2"
                    ElseIf weekEndday = "SATURDAY" Then
                        MondayRentalFlag = "3"
                    End If
                ElseIf CDate(lReDateFrom).DayOfWeek.ToString.ToUpper = "WEDNESDAY" Then
                    If weekEndday = "SUNDAY" Then
                        MondayRentalFlag = "3"
                    ElseIf weekEndday = "SATURDAY" Then
                        MondayRentalFlag = "4"
                    End If
                ElseIf CDate(lReDateFrom).DayOfWeek.ToString.ToUpper = "THURSDAY" Then
                    If weekEndday = "SUNDAY" Then
                        MondayRentalFlag = "4"
                    ElseIf weekEndday = "SATURDAY" Then
                        MondayRentalFlag = "5"
                    End If
                ElseIf CDate(lReDateFrom).DayOfWeek.ToString.ToUpper = "FRIDAY" Then
                    If weekEndday = "SUNDAY" Then
                        MondayRentalFlag = "5"
                    ElseIf weekEndday = "SATURDAY" Then
                        MondayRentalFlag = "6"
                    End If
                ElseIf CDate(lReDateFrom).DayOfWeek.ToString.ToUpper = "SATURDAY" Then
                    If weekEndday = "SUNDAY" Then
                        MondayRentalFlag = "6"
                    ElseIf weekEndday = "SATURDAY" Then
                        MondayRentalFlag = "7"
                    End If
                ElseIf CDate(lReDateFrom).DayOfWeek.ToString.ToUpper = "SUNDAY" Then
                    If weekEndday = "SUNDAY" Then
                        MondayRentalFlag = "7"
                    ElseIf weekEndday = "SATURDAY" Then
                        MondayRentalFlag = "1"
                    End If
                End If

                Dim tempFromDate1 As String
                tempFromDate1 = ""
                Dim tempThruDate1 As String
                tempThruDate1 = ""
                Dim CMCColumnNames As String
                CMCColumnNames = ""
                Dim FromDate As String
                FromDate = ""
                Dim ThruDate As String
                ThruDate = ""
                Dim FirstMarketDate As String
                FirstMarketDate = ""
                Dim LastMarketDate As String
                LastMarketDate = ""
                Dim MonthStartDate As String
                MonthStartDate = ""
                Dim MonthEndDate As String
                MonthEndDate = ""
                Dim ApplyEndofDayForWeek As String
                ApplyEndofDayForWeek = ""
                tempFromDate1 = tempFromDate
                tempThruDate1 = SqlStr
                ' Despite its name, CMCColumnNames holds the number of gathered market-date
                ' entries, passed as an unquoted number.
                CMCColumnNames = strarray.Length.ToString()
                ' FromDate and ThruDate carry the range from GetDateRangeForMonth, while
                ' FirstMarketDate and LastMarketDate carry the first and last market dates found
                ' in it.
                FromDate = "'" & str.GetValue(0).ToString.Trim() & "'"
                ThruDate = "'" & endstr.GetValue(0).ToString.Trim() & "'"
                FirstMarketDate = "'" & strarray.GetValue(0).ToString.Trim() & "'"
                LastMarketDate = "'" & strarray.GetValue(strarray.Length() - 1).ToString.Trim() & "'"
                ' Year and month written as yyyyMM; for example, a first market date in March
                ' gives a six-digit value ending in 03.
                MonthStartDate = "'" + Convert.ToDateTime(strarray.GetValue(0).ToString).ToString("yyyy") + Convert.ToDateTime(strarray.GetValue(0).ToString).ToString("MM") + "'"
                MonthEndDate = "'" + Convert.ToDateTime(strarray.GetValue(strarray.Length() - 1).ToString).ToString("yyyy") + Convert.ToDateTime(strarray.GetValue(strarray.Length() - 1).ToString).ToString("MM") + "'"
                ' The week-position flag goes to the procedure in the parameter slot named for the
                ' week end-of-day setting.
                ApplyEndofDayForWeek = MondayRentalFlag

                ' An empty exclusion list is replaced by a pair of quotes, which reaches the
                ' procedure as that two-character text.
                If BoothNotIn = "" Then
                    BoothNotIn = "''"
                End If

                ss1 = ""
                ' Builds the procedure call as text with positional arguments, so their order must
                ' match the procedure's parameters. Values that already contain quotes have them
                ' doubled, so the procedure receives them with the quotes included; for example,
                ' the date list arrives as 'd1','d2'. The counts, periods and day flags go in
                ' unquoted.
                ss1 = "SPR_MR_GetAvailableBoothsCombinedMonthly '" & FirstMarketDate.Replace("'", "''").Trim() & "','" & LastMarketDate.Replace("'", "''").Trim() & "','" & FromDate.Replace("'", "''") & "','" & ThruDate.Replace("'", "''") & "','" & MonthStartDate.Replace("'", "''") & "','" & MonthEndDate.Replace("'", "''") & "','" & tempThruDate1.Replace("'", "''") & "'," & CMCColumnNames & ",'" & Replace(strSelectedMarketDayCodes, "'", "''") & "','" & CMColunName & "'," & EventYear & "," & EventToYear & "," & ApplyEndofDayForWeek & "," & VenueBoothSt & "," & WeekBook & "," & Advancebooktuesday & "," & Advancebookwed & "," & Advancebookthur & "," & Advancebookfri & "," & Advancebooksat & "," & AdvancebookSunday & ",'" & Replace(BoothNumber, "'", "''") & "','" & Replace(PartName, "'", "''") & "','" & BoothNotIn.Replace("'", "''") & "','" & CMMonthCharges & "'"
                clsDB.SQLQuery = ss1.ToString
                cmd.CommandText = ss1.ToString
                clsDB.GetDataSet(ds2, cmd)

                ' Rows are read by column position: 0 booth, 1 size, 2 market price, 4 to 10
                ' prices and charges, 11 availability. Column 3 is not read.
                If ds2.Tables(0).Rows.Count > 0 Then
                    For i As Integer = 0 To ds2.Tables(0).Rows.Count - 1
                        ' The booth number is padded with spaces to at least 7 characters; a
                        ' longer value is kept whole.
                        NewBooth = ds2.Tables(0).Rows(i)(0).ToString() + Space(Math.Max(0, 7 - Len(ds2.Tables(0).Rows(i)(0).ToString())))
                        ' The size is cut to 15 characters and then padded to at least 10.
                        BoothSz = Left(ds2.Tables(0).Rows(i)(1).ToString(), 15) + Space(Math.Max(0, 10 - Len(Left(ds2.Tables(0).Rows(i)(1).ToString(), 15)))) 'BoothSize
                        ' The padding width comes from the raw value's length before formatting,
                        ' not from the formatted currency text.
                        MarketPrice = Space(10 - Len(ds2.Tables(0).Rows(i)(2).ToString())) + FormatCurrency(ds2.Tables(0).Rows(i)(2).ToString(), 2, , TriState.True, TriState.True)
                        ' FormatCurrency uses two decimals, a leading zero and parentheses for
                        ' negative amounts.
                        dayprice = FormatCurrency(ds2.Tables(0).Rows(i)(4).ToString(), 2, , TriState.True, TriState.True)
                        Monthlyprice = FormatCurrency(ds2.Tables(0).Rows(i)(5).ToString(), 2, , TriState.True, TriState.True)
                        Charge6 = FormatCurrency(ds2.Tables(0).Rows(i)(6).ToString(), 2, , TriState.True, TriState.True)
                        Charge7 = FormatCurrency(ds2.Tables(0).Rows(i)(7).ToString(), 2, , TriState.True, TriState.True)
                        Charge8 = FormatCurrency(ds2.Tables(0).Rows(i)(8).ToString(), 2, , TriState.True, TriState.True)
                        Charge9 = FormatCurrency(ds2.Tables(0).Rows(i)(9).ToString(), 2, , TriState.True, TriState.True)
                        Charge10 = FormatCurrency(ds2.Tables(0).Rows(i)(10).ToString(), 2, , TriState.True, TriState.True)
                        ' Column 11 gives "1" only when its text is "True" in any letter case;
                        ' empty or any other value gives "0".
                        If Not String.IsNullOrEmpty(ds2.Tables(0).Rows(i)(11).ToString()) Then AvailableFlag = IIf(ds2.Tables(0).Rows(i)(11).ToString().ToUpper().Equals("TRUE"), "1", "0") Else AvailableFlag = "0"
                        ' Each record has 15 colon-separated fields: booth, size, market price,
                        ' two fixed 0.00 fields, market price again, a fixed 0.00 field, day
                        ' price, monthly price, five charges and the availability flag. A ";" ends
                        ' each record.
                        availableRoom = availableRoom & NewBooth & ": " & BoothSz & ": " & MarketPrice & ": 0.00: 0.00:" & MarketPrice & ":0.00:" & dayprice & ":" & Monthlyprice & ":" & Charge6 & ":" & Charge7 & ":" & Charge8 & ":" & Charge9 & ":" & Charge10 & ":" & AvailableFlag & ";"
                    Next
                    ' Drops the trailing ";" after the last record, so records are only separated
                    ' by ";".
                    availableRoom = Left(availableRoom, Len(availableRoom) - 1)
                Else
                    ' Returned as plain text in place of records, so callers must test for this
                    ' exact string.
                    availableRoom = "No Spaces Available"
                End If
            End If

        Catch ex As Exception
            ' Any failure after the part lookup, including bad dates, a missing "$" or a NULL
            ' setting, makes the function return "False".
            availableRoom = "False"
        Finally
            clsDB = Nothing
        End Try
        ' availableRoom still holds its initial empty string when the single-date range had no
        ' market day.
        ListAvailabelBoothsCMonthly = availableRoom
        Exit Function

    End Function

End Class
