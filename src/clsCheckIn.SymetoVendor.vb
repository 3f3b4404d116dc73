' Checks a vendor in for today's market. It stops if the market is closed, then lists today's
' booth rentals for the vendor, leaving out rows that are deleted, absent, on vacation, excluded
' by the caller or already checked in, and flags which rental types (1 to 4) appear. When a paid
' amount is given, a payment receipt is recorded first. Its number goes to the per-type check-in
' helper for each flagged type and then to the reserved-booth check-in. The result is True only if
' every helper that ran and the reserved-booth step succeed, and any exception inside the Try
' gives False.
Imports System.Data.SqlClient
Imports System
Imports System.Math
Imports System.Text
Imports System.Web.UI


Partial Public Class clsCheckIn

    Public Shared Function Symeto_CheckInVendor(VendorId As String, DeviceId As String, PaymentAmount As String, PaidAmount As String, UserId As String, BoothExcluded As String) As Boolean
        Dim connection As New SqlConnection(_connStr)

        Dim blTran, blDaily, blMonthly, blCMonthly, blWeekly, blReserveBooth As Boolean
        blTran = False
        Dim sqlCmd As New SqlCommand
        Dim sqlDa As New SqlDataAdapter
        Dim decPayment, decPaidAmount As Double
        Dim dsVendor As DataSet
        Dim intCount As Integer
        Dim sbSQL As New System.Text.StringBuilder
        Dim sbAfterEffect As New StringBuilder
        dsVendor = New DataSet

        ' Runs before the Try, so a non-numeric VendorId, PaymentAmount, PaidAmount or UserId
        ' throws to the caller instead of returning False.
        VendorId = Convert.ToInt32(VendorId)

        decPayment = Convert.ToDouble(PaymentAmount)
        decPaidAmount = Convert.ToDouble(PaidAmount)
        UserId = Convert.ToInt32(UserId)

        blDaily = False
        blMonthly = False
        blWeekly = False
        blCMonthly = False

        ' These start True so that a rental type the vendor does not have today counts as success
        ' in the combined check further down.
        Dim boolDaily = True
        Dim boolMonthly = True
        Dim boolWeekly = True
        Dim boolCMonthly = True

        Dim Comments As String = String.Empty

        Dim rentalType(1) As Integer
        Dim sReceiptNumber, AlreadyCounted As String
        Dim bIsMarketOpen, ReserveBoothCheckIn As Boolean

        ' This returns before any connection is opened when today's weekday validates to zero or
        ' less.
        If clsGeneral.ValidateMarketDay(Weekday(Now)) <= 0 Then
            'Market is closed
            Return False
        End If

        ' The returned text is passed unchanged to the receipt step and to every check-in helper.
        Comments = clsGeneral.ValidateVendorID(VendorId)
        If connection.State = ConnectionState.Open Then connection.Close()
        connection.Open()

        sqlCmd.Connection = connection
        Try
            sbSQL.Clear()
            sbSQL.Append(" SELECT ")
            sbSQL.Append(" brd_num_RentalType ")
            sbSQL.Append(" FROM BoothRentaldates ")
            sbSQL.Append(" WHERE brd_num_VendorId = @VendorId ")
            ' Converting both sides to DATE compares calendar days only, so the time of day of the
            ' rental date is ignored.
            sbSQL.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            sbSQL.Append(" AND brd_num_DeletionLog = 0 ")
            sbSQL.Append(" AND brd_bln_Absentee = 0 ")
            sbSQL.Append(" AND brd_bln_Vacation = 0 ")

            'Exclude the stickered vendor booths from the rental dates.
            If BoothExcluded <> "" Then
                ' For "'A1', 'B2'", spaces and then single quotes are trimmed, giving @Booth0 = A1
                ' and @Booth1 = B2 and the clause "not in (@Booth0,@Booth1)".
                Dim excludedBooths() As String = BoothExcluded.Split(","c)
                Dim excludedParams As New List(Of String)
                For intExcluded = 0 To excludedBooths.Length - 1
                    excludedParams.Add("@Booth" & intExcluded)
                    sqlCmd.Parameters.AddWithValue("@Booth" & intExcluded, excludedBooths(intExcluded).Trim().Trim("'"c))
                Next
                sbSQL.Append(" AND brd_txt_BoothNumber not in (" + String.Join(",", excludedParams) + ") ")
            End If

            ' Booths the vendor has already checked in today are skipped, so calling this again
            ' does not pick up the same rentals twice.
            sbSQL.Append(" AND brd_txt_BoothNumber not in (select vci_txt_BoothNumber from VendorCheckIn ")
            sbSQL.Append(" where CONVERT(DATE, vci_dtm_CheckInDate, 101) =CONVERT(DATE, GETDATE(), 101) And vci_num_VendorId=@VendorId) ")

            sbSQL.Append(" ORDER BY brd_txt_BoothNumber ")

            sqlCmd.CommandText = sbSQL.ToString
            sqlCmd.CommandType = CommandType.Text

            sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)

            dsVendor = New DataSet
            dsVendor.Clear()

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(dsVendor)
            sqlCmd.Parameters.Clear()
            ' The steps below open their own connections.
            connection.Close()


            ' Store the rental types returned from the query
            ' in an array and flag each rental type found.
            '-----------------------------------------------------------
            If dsVendor.Tables(0).Rows.Count > 0 Then
                intCount = dsVendor.Tables(0).Rows.Count

                Dim intArray(intCount) As Integer

                For intIteratorArray = 0 To intCount - 1
                    ' A type value outside 1 to 4 sets no flag. Repeated types set the same flag,
                    ' so each helper runs at most once per call.
                    intArray(intIteratorArray) = Convert.ToInt32(dsVendor.Tables(0).Rows(intIteratorArray)(0).ToString)

                    If intArray(intIteratorArray) = 1 Then
                        blDaily = True
                    ElseIf intArray(intIteratorArray) = 2 Then
                        blMonthly = True
                    ElseIf intArray(intIteratorArray) = 3 Then
                        blWeekly = True
                    ElseIf intArray(intIteratorArray) = 4 Then
                        blCMonthly = True
                    End If
                Next
            End If

behindtheyellowline:
            sReceiptNumber = ""

            ' Without a payment the receipt number stays empty, and that empty value is what the
            ' helpers receive.
            If decPaidAmount > 0 Then
                sReceiptNumber = Symeto_CheckInVendor_AddPaymentReceipt(VendorId, DeviceId, decPayment, decPaidAmount, UserId, Comments, BoothExcluded)
            End If

            ' The receipt step signals failure with the text "False". Returning here still runs
            ' the Finally block, and no check-in helper is called.
            If sReceiptNumber = "False" Then Return False

            If blDaily = True Then
                boolDaily = Symeto_CheckInVendor_Daily(VendorId, DeviceId, decPayment, decPaidAmount, UserId, Comments, BoothExcluded, sReceiptNumber)
            End If

            If blMonthly = True Then
                boolMonthly = Symeto_CheckInVendor_Monthly(VendorId, DeviceId, decPayment, decPaidAmount, UserId, Comments, BoothExcluded, sReceiptNumber)
            End If

            If blWeekly = True Then
                boolWeekly = Symeto_CheckInVendor_Weekly(VendorId, DeviceId, decPayment, decPaidAmount, UserId, Comments, BoothExcluded, sReceiptNumber)
            End If

            If blCMonthly = True Then
                boolCMonthly = Symeto_CheckInVendor_CMonthly(VendorId, DeviceId, decPayment, decPaidAmount, UserId, Comments, BoothExcluded, sReceiptNumber)
            End If

            If boolDaily = True And boolMonthly = True And boolWeekly = True And boolCMonthly = True Then
                blTran = True
            Else
                blTran = False
            End If

            ' This runs even when a per-type helper failed, and its own failure also makes the
            ' overall result False.
            ReserveBoothCheckIn = SymetoCheckInReservedBooths(VendorId, BoothExcluded, DeviceId, sReceiptNumber)

            If ReserveBoothCheckIn = False Then blTran = False

        Catch ex As Exception
            ' The exception is swallowed, so callers see only False, with no detail about the
            ' error.
            blTran = False
        Finally
            connection.Close()
        End Try


        Return blTran

    End Function


End Class
