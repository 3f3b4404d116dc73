Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Collections.Specialized
Imports System.Text

Partial Public Class clsQuickBoothRental

    ''' <summary>
    ''' Records one mobile rental payment for a vendor. It creates an account receipt, then writes a
    ''' booth rental row and a daily rental row for each booking, then a daily other-rental row for
    ''' each extra item, and finally stores the payment and fills in the receipt totals. The receipt
    ''' ID read back after the first insert links every later row. The running totals built in the
    ''' booking and item loops feed the surcharge, the payment and the receipt update, so the steps
    ''' must stay in this order. On success it returns the receipt ID; a failed step returns a short
    ''' tag such as "INSERT: PAYMENTS" or "Invalid Vendor ID", mostly after writing a log entry.
    ''' </summary>
    Public Shared Function Save_QBOR_Daily(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, _
                                    ByVal PCName As String, ByVal UserId As String, _
                                    ByVal BoothNumber As String, ByVal BoothCharge As String, _
                                     ByVal RentalChargeId As String, ByVal Quantity As String, _
                                    ByVal ItemCharge As String, _
                                    ByVal ModeOfPayment As String, ByVal ChequeNumber As String, _
                                    ByVal Reference As String, ByVal BookingList As String, _
                                   ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String

        Dim OtherItemId As Integer
        ' AppSettings supplies the "LogFile" folder prefix that every failure log entry below is
        ' written under.
        Dim appsettings As NameValueCollection = ConfigurationManager.AppSettings
        'Parse CSV into Array
        Dim QORBoothNumber As String()
        Dim arrItemCharge As String()
        Dim arrRentalChargeId As String()
        Dim arrquantity As String()
        Dim arrBoothCharge As String()
        Dim arrBoothNumber As String()
        Dim ArrBoothTaxes As String()
        Dim ArrSplitSalesTax As String()
        Dim ArrRentalsplit As String()
        Dim mainstr() As String
        Dim NewBoothContent() As String
        Dim dblMemberID As Double
        Dim dblTotalSalesTax As Double
        Dim dblTotalOtherCharges As Double
        Dim dblTotalItemsCharge As Double
        Dim dblRentalCharge As Double
        Dim dblCreditCardCharge As Double
        Dim dblCreditCard_Rentalcharge As Double
        Dim dblCreditCard_Othercharge As Double
        Dim dblCreditCard_DailyothersCharge As Double
        Dim dblNewRentalTaxes As Double
        Dim dblTransQuantity As Double
        Dim dblTransQORCharges As Double
        Dim decRewardPointCost As Decimal
        Dim strMsg As String
        Dim strBookingList As String
        Dim strRentalBoothNumber As String
        Dim DailyScreeningDate As String
        Dim blncc As String

        Dim strReceiveLog As String = String.Empty
        ' One database helper, one command, one dataset and one builder are reused by every query
        ' in the method, which is why parameters and SQL text are cleared before each statement.
        Dim clsDB As New clsDBFunctions
        Dim sqlString As New StringBuilder
        Dim cmd As New SqlCommand()
        Dim dsDataset As New DataSet
        Dim strMarketId As String = clsGeneral.FetchMarketID

        ' DtmToday and conversiontime are written into the new receipt and then used again to look
        ' that receipt up, so both must keep the same values between those two calls.
        Dim DtmToday As DateTime = Date.Today
        ' Holds the server's time of day unless the market ID below selects a time zone; markets
        ' not listed keep the server time.
        Dim conversiontime As DateTime = TimeOfDay

        If strMarketId.Equals("90") Then
            conversiontime = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Pacific Standard Time"))
        ElseIf strMarketId.Equals("5") Or strMarketId.Equals("6") Or strMarketId.Equals("16") Or strMarketId.Equals("18") Then
            conversiontime = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Eastern Standard Time"))
        ElseIf strMarketId.Equals("10") Or strMarketId.Equals("17") Then
            conversiontime = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Central Standard Time"))
        End If

        'Parse CSV into Array
        arrRentalChargeId = RentalChargeId.Split(",")
        'Parse CSV into Array
        arrItemCharge = ItemCharge.Split(",")

        'Parse CSV into Array
        arrquantity = Quantity.Split(",")

        QORBoothNumber = StrQORBoothNo.Split(",")

        dblTotalOtherCharges = 0
        dblTotalItemsCharge = 0
        dblTotalSalesTax = 0
        dblMemberID = 0

        ' Turns bracketed negative amounts into signed ones by dropping the first and last
        ' characters, e.g. "(12.50)" becomes "-12.50"; only entries containing "(" are touched.
        For intCnt As Integer = 0 To arrItemCharge.Length - 1
            If arrItemCharge(intCnt).Contains("(") Then
                arrItemCharge(intCnt) = arrItemCharge(intCnt).Substring(1, arrItemCharge(intCnt).Length - 2)
                arrItemCharge(intCnt) = "-" + arrItemCharge(intCnt)
            End If

        Next
        ' Stored as the receipt note when the receipt totals are written.
        strMsg = "Payment made from mobile device"

        'Get products id based on vendorid
        Dim strProductId As String = String.Empty
        Dim BoothTaxes As String = String.Empty
        Dim strBoothTaxIncluded As String = String.Empty
        Dim strSalesTaxRental As String = String.Empty
        Dim strTaxExempt As String = String.Empty
        Dim strBoothSalesTaxID As String = String.Empty
        Dim dblBoothSalesTax As Double = 0
        Dim dblNetAmount As Double = 0
        Dim dblSalesTaxAmountRental As Double = 0
        Dim dblGrossAmount As Double = 0
        Dim dblSalesTaxRental As Double = 0
        Dim strRentalBoothTypeID As String = String.Empty
        Dim strBoothType As String = String.Empty
        Dim strBoothCategory As String = String.Empty
        Dim sql As String = String.Empty
        Dim dstCC As New DataSet
        Dim orcnumotheritemcategory As String = String.Empty
        Dim dblOtherItemCharge As Double = 0

        ' Keeps the last 25 characters, e.g. a 30-character name loses its first 5. The shortened
        ' name is what the receipt stores and what the lookup and log file names use afterwards.
        If PCName.Length > 25 Then
            PCName = Right(PCName, 25)
        End If

        Dim strAccReceiptId As String = String.Empty
        Dim blnBalance As Boolean = False

        ' The result is stored as pay_bln_Balance on the payment row.
        If ModeOfPayment.Trim.ToString.Equals("3") Then
            blnBalance = True
        Else
            blnBalance = False
        End If

        sqlString.Clear()
        sqlString.Append(" select ven_seq_VendorId,ven_cur_OnAccount ")
        sqlString.Append(" FROM Vendors ")
        sqlString.Append(" WHERE ven_seq_VendorId = @VendorId")
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@VendorId", VendorId)
        clsDB.SQLQuery = sqlString.ToString()
        clsDB.GetDataSet(dsDataset, cmd)
        ' Column 1 is ven_cur_OnAccount; its negation becomes the receipt's prior balance.
        If dsDataset.Tables(0).Rows.Count > 0 Then
            dblMemberID = Val(dsDataset.Tables(0).Rows(0).Item(1))
        Else
            ' An unknown vendor stops the method before anything is written.
            Return "Invalid Vendor ID"
        End If

        'Get products id based on vendorid
        strProductId = ClsTransactions.GetProductIdByVendorId(VendorId)

        'Insert Payment Details into AccountReceipts
        Try
            sqlString.Clear()
            sqlString.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_num_UserId, ")
            sqlString.Append(" arc_cur_PriorBalance, arc_num_RentalType, arc_txt_PCName, ")
            ' For mode "3" the column list gains arc_txt_VersignRefNo, which is filled from
            ' ChequeNumber.
            If ModeOfPayment.Equals("3") Then
                sqlString.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime,arc_txt_VersignRefNo) ")

            Else
                sqlString.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime) ")
            End If
            ' Prior balance is the negated on-account amount, e.g. 25 on account gives -25. Rental
            ' type is fixed at 1, and the dates and time are written as literals.
            sqlString.Append(" VALUES (@VendorId, " & CInt(UserId) & ", " & Val(-1 * dblMemberID) & ", 1, @PCName, ")
            If ModeOfPayment.Equals("3") Then
                sqlString.Append("'" & DtmToday & "','" & DtmToday & "','" & conversiontime & "',@ChequeNumber)")
            Else
                sqlString.Append("'" & DtmToday & "','" & DtmToday & "','" & conversiontime & "')")
            End If

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@VendorId", VendorId)
            cmd.Parameters.AddWithValue("@PCName", If(PCName, String.Empty))
            ' The cheque number parameter is added in both modes, though only the mode "3" text
            ' refers to it.
            cmd.Parameters.AddWithValue("@ChequeNumber", If(ChequeNumber, String.Empty))
            clsDB.SQLQuery = sqlString.ToString()
            cmd.CommandText = sqlString.ToString()
            clsDB.ExecuteQuery(cmd)
        Catch ex As Exception
            strAccReceiptId = "INSERT: ACCOUNT RECEIPTS"
            ' Log file names join the LogFile folder, the PC name and the upper-case month
            ' abbreviation, e.g. "MobilRental Log\MRA_POS7_MAR" in March.
            strReceiveLog = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper()
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into AccountReceipts unsuccessful. [" & VendorId & ", " & UserId & ", " & PCName & ", " & DtmToday & ", " & DtmToday & ", " & conversiontime & "]", appsettings("LogFile") & strReceiveLog)
            Return strAccReceiptId
        End Try
        'Get account receipt id
        strAccReceiptId = clsGeneral.GetAccountReceiptIDByPcName(DtmToday, conversiontime, UserId, PCName)
        ' The receipt is found by date, time, user and PC name; "0" means no match, and the method
        ' then reports that the receipt insert failed.
        If String.Equals("0", strAccReceiptId) Then
            strAccReceiptId = "INSERT: ACCOUNT RECEIPTS"
            Return strAccReceiptId
        Else

            'Parse CSV into Array
            arrBoothNumber = BoothNumber.Split(",")
            'Parse CSV into Array
            arrBoothCharge = BoothCharge.Split(",")

            ' BookingList holds ";"-separated bookings, each split by ":" into booth number (field
            ' 0), rental day (field 2) and charge (field 3, "$" allowed), e.g.
            ' "B12:x:<day>:$40.00"; field 1 is not read here.
            strBookingList = BookingList.ToString
            strBookingList = strBookingList.Trim

            mainstr = strBookingList.Split(";")

            ' An empty list skips the loop, and entries with a blank booth number, such as the one
            ' after a trailing ";", are skipped inside it.
            If Not BookingList.ToString.Equals("") Then
                For z As Integer = 0 To mainstr.Length - 1
                    NewBoothContent = mainstr(z).Split(":")
                    If Not NewBoothContent(0).Trim.ToString.Equals("") Then

                        strRentalBoothNumber = NewBoothContent(0).ToString.Trim
                        DailyScreeningDate = NewBoothContent(2).ToString.Trim
                        dblRentalCharge = Convert.ToDouble(NewBoothContent(3).ToString.Replace("$", ""))
                        ' Expected as "type:category"; without the second part ArrRentalsplit(1)
                        ' throws.
                        strRentalBoothTypeID = ClsTransactions.GetBoothTypeBoothCategory(strRentalBoothNumber)
                        ArrRentalsplit = strRentalBoothTypeID.Split(":")
                        strBoothType = ArrRentalsplit(0)
                        strBoothCategory = ArrRentalsplit(1)

                        ' The booth tax setting is read for each booking as "flag:rate". Tax
                        ' applies only when the flag is exactly "True", e.g. rate 8 on a 40.00
                        ' charge gives 3.20 tax and 43.20 with tax.
                        BoothTaxes = ClsTransactions.GetBoothTaxes()
                        ArrBoothTaxes = BoothTaxes.Split(":")
                        strBoothTaxIncluded = ArrBoothTaxes(0)
                        If strBoothTaxIncluded.Equals("True") Then
                            strSalesTaxRental = ArrBoothTaxes(1)
                            dblSalesTaxRental = ((Val(strSalesTaxRental) / 100) * Val(dblRentalCharge))
                            dblSalesTaxAmountRental = Val(dblSalesTaxRental) + Val(dblRentalCharge)
                        Else
                            dblSalesTaxRental = 0
                            dblSalesTaxAmountRental = Val(dblRentalCharge)

                        End If
                        ' dblGrossAmount sums the pre-tax rental charges, and dblNetAmount sums
                        ' only the rental sales tax. Both feed the surcharge, the payment and the
                        ' receipt update.
                        dblGrossAmount = Val(dblGrossAmount) + Val(dblRentalCharge)
                        dblNetAmount = Val(dblNetAmount) + Val(dblSalesTaxRental)

                        Try
                            sqlString.Clear()
                            sqlString.Append(" INSERT INTO BoothRentalDates ")
                            sqlString.Append(" (brd_num_AccountReceiptId, brd_num_VendorId, ")
                            sqlString.Append(" brd_num_Category, brd_num_ProductId, ")
                            sqlString.Append(" brd_num_DeletionLog, brd_dtm_RentalStartDate, ")
                            sqlString.Append(" brd_txt_BoothType, brd_txt_BoothNumber, ")
                            sqlString.Append(" brd_num_RentalType, brd_cur_RentalCharges, brd_dtm_RentalDate) ")
                            ' The receipt ID, category, product ID, booth type and charge are
                            ' written as literals, while vendor, booth and day are parameters; the
                            ' booking's day fills both the start date and the rental date.
                            sqlString.Append(" VALUES ('" & strAccReceiptId & "',@VendorId, ")
                            sqlString.Append(" '" & strBoothCategory & "','" & strProductId & "', ")
                            sqlString.Append(" 0, @RentalDay, ")
                            sqlString.Append(" '" & strBoothType & "',@BoothNumber, ")
                            sqlString.Append(" 1, '" & dblRentalCharge & "',@RentalDay) ")
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@VendorId", VendorId)
                            cmd.Parameters.AddWithValue("@RentalDay", DailyScreeningDate)
                            cmd.Parameters.AddWithValue("@BoothNumber", strRentalBoothNumber)
                            clsDB.SQLQuery = sqlString.ToString()
                            cmd.CommandText = sqlString.ToString()
                            clsDB.ExecuteQuery(cmd)
                        Catch ex As Exception
                            strAccReceiptId = "INSERT: BOOTH RENTAL DATES"
                            strReceiveLog = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper()
                            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Booth Rental Dates unsuccessful. [" & strAccReceiptId & ", " & VendorId & ", " & strBoothCategory & ", " & strProductId & ", " & RentalDate & ", " & strBoothType & ", " & strRentalBoothNumber & "," & dblRentalCharge & ", " & DailyScreeningDate & "]", appsettings("LogFile") & strReceiveLog)
                            Return strAccReceiptId
                        End Try

                        Try
                            'making ohs rented=true for this booth number
                            sqlString.Clear()
                            ' Marks that booth's hold for the day as rented, only among holds not
                            ' already rented or deleted; when no hold matches, nothing is updated
                            ' and the method carries on.
                            sqlString.Append("update OnHoldSpaces set  ohs_bln_Rented='True' where  ohs_dtm_OnHoldDay=@RentalDay")
                            sqlString.Append(" AND ohs_bln_rented='False' AND ohs_bln_Deleted='False' AND ohs_txt_BoothNumber=@BoothNumber")
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@RentalDay", DailyScreeningDate)
                            cmd.Parameters.AddWithValue("@BoothNumber", strRentalBoothNumber)
                            clsDB.SQLQuery = sqlString.ToString()
                            cmd.CommandText = sqlString.ToString()
                            clsDB.ExecuteQuery(cmd)

                            sqlString.Clear()
                            'Insert the daily rentals details for each booth rented.
                            sqlString.Append(" INSERT INTO DailyRentals ")
                            ' Each booth and day gets its rental charge and the sales tax worked
                            ' out above.
                            sqlString.Append(" (drn_txt_BoothType, drn_txt_BoothNumber, drn_num_VendorId, ")
                            sqlString.Append(" drn_dtm_RentalDay, drn_num_ProductId, drn_num_AccountReceiptId, ")
                            sqlString.Append(" drn_num_DeletionLog, drn_cur_RentalCharges, drn_cur_SalesTax, drn_num_Category) ")
                            sqlString.Append(" VALUES ('" & strBoothType & "',@BoothNumber,@VendorId, ")
                            sqlString.Append(" @RentalDay," & strProductId & ",'" & strAccReceiptId & "',")
                            sqlString.Append(" 0,'" & dblRentalCharge & "','" & dblSalesTaxRental & "'," & strBoothCategory & ")")
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@BoothNumber", strRentalBoothNumber)
                            cmd.Parameters.AddWithValue("@VendorId", VendorId)
                            cmd.Parameters.AddWithValue("@RentalDay", DailyScreeningDate)
                            clsDB.SQLQuery = sqlString.ToString()
                            cmd.CommandText = sqlString.ToString()
                            clsDB.ExecuteQuery(cmd)
                        Catch ex As Exception
                            ' This handler covers both the hold update and the DailyRentals
                            ' insert, so a failure in either reports "INSERT: DAILY RENTALS".
                            strAccReceiptId = "INSERT: DAILY RENTALS"
                            strReceiveLog = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper()
                            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into DailyRentals unsuccessful. [" & strBoothType & ", " & strRentalBoothNumber & ", " & VendorId & ", " & RentalDate & ", " & strProductId & ", " & strAccReceiptId & ", " & dblRentalCharge & "," & dblNetAmount & ", " & strBoothCategory & "]", appsettings("LogFile") & strReceiveLog)
                            Return strAccReceiptId
                        End Try

                    End If
                Next
            End If

            'Insert Other item charges in Daily other rentals
            If Not String.IsNullOrEmpty(RentalChargeId) Then
                ' The item tax setting is read once as "id:rate", and the rate part is converted
                ' to a number for use with every taxable item.
                strTaxExempt = clsQuickOtherItem.GetOtherItemTaxes()
                ArrSplitSalesTax = strTaxExempt.Split(":")
                strBoothSalesTaxID = ArrSplitSalesTax(0)
                dblBoothSalesTax = ArrSplitSalesTax(1)

                ' Items are read by position, so ItemCharge and Quantity need at least as many
                ' entries as RentalChargeId or the indexing throws. StrQORBoothNo may be shorter
                ' because its length is checked before use.
                For intCount As Integer = 0 To arrRentalChargeId.Length - 1

                    ' Resetting here keeps a non-taxable item from carrying the previous item's
                    ' tax.
                    dblNewRentalTaxes = 0
                    dblTransQORCharges = 0

                    ' Both strings convert to numbers for the multiplication, e.g. "5.00" times
                    ' "2" gives 10, and a bracketed price from the earlier loop gives a negative
                    ' line amount.
                    dblTransQuantity = arrItemCharge(intCount) * arrquantity(intCount)

                    'A check is made if particular OtherRentalChargeId should be taxed or not. If (yes) begin
                    If GetOtherItemIsTaxable(arrRentalChargeId(intCount)) Then

                        dblNewRentalTaxes = ((Val(dblBoothSalesTax) / 100) * dblTransQuantity)
                        dblTransQORCharges = (dblTransQuantity + dblNewRentalTaxes)
                    Else
                        dblNewRentalTaxes = 0
                        dblTransQORCharges = dblTransQuantity

                    End If

                    ' Three running totals: item tax, pre-tax item amounts and item amounts with
                    ' tax, used later for the surcharge, the payment and the receipt.
                    dblTotalSalesTax = dblTotalSalesTax + dblNewRentalTaxes
                    dblTotalOtherCharges = dblTotalOtherCharges + dblTransQuantity
                    dblTotalItemsCharge = dblTotalItemsCharge + dblTransQORCharges

                    'Get details of OtherItem Category
                    Try
                        sqlString.Clear()
                        sqlString.Append(" SELECT orc_num_otheritemcategory ")
                        sqlString.Append(" FROM OtherRentalCharges ")
                        sqlString.Append(" WHERE orc_seq_otherRentalChargeId = @OtherRentalChargeId")
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@OtherRentalChargeId", arrRentalChargeId(intCount))
                        clsDB.SQLQuery = sqlString.ToString()
                        clsDB.GetDataSet(dsDataset, cmd)
                        ' A charge ID with no OtherRentalCharges row stops the method with
                        ' "SELECT: OTHER RENTAL CHARGES" and writes no log entry.
                        If dsDataset.Tables(0).Rows.Count > 0 Then
                            orcnumotheritemcategory = dsDataset.Tables(0).Rows(0).Item(0).ToString
                        Else
                            orcnumotheritemcategory = "No Category Available"
                            strAccReceiptId = "SELECT: OTHER RENTAL CHARGES"
                            Return strAccReceiptId
                        End If

                    Catch ex As Exception
                        ' Rethrowing wraps only the message text, so the caller receives a plain
                        ' Exception.
                        Throw New Exception(ex.Message)
                    End Try
                    'Getting Dailyscreening Date for the Booth Number passed.
                    Dim Datescreening As String = ""
                    Try

                        ' The item at position i is paired with the booth at position i of
                        ' StrQORBoothNo, and its date comes from that booth's daily rentals under
                        ' this receipt.
                        If intCount >= 0 And intCount < QORBoothNumber.Length Then

                            sqlString.Clear()
                            ' MIN without GROUP BY returns one row even when nothing matches,
                            ' holding NULL, whose text is empty; the empty-date check below then
                            ' falls back to today. A booth booked on two days gives the earlier
                            ' day.
                            sqlString.Append(" select min(drn_dtm_RentalDay) as drn_dtm_RentalDay from DailyRentals where ")
                            sqlString.Append(" drn_txt_BoothNumber=@BoothNumber and drn_num_AccountReceiptId=" & strAccReceiptId & " ")
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@BoothNumber", CStr(IIf(QORBoothNumber(intCount).Trim.ToString.Equals(""), "", QORBoothNumber(intCount))))

                            clsDB.SQLQuery = sqlString.ToString()
                            clsDB.GetDataSet(dsDataset, cmd)
                            If dsDataset.Tables(0).Rows.Count > 0 Then
                                Datescreening = dsDataset.Tables(0).Rows(0).Item(0).ToString
                            Else
                                Datescreening = DtmToday.ToString
                            End If

                        Else

                            ' Items without a booth position, and any query error, fall back to
                            ' today's date.
                            Datescreening = DtmToday.ToString

                        End If
                    Catch ex As Exception

                        Datescreening = DtmToday.ToString
                    End Try
                    If Datescreening = "" Then
                        Datescreening = DtmToday.ToString
                    End If

                    'Inserting the Non Booth Items into the DailyOtheritems Table
                    Try
                        sqlString.Clear()
                        sqlString.Append(" INSERT INTO DailyOtherRentals ")
                        sqlString.Append(" (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_Rentalday, ")
                        sqlString.Append(" dor_num_Quantity, dor_num_AccountRecieptId, dor_cur_UnitPrice, ")
                        sqlString.Append(" dor_cur_SalesTax, dor_cur_SecLevelTax, dor_cur_UnitRentalPrice, ")
                        sqlString.Append(" dor_txt_Reference, dor_num_Category, dor_txt_BoothNumber) ")
                        sqlString.Append(" VALUES (@VendorId,@OtherRentalChargeId, '" & Datescreening & "',")
                        sqlString.Append(" @Quantity, '" & strAccReceiptId & "', @UnitPrice, ")
                        ' dor_cur_SecLevelTax receives dblOtherItemCharge, which stays 0 in this
                        ' method, and the item price fills both the unit price and the unit rental
                        ' price.
                        sqlString.Append(" '" & dblNewRentalTaxes & "', '" & dblOtherItemCharge & "', @UnitPrice, ")
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@VendorId", VendorId)
                        cmd.Parameters.AddWithValue("@OtherRentalChargeId", arrRentalChargeId(intCount))
                        cmd.Parameters.AddWithValue("@Quantity", arrquantity(intCount))
                        cmd.Parameters.AddWithValue("@UnitPrice", arrItemCharge(intCount))
                        cmd.Parameters.AddWithValue("@Reference", If(Reference, String.Empty))

                        ' The VALUES list is closed in one of two ways; a blank booth entry is
                        ' stored as "None", and @BoothNumber is added only on the branch whose
                        ' text uses it.
                        If intCount >= 0 And intCount < QORBoothNumber.Length Then
                            sqlString.Append(" @Reference, '" & orcnumotheritemcategory & "', @BoothNumber) ")
                            cmd.Parameters.AddWithValue("@BoothNumber", CStr(IIf(QORBoothNumber(intCount).Trim.ToString.Equals(""), "None", QORBoothNumber(intCount))))
                        Else
                            sqlString.Append(" @Reference, '" & orcnumotheritemcategory & "', 'None') ")

                        End If

                        clsDB.SQLQuery = sqlString.ToString()
                        cmd.CommandText = sqlString.ToString()
                        clsDB.ExecuteQuery(cmd)

                    Catch ex As Exception
                        strAccReceiptId = "INSERT: DAILY OTHER RENTALS"
                        strReceiveLog = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper()
                        ' The log entry records the full comma-separated inputs rather than only
                        ' the failing item.
                        clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " & UserId & ". Insertion into DailyOtherRentals unsuccessful. [" & VendorId & ", " & RentalChargeId & ", " & DtmToday & ", " & Quantity & ", " & strAccReceiptId & ", " & ItemCharge & ", " & dblNewRentalTaxes & ", " & dblOtherItemCharge & ", " & ItemCharge & ", " & Reference & ", " & orcnumotheritemcategory & ", " & BoothNumber & "]", appsettings("LogFile") & strReceiveLog)
                        Return strAccReceiptId
                    End Try

                Next
            End If

            dblCreditCardCharge = 0
            dblCreditCard_Rentalcharge = 0
            dblCreditCard_Othercharge = 0
            dblCreditCard_DailyothersCharge = 0

            ' A surcharge applies only for market "50" with mode "3". The same percentage is
            ' applied separately to the rentals, the rental tax and the item total, each rounded
            ' to 2 places; at 3%, 100.00, 8.00 and 10.80 give 3.00, 0.24 and 0.32. OtherItemId
            ' stays 0 when no branch runs.
            If strMarketId.Equals("50") And ModeOfPayment.Trim.ToString.Equals("3") And dblGrossAmount > 0 Then
                dblCreditCard_Rentalcharge = Math.Round(dblGrossAmount * (clsGeneral.GetCreditCardCharge / 100), 2)
                OtherItemId = clsGeneral.GetCreditCardOtherChargeID()
            End If

            If strMarketId.Equals("50") And ModeOfPayment.Trim.ToString.Equals("3") And dblNetAmount > 0 Then
                dblCreditCard_Othercharge = Math.Round(dblNetAmount * (clsGeneral.GetCreditCardCharge / 100), 2)
                OtherItemId = clsGeneral.GetCreditCardOtherChargeID()
            End If

            If strMarketId.Equals("50") And ModeOfPayment.Trim.ToString.Equals("3") And dblTotalItemsCharge > 0 Then
                dblCreditCard_DailyothersCharge = Math.Round(dblTotalItemsCharge * (clsGeneral.GetCreditCardCharge / 100), 2)
                OtherItemId = clsGeneral.GetCreditCardOtherChargeID()
            End If

            ' Summing the three parts gives 3.56 in the example above.
            dblCreditCardCharge = dblCreditCard_Rentalcharge + dblCreditCard_Othercharge + dblCreditCard_DailyothersCharge
            'Insert Payment Details into Payments table
            Try

                decRewardPointCost = 0

                ' A reward point cost above zero adds the earned-points and cost columns to the
                ' payment row.
                decRewardPointCost = clsGeneral.GetBTRewardPointsCost(1, strAccReceiptId)

                sqlString.Clear()
                sqlString.Append(" INSERT INTO Payments ")
                sqlString.Append(" (pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                ' The same ChequeNumber parameter goes to the Verisign transaction ID column for
                ' mode "3" and to the instrument number column otherwise.
                If Trim(ModeOfPayment) = "3" Then
                    sqlString.Append(" pay_txt_VerisignTransactionId, pay_num_ModeOfPayment,pay_txt_VerisignTransactionType,")
                Else
                    sqlString.Append("pay_txt_InstrumentNo, pay_num_ModeOfPayment, pay_txt_VerisignTransactionType,")
                End If
                sqlString.Append(" pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category,pay_bln_Balance")
                If decRewardPointCost > 0 Then
                    sqlString.Append(" , Pay_int_EarnedPoints, Pay_int_RewardPointCost)")
                Else
                    sqlString.Append(" )")
                End If
                ' Amount paid is rentals plus rental tax plus surcharge plus items with tax, e.g.
                ' 100 + 8 + 3.56 + 10.80 = 122.36. FormatCurrency shows negatives in brackets and
                ' groups digits.
                sqlString.Append(" VALUES ('" & FormatCurrency(Val(dblGrossAmount + dblNetAmount + dblCreditCardCharge) + Val(dblTotalItemsCharge), 2, , True, True) & "','" & DtmToday & "',")
                sqlString.Append(" @ChequeNumber,@ModeOfPayment,@CCTransactionType,")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ChequeNumber", If(ChequeNumber, String.Empty))
                cmd.Parameters.AddWithValue("@ModeOfPayment", ModeOfPayment)
                cmd.Parameters.AddWithValue("@CCTransactionType", If(CCTransactionType, String.Empty))
                ' With no bookings, the category of the last item processed is used; otherwise the
                ' last booking's category stands.
                If BookingList.ToString.Equals("") Then
                    strBoothCategory = orcnumotheritemcategory
                End If

                sqlString.Append(" '" & strAccReceiptId & "','" & DtmToday & "', " & strBoothCategory & ",'" & blnBalance & "'  ")
                If decRewardPointCost > 0 Then
                    ' Earned points are rounded from (rentals + rental tax + items with tax) times
                    ' the cost, leaving out the surcharge, e.g. 118.80 × 2 = 237.6, which gives
                    ' 238. The cost itself is stored rounded to a whole number.
                    sqlString.Append(" , " & CInt(Math.Round((dblGrossAmount + dblNetAmount + dblTotalItemsCharge) * Convert.ToDouble(decRewardPointCost))) & ", " & Convert.ToInt32(Math.Round(decRewardPointCost)) & ")")
                Else
                    sqlString.Append(" )")
                End If
                clsDB.SQLQuery = sqlString.ToString()
                cmd.CommandText = sqlString.ToString()
                clsDB.ExecuteQuery(cmd)

            Catch ex As Exception
                strAccReceiptId = "INSERT: PAYMENTS"
                strReceiveLog = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper()
                clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Payments unsuccessful. [" & Val(dblGrossAmount + dblNetAmount) + Val(dblTotalItemsCharge) & ", " & DtmToday & ", " & ChequeNumber & ", " & ModeOfPayment & ", " & strAccReceiptId & ", " & DtmToday & ", " & strBoothCategory & "]", appsettings("LogFile") & strReceiveLog)
                Return strAccReceiptId
            End Try

            'update the account receipts table with rental charges and other charges
            Try

                sqlString.Clear()
                sqlString.Append(" UPDATE AccountReceipts ")
                sqlString.Append(" SET arc_num_VendorId = @VendorId,")
                sqlString.Append(" arc_txt_VendorName = @VendorName,")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@VendorId", VendorId)
                cmd.Parameters.AddWithValue("@VendorName", If(VendorName, String.Empty))
                ' RentalChg gets pre-tax rentals and OtherChg gets pre-tax items. SalesTax is
                ' rental tax plus item tax, e.g. 8.00 + 0.80 = 8.80, and Paid matches the Payments
                ' amount. Setting IsOpen to 0 closes the receipt.
                sqlString.Append(" arc_cur_RentalChg = '" & dblGrossAmount & "',")
                sqlString.Append(" arc_cur_OtherChg = '" & dblTotalOtherCharges & "',")
                sqlString.Append(" arc_cur_SalesTaxAmount = '" & FormatCurrency(Val(dblNetAmount + dblTotalSalesTax), 2, , True, True) & "',")
                sqlString.Append(" arc_cur_Paid = '" & FormatCurrency(Val(dblGrossAmount + dblNetAmount + dblCreditCardCharge) + Val(dblTotalItemsCharge), 2, , True, True) & "',")
                sqlString.Append(" arc_bln_IsOpen = 0 ,")
                sqlString.Append(" arc_mem_Notes = '" & strMsg & "'")
                sqlString.Append(" WHERE arc_seq_AccountReceiptId = '" & strAccReceiptId & "'")
                clsDB.SQLQuery = sqlString.ToString()
                cmd.CommandText = sqlString.ToString()
                clsDB.ExecuteQuery(cmd)

            Catch ex As Exception
                strAccReceiptId = "UPDATE: ACCOUNT RECEIPTS"
                strReceiveLog = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper()
                clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Updation into Account Receipts unsuccessful. [" & VendorId & ", " & Replace(VendorName, "'", "''") & ", " & dblGrossAmount & ", " & dblTotalItemsCharge & ", " & Val(dblNetAmount + dblTotalSalesTax) & ", " & Val(dblGrossAmount + dblNetAmount) + Val(dblTotalItemsCharge) & ", " & strMsg & "," & strAccReceiptId & "]", appsettings("LogFile") & strReceiveLog)
                Return strAccReceiptId
            End Try

            Dim scrMessage As String = String.Empty

            'Check in the booths rented for today
            sqlString.Clear()
            ' The first sysparms row decides whether bookings for today are checked in
            ' automatically.
            sqlString.Append(" Select spm_bln_CheckInVendor from sysparms")
            clsDB.SQLQuery = sqlString.ToString()
            cmd.CommandText = sqlString.ToString()
            clsDB.GetDataSet(dsDataset, cmd)

            Try

                ' Only bookings whose day equals the server's current date are checked in. Any
                ' error here, including an unparsable day, is swallowed, so the payment still
                ' returns its receipt ID.
                If dsDataset.Tables(0).Rows.Count > 0 AndAlso dsDataset.Tables(0).Rows(0).Item(0) = True AndAlso Not BookingList.ToString.Equals("") Then

                    For k As Integer = 0 To mainstr.Length - 1
                        NewBoothContent = mainstr(k).Split(":")
                        If Not NewBoothContent(0).Trim.ToString.Equals("") Then
                            strRentalBoothNumber = NewBoothContent(0).ToString.Trim
                            DailyScreeningDate = NewBoothContent(2).ToString.Trim
                            If Date.Parse(DailyScreeningDate) = Today.Date Then
                                scrMessage = ProcessBoothCheckIn(strRentalBoothNumber, PCName, strAccReceiptId)
                            End If

                        End If

                    Next
                End If

            Catch ex As Exception

            End Try

            If Trim(ModeOfPayment) = "3" Then

                ' With no settings row the value becomes 1, which skips the block below.
                sql = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"

                clsDB.SQLQuery = sql
                cmd.CommandText = sql
                clsDB.GetDataSet(dstCC, cmd)
                If dstCC.Tables(0).Rows.Count > 0 Then
                    blncc = dstCC.Tables(0).Rows(0).Item(0).ToString()
                Else
                    blncc = 1
                End If

                ' When the setting reads 0, market "50" with a surcharge gets its receipt's
                ' OtherChg replaced by surcharge plus items with tax, a payment flag of False and
                ' a fee row. The unsaved-payment update then runs for any market.
                If blncc = 0 Then
                    If strMarketId.Equals("50") Then
                        If dblCreditCardCharge > 0 Then

                            sqlString.Clear()
                            sqlString.Append(" UPDATE AccountReceipts SET arc_cur_OtherChg = '" & FormatCurrency(Val(dblCreditCardCharge) + Val(dblTotalItemsCharge), 2, , True, True) & "',arc_bln_payment='False' ")
                            sqlString.Append(" WHERE arc_seq_AccountReceiptId= '" & strAccReceiptId & "'")
                            clsDB.SQLQuery = sqlString.ToString()
                            ' This statement uses no parameters, so it runs without the shared
                            ' command.
                            clsDB.ExecuteQuery()

                            'insert into an Other rental charge of Credit card transaction fee.need THE OTHER ITEMID(OTHERRENTALCHARGEID) and OTHERITEM CATEGORY of CREDIT CARD TRANSACTION FEE Item. 
                            sqlString.Clear()
                            sqlString.Append(" INSERT INTO DailyOtherRentals (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_RentalDay,dor_num_Quantity,dor_num_AccountRecieptId,  ")
                            sqlString.Append(" dor_cur_UnitPrice, dor_cur_UnitRentalPrice,dor_num_Category,dor_txt_Reference,dor_txt_BoothNumber)")
                            ' The fee row has quantity 1, the surcharge as both unit prices,
                            ' today's date, the category of OtherItemId found by subquery,
                            ' reference 'CC Charge' and booth 'None'.
                            sqlString.Append(" VALUES (@VendorId, " & OtherItemId & ", '" & Date.Today & "', 1, " & strAccReceiptId & ", ")
                            sqlString.Append("" & dblCreditCardCharge & "," & dblCreditCardCharge & ", (select top 1 orc_num_OtherItemCategory from OtherRentalCharges where orc_seq_otherRentalChargeId=" & OtherItemId & ") ,'CC Charge','None')")
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@VendorId", VendorId)
                            clsDB.SQLQuery = sqlString.ToString()
                            cmd.CommandText = sqlString.ToString()
                            clsDB.ExecuteQuery(cmd)

                        End If
                    End If

                    'update such received amount
                    Call clsPayments.UpdateVerifoneUnsavedTable(strAccReceiptId, VendorId, ChequeNumber)

                End If
            End If
            ' Success returns the receipt ID; callers tell it apart from the error tags returned
            ' above.
            Return strAccReceiptId
        End If
    End Function

End Class
