Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports System.Web
Imports System.Text
Imports System.Data
Imports System.Configuration
Imports System.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' Shared helpers for a booth rental database. Two read methods flatten the rows of a stored
''' procedure into one delimited string. Two write methods mark a booth absent or remove a booking,
''' using a fixed sequence of SQL statements run one at a time through clsDBFunctions. This code
''' opens no transaction around those statements, so when a later step fails, nothing here undoes
''' the earlier ones.
''' </summary>
Public Class clsBoothStatus

    ''' <summary>
    ''' Read once, when the class is first used, from the connectionStrings entry named
    ''' "ConnectionString". If that entry is missing, the type initializer fails and no member of
    ''' this class can be used.
    ''' </summary>
    Public Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
    Public Shared connection As SqlConnection = New SqlConnection(_connStr)

    ''' <summary>
    ''' Runs MRA_BoothStatus for one date and layout part and returns one record per result row.
    ''' Each record is "RentalType : BoothId : Vendor : Price : BoothType" followed by ";", so
    ''' callers split first on ";" and then on " : ". Columns are read by position 0 to 4, so the
    ''' procedure's column order is part of this contract. An empty result set gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function Booth_Status(ByVal RentalDate As String, ByVal PartId As String) As String
        Dim cmd As SqlCommand = New SqlCommand()
        Dim ds = New DataSet()
        Dim mySqlDataAdapter = New SqlDataAdapter()
        Dim BoothStatus As String = String.Empty
        Dim BoothId, RentalTypeid, VendorName, BoothType, Price As String
        BoothId = String.Empty
        RentalTypeid = String.Empty
        VendorName = String.Empty
        BoothType = String.Empty
        Price = String.Empty

        ' Each call gets its own local connection, which shadows the shared field. Open runs
        ' before the Try, so a failed open propagates as-is and the Finally that would close it is
        ' never entered.
        Dim connection As SqlConnection = New SqlConnection(_connStr)
        connection.Open()
        cmd.Connection = connection
        Try
            cmd.CommandText = "MRA_BoothStatus"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 150
            ' Both values are bound as strings, so the procedure receives text; any conversion to
            ' a date happens on the server.
            cmd.Parameters.AddWithValue("@SearchByDate", RentalDate)
            cmd.Parameters.AddWithValue("@LayoutPart", PartId)
            mySqlDataAdapter.SelectCommand = cmd
            mySqlDataAdapter.Fill(ds)
            cmd.Parameters.Clear()
            ' Tables(0) needs the procedure to return at least one result set; if it returns none,
            ' this lookup throws and the Catch below rethrows it.
            If ds.Tables(0).Rows.Count > 0 Then
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    BoothId = ds.Tables(0).Rows(i).Item(0).ToString()
                    RentalTypeid = ds.Tables(0).Rows(i).Item(1).ToString()
                    ' A NULL or empty rental type is reported as "A", since DBNull.ToString gives
                    ' an empty string. Every "A" row is priced at zero below, whatever column 4
                    ' holds.
                    If String.IsNullOrEmpty(ds.Tables(0).Rows(i).Item(1).ToString()) Then
                        RentalTypeid = "A"
                    Else
                        RentalTypeid = ds.Tables(0).Rows(i).Item(1).ToString()
                    End If
                    VendorName = ds.Tables(0).Rows(i).Item(2).ToString()
                    ' Booth type text may contain ";", which is the record terminator in the
                    ' output, so each one becomes ",". For example, "Table;Tent" becomes
                    ' "Table,Tent" and the caller's split still sees one record.
                    BoothType = Replace(ds.Tables(0).Rows(i).Item(3).ToString(), ";", ",")
                    If RentalTypeid = "A" Then
                        ' FormatCurrency uses two decimals, a leading zero, parentheses for
                        ' negatives and digit grouping. Under a US culture, 0 gives "$0.00" and
                        ' 1250.5 gives "$1,250.50".
                        Price = FormatCurrency(0, 2, TriState.True, TriState.True, TriState.True)
                    Else
                        Price = FormatCurrency(ds.Tables(0).Rows(i).Item(4), 2, TriState.True, TriState.True, TriState.True)
                    End If
                    ' Appends one record per row. A row ("B12", NULL, "Smith", "Table;Tent", 40)
                    ' yields "A : B12 : Smith : $0.00 : Table,Tent;". A following row ("C3", "2",
                    ' "Lee", "Food", 125.5) then appends "2 : C3 : Lee : $125.50 : Food;" under a
                    ' US culture.
                    BoothStatus = BoothStatus & RentalTypeid & " : " & BoothId & " : " & VendorName & " : " & Price & " : " & BoothType & ";"

                Next
            End If
        Catch ex As Exception
            ' Callers receive a plain Exception carrying the same message; the original exception
            ' type and stack trace are not attached.
            Throw New Exception(ex.Message)
        Finally
            ' Closes the per-call connection on both the success path and the error path.
            connection.Close()
        End Try
        Return BoothStatus
    End Function

    ''' <summary>
    ''' Runs the same procedure with the same parameters as Booth_Status, but each record is
    ''' "RentalType : BoothId : column 2 : BalDue : BoothType;", where BalDue comes from column 5.
    ''' Rows whose type is not "A" therefore need at least six columns.
    ''' </summary>
    Public Shared Function Booth_Status_WithVenBal(ByVal RentalDate As String, ByVal PartId As String) As String
        Dim cmd As SqlCommand = New SqlCommand()
        Dim ds = New DataSet()
        Dim mySqlDataAdapter = New SqlDataAdapter()
        Dim BoothStatus As String = String.Empty
        Dim BoothId, RentalTypeid, BoothType, BalDue, CurVenBal, PriorVen As String
        BoothId = String.Empty
        RentalTypeid = String.Empty
        PriorVen = String.Empty
        BoothType = String.Empty
        CurVenBal = String.Empty
        BalDue = String.Empty

        Dim connection As SqlConnection = New SqlConnection(_connStr)
        connection.Open()
        cmd.Connection = connection
        Try
            cmd.CommandText = "MRA_BoothStatus"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = 150
            cmd.Parameters.AddWithValue("@SearchByDate", RentalDate)
            cmd.Parameters.AddWithValue("@LayoutPart", PartId)
            mySqlDataAdapter.SelectCommand = cmd
            mySqlDataAdapter.Fill(ds)
            cmd.Parameters.Clear()
            If ds.Tables(0).Rows.Count > 0 Then
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    BoothId = ds.Tables(0).Rows(i).Item(0).ToString()
                    RentalTypeid = ds.Tables(0).Rows(i).Item(1).ToString()
                    If String.IsNullOrEmpty(ds.Tables(0).Rows(i).Item(1).ToString()) Then
                        RentalTypeid = "A"
                    Else
                        RentalTypeid = ds.Tables(0).Rows(i).Item(1).ToString()
                    End If
                    PriorVen = ds.Tables(0).Rows(i).Item(2).ToString()
                    BoothType = Replace(ds.Tables(0).Rows(i).Item(3).ToString(), ";", ",")
                    ' "A" rows report $0.00 for both amounts without reading column 4 or column 5.
                    If RentalTypeid = "A" Then
                        CurVenBal = FormatCurrency(0, 2, TriState.True, TriState.True, TriState.True)
                        BalDue = FormatCurrency(0, 2, TriState.True, TriState.True, TriState.True)
                    Else
                        CurVenBal = FormatCurrency(ds.Tables(0).Rows(i).Item(4), 2, TriState.True, TriState.True, TriState.True)
                        ' Formatted the same way as the price in Booth_Status, so a negative
                        ' balance shows in parentheses: -15 gives "($15.00)" under a US culture.
                        BalDue = FormatCurrency(ds.Tables(0).Rows(i).Item(5), 2, TriState.True, TriState.True, TriState.True)
                    End If
                    ' The fourth field carries BalDue. For a row ("B7", "3", "Ng", "Cart", 10, 15)
                    ' the record is "3 : B7 : Ng : $15.00 : Cart;".
                    BoothStatus = BoothStatus & RentalTypeid & " : " & BoothId & " : " & PriorVen & " : " & BalDue & " : " & BoothType & ";"

                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            connection.Close()
        End Try
        Return BoothStatus
    End Function

    ''' <summary>
    ''' Marks a booked booth absent for one date and returns either the new AccountReceipts id, when
    ''' every step succeeds, or a label naming the step that failed. The steps run in this order:
    ''' read the booking, look up vendor data, insert a refund receipt, find its id, adjust the
    ''' vendor balance, flag or soft-delete the booking, stamp the layout, optionally write an audit
    ''' row, add an OnHoldSpaces row, then update the rental table for the rental type. One
    ''' SqlCommand is reused throughout, and its parameters are cleared only where a step binds new
    ''' ones.
    ''' </summary>
    Public Shared Function MarkAbsentee(ByVal UserId As String, ByVal PCName As String, ByVal BoothNumber As String, ByVal Status As String, ByVal BoothDate As String, ByVal ZeroOutRefund As String) As String

        Dim BoothDetails() As String
        Dim BoothDetail, RentalTypeID, itxt As String
        Dim BoothTypeId As Short
        BoothDetail = String.Empty

        Dim NameValueCollection As System.Collections.Specialized.NameValueCollection = ConfigurationManager.AppSettings
        Dim LogFile As String = String.Empty
        Dim Today As Date = Date.Now
        Dim DateToday As Date = Date.Today
        Dim TimeNow As Date = TimeOfDay

        Dim BoothDay As String
        Dim CurrentDay As String
        ' Date.Parse runs outside any Try, so an unparseable BoothDate throws to the caller
        ' instead of returning a label. BoothDay is the culture's full weekday name for the booth
        ' date and later forms a column name, such as mrn_bln_Tuesday.
        Dim xdate As Date = Date.Parse(BoothDate)
        BoothDay = xdate.ToString("dddd")

        Dim AccountReceiptId As String = String.Empty
        Dim VendorId As Long
        Dim VendorName As String = String.Empty
        Dim RentalType As String = String.Empty
        Dim BoothType As String = String.Empty
        ' Held as a Double so it can be negated for the receipt and combined with the string
        ' amounts in the balance update.
        Dim CurrentVendorBal As Double = 0
        Dim CurrentRentalCharges As String = String.Empty
        Dim CurrentUserName As String = String.Empty
        Dim Remarks As String = String.Empty
        Dim Refund As String = String.Empty
        Dim CurrentSecondTax As String = String.Empty
        Dim ValidateError As String = String.Empty
        Dim ds As DataSet
        Dim MakeAuditTrailReport As String = String.Empty
        ' Stays 0 throughout; it fills the second-level tax fields of the receipt and of the
        ' on-hold row.
        Dim NewVenBal As Double = 0
        Dim CurChg As String = String.Empty
        Dim DBFunctions As New clsDBFunctions
        Dim stbQuery As New StringBuilder
        Dim cmd As New SqlCommand

        ds = New DataSet
        ' xdate is reused for the current moment. CurrentDay is the first two letters of the
        ' DayOfWeek enum name, which is English in every culture (for example "Mo" or "Th"), and
        ' it is appended to the booth type in the audit row.
        xdate = Now
        CurrentDay = Left(xdate.DayOfWeek.ToString(), 2)

        Try
            ' GetBoothData returns "0" when there is no booking; otherwise it returns a
            ' ":"-separated record that is parsed below.
            BoothDetail = ClsTransactions.GetBoothData(BoothNumber, BoothDate)
            If BoothDetail.Equals("0") Then
                ValidateError = "Booth Data Error"
                GoTo ExitCase
            End If

            ' Expected fields are: 0 receipt id, 1 vendor id, 2 rental type, 3 booth type, 4 booth
            ' type id, 5 refund amount, 6 charge amount. Any of these throws here and is reported
            ' as "Booth Data Error": fewer than seven fields, a non-numeric vendor id, or a field
            ' 4 that does not fit a Short.
            BoothDetails = BoothDetail.Split(":")
            AccountReceiptId = BoothDetails(0).Trim()
            VendorId = BoothDetails(1).Trim()
            RentalTypeID = BoothDetails(2).Trim()
            BoothType = BoothDetails(3).Trim()
            BoothTypeId = BoothDetails(4).Trim()

            'Validates if the refund amount will be zeroed out or not
            If BoothDetails(5).Trim().Equals("0.0000") Then
                ' Only the exact text "0.0000" counts as zero. Any other amount is stored negated
                ' by prefixing "-", while itxt keeps the positive amount for the balance update.
                ' For example, "25.0000" gives Refund "-25.0000" and itxt "25.0000".
                Refund = BoothDetails(5).Trim()
                CurrentSecondTax = BoothDetails(5).Trim()
                itxt = BoothDetails(5).Trim()
            Else
                Refund = "-" & BoothDetails(5).Trim()
                CurrentSecondTax = "-" & BoothDetails(5).Trim()
                itxt = BoothDetails(5).Trim()
            End If

            'Override value is true then return 0 for refund amt
            If UCase(ZeroOutRefund) = "TRUE" Then
                ' UCase makes the check case-insensitive, so "true" and "True" both zero these
                ' three amounts and the charge below; any other value leaves them unchanged.
                Refund = "0"
                CurrentSecondTax = "0"
                itxt = "0"
            End If

            ' Stays "0.00" and is written to arc_cur_OtherChg.
            CurrentRentalCharges = "0.00"
            'Validates if the refund amount will be zeroed out or not
            If BoothDetails(6).Trim().Equals("0.0000") Then
                ' Field 6 follows the same rule: the exact text "0.0000" is kept, and anything
                ' else is prefixed with "-", so "2.0000" becomes "-2.0000".
                CurChg = BoothDetails(6).Trim()
            Else
                CurChg = "-" & BoothDetails(6).Trim()
            End If

            'Override value is true then return 0 for refund amt
            If UCase(ZeroOutRefund) = "TRUE" Then
                CurChg = "0"
            End If
        Catch ex As Exception
            ' Any exception from the booking lookup or the parsing ends the method with this label
            ' before anything has been written.
            ValidateError = "Booth Data Error"
            GoTo ExitCase
        End Try

        'Retrieves the vendor name
        Try
            ' All four lookups share one Try, so a failure in any of them, including the rental
            ' type or user name lookup, returns the vendor label. Nothing has been written yet at
            ' this point.
            VendorName = clsGeneral.ValidateVendorID(VendorId)
            CurrentVendorBal = ClsVendors.GetVendorBalanceDue(VendorId)
            RentalType = ClsTransactions.GetRentalTypeDescription(RentalTypeID)
            CurrentUserName = clsGeneral.GetUserName(UserId)
        Catch ex As Exception
            ValidateError = "Invalid Vendor Name/Prior Balance"
            GoTo ExitCase
        End Try

        'Insertion of data into AccountReceipts table
        Try
            stbQuery.Clear()
            ' Only VendorName and PCName are bound as parameters. Every other value is
            ' concatenated into the SQL text as a quoted literal, so dates and times arrive in the
            ' current culture's string form. The receipt stores the refund as RentalChg, CurChg as
            ' SalesTaxAmount, the negated vendor balance as PriorBalance (a balance of 100 is
            ' stored as -100), zero as SecondTaxAmount, and both the Absentee and refund flags as
            ' 1. A non-numeric UserId makes CInt throw, which lands in this step's Catch.
            stbQuery.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, ")
            stbQuery.Append(" arc_cur_RentalChg, arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, ")
            stbQuery.Append(" arc_cur_SalesTaxAmount, arc_num_UserId, arc_mem_Notes, arc_cur_PriorBalance, ")
            stbQuery.Append(" arc_cur_SecondTaxAmount, arc_num_RentalType, arc_dtm_SystemDate, arc_txt_PCName, ")
            stbQuery.Append(" arc_dtm_SystemTime, arc_bln_Absentee, arc_bln_refund) ")
            stbQuery.Append(" VALUES ('" & VendorId & "', @VendorName, '" & DateToday & "', '" & Refund & "', '" & CurrentRentalCharges & "', 0, 0,")
            stbQuery.Append(" '" & CurChg & "','" & CInt(UserId) & "','" & Remarks & "', '" & CurrentVendorBal * -1 & "', '" & NewVenBal & "', '" & RentalTypeID & "', ")
            stbQuery.Append(" '" & DateToday & "', @PCName, '" & TimeNow & "', '1', '1' ) ")
            ' Before each execution in both write methods, DBFunctions.SQLQuery is given the same
            ' text as cmd.CommandText.
            DBFunctions.SQLQuery = stbQuery.ToString()
            cmd.CommandText = stbQuery.ToString()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@VendorName", VendorName)
            cmd.Parameters.AddWithValue("@PCName", PCName)
            DBFunctions.ExecuteQuery(cmd)
        Catch ex As Exception
            ValidateError = "INSERT: ACCOUNT RECEIPTS"
            ' The log path is the "LogFile" appSetting followed by a per-PC, per-month name. For
            ' example, PCName "POS1" in March gives a name ending "MRA_POS1_MAR" under an English
            ' culture.
            LogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
            clsGeneral.LogEntry("MARK ABSENTEE: UserId: " & UserId & ". Insertion into AccountReceipts unsuccessful. [" & VendorId & ", " & UserId & ", " & PCName & ", " & DateToday & ", " & DateToday & ", " & TimeNow & "]", NameValueCollection.Item("LogFile") & LogFile)
            GoTo ExitCase
        End Try

        'Perform search for AccountReceiptId in database
        ValidateError = clsGeneral.GetAccountReceiptID(DateToday, TimeNow, UserId)
        ' The receipt just inserted is looked up by the same date, time and user values written
        ' into it. From here on ValidateError holds that receipt id: it is used by the later
        ' inserts and is the value returned when every step succeeds. A result of "0" means not
        ' found; the receipt row then stays and no other table is changed.
        If String.Equals("0", ValidateError) Then
            ValidateError = "RETRIEVE: ACCOUNT RECEIPTS"
            LogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
            clsGeneral.LogEntry("MARK ABSENTEE: UserId: " & UserId & ". Account Receipt Id not found in database.", NameValueCollection.Item("LogFile") & LogFile)
        Else
            Try
                stbQuery.Clear()
                stbQuery.Append(" UPDATE Vendors ")
                ' VB converts the string amounts to Double for this arithmetic: balance plus the
                ' positive refund minus CurChg, where a nonzero CurChg is already negative. For
                ' example, balance 100 with field 5 "25.0000" and field 6 "2.0000" gives 100 + 25
                ' - (-2) = 127; with ZeroOutRefund "TRUE" the balance stays 100. The parameters
                ' left on cmd from the receipt insert are not referenced by this text.
                stbQuery.Append(" SET ven_cur_OnAccount = '" & CurrentVendorBal + itxt - CurChg & "'")
                stbQuery.Append(" WHERE ven_seq_VendorId = '" & VendorId & "'")
                DBFunctions.SQLQuery = stbQuery.ToString()
                cmd.CommandText = stbQuery.ToString()
                DBFunctions.ExecuteQuery(cmd)
            Catch ex As Exception
                ValidateError = "UPDATE: VENDORS"
                GoTo ExitCase
            End Try

            'Update BoothRentalDates
            Try
                stbQuery.Clear()
                stbQuery.Append(" UPDATE BoothRentalDates ")
                ' Rental types "1" and "6" are soft-deleted by moving the booking's DeletionLog
                ' one past the highest value for that booth and date; if existing rows hold 0 and
                ' 1, it becomes 2. Other types keep the row and set the absentee flag instead.
                If RentalTypeID.Equals("1") Or RentalTypeID.Equals("6") Then
                    'soft delete
                    stbQuery.Append(" SET brd_num_DeletionLog = (SELECT MAX(brd_num_DeletionLog)+1 FROM BoothRentaldates ")
                    stbQuery.Append(" WHERE brd_txt_BoothNumber = @BoothNumber AND brd_dtm_RentalDate = @BoothDate) ")
                Else
                    ' update the absent 
                    stbQuery.Append(" SET brd_bln_Absentee = 1 ")
                End If
                ' This AccountReceiptId is the booth's existing booking receipt from GetBoothData,
                ' not the receipt inserted above.
                stbQuery.Append(" WHERE brd_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                stbQuery.Append(" AND brd_txt_BoothNumber = @BoothNumber ")
                stbQuery.Append(" AND brd_dtm_RentalDate = @BoothDate ")
                DBFunctions.SQLQuery = stbQuery.ToString()
                cmd.CommandText = stbQuery.ToString()
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                DBFunctions.ExecuteQuery(cmd)
            Catch ex As Exception
                ValidateError = "UPDATE: BOOTH RENTAL DATES"
                GoTo ExitCase
            End Try

            Try
                stbQuery.Clear()
                stbQuery.Append(" UPDATE Layouts ")
                ' Stamps the booth date as the absent day on every Layouts row with this booth
                ' number, whatever the rental type.
                stbQuery.Append(" SET lay_dtm_AbsentDay = @BoothDate")
                stbQuery.Append(" WHERE lay_txt_BoothNumber = @BoothNumber ")
                DBFunctions.SQLQuery = stbQuery.ToString()
                cmd.CommandText = stbQuery.ToString()
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                DBFunctions.ExecuteQuery(cmd)
            Catch ex As Exception
                ' Uses the same label as the BoothRentalDates step, so the return value alone does
                ' not tell which of the two updates threw.
                ValidateError = "UPDATE: BOOTH RENTAL DATES"
                GoTo ExitCase
            End Try

            'Insert Made Available Audit Trail Report
            Try
                stbQuery.Clear()
                ' Reads the first column of the first row. With no rows, MakeAuditTrailReport
                ' stays empty and the audit insert is skipped.
                stbQuery.Append(" SELECT spm_bln_MakeAuditTrailReport FROM sysparms ")
                DBFunctions.SQLQuery = stbQuery.ToString()
                cmd.CommandText = stbQuery.ToString()
                DBFunctions.GetDataSet(ds, cmd)
                If ds.Tables(0).Rows.Count > 0 Then
                    MakeAuditTrailReport = ds.Tables(0).Rows(0).Item(0).ToString()
                End If

            Catch ex As Exception
                ValidateError = "SELECT: MAKE AVAILABLE AUDIT TRAIL"
                GoTo ExitCase
            End Try
            ' A bit column's ToString gives "True" or "False", so only the exact text "True"
            ' enables the audit row.
            If MakeAuditTrailReport.Equals("True") Then

                Try
                    stbQuery.Clear()
                    stbQuery.Append(" INSERT INTO BoothMadeAvailable (Bma_num_AccountReceiptId, Bma_txt_BoothType, ")
                    stbQuery.Append(" Bma_txt_BoothNumber, Bma_txt_RentalType, Bma_dtm_Date, Bma_num_UserId, Bma_txt_UserName, Bma_txt_MadeAvailableType) ")
                    ' ValidateError holds the new receipt id here. The booth type gets the
                    ' two-letter day suffix (for example "10x10-Mo"), and Today includes the time
                    ' of day.
                    stbQuery.Append(" VALUES ('" & ValidateError & "', '" & BoothType & "-" & CurrentDay & "',")
                    stbQuery.Append(" @BoothNumber, '" & RentalType & "', '" & Today & "', ")
                    stbQuery.Append(" '" & CInt(UserId) & "', @CurrentUserName, @Status) ")
                    DBFunctions.SQLQuery = stbQuery.ToString()
                    cmd.CommandText = stbQuery.ToString()
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                    cmd.Parameters.AddWithValue("@CurrentUserName", CurrentUserName)
                    cmd.Parameters.AddWithValue("@Status", Status)
                    DBFunctions.ExecuteQuery(cmd)

                Catch ex As Exception
                    ValidateError = "INSERT: BOOTH MADE AVAILABLE"
                    GoTo ExitCase
                End Try
            End If

            'Insert New Record to OnHoldSpaces Table
            Try
                stbQuery.Clear()
                ' Adds the booth as an on-hold space under the new receipt. The row carries the
                ' negated refund as RentalCharges, CurChg as SalesTax, zero second-level tax, the
                ' booth type id as category, and the booking's original receipt id.
                stbQuery.Append(" INSERT INTO OnHoldSpaces (ohs_num_VendorID, ohs_num_AccountreceiptID, ohs_txt_BoothNumber, ")
                stbQuery.Append(" ohs_dtm_OnHoldDay, ohs_num_RentalType, ohs_txt_BoothType, ohs_cur_RentalCharges, ")
                stbQuery.Append(" ohs_cur_SalesTax, ohs_cur_SecLevelTax, ohs_num_Category, ohs_num_OriginalReceiptID) ")
                stbQuery.Append(" VALUES ('" & VendorId & "', '" & ValidateError & "', @BoothNumber, ")
                stbQuery.Append(" @BoothDate, '" & RentalTypeID & "', '" & BoothType & "', '" & Refund & "', ")
                stbQuery.Append(" '" & CurChg & "', '" & NewVenBal & "', '" & BoothTypeId & "', '" & AccountReceiptId & "') ")
                DBFunctions.SQLQuery = stbQuery.ToString()
                cmd.CommandText = stbQuery.ToString()
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                DBFunctions.ExecuteQuery(cmd)

            Catch ex As Exception
                ValidateError = "INSERT: ON HOLD SPACES"
                GoTo ExitCase
            End Try

            'Update Rental Data Tables Field
            Try
                ' RentalTypeID is a String compared with Integer cases, so VB converts it to a
                ' number: "1" matches Case 1. A non-numeric value throws and is reported by the
                ' outer Catch as "UPDATE: RENTAL TYPE". Types outside 1 to 6 change no rental
                ' table.
                Select Case RentalTypeID
                    Case 1
                        Try
                            'Update Daily Rentals Table
                            stbQuery.Clear()
                            stbQuery.Append(" UPDATE DailyRentals ")
                            ' Same soft delete as in BoothRentalDates: the matching daily row's
                            ' DeletionLog becomes one past the highest for that booth and day.
                            ' @BoothDate is bound as text, so the CONVERT in the outer filter only
                            ' cuts it to its first ten characters, while the subquery compares the
                            ' full value.
                            stbQuery.Append(" SET drn_num_DeletionLog = (SELECT MAX(drn_num_DeletionLog)+1 FROM DailyRentals ")
                            stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber AND drn_dtm_RentalDay = @BoothDate) ")
                            stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber ")
                            stbQuery.Append(" AND drn_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                            stbQuery.Append(" AND drn_dtm_RentalDay = CONVERT(varchar(10),@BoothDate,101) ")
                            DBFunctions.SQLQuery = stbQuery.ToString()
                            cmd.CommandText = stbQuery.ToString()
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                            cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                            DBFunctions.ExecuteQuery(cmd)

                        Catch ex As Exception
                            ValidateError = "UPDATE: DAILY RENTALS"
                            GoTo ExitCase
                        End Try

                    Case 2

                        Try
                            'Update Monthly Rentals Table
                            stbQuery.Clear()
                            stbQuery.Append(" UPDATE MonthlyRentals ")
                            ' Sets the absent day to today, not to the booth date, and only on a
                            ' booking whose weekday flag column for the booth date is 'True'; a
                            ' Tuesday booth date selects mrn_bln_Tuesday. Because the column name
                            ' comes from the culture's weekday name, it matches a column only when
                            ' that name equals the column suffix.
                            stbQuery.Append(" SET mrn_dtm_AbsentDay = '" & DateToday & "' ")
                            stbQuery.Append(" WHERE mrn_txt_BoothNumber = @BoothNumber ")
                            stbQuery.Append(" AND mrn_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                            stbQuery.Append(" AND mrn_bln_" & BoothDay & " = 'True' ")
                            DBFunctions.SQLQuery = stbQuery.ToString()
                            cmd.CommandText = stbQuery.ToString()
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                            DBFunctions.ExecuteQuery(cmd)

                        Catch ex As Exception
                            ' Cases 2 to 5 record a label without jumping. Since the Select is the
                            ' last step, control still reaches ExitCase and returns that label.
                            ValidateError = "UPDATE: MONTHLY RENTALS"
                        End Try

                    Case 3
                        Try
                            'Update Weekly Rentals Table
                            stbQuery.Clear()
                            stbQuery.Append(" UPDATE WeeklyRentals ")
                            stbQuery.Append(" SET wrn_dtm_AbsentDay = '" & DateToday & "' ")
                            stbQuery.Append(" WHERE wrn_txt_BoothNumber = @BoothNumber ")
                            stbQuery.Append(" AND wrn_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                            stbQuery.Append(" AND wrn_dtm_RentalWeekday = CONVERT(varchar(10),@BoothDate,101) ")
                            DBFunctions.SQLQuery = stbQuery.ToString()
                            cmd.CommandText = stbQuery.ToString()
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                            cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                            DBFunctions.ExecuteQuery(cmd)

                        Catch ex As Exception
                            ValidateError = "UPDATE: WEEKLY RENTALS"
                        End Try


                    Case 4
                        Try
                            'Update Combined Monthly Rentals Table
                            stbQuery.Clear()
                            ' Combined monthly and combined weekly rows are matched by booth,
                            ' booking receipt and vendor only, with no date filter, and receive
                            ' today's date as the absent day.
                            stbQuery.Append(" UPDATE CombinedMonthlyRentals ")
                            stbQuery.Append(" SET cmr_dtm_AbsentDay = '" & DateToday & "' ")
                            stbQuery.Append(" WHERE cmr_txt_BoothNumber = @BoothNumber ")
                            stbQuery.Append(" AND cmr_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                            stbQuery.Append(" AND cmr_num_VendorId = '" & VendorId & "' ")
                            DBFunctions.SQLQuery = stbQuery.ToString()
                            cmd.CommandText = stbQuery.ToString()
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                            DBFunctions.ExecuteQuery(cmd)

                        Catch ex As Exception
                            ' Shares the monthly label with case 2, just as case 5 shares the
                            ' weekly label with case 3.
                            ValidateError = "UPDATE: MONTHLY RENTALS"
                        End Try

                    Case 5
                        Try
                            'Update Combined Weekly Rentals Table
                            stbQuery.Clear()
                            stbQuery.Append(" UPDATE CombinedWeeklyRentals ")
                            stbQuery.Append(" SET cwr_dtm_AbsentDay = '" & DateToday & "' ")
                            stbQuery.Append(" WHERE cwr_txt_BoothNumber = @BoothNumber ")
                            stbQuery.Append(" AND cwr_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                            stbQuery.Append(" AND cwr_num_VendorId = '" & VendorId & "' ")
                            DBFunctions.SQLQuery = stbQuery.ToString()
                            cmd.CommandText = stbQuery.ToString()
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                            DBFunctions.ExecuteQuery(cmd)

                        Catch ex As Exception
                            ValidateError = "UPDATE: WEEKLY RENTALS"
                        End Try

                    Case 6
                        Try
                            'Update Daily Rentals Table
                            'Soft delete
                            stbQuery.Clear()
                            ' Case 6 runs exactly the same soft delete as case 1, with the same
                            ' ten-character cut of @BoothDate in the outer filter.
                            stbQuery.Append(" UPDATE DailyRentals ")
                            stbQuery.Append(" SET drn_num_DeletionLog = (SELECT MAX(drn_num_DeletionLog)+1 FROM DailyRentals ")
                            stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber AND drn_dtm_RentalDay = @BoothDate) ")
                            stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber ")
                            stbQuery.Append(" AND drn_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                            stbQuery.Append(" AND drn_dtm_RentalDay = CONVERT(varchar(10),@BoothDate,101) ")
                            DBFunctions.SQLQuery = stbQuery.ToString()
                            cmd.CommandText = stbQuery.ToString()
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                            cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                            DBFunctions.ExecuteQuery(cmd)

                        Catch ex As Exception
                            ValidateError = "UPDATE: DAILY RENTALS"
                            GoTo ExitCase
                        End Try

                End Select

            Catch ex As Exception
                ValidateError = "UPDATE: RENTAL TYPE"
            End Try

        End If     'End of Account Receipt

' Reached by every early exit and by normal completion. The value returned is either an error
' label or the new receipt id from GetAccountReceiptID.
ExitCase:
        Return ValidateError
    End Function

    ''' <summary>
    ''' Removes a booked booth for one date. It reads the booking, writes a zero-amount receipt,
    ''' soft-deletes the booking and clears the Rented flag on its on-hold rows. For daily types "1"
    ''' and "6" it also replaces the daily rental row with a zero-charge row tied to the new
    ''' receipt. Returns the new receipt id on success or a label naming the failed step; unlike
    ''' MarkAbsentee, it changes no vendor balance and writes no audit row.
    ''' </summary>
    Public Shared Function DeleteBookedBooths(ByVal UserId As String, ByVal PCName As String, ByVal BoothNumber As String, ByVal BoothDate As String) As String

        Dim NameValueCollection As System.Collections.Specialized.NameValueCollection = ConfigurationManager.AppSettings
        Dim BoothDetails() As String
        Dim ValidateError As String = String.Empty
        Dim DBFunctions As New clsDBFunctions
        Dim LogFile As String = String.Empty
        Dim Today As Date = Date.Now
        Dim DateToday As Date = Date.Today
        Dim TimeNow As Date = TimeOfDay
        Dim Remarks As String = String.Empty
        Dim Category As String = String.Empty
        Dim ds As DataSet
        Dim AccountReceiptId As String = String.Empty
        Dim VendorId As String = String.Empty
        Dim VendorName As String = String.Empty
        Dim RentalTypeID As String = String.Empty
        Dim RentalTypeDescription As String = String.Empty
        Dim BoothType As String = String.Empty
        Dim PriorVendorBal As String = String.Empty
        Dim CurrentUserName As String = String.Empty
        Dim DailyRentalCharges, DailySalesTax, CurChg As Double
        Dim OnHoldRentalCharges, CurrentSecondTax As Double
        Dim ActionError As String = String.Empty
        Dim stbQuery As New StringBuilder
        Dim cmd As New SqlCommand

        ds = New DataSet
        DailyRentalCharges = 0
        DailySalesTax = 0
        CurChg = 0
        OnHoldRentalCharges = 0
        CurrentSecondTax = 0

        Try
            ' ActionError briefly holds the raw booking record. Only fields 0 to 4 are used, with
            ' field 4 taken as the category.
            ActionError = ClsTransactions.GetBoothData(BoothNumber, BoothDate)
            If ActionError.Equals("0") Then
                ValidateError = "Booth Data Error"
                GoTo ExitCase
            End If

            BoothDetails = ActionError.Split(":")
            AccountReceiptId = BoothDetails(0).Trim()
            ' VendorId stays a string here. A record with fewer than five fields throws and is
            ' reported as "Booth Data Error".
            VendorId = BoothDetails(1).Trim()
            RentalTypeID = BoothDetails(2).Trim()
            BoothType = BoothDetails(3).Trim()
            Category = BoothDetails(4).Trim()
        Catch ex As Exception
            ValidateError = "Booth Data Error"
            GoTo ExitCase
        End Try

        'Retrieves the vendor name
        Try
            VendorName = clsGeneral.ValidateVendorID(VendorId)
            ' The balance is kept as text and converted to a number only when negated in the
            ' receipt insert. A non-numeric value would throw there and be reported as "INSERT:
            ' ACCOUNT RECEIPTS".
            PriorVendorBal = ClsVendors.GetVendorBalanceDue(VendorId)
            RentalTypeDescription = ClsTransactions.GetRentalTypeDescription(RentalTypeID)
            CurrentUserName = clsGeneral.GetUserName(UserId)

        Catch ex As Exception
            ValidateError = "Invalid Vendor Name/Prior Balance"
            GoTo ExitCase
        End Try

        'Insertion of Data into AccountReceipts Table
        Try
            stbQuery.Clear()
            stbQuery.Append(" INSERT INTO AccountReceipts (arc_num_VendorId, arc_txt_VendorName, arc_dtm_BillDate, ")
            stbQuery.Append(" arc_cur_RentalChg, arc_cur_OtherChg, arc_cur_Paid, arc_bln_IsOpen, ")
            stbQuery.Append(" arc_cur_SalesTaxAmount, arc_num_UserId, arc_mem_Notes, arc_cur_PriorBalance, ")
            stbQuery.Append(" arc_cur_SecondTaxAmount, arc_num_RentalType, arc_dtm_SystemDate, arc_txt_PCName, ")
            stbQuery.Append(" arc_dtm_SystemTime, arc_bln_Absentee, arc_bln_refund) ")
            ' The Double amount variables are never changed from 0, so the only nonzero amount in
            ' the receipt is the negated prior balance (50 is stored as -50). The Absentee flag is
            ' '0' and the refund flag is '1'. DailySalesTax fills arc_cur_Paid in this column
            ' order.
            stbQuery.Append(" VALUES ('" & VendorId & "', @VendorName, '" & DateToday & "', '" & DailyRentalCharges & "', '" & CurChg & "', '" & DailySalesTax & "', 0,")
            stbQuery.Append(" '" & CurrentSecondTax & "','" & CInt(UserId) & "','" & Remarks & "', '" & PriorVendorBal * -1 & "', '" & OnHoldRentalCharges & "', '" & RentalTypeID & "', ")
            stbQuery.Append(" '" & DateToday & "', @PCName, '" & TimeNow & "', '0', '1' ) ")
            DBFunctions.SQLQuery = stbQuery.ToString()
            cmd.CommandText = stbQuery.ToString()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@VendorName", VendorName)
            cmd.Parameters.AddWithValue("@PCName", PCName)
            DBFunctions.ExecuteQuery(cmd)

        Catch ex As Exception
            ValidateError = "INSERT: ACCOUNT RECEIPTS"
            LogFile = "MobilRental Log\MRA_" & PCName & "_" & Format(Now, "MMM").ToUpper()
            ' The log text reads "MARK ABSENTEE" here as well, so entries from both methods look
            ' alike; the path is built the same way.
            clsGeneral.LogEntry("MARK ABSENTEE: UserId: " & UserId & ". Insertion into AccountReceipts unsuccessful. [" & VendorId & ", " & UserId & ", " & PCName & ", " & DateToday & ", " & DateToday & ", " & TimeNow & "]", NameValueCollection.Item("LogFile") & LogFile)
            GoTo ExitCase
        End Try

        'Retrieves Value of AccountReceiptId For OnHoldSpaces Table
        ValidateError = clsGeneral.GetAccountReceiptID(DateToday, TimeNow, UserId)

        'Update BoothRentalDates Table
        Try
            ' ValidateError now holds the new receipt id. Unlike in MarkAbsentee it is not checked
            ' for "0", so that value would flow into the DailyRentals insert and be returned. The
            ' booking row is always soft-deleted, whatever the rental type, by moving its
            ' DeletionLog one past the highest for that booth and date.
            stbQuery.Clear()
            stbQuery.Append(" UPDATE BoothRentalDates ")
            stbQuery.Append(" SET brd_num_DeletionLog = (SELECT MAX(brd_num_DeletionLog)+1 FROM BoothRentaldates ")
            stbQuery.Append(" WHERE brd_txt_BoothNumber = @BoothNumber AND brd_dtm_RentalDate = @BoothDate) ")
            stbQuery.Append(" WHERE brd_num_AccountReceiptId = '" & AccountReceiptId & "' ")
            stbQuery.Append(" AND brd_txt_BoothNumber = @BoothNumber ")
            stbQuery.Append(" AND brd_dtm_RentalDate = @BoothDate ")
            DBFunctions.SQLQuery = stbQuery.ToString()
            cmd.CommandText = stbQuery.ToString()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
            cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
            DBFunctions.ExecuteQuery(cmd)

        Catch ex As Exception

            ValidateError = "UPDATE: BOOTH RENTAL DATES"
            GoTo ExitCase
        End Try

        'Update OnHoldSpaces Table
        Try
            stbQuery.Clear()
            stbQuery.Append(" UPDATE OnHoldSpaces ")
            ' Matches on-hold rows by the booking's original receipt id. The booth parameters from
            ' the previous step remain on cmd, but this text uses none of them.
            stbQuery.Append(" SET ohs_bln_Rented = 0 ")
            stbQuery.Append(" WHERE ohs_num_AccountReceiptId = '" & AccountReceiptId & "'")
            DBFunctions.SQLQuery = stbQuery.ToString()
            cmd.CommandText = stbQuery.ToString()
            DBFunctions.ExecuteQuery(cmd)

        Catch ex As Exception

            ValidateError = "UPDATE: ON HOLD SPACES"
            GoTo ExitCase
        End Try

        Try
            ' Unlike the Select in MarkAbsentee, RentalTypeID is compared as text here, so only
            ' exactly "6" or "1" replaces the daily row; every other type leaves DailyRentals
            ' untouched.
            Select Case RentalTypeID
                Case "6"

                    'Update Daily Rentals Record
                    Try
                        stbQuery.Clear()
                        stbQuery.Append(" UPDATE DailyRentals ")
                        ' The current daily row is soft-deleted first, so the insert below takes a
                        ' DeletionLog above it. For a single row at 0, this update sets it to 1,
                        ' and the insert's MAX(1)+1 gives the new row 2. As in MarkAbsentee,
                        ' @BoothDate is bound as text, and the CONVERT only cuts it to ten
                        ' characters.
                        stbQuery.Append(" SET drn_num_DeletionLog = (SELECT MAX(drn_num_DeletionLog)+1 FROM DailyRentals ")
                        stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber AND drn_dtm_RentalDay = @BoothDate) ")
                        stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber ")
                        stbQuery.Append(" AND drn_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                        stbQuery.Append(" AND drn_dtm_RentalDay = CONVERT(varchar(10),@BoothDate,101) ")
                        DBFunctions.SQLQuery = stbQuery.ToString()
                        cmd.CommandText = stbQuery.ToString()
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                        cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                        DBFunctions.ExecuteQuery(cmd)

                        stbQuery.Clear()
                        ' The new row belongs to the new zero-amount receipt held in
                        ' ValidateError. It takes its product id from GetProductIdByVendorId and
                        ' its category from the booking, and carries zero rental charge and taxes.
                        stbQuery.Append(" INSERT INTO DailyRentals ")
                        stbQuery.Append(" (drn_txt_BoothType, drn_txt_BoothNumber, drn_num_VendorId, drn_dtm_RentalDay, ")
                        stbQuery.Append(" drn_num_ProductId, drn_num_AccountReceiptId, drn_num_DeletionLog, ")
                        stbQuery.Append(" drn_cur_RentalCharges, drn_cur_SalesTax, drn_cur_SecLevelTax, drn_num_Category) ")
                        stbQuery.Append(" VALUES ")
                        stbQuery.Append(" ('" & BoothType & "',@BoothNumber,'" & VendorId & "',@BoothDate, ")
                        stbQuery.Append(" '" & ClsTransactions.GetProductIdByVendorId(VendorId) & "','" & ValidateError & "', ")
                        stbQuery.Append(" (SELECT MAX(drn_num_DeletionLog)+1 FROM DailyRentals ")
                        stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber AND drn_dtm_RentalDay = @BoothDate), ")
                        stbQuery.Append(" '" & DailyRentalCharges & "','" & CurrentSecondTax & "','" & OnHoldRentalCharges & "','" & Category & "') ")
                        DBFunctions.SQLQuery = stbQuery.ToString()
                        cmd.CommandText = stbQuery.ToString()
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                        cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                        DBFunctions.ExecuteQuery(cmd)

                    Catch ex As Exception
                        ValidateError = "UPDATE: DAILY RENTALS"
                        GoTo ExitCase

                    End Try

                ' Case "1" runs exactly the same update and insert as case "6".
                Case "1"

                    'Update Daily Rentals Record
                    Try
                        stbQuery.Clear()
                        stbQuery.Append(" UPDATE DailyRentals ")
                        stbQuery.Append(" SET drn_num_DeletionLog = (SELECT MAX(drn_num_DeletionLog)+1 FROM DailyRentals ")
                        stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber AND drn_dtm_RentalDay = @BoothDate) ")
                        stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber ")
                        stbQuery.Append(" AND drn_num_AccountReceiptId = '" & AccountReceiptId & "' ")
                        stbQuery.Append(" AND drn_dtm_RentalDay = CONVERT(varchar(10),@BoothDate,101) ")
                        DBFunctions.SQLQuery = stbQuery.ToString()
                        cmd.CommandText = stbQuery.ToString()
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                        cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                        DBFunctions.ExecuteQuery(cmd)

                        stbQuery.Clear()
                        stbQuery.Append(" INSERT INTO DailyRentals ")
                        stbQuery.Append(" (drn_txt_BoothType, drn_txt_BoothNumber, drn_num_VendorId, drn_dtm_RentalDay, ")
                        stbQuery.Append(" drn_num_ProductId, drn_num_AccountReceiptId, drn_num_DeletionLog, ")
                        stbQuery.Append(" drn_cur_RentalCharges, drn_cur_SalesTax, drn_cur_SecLevelTax, drn_num_Category) ")
                        stbQuery.Append(" VALUES ")
                        stbQuery.Append(" ('" & BoothType & "',@BoothNumber,'" & VendorId & "',@BoothDate, ")
                        stbQuery.Append(" '" & ClsTransactions.GetProductIdByVendorId(VendorId) & "','" & ValidateError & "', ")
                        stbQuery.Append(" (SELECT MAX(drn_num_DeletionLog)+1 FROM DailyRentals ")
                        stbQuery.Append(" WHERE drn_txt_BoothNumber = @BoothNumber AND drn_dtm_RentalDay = @BoothDate), ")
                        stbQuery.Append(" '" & DailyRentalCharges & "','" & CurrentSecondTax & "','" & OnHoldRentalCharges & "','" & Category & "') ")
                        DBFunctions.SQLQuery = stbQuery.ToString()
                        cmd.CommandText = stbQuery.ToString()
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@BoothNumber", BoothNumber)
                        cmd.Parameters.AddWithValue("@BoothDate", BoothDate)
                        DBFunctions.ExecuteQuery(cmd)

                    Catch ex As Exception
                        ValidateError = "UPDATE: DAILY RENTALS"
                        GoTo ExitCase

                    End Try

            End Select

        Catch ex As Exception
            ' Catches anything not handled inside the cases; control then falls through to
            ' ExitCase with this label.
            ValidateError = "UPDATE: DAILY RENTALS"
        End Try

ExitCase:

        ' Assigning the function name and then returning it yields the same value: the new receipt
        ' id on success, otherwise the label of the failed step.
        DeleteBookedBooths = ValidateError
        Return DeleteBookedBooths
    End Function

End Class
