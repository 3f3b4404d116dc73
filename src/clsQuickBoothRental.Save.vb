Option Explicit On
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports clsGeneral

Partial Public Class clsQuickBoothRental

#Region "QBORSAVE"
    ''' <summary>
    ''' Records a quick booth rental payment. It inserts an AccountReceipts header and reads back
    ''' its id. For each booth it writes a BoothRentalDates row, an OnHoldSpaces update and a
    ''' DailyRentals row, and it writes one DailyOtherRentals row per extra item. It then adds a
    ''' Payments row and updates the header with the totals. BoothNumber and BoothCharge are comma
    ''' lists matched by position, as are RentalChargeId, ItemCharge and Quantity. It returns the
    ''' new receipt id, or "Transaction Error" when a caught step fails; some failures throw to the
    ''' caller instead. Nothing in this method removes rows written before a failing step.
    ''' </summary>
    Public Shared Function Save_QBOR(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal CCTransactionType As String) As String

        Dim intBoothCharge() As String
        Dim intBoothNumber() As String
        Dim BoothTotal As Double
        Dim RentalChargeItem() As String
        Dim ItemValue() As String
        Dim K As Integer
        Dim AccountReceiptId As String
        Dim strProductId As String
        Dim boolPayment As Boolean
        Dim strDeletionSiteMessage As String
        Dim decOtherItemUnitPrice As Double
        Dim decUnitRentalPrice As Double
        Dim decBoothRentalCharges As Decimal
        Dim strBoothType As String
        Dim strBoothTypeBoothCategory() As String
        Dim strBoothCategory As String
        Dim strBTTaxId As String
        Dim strBTTaxes As String
        Dim strBTTaxStatus As String
        Dim strOtherItemTaxes As String
        Dim strOtherItemTaxList() As String
        Dim blnOtherItemIsTaxable As String
        Dim decOtherItemTaxRate As Double
        Dim decBoothSalesTax As Double
        Dim decBoothTotalAmount As Double
        Dim decItemValueSalesTax As Double
        Dim decItemValueTotalAmount As Double
        Dim decAccountReceiptNonCash As Double
        Dim strItemCategory As String
        ' Supplies the "LogFile" base folder that every failure log path below is appended to.
        Dim AppSettings As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Dim decItemValueUnitTax As Double
        Dim decBoothUnitTax As Double
        Dim strNewFileLocal As String = String.Empty
        Dim objDBFunctions As New clsDBFunctions
        Dim strInsertCommand As New System.Text.StringBuilder
        Dim cmdDBParameter As New System.Data.SqlClient.SqlCommand
        Dim gbSQLRecordCheck As DataSet = New DataSet
        Dim strMarket As String
        Dim sqlstring As String
        Dim count As Integer
        Dim sqlstr As String

        ' The market id picks the time zone, the note text and whether the card-fee steps run
        ' further down.
        strMarket = FetchMarketID()

        Dim dtSystemTime As DateTime
        dtSystemTime = System.DateTime.Now

        ' CurrentDate and CurrentTime are written as text into the receipt, payment and other-item
        ' rows. Only the time is moved into a market's zone below; the date always comes from the
        ' server clock.
        Dim CurrentDate As Date = Date.Today
        Dim CurrentTime As Date = TimeOfDay
        sqlstr = String.Empty
        Dim dsVerifone As New DataSet

        ' Market ids not named in these branches keep the server's local time.
        If strMarket.Equals("90") Then
            'Ca
            CurrentTime = System.TimeZoneInfo.ConvertTime(Now(), clsGeneral.FindTimeZone("Pacific Standard Time"))
        ElseIf strMarket.Equals("5") Or strMarket.Equals("6") Or strMarket.Equals("16") Or strMarket.Equals("18") Then
            'NY, NJ,ohio,flordia
            CurrentTime = System.TimeZoneInfo.ConvertTime(Now(), clsGeneral.FindTimeZone("Eastern Standard Time"))
        ElseIf strMarket.Equals("10") Or strMarket.Equals("17") Then
            'dal,hou
            CurrentTime = System.TimeZoneInfo.ConvertTime(Now(), clsGeneral.FindTimeZone("Central Standard Time"))
        End If

        ' The charge ids, item charges and quantities are parallel lists: entry i of each
        ' describes the same extra item, so all three need the same number of entries.
        Dim gstrRentalChargeId = RentalChargeId
        RentalChargeItem = gstrRentalChargeId.Split(",")
        Dim gstrdtgProducesRows = ItemCharge
        ItemValue = gstrdtgProducesRows.Split(",")
        Dim gstrQuantity = Quantity
        Dim Quantities() As String = gstrQuantity.Split(",")
        decItemValueTotalAmount = 0
        decAccountReceiptNonCash = 0
        decItemValueSalesTax = 0

        ' A value in parentheses is rewritten with a leading minus. For example "($2.50)" becomes
        ' "$2.50" and then " - $2.50", which the cost step below turns into -2.50.
        For K = 0 To ItemValue.Length - 1
            If ItemValue(K).Contains("(") Then
                ItemValue(K) = ItemValue(K).Substring(1, ItemValue(K).Length - 2)
                ItemValue(K) = " - " + ItemValue(K)
            End If

        Next K

        ' This text ends up in arc_mem_Notes of the receipt; market 8 gets its own wording just
        ' below.
        strDeletionSiteMessage = "Payment made from mobile device"
        strProductId = ""
        strBTTaxes = ""
        strBTTaxId = ""
        strBTTaxStatus = ""
        strOtherItemTaxes = ""
        blnOtherItemIsTaxable = ""
        decOtherItemTaxRate = 0
        decBoothTotalAmount = 0
        BoothTotal = 0
        decBoothSalesTax = 0
        decBoothUnitTax = 0
        strBoothType = ""
        strBoothCategory = ""
        strItemCategory = ""
        decOtherItemUnitPrice = 0

        If strMarket.Equals("8") Then
            strDeletionSiteMessage = "Payment made from MobilRental"
        End If

        ' Keeps only the last 25 characters, so a 30-character name loses its first 5. The
        ' shortened name is what gets stored, logged and passed to the receipt lookup and to
        ' check-in.
        If PCName.Length > 25 Then
            PCName = Right(PCName, 25)
        End If

        AccountReceiptId = ""
        boolPayment = False

        ' boolPayment is later written as the text "True" or "False" into pay_bln_Balance, and
        ' only payment mode "3" makes it True.
        If ModeOfPayment.Trim.ToString.Equals("3") Then
            boolPayment = True
        Else
            boolPayment = False
        End If

        'ProductId
        strProductId = ClsTransactions.GetProductIdByVendorId(VendorId)

        'Insertion into AccountReceipts table

        Try

            ' The column list and the VALUES list must stay in step: mode "3" adds
            ' arc_txt_VersignRefNo on both sides, filled from ChequeNumber.
            strInsertCommand.Clear()
            strInsertCommand.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_num_UserId, ")
            strInsertCommand.Append(" arc_cur_PriorBalance, arc_num_RentalType, arc_txt_PCName, ")
            If ModeOfPayment.Equals("3") Then
                strInsertCommand.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime, arc_txt_VersignRefNo) ")
            Else
                strInsertCommand.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime) ")
            End If

            ' CInt throws on a non-numeric UserId. Because this runs inside the Try, that error is
            ' logged and the method returns "Transaction Error". Prior balance is fixed at 0 and
            ' rental type at 6.
            strInsertCommand.Append(" VALUES (@VendorId, " & CInt(UserId) & ", 0, 6, @PCName, ")
            If ModeOfPayment.Equals("3") Then
                ' Dates and times go into the SQL as quoted text in the current culture's default
                ' format, so the database must be able to read that format.
                strInsertCommand.Append("'" & CurrentDate & "','" & CurrentDate & "','" & CurrentTime & "',@ChequeNumber)")
            Else
                strInsertCommand.Append("'" & CurrentDate & "','" & CurrentDate & "','" & CurrentTime & "')")
            End If

            ' One SqlCommand is reused for every statement, so its parameters are cleared before
            ' each new set is added.
            cmdDBParameter.Parameters.Clear()
            cmdDBParameter.Parameters.AddWithValue("@VendorId", VendorId)
            cmdDBParameter.Parameters.AddWithValue("@PCName", PCName)
            If ModeOfPayment.Equals("3") Then
                cmdDBParameter.Parameters.AddWithValue("@ChequeNumber", ChequeNumber)
            End If

            objDBFunctions.SQLQuery = strInsertCommand.ToString
            cmdDBParameter.CommandText = strInsertCommand.ToString
            objDBFunctions.ExecuteQuery(cmdDBParameter)

        Catch ex As Exception
            AccountReceiptId = "Transaction Error"
            ' Log files are named per PC and per month under the configured folder, in the form
            ' "MobilRental Log\MRA_<PCName>_JAN".
            strNewFileLocal = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
            LogEntry("SAVE_QBOR: UserId: " + UserId + ". Insertion into AccountReceipts unsuccessful. [" + VendorId + ", " + UserId & ", " & PCName & ", " & CurrentDate & ", " & CurrentDate & ", " & CurrentTime & "]", AppSettings("LogFile") & strNewFileLocal)
            GoTo transacrion_Failed
        End Try

        'Fetching the value of maximum account receipt id

        AccountReceiptId = GetAccountReceiptIDByPcName(CurrentDate, CurrentTime, UserId, PCName)


        ' The lookup is keyed on the same date, time, user and PC name just inserted. A result of
        ' "0" ends the save. Any other text is used as the receipt id in every later row.
        If String.Equals("0", AccountReceiptId) Then
            AccountReceiptId = "Transaction Error"
            GoTo transacrion_Failed
        End If

        ' Booth numbers and booth charges are matched by position.
        Dim gstrBoothNumberSplit = BoothNumber
        intBoothNumber = gstrBoothNumberSplit.Split(",")
        Dim gstrBoothChargeSplit = BoothCharge
        intBoothCharge = gstrBoothChargeSplit.Split(",")

        ' BoothCharge must have at least as many entries as BoothNumber. The tax lines run outside
        ' any Try, so a missing charge throws to the caller instead of returning "Transaction
        ' Error".
        For i = 0 To intBoothNumber.Length - 1

            ''''''''''''''''''''''''''''''get taxid''''''

            strBoothType = ClsTransactions.GetBoothTypeBoothCategory(intBoothNumber(i))
            ' The lookup returns two fields joined by ":". The first goes into the BoothType text
            ' columns. The second goes into the numeric Category columns and, later, the Payments
            ' category.
            strBoothTypeBoothCategory = strBoothType.Split(":")
            strBoothCategory = strBoothTypeBoothCategory(0)
            strBoothType = strBoothTypeBoothCategory(1)

            ' Booth tax settings come back as "flag:rate" and are read again for every booth.
            strBTTaxes = ClsTransactions.GetBoothTaxes()


            Dim strBTTaxList = strBTTaxes.Split(":")
            strBTTaxId = strBTTaxList(0)

            ' Only the flag text "True" applies tax. For example "True:8" on a 50.00 charge gives
            ' a unit tax of 4 and a BoothTotal of 54. Val turns a non-numeric rate or charge into
            ' 0.
            If strBTTaxId.Equals("True") Then
                strBTTaxStatus = strBTTaxList(1)
                decBoothUnitTax = (Val(strBTTaxStatus) / 100) * Val(intBoothCharge(i))
                BoothTotal = Val(decBoothUnitTax) + Val(intBoothCharge(i))
            Else
                decBoothUnitTax = 0
                BoothTotal = Val(intBoothCharge(i))
            End If

            'Calculate total sales tax and total amount values
            decBoothSalesTax = Val(decBoothSalesTax) + Val(intBoothCharge(i))
            ' decBoothSalesTax sums the booth charges before tax, and decBoothTotalAmount sums the
            ' booth tax. The Payments and AccountReceipts amounts below rely on exactly this
            ' split.
            decBoothTotalAmount = Val(decBoothTotalAmount) + Val(decBoothUnitTax)

            Try
                strInsertCommand.Clear()
                strInsertCommand.Append(" INSERT INTO BoothRentalDates ")
                strInsertCommand.Append(" (brd_num_AccountReceiptId, brd_num_VendorId, ")
                strInsertCommand.Append(" brd_num_Category, brd_num_ProductId, ")
                strInsertCommand.Append(" brd_num_DeletionLog, brd_dtm_RentalStartDate, ")
                strInsertCommand.Append(" brd_txt_BoothType, brd_txt_BoothNumber, ")
                strInsertCommand.Append(" brd_num_RentalType, brd_cur_RentalCharges, brd_dtm_RentalDate) ")
                ' The receipt id is quoted into the text, while caller-supplied values go in as
                ' parameters. RentalDate fills both the start date and the rental date.
                strInsertCommand.Append(" VALUES ('" & AccountReceiptId & "',@VendorId, ")
                strInsertCommand.Append(" '" & strBoothType & "','" & strProductId & "', ")
                strInsertCommand.Append(" 0, @RentalDate, ")
                strInsertCommand.Append(" '" & strBoothCategory & "',@BoothNumber, ")
                strInsertCommand.Append(" 6, @BoothCharge,@RentalDate) ")

                cmdDBParameter.Parameters.Clear()
                cmdDBParameter.Parameters.AddWithValue("@VendorId", VendorId)
                cmdDBParameter.Parameters.AddWithValue("@RentalDate", RentalDate)
                cmdDBParameter.Parameters.AddWithValue("@BoothNumber", intBoothNumber(i))
                cmdDBParameter.Parameters.AddWithValue("@BoothCharge", intBoothCharge(i))

                objDBFunctions.SQLQuery = strInsertCommand.ToString
                cmdDBParameter.CommandText = strInsertCommand.ToString
                objDBFunctions.ExecuteQuery(cmdDBParameter)

            Catch ex As Exception
                AccountReceiptId = "Transaction Error"
                strNewFileLocal = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
                LogEntry("SAVE_QBOR: UserId: " + UserId + ". Insertion into Booth Rental Dates unsuccessful. [" + AccountReceiptId + ", " + VendorId + ", " + strBoothType + ", " + strProductId + ", " + RentalDate + ", " + strBoothCategory + ", " + intBoothNumber(i) & "," & intBoothCharge(i) & ", " & RentalDate & "]", AppSettings("LogFile") & strNewFileLocal)
                GoTo transacrion_Failed
            End Try

            Try
                'Updating Onhold Spaces
                strInsertCommand.Clear()
                ' Marks as rented every hold on this booth for the rental day that is neither
                ' rented nor deleted. Finding no matching hold is not an error.
                strInsertCommand.Append("update OnHoldSpaces set  ohs_bln_Rented='True' where  ohs_dtm_OnHoldDay=@RentalDate")
                strInsertCommand.Append(" AND ohs_bln_rented='False' AND ohs_bln_Deleted='False' AND ohs_txt_BoothNumber=@BoothNumber")
                ' This parameter set stays in place for the DailyRentals insert below. That insert
                ' runs without clearing it and needs @BoothNumber, @VendorId, @RentalDate and
                ' @BoothCharge.
                cmdDBParameter.Parameters.Clear()
                cmdDBParameter.Parameters.AddWithValue("@VendorId", VendorId)
                cmdDBParameter.Parameters.AddWithValue("@RentalDate", RentalDate)
                cmdDBParameter.Parameters.AddWithValue("@BoothNumber", intBoothNumber(i))
                cmdDBParameter.Parameters.AddWithValue("@BoothCharge", intBoothCharge(i))
                objDBFunctions.SQLQuery = strInsertCommand.ToString
                cmdDBParameter.CommandText = strInsertCommand.ToString
                objDBFunctions.ExecuteQuery(cmdDBParameter)

                'Insertion into DailyRentals table
                strInsertCommand.Clear()
                strInsertCommand.Append(" INSERT INTO DailyRentals ")
                strInsertCommand.Append(" (drn_txt_BoothType, drn_txt_BoothNumber, drn_num_VendorId, ")
                strInsertCommand.Append(" drn_dtm_RentalDay, drn_num_ProductId, drn_num_AccountReceiptId, ")
                strInsertCommand.Append(" drn_num_DeletionLog, drn_cur_RentalCharges, drn_cur_SalesTax, drn_num_Category) ")
                strInsertCommand.Append(" VALUES ('" & strBoothCategory & "',@BoothNumber,@VendorId, ")
                strInsertCommand.Append(" @RentalDate," & strProductId & ",'" & AccountReceiptId & "',")
                ' The sales tax stored in each day row is this booth's unit tax, not the running
                ' total. strBoothType and strProductId go in unquoted, so they must be numeric
                ' text.
                strInsertCommand.Append(" 0,@BoothCharge,'" & decBoothUnitTax & "'," & strBoothType & ")")

                objDBFunctions.SQLQuery = strInsertCommand.ToString
                cmdDBParameter.CommandText = strInsertCommand.ToString
                objDBFunctions.ExecuteQuery(cmdDBParameter)

            Catch ex As Exception

                'DeletionLog 0 = (Transaction Error)
                'RentalType 6 = (Quick Booth Rental)
                AccountReceiptId = "Transaction Error"
                strNewFileLocal = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
                LogEntry("SAVE_QBOR: UserId: " + UserId + ". Insertion into DailyRentals unsuccessful. [" + strBoothCategory + ", " + intBoothNumber(i) + ", " + VendorId + ", " + RentalDate + ", " + strProductId + ", " + AccountReceiptId + "," & intBoothCharge(i) & "," & decBoothTotalAmount & ", " & strBoothType & "]", AppSettings("LogFile") & strNewFileLocal)
                GoTo transacrion_Failed
            End Try

        Next

        '''''''''''''''''''Other Rental Charges'''''''''''''''''''''''''''

        'Check if other rental charge is taxable

        If Not String.IsNullOrEmpty(RentalChargeId) Then

            ' Other-item tax settings come back as "flag:rate". CDbl throws on a non-numeric rate,
            ' and because this runs outside any Try, the exception reaches the caller.
            strOtherItemTaxes = clsQuickOtherItem.GetOtherItemTaxes()

            strOtherItemTaxList = strOtherItemTaxes.Split(":")
            blnOtherItemIsTaxable = strOtherItemTaxList(0)
            decOtherItemTaxRate = CDbl(strOtherItemTaxList(1))

            'Insert rental charge items purchased
            For i = 0 To RentalChargeItem.Length - 1

                ' Reset for each item, so a non-taxable item never carries over the previous
                ' item's tax.
                decItemValueUnitTax = 0
                decUnitRentalPrice = 0
                ' Strips "$" and spaces, then multiplies by the quantity through implicit
                ' conversion. For example "$3.60" with quantity 3 gives 10.80, and " - $2.50" with
                ' quantity 2 gives -5.00. Non-numeric text throws here, outside any Try.
                Dim OtherItemsCost As Double = Replace(Replace(ItemValue(i), "$", "", 1, -1, CompareMethod.Binary), " ", "", 1, -1, CompareMethod.Binary) * Quantities(i)
                'Check if other rental charge table unit price

                If blnOtherItemIsTaxable.Equals("True") Then
                    ' Tax applies only when the global flag is "True" and the item itself is
                    ' taxable. With a rate of 8, a cost of 10.80 gives 0.864 tax and 11.664 total.
                    If GetOtherItemIsTaxable(CLng(RentalChargeItem(i))) Then
                        decItemValueUnitTax = (Val(decOtherItemTaxRate) / 100) * OtherItemsCost
                        decUnitRentalPrice = OtherItemsCost + decItemValueUnitTax
                    Else
                        decItemValueUnitTax = 0
                        decUnitRentalPrice = OtherItemsCost
                    End If
                Else
                    decItemValueUnitTax = 0
                    decUnitRentalPrice = OtherItemsCost
                End If

                'Calculate total sales tax and total amount values
                decItemValueSalesTax = decItemValueSalesTax + decItemValueUnitTax
                ' decItemValueTotalAmount sums item costs before tax, while
                ' decAccountReceiptNonCash sums them with tax included.
                decItemValueTotalAmount = decItemValueTotalAmount + OtherItemsCost
                decAccountReceiptNonCash = decAccountReceiptNonCash + decUnitRentalPrice

                Try

                    strInsertCommand.Clear()
                    strInsertCommand.Append(" SELECT orc_num_otheritemcategory ")
                    strInsertCommand.Append(" FROM OtherRentalCharges ")
                    strInsertCommand.Append(" WHERE orc_seq_otherRentalChargeId = @RentalChargeId")
                    objDBFunctions.SQLQuery = strInsertCommand.ToString
                    cmdDBParameter.CommandText = strInsertCommand.ToString
                    cmdDBParameter.Parameters.Clear()
                    cmdDBParameter.Parameters.AddWithValue("@RentalChargeId", RentalChargeItem(i))
                    objDBFunctions.GetDataSet(gbSQLRecordCheck, cmdDBParameter)


                    ' A charge id with no OtherRentalCharges row ends the save as "Transaction
                    ' Error" without writing a log entry.
                    If gbSQLRecordCheck.Tables(0).Rows.Count > 0 Then
                        strItemCategory = gbSQLRecordCheck.Tables(0).Rows(0).Item(0).ToString
                    Else
                        strItemCategory = "No Category Available"
                        AccountReceiptId = "Transaction Error"
                        GoTo transacrion_Failed
                    End If
                Catch ex As Exception
                    'Message 1 = (Error fetching otherRentalChargeId From OtherRentalCharges table)
                    Throw New Exception(ex.Message)
                End Try

                ''''''''''''''''''''''''''''Insertion into DailyOtherRentals table'''''''''''

                Try
                    ' The rental day is today's date, not RentalDate. Unit price and unit rental
                    ' price both receive the item text as passed, such as " - $2.50". The
                    ' second-level tax column receives decOtherItemUnitPrice, which stays 0 in
                    ' this method.
                    strInsertCommand.Clear()
                    strInsertCommand.Append(" INSERT INTO DailyOtherRentals ")
                    strInsertCommand.Append(" (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_Rentalday, ")
                    strInsertCommand.Append(" dor_num_Quantity, dor_num_AccountRecieptId, dor_cur_UnitPrice, ")
                    strInsertCommand.Append(" dor_cur_SalesTax, dor_cur_SecLevelTax, dor_cur_UnitRentalPrice, ")
                    strInsertCommand.Append(" dor_txt_Reference, dor_num_Category, dor_txt_BoothNumber) ")
                    strInsertCommand.Append(" VALUES (@VendorId,@RentalChargeId, '" & CurrentDate & "',")
                    strInsertCommand.Append(" @Quantity, '" & AccountReceiptId & "', @ItemValue, ")
                    strInsertCommand.Append(" '" & decItemValueUnitTax & "', '" & decOtherItemUnitPrice & "', @ItemValue, ")
                    strInsertCommand.Append(" @Reference, '" & strItemCategory & "', 'None') ")

                    cmdDBParameter.Parameters.Clear()
                    cmdDBParameter.Parameters.AddWithValue("@VendorId", VendorId)
                    cmdDBParameter.Parameters.AddWithValue("@RentalChargeId", RentalChargeItem(i))
                    cmdDBParameter.Parameters.AddWithValue("@Quantity", Quantities(i))
                    cmdDBParameter.Parameters.AddWithValue("@ItemValue", ItemValue(i))
                    cmdDBParameter.Parameters.AddWithValue("@Reference", Reference)

                    objDBFunctions.SQLQuery = strInsertCommand.ToString
                    cmdDBParameter.CommandText = strInsertCommand.ToString
                    objDBFunctions.ExecuteQuery(cmdDBParameter)

                Catch ex As Exception
                    'DeletionLog 0 = (Transaction Error)
                    'RentalType 6 = (Quick Other Item)
                    'BoothNumber 'None' = (No Booth Number)

                    AccountReceiptId = "Transaction Error"
                    strNewFileLocal = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
                    LogEntry("QOR_ITEMSAVE: UserId: " + UserId + ". Insertion into DailyOtherRentals unsuccessful. [" + VendorId + ", " + RentalChargeId & ", " & CurrentDate & ", " & Quantity & ", " & AccountReceiptId & ", " & ItemCharge & ", " & decItemValueUnitTax & ", " & decOtherItemUnitPrice & ", " & ItemCharge & ", " & Reference & ", " & strItemCategory & ", " & BoothNumber & "]", AppSettings("LogFile") & strNewFileLocal)
                    GoTo transacrion_Failed
                End Try

            Next

        End If

        ' Holds the other-charge id for the card fee. It is set only inside the market "50" fee
        ' blocks and read by the fee row insert further down.
        Dim loc_ocid As Integer

        'covenience fee
        Dim decCreditCardCharge As Double
        Dim decCreditCardCharge_BoothCharge As Double
        Dim decCreditCardCharge_ItemValue As Double
        Dim decCreditCardCharge_NewPOS As Double
        decCreditCardCharge = 0
        decCreditCardCharge_BoothCharge = 0
        decCreditCardCharge_ItemValue = 0
        decCreditCardCharge_NewPOS = 0

        ' The card fee applies only to market "50" with payment mode "3". It is worked out on
        ' three bases, each rounded to cents: the booth charges here, the booth tax next, and the
        ' item totals with tax last. For example, a fee percent of 3 on 50.00 of booth charges
        ' gives 1.50.
        If strMarket.Equals("50") And ModeOfPayment.Trim.ToString.Equals("3") And decBoothSalesTax > 0 Then
            decCreditCardCharge_BoothCharge = Math.Round(decBoothSalesTax * (clsGeneral.GetCreditCardCharge() / 100), 2)
            loc_ocid = clsGeneral.GetCreditCardOtherChargeID()
            If decCreditCardCharge_BoothCharge > 0 Then
            End If
        End If
        If strMarket.Equals("50") And ModeOfPayment.Trim.ToString.Equals("3") And decBoothTotalAmount > 0 Then
            decCreditCardCharge_ItemValue = Math.Round(decBoothTotalAmount * (clsGeneral.GetCreditCardCharge() / 100), 2)
            loc_ocid = clsGeneral.GetCreditCardOtherChargeID()
            If decCreditCardCharge_ItemValue > 0 Then
            End If
        End If


        If strMarket.Equals("50") And ModeOfPayment.Trim.ToString.Equals("3") And decAccountReceiptNonCash > 0 Then
            decCreditCardCharge_NewPOS = Math.Round(decAccountReceiptNonCash * (clsGeneral.GetCreditCardCharge() / 100), 2)
            loc_ocid = clsGeneral.GetCreditCardOtherChargeID()
            If decCreditCardCharge_NewPOS > 0 Then
            End If
        End If

        ' The three parts add up to the total fee, which is included in the amount paid.
        decCreditCardCharge = decCreditCardCharge_BoothCharge + decCreditCardCharge_ItemValue + decCreditCardCharge_NewPOS

        'insert into payments table

        Try

            ' A positive reward-point cost adds the two point columns to both the column list and
            ' the values list below.
            decBoothRentalCharges = 0
            decBoothRentalCharges = clsGeneral.GetBTRewardPointsCost(1, (AccountReceiptId))

            strInsertCommand.Clear()
            strInsertCommand.Append(" INSERT INTO Payments ")
            strInsertCommand.Append(" (pay_cur_AmountPaid, pay_dtm_DatePaid, ")
            If ModeOfPayment.Equals("3") Then
                strInsertCommand.Append(" pay_txt_InstrumentNo, pay_num_ModeOfPayment,pay_txt_VerisignTransactionId,pay_txt_VerisignTransactionType,")
            Else
                strInsertCommand.Append(" pay_txt_InstrumentNo, pay_num_ModeOfPayment, ")
            End If

            strInsertCommand.Append(" pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category,pay_bln_Balance")
            If decBoothRentalCharges > 0 Then
                strInsertCommand.Append(" , Pay_int_EarnedPoints, Pay_int_RewardPointCost)")
            Else
                strInsertCommand.Append(" )")
            End If

            ' Amount paid is booth charges + booth tax + card fee + items with tax, written as
            ' currency text in the current culture. For example 50 + 4 + 1.50 + 11.664 = 67.164,
            ' stored as the text for 67.16.
            strInsertCommand.Append(" VALUES ('" & FormatCurrency(Val(decBoothSalesTax + decBoothTotalAmount + decCreditCardCharge) + Val(decAccountReceiptNonCash), 2, TriState.UseDefault, TriState.True, TriState.True) & "','" & CurrentDate & "',")
            cmdDBParameter.Parameters.Clear()
            cmdDBParameter.Parameters.AddWithValue("@ModeOfPayment", ModeOfPayment)
            cmdDBParameter.Parameters.AddWithValue("@ChequeNumber", ChequeNumber)
            ' For mode "3" the instrument number is left empty, ChequeNumber fills
            ' pay_txt_VerisignTransactionId and CCTransactionType fills the transaction type.
            ' Otherwise ChequeNumber is the instrument number. The value order here must match the
            ' column order chosen above.
            If ModeOfPayment.Equals("3") Then
                strInsertCommand.Append(" '',")
                strInsertCommand.Append("@ModeOfPayment,@ChequeNumber,@CCTransactionType,")
                cmdDBParameter.Parameters.AddWithValue("@CCTransactionType", CCTransactionType)
            Else
                strInsertCommand.Append(" @ChequeNumber,")
                strInsertCommand.Append("@ModeOfPayment,")
            End If
            ' strBoothType here holds the value left from the last booth in the loop.
            strInsertCommand.Append(" '" & AccountReceiptId & "','" & CurrentDate & "', " & strBoothType & ",'" & boolPayment & "'")
            If decBoothRentalCharges > 0 Then
                ' Earned points are the total without the card fee times the point cost, rounded.
                ' For example 65.664 × 2 rounds to 131, and the cost column gets 2.
                strInsertCommand.Append(" , " & CInt(Round((decBoothSalesTax + decBoothTotalAmount + decAccountReceiptNonCash) * decBoothRentalCharges)) & ", " & CInt(Round(decBoothRentalCharges)) & ")")
            Else
                strInsertCommand.Append(" )")
            End If

            objDBFunctions.SQLQuery = strInsertCommand.ToString
            cmdDBParameter.CommandText = strInsertCommand.ToString
            objDBFunctions.ExecuteQuery(cmdDBParameter)

        Catch ex As Exception
            AccountReceiptId = "Transaction Error"
            strNewFileLocal = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
            LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Payments unsuccessful. [" & (Val(decBoothSalesTax + decBoothTotalAmount) + Val(decAccountReceiptNonCash)) & ", " & CurrentDate & ", " & ChequeNumber & ", " & ModeOfPayment & ", " & AccountReceiptId & ", " & CurrentDate & ", " & strBoothType & "]", AppSettings("LogFile") & strNewFileLocal)
            GoTo transacrion_Failed
        End Try


        'updating accountreceipts table
        Try

            strInsertCommand.Clear()
            strInsertCommand.Append(" UPDATE AccountReceipts ")
            cmdDBParameter.Parameters.Clear()
            cmdDBParameter.Parameters.AddWithValue("@VendorId", VendorId)
            strInsertCommand.Append(" SET arc_num_VendorId = @VendorId,")
            ' The vendor name goes into the text directly, so its quotes are doubled.
            strInsertCommand.Append(" arc_txt_VendorName = '" + Replace(VendorName, "'", "''") + "',")
            strInsertCommand.Append(" arc_cur_RentalChg = '" & decBoothSalesTax & "',")
            strInsertCommand.Append(" arc_cur_OtherChg = '" & decItemValueTotalAmount & "',")
            ' The tax amount combines booth tax and item tax, and the paid amount repeats the
            ' Payments total so the two rows agree.
            strInsertCommand.Append(" arc_cur_SalesTaxAmount = '" & FormatCurrency(Val(decBoothTotalAmount + decItemValueSalesTax), 2, TriState.UseDefault, TriState.True, TriState.True) & "',")
            strInsertCommand.Append(" arc_cur_Paid = '" & FormatCurrency((Val(decBoothSalesTax + decBoothTotalAmount + decCreditCardCharge) + Val(decAccountReceiptNonCash)), 2, TriState.UseDefault, TriState.True, TriState.True) & "',")
            strInsertCommand.Append(" arc_bln_IsOpen = 0 ,")
            strInsertCommand.Append(" arc_mem_Notes = '" + strDeletionSiteMessage + "'")

            strInsertCommand.Append(" WHERE arc_seq_AccountReceiptId = '" & AccountReceiptId & "'")

            objDBFunctions.SQLQuery = strInsertCommand.ToString
            cmdDBParameter.CommandText = strInsertCommand.ToString
            objDBFunctions.ExecuteQuery(cmdDBParameter)

            Dim strCheckInData As String = String.Empty

            strInsertCommand.Clear()
            ' When this setting is on, each booth in the list is checked in against this receipt.
            strInsertCommand.Append(" Select spm_bln_CheckInVendor from sysparms")
            objDBFunctions.SQLQuery = strInsertCommand.ToString
            cmdDBParameter.CommandText = strInsertCommand.ToString
            objDBFunctions.GetDataSet(gbSQLRecordCheck, cmdDBParameter)

            If gbSQLRecordCheck.Tables(0).Rows.Count > 0 Then
                If gbSQLRecordCheck.Tables(0).Rows(0).Item(0) = True Then
                    For count = 0 To intBoothNumber.Length - 1
                        strCheckInData = ProcessBoothCheckIn(intBoothNumber(count), PCName, AccountReceiptId)
                    Next
                End If
            End If

        Catch ex As Exception
            AccountReceiptId = "Transaction Error"
            strNewFileLocal = "MobilRental Log\MRA_" & PCName & "_" & Format(Now(), "MMM").ToUpper
            LogEntry("SAVE_QBOR: UserId: " & UserId & ". Updation into Account Receipts unsuccessful. [" & VendorId & ", " & Replace(VendorName, "'", "''") & ", " & decBoothSalesTax & ", " & decAccountReceiptNonCash & ", " & Val(decBoothTotalAmount + decItemValueSalesTax) & ", " & (Val(decBoothSalesTax + decBoothTotalAmount) + Val(decAccountReceiptNonCash)) & ", " & strDeletionSiteMessage & "," & AccountReceiptId & "]", AppSettings("LogFile") & strNewFileLocal)
            GoTo transacrion_Failed
        End Try

        ' The extra card steps run only for mode "3" and only when adr_bln_OnlineCC compares equal
        ' to 0. With no settings row the value is taken as 1, so they are skipped.
        If Trim(ModeOfPayment) = "3" Then

            sqlstr = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"
            objDBFunctions.SQLQuery = sqlstr
            cmdDBParameter.CommandText = sqlstr
            objDBFunctions.GetDataSet(dsVerifone, cmdDBParameter)
            If dsVerifone.Tables(0).Rows.Count > 0 Then
                sqlstring = dsVerifone.Tables(0).Rows(0).Item(0).ToString
            Else
                sqlstring = 1
            End If
            If sqlstring = 0 Then

                ' For market "50" with a fee, the fee is added to the receipt's other charges and
                ' also recorded as its own DailyOtherRentals row.
                If strMarket.Equals("50") AndAlso decCreditCardCharge > 0 Then

                    strInsertCommand.Clear()
                    ' Replaces the earlier arc_cur_OtherChg, which held item costs before tax,
                    ' with the fee plus the items with tax.
                    strInsertCommand.Append(" UPDATE AccountReceipts SET arc_cur_OtherChg = '" & FormatCurrency(Val(decCreditCardCharge) + Val(decAccountReceiptNonCash), 2, TriState.UseDefault, TriState.True, TriState.True) & "',arc_bln_payment='False' ")
                    strInsertCommand.Append(" WHERE arc_seq_AccountReceiptId= '" & AccountReceiptId & "'")
                    objDBFunctions.SQLQuery = strInsertCommand.ToString
                    objDBFunctions.ExecuteQuery()

                    strInsertCommand.Clear()
                    strInsertCommand.Append(" INSERT INTO DailyOtherRentals (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_RentalDay,dor_num_Quantity,dor_num_AccountRecieptId,  ")
                    strInsertCommand.Append(" dor_cur_UnitPrice, dor_cur_UnitRentalPrice,dor_num_Category,dor_txt_Reference,dor_txt_BoothNumber)")
                    ' The receipt id goes in unquoted here, so it must be numeric text. The row
                    ' has quantity 1, reference 'CC Charge' and the category of the fee's charge
                    ' id.
                    strInsertCommand.Append(" VALUES (@VendorId, " & loc_ocid & ", '" & Date.Today & "', 1, " & AccountReceiptId & ", ")
                    strInsertCommand.Append("" & decCreditCardCharge & "," & decCreditCardCharge & ", (select top 1 orc_num_OtherItemCategory from OtherRentalCharges where orc_seq_otherRentalChargeId=" & loc_ocid & ") ,'CC Charge','None')")
                    objDBFunctions.SQLQuery = strInsertCommand.ToString
                    cmdDBParameter.CommandText = strInsertCommand.ToString
                    cmdDBParameter.Parameters.Clear()
                    cmdDBParameter.Parameters.AddWithValue("@VendorId", VendorId)
                    objDBFunctions.ExecuteQuery(cmdDBParameter)
                End If

                ' Runs for every mode "3" save whose online flag reads 0, whatever the market.
                clsPayments.UpdateVerifoneUnsavedTable(AccountReceiptId, VendorId, ChequeNumber)
            End If
        End If

        ' Success path: returns the id found after the header insert.
        Return AccountReceiptId
' Each caught failure, and the missing-category case, jumps here with AccountReceiptId already set
' to "Transaction Error".
transacrion_Failed:
        Return AccountReceiptId
    End Function
#End Region

End Class
