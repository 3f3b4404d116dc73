' Records a payment sent from an Android device against a vendor's account, and sends email over
' SMTP. The payment path runs in phases on one connection that is opened and closed around each
' step. It first reads the vendor's bookable booths for today. It then commits a new
' AccountReceipts row and reads that row's id back. A second transaction spreads the paid amount
' over the vendor's unpaid PaymentByServiceDate groups, adds a Payments row and updates the
' vendor's on-account balance. A failure in that last phase deletes the already committed receipt,
' and failures are reported by returning the text "False" instead of an id. The mail class takes
' its subject, body and attachment path from public fields set before Sendemail is called, and its
' server and credentials from application settings.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.UI.WebControls

Partial Public Class clsCheckIn

#Region "Android"

    ''' <summary>
    ''' Returns the new receipt id as text, or "False" when a phase throws or the receipt can't be
    ''' found again. PaymentAmount only helps decide whether a receipt is written; every amount
    ''' stored comes from PaidAmount. When neither amount is above zero, no receipt is made and
    ''' nothing is allocated. The empty second transaction then commits and the result is "0", the
    ''' unset AccountReceiptId1.
    ''' </summary>
    Public Shared Function Symeto_CheckInVendor_AddPaymentReceipt(ByVal VendorId As Integer, _
                        ByVal DeviceId As String, _
                        ByVal PaymentAmount As Double, _
                        ByVal PaidAmount As Double, _
                        ByVal UserId As Integer, ByVal VendorName As String, _
                        ByVal BoothExcluded As String) As String
        Dim connection As New SqlConnection(_connStr)

        ' Holds the text that is returned, and stays "False" until the final commit succeeds.
        Dim AccountReceiptId As String = "False"
        Dim cmd As New SqlCommand()
        Dim da As New SqlDataAdapter
        Dim dt As Date
        Dim TimeOfDay As String
        Dim strSQL As New StringBuilder
        Dim ds1 As New DataSet
        Dim AllBoothNumbers(1) As String
        Dim AllRentalTypes(1) As String
        Dim AllBoothTypes(1) As String
        Dim VendorBoothNumber As Integer = 0
        Dim AllPaymentsIssued(1) As Double
        Dim FireInspTotalAmount As String = String.Empty
        Dim IsVacationDay As Boolean = False
        Dim IsOpen As Boolean = False
        Dim RentalType As Integer = 0
        Dim AmtPaid As Double = Convert.ToDouble(PaymentAmount)
        Dim RecoveryAmount As Double = Convert.ToDouble(PaidAmount)
        Dim AccountReceiptId1 As Integer = 0
        Dim Discount As Double = 0
        Dim RecvAmt As Double = Convert.ToDouble(PaidAmount)
        Dim TotalAmountPaid As Double = 0
        Dim DayVar As String = Today.ToString("ddd")
        ' The time is cut to whole seconds with an AM/PM marker. The same string is written into
        ' the receipt and later used to look it up, so it must not be rebuilt between those steps.
        TimeOfDay = DateAndTime.TimeOfDay.ToString("hh:mm:ss tt")
        dt = Now
        Dim MonthStr As String = Today.ToString("MMM")
        Dim yr As String = CInt(Date.Today.Year)
        Dim mnth As String = CInt(Today.Month)
        ' Pads a one-digit month, so month 3 becomes "03" and AllBoothNumbers2 is the four-digit
        ' year followed by two month digits.
        If mnth.Length = 1 Then mnth = "0" & mnth
        Dim AllBoothNumbers2 As String = yr & mnth

        ' Each phase opens the connection and its Finally closes it, so every later phase
        ' must open it again and reattach cmd.
        connection.Open()
        cmd.Connection = connection

        'Verify booth(s) is available to check in
        Try
            strSQL.Clear()

            strSQL.Append(" SELECT ")
            strSQL.Append(" brd_txt_BoothNumber, brd_num_RentalType, brd_txt_BoothType ")
            strSQL.Append(" FROM BoothRentaldates ")
            strSQL.Append(" WHERE brd_num_VendorId = @VendorId ")
            ' Style-101 conversion to DATE compares calendar days only, so a rental stamped at any
            ' hour of today matches.
            strSQL.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            strSQL.Append(" AND brd_num_DeletionLog = 0 ")
            strSQL.Append(" AND brd_bln_Absentee = 0 ")
            strSQL.Append(" AND brd_bln_Vacation = 0 ")
            ' Each excluded booth is bound as its own parameter after spaces and single quotes are
            ' trimmed. For example, "'A1', 'B2'" binds @ExcludedBooth0 = A1 and @ExcludedBooth1 =
            ' B2, and the SQL gets "not in (@ExcludedBooth0, @ExcludedBooth1)".
            If BoothExcluded <> "" Then
                Dim ExcludedBooths() As String = BoothExcluded.Split(","c)
                Dim ExcludedParams As New List(Of String)
                For b As Integer = 0 To ExcludedBooths.Length - 1
                    ExcludedParams.Add("@ExcludedBooth" & b)
                    cmd.Parameters.AddWithValue("@ExcludedBooth" & b, ExcludedBooths(b).Trim().Trim("'"c))
                Next
                strSQL.Append(" AND brd_txt_BoothNumber not in (" & String.Join(", ", ExcludedParams) & ") ")
            End If
            ' Leaves out booths this vendor has already checked into today.
            strSQL.Append(" AND brd_txt_BoothNumber not in (select vci_txt_BoothNumber from VendorCheckIn ")
            strSQL.Append(" where CONVERT(DATE, vci_dtm_CheckInDate, 101) =CONVERT(DATE, GETDATE(), 101) And vci_num_VendorId=@VendorId) ")
            strSQL.Append(" ORDER BY brd_txt_BoothNumber ")

            cmd.CommandText = strSQL.ToString
            cmd.CommandType = CommandType.Text
            cmd.Parameters.AddWithValue("@VendorId", VendorId)

            ds1 = New DataSet
            ds1.Clear()
            da.SelectCommand = cmd
            da.Fill(ds1)

            ' The same SqlCommand is reused by every phase, so its parameters are cleared before
            ' the next statement adds ones with the same names.
            cmd.Parameters.Clear()

            If ds1.Tables(0).Rows.Count > 0 Then

                VendorBoothNumber = ds1.Tables(0).Rows.Count
                ' VB upper bounds are inclusive, so each array gets Count + 1 slots and only
                ' indexes 0 to Count - 1 are filled below.
                ReDim AllBoothNumbers(VendorBoothNumber)
                ReDim AllRentalTypes(VendorBoothNumber)
                ReDim AllBoothTypes(VendorBoothNumber)
                ReDim AllPaymentsIssued(VendorBoothNumber)

                For x As Integer = 0 To VendorBoothNumber - 1
                    AllBoothNumbers(x) = ds1.Tables(0).Rows(x)(0).ToString
                    RentalType = Convert.ToInt32(ds1.Tables(0).Rows(x)(1).ToString)
                    AllRentalTypes(x) = ClsTransactions.GetRentalTypeInitials(ds1.Tables(0).Rows(x)(1).ToString)
                    AllBoothTypes(x) = ds1.Tables(0).Rows(x)(2).ToString
                Next
            End If
            ' Runs before the Finally below closes the connection, and its result is kept in
            ' FireInspTotalAmount.
            FireInspTotalAmount = CheckIfAlreadyCheckedINSymeto(VendorId, BoothExcluded)
        Catch ex As Exception
            ' A failure while reading ends the call before anything has been written.
            AccountReceiptId = "False"
            Return AccountReceiptId
        Finally
            connection.Close()
        End Try

        connection.Open()
        ' This transaction carries the receipt insert. When no receipt is written, it carries the
        ' allocation phase instead.
        Dim tran As SqlTransaction = connection.BeginTransaction()
        cmd.Connection = connection
        cmd.Transaction = tran

        'Get Vendor Prior Balance Amount
        TotalAmountPaid = CDbl(ClsVendors.GetVendorBalanceDue(VendorId))
        ' The balance due is negated into a prior balance; a balance due of 20 gives -20. That
        ' value is stored on the receipt and reused in the on-account update.
        TotalAmountPaid = TotalAmountPaid * -1D

        If IsVacationDay = False Then

            If PaymentAmount > 0 Or PaidAmount > 0 Then
                Try

                    strSQL.Clear()
                    strSQL.Append(" INSERT INTO AccountReceipts ")
                    strSQL.Append(" (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, arc_cur_RentalChg, ")
                    strSQL.Append(" arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, arc_cur_PriorBalance, ")
                    strSQL.Append(" arc_num_UserId, arc_cur_RecoveryAmount, arc_num_RentalType, ")
                    strSQL.Append(" arc_dtm_SystemDate, arc_bln_ReservedOnly, arc_txt_PCName, ")
                    strSQL.Append(" arc_dtm_SystemTime,arc_bln_payment,arc_mem_Notes) ")
                    strSQL.Append(" VALUES ")
                    ' Style 101 turns the date into mm/dd/yyyy text, which drops the time part;
                    ' the time is kept separately in arc_dtm_SystemTime.
                    strSQL.Append(" (@VendorId, @VendorName, CONVERT(VARCHAR(12), @BillDate, 101), @RentalCharge, ")
                    strSQL.Append(" @OtherCharge, @PaidAmount, @IsOpen, @PriorBalance, ")
                    strSQL.Append(" @UserId, @RecoveryAmount, @RentalType, ")
                    strSQL.Append(" CONVERT(VARCHAR(12), @SystemDate, 101), @ReserverdOnly, @PCName, ")
                    strSQL.Append(" @SystemTime, @Payment, @RentalNotes) ")

                    cmd.CommandText = strSQL.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@VendorName", VendorName)
                    cmd.Parameters.AddWithValue("@BillDate", dt)
                    ' The receipt carries no rental or other charge. Its paid amount, recovery
                    ' amount and prior balance hold the payment, with RentalType fixed at 2 and
                    ' the payment flag set.
                    cmd.Parameters.AddWithValue("@RentalCharge", 0)
                    cmd.Parameters.AddWithValue("@OtherCharge", 0)
                    cmd.Parameters.AddWithValue("@PaidAmount", RecvAmt)
                    cmd.Parameters.AddWithValue("@IsOpen", IsOpen)
                    cmd.Parameters.AddWithValue("@PriorBalance", TotalAmountPaid)
                    cmd.Parameters.AddWithValue("@UserId", UserId)
                    cmd.Parameters.AddWithValue("@RecoveryAmount", RecoveryAmount)
                    cmd.Parameters.AddWithValue("@RentalType", 2)
                    cmd.Parameters.AddWithValue("@SystemDate", dt)
                    cmd.Parameters.AddWithValue("@ReserverdOnly", False)
                    cmd.Parameters.AddWithValue("@PCName", DeviceId)
                    cmd.Parameters.AddWithValue("@SystemTime", TimeOfDay)
                    cmd.Parameters.AddWithValue("@Payment", True)
                    cmd.Parameters.AddWithValue("@RentalNotes", "Payment made from Android")

                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    ' The receipt is committed on its own so the id lookup, which runs on a fresh
                    ' open without a transaction, can read it. For the same reason, the failure
                    ' path at the end deletes the row explicitly, because a rollback cannot remove
                    ' it.
                    tran.Commit()
                Catch ex As Exception
                    tran.Rollback()
                    AccountReceiptId = "False"
                    Return AccountReceiptId
                Finally
                    connection.Close()
                End Try

                'Get AccountReceiptId for the CheckIn
                connection.Open()
                cmd.Connection = connection
                Try

                    strSQL.Clear()
                    strSQL.Append(" SELECT arc_seq_AccountReceiptId ")
                    strSQL.Append(" FROM AccountReceipts ")
                    ' The new receipt is found again by its vendor, device, date and the same
                    ' TimeOfDay string written with it. When several receipts share these, only
                    ' the first row's id is used.
                    strSQL.Append(" WHERE CONVERT(VARCHAR(12), arc_dtm_SystemDate, 101) = CONVERT(VARCHAR(12), @SystemDate, 101) ")
                    strSQL.Append(" And arc_dtm_SystemTime = @SystemTime ")
                    strSQL.Append(" And arc_num_VendorId = @VendorId And arc_txt_PCName = @PCName ")
                    cmd.CommandText = strSQL.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@SystemDate", dt)
                    cmd.Parameters.AddWithValue("@SystemTime", TimeOfDay)
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)
                    cmd.Parameters.AddWithValue("@PCName", DeviceId)

                    ds1 = New DataSet
                    ds1.Clear()
                    da.SelectCommand = cmd
                    da.Fill(ds1)

                    cmd.Parameters.Clear()
                    If ds1.Tables(0).Rows.Count > 0 Then
                        ' The id is parsed from the first matching row's text.
                        AccountReceiptId1 = Convert.ToInt32(ds1.Tables(0).Rows(0)(0).ToString)
                    Else
                        ' If no row matches, the call returns "False" and the committed receipt is
                        ' left in place.
                        AccountReceiptId = "False"
                        Return AccountReceiptId
                    End If

                Catch ex As Exception
                    AccountReceiptId = "False"
                    Return AccountReceiptId
                Finally
                    connection.Close()
                End Try

                connection.Open()
                cmd.Connection = connection
                ' A second transaction groups the allocation inserts, the Payments row and the
                ' vendor update, so they commit or roll back together.
                tran = connection.BeginTransaction()
                cmd.Transaction = tran
            End If

            Try
                'Insert all payBYserviceDate records
                Dim NewDailyRent As Double = PaidAmount
                strSQL.Clear()

                strSQL.Append(" SELECT psd_num_VendorID,psd_txt_BoothType,psd_txt_RentalType,")
                strSQL.Append(" psd_txt_Type,sum(psd_cur_AmountPaid) as AmtPaid,psd_dtm_MarketDate,")
                strSQL.Append(" sum(psd_num_NoofSpaces * psd_cur_DailyRent)as DailyRent,psd_num_Category,psd_bln_AdvancePayment")
                strSQL.Append(" From PaymentByServiceDate   ")
                strSQL.Append(" WHERE  ")
                strSQL.Append(" psd_num_VendorID = @VendorId ")
                ' Only groups whose summed AmountPaid falls short of their summed spaces times
                ' daily rent are returned. With no ORDER BY, groups are paid in whatever order the
                ' server returns them.
                strSQL.Append(" Group by  psd_num_VendorID,psd_txt_BoothType,psd_txt_RentalType,psd_txt_Type,psd_num_ModeofPayment,psd_dtm_MarketDate,psd_num_Category,psd_bln_AdvancePayment ")
                strSQL.Append(" Having sum(psd_cur_AmountPaid) < sum(psd_num_NoofSpaces * psd_cur_DailyRent)  ")

                cmd.CommandText = strSQL.ToString
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@VendorId", VendorId)

                ds1 = New DataSet
                ds1.Clear()
                da.SelectCommand = cmd
                da.Fill(ds1)

                cmd.Parameters.Clear()

                If ds1.Tables(0).Rows.Count > 0 Then

                    For i As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                        ' Once the remainder reaches zero, the remaining groups get no row.
                        If NewDailyRent > 0 Then
                            Dim BoothTypestr As String = ds1.Tables(0).Rows(i)("psd_txt_BoothType")
                            Dim Typestr As String = ds1.Tables(0).Rows(i)("psd_txt_Type")
                            Dim MarketDatestr As String = ds1.Tables(0).Rows(i)("psd_dtm_MarketDate")
                            Dim Categorystr As String = ds1.Tables(0).Rows(i)("psd_num_Category")
                            Dim DailyRentstr As String = ds1.Tables(0).Rows(i)("DailyRent")
                            Dim AmtPaidstr As String = ds1.Tables(0).Rows(i)("AmtPaid")
                            Dim RentalTypestr As String = ds1.Tables(0).Rows(i)("psd_txt_RentalType")
                            Dim AdvancePayFlagstr As String = IIf(IsDBNull(ds1.Tables(0).Rows(i)("psd_bln_AdvancePayment")), False, ds1.Tables(0).Rows(i)("psd_bln_AdvancePayment"))

                            strSQL.Clear()
                            strSQL.Append(" INSERT INTO PaymentbyServiceDate ")
                            strSQL.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                            strSQL.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                            strSQL.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                            strSQL.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")
                            strSQL.Append(" VALUES ")
                            strSQL.Append(" (@AccountReceiptId, @VendorId, @BoothType, @RentalType, ")
                            strSQL.Append(" @Type, @ModeOfPayment, @AmountPaid, CONVERT(VARCHAR(12), @DatePaid, 101), ")
                            strSQL.Append(" CONVERT(VARCHAR(12), @SystemDate, 101), CONVERT(VARCHAR(12), @MarketDate, 101), @NoOfSpaces, @DailyRent, ")
                            strSQL.Append(" @Category, @Discount, @AdvancePayFlag) ")

                            cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId1)
                            cmd.Parameters.AddWithValue("@VendorId", VendorId)
                            cmd.Parameters.AddWithValue("@BoothType", BoothTypestr)
                            cmd.Parameters.AddWithValue("@RentalType", RentalTypestr)
                            cmd.Parameters.AddWithValue("@Type", Typestr)
                            cmd.Parameters.AddWithValue("@ModeOfPayment", 1)
                            ' The strings are converted to numbers for the subtraction, and each
                            ' group gets the lesser of its shortfall and the remainder. For
                            ' example, PaidAmount 50 with shortfalls 30 and 40 writes 30
                            ' (remainder 20) and then 20 (remainder 0).
                            If NewDailyRent >= DailyRentstr - AmtPaidstr Then
                                cmd.Parameters.AddWithValue("@AmountPaid", DailyRentstr - AmtPaidstr)
                                NewDailyRent = NewDailyRent - (DailyRentstr - AmtPaidstr)
                            Else
                                cmd.Parameters.AddWithValue("@AmountPaid", NewDailyRent)
                                NewDailyRent = 0
                            End If
                            cmd.Parameters.AddWithValue("@DatePaid", dt)
                            cmd.Parameters.AddWithValue("@SystemDate", dt)
                            cmd.Parameters.AddWithValue("@MarketDate", ds1.Tables(0).Rows(i)("psd_dtm_MarketDate"))
                            ' A row with zero spaces adds its AmountPaid to whichever group it
                            ' falls in and adds nothing to that group's rent sum.
                            cmd.Parameters.AddWithValue("@NoOfSpaces", 0)
                            ' DailyRent stores the group's summed rent from the query, not a
                            ' per-space rate.
                            cmd.Parameters.AddWithValue("@DailyRent", DailyRentstr)
                            cmd.Parameters.AddWithValue("@Category", Categorystr)
                            cmd.Parameters.AddWithValue("@Discount", Discount)
                            cmd.Parameters.AddWithValue("@AdvancePayFlag", False)

                            cmd.CommandText = strSQL.ToString
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            cmd.Parameters.Clear()
                        End If
                    Next
                End If

                ' The Payments row and the balance update are only written when PaidAmount is
                ' positive. Both use the receipt id read back earlier.
                If PaidAmount > 0 Then

                    strSQL.Clear()
                    strSQL.Append(" INSERT INTO Payments ")
                    strSQL.Append(" (pay_num_AccountReceiptId, pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                    strSQL.Append(" pay_dtm_systemdate, pay_num_Category, pay_num_ModeOfPayment) ")
                    strSQL.Append(" VALUES ")
                    strSQL.Append(" (@AccountReceiptId, @AmountPaid, CONVERT(VARCHAR(12), @DatePaid, 101), ")
                    strSQL.Append(" CONVERT(VARCHAR(12), @SystemDate, 101), @Category, @ModeOfPayment) ")

                    cmd.CommandText = strSQL.ToString
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId1)
                    cmd.Parameters.AddWithValue("@AmountPaid", RecvAmt)
                    cmd.Parameters.AddWithValue("@DatePaid", dt)
                    cmd.Parameters.AddWithValue("@SystemDate", dt)
                    cmd.Parameters.AddWithValue("@Category", 0)
                    cmd.Parameters.AddWithValue("@ModeOfPayment", 1)

                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                    'Update Vendors_OnAccount
                    strSQL.Clear()
                    strSQL.Append(" UPDATE Vendors ")
                    strSQL.Append(" SET ven_cur_OnAccount = @RentalChargeNegative ")
                    strSQL.Append(" WHERE ven_seq_VendorID = @VendorId ")

                    cmd.CommandText = strSQL.ToString
                    cmd.CommandType = CommandType.Text
                    ' The value written is (prior balance - paid) * -1. A balance due of 20 gives
                    ' a prior balance of -20, so a payment of 50 writes (-20 - 50) * -1 = 70.
                    cmd.Parameters.AddWithValue("@RentalChargeNegative", (TotalAmountPaid - RecvAmt) * -1D)
                    cmd.Parameters.AddWithValue("@VendorId", VendorId)

                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                End If
                ' The id is only returned after everything in the second phase has committed.
                tran.Commit()
                AccountReceiptId = AccountReceiptId1.ToString
                Return AccountReceiptId
            Catch ex As Exception
                ' The rollback undoes the allocation rows, the Payments row and the vendor update.
                ' The receipt committed earlier is then removed in its own new transaction, and
                ' the call reports "False".
                tran.Rollback()
                connection.Close()
                connection.Open()
                cmd.Connection = connection
                tran = connection.BeginTransaction()
                cmd.Transaction = tran
                cmd.Parameters.Clear()

                strSQL.Clear()
                strSQL.Append(" DELETE FROM AccountReceipts WHERE arc_seq_AccountReceiptId = @AccountReceiptId ")
                cmd.CommandText = strSQL.ToString
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@AccountReceiptId", AccountReceiptId1)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                tran.Commit()
                AccountReceiptId = "False"
                Return AccountReceiptId
            Finally
                connection.Close()
            End Try
        End If
        Return AccountReceiptId

    End Function

#End Region

End Class

#Region "Email Blast"


''' <summary>
''' Sends one message per Sendemail call. MailHeading and MailContent become the subject and body,
''' so they must be set on the instance first.
''' </summary>
Public Class clsmail
    Public MailHeading As String = "Calling Request Information"
    Public MailContent As String = "MailContent"
    Public MailAttachFile As String


    ''' <summary>
    ''' Returns True when the SMTP server accepts the message. Any exception, such as a malformed
    ''' address, a missing setting or an unreadable attachment, yields False. The message and client
    ''' are disposed either way.
    ''' </summary>
    Public Function Sendemail(ByVal pMailType As String, _
             ByVal pstrFrom As String, ByVal pstrTo As String, _
             Optional ByVal pstrCCTo As String = "", _
             Optional ByVal pstrBCCTo As String = "", _
             Optional ByVal strAttachment As String = "", _
             Optional ByRef fileUploader As FileUpload = Nothing _
             ) As Boolean

        Dim objMail As New System.Net.Mail.SmtpClient
        Dim Message As New System.Net.Mail.MailMessage


        Try
            With Message
                .From = New System.Net.Mail.MailAddress(pstrFrom.ToString)
                ' MailAddressCollection.Add accepts a comma-separated list, so one string can
                ' carry several recipients; the CC and BCC strings work the same way.
                .To.Add(pstrTo.ToString)
                If pstrCCTo.Length > 0 Then
                    .CC.Add(pstrCCTo)
                End If
                If pstrBCCTo.Length > 0 Then
                    .Bcc.Add(pstrBCCTo)
                End If

                ' strAttachment only acts as a switch; the file attached is the path in
                ' MailAttachFile. If MailAttachFile is Nothing, reading its Length throws and
                ' Sendemail returns False.
                If strAttachment <> "" Then
                    If MailAttachFile.Length > 0 Then
                        .Attachments.Add(New System.Net.Mail.Attachment(MailAttachFile.ToString))
                    End If
                End If

                If Not IsNothing(fileUploader) Then
                    ' The uploaded file is attached straight from the posted request stream, under
                    ' the file name the client sent.
                    .Attachments.Add(New System.Net.Mail.Attachment(fileUploader.PostedFile.InputStream, fileUploader.FileName))
                End If

                .Priority = System.Net.Mail.MailPriority.Normal
                .Subject = MailHeading
                .Body = MailContent
                ' Only the exact value "Text" gives a plain-text body; any other value, including
                ' another casing, sends HTML.
                .IsBodyHtml = IIf(pMailType = "Text", False, True)
            End With

            ' A missing UseMailServer setting makes ToString throw, so Sendemail returns False.
            ' Any value other than "Y" leaves Host at whatever SmtpClient picks up from the
            ' configuration defaults.
            If System.Configuration.ConfigurationManager.AppSettings("UseMailServer").ToString = "Y" Then
                objMail.Host = System.Configuration.ConfigurationManager.AppSettings("MailServer")
            End If

            With objMail
                ' Default credentials are switched off so that the MailUser and MailPassword settings
                ' are the ones sent.
                .UseDefaultCredentials = False
                .Credentials = New System.Net.NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("MailUser"), System.Configuration.ConfigurationManager.AppSettings("MailPassword"))
            End With

            objMail.Send(Message)
            Return True

        Catch ex As Exception
            Return False
        Finally
            ' Finally also runs after Return True. Disposing the message releases attachment files
            ' and streams before the client is disposed.
            Message.Dispose()
            objMail.Dispose()
            Message = Nothing
            objMail = Nothing
        End Try

    End Function


End Class

#End Region
