' Checks a vendor in for every booth rented to them today, with one public function per rental
' type number: 1 (Daily), 2 (Monthly), 4 (CMonthly) and 3 (Weekly). Each function runs in two
' phases on the same SqlCommand. First it reads today's qualifying BoothRentaldates rows into
' arrays, comparing each booth with the text from CheckIfAlreadyCheckedINSymeto, and closes the
' connection. Then it reopens the connection and, inside one transaction, inserts a VendorCheckIN
' row per booth when at least one booth is not in that text. GetExcludedBoothParameters turns the
' caller's comma-separated exclusion list into named parameters for all four queries. Monthly and
' CMonthly also delete the AccountReceipts row for the receipt id when the inserts fail.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class clsCheckIn

#Region "Symeto Alert Guy"

    ''' <summary>
    ''' Returns True only after the check-in transaction commits. Unlike the other three routines,
    ''' it also commits and returns True when every booth was already in the checked-in text, so the
    ''' caller gets success with no rows written. It returns False when no rows qualify, when the
    ''' query throws or when an insert throws.
    ''' </summary>
    Public Shared Function Symeto_CheckInVendor_Daily(ByVal VendorId As Int32, ByVal DeviceId As String, ByVal PaymentAmount As Double, ByVal PaidAmount As Double, _
                                                         ByVal UserId As Integer, ByVal VendorName As String, ByVal BoothExcluded As String, ByVal strAcntRcptID As String) As Boolean
        ' The connection is opened and closed by hand twice, once for the read phase and once for
        ' the insert phase, instead of being held in a Using block.
        Dim connection As New SqlConnection(_connStr)

        Dim blnIsCheckIn As Boolean = False
        Dim sqlCmnd As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter
        Dim dataSet As DataSet
        Dim dblChargesOnVendor As Double
        Dim dblNewReceiptAmount As Double
        Dim dblTotalAmountPaid, dblOriginalExcess, dblExcess, dblCreditAmount As Double
        Dim dblCheckInFee As Double
        Dim dblAmountPaid As Double
        Dim dblBalance As Double
        Dim blnSuccess, blnPaidOK As Boolean
        Dim dtmvcirunningtotal As Double = 0
        Dim strCheckInDate As DateTime
        Dim strCheckInTime As String
        Dim strCheckInDay As String
        Dim strLateFees As String
        Dim intVendor As Integer
        Dim intCtr As Integer
        Dim intRentalType As Integer = 0
        Dim intUpperBound As Integer
        Dim aryBoothNumber(1) As String
        Dim aryRentalType(1) As String
        Dim aryBoothType(1) As String
        Dim aryCheckInFee() As Double
        Dim sqlCommand As String
        Dim blnIsCheckedIn As Boolean
        Dim strMonth As String
        Dim strYear As String
        Dim currentDayName As String
        Dim strMonthYear As String
        Dim strCheckInMonthYear As String
        Dim sqlBuilder As New StringBuilder
        Dim blnIsVendorCheckedIn As Boolean
        Dim strAlreadyCheckIN As String
        Dim RentStartDate As DateTime
        Dim lateFeeStartDate As DateTime

        'Initialize variables for the amount of money the vendor has paid
        'and what he owes for rent fees and late fees.
        dataSet = New DataSet
        ' These date values are worked out from the application server's clock, while the queries
        ' below compare against the database server's GETDATE.
        currentDayName = Date.Today.ToString("ddd")
        strCheckInTime = TimeOfDay.ToString("hh:mm:ss tt")
        ' This single timestamp is written to every row inserted by this call, so all booths
        ' checked in together share the same check-in time.
        strCheckInDate = Now
        strMonth = Date.Today.ToString("MMM")
        strYear = System.DateTime.Today.Year
        ' Month is an Integer assigned to a String, so it arrives without a leading zero. For
        ' example, March gives "3", and the padding below turns it into "03".
        strMonthYear = Date.Today.Month
        Dim blnIsCheckedInSymeto As Boolean
        If strMonthYear.Length = 1 Then
            strMonthYear = "0" & strMonthYear
        End If
        dblExcess = 0.0
        ' PaymentAmount is already a Double, so the conversion returns the same value.
        dblCreditAmount = Convert.ToDouble(PaymentAmount)
        dblAmountPaid = Convert.ToDouble(PaidAmount)
        intRentalType = 0
        dblChargesOnVendor = 0.0
        dblNewReceiptAmount = Convert.ToDouble(PaidAmount)
        dblTotalAmountPaid = 0.0
        strAlreadyCheckIN = String.Empty
        blnIsVendorCheckedIn = True
        intCtr = 0
        'Open Connection.

        connection.Open()
        ' The same command object serves the select and every insert, so its parameter collection
        ' is cleared after each execution. Adding @VendorId a second time would leave the command
        ' with two parameters of that name.
        sqlCmnd.Connection = connection

        Try
            sqlBuilder.Clear()
            sqlBuilder.Append(" SELECT ")
            sqlBuilder.Append(" brd_txt_BoothNumber, brd_num_RentalType, brd_txt_BoothType ")
            sqlBuilder.Append(" FROM BoothRentaldates ")
            sqlBuilder.Append(" WHERE brd_num_VendorId = @VendorId ")
            ' CONVERT to DATE drops the time part, so any rental row dated today matches whatever
            ' its time. Style 101 has no effect when the target is DATE.
            sqlBuilder.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            sqlBuilder.Append(" AND brd_num_DeletionLog = 0 ")
            sqlBuilder.Append(" AND brd_bln_Absentee = 0 ")
            sqlBuilder.Append(" AND brd_bln_Vacation = 0 ")
            ' Only daily rentals (type 1) are read here, so every row in the result carries the
            ' same rental type value.
            sqlBuilder.Append(" AND brd_num_RentalType = 1 ")

            ' In Visual Basic, a Nothing string compares equal to "", so both an empty and a null
            ' exclusion list skip this clause.
            If BoothExcluded <> "" Then
                ' The helper adds its @ExcludedBooth parameters to sqlCmnd before @VendorId is
                ' added, and the Parameters.Clear after the fill removes both sets together.
                sqlBuilder.Append(" AND brd_txt_BoothNumber not in (" & GetExcludedBoothParameters(BoothExcluded, sqlCmnd) & ") ")
            End If
            ' This subquery leaves out booths that already have a VendorCheckIn row for this
            ' vendor today, so calling the routine again does not select the same booth twice.
            sqlBuilder.Append(" AND brd_txt_BoothNumber not in (select vci_txt_BoothNumber from VendorCheckIn ")
            sqlBuilder.Append(" where CONVERT(DATE, vci_dtm_CheckInDate, 101) =CONVERT(DATE, GETDATE(), 101) And vci_num_VendorId=@VendorId) ")
            sqlBuilder.Append(" ORDER BY brd_txt_BoothNumber ")
            sqlCmnd.CommandText = sqlBuilder.ToString
            sqlCmnd.CommandType = Data.CommandType.Text
            ' @VendorId appears twice in the text, once in the outer WHERE and once in the
            ' subquery. One parameter serves both.
            sqlCmnd.Parameters.AddWithValue("@VendorId", VendorId)

            'get the vendor check-in information for the daily renters.
            dataSet = New DataSet
            dataSet.Clear()

            sqlDataAdapter.SelectCommand = sqlCmnd
            ' For a SELECT, Fill always creates Tables(0), even when it returns no rows, so the
            ' Rows.Count test below does not need a null check.
            sqlDataAdapter.Fill(dataSet)
            sqlCmnd.Parameters.Clear()
            If dataSet.Tables(0).Rows.Count > 0 Then
                intUpperBound = dataSet.Tables(0).Rows.Count
                ' ReDim takes an upper bound, not a length, so each array gets Rows.Count + 1
                ' slots. With 3 rows the indices run 0 to 3, the loop fills 0 to 2, and the last
                ' slot stays empty.
                ReDim aryBoothNumber(intUpperBound)
                ReDim aryRentalType(intUpperBound)
                ReDim aryBoothType(intUpperBound)
                ReDim aryCheckInFee(intUpperBound)
                intCtr = 0
                Do While intCtr <= intUpperBound - 1

                    aryBoothNumber(intCtr) = dataSet.Tables(0).Rows(intCtr).Item(0).ToString
                    ' Each booth keeps the text that GetRentalTypeInitials returns for its rental
                    ' type number. That text is later written to vci_txt_RentalType.
                    aryRentalType(intCtr) = ClsTransactions.GetRentalTypeInitials(dataSet.Tables(0).Rows(intCtr).Item(1).ToString)
                    aryBoothType(intCtr) = dataSet.Tables(0).Rows(intCtr).Item(2).ToString
                    intRentalType = Convert.ToInt32(dataSet.Tables(0).Rows(intCtr).Item(1).ToString)
                    ' It is called once per row with the same arguments, so every pass compares
                    ' against freshly fetched text rather than a value cached before the loop.
                    strAlreadyCheckIN = CheckIfAlreadyCheckedINSymeto(VendorId, BoothExcluded)
                    ' This is true for a booth that is not one of the items in the list. One
                    ' missing booth is enough to insert every booth in the arrays, not only the
                    ' missing one.
                    If Not CompareboothswithCheckedinbooths(strAlreadyCheckIN, aryBoothNumber(intCtr)) Then
                        blnIsVendorCheckedIn = False
                    End If
                    intCtr = intCtr + 1
                Loop
            Else
                ' With no qualifying booths, the GoTo leaves the Try block. The Finally still
                ' closes the connection, and the function returns False without opening a
                ' transaction.
                blnIsCheckIn = False
                GoTo EndFunction
            End If
        Catch ex As Exception

            'catch exception.
            blnIsCheckIn = False
            ' Any error in the read phase, such as a failed fill or a rental type that
            ' Convert.ToInt32 cannot parse, ends the call with False and nothing written.
            GoTo EndFunction
        Finally
            ' Closing here means the insert phase works on a separately opened connection. Nothing
            ' read above is locked while the arrays are processed.
            connection.Close()
        End Try

        Dim sqlTrans As SqlTransaction
        connection.Open()
        ' The transaction is begun whether or not any insert will follow. This routine commits it
        ' in both cases.
        sqlTrans = connection.BeginTransaction()
        sqlCmnd.Connection = connection
        sqlCmnd.Transaction = sqlTrans
        Try

            'insert the vendor check-in records
            If blnIsVendorCheckedIn = False Then
                ' Every selected booth is inserted once the flag is False, including booths that
                ' were found in the checked-in text. The flag decides all or nothing for the whole
                ' set.
                For intCtr = 0 To intUpperBound - 1
                    sqlBuilder.Clear()
                    sqlBuilder.Append(" INSERT INTO VendorCheckIN ")
                    sqlBuilder.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sqlBuilder.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName,vci_int_ReceiptID) ")
                    sqlBuilder.Append(" VALUES ")
                    sqlBuilder.Append(" (@VendorId, @CheckInDate, ")
                    sqlBuilder.Append(" @BoothNumber, @RentalTypeInitial, @PCName,@ReceiptID) ")
                    sqlCmnd.CommandText = sqlBuilder.ToString
                    sqlCmnd.CommandType = Data.CommandType.Text
                    sqlCmnd.Parameters.AddWithValue("@VendorId", VendorId)
                    sqlCmnd.Parameters.AddWithValue("@CheckInDate", strCheckInDate)
                    sqlCmnd.Parameters.AddWithValue("@BoothNumber", aryBoothNumber(intCtr))
                    sqlCmnd.Parameters.AddWithValue("@RentalTypeInitial", aryRentalType(intCtr))
                    sqlCmnd.Parameters.AddWithValue("@PCName", DeviceId)
                    ' The receipt id is passed as a string and converted by SQL Server to the
                    ' column's type when the insert runs.
                    sqlCmnd.Parameters.AddWithValue("@ReceiptID", strAcntRcptID)
                    ' If any insert throws, control jumps to the Catch block and the rollback
                    ' discards the rows already inserted by this call, so a partial set of booths
                    ' is never kept.
                    sqlCmnd.ExecuteNonQuery()
                    sqlCmnd.Parameters.Clear()
                Next

            End If

            'commit the transaction
            sqlTrans.Commit()
            blnIsCheckIn = True
        Catch ex As Exception


            'roll back transaction
            sqlTrans.Rollback()
            ' If Rollback itself throws, that exception leaves the function after the Finally
            ' closes the connection, instead of returning False.
            blnIsCheckIn = False
        Finally
            connection.Close()
        End Try

EndFunction:
        ' Both the early exits and the normal path end here, each with the flag set by the branch
        ' that ran.
        Return blnIsCheckIn


    End Function

    ''' <summary>
    ''' Follows the same two phases as the daily routine, for rental type 2. It differs in two ways.
    ''' If every booth is already in the checked-in text, no insert runs and the begun transaction
    ''' is never committed, so it returns False. If an insert fails, it rolls back and then deletes
    ''' the AccountReceipts row named by strAcntRcptID in a second, committed transaction.
    ''' </summary>
    Public Shared Function Symeto_CheckInVendor_Monthly(ByVal VendorId As Int32, ByVal DeviceId As String, ByVal PaymentAmount As Double, ByVal PaidAmount As Double, _
                                                           ByVal UserId As Integer, ByVal VendorName As String, ByVal BoothExcluded As String, ByVal strAcntRcptID As String) As Boolean
        Dim connection As New SqlConnection(_connStr)


        Dim blnIsCheckIn As Boolean = False
        Dim sqlCmnd As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter
        Dim dataSet As DataSet
        Dim dblChargesOnVendor As Double
        Dim dblNewReceiptAmount As Double
        Dim dblTotalAmountPaid, dblExcess, dblOriginalExcess, dblCreditAmount As Double
        Dim dblCheckInFee As Double
        Dim dblAmountPaid As Double
        Dim dblBalance As Double
        Dim blnSuccess, blnPaidOK As Boolean
        Dim dtmvcirunningtotal As Double = 0
        Dim strCheckInDate As DateTime
        Dim strCheckInTime As String
        Dim strCheckInDay As String
        Dim strLateFees As String
        Dim intVendor As Integer
        Dim intCtr As Integer
        Dim intRentalType As Integer = 0
        Dim intUpperBound As Integer
        Dim aryBoothNumber(1) As String
        Dim aryRentalType(1) As String
        Dim aryBoothType(1) As String
        Dim aryCheckInFee() As Double
        Dim sqlCommand As String
        Dim blnIsCheckedIn As Boolean
        Dim strMonth As String
        Dim strYear As String
        Dim currentDayName As String
        Dim strMonthYear As String
        Dim strCheckInMonthYear As String
        Dim sqlBuilder As New StringBuilder
        Dim blnIsVendorCheckedIn As Boolean
        Dim strAlreadyCheckIN As String
        Dim RentStartDate As DateTime
        Dim lateFeeStartDate As DateTime

        currentDayName = Date.Today.ToString("ddd")
        strCheckInTime = TimeOfDay.ToString("hh:mm:ss tt")
        strCheckInDate = Now
        strMonth = Date.Today.ToString("MMM")
        strYear = System.DateTime.Today.Year
        strMonthYear = Date.Today.Month
        If strMonthYear.Length = 1 Then
            strMonthYear = "0" & strMonthYear
        End If

        ' Both parts are strings, so + concatenates them: the four-digit year followed by the
        ' two-digit month gives a six-character year-month text, such as the year then "03" for
        ' March.
        strCheckInMonthYear = strYear + strMonthYear
        Dim blnIsCheckedInSymeto As Boolean

        dblCheckInFee = 0.0
        dblExcess = 0.0
        dblCreditAmount = Convert.ToDouble(PaymentAmount)
        dblAmountPaid = Convert.ToDouble(PaidAmount)
        dblChargesOnVendor = 0.0
        dblNewReceiptAmount = Convert.ToDouble(PaidAmount)
        dblTotalAmountPaid = 0.0
        intRentalType = 0
        strAlreadyCheckIN = String.Empty
        blnIsVendorCheckedIn = True
        intCtr = 0
        'Creating DataSet to get renters information
        dataSet = New DataSet
        ' The arrays are reset to two slots and the row count to 0 before the query. If the read
        ' phase fails, the insert loop therefore has no bound left from earlier data.
        ReDim aryBoothNumber(1)
        ReDim aryRentalType(1)
        ReDim aryBoothType(1)
        intUpperBound = 0
        ReDim aryCheckInFee(1)
        strAlreadyCheckIN = String.Empty
        blnIsVendorCheckedIn = True

        'Open Connection.
        connection.Open()
        sqlCmnd.Connection = connection


        Try
            sqlBuilder.Clear()
            sqlBuilder.Append(" SELECT ")
            sqlBuilder.Append(" brd_txt_BoothNumber, brd_num_RentalType, brd_txt_BoothType ")
            sqlBuilder.Append(" FROM BoothRentaldates ")
            sqlBuilder.Append(" WHERE brd_num_VendorId = @VendorId ")
            sqlBuilder.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            sqlBuilder.Append(" AND brd_num_DeletionLog = 0 ")
            sqlBuilder.Append(" AND brd_bln_Absentee = 0 ")
            sqlBuilder.Append(" AND brd_bln_Vacation = 0 ")
            ' Only monthly rentals (type 2) are selected. Otherwise the filters match the daily
            ' routine exactly.
            sqlBuilder.Append(" AND brd_num_RentalType = 2 ")

            If BoothExcluded <> "" Then
                sqlBuilder.Append(" AND brd_txt_BoothNumber not in (" & GetExcludedBoothParameters(BoothExcluded, sqlCmnd) & ") ")
            End If
            sqlBuilder.Append(" AND brd_txt_BoothNumber not in (select vci_txt_BoothNumber from VendorCheckIn ")
            sqlBuilder.Append(" where CONVERT(DATE, vci_dtm_CheckInDate, 101) =CONVERT(DATE, GETDATE(), 101) And vci_num_VendorId=@VendorId) ")
            sqlBuilder.Append(" ORDER BY brd_txt_BoothNumber ")

            sqlCmnd.CommandText = sqlBuilder.ToString
            sqlCmnd.CommandType = Data.CommandType.Text
            sqlCmnd.Parameters.AddWithValue("@VendorId", VendorId)
            'Gets the vendor check-in information for the monthly renters
            dataSet = New DataSet
            dataSet.Clear()

            sqlDataAdapter.SelectCommand = sqlCmnd
            sqlDataAdapter.Fill(dataSet)
            sqlCmnd.Parameters.Clear()
            If dataSet.Tables(0).Rows.Count > 0 Then
                intUpperBound = dataSet.Tables(0).Rows.Count
                ReDim aryBoothNumber(intUpperBound)
                ReDim aryRentalType(intUpperBound)
                ReDim aryBoothType(intUpperBound)
                ReDim aryCheckInFee(intUpperBound)

                ' This For loop covers the same indices, 0 to Rows.Count - 1, as the Do While loop
                ' in the daily routine.
                For intCtr = 0 To intUpperBound - 1
                    aryBoothNumber(intCtr) = dataSet.Tables(0).Rows(intCtr).Item(0).ToString
                    intRentalType = Convert.ToInt32(dataSet.Tables(0).Rows(intCtr).Item(1).ToString)
                    aryRentalType(intCtr) = ClsTransactions.GetRentalTypeInitials(dataSet.Tables(0).Rows(intCtr).Item(1).ToString)
                    aryBoothType(intCtr) = dataSet.Tables(0).Rows(intCtr).Item(2).ToString
                    ' As in the daily routine, the checked-in text is fetched again on every pass,
                    ' with the same VendorId and BoothExcluded.
                    strAlreadyCheckIN = CheckIfAlreadyCheckedINSymeto(VendorId, BoothExcluded)
                    If Not CompareboothswithCheckedinbooths(strAlreadyCheckIN, aryBoothNumber(intCtr)) Then
                        blnIsVendorCheckedIn = False
                    End If
                Next

            Else
                blnIsCheckIn = False
                ' The Finally below closes the connection before the jump lands at EndFunction.
                GoTo EndFunction
            End If
        Catch ex As Exception


            'catch exception.
            blnIsCheckIn = False
            GoTo EndFunction
        Finally
            connection.Close()
        End Try

        Dim sqlTrans As SqlTransaction
        connection.Open()
        ' The transaction is opened before the flag is tested. When the flag stays True, the If
        ' below is skipped, the transaction is left uncommitted with no commands run in it, and
        ' the close at EndFunction ends it.
        sqlTrans = connection.BeginTransaction()
        sqlCmnd.Connection = connection
        sqlCmnd.Transaction = sqlTrans
        'insert the vendor check-in records


        If blnIsVendorCheckedIn = False Then
            Try

                ' All booths are inserted in one transaction. A failure on any of them is handled
                ' by the Catch below.
                For intCtr = 0 To intUpperBound - 1
                    sqlBuilder.Clear()
                    sqlBuilder.Append(" INSERT INTO VendorCheckIN ")
                    sqlBuilder.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sqlBuilder.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName,vci_int_ReceiptID) ")
                    sqlBuilder.Append(" VALUES ")
                    sqlBuilder.Append(" (@VendorId, @CheckInDate, ")
                    sqlBuilder.Append(" @BoothNumber, @RentalTypeInitial, @PCName, @ReceiptID) ")
                    sqlCmnd.CommandText = sqlBuilder.ToString
                    sqlCmnd.CommandType = Data.CommandType.Text
                    sqlCmnd.Parameters.AddWithValue("@VendorId", VendorId)
                    sqlCmnd.Parameters.AddWithValue("@CheckInDate", strCheckInDate)
                    sqlCmnd.Parameters.AddWithValue("@BoothNumber", aryBoothNumber(intCtr))
                    sqlCmnd.Parameters.AddWithValue("@RentalTypeInitial", aryRentalType(intCtr))
                    sqlCmnd.Parameters.AddWithValue("@PCName", DeviceId)
                    sqlCmnd.Parameters.AddWithValue("@ReceiptID", strAcntRcptID)
                    sqlCmnd.ExecuteNonQuery()
                    sqlCmnd.Parameters.Clear()
                Next
                'commit the transaction
                sqlTrans.Commit()
                ' This is the only place this routine sets True, so success always means the
                ' inserts were committed.
                blnIsCheckIn = True


            Catch ex As Exception


                'roll back transaction
                sqlTrans.Rollback()
                ' The connection is closed and reopened so the receipt delete runs on a connection
                ' with no failed transaction attached.
                connection.Close()

                connection.Open()
                sqlCmnd.Connection = connection
                sqlTrans = connection.BeginTransaction()
                sqlCmnd.Transaction = sqlTrans
                ' The failing insert threw before its own Parameters.Clear ran, so the booth
                ' parameters from that row may still be attached. Clearing them here keeps the
                ' delete from carrying stale or duplicate names.
                sqlCmnd.Parameters.Clear()

                sqlBuilder.Clear()
                ' A failed check-in also removes the account receipt the caller passed in, so the
                ' caller should not expect that receipt row to remain after a False return from
                ' this branch.
                sqlBuilder.Append(" DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ")
                sqlCmnd.CommandText = sqlBuilder.ToString
                sqlCmnd.CommandType = Data.CommandType.Text
                sqlCmnd.Parameters.AddWithValue("@AccountReceiptId", strAcntRcptID)
                sqlCmnd.ExecuteNonQuery()
                sqlCmnd.Parameters.Clear()
                ' The delete is committed on its own. The check-in inserts stay rolled back while
                ' the receipt removal is kept.
                sqlTrans.Commit()
                ' If the delete or its commit throws, that exception leaves the function after the
                ' Finally closes the connection. The caller then gets an exception instead of
                ' False.
                blnIsCheckIn = False

            Finally
                connection.Close()

            End Try

        End If

' Reached by the early GoTo exits, after the inserts, and when the flag stayed True.
EndFunction:

        ' The connection is still open only when no insert was attempted, because the transaction
        ' phase opened it and only the Try block below closes it.
        If connection.State = ConnectionState.Open Then
            connection.Close()
        End If

        Return blnIsCheckIn

    End Function

    ''' <summary>
    ''' Matches the monthly routine line for line, but selects rental type 4. That covers the same
    ''' False result when all booths are already checked in, and the same receipt deletion after a
    ''' failed insert.
    ''' </summary>
    Public Shared Function Symeto_CheckInVendor_CMonthly(ByVal VendorId As Int32, ByVal DeviceId As String, ByVal PaymentAmount As Double, ByVal PaidAmount As Double, _
                                                            ByVal UserId As Integer, ByVal VendorName As String, ByVal BoothExcluded As String, ByVal strAcntRcptID As String) As Boolean
        Dim connection As New SqlConnection(_connStr)


        Dim blnIsCheckIn As Boolean = False
        Dim sqlCmnd As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter
        Dim dataSet As DataSet
        Dim dblChargesOnVendor As Double
        Dim dblNewReceiptAmount As Double
        Dim dblTotalAmountPaid, dblExcess, dblOriginalExcess, dblCreditAmount As Double
        Dim dblCheckInFee As Double
        Dim dblAmountPaid As Double
        Dim dblBalance As Double
        Dim blnSuccess, blnPaidOK As Boolean
        Dim dtmvcirunningtotal As Double = 0
        Dim strCheckInDate As DateTime
        Dim strCheckInTime As String
        Dim strCheckInDay As String
        Dim strLateFees As String
        Dim intVendor As Integer
        Dim intCtr As Integer
        Dim intRentalType As Integer = 0
        Dim intUpperBound As Integer
        Dim aryBoothNumber(1) As String
        Dim aryRentalType(1) As String
        Dim aryBoothType(1) As String
        Dim aryCheckInFee() As Double
        Dim sqlCommand As String
        Dim blnIsCheckedIn As Boolean
        Dim strMonth As String
        Dim strYear As String
        Dim currentDayName As String
        Dim strMonthYear As String
        Dim strCheckInMonthYear As String
        Dim sqlBuilder As New StringBuilder
        Dim blnIsVendorCheckedIn As Boolean
        Dim strAlreadyCheckIN As String
        Dim RentStartDate As DateTime
        Dim lateFeeStartDate As DateTime

        currentDayName = Date.Today.ToString("ddd")
        strCheckInTime = TimeOfDay.ToString("hh:mm:ss tt")
        strCheckInDate = Now
        strMonth = Date.Today.ToString("MMM")
        strYear = System.DateTime.Today.Year
        strMonthYear = Date.Today.Month
        If strMonthYear.Length = 1 Then
            strMonthYear = "0" & strMonthYear
        End If

        ' The year text followed by the zero-padded month, concatenated as strings, exactly as in
        ' the monthly routine.
        strCheckInMonthYear = strYear + strMonthYear
        Dim blnIsCheckedInSymeto As Boolean

        dblCheckInFee = 0.0
        dblExcess = 0.0
        dblCreditAmount = Convert.ToDouble(PaymentAmount)
        dblAmountPaid = Convert.ToDouble(PaidAmount)
        dblChargesOnVendor = 0.0
        dblNewReceiptAmount = Convert.ToDouble(PaidAmount)
        dblTotalAmountPaid = 0.0
        intRentalType = 0
        strAlreadyCheckIN = String.Empty
        blnIsVendorCheckedIn = True
        intCtr = 0
        'Creating DataSet to get renters information
        dataSet = New DataSet
        ' The same reset as in the monthly routine. If the select throws, the row count stays 0
        ' and no booth data is carried forward.
        ReDim aryBoothNumber(1)
        ReDim aryRentalType(1)
        ReDim aryBoothType(1)
        intUpperBound = 0
        ReDim aryCheckInFee(1)
        strAlreadyCheckIN = String.Empty
        blnIsVendorCheckedIn = True

        'Open Connection.
        connection.Open()
        sqlCmnd.Connection = connection

        Try
            sqlBuilder.Clear()
            sqlBuilder.Append(" SELECT ")
            sqlBuilder.Append(" brd_txt_BoothNumber, brd_num_RentalType, brd_txt_BoothType ")
            sqlBuilder.Append(" FROM BoothRentaldates ")
            sqlBuilder.Append(" WHERE brd_num_VendorId = @VendorId ")
            sqlBuilder.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            sqlBuilder.Append(" AND brd_num_DeletionLog = 0 ")
            sqlBuilder.Append(" AND brd_bln_Absentee = 0 ")
            sqlBuilder.Append(" AND brd_bln_Vacation = 0 ")
            ' Rental type 4 is the only difference in the selection from the monthly query.
            sqlBuilder.Append(" AND brd_num_RentalType = 4 ")

            If BoothExcluded <> "" Then
                sqlBuilder.Append(" AND brd_txt_BoothNumber not in (" & GetExcludedBoothParameters(BoothExcluded, sqlCmnd) & ") ")
            End If
            sqlBuilder.Append(" AND brd_txt_BoothNumber not in (select vci_txt_BoothNumber from VendorCheckIn ")
            sqlBuilder.Append(" where CONVERT(DATE, vci_dtm_CheckInDate, 101) =CONVERT(DATE, GETDATE(), 101) And vci_num_VendorId=@VendorId) ")
            sqlBuilder.Append(" ORDER BY brd_txt_BoothNumber ")

            sqlCmnd.CommandText = sqlBuilder.ToString
            sqlCmnd.CommandType = Data.CommandType.Text
            sqlCmnd.Parameters.AddWithValue("@VendorId", VendorId)
            'Gets the vendor check-in information for the monthly renters
            dataSet = New DataSet
            dataSet.Clear()

            sqlDataAdapter.SelectCommand = sqlCmnd
            sqlDataAdapter.Fill(dataSet)
            sqlCmnd.Parameters.Clear()
            If dataSet.Tables(0).Rows.Count > 0 Then
                intUpperBound = dataSet.Tables(0).Rows.Count
                ReDim aryBoothNumber(intUpperBound)
                ReDim aryRentalType(intUpperBound)
                ReDim aryBoothType(intUpperBound)
                ReDim aryCheckInFee(intUpperBound)

                For intCtr = 0 To intUpperBound - 1
                    aryBoothNumber(intCtr) = dataSet.Tables(0).Rows(intCtr).Item(0).ToString
                    intRentalType = Convert.ToInt32(dataSet.Tables(0).Rows(intCtr).Item(1).ToString)
                    aryRentalType(intCtr) = ClsTransactions.GetRentalTypeInitials(dataSet.Tables(0).Rows(intCtr).Item(1).ToString)
                    aryBoothType(intCtr) = dataSet.Tables(0).Rows(intCtr).Item(2).ToString
                    ' The checked-in text is fetched again for each row, with the same arguments
                    ' every time.
                    strAlreadyCheckIN = CheckIfAlreadyCheckedINSymeto(VendorId, BoothExcluded)
                    If Not CompareboothswithCheckedinbooths(strAlreadyCheckIN, aryBoothNumber(intCtr)) Then
                        blnIsVendorCheckedIn = False
                    End If
                Next

            Else
                blnIsCheckIn = False
                GoTo EndFunction
            End If
        Catch ex As Exception


            'catch exception.
            blnIsCheckIn = False
            GoTo EndFunction
        Finally
            connection.Close()
        End Try

        Dim sqlTrans As SqlTransaction
        connection.Open()
        ' The transaction is left uncommitted with no commands run in it when every booth is
        ' already in the checked-in text, and the EndFunction close then ends it.
        sqlTrans = connection.BeginTransaction()
        sqlCmnd.Connection = connection
        sqlCmnd.Transaction = sqlTrans
        'insert the vendor check-in records


        If blnIsVendorCheckedIn = False Then
            Try

                For intCtr = 0 To intUpperBound - 1
                    sqlBuilder.Clear()
                    sqlBuilder.Append(" INSERT INTO VendorCheckIN ")
                    sqlBuilder.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sqlBuilder.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName,vci_int_ReceiptID) ")
                    sqlBuilder.Append(" VALUES ")
                    sqlBuilder.Append(" (@VendorId, @CheckInDate, ")
                    sqlBuilder.Append(" @BoothNumber, @RentalTypeInitial, @PCName, @ReceiptID) ")
                    sqlCmnd.CommandText = sqlBuilder.ToString
                    sqlCmnd.CommandType = Data.CommandType.Text
                    sqlCmnd.Parameters.AddWithValue("@VendorId", VendorId)
                    sqlCmnd.Parameters.AddWithValue("@CheckInDate", strCheckInDate)
                    sqlCmnd.Parameters.AddWithValue("@BoothNumber", aryBoothNumber(intCtr))
                    sqlCmnd.Parameters.AddWithValue("@RentalTypeInitial", aryRentalType(intCtr))
                    sqlCmnd.Parameters.AddWithValue("@PCName", DeviceId)
                    sqlCmnd.Parameters.AddWithValue("@ReceiptID", strAcntRcptID)
                    sqlCmnd.ExecuteNonQuery()
                    sqlCmnd.Parameters.Clear()
                Next
                'commit the transaction
                sqlTrans.Commit()
                blnIsCheckIn = True


            Catch ex As Exception


                'roll back transaction
                sqlTrans.Rollback()
                ' The connection is reset before the receipt delete, as in the monthly routine.
                connection.Close()

                connection.Open()
                sqlCmnd.Connection = connection
                sqlTrans = connection.BeginTransaction()
                sqlCmnd.Transaction = sqlTrans
                ' Clears any booth parameters left by the insert that threw before reaching its
                ' own clear.
                sqlCmnd.Parameters.Clear()

                sqlBuilder.Clear()
                ' Removes the AccountReceipts row whose id the caller passed, so a failed check-in
                ' does not keep that receipt.
                sqlBuilder.Append(" DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ")
                sqlCmnd.CommandText = sqlBuilder.ToString
                sqlCmnd.CommandType = Data.CommandType.Text
                sqlCmnd.Parameters.AddWithValue("@AccountReceiptId", strAcntRcptID)
                sqlCmnd.ExecuteNonQuery()
                sqlCmnd.Parameters.Clear()
                ' The delete is committed separately from the rolled-back inserts. If it throws,
                ' the exception reaches the caller instead of a False result.
                sqlTrans.Commit()
                blnIsCheckIn = False

            Finally
                connection.Close()

            End Try

        End If

EndFunction:
        ' Closes the connection on the path where no insert ran, because the transaction phase
        ' opened it and nothing else closed it.
        If connection.State = ConnectionState.Open Then
            connection.Close()
        End If
        Return blnIsCheckIn

    End Function

    ''' <summary>
    ''' Follows the two-phase pattern for rental type 3, comparing booths against a checked-in text
    ''' fetched once before the connection opens. Like the monthly routines, it returns False when
    ''' every booth is already in that text. When an insert fails, it only rolls back and returns
    ''' False, and no receipt row is deleted.
    ''' </summary>
    Public Shared Function Symeto_CheckInVendor_Weekly(ByVal VendorId As Int32, ByVal DeviceId As String, ByVal PaymentAmount As Double, ByVal PaidAmount As Double, _
                                                          ByVal UserId As Integer, ByVal VendorName As String, ByVal BoothExcluded As String, ByVal strAcntRcptID As String) As Boolean
        Dim connection As New SqlConnection(_connStr)

        Dim blnIsCheckIn As Boolean = False
        Dim sqlCmnd As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter
        Dim dataSet, dataSet2 As DataSet
        Dim dblChargesOnVendor As Double
        Dim dblNewReceiptAmount As Double
        Dim dblTotalAmountPaid, dblOriginalExcess, dblExcess, dblCreditAmount As Double
        Dim dblCheckInFee As Double
        Dim dblAmountPaid As Double
        Dim dblBalance As Double
        Dim blnSuccess, blnPaidOK As Boolean
        Dim dtmvcirunningtotal As Double = 0
        Dim strCheckInDate As DateTime
        Dim strCheckInTime As String
        Dim strCheckInDay As String
        Dim strLateFees As String
        Dim intVendor As Integer
        Dim intCtr As Integer
        Dim intRentalType As Integer = 0
        Dim intUpperBound As Integer
        Dim aryBoothNumber(1) As String
        Dim aryRentalType(1) As String
        Dim aryBoothType(1) As String
        Dim aryCheckInFee() As Double
        Dim sqlCommand As String
        Dim blnIsCheckedIn As Boolean
        Dim strMonth As String
        Dim strYear As String
        Dim currentDayName As String
        Dim strMonthYear As String
        Dim strCheckInMonthYear As String
        Dim sqlBuilder As New StringBuilder
        Dim blnIsVendorCheckedIn As Boolean
        Dim strAlreadyCheckIN As String
        Dim RentStartDate As DateTime
        Dim lateFeeStartDate As DateTime
        ' Per-booth arrays in addition to the ones the other routines keep. They are resized to
        ' the row count together with the booth arrays.
        Dim arystrRcptdtKey(1) As Integer
        Dim dblPaymentAmt As Double = 0.0
        Dim intAccountRcptDetailId As Integer = 0
        Dim dblAmountReceived As Double = 0.0
        Dim aryCreditdtKey(1) As Integer
        Dim aryCreditAmt(1) As Double
        Dim intCreditRcptDetailId As Integer = 0
        Dim arystrRcptHkKey(1) As Integer
        Dim dblCreditAmttoRev As Double = 0.0
        Dim intCreditDecodeId As Integer = 0
        'Initialize variables for the amount of money the vendor has paid
        'and what he owes for rent fees and late fees.
        blnIsVendorCheckedIn = True
        intCtr = 0
        dblExcess = 0.0
        dblCreditAmount = Convert.ToDouble(PaymentAmount)
        dblAmountPaid = Convert.ToDouble(PaidAmount)
        ' Here the receipt amount starts from PaymentAmount, whereas the other three routines
        ' start it from PaidAmount.
        dblNewReceiptAmount = dblCreditAmount
        dblCreditAmttoRev = 0.0

        'Creating DataSet to get renters information
        dataSet = New DataSet
        dataSet2 = New DataSet
        intUpperBound = 0

        intRentalType = 0

        currentDayName = Date.Today.ToString("ddd")
        strCheckInTime = TimeOfDay.ToString("hh:mm:ss tt")
        strCheckInDate = Now
        strMonth = Date.Today.ToString("MMM")
        strYear = System.DateTime.Today.Year
        strMonthYear = Date.Today.Month
        If strMonthYear.Length = 1 Then
            strMonthYear = "0" & strMonthYear
        End If

        strCheckInMonthYear = strYear + strMonthYear

        ' Fetched once, before the connection is opened, and reused for every booth in the
        ' loop below.
        strAlreadyCheckIN = CheckIfAlreadyCheckedINSymeto(VendorId, BoothExcluded)


        'Open Connection.

        connection.Open()
        ' From here on the read phase matches the other routines. The exclusion and
        ' already-checked-in filters are the same, and only the rental type value differs.
        sqlCmnd.Connection = connection
        Try
            sqlBuilder.Clear()
            sqlBuilder.Append(" SELECT ")
            sqlBuilder.Append(" brd_txt_BoothNumber, brd_num_RentalType, brd_txt_BoothType ")
            sqlBuilder.Append(" FROM BoothRentaldates ")
            sqlBuilder.Append(" WHERE brd_num_VendorId = @VendorId ")
            sqlBuilder.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            sqlBuilder.Append(" AND brd_num_DeletionLog = 0 ")
            sqlBuilder.Append(" AND brd_bln_Absentee = 0 ")
            sqlBuilder.Append(" AND brd_bln_Vacation = 0 ")
            ' Only weekly rentals (type 3) are selected.
            sqlBuilder.Append(" AND brd_num_RentalType = 3 ")

            If BoothExcluded <> "" Then
                sqlBuilder.Append(" AND brd_txt_BoothNumber not in (" & GetExcludedBoothParameters(BoothExcluded, sqlCmnd) & ") ")
            End If
            sqlBuilder.Append(" AND brd_txt_BoothNumber not in (select vci_txt_BoothNumber from VendorCheckIn ")
            sqlBuilder.Append(" where CONVERT(DATE, vci_dtm_CheckInDate, 101) =CONVERT(DATE, GETDATE(), 101) And vci_num_VendorId=@VendorId) ")
            sqlBuilder.Append(" ORDER BY brd_txt_BoothNumber ")
            sqlCmnd.CommandText = sqlBuilder.ToString
            sqlCmnd.CommandType = Data.CommandType.Text
            sqlCmnd.Parameters.AddWithValue("@VendorId", VendorId)
            'get the vendor check-in information for the weekly renters.
            dataSet2 = New DataSet
            dataSet2.Clear()
            sqlDataAdapter.SelectCommand = sqlCmnd
            ' The result goes into dataSet2. The dataSet object created above is not filled in
            ' this routine.
            sqlDataAdapter.Fill(dataSet2)
            sqlCmnd.Parameters.Clear()
            If dataSet2.Tables(0).Rows.Count > 0 Then
                ' ReDim again leaves Rows.Count + 1 slots in each array. The loop writes indices 0
                ' to Rows.Count - 1.
                intUpperBound = dataSet2.Tables(0).Rows.Count
                ReDim aryBoothNumber(intUpperBound)
                ReDim aryRentalType(intUpperBound)
                ReDim aryBoothType(intUpperBound)
                ReDim aryCheckInFee(intUpperBound)
                ReDim arystrRcptdtKey(intUpperBound)
                ReDim aryCreditdtKey(intUpperBound)
                ReDim aryCreditAmt(intUpperBound)
                ReDim arystrRcptHkKey(intUpperBound)

                For intCtr = 0 To intUpperBound - 1
                    aryBoothNumber(intCtr) = dataSet2.Tables(0).Rows(intCtr).Item(0).ToString
                    intRentalType = Convert.ToInt32(dataSet2.Tables(0).Rows(intCtr).Item(1).ToString)
                    ' Holds the same rental type number as intRentalType, parsed from column 1 of
                    ' the row.
                    arystrRcptHkKey(intCtr) = Convert.ToInt32(dataSet2.Tables(0).Rows(intCtr).Item(1).ToString)
                    aryRentalType(intCtr) = ClsTransactions.GetRentalTypeInitials(dataSet2.Tables(0).Rows(intCtr).Item(1).ToString)
                    aryBoothType(intCtr) = dataSet2.Tables(0).Rows(intCtr).Item(2).ToString


                    ' Same test as the other routines. One booth missing from the list is enough
                    ' to insert every booth.
                    If Not CompareboothswithCheckedinbooths(strAlreadyCheckIN, aryBoothNumber(intCtr)) Then
                        blnIsVendorCheckedIn = False
                    End If
                Next

            Else
                blnIsCheckIn = False
                ' The Finally below closes the connection before the jump lands at EndFunction.
                ' The result is False.
                GoTo EndFunction
            End If
        Catch ex As Exception


            'catch exception.
            blnIsCheckIn = False
            GoTo EndFunction
        Finally
            connection.Close()
        End Try

        Dim sqlTrans As SqlTransaction
        connection.Open()
        ' As in the monthly routines, the transaction is opened before the flag is tested and is
        ' left uncommitted when no insert runs.
        sqlTrans = connection.BeginTransaction()
        sqlCmnd.Connection = connection
        sqlCmnd.Transaction = sqlTrans

        'insert the vendor check-in records
        If blnIsVendorCheckedIn = False Then
            Try
                ' One insert per selected booth, all sharing this call's timestamp, device id and
                ' receipt id.
                For intCtr = 0 To intUpperBound - 1
                    sqlBuilder.Clear()
                    sqlBuilder.Append(" INSERT INTO VendorCheckIN ")
                    sqlBuilder.Append(" (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sqlBuilder.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName,vci_int_ReceiptID) ")
                    sqlBuilder.Append(" VALUES ")
                    sqlBuilder.Append(" (@VendorId, @CheckInDate, ")
                    sqlBuilder.Append(" @BoothNumber, @RentalTypeInitial, @PCName,@ReceiptID) ")
                    sqlCmnd.CommandText = sqlBuilder.ToString
                    sqlCmnd.CommandType = Data.CommandType.Text
                    sqlCmnd.Parameters.AddWithValue("@VendorId", VendorId)
                    sqlCmnd.Parameters.AddWithValue("@CheckInDate", strCheckInDate)
                    sqlCmnd.Parameters.AddWithValue("@BoothNumber", aryBoothNumber(intCtr))
                    sqlCmnd.Parameters.AddWithValue("@RentalTypeInitial", aryRentalType(intCtr))
                    sqlCmnd.Parameters.AddWithValue("@PCName", DeviceId)
                    sqlCmnd.Parameters.AddWithValue("@ReceiptID", strAcntRcptID)
                    sqlCmnd.ExecuteNonQuery()
                    sqlCmnd.Parameters.Clear()


                Next
                ' The commit happens only after every booth has been inserted. The True result
                ' below depends on it.
                sqlTrans.Commit()
                blnIsCheckIn = True
            Catch ex As Exception
                'roll back transaction
                sqlTrans.Rollback()
                ' The connection is closed right after the rollback. The Finally closes it again,
                ' and calling Close on an already closed SqlConnection does nothing.
                connection.Close()

                ' Unlike the monthly routines, this failure path leaves the account receipt
                ' untouched.
                blnIsCheckIn = False
            Finally
                connection.Close()
            End Try
        End If
EndFunction:
        ' Closes the connection opened for the transaction phase when the flag stayed True and the
        ' insert block was skipped.
        If connection.State = ConnectionState.Open Then
            connection.Close()
        End If
        Return blnIsCheckIn

    End Function
#End Region

    'Adds one parameter for each booth in the comma separated list and returns the parameter names.
    Private Shared Function GetExcludedBoothParameters(ByVal BoothExcluded As String, ByVal sqlCmnd As SqlCommand) As String
        ' Splits only on commas. For example, "A1, 'B2'" becomes "A1" and " 'B2'". After the space
        ' trim and then the quote trim, the second value is B2. Empty items between commas become
        ' empty-string parameters.
        Dim aryExcluded() As String = BoothExcluded.Split(","c)
        ' The upper bound is Length - 1, so there is exactly one name slot per split item.
        Dim aryNames(aryExcluded.Length - 1) As String
        For intIdx As Integer = 0 To aryExcluded.Length - 1
            ' Names are numbered from 0, so two booths give @ExcludedBooth0 and @ExcludedBooth1.
            ' They stay unique within a command because each routine clears the parameters after
            ' the select.
            aryNames(intIdx) = "@ExcludedBooth" & intIdx
            ' The values go in as parameters rather than being pasted into the SQL text. Single
            ' quotes the caller wraps around a booth number are trimmed only from the ends, after
            ' the whitespace.
            sqlCmnd.Parameters.AddWithValue(aryNames(intIdx), aryExcluded(intIdx).Trim().Trim("'"c))
        Next
        ' Returns the names joined with commas, such as "@ExcludedBooth0,@ExcludedBooth1", ready
        ' to sit inside the caller's NOT IN parentheses.
        Return String.Join(",", aryNames)
    End Function

End Class
