' Finds the booths free for a combined weekly rental across a range of weeks and returns them as
' one delimited string. First, a part description is resolved to its id. Next, the system settings
' for reservation limits, vendor vacation and the week-ending day are read. The range is then
' expanded week by week into market-day dates through GetThisWeekMarketDays, and a charge-column
' expression is built with ApplicableRentalMonth. Everything is passed as literal arguments to
' SPR_MR_GetAvailableBoothsCombinedWeekly through clsDBFunctions, and each row is formatted into
' colon-separated fields. Callers must tell apart a booth list, "No Spaces Available", "False" and
' an empty string.
Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Web.HttpServerUtility

Partial Public Class clsQuickBoothRental

#Region "WR"


    ''' <summary>
    ''' Only the text before the first "-" in each period argument is used, and it must parse as a
    ''' date in the current culture. strSelectedMarketDays holds day names separated by "|". Returns
    ''' an empty string when a one-week range has no market days.
    ''' </summary>
    Public Shared Function ListAvailabelBoothsCWeekly(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal strSelectedMarketDayCodes As String, ByVal strSelectedMarketDays As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim FirstWeek As String
        Dim RestrictBookingForOneWeek As Boolean
        Dim thisDate, thisEndDate As DateTime
        Dim dtCboWeekStartDate As DateTime
        Dim Lastweeksstartdate As String
        Dim CboWeekStartDate As String
        Dim CboWeekStartDay As String
        Dim CboWeekNumber As String
        Dim ReservationCheck As String
        ' Stays empty unless the main block runs, so an empty result means the one-week
        ' restriction applied.
        Dim DataSetAvailableBooths As String = ""

        Dim SelMonday As String = "0"
        Dim SelTuesday As String = "0"
        Dim SelWednesday As String = "0"
        Dim SelThursday As String = "0"
        Dim SelFriday As String = "0"
        Dim SelSaturday As String = "0"
        Dim SelSunday As String = "0"
        Dim AllowVacation As String = "0"
        Dim VendorID As String = ""
        Dim VendorName As String = ""
        Dim VendorCODes As String = ""
        Dim VendorPoints As String = ""
        Dim VacationDays As String = ""
        Dim VendorType As String = ""
        Dim VendorRating As String = ""

        Dim VarMPAC As String = "0"

        Dim dayofTheWeekName, AllowableRentalDays As String

        Dim arrRentalPeriod() As String
        Dim arrCboRentalPeriod() As String
        Dim m_row As Integer = 0
        Dim strMarketDays() As String
        Dim strMarketdayscd As String

        Dim weekDate, weekEndDate As DateTime
        Dim strGetMonthBkgStartMonth, strGetMonthBkgEndMonth As String
        Dim strItemsDR As String
        Dim SunChargeDR, MonChargeDR, TueChargeDR, WedChargeDR, ThuChargeDR, FriChargeDR, SatChargeDR As String

        Dim sbQuestion2 As New StringBuilder
        Dim sbAnswer As StringBuilder

        sbAnswer = New StringBuilder
        Dim clsDB As clsDBFunctions
        Dim ds As DataSet
        clsDB = New clsDBFunctions

        Dim SlctRentalPeriodForMonthly, SlctRentalPeriodForMonthly1 As String

        Dim DS2 As New DataSet

        Dim cmd As New SqlClient.SqlCommand

        Dim WeeklyReservationPeriodWR As String = ""
        Dim MonthlyReservationPeriodWR As String = ""
        Dim DisRentalTermsWR As String = ""
        Dim AllRenatlDayOfTheWeekDays1 As String = ""
        Dim SelectedMarketdaysPartarr() As String
        Dim StrOperation As String = ""
        Dim BoothNumberWR As String = ""
        Dim VendorNameWR As String = ""
        Dim CodeWR As String = ""
        Dim dttWR As DateTime

        Dim StartDateWK As Date
        Dim EndDateWK As Date

        Try
            ' PartName comes in as a description and leaves this block as the matching
            ' prt_seq_PartId text, because the stored procedure call below takes the id.
            If PartName.Equals("") = False Then
                sbQuestion2.Clear()
                sbQuestion2.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = '" + PartName.Replace("'", "''") + "' ")
                clsDB.SQLQuery = sbQuestion2.ToString
                cmd.CommandText = sbQuestion2.ToString
                clsDB.GetDataSet(DS2, cmd)

                ' When no part has that description, an empty id is sent, not the description.
                If (DS2.Tables(0).Rows.Count > 0) Then
                    PartName = DS2.Tables(0).Rows(0).Item(0).ToString
                Else
                    PartName = String.Empty
                End If

                DS2.Dispose()
            End If
        Catch ex As Exception
            ' A failed part lookup is not turned into "False" like the later steps; it reaches the
            ' caller as a new exception that carries only the message.
            Throw New Exception(ex.Message)
        Finally

            ' Runs on success and on failure, so the connection is closed before the settings
            ' query opens its own.
            connection.Close()

        End Try

        ' Reads the single settings row that drives the reservation limits, vacation handling and
        ' the week-ending day used to number the first week.
        Try
            sbAnswer.Clear()
            sbAnswer.Append(" Select Sysparms.spm_bln_Sunday As Sunday, Sysparms.spm_bln_Monday As Monday, Sysparms.spm_bln_Tuesday As Tuesday, Sysparms.spm_bln_Wednesday As Wednesday, Sysparms.spm_bln_Thursday As Thursday, Sysparms.spm_bln_Friday As Friday, Sysparms.spm_bln_Saturday As Saturday, ")
            sbAnswer.Append(" spm_txt_RentalTypesWR As RentalTypes, spm_num_DefaultRentalType As DefaultRentalType, spm_num_MaxAdvBookingDaysWR As AdvanceBookingDays, spm_num_MaxBookingWeeksWR As AdvanceBookingWeeks, spm_num_MaxBookingMonthsWR As AdvanceBookingMonths, ")
            sbAnswer.Append(" spm_num_MaxReservedWeeks As WeeklyReservationPeriod, spm_num_MaxReservedMonths As MonthlyReservationPeriod, ")
            sbAnswer.Append(" spm_bln_WeeklyBookingEndDate AS ApplyMonthEndDateForWeekly, spm_bln_MonthlyBookingEndDate AS ApplyMonthEndDateForMonthly, spm_bln_CombMonthBookingEndDate AS ApplyMonthEndDateForCombinedMonthly, ")
            sbAnswer.Append(" spm_num_WeekEndDay As WeekEndingDay, spm_bln_AllowVenVacation As AllowVendorVacation, spm_bln_CheckInVendor As AutoVendorCheckInForSameDayBookings, spm_bln_SaveCreditCardInfo As SaveCreditCardDetails, spm_bln_PayBySpace As PayBySpace, ")
            '12-Dec-2016 - BG-PC#149945-Rental and Billing Tax Rate
            sbAnswer.Append(" spm_bln_RentalTaxable AS ApplySalesTax, spm_num_RentalTaxPercentage AS SalesTaxPercentage, spm_bln_RentalSecondTaxable AS ApplySecondLevelTax, spm_num_RentalSecondTaxPercentage AS SecondLevelTaxPercentage, spm_txt_SecondTaxName AS SecondLevelTaxName, spm_bln_ApplyRentalTaxOnSecond AS ApplySalesTaxOnSecondLevelTax, ")
            sbAnswer.Append(" spm_bln_OtherRentalTaxable AS ApplyOtherRentalSalesTax, spm_num_OtherRentalTaxPercentage AS OtherRentalSalesTaxPercentage, spm_bln_OtherRentalSecondTaxable AS ApplyOtherRentalSecondLevelTax, spm_num_OtherRentalSecondTaxPercentage AS OtherRentalSecondLevelTaxPercentage, spm_bln_ApplyOtherRentalTaxOnSecond AS ApplyOtherRentalSalesTaxOnSecondLevelTax, spm_num_CloseOutVenId As CloseOutVendorID ")
            sbAnswer.Append(" From Sysparms, Sysparms1 ")

            ds = New DataSet
            clsDB.SQLQuery = sbAnswer.ToString
            cmd.CommandText = sbAnswer.ToString
            clsDB.GetDataSet(ds, cmd)

            ' With no settings row, the reservation periods stay empty, AllowVacation stays "0"
            ' and dayofTheWeekName stays unset, so FirstWeek below keeps "0".
            If (ds.Tables(0).Rows.Count > 0) Then


                ' These two values go unquoted into the procedure call, so they must arrive as
                ' plain numbers.
                WeeklyReservationPeriodWR = ds.Tables(0).Rows(0).Item("WeeklyReservationPeriod").ToString.Replace(",", " ")
                MonthlyReservationPeriodWR = ds.Tables(0).Rows(0).Item("MonthlyReservationPeriod").ToString.Replace(",", " ")

                ' The flag is sent to the procedure as 1 or 0; only the exact text "True" turns it
                ' on.
                If ds.Tables(0).Rows(0).Item("AllowVendorVacation").ToString.Replace(",", " ") = "True" Then
                    AllowVacation = "1"
                End If
                ' A week-ending setting of 1 means weeks end on Sunday; any other value means they
                ' end on Saturday.
                If ds.Tables(0).Rows(0).Item("WeekEndingDay").ToString.Replace(",", " ") = "1" Then
                    dayofTheWeekName = "SUNDAY"
                Else
                    dayofTheWeekName = "SATURDAY"
                End If

                If ds.Tables(0).Rows(0).Item("Monday").ToString.Replace(",", " ") = "True" Then
                    If DisRentalTermsWR = "" Then
                        DisRentalTermsWR = "MONDAY"
                        AllRenatlDayOfTheWeekDays1 = "2"
                    End If
                Else
                    DisRentalTermsWR = DisRentalTermsWR + "|" + "MONDAY"
                    AllRenatlDayOfTheWeekDays1 = AllRenatlDayOfTheWeekDays1 + "," + "2"
                End If
                ' Each enabled day adds its upper-case name to a "|" list and its number to a ","
                ' list, numbered Sunday 1 through Saturday 7.
                If ds.Tables(0).Rows(0).Item("Tuesday").ToString.Replace(",", " ") = "True" Then
                    If DisRentalTermsWR = "" Then
                        DisRentalTermsWR = "TUESDAY"
                        AllRenatlDayOfTheWeekDays1 = "3"
                    Else
                        DisRentalTermsWR = DisRentalTermsWR + "|" + "TUESDAY"
                        AllRenatlDayOfTheWeekDays1 = AllRenatlDayOfTheWeekDays1 + "," + "3"
                    End If
                End If
                If ds.Tables(0).Rows(0).Item("Wednesday").ToString.Replace(",", " ") = "True" Then
                    If DisRentalTermsWR = "" Then
                        DisRentalTermsWR = "WEDNESDAY"
                        AllRenatlDayOfTheWeekDays1 = "4"
                    Else
                        DisRentalTermsWR = DisRentalTermsWR + "|" + "WEDNESDAY"
                        AllRenatlDayOfTheWeekDays1 = AllRenatlDayOfTheWeekDays1 + "," + "4"
                    End If
                End If
                If ds.Tables(0).Rows(0).Item("Thursday").ToString.Replace(",", " ") = "True" Then
                    If DisRentalTermsWR = "" Then
                        DisRentalTermsWR = "THURSDAY"
                        AllRenatlDayOfTheWeekDays1 = "5"
                    Else
                        DisRentalTermsWR = DisRentalTermsWR + "|" + "THURSDAY"
                        AllRenatlDayOfTheWeekDays1 = AllRenatlDayOfTheWeekDays1 + "," + "5"
                    End If
                End If
                If ds.Tables(0).Rows(0).Item("Friday").ToString.Replace(",", " ") = "True" Then
                    If DisRentalTermsWR = "" Then
                        DisRentalTermsWR = "FRIDAY"
                        AllRenatlDayOfTheWeekDays1 = "6"
                    Else
                        DisRentalTermsWR = DisRentalTermsWR + "|" + "FRIDAY"
                        AllRenatlDayOfTheWeekDays1 = AllRenatlDayOfTheWeekDays1 + "," + "6"
                    End If
                End If
                If ds.Tables(0).Rows(0).Item("Saturday").ToString.Replace(",", " ") = "True" Then
                    If DisRentalTermsWR = "" Then
                        DisRentalTermsWR = "SATURDAY"
                        AllRenatlDayOfTheWeekDays1 = "7"
                    Else
                        DisRentalTermsWR = DisRentalTermsWR + "|" + "SATURDAY"
                        AllRenatlDayOfTheWeekDays1 = AllRenatlDayOfTheWeekDays1 + "," + "7"
                    End If

                End If
                If ds.Tables(0).Rows(0).Item("Sunday").ToString.Replace(",", " ") = "True" Then
                    If DisRentalTermsWR = "" Then
                        DisRentalTermsWR = "SUNDAY"
                        AllRenatlDayOfTheWeekDays1 = "1"
                    Else
                        DisRentalTermsWR = DisRentalTermsWR + "|" + "SUNDAY"
                        AllRenatlDayOfTheWeekDays1 = AllRenatlDayOfTheWeekDays1 + "," + "1"
                    End If
                End If

            End If


            ' Turns the selected day names into seven 0/1 flags for the procedure; matching
            ' ignores case, and names that are unknown or repeated change nothing.
            SelectedMarketdaysPartarr = strSelectedMarketDays.ToString.Split("|")
            strMarketdayscd = strSelectedMarketDayCodes

            For m_row = 0 To SelectedMarketdaysPartarr.Length - 1
                If SelectedMarketdaysPartarr(m_row).ToString.ToUpper = "MONDAY" Then
                    SelMonday = "1"
                ElseIf SelectedMarketdaysPartarr(m_row).ToString.ToUpper = "TUESDAY" Then
                    SelTuesday = "1"
                ElseIf SelectedMarketdaysPartarr(m_row).ToString.ToUpper = "WEDNESDAY" Then
                    SelWednesday = "1"
                ElseIf SelectedMarketdaysPartarr(m_row).ToString.ToUpper = "THURSDAY" Then
                    SelThursday = "1"
                ElseIf SelectedMarketdaysPartarr(m_row).ToString.ToUpper = "FRIDAY" Then
                    SelFriday = "1"
                ElseIf SelectedMarketdaysPartarr(m_row).ToString.ToUpper = "SATURDAY" Then
                    SelSaturday = "1"
                ElseIf SelectedMarketdaysPartarr(m_row).ToString.ToUpper = "SUNDAY" Then
                    SelSunday = "1"
                End If
            Next m_row

            ' Only element 0 of each split is used, so any text after the first "-" (such as a
            ' week's end date) is ignored.
            arrRentalPeriod = cboRentalStartPeriod.ToString().Split("-")
            arrCboRentalPeriod = cboRentalEndPeriod.ToString().Split("-")

            ' The restriction is only considered when the start and end weeks are the same date.
            ' If a single week holds no selected market day, the whole search is skipped and the
            ' result stays empty.
            If Convert.ToDateTime(arrRentalPeriod(0).ToString) = Convert.ToDateTime(arrCboRentalPeriod(0).ToString) Then
                dtCboWeekStartDate = Convert.ToDateTime(arrRentalPeriod(0).ToString)
                AllowableRentalDays = GetThisWeekMarketDays(dtCboWeekStartDate, strSelectedMarketDays)
                If AllowableRentalDays = "" Then
                    RestrictBookingForOneWeek = True
                Else
                    RestrictBookingForOneWeek = False
                End If
            End If

            If Not RestrictBookingForOneWeek Then
                Dim MarketDaysNotInOneWeek As String
                Dim AllowableRentalDaysAllweeks As String


                MarketDaysNotInOneWeek = ""

                FirstWeek = "0"
                Dim GetWeeklyData As String
                thisDate = Convert.ToDateTime(arrRentalPeriod.GetValue(0).ToString)
                thisEndDate = Convert.ToDateTime(arrCboRentalPeriod.GetValue(0).ToString)
                ' Visits every week from start to end, both included, in steps of 7 days. Example:
                ' an end date three weeks after the start gives four calls to
                ' GetThisWeekMarketDays, whose results are joined with commas.
                Do While thisDate <= thisEndDate
                    If MarketDaysNotInOneWeek = "" Then
                        MarketDaysNotInOneWeek = GetThisWeekMarketDays(thisDate, strSelectedMarketDays)
                    Else
                        MarketDaysNotInOneWeek = MarketDaysNotInOneWeek + "," + GetThisWeekMarketDays(thisDate, strSelectedMarketDays)
                    End If

                    thisDate = thisDate.AddDays(7)
                Loop

                AllowableRentalDaysAllweeks = ""


                ' Every element must parse as a date, because the first and last are converted
                ' below to find the first weekday and the booking months.
                strMarketDays = MarketDaysNotInOneWeek.Split(",")
                GetWeeklyData = ""
                SunChargeDR = "0"
                MonChargeDR = "0"
                TueChargeDR = "0"
                WedChargeDR = "0"
                ThuChargeDR = "0"
                FriChargeDR = "0"
                SatChargeDR = "0"
                strItemsDR = ""

                ' Wraps each trimmed market date in quotes and joins them with commas. Example:
                ' "d1, d2,d3" becomes "'d1','d2','d3'", which is sent as CboWeekNumber.
                For m_row = 0 To strMarketDays.Length - 1
                    If AllowableRentalDaysAllweeks = "" Then
                        AllowableRentalDaysAllweeks = "'" + strMarketDays.GetValue(m_row).ToString.Trim + "'"
                    Else
                        AllowableRentalDaysAllweeks = AllowableRentalDaysAllweeks + ",'" + strMarketDays.GetValue(m_row).ToString.Trim + "'"
                    End If
                Next m_row
                weekDate = Convert.ToDateTime(arrRentalPeriod(0).ToString)
                weekEndDate = Convert.ToDateTime(arrCboRentalPeriod(0).ToString)
                ' Adds one charge-column term per week, chosen from the month returned by
                ' ApplicableRentalMonth, and joins the terms with "+". A month that covers several
                ' weeks therefore appears once per week.
                Do While weekDate <= weekEndDate
                    dttWR = ApplicableRentalMonth(weekDate, True)
                    If AllowableRentalDaysAllweeks = "" Then
                        ' "MMM" uses the current culture's month abbreviation, so under English
                        ' settings this gives names such as cwc_cur_JanCharge.
                        GetWeeklyData = "cwc_cur_" + dttWR.ToString("MMM") & "Charge"           '- BG:455 - Changes made in monthly rental columns data
                    Else
                        GetWeeklyData = GetWeeklyData + "+" + "cwc_cur_" + dttWR.ToString("MMM") & "Charge"  '- BG:455 - Changes made in monthly rental columns data
                    End If

                    weekDate = DateAdd("d", 7, weekDate)
                Loop

                ' Every daily charge is "0", so the procedure receives the fixed text "0 as
                ' SunCharge, 0 as MonCharge, …, 0 as SatCharge". It has no quotes and is inserted
                ' without escaping.
                strItemsDR = SunChargeDR & " as SunCharge, " & MonChargeDR & " as MonCharge, " & TueChargeDR & " as TueCharge, " & WedChargeDR & " as WedCharge, " & ThuChargeDR & " as ThuCharge, " & FriChargeDR & " as FriCharge, " & SatChargeDR & " as SatCharge"

                ' Only the start date feeds the week numbering below.
                StartDateWK = Convert.ToDateTime(strMarketDays.GetValue(0).ToString)
                EndDateWK = Convert.ToDateTime(strMarketDays.GetValue(strMarketDays.Length - 1).ToString)
                ' FirstWeek is the 1-based position of the first market day inside a week that
                ' ends on the configured day. For a week ending Sunday, Monday is 1 and Sunday 7;
                ' for a week ending Saturday, Sunday is 1 and Saturday 7. Example: a Wednesday
                ' start with a Saturday week end gives 4. DayOfWeek.ToString yields English names
                ' whatever the culture.
                If StartDateWK.DayOfWeek.ToString.ToUpper = "MONDAY" Then
                    If dayofTheWeekName = "SUNDAY" Then
                        FirstWeek = "1"
                    ElseIf dayofTheWeekName = "SATURDAY" Then
                        FirstWeek = "2"
                    End If
                ElseIf StartDateWK.DayOfWeek.ToString.ToUpper = "TUESDAY" Then
                    If dayofTheWeekName = "SUNDAY" Then
                        FirstWeek = "2"
                    ElseIf dayofTheWeekName = "SATURDAY" Then
                        FirstWeek = "3"
                    End If
                ElseIf StartDateWK.DayOfWeek.ToString.ToUpper = "WEDNESDAY" Then
                    If dayofTheWeekName = "SUNDAY" Then
                        FirstWeek = "3"
                    ElseIf dayofTheWeekName = "SATURDAY" Then
                        FirstWeek = "4"
                    End If
                ElseIf StartDateWK.DayOfWeek.ToString.ToUpper = "THURSDAY" Then
                    If dayofTheWeekName = "SUNDAY" Then
                        FirstWeek = "4"
                    ElseIf dayofTheWeekName = "SATURDAY" Then
                        FirstWeek = "5"
                    End If
                ElseIf StartDateWK.DayOfWeek.ToString.ToUpper = "FRIDAY" Then
                    If dayofTheWeekName = "SUNDAY" Then
                        FirstWeek = "5"
                    ElseIf dayofTheWeekName = "SATURDAY" Then
                        FirstWeek = "6"
                    End If
                ElseIf StartDateWK.DayOfWeek.ToString.ToUpper = "SATURDAY" Then
                    If dayofTheWeekName = "SUNDAY" Then
                        FirstWeek = "6"
                    ElseIf dayofTheWeekName = "SATURDAY" Then
                        FirstWeek = "7"
                    End If
                ElseIf StartDateWK.DayOfWeek.ToString.ToUpper = "SUNDAY" Then
                    If dayofTheWeekName = "SUNDAY" Then
                        FirstWeek = "7"
                    ElseIf dayofTheWeekName = "SATURDAY" Then
                        FirstWeek = "1"
                    End If
                End If

                Dim SelectedMarketDayWkEndNumb As String

                ReservationCheck = ""
                CboWeekNumber = ""
                CboWeekStartDay = ""
                CboWeekStartDate = ""
                Lastweeksstartdate = ""
                SlctRentalPeriodForMonthly = ""
                SlctRentalPeriodForMonthly1 = ""
                strGetMonthBkgStartMonth = ""
                strGetMonthBkgEndMonth = ""
                SelectedMarketDayWkEndNumb = ""

                ' These locals gather the procedure arguments, in the order they appear in the
                ' call string.
                ReservationCheck = MarketDaysNotInOneWeek
                CboWeekNumber = AllowableRentalDaysAllweeks
                ' This is the count of market-day entries across the whole range, sent as an
                ' unquoted number.
                CboWeekStartDay = strMarketDays.Length.ToString
                ' Already-quoted values are doubled again in the call, so the procedure receives
                ' each date text with its single quotes included, e.g. 'd1' rather than d1.
                CboWeekStartDate = "'" + arrRentalPeriod.GetValue(0).ToString.Trim + "'"
                Lastweeksstartdate = "'" + arrCboRentalPeriod.GetValue(0).ToString.Trim + "'"
                SlctRentalPeriodForMonthly = "'" + strMarketDays.GetValue(0).ToString.Trim + "'"
                SlctRentalPeriodForMonthly1 = "'" + strMarketDays.GetValue(strMarketDays.Length - 1).ToString.Trim + "'"

                ' Builds a quoted year-and-month key from the first market day; a day in March
                ' yields the year followed by 03. The next line does the same for the last market
                ' day.
                strGetMonthBkgStartMonth = "'" + Convert.ToDateTime(strMarketDays.GetValue(0).ToString).ToString("yyyy") + Convert.ToDateTime(strMarketDays.GetValue(0).ToString).ToString("MM") + "'"
                strGetMonthBkgEndMonth = "'" + Convert.ToDateTime(strMarketDays.GetValue(strMarketDays.Length - 1).ToString).ToString("yyyy") + Convert.ToDateTime(strMarketDays.GetValue(strMarketDays.Length - 1).ToString).ToString("MM") + "'"
                SelectedMarketDayWkEndNumb = FirstWeek

                ' An empty exclusion list becomes two quote characters. After doubling, the
                ' procedure receives the text '' and not an empty string.
                If BoothNotIn = "" Then
                    BoothNotIn = "''"
                End If

                StrOperation = ""
                ' Quoted text arguments have their single quotes doubled. The numeric ones
                ' (market-day count, reservation periods, FirstWeek, vacation flag and the seven
                ' day flags) are inserted bare, so an empty value leaves a gap between commas.
                StrOperation = "SPR_MR_GetAvailableBoothsCombinedWeekly '" + _
                SlctRentalPeriodForMonthly.Replace("'", "''").Trim + "','" + _
                SlctRentalPeriodForMonthly1.Replace("'", "''").Trim + "','" + _
                CboWeekStartDate.Replace("'", "''") + "','" + _
                Lastweeksstartdate.Replace("'", "''") + "','" + _
                strGetMonthBkgStartMonth.Replace("'", "''") + "','" + _
                strGetMonthBkgEndMonth.Replace("'", "''") + "','" + _
                CboWeekNumber.Replace("'", "''") + "'," + _
                CboWeekStartDay + ",'" + _
                Replace(strSelectedMarketDayCodes, "'", "''") + "','" + _
                GetWeeklyData + "'," + _
                WeeklyReservationPeriodWR + "," + _
                MonthlyReservationPeriodWR + "," + _
                SelectedMarketDayWkEndNumb + "," + _
                AllowVacation + "," + _
                SelMonday + "," + _
                SelTuesday + "," + _
                SelWednesday + "," + _
                SelThursday + "," + _
                SelFriday + "," + _
                SelSaturday + "," + _
                SelSunday + ",'" + Replace(BoothNumber, "'", "''") + "','" + PartName.Replace("'", "''") + "','" + _
                BoothNotIn.Replace("'", "''") + "','" + _
                strItemsDR + "'"

                ' The same command object serves every query here; only its text changes between
                ' calls.
                clsDB.SQLQuery = StrOperation.ToString
                cmd.CommandText = StrOperation.ToString
                clsDB.GetDataSet(DS2, cmd)
                ' Each returned row needs at least three columns (booth, vendor name, charge);
                ' column 4 is also read below.
                If DS2.Tables(0).Rows.Count > 0 Then


                    For m_row = 0 To DS2.Tables(0).Rows.Count - 1
                        ' The output uses fixed widths: the booth is padded to 7 characters, and
                        ' the vendor name is cut to 15 and padded to at least 10. Space rejects a
                        ' negative count, so charge text over 10 ends in the catch, and the whole
                        ' result becomes "False".
                        BoothNumberWR = DS2.Tables(0).Rows(m_row).Item(0).ToString + Space(Math.Max(0, 7 - Len(DS2.Tables(0).Rows(m_row).Item(0).ToString)))
                        VendorNameWR = Left(DS2.Tables(0).Rows(m_row).Item(1).ToString, 15) + Space(Math.Max(0, 10 - Len(Left(DS2.Tables(0).Rows(m_row).Item(1).ToString, 15))))
                        ' Left-pads the charge text to 10 characters and formats it as currency
                        ' with two decimals. Example: "25.5" (length 4) gets 6 spaces followed by
                        ' the formatted 25.50.
                        CodeWR = Space(10 - Len(DS2.Tables(0).Rows(m_row).Item(2).ToString)) + FormatCurrency(DS2.Tables(0).Rows(m_row).Item(2).ToString, 2, , TriState.True, TriState.True)
                        If Not String.IsNullOrEmpty(DS2.Tables(0).Rows(m_row).Item(4).ToString) Then
                            VarMPAC = IIf(DS2.Tables(0).Rows(m_row).Item(4).ToString.ToUpper.Equals("TRUE"), "1", "0")
                        Else
                            VarMPAC = "0"
                        End If

                        VarMPAC = "0"

                        ' Each record has 15 colon-separated fields: booth, name, charge, two
                        ' fixed 0.00 values, the charge again, 0.00, seven vendor fields that stay
                        ' empty here, and the flag. A ";" ends each record.
                        DataSetAvailableBooths = DataSetAvailableBooths + _
                        BoothNumberWR + ": " + _
                        VendorNameWR + ": " + _
                        CodeWR + ": 0.00: 0.00:" + _
                        CodeWR + ":0.00:" + _
                        VendorID + ":" + _
                        VendorName + ":" + _
                        VendorCODes + ":" + _
                        VendorPoints + ":" + _
                        VacationDays + ":" + _
                        VendorType + ":" + _
                        VendorRating + ":" + _
                        VarMPAC + ";" '- BG-2103
                    Next m_row
                    ' Removes the final ";" so records are only separated. At least one row exists
                    ' here, so the string is never empty.
                    DataSetAvailableBooths = Left(DataSetAvailableBooths, Len(DataSetAvailableBooths) - 1)
                Else
                    ' This sentinel text takes the place of the list when the procedure returns no
                    ' rows.
                    DataSetAvailableBooths = "No Spaces Available"
                End If
            End If

        Catch ex As Exception
            ' Any failure after the part lookup, including a bad date, an empty result table or
            ' the negative padding above, collapses to the text "False".
            DataSetAvailableBooths = "False"
        Finally
            clsDB = Nothing
        End Try

        ' Returns the list, "No Spaces Available", "False", or an empty string when the
        ' single-week check stopped the search.
        ListAvailabelBoothsCWeekly = DataSetAvailableBooths

    End Function


#End Region 'End WR

End Class
