' Checks a vendor in for today's booth rentals, with one path for daily renters and one for
' monthly renters, each reporting the outcome as True or False. Both paths read today's undeleted,
' non-absent, non-vacation rentals for one rental type from BoothRentaldates. They then pass the
' result of CheckIfAlreadyCheckedIN, with each booth number, to CompareboothswithCheckedinbooths
' so that booths already listed are skipped. The daily path writes only VendorCheckIN rows, in one
' transaction. The monthly path prices each booth from WeeklyRentalCharges and commits an
' AccountReceipts row on its own, then finds that row's id again by vendor, date and time text. A
' second transaction writes the per-booth payment, fee and check-in rows plus one Payments row,
' and the receipt is deleted if that transaction fails.
Imports System.Data.SqlClient

Partial Public Class clsCheckIn


    ''' <summary>
    ''' Daily renters only: inserts one VendorCheckIN row per daily booth rented today and not yet
    ''' checked in. Returns True
    ''' only after commit, and False when there are no such booths or any step throws.
    ''' </summary>
    Public Shared Function Coliseum_CheckInVendor_Daily(ByVal VendorId As Integer,
                                                        ByVal DeviceId As String,
                                                        ByVal PaymentAmount As Double,
                                                        ByVal UserId As Integer) As Boolean
        ' Each function opens and closes this connection several times, once per phase; the Close
        ' in each Finally lets the same object be opened again for the next phase.
        Dim connection As New SqlConnection(_connStr)

        Dim InsertSucceed As Boolean = False

        ' One command, one adapter and one builder serve every statement in the function, so each
        ' statement clears the builder first and clears Parameters after it runs; otherwise the
        ' command would carry the previous statement's parameters into the next one.
        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim sql As New Text.StringBuilder
        Dim ds As New DataSet

        ' Taken once at the start and used as the check-in date of every inserted row, so all rows
        ' written by one call share the same day.
        Dim CurrentDate As Date = Date.Today

        ' These two slots are only placeholders; after the read, ReDim gives each array RowCounter
        ' + 1 elements, e.g. 3 booths give indexes 0 to 3, and only indexes 0 to RowCounter - 1
        ' are filled and used.
        Dim BoothNumber(1) As String
        Dim RentalTypeInitials(1) As String
        Dim RowCounter As Integer = 0
        '-------------------------------------------------------------------------------------------------------
        '  Retrieve all the Vendor's daily booth and add it to a counter. After retrieval, update the check-in
        '  table and insert a record for every daily booth. Should retrieval fail or return a blank dataset,
        '  return False.
        '-------------------------------------------------------------------------------------------------------

        connection.Open()
        ' The Open just above is outside the Try, so a connection failure reaches the caller as an
        ' exception instead of becoming False.
        cmd.Connection = connection

        Try

            sql.Clear()
            sql.Append(" SELECT ")
            sql.Append(" brd_txt_BoothNumber, brd_num_RentalType ")
            sql.Append(" FROM BoothRentaldates ")
            sql.Append(" WHERE brd_num_VendorId = @VendorId ")
            ' CONVERT to DATE drops the time on both sides, so a rental stamped at any time today
            ' matches; here "today" is the database server's date, while the inserted rows use the
            ' client's Date.Today.
            sql.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            sql.Append(" AND brd_num_DeletionLog = 0 ")
            sql.Append(" AND brd_bln_Absentee = 0 ")
            sql.Append(" AND brd_bln_Vacation = 0 ")
            ' Rental type 1 limits this path to daily rentals; the monthly path uses type 2 with
            ' the same filters.
            sql.Append(" AND brd_num_RentalType = 1 ")
            sql.Append(" ORDER BY brd_txt_BoothNumber ")

            cmd.CommandText = sql.ToString
            cmd.CommandType = CommandType.Text

            cmd.Parameters.AddWithValue("@VendorId", VendorId)

            ds = New DataSet
            ds.Clear()
            da.SelectCommand = cmd
            ' Fill puts the result in ds.Tables(0); a vendor with no matching rental gives an
            ' empty table, not an exception.
            da.Fill(ds)

            cmd.Parameters.Clear()

            ' Zero rows ends the function with False before any transaction begins; the Return
            ' inside the Try still runs the Finally, which closes the connection.
            If ds.Tables(0).Rows.Count > 0 Then
                Dim iRow As Integer

                RowCounter = ds.Tables(0).Rows.Count

                ReDim BoothNumber(RowCounter)
                ReDim RentalTypeInitials(RowCounter)

                For iRow = 0 To RowCounter - 1
                    BoothNumber(iRow) = ds.Tables(0).Rows(iRow).Item(0).ToString
                    ' The raw rental type is passed as text to
                    ' ClsTransactions.GetRentalTypeInitials, and the result is later written to
                    ' vci_txt_RentalType.
                    RentalTypeInitials(iRow) = ClsTransactions.GetRentalTypeInitials(ds.Tables(0).Rows(iRow).Item(1).ToString)
                Next
            Else
                InsertSucceed = False
                Return InsertSucceed
            End If

        Catch ex As Exception
            ' Any exception from the query or from filling the arrays ends the function with
            ' False; nothing has been written yet.
            InsertSucceed = False
            Return InsertSucceed
        Finally
            connection.Close()
        End Try

        '--------------------------------------------------------------------------------------
        '  After retrieval, update the check-in table and insert a record for every
        '  daily booth.
        '--------------------------------------------------------------------------------------
        connection.Open()
        Dim Sqlx As SqlTransaction = Nothing
        ' Once the connection holds a transaction, SqlCommand will not execute unless its
        ' Transaction property is set to that transaction, which the next lines do.
        Sqlx = connection.BeginTransaction
        cmd.Connection = connection
        cmd.Transaction = Sqlx

        Try

            ' Read once before the loop, so booths inserted in this loop are not added to it; a
            ' booth number that appears twice in today's rentals gets the same answer both times
            ' and is inserted twice.
            Dim VendorInfo As String = CheckIfAlreadyCheckedIN(VendorId)
            For RowProcess As Integer = 0 To RowCounter - 1
                ' A booth checked in already today is not checked in again.
                If CompareboothswithCheckedinbooths(VendorInfo, BoothNumber(RowProcess)) Then Continue For

                sql.Clear()

                sql.Append(" INSERT INTO VendorCheckIN ")
                sql.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                sql.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                sql.Append(" VALUES ")
                sql.Append(" (@VendorId, @CheckInDate, ")
                sql.Append(" @BoothNumber, @RentalTypeInitial, @PCName) ")

                cmd.CommandText = sql.ToString
                cmd.CommandType = CommandType.Text

                cmd.Parameters.AddWithValue("@VendorId", VendorId)
                cmd.Parameters.AddWithValue("@CheckInDate", CurrentDate)
                cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber(RowProcess))
                cmd.Parameters.AddWithValue("@RentalTypeInitial", RentalTypeInitials(RowProcess))
                cmd.Parameters.AddWithValue("@PCName", DeviceId)

                ' Each insert runs inside the transaction; a failure in any one of them jumps to
                ' the Catch, which rolls back every row inserted so far in this loop.
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next

            ' The commit also happens when every booth was skipped, so a vendor whose daily booths
            ' are all checked in already gets True with no rows written.
            Sqlx.Commit()

            InsertSucceed = True
            Return InsertSucceed

        Catch ex As Exception
            ' Rolling back removes every VendorCheckIN row from this call, so either all of the
            ' call's rows are kept or none are.
            Sqlx.Rollback()
            InsertSucceed = False
            Return InsertSucceed
        Finally
            connection.Close()
        End Try

        Return InsertSucceed

    End Function


    '--------------------------------------------------------------------------------------
    '  Updates the check-in table with the given vendor information and service month.
    '  A new monthly service account is also created.
    '--------------------------------------------------------------------------------------
    Public Shared Function Coliseum_CheckInVendor_Monthly(ByVal VendorId As Integer,
                                                          ByVal DeviceId As String,
                                                          ByVal PaymentAmount As Double,
                                                          ByVal UserId As Integer,
                                                          ByVal VendorName As String) As Boolean
        Dim connection As New SqlConnection(_connStr)

        Dim InsertSucceed As Boolean = False
        Dim AllowCheckIn As Boolean = True
        ' CheckFlag is never changed, so it goes into arc_bln_IsOpen as False.
        Dim CheckFlag As Boolean = False

        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim sql As New Text.StringBuilder
        Dim ds As New DataSet

        ' RentalCharge is never changed, so arc_cur_RentalChg is written as 0 and the booth
        ' charges go into arc_cur_OtherChg instead.
        Dim RentalCharge As Double = 0
        Dim PaidAmt As Double = Convert.ToDouble(PaymentAmount)
        ' RecoveryAmount starts equal to the payment and is written unchanged to
        ' arc_cur_RecoveryAmount, next to the same value in arc_cur_Paid.
        Dim RecoveryAmount As Double = PaidAmt
        Dim RentalAmt As Double = 0
        Dim AccountRecieptId As Integer
        Dim RentalTypeId As Integer
        Dim MaxRow As Integer = 0
        Dim DailyEntryFeeCategory As Integer
        Dim OtherRentalId As Integer

        Dim BoothNumber(1) As String
        Dim RentalTypeInitials(1) As String
        Dim BoothType(1) As String
        Dim WeeklyCharge(1) As Double
        Dim VndCurrDate As Date = Date.Today

        Dim VendorInfo As String = String.Empty
        Dim TaxPct As Double = 0

        ' "ddd" and "MMM" give the current culture's abbreviated weekday and month names, which
        ' are later joined into a WeeklyRentalCharges column name; SystemTime has one-second
        ' precision and is later used to find the receipt again.
        Dim CurrentDay As String = Today.ToString("ddd")
        Dim SystemTime As String = TimeOfDay.ToString("hh:mm:ss tt")
        Dim ServiceMonth As String = Today.ToString("MMM")
        Dim RentalYear As String = Date.Today.Year
        ' Year and Month are Integers converted to text here; a one-digit month such as 7 becomes
        ' "07" below, so VendorServiceDate is the four-digit year followed by two month digits.
        Dim RentalMonth As String = Today.Month

        If RentalMonth.Length = 1 Then
            RentalMonth = "0" & RentalMonth
        End If

        Dim VendorServiceDate As String = RentalYear & RentalMonth

        ' Reset here and overwritten by each booth row read; the query keeps rental type 2 only,
        ' so the value ends as 2 whenever any booth is found.
        RentalTypeId = 0
        '-------------------------------------------------------------------------------------------------------
        '  Retrieve all the Vendor's monthly booth and add it to a counter. This is used for generating the number
        '  of rows to be entered into the Daily Payment table.
        '-------------------------------------------------------------------------------------------------------
        connection.Open()
        cmd.Connection = connection

        Try

            sql.Clear()
            sql.Append(" SELECT ")
            sql.Append(" brd_txt_BoothNumber, brd_num_RentalType, brd_txt_BoothType ")
            sql.Append(" FROM BoothRentaldates ")
            sql.Append(" WHERE brd_num_VendorId = @VendorId ")
            sql.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            sql.Append(" AND brd_num_DeletionLog = 0 ")
            sql.Append(" AND brd_bln_Absentee = 0 ")
            sql.Append(" AND brd_bln_Vacation = 0 ")
            ' Type 2 limits this path to monthly rentals; BoothType is also read because the
            ' charge lookup below is done per booth type.
            sql.Append(" AND brd_num_RentalType = 2 ")
            sql.Append(" ORDER BY brd_txt_BoothNumber ")

            cmd.CommandText = sql.ToString
            cmd.CommandType = CommandType.Text

            cmd.Parameters.AddWithValue("@VendorId", VendorId)

            ds = New DataSet
            ds.Clear()
            da.SelectCommand = cmd
            da.Fill(ds)

            cmd.Parameters.Clear()

            If ds.Tables(0).Rows.Count > 0 Then

                Dim iRow As Integer

                MaxRow = ds.Tables(0).Rows.Count

                ' Sized the same way as in the daily path, with MaxRow + 1 elements of which only
                ' 0 to MaxRow - 1 are used; WeeklyCharge is filled later, in the pricing loop.
                ReDim BoothNumber(MaxRow)
                ReDim RentalTypeInitials(MaxRow)
                ReDim BoothType(MaxRow)
                ReDim WeeklyCharge(MaxRow)

                For iRow = 0 To MaxRow - 1

                    BoothNumber(iRow) = ds.Tables(0).Rows(iRow).Item(0).ToString
                    ' Convert.ToInt32 on the text form throws for a NULL rental type, and the
                    ' Catch turns that into False.
                    RentalTypeId = Convert.ToInt32(ds.Tables(0).Rows(iRow).Item(1).ToString)
                    RentalTypeInitials(iRow) = ClsTransactions.GetRentalTypeInitials(ds.Tables(0).Rows(iRow).Item(1).ToString)
                    BoothType(iRow) = ds.Tables(0).Rows(iRow).Item(2).ToString

                Next

            Else
                ' With no monthly booth today, the function returns False before any receipt is
                ' written.
                InsertSucceed = False
                Return InsertSucceed
            End If


            '------------------------------------------------------------------------------
            ' Get the proper entry fee date category, and other rental id.
            '------------------------------------------------------------------------------
            sql.Clear()
            ' The fee record is matched by its description text. When several records share that
            ' text, the first row returned supplies both the category and the OtherRentalCharges
            ' id used later for every fee row.
            sql.Append(" SELECT orc_num_OtherItemCategory, orc_seq_otherRentalChargeId ")
            sql.Append(" FROM OtherRentalCharges ")
            sql.Append(" WHERE orc_txt_Description = @DailyEntryFeeText ")

            cmd.CommandText = sql.ToString
            cmd.CommandType = CommandType.Text

            cmd.Parameters.AddWithValue("@DailyEntryFeeText", "Daily Entry Fee")

            ds = New DataSet
            ds.Clear()
            da.SelectCommand = cmd
            da.Fill(ds)

            cmd.Parameters.Clear()


            If ds.Tables(0).Rows.Count > 0 Then
                DailyEntryFeeCategory = Convert.ToInt32(ds.Tables(0).Rows(0).Item(0).ToString)
                OtherRentalId = Convert.ToInt32(ds.Tables(0).Rows(0).Item(1).ToString)
            Else
                ' Without this fee record nothing is written and the function returns False.
                InsertSucceed = False
                Return InsertSucceed
            End If

            ' Fetched once and reused by the writing loop, so the booths summed into RentalAmt are
            ' exactly the booths that later get rows.
            VendorInfo = CheckIfAlreadyCheckedIN(VendorId)

            '------------------------------------------------------------------------------
            ' Loop through the booths, get each booth's charge for today and add it
            ' to the rental amount.
            '------------------------------------------------------------------------------
            For RowCounter As Integer = 0 To MaxRow - 1

               sql.Clear()
               ' The column is chosen from the month and weekday, e.g. "Mar" and "Tue" give
               ' awrc_cur_MarTueCharge; a name with no matching column makes the query throw, and
               ' the Catch returns False.
               sql.Append(" SELECT awrc_cur_" & ServiceMonth & CurrentDay & "Charge FROM WeeklyRentalCharges WHERE wrc_txt_BoothType = @BoothType ")
               cmd.CommandText = sql.ToString
               cmd.CommandType = CommandType.Text
               cmd.Parameters.AddWithValue("@BoothType", BoothType(RowCounter))
               ds = New DataSet
               ds.Clear()
               da.SelectCommand = cmd
               da.Fill(ds)
               cmd.Parameters.Clear()

               ' Every booth is priced, including booths already checked in, so a booth type
               ' missing from WeeklyRentalCharges stops the whole check-in with False even if that
               ' booth would have been skipped.
               If ds.Tables(0).Rows.Count > 0 Then
                  ' A NULL charge cannot be converted and throws, which also ends in False.
                  WeeklyCharge(RowCounter) = Convert.ToDouble(ds.Tables(0).Rows(0).Item(0).ToString)
               Else
                  InsertSucceed = False
                  Return InsertSucceed
               End If

               '*************************************************************************************************************
               ' If the booth number is not among the vendor's check-ins for today, the vendor is to be checked in.
               '**************************************************************************************************************
               If Not CompareboothswithCheckedinbooths(VendorInfo, BoothNumber(RowCounter)) Then
                  AllowCheckIn = False
                  ' RentalAmt is the sum of the charges of the booths not yet checked in today,
                  ' e.g. booths at 15 and 20 give 35.
                  RentalAmt = RentalAmt + WeeklyCharge(RowCounter)
               End If

            Next

        Catch ex As Exception
            ' Only reads have run up to this point, so an exception here leaves the database
            ' unchanged.
            InsertSucceed = False
            Return InsertSucceed
        Finally
            connection.Close()
        End Try

        ' As before, Open is outside a Try, so a connection failure here reaches the caller as an
        ' exception.
        connection.Open()
        Dim Sqlx As SqlTransaction = Nothing
        Sqlx = connection.BeginTransaction
        cmd.Connection = connection
        cmd.Transaction = Sqlx

        ' AllowCheckIn is False when at least one of today's monthly booths is missing from
        ' VendorInfo, and only then are the receipt and detail rows written. When every booth is
        ' already listed, nothing is written and the function returns False. Once writing starts,
        ' only the booths not yet listed get rows.
        If AllowCheckIn = False Then

            '--------------------------------------------------------------------------------------
            '  Insert a new monthly account; if the system fails, roll back the transaction.
            '--------------------------------------------------------------------------------------

            Try

               ' The receipt takes the totals worked out above: the payment passed in as both paid
               ' and recovery amount, the sum of the new booths' charges as the other charge, and
               ' today's date as both bill and system date.
               sql.Clear()
               sql.Append(" INSERT INTO AccountReceipts ")
               sql.Append(" (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, arc_cur_RentalChg, ")
               sql.Append(" arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, ")
               sql.Append(" arc_num_UserId, arc_cur_RecoveryAmount, arc_num_RentalType, ")
               sql.Append(" arc_dtm_SystemDate, arc_bln_ReservedOnly, arc_txt_PCName, ")
               sql.Append(" arc_dtm_SystemTime) ")
               sql.Append(" VALUES ")
               sql.Append(" (@VendorId, @VendorName, @BillDate, @RentalCharge, ")
               sql.Append(" @OtherCharge, @PaidAmount, @IsOpen, ")
               sql.Append(" @UserId, @RecoveryAmount, @RentalType, ")
               sql.Append(" @SystemDate, @ReserverdOnly, @PCName, ")
               sql.Append(" @SystemTime) ")

               cmd.CommandText = sql.ToString
               cmd.CommandType = CommandType.Text

               cmd.Parameters.AddWithValue("@VendorId", VendorId)
               cmd.Parameters.AddWithValue("@VendorName", VendorName)
               cmd.Parameters.AddWithValue("@BillDate", VndCurrDate)
               cmd.Parameters.AddWithValue("@RentalCharge", RentalCharge)
               cmd.Parameters.AddWithValue("@OtherCharge", RentalAmt)
               cmd.Parameters.AddWithValue("@PaidAmount", PaidAmt)
               cmd.Parameters.AddWithValue("@IsOpen", CheckFlag)
               cmd.Parameters.AddWithValue("@UserId", UserId)
               cmd.Parameters.AddWithValue("@RecoveryAmount", RecoveryAmount)
               ' RentalTypeId holds the rental type of the last booth read, which is 2 here.
               cmd.Parameters.AddWithValue("@RentalType", RentalTypeId)
               cmd.Parameters.AddWithValue("@SystemDate", VndCurrDate)
               cmd.Parameters.AddWithValue("@ReserverdOnly", False)
               cmd.Parameters.AddWithValue("@PCName", DeviceId)
               ' SystemTime is written as the text made at the start, and the lookup below matches
               ' that text exactly.
               cmd.Parameters.AddWithValue("@SystemTime", SystemTime)

               cmd.ExecuteNonQuery()
               cmd.Parameters.Clear()

                ' The receipt is committed on its own before any detail row, so a later failure
                ' has to delete it explicitly, as the last Catch does.
                Sqlx.Commit()

            Catch ex As Exception
                ' A failed receipt insert leaves nothing behind and returns False.
                Sqlx.Rollback()
                InsertSucceed = False
                Return InsertSucceed
            Finally
                connection.Close()
            End Try

            '--------------------------------------------------------------------------------------
            '  After successfully inserting a new monthly account, retrieve the newly inserted
            '  record ID.
            '--------------------------------------------------------------------------------------
            connection.Open()
            ' This read runs after the commit, with no transaction, on a newly opened connection.
            cmd.Connection = connection

            Try

                ' The new receipt is found by its vendor, system date and the SystemTime text, not
                ' by an id returned from the insert. If several receipts share these, the first
                ' row returned is used.
                sql.Clear()
                sql.Append(" SELECT arc_seq_AccountReceiptId ")
                sql.Append(" FROM AccountReceipts ")
                ' Style 101 turns both dates into mm/dd/yyyy text, so only the calendar day is
                ' compared.
                sql.Append(" WHERE CONVERT(VARCHAR(12), arc_dtm_SystemDate, 101) = CONVERT(VARCHAR(12), @SystemDate, 101) ")
                sql.Append(" AND arc_dtm_SystemTime = @SystemTime ")
                sql.Append(" AND arc_num_VendorId = @VendorId ")

                cmd.CommandText = sql.ToString
                cmd.CommandType = CommandType.Text

                cmd.Parameters.AddWithValue("@SystemDate", VndCurrDate)
                cmd.Parameters.AddWithValue("@SystemTime", SystemTime)
                cmd.Parameters.AddWithValue("@VendorId", VendorId)

                ds = New DataSet
                ds.Clear()
                da.SelectCommand = cmd
                da.Fill(ds)

                cmd.Parameters.Clear()

                If ds.Tables(0).Rows.Count > 0 Then
                    AccountRecieptId = Convert.ToInt32(ds.Tables(0).Rows(0).Item(0).ToString)
                Else
                    InsertSucceed = False
                    Return InsertSucceed
                End If

            Catch ex As Exception
                ' If the receipt cannot be found or the read throws, the function returns False
                ' and the receipt committed above stays in the table.
                InsertSucceed = False
                Return InsertSucceed
            Finally
                connection.Close()
            End Try

            '--------------------------------------------------------------------------------------
            '  Insert the Vendor's monthly booths to the daily payment table.
            '--------------------------------------------------------------------------------------
            connection.Open()
            cmd.Connection = connection
            ' A new transaction on the reopened connection; the Sqlx variable is reused because
            ' the first transaction has already committed.
            Sqlx = connection.BeginTransaction
            cmd.Transaction = Sqlx

            '--------------------------------------------------------------------------------------
            '  After retrieval, update the check-in table and insert a record for every
            '  monthly booth.
            '--------------------------------------------------------------------------------------

            Try

                ' This is the same skip test as in the pricing loop, against the same VendorInfo,
                ' so exactly the booths whose charges make up RentalAmt get rows here.
                For RowProcess As Integer = 0 To MaxRow - 1
                    If CompareboothswithCheckedinbooths(VendorInfo, BoothNumber(RowProcess)) Then Continue For

                    sql.Clear()

                    sql.Append(" INSERT INTO DailyPayments ")
                    sql.Append(" (dlp_num_AccountReceiptId, dlp_dtm_RentalDay, dlp_txt_ItemType, ")
                    sql.Append(" dlp_num_RentalId, dlp_cur_Amount, dlp_cur_PaidAmt) ")
                    sql.Append(" VALUES ")
                    sql.Append(" (@AccountReceiptId, @RentalDay, @ItemType, ")
                    sql.Append(" @RentalId, @Amount, @PaidAmount) ")

                    cmd.CommandText = sql.ToString
                    cmd.CommandType = CommandType.Text

                    ' Each booth gets one DailyPayments row of item type "R" with rental id 0,
                    ' charged and paid at that booth's charge.
                    cmd.Parameters.AddWithValue("@AccountReceiptId", AccountRecieptId)
                    cmd.Parameters.AddWithValue("@RentalDay", VndCurrDate)
                    cmd.Parameters.AddWithValue("@ItemType", "R")
                    cmd.Parameters.AddWithValue("@RentalId", 0)
                    ' TaxPct stays 0 throughout, so the tax and discount values below are written
                    ' as 0; the booth's charge goes in as the amount and the paid amount.
                    cmd.Parameters.AddWithValue("@Amount", WeeklyCharge(RowProcess))
                    cmd.Parameters.AddWithValue("@PaidAmount", WeeklyCharge(RowProcess))

                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()


                   '-------------------------------------------------------------------------------------------------
                   'Record the "Daily Entry Fee" in Monthly Other Rental Charges Clause 3.3.9
                   '-------------------------------------------------------------------------------------------------
                   sql.Clear()
                   ' One MonthlyOtherRentals row per booth records the daily entry fee: quantity
                   ' 1, unit price equal to the booth's charge, the fee record's id and category,
                   ' and the year-month text from VendorServiceDate.
                   sql.Append(" INSERT INTO MonthlyOtherRentals ")
                   sql.Append(" (mor_num_VendorId, mor_num_OtherRentalChargeId, mor_txt_RentalYearMonth, mor_num_Quantity, ")
                   sql.Append(" mor_num_AccountRecieptId, mor_bln_Reserved, mor_cur_UnitPrice, mor_cur_SalesTax, ")
                   sql.Append(" mor_cur_SecLevelTax, mor_cur_UnitRentalPrice, mor_num_Category, mor_txt_Reference, mor_txt_BoothNumber) ")
                   sql.Append(" VALUES ")
                   sql.Append(" (@VendorId, @OtherChargeId, @RentalYearMonth, @Quantity, ")
                   sql.Append(" @AccountReceiptId, @ReservedFlag, @UnitPrice, @SalesTax, ")
                   sql.Append(" @SecLevelTax, @UnitRentalPrice, @Category, @Reference, @BoothNumber) ")

                   cmd.CommandText = sql.ToString
                   cmd.CommandType = CommandType.Text

                   cmd.Parameters.AddWithValue("@VendorId", VendorId)
                   cmd.Parameters.AddWithValue("@OtherChargeId", OtherRentalId)
                   cmd.Parameters.AddWithValue("@RentalYearMonth", VendorServiceDate)
                   cmd.Parameters.AddWithValue("@Quantity", 1)
                   cmd.Parameters.AddWithValue("@AccountReceiptId", AccountRecieptId)
                   cmd.Parameters.AddWithValue("@ReservedFlag", False)
                   cmd.Parameters.AddWithValue("@UnitPrice", WeeklyCharge(RowProcess))
                   cmd.Parameters.AddWithValue("@SalesTax", TaxPct)
                   cmd.Parameters.AddWithValue("@SecLevelTax", TaxPct)
                   cmd.Parameters.AddWithValue("@UnitRentalPrice", WeeklyCharge(RowProcess))
                   cmd.Parameters.AddWithValue("@Category", DailyEntryFeeCategory)
                   ' The reference is the booth number, then " - ", then today's date as
                   ' abbreviated month, two-digit day and year; e.g. booth A7 gives "A7 - "
                   ' followed by that date.
                   cmd.Parameters.AddWithValue("@Reference", BoothNumber(RowProcess) & " - " & DateTime.Today.ToString("MMM dd, yyyy"))
                   cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber(RowProcess))

                   cmd.ExecuteNonQuery()
                   cmd.Parameters.Clear()


                   '-------------------------------------------------------------------------------------------
                   'Insert Daily Entry Fee into Payment by Service for Reports and Paid/Unpaid if report 
                   'generate anytime of the day as Vendor Type Clause 3.1.3
                   '-------------------------------------------------------------------------------------------
                   sql.Clear()
                   ' Looks for a summary row with this receipt, the daily entry fee, rental type
                   ' M, type O, today's market date and the same daily rent; the read runs inside
                   ' the open transaction, so it also sees rows inserted earlier in this loop.
                   sql.Append(" SELECT * FROM PaymentbyServiceDate ")
                   sql.Append(" WHERE psd_num_AccountReceiptId = @AccountReceiptId ")
                   sql.Append(" AND psd_num_VendorID = @VendorId AND psd_txt_BoothType = 'Daily Entry Fee' ")
                   sql.Append(" AND psd_txt_RentalType = 'M' AND psd_txt_Type = 'O' ")
                   sql.Append(" AND psd_cur_DailyRent = @Amount ")
                   sql.Append(" AND CONVERT(DATE, psd_dtm_MarketDate, 101) = CONVERT(DATE, GETDATE(), 101) ")


                   cmd.CommandText = sql.ToString
                   cmd.CommandType = CommandType.Text

                   cmd.Parameters.AddWithValue("@AccountReceiptId", AccountRecieptId)
                   cmd.Parameters.AddWithValue("@VendorId", VendorId)
                   cmd.Parameters.AddWithValue("@Amount", WeeklyCharge(RowProcess))

                   ds = New DataSet
                   ds.Clear()
                   da.SelectCommand = cmd
                   da.Fill(ds)

                   cmd.Parameters.Clear()
                   ' Booths with equal charges share one summary row. For example, two booths at
                   ' 20 give one row, inserted by the first booth with AmountPaid 20 and
                   ' NoOfSpaces 1 and updated by the second to 40 and 2. A booth at 15 gets a row
                   ' of its own.
                   If ds.Tables(0).Rows.Count > 0 Then

                      sql.Clear()

                      sql.Append(" UPDATE PaymentbyServiceDate ")
                      sql.Append(" SET psd_cur_AmountPaid = psd_cur_AmountPaid + @OtherRentalCharge, ")
                      sql.Append(" psd_num_NoOfSpaces = psd_num_NoOfSpaces + 1 ")
                      sql.Append(" WHERE psd_num_AccountReceiptId = @AccountReceiptId ")
                      sql.Append(" AND psd_num_VendorID = @VendorId AND psd_txt_BoothType = 'Daily Entry Fee' ")
                      sql.Append(" AND psd_txt_RentalType = 'M' AND psd_txt_Type = 'O' ")
                      sql.Append(" AND psd_cur_DailyRent = @Amount ")
                      sql.Append(" AND CONVERT(DATE, psd_dtm_MarketDate, 101) = CONVERT(DATE, GETDATE(), 101) ")

                      ' Both branches add their parameters before CommandText is set; this order
                      ' does no harm, because the text the branch built is assigned below before
                      ' the command runs.
                      cmd.Parameters.AddWithValue("@AccountReceiptId", AccountRecieptId)
                      cmd.Parameters.AddWithValue("@VendorId", VendorId)
                      cmd.Parameters.AddWithValue("@Amount", WeeklyCharge(RowProcess))
                      cmd.Parameters.AddWithValue("@OtherRentalCharge", WeeklyCharge(RowProcess))
                   Else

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

                      cmd.Parameters.AddWithValue("@AccountReceiptId", AccountRecieptId)
                      cmd.Parameters.AddWithValue("@VendorId", VendorId)
                      cmd.Parameters.AddWithValue("@BoothType", "Daily Entry Fee")
                      cmd.Parameters.AddWithValue("@RentalType", "M")
                      cmd.Parameters.AddWithValue("@Type", "O")
                      ' Mode of payment 1 matches the value written to Payments at the end.
                      cmd.Parameters.AddWithValue("@ModeOfPayment", 1)
                      cmd.Parameters.AddWithValue("@AmountPaid", WeeklyCharge(RowProcess))
                      cmd.Parameters.AddWithValue("@DatePaid", VndCurrDate)
                      cmd.Parameters.AddWithValue("@SystemDate", VndCurrDate)
                      cmd.Parameters.AddWithValue("@MarketDate", VndCurrDate)
                      cmd.Parameters.AddWithValue("@NoOfSpaces", 1)
                      cmd.Parameters.AddWithValue("@DailyRent", WeeklyCharge(RowProcess))
                      cmd.Parameters.AddWithValue("@Category", DailyEntryFeeCategory)
                      cmd.Parameters.AddWithValue("@Discount", TaxPct)
                      cmd.Parameters.AddWithValue("@AdvancePayFlag", False)

                   End If
                   ' Whichever statement the branch built in sql is assigned and run here, with
                   ' the parameters that branch added.
                   cmd.CommandText = sql.ToString
                   cmd.CommandType = CommandType.Text
                   cmd.ExecuteNonQuery()
                   cmd.Parameters.Clear()

                   sql.Clear()

                    ' Written after the same booth's payment rows and in the same transaction, so
                    ' a booth is marked checked in only if its payment rows commit with it.
                    sql.Append(" INSERT INTO VendorCheckIN ")
                    sql.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sql.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                    sql.Append(" VALUES ")
                    sql.Append(" (@VendorId, @CheckInDate, ")
                    sql.Append(" @BoothNumber, @RentalTypeInitial, @PCName) ")

                    cmd.CommandText = sql.ToString
                    cmd.CommandType = CommandType.Text

                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@CheckInDate", VndCurrDate)
                    cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber(RowProcess))
                    cmd.Parameters.AddWithValue("@RentalTypeInitial", RentalTypeInitials(RowProcess))
                    cmd.Parameters.AddWithValue("@PCName", DeviceId)

                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Next

               '*********************************************************************************************************
               ' Insert the ticket amount with the first Daily entry fee for monthly account.
               '*********************************************************************************************************
               sql.Clear()

               ' One Payments row for the receipt carries RentalAmt, which equals the total of the
               ' DailyPayments amounts written in the loop.
               sql.Append(" INSERT INTO Payments ")
               sql.Append(" (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, ")
               sql.Append(" pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment) ")
               sql.Append(" VALUES ")
               sql.Append(" (@AccountReceiptId, @AmountPaid, @DatePaid, ")
               sql.Append(" @SystemDate, @Category, @ModeOfPayment) ")

               cmd.CommandText = sql.ToString
               cmd.CommandType = CommandType.Text

               cmd.Parameters.AddWithValue("@AccountReceiptId", AccountRecieptId)
               cmd.Parameters.AddWithValue("@AmountPaid", RentalAmt)
               cmd.Parameters.AddWithValue("@DatePaid", VndCurrDate)
               cmd.Parameters.AddWithValue("@SystemDate", VndCurrDate)
               cmd.Parameters.AddWithValue("@Category", 0)
               cmd.Parameters.AddWithValue("@ModeOfPayment", 1)

               cmd.ExecuteNonQuery()
               cmd.Parameters.Clear()

                ' All detail rows and the payment are committed together here; True is returned
                ' only after this commit.
                Sqlx.Commit()
                InsertSucceed = True

                Return InsertSucceed

            Catch ex As Exception
                ' Rolls back every detail row, then deletes the receipt committed earlier, using a
                ' fresh connection and transaction. An exception during this cleanup is not caught
                ' here and reaches the caller after the Finally closes the connection.
                Sqlx.Rollback()
                connection.Close()

                connection.Open()
                cmd.Connection = connection

                Sqlx = connection.BeginTransaction
                cmd.Transaction = Sqlx
                cmd.Parameters.Clear()

                sql.Clear()
                sql.Append(" DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ")

                cmd.CommandText = sql.ToString
                cmd.CommandType = CommandType.Text

                cmd.Parameters.AddWithValue("@AccountReceiptId", AccountRecieptId)

                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                Sqlx.Commit()

                ' False here means the receipt has been removed along with the detail rows.
                InsertSucceed = False
                Return InsertSucceed
            Finally
                connection.Close()
            End Try

        End If

        ' Reached only when every booth was already found in VendorInfo, so it returns False.
        ' Closing the connection drops the unused transaction begun above.
        connection.Close()
        Return InsertSucceed

    End Function

End Class
