' Checks the vendor booked on a booth today in to that booth, and records the charges and payment
' that go with the check-in. A single shared function does this in phases on one connection and
' one command. First it reads today's booking to get the vendor and rental type, then loads either
' the weekly charge or the monthly daily entry fee. Unless the vendor is already checked in to
' that booth, a non-daily vendor then gets a receipt, committed in its own transaction and read
' back by vendor, day and time. A second transaction writes the rental, payment, balance and
' check-in rows. A failure there rolls back and deletes that receipt.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports System.Web
Imports System.Net.Mail
Partial Public Class clsCheckIn

    ''' <summary>
    ''' Returns True only when the final transaction commits; every early exit, failed lookup,
    ''' duplicate check-in and rolled-back write returns False. BoothNumber keys every lookup.
    ''' DeviceId is stored as the PC name on the receipt and check-in rows. UserId goes only onto
    ''' the receipt.
    ''' </summary>
    Public Shared Function Coliseum_CheckInBooth(ByVal BoothNumber As String, ByVal DeviceId As String, ByVal PaymentAmount As String, _
                                                 ByVal UserId As String) As Boolean

        ' A missing "ConnectionString" entry makes the indexer return Nothing, so ToString throws
        ' before any work starts.
        Dim sConString As String = ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
        ' One connection serves every phase. It is opened and closed around each block, and each
        ' Finally closes it, so a GoTo Done from inside a Try still leaves it closed.
        Dim oDbConnection As New SqlConnection(sConString)
        ' The single command is reused for every statement. Its parameter list is cleared after
        ' each use because later statements add names such as @BoothNumber and @VendorId again,
        ' and a leftover parameter of the same name would clash.
        Dim oDbCommand As New SqlCommand
        Dim sSql As String
        Dim oDbAdapter As SqlDataAdapter
        ' Becomes the receipt's IsOpen flag; it is set just before the receipt insert.
        Dim lError As Boolean
        ' Set only in the monthly branch, so weekly receipts carry 0 as the other charge.
        Dim nDailyEntryFee As Double
        ' Set only in the weekly branch, so monthly receipts carry 0 as the rental charge and the
        ' zero-payment balance update leaves their balance unchanged.
        Dim nRentalCharge As Double
        Dim nPaidAmount As Double
        Dim nDueAmount As Double
        Dim nSalesTax As Double
        Dim oDSet As New DataSet
        Dim dtCurrentDate As DateTime
        Dim sYear As String
        Dim sMonth As String
        Dim sMarketDate As String
        Dim dtMarketDate As DateTime
        Dim sSystemTime As String
        Dim sDayWeek As String
        Dim sMonthYear As String
        ' Id of the receipt read back after its insert. It stays 0 for daily vendors, who get no
        ' receipt.
        Dim nReceiptID As Integer
        Dim sError As String
        Dim nVendorID As Integer
        Dim nOriginalReceiptID As Integer
        Dim nBookingLog As Integer
        Dim nCategory As Integer
        Dim nNoOfCardPass As Integer
        Dim nWeeklyRentalID As Integer
        ' Highest deletion log for the booth, read in the weekly branch and raised by one when
        ' today's booking row is retired.
        Dim nDeletionLog As Integer
        Dim nCategoryId As Integer
        Dim nOtherCategoryId As Integer
        Dim nOtherChargeType As Integer
        Dim sCheckIn As String
        Dim sPayCheckIn As String
        Dim sRentalType As String
        Dim sBoothType As String
        Dim sRentalTypeInit As String
        Dim sPayMode As String
        Dim sMonthNum As String
        Dim sYearNum As String
        ' bTran is the return value and turns True only after the last commit.
        Dim bTran, bRet As Boolean
        Dim oTran As SqlTransaction
        Dim sVendor As String
        Dim sVendorId As String
        Dim sVendorNumber As String
        Dim sVendorName As String
        Dim sPaymentType As String
        Dim sPaymentBoothType As String
        Dim nPaymentAmount As Double
        Dim nDailyRent As Double
        Dim nPaymentCategory As Integer

        ' The parse sits outside any Try, so empty or non-numeric text throws FormatException to
        ' the caller, and Nothing throws NullReferenceException.
        nPaidAmount = Convert.ToDouble(PaymentAmount.ToString)
        sError = String.Empty
        bRet = False

        sVendorId = String.Empty
        sVendorNumber = String.Empty
        sRentalType = String.Empty
        sRentalTypeInit = String.Empty
        nCategoryId = 0
        nOtherChargeType = 0
        nCategory = 0
        nOtherCategoryId = 0
        nNoOfCardPass = 0
        nBookingLog = 0
        nWeeklyRentalID = 0
        nOriginalReceiptID = 0
        bTran = False
        ' The recovery amount written on the receipt is this copy of the paid amount; nothing
        ' below changes it.
        nDueAmount = nPaidAmount
        sPayMode = String.Empty
        sBoothType = String.Empty
        ' Twelve-hour time to the second, with AM/PM. It is stored on the receipt and then used,
        ' with the vendor and day, to find that receipt again, so two check-ins for one vendor
        ' within the same second match the same rows.
        sSystemTime = TimeOfDay.ToString("hh:mm:ss tt")
        dtCurrentDate = Date.Today
        ' The month and weekday abbreviations, for example "Mar" and "Mon", are joined into a
        ' charge column name such as wrc_cur_MarMonCharge. They follow the current culture, so the
        ' column name built depends on it.
        sMonth = Today.ToString("MMM")
        sDayWeek = Today.ToString("ddd")
        nRentalCharge = 0.0
        nSalesTax = 0.0
        nDailyEntryFee = 0.0
        nReceiptID = 0
        nDeletionLog = 0
        nOtherChargeType = 0
        nOtherCategoryId = 0
        nCategory = 0
        nOtherChargeType = 0


        sYear = Date.Today.Year
        sMonthNum = Today.Month
        sYearNum = Today.Year
        ' Month numbers below 10 get a leading zero. Month 3 yields "03", and sMonthYear becomes
        ' the four-digit year followed by "03", the year-month text stored for monthly vendors.
        If sMonthNum.Length = 1 Then
            sMonthNum = "0" & sMonthNum
        End If
        sMonthYear = sYear & sMonthNum

        ' Weekday counts from Sunday as 1 through Saturday as 7. A market-day result that converts
        ' to zero or less ends the call with False before any connection opens. A result that
        ' cannot convert to Double throws to the caller.
        If CDbl(clsGeneral.ValidateMarketDay(Weekday(Now, FirstDayOfWeek.Sunday))) <= 0 Then
            Return False
        End If

        ' Opened outside the Try, so a connection failure throws to the caller rather than
        ' returning False.
        oDbConnection.Open()
        oDbCommand.Connection = oDbConnection
        Try
            '********************************************************************************************************
            '*************************** Getting the Vendor Id and Rentaltype for that Booth
            '********************************************************************************************************

            sSql = String.Empty
            oDSet = New DataSet
            oDbAdapter = New SqlDataAdapter
            oDbCommand.CommandText = sSql
            oDbCommand.CommandType = CommandType.Text
            Dim scolBooth As New Collection

            scolBooth.Clear()
            ' Today's booking for the booth supplies the vendor and the rental type. Dates are
            ' compared as mm/dd/yyyy text (style 101) against the database server's clock, not the
            ' application's. With no ORDER BY, if several rows match, whichever row the server
            ' returns first is used.
            sSql = " SELECT brd_num_VendorId, brd_num_RentalType "
            sSql += " FROM BoothRentaldates "
            sSql += " WHERE brd_txt_BoothNumber = @BoothNumber "
            sSql += " AND CONVERT(VARCHAR(12), brd_dtm_RentalDate, 101)  = CONVERT(VARCHAR(12), GETDATE(), 101) "

            oDbCommand.CommandText = sSql
            oDbCommand.CommandType = CommandType.Text
            oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

            oDSet = New DataSet
            oDSet.Clear()
            oDbAdapter.SelectCommand = oDbCommand
            oDbAdapter.Fill(oDSet)
            oDbCommand.Parameters.Clear()

            ' No booking today means no check-in. The GoTo from inside the Try still runs the
            ' Finally, so the connection closes before False is returned.
            If oDSet.Tables(0).Rows.Count > 0 Then
                sVendorId = oDSet.Tables(0).Rows(0).Item(0).ToString
                sRentalType = oDSet.Tables(0).Rows(0).Item(1).ToString
                ' The initial chooses every later branch: "W" for weekly and "M" for monthly,
                ' while "D" skips the receipt and payment writes. Any other initial skips both
                ' lookup branches and leaves the charges at 0.
                sRentalTypeInit = ClsTransactions.GetRentalTypeInitials(sRentalType)
                ' The validated vendor number is what the receipt later stores in its vendor name
                ' column.
                sVendorNumber = clsGeneral.ValidateVendorID(sVendorId)
            Else
                bRet = False
                GoTo Done
            End If

            ' Weekly vendors must hold a reserved, not yet rented, undeleted WeeklyRentals row for
            ' this booth today, and the one with the lowest id is taken. Its product id goes into
            ' nCategoryId, and its receipt id is kept as the original receipt for the replacement
            ' row.
            If sRentalTypeInit.Equals("W") Then

                '*********************** Getting Category Id, Account Receipt Id, BookingLog, NoofCardPass
                '*********************** from Weekly Rentals for Weekly Vendors
                sSql = String.Empty
                oDSet = New DataSet
                oDbAdapter = New SqlDataAdapter
                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                scolBooth.Clear()
                sSql = " SELECT wrn_num_ProductId, wrn_num_AccountReceiptId, "
                sSql += " wrn_num_BookingLog, wrn_num_Category, wrn_num_NoofCardPass, wrn_txt_BoothType, wrn_seq_WeeklyRentalId "
                sSql += " FROM WeeklyRentals "
                sSql += " WHERE wrn_num_vendorID = @VendorId "
                ' @CurrentDate is the application's date, unlike the GETDATE used in the booth
                ' lookup above.
                sSql += " AND CONVERT(VARCHAR(12), wrn_dtm_RentalWeekday, 101) = CONVERT(VARCHAR(12), @CurrentDate , 101) "
                sSql += " AND wrn_txt_BoothNumber = @BoothNumber "
                sSql += " AND wrn_bln_ReservedOnly= 'true' "
                sSql += " AND wrn_bln_rented = 'false' AND wrn_num_deletionlog = 0 ORDER BY wrn_seq_WeeklyRentalID  "

                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                oDbCommand.Parameters.AddWithValue("@CurrentDate", dtCurrentDate)
                oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

                oDSet = New DataSet
                oDSet.Clear()
                oDbAdapter.SelectCommand = oDbCommand
                oDbAdapter.Fill(oDSet)
                oDbCommand.Parameters.Clear()

                If oDSet.Tables(0).Rows.Count > 0 Then
                    ' A NULL column becomes empty text, which Convert.ToInt32 rejects. The
                    ' exception is caught below and the call returns False.
                    nCategoryId = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(0).ToString)
                    nOriginalReceiptID = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(1).ToString)
                    nBookingLog = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(2).ToString)
                    nCategory = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(3).ToString)
                    nNoOfCardPass = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(4).ToString)
                    sBoothType = oDSet.Tables(0).Rows(0).Item(5).ToString
                    nWeeklyRentalID = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(6).ToString)
                Else
                    bRet = False
                    GoTo Done
                End If

                '*********************** Getting the rental charges for weekly vendors
                sSql = String.Empty
                oDSet = New DataSet
                oDbAdapter = New SqlDataAdapter
                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                scolBooth.Clear()
                ' Only the booth type is a parameter; the column part comes from the month and
                ' weekday text built at the start. The value read becomes nRentalCharge, which the
                ' later payment checks compare against.
                sSql = " SELECT wrc_cur_" & sMonth & sDayWeek & "Charge FROM WeeklyRentalCharges WHERE wrc_txt_BoothType = @BoothType "
                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                oDbCommand.Parameters.AddWithValue("@BoothType", sBoothType)

                oDSet = New DataSet
                oDSet.Clear()
                oDbAdapter.SelectCommand = oDbCommand
                oDbAdapter.Fill(oDSet)
                oDbCommand.Parameters.Clear()

                If oDSet.Tables(0).Rows.Count > 0 Then
                    nRentalCharge = Convert.ToDouble(oDSet.Tables(0).Rows(0).Item(0).ToString)
                Else
                    bRet = False
                    GoTo Done
                End If

                sSql = String.Empty
                oDSet = New DataSet
                oDbAdapter = New SqlDataAdapter
                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                scolBooth.Clear()
                ' MAX over all dates for the booth yields one row. A maximum of 2, for example,
                ' later retires today's booking row with log 3. A NULL maximum becomes empty text
                ' and fails the integer conversion, which ends in the Catch.
                sSql = " SELECT MAX(brd_num_DeletionLog) FROM Boothrentaldates "
                sSql += " WHERE brd_txt_BoothNumber = @BoothNumber "

                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

                oDSet = New DataSet
                oDSet.Clear()
                oDbAdapter.SelectCommand = oDbCommand
                oDbAdapter.Fill(oDSet)
                oDbCommand.Parameters.Clear()

                If oDSet.Tables(0).Rows.Count > 0 Then
                    nDeletionLog = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(0).ToString)
                Else
                    bRet = False
                    GoTo Done
                End If

            ElseIf sRentalTypeInit.Equals("M") Then
                '*********************** Getting the Category Id and Rental Charges for monnthly vendors
                sSql = String.Empty
                oDSet = New DataSet
                oDbAdapter = New SqlDataAdapter
                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                scolBooth.Clear()
                sSql = " SELECT orc_num_OtherItemCategory, orc_seq_otherRentalChargeId "
                sSql += " FROM OtherRentalCharges "
                sSql += " WHERE orc_txt_Description = @DailyEntryFeeText "

                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                oDbCommand.Parameters.AddWithValue("@DailyEntryFeeText", "Daily Entry Fee")

                oDSet = New DataSet
                oDSet.Clear()
                oDbAdapter.SelectCommand = oDbCommand
                oDbAdapter.Fill(oDSet)
                oDbCommand.Parameters.Clear()

                If oDSet.Tables(0).Rows.Count > 0 Then
                    nOtherCategoryId = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(0).ToString)
                    nOtherChargeType = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(1).ToString)
                Else
                    bRet = False
                    GoTo Done
                End If

                sSql = String.Empty
                oDSet = New DataSet
                oDbAdapter = New SqlDataAdapter
                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                scolBooth.Clear()
                ' Monthly vendors take the booth type from the layout rather than from a rental
                ' row.
                sSql = " SELECT lay_txt_BoothType "
                sSql += " FROM Layouts "
                sSql += " WHERE lay_txt_BoothNumber = @BoothNumber "

                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)

                oDSet = New DataSet
                oDSet.Clear()
                oDbAdapter.SelectCommand = oDbCommand
                oDbAdapter.Fill(oDSet)
                oDbCommand.Parameters.Clear()

                If oDSet.Tables(0).Rows.Count > 0 Then
                    sBoothType = oDSet.Tables(0).Rows(0).Item(0).ToString
                Else
                    bRet = False
                    GoTo Done
                End If

                '*********************** Getting the daily entry fee for monthly vendors
                sSql = String.Empty
                oDSet = New DataSet
                oDbAdapter = New SqlDataAdapter
                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                scolBooth.Clear()
                ' The fee column is named from today's month and weekday, in the same way as the
                ' weekly charge, and is selected for the layout's booth type. The value becomes
                ' nDailyEntryFee, later both the amount and the paid amount of the daily payment.
                sSql = " SELECT awrc_cur_" & sMonth & sDayWeek & "Charge FROM WeeklyRentalCharges WHERE wrc_txt_BoothType = @BoothType "

                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                oDbCommand.Parameters.AddWithValue("@BoothType", sBoothType)

                oDSet = New DataSet
                oDSet.Clear()
                oDbAdapter.SelectCommand = oDbCommand
                oDbAdapter.Fill(oDSet)
                oDbCommand.Parameters.Clear()

                If oDSet.Tables(0).Rows.Count > 0 Then
                    nDailyEntryFee = Convert.ToDouble(oDSet.Tables(0).Rows(0).Item(0).ToString)
                Else
                    bRet = False
                    GoTo Done
                End If

            End If

        Catch ex As Exception
            bRet = False
            GoTo Done
        Finally
            oDbConnection.Close()
        End Try


        '********************************************************************************************************
        '********************** Checking if vendor has already checked in to this booth
        '********************************************************************************************************
        sVendor = CheckIfAlreadyCheckedIN(sVendorId)
        ' A booth already in the vendor's list of today's check-ins skips all writes.
        If Not CompareboothswithCheckedinbooths(sVendor, BoothNumber) Then

            ' Daily vendors skip the receipt. For the rest, the receipt commits in its own
            ' transaction before the other writes, so a later failure has to remove it explicitly,
            ' as the final Catch does.
            If Not (sRentalTypeInit.Equals("D")) Then

                '*********************** Inserting data into Account receipts table
                oDbConnection.Open()
                oDbCommand.Connection = oDbConnection

                oTran = oDbConnection.BeginTransaction
                oDbCommand.Transaction = oTran
                Try

                    ' IsOpen is False when the payment equals the rental charge exactly, or for
                    ' any monthly vendor. A weekly charge of 25 paid with 25 closes the receipt,
                    ' while 20 or 30 leaves it open. The comparison is exact Double equality.
                    If nPaidAmount = nRentalCharge Then
                        lError = False
                    Else
                        If sRentalTypeInit.Equals("M") Then
                            lError = False
                        Else
                            lError = True
                        End If
                    End If

                    oDbCommand.CommandText = String.Empty
                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    sSql = " INSERT INTO AccountReceipts "
                    sSql += " (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, arc_cur_RentalChg, "
                    sSql += " arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, "
                    sSql += " arc_num_UserId, arc_cur_RecoveryAmount, arc_num_RentalType, "
                    sSql += " arc_dtm_SystemDate, arc_bln_ReservedOnly, arc_txt_PCName, "
                    sSql += " arc_dtm_SystemTime) "
                    sSql += " VALUES "
                    sSql += " (@VendorId, @VendorName, @BillDate, @RentalCharge, "
                    sSql += " @OtherCharge, @PaidAmount, @IsOpen, "
                    sSql += " @UserId, @RecoveryAmount, @RentalType, "
                    sSql += " @SystemDate, @ReserverdOnly, @PCName, "
                    sSql += " @SystemTime) "

                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    oDbCommand.Parameters.AddWithValue("@VendorName", sVendorNumber)
                    oDbCommand.Parameters.AddWithValue("@BillDate", dtCurrentDate)
                    oDbCommand.Parameters.AddWithValue("@RentalCharge", nRentalCharge)
                    oDbCommand.Parameters.AddWithValue("@OtherCharge", nDailyEntryFee)
                    oDbCommand.Parameters.AddWithValue("@PaidAmount", nPaidAmount)
                    oDbCommand.Parameters.AddWithValue("@IsOpen", lError)
                    oDbCommand.Parameters.AddWithValue("@UserId", UserId)
                    oDbCommand.Parameters.AddWithValue("@RecoveryAmount", nDueAmount)
                    oDbCommand.Parameters.AddWithValue("@RentalType", sRentalType)
                    oDbCommand.Parameters.AddWithValue("@SystemDate", dtCurrentDate)
                    oDbCommand.Parameters.AddWithValue("@ReserverdOnly", Convert.ToBoolean(False))
                    oDbCommand.Parameters.AddWithValue("@PCName", DeviceId)
                    oDbCommand.Parameters.AddWithValue("@SystemTime", sSystemTime)
                    oDbCommand.ExecuteNonQuery()
                    oDbCommand.Parameters.Clear()

                    oTran.Commit()

                Catch ex As Exception
                    ' The rollback leaves nothing written, and the return is False.
                    oTran.Rollback()
                    bRet = False
                    GoTo Done
                Finally
                    oDbConnection.Close()
                End Try

                ' The read-back opens the connection again after the receipt's transaction
                ' committed, so it sees the new row.
                oDbConnection.Open()
                oDbCommand.Connection = oDbConnection
                Try
                    oDbCommand.CommandText = String.Empty
                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    ' The new receipt's id is read back by matching the vendor, today's day string
                    ' and the stored time string, not by an identity value returned from the
                    ' insert. If more than one receipt shares these, only the first row returned
                    ' is used.
                    sSql = " SELECT arc_seq_AccountReceiptId "
                    sSql += " FROM AccountReceipts "
                    sSql += " WHERE CONVERT(VARCHAR(12), arc_dtm_SystemDate, 101) = CONVERT(VARCHAR(12), @SystemDate, 101) "
                    sSql += " AND arc_dtm_SystemTime = @SystemTime "
                    sSql += " AND arc_num_VendorId = @VendorId "

                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    oDbCommand.Parameters.AddWithValue("@SystemDate", dtCurrentDate)
                    oDbCommand.Parameters.AddWithValue("@SystemTime", sSystemTime)
                    oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)

                    oDSet = New DataSet
                    oDSet.Clear()
                    oDbAdapter.SelectCommand = oDbCommand
                    oDbAdapter.Fill(oDSet)
                    oDbCommand.Parameters.Clear()

                    ' If the row is not found, False is returned, but the receipt committed above
                    ' stays in place.
                    If oDSet.Tables(0).Rows.Count > 0 Then
                        nReceiptID = Convert.ToInt32(oDSet.Tables(0).Rows(0).Item(0).ToString)
                    Else
                        bRet = False
                        GoTo Done
                    End If
                Catch ex As Exception
                    bRet = False
                    GoTo Done
                Finally
                    oDbConnection.Close()
                End Try
            End If

            '*********************** Inserting the Reservation Fee for both weekly/monthly and daily
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            oTran = oDbConnection.BeginTransaction
            oDbCommand.Transaction = oTran

            Try
                '*********************** Inserting the Daily Entry Fee in Daily Payments table for monthly vendors and deleting weekly rentals for weekly vendors
                If sRentalTypeInit.Equals("W") Then
                    '*********************** Updating Weekly Rentals table for booth as deleted 
                    oDbCommand.CommandText = String.Empty
                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    sSql = " UPDATE WeeklyRentals SET wrn_num_DeletionLog = 1 WHERE wrn_seq_WeeklyRentalId = @WeeklyRentalId "

                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    oDbCommand.Parameters.AddWithValue("@WeeklyRentalId", nWeeklyRentalID)
                    oDbCommand.ExecuteNonQuery()
                    oDbCommand.Parameters.Clear()

                    '*********************** Inserting data into Weekly Rentals table
                    oDbCommand.CommandText = String.Empty
                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    ' The replacement row is marked rented and present, with booking log 1. It
                    ' points at the new receipt and keeps the earlier receipt id as the original.
                    sSql = " INSERT INTO WeeklyRentals "
                    sSql += " (wrn_txt_BoothType, wrn_txt_BoothNumber, wrn_num_NoOfCardPass, wrn_num_vendorID, "
                    sSql += " wrn_dtm_RentalWeekday, wrn_num_ProductID, wrn_bln_BoothReserved, wrn_num_AccountReceiptID, "
                    sSql += " wrn_num_Deletionlog, wrn_num_BookingLog, wrn_cur_RentalCharges, wrn_cur_SalesTax, "
                    sSql += " wrn_cur_secLevelTax, wrn_bln_DoNotRenew, wrn_num_Category, wrn_bln_rented, "
                    sSql += " wrn_num_OriginalReceiptID,wrn_bln_Absentee) "
                    sSql += " VALUES "
                    sSql += " (@BoothType, @BoothNumber, @NoOfCardPass, @VendorId, "
                    sSql += " @RentalWeekDay, @ProductId, @BoothReserved, @AccountReceiptId, "
                    sSql += " @DeletionLog, @BookingLog, @RentalCharges, @SalesTax, "
                    sSql += " @SecSalesTax, @DoNotRenew, @Category, @RentedFlag, "
                    sSql += " @OrgReceiptId, @AbsenteeFlag) "

                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    ' The replacement copies booth type, card pass count, product id and category
                    ' from the retired row, dates itself today and records both sales taxes as 0.
                    oDbCommand.Parameters.AddWithValue("@BoothType", sBoothType)
                    oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                    oDbCommand.Parameters.AddWithValue("@NoOfCardPass", nNoOfCardPass)
                    oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    oDbCommand.Parameters.AddWithValue("@RentalWeekDay", dtCurrentDate)
                    oDbCommand.Parameters.AddWithValue("@ProductId", nCategoryId)
                    oDbCommand.Parameters.AddWithValue("@BoothReserved", Convert.ToBoolean(True))
                    oDbCommand.Parameters.AddWithValue("@AccountReceiptId", nReceiptID)
                    oDbCommand.Parameters.AddWithValue("@DeletionLog", Convert.ToInt32(0))
                    oDbCommand.Parameters.AddWithValue("@BookingLog", Convert.ToInt32(1))
                    oDbCommand.Parameters.AddWithValue("@RentalCharges", nRentalCharge)
                    oDbCommand.Parameters.AddWithValue("@SalesTax", nSalesTax)
                    oDbCommand.Parameters.AddWithValue("@SecSalesTax", nSalesTax)
                    oDbCommand.Parameters.AddWithValue("@DoNotRenew", Convert.ToBoolean(False))
                    oDbCommand.Parameters.AddWithValue("@Category", nCategory)
                    oDbCommand.Parameters.AddWithValue("@RentedFlag", Convert.ToBoolean(True))
                    oDbCommand.Parameters.AddWithValue("@OrgReceiptId", nOriginalReceiptID)
                    oDbCommand.Parameters.AddWithValue("@AbsenteeFlag", Convert.ToBoolean(False))
                    oDbCommand.ExecuteNonQuery()
                    oDbCommand.Parameters.Clear()

                    oDbCommand.CommandText = String.Empty
                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    ' Today's live booking row is retired here before its replacement is inserted.
                    ' This keeps at most one row with DeletionLog 0 for this vendor, booth and
                    ' day. Only the date part is compared, so the time stored with it is ignored.
                    sSql = " UPDATE Boothrentaldates "
                    sSql += " SET brd_num_DeletionLog = @DeletionLog "
                    sSql += " WHERE CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, @RentalDate, 101) "
                    sSql += " AND brd_num_DeletionLog = 0 "
                    sSql += " AND brd_num_VendorID = @VendorId "
                    sSql += " AND brd_num_RentalType = @RentalType "
                    sSql += " AND brd_txt_BoothNumber = @BoothNumber "


                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    ' A retired row gets one more than the booth's highest log, so each retirement
                    ' gets a fresh number. The row inserted below starts at 0 and becomes today's
                    ' live booking.
                    oDbCommand.Parameters.AddWithValue("@DeletionLog", nDeletionLog + 1)
                    oDbCommand.Parameters.AddWithValue("@RentalDate", dtCurrentDate)
                    oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    oDbCommand.Parameters.AddWithValue("@RentalType", sRentalType)
                    oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                    oDbCommand.ExecuteNonQuery()
                    oDbCommand.Parameters.Clear()

                    oDbCommand.CommandText = String.Empty
                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    ' The new booking row carries the new receipt and today's date as both rental
                    ' date and start date, and is marked reserved.
                    sSql = " INSERT INTO BoothRentalDates "
                    sSql += " (brd_num_AccountReceiptId, brd_num_Category, brd_dtm_RentalDate, brd_txt_BoothNumber, "
                    sSql += " brd_num_DeletionLog, brd_num_VendorId, brd_num_ProductId, brd_num_RentalType, "
                    sSql += " brd_txt_BoothType, brd_cur_RentalCharges, brd_dtm_RentalStartDate, brd_bln_BoothReserved) "
                    sSql += " VALUES "
                    sSql += " (@AccountReceiptId, @Category, @RentalDate, @BoothNumber, "
                    sSql += " @DeletionLog, @VendorId, @ProductId, @RentalType, "
                    sSql += " @BoothType, @RentalCharges, @RentalStartDate, @ReservedFlag) "

                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    oDbCommand.Parameters.AddWithValue("@AccountReceiptId", nReceiptID)
                    oDbCommand.Parameters.AddWithValue("@Category", nCategory)
                    oDbCommand.Parameters.AddWithValue("@RentalDate", dtCurrentDate)
                    oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                    oDbCommand.Parameters.AddWithValue("@DeletionLog", Convert.ToInt32(0))
                    oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    oDbCommand.Parameters.AddWithValue("@ProductId", nCategoryId)
                    oDbCommand.Parameters.AddWithValue("@RentalType", sRentalType)
                    oDbCommand.Parameters.AddWithValue("@BoothType", sBoothType)
                    oDbCommand.Parameters.AddWithValue("@RentalCharges", nRentalCharge)
                    oDbCommand.Parameters.AddWithValue("@RentalStartDate", dtCurrentDate)
                    oDbCommand.Parameters.AddWithValue("@ReservedFlag", Convert.ToBoolean(True))
                    oDbCommand.ExecuteNonQuery()
                    oDbCommand.Parameters.Clear()

                ElseIf sRentalTypeInit.Equals("M") Then
                    '*********************** Inserting data into Daily Payments table for monthly vendors
                    oDbCommand.CommandText = String.Empty
                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    sSql = " INSERT INTO DailyPayments "
                    sSql += " (dlp_num_AccountReceiptId, dlp_dtm_RentalDay, dlp_txt_ItemType, "
                    sSql += " dlp_num_RentalId, dlp_cur_Amount, dlp_cur_PaidAmt) "
                    sSql += " VALUES "
                    sSql += " (@AccountReceiptId, @RentalDay, @ItemType, "
                    sSql += " @RentalId, @Amount, @PaidAmount) "

                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    oDbCommand.Parameters.AddWithValue("@AccountReceiptId", nReceiptID)
                    oDbCommand.Parameters.AddWithValue("@RentalDay", dtCurrentDate)
                    oDbCommand.Parameters.AddWithValue("@ItemType", "R")
                    oDbCommand.Parameters.AddWithValue("@RentalId", Convert.ToInt32(0))
                    oDbCommand.Parameters.AddWithValue("@Amount", nDailyEntryFee)
                    oDbCommand.Parameters.AddWithValue("@PaidAmount", nDailyEntryFee)
                    oDbCommand.ExecuteNonQuery()
                    oDbCommand.Parameters.Clear()

                    oDbCommand.CommandText = String.Empty
                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    ' One unit of the daily entry fee is booked against the year-month text and
                    ' the "Daily Entry Fee" charge row. The reference is the booth number, a dash,
                    ' and today's date as month abbreviation, two-digit day and year.
                    sSql = " INSERT INTO MonthlyOtherRentals "
                    sSql += " (mor_num_VendorId, mor_num_OtherRentalChargeId, mor_txt_RentalYearMonth, mor_num_Quantity, "
                    sSql += " mor_num_AccountRecieptId, mor_bln_Reserved, mor_cur_UnitPrice, mor_cur_SalesTax, "
                    sSql += " mor_cur_SecLevelTax, mor_cur_UnitRentalPrice, mor_num_Category, mor_txt_Reference, mor_txt_BoothNumber) "
                    sSql += " VALUES "
                    sSql += " (@VendorId, @OtherChargeId, @RentalYearMonth, @Quantity, "
                    sSql += " @AccountReceiptId, @ReservedFlag, @UnitPrice, @SalesTax, "
                    sSql += " @SecLevelTax, @UnitRentalPrice, @Category, @Reference, @BoothNumber) "


                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                    oDbCommand.Parameters.AddWithValue("@OtherChargeId", nOtherChargeType)
                    oDbCommand.Parameters.AddWithValue("@RentalYearMonth", sMonthYear)
                    oDbCommand.Parameters.AddWithValue("@Quantity", Convert.ToInt32(1))
                    oDbCommand.Parameters.AddWithValue("@AccountReceiptId", nReceiptID)
                    oDbCommand.Parameters.AddWithValue("@ReservedFlag", Convert.ToBoolean(False))
                    oDbCommand.Parameters.AddWithValue("@UnitPrice", nDailyEntryFee)
                    oDbCommand.Parameters.AddWithValue("@SalesTax", nSalesTax)
                    oDbCommand.Parameters.AddWithValue("@SecLevelTax", nSalesTax)
                    oDbCommand.Parameters.AddWithValue("@UnitRentalPrice", nDailyEntryFee)
                    oDbCommand.Parameters.AddWithValue("@Category", nOtherCategoryId)
                    oDbCommand.Parameters.AddWithValue("@Reference", BoothNumber & " - " & Date.Today.ToString("MMM dd, yyyy"))
                    oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                    oDbCommand.ExecuteNonQuery()
                    oDbCommand.Parameters.Clear()

                End If
                ' Daily vendors skip payment and balance handling entirely, so for them the
                ' check-in row is the only write.
                If Not (sRentalTypeInit.Equals("D")) Then
                    ' With nothing paid, the negative rental charge is added to the balance. For
                    ' example, a charge of 25 lowers it by 25, and for monthly vendors the charge
                    ' of 0 leaves it as it is.
                    If nPaidAmount = Convert.ToDouble(0) Then
                        oDbCommand.CommandText = String.Empty
                        oDbCommand.Parameters.Clear()
                        sSql = String.Empty
                        sSql = " UPDATE Vendors "
                        sSql += " SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative "
                        sSql += " WHERE ven_seq_VendorID = @VendorId "


                        oDbCommand.CommandText = sSql
                        oDbCommand.CommandType = CommandType.Text
                        oDbCommand.Parameters.AddWithValue("@RentalChargeNegative", (nRentalCharge * -1))
                        oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                        oDbCommand.ExecuteNonQuery()
                        oDbCommand.Parameters.Clear()


                    ElseIf nPaidAmount <> Convert.ToDouble(0) Then
                        '*********************** Inserting the payment
                        oDbCommand.CommandText = String.Empty
                        oDbCommand.Parameters.Clear()
                        sSql = String.Empty
                        sSql = " INSERT INTO Payments "
                        sSql += " (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, "
                        sSql += " pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment) "
                        sSql += " VALUES "
                        sSql += " (@AccountReceiptId, @AmountPaid, @DatePaid, "
                        sSql += " @SystemDate, @Category, @ModeOfPayment) "

                        oDbCommand.CommandText = sSql
                        oDbCommand.CommandType = CommandType.Text
                        ' For weekly and monthly vendors this id is the one read back above; a
                        ' receipt that was not found has already returned False.
                        oDbCommand.Parameters.AddWithValue("@AccountReceiptId", nReceiptID)
                        oDbCommand.Parameters.AddWithValue("@AmountPaid", nPaidAmount)
                        oDbCommand.Parameters.AddWithValue("@DatePaid", dtCurrentDate)
                        oDbCommand.Parameters.AddWithValue("@SystemDate", dtCurrentDate)
                        oDbCommand.Parameters.AddWithValue("@Category", Convert.ToInt32(0))
                        oDbCommand.Parameters.AddWithValue("@ModeOfPayment", Convert.ToInt32(1))
                        oDbCommand.ExecuteNonQuery()
                        oDbCommand.Parameters.Clear()

                        sPaymentType = String.Empty
                        sPaymentBoothType = String.Empty
                        nPaymentAmount = nPaidAmount
                        nDailyRent = 0.0
                        nPaymentCategory = 0
                        ' The service-date row describes what was paid for. Monthly vendors get
                        ' type "O" with the entry fee and the other category. Weekly vendors get
                        ' type "B" with the booth type, rental charge and category. Other initials
                        ' leave empty text and zeros.
                        If sRentalTypeInit.Equals("M") Then
                            sPaymentType = "O"
                            sPaymentBoothType = "Daily Entry Fee"
                            nDailyRent = nDailyEntryFee
                            nPaymentCategory = nOtherCategoryId
                        ElseIf sRentalTypeInit.Equals("W") Then
                            sPaymentType = "B"
                            sPaymentBoothType = sBoothType
                            nDailyRent = nRentalCharge
                            nPaymentCategory = nCategory
                        End If

                        '*********************** Inserting the payment by service date
                        oDbCommand.CommandText = String.Empty
                        oDbCommand.Parameters.Clear()
                        sSql = String.Empty
                        sSql = " INSERT INTO PaymentbyServiceDate "
                        sSql += " (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, "
                        sSql += " psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, "
                        sSql += " psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, "
                        sSql += " psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) "
                        sSql += " VALUES "
                        sSql += " (@AccountReceiptId, @VendorId, @BoothType, @RentalType, "
                        sSql += " @Type, @ModeOfPayment, @AmountPaid, @DatePaid, "
                        sSql += " @SystemDate, @MarketDate, @NoOfSpaces, @DailyRent, "
                        sSql += " @Category, @Discount, @AdvancePayFlag) "

                        oDbCommand.CommandText = sSql
                        oDbCommand.CommandType = CommandType.Text
                        oDbCommand.Parameters.AddWithValue("@AccountReceiptId", nReceiptID)
                        oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                        oDbCommand.Parameters.AddWithValue("@BoothType", sPaymentBoothType)
                        ' This table stores the one-letter rental type, while the receipt and
                        ' booking rows store the full type.
                        oDbCommand.Parameters.AddWithValue("@RentalType", sRentalTypeInit)
                        oDbCommand.Parameters.AddWithValue("@Type", sPaymentType)
                        oDbCommand.Parameters.AddWithValue("@ModeOfPayment", Convert.ToInt32(1))
                        ' The caller's original text is passed here rather than the parsed
                        ' nPaidAmount, so SQL Server converts it to the column type.
                        oDbCommand.Parameters.AddWithValue("@AmountPaid", PaymentAmount)
                        oDbCommand.Parameters.AddWithValue("@DatePaid", dtCurrentDate)
                        oDbCommand.Parameters.AddWithValue("@SystemDate", dtCurrentDate)
                        oDbCommand.Parameters.AddWithValue("@MarketDate", dtCurrentDate)
                        oDbCommand.Parameters.AddWithValue("@NoOfSpaces", Convert.ToInt32(1))
                        oDbCommand.Parameters.AddWithValue("@DailyRent", nDailyRent)
                        oDbCommand.Parameters.AddWithValue("@Category", nPaymentCategory)
                        ' The discount receives nSalesTax, which stays 0 throughout this method.
                        oDbCommand.Parameters.AddWithValue("@Discount", nSalesTax)
                        oDbCommand.Parameters.AddWithValue("@AdvancePayFlag", Convert.ToBoolean(False))
                        oDbCommand.ExecuteNonQuery()
                        oDbCommand.Parameters.Clear()

                        ' A weekly payment that differs from the charge adds paid minus charge to
                        ' the balance. For example, a charge of 25 paid with 20 adds -5, and paid
                        ' with 30 adds 5.
                        If Not (nPaidAmount = nRentalCharge) And sRentalTypeInit.Equals("W") Then
                            oDbCommand.CommandText = String.Empty
                            oDbCommand.Parameters.Clear()
                            sSql = String.Empty
                            sSql = " UPDATE Vendors "
                            sSql += " SET ven_cur_OnAccount = ven_cur_OnAccount + @RentalChargeNegative "
                            sSql += " WHERE ven_seq_VendorID = @VendorId "

                            oDbCommand.CommandText = sSql
                            oDbCommand.CommandType = CommandType.Text
                            oDbCommand.Parameters.AddWithValue("@RentalChargeNegative", ((nRentalCharge - nPaidAmount) * -1))
                            oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                            oDbCommand.ExecuteNonQuery()
                            oDbCommand.Parameters.Clear()
                        End If
                    End If
                End If


                '*********************** Inserting Data into the Vendor/Booth Checkin table for both monthly and weekly vendors
                oDbCommand.CommandText = String.Empty
                oDbCommand.Parameters.Clear()
                sSql = String.Empty
                sSql = " INSERT INTO VendorCheckIN "
                sSql += " (vci_num_VendorId, vci_dtm_CheckInDate, "
                sSql += " vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) "
                sSql += " VALUES "
                sSql += " (@VendorId, @CheckInDate, "
                sSql += " @BoothNumber, @RentalTypeInitial, @PCName) "

                oDbCommand.CommandText = sSql
                oDbCommand.CommandType = CommandType.Text
                oDbCommand.Parameters.AddWithValue("@VendorId", sVendorId)
                oDbCommand.Parameters.AddWithValue("@CheckInDate", dtCurrentDate)
                oDbCommand.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                oDbCommand.Parameters.AddWithValue("@RentalTypeInitial", sRentalTypeInit)
                oDbCommand.Parameters.AddWithValue("@PCName", DeviceId)
                oDbCommand.ExecuteNonQuery()
                oDbCommand.Parameters.Clear()

                ' This commit is the only point where the method succeeds.
                oTran.Commit()
                bTran = True
            Catch ex As Exception
                ' After the rollback, a non-daily check-in deletes its already committed receipt
                ' in a separate transaction on a reopened connection. If that delete throws, the
                ' exception leaves the method once the Finally has closed the connection.
                oTran.Rollback()
                If Not (sRentalTypeInit.Equals("D")) Then
                    oDbConnection.Close()

                    oDbConnection.Open()
                    oDbCommand.Connection = oDbConnection
                    oTran = oDbConnection.BeginTransaction
                    oDbCommand.Transaction = oTran

                    oDbCommand.Parameters.Clear()
                    sSql = String.Empty
                    sSql = " DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId "
                    oDbCommand.CommandText = sSql
                    oDbCommand.CommandType = CommandType.Text
                    oDbCommand.Parameters.AddWithValue("@AccountReceiptId", nReceiptID)
                    oDbCommand.ExecuteNonQuery()
                    oDbCommand.Parameters.Clear()
                    oTran.Commit()
                End If
                bTran = False
                GoTo Done
            Finally
                oDbConnection.Close()
            End Try

        Else
            ' A booth the vendor is already checked in to returns False without writing anything.
            bTran = False
        End If

' All early exits land here, and bTran is True only if the final commit ran.
Done:
        Return bTran
    End Function

End Class
