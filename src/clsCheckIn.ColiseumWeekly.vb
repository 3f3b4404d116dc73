' Checks a vendor in for today's weekly (rental type 3) booth reservations, turning each reserved
' booth into a rented booth and recording the charge and any payment. The work runs in four phases
' on one connection that is reopened for each phase. First a read-only phase gathers each booth's
' reservation, charge and deletion batch. Next an account receipt is inserted and committed alone,
' then read back to get its id. A final transaction writes the per-booth rental, booth-date,
' payment-by-date and check-in rows plus the vendor payment or account change. If that final
' transaction fails, the receipt committed earlier is deleted, so the result is True only when
' every phase succeeds.
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class clsCheckIn

#Region "Non Queue Rentals"
    ''' <summary>
    ''' Returns True only after the final per-booth transaction commits. Every lookup miss,
    ''' exception, or case where all booths are already checked in returns False. PaymentAmount
    ''' decides between a Payments row and an on-account debit, and DeviceId is stored as the PC
    ''' name on the receipt and on each check-in row.
    ''' </summary>
    Public Shared Function Coliseum_CheckInVendor_Weekly(VendorId As Integer, DeviceId As String, PaymentAmount As Double, _
                                                         UserId As Integer, VendorName As String) As Boolean
        ' One connection object is shared by all four phases. Each phase opens it again, and each
        ' Finally block closes it.
        Dim connection As New SqlConnection(_connStr)

        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter

        ' Starts False, and only the final successful commit sets it True. Each GoTo ExitTrans
        ' therefore reports failure.
        Dim TransStatus As Boolean = False
        ' Set to True before the booth loop and cleared when any booth is missing from today's
        ' check-in list. When it stays True, nothing is written.
        Dim AllBoothsRented As Boolean

        Dim SelectQuery As New System.Text.StringBuilder
        '    'temp table to hold Rentals
        Dim ds As New DataSet
        Dim dsReceipts As New DataSet

        Dim i As Integer

        Dim BoothCount As Integer = 0
        ' These are parallel arrays indexed by the booth's position in the first query's result.
        ' They start with one element and are resized once the booth count is known.
        Dim BoothRented(1) As String
        Dim RentalTypeInitials(1) As String
        Dim BoothType(1) As String
        ' Holds only the rental type of the last booth read. It is written to the single account
        ' receipt as its rental type.
        Dim ReservedRentalType As Integer = 0
        Dim Category() As Integer
        Dim ProductId() As Integer
        Dim NoOfCardPass() As Integer
        Dim RentalCharges(1) As Double
        Dim BatchLog(1) As Integer
        Dim BookingLog() As Integer
        Dim WeeklyRentalId() As Integer
        'temp table declaration ends

        AllBoothsRented = True

        ' RentalCharge accumulates the sum of the per-booth charges. It is compared with the
        ' amount paid and, when nothing is paid, subtracted from the vendor account.
        Dim RentalCharge As Double = 0
        Dim OtherCharge As Double = 0
        Dim AmountPaid As Double = PaymentAmount
        ' The recovery amount stored on the receipt is the same value as the payment passed in.
        Dim RecoveryAmount As Double = AmountPaid
        Dim IsOpen As Boolean = True

        Dim RentalDate As Date

        Dim RentalMonth As String
        Dim RentalDay As String

        Dim AccountReceiptId As Integer = 0
        Dim SystemTime As String

        Dim TodayString As String

        Dim MonthName As String
        Dim DayName As String

        Dim OrgReceiptId(1) As Integer

        Dim Discount As Double = 0
        Dim ReservedRentalTypes(1) As Integer

        ' These hold the current culture's abbreviations of today's month and weekday. Together
        ' they form part of the charge column name, so a Monday in January under an English
        ' culture gives "JanMon".
        MonthName = DateAndTime.Today.ToString("MMM")
        DayName = DateAndTime.Today.ToString("ddd")

        ' This 12-hour string with an AM/PM marker is both stored on the receipt and used to find
        ' the receipt again. For example, 14:05:09 becomes "02:05:09 PM".
        SystemTime = DateAndTime.TimeOfDay.ToString("hh:mm:ss tt")
        RentalDate = Date.Today
        ' RentalDay holds the year, not the day. The month is left-padded to two digits, so month
        ' 7 becomes "07".
        RentalDay = CType(Date.Today.Year, String)
        RentalMonth = CType(DateAndTime.Today.Month, String)
        If RentalMonth.Length = 1 Then
            RentalMonth = "0" + RentalMonth
        End If

        TodayString = RentalDay & RentalMonth

        ' The check-in list is fetched before the connection is opened. Each booth is later tested
        ' against it.
        Dim AlreadyCheckedIN As String = CheckIfAlreadyCheckedIN(VendorId)


        connection.Open()
        cmd.Connection = connection
        Try

            SelectQuery.Clear()
            ' Picks today's weekly (type 3) booth rows for the vendor that are current (deletion
            ' log 0) and not marked absent or on vacation. They are ordered by booth number, and
            ' that order fixes the array index of each booth.
            SelectQuery.Append(" SELECT ")
            SelectQuery.Append(" brd_txt_BoothNumber, brd_num_RentalType, brd_txt_BoothType ")
            SelectQuery.Append(" FROM BoothRentaldates ")
            SelectQuery.Append(" WHERE brd_num_VendorId = @VendorId ")
            SelectQuery.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            SelectQuery.Append(" AND brd_num_DeletionLog = 0 ")
            SelectQuery.Append(" AND brd_bln_Absentee = 0 ")
            SelectQuery.Append(" AND brd_bln_Vacation = 0 ")
            SelectQuery.Append(" AND brd_num_RentalType = 3 ")
            SelectQuery.Append(" ORDER BY brd_txt_BoothNumber ")

            cmd.CommandText = SelectQuery.ToString
            cmd.CommandType = CommandType.Text
            cmd.Parameters.AddWithValue("@VendorId", VendorId)

            dsReceipts = New DataSet
            dsReceipts.Clear()
            da.SelectCommand = cmd
            da.Fill(dsReceipts)
            cmd.Parameters.Clear()
            ' A vendor with no such booth today gets False, and no write is made.
            If dsReceipts.Tables(0).Rows.Count > 0 Then

                BoothCount = dsReceipts.Tables(0).Rows.Count
                ' ReDim takes an upper bound, so each array gets BoothCount + 1 slots. Only
                ' indexes 0 to BoothCount - 1 are filled and used.
                ReDim BoothRented(BoothCount)
                ReDim RentalTypeInitials(BoothCount)
                ReDim BoothType(BoothCount)
                ReDim Category(BoothCount)
                ReDim WeeklyRentalId(BoothCount)
                ReDim ProductId(BoothCount)
                ReDim BookingLog(BoothCount)
                ReDim NoOfCardPass(BoothCount)
                ReDim RentalCharges(BoothCount)
                ReDim BatchLog(BoothCount)
                ReDim OrgReceiptId(BoothCount)
                ReDim ReservedRentalTypes(BoothCount)

                ' For each booth, three lookups must each return a row. If any one misses, the
                ' method jumps out before any write with False.
                For i = 0 To BoothCount - 1
                    BoothRented(i) = dsReceipts.Tables(0).Rows(i).Item(0).ToString()
                    ' The first query keeps only rental type 3, so both the scalar and the
                    ' per-booth entry hold 3 here. The text of the same column is also passed on
                    ' to get the initials later written to VendorCheckIN.
                    ReservedRentalType = Convert.ToInt32(dsReceipts.Tables(0).Rows(i).Item(1).ToString())
                    ReservedRentalTypes(i) = Convert.ToInt32(dsReceipts.Tables(0).Rows(i).Item(1).ToString())
                    RentalTypeInitials(i) = ClsTransactions.GetRentalTypeInitials(dsReceipts.Tables(0).Rows(i).Item(1).ToString())
                    BoothType(i) = dsReceipts.Tables(0).Rows(i).Item(2).ToString()

                    SelectQuery.Clear()
                    ' Finds the vendor's reservation for this booth today that is reserved-only,
                    ' not yet rented and not deleted. Its product, booking, category, card pass
                    ' count, row id and receipt id are carried into the rented copy.
                    SelectQuery.Append(" SELECT wrn_num_ProductId, ")
                    SelectQuery.Append(" wrn_num_BookingLog, wrn_num_Category, wrn_num_NoofCardPass, wrn_seq_WeeklyRentalId, wrn_num_AccountReceiptId ")
                    SelectQuery.Append(" FROM WeeklyRentals ")
                    SelectQuery.Append(" WHERE wrn_num_vendorID = @VendorId ")
                    SelectQuery.Append(" AND CONVERT(VARCHAR(12), wrn_dtm_RentalWeekday, 101) = CONVERT(VARCHAR(12), @CurrentDate , 101) ")
                    SelectQuery.Append(" AND wrn_txt_BoothNumber = @BoothNumber ")
                    SelectQuery.Append(" AND wrn_bln_ReservedOnly= 'true' ")
                    SelectQuery.Append(" AND wrn_bln_rented = 'false' AND wrn_num_deletionlog = 0 ORDER BY wrn_seq_WeeklyRentalID  ")

                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@CurrentDate", RentalDate)
                    cmd.Parameters.AddWithValue("@BoothNumber", BoothRented(i))
                    ds = New DataSet
                    ds.Clear()
                    da.SelectCommand = cmd
                    da.Fill(ds)
                    cmd.Parameters.Clear()
                    ' When several reservations match, the one with the lowest WeeklyRentalId is
                    ' used, because the query orders by that id.
                    If ds.Tables(0).Rows.Count > 0 Then
                        ProductId(i) = Convert.ToInt32(ds.Tables(0).Rows(0).Item(0).ToString())
                        BookingLog(i) = Convert.ToInt32(ds.Tables(0).Rows(0).Item(1).ToString())
                        Category(i) = Convert.ToInt32(ds.Tables(0).Rows(0).Item(2).ToString())
                        NoOfCardPass(i) = Convert.ToInt32(ds.Tables(0).Rows(0).Item(3).ToString())
                        WeeklyRentalId(i) = Convert.ToInt32(ds.Tables(0).Rows(0).Item(4).ToString())
                        OrgReceiptId(i) = Convert.ToInt32(ds.Tables(0).Rows(0).Item(5).ToString())
                    Else
                        TransStatus = False
                        GoTo ExitTrans
                    End If

                    SelectQuery.Clear()
                    ' The charge column is chosen by the month and weekday names built above. For
                    ' a Monday in January it reads wrc_cur_JanMonCharge for the booth's type. Only
                    ' the first matching row is used.
                    SelectQuery.Append(" SELECT wrc_cur_" & MonthName & DayName & "Charge FROM WeeklyRentalCharges WHERE wrc_txt_BoothType = @BoothType ")

                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@BoothType", BoothType(i))
                    ds = New DataSet
                    ds.Clear()
                    da.SelectCommand = cmd
                    da.Fill(ds)
                    cmd.Parameters.Clear()

                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Each booth's charge is kept for its own rows, and it is also added to
                        ' the running total for the receipt. For example, booths at 20 and 15 give
                        ' a total of 35.
                        RentalCharges(i) = Convert.ToDouble(ds.Tables(0).Rows(0).Item(0).ToString())
                        RentalCharge = RentalCharge + RentalCharges(i)
                    Else
                        TransStatus = False
                        GoTo ExitTrans
                    End If

                    SelectQuery.Clear()
                    ' Takes the highest deletion log recorded for this booth number across all
                    ' vendors and dates. The current row is later moved to that value plus one.
                    SelectQuery.Append(" SELECT MAX(brd_num_DeletionLog) FROM Boothrentaldates ")
                    SelectQuery.Append(" WHERE brd_txt_BoothNumber = @BoothNumber ")

                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@BoothNumber", BoothRented(i))
                    ds = New DataSet
                    ds.Clear()
                    da.SelectCommand = cmd
                    da.Fill(ds)
                    cmd.Parameters.Clear()
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' A NULL or non-numeric value makes Convert.ToInt32 throw. The Catch then
                        ' returns False.
                        BatchLog(i) = Convert.ToInt32(ds.Tables(0).Rows(0).Item(0).ToString())
                    Else
                        TransStatus = False
                        GoTo ExitTrans
                    End If


                    ' A booth missing from today's check-in list means the vendor is to be checked in.
                    If Not CompareboothswithCheckedinbooths(AlreadyCheckedIN, BoothRented(i)) Then
                        AllBoothsRented = False
                    End If

                Next

            Else
                TransStatus = False
                GoTo ExitTrans

            End If

        Catch ex As Exception

            ' Any exception in the read phase ends with False. The Finally still closes the
            ' connection before the jump completes.
            TransStatus = False
            GoTo ExitTrans

        Finally
            connection.Close()
        End Try

        ' This point is reached only after every booth's lookups succeeded. The transaction is
        ' started before the branch, so the else branch has to roll it back.
        connection.Open()

        'MSSqlTransaction begins
        Dim _tran As SqlTransaction = connection.BeginTransaction()
        cmd.Connection = connection
        cmd.Transaction = _tran

        ' A booth counts as checked in when its number is one of the items in AlreadyCheckedIN.
        ' Only when every booth is already in it is nothing written.
        If Not AllBoothsRented Then
            Try
                ' The receipt is closed only when the payment exactly equals the summed charge.
                ' With charges of 20 and 15, paying 35 closes it, while paying 0 or 30 leaves it
                ' open.
                If AmountPaid = RentalCharge Then
                    IsOpen = False
                Else
                    IsOpen = True
                End If

                'Stored the values inside Account Receipts Table 
                SelectQuery.Clear()
                ' The receipt is inserted and committed in a transaction of its own, so its id can
                ' be read back on a fresh connection. A later failure has to delete it explicitly.
                SelectQuery.Append(" INSERT INTO AccountReceipts ")
                SelectQuery.Append(" (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, arc_cur_RentalChg, ")
                SelectQuery.Append(" arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, ")
                SelectQuery.Append(" arc_num_UserId, arc_cur_RecoveryAmount, arc_num_RentalType, ")
                SelectQuery.Append(" arc_dtm_SystemDate, arc_bln_ReservedOnly, arc_txt_PCName, ")
                SelectQuery.Append(" arc_dtm_SystemTime) ")
                SelectQuery.Append(" VALUES ")
                SelectQuery.Append(" (@VendorId, @VendorName, @BillDate, @RentalCharge, ")
                SelectQuery.Append(" @OtherCharge, @PaidAmount, @IsOpen, ")
                SelectQuery.Append(" @UserId, @RecoveryAmount, @RentalType, ")
                SelectQuery.Append(" @SystemDate, @ReserverdOnly, @PCName, ")
                SelectQuery.Append(" @SystemTime) ")

                cmd.CommandText = SelectQuery.ToString
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@VendorId", VendorId)
                cmd.Parameters.AddWithValue("@VendorName", VendorName)
                cmd.Parameters.AddWithValue("@BillDate", RentalDate)
                cmd.Parameters.AddWithValue("@RentalCharge", RentalCharge)
                cmd.Parameters.AddWithValue("@OtherCharge", OtherCharge)
                cmd.Parameters.AddWithValue("@PaidAmount", AmountPaid)
                cmd.Parameters.AddWithValue("@IsOpen", IsOpen)
                cmd.Parameters.AddWithValue("@UserId", UserId)
                cmd.Parameters.AddWithValue("@RecoveryAmount", RecoveryAmount)
                ' ReservedRentalType comes from the last booth in the loop. Under the type 3
                ' filter, this is always 3.
                cmd.Parameters.AddWithValue("@RentalType", ReservedRentalType)
                cmd.Parameters.AddWithValue("@SystemDate", RentalDate)
                cmd.Parameters.AddWithValue("@ReserverdOnly", False)
                cmd.Parameters.AddWithValue("@PCName", DeviceId)
                cmd.Parameters.AddWithValue("@SystemTime", SystemTime)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                'save the changes to database 
                _tran.Commit()


            Catch ex As Exception
                'we have a problem... you can show a message or do other stuff here 
                _tran.Rollback()
                TransStatus = False
                GoTo ExitTrans
            Finally
                connection.Close()
            End Try

            ' This runs on a new connection with no transaction attached, after the receipt
            ' commit.
            connection.Open()
            cmd.Connection = connection

            Try
                'selecting serial id of recently inserted row
                SelectQuery.Clear()
                ' The new receipt is found again by vendor, date and the SystemTime string, which
                ' has one-second resolution. SystemTime must stay the same value that was
                ' inserted, and the first matching row is taken.
                SelectQuery.Append(" SELECT arc_seq_AccountReceiptId ")
                SelectQuery.Append(" FROM AccountReceipts ")
                ' Date, time string and vendor together identify the receipt just inserted. The
                ' same RentalDate and SystemTime values used in the insert are passed here.
                SelectQuery.Append(" WHERE CONVERT(VARCHAR(12), arc_dtm_SystemDate, 101) = CONVERT(VARCHAR(12), @SystemDate, 101) ")
                SelectQuery.Append(" AND arc_dtm_SystemTime = @SystemTime ")
                SelectQuery.Append(" AND arc_num_VendorId = @VendorId ")


                cmd.CommandText = SelectQuery.ToString
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@SystemDate", RentalDate)
                cmd.Parameters.AddWithValue("@SystemTime", SystemTime)
                cmd.Parameters.AddWithValue("@VendorId", VendorId)

                ds = New DataSet
                ds.Clear()
                da.SelectCommand = cmd
                da.Fill(ds)
                cmd.Parameters.Clear()
                ' If no row matches, the method returns False while the committed receipt is left
                ' in place.
                If ds.Tables(0).Rows.Count > 0 Then
                    'Setting SerialId of the Current Transaction 
                    AccountReceiptId = Convert.ToInt32(ds.Tables(0).Rows(0).Item(0).ToString())
                Else
                    ' Setting the result and jumping here bypasses the third phase entirely.
                    TransStatus = False
                    GoTo ExitTrans
                End If

            Catch ex As Exception
                'we have a problem... you can show a message or do other stuff here 
                TransStatus = False
                GoTo ExitTrans
            Finally
                connection.Close()
            End Try

            connection.Open()
            ' All per-booth writes and the final payment or account update share this one
            ' transaction. Either they all commit together or they are all rolled back.
            _tran = connection.BeginTransaction()
            cmd.Connection = connection
            cmd.Transaction = _tran
            Try
                ' Every booth found in the read phase is processed here, including booths that
                ' already appear in today's check-in list.
                For i = 0 To BoothCount - 1

                    'Updating the Deletion Log of parent package entry to 1  
                    SelectQuery.Clear()
                    ' Marks the reservation row found earlier as deleted, so the same reservation
                    ' cannot match the reserved-only lookup again.
                    SelectQuery.Append(" UPDATE WeeklyRentals SET wrn_num_DeletionLog = 1 WHERE wrn_seq_WeeklyRentalId = @WeeklyRentalId ")


                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@WeeklyRentalId", WeeklyRentalId(i))

                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    SelectQuery.Clear()
                    ' Adds the rented copy of the reservation, linked to the new receipt. It is
                    ' flagged as rented and reserved, with a booking log of 1 and zero sales
                    ' taxes.
                    SelectQuery.Append(" INSERT INTO WeeklyRentals ")
                    SelectQuery.Append(" (wrn_txt_BoothType, wrn_txt_BoothNumber, wrn_num_NoOfCardPass, wrn_num_vendorID, ")
                    SelectQuery.Append(" wrn_dtm_RentalWeekday, wrn_num_ProductID, wrn_bln_BoothReserved, wrn_num_AccountReceiptID, ")
                    SelectQuery.Append(" wrn_num_Deletionlog, wrn_num_BookingLog, wrn_cur_RentalCharges, wrn_cur_SalesTax, ")
                    SelectQuery.Append(" wrn_cur_secLevelTax, wrn_bln_DoNotRenew, wrn_num_Category, wrn_bln_rented, ")
                    SelectQuery.Append(" wrn_num_OriginalReceiptID,wrn_bln_Absentee) ")
                    SelectQuery.Append(" VALUES ")
                    SelectQuery.Append(" (@BoothType, @BoothNumber, @NoOfCardPass, @VendorId, ")
                    SelectQuery.Append(" @RentalWeekDay, @ProductId, @BoothReserved, @AccountReceiptId, ")
                    SelectQuery.Append(" @DeletionLog, @BookingLog, @RentalCharges, @SalesTax, ")
                    SelectQuery.Append(" @SecSalesTax, @DoNotRenew, @Category, @RentedFlag, ")
                    SelectQuery.Append(" @OrgReceiptId, @AbsenteeFlag) ")

                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@BoothType", BoothType(i))
                    cmd.Parameters.AddWithValue("@BoothNumber", BoothRented(i))
                    cmd.Parameters.AddWithValue("@NoOfCardPass", NoOfCardPass(i))
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@RentalWeekDay", RentalDate)
                    cmd.Parameters.AddWithValue("@ProductId", ProductId(i))
                    cmd.Parameters.AddWithValue("@BoothReserved", True)
                    cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId)
                    cmd.Parameters.AddWithValue("@DeletionLog", 0)
                    cmd.Parameters.AddWithValue("@BookingLog", 1)
                    cmd.Parameters.AddWithValue("@RentalCharges", RentalCharges(i))
                    cmd.Parameters.AddWithValue("@SalesTax", Discount)
                    cmd.Parameters.AddWithValue("@SecSalesTax", Discount)
                    cmd.Parameters.AddWithValue("@DoNotRenew", False)
                    cmd.Parameters.AddWithValue("@Category", Category(i))
                    cmd.Parameters.AddWithValue("@RentedFlag", True)
                    ' Keeps the reservation's own receipt id alongside the new receipt id, which
                    ' links the rental back to the original booking.
                    cmd.Parameters.AddWithValue("@OrgReceiptId", OrgReceiptId(i))
                    cmd.Parameters.AddWithValue("@AbsenteeFlag", False)

                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()


                    SelectQuery.Clear()
                    ' Moves today's current booth-date row out of the deletion-log-0 set by giving
                    ' it the booth's maximum log plus one. For example, a maximum of 4 becomes 5.
                    SelectQuery.Append(" UPDATE Boothrentaldates ")
                    SelectQuery.Append(" SET brd_num_DeletionLog = @DeletionLog ")
                    SelectQuery.Append(" WHERE CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, @RentalDate, 101) ")
                    SelectQuery.Append(" AND brd_num_DeletionLog = 0 ")
                    SelectQuery.Append(" AND brd_num_VendorID = @VendorId ")
                    SelectQuery.Append(" AND brd_num_RentalType = @RentalType ")
                    SelectQuery.Append(" AND brd_txt_BoothNumber = @BoothNumber ")

                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    ' BatchLog + 1 is larger than every deletion log already recorded for the
                    ' booth, so it starts a new batch number.
                    cmd.Parameters.AddWithValue("@DeletionLog", (BatchLog(i) + 1))
                    cmd.Parameters.AddWithValue("@RentalDate", RentalDate)
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@RentalType", ReservedRentalTypes(i))
                    cmd.Parameters.AddWithValue("@BoothNumber", BoothRented(i))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    SelectQuery.Clear()
                    ' Inserts the replacement booth-date row as current (deletion log 0), carrying
                    ' the new receipt id and the booth's charge.
                    SelectQuery.Append(" INSERT INTO BoothRentalDates ")
                    SelectQuery.Append(" (brd_num_AccountReceiptId, brd_num_Category, brd_dtm_RentalDate, brd_txt_BoothNumber, ")
                    SelectQuery.Append(" brd_num_DeletionLog, brd_num_VendorId, brd_num_ProductId, brd_num_RentalType, ")
                    SelectQuery.Append(" brd_txt_BoothType, brd_cur_RentalCharges, brd_dtm_RentalStartDate, brd_bln_BoothReserved) ")
                    SelectQuery.Append(" VALUES ")
                    SelectQuery.Append(" (@AccountReceiptId, @Category, @RentalDate, @BoothNumber, ")
                    SelectQuery.Append(" @DeletionLog, @VendorId, @ProductId, @RentalType, ")
                    SelectQuery.Append(" @BoothType, @RentalCharges, @RentalStartDate, @ReservedFlag) ")

                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId)
                    cmd.Parameters.AddWithValue("@Category", Category(i))
                    cmd.Parameters.AddWithValue("@RentalDate", RentalDate)
                    cmd.Parameters.AddWithValue("@BoothNumber", BoothRented(i))
                    cmd.Parameters.AddWithValue("@DeletionLog", 0)
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@ProductId", ProductId(i))
                    cmd.Parameters.AddWithValue("@RentalType", ReservedRentalTypes(i))
                    cmd.Parameters.AddWithValue("@BoothType", BoothType(i))
                    cmd.Parameters.AddWithValue("@RentalCharges", RentalCharges(i))
                    cmd.Parameters.AddWithValue("@RentalStartDate", RentalDate)
                    cmd.Parameters.AddWithValue("@ReservedFlag", True)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()


                    SelectQuery.Clear()
                    ' Looks for today's weekly booth payment-by-date row under this receipt with
                    ' the same booth type and daily rent. This runs in the same transaction, so
                    ' rows inserted for earlier booths in this loop are visible.
                    SelectQuery.Append(" SELECT * FROM PaymentbyServiceDate ")
                    SelectQuery.Append(" WHERE psd_num_AccountReceiptId = @AccountReceiptId ")
                    SelectQuery.Append(" AND psd_num_VendorID = @VendorId AND psd_txt_BoothType = @BoothType ")
                    SelectQuery.Append(" AND psd_txt_RentalType = 'W' AND psd_txt_Type = 'B' ")
                    SelectQuery.Append(" AND psd_cur_DailyRent = @Amount ")
                    SelectQuery.Append(" AND CONVERT(DATE, psd_dtm_MarketDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId)
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@BoothType", BoothType(i))
                    cmd.Parameters.AddWithValue("@Amount", RentalCharges(i))
                    ds = New DataSet
                    ds.Clear()
                    da.SelectCommand = cmd
                    da.Fill(ds)
                    cmd.Parameters.Clear()

                    ' Booths sharing a type and daily rent are merged into one row. Two such
                    ' booths at 20 each give one row with 40 paid and 2 spaces, while differing
                    ' rents give separate rows.
                    If ds.Tables(0).Rows.Count > 0 Then
                        SelectQuery.Clear()
                        SelectQuery.Append(" UPDATE PaymentbyServiceDate ")
                        SelectQuery.Append(" SET psd_cur_AmountPaid = psd_cur_AmountPaid + @RentalCharge, ")
                        SelectQuery.Append(" psd_num_NoOfSpaces = psd_num_NoOfSpaces + 1 ")
                        SelectQuery.Append(" WHERE psd_num_AccountReceiptId = @AccountReceiptId ")
                        SelectQuery.Append(" AND psd_num_VendorID = @VendorId AND psd_txt_BoothType = @BoothType ")
                        SelectQuery.Append(" AND psd_txt_RentalType = 'W' AND psd_txt_Type = 'B' ")
                        SelectQuery.Append(" AND psd_cur_DailyRent = @Amount ")
                        SelectQuery.Append(" AND CONVERT(DATE, psd_dtm_MarketDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
                        cmd.Parameters.AddWithValue("@RentalCharge", RentalCharges(i))
                        cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId)
                        cmd.Parameters.AddWithValue("@VendorId", VendorId)
                        cmd.Parameters.AddWithValue("@BoothType", BoothType(i))
                        cmd.Parameters.AddWithValue("@Amount", RentalCharges(i))

                    Else
                        ' The first booth of a type and rent gets a new row with one space. Mode
                        ' of payment 1 is written, together with today's date as paid, system and
                        ' market date.
                        SelectQuery.Clear()
                        SelectQuery.Append(" INSERT INTO PaymentbyServiceDate ")
                        SelectQuery.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                        SelectQuery.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                        SelectQuery.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                        SelectQuery.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")
                        SelectQuery.Append(" VALUES ")
                        SelectQuery.Append(" (@AccountReceiptId, @VendorId, @BoothType, @RentalType, ")
                        SelectQuery.Append(" @Type, @ModeOfPayment, @AmountPaid, @DatePaid, ")
                        SelectQuery.Append(" @SystemDate, @MarketDate, @NoOfSpaces, @DailyRent, ")
                        SelectQuery.Append(" @Category, @Discount, @AdvancePayFlag) ")
                        cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId)
                        cmd.Parameters.AddWithValue("@VendorId", VendorId)
                        cmd.Parameters.AddWithValue("@BoothType", BoothType(i))
                        cmd.Parameters.AddWithValue("@RentalType", "W")
                        cmd.Parameters.AddWithValue("@Type", "B")
                        cmd.Parameters.AddWithValue("@ModeOfPayment", 1)
                        cmd.Parameters.AddWithValue("@AmountPaid", RentalCharges(i))
                        cmd.Parameters.AddWithValue("@DatePaid", RentalDate)
                        cmd.Parameters.AddWithValue("@SystemDate", RentalDate)
                        cmd.Parameters.AddWithValue("@MarketDate", RentalDate)
                        cmd.Parameters.AddWithValue("@NoOfSpaces", 1)
                        cmd.Parameters.AddWithValue("@DailyRent", RentalCharges(i))
                        cmd.Parameters.AddWithValue("@Category", Category(i))
                        cmd.Parameters.AddWithValue("@Discount", Discount)
                        cmd.Parameters.AddWithValue("@AdvancePayFlag", False)

                    End If


                    ' Both branches only set the SQL and its parameters, and this one call
                    ' executes whichever branch was chosen.
                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()


                    SelectQuery.Clear()
                    ' Records one check-in row per booth, with the rental type initials and the
                    ' device id passed in.
                    SelectQuery.Append(" INSERT INTO VendorCheckIN ")
                    SelectQuery.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    SelectQuery.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                    SelectQuery.Append(" VALUES ")
                    SelectQuery.Append(" (@VendorId, @CheckInDate, ")
                    SelectQuery.Append(" @BoothNumber, @RentalTypeInitial, @PCName) ")


                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@CheckInDate", RentalDate)
                    cmd.Parameters.AddWithValue("@BoothNumber", BoothRented(i))
                    cmd.Parameters.AddWithValue("@RentalTypeInitial", RentalTypeInitials(i))
                    cmd.Parameters.AddWithValue("@PCName", DeviceId)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next

                ' With no payment, the negated total charge is added to the account value. A total
                ' of 35 lowers it by 35.
                If PaymentAmount = 0 Then
                    'updating sellers account 
                    SelectQuery.Clear()
                    SelectQuery.Append(" UPDATE Vendors ")
                    SelectQuery.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative ")
                    SelectQuery.Append(" WHERE ven_seq_VendorID = @VendorId ")

                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text

                    cmd.Parameters.AddWithValue("@RentalChargeNegative", RentalCharge * -1)
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)

                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                ElseIf PaymentAmount <> 0 Then
                    'inserting into payments 
                    SelectQuery.Clear()
                    ' A nonzero payment is stored once against the receipt for its full amount,
                    ' with category 0 and mode 1. It is not split per booth.
                    SelectQuery.Append(" INSERT INTO Payments ")
                    SelectQuery.Append(" (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                    SelectQuery.Append(" pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment) ")
                    SelectQuery.Append(" VALUES ")
                    SelectQuery.Append(" (@AccountReceiptId, @AmountPaid, @DatePaid, ")
                    SelectQuery.Append(" @SystemDate, @Category, @ModeOfPayment) ")

                    cmd.CommandText = SelectQuery.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId)
                    cmd.Parameters.AddWithValue("@AmountPaid", PaymentAmount)
                    cmd.Parameters.AddWithValue("@DatePaid", RentalDate)
                    cmd.Parameters.AddWithValue("@SystemDate", RentalDate)
                    cmd.Parameters.AddWithValue("@Category", 0)
                    cmd.Parameters.AddWithValue("@ModeOfPayment", 1)


                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                End If

                ' This is the only point where the method reports success.
                _tran.Commit()
                TransStatus = True

            Catch ex As Exception
                'we have a problem... you can show a message or do other stuff here 
                _tran.Rollback()
                connection.Close()
                connection.Open()
                cmd.Connection = connection
                _tran = connection.BeginTransaction()
                cmd.Transaction = _tran
                cmd.Parameters.Clear()

                SelectQuery.Clear()
                SelectQuery.Append(" DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ")
                cmd.CommandText = SelectQuery.ToString
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                _tran.Commit()

                TransStatus = False
            Finally
                connection.Close()
            End Try
        Else
            ' When every booth is already in today's check-in list, the empty transaction is
            ' rolled back. The result stays False.
            _tran.Rollback()
            connection.Close()
        End If
' Every failure jump lands on this label. The Finally blocks have already closed the connection by
' the time control arrives here.
ExitTrans:
        Return TransStatus

    End Function

#End Region

End Class
