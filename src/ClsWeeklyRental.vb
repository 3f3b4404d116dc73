Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text

''' <summary>
''' Shared helpers that build the weekly rental period list and save weekly or combined-weekly
''' bookings through ClsMonthlyRental.
''' </summary>
Public Class ClsWeeklyRental

    '******************Weekly ********************************
    ''' <summary>
    ''' Market details for weekly rentals, in the format of ClsMonthlyRental.GetMarketDaysAndPartsMonthly:
    ''' "weekàweek…ÑAll Parts,part,…,ÑtaxRateÑTrue,False,… (Sun..Sat)", a week being
    ''' "MM/dd/yyyy-MM/dd/yyyy" (first and last day of the market week).
    ''' </summary>
    Public Shared Function GetMarketDaysAndPartsWeekly() As String
        Dim ds As New DataSet
        Dim DbObj As New clsDBFunctions
        Dim Cmd As New SqlCommand
        Dim strMsg As String = String.Empty
        Dim midDate As String = "All Parts,"
        Dim strWithTax As String = "0.00"
        Dim strMarketDaysInEn As String = ""
        Dim sStr() As String

        ' The tax field stays "0.00" unless the first colon-separated part is exactly "True", in
        ' which case the second part becomes the rate.
        sStr = ClsTransactions.GetBoothTaxes().Split(":")
        If sStr(0).Equals("True") Then
            strWithTax = sStr(1)
        End If

        ' A failure reading market days is rethrown with the same message and ends the call.
        ' Failures in the two later blocks only replace strMsg and still return a full string.
        Try
            DbObj.SQLQuery = " SELECT Mktday FROM VW_MarketDays ORDER BY Mktday "
            DbObj.GetDataSet(ds, Cmd)
            If ds.Tables(0).Rows.Count > 0 Then
                ' With at least one market day row, the first field is the list of weeks starting
                ' from today.
                strMsg = LoadEndPeroid("Weekly", Date.Today)
            Else
                ' When no market days exist, this text takes the place of the week list in the
                ' first field.
                strMsg = "There are no Market Days Set for the Flea Market"
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Try
            DbObj.SQLQuery = " SELECT prt_txt_PartDescription AS PartName, prt_seq_PartId AS PartID FROM PARTS "
            ' A failure here or in the next block replaces the whole week list in the first field
            ' with the error text.
            DbObj.GetDataSet(ds, Cmd)
            For Each drPart As DataRow In ds.Tables(0).Rows
                ' Each part name is followed by a comma, so the field ends with a trailing comma,
                ' for example "All Parts,North,South,".
                midDate = midDate & drPart(0).ToString & ","
            Next
        Catch ex As Exception
            strMsg = "System was not able to get the Layout Parts for the Defined Market"
        End Try

        Try
            DbObj.SQLQuery = " SELECT spm_bln_Sunday, spm_bln_Monday, spm_bln_Tuesday, spm_bln_Wednesday, spm_bln_Thursday, spm_bln_Friday, spm_bln_Saturday FROM SysParms "
            DbObj.GetDataSet(ds, Cmd)
            If ds.Tables(0).Rows.Count > 0 Then
                ' Columns are selected Sunday to Saturday, so the flags are joined in that order,
                ' for example "True,False,False,False,False,False,True".
                strMarketDaysInEn = String.Join(",", ds.Tables(0).Rows(0).ItemArray.Select(Function(value) value.ToString))
            End If
        Catch ex As Exception
            strMsg = "System was not able to get the Market Days"
        End Try

        ' Fields are separated by "Ñ". The last field stays empty when SysParms has no row.
        Return strMsg & "Ñ" & midDate & "Ñ" & strWithTax.Trim() & "Ñ" & strMarketDaysInEn
    End Function

    ''' <summary>
    ''' Rental periods from Loc_TransDate on, joined by "à". "Weekly"/"CWeekly": market weeks
    ''' "MM/dd/yyyy-MM/dd/yyyy", starting with the first week that still has a market day, one more
    ''' than spm_num_MaxBookingWeeks (one when it is 0). "Monthly"/"CMonthly": the months of
    ''' ClsMonthlyRental.LoadEndPeroidMonthly. Other types: "".
    ''' </summary>
    Public Shared Function LoadEndPeroid(ByVal strRentaltype As String, ByVal Loc_TransDate As Date) As String
        Dim ds As New DataSet
        Dim DbObj As New clsDBFunctions
        Dim Cmd As New SqlCommand
        Dim weeks As New StringBuilder
        Dim MaxBookingWeeks As Integer = 0
        Dim strWeekEndDay As String = ""
        Dim strMarketDays As String = ""
        Dim weekStart As Date
        Dim intWeek As Integer = 0

        ' Monthly types are handed to the monthly builder before any weekly settings are read.
        If strRentaltype = "Monthly" Or strRentaltype = "CMonthly" Then
            Return ClsMonthlyRental.LoadEndPeroidMonthly(strRentaltype, Loc_TransDate)
        End If
        If Not (strRentaltype = "Weekly" Or strRentaltype = "CWeekly") Then
            Return ""
        End If

        DbObj.SQLQuery = " SELECT spm_num_WeekEndDay, spm_num_MaxBookingWeeks, spm_bln_Sunday, spm_bln_Monday, spm_bln_Tuesday, spm_bln_Wednesday, spm_bln_Thursday, spm_bln_Friday, spm_bln_Saturday FROM Sysparms "
        DbObj.GetDataSet(ds, Cmd)
        If ds.Tables(0).Rows.Count > 0 Then
            strWeekEndDay = ds.Tables(0).Rows(0)(0).ToString
            ' Val turns a missing or non-numeric value into 0, which still yields one week.
            MaxBookingWeeks = CInt(Val(ds.Tables(0).Rows(0)(1).ToString))
            For intDay As Integer = 0 To 6
                ' Columns 2 to 8 are Sunday to Saturday, matching DayOfWeek 0 to 6. Sunday and
                ' Saturday set give "|SUNDAY|SATURDAY".
                If ClsMonthlyRental.IsFlagSet(ds.Tables(0).Rows(0)(intDay + 2)) Then
                    strMarketDays = strMarketDays & "|" & CType(intDay, DayOfWeek).ToString.ToUpper
                End If
            Next
        End If

        ' The week starting point is derived from the transaction date, not from the first market
        ' day.
        weekStart = GetWeekStart(Loc_TransDate, strWeekEndDay)
        ' Weeks with no market date are skipped, up to 53 times. If no market day flag is set, the
        ' loop never runs and the list starts at the current week.
        Do While strMarketDays <> "" AndAlso intWeek < 53 AndAlso ClsMonthlyRental.MarketDates(weekStart, weekStart.AddDays(6), strMarketDays).Count = 0
            weekStart = weekStart.AddDays(7)
            intWeek = intWeek + 1
        Loop
        ' The range is inclusive, so MaxBookingWeeks 3 gives four weeks, and a negative value
        ' gives one.
        For I As Integer = 0 To Math.Max(MaxBookingWeeks, 0)
            If weeks.Length > 0 Then
                weeks.Append("à")
            End If
            ' Each entry spans seven days, for example a week starting on a Sunday runs to the
            ' following Saturday.
            weeks.Append(Format(weekStart, "MM/dd/yyyy") & "-" & Format(weekStart.AddDays(6), "MM/dd/yyyy"))
            weekStart = weekStart.AddDays(7)
        Next
        Return weeks.ToString
    End Function

    ''' <summary>
    ''' Saves a weekly booking: one WeeklyRentals row per booked market date of each week of the
    ''' period, charged at the WeeklyRentalCharges rate of its month and weekday. Takes the arguments
    ''' of ClsMonthlyRental.Save_Monthly and returns the new AccountReceiptId or the error text.
    ''' </summary>
    Public Shared Function Save_Weekly(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, _
                                   ByVal hidSelectedMarketDays As String, ByVal strSelectedMarketDays As String, _
                                   ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, _
                                   ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, _
                                   ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, _
                                   ByVal BookingList As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String
        Return SaveWeeks(3, VendorId, VendorName, RentalDate, hidSelectedMarketDays, PCName, UserId, BoothNumber, RentalChargeId, Quantity, ItemCharge, _
                         ModeOfPayment, ChequeNumber, Reference, BookingList, StrQORBoothNo, CCTransactionType)
    End Function

    ''' <summary>
    ''' Saves a combined-weekly booking: one CombinedWeeklyRentals row per booth and week holding the
    ''' booked market days, charged at the CombinedWeeklyCharges rate of the week's rental month.
    ''' Takes the arguments of ClsMonthlyRental.Save_Monthly and returns the new AccountReceiptId or
    ''' the error text.
    ''' </summary>
    Public Shared Function Save_CWeekly(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, _
                                   ByVal hidSelectedMarketDays As String, ByVal strSelectedMarketDays As String, _
                                   ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, _
                                   ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, _
                                   ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, _
                                   ByVal BookingList As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String
        Return SaveWeeks(5, VendorId, VendorName, RentalDate, hidSelectedMarketDays, PCName, UserId, BoothNumber, RentalChargeId, Quantity, ItemCharge, _
                         ModeOfPayment, ChequeNumber, Reference, BookingList, StrQORBoothNo, CCTransactionType)
    End Function

    ' Weekly (3) and combined-weekly (5) rows of the booked weeks, saved by ClsMonthlyRental.SaveRentalRows
    Private Shared Function SaveWeeks(ByVal RentalTypeId As Integer, ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, _
                                   ByVal hidSelectedMarketDays As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, _
                                   ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, _
                                   ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, _
                                   ByVal BookingList As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String
        Dim ds As New DataSet
        Dim DbObj As New clsDBFunctions
        Dim Cmd As New SqlCommand
        Dim rows As New List(Of ClsMonthlyRental.RentalRow)
        Dim strWeekEndDay As String = ""
        ' Only type 5 is combined. Any other id takes the per-day branch.
        Dim blnCombined As Boolean = (RentalTypeId = 5)

        Try
            DbObj.SQLQuery = " SELECT spm_num_WeekEndDay FROM Sysparms "
            DbObj.GetDataSet(ds, Cmd)
            If ds.Tables(0).Rows.Count > 0 Then
                strWeekEndDay = ds.Tables(0).Rows(0)(0).ToString
            End If

            ' A Nothing result means the booking text could not be turned into rows, and the save
            ' stops before any charge lookup.
            Dim bookings As List(Of ClsMonthlyRental.RentalRow) = ClsMonthlyRental.GetBookings(BookingList, BoothNumber, hidSelectedMarketDays, RentalDate)
            If bookings Is Nothing Then
                Return "Transaction Error"
            End If
            For Each booking As ClsMonthlyRental.RentalRow In bookings
                Dim charges As DataRow
                Dim week As ClsMonthlyRental.RentalRow = Nothing

                ' The booth type's charges: cwc_cur_<Mon>Charge per week, wrc_cur_<Mon><Ddd>Charge per day
                Cmd.Parameters.AddWithValue("@BoothType", booking.BoothType)
                If blnCombined Then
                    DbObj.SQLQuery = " SELECT * FROM CombinedWeeklyCharges WHERE cwc_txt_BoothType = @BoothType "
                Else
                    DbObj.SQLQuery = " SELECT * FROM WeeklyRentalCharges WHERE wrc_txt_BoothType = @BoothType "
                End If
                DbObj.GetDataSet(ds, Cmd)
                Cmd.Parameters.Clear()
                ' A booth type with no charge row aborts the whole save, including bookings
                ' already processed.
                If ds.Tables(0).Rows.Count = 0 Then
                    Return "Transaction Error"
                End If
                charges = ds.Tables(0).Rows(0)

                ' The range is widened to whole weeks: from the start of FromDate's week to the
                ' last day of ToDate's week, limited to the booking's market days.
                For Each dtDate As Date In ClsMonthlyRental.MarketDates(GetWeekStart(booking.FromDate, strWeekEndDay), GetWeekStart(booking.ToDate, strWeekEndDay).AddDays(6), booking.MarketDays)
                    If Not blnCombined Then
                        ' In the weekly branch every market date becomes its own row, with Period
                        ' set to that date.
                        week = booking.ForDates(New List(Of Date) From {dtDate})
                        week.Period = dtDate
                        ' Invariant names keep the column stable across cultures. A Monday in
                        ' January reads wrc_cur_JanMonCharge.
                        week.Charge = GetCharge(charges("wrc_cur_" & dtDate.ToString("MMM", CultureInfo.InvariantCulture) & dtDate.ToString("ddd", CultureInfo.InvariantCulture) & "Charge"))
                        rows.Add(week)
                    Else
                        ' week is reset for each booking. A new combined row starts whenever a
                        ' date falls in a different week from the current row's Period.
                        If week Is Nothing OrElse week.Period <> GetWeekStart(dtDate, strWeekEndDay) Then
                            ' The week is charged at the rate of the month it is rented in, as ListAvailabelBoothsCWeekly prices it
                            Dim dtMonth As Date = clsQuickBoothRental.ApplicableRentalMonth(GetWeekStart(dtDate, strWeekEndDay), True)
                            ' A year before 1900 is treated as no applicable month, so the week's
                            ' own start month is used.
                            If dtMonth.Year < 1900 Then dtMonth = GetWeekStart(dtDate, strWeekEndDay)
                            week = booking.ForDates(New List(Of Date))
                            week.Period = GetWeekStart(dtDate, strWeekEndDay)
                            ' A week priced in March reads cwc_cur_MarCharge. Every date of that
                            ' week shares this single charge.
                            week.Charge = GetCharge(charges("cwc_cur_" & dtMonth.ToString("MMM", CultureInfo.InvariantCulture) & "Charge"))
                            rows.Add(week)
                        End If
                        ' The date is added to the row already stored in rows, so the saved row
                        ' gains it as well.
                        week.Dates.Add(dtDate)
                    End If
                Next
            Next
        Catch ex As Exception
            ' Any failure while building rows returns before SaveRentalRows, so nothing is
            ' written.
            Return "Transaction Error"
        End Try

        ' Rows are saved only after every booking has been priced.
        Return ClsMonthlyRental.SaveRentalRows(RentalTypeId, rows, VendorId, VendorName, PCName, UserId, RentalChargeId, Quantity, ItemCharge, _
                                               ModeOfPayment, ChequeNumber, Reference, StrQORBoothNo, CCTransactionType)
    End Function

    ' First day of the market week holding dtDate: weeks end on Sunday when spm_num_WeekEndDay is 1,
    ' otherwise on Saturday (as ListAvailabelBoothsWeekly reads it)
    Private Shared Function GetWeekStart(ByVal dtDate As Date, ByVal strWeekEndDay As String) As Date
        ' Weekday counts from the chosen first day, starting at 1, and the date moves back by that
        ' count minus one. For a Wednesday, Sunday-first gives 4 and lands on the Sunday three
        ' days earlier. Monday-first gives 3 and lands on the Monday two days earlier. The time of
        ' day is dropped.
        Return dtDate.Date.AddDays(1 - Weekday(dtDate, If(strWeekEndDay = "1", FirstDayOfWeek.Monday, FirstDayOfWeek.Sunday)))
    End Function

    Private Shared Function GetCharge(ByVal value As Object) As Double
        ' An empty charge column counts as zero instead of failing the conversion.
        If IsDBNull(value) Then
            Return 0
        End If
        Return CDbl(value)
    End Function

End Class
