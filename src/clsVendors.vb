Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Text
Imports clsGeneral

Public Class ClsVendors


    ''' <summary>
    ''' Read once, when the class is first used. If the "ConnectionString" entry is absent, the type
    ''' initializer fails and every member of the class becomes unusable.
    ''' </summary>
    Public Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
    ''' <summary>
    ''' One connection object shared by all callers of the class. SaveVendorDetails declares a local
    ''' connection with the same name, which hides this field inside that method.
    ''' </summary>
    Public Shared connection As SqlConnection = New SqlConnection(_connStr)

    Enum VendorSearchType
        SearchByVendor = 1
        SearchByCompanyName = 2
        SearchByProduct = 3
    End Enum

    ''' <summary>
    ''' These values are matched against the OptionToken string in the GetCheckInDetails methods.
    ''' Through late-bound numeric conversion of the text, "1" selects the vendor-id search and "2"
    ''' the booth-number search.
    ''' </summary>
    Enum SearchType
        Vendor = 1
        Booth = 2
        PaysThrough = 3
    End Enum

    ''' <summary>
    ''' Compared with the Sysparms week-end-day setting. When that setting equals 1, the current
    ''' week is taken to start on Monday; otherwise it starts on Sunday.
    ''' </summary>
    Enum CheckWeekDay
        Monday = 1
    End Enum

    ''' <summary>
    ''' Looks up a vendor by numeric id and returns the first column of the first matching row as
    ''' text. Returns an empty string when no row matches.
    ''' </summary>
    Public Shared Function FetchVendorInfo(ByVal Vendor_ID As Integer, ByVal Vendor_Name As String) As String

        ' Static data-access helpers for vendors and booth check-in. Every member is Shared, and
        ' each call creates its own clsDBFunctions, builds SQL text, runs it and reads Tables(0)
        ' of a DataSet. The check-in lookups report problems as status phrases rather than
        ' exceptions. Their output is delimited: ":" between fields, ";" after each booth and
        ' "---" between sections. The simpler lookups rethrow any failure as a new Exception that
        ' carries only the original message.
        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sSQL As String

        Dim VendorInfo As String = String.Empty

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand

        Try
            ' Vendor_ID is an Integer, so concatenating it into the SQL adds only digits and a
            ' possible minus sign.
            sSQL = " SELECT *  FROM Vendors " & _
                   " WHERE Vendors.ven_seq_VendorID = " & Vendor_ID
            objDBO.SQLQuery = sSQL
            objSQLCmd.CommandText = sSQL
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then
                ' Because the query is SELECT *, Item(0) depends on the column order of the
                ' Vendors table. Reordering the table's columns changes what this method returns.
                VendorInfo = objDS.Tables(0).Rows(0).Item(0).ToString
            End If

        Catch ex As Exception

            ' Callers receive a plain Exception holding only the original message, not the
            ' original exception type or its stack trace.
            Throw New Exception(ex.Message)

        Finally
            ' This only drops the reference; nothing here closes or disposes the helper object.
            objDBO = Nothing

        End Try

        Return VendorInfo

    End Function

    ''' <summary>
    ''' Inserts a Vendors row from the twelve text fields, with vendor id 0, account type 'P' and
    ''' six flags set to 0. Returns True whenever the insert does not throw. Unlike save, it does
    ''' not compute a next vendor id.
    ''' </summary>
    Public Shared Function UpdateVendorInfo(ByVal strname As String, ByVal strCompanyname As String, _
                                             ByVal strAddress1 As String, ByVal strCity As String, _
                                             ByVal strState As String, ByVal txtCountry As String, _
                                             ByVal strZip As String, ByVal strphone As String, _
                                             ByVal strextension As String, ByVal strEmail As String, _
                                             ByVal strwebsite As String, ByVal strfax As String) As Boolean


        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim sbSQL As StringBuilder

        Dim VendorID As Integer

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        sbSQL = New StringBuilder
        VendorID = 0

        Try
            sbSQL.Clear()
            sbSQL.Append(" INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_txt_CompanyName, ven_txt_Address1, ")
            sbSQL.Append(" ven_txt_city, ven_txt_state, ven_num_countrycode, ven_txt_zipcode, ")
            sbSQL.Append(" ven_txt_telephone, ven_txt_phoneextension, ven_txt_EmailAddr, ven_txt_website, ven_txt_fax, ")
            sbSQL.Append(" ven_txt_AccountType, ven_bln_PublicVendor, ven_bln_ExcludeAutoMonthlyRenewal, ven_bln_ExemptSalesTax, ven_bln_ExemptSecondTax, ven_bln_ExemptLateFee, ven_bln_ExemptResaleNo ) ")
            ' Every text value passes through SqlEscape, so embedded apostrophes are doubled. The
            ' country argument fills ven_num_countrycode as a quoted literal, which SQL Server
            ' converts to the column's type.
            sbSQL.Append(" VALUES (" & VendorID & ", '" & SqlEscape(strname) & "', '" & SqlEscape(strCompanyname) & "', '" & SqlEscape(strAddress1) & "', ")
            sbSQL.Append(" '" & SqlEscape(strCity) & "','" & SqlEscape(strState) & "','" & SqlEscape(txtCountry) & "','" & SqlEscape(strZip) & "', ")
            sbSQL.Append(" '" & SqlEscape(strphone) & "','" & SqlEscape(strextension) & "','" & SqlEscape(strEmail) & "','" & SqlEscape(strwebsite) & "','" & SqlEscape(strfax) & "', ")
            ' Fixed defaults: account type 'P', and the public, auto-renewal, tax, late-fee and
            ' resale flags all 0.
            sbSQL.Append(" 'P',0,0,0,0,0,0)")
            objDBO.SQLQuery = sbSQL.ToString
            objDBO.ExecuteQuery()

        Catch ex As Exception

            Throw New Exception(ex.Message)

        Finally
            objDBO = Nothing

        End Try

        Return True

    End Function
    ''' <summary>
    ''' Returns ven_cur_OnAccount for the vendor as raw column text, without currency formatting.
    ''' Returns "0" when the vendor does not exist.
    ''' </summary>
    Public Shared Function GetVendorBalanceDue(ByVal VendorID As Integer) As String

        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sSQL As String

        Dim BalDue As String = String.Empty

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand

        Try
            ' Only the on-account column is selected, aliased BalDue, so Item(0) below is that
            ' amount.
            sSQL = " SELECT Vendors.ven_cur_OnAccount AS BalDue " & _
                   " FROM Vendors " & _
                   " WHERE Vendors.ven_seq_VendorID = " & VendorID
            objDBO.SQLQuery = sSQL
            objSQLCmd.CommandText = sSQL
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then
                BalDue = objDS.Tables(0).Rows(0).Item(0).ToString
            Else
                ' The Integer 0 is converted to the string "0" on assignment.
                BalDue = 0
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        Finally
            objDBO = Nothing

        End Try

        Return BalDue

    End Function
    ''' <summary>
    ''' Proposes the next receipt id as one more than the highest AccountReceipts id; for example, a
    ''' highest id of 120 gives "121". The value is only read, and nothing is reserved.
    ''' </summary>
    Public Shared Function GetNextAccRptID() As String

        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sSQL As String

        ' Assigning the Integer 0 to a String stores "0".
        Dim ArptID As String = 0

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand

        Try
            ' An aggregate without GROUP BY always returns exactly one row. On an empty table, the
            ' value comes from a NULL MAX rather than from the "0" default.
            sSQL = " SELECT MAX(AccountReceipts.arc_Seq_AccountReceiptID) + 1  AS NextID " & _
                   " FROM AccountReceipts "

            objDBO.SQLQuery = sSQL
            objSQLCmd.CommandText = sSQL
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then
                ArptID = objDS.Tables(0).Rows(0).Item(0).ToString
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        Finally
            objDBO = Nothing

        End Try

        Return ArptID

    End Function

    ''' <summary>
    ''' Returns True when at least one vendor has exactly this e-mail address. Case and
    ''' trailing-space handling follow the database collation.
    ''' </summary>
    Public Shared Function CheckEmailExists(ByVal Email_ID As String) As Boolean

        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet

        objDBO = New clsDBFunctions()
        objDS = New DataSet

        Try
            ' The address is quote-escaped and compared for equality, not with LIKE.
            Dim SQL As String = "SELECT * FROM Vendors WHERE Vendors.ven_txt_EmailAddr = '" + SqlEscape(Email_ID) + "'"
            objDBO.SQLQuery = SQL
            objDBO.GetDataSet(objDS)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objDBO = Nothing
        End Try

        ' The row count is examined after Finally, so a failed query has already rethrown before
        ' reaching this test.
        If objDS.Tables(0).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Inserts a vendor with the next id (highest existing id plus one, from GetMaxVendorid) and
    ''' the same fixed defaults as UpdateVendorInfo. Returns True when no exception occurs.
    ''' </summary>
    Public Shared Function save(ByVal strname As String, ByVal strCompanyname As String, _
                                             ByVal strAddress1 As String, ByVal strCity As String, _
                                             ByVal strState As String, ByVal txtCountry As String, _
                                             ByVal strZip As String, ByVal strphone As String, _
                                             ByVal strextension As String, ByVal strEmail As String, _
                                             ByVal strwebsite As String, ByVal strfax As String) As Boolean
        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet

        Dim strSQL As String
        Dim iVendorID As Integer
        objDBO = New clsDBFunctions()
        objDS = New DataSet

        iVendorID = 0
        ' For example, a current maximum of 41 makes this vendor 42. Reading the maximum and the
        ' insert below are two separate round trips to the database.
        iVendorID = GetMaxVendorid()
        iVendorID = iVendorID + 1

        Try
            strSQL = " INSERT INTO Vendors (ven_seq_VendorId,ven_txt_VendorName,ven_txt_CompanyName,ven_txt_Address1,ven_txt_city,ven_txt_state,ven_num_countrycode,ven_txt_zipcode,ven_txt_telephone,ven_txt_phoneextension,ven_txt_EmailAddr,ven_txt_website,ven_txt_fax,ven_txt_AccountType,ven_bln_PublicVendor,ven_bln_ExcludeAutoMonthlyRenewal,ven_bln_ExemptSalesTax,ven_bln_ExemptSecondTax,ven_bln_ExemptLateFee,ven_bln_ExemptResaleNo)  VALUES (" & iVendorID & ",'" & SqlEscape(strname) & "','" & SqlEscape(strCompanyname) & "','" & SqlEscape(strAddress1) & "','" & SqlEscape(strCity) & "','" & SqlEscape(strState) & "','" & SqlEscape(txtCountry) & "','" & SqlEscape(strZip) & "','" & SqlEscape(strphone) & "','" & SqlEscape(strextension) & "','" & SqlEscape(strEmail) & "','" & SqlEscape(strwebsite) & "','" & SqlEscape(strfax) & "','P',0,0,0,0,0,0)"
            objDBO.SQLQuery = strSQL
            objDBO.ExecuteQuery()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objDBO = Nothing
        End Try

        Return True


    End Function
    ''' <summary>
    ''' Returns the id of a vendor with the given e-mail. The value is whatever ExecuteScalar yields
    ''' for the query, converted to Integer on assignment.
    ''' </summary>
    Public Shared Function GetVendorIdByEmail(ByVal stremail As String) As Integer


        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        objDBO = New clsDBFunctions()
        objDS = New DataSet
        Dim str As String
        Dim iVendorId As Integer
        iVendorId = 0
        Try
            ' The address is compared for equality after escaping. If several vendors share it,
            ' which id comes back depends on the row order the server returns.
            str = "SELECT ven_seq_VendorId FROM  Vendors WHERE ven_txt_EmailAddr='" & SqlEscape(stremail) & "'"
            objDBO.SQLQuery = str
            iVendorId = objDBO.ExecuteScalar(str)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objDBO = Nothing
        End Try
        Return iVendorId


    End Function


    ''' <summary>
    ''' Looks up a vendor by exact vendor name through a DataSet. Returns the first matching row's
    ''' id, or 0 when no vendor matches.
    ''' </summary>
    Public Shared Function GetVendorIdByVendorNameForOutSideBooths(ByVal StrVendorName As String) As Integer


        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        objDBO = New clsDBFunctions()
        objDS = New DataSet
        Dim objSQLCmd As SqlCommand
        objSQLCmd = New SqlCommand

        Dim str As String
        Dim iVendorId As Integer
        iVendorId = 0
        Try
            ' Exact equality on ven_txt_VendorName; the name is quote-escaped.
            str = "SELECT ven_seq_VendorId FROM  Vendors WHERE ven_txt_VendorName='" & SqlEscape(StrVendorName) & "'"
            objDBO.SQLQuery = str
            objSQLCmd.CommandText = str
            objDBO.GetDataSet(objDS, objSQLCmd)
            If objDS.Tables(0).Rows.Count > 0 Then
                ' The id text converts implicitly to Integer here.
                iVendorId = objDS.Tables(0).Rows(0).Item(0).ToString
            Else
                iVendorId = 0
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objDBO = Nothing
        End Try
        Return iVendorId


    End Function

    ''' <summary>
    ''' Returns the highest ven_seq_VendorId. save adds one to this value to form a new vendor id.
    ''' </summary>
    Public Shared Function GetMaxVendorid() As Integer


        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        objDBO = New clsDBFunctions()
        objDS = New DataSet
        Dim str As String
        Dim MaxVendorId As Integer
        MaxVendorId = 0
        Try
            ' MAX returns one row even when the table is empty.
            str = "SELECT MAX(ven_seq_VendorId) FROM Vendors"
            objDBO.SQLQuery = str
            MaxVendorId = objDBO.ExecuteScalar(str)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objDBO = Nothing
        End Try

        Return MaxVendorId


    End Function

    ''' <summary>
    ''' Builds today's check-in summary. SearchValue is a vendor id when OptionToken is "1" and a
    ''' booth number when it is "2". The result is either a status phrase or
    ''' "balance:vendor---booth: type: rental;...". For markets whose name contains a given word,
    ''' each booth also carries a charge, and a "---" total is appended.
    ''' </summary>
    Public Shared Function GetCheckInDetails(ByVal SearchValue As String, ByVal OptionToken As String) As String
        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sSQL As String
        Dim iRowCounter As Integer
        Dim sb As StringBuilder
        Dim RetString As String
        Dim BoothNo As String
        Dim BoothType As String
        Dim BoothRentalType As String
        Dim VendorID As String
        Dim checkInstring As String = String.Empty
        Dim strBookingdetailsString As String = String.Empty
        Dim BoothNumber As String = String.Empty
        Dim strVendorId As String = String.Empty
        Dim strDate As String = String.Empty
        Dim strBoothtype As String = String.Empty
        Dim strBoothStatus As String = String.Empty
        Dim strBoothCharge As String = String.Empty
        Dim Total As Double = 0.0
        Dim FormatedCharge As String = String.Empty
        Dim Charge As String
        Dim MarketName As String
        Dim checkin As String
        Dim CeckIn_BoothBookedDay As String

        ' Escaped once here, because every query below embeds SearchValue inside quotes.
        SearchValue = SqlEscape(SearchValue)

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand
        iRowCounter = 0
        sb = New StringBuilder
        RetString = String.Empty
        BoothNo = String.Empty
        BoothType = String.Empty
        BoothRentalType = String.Empty
        VendorID = String.Empty
        Try
            ' Weekday with vbSunday numbers Sunday 1 through Saturday 7. A ValidateMarketDay
            ' result of 0 or less skips all searches and returns the not-a-market-day message.
            If ValidateMarketDay(Weekday(Now, vbSunday)) > 0 Then
                MarketName = FetchMarketName()

                ' OptionToken is a String compared with enum values, so the match relies on
                ' late-bound conversion of the text to a number.
                Select Case OptionToken   'Select Case (Option)
                    Case SearchType.Vendor 'Case 1 (Check In/Out)  READ Data 

                        '01. Validate Vendor ID
                        strVendorId = ValidateVendorID(SearchValue)
                        ' Either rejection marker from ValidateVendorID ends the call before any
                        ' balance or booth query runs.
                        If strVendorId = "False" Or strVendorId = String.Empty Then
                            RetString = "Invaild Vendor Id"
                            Return RetString
                        End If

                        '02. Get Vendor's Account Balance

                        sb.Clear()
                        ' The vendor id is compared as a quoted literal, which SQL Server converts
                        ' to the column's type.
                        sb.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & SearchValue & "'")
                        objDBO.SQLQuery = sb.ToString
                        objSQLCmd.CommandText = sb.ToString
                        objDBO.GetDataSet(objDS, objSQLCmd)
                        If objDS.Tables(0).Rows.Count > 0 Then
                            ' The stored on-account amount is negated before display. Under a
                            ' dollar culture, an on-account value of 25 becomes -25 and shows as
                            ' ($25.00), because negatives use parentheses. A value of -40 shows as
                            ' $40.00. A NULL balance makes CDbl fail, which the outer handler
                            ' turns into "Try Again".
                            RetString = RetString & FormatCurrency(CStr(CDbl(objDS.Tables(0).Rows(0).Item(0).ToString) * -1), 2, , vbTrue, vbTrue) & ":"
                        End If
                        ' "---" separates the vendor header from the booth list that follows.
                        RetString = RetString & strVendorId & "---"
                        '03. Get the List of Booths To Be Rented
                        sb.Clear()
                        sb.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description ")
                        ' For a market whose name contains this word, two extra charge columns are
                        ' selected. Their names come from today's abbreviated month and day: a
                        ' Tuesday in March gives awrc_cur_MarTueCharge and wrc_cur_MarTueCharge.
                        ' ToString("MMM") and ToString("ddd") follow the current culture, so the
                        ' column names exist only when that culture yields these abbreviations.
                        If MarketName.Contains("Coliseum") Then
                            CeckIn_BoothBookedDay = DateTime.Today.ToString("MMM")
                            checkin = DateTime.Today.ToString("ddd")
                            ' In the loop below, Item(3) is the awrc column and Item(4) the wrc
                            ' column. ISNULL turns a missing charge into 0.00.
                            sb.Append(" , ISNULL(WeeklyRentalCharges.awrc_cur_" & CeckIn_BoothBookedDay & checkin & "Charge, '0.00') ")
                            sb.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & CeckIn_BoothBookedDay & checkin & "Charge, '0.00') ")
                        End If
                        sb.Append(" FROM BoothRentalDates ")
                        sb.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                        If MarketName.Contains("Coliseum") Then
                            ' The WeeklyRentalCharges join is added under the same condition as
                            ' the charge columns that reference it. The SELECT list and this join
                            ' must therefore change together.
                            sb.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                        End If
                        sb.Append(" WHERE brd_num_VendorId = '" & SearchValue & "'")
                        ' Excludes booths this vendor has already checked in today. The inner date
                        ' test strips the time by converting the check-in date to style-101
                        ' (mm/dd/yyyy) text and back.
                        sb.Append(" and BoothRentaldates.brd_txt_BoothNumber not in (SELECT vci_txt_BoothNumber ")
                        sb.Append(" FROM VendorCheckIn WHERE vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = CONVERT(VarChar(12), GETDATE(), 101)  ) ")
                        sb.Append(" AND brd_num_DeletionLog = 0 ")
                        sb.Append(" AND brd_bln_Vacation = 0 ")
                        sb.Append(" AND brd_bln_Absentee = 0 ")
                        ' Both sides are style-101 text, so this compares only the calendar day of
                        ' the rental date with the server's current day.
                        sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                        ' The literal, including its double space, must match the market name
                        ' exactly. For that market, only rental type id 2 is listed.
                        If MarketName.Contains("Orange County  Market Place") Then
                            sb.Append("   AND ren_num_RentalTypeId = 2 ")
                        End If
                        objDBO.SQLQuery = sb.ToString
                        objSQLCmd.CommandText = sb.ToString
                        objDBO.GetDataSet(objDS, objSQLCmd)
                        If objDS.Tables(0).Rows.Count > 0 Then
                            For iRowCounter = 0 To objDS.Tables(0).Rows.Count - 1
                                BoothNo = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                                BoothType = objDS.Tables(0).Rows(iRowCounter).Item(1).ToString
                                BoothRentalType = objDS.Tables(0).Rows(iRowCounter).Item(2).ToString
                                If MarketName.Contains("Coliseum") Then
                                    ' Monthly rentals take the awrc charge (Item 3) and weekly
                                    ' rentals the wrc charge (Item 4). Any other rental
                                    ' description is charged 0.00.
                                    If BoothRentalType.Equals("Monthly") Then
                                        Charge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(3).ToString, 2, , vbTrue, vbTrue)
                                    ElseIf BoothRentalType.Equals("Weekly") Then
                                        Charge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(4).ToString, 2, , vbTrue, vbTrue)
                                    Else
                                        Charge = FormatCurrency("0.00", 2, , vbTrue, vbTrue)
                                    End If
                                    Total += Convert.ToDouble(Charge.ToString().Replace("$", ""))
                                    ' Each booth appends "number: type: rental: charge;". A caller
                                    ' splits the list on ";" and then on ": ".
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ": " & Charge & ";"
                                Else
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ";"
                                End If

                            Next
                            If MarketName.Contains("Coliseum") Then
                                ' The grand total follows a second "---", giving three sections:
                                ' header, booth list and total.
                                RetString = RetString & "---" & Convert.ToString(FormatCurrency(Total, 2, , vbTrue, vbTrue))
                            End If

                        Else
                            ' This replaces the header already built, so the caller receives only
                            ' the status phrase.
                            RetString = "No Booths Booked"
                            Return RetString
                        End If

                    ' Booth search: the vendor is identified from today's rental of the given
                    ' booth number.
                    Case SearchType.Booth  'Case 2 (Check In/Out)  READ Data 

                        Try
                            '01. Validate Booth Name

                            '02. Get Vendor Id

                            sb.Clear()
                            sb.Append(" SELECT brd_num_VendorId ")
                            sb.Append(" FROM BoothRentaldates ")
                            sb.Append(" WHERE brd_txt_BoothNumber = '" & SearchValue & "'")
                            sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)
                            If objDS.Tables(0).Rows.Count > 0 Then
                                ' iRowCounter is still 0 here, so this reads the first row. If
                                ' several rows exist for the booth today, the others are ignored.
                                VendorID = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                            Else
                                RetString = "Booth Not Booked For Today"
                                Return RetString
                            End If

                            '03. Get Vendor's Account Balance
                            sb.Clear()
                            ' The same DataSet object is reused for this query, and Tables(0) is
                            ' read again below.
                            sb.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & VendorID & "'")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)
                            If objDS.Tables(0).Rows.Count > 0 Then
                                ' Same negated-balance formatting as the vendor search. The
                                ' balance is added before the vendor is validated, but a rejected
                                ' id replaces RetString entirely.
                                RetString = RetString & FormatCurrency(CStr(CDbl(objDS.Tables(0).Rows(0).Item(0).ToString) * -1), 2, , vbTrue, vbTrue) & ":"
                            End If

                            '04. Validate the Vendor ID
                            strVendorId = ValidateVendorID(VendorID)
                            If strVendorId = "False" Or strVendorId = String.Empty Then
                                RetString = "Invaild Vendor Id"
                                Return RetString
                            End If
                            '05. Return the Info

                            RetString = RetString & strVendorId & "---"

                            '03. Get Booths To Be Rented
                            sb.Clear()
                            ' Lists every rental of this booth number today. Unlike the vendor
                            ' search, there are no charges and no filter for booths already
                            ' checked in.
                            sb.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description ")
                            sb.Append(" FROM BoothRentalDates ")
                            sb.Append(" INNER JOIN RentalType on ren_num_RentalTypeId = brd_num_RentalType ")
                            sb.Append(" WHERE brd_txt_BoothNumber = '" & SearchValue & "'")
                            sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)
                            If objDS.Tables(0).Rows.Count > 0 Then
                                For iRowCounter = 0 To objDS.Tables(0).Rows.Count - 1
                                    BoothNo = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                                    BoothType = objDS.Tables(0).Rows(iRowCounter).Item(1).ToString
                                    BoothRentalType = objDS.Tables(0).Rows(iRowCounter).Item(2).ToString
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ";"
                                Next
                            Else
                                RetString = "No Booths Booked"
                                Return RetString
                            End If

                        Catch ex As Exception
                            ' Any failure inside the booth search is reported as "Try Again"
                            ' instead of propagating.
                            RetString = "Try Again"
                            Return RetString
                        End Try

                    Case SearchType.PaysThrough   'Case (Option) 3 (Check Out)   Write Data

                        Try
                        Catch ex As Exception
                        End Try

                End Select

            Else
                RetString = "Today is not a Market Day"
                Return RetString
            End If
        Catch ex As Exception
            ' Exceptions outside the booth branch, such as a failed vendor or balance query, are
            ' reported the same way.
            RetString = "Try Again"
            Return RetString
        End Try

        Return RetString

    End Function

    ''' <summary>
    ''' A variant of GetCheckInDetails that also lists reservations carried forward. It first loads
    ''' scheduling settings from Sysparms. A vendor search unions three sources, each yielding
    ''' booth, type, rental description, status and charge: bookings whose receipt is not
    ''' reserved-only (status 'B'), weekly reservations still within the allowed number of weeks
    ''' ('R'), and reserved-only bookings for today ('RO'). A booth search takes the vendor from
    ''' today's booking or, failing that, from a weekly reservation.
    ''' </summary>
    Public Shared Function GetCheckInDetails_Belvilio(ByVal SearchValue As String, ByVal OptionToken As String) As String
        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objDSNew As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sSQL As String
        Dim strSQL As String
        Dim iRowCounter As Integer
        Dim sb As StringBuilder
        Dim sbReserved As StringBuilder
        Dim RetString As String
        Dim BoothNo As String
        Dim BoothType As String
        Dim BoothRentalType As String
        Dim VendorID As String
        Dim checkInstring As String = String.Empty
        Dim strBookingdetailsString As String = String.Empty
        Dim BoothNumber As String = String.Empty
        Dim strVendorId As String = String.Empty
        Dim strDate As String = String.Empty
        Dim strBoothtype As String = String.Empty
        Dim strBoothStatus As String = String.Empty
        Dim strBoothCharge As String = String.Empty
        Dim Total As Double = 0.0
        Dim FormatedCharge As String = String.Empty
        Dim Charge As String
        Dim MarketName As String
        Dim checkin As String
        Dim CeckIn_BoothBookedDay As String
        Dim strMonthName As String
        Dim strDayName As String

        Dim dtToday As Date
        Dim strToday As String
        Dim strDayLastWeek As String
        Dim strDAyNextWeek As String
        Dim dtQuery As Date
        Dim dsReservedDays As DataSet
        Dim strWeekDays As String
        Dim intMaxReservedWks As Integer
        Dim intMaxReservedMons As Integer
        Dim intBookingWeeks As Integer
        Dim intWeekendday As Integer
        Dim intCurrentWeekDay As Integer
        Dim strCurMonth As String
        Dim strCurDay As String
        Dim dsSysparams As DataSet

        SearchValue = SqlEscape(SearchValue)

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand
        iRowCounter = 0
        sb = New StringBuilder
        RetString = String.Empty
        BoothNo = String.Empty
        BoothType = String.Empty
        BoothRentalType = String.Empty
        VendorID = String.Empty
        ' Today's abbreviated month and day form the charge-column suffix; for example, "Mar" and
        ' "Tue" give wrc_cur_MarTueCharge.
        strMonthName = DateTime.Today.ToString("MMM")
        strDayName = DateTime.Today.ToString("ddd")

        dsSysparams = New DataSet()
        ' The code below reads these columns by position. Items 2 to 8 are the Sunday-to-Saturday
        ' flags, and items 9 to 12 are the four numeric settings.
        strSQL = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths,  spm_num_MaxBookingWeeks,spm_num_WeekEndDay FROM Sysparms"
        objDBO.SQLQuery = strSQL
        objSQLCmd.CommandText = strSQL
        ' This runs before the outer Try, so a failure loading Sysparms propagates to the caller
        ' instead of becoming "Try Again".
        objDBO.GetDataSet(dsSysparams, objSQLCmd)
        If dsSysparams.Tables(0).Rows.Count > 0 Then
            ' Builds a comma list of enabled market days, numbered Sunday 1 to Saturday 7. With
            ' Sunday, Wednesday and Saturday enabled the result is "1,4,7". With Saturday off, the
            ' list ends in a comma, such as "1,4,". IIf evaluates every argument, so each CBool
            ' runs regardless of the others.
            strWeekDays = IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(2)), CStr(1) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(3)), CStr(2) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(4)), CStr(3) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(5)), CStr(4) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(6)), CStr(5) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(7)), CStr(6) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(8)), 7, "")
            ' A NULL setting falls back to 0; otherwise the value converts implicitly to Integer.
            ' The same rule applies to the next three settings.
            If dsSysparams.Tables(0).Rows(0).Item(9).ToString = "" Then
                intMaxReservedWks = 0
            Else
                intMaxReservedWks = dsSysparams.Tables(0).Rows(0).Item(9)
            End If
            If dsSysparams.Tables(0).Rows(0).Item(10).ToString = "" Then
                intMaxReservedMons = 0
            Else
                intMaxReservedMons = dsSysparams.Tables(0).Rows(0).Item(10)
            End If
            If dsSysparams.Tables(0).Rows(0).Item(11).ToString = "" Then
                intBookingWeeks = 0
            Else
                intBookingWeeks = dsSysparams.Tables(0).Rows(0).Item(11)
            End If
            If dsSysparams.Tables(0).Rows(0).Item(12).ToString = "" Then
                intWeekendday = 0
            Else
                intWeekendday = dsSysparams.Tables(0).Rows(0).Item(12)
            End If
        End If
        ' Only the rows are cleared; the variables above already hold every setting that is
        ' needed.
        dsSysparams.Clear()
        Try
            If ValidateMarketDay(Weekday(Now, vbSunday)) > 0 Then
                MarketName = FetchMarketName()

                Select Case OptionToken   'Select Case (Option)
                    Case SearchType.Vendor 'Case 1 (Check In/Out)  READ Data 

                        '01. Validate Vendor ID
                        strVendorId = ValidateVendorID(SearchValue)
                        If strVendorId = "False" Or strVendorId = String.Empty Then
                            RetString = "Invaild Vendor Id"
                            Return RetString
                        End If

                        '02. Get Vendor's Account Balance

                        sb.Clear()
                        sb.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & SearchValue & "'")
                        objDBO.SQLQuery = sb.ToString
                        objSQLCmd.CommandText = sb.ToString
                        objDBO.GetDataSet(objDS, objSQLCmd)
                        If objDS.Tables(0).Rows.Count > 0 Then
                            RetString = RetString & FormatCurrency(CStr(CDbl(objDS.Tables(0).Rows(0).Item(0).ToString) * -1), 2, , vbTrue, vbTrue) & ":"
                        End If
                        RetString = RetString & strVendorId & "---"
                        '03. Get the List of Booths To Be Rented
                        dtToday = Date.Now.Date
                        ' MM/dd/yyyy text that the queries below compare with datetime columns, so
                        ' the server must read this format month-first.
                        strToday = dtToday.ToString("MM/dd/yyyy")
                        ' Computes the start of the current week. When the week-end-day setting
                        ' equals CheckWeekDay.Monday, Weekday counts from Monday; otherwise from
                        ' Sunday. On a Wednesday, the Sunday-based Weekday is 4, so 3 days are
                        ' subtracted, giving Sunday; the Monday-based value is 3, giving Monday.
                        ' Only the date part survives the MM/dd/yyyy format below.
                        dtQuery = DateAdd(DateInterval.Day, -Weekday(Date.Now, IIf(intWeekendday = CheckWeekDay.Monday, vbMonday, vbSunday)) + 1, Date.Now)
                        strDayLastWeek = dtQuery.ToString("MM/dd/yyyy")
                        intCurrentWeekDay = Weekday(Date.Now, vbSunday)
                        sbReserved = New StringBuilder
                        sbReserved.Clear()
                        ' Reserved-only bookings for today, with status 'RO' and today's weekly
                        ' charge. This text is used twice: once as a subquery that keeps those
                        ' booths out of the weekly-reservation list, and once as the last UNION
                        ' branch.
                        sbReserved.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'RO' as BoothStatus   ")

                        CeckIn_BoothBookedDay = DateTime.Today.ToString("MMM")
                        checkin = DateTime.Today.ToString("ddd")
                        sbReserved.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & CeckIn_BoothBookedDay & checkin & "Charge, '0.00') as WeekRentalCharge ")
                        sbReserved.Append(" FROM BoothRentalDates ")
                        sbReserved.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                        sbReserved.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
                        sbReserved.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                        sbReserved.Append(" WHERE brd_num_VendorId = '" & SearchValue & "'")
                        sbReserved.Append(" AND brd_num_DeletionLog = 0 ")
                        sbReserved.Append(" AND brd_bln_Vacation = 0 ")
                        sbReserved.Append(" AND brd_bln_Absentee = 0 ")
                        sbReserved.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                        sbReserved.Append(" and arc_bln_ReservedOnly='True' ")
                        sbReserved.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "') ")
                        sb.Clear()
                        ' Bookings whose receipt is not reserved-only, with status 'B' and a fixed
                        ' '0.00' charge. This keeps every UNION branch at the same five columns.
                        sb.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'B' as BoothStatus, '0.00' as WeekRentalCharge  ")
                        sb.Append(" FROM BoothRentalDates ")
                        sb.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                        sb.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
                        ' For the named market this join selects no columns; it only limits rows
                        ' to booth types that have a charge row.
                        If MarketName.Contains("Coliseum") Then
                            sb.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                        End If
                        sb.Append(" WHERE brd_num_VendorId = '" & SearchValue & "'")
                        sb.Append(" AND brd_num_DeletionLog = 0 ")
                        sb.Append(" AND brd_bln_Vacation = 0 ")
                        sb.Append(" AND brd_bln_Absentee = 0 ")
                        sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                        sb.Append(" and arc_bln_ReservedOnly='False' ")
                        sb.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "') ")
                        sb.Append(" UNION all ")
                        ' The inner query selects the vendor's reserved weekly rentals that fall
                        ' on today's weekday and whose week started before this week, but no more
                        ' than MaxReservedWeeks weeks earlier. It drops booths that are on hold
                        ' today, booths absent today, and booths taken by a later combined
                        ' monthly, weekly, combined weekly, monthly or daily rental. The outer
                        ' select adds today's weekly charge by booth type.
                        sb.Append(" Select brd_txt_BoothNumber,brd_txt_BoothType,ren_txt_Description,BoothStatus,wrc_cur_" & strMonthName & strDayName & "Charge as WeekRentalCharge from ( ")
                        sb.Append(" SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, wrn_txt_BoothType AS brd_txt_BoothType,'Weekly' as ren_txt_Description,'R' as BoothStatus ")
                        sb.Append(" FROM Products,WeeklyRentals AS ResW WHERE  wrn_num_VendorId  =  '" & SearchValue & "' AND wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")
                        sb.Append(" VendorCheckIn WHERE vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "' AND vci_bln_OtherItem='False') ")
                        sb.Append(" AND  Products.prd_seq_ProductId = wrn_num_ProductId AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" & strToday & "' ")
                        ' Week-start arithmetic: with MaxReservedWeeks 4, a reservation whose week
                        ' began three weeks before this week's start passes, since its start is
                        ' earlier and start plus 28 days reaches this week. One that began five
                        ' weeks back fails.
                        sb.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & strDayLastWeek & "' AND DateAdd(d," & (7 * intMaxReservedWks) & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & strDayLastWeek & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" & Weekday(CDate(strToday), vbSunday) & "' ")
                        sb.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & strToday & "' ")
                        sb.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
                        ' Style 121 text begins "yyyy-mm". Cutting it to varchar(7) and removing
                        ' the dash gives yyyymm, which compares with the six-character
                        ' RentalYearMonth text.
                        sb.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
                        ' Both BETWEEN bounds equal today, so the three tests together accept any
                        ' rental whose start-to-end span contains today.
                        sb.Append(" AND cmr_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & strToday & "' AND '" & strToday & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & strToday & "' AND '" & strToday & "') OR (cmr_dtm_RentalStartdate<='" & strToday & "' AND cmr_dtm_RentalEnddate>='" & strToday & "'))) ")
                        sb.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
                        sb.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & strDayLastWeek & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
                        sb.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
                        ' WeekdayName with vbSunday yields the full day name in the current
                        ' culture, such as "Tuesday", which selects the matching cwr_bln_ flag
                        ' column.
                        sb.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(CDate(strToday), vbSunday), False, vbSunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & strDayLastWeek & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
                        sb.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ")
                        sb.Append(" mrn_bln_" & WeekdayName(Weekday(CDate(strToday), vbSunday), False, vbSunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & strToday & "' AND '" & strToday & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & strToday & "' AND '" & strToday & "') OR  ")
                        sb.Append(" (mrn_dtm_RentalStartdate<='" & strToday & "' AND mrn_dtm_RentalEnddate>='" & strToday & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
                        sb.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" & strToday & "' AND drn_num_DeletionLog = 0)  ")
                        sb.Append(" and wrn_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "') ")
                        ' Excludes booths already present as reserved-only today, so no booth is
                        ' listed twice.
                        sb.Append(" and wrn_txt_BoothNumber not in (SELECT brd_txt_BoothNumber from (")
                        sb.Append(sbReserved)

                        sb.Append(")as x)")
                        ' Collapses several reservation rows for the same booth and type into one.
                        sb.Append(" GROUP BY wrn_txt_BoothNumber,wrn_txt_BoothType, wrn_txt_BoothType")
                        sb.Append(" ) as ResX inner join WeeklyRentalCharges on wrc_txt_BoothType=ResX.brd_txt_BoothType")
                        sb.Append(" UNION all ")
                        ' Final branch: the reserved-only rows themselves.
                        sb.Append(sbReserved)
                        objDBO.SQLQuery = sb.ToString
                        objSQLCmd.CommandText = sb.ToString
                        objDBO.GetDataSet(objDS, objSQLCmd)
                        If objDS.Tables(0).Rows.Count > 0 Then
                            For iRowCounter = 0 To objDS.Tables(0).Rows.Count - 1
                                BoothNo = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                                BoothType = objDS.Tables(0).Rows(iRowCounter).Item(1).ToString
                                BoothRentalType = objDS.Tables(0).Rows(iRowCounter).Item(2).ToString
                                ' In every branch, Item(4) is the charge column and Item(3) the
                                ' status.
                                FormatedCharge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(4).ToString, 2, , vbTrue, vbTrue)
                                ' For the named market, each charge is added to a running total.
                                ' Descriptions other than Monthly or Weekly count as 0.00.
                                If MarketName.Contains("Coliseum") Then
                                    If BoothRentalType.Equals("Monthly") Then
                                        Charge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(4).ToString, 2, , vbTrue, vbTrue)
                                    ElseIf BoothRentalType.Equals("Weekly") Then
                                        Charge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(4).ToString, 2, , vbTrue, vbTrue)
                                    Else
                                        Charge = FormatCurrency("0.00", 2, , vbTrue, vbTrue)
                                    End If
                                    Total += Convert.ToDouble(Charge.ToString().Replace("$", ""))
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ": " & Charge & ";"
                                Else
                                    ' Other markets append the status and charge instead: "number:
                                    ' type: rental: status: charge;".
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ": " & objDS.Tables(0).Rows(iRowCounter).Item(3).ToString & ": " & FormatedCharge & ";"
                                End If

                            Next
                            If MarketName.Contains("Coliseum") Then
                                RetString = RetString & "---" & Convert.ToString(FormatCurrency(Total, 2, , vbTrue, vbTrue))
                            End If

                        Else
                            ' When no rows remain, a check-in row for today tells an already
                            ' checked-in vendor apart from one with no bookings.
                            sb.Clear()
                            sb.Append(" select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "' ")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)

                            If objDS.Tables(0).Rows.Count > 0 Then
                                RetString = "Vendor Already Checked In"
                                Return RetString
                            Else
                                RetString = "No Booths Booked"
                                Return RetString
                            End If

                        End If

                    ' Booth search. If the booth has no booking today, VendorID becomes "0" and
                    ' the vendor is taken later from the weekly-reservation result.
                    Case SearchType.Booth  'Case 2 (Check In/Out)  READ Data 

                        Try
                            '01. Validate Booth Name

                            '02. Get Vendor Id

                            sb.Clear()
                            sb.Append(" SELECT brd_num_VendorId ")
                            sb.Append(" FROM BoothRentaldates ")
                            sb.Append(" WHERE brd_txt_BoothNumber = '" & SearchValue & "'")
                            sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)
                            If objDS.Tables(0).Rows.Count > 0 Then
                                ' iRowCounter is still 0 here, so this reads the first row.
                                VendorID = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                            Else
                                VendorID = "0"
                            End If
                            If Not VendorID.Equals("0") Then

                                '03. Get Vendor's Account Balance
                                sb.Clear()
                                sb.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & VendorID & "'")
                                objDBO.SQLQuery = sb.ToString
                                objSQLCmd.CommandText = sb.ToString
                                objDBO.GetDataSet(objDS, objSQLCmd)
                                If objDS.Tables(0).Rows.Count > 0 Then
                                    RetString = RetString & FormatCurrency(CStr(CDbl(objDS.Tables(0).Rows(0).Item(0).ToString) * -1), 2, , vbTrue, vbTrue) & ":"
                                End If

                                '04. Validate the Vendor ID
                                strVendorId = ValidateVendorID(VendorID)
                                If strVendorId = "False" Or strVendorId = String.Empty Then
                                    RetString = "Invaild Vendor Id"
                                    Return RetString
                                End If
                                '05. Return the Info

                                RetString = RetString & strVendorId & "---"

                                '03. Get Booths To Be Rented
                                sb.Clear()
                                ' Six columns, with the vendor id inlined as a literal, to match
                                ' the weekly-reservation branch that is unioned after it.
                                sb.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'B' as BoothStatus, " & VendorID & " as wrn_num_VendorId,'0.00' as WeekRentalCharge  ")
                                sb.Append(" FROM BoothRentalDates ")
                                sb.Append(" INNER JOIN RentalType on ren_num_RentalTypeId = brd_num_RentalType ")
                                sb.Append(" WHERE brd_txt_BoothNumber = '" & SearchValue & "'")
                                sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")

                            End If
                            dtToday = Date.Now.Date
                            strToday = dtToday.ToString("MM/dd/yyyy")
                            dtQuery = DateAdd(DateInterval.Day, -Weekday(Date.Now, IIf(intWeekendday = CheckWeekDay.Monday, vbMonday, vbSunday)) + 1, Date.Now)
                            strDayLastWeek = dtQuery.ToString("MM/dd/yyyy")
                            intCurrentWeekDay = Weekday(Date.Now, vbSunday)
                            ' Appends the reservation query as a second UNION branch or, when no
                            ' booking was found, makes it the only query.
                            If Not VendorID.Equals("0") Then
                                sb.Append(" UNION all ")
                            Else
                                sb.Clear()
                            End If
                            ' Filters on the booth number instead of the vendor, and carries
                            ' wrn_num_VendorId out as column 4.
                            sb.Append(" Select brd_txt_BoothNumber,brd_txt_BoothType,ren_txt_Description,BoothStatus,wrn_num_VendorId,wrc_cur_" & strMonthName & strDayName & "Charge as WeekRentalCharge from ( ")
                            sb.Append(" SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, wrn_txt_BoothType AS brd_txt_BoothType,'Weekly' as ren_txt_Description,'R' as BoothStatus,wrn_num_VendorId ")
                            sb.Append(" FROM Products,WeeklyRentals AS ResW WHERE  wrn_txt_BoothNumber  =  '" & SearchValue & "' AND wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")
                            sb.Append(" VendorCheckIn WHERE vci_txt_BoothNumber = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "' AND vci_bln_OtherItem='False') ")
                            sb.Append(" AND  Products.prd_seq_ProductId = wrn_num_ProductId AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" & strToday & "' ")
                            sb.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & strDayLastWeek & "' AND DateAdd(d," & (7 * intMaxReservedWks) & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & strDayLastWeek & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" & Weekday(CDate(strToday), vbSunday) & "' ")
                            sb.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & strToday & "' ")
                            sb.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
                            sb.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
                            sb.Append(" AND cmr_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & strToday & "' AND '" & strToday & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & strToday & "' AND '" & strToday & "') OR (cmr_dtm_RentalStartdate<='" & strToday & "' AND cmr_dtm_RentalEnddate>='" & strToday & "'))) ")
                            sb.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
                            sb.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & strDayLastWeek & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
                            sb.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
                            sb.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(CDate(strToday), vbSunday), False, vbSunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & strDayLastWeek & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
                            sb.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ")
                            sb.Append(" mrn_bln_" & WeekdayName(Weekday(CDate(strToday), vbSunday), False, vbSunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & strToday & "' AND '" & strToday & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & strToday & "' AND '" & strToday & "') OR  ")
                            sb.Append(" (mrn_dtm_RentalStartdate<='" & strToday & "' AND mrn_dtm_RentalEnddate>='" & strToday & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
                            sb.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" & strToday & "' AND drn_num_DeletionLog = 0)  ")
                            ' The vendor id is part of the grouping, so two vendors reserving the
                            ' same booth produce two rows.
                            sb.Append(" GROUP BY wrn_txt_BoothNumber,wrn_txt_BoothType, wrn_txt_BoothType,wrn_num_VendorId")
                            sb.Append(" ) as ResX inner join WeeklyRentalCharges on wrc_txt_BoothType=ResX.brd_txt_BoothType")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)
                            If objDS.Tables(0).Rows.Count > 0 Then
                                ' When the vendor came only from a reservation, the header is
                                ' built here from the first result row's vendor id. A separate
                                ' DataSet keeps the booth rows in objDS intact for the loop below.
                                If VendorID.Equals("0") Then
                                    VendorID = objDS.Tables(0).Rows(0).Item(4).ToString
                                    sb.Clear()
                                    sb.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & VendorID & "'")
                                    objDSNew = New DataSet()
                                    objDBO.SQLQuery = sb.ToString
                                    objSQLCmd.CommandText = sb.ToString
                                    objDBO.GetDataSet(objDSNew, objSQLCmd)
                                    If objDS.Tables(0).Rows.Count > 0 Then
                                        RetString = RetString & FormatCurrency(CStr(CDbl(objDSNew.Tables(0).Rows(0).Item(0).ToString) * -1), 2, , vbTrue, vbTrue) & ":"
                                    End If

                                    '04. Validate the Vendor ID
                                    strVendorId = ValidateVendorID(VendorID)
                                    If strVendorId = "False" Or strVendorId = String.Empty Then
                                        RetString = "Invaild Vendor Id"
                                        Return RetString
                                    End If
                                    '05. Return the Info

                                    RetString = RetString & strVendorId & "---"
                                End If

                                For iRowCounter = 0 To objDS.Tables(0).Rows.Count - 1
                                    BoothNo = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                                    BoothType = objDS.Tables(0).Rows(iRowCounter).Item(1).ToString
                                    BoothRentalType = objDS.Tables(0).Rows(iRowCounter).Item(2).ToString
                                    ' In this six-column result, Item(5) is the charge and Item(3)
                                    ' the status.
                                    FormatedCharge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(5).ToString, 2, , vbTrue, vbTrue)

                                    ' Format is "number: type: rental:  status: charge;", with two
                                    ' spaces before the status.
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ":  " & objDS.Tables(0).Rows(iRowCounter).Item(3).ToString & ": " & FormatedCharge & ";"
                                Next
                            Else
                                RetString = "No Booths Booked"
                                Return RetString
                            End If

                        Catch ex As Exception
                            RetString = "Try Again"
                            Return RetString
                        End Try

                    Case SearchType.PaysThrough   'Case (Option) 3 (Check Out)   Write Data

                        Try
                        Catch ex As Exception
                        End Try

                End Select

            Else
                RetString = "Today is not a Market Day"
                Return RetString
            End If
        Catch ex As Exception
            RetString = "Try Again"
            Return RetString
        End Try

        Return RetString

    End Function

    ''' <summary>
    ''' A variant that identifies the market by id, where ids "2", "7" and "12" get charges, and
    ''' adds monthly reservations. It loads the same Sysparms settings plus two month-end flags. A
    ''' vendor search unions bookings that are not reserved-only, weekly reservations and
    ''' reserved-only bookings. When MaxReservedMonths is positive, monthly reservations are added
    ''' too. Every branch yields six columns. The booth search works as in GetCheckInDetails.
    ''' </summary>
    Public Shared Function GetCheckInDetails_Symeto(ByVal SearchValue As String, ByVal OptionToken As String) As String
        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sSQL As String
        Dim strSQL As String
        Dim iRowCounter As Integer
        Dim sb As StringBuilder
        Dim sbReserved As StringBuilder
        Dim RetString As String
        Dim BoothNo As String
        Dim BoothType As String
        Dim BoothRentalType As String
        Dim VendorID As String
        Dim checkInstring As String = String.Empty
        Dim strBookingdetailsString As String = String.Empty
        Dim BoothNumber As String = String.Empty
        Dim strVendorId As String = String.Empty
        Dim strDate As String = String.Empty
        Dim strBoothtype As String = String.Empty
        Dim strBoothStatus As String = String.Empty
        Dim strBoothCharge As String = String.Empty
        Dim Total As Double = 0.0
        Dim FormatedCharge As String = String.Empty
        Dim Charge As String
        Dim MarketName As String
        Dim checkin As String
        Dim CeckIn_BoothBookedDay As String
        Dim strMonthName As String
        Dim strDayName As String

        Dim dtToday As Date
        Dim strToday As String
        Dim strDayLastWeek As String
        Dim strDAyNextWeek As String
        Dim dtQuery As Date
        Dim dsReservedDays As DataSet
        Dim strWeekDays As String
        Dim intMaxReservedWks As Integer
        Dim intMaxReservedMons As Integer
        Dim intBookingWeeks As Integer
        Dim intWeekendday As Integer
        Dim intCurrentWeekDay As Integer
        Dim strCurMonth As String
        Dim strCurDayComb As String
        Dim dsSysparams As DataSet
        Dim IsMonthEndDate As Boolean
        Dim isCombMonthEndDate As Boolean

        SearchValue = SqlEscape(SearchValue)

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand
        iRowCounter = 0
        sb = New StringBuilder
        RetString = String.Empty
        BoothNo = String.Empty
        BoothType = String.Empty
        BoothRentalType = String.Empty
        VendorID = String.Empty
        strMonthName = DateTime.Today.ToString("MMM")
        strDayName = DateTime.Today.ToString("ddd")
        strCurMonth = String.Empty
        strCurDayComb = String.Empty

        dsSysparams = New DataSet()
        strSQL = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths,  spm_num_MaxBookingWeeks,spm_num_WeekEndDay FROM Sysparms"
        objDBO.SQLQuery = strSQL
        objSQLCmd.CommandText = strSQL
        objDBO.GetDataSet(dsSysparams, objSQLCmd)
        If dsSysparams.Tables(0).Rows.Count > 0 Then
            strWeekDays = IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(2)), CStr(1) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(3)), CStr(2) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(4)), CStr(3) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(5)), CStr(4) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(6)), CStr(5) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(7)), CStr(6) & ",", "") & IIf(CBool(dsSysparams.Tables(0).Rows(0).Item(8)), 7, "")
            If dsSysparams.Tables(0).Rows(0).Item(9).ToString = "" Then
                intMaxReservedWks = 0
            Else
                intMaxReservedWks = dsSysparams.Tables(0).Rows(0).Item(9)
            End If
            If dsSysparams.Tables(0).Rows(0).Item(10).ToString = "" Then
                intMaxReservedMons = 0
            Else
                intMaxReservedMons = dsSysparams.Tables(0).Rows(0).Item(10)
            End If
            If dsSysparams.Tables(0).Rows(0).Item(11).ToString = "" Then
                intBookingWeeks = 0
            Else
                intBookingWeeks = dsSysparams.Tables(0).Rows(0).Item(11)
            End If
            If dsSysparams.Tables(0).Rows(0).Item(12).ToString = "" Then
                intWeekendday = 0
            Else
                intWeekendday = dsSysparams.Tables(0).Rows(0).Item(12)
            End If
            ' Each month-end flag defaults to False when NULL. The flags decide whether
            ' ApplicableRentalMonth consults MonthEndingDates.
            If dsSysparams.Tables(0).Rows(0).Item(1).ToString = "" Then
                IsMonthEndDate = False
            Else
                IsMonthEndDate = dsSysparams.Tables(0).Rows(0).Item(1)
            End If
            If dsSysparams.Tables(0).Rows(0).Item(0).ToString = "" Then
                isCombMonthEndDate = False
            Else
                isCombMonthEndDate = dsSysparams.Tables(0).Rows(0).Item(0)
            End If
        End If
        dsSysparams.Clear()
        Try
            If ValidateMarketDay(Weekday(Now, vbSunday)) > 0 Then
                ' Here the market is identified by its id, which is compared below as text.
                MarketName = FetchMarketID()

                Select Case OptionToken   'Select Case (Option)
                    Case SearchType.Vendor 'Case 1 (Check In/Out)  READ Data 

                        '01. Validate Vendor ID
                        strVendorId = ValidateVendorID(SearchValue)
                        If strVendorId = "False" Or strVendorId = String.Empty Then
                            RetString = "Invaild Vendor Id"
                            Return RetString
                        End If

                        '02. Get Vendor's Account Balance

                        sb.Clear()
                        sb.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & SearchValue & "'")
                        objDBO.SQLQuery = sb.ToString
                        objSQLCmd.CommandText = sb.ToString
                        objDBO.GetDataSet(objDS, objSQLCmd)
                        If objDS.Tables(0).Rows.Count > 0 Then
                            RetString = RetString & FormatCurrency(CStr(CDbl(objDS.Tables(0).Rows(0).Item(0).ToString) * -1), 2, , vbTrue, vbTrue) & ":"
                        End If
                        RetString = RetString & strVendorId & "---"
                        '03. Get the List of Booths To Be Rented
                        dtToday = Date.Now.Date
                        strToday = dtToday.ToString("MM/dd/yyyy")
                        dtQuery = DateAdd(DateInterval.Day, -Weekday(Date.Now, IIf(intWeekendday = CheckWeekDay.Monday, vbMonday, vbSunday)) + 1, Date.Now)
                        strDayLastWeek = dtQuery.ToString("MM/dd/yyyy")
                        intCurrentWeekDay = Weekday(Date.Now, vbSunday)
                        sbReserved = New StringBuilder
                        Dim sbWeek As New StringBuilder
                        sbReserved.Clear()
                        sbReserved.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'RO' as BoothStatus   ")

                        CeckIn_BoothBookedDay = DateTime.Today.ToString("MMM")
                        checkin = DateTime.Today.ToString("ddd")
                        sbReserved.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & CeckIn_BoothBookedDay & checkin & "Charge, '0.00') as WeekRentalCharge ")
                        ' An unnamed sixth column makes this text fit the six-column UNION. It is
                        ' removed again where the same text serves as a derived table.
                        sbReserved.Append(" ,    0.00 ")
                        sbReserved.Append(" FROM BoothRentalDates ")
                        sbReserved.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                        sbReserved.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
                        sbReserved.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                        sbReserved.Append(" WHERE brd_num_VendorId = '" & SearchValue & "'")
                        sbReserved.Append(" AND brd_num_DeletionLog = 0 ")
                        sbReserved.Append(" AND brd_bln_Vacation = 0 ")
                        sbReserved.Append(" AND brd_bln_Absentee = 0 ")
                        sbReserved.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                        sbReserved.Append(" and arc_bln_ReservedOnly='True' ")
                        sbReserved.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "') ")
                        ' Appending copies the current text, so later edits to sbWeek leave
                        ' sbReserved unchanged.
                        sbWeek.Append(sbReserved)
                        sb.Clear()
                        sb.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description,'B' as BoothStatus ")
                        ' The reads below take the weekly charge from item 4 (as in the reserved-only branch) and the monthly one from item 5.
                        If MarketName.Equals("2") Or MarketName.Equals("7") Or MarketName.Equals("12") Then
                            sb.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & CeckIn_BoothBookedDay & checkin & "Charge, '0.00') ")
                            sb.Append(" , ISNULL(WeeklyRentalCharges.awrc_cur_" & CeckIn_BoothBookedDay & checkin & "Charge, '0.00') ")
                        Else
                            ' Markets without charges still select two placeholder columns,
                            ' keeping six columns per UNION branch.
                            sb.Append(" , 0.00, 0.00 ")
                        End If
                        sb.Append(" FROM BoothRentalDates ")
                        sb.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
                        If MarketName.Equals("2") Or MarketName.Equals("7") Or MarketName.Equals("12") Then
                            sb.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
                        End If
                        sb.Append(" inner join AccountReceipts on arc_seq_AccountReceiptId=brd_num_AccountReceiptId ")
                        sb.Append(" WHERE brd_num_VendorId = '" & SearchValue & "'")
                        sb.Append(" and BoothRentaldates.brd_txt_BoothNumber not in (SELECT vci_txt_BoothNumber ")
                        sb.Append(" FROM VendorCheckIn WHERE vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = CONVERT(VarChar(12), GETDATE(), 101)  ) ")
                        sb.Append(" AND brd_num_DeletionLog = 0 ")
                        sb.Append(" AND brd_bln_Vacation = 0 ")
                        sb.Append(" AND brd_bln_Absentee = 0 ")
                        sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), GETDATE(), 101) ")
                        sb.Append(" and arc_bln_ReservedOnly='False' ")
                        sb.Append(" and BoothRentalDates.brd_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "') ")
                        sb.Append(" UNION all ")
                        ' Weekly-reservation rows report 0.00 in both charge columns.
                        sb.Append(" Select brd_txt_BoothNumber,brd_txt_BoothType,ren_txt_Description,BoothStatus,0.00 as WeekRentalCharge,0.00 from ( ")
                        sb.Append(" SELECT  wrn_txt_BoothNumber AS brd_txt_BoothNumber, wrn_txt_BoothType AS brd_txt_BoothType,'Weekly' as ren_txt_Description,'R' as BoothStatus ")
                        sb.Append(" FROM Products,WeeklyRentals AS ResW WHERE  wrn_num_VendorId  =  '" & SearchValue & "' AND wrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM  ")
                        sb.Append(" VendorCheckIn WHERE vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "' AND vci_bln_OtherItem='False') ")
                        sb.Append(" AND  Products.prd_seq_ProductId = wrn_num_ProductId AND  wrn_num_DeletionLog = 0 AND wrn_bln_BoothReserved = 'True' AND wrn_dtm_AbsentDay <> '" & strToday & "' ")
                        sb.Append(" AND DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) < '" & strDayLastWeek & "' AND DateAdd(d," & (7 * intMaxReservedWks) & ",DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday)) >='" & strDayLastWeek & "' and DatePart(dw,wrn_dtm_RentalWeekDay) = '" & Weekday(CDate(strToday), vbSunday) & "' ")
                        sb.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & strToday & "' ")
                        sb.Append(" AND ohs_txt_BoothNumber=ResW.wrn_txt_BoothNumber) AND ResW.wrn_txt_BoothNumber NOT IN ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE ")
                        sb.Append(" cmr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cmr_bln_Deleted='False'  AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','')  ")
                        sb.Append(" AND cmr_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ((cmr_dtm_RentalStartDate BETWEEN  '" & strToday & "' AND '" & strToday & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & strToday & "' AND '" & strToday & "') OR (cmr_dtm_RentalStartdate<='" & strToday & "' AND cmr_dtm_RentalEnddate>='" & strToday & "'))) ")
                        sb.Append(" AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND wrn_num_DeletionLog = 0 AND wrn_dtm_RentalWeekday >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND ")
                        sb.Append(" DATEADD(d, -dbo.WEEKDAY(wrn_dtm_RentalWeekday,2)+1,wrn_dtm_RentalWeekday) <='" & strDayLastWeek & "' AND DatePart(dw,wrn_dtm_RentalWeekDay) = DatePart(dw,ResW.wrn_dtm_RentalWeekDay))  AND  ")
                        sb.Append(" ResW.wrn_txt_BoothNumber NOT IN  (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND cwr_bln_Deleted='False' AND ")
                        sb.Append(" cwr_dtm_RentalWeekDay >= DATEADD(ww,1, ResW.wrn_dtm_RentalWeekDay)  AND cwr_bln_" & WeekdayName(Weekday(CDate(strToday), vbSunday), False, vbSunday) & " = 'True'  AND cwr_dtm_RentalWeekday <= '" & strDayLastWeek & "') AND ResW.wrn_txt_BoothNumber NOT IN ")
                        sb.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResW.wrn_txt_BoothNumber AND mrn_bln_Deleted='False'  AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(ww,1 ,ResW.wrn_dtm_RentalWeekDay),121),'-','') AND mrn_txt_RentalYearMonth <= '" & Date.Now.ToString("yyyyMM") & "' AND ")
                        sb.Append(" mrn_bln_" & WeekdayName(Weekday(CDate(strToday), vbSunday), False, vbSunday) & " = 'True' AND ((mrn_dtm_RentalStartDate BETWEEN  '" & strToday & "' AND '" & strToday & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & strToday & "' AND '" & strToday & "') OR  ")
                        sb.Append(" (mrn_dtm_RentalStartdate<='" & strToday & "' AND mrn_dtm_RentalEnddate>='" & strToday & "'))) AND ResW.wrn_txt_BoothNumber NOT IN  (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ")
                        sb.Append(" ResW.wrn_txt_BoothNumber AND DatePart(dw,drn_dtm_Rentalday)=DatePart(dw,ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_RentalDay >= Dateadd(ww,1, ResW.wrn_dtm_RentalWeekDay) AND drn_dtm_Rentalday ='" & strToday & "' AND drn_num_DeletionLog = 0)  ")
                        sb.Append(" and wrn_txt_BoothNumber not in (select vci_txt_BoothNumber from vendorcheckin where vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "') ")
                        sb.Append(" and wrn_txt_BoothNumber not in (SELECT brd_txt_BoothNumber from (")

                        ' StringBuilder.Replace edits sbWeek in place and returns it. The unnamed
                        ' column must go because SQL Server requires every column of a derived
                        ' table, here "x", to have a name.
                        sb.Append(sbWeek.Replace(",    0.00", ""))

                        sb.Append(")as x)")
                        sb.Append(" GROUP BY wrn_txt_BoothNumber,wrn_txt_BoothType, wrn_txt_BoothType")
                        sb.Append(" ) as ResX inner join WeeklyRentalCharges on wrc_txt_BoothType=ResX.brd_txt_BoothType")
                        sb.Append(" UNION all ")
                        ' sbReserved still has its sixth column, which the outer UNION needs.
                        sb.Append(sbReserved)
                        '****** FOR MONTH rentals*******'
                        Dim sbMonth As New StringBuilder
                        If intMaxReservedMons > 0 Then
                            ' Left of the yyyyMMdd text keeps the yyyyMM part. The month comes
                            ' from ApplicableRentalMonth, which can shift it according to the
                            ' month-end rules.
                            strCurMonth = Left(ApplicableRentalMonth(CDate(strToday), IsMonthEndDate).ToString("yyyyMMdd"), 6)
                            ' Same derivation for combined monthly rentals, using their own
                            ' month-end flag.
                            strCurDayComb = Left(ApplicableRentalMonth(CDate(strToday), isCombMonthEndDate).ToString("yyyyMMdd"), 6)
                            ' Starts with UNION ALL because it is appended after sbReserved. All
                            ' monthly rows have status 'R' and 0.00 in both charge columns.
                            sbMonth.Append(" UNION ALL SELECT distinct mrn_txt_BoothNumber AS BoothNo, mrn_txt_BoothType AS BoothType, 'Monthly' as ren_txt_Description,'R' AS BoothStatus,0.00 as MonthRentalCharge,0.00 ")
                            sbMonth.Append(" FROM MonthlyRentals AS ResM INNER JOIN MonthlyRentalCharges ON mrc_txt_BoothType = mrn_txt_BoothType  WHERE ")
                            sbMonth.Append(" mrn_num_VendorId = '" & SearchValue & "' ")
                            sbMonth.Append(" AND mrn_txt_BoothNumber not in (SELECT vci_txt_BoothNumber FROM VendorCheckIn WHERE vci_num_VendorId = '" & SearchValue & "' AND Convert(datetime,Convert(varchar,vci_dtm_CheckInDate,101))  = '" & strToday & "' AND vci_bln_OtherItem='False' ) ")
                            sbMonth.Append(" AND mrn_bln_BoothReserved='True' AND mrn_dtm_AbsentDay <> '" & strToday & "'")
                            sbMonth.Append(" and mrn_bln_Deleted='False' ")

                            ' Only reservations made for a month before the applicable month are
                            ' carried forward.
                            sbMonth.Append(" AND mrn_txt_RentalYearMonth<'" & strCurMonth & "' ")

                            sbMonth.Append(" AND mrn_bln_Deleted='False' AND mrn_bln_" & WeekdayName(intCurrentWeekDay, False, vbSunday) & " = 'True' ")
                            ' Appending '01' makes the yyyyMM text read as the first of that
                            ' month, so DATEADD can add the reserved-month limit. With a limit of
                            ' 2, a reservation stays valid while its month plus 2 is at or after
                            ' the applicable month.
                            sbMonth.Append(" AND replace(convert(varchar(7),dateadd(m," & intMaxReservedMons & " ,mrn_txt_RentalYearMonth+'01'),121),'-','') >='" & strCurMonth & "'")
                            sbMonth.Append(" AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & strToday & "' AND ohs_txt_BoothNumber=ResM.mrn_txt_BoothNumber)")
                            sbMonth.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                            sbMonth.Append(" ( SELECT cmr_txt_BoothNumber FROM CombinedMonthlyRentals WHERE cmr_txt_BoothNumber = ResM.mrn_txt_BoothNumber ")
                            sbMonth.Append(" AND cmr_bln_" & WeekdayName(intCurrentWeekDay, False, vbSunday) & " = 'True' AND cmr_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(m," & intMaxReservedMons & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                            sbMonth.Append(" AND cmr_txt_RentalYearMonth <='" & strCurDayComb & "' AND cmr_bln_Deleted='False')")
                            sbMonth.Append("AND ResM.mrn_txt_BoothNumber NOT IN ")
                            sbMonth.Append("(SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND wrn_num_DeletionLog = 0")
                            sbMonth.Append("AND dbo.GetDatetoYM(wrn_dtm_RentalWeekday, 'm', 0)  >= replace(convert(varchar(7),dateadd(m," & intMaxReservedMons & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','')")
                            sbMonth.Append("AND dbo.GetDatetoYM(wrn_dtm_RentalWeekday, 'm', 0)  <='" & strCurMonth & "'")
                            sbMonth.Append("AND DatePart(dw,wrn_dtm_RentalWeekDay) = " & intCurrentWeekDay & " )")
                            sbMonth.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                            sbMonth.Append(" (SELECT cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND cwr_bln_Deleted='False'")
                            sbMonth.Append(" AND dbo.GetDatetoYM(cwr_dtm_RentalWeekDay, 'd', 0)  >= replace(convert(varchar(7),dateadd(m," & intMaxReservedMons & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                            sbMonth.Append(" AND dbo.GetDatetoYM(cwr_dtm_RentalWeekDay, 'd', 0)  <= '" & strCurMonth & "'")
                            sbMonth.Append(" AND cwr_bln_" & WeekdayName(intCurrentWeekDay, False, vbSunday) & " = 'True' )")

                            sbMonth.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                            sbMonth.Append(" (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND mrn_bln_Deleted='False'")
                            sbMonth.Append(" AND mrn_txt_RentalYearMonth >= replace(convert(varchar(7),dateadd(m," & intMaxReservedMons & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                            sbMonth.Append(" AND mrn_txt_RentalYearMonth <='" & strCurMonth & "'")
                            sbMonth.Append(" AND mrn_bln_" & WeekdayName(intCurrentWeekDay, False, vbSunday) & " = 'True' ) ")

                            sbMonth.Append(" AND ResM.mrn_txt_BoothNumber NOT IN ")
                            sbMonth.Append(" (SELECT drn_txt_BoothNumber FROM DailyRentals WHERE drn_txt_BoothNumber = ResM.mrn_txt_BoothNumber AND drn_num_DeletionLog = 0 AND DatePart(dw,drn_dtm_Rentalday)=" & intCurrentWeekDay & "")
                            sbMonth.Append(" AND dbo.GetDatetoYM(drn_dtm_RentalDay, 'm', 0) >= replace(convert(varchar(7),dateadd(m," & intMaxReservedMons & " ,ResM.mrn_txt_RentalYearMonth+'01'),121),'-','') ")
                            sbMonth.Append(" AND dbo.GetDatetoYM(drn_dtm_RentalDay, 'm', 0) <='" & strCurMonth & "' AND drn_num_DeletionLog = 0 )")
                            sbMonth.Append(" GROUP BY mrn_txt_BoothNumber, mrn_num_VendorId, mrn_txt_BoothType, mrn_dtm_RentalStartDate,mrn_num_category,mrc_cur_" & strMonthName & strDayName & "Charge")
                        End If
                        ' Appended even when empty, so without a monthly limit the query ends
                        ' after the reserved-only branch.
                        sb.Append(sbMonth)
                        objDBO.SQLQuery = sb.ToString
                        objSQLCmd.CommandText = sb.ToString
                        objDBO.GetDataSet(objDS, objSQLCmd)
                        If objDS.Tables(0).Rows.Count > 0 Then
                            For iRowCounter = 0 To objDS.Tables(0).Rows.Count - 1
                                BoothNo = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                                BoothType = objDS.Tables(0).Rows(iRowCounter).Item(1).ToString
                                BoothRentalType = objDS.Tables(0).Rows(iRowCounter).Item(2).ToString
                                ' For markets 2, 7 and 12, the charge column depends on the rental
                                ' description. Monthly and Combined Monthly take Item(5), Weekly
                                ' takes Item(4), and anything else is 0.00.
                                If MarketName.Equals("2") Or MarketName.Equals("7") Or MarketName.Equals("12") Then
                                    If BoothRentalType.Equals("Monthly") Then
                                        Charge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(5).ToString, 2, , vbTrue, vbTrue)
                                    ElseIf BoothRentalType.Equals("Weekly") Then
                                        Charge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(4).ToString, 2, , vbTrue, vbTrue)
                                    ElseIf BoothRentalType.Equals("Combined Monthly") Then
                                        Charge = FormatCurrency(objDS.Tables(0).Rows(iRowCounter).Item(5).ToString, 2, , vbTrue, vbTrue)
                                    Else
                                        Charge = FormatCurrency("0.00", 2, , vbTrue, vbTrue)
                                    End If
                                    Total += Convert.ToDouble(Charge.ToString().Replace("$", ""))
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ": " & Charge & ";"
                                Else
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ";"
                                End If

                            Next
                            If MarketName.Equals("2") Or MarketName.Equals("7") Or MarketName.Equals("12") Then

                                RetString = RetString & "---" & Convert.ToString(FormatCurrency(Total, 2, , vbTrue, vbTrue))
                            End If

                        Else
                            RetString = "No Booths Booked"
                            Return RetString
                        End If

                    Case SearchType.Booth  'Case 2 (Check In/Out)  READ Data 

                        Try
                            '01. Validate Booth Name

                            '02. Get Vendor Id

                            sb.Clear()
                            sb.Append(" SELECT brd_num_VendorId ")
                            sb.Append(" FROM BoothRentaldates ")
                            sb.Append(" WHERE brd_txt_BoothNumber = '" & SearchValue & "'")
                            sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)
                            If objDS.Tables(0).Rows.Count > 0 Then
                                ' iRowCounter is still 0 here, so the first booking row supplies
                                ' the vendor.
                                VendorID = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                            Else
                                RetString = "Booth Not Booked For Today"
                                Return RetString
                            End If

                            '03. Get Vendor's Account Balance
                            sb.Clear()
                            sb.Append(" SELECT ven_cur_OnAccount FROM vendors WHERE ven_seq_VendorId = '" & VendorID & "'")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)
                            If objDS.Tables(0).Rows.Count > 0 Then
                                RetString = RetString & FormatCurrency(CStr(CDbl(objDS.Tables(0).Rows(0).Item(0).ToString) * -1), 2, , vbTrue, vbTrue) & ":"
                            End If

                            '04. Validate the Vendor ID
                            strVendorId = ValidateVendorID(VendorID)
                            If strVendorId = "False" Or strVendorId = String.Empty Then
                                RetString = "Invaild Vendor Id"
                                Return RetString
                            End If
                            '05. Return the Info

                            RetString = RetString & strVendorId & "---"

                            '03. Get Booths To Be Rented
                            sb.Clear()
                            sb.Append(" SELECT BoothRentalDates.brd_txt_BoothNumber, BoothRentalDates.brd_txt_BoothType, RentalType.ren_txt_Description ")
                            sb.Append(" FROM BoothRentalDates ")
                            sb.Append(" INNER JOIN RentalType on ren_num_RentalTypeId = brd_num_RentalType ")
                            sb.Append(" WHERE brd_txt_BoothNumber = '" & SearchValue & "'")
                            sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
                            objDBO.SQLQuery = sb.ToString
                            objSQLCmd.CommandText = sb.ToString
                            objDBO.GetDataSet(objDS, objSQLCmd)
                            If objDS.Tables(0).Rows.Count > 0 Then
                                For iRowCounter = 0 To objDS.Tables(0).Rows.Count - 1
                                    BoothNo = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                                    BoothType = objDS.Tables(0).Rows(iRowCounter).Item(1).ToString
                                    BoothRentalType = objDS.Tables(0).Rows(iRowCounter).Item(2).ToString
                                    RetString = RetString & BoothNo & ": " & BoothType & ": " & BoothRentalType & ";"
                                Next
                            Else
                                RetString = "No Booths Booked"
                                Return RetString
                            End If

                        Catch ex As Exception
                            RetString = "Try Again"
                            Return RetString
                        End Try

                    Case SearchType.PaysThrough   'Case (Option) 3 (Check Out)   Write Data

                        Try
                        Catch ex As Exception
                        End Try

                End Select

            Else
                RetString = "Today is not a Market Day"
                Return RetString
            End If
        Catch ex As Exception
            RetString = "Try Again"
            Return RetString
        End Try

        Return RetString

    End Function
    ''' <summary>
    ''' Decides which date's month a monthly reservation belongs to. With the flag off, the rental
    ''' date is returned. With it on, last month's closing date decides. If it falls on or after the
    ''' rental date, the date one month earlier is returned. Otherwise this month's closing date
    ''' chooses between the rental date and one month later. Example: a rental on the 1st with last
    ''' month closing on the 2nd belongs to last month. Without a row for last month, rtnDate keeps
    ''' its default Date value.
    ''' </summary>
    Private Shared Function ApplicableRentalMonth(ByVal p_dtRentalDate As Date, ByVal p_blnMonthEndDate As Boolean) As Date

        Dim sbSQL As New StringBuilder
        Dim objDBO As New clsDBFunctions
        Dim objSQLCmd As New SqlCommand
        Dim objDS As New DataSet
        Dim rtnDate As Date

        If p_blnMonthEndDate Then

            sbSQL.Clear()
            ' Format of the date one month earlier gives the previous month's yyyyMM key. DateAdd
            ' clamps overflowing days, so the 31st minus a month lands on the last day of the
            ' shorter month.
            sbSQL.Append("SELECT med_dtm_MonthEndDate FROM MonthEndingDates WHERE med_txt_YearMonth = '" & Format(DateAdd("m", -1, p_dtRentalDate), "yyyyMM") & "'")
            objDBO.SQLQuery = sbSQL.ToString
            objSQLCmd.CommandText = sbSQL.ToString
            objDBO.GetDataSet(objDS, objSQLCmd)
            If objDS.Tables(0).Rows.Count > 0 Then
                rtnDate = CDate(objDS.Tables(0).Rows(0)("med_dtm_MonthEndDate"))
                ' A late-bound comparison between the column value and the Date argument.
                If objDS.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                    rtnDate = CDate(objDS.Tables(0).Rows(0)("med_dtm_MonthEndDate"))
                    If objDS.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                        rtnDate = CDate(Format(DateAdd("m", -1, p_dtRentalDate), "MM/dd/yyyy"))
                    End If
                Else
                    ' The same DataSet object is disposed and then reused for the next lookup.
                    objDS.Dispose()
                    sbSQL.Clear()
                    sbSQL.Append("SELECT med_dtm_MonthEndDate FROM MonthEndingDates WHERE med_txt_YearMonth = '" & Format(p_dtRentalDate, "yyyyMM") & "'")
                    objDBO.SQLQuery = sbSQL.ToString
                    objSQLCmd.CommandText = sbSQL.ToString
                    objDBO.GetDataSet(objDS, objSQLCmd)
                    ' If this month has no MonthEndingDates row, the previous month's closing date
                    ' read above is returned.
                    If objDS.Tables(0).Rows.Count > 0 Then
                        If objDS.Tables(0).Rows(0)("med_dtm_MonthEndDate") >= p_dtRentalDate Then
                            rtnDate = p_dtRentalDate
                        Else
                            ' Moves to the same day next month, clamped to that month's last day.
                            rtnDate = DateAdd("m", 1, p_dtRentalDate)
                        End If
                    End If
                End If
            End If
            objDS.Dispose()
        Else
            rtnDate = p_dtRentalDate
        End If
        Return rtnDate

    End Function

    ''' <summary>
    ''' Builds, without running it, SQL text for a UNION of (boothnumber, vendorID) pairs for
    ''' reservations carried into today. It covers monthly, weekly, combined weekly and combined
    ''' monthly reservations. Each part is added only when its setting is positive: reserved months
    ''' for the two monthly parts, booking weeks for weekly and reserved weeks for combined weekly.
    ''' Each part excludes booths on hold today or taken by a later rental covering the day. Returns
    ''' "" when both reserved-week and reserved-month limits are 0.
    ''' </summary>
    Public Shared Function getReservedBooths_Belvilio() As String
        Dim objDBO As clsDBFunctions
        Dim objSQLCmd As SqlCommand
        Dim objDS As DataSet
        Dim tdate As Date
        Dim IsMonthEndDate As Boolean
        Dim isCombMonthEndDate As Boolean
        Dim strDateFrmt As String

        Dim str As String = String.Empty
        Dim dtQuery As Date
        Dim intMaxReservedWks As Integer
        Dim intMaxReservedMons As Integer
        Dim intBookingWeeks As Integer
        Dim intWeekendday As Integer
        Dim strWeekDays As String
        Dim strCurMonth As String
        Dim strCurDayComb As String
        Dim strCurDayMon As String
        Dim blnCombIncluded As Boolean


        objDBO = New clsDBFunctions()
        objSQLCmd = New SqlCommand
        objDS = New DataSet
        tdate = Date.Today
        strWeekDays = String.Empty
        strCurMonth = String.Empty
        str = String.Empty
        strCurDayMon = String.Empty
        strCurDayComb = String.Empty
        strDateFrmt = "MM/dd/yyyy"

        str = "SELECT spm_bln_CombMonthBookingEndDate,spm_bln_MonthlyBookingEndDate,spm_bln_Sunday,spm_bln_Monday,spm_bln_Tuesday,spm_bln_Wednesday,spm_bln_Thursday,spm_bln_Friday,spm_bln_Saturday,spm_num_MaxReservedWeeks,spm_num_MaxReservedMonths,  spm_num_MaxBookingWeeks,spm_num_WeekEndDay FROM Sysparms"
        objDBO.SQLQuery = str
        objSQLCmd.CommandText = str
        objDBO.GetDataSet(objDS, objSQLCmd)
        If objDS.Tables(0).Rows.Count > 0 Then
            ' Column 0 is the combined-month end-date flag and column 1 the monthly one. They are
            ' stored in IsMonthEndDate and isCombMonthEndDate, in that order.
            IsMonthEndDate = CBool(objDS.Tables(0).Rows(0).Item(0))
            isCombMonthEndDate = CBool(objDS.Tables(0).Rows(0).Item(1))
            strWeekDays = IIf(CBool(objDS.Tables(0).Rows(0).Item(2)), CStr(1) & ",", "") & IIf(CBool(objDS.Tables(0).Rows(0).Item(3)), CStr(2) & ",", "") & IIf(CBool(objDS.Tables(0).Rows(0).Item(4)), CStr(3) & ",", "") & IIf(CBool(objDS.Tables(0).Rows(0).Item(5)), CStr(4) & ",", "") & IIf(CBool(objDS.Tables(0).Rows(0).Item(6)), CStr(5) & ",", "") & IIf(CBool(objDS.Tables(0).Rows(0).Item(7)), CStr(6) & ",", "") & IIf(CBool(objDS.Tables(0).Rows(0).Item(8)), 7, "")
            If objDS.Tables(0).Rows(0).Item(9).ToString = "" Then
                intMaxReservedWks = 0
            Else
                intMaxReservedWks = objDS.Tables(0).Rows(0).Item(9)
            End If
            If objDS.Tables(0).Rows(0).Item(10).ToString = "" Then
                intMaxReservedMons = 0
            Else
                intMaxReservedMons = objDS.Tables(0).Rows(0).Item(10)
            End If
            If objDS.Tables(0).Rows(0).Item(11).ToString = "" Then
                intBookingWeeks = 0
            Else
                intBookingWeeks = objDS.Tables(0).Rows(0).Item(11)
            End If
            If objDS.Tables(0).Rows(0).Item(12).ToString = "" Then
                intWeekendday = 0
            Else
                intWeekendday = objDS.Tables(0).Rows(0).Item(12)
            End If
        End If
        objDS.Clear()
        ' Month-end rows whose closing date is today or later, in numeric month order. The first
        ' row is therefore the earliest month not yet closed.
        str = "SELECT med_dtm_MonthEndDate,med_txt_YearMonth FROM MonthEndingDates WHERE med_dtm_MonthEndDate>='" & Format(tdate, "MM/dd/yyy") & "' ORDER BY convert(numeric,med_txt_YearMonth)"
        objDBO.SQLQuery = str
        objSQLCmd.CommandText = str
        objDBO.GetDataSet(objDS, objSQLCmd)

        If objDS.Tables(0).Rows.Count > 0 Then
            ' InStr returns a position, and any non-zero value counts as True. Tuesday (3) is
            ' found in "1,3,5,". Every entry is a single digit from 1 to 7, so a match means the
            ' day is enabled.
            If InStr(strWeekDays, Weekday(tdate, vbSunday)) Then
                ' On a market day, if today's yyyyMM comes before the first open month, today's
                ' own month is used; otherwise the open month. On other days, the open month is
                ' always used.
                If CLng(Format(tdate, "yyyyMM")) < CLng(objDS.Tables(0).Rows(0).Item(1)) Then
                    strCurMonth = Left(tdate.ToString("yyyyMMdd"), 6)
                Else
                    strCurMonth = objDS.Tables(0).Rows(0).Item(1)
                End If
            Else
                strCurMonth = objDS.Tables(0).Rows(0).Item(1)
            End If
            ' Each derived month uses the open month only when its flag is set, and otherwise
            ' today's calendar month.
            If IsMonthEndDate Then
                strCurDayComb = strCurMonth
            Else
                strCurDayComb = Left(tdate.ToString("yyyyMMdd"), 6)
            End If
            If isCombMonthEndDate Then
                strCurDayMon = strCurMonth
            Else
                strCurDayMon = Left(tdate.ToString("yyyyMMdd"), 6)
            End If
        End If


        objDS.Clear()
        ' Both ends of the range are today, so the overlap conditions below reduce to "rental span
        ' contains today". Today has no time part, so VB concatenates these Dates as the culture's
        ' short date text.
        Dim dtFromDate As Date = tdate
        dtQuery = tdate
        ' strWhereMon tests CombinedWeeklyRentals columns, strWhereComb tests MonthlyRentals
        ' columns, and strWhereAll tests CombinedMonthlyRentals columns.
        Dim strWhereMon As String = " AND ((cwr_dtm_RentalStartDate BETWEEN  '" & dtFromDate & "' AND '" & dtQuery & "') OR (cwr_dtm_RentalEndDate BETWEEN '" & dtFromDate & "' AND '" & dtQuery & "') OR (cwr_dtm_RentalStartdate<='" & dtFromDate & "' AND cwr_dtm_RentalEnddate>='" & dtQuery & "'))"
        Dim strWhereComb As String = " AND ((mrn_dtm_RentalStartDate BETWEEN  '" & dtFromDate & "' AND '" & dtQuery & "') OR (mrn_dtm_RentalEndDate BETWEEN '" & dtFromDate & "' AND '" & dtQuery & "') OR (mrn_dtm_RentalStartdate<='" & dtFromDate & "' AND mrn_dtm_RentalEnddate>='" & dtQuery & "'))"
        Dim strWhereAll As String = " AND ((cmr_dtm_RentalStartDate BETWEEN  '" & dtFromDate & "' AND '" & dtQuery & "') OR (cmr_dtm_RentalEndDate BETWEEN '" & dtFromDate & "' AND '" & dtQuery & "') OR (cmr_dtm_RentalStartdate<='" & dtFromDate & "' AND cmr_dtm_RentalEnddate>='" & dtQuery & "'))"
        blnCombIncluded = False
        If intMaxReservedWks > 0 Or intMaxReservedMons > 0 Then
            ' Appending a comma guarantees the split ends with an empty item. "1,4,7" becomes "1",
            ' "4", "7" and an empty item, so iDay counts 3. intMaxWkDay takes the first enabled
            ' day, 1.
            Dim aryWeekDays = Split(strWeekDays & ",", ",")
            Dim intMaxWkDay As Integer = aryWeekDays(0)
            Dim iDay As Integer
            iDay = 0
            For idx As Integer = 0 To UBound(aryWeekDays)
                If aryWeekDays(idx) <> "" Then
                    iDay = iDay + 1
                Else
                    Exit For
                End If
            Next
            If intMaxReservedMons > 0 Then
                ' Monthly reservations: reserved, not deleted, flagged for today's weekday, from a
                ' month before strCurMonth but within the reserved-month limit, not absent today
                ' and not on hold. RentalYearMonth is rebuilt as mm/01/yyyy so SQL can add months.
                ' Style 112 (yyyymmdd) text cut to six characters then compares as yyyymm.
                str = "SELECT mrn_txt_boothNumber as boothnumber,mrn_num_VendorId as vendorID from Monthlyrentals as MR WHERE mrn_bln_" & WeekdayName(Weekday(tdate, vbSunday), False, vbSunday) & "='true' and mrn_bln_BoothReserved='true' and mrn_bln_Deleted='False' and mrn_txt_rentalyearMonth<'" & strCurMonth & "' and left(convert(varchar,dateadd(m," & intMaxReservedMons & ",right(mrn_txt_RentalyearMonth,2) + '/01/' +left(mrn_txt_RentalyearMonth,4)),112),6)>='" & strCurMonth & "' AND mrn_dtm_AbsentDay<>'" & tdate & "' AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & tdate & "' AND ohs_txt_BoothNumber=MR.mrn_txt_BoothNumber)"

                ' Drops booths taken by later rentals: weekly, combined monthly, combined weekly
                ' (dates shifted by intMaxWkDay days), daily rentals today that are not closed
                ' out, and monthly rentals up to the current month. The fragment ends in "UNION "
                ' so the next part can follow.
                str = str & " and mrn_txt_BoothNumber not in (select wrn_txt_BoothNumber  " & _
                       "from WeeklyRentals " & _
                       "WHERE wrn_txt_BoothNumber=MR.mrn_txt_BoothNumber and left(convert(varchar,wrn_dtm_RentalWeekday,112),6)>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and left(convert(varchar,wrn_dtm_RentalWeekday,112),6)<='" & Format(tdate, "yyyyMM") & "' " & _
                       "and dbo.WEEKDAY(wrn_dtm_rentalWeekday,1)=" & Weekday(tdate, vbSunday) & ") " & _
                       "and mrn_txt_BoothNumber not in (select cmr_txt_BoothNumber from CombinedMonthlyRentals WHERE  cmr_bln_Deleted='False' and cmr_txt_rentalyearMonth>= left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and cmr_txt_rentalyearmonth<='" & strCurDayComb & "' and cmr_txt_BoothNumber=MR.mrn_txt_BoothNumber ) and mrn_txt_BoothNumber NOT IN (select cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=MR.mrn_txt_BoothNumber and  cwr_bln_Deleted='False' and Left(Convert(Varchar,dateadd(d," & intMaxWkDay & ",cwr_dtm_RentalWeekday),112),6)>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and Left(Convert(Varchar,dateadd(d," & intMaxWkDay & ",cwr_dtm_rentalWeekday),112),6)<='" & Format(tdate, "yyyyMM") & "') and mrn_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=MR.mrn_txt_BoothNUmber AND drn_num_deletionlog=0 and  drn_dtm_Rentalday='" & Format(tdate, "MM/dd/yyyy") & "' AND drn_bln_CloseOut='False') and mrn_txt_BoothNumber not in (SELECT mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=MR.mrn_txt_BoothNumber and mrn_txt_rentalyearmonth>=left(convert(varchar,dateadd(m,1,right(MR.mrn_txt_RentalyearMonth,2) + '/01/' +left(MR.mrn_txt_RentalyearMonth,4)),112),6) and mrn_txt_RentalYearMonth<='" & strCurMonth & "' and mrn_bln_Deleted='False' and mrn_bln_" & Format(tdate, "dddd") & "='True') UNION "
            End If

            If intBookingWeeks > 0 Then
                ' Weekly reservations on today's weekday. The week starts on Sunday when the
                ' week-end-day setting is 7 and on Monday otherwise. A reservation qualifies when
                ' its week starts before this week and the reserved-weeks limit, counted from that
                ' start, reaches this week.
                str = str & "SELECT wrn_txt_BoothNUmber as  boothnumber,wrn_num_VendorId as vendorID" & _
                        " FROM WeeklyRentals AS WR" & _
                        " WHERE wrn_bln_Boothreserved='True' and wrn_num_deletionlog=0 and dbo.weekday(wrn_dtm_rentalWeekday,1)=" & Weekday(tdate, vbSunday) & "" & _
                        " and dateadd(d,-dbo.weekday(wrn_dtm_Rentalweekday," & IIf(intWeekendday = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday) <'" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "'" & _
                        " and dateadd(ww," & intMaxReservedWks & ",dateadd(d,-dbo.weekday(wrn_dtm_rentalWeekday," & IIf(intWeekendday = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)) >='" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "'" & _
                         "  AND wrn_dtm_AbsentDay<>'" & tdate & "'" & _
                         " AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & tdate & "' AND ohs_txt_BoothNumber=WR.wrn_txt_BoothNumber)"

                ' Drops booths with a later monthly, combined weekly, daily, combined monthly or
                ' weekly rental up to today, using the date-range conditions built above.
                str = str & "  and wrn_txt_BoothNumber" & _
                       " not in ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=WR.wrn_txt_BoothNUmber and mrn_bln_Deleted='False' and " & _
                       "mrn_txt_RentalyearMonth>=Left(Convert(Varchar,dateadd(WW,1,dateadd(d,-dbo.weekday(WR.wrn_dtm_RentalWeekday," & IIf(intWeekendday = 7, 1, 2) & ")+1,WR.wrn_dtm_rentalWeekday)),112),6) and mrn_txt_rentalyearmonth <='" & strCurMonth & "' and mrn_bln_" & Format(tdate, "dddd") & "='True'" & strWhereComb & ")" & _
                           " and wrn_txt_BoothNumber" & _
                           " not in (select cwr_txt_BoothNumber FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=WR.wrn_txt_BoothNumber and cwr_bln_Deleted='False' and " & _
                           " cwr_dtm_RentalWeekday>=dateadd(WW,1,DateAdd(d, -dbo.Weekday(WR.wrn_dtm_rentalWeekday," & IIf(intWeekendday = 7, 1, 2) & ") + 1, WR.wrn_dtm_rentalWeekday)) and cwr_dtm_rentalWeekday<='" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "'" & strWhereMon & ") and wrn_txt_BoothNumber NOT IN" & _
                           "(select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=WR.wrn_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(tdate, strDateFrmt) & "' AND drn_bln_CloseOut='False')" & _
                       " and wrn_txt_BoothNumber NOT IN (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and " & _
                       " cmr_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(ww,1,dateadd(d,-dbo.weekday(WR.wrn_dtm_rentalWeekday," & IIf(intWeekendday = 7, 1, 2) & ")+1,WR.wrn_dtm_rentalWeekday)),112),6) and cmr_txt_rentalyearMonth<='" & strCurDayComb & "'" & strWhereAll & " and cmr_txt_boothNumber=WR.wrn_txt_BoothNumber) and wrn_txt_BoothNumber NOT IN (Select wrn_txt_BoothNumber FROM WeeklyRentals" & _
                        " WHERE wrn_txt_BoothNumber=WR.wrn_txt_BoothNUmber and " & _
                       " wrn_num_Deletionlog=0 and dbo.Weekday(wrn_dtm_RentalWeekday,1)=" & Weekday(tdate, vbSunday) & " and wrn_dtm_RentalWeekday>=Dateadd(WW,1,WR.wrn_dtm_RentalWeekday) and wrn_dtm_RentalWeekday<='" & Format(tdate, strDateFrmt) & "') UNION "
            End If

            If intMaxReservedWks > 0 Then
                ' Combined weekly reservations flagged for today's day name, whose week began
                ' before this week but within the reserved-weeks limit. They must not be absent
                ' today or on hold.
                str = str & " select cwr_txt_BoothNUmber  as  boothnumber,cwr_num_VendorId as vendorID FROM CombinedWeeklyRentals AS CW WHERE cwr_bln_Deleted='False' and cwr_bln_BoothReserved='true' and cwr_bln_" & Format(tdate, "dddd") & "='True' and cwr_dtm_rentalWeekday<'" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "' and dateadd(ww," & intMaxReservedWks & ",cwr_dtm_rentalweekday) >= '" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "'  AND cwr_dtm_AbsentDay<>'" & tdate & "' AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & tdate & "' AND ohs_txt_BoothNumber=CW.cwr_txt_BoothNumber)"

                If blnCombIncluded = False Then
                    ' Month bounds use this week's start plus iDay days, the number of enabled
                    ' market days. Daily rentals are checked through this week's start plus 6
                    ' days, restricted to the enabled weekdays.
                    str = str & " and cwr_txt_boothNumber NOT IN ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=CW.cwr_txt_BoothNUmber and mrn_bln_Deleted='False' and " & _
                            " mrn_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and mrn_txt_RentalyearMonth<='" & Format(DateAdd("d", iDay, DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate)), "yyyyMM") & "'" & strWhereComb & ") and cwr_txt_BoothNumber not in" & _
                        " (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CW.cwr_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_dtm_Rentalday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)" & _
                        " and drn_dtm_rentalDay <='" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 7, tdate), strDateFrmt) & "' and drn_bln_CloseOut='False' AND dbo.weekday(drn_dtm_Rentalday,1) in (" & strWeekDays & ")) and cwr_txt_BoothNumber NOT IN " & _
                        " (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and cmr_txt_rentalyearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and cmr_txt_rentalyearMonth<='" & Format(DateAdd("d", iDay, DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate)), "yyyyMM") & "'" & strWhereAll & " and cmr_txt_boothNumber=CW.cwr_txt_BoothNumber) and cwr_txt_boothNumber NOT IN " & _
                        " (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_num_deletionlog=0 and wrn_txt_BoothNumber=CW.cwr_txt_boothNumber and " & _
                        " dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(intWeekendday = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)>=dateadd(ww,1,CW.cwr_dtm_rentalWeekday) and dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(intWeekendday = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)<='" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "')" & _
                        " and cwr_txt_BoothNumber NOT IN (SELECT cwr_txt_BoothNumber FROM COmbinedWeeklyRentals WHERE cwr_bln_Deleted='False' and cwr_dtm_RentalWeekday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)and cwr_dtm_RentalWeekday<='" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "'" & strWhereMon & " and cwr_txt_BoothNumber=CW.cwr_txt_BoothNumber) UNION "

                ElseIf blnCombIncluded = True Then
                    str = str & " and cwr_txt_boothNumber NOT IN ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=CW.cwr_txt_BoothNUmber and mrn_bln_Deleted='False' and " & _
                          " mrn_txt_rentalYearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and mrn_txt_RentalyearMonth<='" & Format(DateAdd("d", iDay, DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate)), "yyyyMM") & "'" & strWhereComb & ") and cwr_txt_BoothNumber not in" & _
                          " (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CW.cwr_txt_BoothNUmber AND drn_num_deletionlog=0 and drn_bln_CloseOut='False' AND drn_dtm_Rentalday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)" & _
                          " and drn_dtm_rentalDay <='" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 7, tdate), strDateFrmt) & "') and cwr_txt_BoothNumber NOT IN " & _
                          " (SELECT cmr_txt_boothNumber FROM CombinedMonthlyrentals WHERE cmr_bln_Deleted='False' and cmr_txt_rentalyearmonth>=Left(Convert(Varchar,dateadd(WW,1,CW.cwr_dtm_rentalWeekday),112),6) and cmr_txt_rentalyearMonth<='" & Format(DateAdd("d", iDay, DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate)), "yyyyMM") & "'" & strWhereAll & " and cmr_txt_boothNumber=CW.cwr_txt_BoothNumber) and cwr_txt_boothNumber NOT IN " & _
                          " (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE wrn_num_deletionlog=0 and wrn_txt_BoothNumber=CW.cwr_txt_boothNumber and " & _
                          " dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(intWeekendday = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)>=dateadd(ww,1,CW.cwr_dtm_rentalWeekday) and dateadd(d,-dbo.WEEKDAY(wrn_dtm_RentalWeekday," & IIf(intWeekendday = 7, 1, 2) & ")+1,wrn_dtm_RentalWeekday)<='" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "')" & _
                          " and cwr_txt_BoothNumber NOT IN (SELECT cwr_txt_BoothNumber FROM COmbinedWeeklyRentals WHERE cwr_bln_Deleted='False' and cwr_dtm_RentalWeekday>=dateadd(WW,1,CW.cwr_dtm_rentalWeekday)and cwr_dtm_RentalWeekday<='" & Format(DateAdd("d", 0 - Weekday(tdate, IIf(intWeekendday = 7, vbSunday, vbMonday)) + 1, tdate), strDateFrmt) & "' and cwr_txt_BoothNumber=CW.cwr_txt_BoothNumber and cwr_bln_" & Format(tdate, "dddd") & "='True'  AND cwr_dtm_RentalStartDate<='" & tdate & "') UNION "
                End If
            End If


            If intMaxReservedMons > 0 Then
                ' Combined monthly reservations from a month before strCurDayComb but within the
                ' reserved-month limit, flagged for today's day name, not absent and not on hold.
                str = str & " SELECT cmr_txt_BoothNumber as  boothnumber,cmr_num_VendorId as vendorID FROM CombinedMonthlyRentals AS CM where cmr_bln_BoothReserved='true' and cmr_bln_Deleted='False' and cmr_txt_RentalyearMonth<'" & strCurDayComb & "' and left(convert(varchar,dateadd(m," & intMaxReservedMons & ",right(cmr_txt_rentalyearMonth,2) + '/01/' +left(cmr_txt_rentalyearMonth,4)),112),6) >='" & strCurDayComb & "' and cmr_bln_" & Format(tdate, "dddd") & "='True' AND cmr_dtm_AbsentDay<>'" & tdate & "' AND NOT EXISTS (SELECT ohs_txt_BoothNumber FROM OnHoldSpaces WHERE ohs_bln_Rented='False' AND ohs_bln_Deleted='False' AND ohs_dtm_OnHoldDay='" & tdate & "' AND ohs_txt_BoothNumber=CM.cmr_txt_BoothNumber)"

                ' Daily rentals for today exclude the booth whether or not they are closed out.
                ' Later monthly, weekly, combined weekly and combined monthly rentals exclude it
                ' as well.
                str = str & " and cmr_txt_BoothNumber not in ( select mrn_txt_BoothNumber FROM MonthlyRentals WHERE mrn_txt_BoothNumber=CM.cmr_txt_BoothNUmber and mrn_bln_Deleted='False' and mrn_txt_RentalyearMonth>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and mrn_txt_RentalyearMonth <= '" & strCurMonth & "') " & _
                    "and cmr_txt_BoothNumber not in (SELECT wrn_txt_BoothNumber FROM WeeklyRentals WHERE left(convert(varchar,wrn_dtm_RentalWeekday,112),6)>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and left(convert(varchar,wrn_dtm_RentalWeekday,112),6) <='" & Format(tdate, "yyyyMM") & "' and wrn_txt_BoothNumber=CM.cmr_txt_BoothNumber) " & _
                    "and cmr_txt_BoothNumber NOT IN (select cwr_txt_BoothNumber  FROM CombinedWeeklyRentals WHERE cwr_txt_BoothNumber=CM.cmr_txt_BoothNumber and cwr_bln_Deleted='False' and Left(Convert(Varchar,dateadd(d," & intMaxWkDay & ",cwr_dtm_RentalWeekday),112),6)>=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and Left(Convert(Varchar,dateadd(d," & intMaxWkDay & ",cwr_dtm_rentalWeekday),112),6)<='" & Format(tdate, "yyyyMM") & "') " & _
                    "and cmr_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE  drn_txt_BoothNumber=CM.cmr_txt_BoothNUmber AND drn_bln_CloseOut='False' AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(tdate, strDateFrmt) & "') " & _
                    "and cmr_txt_BoothNumber NOT IN (select drn_txt_BoothNumber FROM Dailyrentals WHERE drn_txt_BoothNumber=CM.cmr_txt_BoothNUmber AND drn_bln_CloseOut='True' AND drn_num_deletionlog=0 and drn_dtm_Rentalday='" & Format(tdate, strDateFrmt) & "') " & _
                    " and cmr_txt_BoothNumber NOT IN (SELECT cmr_txt_BoothNumber FROM COmbinedMOnthlyRentals WHERE cmr_bln_Deleted='False' and cmr_txt_BoothNumber=CM.cmr_txt_BoothNumber and cmr_txt_RentalYearMonth >=left(convert(varchar,dateadd(m,1,right(CM.cmr_txt_rentalyearMonth,2) + '/01/' +left(CM.cmr_txt_rentalyearMonth,4)),112),6) and cmr_txt_rentalyearmonth<='" & strCurDayComb & "') " & _
                    " UNION "
            End If
            ' Removes the trailing "UNION " (six characters) left by the last part that was added.
            str = Left(str, Len(str) - 6)
            Return str
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the alphabetically first product description of this vendor that contains ProdDesc
    ''' anywhere, or an empty string. For example, "pie" with products "Cherry pie" and "Apple pie"
    ''' returns "Apple pie". Only quotes are escaped, so % and _ inside ProdDesc act as LIKE
    ''' wildcards.
    ''' </summary>
    Public Shared Function GetVendorPrimeProduct(ByVal VendorID As Integer, ByVal ProdDesc As String) As String

        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sSQL As String

        Dim ProdID As Integer
        Dim ProdPrice As String

        Dim VendorPrimaryProduct As String
        Dim VendorName As String

        Dim strWriteProduct As String

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand

        sSQL = String.Empty
        strWriteProduct = String.Empty
        VendorPrimaryProduct = String.Empty

        Try
            sSQL = " SELECT prd_txt_ProductDescr, vpr_num_ProductId, ven_txt_VendorName " & _
                   " FROM Products, VendorProducts, Vendors " & _
                   " WHERE vpr_num_VendorId = " & VendorID & _
                   " AND prd_txt_ProductDescr LIKE '%" & SqlEscape(ProdDesc) & "%' " & _
                   " AND vpr_num_ProductId = prd_seq_ProductId " & _
                   " AND vpr_num_VendorId = ven_seq_VendorId " & _
                   " ORDER BY prd_txt_ProductDescr "
            objDBO.SQLQuery = sSQL
            objSQLCmd.CommandText = sSQL
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then
                VendorPrimaryProduct = objDS.Tables(0).Rows(0).Item(0).ToString
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        Finally
            objDBO = Nothing

        End Try

        Return VendorPrimaryProduct
    End Function

    ''' <summary>
    ''' Returns all vendors as "id : name;" entries, ordered by id when SortOrder is "1" and by name
    ''' otherwise. Returns "0" when there are none and "-1" on any error. A Nothing SortOrder fails
    ''' inside the Try and also yields "-1".
    ''' </summary>
    Public Shared Function LoadAllVendors(ByVal SortOrder As String) As String

        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet = New DataSet
        Dim objSQLCmd As SqlCommand = New SqlCommand
        Dim sbSQL As StringBuilder = New StringBuilder

        Dim VendorList As String = String.Empty
        Dim VendorID As String = String.Empty
        Dim VendorName As String = String.Empty
        Dim iRowCounter As Integer
        objDBO = New clsDBFunctions()

        Try

            sbSQL.Clear()
            sbSQL.Append(" SELECT ven_seq_VendorId, ven_txt_VendorName FROM Vendors ")
            If SortOrder.Equals(CStr(1)) Then
                sbSQL.Append(" ORDER BY ven_seq_VendorId ")
            Else
                sbSQL.Append(" ORDER BY ven_txt_VendorName ")
            End If
            objDBO.SQLQuery = sbSQL.ToString
            ' Only SQLQuery is set here; the command object passed along has no text.
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then
                For iRowCounter = 0 To objDS.Tables(0).Rows.Count - 1
                    VendorID = objDS.Tables(0).Rows(iRowCounter).Item(0).ToString
                    VendorName = objDS.Tables(0).Rows(iRowCounter).Item(1).ToString
                    VendorList = VendorList & VendorID & " : " & VendorName & ";"
                Next
            Else
                Return "0"
            End If

        Catch ex As Exception
            Return "-1"
        End Try

        Return VendorList

    End Function

    ''' <summary>
    ''' Returns "amount:date:value" built from the first row of the MRA_VendorLateFeeAmount result,
    ''' each part as column text. Any failure, including a non-numeric id rejected by CLng, is
    ''' swallowed and yields just the two colons.
    ''' </summary>
    Public Shared Function GetVendorLateFee(ByVal VendorId As String) As String
        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sbSQL As StringBuilder

        Dim LateAmount As String = String.Empty
        Dim Latedate As String = String.Empty
        Dim Zero As String = String.Empty

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand
        sbSQL = New StringBuilder

        Try
            sbSQL.Clear()
            ' CLng means only a whole number reaches the EXEC text.
            sbSQL.Append(" EXEC MRA_VendorLateFeeAmount " & CLng(VendorId))

            objDBO.SQLQuery = sbSQL.ToString
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then
                LateAmount = objDS.Tables(0).Rows(0).Item(0).ToString
                Latedate = objDS.Tables(0).Rows(0).Item(1).ToString
                Zero = objDS.Tables(0).Rows(0).Item(2).ToString
                If String.IsNullOrEmpty(Latedate) Then
                    Latedate = ""
                End If
            End If

        Catch ex As Exception

        End Try

        Return LateAmount & ":" & Latedate & ":" & Zero
    End Function

    ''' <summary>
    ''' Returns False unless Sysparms has a row whose spm_bln_ApplyLateFee converts to True. Errors
    ''' are swallowed and also give False.
    ''' </summary>
    Public Shared Function IsLateFeeApplicable() As Boolean
        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sbSQL As StringBuilder

        Dim result As Boolean
        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand
        sbSQL = New StringBuilder
        Try
            sbSQL.Clear()
            sbSQL.Append(" SELECT spm_bln_ApplyLateFee FROM Sysparms ")
            objDBO.SQLQuery = sbSQL.ToString
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then
                result = CBool(objDS.Tables(0).Rows(0).Item(0))
            End If

        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the data a vendor-creation form needs, as four sections joined by "À": whether a
    ''' vendor id must be specified ("True" or "False"), a fixed list of state codes, all category
    ''' descriptions and all product descriptions. Items inside each list are separated by "Ÿ". Any
    ''' failure returns "ERROR".
    ''' </summary>
    Public Shared Function GetDetailsForVendorCreate() As String

        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sbSQL As StringBuilder

        Dim ReturnString As String = ""
        Dim CategoryList As String = ""
        Dim ProductList As String = ""
        Dim ScounuterA As Integer
        Dim ScounuterB As Integer
        Dim VendorCreateData As String
        Dim Vendor_ID_Required As Boolean

        Dim SalesTaxes As String

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand
        sbSQL = New StringBuilder

        Try

            sbSQL.Clear()
            sbSQL.Append(" SELECT spm_bln_SpecifyVendorId FROM sysparms ")
            objDBO.SQLQuery = sbSQL.ToString
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then
                ' CBool of text accepts "True" and "False" as well as numeric text.
                Vendor_ID_Required = CBool(objDS.Tables(0).Rows(0).Item(0).ToString)
            Else
                Vendor_ID_Required = False
            End If

            objDS.Dispose()

            ' Each entry is "code,name". SaveVendorDetails splits the chosen entry on "," and
            ' writes part 0 as the state code and part 1 as the state name.
            SalesTaxes = "AK,Alaska"
            SalesTaxes += "Ÿ" + "AL,Alabama"
            SalesTaxes += "Ÿ" + "AR,Arkansas"
            SalesTaxes += "Ÿ" + "AZ,Arizona"
            SalesTaxes += "Ÿ" + "CA,California"
            SalesTaxes += "Ÿ" + "CO,Colorado"
            SalesTaxes += "Ÿ" + "CT,Connecticut"
            SalesTaxes += "Ÿ" + "DC,District of Columbia"
            SalesTaxes += "Ÿ" + "DE,Delaware"
            SalesTaxes += "Ÿ" + "FL,Florida"
            SalesTaxes += "Ÿ" + "GA,Georgia"
            SalesTaxes += "Ÿ" + "HI,Hawaii"
            SalesTaxes += "Ÿ" + "IA,Iowa"
            SalesTaxes += "Ÿ" + "ID,Idaho"
            SalesTaxes += "Ÿ" + "IL,Illinois"
            SalesTaxes += "Ÿ" + "IN,Indiana"
            SalesTaxes += "Ÿ" + "KS,Kansas"
            SalesTaxes += "Ÿ" + "KY,Kentucky"
            SalesTaxes += "Ÿ" + "LA,Louisiana"
            SalesTaxes += "Ÿ" + "MA,Massachusetts"
            SalesTaxes += "Ÿ" + "MD,Maryland"
            SalesTaxes += "Ÿ" + "ME,Maine"
            SalesTaxes += "Ÿ" + "MI,Michigan"
            SalesTaxes += "Ÿ" + "MN,Minnesota"
            SalesTaxes += "Ÿ" + "MO,Missouri"
            SalesTaxes += "Ÿ" + "MS,Mississippi"
            SalesTaxes += "Ÿ" + "MT,Montana"
            SalesTaxes += "Ÿ" + "MX,MEXICO"
            SalesTaxes += "Ÿ" + "NC,North Carolina"
            SalesTaxes += "Ÿ" + "ND,North Dakota"
            SalesTaxes += "Ÿ" + "NE,Nebraska"
            SalesTaxes += "Ÿ" + "NH,New Hampshire"
            SalesTaxes += "Ÿ" + "NJ,New Jersey"
            SalesTaxes += "Ÿ" + "NM,New Mexico"
            SalesTaxes += "Ÿ" + "NV,Nevada"
            SalesTaxes += "Ÿ" + "NY,New York"
            SalesTaxes += "Ÿ" + "OH,Ohio"
            SalesTaxes += "Ÿ" + "OK,Oklahoma"
            SalesTaxes += "Ÿ" + "OR,Oregon"
            SalesTaxes += "Ÿ" + "PA,Pennsylvania"
            SalesTaxes += "Ÿ" + "PR,Puerto Rico"
            SalesTaxes += "Ÿ" + "RI,Rhode Island"
            SalesTaxes += "Ÿ" + "SC,South Carolina"
            SalesTaxes += "Ÿ" + "SD,South Dakota"
            SalesTaxes += "Ÿ" + "TN,Tennessee"
            SalesTaxes += "Ÿ" + "TX,Texas"
            SalesTaxes += "Ÿ" + "UT,Utah"
            SalesTaxes += "Ÿ" + "VA,Virginia"
            SalesTaxes += "Ÿ" + "VI,Virgin Islands"
            SalesTaxes += "Ÿ" + "VT,Vermont"
            SalesTaxes += "Ÿ" + "WA,Washington"
            SalesTaxes += "Ÿ" + "WI,Wisconsin"
            SalesTaxes += "Ÿ" + "WV,West Virginia"
            SalesTaxes += "Ÿ" + "WY,Wyoming"


            sbSQL.Clear()
            ' No ORDER BY, so categories come back in whatever order the server returns them.
            sbSQL.Append(" Select cat_txt_CategoryDescr from categories ")

            objDBO.SQLQuery = sbSQL.ToString
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then

                For ScounuterA = 0 To objDS.Tables(0).Rows.Count - 1
                    ' The separator is added before every item except the first, so the list has
                    ' no leading or trailing "Ÿ".
                    If CategoryList <> "" Then
                        CategoryList = CategoryList + "Ÿ"
                    End If
                    CategoryList += objDS.Tables(0).Rows(ScounuterA).Item("cat_txt_CategoryDescr")
                Next
            Else
                CategoryList = ""
            End If

            objDS.Dispose()

            sbSQL.Clear()
            ' No ORDER BY here either.
            sbSQL.Append(" Select prd_txt_ProductDescr from products ")
            objDBO.SQLQuery = sbSQL.ToString
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then

                For ScounuterB = 0 To objDS.Tables(0).Rows.Count - 1
                    If ProductList <> "" Then
                        ProductList = ProductList + "Ÿ"
                    End If
                    ProductList += objDS.Tables(0).Rows(ScounuterB).Item("prd_txt_ProductDescr")
                Next
            Else
                ProductList = ""
            End If

            objDS.Dispose()

            VendorCreateData = Vendor_ID_Required.ToString + "À" + SalesTaxes + "À" + CategoryList + "À" + ProductList

            ReturnString = VendorCreateData

        Catch ex As Exception
            VendorCreateData = "ERROR"
            ReturnString = VendorCreateData
        End Try

        Return ReturnString

    End Function

    ''' <summary>
    ''' Returns one vendor's details as "À"-separated fields: name, address, zip, city,
    ''' "statecode,state", telephone, cell phone, license number and license expiry. Two more
    ''' sections follow: the product list and the primary product. Returns "Details Not Found" when
    ''' the id has no row and "ERROR" on any failure, including a non-numeric id.
    ''' </summary>
    Public Shared Function GetVendorDetails(ByVal strVendorID As String) As String

        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sbSQL As StringBuilder

        Dim ReturnStrFromComponent As String
        Dim ReturnStr As String = ""
        Dim ScounuterA As Integer
        Dim VendorPrimProd As String = ""
        Dim VendorPrimProd1 As String = ""

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand
        sbSQL = New StringBuilder

        Try
            sbSQL.Clear()
            sbSQL.Append(" select ven_txt_VendorName, isnull(ven_txt_Address1,'') as ven_txt_Address1, isnull(ven_txt_ZipCode,'') as ven_txt_ZipCode, isnull(zip_txt_City,'') as zip_txt_City,  ")
            sbSQL.Append(" isnull(zip_txt_StateCode,'') as zip_txt_StateCode, isnull(zip_txt_State,'') as zip_txt_State, isnull(ven_txt_TelePhone,'') as ven_txt_TelePhone, isnull(ven_txt_CellPhone,'') as ven_txt_CellPhone, isnull(ven_txt_DriverLicenseNo,'') as ven_txt_DriverLicenseNo, isnull(ven_dtm_DriverLicenseExpiryDate,'') as ven_dtm_DriverLicenseExpiryDate  ")
            ' The left join keeps vendors whose zip has no Zipcode row; their city and state come
            ' back through ISNULL.
            sbSQL.Append(" FROM Vendors left join Zipcode on ven_txt_ZipCode=zip_txt_ZipCode ")
            ' CLng means only a whole number is placed in the WHERE clause.
            sbSQL.Append(" WHERE ven_seq_VendorId=" & CLng(strVendorID) & " ")
            objDBO.SQLQuery = sbSQL.ToString
            objDBO.GetDataSet(objDS, objSQLCmd)

            If objDS.Tables(0).Rows.Count > 0 Then

                ReturnStr = objDS.Tables(0).Rows(0).Item("ven_txt_VendorName") + "À"
                ReturnStr = ReturnStr + objDS.Tables(0).Rows(0).Item("ven_txt_Address1") + "À"
                ReturnStr = ReturnStr + objDS.Tables(0).Rows(0).Item("ven_txt_ZipCode") + "À"

                ' City and state are written only when the vendor has a zip code. Otherwise two
                ' empty fields are written so later fields keep their positions.
                If Not objDS.Tables(0).Rows(0).Item("ven_txt_ZipCode").Equals("") And Not IsDBNull(objDS.Tables(0).Rows(0).Item("ven_txt_ZipCode")) Then

                    ReturnStr = ReturnStr + objDS.Tables(0).Rows(0).Item("zip_txt_City") + "À"
                    ReturnStr = ReturnStr + objDS.Tables(0).Rows(0).Item("zip_txt_StateCode") + "," + objDS.Tables(0).Rows(0).Item("zip_txt_State") + "À"

                Else
                    ReturnStr = ReturnStr + "À"
                    ReturnStr = ReturnStr + "À"
                End If

                ReturnStr = ReturnStr + objDS.Tables(0).Rows(0).Item("ven_txt_TelePhone") + "À"
                ReturnStr = ReturnStr + objDS.Tables(0).Rows(0).Item("ven_txt_CellPhone") + "À"
                ReturnStr = ReturnStr + objDS.Tables(0).Rows(0).Item("ven_txt_DriverLicenseNo") + "À"
                ReturnStr = ReturnStr + objDS.Tables(0).Rows(0).Item("ven_dtm_DriverLicenseExpiryDate")

            Else
                ReturnStr = "Details Not Found"
            End If

            objDS.Dispose()

            If ReturnStr <> "Details Not Found" Then

                sbSQL.Clear()
                ' Each product of the vendor, with its category and its priority in
                ' VendorProducts.
                sbSQL.Append(" Select prd_txt_ProductDescr,cat_txt_CategoryDescr,vpr_num_Priority from Vendorproducts ")
                sbSQL.Append(" inner Join products on prd_seq_ProductId=vpr_num_ProductId ")
                sbSQL.Append(" inner Join categories on cat_seq_CategoryId=prd_num_CategoryId ")
                sbSQL.Append(" where vpr_num_VendorId=" & CLng(strVendorID) & "  ")
                objDBO.SQLQuery = sbSQL.ToString
                objDBO.GetDataSet(objDS, objSQLCmd)

                If objDS.Tables(0).Rows.Count > 0 Then

                    For ScounuterA = 0 To objDS.Tables(0).Rows.Count - 1
                        If VendorPrimProd <> "" Then
                            VendorPrimProd = VendorPrimProd + "Ÿ"
                        End If
                        ' Names shorter than 20 characters are padded with spaces to width 20
                        ' before ": category"; for example, "Honey" (5 characters) gets 15 spaces.
                        ' Every entry starts with a space, and entries are joined by "Ÿ".
                        If Len(objDS.Tables(0).Rows(ScounuterA).Item("prd_txt_ProductDescr")) > 20 Then
                            VendorPrimProd = VendorPrimProd + " " + objDS.Tables(0).Rows(ScounuterA).Item("prd_txt_ProductDescr") + ": " + objDS.Tables(0).Rows(ScounuterA).Item("cat_txt_CategoryDescr")
                        Else
                            VendorPrimProd = VendorPrimProd + " " + objDS.Tables(0).Rows(ScounuterA).Item("prd_txt_ProductDescr") + Space(20 - Len(objDS.Tables(0).Rows(ScounuterA).Item("prd_txt_ProductDescr"))) + ": " + objDS.Tables(0).Rows(ScounuterA).Item("cat_txt_CategoryDescr")
                        End If

                        ' Priority 0 marks the primary product, as written by SaveVendorDetails.
                        ' If several rows have 0, the last one read wins.
                        If objDS.Tables(0).Rows(ScounuterA).Item("vpr_num_Priority") = "0" Then
                            VendorPrimProd1 = objDS.Tables(0).Rows(ScounuterA).Item("prd_txt_ProductDescr")
                        End If
                    Next

                Else
                    VendorPrimProd = ""
                End If

                objDS.Dispose()

                ' The product list and primary product are appended only for a vendor that was
                ' found.
                ReturnStr = ReturnStr + "À" + VendorPrimProd.ToString + "À" + VendorPrimProd1

            End If

            ReturnStrFromComponent = ReturnStr

        Catch ex As Exception
            ReturnStr = "ERROR"
            ReturnStrFromComponent = ReturnStr
        End Try

        Return ReturnStrFromComponent

    End Function

    ''' <summary>
    ''' Creates or updates a vendor and returns "Saved:&lt;id&gt;" or "Failed". An empty or "0"
    ''' Vendor_ID gets the next id, an existing id is updated, and an unknown id is inserted with
    ''' that id. The zip code's city and state are then upserted and the vendor's product links
    ''' replaced. For market "18", discount plans are reset. A transaction on a new connection is
    ''' committed at the end or rolled back on failure.
    ''' </summary>
    Public Shared Function SaveVendorDetails(ByVal Vendor_ID As String, ByVal Vendor_Name As String, ByVal Vendor_Address As String, _
                                             ByVal Vendor_City As String, ByVal Vendor_State As String, ByVal Vendor_ZipCode As String, _
                                             ByVal Vendor_Telephone As String, ByVal Vendor_CellPhone As String, ByVal Vendor_DLNum As String, _
                                             ByVal Vendor_DLExp As String, ByVal ProductString As String, ByVal Primary As String) As String

        Dim objDBO As clsDBFunctions
        Dim objDS As DataSet
        Dim objSQLCmd As SqlCommand
        Dim sbSQL As StringBuilder
        Dim settings As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings

        Dim objSaveCommand As SqlCommand

        Dim ProdLevelExist As Boolean

        Dim ReturnStrFromComponent As String
        Dim ReturnStr As String
        Dim strVendorID As String = ""

        Dim myProductArray As String()
        Dim myPrimaryProductArray As String()
        Dim mySalesTaxArray As String()

        Dim valID As String
        Dim ScounuterA As Integer
        Dim strWriteCategory As String
        Dim strWriteProduct As String

        ReturnStr = String.Empty
        valID = String.Empty

        objDBO = New clsDBFunctions()
        objDS = New DataSet
        objSQLCmd = New SqlCommand
        sbSQL = New StringBuilder
        objSaveCommand = New SqlCommand

        strVendorID = ""

        ' Read before the connection opens; compared with "18" near the end of the method.
        Dim strMktId As String = FetchMarketID()

        Dim connection As New SqlConnection(_connStr)
        connection.Open()

        objSaveCommand.Connection = connection
        Dim objTran As SqlTransaction

        ' Started before the Try, so a failure opening the connection or beginning the transaction
        ' propagates instead of returning "Failed".
        objTran = connection.BeginTransaction
        objSaveCommand.Transaction = objTran

        Try
            ' The first four text fields are trimmed and quote-doubled by hand. The remaining
            ' fields go through SqlEscape without trimming.
            Vendor_Name = Vendor_Name.Trim()
            Vendor_Name = Vendor_Name.Replace("'", "''")

            Vendor_Address = Vendor_Address.Trim()
            Vendor_Address = Vendor_Address.Replace("'", "''")

            Vendor_City = Vendor_City.Trim()
            Vendor_City = Vendor_City.Replace("'", "''")

            Vendor_DLNum = Vendor_DLNum.Trim()
            Vendor_DLNum = Vendor_DLNum.Replace("'", "''")

            Vendor_ZipCode = SqlEscape(Vendor_ZipCode)
            Vendor_Telephone = SqlEscape(Vendor_Telephone)
            Vendor_CellPhone = SqlEscape(Vendor_CellPhone)
            Vendor_DLExp = SqlEscape(Vendor_DLExp)

            ' Vendor_State is a "code,name" entry from GetDetailsForVendorCreate. Index 0 becomes
            ' the state code and index 1 the state name, so the value needs a comma whenever a zip
            ' code is given.
            mySalesTaxArray = SqlEscape(Vendor_State).Split(",")
            ' Products arrive as "Ÿ"-separated items of the form "product:category"; empty items
            ' are dropped.
            myProductArray = SqlEscape(ProductString).Split(New Char() {"Ÿ"c}, StringSplitOptions.RemoveEmptyEntries)

            ' Only the part before the first ":" of Primary is compared with each product name.
            myPrimaryProductArray = SqlEscape(Primary).Split(":")

            If Vendor_ID = "" Or Vendor_ID = "0" Then
                sbSQL.Clear()
                sbSQL.Append(" select max(ven_seq_VendorId) as MaxID ")
                sbSQL.Append(" FROM Vendors ")
                objDBO.SQLQuery = sbSQL.ToString
                objDBO.GetDataSet(objDS, objSQLCmd)
                If objDS.Tables(0).Rows.Count > 0 Then
                    ' For example, a maximum id of 41 gives "42"; the number is stored as text in
                    ' strVendorID.
                    strVendorID = Val(objDS.Tables(0).Rows(0).Item("MaxID").ToString) + 1
                Else
                    strVendorID = 1
                End If
                sbSQL.Clear()
                sbSQL.Append(" INSERT INTO Vendors (ven_seq_VendorId,ven_txt_VendorName, ven_txt_Address1, ")
                sbSQL.Append(" ven_txt_ZipCode, ven_txt_TelePhone, ven_txt_CellPhone, ven_txt_DriverLicenseNo, ")
                sbSQL.Append(" ven_dtm_DriverLicenseExpiryDate, ven_txt_EmailAddr, ven_dtm_VendorSinceDate,ven_txt_AccountType, ven_bln_InActive) ")
                sbSQL.Append(" VALUES (" & strVendorID & ",'" & Vendor_Name & "', '" & Vendor_Address & "', ")
                sbSQL.Append("'" & Vendor_ZipCode & "','" & Vendor_Telephone & "','" & Vendor_CellPhone & "','" & Vendor_DLNum & "',")
                ' Now.Date is embedded as culture-formatted text. A new vendor gets an empty
                ' e-mail, account type 'Permanent' and InActive 0.
                sbSQL.Append("'" & Vendor_DLExp & "','','" & Now.Date & "','Permanent', 0)")
                objDBO.SQLQuery = sbSQL.ToString
                objSQLCmd.CommandText = sbSQL.ToString
                objDBO.ExecuteQuery(objSQLCmd)

            Else

                sbSQL.Clear()
                sbSQL.Append(" select ven_seq_VendorId ")
                sbSQL.Append(" FROM Vendors ")
                ' CLng throws for a non-numeric id; the handler below rolls back and returns
                ' "Failed".
                sbSQL.Append(" WHERE ven_seq_VendorId=" & CLng(Vendor_ID) & " ")
                objDBO.SQLQuery = sbSQL.ToString
                objDBO.GetDataSet(objDS, objSQLCmd)
                If objDS.Tables(0).Rows.Count > 0 Then
                    sbSQL.Clear()
                    ' Updates the same fields that an insert sets, except the e-mail, vendor-since
                    ' date, account type and inactive flag.
                    sbSQL.Append(" Update Vendors set ven_txt_VendorName='" & Vendor_Name & "', ven_txt_Address1='" & Vendor_Address & "', ")
                    sbSQL.Append(" ven_txt_ZipCode='" & Vendor_ZipCode & "', ven_txt_TelePhone='" & Vendor_Telephone & "', ven_txt_CellPhone='" & Vendor_CellPhone & "', ven_txt_DriverLicenseNo='" & Vendor_DLNum & "', ")
                    sbSQL.Append(" ven_dtm_DriverLicenseExpiryDate='" & Vendor_DLExp & "' ")
                    sbSQL.Append(" where  ven_seq_VendorId=" & CLng(Vendor_ID) & " ")
                    objDBO.SQLQuery = sbSQL.ToString
                    objSQLCmd.CommandText = sbSQL.ToString
                    objDBO.ExecuteQuery(objSQLCmd)
                Else
                    ' An id that is not in the table is inserted as given rather than replaced by
                    ' the next id.
                    sbSQL.Clear()
                    sbSQL.Append(" INSERT INTO Vendors (ven_seq_VendorId, ven_txt_VendorName, ven_txt_Address1, ")
                    sbSQL.Append(" ven_txt_ZipCode, ven_txt_TelePhone, ven_txt_CellPhone, ven_txt_DriverLicenseNo, ")
                    sbSQL.Append(" ven_dtm_DriverLicenseExpiryDate, ven_txt_EmailAddr, ven_dtm_VendorSinceDate,ven_txt_AccountType,ven_bln_InActive) ")
                    sbSQL.Append(" VALUES (" & CLng(Vendor_ID) & ", '" & Vendor_Name & "', '" & Vendor_Address & "', ")
                    sbSQL.Append("'" & Vendor_ZipCode & "','" & Vendor_Telephone & "','" & Vendor_CellPhone & "','" & Vendor_DLNum & "',")
                    sbSQL.Append("'" & Vendor_DLExp & "','','" & Now.Date & "','Permanent',0)")
                    objDBO.SQLQuery = sbSQL.ToString
                    objSQLCmd.CommandText = sbSQL.ToString
                    objDBO.ExecuteQuery(objSQLCmd)
                End If

            End If


            ' The Zipcode table is touched only when a zip code was supplied.
            If Vendor_ZipCode <> "" Then
                sbSQL.Clear()
                sbSQL.Append(" select zip_txt_ZipCode ")
                sbSQL.Append(" FROM Zipcode ")
                sbSQL.Append(" WHERE zip_txt_ZipCode = '" & Vendor_ZipCode & "'")
                objDBO.SQLQuery = sbSQL.ToString
                objDBO.GetDataSet(objDS, objSQLCmd)
                If objDS.Tables(0).Rows.Count > 0 Then
                    sbSQL.Clear()
                    ' One Zipcode row serves every vendor with that code, so saving this vendor
                    ' rewrites city and state for the others too. The country code is fixed at 1.
                    sbSQL.Append(" Update Zipcode set zip_txt_City='" & Vendor_City & "', zip_txt_State='" & mySalesTaxArray(1) & "',zip_txt_StateCode='" & mySalesTaxArray(0) & "',zip_num_CountryCode=1 ")
                    sbSQL.Append(" WHERE zip_txt_ZipCode = '" & Vendor_ZipCode & "'  ")

                    objDBO.SQLQuery = sbSQL.ToString
                    objSQLCmd.CommandText = sbSQL.ToString
                    objDBO.ExecuteQuery(objSQLCmd)
                Else
                    sbSQL.Clear()
                    sbSQL.Append(" Insert into Zipcode (zip_txt_ZipCode, zip_txt_City, zip_txt_State, zip_txt_StateCode, zip_num_CountryCode) ")
                    sbSQL.Append(" Values ('" & Vendor_ZipCode & "','" & Vendor_City & "','" & mySalesTaxArray(1) & "','" & mySalesTaxArray(0) & "',1) ")
                    objDBO.SQLQuery = sbSQL.ToString
                    objSQLCmd.CommandText = sbSQL.ToString
                    objDBO.ExecuteQuery(objSQLCmd)
                End If

            End If

            ' For a new vendor, the computed id is already in strVendorID.
            If Vendor_ID = "" Or Vendor_ID = "0" Then
                strVendorID = CStr(strVendorID)
            Else
                strVendorID = Vendor_ID
            End If

            ' Existing product links are deleted first, so the submitted list replaces them. An
            ' empty list leaves the vendor with no products.
            sbSQL.Clear()
            sbSQL.Append(" Delete from VendorProducts ")
            sbSQL.Append(" WHERE vpr_num_VendorId = " & CLng(strVendorID) & "  ")
            objDBO.SQLQuery = sbSQL.ToString
            objSQLCmd.CommandText = sbSQL.ToString
            objDBO.ExecuteQuery(objSQLCmd)

            For ScounuterA = 0 To myProductArray.Count - 1

                Dim arrProdComposition As String
                Dim arrProdCompo As String()
                arrProdComposition = myProductArray(ScounuterA)
                ' arrProdCompo(1) is read below, so every product item needs a ":" followed by its
                ' category.
                arrProdCompo = arrProdComposition.Split(":")

                sbSQL.Clear()
                sbSQL.Append(" select prd_txt_ProductDescr,prd_num_CategoryId ")
                sbSQL.Append(" FROM Products ")
                ' Products are matched by exact description after trimming.
                sbSQL.Append(" WHERE prd_txt_ProductDescr = '" & arrProdCompo(0).Trim & "' ")
                objDBO.SQLQuery = sbSQL.ToString
                objDBO.GetDataSet(objDS, objSQLCmd)

                If objDS.Tables(0).Rows.Count > 0 Then
                    sbSQL.Clear()
                    ' An existing product is moved to the named category. An unknown category name
                    ' makes the subquery yield NULL.
                    sbSQL.Append(" Update products set prd_num_CategoryId=(select top 1 cat_seq_CategoryId from Categories where cat_txt_CategoryDescr='" & arrProdCompo(1).Trim & "') ")
                    sbSQL.Append(" where prd_txt_ProductDescr='" & arrProdCompo(0).Trim & "' ")

                    objDBO.SQLQuery = sbSQL.ToString
                    objSQLCmd.CommandText = sbSQL.ToString
                    objDBO.ExecuteQuery(objSQLCmd)
                Else
                    sbSQL.Clear()
                    sbSQL.Append(" Insert into Products (prd_txt_ProductDescr, prd_num_CategoryId) ")
                    ' top 1 picks a single category when several share the description.
                    sbSQL.Append(" values ('" & arrProdCompo(0).Trim & "',(Select top 1 cat_seq_CategoryId from Categories where cat_txt_CategoryDescr='" & arrProdCompo(1).Trim & "')) ")
                    objDBO.SQLQuery = sbSQL.ToString
                    objSQLCmd.CommandText = sbSQL.ToString
                    objDBO.ExecuteQuery(objSQLCmd)
                End If

                sbSQL.Clear()
                sbSQL.Append(" Insert into VendorProducts(vpr_num_VendorId, vpr_num_ProductId, vpr_num_Priority) ")
                sbSQL.Append(" Values (" & CLng(strVendorID) & ", (select top 1 prd_seq_ProductId from Products where prd_txt_ProductDescr='" & arrProdCompo(0).Trim & "') ")
                ' Priority 0 goes to the primary product and 1 to the rest, matching what
                ' GetVendorDetails reads back.
                If myPrimaryProductArray(0).Trim.Equals(arrProdCompo(0).Trim) Then
                    sbSQL.Append(" ,0) ")
                Else
                    sbSQL.Append(" ,1) ")
                End If
                objDBO.SQLQuery = sbSQL.ToString
                objSQLCmd.CommandText = sbSQL.ToString
                objDBO.ExecuteQuery(objSQLCmd)
            Next

            ' For market id "18", the vendor's old plan rows are removed and one
            ' VendorDiscountPlans row is added per row in DiscountPlans.
            If strMktId = "18" Then
                sbSQL.Clear()
                sbSQL.Append(" Delete from VendorDiscountPlans ")
                sbSQL.Append(" WHERE vpl_num_VendorId = " & CLng(strVendorID) & "  ")
                objDBO.SQLQuery = sbSQL.ToString
                objSQLCmd.CommandText = sbSQL.ToString
                objDBO.ExecuteQuery(objSQLCmd)

                sbSQL.Clear()
                sbSQL.Append(" select dpl_seq_Id ")
                sbSQL.Append(" FROM DiscountPlans ")
                objDBO.SQLQuery = sbSQL.ToString
                objDBO.GetDataSet(objDS, objSQLCmd)

                If objDS.Tables(0).Rows.Count > 0 Then
                    ' Reuses ScounuterA; the product loop above has already finished with it.
                    For ScounuterA = 0 To objDS.Tables(0).Rows.Count - 1
                        Dim strInserQuery As String
                        strInserQuery = " INSERT INTO VendorDiscountPlans (vpl_num_VendorId,vpl_num_PlanId)  VALUES (" & CLng(strVendorID) & ",'" & objDS.Tables(0).Rows(ScounuterA).Item(0) & "')"

                        objDBO.SQLQuery = strInserQuery
                        objDBO.ExecuteQuery()
                    Next
                End If
            End If

            ' Commit and close happen only after every statement above has succeeded.
            objTran.Commit()

            connection.Close()

            ReturnStrFromComponent = "Saved:" + strVendorID
            ReturnStr = ReturnStrFromComponent

        Catch ex As Exception

            ' Any exception rolls back and closes the connection, and the caller gets "Failed"
            ' with no further detail.
            objTran.Rollback()

            connection.Close()

            ReturnStrFromComponent = "Failed"
            ReturnStr = ReturnStrFromComponent

        End Try


        Return ReturnStrFromComponent

    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
    ''' it's becomes it''s. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlEscape(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function
End Class
