Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Text
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Web
Imports System.Configuration

''' <summary>
''' Reads vendor balances from the Vendors table into semicolon-delimited text, and records vendor
''' payments by writing AccountReceipts and Payments rows and then overwriting the vendor's
''' ven_cur_OnAccount balance. Balances are stored negative when money is owed, so the listing and
''' payment methods negate them before display or comparison. ProcessPayment and ProcessPaymentNew
''' follow one sequence: validate the vendor, compute the new balance, insert the receipt, find its
''' generated ID again by bill date, time, user and device, insert the payment against that ID,
''' update the vendor, and close open receipts when nothing remains owed. ProcessPaymentNew adds
''' market-specific steps and calls UpdateVerifoneUnsavedTable and GetRentalTypeofReceipt, which
''' walks earlier receipts to decide which of them a payment settles. All SQL goes through
''' clsDBFunctions by setting SQLQuery before GetDataSet or ExecuteQuery, and each write runs as a
''' separate statement.
''' </summary>
Public Class clsPayments

    ' ******************************************************************************************************************
    ' * Comments:  This function returns Last Name Match results from Vendors
    ' *
    ' * Parameter   : LastName
    ' *
    ' * Returns     : String
    ' *
    ' ******************************************************************************************************************
    Public Shared Function LastNameSearch(ByVal LastName As String) As String
        'For looping variable
        Dim i As Integer
        'String for result
        Dim strResult As String = String.Empty
        ' A new clsDBFunctions and DataSet are made on every call, so these shared methods keep no
        ' state between calls.
        Dim oDBFunctions As New clsDBFunctions
        Dim oDs As New DataSet

        'SP Command object used to pass values
        Dim oCommand As New SqlClient.SqlCommand
        Dim strSQL As New StringBuilder

        'Variable to form strings
        Dim strvendorid As String = String.Empty
        Dim strcustomername As String = String.Empty
        Dim stronaccount As String = String.Empty

        Try
            strSQL.Clear()
            strSQL.Append(" SELECT ven_seq_VendorId, ven_txt_VendorName, ven_cur_OnAccount ")
            strSQL.Append(" FROM Vendors ")
            ' Prefix match: single quotes in LastName are doubled so the name stays one SQL
            ' literal, and the trailing % accepts any ending, so O'Ne becomes LIKE 'O''Ne%'. A %
            ' or _ typed by the caller still acts as a LIKE wildcard, and an empty name matches
            ' every non-null vendor name.
            strSQL.Append(" WHERE ven_txt_VendorName LIKE '" & Replace(LastName, "'", "''") & "%' ")
            strSQL.Append(" ORDER BY ven_txt_VendorName ")

            ' The command object passed to GetDataSet gets no text here; the query is supplied
            ' only through SQLQuery, while the two balance lists set both.
            oDBFunctions.SQLQuery = strSQL.ToString

            oDBFunctions.GetDataSet(oDs, oCommand)

            ' Only the first table of the DataSet is read. Zero rows gives a fixed sentence
            ' instead of an empty string, so callers must recognise that sentence to tell it from
            ' data.
            If (oDs.Tables(0).Rows.Count > 0) Then
                For i = 0 To oDs.Tables(0).Rows.Count - 1 'get the delimited list of vendors
                    strvendorid = oDs.Tables(0).Rows(i).Item(0).ToString
                    strcustomername = oDs.Tables(0).Rows(i).Item(1).ToString
                    ' OnAccount is negative when owed, so it is negated for display.
                    ' FormatCurrency with two decimals, a leading zero, parentheses for negatives
                    ' and digit grouping turns -120.5 into $120.50 and a credit of 25 into
                    ' ($25.00), using the current culture's currency symbol.
                    stronaccount = FormatCurrency((oDs.Tables(0).Rows(i).Item(2) * (-1)), 2, TriState.True, TriState.True, TriState.True)
                    ' Each vendor adds one record of id, name and amount separated by colon and
                    ' space and closed by a semicolon, e.g. 17: Smith: $120.50; so the text ends
                    ' in a semicolon whenever rows exist. Names are copied unchanged, so a colon
                    ' or semicolon inside a name shifts the fields for a caller that splits on
                    ' them.
                    strResult = strResult & strvendorid & ": " & strcustomername & ": " & stronaccount & ";"
                Next
            Else
                strResult = "No Vendors with the name found"
            End If
        Catch ex As Exception
            ' Any failure comes back as text, this prefix plus a line break plus the exception
            ' message, rather than as an exception.
            strResult = "Error occurred while accessing Vendors " & vbCrLf & ex.Message
        End Try

        Return strResult

    End Function

    ' ******************************************************************************************************************
    ' * Comments:  This function returns Vendors with Balance Due
    ' *
    ' * Parameter   : None
    ' *
    ' * Returns     : String
    ' *
    ' ******************************************************************************************************************
    Public Shared Function GetAllPaymentsDue() As String
        'Declaration of variables
        Dim oDBFunctions As New clsDBFunctions
        Dim oCommand As New SqlClient.SqlCommand
        Dim oDs As New DataSet
        Dim strSQL As String = String.Empty
        Dim strResult As String = String.Empty
        Dim i As Integer = 0
        Dim strBalanceDue As String
        Dim strVendorID As String = String.Empty
        Dim strVendorName As String = String.Empty
        strBalanceDue = String.Empty

        Try

            ' Selects every vendor whose balance is not exactly zero, so both debts (negative) and
            ' credits (positive) are listed. CompanyName is fetched as column 2 and not read,
            ' which is why the balance is read from column 3.
            strSQL = " SELECT Vendors.ven_seq_VendorId AS VendorID, " & _
                " Vendors.ven_txt_VendorName AS VendorName, " & _
                " Vendors.ven_txt_CompanyName AS CompanyName,  " & _
                " Vendors.ven_cur_OnAccount AS BalanceDue " & _
                " FROM Vendors  " & _
                " WHERE Vendors.ven_cur_OnAccount <> 0 " & _
                " ORDER BY VendorName "

            ' The same SQL text goes to SQLQuery and to the command object passed to GetDataSet.
            oDBFunctions.SQLQuery = strSQL
            oCommand.CommandText = strSQL
            oDBFunctions.GetDataSet(oDs, oCommand)

            If (oDs.Tables(0).Rows.Count > 0) Then
                'Each Result has the VendorId:VendorName:Balance Due in it separated by semi-colon
                For i = 0 To oDs.Tables(0).Rows.Count - 1
                    strVendorID = oDs.Tables(0).Rows(i).Item(0).ToString
                    ' Semicolons in the name become commas so a name cannot split a record in the
                    ' semicolon-delimited result; colons are left as they are.
                    strVendorName = Replace(oDs.Tables(0).Rows(i).Item(1).ToString, ";", ",")
                    ' Column 3 is the balance, negated for display: -40 shows as $40.00 owed and a
                    ' credit of 15 shows as ($15.00).
                    strBalanceDue = FormatCurrency((oDs.Tables(0).Rows(i).Item(3) * (-1)), 2, TriState.True, TriState.True, TriState.True)
                    strResult = strResult & strVendorID & ": " & strVendorName & ": " & strBalanceDue & ";"
                Next
            Else
                ' An empty result is reported with a fixed sentence, the same one
                ' GetAllOutsideBoothsPaymentsDue uses, so callers cannot tell from the text which
                ' list was empty.
                strResult = "There are no records for Vendors with Balance Due"
            End If
        Catch ex As Exception
            strResult = "Error occurred while accessing Vendor Balance Due " & vbCrLf & ex.Message
        Finally
            ' Clearing the reference in Finally runs on success and on failure; it does not close
            ' anything itself.
            oDBFunctions = Nothing
        End Try

        Return strResult
    End Function


    ' ******************************************************************************************************************
    ' * Comments:  This function returns Outside Booth Vendors with Balance Due
    ' *
    ' * Parameter   : None
    ' *
    ' * Returns     : String
    ' *
    ' ******************************************************************************************************************
    Public Shared Function GetAllOutsideBoothsPaymentsDue() As String
        'Declaration of variables
        Dim oDBFunctions As New clsDBFunctions
        Dim oCommand As New SqlClient.SqlCommand
        Dim oDs As New DataSet
        Dim strSQL As String = String.Empty
        Dim strResult As String = String.Empty
        Dim i As Integer = 0
        Dim strBalanceDue As String
        Dim strVendorID As String = String.Empty
        Dim strVendorName As String = String.Empty
        strBalanceDue = String.Empty

        Try

            ' Same listing as GetAllPaymentsDue, limited to vendors whose VendorName equals a
            ' booth number in layouts. The inner join gives one row per matching layouts row, so a
            ' booth number that appears in several layout rows lists that vendor several times.
            strSQL = " SELECT Vendors.ven_seq_VendorId AS VendorID, " & _
                " Vendors.ven_txt_VendorName AS VendorName, " & _
                " Vendors.ven_txt_CompanyName AS CompanyName,  " & _
                " Vendors.ven_cur_OnAccount AS BalanceDue " & _
                " FROM Vendors inner join layouts on vendors.ven_txt_VendorName=layouts.lay_txt_BoothNumber  " & _
                " WHERE Vendors.ven_cur_OnAccount <> 0 " & _
                " ORDER BY VendorName "

            oDBFunctions.SQLQuery = strSQL
            oCommand.CommandText = strSQL
            oDBFunctions.GetDataSet(oDs, oCommand)

            If (oDs.Tables(0).Rows.Count > 0) Then
                'Each Result has the VendorId:VendorName:Balance Due in it separated by semi-colon
                For i = 0 To oDs.Tables(0).Rows.Count - 1
                    strVendorID = oDs.Tables(0).Rows(i).Item(0).ToString
                    ' Unlike GetAllPaymentsDue, the name is copied without replacing semicolons.
                    strVendorName = oDs.Tables(0).Rows(i).Item(1).ToString
                    strBalanceDue = FormatCurrency((oDs.Tables(0).Rows(i).Item(3) * (-1)), 2, TriState.True, TriState.True, TriState.True)
                    strResult = strResult & strVendorID & ": " & strVendorName & ": " & strBalanceDue & ";"
                Next
            Else
                ' The empty and error messages are the same text GetAllPaymentsDue returns.
                strResult = "There are no records for Vendors with Balance Due"
            End If
        Catch ex As Exception
            strResult = "Error occurred while accessing Vendor Balance Due " & vbCrLf & ex.Message
        Finally
            oDBFunctions = Nothing
        End Try

        Return strResult
    End Function


    ' ******************************************************************************************************************
    ' * Comments:  This function records a payment made by a vendor
    ' *
    ' * Parameter   : VendorID, VendorName, PaidAmount, PaidMode, InstrumentNo, UserID, DeviceID
    ' *
    ' * Returns     : String
    ' *
    ' ******************************************************************************************************************
    Public Shared Function ProcessPayment(ByVal VendorID As String, ByVal VendorName As String, ByVal PaidAmount As String, ByVal PaidMode As Integer, ByVal InstrumentNo As String, ByVal UserID As String, ByVal DeviceID As String) As String
        'Variable Declaration
        Dim colNamevalue As NameValueCollection = ConfigurationManager.AppSettings
        Dim blnAsOf, blnLateFeeApplicable As Boolean
        Dim dblNewBalanceDue, dblBalanceDue, dblLateFee As Double
        Dim strBilldate As String
        Dim strSystemTime As Date
        Dim dblCharges As Double = 0
        Dim blnIsLateFeeAccrued As Boolean
        Dim strReceiptId, strError As String
        Dim oDBFunctions As New clsDBFunctions
        Dim rs As New DataSet
        Dim strPaymentDueDate As String
        Dim intStateCharge As Integer = 0
        Dim strLogFile As String = String.Empty
        Dim strSQL As New StringBuilder
        Dim blnReceiptFlag As Boolean
        Dim strAction, strPreviousError As String
        Dim strLateFeeDate() As String
        Dim strDateAccured As String = String.Empty
        Dim strVendorName As String = String.Empty
        ' blnAsOf starts True and becomes False only when the payment leaves nothing owed. It then
        ' decides whether open receipts are closed, and its value is written into that UPDATE.
        blnAsOf = True
        ' The bill date is text in MM/dd/yyyy form and the system time comes from TimeOfDay. Both
        ' are captured once because the receipt lookup after the insert searches by exactly these
        ' values.
        strBilldate = Format(Now, "MM/dd/yyyy")
        strSystemTime = TimeOfDay

        Dim lngVendorID As Long
        ' VendorID must parse as a Long before it is placed unquoted into SQL. The statements use
        ' the original string, not the parsed number.
        If Not Long.TryParse(VendorID, lngVendorID) Then
            strError = "There are no Vendor by this ID"
            Return strError
        End If

        dblCharges = 0
        dblBalanceDue = 0
        dblNewBalanceDue = 0
        dblLateFee = 0
        ' Read once per call; it decides below whether a late fee is fetched.
        blnLateFeeApplicable = ClsVendors.IsLateFeeApplicable
        blnIsLateFeeAccrued = False

        Dim curDateTime As System.DateTime = System.DateTime.Now
        ' The default due date is the last day of the current month. Subtracting Day-1 days gives
        ' the 1st; adding a month and removing a day gives the last day. On the 15th of a 30-day
        ' month that is the 1st, then the 1st of next month, then the 30th. CStr formats the
        ' result in the current culture.
        Dim firstOfMonthDate As System.DateTime = curDateTime.Date.AddDays(-(System.DateTime.Now.Day - 1))
        strPaymentDueDate = CStr(firstOfMonthDate.AddMonths(1).AddDays(-1))
        blnReceiptFlag = False
        ' Mode 3 sets the flag stored in pay_bln_Balance of the Payments row; every other mode
        ' stores False.
        If PaidMode = 3 Then
            blnReceiptFlag = True
        Else
            blnReceiptFlag = False
        End If

        ' A missing instrument number is stored as the text 0 rather than left empty.
        If String.IsNullOrEmpty(InstrumentNo) Then
            InstrumentNo = "0"
        End If

        'To make sure vendorid is not passed as 0
        strSQL.Clear()
        ' ValidateVendorID returns the vendor name that goes into the receipt. The text False or
        ' an empty string rejects the ID before anything is written.
        strVendorName = clsGeneral.ValidateVendorID(VendorID)

        If strVendorName = "False" Or strVendorName = String.Empty Then
            strError = "There are no Vendor by this ID"
            Return strError
        End If

        'Getting the Balance Due amount for the vendor
        dblBalanceDue = Val(ClsVendors.GetVendorBalanceDue(VendorID))

        ' A late fee is looked up only when the vendor owes money (negative balance) and late fees
        ' are enabled. The fee text is colon-delimited as amount, due date and accrual date, and
        ' its due date replaces the month-end default. Fewer than three parts raises an index
        ' exception here, outside any Try, so it reaches the caller before anything is written.
        If Val(dblBalanceDue * -1) > 0 And blnLateFeeApplicable Then 'if Balacedue of vendor is +ve then fetch late fee 
            Dim strLateFee As String
            strLateFee = ClsVendors.GetVendorLateFee(VendorID)
            strLateFeeDate = strLateFee.Split(":")
            ' The text part is converted to Double implicitly, so a non-numeric amount throws
            ' here, also outside any Try.
            dblLateFee = strLateFeeDate(0)
            strPaymentDueDate = strLateFeeDate(1)
            strDateAccured = strLateFeeDate(2)
        End If

        'New Balance Due after deducting the amount
        If Val(dblBalanceDue * -1) > 0 Then
            ' When money is owed, the payment is added to the negative balance and the late fee is
            ' subtracted. A balance of -100, a payment of 60 and a fee of 10 give -50, so 50 is
            ' still owed. Val converts the text amount and yields 0 for text that does not start
            ' with a number.
            dblNewBalanceDue = Val(dblBalanceDue) + Val(PaidAmount) - Val(dblLateFee)
        Else
            ' When nothing is owed (zero or credit), subtracting the negated payment is the same
            ' as adding it: a balance of 20 and a payment of 30 give 50 in credit. PaidAmount * -1
            ' converts the text directly and throws if it is not numeric.
            dblNewBalanceDue = Val(dblBalanceDue) - Val((PaidAmount * -1))
        End If

        ' A new balance of zero or above means nothing is owed: -50 keeps blnAsOf True, while 0 or
        ' 10 sets it False and closes the vendor's open receipts after the balance update.
        If Val(dblNewBalanceDue * -1) <= 0 Then
            blnAsOf = False
        End If

        'Insert an entry into Account Receipt table and update Vendors table
        Try
            ' UserID is placed unquoted into the INSERT, so it must be numeric. The exception is
            ' caught just below and reported as a failed receipt insert.
            If Not IsNumeric(UserID) Then
                Throw New ArgumentException("Invalid UserID")
            End If

            strSQL.Clear()
            strSQL.Append(" INSERT INTO AccountReceipts ( arc_num_VendorId, arc_txt_VendorName, ")
            strSQL.Append(" arc_dtm_BillDate, arc_cur_Paid, arc_num_UserId, ")
            strSQL.Append(" arc_cur_RentalChg, arc_cur_OtherChg, ")
            strSQL.Append(" arc_mem_Notes, arc_cur_PriorBalance, ")
            strSQL.Append(" arc_bln_payment, arc_txt_PCName, arc_dtm_SystemDate, arc_dtm_SystemTime, ")
            strSQL.Append(" arc_cur_LateFeeAmount, arc_bln_IsOpen, arc_dtm_PaymentDueDate ")
            ' Values follow the column order above. Text values have single quotes doubled, and
            ' VendorID and UserID were checked as numbers first. The prior balance is stored
            ' negated, so a balance of -100 is written as 100.
            strSQL.Append(" ) VALUES (" & VendorID & ", '" & Replace(strVendorName, "'", "''") & "', ")
            strSQL.Append(" '" & strBilldate & "', '" & Replace(PaidAmount, "'", "''") & "', " & UserID & ", ")
            strSQL.Append(" 0, 0, ")
            strSQL.Append(" 'Payment made from Android', '" & dblBalanceDue * -1 & "', ")
            strSQL.Append(" 1, '" & Replace(DeviceID, "'", "''") & "', ")
            strSQL.Append(" '" & strBilldate & "', '" & strSystemTime & "', ")
            ' arc_bln_IsOpen receives blnIsLateFeeAccrued, which is still False here, so the new
            ' receipt is written closed. The due date is either the month-end default or the one
            ' from the late fee text.
            strSQL.Append(" '" & dblLateFee & "', '" & blnIsLateFeeAccrued & "', '" & strPaymentDueDate & "') ")
            oDBFunctions.SQLQuery = strSQL.ToString
            ' This method runs each statement on its own without an enclosing transaction, so if a
            ' later step fails, this receipt row stays in the table.
            oDBFunctions.ExecuteQuery()

        Catch ex As Exception
            strPreviousError = "INSERT: ACCOUNT RECEIPTS"
            ' The log path is the LogFile app setting followed by a per-device, per-month name.
            ' Device T7 in March gives a name ending MRA_T7_MAR, and the month abbreviation
            ' follows the current culture.
            strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Insertion into AccountReceipts unsuccessful. [" & VendorID & ", " & _
                                   strVendorName & ", " & _
                                    strBilldate & ", " & _
                                    PaidAmount & ", " & _
                                    UserID & ", " & _
                                    dblBalanceDue & ", " & _
                                    DeviceID & ", " & _
                                    strBilldate & ", " & _
                                    strSystemTime & "]", colNamevalue("LogFile") & strLogFile)
            ' A failure returns a short step label instead of the receiptId:amount:dueDate text,
            ' so callers tell success from failure by the format of the result.
            Return strPreviousError
        End Try


        ' The ID of the new receipt is found by the bill date, time, user and device written
        ' above. This relies on those four values identifying the row just inserted, which is why
        ' they were captured once at the start.
        strReceiptID = clsGeneral.GetAccountReceiptIDByPcName(strBilldate, strSystemTime, UserID, DeviceID)

        'Insert an entry into Payments Table
        Try

            strSQL.Clear()

            ' Reward points are written only when GetBTRewardPointsCost returns a positive rate
            ' for this receipt.
            Dim decRewardPointTypeCost As Decimal = Nothing
            decRewardPointTypeCost = clsGeneral.GetBTRewardPointsCost(1, strReceiptID)

            strSQL.Clear()
            ' With a positive rate, the row also stores the earned points, PaidAmount times the
            ' rate rounded by Math.Round, and the rate itself through CInt. Both round halves to
            ' even: a rate of 1.5 on 15.00 gives 22.5, stored as 22 points, and the rate is stored
            ' as 2.
            If decRewardPointTypeCost > 0 Then
                strSQL.Append(" INSERT INTO Payments ( pay_num_AccountReceiptId, pay_cur_AmountPaid, ")
                strSQL.Append(" pay_dtm_DatePaid, pay_txt_InstrumentNo, pay_num_ModeOfPayment, pay_dtm_systemdate,pay_bln_Balance, Pay_int_EarnedPoints, Pay_int_RewardPointCost ")
                strSQL.Append(" ) VALUES ( " & strReceiptID & ", '" & Replace(PaidAmount, "'", "''") & "', ")
                strSQL.Append(" '" & strBilldate & "', '" & Replace(InstrumentNo, "'", "''") & "', " & PaidMode & ", '" & strBilldate & "','" & blnReceiptFlag & "', " & CInt(Math.Round(CDbl(PaidAmount) * decRewardPointTypeCost)) & ", " & CInt(decRewardPointTypeCost) & ") ")
            Else
                strSQL.Append(" INSERT INTO Payments ( pay_num_AccountReceiptId, pay_cur_AmountPaid, ")
                strSQL.Append(" pay_dtm_DatePaid, pay_txt_InstrumentNo, pay_num_ModeOfPayment, pay_dtm_systemdate,pay_bln_Balance ")
                strSQL.Append(" ) VALUES ( " & strReceiptID & ", '" & Replace(PaidAmount, "'", "''") & "', ")
                ' Without a rate, the same row is written without the two points columns.
                strSQL.Append(" '" & strBilldate & "', '" & Replace(InstrumentNo, "'", "''") & "', " & PaidMode & ", '" & strBilldate & "','" & blnReceiptFlag & "') ")
            End If
            oDBFunctions.SQLQuery = strSQL.ToString
            oDBFunctions.ExecuteQuery()

        Catch ex As Exception
            strPreviousError = "INSERT: PAYMENTS"
            strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Insertion into Payments unsuccessful. [" & strReceiptID & ", " & _
                                      PaidAmount & ", " & _
                                      strBilldate & ", " & _
                                      InstrumentNo & ", " & _
                                      PaidMode & ", " & _
                                      strBilldate & "]", colNamevalue("LogFile") & strLogFile)
            Return strPreviousError
        End Try


        'Update Vendors Table
        Try
            strSQL.Clear()

            ' The stored balance is replaced by the value computed from the balance read earlier,
            ' not adjusted inside SQL.
            strSQL.Append(" UPDATE Vendors SET Vendors.ven_cur_OnAccount = " & dblNewBalanceDue)
            strSQL.Append(" WHERE Vendors.ven_seq_VendorID = " & VendorID)

            oDBFunctions.SQLQuery = strSQL.ToString
            oDBFunctions.ExecuteQuery()

        Catch ex As Exception
            strPreviousError = "UPDATE PAYMENTS : FAILED"
            strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Updation of Vendors unsuccessful. [" & dblNewBalanceDue & ", " & _
                                    VendorID & "]", colNamevalue("LogFile") & strLogFile)

            ' The receipt and payment rows already exist when this label is returned; only the
            ' balance update failed.
            Return strPreviousError
        End Try

        ' The due date can be empty only when it came from the late fee text; the result then
        ' shows No Date.
        If String.IsNullOrEmpty(strPaymentDueDate) Then
            strPaymentDueDate = "No Date"
        End If

        ' Runs only when nothing is owed. Every open, non-deleted receipt of the vendor is set
        ' closed, and because blnAsOf is False here, the literal written is False.
        If blnAsOf <> True Then
            Try
                'On 07/20/2016 Remove All previous Active flags -- TFS 4467
                strSQL.Clear()
                strSQL.Append(" UPDATE AccountReceipts SET arc_bln_IsOpen = '" & blnAsOf & "'")
                strSQL.Append(" WHERE arc_seq_AccountReceiptId IN (SELECT arc_seq_AccountReceiptId FROM AccountReceipts ")
                ' VendorID is a quoted literal in this statement and unquoted elsewhere; it was
                ' parsed as a Long at the start.
                strSQL.Append(" WHERE arc_num_VendorId = '" & VendorID & "' AND arc_bln_Deleted = 'False' ")
                strSQL.Append(" and arc_bln_IsOpen = 'True') ")


                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.ExecuteQuery()
            Catch ex As Exception
                strPreviousError = "UPDATE ACCOUNT RECEIPTS : FAILED"
                strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
                clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Updation of Vendors unsuccessful. [" & dblNewBalanceDue & ", " & _
                                        VendorID & "]", colNamevalue("LogFile") & strLogFile)

                ' A failure here comes after the balance update, so the vendor's balance has
                ' already changed when this label is returned.
                Return strPreviousError
            End Try
        End If

        ' The result amount is the negated new balance: -50 becomes $50.00 owed, and a credit of
        ' 50 becomes ($50.00).
        dblCharges = dblNewBalanceDue * -1

        ' On success the text is receiptId:amount:dueDate, e.g. 1042:$50.00: followed by the due
        ' date text.
        strAction = strReceiptID & ":" & FormatCurrency(dblCharges, 2, TriState.True, TriState.True, TriState.True) & ":" & strPaymentDueDate
        strPreviousError = strAction
        strError = strPreviousError

        Return strError
    End Function
    ''' <summary>
    ''' Follows the same steps as ProcessPayment and adds steps that depend on the market ID from
    ''' FetchMarketID and on the payment mode. For market 50 and mode 3, a percentage surcharge is
    ''' added to the paid amount. Mode 3 also stores InstrumentNo as the receipt reference and as
    ''' the payment's transaction ID. Markets 14 and 8 change the new receipt afterwards, and mode 3
    ''' can book the surcharge as a separate charge and link the transaction record. The return text
    ''' has the same receiptId:amount:dueDate form, or a step label on failure.
    ''' </summary>
    Public Shared Function ProcessPaymentNew(ByVal VendorID As String, ByVal VendorName As String, ByVal PaidAmount As String, ByVal PaidMode As Integer, ByVal InstrumentNo As String, ByVal UserID As String, ByVal DeviceID As String, ByVal CCTransactionType As String) As String
        'Variable Declaration
        Dim colNamevalue As NameValueCollection = ConfigurationManager.AppSettings
        Dim blnAsOf, blnLateFeeApplicable As Boolean
        Dim dblNewBalanceDue, dblBalanceDue, dblLateFee, NewCCCharges As Double
        Dim strBilldate As String
        Dim strSystemTime As Date
        Dim dblCharges As Double = 0
        Dim blnIsLateFeeAccrued As Boolean
        Dim strReceiptId, strError As String
        Dim oDBFunctions As New clsDBFunctions
        Dim rs As New DataSet
        Dim strPaymentDueDate As String
        Dim strLogFile As String = String.Empty
        Dim strSQL As New StringBuilder
        Dim blnReceiptFlag As Boolean
        Dim strAction, strPreviousError As String
        Dim strLateFeeDate() As String
        Dim strCCChargeId, strCompanyid As String
        Dim strDateAccured As String = String.Empty
        Dim strVendorName As String = String.Empty
        Dim strRentalCharges As String = String.Empty
        Dim strOtherCharges As String = String.Empty
        Dim strErr As String = String.Empty
        Dim intCCChargeId As Integer
        Dim strCheckEnabled As String
        Dim oCheckDs As New DataSet
        Dim intIndex As Integer = 0
        Dim CommandCheckDs As New SqlClient.SqlCommand
        strErr = String.Empty
        ' The command and DataSet are created again here, replacing the ones from their
        ' declarations; they are used only for the settings read near the end.
        CommandCheckDs = New SqlClient.SqlCommand()
        oCheckDs = New DataSet()
        blnAsOf = True
        strBilldate = Format(Now, "MM/dd/yyyy")
        strSystemTime = TimeOfDay

        Dim lngVendorID As Long
        If Not Long.TryParse(VendorID, lngVendorID) Then
            strError = "There are no Vendor by this ID"
            Return strError
        End If

        Dim intRentalType As Integer = 0
        dblCharges = 0
        dblBalanceDue = 0
        dblNewBalanceDue = 0
        dblLateFee = 0
        NewCCCharges = 0
        blnLateFeeApplicable = ClsVendors.IsLateFeeApplicable
        blnIsLateFeeAccrued = False

        Dim curDateTime As System.DateTime = System.DateTime.Now
        Dim firstOfMonthDate As System.DateTime = curDateTime.Date.AddDays(-(System.DateTime.Now.Day - 1))
        strPaymentDueDate = CStr(firstOfMonthDate.AddMonths(1).AddDays(-1))
        intRentalType = 0
        ' The market ID is compared as text against the literals 50, 14 and 8 below.
        strCompanyid = clsGeneral.FetchMarketID
        blnReceiptFlag = False
        If PaidMode = 3 Then
            blnReceiptFlag = True
        Else
            blnReceiptFlag = False
        End If

        If String.IsNullOrEmpty(InstrumentNo) Then
            InstrumentNo = "0"
        End If

        'To make sure vendorid is not passed as 0
        strSQL.Clear()
        strVendorName = clsGeneral.ValidateVendorID(VendorID)

        If strVendorName = "False" Or strVendorName = String.Empty Then
            strError = "There are no Vendor by this ID"
            Return strError
        End If

        'Getting the Balance Due amount for the vendor
        dblBalanceDue = Val(ClsVendors.GetVendorBalanceDue(VendorID))

        If Val(dblBalanceDue * -1) > 0 And blnLateFeeApplicable Then 'if Balacedue of vendor is +ve then fetch late fee 
            Dim strLateFee As String
            strLateFee = ClsVendors.GetVendorLateFee(VendorID)
            strLateFeeDate = strLateFee.Split(":")
            dblLateFee = strLateFeeDate(0)
            strPaymentDueDate = strLateFeeDate(1)
            strDateAccured = strLateFeeDate(2)
        End If

        'New Balance Due after deducting the amount
        If Val(dblBalanceDue * -1) > 0 Then
            ' The late fee and new balance follow ProcessPayment exactly. For example, a balance
            ' of -80, a payment of 80 and no fee give 0, which sets blnAsOf False below.
            dblNewBalanceDue = Val(dblBalanceDue) + Val(PaidAmount) - Val(dblLateFee)
        Else
            dblNewBalanceDue = Val(dblBalanceDue) - Val((PaidAmount * -1))
        End If

        If Val(dblNewBalanceDue * -1) <= 0 Then
            blnAsOf = False
        End If


        '***************Adding cc charges in to otheritem charges if Cc charges enabled************
        If strCompanyid.Equals("50") And PaidMode = 3 And PaidAmount > 0 Then

            'Get cc amount from paidamount
            NewCCCharges = Math.Round(PaidAmount * (clsGeneral.GetCreditCardCharge / 100), 2)
            ' The surcharge is the percentage from GetCreditCardCharge applied to the amount and
            ' rounded to cents: 100.00 at 3 gives 3.00, and 45.55 at 3 gives 1.3665, rounded to
            ' 1.37. The charge ID fetched here is used only for the charge row written near the
            ' end.
            intCCChargeId = clsGeneral.GetCreditCardOtherChargeID()

            'add ccamount to paidamount so that increase payment made in balance due.
            If NewCCCharges > 0 Then
                ' String plus Double adds numerically and stores the sum back as text, so 100
                ' becomes 103. The new balance was computed before this step, so the vendor
                ' balance moves by 100 while the receipt and payment rows record 103.
                PaidAmount = PaidAmount + NewCCCharges
            End If
        End If

        'Insert an entry into Account Receipt table and update Vendors table
        Try
            If Not IsNumeric(UserID) Then
                Throw New ArgumentException("Invalid UserID")
            End If

            strSQL.Clear()
            strSQL.Append(" INSERT INTO AccountReceipts ( arc_num_VendorId, arc_txt_VendorName, ")
            strSQL.Append(" arc_dtm_BillDate, arc_cur_Paid, arc_num_UserId, ")
            strSQL.Append(" arc_cur_RentalChg, arc_cur_OtherChg, ")
            strSQL.Append(" arc_mem_Notes, arc_cur_PriorBalance, ")
            strSQL.Append(" arc_bln_payment, arc_txt_PCName, arc_dtm_SystemDate, arc_dtm_SystemTime, ")
            strSQL.Append(" arc_cur_LateFeeAmount, arc_bln_IsOpen, arc_dtm_PaymentDueDate ")
            ' Mode 3 adds one more column, the instrument number as a reference. The closing
            ' parenthesis is added in the matching branch below, so the column list and the value
            ' list stay the same length.
            If PaidMode = 3 Then
                strSQL.Append(" ,arc_txt_VersignRefNo ")
            End If
            strSQL.Append(" ) VALUES (" & VendorID & ", '" & Replace(strVendorName, "'", "''") & "', ")
            strSQL.Append(" '" & strBilldate & "', '" & Replace(PaidAmount, "'", "''") & "', " & UserID & ", ")
            strSQL.Append(" 0, 0, ")
            strSQL.Append(" 'Payment made from Android', '" & dblBalanceDue * -1 & "', ")
            strSQL.Append(" 1, '" & Replace(DeviceID, "'", "''") & "', ")
            strSQL.Append(" '" & strBilldate & "', '" & strSystemTime & "', ")
            strSQL.Append(" '" & dblLateFee & "', '" & blnIsLateFeeAccrued & "', '" & strPaymentDueDate & "' ")
            If PaidMode = 3 Then
                strSQL.Append(" ,'" & Replace(InstrumentNo, "'", "''") & "') ")
            Else
                strSQL.Append(" ) ")
            End If
            oDBFunctions.SQLQuery = strSQL.ToString
            oDBFunctions.ExecuteQuery()

        Catch ex As Exception
            strPreviousError = "INSERT: ACCOUNT RECEIPTS"
            strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Insertion into AccountReceipts unsuccessful. [" & VendorID & ", " & _
                                   strVendorName & ", " & _
                                    strBilldate & ", " & _
                                    PaidAmount & ", " & _
                                    UserID & ", " & _
                                    dblBalanceDue & ", " & _
                                    DeviceID & ", " & _
                                    strBilldate & ", " & _
                                    strSystemTime & "]", colNamevalue("LogFile") & strLogFile)
            ' Step labels and log format match ProcessPayment, so callers handle both methods the
            ' same way.
            Return strPreviousError
        End Try


        ' Same lookup as in ProcessPayment; the four values must be the ones just written.
        strReceiptID = clsGeneral.GetAccountReceiptIDByPcName(strBilldate, strSystemTime, UserID, DeviceID)

        'Insert an entry into Payments Table
        Try

            Dim decRewardPointTypeCost As Decimal = Nothing
            decRewardPointTypeCost = clsGeneral.GetBTRewardPointsCost(1, strReceiptID)

            strSQL.Clear()
            strSQL.Append(" INSERT INTO Payments ( pay_num_AccountReceiptId, pay_cur_AmountPaid, ")
            strSQL.Append(" pay_dtm_DatePaid,  pay_dtm_systemdate, ")
            ' Mode 3 puts InstrumentNo in the transaction ID column and other modes put it in
            ' pay_txt_InstrumentNo. In both cases it is the fifth value written, so the columns
            ' and values stay in the same order.
            If PaidMode = 3 Then
                strSQL.Append("pay_txt_VerisignTransactionId, pay_num_ModeOfPayment,pay_txt_VerisignTransactionType,pay_bln_Balance")
            Else
                strSQL.Append("pay_txt_InstrumentNo, pay_num_ModeOfPayment, pay_txt_VerisignTransactionType,pay_bln_Balance")
            End If

            ' The points columns are added to the list here, and their values are added below
            ' under the same test, so both parts agree.
            If decRewardPointTypeCost > 0 Then
                strSQL.Append(" , Pay_int_EarnedPoints, Pay_int_RewardPointCost)")
            Else
                strSQL.Append(" )")
            End If
            strSQL.Append("  VALUES ( " & strReceiptID & ", '" & Replace(PaidAmount, "'", "''") & "', ")
            strSQL.Append(" '" & strBilldate & "', '" & strBilldate & "', '" & Replace(InstrumentNo, "'", "''") & "', " & PaidMode & ",'" & Replace(CCTransactionType, "'", "''") & "','" & blnReceiptFlag & "' ")
            If decRewardPointTypeCost > 0 Then
                ' Same points formula as ProcessPayment: the amount times the rate, rounded half
                ' to even, and the rate through CInt. The amount here already includes any
                ' surcharge.
                strSQL.Append(" , " & CInt(Math.Round(CDbl(PaidAmount) * decRewardPointTypeCost)) & ", " & CInt(decRewardPointTypeCost) & ")")
            Else
                strSQL.Append(" )")
            End If
            oDBFunctions.SQLQuery = strSQL.ToString
            oDBFunctions.ExecuteQuery()

        Catch ex As Exception
            strPreviousError = "INSERT: PAYMENTS"
            strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Insertion into Payments unsuccessful. [" & strReceiptID & ", " & _
                                      PaidAmount & ", " & _
                                      strBilldate & ", " & _
                                      InstrumentNo & ", " & _
                                      PaidMode & ", " & _
                                      strBilldate & "]", colNamevalue("LogFile") & strLogFile)
            Return strPreviousError
        End Try

        ' Update rental type in AccountReceipts if company_Id is 14 after updating payments table 
        If strCompanyid.Equals("14") Then
            ' Market 14 only: the rental type that GetRentalTypeofReceipt works out for the new
            ' receipt is written to it as a quoted value.
            intRentalType = GetRentalTypeofReceipt(VendorID, strReceiptId)
            Try
                strSQL.Clear()
                strSQL.Append(" UPDATE AccountReceipts SET arc_num_RentalType = '" & intRentalType & "'")
                strSQL.Append(" WHERE arc_seq_AccountReceiptId= '" & strReceiptID & "'")
                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.ExecuteQuery()

            Catch ex As Exception
                strPreviousError = "UPDATE ACCOUNT RECEIPTS RENTAL TYPE : FAILED"
                strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
                clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Updation of AccountReceipts unsuccessful. [" & dblNewBalanceDue & ", " & _
                                      VendorID & "]", colNamevalue("LogFile") & strLogFile)
                Return strPreviousError


            End Try
        End If

        ' Clear payment due date and set notes in AccountReceipts if company_Id is 8 after updating payments table
        If strCompanyid.Equals("8") Then
            Try

                ' Market 8 only: the new receipt's due date column is cleared and its notes are
                ' replaced. The result text still carries the due date computed above.
                strSQL.Clear()
                strSQL.Append(" UPDATE AccountReceipts SET arc_dtm_PaymentDueDate = NULL,arc_mem_Notes='Payment made from MobilRental'")
                strSQL.Append(" WHERE arc_seq_AccountReceiptId= '" & strReceiptID & "'")
                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.ExecuteQuery()

            Catch ex As Exception
                strPreviousError = "UPDATE ACCOUNT RECEIPTS arc_dtm_PaymentDueDate : FAILED"
                strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
                clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Updation of AccountReceipts unsuccessful. [" & dblNewBalanceDue & ", " & _
                                      VendorID & "]", colNamevalue("LogFile") & strLogFile)
                Return strPreviousError
            End Try

        End If


        'Update Vendors Table
        Try
            strSQL.Clear()

            ' Same outright replacement of the balance as in ProcessPayment. The value comes from
            ' the amount before any surcharge.
            strSQL.Append(" UPDATE Vendors SET Vendors.ven_cur_OnAccount = " & dblNewBalanceDue)
            strSQL.Append(" WHERE Vendors.ven_seq_VendorID = " & VendorID)

            oDBFunctions.SQLQuery = strSQL.ToString
            oDBFunctions.ExecuteQuery()

        Catch ex As Exception
            strPreviousError = "UPDATE PAYMENTS : FAILED"
            strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Updation of Vendors unsuccessful. [" & dblNewBalanceDue & ", " & _
                                    VendorID & "]", colNamevalue("LogFile") & strLogFile)

            ' The receipt, the payment and any market-specific change are already written when
            ' this label is returned.
            Return strPreviousError
        End Try

        If String.IsNullOrEmpty(strPaymentDueDate) Then
            strPaymentDueDate = "No Date"
        End If

        If blnAsOf <> True Then
            Try
                'On 07/20/2016 Remove All previous Active flags -- TFS 4467
                strSQL.Clear()
                strSQL.Append(" UPDATE AccountReceipts SET arc_bln_IsOpen = '" & blnAsOf & "'")
                strSQL.Append(" WHERE arc_seq_AccountReceiptId IN (SELECT arc_seq_AccountReceiptId FROM AccountReceipts ")
                strSQL.Append(" WHERE arc_num_VendorId = '" & VendorID & "' AND arc_bln_Deleted = 'False' ")
                strSQL.Append(" and arc_bln_IsOpen = 'True') ")


                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.ExecuteQuery()
            Catch ex As Exception
                strPreviousError = "UPDATE ACCOUNT RECEIPTS : FAILED"
                strLogFile = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper
                clsGeneral.LogEntry("PROCESSPAYMENT: UserId: " & UserID & ". Updation of Vendors unsuccessful. [" & dblNewBalanceDue & ", " & _
                                        VendorID & "]", colNamevalue("LogFile") & strLogFile)

                Return strPreviousError
            End Try
        End If

        ' The remaining steps run only for mode 3 and sit outside any Try, so an exception here
        ' reaches the caller after the balance update and the closing of receipts.
        If PaidMode = 3 Then
            ''Check Verfine flags for online cc charges
            strCheckEnabled = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"
            oDBFunctions.SQLQuery = strCheckEnabled
            CommandCheckDs.CommandText = strCheckEnabled
            ' The online-charging setting is read as text from the first settings row; with no
            ' rows it counts as 1, which skips the steps below. When it equals 0, the surcharge
            ' may be booked as a charge, and UpdateVerifoneUnsavedTable is then called for every
            ' mode 3 payment, whatever the market.
            oDBFunctions.GetDataSet(oCheckDs, CommandCheckDs)
            If (oCheckDs.Tables(0).Rows.Count > 0) Then
                strCheckEnabled = oCheckDs.Tables(0).Rows(intIndex).Item(0).ToString
            Else
                strCheckEnabled = 1
            End If

            'if online cc charging does not enabled on verifone device then add cc charges to the Othercharges to reflect in the balance due
            If strCheckEnabled = 0 Then

                ' Both branches below require market 50 and a surcharge, the same condition as
                ' this lookup, so they always see the type that was looked up.
                If strCompanyid.Equals("50") AndAlso NewCCCharges > 0 Then
                    intRentalType = GetRentalTypeofReceipt(VendorID, strReceiptID)
                End If

                ' Rental types other than 4: the surcharge becomes the receipt's other charge,
                ' arc_bln_payment is set False, and a one-unit charge row priced at the surcharge
                ' is added to DailyOtherRentals for this vendor and receipt.
                If strCompanyid.Equals("50") AndAlso intRentalType <> 4 AndAlso NewCCCharges > 0 Then
                    'Update Other Charges in Account Receipts Table
                    strSQL.Clear()
                    strSQL.Append(" UPDATE AccountReceipts SET arc_cur_OtherChg = '" & NewCCCharges & "',arc_bln_payment='False' ")
                    strSQL.Append(" WHERE arc_seq_AccountReceiptId= '" & strReceiptID & "'")

                    oDBFunctions.SQLQuery = strSQL.ToString
                    oDBFunctions.ExecuteQuery()

                    'Insert an entry into DailyOtherRentals table for CC charge
                    strSQL.Clear()
                    strSQL.Append(" INSERT INTO DailyOtherRentals (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_RentalDay,dor_num_Quantity,dor_num_AccountRecieptId,  ")
                    strSQL.Append(" dor_cur_UnitPrice, dor_cur_UnitRentalPrice,dor_num_Category,dor_txt_Reference,dor_txt_BoothNumber)")
                    strSQL.Append(" VALUES (" & VendorID & ", " & intCCChargeId & ", '" & strBilldate & "', 1, " & strReceiptID & ", ")
                    ' The category comes from the first OtherRentalCharges row for the charge ID
                    ' fetched earlier; with no such row the subquery yields NULL.
                    strSQL.Append("" & NewCCCharges & "," & NewCCCharges & ", (select top 1 orc_num_OtherItemCategory from OtherRentalCharges where orc_seq_otherRentalChargeId=" & intCCChargeId & ") ,'CC Charge','None')")
                    oDBFunctions.SQLQuery = strSQL.ToString
                    oDBFunctions.ExecuteQuery()

                End If

                ' Rental type 4: the same receipt update, but the charge row goes to
                ' CombinedMonthlyOtherRentals. The two conditions exclude each other, so at most
                ' one charge row is written.
                If strCompanyid.Equals("50") And intRentalType = 4 AndAlso NewCCCharges > 0 Then
                    'Update Other Charges in Account Receipts Table
                    strSQL.Clear()
                    strSQL.Append(" UPDATE AccountReceipts SET arc_cur_OtherChg = '" & NewCCCharges & "',arc_bln_payment='False' ")
                    strSQL.Append(" WHERE arc_seq_AccountReceiptId= '" & strReceiptID & "'")

                    oDBFunctions.SQLQuery = strSQL.ToString
                    oDBFunctions.ExecuteQuery()

                    'Insert an entry into CombinedMonthlyOtherRentals table for CC charge
                    strSQL.Clear()
                    strSQL.Append(" INSERT INTO CombinedMonthlyOtherRentals (cmo_num_VendorId, cmo_num_OtherRentalChargeId, cmo_dtm_RentalDay,cmo_num_Quantity,cmo_num_AccountRecieptId,  ")
                    strSQL.Append(" cmo_cur_UnitPrice, cmo_cur_UnitRentalPrice,cmo_num_Category,cmo_txt_Reference,cmo_txt_BoothNumber)")
                    strSQL.Append(" VALUES (" & VendorID & ", " & intCCChargeId & ", '" & strBilldate & "', 1, " & strReceiptID & ", ")
                    strSQL.Append("" & NewCCCharges & "," & NewCCCharges & ", (select top 1 orc_num_OtherItemCategory from OtherRentalCharges where orc_seq_otherRentalChargeId=" & intCCChargeId & ") ,'CC Charge','None')")
                    oDBFunctions.SQLQuery = strSQL.ToString
                    oDBFunctions.ExecuteQuery()

                End If

                'Update Verifoneunsaced and update receiptid and vendorid in verifine unsaved
                UpdateVerifoneUnsavedTable(strReceiptID, VendorID, InstrumentNo)

            End If
        End If 'Endif for CC

        ' Same result format as ProcessPayment. The amount comes from the balance computed before
        ' the surcharge, so owing 100 and paying 100 plus a surcharge of 3 still gives $0.00.
        dblCharges = dblNewBalanceDue * -1

        strAction = strReceiptID & ":" & FormatCurrency(dblCharges, 2, TriState.True, TriState.True, TriState.True) & ":" & strPaymentDueDate
        strPreviousError = strAction
        strError = strPreviousError

        Return strError
    End Function

    ''' <summary>
    ''' Links a stored gateway transaction to the receipt and the vendor. When sysparms reports the
    ''' expected gateway type, the row whose order ID equals InstrumentNo gets the receipt ID and
    ''' the vendor ID. A failed update is logged and swallowed, so ProcessPaymentNew goes on to its
    ''' result either way.
    ''' </summary>
    Public Shared Sub UpdateVerifoneUnsavedTable(ByVal ReceiptID As String, ByVal VendorID As String, ByVal InstrumentNo As String)
        Dim colNamevalue As NameValueCollection = ConfigurationManager.AppSettings
        Dim strLogFile As String = String.Empty
        Dim strSQL As New Text.StringBuilder()
        Dim oDBFunctions As New clsDBFunctions
        Dim strPreviousError, strMarket As String
        Dim rs As New DataSet
        Dim oCommand As New SqlClient.SqlCommand
        strPreviousError = String.Empty
        strLogFile = String.Empty
        Dim strGateWaType As String = ""

        strSQL.Clear()
        strSQL.Append(" SELECT spm_txt_GatewayType as GateWayType ")
        strSQL.Append(" FROM sysparms")
        oDBFunctions.SQLQuery = strSQL.ToString
        oCommand.CommandText = strSQL.ToString
        ' The gateway type comes from the first sysparms row and is read before the Try, so an
        ' error while reading it reaches the caller. With no rows it stays empty and no update is
        ' made.
        oDBFunctions.GetDataSet(rs, oCommand)

        If rs.Tables(0).Rows.Count > 0 Then

            strGateWaType = rs.Tables(0).Rows(0).Item(0)
        End If

        Try
            ' Only the one gateway type named in this test triggers the update; any other value
            ' leaves the table unchanged.
            If (strGateWaType = "EDGEEXPRESS") Then
                strSQL.Clear()
                ' The receipt ID and vendor ID are written as quoted text with single quotes
                ' doubled. If no order ID matches, no row changes and no error is raised.
                strSQL.Append(" UPDATE VerifoneUnsaved SET vfs_num_AccountReceipts = '" & Replace(ReceiptID, "'", "''") & "',vfs_num_VendorID = '" & Replace(VendorID, "'", "''") & "'")
                strSQL.Append(" WHERE vfs_txt_OrderID = '" & Replace(InstrumentNo, "'", "''") & "'")
                oDBFunctions.SQLQuery = strSQL.ToString
                oDBFunctions.ExecuteQuery()
            End If
        Catch ex As Exception
            strPreviousError = "UPDATE VerifoneUnsaved: FAILED"
            ' This log name uses the instrument number where the payment methods use the device
            ' ID, so these entries go to a separate monthly file.
            strLogFile = "MobilRental Log\MRA_" & InstrumentNo & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("PROCESSPAYMENT: Receipt Id: " & ReceiptID & ". Updation of VerifoneUnsaved unsuccessful." & "[" & VendorID & "]", colNamevalue("LogFile") & strLogFile)
            ' Exit Try ends the handler without rethrowing, so the caller gets no sign of the
            ' failure.
            Exit Try
        End Try
    End Sub

    ''' <summary>
    ''' Decides which rental type a payment receipt belongs to by finding the earlier unpaid
    ''' receipts it settles. It finds the vendor's latest fully settled earlier receipt, takes the
    ''' receipts after it and before this one, spends the amount already paid on them oldest first,
    ''' then adds this receipt's payment. It returns the rental type read from the first row
    ''' returned for the receipts left uncovered, or 1 when there are none.
    ''' </summary>
    Public Shared Function GetRentalTypeofReceipt(ByVal VendorID As String, ByVal p_lngReceiptID As String) As Integer
        Dim blnHasItem As Boolean
        Dim dblAmountpaidforPrior As Double
        Dim oRs, oRs1, oRs2, oRs3 As DataSet
        Dim strSql As String
        Dim intRentalType As Integer
        Dim lngPrevReceiptId As Long
        Dim lngLastPaidReceiptId As Long
        Dim strReceiptIds As String = ""
        Dim strLastReceipt As String = ""
        Dim oDBFunctions As New clsDBFunctions
        Dim oCommand As New SqlClient.SqlCommand

        Dim i As Integer

        Dim lngVendorID As Long
        If Not Long.TryParse(VendorID, lngVendorID) Then
            ' An invalid vendor ID throws here, while the payment methods return a message.
            ' VendorID and the receipt ID are placed unquoted into every query below.
            Throw New ArgumentException("Invalid VendorID")
        End If

        oRs = New DataSet
        oRs1 = New DataSet
        oRs2 = New DataSet
        oRs3 = New DataSet

        dblAmountpaidforPrior = 0
        strReceiptIds = ""
        strLastReceipt = ""

        ' Details of the current receipt. Only its paid amount, column 7, is used later, once the
        ' earlier payments are used up.
        Dim strLeaseExp As String = "SELECT arc_seq_AccountReceiptID,arc_cur_rentalChg,arc_cur_otherChg,arc_dtm_PaymentDueDate,arc_dtm_BillDate,arc_dtm_SystemTime,arc_cur_ChangeAmount,arc_cur_Paid,arc_cur_SecondTaxAmount,arc_cur_SalesTaxAmount,arc_cur_PriorBalance,arc_cur_lateFeeAmount,arc_cur_DiscountAmount,arc_mem_Notes,case when (arc_mem_Notes is null or convert(varchar(max),arc_mem_notes)='') then 'False' else 'True' end AS ApplyRentalNotes,pay_num_ModeOfPayment,pay_txt_InstrumentNo,pay_cur_AmountPaid,zip_txt_City,zip_txt_StateCode,zip_txt_ZipCode,usr_txt_Name,ven_txt_VendorName,ven_seq_VendorId,ven_txt_AccountType,ven_txt_Address1,ven_txt_Address2,ven_bln_ExemptSalesTax,ven_bln_ExemptSecondTax,Zipcode.zip_txt_State as vendorstate ,Vendors.ven_txt_CompanyName,arc_mem_GlobalAbsenteeReason " & _
            " FROM ZipCode RIGHT JOIN (Vendors INNER JOIN (Users INNER JOIN ( AccountReceipts LEFT JOIN  Payments ON AccountReceipts.arc_seq_AccountReceiptId = Payments.pay_num_AccountReceiptId) " & _
            "ON Users.usr_num_UserId = AccountReceipts.arc_num_UserId)  ON Vendors.ven_seq_VendorId = AccountReceipts.arc_num_VendorId) ON ZipCode.zip_txt_ZipCode = Vendors.ven_txt_ZipCode WHERE arc_seq_AccountReceiptID=" & p_lngReceiptID

        oDBFunctions.SQLQuery = strLeaseExp
        oCommand.CommandText = strLeaseExp
        oDBFunctions.GetDataSet(oRs1, oCommand)

        ' Finds the vendor's latest earlier receipt whose running due is exactly 0, ignoring
        ' deleted and reserved-only receipts. The running due is charges, taxes, late fee and
        ' deposit, less discount and payment, plus change and prior balance. Grouping by bill date
        ' and sorting by the largest ID descending puts the newest settled receipt first; it marks
        ' where the unsettled receipts begin.
        strSql = "SELECT * FROM ( SELECT MAX(arc_seq_AccountReceiptID) as MaxID ,ReceiptDue,arc_dtm_BillDate FROM " & _
        "(SELECT top 100 percent arc_seq_AccountReceiptID,arc_cur_rentalChg,arc_cur_otherChg,arc_dtm_PaymentDueDate," & _
        "arc_dtm_BillDate,arc_dtm_SystemTime,arc_cur_ChangeAmount,arc_cur_Paid,arc_cur_SecondTaxAmount," & _
        "arc_cur_SalesTaxAmount,arc_cur_PriorBalance,arc_cur_lateFeeAmount,arc_cur_DiscountAmount, " & _
        "(arc_cur_RentalChg + arc_cur_OtherChg+arc_cur_SalesTaxAmount+arc_cur_SecondTaxAmount + arc_cur_LateFeeAmount+ " & _
        "arc_cur_DepositAmt-arc_cur_DiscountAmount-arc_cur_Paid+arc_cur_ChangeAmount) as OverShort, " & _
        " (arc_cur_RentalChg + arc_cur_OtherChg+arc_cur_SalesTaxAmount+arc_cur_SecondTaxAmount + arc_cur_LateFeeAmount+ " & _
        "arc_cur_DepositAmt-arc_cur_DiscountAmount-arc_cur_Paid+arc_cur_ChangeAmount + arc_cur_PriorBalance) as ReceiptDue " & _
        "  FROM AccountReceipts   " & _
        "WHERE arc_seq_AccountReceiptID < " & p_lngReceiptID & " and arc_num_VendorID = " & VendorID & " and arc_bln_Deleted = 'False' " & _
        "and arc_bln_ReservedOnly = 'False' ORDER BY arc_seq_AccountReceiptID ASC) as x where ReceiptDue = 0  " & _
        " GROUP BY  ReceiptDue,arc_dtm_BillDate) as y ORDER BY MaxID DESC"

        oDBFunctions.SQLQuery = strSql
        oCommand.CommandText = strSql

        oDBFunctions.GetDataSet(oRs, oCommand)
        If oRs.Tables(0).Rows.Count > 0 Then
            ' A row exists at this point, so the fallbacks to 0 and to the 1900 date apply only to
            ' empty column values. With no settled receipt the boundary ID stays 0 and the date
            ' stays empty.
            lngPrevReceiptId = IIf(String.IsNullOrEmpty(oRs.Tables(0).Rows(0).Item(0).ToString()), 0, (oRs.Tables(0).Rows(0).Item(0).ToString()))
            strLastReceipt = IIf(String.IsNullOrEmpty(oRs.Tables(0).Rows(0).Item(2).ToString()), #1/1/1900#, (oRs.Tables(0).Rows(0).Item(2).ToString()))
        End If
        oRs.Dispose()

        ' Among the unsettled receipts, groups those whose payment exceeded their prior balance
        ' and takes the highest receipt ID of the first group returned. For example, paid 70
        ' against a prior balance of 50 gives 20, which counts. The loop below skips receipts
        ' below that ID.
        strSql = "SELECT MAX(arc_seq_AccountReceiptID) as MaxID , PaidForPrior FROM (SELECT top 100 percent arc_seq_AccountReceiptID,arc_cur_rentalChg,arc_cur_otherChg,arc_dtm_PaymentDueDate," & _
          "arc_dtm_BillDate,arc_dtm_SystemTime,arc_cur_ChangeAmount,arc_cur_Paid,arc_cur_SecondTaxAmount," & _
          "arc_cur_SalesTaxAmount,arc_cur_PriorBalance,arc_cur_lateFeeAmount,arc_cur_DiscountAmount, " & _
          " (arc_cur_RentalChg + arc_cur_OtherChg+arc_cur_SalesTaxAmount+arc_cur_SecondTaxAmount + arc_cur_LateFeeAmount+ " & _
          "arc_cur_DepositAmt-arc_cur_DiscountAmount-arc_cur_Paid+arc_cur_ChangeAmount) as OverShort ," & _
          "(arc_cur_Paid-arc_cur_PriorBalance) as PaidForPrior   FROM AccountReceipts   " & _
          "WHERE arc_dtm_BillDate >= '" & strLastReceipt & "' and   arc_seq_AccountReceiptID > " & lngPrevReceiptId & "  and arc_seq_AccountReceiptID < " & p_lngReceiptID & " and arc_num_VendorID = " & VendorID & " and arc_bln_Deleted = 'False' " & _
          "and arc_bln_ReservedOnly = 'False' ORDER BY arc_seq_AccountReceiptID ASC) as x where PaidForPrior > 0  " & _
          " GROUP BY  PaidForPrior"
        oDBFunctions.SQLQuery = strSql
        oCommand.CommandText = strSql
        oDBFunctions.GetDataSet(oRs, oCommand)
        If oRs.Tables(0).Rows.Count > 0 Then
            ' With no such receipts the boundary stays 0, so every receipt in the range can be
            ' listed.
            lngLastPaidReceiptId = IIf(IsNothing(oRs.Tables(0).Rows(0).Item(0).ToString()), 0, (oRs.Tables(0).Rows(0).Item(0).ToString()))
        End If

        oRs.Dispose()

        ' Lists each unsettled receipt oldest first, with TotalDue in column 13: charges, taxes,
        ' late fee and deposit, less discount, plus change. TotalDue leaves out payments and prior
        ' balance, and is 0 when any part is NULL.
        strSql = "SELECT top 100 percent arc_seq_AccountReceiptID,arc_cur_rentalChg,arc_cur_otherChg,arc_dtm_PaymentDueDate," & _
        "arc_dtm_BillDate,arc_dtm_SystemTime,arc_cur_ChangeAmount,arc_cur_Paid,arc_cur_SecondTaxAmount," & _
        "arc_cur_SalesTaxAmount,arc_cur_PriorBalance,arc_cur_lateFeeAmount,arc_cur_DiscountAmount, " & _
        "(Case when (arc_cur_RentalChg + arc_cur_OtherChg+arc_cur_SalesTaxAmount+arc_cur_SecondTaxAmount + arc_cur_LateFeeAmount+ " & _
        "arc_cur_DepositAmt-arc_cur_DiscountAmount+arc_cur_ChangeAmount) is null " & _
        " then 0 else (arc_cur_RentalChg + arc_cur_OtherChg+arc_cur_SalesTaxAmount+arc_cur_SecondTaxAmount + arc_cur_LateFeeAmount+ " & _
        "arc_cur_DepositAmt-arc_cur_DiscountAmount+arc_cur_ChangeAmount) end )  as TotalDue   FROM AccountReceipts   " & _
        "WHERE arc_dtm_BillDate >= '" & strLastReceipt & "' and  arc_seq_AccountReceiptID > " & lngPrevReceiptId & "  and arc_seq_AccountReceiptID < " & p_lngReceiptID & " and arc_num_VendorID = " & VendorID & " and arc_bln_Deleted = 'False' " & _
        "and arc_bln_ReservedOnly = 'False' ORDER BY arc_seq_AccountReceiptID ASC"


        oDBFunctions.SQLQuery = strSql
        oCommand.CommandText = strSql
        oDBFunctions.GetDataSet(oRs, oCommand)

        ' Wraps the same query to sum the payments on those receipts; the loop spends this total
        ' against their dues.
        strSql = " Select  SUM(arc_cur_Paid)  as TOTALPAID From ( " & strSql & ") as x"
        oDBFunctions.SQLQuery = strSql
        oCommand.CommandText = strSql
        oDBFunctions.GetDataSet(oRs2, oCommand)
        If oRs2.Tables(0).Rows.Count > 0 Then
            ' An empty sum, when there are no receipts in the range, counts as 0.
            dblAmountpaidforPrior = IIf(String.IsNullOrEmpty(oRs2.Tables(0).Rows(0).Item(0).ToString()), 0, oRs2.Tables(0).Rows(0).Item(0).ToString())
        End If
        oRs2.Dispose()
        blnHasItem = False

        ' Spends the amount already paid on these receipts against each receipt's due, oldest
        ' first. Until that amount runs out, a receipt is listed if its due is above what is left
        ' and its ID is at least the PaidForPrior boundary. After that, this receipt's own payment
        ' is added, later receipts are listed when their due is at least what is left, and the
        ' loop stops when that too is spent.
        For i = 0 To oRs.Tables(0).Rows.Count - 1
            If blnHasItem = False Then
                ' Example: dues of 50, 40 and 30, earlier payments of 60, this receipt paid 20,
                ' boundary 0. The 50 is not above 60, which leaves 10; the 40 is above 10, so that
                ' receipt is listed, and 10 - 40 = -30.
                If CDbl((oRs.Tables(0).Rows(i).Item(13).ToString())) > dblAmountpaidforPrior And CDbl(oRs.Tables(0).Rows(i).Item(0).ToString()) >= lngLastPaidReceiptId Then
                    strReceiptIds = strReceiptIds & oRs.Tables(0).Rows(i).Item(0).ToString() & ","
                End If

                dblAmountpaidforPrior = dblAmountpaidforPrior - CDbl(oRs.Tables(0).Rows(i).Item(13).ToString())
                If dblAmountpaidforPrior <= 0 Then
                    ' Continuing the example: -30 plus 20 is -10, still not positive, so the loop
                    ' stops with only the second receipt listed. Had this receipt paid 50, the
                    ' remainder would be 20, and the third receipt, due 30 >= 20, would be listed
                    ' too.
                    dblAmountpaidforPrior = dblAmountpaidforPrior + CDbl(oRs1.Tables(0).Rows(0).Item(7).ToString())
                    blnHasItem = True
                End If

                If dblAmountpaidforPrior <= 0 Then
                    Exit For
                End If
            Else
                ' Once this receipt's payment is counted, the test is >= rather than >, so a
                ' receipt whose due exactly equals what is left is also listed.
                If CDbl((oRs.Tables(0).Rows(i).Item(13).ToString())) >= dblAmountpaidforPrior And CDbl(oRs.Tables(0).Rows(i).Item(0).ToString()) >= lngLastPaidReceiptId Then
                    strReceiptIds = strReceiptIds & oRs.Tables(0).Rows(i).Item(0).ToString() & ","

                End If

                dblAmountpaidforPrior = dblAmountpaidforPrior - CDbl(oRs.Tables(0).Rows(i).Item(13).ToString())
                If dblAmountpaidforPrior <= 0 Then
                    Exit For
                End If
            End If

        Next

        ' With nothing listed the ID list becomes the text 0, so the query below matches only a
        ' receipt with ID 0. Otherwise the trailing comma is removed, so 101,102, becomes 101,102.
        If strReceiptIds = "" Then
            strReceiptIds = 0
        Else
            strReceiptIds = Left(strReceiptIds, Len(strReceiptIds) - 1)
        End If
        strSql = " Select  arc_num_RentalType  as RentalType From AccountReceipts Where arc_seq_AccountReceiptID IN (" & strReceiptIds & ")"
        oDBFunctions.SQLQuery = strSql
        oCommand.CommandText = strSql
        oDBFunctions.GetDataSet(oRs3, oCommand)
        ' The type is taken from the first row returned for the listed receipts; with no match the
        ' result is 1.
        If oRs3.Tables(0).Rows.Count > 0 Then
            intRentalType = oRs3.Tables(0).Rows(0).Item(0)
        Else
            intRentalType = 1
        End If
        Return intRentalType

    End Function

End Class
