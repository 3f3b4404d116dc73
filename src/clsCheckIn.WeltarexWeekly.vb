' Records a weekly check-in for a vendor on one or more booths. It totals the booth charges, logs
' the attempt, creates or reuses an account receipt, writes rental, rental-date,
' payment-by-service-date and check-in rows for each booth, then posts a payment and adjusts the
' vendor's on-account balance. The work runs on one connection in three stages, closed and
' reopened between them. The first transaction covers the log row and the receipt insert. A lookup
' outside any transaction then finds the receipt id, and a second transaction covers the booth
' rows, payment, balance and log status. The log row's timestamp string is shared by the first and
' last stages so the last stage can find that row again.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class clsCheckIn

    ''' <summary>
    ''' Returns True only when the second transaction commits. A failure in the first stage rolls
    ''' back and rethrows; later failures return False. On return, accrecID holds the receipt id
    ''' used, and BookingLog has been advanced by one for each booth row written in the second
    ''' transaction.
    ''' </summary>
    Public Shared Function Weltarex_CheckInVendor_Weekly(ByVal VendorId As Integer, ByVal DeviceId As String, ByVal PaymentAmount As Double, ByVal UserId As Integer, ByVal VendorName As String, ByVal StrSelectedBooths() As String, ByRef accrecID As Long, ByRef BookingLog As Integer) As Boolean
        Dim connection As New SqlConnection(_connStr)
        Dim IsChecked As Boolean = False
        Dim command As New SqlCommand
        Dim adapter As New SqlDataAdapter
        Dim RentalCharges, OtherCharges, PaidAmount, RecoveryAmount, SalesTax As Double
        Dim SelectDS, FirstDS As DataSet
        Dim BillDate, SystemDate, SystemTime, sTransactionTime, sTransactionYear As String
        Dim TransactionMonth As String
        Dim accountreceipt As Integer
        Dim CheckInBool As Boolean
        Dim sql As New StringBuilder
        SelectDS = New DataSet
        FirstDS = New DataSet
        Dim SelectedBoothCount As Integer = 0
        Dim array(1) As String
        Dim Rentalarray() As String
        Dim VendRentalstatus(1) As String
        Dim PrevRentalBooth(1) As String
        Dim TotalCharges(1) As Double
        Dim boothcount As Integer
        Dim NonETartialPayment As Boolean = True
        RentalCharges = 0
        OtherCharges = 0
        ' The payment amount is used both as the paid amount and as the recovery amount stored on
        ' a new receipt.
        PaidAmount = System.Convert.ToDouble(PaymentAmount)
        RecoveryAmount = PaidAmount
        Dim IsOpen As Boolean = True
        Dim NoOfBooths As Integer = 0
        Dim BoothId(1) As Integer
        SalesTax = 0
        Dim BoothSelectId(1) As Integer
        boothcount = 0
        ' All date and time strings are computed once here so that the receipt insert and the
        ' later receipt lookup bind identical SystemTime and BillDate values.
        TransactionMonth = Today.ToString("MMM")
        sTransactionTime = Today.ToString("ddd")
        ' 12-hour time to the second with an AM/PM designator; together with the date and device
        ' it is the only key used later to find the new receipt.
        SystemTime = TimeOfDay.ToString("hh:mm:ss tt")
        ' In a .NET custom format, "/" becomes the current culture's date separator, so the text
        ' depends on the culture.
        BillDate = Date.Now.ToString("MM/dd/yyyy")
        sTransactionYear = Date.Today.Year
        Dim s As String = Today.Month
        ' Pads a single-digit month, so month 7 becomes "07" and is appended to the four-digit
        ' year.
        If s.Length = 1 Then
            s = "0" & s
        End If
        SystemDate = sTransactionYear & s
        Dim CheckInFlag As String = CheckIfAlreadyCheckedIN(VendorId)
        Dim PreviousBalance As Double = 0
        Dim iBoothLoop As Integer
        Dim SelectedBoothsString As String = String.Empty
        RentalCharges = 0
        ' Runs before any database work, so a malformed booth string throws here with nothing
        ' written. An empty booth array leaves RentalCharges at 0 and produces no booth rows
        ' later.
        For iBoothLoop = 0 To (StrSelectedBooths.Length - 1)
            ' Each booth string is followed by "++", so booths "A" and "B" give "A++B++", which is
            ' stored in the payment log.
            SelectedBoothsString = SelectedBoothsString & StrSelectedBooths(iBoothLoop).ToString & "++"
            ' Booth strings are split on the separator character; field 1 is read as the booth
            ' number and field 2 as its charge, so fewer than three fields throws an index error.
            Rentalarray = StrSelectedBooths(iBoothLoop).ToString.Split("Œ"c)
            ' Sums each booth's charge; booths charged "25.00" and "30" give RentalCharges 55.
            ' This total later drives the on-account update.
            RentalCharges += Convert.ToDouble(Rentalarray(2).Trim)
            SelectedBoothCount = SelectedBoothCount + 1
        Next
        iBoothLoop = 0
        Rentalarray = Nothing

        CheckInBool = False
        connection.Open()
        Dim Trans As SqlTransaction
        ' This transaction stays open through the log insert and the receipt insert and is
        ' committed only after the receipt is written.
        Trans = connection.BeginTransaction
        Dim curtime As String
        Try
            command.Connection = connection
            command.Transaction = Trans
            sql.Clear()
            ' LIKE with a leading wildcard matches any object whose name ends in
            ' CheckInPaymentLog. The table is created only when no such object exists.
            sql.Append(" select * from sysobjects where name like '%CheckInPaymentLog' ")
            command.CommandText = sql.ToString
            command.CommandType = CommandType.Text
            SelectDS = New DataSet
            SelectDS.Clear()
            adapter.SelectCommand = command
            adapter.Fill(SelectDS)
            ' The same command object is reused for every statement, so its parameters are cleared
            ' after each execution to keep names from clashing.
            command.Parameters.Clear()
            If SelectDS.Tables(0).Rows.Count > 0 Then
            Else
                sql.Clear()
                sql.Append(" CREATE TABLE CheckInPaymentLog ( ")
                sql.Append(" [cpl_int_VendorID] [int] NULL, ")
                sql.Append(" [cpl_cur_PaymentAmount] [money] default 0.00, ")
                sql.Append(" [cpl_vch_DeviceID] [nvarchar](50) NULL, ")
                sql.Append(" [cpl_vch_UserID] [nvarchar](20) NULL, ")
                sql.Append(" [cpl_vch_SelectedBoothsString] [nvarchar](max) NULL, ")
                sql.Append(" [cpl_dtm_DateTime] [datetime] Default GETDATE(), ")
                sql.Append(" [cpl_bln_Status] [bit] Default 0 )")

                command.CommandText = sql.ToString
                command.CommandType = CommandType.Text
                command.ExecuteNonQuery()
                command.Parameters.Clear()
            End If

            ' This string is stored in the log's datetime column, and the same variable is bound
            ' again when the final stage marks the row complete. Both statements must therefore
            ' use this one value.
            curtime = Now.ToString
            sql.Clear()
            ' The row is inserted with status 0. It stays 0 unless the final transaction reaches
            ' the status update, so a failed check-in leaves a status-0 log row.
            sql.Append(" Insert into CheckInPaymentLog (cpl_int_VendorID,cpl_cur_PaymentAmount,cpl_vch_DeviceID,cpl_vch_UserID,cpl_vch_SelectedBoothsString,cpl_dtm_DateTime,cpl_bln_Status) Values ( ")
            sql.Append(" @VendorID, ")
            sql.Append(" @PaidAmount, ")
            sql.Append(" @DeviceID, ")
            sql.Append(" @UserID, ")
            sql.Append(" @SelectedBooths, ")
            sql.Append(" @CheckInDate, ")
            sql.Append(" 0 )")
            command.CommandText = sql.ToString
            command.CommandType = CommandType.Text
            command.Parameters.AddWithValue("@VendorId", VendorId)
            command.Parameters.AddWithValue("@PaidAmount", PaymentAmount)
            command.Parameters.AddWithValue("@DeviceID", DeviceId)
            command.Parameters.AddWithValue("@UserID", UserId)
            command.Parameters.AddWithValue("@CheckInDate", curtime)
            command.Parameters.AddWithValue("@SelectedBooths", SelectedBoothsString)
            command.ExecuteNonQuery()
            command.Parameters.Clear()
            ' The balance due is negated before it is stored as the prior balance, so a balance
            ' due of 40 is saved as -40.
            PreviousBalance = ClsVendors.GetVendorBalanceDue(VendorId)
            PreviousBalance = PreviousBalance * (-1)
        Catch ex As Exception
            Try
                Trans.Rollback()
            Finally
                connection.Close()
            End Try
            Throw
        End Try

        ' CheckInBool is set False just before the connection opens, so this block runs on every
        ' path that reaches it.
        If CheckInBool = False Then
            Try
                ' A zero accrecID means a new receipt is created. Any other value reuses the
                ' caller's receipt, and no receipt row is inserted.
                If accrecID = 0 Then
                    ' The flag is cleared just before it is bound to @IsOpen, so a new receipt is
                    ' stored with IsOpen False.
                    NonETartialPayment = False
                    sql.Clear()
                    sql.Append(" INSERT INTO AccountReceipts ")
                    sql.Append(" (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, arc_cur_RentalChg, ")
                    sql.Append(" arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, arc_cur_PriorBalance, ")
                    sql.Append(" arc_num_UserId, arc_cur_RecoveryAmount, arc_num_RentalType, ")
                    sql.Append(" arc_dtm_SystemDate, arc_bln_ReservedOnly, arc_txt_PCName, ")
                    sql.Append(" arc_dtm_SystemTime) ")
                    sql.Append(" VALUES ")
                    sql.Append(" (@VendorId, @VendorName, @BillDate, @RentalCharge, ")
                    sql.Append(" @OtherCharge, @PaidAmount, @IsOpen, @PriorBalance, ")
                    sql.Append(" @UserId, @RecoveryAmount, @RentalType, ")
                    sql.Append(" @SystemDate, @ReserverdOnly, @PCName, ")
                    sql.Append(" @SystemTime) ")

                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.Parameters.AddWithValue("@VendorId", VendorId)
                    command.Parameters.AddWithValue("@VendorName", VendorName)
                    command.Parameters.AddWithValue("@BillDate", BillDate)
                    command.Parameters.AddWithValue("@RentalCharge", RentalCharges)
                    command.Parameters.AddWithValue("@OtherCharge", OtherCharges)
                    command.Parameters.AddWithValue("@PaidAmount", PaidAmount)
                    command.Parameters.AddWithValue("@IsOpen", NonETartialPayment)
                    command.Parameters.AddWithValue("@PriorBalance", PreviousBalance)
                    command.Parameters.AddWithValue("@UserId", UserId)
                    command.Parameters.AddWithValue("@RecoveryAmount", RecoveryAmount)
                    ' Fixed rental type 3. The same value is passed to the reward-cost lookup in
                    ' the final stage.
                    command.Parameters.AddWithValue("@RentalType", 3)
                    command.Parameters.AddWithValue("@SystemDate", BillDate)
                    command.Parameters.AddWithValue("@ReserverdOnly", False)
                    command.Parameters.AddWithValue("@PCName", DeviceId)
                    command.Parameters.AddWithValue("@SystemTime", SystemTime)
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                End If
                ' Commits the log row and the new receipt together. If this fails, both are rolled
                ' back and the method returns False.
                Trans.Commit()
            Catch ex As Exception
                Trans.Rollback()
                IsChecked = False
                ' The GoTo leaves the Try, so the Finally closes the connection before control
                ' reaches End1.
                GoTo End1
            Finally
                connection.Close()
            End Try

            'Account Receipt ID
            connection.Open()
            command.Connection = connection
            Try

                If accrecID = 0 Then
                    sql.Clear()
                    sql.Append(" SELECT arc_seq_AccountReceiptId ")
                    sql.Append(" FROM AccountReceipts ")
                    ' Style 101 converts both sides to mm/dd/yyyy text, so only the calendar date
                    ' is compared, not the time part of the stored date.
                    sql.Append(" WHERE CONVERT(VARCHAR(12), arc_dtm_SystemDate, 101) = CONVERT(VARCHAR(12), @SystemDate, 101) ")
                    ' The new row is identified only by date, time to the second and device name.
                    ' If several rows match, the first one returned is taken.
                    sql.Append(" AND arc_dtm_SystemTime = @SystemTime  AND arc_txt_PCName = @DeviceName")
                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.Parameters.AddWithValue("@SystemDate", BillDate)
                    command.Parameters.AddWithValue("@SystemTime", SystemTime)
                    command.Parameters.AddWithValue("@DeviceName", DeviceId)
                    SelectDS = New DataSet
                    SelectDS.Clear()
                    adapter.SelectCommand = command
                    adapter.Fill(SelectDS)
                    command.Parameters.Clear()
                    If SelectDS.Tables(0).Rows.Count > 0 Then
                        accountreceipt = Convert.ToInt32(SelectDS.Tables(0).Rows(0)(0).ToString)
                        ' Writes the found id back to the ByRef parameter so the caller can reuse
                        ' this receipt.
                        accrecID = accountreceipt
                    Else
                        ' If no row matches, no booth rows are written. The committed receipt and
                        ' the status-0 log row remain.
                        IsChecked = False
                        GoTo End1
                    End If
                Else
                    ' CInt narrows the Long. A value beyond Integer range throws
                    ' OverflowException, which the Catch turns into a False result.
                    accountreceipt = CInt(accrecID)
                End If
            Catch ex As Exception
                IsChecked = False
                GoTo End1
            Finally
                connection.Close()
            End Try
            connection.Open()
            ' Every booth row, the payment, the balance change and the log status update share
            ' this transaction, so they commit or roll back together.
            Trans = connection.BeginTransaction
            command.Connection = connection
            command.Transaction = Trans
            Try
                ' Each booth gets four inserts in a fixed order: WeeklyRentals, BoothRentalDates,
                ' PaymentbyServiceDate, then VendorCheckIN. All of them are bound to the same
                ' receipt id.
                For Loopcount As Integer = 0 To (StrSelectedBooths.Length - 1)
                    Rentalarray = StrSelectedBooths(Loopcount).ToString.Split("Œ"c)
                    sql.Clear()
                    sql.Append(" INSERT INTO WeeklyRentals ")
                    sql.Append(" (wrn_txt_BoothType, wrn_txt_BoothNumber, wrn_num_NoOfCardPass, wrn_num_vendorID, ")
                    sql.Append(" wrn_dtm_RentalWeekday, wrn_num_ProductID, wrn_bln_BoothReserved, wrn_num_AccountReceiptID, ")
                    sql.Append(" wrn_num_Deletionlog, wrn_num_BookingLog, wrn_cur_RentalCharges, wrn_cur_SalesTax, ")
                    sql.Append(" wrn_cur_secLevelTax, wrn_bln_DoNotRenew, wrn_num_Category, wrn_bln_rented, ")
                    sql.Append(" wrn_num_OriginalReceiptID,wrn_bln_Absentee,wrn_bln_ReservedOnly) ")
                    sql.Append(" VALUES ")
                    sql.Append(" (@BoothType, @BoothNumber, @NoOfCardPass, @VendorId, ")
                    sql.Append(" @RentalWeekDay, @ProductId, @BoothReserved, @AccountReceiptId, ")
                    sql.Append(" @DeletionLog, @BookingLog, @RentalCharges, @SalesTax, ")
                    sql.Append(" @SecSalesTax, @DoNotRenew, @Category, @RentedFlag, ")
                    sql.Append(" @OrgReceiptId, @AbsenteeFlag,@wrn_ReservedOnly) ")
                    ' The lookup returns text split on ':'. Element 0 is used as the booth type
                    ' and element 1 as the category, which is parsed as an integer for
                    ' WeeklyRentals and passed as text elsewhere.
                    Dim BoothCategory As String = ClsTransactions.GetBoothTypeBoothCategory(Trim(Rentalarray(1).ToString().Trim()))
                    Dim BoothCategoryarray() As String = BoothCategory.Split(":"c)
                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.Parameters.AddWithValue("@BoothType", BoothCategoryarray(0))
                    command.Parameters.AddWithValue("@BoothNumber", Rentalarray(1).ToString.Trim)
                    command.Parameters.AddWithValue("@NoOfCardPass", 1)
                    command.Parameters.AddWithValue("@VendorId", VendorId)
                    command.Parameters.AddWithValue("@RentalWeekDay", BillDate)
                    ' The product id is looked up again for each booth and again for
                    ' BoothRentalDates.
                    command.Parameters.AddWithValue("@ProductId", ClsTransactions.GetProductIdByVendorId(Integer.Parse(VendorId)))
                    command.Parameters.AddWithValue("@BoothReserved", True)
                    command.Parameters.AddWithValue("@AccountReceiptId", accountreceipt)
                    command.Parameters.AddWithValue("@DeletionLog", 0)
                    command.Parameters.AddWithValue("@BookingLog", BookingLog)
                    ' Each booth row carries only its own charge from field 2, while the receipt
                    ' carries the total of all booths.
                    command.Parameters.AddWithValue("@RentalCharges", Convert.ToDouble(Rentalarray(2).ToString))
                    ' SalesTax stays 0 throughout this method, so both tax columns are written as
                    ' 0.
                    command.Parameters.AddWithValue("@SalesTax", SalesTax)
                    command.Parameters.AddWithValue("@SecSalesTax", SalesTax)
                    command.Parameters.AddWithValue("@DoNotRenew", False)
                    command.Parameters.AddWithValue("@Category", Integer.Parse(BoothCategoryarray(1)))
                    command.Parameters.AddWithValue("@RentedFlag", True)
                    command.Parameters.AddWithValue("@OrgReceiptId", DBNull.Value)
                    command.Parameters.AddWithValue("@AbsenteeFlag", False)
                    command.Parameters.AddWithValue("@wrn_ReservedOnly", False)
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                    ' Each booth consumes one booking-log number. Starting at 10 with three
                    ' booths, the rows get 10, 11 and 12, and the caller receives 13.
                    BookingLog = BookingLog + 1
                    sql.Clear()
                    sql.Append(" INSERT INTO BoothRentalDates ")
                    sql.Append(" (brd_num_AccountReceiptId, brd_num_Category, brd_dtm_RentalDate, brd_txt_BoothNumber, ")
                    sql.Append(" brd_num_DeletionLog, brd_num_VendorId, brd_num_ProductId, brd_num_RentalType, ")
                    sql.Append(" brd_txt_BoothType, brd_cur_RentalCharges, brd_dtm_RentalStartDate, brd_bln_BoothReserved) ")
                    sql.Append(" VALUES ")
                    sql.Append(" (@AccountReceiptId, @Category, @RentalDate, @BoothNumber, ")
                    sql.Append(" @DeletionLog, @VendorId, @ProductId, @RentalType, ")
                    sql.Append(" @BoothType, @RentalCharges, @RentalStartDate, @ReservedFlag) ")
                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.Parameters.AddWithValue("@AccountReceiptId", accountreceipt)
                    command.Parameters.AddWithValue("@Category", BoothCategoryarray(1))
                    command.Parameters.AddWithValue("@RentalDate", BillDate)
                    command.Parameters.AddWithValue("@BoothNumber", Rentalarray(1).ToString.Trim)
                    command.Parameters.AddWithValue("@DeletionLog", 0)
                    command.Parameters.AddWithValue("@VendorId", VendorId)
                    command.Parameters.AddWithValue("@ProductId", ClsTransactions.GetProductIdByVendorId(Integer.Parse(VendorId)))
                    command.Parameters.AddWithValue("@RentalType", 3)
                    command.Parameters.AddWithValue("@BoothType", BoothCategoryarray(0))
                    command.Parameters.AddWithValue("@RentalCharges", Convert.ToDouble(Rentalarray(2).ToString()))
                    command.Parameters.AddWithValue("@RentalStartDate", BillDate)
                    command.Parameters.AddWithValue("@ReservedFlag", True)
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                    sql.Clear()
                    ' Clearing twice is harmless; the builder is empty before the next statement
                    ' is appended.
                    sql.Clear()

                    sql.Append(" INSERT INTO PaymentbyServiceDate ")
                    sql.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                    sql.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                    sql.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                    sql.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")
                    sql.Append(" VALUES ")
                    sql.Append(" (@AccountReceiptId, @VendorId, @BoothType, @RentalType, ")
                    sql.Append(" @Type, @ModeOfPayment, @AmountPaid, @DatePaid, ")
                    sql.Append(" @SystemDate, @MarketDate, @NoOfSpaces, @DailyRent, ")
                    sql.Append(" @Category, @Discount, @AdvancePayFlag) ")
                    ' Here the parameters are added before CommandText is set. The order is
                    ' irrelevant as long as both are in place before ExecuteNonQuery.
                    command.Parameters.AddWithValue("@AccountReceiptId", accountreceipt)
                    command.Parameters.AddWithValue("@VendorId", VendorId)
                    command.Parameters.AddWithValue("@BoothType", BoothCategoryarray(0))
                    command.Parameters.AddWithValue("@RentalType", "W")
                    command.Parameters.AddWithValue("@Type", "B")
                    command.Parameters.AddWithValue("@ModeOfPayment", 1)
                    ' The paid and daily-rent columns both take the booth's own charge, not the
                    ' amount the vendor actually paid.
                    command.Parameters.AddWithValue("@AmountPaid", Convert.ToDouble(Rentalarray(2).ToString()))
                    command.Parameters.AddWithValue("@DatePaid", BillDate)
                    command.Parameters.AddWithValue("@SystemDate", BillDate)
                    command.Parameters.AddWithValue("@MarketDate", BillDate)
                    command.Parameters.AddWithValue("@NoOfSpaces", 1)
                    command.Parameters.AddWithValue("@DailyRent", Convert.ToDouble(Rentalarray(2).ToString()))
                    command.Parameters.AddWithValue("@Category", BoothCategoryarray(1))
                    ' The discount column receives SalesTax, which is 0 here.
                    command.Parameters.AddWithValue("@Discount", SalesTax)
                    command.Parameters.AddWithValue("@AdvancePayFlag", False)
                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                    sql.Clear()
                    ' One check-in row per booth, dated with BillDate and tagged with the device
                    ' name.
                    sql.Append(" INSERT INTO VendorCheckIN ")
                    sql.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sql.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                    sql.Append(" VALUES ")
                    sql.Append(" (@VendorId, @CheckInDate, ")
                    sql.Append(" @BoothNumber, @RentalTypeInitial, @PCName) ")
                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.Parameters.AddWithValue("@VendorId", VendorId)
                    command.Parameters.AddWithValue("@CheckInDate", BillDate)
                    command.Parameters.AddWithValue("@BoothNumber", Rentalarray(1).ToString.Trim)
                    command.Parameters.AddWithValue("@RentalTypeInitial", "W")
                    command.Parameters.AddWithValue("@PCName", DeviceId)
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                Next

                ' With no payment, the whole charge goes onto the vendor's account. Charges of 55
                ' lower ven_cur_OnAccount by 55, and no Payments row is written.
                If PaidAmount = 0 Then
                    sql.Clear()
                    sql.Append(" UPDATE Vendors ")
                    sql.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative ")
                    sql.Append(" WHERE ven_seq_VendorID = @VendorId ")
                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.Parameters.AddWithValue("@RentalChargeNegative", (RentalCharges * -1))
                    command.Parameters.AddWithValue("@VendorId", VendorId)
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                ElseIf PaidAmount <> 0 Then

                    'Get the reward points cost
                    Dim RewardPointCost As Decimal = 0
                    ' Fetched inside the open transaction, after the booth rows that reference
                    ' this receipt have been inserted.
                    RewardPointCost = clsGeneral.GetBTRewardPointsCost(3, accountreceipt)
                    sql.Clear()
                    ' The two statements differ only in the reward columns. The matching
                    ' parameters are added further down only when the cost is positive, so the
                    ' text and the parameters must stay in step.
                    If RewardPointCost > 0 Then
                        sql.Append(" INSERT INTO Payments ")
                        sql.Append(" (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                        sql.Append(" pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment, Pay_int_EarnedPoints, Pay_int_RewardPointCost) ")
                        sql.Append(" VALUES ")
                        sql.Append(" (@AccountReceiptId, @AmountPaid, @DatePaid, ")
                        sql.Append(" @SystemDate, @Category, @ModeOfPayment, @EarnedPoints, @RewardPointCost) ")
                    Else
                        sql.Append(" INSERT INTO Payments ")
                        sql.Append(" (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                        sql.Append(" pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment) ")
                        sql.Append(" VALUES ")
                        sql.Append(" (@AccountReceiptId, @AmountPaid, @DatePaid, ")
                        sql.Append(" @SystemDate, @Category, @ModeOfPayment) ")
                    End If

                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.Parameters.AddWithValue("@AccountReceiptId", accountreceipt)
                    command.Parameters.AddWithValue("@AmountPaid", PaidAmount)
                    command.Parameters.AddWithValue("@DatePaid", BillDate)
                    command.Parameters.AddWithValue("@SystemDate", BillDate)
                    command.Parameters.AddWithValue("@Category", 0)
                    command.Parameters.AddWithValue("@ModeOfPayment", 1)
                    If RewardPointCost > 0 Then
                        ' Points are the paid amount times the cost, rounded. A payment of 50 at
                        ' cost 2 earns 100. Math.Round defaults to rounding halves to even, so 2.5
                        ' becomes 2.
                        command.Parameters.AddWithValue("@EarnedPoints", CInt(Math.Round(PaidAmount * Convert.ToDouble(RewardPointCost))))
                        ' The cost itself is stored rounded to a whole number, using the same
                        ' half-to-even rule.
                        command.Parameters.AddWithValue("@RewardPointCost", Convert.ToInt32(Math.Round(RewardPointCost)))
                    End If
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()

                    sql.Clear()
                    sql.Append(" UPDATE Vendors ")
                    ' Charges are subtracted and the payment is added in one update. Charges of 55
                    ' with 50 paid move the balance by -5, and paying 60 moves it by +5.
                    sql.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative + @PaidAmount ")
                    sql.Append(" WHERE ven_seq_VendorID = @VendorId ")
                    command.CommandText = sql.ToString
                    command.CommandType = CommandType.Text
                    command.Parameters.AddWithValue("@RentalChargeNegative", (RentalCharges * -1))
                    command.Parameters.AddWithValue("@PaidAmount", PaidAmount)
                    command.Parameters.AddWithValue("@VendorId", VendorId)
                    command.ExecuteNonQuery()
                    command.Parameters.Clear()
                End If
                sql.Clear()
                sql.Append(" update CheckInPaymentLog  ")
                ' The row is found by vendor, device, user, status 0 and the exact timestamp
                ' string bound at insert time, so only this call's log row is marked complete.
                sql.Append(" set cpl_bln_Status=1 where cpl_int_VendorID= @VendorId and cpl_bln_Status=0 and ")
                sql.Append(" cpl_vch_DeviceID=@DeviceID and cpl_vch_UserID=@UserID and cpl_dtm_DateTime=@CheckInDate")

                command.CommandText = sql.ToString
                command.CommandType = CommandType.Text
                command.Parameters.AddWithValue("@VendorId", VendorId)
                command.Parameters.AddWithValue("@DeviceID", DeviceId)
                command.Parameters.AddWithValue("@UserID", UserId)
                command.Parameters.AddWithValue("@CheckInDate", curtime)
                command.ExecuteNonQuery()
                command.Parameters.Clear()
                Trans.Commit()
                ' True is set only after the commit succeeds.
                IsChecked = True
            Catch ex As Exception
                ' After the rollback, the connection is recycled and a fresh transaction removes
                ' the receipt row by id. An exception during this cleanup escapes to the caller
                ' once the Finally has closed the connection.
                Trans.Rollback()
                connection.Close()
                connection.Open()
                command.Connection = connection
                Trans = connection.BeginTransaction
                command.Transaction = Trans
                command.Parameters.Clear()
                sql.Clear()

                ' The booth rows, payment and balance change were already rolled back, so this
                ' delete removes only the receipt committed in the first stage. The status-0 log
                ' row is left in place.
                sql.Append(" DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ")

                command.CommandText = sql.ToString
                command.CommandType = CommandType.Text
                command.Parameters.AddWithValue("@AccountReceiptId", accountreceipt)
                command.ExecuteNonQuery()
                command.Parameters.Clear()
                Trans.Commit()
                IsChecked = False

            Finally
                connection.Close()
            End Try
        End If

' All GoTo jumps land here with IsChecked False. The normal path arrives with the result of the
' final transaction.
End1:
        Return IsChecked
    End Function

End Class
