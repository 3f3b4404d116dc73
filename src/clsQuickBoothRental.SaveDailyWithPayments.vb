Imports System.Text
Imports System.Data.SqlClient

Partial Public Class clsQuickBoothRental

    ''' <summary>
    ''' Records one vendor's daily booth bookings and other-item rentals with their payment. It
    ''' inserts an account receipt and looks up its id, then adds booth rental, daily rental and
    ''' payment-by-service-date rows for each booking, and rental and payment rows for each other
    ''' item. It then writes one payment row, completes the receipt, adjusts the vendor's on-account
    ''' balance and optionally checks in today's booths. On success it returns the receipt id. On
    ''' failure it returns "Invalid Vendor ID" or a tag such as "INSERT: DAILY RENTALS". Rows
    ''' written before a failure are not rolled back here.
    ''' </summary>
    Public Shared Function Save_QBOR_Daily_With_Payments(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String, ByVal PaidAmount As String) As String
        ' Pre-tax charge of the booking being processed, read from field 3 of a BookingList entry.
        Dim AdvReceivedBoothCharge As Double
        ' Only the "LogFile" key is read; its value is the prefix of every log file path built in
        ' the Catch blocks.
        Dim AppSettings As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings()
        Dim arrBooth() As String
        Dim arrItemCharge() As String
        Dim arrRentalChargeId() As String
        Dim arrQuantity() As String
        Dim arrBoothCharge() As String
        Dim arrBoothNumber() As String
        Dim BtCharge As Double
        Dim BoothTaxes As String
        Dim Taxable As String
        Dim TaxRate0 As Double
        Dim arrTaxRate() As String
        Dim TaxRate As String
        Dim BoothType As String
        Dim BoothCategory As String
        Dim Taxes As Double
        Dim UnitCharge As Double
        Dim onhold As String = String.Empty
        ' One database helper runs every statement; each step sets its SQLQuery and passes the
        ' shared sqlCmd.
        Dim objDBCmd As New clsDBFunctions
        Dim ORCategory As String
        Dim ItemTax As Double
        Dim ItemTaxchg As String
        Dim sqlCmd As SqlCommand
        ' The builder is reused for every statement and is cleared before each new one, so no
        ' earlier SQL text is carried over.
        Dim strSQL As New StringBuilder
        Dim ItemDescription As String
        Dim OtItemTax() As String
        ' Running tax, pre-tax price and taxed price over all other-item lines; the first two feed
        ' the receipt update and the vendor balance.
        Dim TotalSalesTax As Double
        Dim TotalUnitPrice As Double
        Dim TotalRentalPrice As Double
        Dim OtItemTaxable As String
        Dim OtSalesTax As Double
        Dim UnitPrice As Double
        Dim UnitRentalPrice As Double
        Dim UnitRentalChg As Double
        Dim ORCharge As Double
        sqlCmd = New SqlCommand
        Dim objDs As New DataSet
        ' Date and time are captured once so the receipt insert and the later lookup by date, time
        ' of day, user and PC name compare the same values.
        Dim CurTime As Date = Date.Now
        Dim CurDate As Date = Date.Today
        Dim CurTimeOfDay As Date = TimeOfDay
        Dim Strhist As String
        Dim strCheckcc As String
        Dim PayTotalEarnings As Double
        Dim PayTotalRentalSalesTax As Double
        Dim authno As String
        Dim Verisign As String
        Dim PaidByGC As Boolean
        Dim objDs1 As DataSet
        Dim arrDailyRentalDates() As String
        Dim arrDailyRentalDates1() As String
        Dim arrDailyRentalDates2() As String
        Dim BookingListReceived As String
        Dim ReceivedBooth As String
        Dim ReceivedBoothType As String
        Dim ReceivedBoothCategory As String
        Dim ReceivedBoothCharge As Double
        ' Sum of pre-tax booth charges across bookings, written as the receipt's rental charge.
        Dim NetRentalCharges As Double
        Dim IsOnlineCC As String
        Dim ProdId As String
        Dim PayTotalBalDue As Double
        ' Running pool of the paid amount, handed out first to booths and then to other items, in
        ' input order.
        Dim ReceivedBoothChargeWithAdvancePayment As Double
        Dim PaidBooth As Double
        Dim PaidItem As Double
        Dim CheckInResult As String

        ' These lists are parallel by position: entry n of the charge id, item charge, quantity
        ' and booth lists all describe the n-th other item.
        arrRentalChargeId = RentalChargeId.Split(",")
        arrItemCharge = ItemCharge.Split(",")
        arrQuantity = Quantity.Split(",")
        arrBooth = StrQORBoothNo.Split(",")

        TotalSalesTax = 0
        TotalUnitPrice = 0
        TotalRentalPrice = 0
        strCheckcc = String.Empty
        ' Kept apart from objDs so the online-card query at the end reads into a fresh DataSet.
        objDs1 = New DataSet

        PayTotalBalDue = 0
        ' Amounts shown in parentheses become negative, e.g. "(12.50)" loses its first and last
        ' characters to give "12.50", and then becomes "-12.50".
        For Cn As Integer = 0 To arrItemCharge.Length - 1
            If arrItemCharge(Cn).Contains("(") Then
                arrItemCharge(Cn) = arrItemCharge(Cn).Substring(1, arrItemCharge(Cn).Length - 2)
                arrItemCharge(Cn) = "-" & arrItemCharge(Cn)
            End If

        Next

        Strhist = "Payment made from mobile device"


        ProdId = String.Empty
        BoothTaxes = String.Empty
        Taxable = String.Empty
        TaxRate = String.Empty
        ItemTaxchg = String.Empty
        OtItemTaxable = String.Empty
        ItemTax = 0
        PayTotalRentalSalesTax = 0
        UnitCharge = 0
        NetRentalCharges = 0
        BtCharge = 0
        TaxRate0 = 0
        ORCharge = 0
        Taxes = 0
        ReceivedBoothCharge = 0
        ReceivedBoothType = String.Empty
        BoothType = String.Empty
        BoothCategory = String.Empty
        ORCategory = String.Empty
        ItemDescription = String.Empty
        UnitRentalChg = 0
        PayTotalEarnings = 0
        authno = String.Empty

        ' This later assignment is the text written into the receipt notes during the final
        ' update.
        Strhist = "Payment made from MobilRental"
        ' Only the last 25 characters are kept, e.g. a 30-character name loses its first 5. The
        ' same shortened value is used for the receipt insert, the receipt id lookup and the log
        ' file name, so they stay consistent.
        If (PCName.Length > 25) Then
            PCName = Right(PCName, 25)
        End If

        Verisign = String.Empty

        PaidByGC = False

        ' Mode "3" sets a flag that is later stored in pay_bln_Balance as "True" or "False".
        If ModeOfPayment.Trim().ToString().Equals("3") Then
            PaidByGC = True
        Else
            PaidByGC = False
        End If

        ' The dollar sign is removed so Val and the numeric conversions below read the number,
        ' e.g. "$25.00" becomes "25.00".
        PaidAmount = PaidAmount.Replace("$", "")

        ' The vendor must exist before anything is written. Its on-account amount becomes the
        ' prior balance, and a missing vendor returns "Invalid Vendor ID" with no rows inserted.
        strSQL.Clear()
        sqlCmd.Parameters.Clear()
        strSQL.Append(" select ven_seq_VendorId,ven_cur_OnAccount ")
        strSQL.Append(" FROM Vendors ")
        strSQL.Append(" WHERE ven_seq_VendorId = @VendorId")
        sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)
        objDBCmd.SQLQuery = strSQL.ToString()
        objDBCmd.GetDataSet(objDs, sqlCmd)
        If objDs.Tables(0).Rows.Count > 0 Then
            PayTotalBalDue = Val(objDs.Tables(0).Rows(0).Item(1))
        Else
            Save_QBOR_Daily_With_Payments = "Invalid Vendor ID"
            Exit Function
        End If

        ' The product id found for the vendor is stored on every booth rental and daily rental
        ' row.
        ProdId = ClsTransactions.GetProductIdByVendorId(VendorId)

        'Registering Account Receipt'
        Try
            ' The receipt is created first because every later row refers to its id. Rental type 1
            ' is fixed, and the prior balance is the on-account amount negated, e.g. 40 is stored
            ' as -40.
            strSQL.Clear()
            strSQL.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_num_UserId, ")
            strSQL.Append(" arc_cur_PriorBalance, arc_num_RentalType, arc_txt_PCName, ")
            ' With mode "3" the ChequeNumber value also goes into the receipt's reference column;
            ' the column list and the VALUES list must gain or lose that column together.
            If ModeOfPayment.Equals("3") Then
                strSQL.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime,arc_txt_VersignRefNo) ")
            Else
                strSQL.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime) ")
            End If

            sqlCmd.Parameters.Clear()
            strSQL.Append(" VALUES (@VendorId, " & CInt(UserId) & ", " & Val(PayTotalBalDue * -1) & ", 1, @PCName, ")
            sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)
            sqlCmd.Parameters.AddWithValue("@PCName", PCName)
            If ModeOfPayment.Equals("3") Then
                strSQL.Append("'" & CurDate & "','" & CurDate & "','" & CurTimeOfDay & "',@ChequeNumber)")
                sqlCmd.Parameters.AddWithValue("@ChequeNumber", If(ChequeNumber, String.Empty))
            Else
                strSQL.Append("'" & CurDate & "','" & CurDate & "','" & CurTimeOfDay & "')")
            End If
            objDBCmd.SQLQuery = strSQL.ToString()
            sqlCmd.CommandText = strSQL.ToString()
            objDBCmd.ExecuteQuery(sqlCmd)
        Catch ex As Exception
            ' The failure is logged to a monthly file named after the PC, e.g. "...MRA_<PC>_JAN",
            ' and the error tag is returned with nothing else written.
            Verisign = "INSERT: ACCOUNT RECEIPTS"

            onhold = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into AccountReceipts unsuccessful. [" & VendorId & ", " & UserId & ", " & PCName & ", " & CurDate & ", " & CurDate & ", " & CurTimeOfDay & "]", AppSettings.Item("LogFile") + onhold)
            Return Verisign
        End Try
        ' The new receipt id is found again by the date, time of day, user and PC name used in the
        ' insert. From here on, Verisign holds that id and links every row below; "0" means it was
        ' not found.
        Verisign = clsGeneral.GetAccountReceiptIDByPcName(CurDate, CurTimeOfDay, UserId, PCName)
        If String.Equals("0", Verisign) Then
            Verisign = "INSERT: ACCOUNT RECEIPTS"
            Return Verisign
        End If

        'Registering Booth Rental Dates'
        arrBoothNumber = BoothNumber.Split(",")
        arrBoothCharge = BoothCharge.Split(",")

        ' BookingList holds ";"-separated entries, each ":"-separated. Field 0 is the booth
        ' number, field 2 the rental date (held in ReceivedBoothCategory) and field 3 the charge,
        ' which may carry "$".
        BookingListReceived = BookingList.ToString()
        BookingListReceived = BookingListReceived.Trim()
        ReceivedBoothChargeWithAdvancePayment = 0
        ' The string paid amount is converted into the pool that the allocation steps below draw
        ' from.
        ReceivedBoothChargeWithAdvancePayment = PaidAmount
        arrDailyRentalDates1 = BookingListReceived.Split(";")
        ' An empty booking list skips all booth steps. arrDailyRentalDates1 is still filled,
        ' because the check-in step reads it again.
        If Not BookingList.ToString().Equals("") Then
            For iCounter1 As Integer = 0 To arrDailyRentalDates1.Length - 1
                arrDailyRentalDates2 = arrDailyRentalDates1(iCounter1).Split(":")
                ' Entries with a blank booth field are skipped, e.g. the empty piece left by a
                ' trailing ";".
                If Not arrDailyRentalDates2(0).Trim().ToString().Equals("") Then
                    ReceivedBooth = arrDailyRentalDates2(0).ToString().Trim()
                    ReceivedBoothCategory = arrDailyRentalDates2(2).ToString().Trim()
                    AdvReceivedBoothCharge = Convert.ToDouble(arrDailyRentalDates2(3).ToString().Replace("$", ""))
                    ' The lookup returns "type:category" for the booth, split into the two values
                    ' stored on the rows below.
                    ReceivedBoothType = ClsTransactions.GetBoothTypeBoothCategory(ReceivedBooth)
                    arrDailyRentalDates = ReceivedBoothType.Split(":")
                    BoothType = arrDailyRentalDates(0)
                    BoothCategory = arrDailyRentalDates(1)

                    ' Booth tax settings come back as "flag:rate"; the rate is read only when the
                    ' flag is "True".
                    BoothTaxes = ClsTransactions.GetBoothTaxes()
                    arrTaxRate = BoothTaxes.Split(":")
                    Taxable = arrTaxRate(0)

                    If Taxable.Equals("True") Then
                        TaxRate = arrTaxRate(1)

                        ' Example: a rate of 8 on a charge of 50 gives taxes of 4 and a unit
                        ' charge of 54.
                        Taxes = Val(TaxRate) / 100 * Val(AdvReceivedBoothCharge)
                        UnitCharge = Val(Taxes) + Val(AdvReceivedBoothCharge)
                    Else
                        Taxes = 0
                        UnitCharge = Val(AdvReceivedBoothCharge)
                    End If
                    ' Pre-tax charges and taxes are summed separately because the receipt update
                    ' stores them in separate columns.
                    NetRentalCharges = Val(NetRentalCharges) + Val(AdvReceivedBoothCharge)
                    PayTotalRentalSalesTax = Val(PayTotalRentalSalesTax) + Val(Taxes)

                    'Insert entries into BoothRental table
                    Try
                        ' The booking date fills both the rental start date and the rental date.
                        ' The charge is inserted as quoted text.
                        strSQL.Clear()
                        strSQL.Append(" INSERT INTO BoothRentalDates ")
                        strSQL.Append(" (brd_num_AccountReceiptId, brd_num_VendorId, ")
                        strSQL.Append(" brd_num_Category, brd_num_ProductId, ")
                        strSQL.Append(" brd_num_DeletionLog, brd_dtm_RentalStartDate, ")
                        strSQL.Append(" brd_txt_BoothType, brd_txt_BoothNumber, ")
                        strSQL.Append(" brd_num_RentalType, brd_cur_RentalCharges, brd_dtm_RentalDate) ")

                        sqlCmd.Parameters.Clear()
                        strSQL.Append(" VALUES (@Verisign, @VendorId, ")
                        strSQL.Append(" @BoothCategory, @ProdId, ")
                        strSQL.Append(" 0, @RentalDate, ")
                        strSQL.Append(" @BoothType, @BoothNumber, ")
                        strSQL.Append(" 1, '" & AdvReceivedBoothCharge & "', @RentalDate) ")
                        sqlCmd.Parameters.AddWithValue("@Verisign", Verisign)
                        sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)
                        sqlCmd.Parameters.AddWithValue("@BoothCategory", BoothCategory)
                        sqlCmd.Parameters.AddWithValue("@ProdId", ProdId)
                        sqlCmd.Parameters.AddWithValue("@RentalDate", ReceivedBoothCategory)
                        sqlCmd.Parameters.AddWithValue("@BoothType", BoothType)
                        sqlCmd.Parameters.AddWithValue("@BoothNumber", ReceivedBooth)

                        objDBCmd.SQLQuery = strSQL.ToString()
                        sqlCmd.CommandText = strSQL.ToString()
                        objDBCmd.ExecuteQuery(sqlCmd)

                    Catch ex As Exception
                        Verisign = "INSERT: BOOTH RENTAL DATES"

                        onhold = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper
                        ' The log line records the values that were sent, so a failed row can be
                        ' rebuilt; the receipt and earlier rows are left as written.
                        clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Booth Rental Dates unsuccessful. [" & Verisign & ", " & VendorId & ", " & BoothCategory & ", " & ProdId & ", " & RentalDate & ", " & BoothType & ", " & ReceivedBooth & "," & AdvReceivedBoothCharge & ", " & ReceivedBoothCategory & "]", AppSettings.Item("LogFile") + onhold)
                        Return Verisign
                    End Try

                    Try
                        strSQL.Clear()
                        sqlCmd.Parameters.Clear()
                        ' This marks a held space for the same booth and day as rented. Only rows
                        ' not yet rented and not deleted change, and finding no match is not an
                        ' error.
                        strSQL.Append("update OnHoldSpaces set  ohs_bln_Rented='True' where  ohs_dtm_OnHoldDay=@RentalDate")
                        strSQL.Append(" AND ohs_bln_rented='False' AND ohs_bln_Deleted='False' AND ohs_txt_BoothNumber=@BoothNumber")
                        sqlCmd.Parameters.AddWithValue("@RentalDate", ReceivedBoothCategory)
                        sqlCmd.Parameters.AddWithValue("@BoothNumber", ReceivedBooth)
                        objDBCmd.SQLQuery = strSQL.ToString()
                        sqlCmd.CommandText = strSQL.ToString()
                        objDBCmd.ExecuteQuery(sqlCmd)


                        strSQL.Clear()
                        ' One daily rental row is written per booking, carrying that booking's own
                        ' tax rather than the running total.
                        strSQL.Append(" INSERT INTO DailyRentals ")
                        strSQL.Append(" (drn_txt_BoothType, drn_txt_BoothNumber, drn_num_VendorId, ")
                        strSQL.Append(" drn_dtm_RentalDay, drn_num_ProductId, drn_num_AccountReceiptId, ")
                        strSQL.Append(" drn_num_DeletionLog, drn_cur_RentalCharges, drn_cur_SalesTax, drn_num_Category) ")

                        sqlCmd.Parameters.Clear()
                        strSQL.Append(" VALUES (@BoothType, @BoothNumber, @VendorId, ")
                        strSQL.Append(" @RentalDate, @ProdId, @Verisign,")
                        strSQL.Append(" 0,'" & AdvReceivedBoothCharge & "','" & Taxes & "', @BoothCategory)")
                        sqlCmd.Parameters.AddWithValue("@BoothType", BoothType)
                        sqlCmd.Parameters.AddWithValue("@BoothNumber", ReceivedBooth)
                        sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)
                        sqlCmd.Parameters.AddWithValue("@RentalDate", ReceivedBoothCategory)
                        sqlCmd.Parameters.AddWithValue("@ProdId", ProdId)
                        sqlCmd.Parameters.AddWithValue("@Verisign", Verisign)
                        sqlCmd.Parameters.AddWithValue("@BoothCategory", BoothCategory)

                        objDBCmd.SQLQuery = strSQL.ToString()
                        sqlCmd.CommandText = strSQL.ToString()
                        objDBCmd.ExecuteQuery(sqlCmd)

                    Catch ex As Exception
                        Verisign = "INSERT: DAILY RENTALS"

                        onhold = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper
                        clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into DailyRentals unsuccessful. [" & BoothType & ", " & ReceivedBooth & ", " & VendorId & ", " & RentalDate & ", " & ProdId & ", " & Verisign & ", " & AdvReceivedBoothCharge & "," & PayTotalRentalSalesTax & ", " & BoothCategory & "]", AppSettings.Item("LogFile") + onhold)
                        Return Verisign
                    End Try

                    Try
                        ' The booth receives the smaller of the remaining pool and its pre-tax
                        ' charge, or 0 once the pool is empty. Example: paid 70 with two 50 booths
                        ' gives 50 to the first, leaving 20, then 20 to the second, leaving 0.
                        PaidBooth = 0
                        If ReceivedBoothChargeWithAdvancePayment > 0 Then
                            If ReceivedBoothChargeWithAdvancePayment >= (AdvReceivedBoothCharge * 1) Then
                                PaidBooth = (AdvReceivedBoothCharge * 1)
                            ElseIf ReceivedBoothChargeWithAdvancePayment < (AdvReceivedBoothCharge * 1) Then
                                PaidBooth = ReceivedBoothChargeWithAdvancePayment
                            End If
                        End If

                        strSQL.Clear()
                        ' Booth payments use rental type 'D' and type 'B', one space, the booking
                        ' date as market date and the charge as daily rent; the amount paid is the
                        ' share just allocated.
                        strSQL.Append(" INSERT INTO PaymentbyServiceDate ")
                        strSQL.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                        strSQL.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                        strSQL.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                        strSQL.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")
                        strSQL.Append(" VALUES ")
                        sqlCmd.Parameters.Clear()
                        strSQL.Append(" (@Verisign, @VendorId, @BoothType, 'D', ")
                        strSQL.Append(" 'B', @ModeOfPayment, " & PaidBooth & ", '" & Now.Date & "', ")
                        strSQL.Append(" '" & Now.Date & "', @RentalDate, 1, '" & AdvReceivedBoothCharge & "', ")
                        strSQL.Append(" @BoothCategory, 0, 'False') ")
                        sqlCmd.Parameters.AddWithValue("@Verisign", Verisign)
                        sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)
                        sqlCmd.Parameters.AddWithValue("@BoothType", BoothType)
                        sqlCmd.Parameters.AddWithValue("@ModeOfPayment", ModeOfPayment)
                        sqlCmd.Parameters.AddWithValue("@RentalDate", ReceivedBoothCategory)
                        sqlCmd.Parameters.AddWithValue("@BoothCategory", BoothCategory)
                        objDBCmd.SQLQuery = strSQL.ToString()
                        sqlCmd.CommandText = strSQL.ToString()
                        objDBCmd.ExecuteQuery(sqlCmd)

                        ' The pool shrinks by the full charge and never goes below 0, so later
                        ' bookings and items get only what remains.
                        If ReceivedBoothChargeWithAdvancePayment > (AdvReceivedBoothCharge * 1) Then
                            ReceivedBoothChargeWithAdvancePayment = ReceivedBoothChargeWithAdvancePayment - (AdvReceivedBoothCharge * 1)
                        ElseIf ReceivedBoothChargeWithAdvancePayment <= (AdvReceivedBoothCharge * 1) Then
                            ReceivedBoothChargeWithAdvancePayment = 0
                        End If

                    Catch ex As Exception
                        ' This failure returns its tag without writing a log entry.
                        Verisign = "INSERT: PAYMENT BY SERVICE DATE"
                        Return Verisign
                    End Try
                End If
            Next
        End If

        'Registering Daily Other Rentals
        If Not String.IsNullOrEmpty(RentalChargeId) Then
            ' Only the rate is taken from this "flag:rate" setting; whether each item is taxed is
            ' decided per charge id by GetOtherItemIsTaxable.
            ItemTaxchg = clsQuickOtherItem.GetOtherItemTaxes()
            OtItemTax = ItemTaxchg.Split(":")
            OtItemTaxable = OtItemTax(0)
            ItemTax = OtItemTax(1)
            For cntRental As Integer = 0 To arrRentalChargeId.Length - 1

                OtSalesTax = 0
                UnitRentalPrice = 0

                ' Charge times quantity, converted from the split strings, e.g. "2.50" and "4"
                ' give 10. A parenthesized charge gives a negative line.
                UnitPrice = arrItemCharge(cntRental) * arrQuantity(cntRental)

                If GetOtherItemIsTaxable(arrRentalChargeId(cntRental)) Then

                    ' Example: a rate of 7 on a line of 10 gives 0.70 tax and a taxed price of
                    ' 10.70.
                    OtSalesTax = (Val(ItemTax) / 100) * UnitPrice
                    UnitRentalPrice = UnitPrice + OtSalesTax

                Else
                    OtSalesTax = 0
                    UnitRentalPrice = UnitPrice
                End If

                TotalSalesTax = TotalSalesTax + OtSalesTax
                TotalUnitPrice = TotalUnitPrice + UnitPrice
                TotalRentalPrice = TotalRentalPrice + UnitRentalPrice

                ' Category and description come from the charge definition. A missing definition
                ' returns the select tag, but a database exception is rethrown to the caller with
                ' only its message rather than returned as a tag.
                Try
                    strSQL.Clear()
                    strSQL.Append(" SELECT orc_num_otheritemcategory,orc_txt_Description ")
                    strSQL.Append(" FROM OtherRentalCharges ")
                    sqlCmd.Parameters.Clear()
                    strSQL.Append(" WHERE orc_seq_otherRentalChargeId = @RentalChargeId")
                    sqlCmd.Parameters.AddWithValue("@RentalChargeId", arrRentalChargeId(cntRental))
                    objDBCmd.SQLQuery = strSQL.ToString()
                    objDBCmd.GetDataSet(objDs, sqlCmd)
                    If objDs.Tables(0).Rows.Count > 0 Then
                        ORCategory = objDs.Tables(0).Rows(0).Item(0).ToString()
                        ItemDescription = objDs.Tables(0).Rows(0).Item(1).ToString()
                    Else
                        ORCategory = "No Category Available"
                        Verisign = "SELECT: OTHER RENTAL CHARGES"
                        Return Verisign
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

                Try

                    ' The rental day is today's date, not a booking date. Both unit price columns
                    ' get the item charge, and the second-level tax column gets UnitRentalChg,
                    ' which nothing in this method changes from 0.
                    strSQL.Clear()
                    strSQL.Append(" INSERT INTO DailyOtherRentals ")
                    strSQL.Append(" (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_Rentalday, ")
                    strSQL.Append(" dor_num_Quantity, dor_num_AccountRecieptId, dor_cur_UnitPrice, ")
                    strSQL.Append(" dor_cur_SalesTax, dor_cur_SecLevelTax, dor_cur_UnitRentalPrice, ")
                    strSQL.Append(" dor_txt_Reference, dor_num_Category, dor_txt_BoothNumber) ")
                    sqlCmd.Parameters.Clear()
                    strSQL.Append(" VALUES (@VendorId, @RentalChargeId, '" & CurDate & "',")
                    strSQL.Append(" @Quantity, @Verisign, @ItemCharge, ")
                    strSQL.Append(" '" & OtSalesTax & "', '" & UnitRentalChg & "', @ItemCharge, ")
                    sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)
                    sqlCmd.Parameters.AddWithValue("@RentalChargeId", arrRentalChargeId(cntRental))
                    sqlCmd.Parameters.AddWithValue("@Quantity", arrQuantity(cntRental))
                    sqlCmd.Parameters.AddWithValue("@Verisign", Verisign)
                    sqlCmd.Parameters.AddWithValue("@ItemCharge", arrItemCharge(cntRental))
                    sqlCmd.Parameters.AddWithValue("@Reference", If(Reference, String.Empty))
                    sqlCmd.Parameters.AddWithValue("@ORCategory", ORCategory)
                    ' Booth numbers are matched to items by position in StrQORBoothNo; a blank
                    ' entry or a position past its end stores "None". Example: "A1,,B2" gives A1,
                    ' None, B2, then None for a fourth item.
                    If cntRental >= 0 And cntRental < arrBooth.Length Then
                        strSQL.Append(" @Reference, @ORCategory, @BoothNumber) ")
                        sqlCmd.Parameters.AddWithValue("@BoothNumber", IIf(arrBooth(cntRental).Trim().ToString().Equals(""), "None", arrBooth(cntRental)))
                    Else
                        strSQL.Append(" @Reference, @ORCategory, 'None') ")
                    End If

                    objDBCmd.SQLQuery = strSQL.ToString()
                    sqlCmd.CommandText = strSQL.ToString()
                    objDBCmd.ExecuteQuery(sqlCmd)

                Catch ex As Exception
                    Verisign = "INSERT: DAILY OTHER RENTALS"

                    onhold = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper
                    ' The whole input lists are logged, not only the failing item, so the entire
                    ' request can be rebuilt.
                    clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " & UserId & ". Insertion into DailyOtherRentals unsuccessful. [" & VendorId & ", " & RentalChargeId & ", " & CurDate & ", " & Quantity & ", " & Verisign & ", " & ItemCharge & ", " & OtSalesTax & ", " & UnitRentalChg & ", " & ItemCharge & ", " & Reference & ", " & ORCategory & ", " & BoothNumber & "]", AppSettings.Item("LogFile") + onhold)
                    Return Verisign
                End Try

                Try

                    ' Items draw from whatever the booths left in the pool, using the same min
                    ' rule on charge times quantity. A negative line with a positive pool pays
                    ' that negative amount and enlarges the pool, e.g. pool 5 and line -3 leave 8.
                    PaidItem = 0
                    If ReceivedBoothChargeWithAdvancePayment > 0 Then
                        If ReceivedBoothChargeWithAdvancePayment >= (arrItemCharge(cntRental) * arrQuantity(cntRental)) Then
                            PaidItem = (arrItemCharge(cntRental) * arrQuantity(cntRental))
                        ElseIf ReceivedBoothChargeWithAdvancePayment < (arrItemCharge(cntRental) * arrQuantity(cntRental)) Then
                            PaidItem = ReceivedBoothChargeWithAdvancePayment
                        End If
                    End If

                    strSQL.Clear()
                    ' Item payments store the description in the booth type column, today as
                    ' market date, the quantity as the number of spaces and the item charge as
                    ' daily rent.
                    strSQL.Append(" INSERT INTO PaymentbyServiceDate ")
                    strSQL.Append(" (psd_num_AccountReceiptId, psd_num_VendorID, psd_txt_BoothType, psd_txt_RentalType, ")
                    strSQL.Append(" psd_txt_Type, psd_num_ModeofPayment, psd_cur_AmountPaid, psd_dtm_DatePaid, ")
                    strSQL.Append(" psd_dtm_SystemDate, psd_dtm_MarketDate, psd_num_NoOfSpaces, psd_cur_DailyRent, ")
                    strSQL.Append(" psd_num_Category, psd_cur_Discount, psd_bln_AdvancePayment) ")
                    strSQL.Append(" VALUES ")
                    sqlCmd.Parameters.Clear()
                    strSQL.Append(" (@Verisign, @VendorId, @ItemDescription, 'D', ")
                    strSQL.Append(" 'B', @ModeOfPayment, " & PaidItem & ", '" & Now.Date & "', ")
                    strSQL.Append(" '" & Now.Date & "', '" & Now.Date & "', @Quantity, @ItemCharge, ")
                    strSQL.Append(" @ORCategory, 0, 'False') ")
                    sqlCmd.Parameters.AddWithValue("@Verisign", Verisign)
                    sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)
                    sqlCmd.Parameters.AddWithValue("@ItemDescription", ItemDescription)
                    sqlCmd.Parameters.AddWithValue("@ModeOfPayment", ModeOfPayment)
                    sqlCmd.Parameters.AddWithValue("@Quantity", arrQuantity(cntRental))
                    sqlCmd.Parameters.AddWithValue("@ItemCharge", arrItemCharge(cntRental))
                    sqlCmd.Parameters.AddWithValue("@ORCategory", ORCategory)
                    objDBCmd.SQLQuery = strSQL.ToString()
                    sqlCmd.CommandText = strSQL.ToString()
                    objDBCmd.ExecuteQuery(sqlCmd)

                    If ReceivedBoothChargeWithAdvancePayment > (arrItemCharge(cntRental) * arrQuantity(cntRental)) Then
                        ReceivedBoothChargeWithAdvancePayment = ReceivedBoothChargeWithAdvancePayment - (arrItemCharge(cntRental) * arrQuantity(cntRental))
                    ElseIf ReceivedBoothChargeWithAdvancePayment <= (arrItemCharge(cntRental) * arrQuantity(cntRental)) Then
                        ReceivedBoothChargeWithAdvancePayment = 0
                    End If

                Catch ex As Exception
                    Verisign = "INSERT: PAYMENT BY SERVICE DATE"
                    Return Verisign
                End Try
            Next
        End If

        'Registering Payment'
        Try
            ' A payment row is written only for a positive paid amount. A zero payment leaves the
            ' rental rows and receipt without one.
            If Val(PaidAmount) > 0 Then
                Dim RewardPointCost As Decimal = 0

                ' A reward point cost above 0 adds two columns to both the column list and the
                ' values list, keeping their counts equal.
                RewardPointCost = clsGeneral.GetBTRewardPointsCost(1, Verisign)

                strSQL.Clear()
                strSQL.Append(" INSERT INTO Payments ")
                strSQL.Append(" (pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                ' With mode "3" the ChequeNumber value goes into the transaction id column;
                ' otherwise it goes into the instrument number column.
                If Trim(ModeOfPayment) = "3" Then
                    strSQL.Append(" pay_txt_VerisignTransactionId, pay_num_ModeOfPayment,pay_txt_VerisignTransactionType,")
                Else
                    strSQL.Append("pay_txt_InstrumentNo, pay_num_ModeOfPayment, pay_txt_VerisignTransactionType,")
                End If
                strSQL.Append(" pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category,pay_bln_Balance")
                If RewardPointCost > 0 Then
                    strSQL.Append(" , Pay_int_EarnedPoints, Pay_int_RewardPointCost)")
                Else
                    strSQL.Append(" )")
                End If
                sqlCmd.Parameters.Clear()
                ' The amount is formatted in the current culture with two decimals and digit
                ' grouping, e.g. 1234.5 becomes "$1,234.50" under a US culture.
                strSQL.Append(" VALUES ('" & FormatCurrency(Val(PaidAmount), 2, , True, True) & "','" & CurDate & "',")
                strSQL.Append(" @ChequeNumber, @ModeOfPayment, @CCTransactionType,")
                sqlCmd.Parameters.AddWithValue("@ChequeNumber", If(ChequeNumber, String.Empty))
                sqlCmd.Parameters.AddWithValue("@ModeOfPayment", ModeOfPayment)
                sqlCmd.Parameters.AddWithValue("@CCTransactionType", If(CCTransactionType, String.Empty))

                'For empty booking case
                If Not BookingList.ToString().Equals("") Then
                Else
                    BoothCategory = ORCategory
                End If
                strSQL.Append(" @Verisign,'" & CurDate & "', @BoothCategory,'" & PaidByGC & "'")
                sqlCmd.Parameters.AddWithValue("@Verisign", Verisign)
                sqlCmd.Parameters.AddWithValue("@BoothCategory", BoothCategory)

                If RewardPointCost > 0 Then
                    ' Earned points are the paid amount times the point cost, rounded, e.g. 25
                    ' paid at a cost of 2 gives 50 points.
                    strSQL.Append(" ," & CInt(Math.Round(Val(PaidAmount) * RewardPointCost)) & "," & CInt(RewardPointCost) & ")")
                Else
                    strSQL.Append(" )")
                End If

                objDBCmd.SQLQuery = strSQL.ToString()
                sqlCmd.CommandText = strSQL.ToString()

                objDBCmd.ExecuteQuery(sqlCmd)
            End If


        Catch ex As Exception
            Verisign = "INSERT: PAYMENTS"

            onhold = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Payments unsuccessful. [" & Val(NetRentalCharges + PayTotalRentalSalesTax) + Val(TotalRentalPrice) & ", " & CurDate & ", " & ChequeNumber & ", " & ModeOfPayment & ", " & Verisign & ", " & CurDate & ", " & BoothCategory & "]", AppSettings.Item("LogFile") + onhold)
            Return Verisign
        End Try

        'Updating Account Receipts'
        Try
            ' The receipt is completed with pre-tax booth charges, pre-tax item charges, combined
            ' tax and the paid amount, and is closed with arc_bln_IsOpen = 0.
            strSQL.Clear()
            strSQL.Append(" UPDATE AccountReceipts ")
            sqlCmd.Parameters.Clear()
            strSQL.Append(" SET arc_num_VendorId = @VendorId,")
            strSQL.Append(" arc_txt_VendorName = @VendorName,")
            sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)
            sqlCmd.Parameters.AddWithValue("@VendorName", If(VendorName, String.Empty))
            strSQL.Append(" arc_cur_RentalChg = '" & NetRentalCharges & "',")
            strSQL.Append(" arc_cur_OtherChg = '" & TotalUnitPrice & "',")
            strSQL.Append(" arc_cur_SalesTaxAmount = '" & FormatCurrency(Val(PayTotalRentalSalesTax + TotalSalesTax), 2, , True, True) & "',")
            strSQL.Append(" arc_cur_Paid = '" & FormatCurrency(Val(PaidAmount), 2, , True, True) & "',")
            strSQL.Append(" arc_bln_IsOpen = 0 ,")
            strSQL.Append(" arc_mem_Notes = '" & Strhist & "'")
            strSQL.Append(" WHERE arc_seq_AccountReceiptId = @Verisign")
            sqlCmd.Parameters.AddWithValue("@Verisign", Verisign)
            objDBCmd.SQLQuery = strSQL.ToString()
            sqlCmd.CommandText = strSQL.ToString()
            objDBCmd.ExecuteQuery(sqlCmd)
        Catch ex As Exception
            Verisign = "UPDATE: ACCOUNT RECEIPTS"

            onhold = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Updation into Account Receipts unsuccessful. [" & VendorId & ", " & Replace(VendorName, "'", "''") & ", " & NetRentalCharges & ", " & TotalRentalPrice & ", " & Val(PayTotalRentalSalesTax + TotalSalesTax) & ", " & Val(NetRentalCharges + PayTotalRentalSalesTax) + Val(TotalRentalPrice) & ", " & Strhist & "," & Verisign & "]", AppSettings.Item("LogFile") + onhold)
            Return Verisign
        End Try
        'Reducing the credit from the user account'
        Try
            ' The total due is booth charges plus item charges plus both taxes. Example: 50 + 4 +
            ' 10 + 0.70 = 64.70, so paying 70 adds 5.30 to on-account and paying 60 subtracts
            ' 4.70. An exact match leaves the vendor unchanged.
            If Val(PaidAmount) <> NetRentalCharges + TotalUnitPrice + (PayTotalRentalSalesTax + TotalSalesTax) Then
                strSQL.Clear()
                strSQL.Append(" UPDATE VENDORS ")
                If Val(PaidAmount) > NetRentalCharges + TotalUnitPrice + (PayTotalRentalSalesTax + TotalSalesTax) Then
                    strSQL.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount+" & PaidAmount - (NetRentalCharges + TotalUnitPrice + (PayTotalRentalSalesTax + TotalSalesTax)) & "")
                ElseIf Val(PaidAmount) < NetRentalCharges + TotalUnitPrice + (PayTotalRentalSalesTax + TotalSalesTax) Then
                    strSQL.Append(" SET ven_cur_OnAccount = ven_cur_OnAccount-" & NetRentalCharges + TotalUnitPrice + (PayTotalRentalSalesTax + TotalSalesTax) - PaidAmount & "")
                End If
                strSQL.Append(" WHERE ven_seq_VendorId = @VendorId")
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.AddWithValue("@VendorId", VendorId)

                objDBCmd.SQLQuery = strSQL.ToString()
                sqlCmd.CommandText = strSQL.ToString()
                objDBCmd.ExecuteQuery(sqlCmd)
            End If
        Catch ex As Exception
            Verisign = "UPDATE: VENDORS"

            onhold = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Updation into Vendors unsuccessful. [" & VendorId & ", " & Replace(VendorName, "'", "''") & ", " & NetRentalCharges & ", " & TotalRentalPrice & ", " & Val(PayTotalRentalSalesTax + TotalSalesTax) & ", " & Val(NetRentalCharges + PayTotalRentalSalesTax) + Val(TotalRentalPrice) & ", " & Strhist & "," & Verisign & "]", AppSettings.Item("LogFile") + onhold)
            Return Verisign
        End Try

        CheckInResult = String.Empty

        strSQL.Clear()
        sqlCmd.Parameters.Clear()
        ' Check-in runs only when the system parameter is true, and only for bookings dated today.
        ' It reparses the same booking list and calls ProcessBoothCheckIn with the booth, PC name
        ' and receipt id.
        strSQL.Append(" Select spm_bln_CheckInVendor from sysparms")
        objDBCmd.SQLQuery = strSQL.ToString()
        sqlCmd.CommandText = strSQL.ToString()
        objDBCmd.GetDataSet(objDs, sqlCmd)
        Try
            If (objDs.Tables(0).Rows.Count > 0) Then
                If objDs.Tables(0).Rows(0).Item(0) = True Then
                    If Not BookingList.ToString().Equals("") Then
                        For iCounter1 As Integer = 0 To arrDailyRentalDates1.Length - 1
                            arrDailyRentalDates2 = arrDailyRentalDates1(iCounter1).Split(":")
                            If Not arrDailyRentalDates2(0).Trim().ToString().Equals("") Then
                                ReceivedBooth = arrDailyRentalDates2(0).ToString().Trim()
                                ReceivedBoothCategory = arrDailyRentalDates2(2).ToString().Trim()
                                ' A date that does not parse throws, and the empty Catch below
                                ' swallows it, so check-in problems never change the returned
                                ' value.
                                If (DateTime.Parse(ReceivedBoothCategory) = Today.Date) Then
                                    CheckInResult = ProcessBoothCheckIn(ReceivedBooth, PCName, Verisign)
                                End If
                            End If
                        Next

                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        ' For mode "3" the online-card setting is read. No settings row is treated as 1, and only
        ' a value of 0 records the receipt, vendor and ChequeNumber through
        ' UpdateVerifoneUnsavedTable.
        If Trim(ModeOfPayment) = "3" Then

            strCheckcc = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"
            objDBCmd.SQLQuery = strCheckcc
            sqlCmd.CommandText = strCheckcc
            objDBCmd.GetDataSet(objDs1, sqlCmd)
            If (objDs1.Tables(0).Rows.Count > 0) Then
                IsOnlineCC = objDs1.Tables(0).Rows(0).Item(0).ToString()
            Else
                IsOnlineCC = 1

            End If

            If IsOnlineCC = 0 Then
                clsPayments.UpdateVerifoneUnsavedTable(Verisign, VendorId, ChequeNumber)
            End If
        End If
        ' When every step succeeds, the caller receives the receipt id.
        Save_QBOR_Daily_With_Payments = (Verisign)
        Exit Function
    End Function

End Class
