Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Text
Imports System.Collections.Specialized

Partial Public Class clsQuickBoothRental

    ''' <summary>
    ''' Records a booth rental with optional other-item charges as one receipt, through a fixed
    ''' chain of SQL statements. It inserts the AccountReceipts header and reads its id back. For
    ''' each BookingList entry it inserts BoothRentalDates, flags the OnHoldSpaces row rented and
    ''' inserts DailyRentals. It then inserts DailyOtherRentals per charge id, then Payments, then
    ''' updates the header's totals. Success returns the receipt id; the first failing step returns
    ''' its label, such as "INSERT: PAYMENTS", and ends the method, leaving rows already written by
    ''' earlier steps in place.
    ''' </summary>
    Public Shared Function Save_QBOR_Multi(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, _
      ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, _
      ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String) As String
        '*****************************************************************************************************************************************************************************
        ' START: PARAMETER LISTS 
        '*****************************************************************************************************************************************************************************
        ' -------- VendorId: This shall be the VendorId of Receipient of the Rental Payment.
        ' ----------------- This is a Required Field and MUST NOT BE Nothing.
        ' -------- UserId: This shall be the Identifier of the Person creating the Voucher Items.
        ' ----------------- This is a Required Field and MUST NOT BE Nothing.
        ' -------- VendorName: This shall be the Vendor Name of the Receipient, used in Receipt Printing, 
        ' ----------------- etc.
        ' -------- RentalDate: This shall be the Date of Renting the Spaces, used in logging.
        ' -------- PCName: This shall be the identifier of the Computer on which this Application 
        ' ----------------- is being used. It is expected that a PC has a unique name throughout the Network
        ' ----------------- This is a Required Field and MUST NOT BE Nothing.
        ' -------- BoothNumber: This shall be the string separated by ',' values holding the Space 
        ' ----------------- Numbers being rented by the User through this Rental Process.
        ' ----------------- This is a Required Field and MUST NOT BE Nothing.
        ' -------- BoothCharge: This shall be the string separated by ',' values holding the respective 
        ' ----------------- Charges against the Spaces being rented.
        ' ----------------- This is a Required Field and MUST NOT BE Nothing.
        ' -------- RentalChargeId: This shall be the string separated by ',' values holding the respective 
        ' ----------------- ChargeIds for the Charges against the Spaces being rented.
        ' ----------------- This Field can be empty, if the rental is no OtherCharges.
        ' ----------------- If this value is empty then ItemCharge value shall also be empty.
        ' -------- Quantity: This shall be the string separated by ',' values holding the quantity 
        ' ----------------- values for respective charges being rented.
        ' ----------------- This Field can be empty, if the rental is no OtherCharges.
        ' -------- ItemCharge: This shall be the string separated by ',' values holding the item
        ' ----------------- charges for respective quantities being rented.
        ' ----------------- This Field can be empty, if the rental is no OtherCharges.
        ' -------- ModeOfPayment: This shall be the Payment Mode for the Rental (Cash/Check).
        ' ------------------- is Cash: ModeOfPayment = 1
        ' ------------------- is Check: ModeOfPayment = 2
        ' ----------------- This is a Required Field and MUST NOT BE Nothing.
        ' -------- ChequeNumber: This shall be the Cheque Number of the Check used for Payment
        ' -------- Reference: This shall be the value holding whatever value user wants to put in as Reference.
        ' ----------------- This Field can be Nothing, if the user has no Reference.
        ' -------- BookingList: This shall be the string separated by ";" values holding the 
        ' ----------------- respective date wise OnHold Spaces made by the User through this Rental Process.
        ' ----------------- This is a Required Field and MUST NOT BE Nothing.
        ' ----------------- Each entry is separated by ':' with the BoothNumber first, the RentalDate third
        ' ----------------- and the BoothCharge fourth.
        '*****************************************************************************************************************************************************************************
        ' END: PARAMETER LISTS
        '*****************************************************************************************************************************************************************************
        Dim appSettings As NameValueCollection = ConfigurationManager.AppSettings
        ' Parallel with strBoothRentalChargeIds and strItemQuantity: element j of each describes
        ' the same other item, so the three comma lists must have matching counts.
        Dim strItemCharge As String()
        Dim strBoothRentalChargeIds As String()
        Dim strItemQuantity As String()
        Dim strBoothCharge As String()
        Dim strBoothArr As String()
        Dim strBRDCategory As String
        Dim dblBRCTotal As Double
        Dim strIsTaxable As String
        Dim strTaxRate As String
        Dim strTaxInfoArr As String()
        Dim dblBRCTax As Double
        Dim strTaxInfo As String
        Dim strBRCCategory As String
        Dim strBTypeCategory As String
        Dim dblItemCharge As Double
        Dim strBRC_Id As String
        Dim dblPrice As Double
        Dim strLogFileName As String = String.Empty
        ' One helper and one SqlCommand serve every statement below; each step sets both SQLQuery
        ' and CommandText to its own text before executing.
        Dim objDBFunctions As New clsDBFunctions
        Dim strQBOR_OtherItemCategory As String
        Dim dblQBOR_ProductQuantity As Double
        Dim arrTaxInfo() As String
        Dim dblPaymentAmount As Double
        Dim strItemCategory As String
        Dim strQBOR_IsTaxable As String
        Dim dblQBOR_TaxRate As Double
        Dim strMarketProductId As String
        Dim strQBOR_AccountReceiptId As String
        Dim strMethodNameLine As String
        Dim dblQBOR_SecLevelTax As Double
        Dim objCommand As SqlCommand
        Dim sbSQLQuery As New StringBuilder
        objCommand = New SqlCommand()
        ' Receives the OtherRentalCharges category lookup on each pass of the other-item loop.
        Dim strData As New DataSet
        ' The market id, compared as text, chooses the time zone used for datTime below.
        Dim strLocationId As String = clsGeneral.FetchMarketID()
        Dim strFetchMarketId As String = String.Empty
        Dim ds As New DataSet
        Dim dtmCurrentDate As Date = DateTime.Now()
        Dim key As String
        Dim strBoothNumber As String
        Dim strOnHoldDate As String
        Dim strQboOR_MarketId As String
        Dim arrBTypeCategory() As String
        Dim key1() As String
        Dim arrItem() As String
        Dim datToday As Date = DateTime.Today
        ' Server time of day unless the market id maps to a converted zone below. The same datTime
        ' goes into the receipt insert and into the id lookup after it, so both must see this one
        ' value.
        Dim datTime As Date = TimeOfDay
        ' Market 90 uses Pacific; 5, 6, 16 and 18 use Eastern; 10 and 17 use Central. Every other
        ' id keeps the server clock, and only the time is converted while datToday stays the
        ' server date.
        If strLocationId.Equals("90") Then
            datTime = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Pacific Standard Time"))
        ElseIf strLocationId.Equals("5") Or strLocationId.Equals("6") Or strLocationId.Equals("16") Or strLocationId.Equals("18") Then
            datTime = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Eastern Standard Time"))
        ElseIf strLocationId.Equals("10") Or strLocationId.Equals("17") Then
            datTime = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Central Standard Time"))
        End If
        Dim QueryString As String = RentalChargeId
        Dim GrandTotalBoothRentalCharge As Double
        Dim GrandTotalTaxAmount As Double
        Dim GrandTotalBOR As Double
        Dim GrandTotalOI As Double

        ' Each comma list becomes an array, and an empty string yields one empty element. A
        ' Nothing RentalChargeId, ItemCharge or Quantity throws here before anything is written.
        strBoothRentalChargeIds = QueryString.Split(",")
        strItemCharge = ItemCharge.Split(",")
        strItemQuantity = Quantity.Split(",")
        Dim aggOtherItemTax As Double
        Dim aggOtherItemCharge As Double
        Dim aggOtherItemChargeAndTax As Double
        aggOtherItemCharge = 0
        aggOtherItemChargeAndTax = 0
        aggOtherItemTax = 0
        ' Accounting-style negatives become signed text: "(5.00)" has length 6, Substring(1, 4)
        ' gives "5.00", and the result "-5.00" later multiplies as -5.
        For i As Integer = 0 To strItemCharge.Length - 1
            If strItemCharge(i).Contains("(") Then
                strItemCharge(i) = strItemCharge(i).Substring(1, strItemCharge(i).Length - 2)
                strItemCharge(i) = "-" + strItemCharge(i)
            End If
        Next

        ' Fixed text written into arc_mem_Notes by the final receipt update.
        Dim strNotes As String = "Payment made from mobile device"


        ' A. Declaration of Required Local Variables [Start].
        strMarketProductId = String.Empty
        strTaxInfo = String.Empty
        strIsTaxable = String.Empty
        strTaxRate = String.Empty
        strItemCategory = String.Empty
        strQBOR_IsTaxable = String.Empty
        dblQBOR_TaxRate = 0.0
        GrandTotalTaxAmount = 0.0
        dblBRCTotal = 0.0
        GrandTotalBoothRentalCharge = 0.0
        GrandTotalBOR = 0.0
        dblQBOR_ProductQuantity = 0.0
        GrandTotalOI = 0.0
        dblBRCTax = 0.0
        dblPaymentAmount = 0.0
        strBTypeCategory = String.Empty
        strBRCCategory = String.Empty
        strBRDCategory = String.Empty
        strQBOR_OtherItemCategory = String.Empty
        dblQBOR_SecLevelTax = 0.0
        dblPrice = 0.0
        strBRC_Id = String.Empty


        ' A. Declaration of Required Local Variables [End].
        ' B. Validation of Required Fields [Start].
        If PCName.Length > 25 Then PCName = Right(PCName, 25)
        strQBOR_AccountReceiptId = String.Empty
        ' True only for mode "3"; the flag is written as pay_bln_Balance in the Payments row.
        Dim VariablePaymentMethod As Boolean = False
        If ModeOfPayment.Trim().ToString().Equals("3") Then
            VariablePaymentMethod = True
        Else
            VariablePaymentMethod = False
        End If

        ' Runs before the first insert and outside any Try, so a non-numeric VendorId or a failing
        ' product lookup throws without writing anything.
        strMarketProductId = CStr(ClsTransactions.GetProductIdByVendorId(CInt(VendorId)))
        ' B. Validation of Required Fields [End].
        ' -----------------------------------------------------------------------------------------------------------------------------------------------------
        ' C. Process of Saving for All the BoothRental Info (Per BoothRental) : so Loop start
        ' -----------------------------------------------------------------------------------------------------------------------------------------------------
        ' 1. Saving into AccountReceipts.
        Try
            ' Header row with prior balance 0 and rental type 6. Mode "3" adds a reference column
            ' filled from ChequeNumber, so the column list and the VALUES list must branch on the
            ' same test.
            sbSQLQuery.Clear()
            sbSQLQuery.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_num_UserId, ")
            sbSQLQuery.Append(" arc_cur_PriorBalance, arc_num_RentalType, arc_txt_PCName, ")

            If ModeOfPayment.Equals("3") Then

                sbSQLQuery.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime,arc_txt_VersignRefNo) ")
            Else

                sbSQLQuery.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime) ")
            End If


            ' A non-numeric UserId makes CInt throw inside this Try, so it is reported as an
            ' AccountReceipts insert failure. Apostrophes in PCName are doubled so the quoted
            ' literal stays intact.
            sbSQLQuery.Append(" VALUES (" & VendorId & _
            ", " & CInt(UserId) & ", 0, 6, '" & _
            Replace(PCName, "'", "''") & "', ")


            If ModeOfPayment.Equals("3") Then

                ' Date and time become text through VB's culture-dependent Date-to-String
                ' conversion before being quoted into the SQL.
                sbSQLQuery.Append("'" & datToday & "','" & datToday & "','" & datTime & "','" & Replace(ChequeNumber, "'", "''") & "')")
            Else

                sbSQLQuery.Append("'" & datToday & "','" & datToday & "','" & datTime & "')")
            End If


            objDBFunctions.SQLQuery = sbSQLQuery.ToString()
            objCommand.CommandText = sbSQLQuery.ToString()
            objDBFunctions.ExecuteQuery(objCommand)

        Catch QuickBoothRentalException As Exception

            ' The log path is appSettings("LogFile") plus "MobilRental Log\MRA_<PC>_<MON>", where
            ' Chr(92) is the backslash; a PC named POS1 in March logs to ...\MRA_POS1_MAR.
            strMethodNameLine = "INSERT: ACCOUNT RECEIPTS"
            strLogFileName = "MobilRental Log" & Chr(92) & "MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into AccountReceipts unsuccessful. [" & VendorId & ", " & _
            UserId & ", " & PCName & ", " & datToday & ", " & datToday & ", " & datTime & "]", appSettings("LogFile") & strLogFileName)
            ' Callers tell failure from success by receiving one of these step labels instead of a
            ' receipt id.
            Return strMethodNameLine

        End Try

        ' 2. After Saving into AccountReceipts, Once the SQL is successful, we shall be saving into Folio Tables using the AccountReceiptId.

        strQBOR_AccountReceiptId = clsGeneral.GetAccountReceiptIDByPcName(datToday, datTime, UserId, PCName)

        ' The lookup by date, time, user and PC yields "0" when no matching header is found. That
        ' is treated as a failed header insert, and nothing else is written.
        If String.Equals("0", strQBOR_AccountReceiptId) = True Then
            strMethodNameLine = "INSERT: ACCOUNT RECEIPTS"
            Return strMethodNameLine
        End If
        strBoothArr = BoothNumber.Split(",")
        strBoothCharge = BoothCharge.Split(",")


        ' BookingList is split on ";" into entries. A trailing ";" leaves an empty entry, which
        ' the blank-booth check below skips, and a Nothing BookingList throws here.
        key = BookingList.ToString()
        key = key.Trim()

        key1 = key.Split(";")

        For i As Integer = 0 To key1.Length - 1
            ' Fields are split on ":": index 0 is the booth, index 2 the on-hold day and index 3
            ' the charge, while index 1 is not read. "A12:x:<day>:$40.00" gives booth A12 and
            ' charge 40. A non-blank entry with fewer than four fields throws outside any Try.
            arrItem = key1(i).Split(":")
            If Not arrItem(0).Trim().ToString().Equals("") Then
                strBoothNumber = arrItem(0).ToString().Trim()
                strOnHoldDate = arrItem(2).ToString().Trim()
                ' The "$" is removed and the rest is parsed with the current culture, so
                ' "$1,250.00" becomes 1250 where "," is the group separator.
                dblItemCharge = Convert.ToDouble(arrItem(3).ToString().Replace("$", ""))

                ' The lookup returns "type:category". The type feeds the BoothType columns, and
                ' the category feeds the Category columns and later the Payments row.
                strBTypeCategory = ClsTransactions.GetBoothTypeBoothCategory(strBoothNumber)

                arrBTypeCategory = strBTypeCategory.Split(":")
                strBRCCategory = arrBTypeCategory(0)
                strBRDCategory = arrBTypeCategory(1)

                ' The booth tax setting is "True:rate" or has a first field other than "True"; it
                ' is read again for every entry.
                strTaxInfo = ClsTransactions.GetBoothTaxes()
                strTaxInfoArr = strTaxInfo.Split(":")
                strIsTaxable = strTaxInfoArr(0)
                If strIsTaxable.Equals("True") Then
                    strTaxRate = strTaxInfoArr(1)
                    ' With rate "8" and charge 40, tax is 8 / 100 * 40 = 3.2 and the line total is
                    ' 43.2.
                    dblBRCTax = Val(strTaxRate) / 100 * Val(dblItemCharge)
                    dblBRCTotal = Val(dblBRCTax) + Val(dblItemCharge)
                Else
                    dblBRCTax = 0.0
                    dblBRCTotal = Val(dblItemCharge)
                End If
                ' Pre-tax charge and tax are summed apart because the receipt update stores them
                ' in separate columns; the example adds 40 and 3.2.
                GrandTotalBoothRentalCharge = Val(GrandTotalBoothRentalCharge) + Val(dblItemCharge)
                GrandTotalTaxAmount = Val(GrandTotalTaxAmount) + Val(dblBRCTax)
                ' A. Entries for Inserting into DailyRentals 
                ' 1. Inserting into BoothRentalDates.

                Try
                    ' One BoothRentalDates row per entry, with rental type 6 to match the header
                    ' and the on-hold day used as both start date and rental date.
                    sbSQLQuery.Clear()
                    sbSQLQuery.Append(" INSERT INTO BoothRentalDates ")
                    sbSQLQuery.Append(" (brd_num_AccountReceiptId, brd_num_VendorId, ")
                    sbSQLQuery.Append(" brd_num_Category, brd_num_ProductId, ")
                    sbSQLQuery.Append(" brd_num_DeletionLog, brd_dtm_RentalStartDate, ")
                    sbSQLQuery.Append(" brd_txt_BoothType, brd_txt_BoothNumber, ")
                    sbSQLQuery.Append(" brd_num_RentalType, brd_cur_RentalCharges, brd_dtm_RentalDate) ")
                    sbSQLQuery.Append(" VALUES ('" & strQBOR_AccountReceiptId & "'," & VendorId & ", ")
                    sbSQLQuery.Append(" '" & strBRDCategory & "','" & strMarketProductId & "', ")
                    sbSQLQuery.Append(" 0, '" & Replace(strOnHoldDate, "'", "''") & "', ")
                    sbSQLQuery.Append(" '" & strBRCCategory & "','" & Replace(strBoothNumber, "'", "''") & "', ")
                    sbSQLQuery.Append(" 6, '" & dblItemCharge & "','" & Replace(strOnHoldDate, "'", "''") & "') ")

                    objDBFunctions.SQLQuery = sbSQLQuery.ToString()
                    objCommand.CommandText = sbSQLQuery.ToString()
                    objDBFunctions.ExecuteQuery(objCommand)
                Catch QuickBoothRentalException As Exception

                    strMethodNameLine = "INSERT: BOOTH RENTAL DATES"
                    strLogFileName = "MobilRental Log" & Chr(92) & "MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
                    clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Booth Rental Dates unsuccessful. [" & _
                    strQBOR_AccountReceiptId & ", " & VendorId & ", " & strBRDCategory & ", " & strMarketProductId & ", " & RentalDate & ", " & _
                    strBRCCategory & ", " & strBoothNumber & "," & dblItemCharge & ", " & strOnHoldDate & "]", appSettings("LogFile") & strLogFileName)
                    Return strMethodNameLine

                End Try
                Try
                    sbSQLQuery.Clear()
                    ' Only a hold on this day and booth that is neither rented nor deleted is
                    ' flagged; if none matches, no rows change and the save continues. This runs
                    ' before the DailyRentals insert in the same Try, so a DailyRentals failure
                    ' leaves the hold already flagged.
                    sbSQLQuery.Append("update OnHoldSpaces set  ohs_bln_Rented='True' where  ohs_dtm_OnHoldDay='" & Replace(strOnHoldDate, "'", "''") & "'")
                    sbSQLQuery.Append(" AND ohs_bln_rented='False' AND ohs_bln_Deleted='False' AND ohs_txt_BoothNumber='" & Replace(strBoothNumber, "'", "''") & "'")
                    objDBFunctions.SQLQuery = sbSQLQuery.ToString()
                    objCommand.CommandText = sbSQLQuery.ToString()
                    objDBFunctions.ExecuteQuery(objCommand)
                    sbSQLQuery.Clear()
                    sbSQLQuery.Append(" INSERT INTO DailyRentals ")
                    sbSQLQuery.Append(" (drn_txt_BoothType, drn_txt_BoothNumber, drn_num_VendorId, ")
                    sbSQLQuery.Append(" drn_dtm_RentalDay, drn_num_ProductId, drn_num_AccountReceiptId, ")
                    sbSQLQuery.Append(" drn_num_DeletionLog, drn_cur_RentalCharges, drn_cur_SalesTax, drn_num_Category) ")
                    sbSQLQuery.Append(" VALUES ('" & strBRCCategory & "','" & Replace(strBoothNumber, "'", "''") & "'," & VendorId & ", ")
                    sbSQLQuery.Append(" '" & Replace(strOnHoldDate, "'", "''") & "'," & strMarketProductId & ",'" & strQBOR_AccountReceiptId & "',")
                    ' The category is appended without quotes, so it must be numeric text for this
                    ' INSERT to parse.
                    sbSQLQuery.Append(" 0,'" & dblItemCharge & "','" & dblBRCTax & "'," & strBRDCategory & ")")


                    objDBFunctions.SQLQuery = sbSQLQuery.ToString()
                    objCommand.CommandText = sbSQLQuery.ToString()
                    objDBFunctions.ExecuteQuery(objCommand)

                Catch QuickBoothRentalException As Exception
                    strMethodNameLine = "INSERT: DAILY RENTALS"
                    strLogFileName = "MobilRental Log" & Chr(92) & "MRA_" & PCName & _
                    "_" & Format(Now(), "MMM").ToUpper
                    clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into DailyRentals unsuccessful. [" & _
                    strBRCCategory & ", " & strBoothNumber & ", " & VendorId & ", " & RentalDate & ", " & strMarketProductId & ", " & _
                    strQBOR_AccountReceiptId & ", " & dblItemCharge & "," & dblBRCTax & ", " & strBRDCategory & "]", appSettings("LogFile") & strLogFileName)
                    Return strMethodNameLine

                End Try

            End If
        Next
        ' Other items are processed only when charge ids were given; otherwise the single-element
        ' arrays from the split are never read.
        If (String.IsNullOrEmpty(RentalChargeId) = False) Then

            ' One tax setting, "True:rate", covers every other item. CDbl on its second field runs
            ' outside any Try and throws if that field is missing or not numeric.
            strItemCategory = clsQuickOtherItem.GetOtherItemTaxes()
            arrTaxInfo = strItemCategory.Split(":")
            strQBOR_IsTaxable = arrTaxInfo(0)
            dblQBOR_TaxRate = CDbl(arrTaxInfo(1))

            ' The charge-id count drives the loop, so ItemCharge and Quantity need at least as
            ' many elements or indexing throws.
            For j As Integer = 0 To strBoothRentalChargeIds.Length - 1
                Dim dblQBOR_SalesTax As Double
                Dim dblQBOR_ProductCost As Double
                Dim dblQBOR_CurrentChargeCost As Double

                dblQBOR_SalesTax = 0.0
                dblQBOR_CurrentChargeCost = 0.0

                ' Both operands are strings converted to numbers by late binding, so "-5.00" times
                ' "2" gives -10, a credit line.
                dblQBOR_ProductCost = strItemCharge(j) * strItemQuantity(j)

                If strQBOR_IsTaxable.Equals("True") Then

                    ' At rate 7 on a cost of 10, tax is 0.7 and the line total 10.7.
                    dblQBOR_SalesTax = Val(dblQBOR_TaxRate) / 100 * dblQBOR_ProductCost
                    dblQBOR_CurrentChargeCost = dblQBOR_ProductCost + dblQBOR_SalesTax
                Else
                    dblQBOR_SalesTax = 0.0
                    dblQBOR_CurrentChargeCost = dblQBOR_ProductCost
                End If
                ' Three running sums hold tax alone, pre-tax cost alone, and cost plus tax. They
                ' feed the receipt's sales tax, other-charge and paid amounts.
                aggOtherItemTax = aggOtherItemTax + dblQBOR_SalesTax
                aggOtherItemCharge = aggOtherItemCharge + dblQBOR_ProductCost
                aggOtherItemChargeAndTax = aggOtherItemChargeAndTax + dblQBOR_CurrentChargeCost

                ' Gtting the OtherItemRental details from OtherRentalCharges.
                Try

                    ' Looks up the category of this charge id. With no row the method returns
                    ' "SELECT: OTHER RENTAL CHARGES" without logging, after the booth rows and any
                    ' earlier items are already written.
                    sbSQLQuery.Clear()
                    sbSQLQuery.Append(" SELECT orc_num_otheritemcategory ")
                    sbSQLQuery.Append(" FROM OtherRentalCharges ")
                    sbSQLQuery.Append(" WHERE orc_seq_otherRentalChargeId = '" & Replace(strBoothRentalChargeIds(j), "'", "''") & "'")

                    objDBFunctions.SQLQuery = sbSQLQuery.ToString()
                    objDBFunctions.GetDataSet(strData, objCommand)

                    If strData.Tables(0).Rows.Count > 0 Then
                        strQBOR_OtherItemCategory = strData.Tables(0).Rows(0).Item(0).ToString()
                    Else
                        strQBOR_OtherItemCategory = "No Category Available"
                        strMethodNameLine = "SELECT: OTHER RENTAL CHARGES"
                        Return strMethodNameLine
                    End If

                Catch ex As Exception
                    ' Lookup errors are rethrown as a new Exception carrying only the message, so
                    ' they reach the caller as an exception rather than as a step label.
                    Throw New Exception(ex.Message)
                End Try
                ' A.1. Inserting into DailyOtherRentals. 

                Try
                    ' One row per item, dated today rather than the booking day. Unit price and
                    ' unit rental price both take the item charge text, second-level tax is the 0
                    ' in dblQBOR_SecLevelTax, and the booth number is the literal None.
                    sbSQLQuery.Clear()
                    sbSQLQuery.Append(" INSERT INTO DailyOtherRentals ")
                    sbSQLQuery.Append(" (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_Rentalday, ")
                    sbSQLQuery.Append(" dor_num_Quantity, dor_num_AccountRecieptId, dor_cur_UnitPrice, ")
                    sbSQLQuery.Append(" dor_cur_SalesTax, dor_cur_SecLevelTax, dor_cur_UnitRentalPrice, ")
                    sbSQLQuery.Append(" dor_txt_Reference, dor_num_Category, dor_txt_BoothNumber) ")
                    sbSQLQuery.Append(" VALUES ('" & VendorId & "','" & Replace(strBoothRentalChargeIds(j), "'", "''") & "', '" & datToday & "',")
                    sbSQLQuery.Append(" '" & strItemQuantity(j) & "', '" & strQBOR_AccountReceiptId & "', '" & strItemCharge(j) & "', ")
                    sbSQLQuery.Append(" '" & dblQBOR_SalesTax & "', '" & dblQBOR_SecLevelTax & "', '" & strItemCharge(j) & "', ")
                    sbSQLQuery.Append(" '" & Replace(Reference, "'", "''") & "', '" & strQBOR_OtherItemCategory & "', 'None') ")

                    objDBFunctions.SQLQuery = sbSQLQuery.ToString()
                    objCommand.CommandText = sbSQLQuery.ToString()
                    objDBFunctions.ExecuteQuery(objCommand)

                Catch QuickBoothRentalException As Exception
                    strMethodNameLine = "INSERT: DAILY OTHER RENTALS"
                    strLogFileName = "MobilRental Log" & Chr(92) & "MRA_" & PCName & _
                    "_" & Format(Now(), "MMM").ToUpper
                    clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " & UserId & ". Insertion into DailyOtherRentals unsuccessful. [" & _
                    VendorId & ", " & RentalChargeId & ", " & datToday & ", " & Quantity & ", " & strQBOR_AccountReceiptId & ", " & _
                    ItemCharge & ", " & dblQBOR_SalesTax & ", " & dblQBOR_SecLevelTax & ", " & ItemCharge & ", " & _
                    Reference & ", " & strQBOR_OtherItemCategory & ", " & BoothNumber & "]", appSettings("LogFile") & strLogFileName)
                    Return strMethodNameLine

                End Try
            Next
        End If

        ' 2. Saving into Payments.


        Try
            ' Reward-point cost for this receipt. A Decimal set to Nothing starts at 0, so a zero
            ' result selects the plain Payments insert.
            Dim dblRewardPointCost As Decimal = Nothing
            dblRewardPointCost = clsGeneral.GetBTRewardPointsCost(1, strQBOR_AccountReceiptId)
            sbSQLQuery.Clear()

            ' Earned points are the total times the cost, rounded with Math.Round's default
            ' to-even rule, so 53.9 at cost 2 gives 108 from 107.8. The cost itself is stored
            ' rounded too, with 2.5 becoming 2.
            If dblRewardPointCost > 0 Then
                sbSQLQuery.Clear()

                sbSQLQuery.Append(" INSERT INTO Payments ")
                sbSQLQuery.Append(" (pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                ' Mode "3" stores ChequeNumber as the transaction id; other modes store it as the
                ' instrument number.
                If Trim(ModeOfPayment) = "3" Then
                    sbSQLQuery.Append(" pay_txt_VerisignTransactionId, pay_num_ModeOfPayment,")
                Else
                    sbSQLQuery.Append("pay_txt_InstrumentNo, pay_num_ModeOfPayment, ")
                End If
                sbSQLQuery.Append(" pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category,pay_bln_Balance, Pay_int_EarnedPoints, Pay_int_RewardPointCost)")
                ' Amount paid is booth charges plus booth tax plus other items with tax: 40 + 3.2
                ' + 10.7 = 53.9 in the running example.
                sbSQLQuery.Append(" VALUES ('" & Val(GrandTotalBoothRentalCharge + GrandTotalTaxAmount) + Val(aggOtherItemChargeAndTax) & "','" & datToday & "',")
                ' CInt of a non-numeric ModeOfPayment throws inside this Try and is reported as a
                ' Payments failure.
                sbSQLQuery.Append(" '" & Replace(ChequeNumber, "'", "''") & "'," & CInt(ModeOfPayment) & ",")
                ' The category is the last booking entry's value, appended unquoted; with no valid
                ' booking entries it is still String.Empty.
                sbSQLQuery.Append(" '" & strQBOR_AccountReceiptId & "','" & datToday & "', " & strBRDCategory & ",'" & VariablePaymentMethod & "'," & _
                               CInt(Math.Round((GrandTotalBoothRentalCharge + GrandTotalTaxAmount + aggOtherItemChargeAndTax) * Convert.ToDouble(dblRewardPointCost))) & "," & _
                               Convert.ToInt32(Math.Round(dblRewardPointCost)) & ")")


            Else
                ' Same statement without the two reward-point columns.
                sbSQLQuery.Clear()

                sbSQLQuery.Append(" INSERT INTO Payments ")
                sbSQLQuery.Append(" (pay_cur_AmountPaid, pay_dtm_DatePaid, ")
                If Trim(ModeOfPayment) = "3" Then
                    sbSQLQuery.Append(" pay_txt_VerisignTransactionId, pay_num_ModeOfPayment,")
                Else
                    sbSQLQuery.Append("pay_txt_InstrumentNo, pay_num_ModeOfPayment, ")
                End If
                sbSQLQuery.Append(" pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category,pay_bln_Balance)")
                sbSQLQuery.Append(" VALUES ('" & Val(GrandTotalBoothRentalCharge + GrandTotalTaxAmount) + Val(aggOtherItemChargeAndTax) & "','" & datToday & "',")
                sbSQLQuery.Append(" '" & Replace(ChequeNumber, "'", "''") & "'," & CInt(ModeOfPayment) & ",")
                sbSQLQuery.Append(" '" & strQBOR_AccountReceiptId & "','" & datToday & "', " & strBRDCategory & ",'" & VariablePaymentMethod & "')")


            End If


            objDBFunctions.SQLQuery = sbSQLQuery.ToString()
            objCommand.CommandText = sbSQLQuery.ToString()
            objDBFunctions.ExecuteQuery(objCommand)

        Catch QuickBoothRentalException As Exception
            strMethodNameLine = "INSERT: PAYMENTS"
            strLogFileName = "MobilRental Log" & Chr(92) & "MRA_" & PCName & _
            "_" & Format(Now(), "MMM").ToUpper
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Payments unsuccessful. [" & _
            Val(GrandTotalBoothRentalCharge + GrandTotalTaxAmount) + Val(aggOtherItemChargeAndTax) & ", " & datToday & ", " & _
            ChequeNumber & ", " & ModeOfPayment & ", " & strQBOR_AccountReceiptId & ", " & datToday & ", " & strBRDCategory & "]", _
            appSettings("LogFile") & strLogFileName)
            Return strMethodNameLine

        End Try

        ' 4. Updating the AccountReceipt.
        Try
            ' The header gets the vendor name, pre-tax booth and other charges, the combined tax
            ' of both kinds and the full total as paid. It is closed with IsOpen 0 because this
            ' method records the whole total as paid.
            sbSQLQuery.Clear()

            sbSQLQuery.Append(" UPDATE AccountReceipts ")
            sbSQLQuery.Append(" SET arc_num_VendorId = " & VendorId & ",")
            sbSQLQuery.Append(" arc_txt_VendorName = '" & Replace(VendorName, "'", "''") & "',")
            sbSQLQuery.Append(" arc_cur_RentalChg = '" & GrandTotalBoothRentalCharge & "',")
            sbSQLQuery.Append(" arc_cur_OtherChg = '" & aggOtherItemCharge & "',")
            sbSQLQuery.Append(" arc_cur_SalesTaxAmount = '" & Val(GrandTotalTaxAmount + aggOtherItemTax) & "',")
            sbSQLQuery.Append(" arc_cur_Paid = '" & Val(GrandTotalBoothRentalCharge + GrandTotalTaxAmount) + Val(aggOtherItemChargeAndTax) & "',")
            sbSQLQuery.Append(" arc_bln_IsOpen = 0 ,")
            sbSQLQuery.Append(" arc_mem_Notes = '" & strNotes & "'")

            sbSQLQuery.Append(" WHERE arc_seq_AccountReceiptId = '" & strQBOR_AccountReceiptId & "'")

            objDBFunctions.SQLQuery = sbSQLQuery.ToString()
            objCommand.CommandText = sbSQLQuery.ToString()
            objDBFunctions.ExecuteQuery(objCommand)

        Catch QuickBoothRentalException As Exception
            strMethodNameLine = "UPDATE: ACCOUNT RECEIPTS"
            strLogFileName = "MobilRental Log" & Chr(92) & "MRA_" & PCName & _
            "_" & Format(Now(), "MMM").ToUpper
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Updation into Account Receipts unsuccessful. [" & VendorId & ", " & _
            Replace(VendorName, "'", "''") & ", " & GrandTotalBoothRentalCharge & ", " & aggOtherItemCharge & ", " & _
            Val(GrandTotalTaxAmount + aggOtherItemTax) & ", " & Val(GrandTotalBoothRentalCharge + GrandTotalTaxAmount) + _
            Val(aggOtherItemChargeAndTax) & ", " & strNotes & "," & strQBOR_AccountReceiptId & "]", appSettings("LogFile") & strLogFileName)
            Return strMethodNameLine

        End Try

        ' For mode "3", the AndroidLicenseSettings flag decides whether the receipt is also passed
        ' to the clsPayments unsaved-table update.
        If Trim(ModeOfPayment) = "3" Then
            'Here we will get the dfefault setting value.If 1 then payment is successfull and company acquire live database.
            ' If 0 then payment is unsuccessfull and company acquire  save database.
            strFetchMarketId = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"
            objDBFunctions.SQLQuery = strFetchMarketId
            objCommand.CommandText = strFetchMarketId
            objDBFunctions.GetDataSet(ds, objCommand)
            If ds.Tables(0).Rows.Count > 0 Then
                strQboOR_MarketId = ds.Tables(0).Rows(0).Item(0).ToString()
            Else
                ' With no settings row the flag counts as 1, so nothing is added to the unsaved
                ' table.
                strQboOR_MarketId = 1
            End If

            ' The text is compared to 0 by late-bound numeric conversion. Only a value equal to 0
            ' adds an unsaved-table entry with the receipt, vendor and ChequeNumber.
            If strQboOR_MarketId = 0 Then
                clsPayments.UpdateVerifoneUnsavedTable(strQBOR_AccountReceiptId, VendorId, ChequeNumber)
            End If
        End If
        ' Reached only when every step above succeeded.
        Return strQBOR_AccountReceiptId

    End Function
End Class
