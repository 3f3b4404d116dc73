Imports System.Configuration
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Configuration
Imports System.Math
Imports System.Collections.Specialized
Imports System.Text

Partial Public Class clsQuickBoothRental

    ' QuickOutSideBooths
    Public Shared Function Save_QBOR_Daily_OutSideBoothsSave(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String,
                                        ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String, ByVal VenPaidAmt As String) As String
        ' Read only for the "LogFile" key, which is the folder prefix of every failure log path
        ' built in the Catch blocks below.
        Dim appSettings As NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Dim strLogFile As String = String.Empty
        ' One helper instance runs every statement. Each step sets its SQLQuery and then passes
        ' cmd1, so both must be refreshed together before each call.
        Dim clsDBFunctions As New clsDBFunctions
        Dim strBoothTypeBoothCategory, strBoothTaxes As String
        Dim dblRentalCharge, dblSalesTax As Double
        Dim strBoothTaxApplicable, strBoothTaxPercentage, strCategory As String
        Dim dtsVendor, dtsResults As DataSet
        Dim strBoothType As String
        Dim strMarketID As String
        Dim strOtherRentalTaxPercentage As String
        Dim strSeparate() As String
        Dim strVendorProductId As String
        Dim dblOtherCost As Double
        Dim dblSalesTaxRemoved As Double
        Dim strOTRTaxApplicable, strRentalTaxSeperate() As String
        Dim strOTRTaxPercentage As Double
        Dim dblNonTaxableAdvRental, dblAdvRentalTax As Double
        Dim strCategoryOT, strBooth_Number() As String

        Dim x As Integer
        Dim dblRentalAmt As Double
        Dim cmd1 As SqlCommand
        Dim sbData As New StringBuilder
        Dim strAccountReceiptId As String
        ' A single command is reused for the vendor lookup and for every insert and update. Each
        ' step clears its parameters first, because a name left over from the previous statement
        ' would otherwise still be bound.
        cmd1 = New SqlCommand
        dtsVendor = New DataSet

        ' The market ID chooses the time zone for timeNow below. timeNow is one of the values used
        ' to find the new receipt again after it is inserted.
        strMarketID = clsGeneral.FetchMarketID()

        Dim dateToday As Date = System.DateTime.Today
        Dim timeNow As Date = DateAndTime.TimeOfDay
        Dim strSql, strOnlineCC As String
        strSql = String.Empty
        dtsResults = New DataSet
        ' Market 90 takes Pacific time, markets 5, 6, 16 and 18 take Eastern, and markets 10 and
        ' 17 take Central; any other market keeps the server's time of day. The comparisons are
        ' exact string matches, so "90 " with a trailing space falls through to server time.
        If strMarketID.Equals("90") Then
            timeNow = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Pacific Standard Time"))
        ElseIf strMarketID.Equals("5") Or strMarketID.Equals("6") Or strMarketID.Equals("16") Or strMarketID.Equals("18") Then
            timeNow = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Eastern Standard Time"))
        ElseIf strMarketID.Equals("10") Or strMarketID.Equals("17") Then
            timeNow = TimeZoneInfo.ConvertTime(Now, clsGeneral.FindTimeZone("Central Standard Time"))
        End If

        ' The item charge IDs, item charges, quantities and item booth numbers arrive as
        ' comma-separated lists that are read in parallel. Position i in each list describes the
        ' same other-rental item, so callers must keep the lists in the same order.
        Dim strRentalChargeId As String = RentalChargeId
        Dim strItemChargeId() As String = strRentalChargeId.Split(",")
        Dim strOtherRentalCharge As String = ItemCharge
        Dim strOtherRentalCost() As String = strOtherRentalCharge.Split(",")
        Dim strOtherRentalQuantity As String = Quantity
        Dim strOtherRentalQty() As String = strOtherRentalQuantity.Split(",")
        Dim strQOR_BoothNo As String = StrQORBoothNo
        Dim strQOR_BoothArr() As String = strQOR_BoothNo.Split(",")

        Dim dblTTotalSub As Double = 0
        Dim dblTTotalTax As Double = 0
        Dim dblTTotal As Double = 0
        Dim dblTPriorBalance As Double = 0
        Dim dblTAmountPaid As Double = 0
        ' Val reads only a leading number and gives 0 for text that does not start with one, so a
        ' blank or non-numeric paid amount is saved as 0 rather than failing.
        dblTAmountPaid = Val(VenPaidAmt)
        Dim VenNote As String
        Dim intCnt As Integer
        ' Item charges in accounting form become negatives by dropping the first and last
        ' characters: "(5.00)" becomes "5.00" and then "-5.00". Every entry that contains "(" is
        ' treated this way, so the parentheses must wrap the whole value.
        For intCnt = 0 To strOtherRentalCost.Length - 1
            If strOtherRentalCost(intCnt).Contains("(") Then
                strOtherRentalCost(intCnt) = strOtherRentalCost(intCnt).Substring(1, strOtherRentalCost(intCnt).Length - 2)
                strOtherRentalCost(intCnt) = "-" & strOtherRentalCost(intCnt)
            End If
        Next
        VenNote = "Payment made from mobile device"
        strVendorProductId = String.Empty
        strOTRTaxApplicable = String.Empty
        strOTRTaxPercentage = 0
        strOtherRentalTaxPercentage = String.Empty
        strBoothType = String.Empty
        strBoothTaxes = String.Empty
        strBoothTaxApplicable = String.Empty
        strBoothTaxPercentage = String.Empty
        dblRentalCharge = 0
        dblSalesTaxRemoved = 0
        strCategory = String.Empty
        dblSalesTax = 0
        strBoothTypeBoothCategory = String.Empty
        dblTotalSubtotalInit:
        Dim dblTotalSubtotal As Double = 0
        Dim dblTotalSalesTax As Double = 0
        strCategoryOT = String.Empty
        ' Only the last 25 characters are kept, so a 30-character device name loses its first 5.
        ' The shortened name is the one the receipt is inserted with and later looked up by.
        If PCName.Length > 25 Then
            PCName = Right(PCName, 25)
        Else
        End If


        strAccountReceiptId = String.Empty
        ' blMP is true only for payment mode "3" and is written to pay_bln_Balance. Mode 3 also
        ' switches the receipt and payment inserts to their card-reference columns.
        Dim blMP As Boolean = False
        If ModeOfPayment.Trim().toString().Equals("3") Then

            blMP = True
        Else
            blMP = False
        End If


        ' The vendor must exist before anything is written. An unknown ID returns "Invalid Vendor
        ' ID" with no rows inserted.
        sbData.Clear()
        sbData.Append(" select ven_seq_VendorId,ven_cur_OnAccount ")
        sbData.Append(" FROM Vendors ")
        sbData.Append(" WHERE ven_seq_VendorId = @VendorId")
        cmd1.Parameters.Clear()
        AddTextParameter(cmd1, "@VendorId", VendorId)
        clsDBFunctions.SQLQuery = sbData.ToString
        clsDBFunctions.GetDataSet(dtsVendor, cmd1)


        If dtsVendor.Tables(0).Rows.Count > 0 Then
            ' ven_cur_OnAccount is kept with the opposite sign to what is owed, so it is negated
            ' to get the prior balance: an OnAccount of -15 gives a prior balance of 15. The
            ' closing vendor update reverses the sign the same way.
            dblTPriorBalance = Val(dtsVendor.Tables(0).Rows(0).Item(1))
            dblTPriorBalance = Val(-1 * dblTPriorBalance)
        Else
            Return "Invalid Vendor ID"
        End If

        ' Every booth rental date row and daily rental row below is tagged with this one product
        ' ID.
        strVendorProductId = ClsTransactions.GetProductIdByVendorId(VendorId)

        ' The receipt is inserted first with header fields only. Its charge totals, paid amount
        ' and open flag are filled in by the update near the end, after all booth and item rows
        ' have been written against its ID.
        Try


            sbData.Clear()
            sbData.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_num_UserId, ")
            sbData.Append(" arc_cur_PriorBalance, arc_num_RentalType, arc_txt_PCName, ")

            ' For mode 3 the cheque number argument is stored as the receipt's card reference;
            ' other modes leave that column out.
            If ModeOfPayment.Equals("3") Then
                sbData.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime,arc_txt_VersignRefNo) ")
            Else
                sbData.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime) ")
            End If


            ' UserId goes through CInt, so a non-numeric user ID throws here and ends in the Catch
            ' below. The rental type is fixed at 1.
            sbData.Append(" VALUES (@VendorId, " & CInt(UserId) & ", " & Val(dblTPriorBalance) & ", 1, @PCName,")
            If ModeOfPayment.Equals("3") Then
                sbData.Append("'" & dateToday & "','" & dateToday & "','" & timeNow & "',@ChequeNumber)")
            Else
                sbData.Append("'" & dateToday & "','" & dateToday & "','" & timeNow & "')")
            End If

            cmd1.Parameters.Clear()
            AddTextParameter(cmd1, "@VendorId", VendorId)
            AddTextParameter(cmd1, "@PCName", PCName)
            If ModeOfPayment.Equals("3") Then
                AddTextParameter(cmd1, "@ChequeNumber", ChequeNumber)
            End If

            clsDBFunctions.SQLQuery = sbData.ToString
            cmd1.CommandText = sbData.ToString()
            clsDBFunctions.ExecuteQuery(cmd1)

        Catch ex As Exception
            ' On any failure the method returns a short text naming the failed step instead of a
            ' receipt ID. It first writes a log line to a per-device, per-month file such as
            ' MRA_<device>_MAR under the configured folder. Callers must tell these texts apart
            ' from a numeric receipt ID.
            strAccountReceiptId = "INSERT: ACCOUNT RECEIPTS"
            strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into AccountReceipts unsuccessful. " & "[" & VendorId & ", " & UserId & ", " & PCName & ", " & dateToday & ", " & dateToday & ", " & timeNow & "]",
                             appSettings("LogFile") & strLogFile)
            Return strAccountReceiptId
        End Try
        ' The insert does not hand back the new ID, so the receipt is found again by the date,
        ' time, user and device it was written with. "0" means no match and is reported as a
        ' failed receipt insert.
        strAccountReceiptId = clsGeneral.GetAccountReceiptIDByPcName(dateToday, timeNow, UserId, PCName)
        If String.Equals("0", strAccountReceiptId) Then
            strAccountReceiptId = "INSERT: ACCOUNT RECEIPTS"
            Return strAccountReceiptId
        End If

        strBooth_Number = BoothNumber.Split(",")

        strSeparate = BoothCharge.Split(",")

        Dim strrentbooth As String

        strrentbooth = BookingList.ToString()
        strrentbooth = strrentbooth.Trim()
        ' BookingList holds booth bookings separated by ";", each with fields separated by ":".
        ' Field 0 is the booth number, field 2 the rental date and field 3 the pre-tax amount with
        ' an optional "$"; field 1 is not read. A trailing ";" leaves an empty entry, which the
        ' booth-number check below skips.
        Dim strBookingSplit() As String = strrentbooth.Split(";")
        ' An empty list skips all booth rentals, and the category for the payment row then comes
        ' from the other items instead.
        If (BookingList.ToString().Equals("")) Then
        Else
            For x = 0 To ((strBookingSplit.Length - 1))
                Dim strReq() As String = strBookingSplit(x).Split(":")

                If Not strReq(0).Trim().ToString().Equals("") Then

                    Dim strBooth As String = strReq(0).ToString().Trim()
                    ' An entry with fewer than four fields throws an IndexOutOfRangeException
                    ' here, and this method does not catch it.
                    Dim rentdates As String = strReq(2).ToString().Trim()

                    dblRentalAmt = Convert.ToDouble(strReq(3).ToString().Replace("$", ""))
                    ' The booth lookup answers "type:category"; a value without ":" makes
                    ' BoothCat(1) throw.
                    strBoothTypeBoothCategory = ClsTransactions.GetBoothTypeBoothCategory(strBooth)
                    Dim BoothCat() As String = strBoothTypeBoothCategory.Split(":")
                    strBoothType = BoothCat(0)
                    strCategory = BoothCat(1)


                    ' Booth taxes come back as "True:percent" when taxable. The lookup takes no
                    ' booth, so every booking gets the same rate.
                    strBoothTaxes = ClsTransactions.GetBoothTaxes()
                    Dim strBoothSplit() As String = strBoothTaxes.Split(":")
                    strBoothTaxApplicable = strBoothSplit(0)

                    If strBoothTaxApplicable.Equals("True") Then
                        strBoothTaxPercentage = strBoothSplit(1)

                        ' Tax is the percentage of the pre-tax amount: at 8 percent, a 25.00
                        ' booking carries 2.00 tax.
                        dblSalesTax = (Val(strBoothTaxPercentage) / 100) * Val(dblRentalAmt)
                        dblRentalCharge = Val(dblSalesTax) + Val(dblRentalAmt)

                    Else
                        dblSalesTax = 0
                        dblRentalCharge = Val(dblRentalAmt)
                    End If


                    ' The running totals keep pre-tax amounts and tax apart; both feed the receipt
                    ' update and the vendor balance at the end.
                    dblTotalSubtotal = Val(dblTotalSubtotal) + Val(dblRentalAmt)
                    dblTotalSalesTax = Val(dblTotalSalesTax) + Val(dblSalesTax)


                    ' Each booking gets its own booth rental date row with rental type 1 and
                    ' deletion log 0. The same rental date fills both the start-date and
                    ' rental-date columns.
                    Try

                        sbData.Clear()
                        sbData.Append(" INSERT INTO BoothRentalDates ")
                        sbData.Append(" (brd_num_AccountReceiptId, brd_num_VendorId, ")
                        sbData.Append(" brd_num_Category, brd_num_ProductId, ")
                        sbData.Append(" brd_num_DeletionLog, brd_dtm_RentalStartDate, ")
                        sbData.Append(" brd_txt_BoothType, brd_txt_BoothNumber, ")
                        sbData.Append(" brd_num_RentalType, brd_cur_RentalCharges, brd_dtm_RentalDate) ")
                        sbData.Append(" VALUES (@AccountReceiptId, @VendorId, ")
                        sbData.Append(" @Category, @ProductId, ")
                        sbData.Append(" 0, @RentalDate, ")
                        sbData.Append(" @BoothType, @BoothNumber, ")
                        sbData.Append(" 1, '" & dblRentalAmt & "', @RentalDate) ")

                        cmd1.Parameters.Clear()
                        AddTextParameter(cmd1, "@AccountReceiptId", strAccountReceiptId)
                        AddTextParameter(cmd1, "@VendorId", VendorId)
                        AddTextParameter(cmd1, "@Category", strCategory)
                        AddTextParameter(cmd1, "@ProductId", strVendorProductId)
                        AddTextParameter(cmd1, "@RentalDate", rentdates)
                        AddTextParameter(cmd1, "@BoothType", strBoothType)
                        AddTextParameter(cmd1, "@BoothNumber", strBooth)

                        clsDBFunctions.SQLQuery = sbData.ToString
                        cmd1.CommandText = sbData.ToString()
                        clsDBFunctions.ExecuteQuery(cmd1)

                    Catch ex As Exception
                        strAccountReceiptId = "INSERT: BOOTH RENTAL DATES"
                        strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
                        clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Booth Rental Dates unsuccessful. " & "[" & strAccountReceiptId & ", " & VendorId & ", " & strCategory & ", " & strVendorProductId & ", " & RentalDate & ", " & strBoothType & ", " & strBooth & "," & dblRentalAmt & ", " & rentdates & "]",
                                         appSettings("LogFile") & strLogFile)
                        Return strAccountReceiptId
                    End Try
                    Try

                        sbData.Clear()
                        ' Any hold on this booth for this date that is still open and not deleted
                        ' is marked rented; finding no matching hold is not an error. This update
                        ' shares its Try with the daily rental insert, so a failure in either one
                        ' returns "INSERT: DAILY RENTALS".
                        sbData.Append("update OnHoldSpaces set  ohs_bln_Rented='True' where  ohs_dtm_OnHoldDay=@RentalDate")
                        sbData.Append(" AND ohs_bln_rented='False' AND ohs_bln_Deleted='False' AND ohs_txt_BoothNumber=@BoothNumber")
                        cmd1.Parameters.Clear()
                        AddTextParameter(cmd1, "@RentalDate", rentdates)
                        AddTextParameter(cmd1, "@BoothNumber", strBooth)
                        clsDBFunctions.SQLQuery = sbData.ToString
                        cmd1.CommandText = sbData.ToString()
                        clsDBFunctions.ExecuteQuery(cmd1)

                        ' Unlike the booth rental date row, the daily rental row also stores this
                        ' booking's own sales tax.
                        sbData.Clear()
                        sbData.Append(" INSERT INTO DailyRentals ")
                        sbData.Append(" (drn_txt_BoothType, drn_txt_BoothNumber, drn_num_VendorId, ")
                        sbData.Append(" drn_dtm_RentalDay, drn_num_ProductId, drn_num_AccountReceiptId, ")
                        sbData.Append(" drn_num_DeletionLog, drn_cur_RentalCharges, drn_cur_SalesTax, drn_num_Category) ")
                        sbData.Append(" VALUES (@BoothType, @BoothNumber, @VendorId, ")
                        sbData.Append(" @RentalDate, @ProductId, @AccountReceiptId,")
                        sbData.Append(" 0,'" & dblRentalAmt & "','" & dblSalesTax & "', @Category)")

                        cmd1.Parameters.Clear()
                        AddTextParameter(cmd1, "@BoothType", strBoothType)
                        AddTextParameter(cmd1, "@BoothNumber", strBooth)
                        AddTextParameter(cmd1, "@VendorId", VendorId)
                        AddTextParameter(cmd1, "@RentalDate", rentdates)
                        AddTextParameter(cmd1, "@ProductId", strVendorProductId)
                        AddTextParameter(cmd1, "@AccountReceiptId", strAccountReceiptId)
                        AddTextParameter(cmd1, "@Category", strCategory)

                        clsDBFunctions.SQLQuery = sbData.ToString
                        cmd1.CommandText = sbData.ToString()
                        clsDBFunctions.ExecuteQuery(cmd1)

                    Catch ex As Exception
                        strAccountReceiptId = "INSERT: DAILY RENTALS"
                        strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
                        clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into DailyRentals unsuccessful. " & "[" & strBoothType & ", " & strBooth & ", " & VendorId & ", " & RentalDate & ", " & strVendorProductId & ", " & strAccountReceiptId & ", " & dblRentalAmt & "," & dblTotalSalesTax & ", " & strCategory & "]",
                                         appSettings("LogFile") & strLogFile)
                        Return strAccountReceiptId
                    End Try

                End If
            Next
        End If


        ' Save Other Item Rentals (Prepaid Charges)
        If Not String.IsNullOrEmpty(RentalChargeId) Then
            ' Other-item taxes come back as "applicable:percent". Only the percentage is applied
            ' here; whether an item is taxed is decided per charge ID by GetOtherItemIsTaxable.
            ' CDbl throws if the percentage part is missing or not numeric.
            strOtherRentalTaxPercentage = clsQuickOtherItem.GetOtherItemTaxes()
            strRentalTaxSeperate = strOtherRentalTaxPercentage.Split(":")
            strOTRTaxApplicable = strRentalTaxSeperate(0)
            strOTRTaxPercentage = CDbl(strRentalTaxSeperate(1))

            Dim intBooth_Count As Integer
            ' The charge ID list sets the item count. The cost and quantity lists must have at
            ' least as many entries or the indexing below throws, while the booth list may be
            ' shorter.
            For intBooth_Count = 0 To strItemChargeId.Length - 1
                dblAdvRentalTax = 0
                dblNonTaxableAdvRental = 0
                ' The string cost and quantity are multiplied through VB's implicit conversion, so
                ' "4.50" times "2" gives 9. At a 6 percent rate a taxable item adds 0.54 tax, for
                ' a total of 9.54.
                dblOtherCost = strOtherRentalCost(intBooth_Count) * strOtherRentalQty(intBooth_Count)
                If GetOtherItemIsTaxable(strItemChargeId(intBooth_Count)) Then
                    dblAdvRentalTax = (Val(strOTRTaxPercentage) / 100) * dblOtherCost
                    dblNonTaxableAdvRental = dblOtherCost + dblAdvRentalTax
                Else
                    dblAdvRentalTax = 0
                    dblNonTaxableAdvRental = dblOtherCost
                End If
                ' dblTTotalSub keeps item costs before tax, dblTTotalTax keeps their tax, and
                ' dblTTotal keeps costs with tax. The first goes to the receipt's other charge and
                ' the last into the vendor balance.
                dblTTotalTax = dblTTotalTax + dblAdvRentalTax
                dblTTotalSub = dblTTotalSub + dblOtherCost
                dblTTotal = dblTTotal + dblNonTaxableAdvRental


                Try
                    sbData.Clear()
                    ' Each item's category is read from its charge row. An unknown charge ID stops
                    ' the save and returns "SELECT: OTHER RENTAL CHARGES".
                    sbData.Append(" SELECT orc_num_otheritemcategory ")
                    sbData.Append(" FROM OtherRentalCharges ")
                    sbData.Append(" WHERE orc_seq_otherRentalChargeId = @OtherRentalChargeId")
                    cmd1.Parameters.Clear()
                    AddTextParameter(cmd1, "@OtherRentalChargeId", strItemChargeId(intBooth_Count))
                    clsDBFunctions.SQLQuery = sbData.ToString
                    clsDBFunctions.GetDataSet(dtsVendor, cmd1)

                    If dtsVendor.Tables(0).Rows.Count > 0 Then
                        strCategoryOT = dtsVendor.Tables(0).Rows(0).Item(0).ToString
                    Else
                        strCategoryOT = "No Category Available"
                        strAccountReceiptId = "SELECT: OTHER RENTAL CHARGES"
                        Return strAccountReceiptId
                    End If
                Catch ex As Exception
                    ' Failures of this lookup are not logged; they leave the method as a new
                    ' Exception carrying the same message.
                    Throw New Exception(ex.Message)
                End Try

                Try
                    sbData.Clear()
                    sbData.Append(" INSERT INTO DailyOtherRentals ")
                    sbData.Append(" (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_Rentalday, ")
                    sbData.Append(" dor_num_Quantity, dor_num_AccountRecieptId, dor_cur_UnitPrice, ")
                    sbData.Append(" dor_cur_SalesTax, dor_cur_SecLevelTax, dor_cur_UnitRentalPrice, ")
                    sbData.Append(" dor_txt_Reference, dor_num_Category, dor_txt_BoothNumber) ")
                    ' Items are dated today rather than with a booking date. The same unit price
                    ' fills both the unit price and unit rental price columns, and the
                    ' second-level tax is dblSalesTaxRemoved, which stays 0 throughout this
                    ' method.
                    sbData.Append(" VALUES (@VendorId, @OtherRentalChargeId, '" & dateToday & "',")
                    sbData.Append(" @Quantity, @AccountReceiptId, @UnitPrice, ")
                    sbData.Append(" '" & dblAdvRentalTax & "', '" & dblSalesTaxRemoved & "', @UnitPrice, ")
                    sbData.Append(" @Reference, @Category, @BoothNumber) ")

                    cmd1.Parameters.Clear()
                    AddTextParameter(cmd1, "@VendorId", VendorId)
                    AddTextParameter(cmd1, "@OtherRentalChargeId", strItemChargeId(intBooth_Count))
                    AddTextParameter(cmd1, "@Quantity", strOtherRentalQty(intBooth_Count))
                    AddTextParameter(cmd1, "@AccountReceiptId", strAccountReceiptId)
                    AddTextParameter(cmd1, "@UnitPrice", strOtherRentalCost(intBooth_Count))
                    AddTextParameter(cmd1, "@Reference", Reference)
                    AddTextParameter(cmd1, "@Category", strCategoryOT)
                    ' Item booth numbers are matched by position, and blank or missing positions
                    ' become "None". With three items and "A1,,B2" the items get A1, None and B2,
                    ' and a fourth item would get None.
                    If (intBooth_Count >= 0 And intBooth_Count < strQOR_BoothArr.Length) Then
                        AddTextParameter(cmd1, "@BoothNumber", CStr(IIf(strQOR_BoothArr(intBooth_Count).Trim().ToString().Equals(""), "None", strQOR_BoothArr(intBooth_Count))))
                    Else
                        AddTextParameter(cmd1, "@BoothNumber", "None")
                    End If

                    clsDBFunctions.SQLQuery = sbData.ToString
                    cmd1.CommandText = sbData.ToString()
                    clsDBFunctions.ExecuteQuery(cmd1)

                Catch ex As Exception
                    strAccountReceiptId = "INSERT: DAILY OTHER RENTALS"
                    strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
                    clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " & UserId & ". Insertion into DailyOtherRentals unsuccessful. " & "[" & VendorId & ", " & RentalChargeId & ", " & dateToday & ", " & Quantity & ", " & strAccountReceiptId & ", " & ItemCharge & ", " & dblAdvRentalTax & ", " & dblSalesTaxRemoved & ", " & ItemCharge & ", " & Reference & ", " & strCategoryOT & ", " & BoothNumber & "]",
                                     appSettings("LogFile") & strLogFile)
                    Return strAccountReceiptId
                End Try
            Next
        End If

        ' Save Mode Of Payment
        Try
            ' The reward point cost for the receipt decides whether the payment row also records
            ' earned points.
            Dim RewardPointCost As Decimal = Nothing
            RewardPointCost = clsGeneral.GetBTRewardPointsCost(1, strAccountReceiptId)
            sbData.Clear()
            sbData.Append(" INSERT INTO Payments ")
            sbData.Append(" (pay_cur_AmountPaid, pay_dtm_DatePaid, ")

            ' Both column sets bind @ChequeNumber: mode 3 stores it as the card transaction ID,
            ' and any other mode stores it as the instrument number.
            If Trim(ModeOfPayment) = "3" Then
                sbData.Append(" pay_txt_VerisignTransactionId, pay_num_ModeOfPayment,pay_txt_VerisignTransactionType,")
            Else
                sbData.Append("pay_txt_InstrumentNo, pay_num_ModeOfPayment, pay_txt_VerisignTransactionType,")
            End If

            sbData.Append(" pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category,pay_bln_Balance")
            If RewardPointCost > 0 Then

                sbData.Append(" , Pay_int_EarnedPoints, Pay_int_RewardPointCost)")
            Else
                sbData.Append(" )")
            End If


            ' The paid amount goes through FormatCurrency with digit grouping and parentheses for
            ' negatives, so the stored text is the current culture's currency form of the amount.
            sbData.Append(" VALUES ('" & FormatCurrency(Val(dblTAmountPaid), 2, TriState.UseDefault, TriState.True, TriState.True) & "','" & dateToday & "',")
            sbData.Append(" @ChequeNumber, @ModeOfPayment, @TransactionType,")
            ' With no booth bookings the payment takes the category of the last other item read.
            ' If there were neither bookings nor items, this is an empty string.
            If BookingList.ToString().Equals("") Then
                strCategory = strCategoryOT
            End If
            sbData.Append(" @AccountReceiptId,'" & dateToday & "', @Category,'" & blMP & "'")
            If RewardPointCost > 0 Then
                ' Earned points are the paid amount times the point cost, rounded, and the cost
                ' itself is stored rounded; paying 40 at a cost of 0.5 earns 20. Math.Round rounds
                ' halves to the even neighbour, so 2.5 becomes 2.
                sbData.Append(" , " & CInt(Math.Round(CDbl(dblTAmountPaid) * RewardPointCost)) & ", " & CInt(Math.Round(RewardPointCost)) & ")")
            Else
                sbData.Append(" )")
            End If

            cmd1.Parameters.Clear()
            AddTextParameter(cmd1, "@ChequeNumber", ChequeNumber)
            AddTextParameter(cmd1, "@ModeOfPayment", ModeOfPayment)
            AddTextParameter(cmd1, "@TransactionType", CCTransactionType)
            AddTextParameter(cmd1, "@AccountReceiptId", strAccountReceiptId)
            AddTextParameter(cmd1, "@Category", strCategory)

            clsDBFunctions.SQLQuery = sbData.ToString
            cmd1.CommandText = sbData.ToString()
            clsDBFunctions.ExecuteQuery(cmd1)

        Catch ex As Exception
            strAccountReceiptId = "INSERT: PAYMENTS"
            strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Insertion into Payments unsuccessful. " & "[" & Val(dblTotalSubtotal + dblTotalSalesTax) + Val(dblTTotal) & ", " & dateToday & ", " & ChequeNumber & ", " & ModeOfPayment & ", " & strAccountReceiptId & ", " & dateToday & ", " & strCategory & "]",
                             appSettings("LogFile") & strLogFile)
            Return strAccountReceiptId
        End Try

        Try
            sbData.Clear()
            ' The receipt's totals are filled in now that all rows exist. The rental charge is the
            ' booth subtotal before tax, the other charge is the items before tax, and the sales
            ' tax is both taxes together.
            sbData.Append(" UPDATE AccountReceipts ")
            sbData.Append(" SET arc_num_VendorId = @VendorId,")
            sbData.Append(" arc_txt_VendorName = @VendorName,")
            sbData.Append(" arc_cur_RentalChg = '" & CStr(dblTotalSubtotal) & "',")
            sbData.Append(" arc_cur_OtherChg = '" & dblTTotalSub & "',")
            sbData.Append(" arc_cur_SalesTaxAmount = '" & FormatCurrency(Val(dblTotalSalesTax + dblTTotalTax), 2, TriState.UseDefault, TriState.True, TriState.True) & "',")

            sbData.Append(" arc_cur_Paid = '" & FormatCurrency(Val(dblTAmountPaid), 2, TriState.UseDefault, TriState.True, TriState.True) & "',")

            ' The open flag compares only the booth subtotal with the amount paid: a 35.00
            ' subtotal with 30.00 paid leaves the receipt open. Item charges and tax are not part
            ' of this comparison.
            If Val(dblTotalSubtotal) > Val(dblTAmountPaid) Then
                sbData.Append(" arc_bln_IsOpen = 1 ,")
            Else
                sbData.Append(" arc_bln_IsOpen = 0 ,")
            End If
            sbData.Append(" arc_mem_Notes = '" & VenNote & "'")
            sbData.Append(" WHERE arc_seq_AccountReceiptId = @AccountReceiptId")
            cmd1.Parameters.Clear()
            AddTextParameter(cmd1, "@VendorId", VendorId)
            AddTextParameter(cmd1, "@VendorName", VendorName)
            AddTextParameter(cmd1, "@AccountReceiptId", strAccountReceiptId)
            clsDBFunctions.SQLQuery = sbData.ToString
            cmd1.CommandText = sbData.ToString()
            clsDBFunctions.ExecuteQuery(cmd1)

        Catch ex As Exception
            strAccountReceiptId = "UPDATE: ACCOUNT RECEIPTS"
            strLogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
            clsGeneral.LogEntry("SAVE_QBOR: UserId: " & UserId & ". Updation into Account Receipts unsuccessful. " & "[" & VendorId & ", " & Replace(VendorName, "'", "''") & ", " & dblTotalSubtotal & ", " & dblTTotal & ", " & Val(dblTotalSalesTax + dblTTotalTax) & ", " & Val(dblTotalSubtotal + dblTotalSalesTax) + Val(dblTTotal) & ", " & VenNote & "," & strAccountReceiptId & "]",
                            appSettings("LogFile") & strLogFile)
            Return strAccountReceiptId
        End Try

        Try
            Dim dblOnAccountUpdate As Double = 0.0

            ' The new balance adds the booth charges with tax and the item charges with tax to the
            ' prior balance, subtracts the payment and stores the result negated. For example,
            ' OnAccount -15 (prior 15), bookings of 20.00 with 1.60 tax, items of 5.00 with tax
            ' and 30.00 paid give 11.60 owed, saved as -11.60.
            dblOnAccountUpdate = Val(dblTPriorBalance + dblTotalSubtotal + dblTotalSalesTax + dblTTotal) - dblTAmountPaid

            dblOnAccountUpdate = -1 * dblOnAccountUpdate
            sbData.Clear()
            sbData.Append(" UPDATE Vendors ")
            sbData.Append(" SET ven_cur_OnAccount = " & dblOnAccountUpdate & "")
            sbData.Append(" WHERE ven_seq_VendorId = @VendorId")
            cmd1.Parameters.Clear()
            AddTextParameter(cmd1, "@VendorId", VendorId)
            clsDBFunctions.SQLQuery = sbData.ToString
            cmd1.CommandText = sbData.ToString()
            clsDBFunctions.ExecuteQuery(cmd1)

        Catch ex As Exception
            ' This step returns its error text without writing a log line.
            strAccountReceiptId = "UPDATE: VENDORS"
            Return strAccountReceiptId
        End Try

        'Added to insert the record to the table VerifoneUnsaved, which can be used later to confirm the saving of account receipt and payments.
        If Trim(ModeOfPayment) = "3" Then
            ' For card payments, the first license settings row says whether card payments are
            ' online; with no row they count as online. Only an explicit 0 passes the receipt,
            ' vendor and card reference to clsPayments for later confirmation.
            strSql = "SELECT adr_bln_OnlineCC FROM AndroidLicenseSettings"
            cmd1.Parameters.Clear()
            clsDBFunctions.SQLQuery = strSql
            cmd1.CommandText = strSql
            clsDBFunctions.GetDataSet(dtsResults, cmd1)
            If dtsResults.Tables(0).Rows.Count > 0 Then
                strOnlineCC = dtsResults.Tables(0).Rows(0).Item(0).ToString()
            Else
                strOnlineCC = 1
            End If
            If strOnlineCC = 0 Then
                clsPayments.UpdateVerifoneUnsavedTable(strAccountReceiptId, VendorId, ChequeNumber)
            End If
        End If

        ' On success this is the numeric receipt ID found after the first insert. Every handled
        ' failure returns a step name instead, and the uncaught errors above are thrown.
        Return strAccountReceiptId

    End Function

    ''' <summary>
    ''' A Nothing value is bound as an empty string. AddWithValue infers the SQL type from the .NET
    ''' String, so every parameter goes in as text and the server converts it for numeric or date
    ''' columns.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As String)
        cmd.Parameters.AddWithValue(name, If(value, String.Empty))
    End Sub

End Class
