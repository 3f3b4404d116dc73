' Checks a vendor in at a booth for today, records the rental and payment in the database, and
' returns True only when the final write transaction commits. It first reads today's vendor and
' rental type for the booth. Weekly bookings then read a reserved WeeklyRentals row and the day's
' charge, and monthly bookings read a daily entry fee. After an already-checked-in test, it
' commits an AccountReceipts row on its own and reads back its id. A second transaction then
' writes the rentals, payments, balance changes and check-in row, and if that transaction fails
' the committed receipt is deleted in a separate one. Day-pass ("D") check-ins skip the receipt,
' payment and balance steps and write only the check-in row.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Configuration

Partial Public Class clsCheckIn

    ''' <summary>
    ''' Returns False for a non-market day, a booth with no rental row for today, missing
    ''' reservation or charge rows, a booth already checked in, or a database error caught in one of
    ''' the Try blocks. The amount strings are parsed before any Try, so a non-numeric PaymentAmount
    ''' or PaidAmount throws to the caller. DeviceId is stored as the PC name on the receipt and the
    ''' check-in row, and UserId is stored on the receipt.
    ''' </summary>
    Public Shared Function Symeto_CheckInBooth(ByVal BoothNumber As String, ByVal DeviceId As String, ByVal PaymentAmount As String, ByVal PaidAmount As String, ByVal UserId As String) As Boolean
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
        Dim sqlConnection As New SqlConnection(connectionString)
        Dim sqlCommand As New SqlCommand
        Dim dataSet As New DataSet
        Dim dataAdapter As New SqlDataAdapter
        Dim systemDate As Date
        Dim systemTime As String
        Dim RentalYearMonth As String
        Dim currentYear As String
        Dim currentMonth As String
        Dim currentMonthName As String
        Dim currentDayName As String
        Dim stringWriter As StringBuilder = New StringBuilder
        Dim nPaymentAmount As Double = Convert.ToDouble(PaymentAmount.ToString())
        Dim dPaidAmount As Double = Convert.ToDouble(PaidAmount.ToString())
        Dim dRentalCharge As Double
        Dim dOtherChg As Double
        Dim dRecoveryAmount As Double
        Dim dPriorBalance As Double
        Dim dSalesTax As Double
        Dim nAccountReceiptId As Integer
        Dim nOriginalReceiptId As Integer
        Dim nBookingLog As Integer
        Dim nCategory As Integer
        Dim nNoOfCardPass As Integer
        ' Holds wrn_seq_WeeklyRentalId of the reserved weekly row that is found. That row is later
        ' marked deleted before its rented copy is inserted.
        Dim nGoLastMinuteBoothId As Integer
        Dim sBoothType As String
        ' Holds the highest brd_num_DeletionLog for the booth. Today's superseded booth rental
        ' rows are stamped with this value plus one.
        Dim nDeletionLog As Integer
        Dim IsOpen As Boolean
        Dim nProductId As Integer
        Dim sRentalType As String
        ' Every later branch compares this single letter with "W", "M" or "D". The letter decides
        ' which lookups run, whether a receipt is written, and which rows the write transaction
        ' inserts.
        Dim sRentalTypeInitial As String

        Dim nOtherItemCategory As Integer
        Dim nOtherRentalChargeId As Integer

        Dim rValue As Boolean = False
        Dim sVendorId As String = String.Empty
        Dim sVendorName As String = String.Empty
        Dim sAlreadyChecked As String

        sRentalType = String.Empty
        sRentalTypeInitial = String.Empty
        nProductId = 0
        nOriginalReceiptId = 0
        nBookingLog = 0
        nCategory = 0
        nNoOfCardPass = 0
        nDeletionLog = 0
        IsOpen = False
        ' The payment amount is also written as the receipt's recovery amount.
        dRecoveryAmount = nPaymentAmount
        'initialize to blank string
        sBoothType = String.Empty
        sAlreadyChecked = String.Empty

        'start -get system date time 
        systemTime = TimeOfDay.ToString("hh:mm:ss tt")
        ' systemDate keeps the full date and time. Almost every SQL use wraps it in CONVERT style
        ' 101 (mm/dd/yyyy), so only the day counts. The check-in row is the one place it is
        ' written unconverted.
        systemDate = Now

        'Format the date in "mmm" format to get the short form of the month name

        currentMonthName = Today.ToString("MMM")
        'Get the current short day based on the actual calendar date to match the column name in WeeklyRentalCharges table

        currentDayName = Today.ToString("ddd")

        ' All amounts start at zero. A branch that does not set one of them still writes 0.0 into
        ' the matching columns, for example dRentalCharge on a monthly receipt.
        dRentalCharge = 0.0
        dOtherChg = 0.0
        dSalesTax = 0.0
        nAccountReceiptId = 0
        nGoLastMinuteBoothId = 0
        nOtherItemCategory = 0
        nOtherRentalChargeId = 0
        'need to find todays year month for the MOnthlyotherrentals table insert
        'get the current month and year
        currentYear = CStr(System.DateTime.Today.Year)
        currentMonth = CStr(Today.Month)
        ' A single-digit month is padded, so month 3 becomes "03". RentalYearMonth is then the
        ' four-digit year followed by "03", the key written to MonthlyOtherRentals.
        If currentMonth.Length = 1 Then
            currentMonth = "0" & currentMonth
        End If
        RentalYearMonth = currentYear & currentMonth
        dPriorBalance = 0

        ' With the default first day of the week, Weekday(Now()) gives 1 for Sunday through 7 for
        ' Saturday. A result of zero or less from ValidateMarketDay ends the call with False
        ' before any connection is opened.
        If clsGeneral.ValidateMarketDay(Weekday(Now())) <= 0 Then
            Return False
        End If

        'starts get vendor Id, DailyFlag, WeeklyFlag
        sqlConnection.Open()
        ' The Open just above is outside the Try, so a failure to connect propagates to the
        ' caller. The Finally closes the connection once the read phase ends, including when a
        ' GoTo leaves it early.
        sqlCommand.Connection = sqlConnection

        ' Read phase: every lookup reuses one command, adapter and StringBuilder. A missing row or
        ' an exception jumps to DoesNotExist with False, and nothing has been written at that
        ' point.
        Try
            'Get vendor id based on booth number for which the transaction is initiated

            stringWriter.Clear()
            ' Comparing CONVERT style 101 strings matches any time of day on today's date. Only
            ' the first returned row supplies the vendor id and the rental type.
            stringWriter.Append(" SELECT brd_num_VendorId, brd_num_RentalType ")
            stringWriter.Append(" FROM BoothRentaldates ")
            stringWriter.Append(" WHERE brd_txt_BoothNumber = @BoothNumber ")
            stringWriter.Append(" AND CONVERT(VARCHAR(12), brd_dtm_RentalDate, 101)  = CONVERT(VARCHAR(12), GETDATE(), 101) ")

            sqlCommand.CommandText = stringWriter.ToString
            sqlCommand.CommandType = CommandType.Text
            sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

            dataSet = New DataSet
            dataSet.Clear()
            dataAdapter.SelectCommand = sqlCommand
            dataAdapter.Fill(dataSet)
            ' Parameters are cleared after each fill because the same SqlCommand runs every
            ' statement, and a leftover parameter would carry into the next one.
            sqlCommand.Parameters.Clear()

            If dataSet.Tables(0).Rows.Count > 0 Then
                ' The vendor id stays a string for the SQL parameters and is converted with CInt
                ' only for the helper calls after the read phase.
                sVendorId = dataSet.Tables(0).Rows(0).Item(0).ToString
                sRentalType = dataSet.Tables(0).Rows(0).Item(1).ToString
                'Need to get rentaltype initial
                's_rt_RentalType contains "Weekly, Monthly, Daily". It has to convert to W, M, D for WeeklyRentals, Monthly... table

                sRentalTypeInitial = ClsTransactions.GetRentalTypeInitials(sRentalType)

                'need to get vendorname 
                sVendorName = clsGeneral.ValidateVendorID(sVendorId)
            Else : rValue = False : GoTo DoesNotExist
            End If

            'Need to get rental charges for the renewing the booth
            'weekly rental needs to have the category information for figuring out the 2 item in different charges
            'for monthly and daily reference information will not be available 
            'need to use otherrental Charges table for the monthly and daily cases

            'need to use weekly rentals table booth type info for prediciton of the proper rental charge and other charge
            'start get booth type, Weekly rental charges, last minute Rental Charge
            'WEEKLY RENTAL TRANSACTION
            If sRentalTypeInitial.Equals("W") Then
                'Get original Account receipt number from weeklyrentals table

                stringWriter.Clear()
                ' Selects this vendor's reserved, not yet rented and undeleted weekly row for this
                ' booth today. Ordering by the sequence id means the lowest id is taken when
                ' several match. Its receipt id becomes the original receipt of the rented copy,
                ' and its product, category, card passes and booth type are carried over.
                stringWriter.Append(" SELECT wrn_num_ProductId, wrn_num_AccountReceiptId, ")
                stringWriter.Append(" wrn_num_BookingLog, wrn_num_Category, wrn_num_NoofCardPass, wrn_txt_BoothType, wrn_seq_WeeklyRentalId ")
                stringWriter.Append(" FROM WeeklyRentals ")
                stringWriter.Append(" WHERE wrn_num_vendorID = @VendorId ")
                stringWriter.Append(" AND CONVERT(VARCHAR(12), wrn_dtm_RentalWeekday, 101) = CONVERT(VARCHAR(12), @CurrentDate , 101) ")
                stringWriter.Append(" AND wrn_txt_BoothNumber = @BoothNumber ")
                stringWriter.Append(" AND wrn_bln_ReservedOnly= 'true' ")
                '**************************
                '04/28/2016 - CHANGE WRN_NUM_DELETIONLOG TO 0
                '**************************
                stringWriter.Append(" AND wrn_bln_rented = 'false' AND wrn_num_deletionlog = 0 ORDER BY wrn_seq_WeeklyRentalID  ")

                sqlCommand.CommandText = stringWriter.ToString
                sqlCommand.CommandType = CommandType.Text

                sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                sqlCommand.Parameters.AddWithValue("@CurrentDate", systemDate)
                sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

                dataSet = New DataSet
                dataSet.Clear()
                dataAdapter.SelectCommand = sqlCommand
                dataAdapter.Fill(dataSet)

                'Clear parameters from sqlcommand
                sqlCommand.Parameters.Clear()

                ' If no reserved weekly row exists, the weekly check-in cannot continue and False
                ' is returned.
                If dataSet.Tables(0).Rows.Count > 0 Then
                    'If , this transaction is symeto reserved
                    nProductId = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(0).ToString())
                    ' Each value goes through ToString and Convert.ToInt32. A NULL column yields
                    ' an empty string, which throws, and the Catch then returns False.
                    nOriginalReceiptId = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(1).ToString())
                    nBookingLog = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(2).ToString())
                    nCategory = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(3).ToString())
                    nNoOfCardPass = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(4).ToString())
                    sBoothType = dataSet.Tables(0).Rows(0).Item(5).ToString()
                    nGoLastMinuteBoothId = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(6).ToString())
                Else : rValue = False : GoTo DoesNotExist
                End If

                stringWriter.Clear()
                ' The charge column is named by concatenating today's month and weekday
                ' abbreviations, so "Mar" and "Tue" select wrc_cur_MarTueCharge. Only the booth
                ' type is passed as a parameter, and the abbreviations follow the current culture.
                stringWriter.Append(" SELECT wrc_cur_" & currentMonthName & currentDayName & "Charge " & _
                    "FROM WeeklyRentalCharges WHERE wrc_txt_BoothType = @BoothType ")

                sqlCommand.CommandText = stringWriter.ToString
                sqlCommand.CommandType = CommandType.Text
                sqlCommand.Parameters.AddWithValue("@BoothType", sBoothType)

                dataSet = New DataSet
                dataSet.Clear()
                dataAdapter.SelectCommand = sqlCommand
                dataAdapter.Fill(dataSet)
                'Clear parameters from sqlcommand
                sqlCommand.Parameters.Clear()

                If dataSet.Tables(0).Rows.Count > 0 Then
                    ' dRentalCharge is today's weekly charge. It later decides IsOpen, fills the
                    ' rental charge columns, and sets both vendor balance adjustments.
                    dRentalCharge = Convert.ToDouble(dataSet.Tables(0).Rows(0).Item(0).ToString)
                Else : rValue = False : GoTo DoesNotExist
                End If


                '*********************************************
                'Get the latest deletionLog number
                stringWriter.Clear()
                ' MAX over all of this booth's BoothRentalDates rows always yields one row, so the
                ' count check passes. A NULL maximum would make Convert.ToInt32 throw, and the
                ' Catch would return False.
                stringWriter.Append(" SELECT MAX(brd_num_DeletionLog) FROM Boothrentaldates ")
                stringWriter.Append(" WHERE brd_txt_BoothNumber = @BoothNumber ")

                sqlCommand.CommandText = stringWriter.ToString
                sqlCommand.CommandType = CommandType.Text
                sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

                dataSet = New DataSet
                dataSet.Clear()
                dataAdapter.SelectCommand = sqlCommand
                dataAdapter.Fill(dataSet)
                'Clear parameters from sqlcommand
                sqlCommand.Parameters.Clear()

                If dataSet.Tables(0).Rows.Count > 0 Then
                    nDeletionLog = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(0).ToString)
                Else : rValue = False : GoTo DoesNotExist
                End If
                'ELSE IF, the transaction is a monthly entryfee rental 
            ElseIf sRentalTypeInitial.Equals("M") Then

                stringWriter.Clear()
                ' The monthly branch reads the category and id of the charge whose description is
                ' "Daily Entry Fee". If several rows share that description, the first returned
                ' row is used.
                stringWriter.Append(" SELECT orc_num_OtherItemCategory, orc_seq_otherRentalChargeId ")
                stringWriter.Append(" FROM OtherRentalCharges ")
                stringWriter.Append(" WHERE orc_txt_Description = @DailyEntryFeeText ")

                sqlCommand.CommandText = stringWriter.ToString
                sqlCommand.CommandType = CommandType.Text
                sqlCommand.Parameters.AddWithValue("@DailyEntryFeeText", "Daily Entry Fee")
                dataSet = New DataSet
                dataSet.Clear()
                dataAdapter.SelectCommand = sqlCommand
                dataAdapter.Fill(dataSet)
                'Clear parameters from sqlcommand
                sqlCommand.Parameters.Clear()
                ' The category goes into MonthlyOtherRentals and PaymentbyServiceDate, and the
                ' charge id goes into MonthlyOtherRentals.
                If dataSet.Tables(0).Rows.Count > 0 Then
                    nOtherItemCategory = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(0).ToString)
                    nOtherRentalChargeId = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(1).ToString)
                Else : rValue = False : GoTo DoesNotExist
                End If
                'Need to get boothtype and fee for the specific booothnumber for which the transaction is initiated

                stringWriter.Clear()
                ' The booth type for a monthly booth comes from its Layouts row, not from a rental
                ' row, and it selects the fee row read next.
                stringWriter.Append(" SELECT lay_txt_BoothType ")
                stringWriter.Append(" FROM Layouts ")
                stringWriter.Append(" WHERE lay_txt_BoothNumber = @BoothNumber ")

                sqlCommand.CommandText = stringWriter.ToString
                sqlCommand.CommandType = CommandType.Text

                sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

                dataSet = New DataSet
                dataSet.Clear()
                dataAdapter.SelectCommand = sqlCommand
                dataAdapter.Fill(dataSet)

                'Clear parameters from sqlcommand
                sqlCommand.Parameters.Clear()

                If dataSet.Tables(0).Rows.Count > 0 Then
                    sBoothType = dataSet.Tables(0).Rows(0).Item(0).ToString()

                Else : rValue = False : GoTo DoesNotExist
                End If

                stringWriter.Clear()
                ' Reads today's fee from WeeklyRentalCharges, with the column named by the same
                ' month and weekday abbreviations used in the weekly branch. The result becomes
                ' dOtherChg, while dRentalCharge stays 0.0 for monthly booths.
                stringWriter.Append(" SELECT awrc_cur_" & currentMonthName & currentDayName & "Charge " & _
                    "FROM WeeklyRentalCharges WHERE wrc_txt_BoothType = @BoothType ")

                sqlCommand.CommandText = stringWriter.ToString
                sqlCommand.CommandType = CommandType.Text
                sqlCommand.Parameters.AddWithValue("@BoothType", sBoothType)

                dataSet = New DataSet
                dataSet.Clear()
                dataAdapter.SelectCommand = sqlCommand
                dataAdapter.Fill(dataSet)
                'Clear parameters from sqlcommand
                sqlCommand.Parameters.Clear()

                If dataSet.Tables(0).Rows.Count > 0 Then
                    ' dOtherChg is the entry fee. It is written to the receipt's other charge, to
                    ' DailyPayments and MonthlyOtherRentals, and as the daily rent in
                    ' PaymentbyServiceDate.
                    dOtherChg = Convert.ToDouble(dataSet.Tables(0).Rows(0).Item(0).ToString)

                Else : rValue = False : GoTo DoesNotExist
                End If
            End If

            'end of if else for weekly anf monthly
        Catch ex As Exception
            ' Any exception in the lookups ends the call with False. The Finally below still runs
            ' and closes the connection.
            rValue = False
            GoTo DoesNotExist
        Finally
            ' Closing here releases the connection before the helper calls below and before each
            ' write phase opens it again.
            sqlConnection.Close()
        End Try
        ' Every failure above jumps past this point, so sVendorId holds the vendor found for the
        ' booth. The helper's result is a list that is compared with the booth number just below.
        sAlreadyChecked = CheckIfAlreadyCheckedIN(CInt(sVendorId))
        'End of check if already checked
        'end of vendor, booth template info 
        dPriorBalance = CDbl(ClsVendors.GetVendorBalanceDue(CInt(sVendorId)))

        ' Negates the balance due returned by ClsVendors, so a balance due of 15 is stored as a
        ' prior balance of -15. The value is used only on the receipt insert.
        dPriorBalance = dPriorBalance * -1

        ' A booth that is one of the items in the returned list counts as already checked in, and
        ' the method then returns False without writing anything.
        If Not CompareboothswithCheckedinbooths(sAlreadyChecked, BoothNumber) Then

            'start insert account receipts row
            'For a day pass transaction, record insert into account receipts is not needed
            If Not sRentalTypeInitial.Equals("D") Then
                ' The receipt insert runs in its own transaction and commits before anything else
                ' is written. Every later row needs the id that this row generates.
                Dim sqlTx As SqlTransaction
                sqlConnection.Open()
                sqlCommand.Connection = sqlConnection
                sqlTx = sqlConnection.BeginTransaction()
                sqlCommand.Transaction = sqlTx
                Try
                    ' A receipt stays open when a non-monthly payment differs from the rental
                    ' charge. A weekly charge of 40 paid with 40 gives False, and the same charge
                    ' paid with 25 gives True. Monthly receipts are always closed.
                    If nPaymentAmount = dRentalCharge Then
                        IsOpen = False
                    ElseIf sRentalTypeInitial.Equals("M") Then ' monthly mall, to-be-paid event
                        IsOpen = False
                    Else
                        IsOpen = True
                    End If

                    stringWriter.Clear()
                    stringWriter.Append(" INSERT INTO AccountReceipts ")
                    stringWriter.Append(" (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, arc_cur_RentalChg, ")
                    stringWriter.Append(" arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, arc_cur_PriorBalance, ")
                    stringWriter.Append(" arc_num_UserId, arc_cur_RecoveryAmount, arc_num_RentalType, ")
                    stringWriter.Append(" arc_dtm_SystemDate, arc_bln_ReservedOnly, arc_txt_PCName, ")
                    stringWriter.Append(" arc_dtm_SystemTime) ")
                    stringWriter.Append(" VALUES ")
                    ' BillDate and SystemDate pass through CONVERT style 101 and are stored
                    ' without a time of day. The time is kept separately as the string in
                    ' arc_dtm_SystemTime.
                    stringWriter.Append(" (@VendorId, @VendorName, CONVERT(VARCHAR(12), @BillDate, 101), @RentalCharge, ")
                    stringWriter.Append(" @OtherCharge, @PaidAmount, @IsOpen, @PriorBalance,  ")
                    stringWriter.Append(" @UserId, @RecoveryAmount, @RentalType, ")
                    stringWriter.Append(" CONVERT(VARCHAR(12), @SystemDate, 101), @ReserverdOnly, @PCName, ")
                    stringWriter.Append(" @SystemTime) ")

                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    sqlCommand.Parameters.AddWithValue("@VendorName", sVendorName)
                    sqlCommand.Parameters.AddWithValue("@BillDate", systemDate)
                    sqlCommand.Parameters.AddWithValue("@RentalCharge", dRentalCharge)
                    sqlCommand.Parameters.AddWithValue("@OtherCharge", dOtherChg)
                    sqlCommand.Parameters.AddWithValue("@PaidAmount", dPaidAmount)
                    sqlCommand.Parameters.AddWithValue("@PriorBalance", dPriorBalance)
                    sqlCommand.Parameters.AddWithValue("@IsOpen", IsOpen)
                    sqlCommand.Parameters.AddWithValue("@UserId", UserId)
                    sqlCommand.Parameters.AddWithValue("@RecoveryAmount", dRecoveryAmount)
                    sqlCommand.Parameters.AddWithValue("@RentalType", sRentalType)
                    sqlCommand.Parameters.AddWithValue("@SystemDate", systemDate)
                    ' Check-in receipts are always written with ReservedOnly set to False.
                    sqlCommand.Parameters.AddWithValue("@ReserverdOnly", False)
                    sqlCommand.Parameters.AddWithValue("@PCName", DeviceId)

                    sqlCommand.Parameters.AddWithValue("@SystemTime", systemTime)

                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.Parameters.Clear()
                    ' Once this commits, the receipt persists. Of the later failures, only the
                    ' error path of the write transaction removes it again.
                    sqlTx.Commit()
                Catch ex As Exception
                    sqlTx.Rollback()
                    rValue = False
                    GoTo DoesNotExist
                Finally
                    sqlConnection.Close()
                End Try
                'end insert account receipts table
                'starts get receipt number
                sqlConnection.Open()
                ' The new id is not returned by the insert. It is looked up by the values the
                ' insert just stored, on a fresh open of the connection.
                sqlCommand.Connection = sqlConnection

                Try
                    stringWriter.Clear()
                    stringWriter.Append(" SELECT arc_seq_AccountReceiptId ")
                    stringWriter.Append(" FROM AccountReceipts ")
                    stringWriter.Append(" WHERE CONVERT(VARCHAR(12), arc_dtm_SystemDate, 101) = CONVERT(VARCHAR(12), @SystemDate, 101) ")
                    ' The new receipt is found again by its vendor, device, date and time to the
                    ' second. The systemTime string written by the insert must be passed here
                    ' unchanged. Receipts sharing all of these are not told apart, and the first
                    ' row returned is taken.
                    stringWriter.Append(" AND arc_dtm_SystemTime = @SystemTime ")
                    stringWriter.Append(" AND arc_num_VendorId = @VendorId AND arc_txt_PCName = @PCName ")


                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text

                    sqlCommand.Parameters.AddWithValue("@SystemDate", systemDate)
                    sqlCommand.Parameters.AddWithValue("@SystemTime", systemTime)
                    sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    sqlCommand.Parameters.AddWithValue("@PCName", DeviceId)

                    dataSet = New DataSet
                    dataSet.Clear()
                    dataAdapter.SelectCommand = sqlCommand
                    dataAdapter.Fill(dataSet)
                    'Clear parameters from sqlcommand
                    sqlCommand.Parameters.Clear()

                    ' If no receipt matches, False is returned and no rental, payment or check-in
                    ' rows are written.
                    If dataSet.Tables(0).Rows.Count > 0 Then
                        ' nAccountReceiptId links every row written in the next transaction to
                        ' this receipt. For a day pass it stays 0.
                        nAccountReceiptId = Convert.ToInt32(dataSet.Tables(0).Rows(0).Item(0).ToString)
                    Else : rValue = False : GoTo DoesNotExist
                    End If
                Catch ex As Exception
                    rValue = False
                    GoTo DoesNotExist
                Finally
                    sqlConnection.Close()
                End Try
                'end of get receipt number
            End If 'Not rental Type is 'D'

            'start insert weekly rentals
            sqlConnection.Open()
            ' Everything from here to the check-in row runs in one transaction: rental rows,
            ' payments, vendor balance and check-in all commit together or roll back together.
            sqlCommand.Connection = sqlConnection
            Dim sqlTx2 As SqlTransaction
            sqlTx2 = sqlConnection.BeginTransaction()
            sqlCommand.Transaction = sqlTx2
            Try
                If sRentalTypeInitial.Equals("W") Then

                    'First update old record deletion log
                    'ADDED 06/22/10: BEFORE INSERTING WE NEED TO MAKE SURE IF THE PREVIOUS RENTAL HAS BEEN DELETED
                    'SO IF THE VENDOR IN SWAPPED AND ONLY COMES ONCE PER DAY CAN TRANSACT MULTIPLE TIMES
                    stringWriter.Clear()
                    ' Setting the deletion log to 1 on the reserved row found earlier takes it out
                    ' of the reservation query, which requires a deletion log of 0. The same
                    ' reservation therefore cannot be picked up again.
                    stringWriter.Append(" UPDATE WeeklyRentals SET wrn_num_DeletionLog = 1 WHERE wrn_seq_WeeklyRentalId = @WeeklyRentalId ")


                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.Parameters.AddWithValue("@WeeklyRentalId", nGoLastMinuteBoothId)

                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.Parameters.Clear()

                    stringWriter.Clear()
                    ' The rented copy keeps the reserved row's booth type, product, category and
                    ' card passes. It points to the new receipt and records the reserved row's
                    ' receipt as its original receipt. It is flagged reserved and rented, with
                    ' booking log 1 and deletion log 0.
                    stringWriter.Append(" INSERT INTO WeeklyRentals ")
                    stringWriter.Append(" (wrn_txt_BoothType, wrn_txt_BoothNumber, wrn_num_NoOfCardPass, wrn_num_vendorID, ")
                    stringWriter.Append(" wrn_dtm_RentalWeekday, wrn_num_ProductID, wrn_bln_BoothReserved, wrn_num_AccountReceiptID, ")
                    stringWriter.Append(" wrn_num_Deletionlog, wrn_num_BookingLog, wrn_cur_RentalCharges, wrn_cur_SalesTax, ")
                    stringWriter.Append(" wrn_cur_secLevelTax, wrn_bln_DoNotRenew, wrn_num_Category, wrn_bln_rented, ")
                    stringWriter.Append(" wrn_num_OriginalReceiptID,wrn_bln_Absentee) ")
                    stringWriter.Append(" VALUES ")
                    stringWriter.Append(" (@BoothType, @BoothNumber, @NoOfCardPass, @VendorId, ")
                    stringWriter.Append(" CONVERT(VARCHAR(12), @RentalWeekDay, 101), @ProductId, @BoothReserved, @AccountReceiptId, ")
                    stringWriter.Append(" @DeletionLog, @BookingLog, @RentalCharges, @SalesTax, ")
                    stringWriter.Append(" @SecSalesTax, @DoNotRenew, @Category, @RentedFlag, ")
                    stringWriter.Append(" @OrgReceiptId, @AbsenteeFlag) ")

                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.Parameters.AddWithValue("@BoothType", sBoothType)
                    sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                    sqlCommand.Parameters.AddWithValue("@NoOfCardPass", nNoOfCardPass)
                    sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    sqlCommand.Parameters.AddWithValue("@RentalWeekDay", systemDate)
                    sqlCommand.Parameters.AddWithValue("@ProductId", nProductId)
                    sqlCommand.Parameters.AddWithValue("@BoothReserved", True)
                    sqlCommand.Parameters.AddWithValue("@AccountReceiptId", nAccountReceiptId)
                    sqlCommand.Parameters.AddWithValue("@DeletionLog", 0)
                    sqlCommand.Parameters.AddWithValue("@BookingLog", 1)
                    sqlCommand.Parameters.AddWithValue("@RentalCharges", dRentalCharge)
                    ' dSalesTax is never changed from 0.0 in this method, so both tax columns here
                    ' receive 0.
                    sqlCommand.Parameters.AddWithValue("@SalesTax", dSalesTax)
                    sqlCommand.Parameters.AddWithValue("@SecSalesTax", dSalesTax)
                    sqlCommand.Parameters.AddWithValue("@DoNotRenew", False)
                    sqlCommand.Parameters.AddWithValue("@Category", nCategory)
                    sqlCommand.Parameters.AddWithValue("@RentedFlag", True)
                    sqlCommand.Parameters.AddWithValue("@OrgReceiptId", nOriginalReceiptId)
                    sqlCommand.Parameters.AddWithValue("@AbsenteeFlag", False)
                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.Parameters.Clear()

                    'start update the boothrental dates table for old record deletion and insert new record
                    stringWriter.Clear()
                    ' Retires today's live rows for this vendor, booth and rental type by stamping
                    ' them with the highest deletion log plus one. If the highest is 2, they
                    ' become 3. Only rows still at 0 are touched, so rows retired earlier keep
                    ' their numbers.
                    stringWriter.Append(" UPDATE Boothrentaldates ")
                    stringWriter.Append(" SET brd_num_DeletionLog = @DeletionLog ")
                    stringWriter.Append(" WHERE brd_dtm_RentalDate = CONVERT(VARCHAR(12), @RentalDate, 101) ")
                    '**********************************************
                    stringWriter.Append(" AND brd_num_DeletionLog = 0 ")
                    '**********************************************
                    stringWriter.Append(" AND brd_num_VendorID = @VendorId ")
                    stringWriter.Append(" AND brd_num_RentalType = @RentalType ")
                    stringWriter.Append(" AND brd_txt_BoothNumber = @BoothNumber ")

                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text

                    sqlCommand.Parameters.AddWithValue("@DeletionLog", nDeletionLog + 1)
                    sqlCommand.Parameters.AddWithValue("@RentalDate", systemDate)
                    sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    sqlCommand.Parameters.AddWithValue("@RentalType", sRentalType)
                    sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.Parameters.Clear()
                    'end of update the boothrental dates table for old record deletion
                    'start insert new rentals
                    'ADDED 24 Jul 2009 - GoLastMinute weekly rental transaction needs to create a new transaction
                    stringWriter.Clear()
                    ' The inserted row has deletion log 0 and the new receipt id, and becomes
                    ' today's live booth rental row for the booth. Its rental date and start date
                    ' are both today.
                    stringWriter.Append(" INSERT INTO BoothRentalDates ")
                    stringWriter.Append(" (brd_num_AccountReceiptId, brd_num_Category, brd_dtm_RentalDate, brd_txt_BoothNumber, ")
                    stringWriter.Append(" brd_num_DeletionLog, brd_num_VendorId, brd_num_ProductId, brd_num_RentalType, ")
                    stringWriter.Append(" brd_txt_BoothType, brd_cur_RentalCharges, brd_dtm_RentalStartDate, brd_bln_BoothReserved) ")
                    stringWriter.Append(" VALUES ")
                    stringWriter.Append(" (@AccountReceiptId, @Category, CONVERT(VARCHAR(12), @RentalDate, 101), @BoothNumber, ")
                    stringWriter.Append(" @DeletionLog, @VendorId, @ProductId, @RentalType, ")
                    stringWriter.Append(" @BoothType, @RentalCharges, CONVERT(VARCHAR(12), @RentalStartDate, 101), @ReservedFlag) ")

                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text
                    sqlCommand.Parameters.AddWithValue("@AccountReceiptId", nAccountReceiptId)
                    sqlCommand.Parameters.AddWithValue("@Category", nCategory)
                    sqlCommand.Parameters.AddWithValue("@RentalDate", systemDate)
                    sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                    sqlCommand.Parameters.AddWithValue("@DeletionLog", 0)
                    sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    sqlCommand.Parameters.AddWithValue("@ProductId", nProductId)
                    sqlCommand.Parameters.AddWithValue("@RentalType", sRentalType)
                    sqlCommand.Parameters.AddWithValue("@BoothType", sBoothType)
                    sqlCommand.Parameters.AddWithValue("@RentalCharges", dRentalCharge)
                    sqlCommand.Parameters.AddWithValue("@RentalStartDate", systemDate)
                    sqlCommand.Parameters.AddWithValue("@ReservedFlag", True)

                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.Parameters.Clear()
                    'end insert new rentals
                    'ELSE IF , the transaction is monthly entry fee
                ElseIf sRentalTypeInitial.Equals("M") Then

                    stringWriter.Clear()
                    ' For a monthly booth, the entry fee is recorded as a fully paid daily
                    ' payment: item type "R", rental id 0, and amount and paid amount both equal
                    ' to the fee.
                    stringWriter.Append(" INSERT INTO DailyPayments ")
                    stringWriter.Append(" (dlp_num_AccountReceiptId, dlp_dtm_RentalDay, dlp_txt_ItemType, ")
                    stringWriter.Append(" dlp_num_RentalId, dlp_cur_Amount, dlp_cur_PaidAmt) ")
                    stringWriter.Append(" VALUES ")
                    stringWriter.Append(" (@AccountReceiptId, CONVERT(VARCHAR(12), @RentalDay, 101), @ItemType, ")
                    stringWriter.Append(" @RentalId, @Amount, @PaidAmount) ")

                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text

                    sqlCommand.Parameters.AddWithValue("@AccountReceiptId", nAccountReceiptId)
                    sqlCommand.Parameters.AddWithValue("@RentalDay", systemDate)
                    sqlCommand.Parameters.AddWithValue("@ItemType", "R")
                    sqlCommand.Parameters.AddWithValue("@RentalId", 0)
                    sqlCommand.Parameters.AddWithValue("@Amount", dOtherChg)
                    sqlCommand.Parameters.AddWithValue("@PaidAmount", dOtherChg)

                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.Parameters.Clear()
                    'entry for entry fee

                    stringWriter.Clear()
                    ' Adds a MonthlyOtherRentals row for the current year-month with quantity 1,
                    ' under the entry fee's charge id and category. Unit price and unit rental
                    ' price both equal the fee. The reference is the booth number, " - ", and
                    ' today's date formatted "MMM dd, yyyy".
                    stringWriter.Append(" INSERT INTO MonthlyOtherRentals ")
                    stringWriter.Append(" (mor_num_VendorId, mor_num_OtherRentalChargeId, mor_txt_RentalYearMonth, mor_num_Quantity, ")
                    stringWriter.Append(" mor_num_AccountRecieptId, mor_bln_Reserved, mor_cur_UnitPrice, mor_cur_SalesTax, ")
                    stringWriter.Append(" mor_cur_SecLevelTax, mor_cur_UnitRentalPrice, mor_num_Category, mor_txt_Reference, mor_txt_BoothNumber) ")
                    stringWriter.Append(" VALUES ")
                    stringWriter.Append(" (@VendorId, @OtherChargeId, @RentalYearMonth, @Quantity, ")
                    stringWriter.Append(" @AccountReceiptId, @ReservedFlag, @UnitPrice, @SalesTax, ")
                    stringWriter.Append(" @SecLevelTax, @UnitRentalPrice, @Category, @Reference, @BoothNumber) ")

                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text

                    sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    sqlCommand.Parameters.AddWithValue("@OtherChargeId", nOtherRentalChargeId)
                    sqlCommand.Parameters.AddWithValue("@RentalYearMonth", RentalYearMonth)
                    sqlCommand.Parameters.AddWithValue("@Quantity", 1)
                    sqlCommand.Parameters.AddWithValue("@AccountReceiptId", nAccountReceiptId)
                    sqlCommand.Parameters.AddWithValue("@ReservedFlag", False)
                    sqlCommand.Parameters.AddWithValue("@UnitPrice", dOtherChg)
                    sqlCommand.Parameters.AddWithValue("@SalesTax", dSalesTax)
                    sqlCommand.Parameters.AddWithValue("@SecLevelTax", dSalesTax)
                    sqlCommand.Parameters.AddWithValue("@UnitRentalPrice", dOtherChg)
                    sqlCommand.Parameters.AddWithValue("@Category", nOtherItemCategory)
                    sqlCommand.Parameters.AddWithValue("@Reference", BoothNumber & " - " & System.DateTime.Today.ToString("MMM dd, yyyy"))
                    sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.Parameters.Clear()
                End If

                'Monthly payment is posted under otherrentalcharges category

                'start update existing vendor balance due and update sales transaction no

                'For a day pass transaction, balance due is not needed
                If Not sRentalTypeInitial.Equals("D") Then
                    'Update Vendors Table For The Account on Balance Field. Update is needed only for Days that rental week is not active.
                    If nPaymentAmount = 0 Then
                        'Additionally, record symeto information
                        'scenario is like vendor has paid during the symeto swap period and did a payment not getting a booth
                        'then later during the same period may be next day or week booth is allocated
                        'then all the costs are set to zero  needs to process as a new record
                        'vendors account has to be updated 
                        stringWriter.Clear()
                        stringWriter.Append(" UPDATE Vendors ")
                        stringWriter.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative ")
                        stringWriter.Append(" WHERE ven_seq_VendorID = @VendorId ")

                        sqlCommand.CommandText = stringWriter.ToString
                        sqlCommand.CommandType = CommandType.Text
                        'As per modeofpayment is zero, balance is carried forward and is updated in Vendors table
                        sqlCommand.Parameters.AddWithValue("@RentalChargeNegative", dRentalCharge * -1)
                        sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)

                        sqlCommand.ExecuteNonQuery()
                        sqlCommand.Parameters.Clear()
                    ElseIf nPaymentAmount <> 0 Then

                        stringWriter.Clear()
                        ' A non-zero payment is recorded against the new receipt with mode of
                        ' payment 1 and category 0. Paid date and system date are both today
                        ' without a time.
                        stringWriter.Append(" INSERT INTO Payments ")
                        stringWriter.Append(" (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                        stringWriter.Append(" pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment) ")
                        stringWriter.Append(" VALUES ")
                        stringWriter.Append(" (@AccountReceiptId, @AmountPaid, CONVERT(VARCHAR(12), @DatePaid, 101), ")
                        stringWriter.Append(" CONVERT(VARCHAR(12), @SystemDate, 101), @Category, @ModeOfPayment) ")

                        sqlCommand.CommandText = stringWriter.ToString
                        sqlCommand.CommandType = CommandType.Text

                        sqlCommand.Parameters.AddWithValue("@AccountReceiptId", nAccountReceiptId)
                        sqlCommand.Parameters.AddWithValue("@AmountPaid", nPaymentAmount)
                        sqlCommand.Parameters.AddWithValue("@DatePaid", systemDate)
                        sqlCommand.Parameters.AddWithValue("@SystemDate", systemDate)
                        sqlCommand.Parameters.AddWithValue("@Category", 0)
                        sqlCommand.Parameters.AddWithValue("@ModeOfPayment", 1)

                        sqlCommand.ExecuteNonQuery()
                        sqlCommand.Parameters.Clear()

                        Dim psd_TransactionType As String = String.Empty
                        Dim psd_BoothType As String = String.Empty
                        ' The psd_ locals collect the values that differ by rental type, so the
                        ' PaymentbyServiceDate insert below can be shared by weekly and monthly
                        ' check-ins.
                        Dim psd_PaymentAmount As Double = nPaymentAmount
                        Dim psd_DailyRent As Double = 0.0
                        Dim psd_Category As Integer = 0

                        'setting item type other rental / Booth rental
                        'boothtype / entry fee
                        'rentalcharge / other charge
                        'category 
                        If sRentalTypeInitial.Equals("M") Then
                            psd_TransactionType = "O"
                            psd_BoothType = "Daily Entry Fee"
                            psd_DailyRent = dOtherChg
                            psd_Category = nOtherItemCategory
                        ElseIf sRentalTypeInitial.Equals("W") Then
                            psd_TransactionType = "B"
                            psd_BoothType = sBoothType
                            psd_DailyRent = dRentalCharge
                            psd_Category = nCategory
                        End If

                        'Insert into PaymentByServiceDate 
                        stringWriter.Clear()
                        ' The PaymentbyServiceDate row covers one space, with today as the market,
                        ' paid and system date, and no advance payment. The discount column
                        ' receives dSalesTax, which is 0 here.
                        stringWriter.Append(" INSERT INTO PaymentbyServiceDate ")
                        stringWriter.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                        stringWriter.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                        stringWriter.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                        stringWriter.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")
                        stringWriter.Append(" VALUES ")
                        stringWriter.Append(" (@AccountReceiptId, @VendorId, @BoothType, @RentalType, ")
                        stringWriter.Append(" @Type, @ModeOfPayment, @AmountPaid, CONVERT(VARCHAR(12), @DatePaid, 101), ")
                        stringWriter.Append(" CONVERT(VARCHAR(12), @SystemDate, 101), CONVERT(VARCHAR(12), @MarketDate, 101), @NoOfSpaces, @DailyRent, ")
                        stringWriter.Append(" @Category, @Discount, @AdvancePayFlag) ")

                        sqlCommand.CommandText = stringWriter.ToString
                        sqlCommand.CommandType = CommandType.Text

                        sqlCommand.Parameters.AddWithValue("@AccountReceiptId", nAccountReceiptId)
                        sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                        sqlCommand.Parameters.AddWithValue("@BoothType", psd_BoothType)
                        sqlCommand.Parameters.AddWithValue("@RentalType", sRentalTypeInitial)
                        sqlCommand.Parameters.AddWithValue("@Type", psd_TransactionType)
                        sqlCommand.Parameters.AddWithValue("@ModeOfPayment", 1)
                        sqlCommand.Parameters.AddWithValue("@AmountPaid", PaymentAmount)
                        sqlCommand.Parameters.AddWithValue("@DatePaid", systemDate)
                        sqlCommand.Parameters.AddWithValue("@SystemDate", systemDate)
                        sqlCommand.Parameters.AddWithValue("@MarketDate", systemDate)
                        sqlCommand.Parameters.AddWithValue("@NoOfSpaces", 1)
                        sqlCommand.Parameters.AddWithValue("@DailyRent", psd_DailyRent)
                        sqlCommand.Parameters.AddWithValue("@Category", psd_Category)
                        sqlCommand.Parameters.AddWithValue("@Discount", dSalesTax)
                        sqlCommand.Parameters.AddWithValue("@AdvancePayFlag", False)

                        sqlCommand.ExecuteNonQuery()
                        sqlCommand.Parameters.Clear()

                        ' This also adds to the balance. Rental 40 and payment 25 add -15; an
                        ' overpayment of 50 adds +10. Monthly entry fees never reach this update.
                        If nPaymentAmount <> dRentalCharge And sRentalTypeInitial.Equals("W") Then
                            'Update Vendors Table For The Account on Balance Field.
                            stringWriter.Clear()
                            stringWriter.Append(" UPDATE Vendors ")
                            stringWriter.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative ")
                            stringWriter.Append(" WHERE ven_seq_VendorID = @VendorId ")

                            sqlCommand.CommandText = stringWriter.ToString
                            sqlCommand.CommandType = CommandType.Text
                            sqlCommand.Parameters.AddWithValue("@RentalChargeNegative", (dRentalCharge - nPaymentAmount) * -1)
                            sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)

                            sqlCommand.ExecuteNonQuery()
                            sqlCommand.Parameters.Clear()
                        End If
                    End If
                End If

                'vendor check in record insert 
                stringWriter.Clear()
                ' Every path that reaches this point writes a VendorCheckIN row, day passes
                ' included. Its check-in date is the full date and time, because this is the one
                ' date not passed through CONVERT.
                stringWriter.Append(" INSERT INTO VendorCheckIN ")
                stringWriter.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                stringWriter.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                stringWriter.Append(" VALUES ")
                stringWriter.Append(" (@VendorId, @CheckInDate, ")
                stringWriter.Append(" @BoothNumber, @RentalTypeInitial, @PCName) ")

                sqlCommand.CommandText = stringWriter.ToString
                sqlCommand.CommandType = CommandType.Text

                sqlCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                sqlCommand.Parameters.AddWithValue("@CheckInDate", systemDate)
                sqlCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                sqlCommand.Parameters.AddWithValue("@RentalTypeInitial", sRentalTypeInitial)
                sqlCommand.Parameters.AddWithValue("@PCName", DeviceId)

                sqlCommand.ExecuteNonQuery()
                sqlCommand.Parameters.Clear()

                ' rValue becomes True only after this commit, so any earlier exit leaves it False.
                sqlTx2.Commit()
                rValue = True
            Catch ex As Exception
                ' The rollback discards every write from this transaction. The receipt, however,
                ' was committed separately, so non-day-pass check-ins remove it below.
                sqlTx2.Rollback()
                If Not sRentalTypeInitial.Equals("D") Then 'Account Receipt table insert is needed except day pass
                    ' The connection is closed and reopened so that the delete runs in a new
                    ' transaction. The delete has no Catch of its own, so an error here leaves the
                    ' method as an exception after the Finally closes the connection.
                    sqlConnection.Close()
                    sqlConnection.Open()
                    sqlCommand.Connection = sqlConnection
                    sqlTx2 = sqlConnection.BeginTransaction()
                    sqlCommand.Transaction = sqlTx2
                    sqlCommand.Parameters.Clear()

                    ' delete the initially inserted record

                    stringWriter.Clear()
                    ' Removes the receipt committed earlier, identified by the id read back after
                    ' its insert.
                    stringWriter.Append(" DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ")

                    sqlCommand.CommandText = stringWriter.ToString
                    sqlCommand.CommandType = CommandType.Text

                    sqlCommand.Parameters.AddWithValue("@AccountReceiptId", nAccountReceiptId)

                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.Parameters.Clear()
                    sqlTx2.Commit()
                End If

                rValue = False
                GoTo DoesNotExist
            Finally
                sqlConnection.Close()
            End Try
            'end of insert other table
        Else
            ' A booth already in the checked-in list returns False without reopening the
            ' connection or writing anything.
            rValue = False
        End If
DoesNotExist:
        ' Single exit: every GoTo DoesNotExist and the normal path end here and return rValue.
        Return rValue
    End Function

End Class
