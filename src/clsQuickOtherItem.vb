Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Web.UI.WebControls

''' <summary>
''' Class for Quick Other Item
''' </summary>
''' <remarks></remarks>
Public Class clsQuickOtherItem

    ' <summary>
    ' Get a list of all other Item RentalChargeIds, Descriptions, Daily Amount, and gettaxstatus
    ' </summary>
    ' <returns>Returns the item list followed by the other item tax percentage</returns>
    ' <remarks>Used on the QuickOtherRentals form </remarks>
    Public Shared Function QOR_ItemsList() As String
        ' Reads every OtherRentalCharges row in description order and packs each into a record
        ' "id: description: 0: daily amount: taxable flag;". It then strips the final ";" and
        ' appends "--" with the system other-item tax percentage. For example, Cart (id 4, daily
        ' 5, taxable) and Umbrella (id 9, daily 3, not taxable) with a taxable 7 percent setting
        ' give "4: Cart: 0: $5.00: 1;9: Umbrella: 0: $3.00: 0--7" under a US currency culture. An
        ' empty table yields "False--0".
        Dim ds As New DataSet
        Dim dbo As New clsDBFunctions
        Dim FinalString As String
        Dim sqlCmd As New SqlCommand
        Dim strSQL As New Text.StringBuilder
        Dim strOtherItemIds As String = String.Empty
        Dim strOtherItemDescription As String = String.Empty
        Dim strOtherItemAmount As String = String.Empty
        Dim strRetString As String = String.Empty
        Dim i As Integer
        Dim strArDataNew() As String
        Dim strOtherItemTaxes As String = String.Empty
        Dim strOtherItemTax() As String
        Dim blnIsAmtTaxed As Boolean
        Dim dblOtherTaxPercentage As Double
        Dim strOtherItemTaxable As String = String.Empty
        ' This is never reassigned below, so the third field of every record is "0"; the per-row
        ' taxable flag travels in the last field instead.
        Dim strIsOtherItemTaxable As String = "0" 'defaults to not taxable (False)
        Try

            strSQL.Clear()
            strSQL.Append(" SELECT orc_seq_otherRentalChargeId, orc_txt_Description, ")
            strSQL.Append(" orc_cur_DailyCharge, orc_cur_WeeklyCharge, orc_cur_MonthlyCharge, ")
            strSQL.Append(" orc_cur_CombinedWeeklyCharge, orc_cur_CombinedMonthlyCharge, ")
            strSQL.Append(" orc_num_OtherItemCategory,orc_bln_SalesTaxable ")
            strSQL.Append(" FROM OtherRentalCharges ")
            strSQL.Append(" ORDER BY orc_txt_Description ")

            dbo.SQLQuery = strSQL.ToString
            sqlCmd.CommandText = strSQL.ToString
            dbo.GetDataSet(ds, sqlCmd)

            ' Only a non-empty table reaches the tax lookup. With no rows, the percentage keeps
            ' its default of 0.
            If (ds.Tables(0).Rows.Count > 0) Then

                For i = 0 To ds.Tables(0).Rows.Count - 1

                    strOtherItemIds = ds.Tables(0).Rows(i).Item(0).ToString
                    strOtherItemDescription = ds.Tables(0).Rows(i).Item(1).ToString

                    ' Only the daily charge column is read; the weekly, monthly and combined
                    ' columns are selected but unused. TriState.True for the parentheses argument
                    ' makes a negative charge appear as "($5.00)", the form QOR_ItemSave later
                    ' turns back into a minus sign.
                    strOtherItemAmount = FormatCurrency(ds.Tables(0).Rows(i).Item(2).ToString(), 2, TriState.True, TriState.True, TriState.True)

                    ' Boolean columns render as "True" or "False" through ToString, so a null
                    ' column (empty text) is reported as 0, not taxable.
                    strOtherItemTaxable = IIf(ds.Tables(0).Rows(i).Item(8).ToString = "True", 1, 0)

                    ' The accumulated string is the first element, so each pass appends one
                    ' record; the only separators are the literal ": " and ";" pieces.
                    strArDataNew = {strRetString, strOtherItemIds, ": ", strOtherItemDescription, ": ", strIsOtherItemTaxable, ": ", strOtherItemAmount, ": ", strOtherItemTaxable, ";"}

                    'this is corresponding to my new combinedArray
                    strRetString = String.Concat(strArDataNew)

                Next i


                'Compile all of the Other Item Taxes
                strOtherItemTaxes = GetOtherItemTaxes()

                ' GetOtherItemTaxes returns text such as "True: 7.5", which splits into "True" and
                ' " 7.5"; the implicit string conversions below tolerate the leading space. If
                ' Sysparms has no row, the empty string cannot convert to Boolean, and that
                ' exception is rethrown by the Catch as a plain Exception carrying only its
                ' message.
                strOtherItemTax = strOtherItemTaxes.Split(":")
                blnIsAmtTaxed = strOtherItemTax(0)

                If blnIsAmtTaxed = True Then
                    ' The stored percentage is used only when the system flag is True; otherwise
                    ' the caller is sent 0 even if a value is stored.
                    dblOtherTaxPercentage = strOtherItemTax(1)
                Else
                    dblOtherTaxPercentage = 0
                End If

            Else
                strRetString = "False"
            End If

        Catch ex As Exception
            'it is not necessary to log routine SQL statements
            Throw (New Exception(ex.Message))
        End Try

        ' Dropping the trailing ";" leaves no empty final record when the caller splits the list
        ' on ";". The "False" result has no ";" and passes through unchanged.
        If strRetString.EndsWith(";") Then strRetString = strRetString.Substring(0, strRetString.Length - 1)

        ' The Double is concatenated using the current culture's number format, so 7.5 may appear
        ' as "7,5" under a comma-decimal culture.
        FinalString = strRetString & "--" & dblOtherTaxPercentage

        Return FinalString

    End Function

    ''' <summary>
    ''' Runs the same query and builds the same "records--percentage" string as QOR_ItemsList, also
    ''' pricing each item by its daily charge column only.
    ''' </summary>
    Public Shared Function QOR_ItemsList_Daily() As String
        Dim ds As New DataSet
        Dim dbo As New clsDBFunctions
        Dim sqlCmd As New SqlCommand
        Dim FinalString As String
        Dim strSQL As New Text.StringBuilder
        Dim strOtherItemIds As String = String.Empty
        Dim strOtherItemDescription As String = String.Empty
        Dim strOtherItemAmount As String = String.Empty
        Dim strRetString As String = String.Empty
        Dim i As Integer
        Dim strArDataNew() As String
        Dim strOtherItemTaxes As String = String.Empty
        Dim strOtherItemTax() As String
        Dim blnIsAmtTaxed As Boolean
        Dim dblOtherTaxPercentage As Double
        Dim strOtherItemTaxable As String = String.Empty
        Dim strIsOtherItemTaxable As String = "0" 'defaults to not taxable (False)
        Try

            strSQL.Clear()
            strSQL.Append(" SELECT orc_seq_otherRentalChargeId, orc_txt_Description, ")
            strSQL.Append(" orc_cur_DailyCharge, orc_cur_WeeklyCharge, orc_cur_MonthlyCharge, ")
            strSQL.Append(" orc_cur_CombinedWeeklyCharge, orc_cur_CombinedMonthlyCharge, ")
            strSQL.Append(" orc_num_OtherItemCategory,orc_bln_SalesTaxable ")
            strSQL.Append(" FROM OtherRentalCharges ")
            strSQL.Append(" ORDER BY orc_txt_Description ")

            dbo.SQLQuery = strSQL.ToString
            sqlCmd.CommandText = strSQL.ToString
            dbo.GetDataSet(ds, sqlCmd)

            If (ds.Tables(0).Rows.Count > 0) Then

                For i = 0 To ds.Tables(0).Rows.Count - 1

                    strOtherItemIds = ds.Tables(0).Rows(i).Item(0).ToString
                    strOtherItemDescription = ds.Tables(0).Rows(i).Item(1).ToString

                    strOtherItemAmount = FormatCurrency(ds.Tables(0).Rows(i).Item(2).ToString(), 2, TriState.True, TriState.True, TriState.True)

                    strOtherItemTaxable = IIf(ds.Tables(0).Rows(i).Item(8).ToString = "True", 1, 0)

                    strArDataNew = {strRetString, strOtherItemIds, ": ", strOtherItemDescription, ": ", strIsOtherItemTaxable, ": ", strOtherItemAmount, ": ", strOtherItemTaxable, ";"}

                    'this is corresponding to my new combinedArray
                    strRetString = String.Concat(strArDataNew)

                Next i


                'Compile all of the Other Item Taxes
                strOtherItemTaxes = GetOtherItemTaxes()

                strOtherItemTax = strOtherItemTaxes.Split(":")
                blnIsAmtTaxed = strOtherItemTax(0)

                If blnIsAmtTaxed = True Then
                    dblOtherTaxPercentage = strOtherItemTax(1)
                Else
                    dblOtherTaxPercentage = 0
                End If

            Else
                strRetString = "False"
            End If

        Catch ex As Exception
            'it is not necessary to log routine SQL statements
            Throw (New Exception(ex.Message))
        End Try

        If strRetString.EndsWith(";") Then strRetString = strRetString.Substring(0, strRetString.Length - 1)

        FinalString = strRetString & "--" & dblOtherTaxPercentage

        Return FinalString

    End Function
    ' <summary>
    ' Returns all other item taxes
    ' </summary>
    ' <returns>String containing the tax boolean and the tax percentage</returns>
    ' <remarks>Can be used for Item Taxes</remarks>
    Public Shared Function GetOtherItemTaxes() As String

        ' Reads the first Sysparms row and returns its other-rental taxable flag and percentage as
        ' "flag: percentage", for example "True: 7.5". With no row the result is an empty string,
        ' which both list methods and QOR_ItemSave still split on ":" and convert.
        Dim ds As New DataSet
        Dim dbo As New clsDBFunctions
        Dim sqlCmd As New SqlCommand
        Dim strSQL As New Text.StringBuilder
        Dim strItemTaxes As String = String.Empty

        Try

            strSQL.Clear()
            strSQL.Append(" SELECT spm_bln_OtherRentalTaxable, spm_num_OtherRentalTaxPercentage")
            strSQL.Append(" FROM Sysparms ")


            dbo.SQLQuery = strSQL.ToString
            sqlCmd.CommandText = strSQL.ToString
            dbo.GetDataSet(ds, sqlCmd)

            If (ds.Tables(0).Rows.Count > 0) Then
                ' Callers split on ":", so the space after it stays at the start of the percentage
                ' part.
                strItemTaxes = ds.Tables(0).Rows(0)(0).ToString + ": " + ds.Tables(0).Rows(0)(1).ToString
            End If

        Catch ex As Exception
            'it is not necessary to log routine SQL statements
            Throw (New Exception(ex.Message))
        End Try
        Return strItemTaxes

    End Function

    ''' <summary>
    ''' Records a multi-item sale in five steps: insert an AccountReceipts header, look its id up
    ''' again, insert one DailyOtherRentals row per item, update the header with totals and close
    ''' it, then insert a Payments row. RentalChargeId, Quantity and ItemCharge are comma-separated
    ''' lists matched by position. On success it returns "receiptId:subtotal:tax:total". A failing
    ''' step instead returns a fixed marker text and stops; this method issues no delete or rollback
    ''' for rows written by earlier steps.
    ''' </summary>
    Public Shared Function QOR_ItemSave(ByVal UserId As String, ByVal VendorName As String, ByVal PCname As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPay As String, ByVal ChequeNumber As String, ByVal Reference As String) As String
        Dim appSettings As NameValueCollection = ConfigurationManager.AppSettings
        Dim ds As New DataSet
        Dim strArData() As String
        Dim strBoothNumber As String = "None"
        Dim dblRate As Double = 0
        Dim strNote As String = "Payment made from mobile device"
        Dim strMOP As String = ModeOfPay
        Dim strFileName As String = String.Empty
        ' The three lists are indexed together with the same i, so Quantity and ItemCharge need at
        ' least as many entries as RentalChargeId. A shorter list throws in the item loop, outside
        ' any Try.
        Dim RentalChargeIDs() As String = RentalChargeId.Split(",")
        Dim ItemCharges() As String = ItemCharge.Split(",")
        Dim Quantitys() As String = Quantity.Split(",")
        Dim i As Integer

        ' Undoes the parentheses form of negative currency: "(5.00)" loses its first and last
        ' characters to become "5.00", then becomes "-5.00". A value without "(" is left as sent.
        For i = 0 To ItemCharges.Length - 1
            If ItemCharges(i).Contains("(") Then
                ItemCharges(i) = ItemCharges(i).Substring(1, ItemCharges(i).Length - 2)
                ItemCharges(i) = "-" + ItemCharges(i)
            End If
        Next

        Dim strReceiptId As String = String.Empty

        Dim dblRentalCharged As Double = 0
        Dim strOurVacationClubId As String = String.Empty
        Dim strCategoryId As String = String.Empty
        Dim dblIndividualItemChg As Double = 0
        Dim dblSTotalOtherItemCharge As Double = 0 'includes Taxes
        Dim strTotalCharge As String
        Dim strOtherItemTaxes As String = String.Empty
        Dim strOtherItemTax() As String
        Dim strBTScheme As String = String.Empty

        Dim strChequeNumber As String = ChequeNumber

        Dim strOtherItemIsTaxable As String = String.Empty
        Dim dblOtherTaxPercentage As Double = 0
        Dim dblORCSTaxAmount As Double
        Dim dblTotalOtherItemTaxAmount As Double = 0
        Dim dblTotalOICharge As Double = 0
        Dim dblOtherItemTaxAmount As Double

        Dim strBusinessId As String = clsGeneral.FetchMarketID()
        Dim dtDateTime As DateTime = DateTime.Now
        Dim dtDate As Date = Date.Today
        Dim dtTime As DateTime = TimeOfDay
        Dim bln_Vouchered As Boolean

        ' Business id 8 replaces the default note that is written to the receipt header.
        If (strBusinessId.Equals("8")) Then
            strNote = "Payment made from MobilRental"
        End If

        ' The listed ids take the current time converted into a named zone, while any other id
        ' keeps the server's TimeOfDay. The same dtTime value is written by the header insert and
        ' matched by the lookup, so both must use this one variable.
        If (strBusinessId.Equals("90")) Then
            dtTime = TimeZoneInfo.ConvertTime(Now(), clsGeneral.FindTimeZone("Pacific Standard Time"))
        ElseIf (strBusinessId.Equals("5") Or strBusinessId.Equals("6") Or strBusinessId.Equals("16") Or strBusinessId.Equals("18")) Then
            dtTime = TimeZoneInfo.ConvertTime(Now(), clsGeneral.FindTimeZone("Eastern Standard Time"))
        ElseIf (strBusinessId.Equals("10") Or strBusinessId.Equals("17")) Then
            dtTime = TimeZoneInfo.ConvertTime(Now(), clsGeneral.FindTimeZone("Central Standard Time"))
        End If

        bln_Vouchered = False
        ' Mode "3", after trimming, marks a voucher payment; this flag is later written to
        ' pay_bln_Balance.
        If ModeOfPay.Trim.ToString.Equals("3") Then
            bln_Vouchered = True
        Else
            bln_Vouchered = False
        End If
        Dim dbo As New clsDBFunctions
        Dim sqlCmd As New SqlCommand
        Dim strQuery As New Text.StringBuilder

        strOurVacationClubId = clsGeneral.QuickDailyVendorId()
        strBTScheme = ClsTransactions.GetDefaultSettings()

        ' Unlike in the list methods, this lookup sits outside any Try. A missing Sysparms row
        ' leaves one element after Split, so reading element 1 throws to the caller. The flag
        ' stays as text and is compared to "True" in the item loop.
        strOtherItemTaxes = GetOtherItemTaxes()
        strOtherItemTax = strOtherItemTaxes.Split(":")
        strOtherItemIsTaxable = strOtherItemTax(0)
        dblOtherTaxPercentage = strOtherItemTax(1)

        ' Only the first colon-separated part of the default settings is kept, and it appears only
        ' in the failure log of the header insert.
        strArData = strBTScheme.Split(":")
        strBTScheme = strArData(0)

        ' Keeps the last 25 characters, so a 30-character name loses its first 5. The shortened
        ' name is what gets stored, matched in the lookup and used in log file names.
        If PCname.Length > 25 Then
            PCname = Right(PCname, 25)
        End If

        Try
            strQuery.Clear()
            strQuery.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_num_UserId, ")
            strQuery.Append(" arc_cur_PriorBalance, arc_num_RentalType, arc_txt_PCName, ")
            strQuery.Append(" arc_dtm_BillDate, arc_dtm_SystemDate, arc_dtm_SystemTime) ")
            ' The rental type is written as the quoted literal 6. CInt(UserId) throws for
            ' non-numeric input, which the Catch below turns into the "INSERT: ACCOUNT RECEIPTS"
            ' result.
            strQuery.Append(" VALUES (" & strOurVacationClubId & ", " & CInt(UserId) & ", 0, '" & 6 & "', '" & Replace(PCname, "'", "''") & "', ")
            strQuery.Append("'" & dtDate & "','" & dtDate & "','" & dtTime & "')")

            dbo.SQLQuery = strQuery.ToString
            sqlCmd.CommandText = strQuery.ToString
            dbo.ExecuteQuery(sqlCmd)

        Catch ex As Exception


            ' The returned marker tells the caller which step failed. The log goes under the
            ' LogFile setting, in a per-device, per-month file whose name ends with the PC name
            ' and the upper-case month abbreviation, for example "_TAB01_MAR".
            strReceiptId = "INSERT: ACCOUNT RECEIPTS"

            strFileName = "MobilRental Log\MRA_" + PCname + "_" + Format(Now(), "MMM").ToUpper
            clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " + UserId + ". Insertion into AccountReceipts unsuccessful. [" + strOurVacationClubId + ", " + UserId + ", 0," + strBTScheme + ", " + PCname + ", " + CStr(dtDate) + ", " + CStr(dtDate) + ", " + CStr(dtTime) + "]", appSettings("LogFile") + strFileName)

            Return strReceiptId
        End Try

        Try

            ' The insert returns no id, so the new header is found by its system date, system time
            ' and PC name. If several rows share those values, the first row returned is taken.
            strQuery.Clear()
            strQuery.Append(" SELECT arc_seq_AccountReceiptId ")
            strQuery.Append(" FROM AccountReceipts ")
            strQuery.Append(" WHERE arc_dtm_SystemDate = ")
            strQuery.Append(" CONVERT(VarChar,'" & dtDate & "', 121) ")
            strQuery.Append(" AND arc_dtm_SystemTime = ")
            strQuery.Append(" CONVERT(VarChar,'" & dtTime & "', 121) ")
            strQuery.Append(" AND arc_txt_PCName = '" & Replace(PCname, "'", "''") & "' ")

            dbo.SQLQuery = strQuery.ToString
            dbo.GetDataSet(ds, sqlCmd)

            If (ds.Tables(0).Rows.Count > 0) Then
                strReceiptId = ds.Tables(0).Rows(0).Item(0).ToString()
            Else
                ' This text then flows into the item inserts and the header update in place of an
                ' id.
                strReceiptId = "No Receipt Id Available"
            End If

        Catch ex As Exception

            strReceiptId = "No Receipt Id Available"
            Return strReceiptId
        End Try

        ' For each item, charge = unit price × quantity, and tax is added only when the system
        ' flag is "True" and the item itself is taxable. For example, unit 10, quantity 3 and 7
        ' percent give a charge of 30, tax of 2.1 and a line total of 32.1. Three running totals
        ' follow: pre-tax charges, tax, and charges plus tax.
        For i = 0 To RentalChargeIDs.Length - 1

            dblOtherItemTaxAmount = 0
            dblORCSTaxAmount = 0
            dblIndividualItemChg = CDbl(ItemCharges(i)) * CDbl(Quantitys(i))
            If strOtherItemIsTaxable.Equals("True") Then
                ' The id text is converted to the Long parameter here, so a non-numeric id throws;
                ' the call makes one database query per item.
                If GetOtherItemIsTaxable(RentalChargeIDs(i)) Then
                    ' Val receives a Double, so the stored percentage is used as is; dividing by
                    ' 100 turns 7.5 into 0.075 of the line charge.
                    dblOtherItemTaxAmount = CDbl(Val(dblOtherTaxPercentage) / 100 * dblIndividualItemChg)
                    dblORCSTaxAmount = CDbl(dblIndividualItemChg + dblOtherItemTaxAmount)
                Else
                    dblOtherItemTaxAmount = 0
                    dblORCSTaxAmount = dblIndividualItemChg
                End If
            Else
                dblOtherItemTaxAmount = 0
                dblORCSTaxAmount = dblIndividualItemChg
            End If
            dblTotalOtherItemTaxAmount = CDbl(dblTotalOtherItemTaxAmount + dblOtherItemTaxAmount)
            dblTotalOICharge = CDbl(dblTotalOICharge + dblIndividualItemChg)
            dblSTotalOtherItemCharge = CDbl(dblSTotalOtherItemCharge + dblORCSTaxAmount)

            Try
                strQuery.Clear()

                ' Looks up the item's category. The value left after the last pass is also used by
                ' the Payments insert, so the payment takes the final item's category.
                strQuery.Append(" SELECT orc_num_otheritemcategory ")
                strQuery.Append(" FROM OtherRentalCharges ")
                strQuery.Append(" WHERE orc_seq_otherRentalChargeId = '" & Replace(RentalChargeIDs(i), "'", "''") & "'")

                dbo.SQLQuery = strQuery.ToString
                dbo.GetDataSet(ds, sqlCmd)

                If (ds.Tables(0).Rows.Count > 0) Then
                    strCategoryId = ds.Tables(0).Rows(0).Item(0).ToString()
                Else
                    strCategoryId = "No Category Available"
                End If

            Catch ex As Exception

                ' On a query failure, the method's result is the category marker text itself
                ' rather than a receipt marker, and rows already inserted stay.
                strCategoryId = "No Category Available"
                Return strCategoryId
            End Try

            Try

                strQuery.Clear()

                ' Writes one row per item. Both price columns receive the unit price text after
                ' the parentheses conversion, the sales tax column gets that line's tax amount,
                ' the second-level tax is always 0 and the booth is "None".
                strQuery.Append(" INSERT INTO DailyOtherRentals ")
                strQuery.Append(" (dor_num_VendorId, dor_num_OtherRentalChargeId, dor_dtm_Rentalday, ")
                strQuery.Append(" dor_num_Quantity, dor_num_AccountRecieptId, dor_cur_UnitPrice, ")
                strQuery.Append(" dor_cur_SalesTax, dor_cur_SecLevelTax, dor_cur_UnitRentalPrice, ")
                strQuery.Append(" dor_txt_Reference, dor_num_Category, dor_txt_BoothNumber) ")
                strQuery.Append(" VALUES ('" & strOurVacationClubId & "','" & Replace(RentalChargeIDs(i), "'", "''") & "', '" & dtDate & "',")
                strQuery.Append(" '" & Replace(Quantitys(i), "'", "''") & "', '" & strReceiptId & "', '" & Replace(ItemCharges(i), "'", "''") & "', ")
                strQuery.Append(" '" & dblOtherItemTaxAmount & "', '" & dblRate & "', '" & Replace(ItemCharges(i), "'", "''") & "', ")
                strQuery.Append(" '" & Replace(Reference, "'", "''") & "', '" & strCategoryId & "', '" & strBoothNumber & "') ")

                dbo.SQLQuery = strQuery.ToString
                sqlCmd.CommandText = strQuery.ToString
                dbo.ExecuteQuery(sqlCmd)

            Catch ex As Exception

                strReceiptId = "INSERT: DAILY OTHER RENTALS"

                strFileName = "MobilRental Log\MRA_" + PCname + "_" + Format(Now(), "MMM").ToUpper
                ' The log records the raw comma-separated lists rather than the single failing
                ' item, and the receipt id it shows has already been replaced by the marker text.
                clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " + UserId + ". Insertion into DailyOtherRentals unsuccessful. [" + strOurVacationClubId + ", " + RentalChargeId + ", " + CStr(dtDate) + ", " + Quantity + ", " + strReceiptId + ", " + ItemCharge + ", " + CStr(dblOtherItemTaxAmount) + ", " + CStr(dblRate) + ", " + ItemCharge + ", " + CStr(Reference) + ", " + CStr(strCategoryId) + ", " + strBoothNumber + "]", appSettings("LogFile") + strFileName)

                Return strReceiptId
            End Try

        Next

        Try

            strQuery.Clear()

            ' Writes the totals gathered in the loop and closes the receipt. Other charges are
            ' pre-tax, paid includes tax, and the rental charge is always 0. Here FormatCurrency
            ' passes TriState.False for parentheses, so a negative total is written with a minus
            ' sign rather than in parentheses.
            strQuery.Append(" UPDATE AccountReceipts ")
            strQuery.Append(" SET arc_num_VendorId = " & strOurVacationClubId & ",")
            strQuery.Append(" arc_txt_VendorName = '" & Replace(VendorName, "'", "''") & "',")
            strQuery.Append(" arc_cur_RentalChg = '" + CStr(dblRentalCharged) + "',")
            strQuery.Append(" arc_cur_OtherChg = '" + CStr(dblTotalOICharge) + "',")
            strQuery.Append(" arc_cur_Paid = '" + FormatCurrency(dblSTotalOtherItemCharge, 2, TriState.UseDefault, TriState.False, TriState.True) + "',")
            strQuery.Append(" arc_cur_SalesTaxAmount = '" + FormatCurrency(dblTotalOtherItemTaxAmount, 2, TriState.UseDefault, TriState.False, TriState.True) + "',")
            strQuery.Append(" arc_bln_IsOpen = 0 ,")
            strQuery.Append(" arc_mem_Notes = '" & strNote & "' ")
            strQuery.Append(" WHERE arc_seq_AccountReceiptId = " & strReceiptId & " ")

            dbo.SQLQuery = strQuery.ToString
            sqlCmd.CommandText = strQuery.ToString
            dbo.ExecuteQuery(sqlCmd)


        Catch ex As Exception

            strFileName = "MobilRental Log\MRA_" + PCname + "_" + Format(Now(), "MMM").ToUpper
            ' The entry is logged before strReceiptId is replaced, so it still shows the real
            ' receipt id.
            clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " + UserId + ". Updation of AccountReceipts unsuccessful. [" + strOurVacationClubId + ", " + VendorName + ", " + CStr(dblRentalCharged) + ", " + CStr(dblTotalOICharge) + ", " + CStr(dblSTotalOtherItemCharge) + ", " + CStr(strNote) + ", " & strReceiptId & "]", appSettings("LogFile") + strFileName)
            strReceiptId = "UPDATE: ACCOUNT RECEIPTS"

            Return strReceiptId
        End Try

        Try
            ' A positive result from GetBTRewardPointsCost adds two columns: earned points =
            ' round(total with tax × Points) and cost = round(Points). For example, a 32.10 total
            ' with Points 2 gives 64.2, stored as 64, and a cost of 2. Math.Round rounds halves to
            ' even, so 2.5 becomes 2.
            Dim Points As Decimal = 0
            Points = clsGeneral.GetBTRewardPointsCost(1, strReceiptId)
            strQuery.Clear()

            strQuery.Append(" INSERT INTO Payments ")
            strQuery.Append(" (pay_cur_AmountPaid, pay_dtm_DatePaid, ")
            strQuery.Append(" pay_txt_InstrumentNo, pay_num_ModeOfPayment, ")
            strQuery.Append(" pay_num_AccountReceiptId, pay_dtm_systemdate, pay_num_Category,pay_bln_Balance")
            ' This branch and the matching one after the VALUES clause test the same condition,
            ' keeping the column and value counts equal.
            If (Points > 0) Then
                strQuery.Append(" , Pay_int_EarnedPoints, Pay_int_RewardPointCost)")
            Else
                strQuery.Append(" )")
            End If

            strQuery.Append(" VALUES ('" & FormatCurrency(Val(dblSTotalOtherItemCharge), 2, TriState.UseDefault, TriState.False, TriState.True) & "','" & dtDate & "',")
            ' CInt(strMOP) throws for a non-numeric mode of payment, which ends in the "INSERT:
            ' PAYMENTS" result.
            strQuery.Append(" '" & Replace(strChequeNumber, "'", "''") & "'," & CInt(strMOP) & ",")
            ' The Boolean concatenates as "True" or "False" inside quotes. strCategoryId is
            ' unquoted, so the statement only works when it holds a number.
            strQuery.Append(" '" & strReceiptId & "','" & dtDate & "', " & strCategoryId & ",'" & bln_Vouchered & "'")

            If (Points > 0) Then
                strQuery.Append(" ," & CInt(Math.Round(CDbl(dblSTotalOtherItemCharge) * Points)) & ", " & CInt(Math.Round(Points)) & " )")
            Else
                strQuery.Append(" )")
            End If

            dbo.SQLQuery = strQuery.ToString
            sqlCmd.CommandText = strQuery.ToString
            dbo.ExecuteQuery(sqlCmd)

        Catch ex As Exception

            strReceiptId = "INSERT: PAYMENTS"
            strFileName = "MobilRental Log\MRA_" + PCname + "_" + Format(Now(), "MMM").ToUpper

            clsGeneral.LogEntry("QOR_ITEMSAVE: UserId: " + UserId + ". Insertion into Payments unsuccessful. [" + CStr(dblSTotalOtherItemCharge) + ", " + CStr(dtDate) + ", " + CStr(strChequeNumber) + ", " + CStr(strMOP) + ", " + strReceiptId + ", " + CStr(dtDate) + ", " + CStr(strCategoryId) + "]", appSettings("LogFile") + strFileName)

            Return strReceiptId
        End Try
        ' A successful result looks like "512:$30.00:$2.10:$32.10": receipt id, pre-tax charges,
        ' tax and total, each amount using parentheses for negatives. The step markers that
        ' contain a colon split into two parts on ":", while the success result splits into four.
        strTotalCharge = strReceiptId + ":" + FormatCurrency(dblTotalOICharge.ToString, 2, TriState.True, TriState.True, TriState.True) + ":" + FormatCurrency(dblTotalOtherItemTaxAmount.ToString, 2, TriState.True, TriState.True, TriState.True) + ":" + FormatCurrency(dblSTotalOtherItemCharge.ToString, 2, TriState.True, TriState.True, TriState.True)
        Return strTotalCharge
    End Function

    ' <summary>
    ' Returns whether a specific other item is taxable
    ' </summary>
    ' <returns>Boolean: True if taxable, False if not</returns>
    ' <remarks>Called by QOR_ItemSave to decide whether to add tax to Other item </remarks>
    Public Shared Function GetOtherItemIsTaxable(ByVal ItemID As Long) As Boolean
        ' Returns the orc_bln_SalesTaxable flag for one item; with no matching row the result
        ' stays False. A null column gives empty text that CBool cannot convert, and that error is
        ' rethrown as a plain Exception with only its message. QOR_ItemSave calls this once per
        ' item when the system tax flag is "True".
        Dim ds As New DataSet
        Dim dbo As New clsDBFunctions
        Dim sqlcmd As New SqlCommand
        Dim strSQL As New Text.StringBuilder
        Dim blnIsOtherItemTaxable As Boolean = False

        Try

            strSQL.Clear()
            strSQL.Append(" SELECT orc_bln_SalesTaxable")
            strSQL.Append(" FROM OtherRentalCharges ")
            strSQL.Append(" WHERE orc_seq_otherRentalChargeId=" & ItemID & "")


            dbo.SQLQuery = strSQL.ToString
            sqlcmd.CommandText = strSQL.ToString
            dbo.GetDataSet(ds, sqlcmd)

            If (ds.Tables(0).Rows.Count > 0) Then
                blnIsOtherItemTaxable = CBool(ds.Tables(0).Rows(0).Item(0).ToString)
            End If

        Catch ex As Exception
            'it is not necessary to log routine SQL statements
            Throw (New Exception(ex.Message))
        End Try

        Return blnIsOtherItemTaxable

    End Function


End Class
