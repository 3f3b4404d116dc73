' Records a vendor's weekly check-in for booths that were reserved. The work runs in three
' database phases that share one connection, one command, one adapter and one StringBuilder. Phase
' one writes a pending CheckInPaymentLog row, creating that table if it is missing, and inserts
' and commits a new AccountReceipts row when no receipt id is passed in. Phase two starts no
' transaction: it either finds that new receipt by date, time and device or adds the booth charges
' to the receipt that was passed in. Phase three runs in a fresh transaction and, for each booth,
' retires the reservation rows and inserts the rental, payment-by-service and check-in rows; it
' then adjusts the vendor's on-account balance and, unless IsWeeklyResPayment is set, posts the
' payment and marks the log row done. If phase three fails, it is rolled back and the receipt
' change from the earlier phases is undone in a separate transaction.
Imports System.Data.SqlClient
Partial Public Class clsCheckIn

#Region "Check-In Methods"

    ''' <summary>
    ''' Each StrSelectedBooths entry is a string whose fields are separated by "Œ": field 1 is the
    ''' booth number and field 2 is the numeric charge. Pass accrecID as 0 to create a new receipt;
    ''' the method then writes the new id back into it. Otherwise the booth charges are added to
    ''' that existing receipt. BookingLog is the first booking number to use, and it comes back
    ''' advanced by one for each booth inserted. The result is True only when phase three commits.
    ''' </summary>
    Public Shared Function Weltarex_CheckInVendor_Weekly_ResOnly(ByVal VendorId As Integer, ByVal DeviceId As String, _
                                            ByVal PaymentAmount As Double, ByVal UserId As Integer, ByVal VendorName As String, ByVal StrSelectedBooths As String(), ByRef accrecID As Long, ByVal IsWeeklyResPayment As Boolean, ByRef BookingLog As Integer) As Boolean
        ' The same connection is opened and closed once per phase, and each phase reopens it
        ' before use.
        Dim connection As New SqlConnection(_connStr)
        ' VB identifiers ignore case, so insertTransaction and InsertTransaction are one variable,
        ' and it is the function's return value.
        Dim insertTransaction As Boolean = False

        '#Region " Declarations "

        Dim Command As New SqlCommand
        Dim DataAdapter As New SqlDataAdapter
        Dim SQLServerTransaction As SqlTransaction

        '   AmountPaid is the passed in parameter
        Dim DailyRent As Double
        Dim OtherCharges As Double
        Dim LeftoverCash As Double
        Dim PriorBalance As Double
        Dim Discount As Double
        Dim SalesTax As Double

        Dim DatasetBoothMaster As New DataSet
        Dim dsGetCategory As New DataSet
        Dim Dailydate As String
        Dim strTime As String
        Dim strMonthYear As String
        Dim ThisYr As String
        Dim ThisMo As String
        Dim PostDate As Boolean
        Dim intSelectedCount As Integer
        Dim varname As Integer
        Dim DS_DoubleReservedBooths As DataSet
        Dim detailAccDoubleReservedBooths As Long

        '#End Region

        '#Region " Code "

        '#Region "Field Initialization"

        Dim sb As New Text.StringBuilder

        DS_DoubleReservedBooths = New DataSet
        Dim DS_CheckForCashOut As New DataSet
        Dim DS_Receipts As New DataSet

        ' initialize flag to show check-in was removed
        Dim ReservedBoothsCount As Integer = 0

        ' initialize arrays storing TOTAL RENTAL for each day
        ' redimension each array to include a row for the recovery
        ' balance and any paid rentals
        Dim arTotalRentalDailyTotal(1) As String
        Dim arParkingDailyTotal(1) As String
        Dim arTotalDiscountedRentalDailyTotal(1) As String
        Dim arDiscountDailyTotal(1) As String
        Dim arSalesTaxDailyTotal(1) As String


        Dim PaidRentalCount As Integer = 0

        Dim arCategory(1) As Double
        Dim arCategoryCount(1) As Integer
        ' initialize Boolean variable that stores whether there were any errors
        ' in the rental transaction
        Dim IsValidTransaction As Boolean = True

        SalesTax = 0.0
        OtherCharges = 0.0
        ' DailyRent carries the payment into the receipt's Paid field, the Payments row and the
        ' on-account update. A value of exactly 0 selects the branch that posts no payment.
        DailyRent = CDbl(PaymentAmount)
        ' LeftoverCash is written as the new receipt's recovery amount. Nothing is deducted from
        ' it first, so it equals the full payment.
        LeftoverCash = DailyRent
        ' PostDate becomes the new receipt's IsOpen flag.
        PostDate = True
        varname = 0

        ' initialize Integer variable to hold last account receipt id
        Dim intLastAccountReceiptId As Integer
        ' blnNewReceipt is captured before phase two overwrites accrecID with the new id. The
        ' failure cleanup uses it to choose between deleting the receipt and subtracting the
        ' charges.
        Dim blnNewReceipt As Boolean = (accrecID = 0)
        Discount = 0.0


        '#Region "Get Today's Date"

        Dim strMonth As String = Today.ToString("MMM")
        Dim ThisDay As String = Today.ToString("ddd")
        ' strTime and Dailydate are taken once and stored as the receipt's SystemTime and
        ' SystemDate. Phase two finds the new receipt by these exact values, so they must not be
        ' recomputed between the insert and the lookup.
        strTime = TimeOfDay.ToString("hh:mm:ss tt")
        Dailydate = Now.ToString("MM/dd/yyyy")
        ThisYr = Date.Today.Year
        ThisMo = Today.Month
        If ThisMo.Length = 1 Then
            ThisMo = "0" & ThisMo
        End If
        strMonthYear = ThisYr & ThisMo

        '#End Region

        '#Region "CheckIn Already Exists"

        Dim CheckinBool As String = CheckIfAlreadyCheckedIN(VendorId)

        '#End Region

        Dim AmountDue As Double = 0.0

        Dim i As Integer = 0
        Dim BoothDetails() As String
        Dim sRentalCharges As String = String.Empty
        Dim dblBoothCharges As Double = 0.0

        '#Region "Getting Rental Charges"
        While i <= StrSelectedBooths.Length - 1
            ' sRentalCharges only goes to the log; it joins the raw entries, each followed by
            ' "++", so two entries a and b give "a++b++". A null array throws here. An empty array
            ' gives a total of 0, and the booth loop in phase three then adds no rows.
            sRentalCharges = String.Concat(sRentalCharges, StrSelectedBooths(i).ToString, "++")
            BoothDetails = StrSelectedBooths(i).ToString.Split("Œ")
            ' Booth charges are summed from field 2; charges of "25" and "30" give 55. An entry
            ' with fewer than three fields, or a non-numeric charge, throws before any connection
            ' opens, and the exception leaves the method.
            dblBoothCharges = dblBoothCharges + System.Convert.ToDouble(BoothDetails(2).Trim())
            intSelectedCount = intSelectedCount + 1
            i = i + 1
        End While
        i = 0
        BoothDetails = Nothing

        '#End Region

        InsertTransaction = False
        ' Phase one starts here, and the transaction begun next covers the table check, the log
        ' insert and the new receipt.
        connection.Open()

        ' begin a transaction
        SQLServerTransaction = connection.BeginTransaction()

        ' define command and adapter parameters
        Command.Connection = connection
        Command.Transaction = SQLServerTransaction

        '' Write to the Payment Log. 

        '#Region "Check for CheckInPaymentLog Table in the DB"

        sb.Clear()
        ' The leading % in the LIKE pattern matches any object whose name ends in
        ' CheckInPaymentLog.
        sb.Append(" select * from sysobjects where name like '%CheckInPaymentLog' ")
        Command.CommandText = sb.ToString
        Command.CommandType = CommandType.Text
        DatasetBoothMaster = New DataSet
        DatasetBoothMaster.Clear()
        DataAdapter.SelectCommand = Command
        DataAdapter.Fill(DatasetBoothMaster)
        Command.Parameters.Clear()

        '#End Region

        If DatasetBoothMaster.Tables(0).Rows.Count > 0 Then
            '' Do Nothing. 
            '' Table exists. 
        Else
            '' Create CheckInPaymentLog Table if it does not exist.                 
            sb.Clear()
            ' The table is created inside the open transaction. The status bit defaults to 0, and
            ' the datetime default is never used because the insert below always supplies a value.
            sb.Append(" CREATE TABLE CheckInPaymentLog ( ")
            sb.Append(" [cpl_int_VendorID] [int] NULL, ")
            sb.Append(" [cpl_cur_PaymentAmount] [money] default 0.00, ")
            sb.Append(" [cpl_vch_DeviceID] [nvarchar](50) NULL, ")
            sb.Append(" [cpl_vch_UserID] [nvarchar](20) NULL, ")
            sb.Append(" [cpl_vch_SelectedBoothsString] [nvarchar](max) NULL, ")
            sb.Append(" [cpl_dtm_DateTime] [datetime] Default GETDATE(), ")
            sb.Append(" [cpl_bln_Status] [bit] Default 0 )")


            Command.CommandText = sb.ToString

            Command.CommandType = CommandType.Text
            Command.ExecuteNonQuery()
            Command.Parameters.Clear()
        End If

        '#Region "Insert Check-in transaction record in CheckInPaymentLog table in DB"

        Dim strStartTime = Now.ToString

        sb.Clear()
        sb.Append(" Insert into CheckInPaymentLog (cpl_int_VendorID,cpl_cur_PaymentAmount,cpl_vch_DeviceID,cpl_vch_UserID,cpl_vch_SelectedBoothsString,cpl_dtm_DateTime,cpl_bln_Status) Values ( ")
        sb.Append(" @VendorID, ")
        sb.Append(" @PaidAmount, ")
        sb.Append(" @DeviceID, ")
        sb.Append(" @UserID, ")
        sb.Append(" @SelectedBooths, ")
        sb.Append(" @CheckInDate, ")
        sb.Append(" 0 )")

        Command.CommandText = sb.ToString

        Command.CommandType = CommandType.Text
        Command.Parameters.AddWithValue("@VendorId", VendorId)
        Command.Parameters.AddWithValue("@PaidAmount", PaymentAmount)
        Command.Parameters.AddWithValue("@DeviceID", DeviceId)
        Command.Parameters.AddWithValue("@UserID", UserId)
        ' The log time comes from strStartTime rather than GETDATE, so the status update in phase
        ' three can find this row by equality with the same string. Status 0 marks the check-in as
        ' pending.
        Command.Parameters.AddWithValue("@CheckInDate", strStartTime)
        ' Parameters are matched by name, so the order they are added in does not need to follow
        ' the column list.
        Command.Parameters.AddWithValue("@SelectedBooths", sRentalCharges)
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()

        '#End Region

        '#End Region

        '#Region "Getting vendor balance due"
        PriorBalance = 0.0
        PriorBalance = CType(ClsVendors.GetVendorBalanceDue(VendorId), Double)
        ' The balance due is negated before it is stored as the receipt's prior balance; a balance
        ' due of 40 is stored as -40. The value is used only when a new receipt is inserted.
        PriorBalance = PriorBalance * -1
        '#End Region

        ' the following section will run if there are no rental charges to be added
        ' since no rental charges will be added to the account receipt and all
        ' funds will be deducted from the On-Account field
        If InsertTransaction = False Then

            ' InsertTransaction was set False just before the enclosing If, so that block always
            ' runs. This Try holds phase one.
            Try

                '#Region "Insert New Account Receipt Record"

                ' check if a new account receipt should be made
                ' NOTE:  this if section will be bypassed if a new
                ' account receipt was made during booth 
                ' charges insert code
                ' if so a dummy account receipt record will be
                ' inserted as a place holder
                ' payments and boothrentaldate records will 
                ' need to reference 
                ' this account receipt id so that information
                ' can be transferred in the future to a new
                ' account receipt
                If accrecID = 0 Then

                    '#Region " Insert Account Receipt "

                    ' set flag bit that shows no charges were made
                    InsertTransaction = False

                    ' create a new account receipt for rental charges
                    sb.Clear()
                    ' The new receipt takes the total booth charges as its rental charge and the
                    ' full payment as Paid. It uses rental type 3, which is also written to
                    ' BoothRentalDates and passed to the reward-points lookup, and ReservedOnly is
                    ' False.
                    sb.Append(" INSERT INTO AccountReceipts ")
                    sb.Append(" (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, arc_cur_RentalChg, ")
                    sb.Append(" arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, arc_cur_PriorBalance, ")
                    sb.Append(" arc_num_UserId, arc_cur_RecoveryAmount, arc_num_RentalType, ")
                    sb.Append(" arc_dtm_SystemDate, arc_bln_ReservedOnly, arc_txt_PCName, ")
                    sb.Append(" arc_dtm_SystemTime) ")
                    sb.Append(" VALUES ")
                    sb.Append(" (@VendorId, @VendorName, @BillDate, @RentalCharge, ")
                    sb.Append(" @OtherCharge, @PaidAmount, @IsOpen, @PriorBalance, ")
                    sb.Append(" @UserId, @RecoveryAmount, @RentalType, ")
                    sb.Append(" @SystemDate, @ReserverdOnly, @PCName, ")
                    sb.Append(" @SystemTime) ")



                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@VendorId", VendorId)
                    Command.Parameters.AddWithValue("@VendorName", VendorName)
                    Command.Parameters.AddWithValue("@BillDate", Dailydate)
                    Command.Parameters.AddWithValue("@RentalCharge", dblBoothCharges)
                    Command.Parameters.AddWithValue("@OtherCharge", OtherCharges)
                    Command.Parameters.AddWithValue("@PaidAmount", DailyRent)
                    Command.Parameters.AddWithValue("@IsOpen", PostDate)
                    Command.Parameters.AddWithValue("@PriorBalance", PriorBalance)
                    Command.Parameters.AddWithValue("@UserId", UserId)
                    Command.Parameters.AddWithValue("@RecoveryAmount", LeftoverCash)
                    Command.Parameters.AddWithValue("@RentalType", 3)
                    Command.Parameters.AddWithValue("@SystemDate", Dailydate)
                    Command.Parameters.AddWithValue("@ReserverdOnly", False)
                    Command.Parameters.AddWithValue("@PCName", DeviceId)
                    Command.Parameters.AddWithValue("@SystemTime", strTime)
                    ' The commit that follows also makes the pending log row, and any table just
                    ' created, permanent together with the receipt.
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                    ' commit inserted records
                    SQLServerTransaction.Commit()
                    '#End Region

                End If

                '#End Region

            Catch ex As Exception

                ' a problem occurred so rollback the insert
                SQLServerTransaction.Rollback()

                ' set error flag to show transaction failed
                insertTransaction = False
                ' Leaving through GoTo still runs the Finally block, which closes the connection,
                ' and the method then returns False.
                GoTo Skip

            Finally

                ' close the txn connection so it can be used by
                ' the new transaction when inserting payment records
                connection.Close()

            End Try


            ' Phase two begins no transaction of its own, so its update to an existing receipt is
            ' outside phase three's transaction. That is why the failure cleanup reverses it
            ' explicitly.
            connection.Open()
            Command.Connection = connection

            Try

                '#Region "Get Account Receipt Id for Check-IN Record"
                ' check if new account receipt was made during rental insert
                ' if not get account receipt id for dummy record inserted earlier
                If accrecID = 0 Then


                    sb.Clear()
                    sb.Append(" SELECT  arc_seq_AccountReceiptId ")
                    sb.Append(" FROM AccountReceipts ")
                    sb.Append(" WHERE CONVERT(VARCHAR(12), arc_dtm_SystemDate, 101) = CONVERT(VARCHAR(12), @SystemDate, 101) ")
                    ' Both sides of the date comparison are converted with style 101 (mm/dd/yyyy),
                    ' so the time of day is ignored there. The time string and device name must
                    ' match exactly. If several rows match, the first row returned is used.
                    sb.Append(" AND arc_dtm_SystemTime = @SystemTime  AND arc_txt_PCName = @DeviceName")


                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@SystemDate", Dailydate)
                    Command.Parameters.AddWithValue("@SystemTime", strTime)
                    Command.Parameters.AddWithValue("@DeviceName", DeviceId)


                    DatasetBoothMaster = New DataSet
                    DatasetBoothMaster.Clear()
                    DataAdapter.SelectCommand = Command
                    DataAdapter.Fill(DatasetBoothMaster)
                    Command.Parameters.Clear()

                    If DatasetBoothMaster.Tables(0).Rows.Count > 0 Then
                        intLastAccountReceiptId = System.Convert.ToInt32(DatasetBoothMaster.Tables(0).Rows(0).Item(0).ToString)
                        ' Writing the new id back through the ByRef accrecID lets the caller pass
                        ' it in on a later call, so that call adds to this same receipt.
                        accrecID = intLastAccountReceiptId
                    Else

                        ' When the lookup finds nothing, the method returns False, and the receipt
                        ' committed in phase one stays in place.
                        insertTransaction = False
                        GoTo Skip

                    End If

                    '#End Region
                Else
                    intLastAccountReceiptId = accrecID


                    '#Region "Update Account receipt Basis for case of Advance Payment"
                    sb.Clear()
                    ' For an existing receipt, the booth charges are added to its rental charge; a
                    ' receipt at 100 with 55 in charges becomes 155. The id is concatenated into
                    ' the SQL as an integer, and the charges are passed as a parameter.
                    sb.Append(" update accountreceipts set arc_cur_RentalChg=arc_cur_RentalChg+@BoothCharges where arc_seq_AccountReceiptId=" & intLastAccountReceiptId & " ")
                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@BoothCharges", dblBoothCharges)
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()
                    '#End Region
                End If

            Catch exp As Exception

                ' a problem occurred so flag the transaction as failed
                insertTransaction = False
                ' Phase two has no transaction to roll back, so the only action here is to return
                ' False.
                GoTo Skip

            Finally
                ' close the txn connection so it can be used by
                ' the new transaction when inserting payment records
                connection.Close()

            End Try

            ' reopen txn connection and assign to command object
            connection.Open()

            ' begin a transaction
            SQLServerTransaction = connection.BeginTransaction()

            ' define command and adapter parameters
            Command.Connection = connection
            ' From here on, every per-booth row and the vendor and payment updates commit or roll
            ' back together.
            Command.Transaction = SQLServerTransaction

            Try
                ' loop through the selected booth numbers and insert booth rental and payment records
                For intIndex As Integer = 0 To StrSelectedBooths.Length - 1
                    ' Each entry is split again: field 1 is used trimmed as the booth number, and
                    ' field 2 as the charge.
                    BoothDetails = StrSelectedBooths(intIndex).ToString.Split("Œ")

                    sb.Clear()
                    sb.Append(" SELECT wrn_num_AccountReceiptId ")
                    sb.Append(" FROM WeeklyRentals ")
                    ' Finds the still-active reservation-only weekly row (DeletionLog 0) for this
                    ' booth, vendor and day. The vendor id and Dailydate are concatenated into the
                    ' SQL; Dailydate's MM/dd/yyyy form lines up with CONVERT style 101.
                    sb.Append(" WHERE wrn_num_Deletionlog=0 and wrn_txt_BoothNumber=@BoothNo and wrn_num_vendorID=" & VendorId & " and CONVERT(VarChar(12), wrn_dtm_RentalWeekday,101)= '" & Dailydate & "' and wrn_bln_ReservedOnly= 'True'")


                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@BoothNo", BoothDetails(1).ToString.Trim())


                    DatasetBoothMaster = New DataSet
                    DatasetBoothMaster.Clear()
                    DataAdapter.SelectCommand = Command
                    DataAdapter.Fill(DatasetBoothMaster)
                    Command.Parameters.Clear()

                    If DatasetBoothMaster.Tables(0).Rows.Count > 0 Then
                        ' The reservation's receipt id becomes the new row's OriginalReceiptID, or
                        ' 0 when there is no reservation row. It must be read before the update
                        ' below, because that update takes the row out of the DeletionLog 0
                        ' filter.
                        detailAccDoubleReservedBooths = DatasetBoothMaster.Tables(0).Rows(0).Item(0)
                    Else
                        detailAccDoubleReservedBooths = 0
                    End If

                    DatasetBoothMaster.Dispose()


                    '#Region "Update Deletion Log for Reserved Booth Repeats as a part of Bug ID : 2208, 2215"

                    sb.Clear()
                    ' Retires the reservation-only row by setting its DeletionLog to one more than
                    ' the highest DeletionLog of any row for this booth; if the highest is 4, the
                    ' row gets 5. When no row matches, nothing changes.
                    sb.Append(" update WeeklyRentals set  wrn_num_Deletionlog=(Select Max(wrn_num_DeletionLog)+1  AS DelLogNo from WeeklyRentals where wrn_txt_BoothNumber=@BoothNo) where wrn_txt_BoothNumber=@BoothNo and wrn_num_vendorID=" & VendorId & " and CONVERT(VarChar(12), wrn_dtm_RentalWeekday,101)= '" & Dailydate & "' and wrn_bln_ReservedOnly= 'True' and wrn_num_DeletionLog=0")

                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@BoothNo", BoothDetails(1).ToString.Trim())
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                    '#End Region


                    sb.Clear()

                    sb.Clear()
                    sb.Append(" INSERT INTO WeeklyRentals ")
                    sb.Append(" (wrn_txt_BoothType, wrn_txt_BoothNumber, wrn_num_NoOfCardPass, wrn_num_vendorID, ")
                    sb.Append(" wrn_dtm_RentalWeekday, wrn_num_ProductID, wrn_bln_BoothReserved, wrn_num_AccountReceiptID, ")
                    sb.Append(" wrn_num_Deletionlog, wrn_num_BookingLog, wrn_cur_RentalCharges, wrn_cur_SalesTax, ")
                    sb.Append(" wrn_cur_secLevelTax, wrn_bln_DoNotRenew, wrn_num_Category, wrn_bln_rented, ")
                    sb.Append(" wrn_num_OriginalReceiptID,wrn_bln_Absentee,wrn_bln_ReservedOnly) ")
                    sb.Append(" VALUES ")
                    sb.Append(" (@BoothType, @BoothNumber, @NoOfCardPass, @VendorId, ")
                    sb.Append(" @RentalWeekDay, @ProductId, @BoothReserved, @AccountReceiptId, ")
                    sb.Append(" @DeletionLog, @BookingLog, @RentalCharges, @SalesTax, ")
                    sb.Append(" @SecSalesTax, @DoNotRenew, @Category, @RentedFlag, ")
                    sb.Append(" @OrgReceiptId, @AbsenteeFlag,@wrn_ReservedOnly) ")


                    ' The returned text is split on ":". Index 0 is the booth type, and index 1 is
                    ' the category, parsed as an integer further down. A value without ":" throws
                    ' inside this Try, and phase three is rolled back.
                    Dim SQ As String = ClsTransactions.GetBoothTypeBoothCategory(Trim(BoothDetails(1).ToString.Trim()))
                    Dim strRentaldetails() As String = SQ.Split(":")

                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@BoothType", strRentaldetails(0))
                    Command.Parameters.AddWithValue("@BoothNumber", BoothDetails(1).ToString.Trim())
                    Command.Parameters.AddWithValue("@NoOfCardPass", 1)
                    Command.Parameters.AddWithValue("@VendorId", VendorId)
                    Command.Parameters.AddWithValue("@RentalWeekDay", Dailydate)
                    Command.Parameters.AddWithValue("@ProductId", ClsTransactions.GetProductIdByVendorId(Integer.Parse(VendorId)))
                    Command.Parameters.AddWithValue("@BoothReserved", True)
                    Command.Parameters.AddWithValue("@AccountReceiptId", intLastAccountReceiptId)
                    ' The new weekly row is active (DeletionLog 0), reserved and rented. Its
                    ' ReservedOnly flag is False, so the reservation query above will not pick it
                    ' up on a later run.
                    Command.Parameters.AddWithValue("@DeletionLog", 0)
                    Command.Parameters.AddWithValue("@BookingLog", BookingLog)
                    Command.Parameters.AddWithValue("@RentalCharges", Convert.ToDouble(BoothDetails(2).ToString))
                    Command.Parameters.AddWithValue("@SalesTax", SalesTax)
                    Command.Parameters.AddWithValue("@SecSalesTax", SalesTax)
                    Command.Parameters.AddWithValue("@DoNotRenew", False)
                    Command.Parameters.AddWithValue("@Category", Integer.Parse(strRentaldetails(1)))
                    Command.Parameters.AddWithValue("@RentedFlag", True)
                    Command.Parameters.AddWithValue("@OrgReceiptId", detailAccDoubleReservedBooths)
                    Command.Parameters.AddWithValue("@AbsenteeFlag", False)
                    Command.Parameters.AddWithValue("@wrn_ReservedOnly", False)


                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()
                    ' BookingLog goes up after each successful insert; starting at 10 with three
                    ' booths, the rows get 10, 11 and 12 and the caller receives 13. The
                    ' increments are not reversed if phase three later rolls back.
                    BookingLog = BookingLog + 1

                    '#Region "Update BRD table for DelLog which is a part of Bug ID : 2208, 2215"
                    sb.Clear()
                    ' Uses the same max-plus-one scheme to retire this vendor's active unreserved
                    ' daily rows for the booth and day, before the reserved daily row is inserted
                    ' below.
                    sb.Append(" update Boothrentaldates set brd_num_DeletionLog=( Select Max(brd_num_DeletionLog)+1 From boothrentaldates WHERE brd_txt_BoothNumber = @BoothNo) where  ")
                    sb.Append(" brd_num_VendorId= " & VendorId & " and brd_txt_BoothNumber= @BoothNo And CONVERT(VarChar(12), brd_dtm_RentalDate,101)= '" & Dailydate & "' and brd_bln_BoothReserved='False'")
                    sb.Append(" and brd_num_DeletionLog=0 ")
                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@BoothNo", BoothDetails(1).ToString.Trim())
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                    '#End Region

                    sb.Clear()

                    sb.Clear()
                    sb.Append(" INSERT INTO BoothRentalDates ")
                    sb.Append(" (brd_num_AccountReceiptId, brd_num_Category, brd_dtm_RentalDate, brd_txt_BoothNumber, ")
                    sb.Append(" brd_num_DeletionLog, brd_num_VendorId, brd_num_ProductId, brd_num_RentalType, ")
                    sb.Append(" brd_txt_BoothType, brd_cur_RentalCharges, brd_dtm_RentalStartDate, brd_bln_BoothReserved) ")
                    sb.Append(" VALUES ")
                    sb.Append(" (@AccountReceiptId, @Category, @RentalDate, @BoothNumber, ")
                    sb.Append(" @DeletionLog, @VendorId, @ProductId, @RentalType, ")
                    sb.Append(" @BoothType, @RentalCharges, @RentalStartDate, @ReservedFlag) ")


                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@AccountReceiptId", intLastAccountReceiptId)
                    Command.Parameters.AddWithValue("@Category", strRentaldetails(1))
                    Command.Parameters.AddWithValue("@RentalDate", Dailydate)
                    Command.Parameters.AddWithValue("@BoothNumber", BoothDetails(1).ToString.Trim())
                    Command.Parameters.AddWithValue("@DeletionLog", 0)
                    Command.Parameters.AddWithValue("@VendorId", VendorId)
                    Command.Parameters.AddWithValue("@ProductId", ClsTransactions.GetProductIdByVendorId(Integer.Parse(VendorId)))
                    ' Rental type 3 matches the receipt, and the row is flagged reserved.
                    Command.Parameters.AddWithValue("@RentalType", 3)
                    Command.Parameters.AddWithValue("@BoothType", strRentaldetails(0))
                    Command.Parameters.AddWithValue("@RentalCharges", Convert.ToDouble(BoothDetails(2).ToString))
                    Command.Parameters.AddWithValue("@RentalStartDate", Dailydate)
                    Command.Parameters.AddWithValue("@ReservedFlag", True)

                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                    '#Region "Insert Payment By Service Record"


                    sb.Clear()
                    ' One payment-by-service row per booth records that booth's charge as both the
                    ' amount paid and the daily rent, whatever the actual payment was, with a
                    ' discount of 0.
                    sb.Append(" INSERT INTO PaymentbyServiceDate ")
                    sb.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                    sb.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                    sb.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                    sb.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")
                    sb.Append(" VALUES ")
                    sb.Append(" (@AccountReceiptId, @VendorId, @BoothType, @RentalType, ")
                    sb.Append(" @Type, @ModeOfPayment, @AmountPaid, @DatePaid, ")
                    sb.Append(" @SystemDate, @MarketDate, @NoOfSpaces, @DailyRent, ")
                    sb.Append(" @Category, @Discount, @AdvancePayFlag) ")

                    ' The parameters are added before CommandText is set. That order is harmless,
                    ' because the collection was cleared after the previous statement and binding
                    ' is by name.
                    Command.Parameters.AddWithValue("@AccountReceiptId", intLastAccountReceiptId)
                    Command.Parameters.AddWithValue("@VendorId", VendorId)
                    Command.Parameters.AddWithValue("@BoothType", strRentaldetails(0))
                    Command.Parameters.AddWithValue("@RentalType", "W")
                    Command.Parameters.AddWithValue("@Type", "B")
                    Command.Parameters.AddWithValue("@ModeOfPayment", 1)
                    Command.Parameters.AddWithValue("@AmountPaid", Convert.ToDouble(BoothDetails(2).ToString))
                    Command.Parameters.AddWithValue("@DatePaid", Dailydate)
                    Command.Parameters.AddWithValue("@SystemDate", Dailydate)
                    Command.Parameters.AddWithValue("@MarketDate", Dailydate)
                    Command.Parameters.AddWithValue("@NoOfSpaces", 1)
                    Command.Parameters.AddWithValue("@DailyRent", Convert.ToDouble(BoothDetails(2).ToString))
                    Command.Parameters.AddWithValue("@Category", strRentaldetails(1))
                    Command.Parameters.AddWithValue("@Discount", Discount)
                    Command.Parameters.AddWithValue("@AdvancePayFlag", False)
                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                    '#End Region

                    sb.Clear()
                    ' One check-in row per booth stores the day only, not the time, with rental
                    ' type "W" and the device as the PC name.
                    sb.Append(" INSERT INTO VendorCheckIN ")
                    sb.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sb.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                    sb.Append(" VALUES ")
                    sb.Append(" (@VendorId, @CheckInDate, ")
                    sb.Append(" @BoothNumber, @RentalTypeInitial, @PCName) ")

                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@VendorId", VendorId)
                    Command.Parameters.AddWithValue("@CheckInDate", Dailydate)
                    Command.Parameters.AddWithValue("@BoothNumber", BoothDetails(1).ToString.Trim())
                    Command.Parameters.AddWithValue("@RentalTypeInitial", "W")
                    Command.Parameters.AddWithValue("@PCName", DeviceId)
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                Next

                ' When IsWeeklyResPayment is False, the payment is posted and the log row is
                ' marked done. When it is True, only the vendor's on-account balance is charged.
                If IsWeeklyResPayment = False Then
                    '#Region "Update Vendor On Account"


                    '#Region " If Amount Is Zero Then Update Vendor "
                    If DailyRent = 0 Then
                        ' this command will update the vendor on account field when 
                        ' there are rental charges for the day but no payment for that day

                        sb.Clear()
                        ' With no payment, the on-account balance simply drops by the total booth
                        ' charges; 55 in charges moves it by -55.
                        sb.Append(" UPDATE Vendors ")
                        sb.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative ")
                        sb.Append(" WHERE ven_seq_VendorID = @VendorId ")


                        Command.CommandText = sb.ToString
                        Command.CommandType = CommandType.Text
                        Command.Parameters.AddWithValue("@RentalChargeNegative", dblBoothCharges * -1)
                        Command.Parameters.AddWithValue("@VendorId", VendorId)
                        Command.ExecuteNonQuery()
                        Command.Parameters.Clear()

                        '#End Region

                        '#Region " If Amount Is Present Then Update Vendor On Account  "
                    ElseIf DailyRent <> 0 Then

                        '#Region "Added row counts which are greater than 0 to calculate the earned payment points. "

                        Dim dblRowsWithPayment As Decimal = 0
                        ' The decimal returned for rental type 3 and this receipt decides which
                        ' Payments insert is used; when it is positive, the points columns are
                        ' filled.
                        dblRowsWithPayment = clsGeneral.GetBTRewardPointsCost(3, intLastAccountReceiptId)

                        '#End Region

                        sb.Clear()
                        If dblRowsWithPayment > 0 Then
                            sb.Clear()
                            sb.Append(" INSERT INTO Payments ")
                            sb.Append(" (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                            sb.Append(" pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment, Pay_int_EarnedPoints, Pay_int_RewardPointCost) ")
                            sb.Append(" VALUES ")
                            sb.Append(" (@AccountReceiptId, @AmountPaid, @DatePaid, ")
                            sb.Append(" @SystemDate, @Category, @ModeOfPayment, @EarnedPoints, @RewardPointCost) ")
                        Else
                            sb.Clear()
                            sb.Append(" INSERT INTO Payments ")
                            sb.Append(" (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                            sb.Append(" pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment) ")
                            sb.Append(" VALUES ")
                            sb.Append(" (@AccountReceiptId, @AmountPaid, @DatePaid, ")
                            sb.Append(" @SystemDate, @Category, @ModeOfPayment) ")
                        End If


                        Command.CommandText = sb.ToString
                        Command.CommandType = CommandType.Text
                        Command.Parameters.AddWithValue("@AccountReceiptId", intLastAccountReceiptId)
                        ' A single Payments row covers the whole payment for the receipt, with
                        ' category 0 and mode of payment 1, not one row per booth.
                        Command.Parameters.AddWithValue("@AmountPaid", DailyRent)
                        Command.Parameters.AddWithValue("@DatePaid", Dailydate)
                        Command.Parameters.AddWithValue("@SystemDate", Dailydate)
                        Command.Parameters.AddWithValue("@Category", 0)
                        Command.Parameters.AddWithValue("@ModeOfPayment", 1)
                        If dblRowsWithPayment > 0 Then
                            ' Earned points are the payment times the looked-up value, and the
                            ' cost is that value rounded. Math.Round rounds halves to even, so a
                            ' payment of 60 with 1.5 gives 90 points and a cost of 2, while 2.5
                            ' would also give a cost of 2.
                            Command.Parameters.AddWithValue("@EarnedPoints", CInt(Math.Round(DailyRent * Convert.ToDouble(dblRowsWithPayment))))
                            Command.Parameters.AddWithValue("@RewardPointCost", Convert.ToInt32(Math.Round(dblRowsWithPayment)))
                        End If
                        Command.ExecuteNonQuery()
                        Command.Parameters.Clear()


                        ' this command will update the vendor on account field when 
                        ' there are rental charges for the day and some payment for that day
                        ' variable will be negative since the rentals FOR THE DAY
                        ' source of funds to pay for these rentals were already temporarily placed
                        ' in the On-Account fund earlier in this procedure

                        sb.Clear()
                        sb.Append(" UPDATE Vendors ")
                        ' The net change is the payment minus the booth charges. A payment of 60
                        ' against 55 in charges adds 5. The payment amount is passed as a
                        ' parameter.
                        sb.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative + @PaymentAmount ")
                        sb.Append(" WHERE ven_seq_VendorID = @VendorId ")


                        Command.CommandText = sb.ToString
                        Command.CommandType = CommandType.Text
                        Command.Parameters.AddWithValue("@RentalChargeNegative", dblBoothCharges * -1)
                        Command.Parameters.AddWithValue("@PaymentAmount", DailyRent)
                        Command.Parameters.AddWithValue("@VendorId", VendorId)
                        Command.ExecuteNonQuery()
                        Command.Parameters.Clear()

                    End If
                    '#End Region

                    'Update the Log Table for Payment to K=1

                    sb.Clear()
                    ' Marks the pending log row from phase one as done. It matches on vendor,
                    ' device, user, status 0 and the exact strStartTime string written at insert.
                    sb.Append(" update CheckInPaymentLog  ")
                    sb.Append(" set cpl_bln_Status=1 where cpl_int_VendorID= @VendorId and cpl_bln_Status=0 and ")
                    sb.Append(" cpl_vch_DeviceID=@DeviceID and cpl_vch_UserID=@UserID and cpl_dtm_DateTime=@CheckInDate")

                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@VendorId", VendorId)
                    Command.Parameters.AddWithValue("@DeviceID", DeviceId)
                    Command.Parameters.AddWithValue("@UserID", UserId)
                    Command.Parameters.AddWithValue("@CheckInDate", strStartTime)
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()
                Else

                    ' On this path no Payments row is written and the log row keeps status 0; only
                    ' the booth charges are deducted from on-account.
                    sb.Clear()
                    sb.Append(" UPDATE Vendors ")
                    sb.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative ")
                    sb.Append(" WHERE ven_seq_VendorID = @VendorId ")


                    Command.CommandText = sb.ToString
                    Command.CommandType = CommandType.Text
                    Command.Parameters.AddWithValue("@RentalChargeNegative", dblBoothCharges * -1)
                    Command.Parameters.AddWithValue("@VendorId", VendorId)
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                End If

                ' commit inserted records
                SQLServerTransaction.Commit()

                ' set error flag to show transaction completed
                insertTransaction = True

            Catch ex As Exception
                ' a problem occurred so rollback the insert
                SQLServerTransaction.Rollback()
                ' After the rollback, the connection is reopened so the cleanup runs in its own
                ' transaction.
                connection.Close()

                connection.Open()
                Command.Connection = connection
                SQLServerTransaction = connection.BeginTransaction()

                Command.Transaction = SQLServerTransaction

                Command.Parameters.Clear()

                sb.Clear()
                ' A receipt that phase one created and committed is deleted outright. An existing
                ' receipt has the charges that phase two added subtracted again, so a receipt
                ' raised from 100 to 155 goes back to 100.
                If blnNewReceipt Then
                    sb.Append(" DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ")
                Else
                    sb.Append(" update accountreceipts set arc_cur_RentalChg=arc_cur_RentalChg-@BoothCharges where arc_seq_AccountReceiptId=@AccountReceiptId ")
                    Command.Parameters.AddWithValue("@BoothCharges", dblBoothCharges)
                End If


                Command.CommandText = sb.ToString
                Command.CommandType = CommandType.Text
                Command.Parameters.AddWithValue("@AccountReceiptId", intLastAccountReceiptId)
                ' If the cleanup itself throws, the exception leaves the method after the Finally
                ' block closes the connection.
                Command.ExecuteNonQuery()
                Command.Parameters.Clear()

                SQLServerTransaction.Commit()

                ' set error flag to show transaction failed
                insertTransaction = False

            Finally
                ' close the txn connection so it can be used by
                ' the new transaction when inserting payment records
                connection.Close()

            End Try

        End If
Skip:

        ' True is returned only after phase three commits; every jump to Skip, and the cleanup
        ' path, return False.
        Return InsertTransaction

    End Function

#End Region

End Class
