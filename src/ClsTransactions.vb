' Most of these Shared functions build a SQL string, give it to both clsDBFunctions.SQLQuery and
' an SqlCommand's CommandText, fill a new DataSet through GetDataSet, and flatten the first table
' into a string (joined with ":", "," or ", ") or an integer that the caller splits or shows.
' GetRentalTypeInitials is the exception: it is a pure lookup with no database access. No state is
' shared between calls, because every query method creates its own DataSet, command and
' clsDBFunctions. Failure handling varies: most methods catch errors and return an empty string,
' "0" or a fixed text, while GetProductIdByVendorId, GetBoothTypeBoothCategory and GetBoothTaxes
' rethrow a new Exception that carries only the original message.
Imports clsUtility

''' <summary>
''' The class has no fields and only Public Shared functions, so callers never create an instance.
''' </summary>
Public Class ClsTransactions

    
    'get Admin Default Settings
    Public Shared Function GetDefaultSettings() As String

        ' Reads only the first Sysparms row and joins its nine columns with ":" in SELECT order.
        ' If the table has no rows, the result is an empty string. A column holding DBNull becomes
        ' an empty field, because DBNull.ToString is "".
        Dim oDataSet As DataSet
        Dim DBFunctions As New clsDBFunctions
        Dim oCommand As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand
        Dim intCnt As Integer
        Dim strSql As String
        Dim ReturnString As String

        oDataSet = New DataSet()
        strSql = String.Empty
        ReturnString = String.Empty
        intCnt = 0


        Try

            strSql = " SELECT spm_num_DefaultRentalType, spm_bln_ApplyLateFee, spm_num_Day, spm_bln_DisplaySpecificDate, " & _
                        " spm_num_GracePeriod, spm_num_LateFeeAmount,  spm_bln_FixedAmount, spm_bln_FlatFee, " & _
                        " spm_bln_DefaultRevenueCategory  FROM Sysparms "

            DBFunctions.SQLQuery = strSql

            oCommand.CommandText = strSql

            DBFunctions.GetDataSet(oDataSet, oCommand)
            If oDataSet.Tables(0).Rows.Count > 0 Then

                ' IIf evaluates both branches, which is harmless here because both are plain
                ' reads. A first column of "0" is reported as "1", so values "0","a",...,"h"
                ' produce "1:a:...:h", while "3" stays "3:a:...".
                ReturnString = IIf(oDataSet.Tables(0).Rows(intCnt).Item(0).ToString = "0", "1", oDataSet.Tables(0).Rows(intCnt).Item(0).ToString) &
                               ":" & oDataSet.Tables(0).Rows(intCnt).Item(1).ToString &
                               ":" & oDataSet.Tables(0).Rows(intCnt).Item(2).ToString &
                               ":" & oDataSet.Tables(0).Rows(intCnt).Item(3).ToString &
                               ":" & oDataSet.Tables(0).Rows(intCnt).Item(4).ToString &
                               ":" & oDataSet.Tables(0).Rows(intCnt).Item(5).ToString &
                               ":" & oDataSet.Tables(0).Rows(intCnt).Item(6).ToString &
                               ":" & oDataSet.Tables(0).Rows(intCnt).Item(7).ToString &
                                ":" & oDataSet.Tables(0).Rows(intCnt).Item(8).ToString
            End If

        Catch ex As Exception
            ' This failure text contains a single colon, so a caller splitting on ":" gets two
            ' fields instead of nine and can tell it apart from a real settings row.
            ReturnString = "DEFAULT SETTINGS FOR PAYMENT : FAILED"
        Finally
            DBFunctions = Nothing
        End Try
        GetDefaultSettings = ReturnString

    End Function

    Public Shared Function GetAllVendorsWithDues() As String

        ' Returns, as a string, the number of rows in VendorCheckIn with no filter applied. Any
        ' exception yields "0".
        Dim oDataSet As DataSet
        Dim DBFunctions As clsDBFunctions
        Dim oCommand As Data.SqlClient.SqlCommand
        Dim intCnt As Integer
        Dim strSql As String
        Dim ReturnString As String = String.Empty

        strSql = String.Empty
        DBFunctions = New clsDBFunctions
        oCommand = New Data.SqlClient.SqlCommand

        oDataSet = New DataSet()
        intCnt = 0


        Try

            strSql = " SELECT COUNT(*)" & _
                     " FROM VendorCheckIn "

            DBFunctions.SQLQuery = strSql
            oCommand.CommandText = strSql
            DBFunctions.GetDataSet(oDataSet, oCommand)

            If oDataSet.Tables(0).Rows.Count > 0 Then

                ' COUNT(*) always returns exactly one row, so the loop runs once and Rows(0) holds
                ' the count. Even with more rows, only Rows(0) would be read.
                For intCnt = 0 To CInt(oDataSet.Tables(0).Rows.Count) - 1
                    ReturnString = oDataSet.Tables(0).Rows(0).Item(0).ToString
                Next
            Else
                ReturnString = CStr(0)
            End If

        Catch ex As Exception
            ReturnString = CStr(0)
        Finally
            DBFunctions = Nothing
        End Try

        GetAllVendorsWithDues = ReturnString

    End Function


    Public Shared Function GetBookedBooths(ByVal VendorID As Integer) As String

        ' Lists today's booth numbers for the vendor, skipping rows flagged as deleted, absentee
        ' or vacation. The list is ordered by booth number and joined with "," without spaces.
        ' With no DISTINCT, a booth that has several matching rows appears once per row.
        Dim oDataSet As DataSet
        Dim DBFunctions As New clsDBFunctions
        Dim Utility As New clsUtility
        Dim oCommand As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand
        Dim strSql As String
        Dim BoothList As String = String.Empty
        Dim intCnt As Integer

        strSql = String.Empty
        oDataSet = New DataSet()
        intCnt = 0

        Try
            ' Today is taken from the application server's clock (Now) as MM/dd/yyyy. It is
            ' compared with the rental date converted by CONVERT style 101, which also gives
            ' mm/dd/yyyy with no time part, so any time of day on the stored date is ignored.
            strSql = " SELECT brd_txt_BoothNumber, brd_num_Rentaltype " & _
                " FROM BoothRentalDates  " & _
                " WHERE brd_num_VendorId = " & CStr(VendorID) & _
                " AND brd_num_DeletionLog = 0 " & _
                " AND brd_bln_Absentee = 0 " & _
                " AND brd_bln_Vacation = 0 " & _
                " AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) " & _
                " = '" & Format(Now(), "MM/dd/yyyy") & "'" & _
                " ORDER BY brd_txt_BoothNumber "

            DBFunctions.SQLQuery = strSql
            oCommand.CommandText = strSql

            DBFunctions.GetDataSet(oDataSet, oCommand)
            If oDataSet.Tables(0).Rows.Count > 0 Then
                For intCnt = 0 To CInt(oDataSet.Tables(0).Rows.Count) - 1
                    BoothList = BoothList & oDataSet.Tables(0).Rows(intCnt).Item(0).ToString & ","
                Next
                ' This line is only reached when at least one row exists, so dropping the last
                ' character always removes the trailing comma. For example, rows A1 and B2 build
                ' "A1,B2," and the result is "A1,B2".
                BoothList = Microsoft.VisualBasic.Left$(BoothList, Len(BoothList) - 1)
            Else
                BoothList = String.Empty
            End If
            GetBookedBooths = BoothList
        Catch ex As Exception
            GetBookedBooths = String.Empty
        End Try
        ' Assigning the function to itself keeps whatever the Try or Catch branch already set.
        GetBookedBooths = GetBookedBooths

    End Function

    'Return Company Name
    Public Shared Function GetCompanyName(ByVal VendorID As Integer) As String

        ' Returns the company name from the first matching Vendors row, or "(no name)" when there
        ' is no row or the query fails. A row whose name is DBNull returns "", not "(no name)".
        Dim oDataSet As DataSet
        Dim DBFunctions As New clsDBFunctions
        Dim Utility As New clsUtility
        Dim oCommand As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand
        Dim strSql As String
        Dim BoothList As String = String.Empty
        Dim intCnt As Integer

        strSql = String.Empty
        oDataSet = New DataSet()
        intCnt = 0

        Try
            strSql = " SELECT Vendors.ven_txt_CompanyName" & _
                " FROM Vendors" & _
                " WHERE ven_seq_VendorId =" & VendorID


            DBFunctions.SQLQuery = strSql
            oCommand.CommandText = strSql

            DBFunctions.GetDataSet(oDataSet, oCommand)
            If oDataSet.Tables(0).Rows.Count > 0 Then

                BoothList = BoothList & oDataSet.Tables(0).Rows(intCnt).Item(0).ToString
            Else
                BoothList = "(no name)"
            End If
            GetCompanyName = BoothList
        Catch ex As Exception
            GetCompanyName = "(no name)"
        End Try


    End Function

    Public Shared Function GetProductId(ByVal ProductName As String) As String

        ' Looks up product ids through the join, so only a product that has at least one
        ' BoothRentaldates row is found. Quotes in the name are doubled, so Joe's becomes
        ' 'Joe''s'. Only the first row's id is returned, and with no ORDER BY the query does not
        ' fix which id comes first when several products share a description. An empty string
        ' means no match or an error.
        Dim oDataSet As DataSet
        Dim DBFunctions As New clsDBFunctions
        Dim Utility As New clsUtility
        Dim oCommand As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand
        Dim strSql As String
        Dim BoothList As String = String.Empty
        Dim intCnt As Integer

        strSql = String.Empty
        oDataSet = New DataSet()
        intCnt = 0

        Try
            strSql = " select DISTINCT brd_num_ProductId " & _
                    " from BoothRentaldates " & _
                    " INNER JOIN Products ON BoothRentaldates.brd_num_ProductId = Products.prd_seq_ProductId " & _
                    " WHERE Products.prd_txt_ProductDescr = '" & Replace(ProductName, "'", "''") & "'"


            DBFunctions.SQLQuery = strSql
            oCommand.CommandText = strSql

            DBFunctions.GetDataSet(oDataSet, oCommand)
            If oDataSet.Tables(0).Rows.Count > 0 Then

                BoothList = BoothList & oDataSet.Tables(0).Rows(intCnt).Item(0).ToString
            Else
                BoothList = String.Empty
            End If
            GetProductId = BoothList
        Catch ex As Exception
            GetProductId = String.Empty
        End Try
        GetProductId = GetProductId

    End Function

    Public Shared Function GetCouponData(ByVal BoothNumber As String) As String

        ' Takes booth numbers separated by ", " and returns "booth -- coupon info" entries for
        ' unexpired coupons on booths that allow ads, joined with " : ".
        Dim oDataSet As DataSet
        Dim DBFunctions As New clsDBFunctions
        Dim Utility As New clsUtility
        Dim oCommand As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand
        Dim strSql As Text.StringBuilder
        Dim CouponList As String = String.Empty
        Dim intCnt As Integer

        strSql = New Text.StringBuilder
        oDataSet = New DataSet()
        intCnt = 0

        Try
            ' Quotes are doubled before the separator is replaced; in the other order the quotes
            ' just inserted would be doubled too. "A1, B2" becomes A1','B2, which inside IN
            ' ('...') gives IN ('A1','B2'). Only a comma followed by exactly one space splits, so
            ' "A1,B2" stays a single value.
            BoothNumber = Replace(Replace(BoothNumber, "'", "''"), ", ", "','")
            strSql.Clear()
            strSql.Append(" SELECT lay_txt_BoothNumber +  ' -- ' + cpn_txt_CouponInfo FROM ")
            ' DISTINCT covers coupon id, info and booth together, so a coupon linked to two booths
            ' yields one line per booth.
            strSql.Append(" (SELECT DISTINCT cpn_num_couponid, cpn_txt_CouponInfo, lay_txt_BoothNumber FROM Layouts ")
            strSql.Append(" INNER JOIN CouponData on lay_num_CouponID = cpn_num_couponid ")
            strSql.Append(" WHERE lay_txt_BoothNumber IN ('" & BoothNumber & "') ")
            ' CONVERT style 101 drops the time from getdate(), so the expiry comparison is against
            ' today's date rather than the current moment.
            strSql.Append(" AND cpn_dtm_ExpiryDate >= CONVERT(VarChar(15), getdate(), 101) ")
            strSql.Append(" AND lay_bln_AllowAds = 1) as CouponInfo ")


            DBFunctions.SQLQuery = strSql.ToString
            oCommand.CommandText = strSql.ToString

            DBFunctions.GetDataSet(oDataSet, oCommand)
            If oDataSet.Tables(0).Rows.Count > 0 Then
                For intCnt = 0 To CInt(oDataSet.Tables(0).Rows.Count) - 1
                    CouponList = CouponList & oDataSet.Tables(0).Rows(intCnt).Item(0).ToString & " : "
                Next
                CouponList = Left(CouponList, Len(CouponList) - 2)
            Else
                CouponList = String.Empty
            End If
            GetCouponData = CouponList
        Catch ex As Exception
            GetCouponData = String.Empty
        End Try
        GetCouponData = GetCouponData

    End Function


    'Return All Booth list in a comma seperated
    'to display it on a label
    Public Shared Function GetAllBookedBooths(ByVal VendorID As Integer) As String

        ' Unlike GetBookedBooths, this query uses the database clock (getdate()) for today and
        ' applies no deletion, absentee or vacation filter. It also has no ORDER BY, and DISTINCT
        ' covers booth and rental type together, so a booth booked under two rental types is
        ' listed twice.
        Dim oDataSet As DataSet
        Dim DBFunctions As New clsDBFunctions
        Dim Utility As New clsUtility
        Dim oCommand As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand
        Dim strSql As String
        Dim BoothList As String = String.Empty
        Dim intCnt As Integer

        strSql = String.Empty
        oDataSet = New DataSet()
        intCnt = 0

        Try
            strSql = " SELECT DISTINCT brd_txt_BoothNumber, brd_num_Rentaltype " & _
                " FROM BoothRentalDates  " & _
                " WHERE brd_num_VendorId = " & CStr(VendorID) & _
                " AND CONVERT(varchar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), getdate(), 101) "

            DBFunctions.SQLQuery = strSql
            oCommand.CommandText = strSql

            DBFunctions.GetDataSet(oDataSet, oCommand)
            If oDataSet.Tables(0).Rows.Count > 0 Then
                For intCnt = 0 To CInt(oDataSet.Tables(0).Rows.Count) - 1
                    BoothList = BoothList & oDataSet.Tables(0).Rows(intCnt).Item(0).ToString & ", "
                Next
                ' Left removes the two characters of the final ", ", so "A1, B2, " becomes "A1,
                ' B2". This line runs only when at least one row was added.
                BoothList = Left(BoothList, Len(BoothList) - 2)
            Else
                BoothList = String.Empty
            End If
            GetAllBookedBooths = BoothList
        Catch ex As Exception
            GetAllBookedBooths = String.Empty
        End Try
        GetAllBookedBooths = GetAllBookedBooths

    End Function

    'Return All Booth list in a comma seperated
    'to display it on a label
    Public Shared Function GetAllBookedBooths_Product(ByVal VendorID As Integer, ByVal ProductId As String) As String

        ' Narrows GetAllBookedBooths to one product and adds the deletion, absentee and vacation
        ' filters. ProductId is compared as a quoted literal with its quotes doubled.
        Dim oDataSet As DataSet
        Dim DBFunctions As New clsDBFunctions
        Dim Utility As New clsUtility
        Dim oCommand As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand
        Dim strSql As String
        Dim BoothList As String = String.Empty
        Dim intCnt As Integer

        strSql = String.Empty
        oDataSet = New DataSet()
        intCnt = 0

        Try
            ' The output is the same ", "-joined list with its trailing separator trimmed. No rows
            ' or any error yields an empty string.
            strSql = " SELECT DISTINCT brd_txt_BoothNumber, brd_num_Rentaltype " & _
                " FROM BoothRentalDates  " & _
                " WHERE brd_num_VendorId = " & CStr(VendorID) & _
                " AND CONVERT(varchar(12), brd_dtm_RentalDate, 101) = CONVERT(VarChar(12), getdate(), 101) " & _
                " AND brd_num_ProductId = '" & Replace(ProductId, "'", "''") & "'" & _
                " AND brd_num_DeletionLog = 0 " & _
                " AND brd_bln_Absentee = 0 " & _
                " AND brd_bln_Vacation = 0 "


            DBFunctions.SQLQuery = strSql
            oCommand.CommandText = strSql

            DBFunctions.GetDataSet(oDataSet, oCommand)
            If oDataSet.Tables(0).Rows.Count > 0 Then
                For intCnt = 0 To CInt(oDataSet.Tables(0).Rows.Count) - 1
                    BoothList = BoothList & oDataSet.Tables(0).Rows(intCnt).Item(0).ToString & ", "
                Next
                BoothList = Left(BoothList, Len(BoothList) - 2)
            Else
                BoothList = String.Empty
            End If
            GetAllBookedBooths_Product = BoothList
        Catch ex As Exception
            GetAllBookedBooths_Product = String.Empty
        End Try
        GetAllBookedBooths_Product = GetAllBookedBooths_Product

    End Function

    Public Shared Function GetRentalTypeInitials(ByVal RentalTypeID As String) As String

        ' Maps a rental type id given as text to its short code; for example "4" returns "C-M".
        ' Any other text, including "0", "" or "01", matches no Case and returns an empty string.
        Dim RentalType As String = String.Empty

        Select Case RentalTypeID

            Case CStr(1)
                RentalType = "D"

            Case CStr(2)
                RentalType = "M"

            Case CStr(3)
                RentalType = "W"

            Case CStr(4)
                RentalType = "C-M"

            Case CStr(5)
                RentalType = "C-W"

            Case CStr(6)
                RentalType = "QDR"

            Case CStr(7)
                RentalType = "E"

        End Select

        GetRentalTypeInitials = RentalType

    End Function

    Public Shared Function GetRentalType(ByVal VendorID As Integer) As String

        ' Produces a ","-joined list of rental type ids, one per DISTINCT row, in the same form as
        ' GetBookedBooths.
        Dim oDataSet As DataSet
        Dim DBFunctions As New clsDBFunctions
        Dim Utility As New clsUtility
        Dim oCommand As Data.SqlClient.SqlCommand = New Data.SqlClient.SqlCommand
        Dim strSql As String
        Dim BoothList As String = String.Empty
        Dim intCnt As Integer

        strSql = String.Empty
        oDataSet = New DataSet()
        intCnt = 0

        Try
            ' DISTINCT is over rental type and booth, so a rental type repeats once per booth.
            ' Ordered by booth, as GetBookedBooths is, so that positions line up with its list.
            strSql = " SELECT DISTINCT brd_num_Rentaltype, brd_txt_BoothNumber " & _
                " FROM BoothRentalDates  " & _
                " WHERE brd_num_VendorId = " & CStr(VendorID) & _
                " AND brd_num_DeletionLog = 0 " & _
                " AND brd_bln_Absentee = 0 " & _
                " AND brd_bln_Vacation = 0 " & _
                " AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101) " & _
                " = '" & Format(Now(), "MM/dd/yyyy") & "'" & _
                " ORDER BY brd_txt_BoothNumber "

            DBFunctions.SQLQuery = strSql
            oCommand.CommandText = strSql

            DBFunctions.GetDataSet(oDataSet, oCommand)
            If oDataSet.Tables(0).Rows.Count > 0 Then
                For intCnt = 0 To CInt(oDataSet.Tables(0).Rows.Count) - 1
                    BoothList = BoothList & oDataSet.Tables(0).Rows(intCnt).Item(0).ToString & ","
                Next
                BoothList = Left(BoothList, Len(BoothList) - 1)
            Else
                BoothList = String.Empty
            End If
            GetRentalType = BoothList
        Catch ex As Exception
            GetRentalType = String.Empty
        End Try
        GetRentalType = GetRentalType

    End Function

    Public Shared Function GetProductIdByVendorId(ByVal intVendorid As Integer) As Integer

        ' Tries three sources in order: the vendor's first VendorProducts product id, then the id
        ' of the product described as MISCELLANEOUS, and finally the constant 1.
        Dim returnValue As Integer
        Dim DBFunctions As New clsDBFunctions
        Dim sb As New Text.StringBuilder
        Dim oCommand As New Data.SqlClient.SqlCommand
        Dim oDataSet As New DataSet

        Try
            sb.Clear()
            sb.Append(" SELECT vpr_num_ProductId ")
            sb.Append(" FROM VendorProducts ")
            sb.Append(" WHERE vpr_num_VendorId = " & CStr(intVendorid) & "")
            DBFunctions.SQLQuery = sb.ToString()
            oCommand.CommandText = sb.ToString
            DBFunctions.GetDataSet(oDataSet, oCommand)

            If oDataSet.Tables(0).Rows.Count > 0 Then
                ' CInt parses the text form of the id. A non-numeric value throws and reaches the
                ' Catch, which rethrows it.
                returnValue = CInt(oDataSet.Tables(0).Rows(0).Item(0).ToString())
            Else
                sb.Clear()
                sb.Append(" SELECT prd_seq_ProductID   ")
                sb.Append(" FROM Products ")
                sb.Append(" WHERE prd_txt_ProductDescr = 'MISCELLANEOUS' ")
                DBFunctions.SQLQuery = sb.ToString()
                oCommand.CommandText = sb.ToString
                ' The same DataSet is filled again, and Tables(0) is read after this second fill.
                DBFunctions.GetDataSet(oDataSet, oCommand)

                If oDataSet.Tables(0).Rows.Count > 0 Then
                    returnValue = CInt(oDataSet.Tables(0).Rows(0).Item(0).ToString())
                Else
                    returnValue = 1
                End If
            End If
        Catch ex As Exception
            ' The new Exception carries only the message, so the original exception type and stack
            ' trace do not reach the caller.
            Throw New Exception(ex.Message)
        End Try

        GetProductIdByVendorId = returnValue
        Return GetProductIdByVendorId

    End Function

    Public Shared Function GetBoothTypeBoothCategory(ByVal strBoothNumber As String) As String

        ' Finds the booth's type through Layouts and returns "type: category" from the first
        ' matching BoothTypes row, for example "Corner: 2". It returns an empty string when
        ' nothing matches, and errors are rethrown.
        Dim returnValue As String = String.Empty
        Dim DBFunctions As New clsDBFunctions
        Dim sb As New Text.StringBuilder
        Dim oCommand As New Data.SqlClient.SqlCommand
        Dim oDataSet As New DataSet

        Try
            sb.Clear()
            sb.Append(" SELECT btp_txt_BoothType, btp_num_BoothTypeCategory ")
            sb.Append(" FROM BoothTypes ")
            sb.Append(" WHERE btp_txt_BoothType ")
            sb.Append(" IN (SELECT lay_txt_BoothType FROM Layouts WHERE lay_txt_BoothNumber = '" & Replace(strBoothNumber, "'", "''") & "') ")

            DBFunctions.SQLQuery = sb.ToString()
            oCommand.CommandText = sb.ToString
            DBFunctions.GetDataSet(oDataSet, oCommand)

            If oDataSet.Tables(0).Rows.Count > 0 Then
                returnValue = oDataSet.Tables(0).Rows(0).Item(0).ToString() & ": " & oDataSet.Tables(0).Rows(0).Item(1).ToString()
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        GetBoothTypeBoothCategory = returnValue
        Return GetBoothTypeBoothCategory

    End Function

    Public Shared Function GetBoothTaxes() As String

        ' Returns "taxable flag: tax percentage" from the first Sysparms row, or an empty string
        ' when there are no rows. Errors are rethrown with their message only.
        Dim returnValue As String = String.Empty
        Dim DBFunctions As New clsDBFunctions
        Dim sb As New Text.StringBuilder
        Dim oCommand As New Data.SqlClient.SqlCommand
        Dim oDataSet As New DataSet

        Try
            sb.Clear()
            sb.Append(" SELECT spm_bln_RentalTaxable, spm_num_RentalTaxPercentage")
            sb.Append(" FROM Sysparms ")

            DBFunctions.SQLQuery = sb.ToString()
            oCommand.CommandText = sb.ToString
            DBFunctions.GetDataSet(oDataSet, oCommand)

            If oDataSet.Tables(0).Rows.Count > 0 Then
                returnValue = oDataSet.Tables(0).Rows(0).Item(0).ToString() & ": " & oDataSet.Tables(0).Rows(0).Item(1).ToString()
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        GetBoothTaxes = returnValue
        Return GetBoothTaxes

    End Function

    Public Shared Function GetBoothData(ByVal BoothNumber As String, OnDate As String) As String

        ' Returns "receipt:vendor:rentaltype:boothtype:category:charge:tax" for the booth on
        ' OnDate. For example, values 55, 7, 2, X, 1, 30.00 and a tax of 1.80 give
        ' "55:7:2:X:1:30.00:1.80". "0" is returned when the booth row or its tax row is missing or
        ' a query fails.
        Dim returnValue As String = String.Empty
        Dim DBFunctions As New clsDBFunctions
        Dim sb As New Text.StringBuilder
        Dim oCommand As New Data.SqlClient.SqlCommand
        Dim oDataSet As New DataSet
        ' These lines run before the Try, so an OnDate that CDate cannot parse raises out of the
        ' function instead of returning "0". DayOfWeek.ToString gives the English enum name, for
        ' example Monday becomes "Mon".
        Dim strDay As String = Left(CDate(OnDate).DayOfWeek.ToString, 3)
        Dim strMonth As String = Left(MonthName(CInt(CDate(OnDate).Month.ToString), False), 3)
        Dim brd_num_AccountReceiptId As String = String.Empty
        Dim brd_num_VendorId As String = String.Empty
        Dim brd_num_RentalType As String = String.Empty
        Dim brd_txt_BoothType As String = String.Empty
        Dim brd_num_Category As String = String.Empty
        Dim brd_cur_Charge As String = String.Empty
        Dim SalesTax As String = String.Empty

        Try

            ' BoothNumber is escaped once here and reused as-is in every later query, so those
            ' queries must not escape it again.
            BoothNumber = Replace(BoothNumber, "'", "''")

            sb.Clear()
            sb.Append(" SELECT brd_num_AccountReceiptId, brd_num_VendorId, brd_num_RentalType, brd_txt_BoothType, brd_num_Category, ")
            sb.Append(" drc_cur_" & strMonth & strDay & "Charge ")
            sb.Append(" FROM BoothRentalDates ")
            sb.Append(" INNER JOIN DailyRentalCharges ON brd_txt_BoothType = drc_txt_BoothType ")
            sb.Append(" WHERE brd_txt_BoothNumber = '" & BoothNumber & "' ")
            sb.Append(" AND brd_dtm_RentalDate = '" & Replace(OnDate, "'", "''") & "' ")
            sb.Append(" AND brd_bln_Absentee = 0 ")

            DBFunctions.SQLQuery = sb.ToString()
            oCommand.CommandText = sb.ToString
            DBFunctions.GetDataSet(oDataSet, oCommand)

            If oDataSet.Tables(0).Rows.Count > 0 Then
                ' These are implicit conversions from Object to String. A DBNull in any column
                ' throws, and the outer Catch turns that into "0".
                brd_num_AccountReceiptId = oDataSet.Tables(0).Rows(0).Item(0)
                brd_num_VendorId = oDataSet.Tables(0).Rows(0).Item(1)
                brd_num_RentalType = oDataSet.Tables(0).Rows(0).Item(2)
                brd_txt_BoothType = oDataSet.Tables(0).Rows(0).Item(3)
                brd_num_Category = oDataSet.Tables(0).Rows(0).Item(4)
                brd_cur_Charge = oDataSet.Tables(0).Rows(0).Item(5)
                returnValue = brd_num_AccountReceiptId & ":" & brd_num_VendorId & ":" & brd_num_RentalType & ":" & brd_txt_BoothType & ":" & brd_num_Category & ":" & brd_cur_Charge & ":"
            Else
                returnValue = CStr(0)
                GoTo FinalExitPoint
            End If

            'Get The SalesTax on this Booth Type  
            Select Case brd_num_RentalType
                Case CStr(1)
                    Try

                        sb.Clear()
                        sb.Append(" SELECT drn_cur_SalesTax FROM DailyRentals ")
                        sb.Append(" WHERE drn_txt_BoothType = '" & Replace(brd_txt_BoothType, "'", "''") & "'")
                        sb.Append(" AND drn_txt_BoothNumber = '" & BoothNumber & "'")
                        ' Only the daily lookup also matches on the receipt id. The other four
                        ' match booth type and number only, and use the first row returned.
                        sb.Append(" AND drn_num_AccountReceiptId = '" & Replace(brd_num_AccountReceiptId, "'", "''") & "'")

                        DBFunctions.SQLQuery = sb.ToString()
                        oCommand.CommandText = sb.ToString
                        DBFunctions.GetDataSet(oDataSet, oCommand)

                        If oDataSet.Tables(0).Rows.Count > 0 Then
                            SalesTax = oDataSet.Tables(0).Rows(0).Item(0).ToString()
                        Else
                            ' A missing tax row discards the booth data already collected and
                            ' returns just "0".
                            returnValue = CStr(0)
                            GoTo FinalExitPoint
                        End If
                    Catch ex As Exception
                        returnValue = CStr(0)
                        GoTo FinalExitPoint
                    End Try

                Case CStr(2)
                    Try

                        sb.Clear()
                        sb.Append(" SELECT mrn_cur_SalesTax FROM MonthlyRentals ")
                        sb.Append(" WHERE mrn_txt_BoothType = '" & Replace(brd_txt_BoothType, "'", "''") & "'")
                        sb.Append(" AND mrn_txt_BoothNumber = '" & BoothNumber & "'")

                        DBFunctions.SQLQuery = sb.ToString()
                        oCommand.CommandText = sb.ToString
                        DBFunctions.GetDataSet(oDataSet, oCommand)

                        If oDataSet.Tables(0).Rows.Count > 0 Then
                            SalesTax = oDataSet.Tables(0).Rows(0).Item(0).ToString()
                        Else
                            returnValue = CStr(0)
                            GoTo FinalExitPoint
                        End If
                    Catch ex As Exception
                        returnValue = CStr(0)
                        GoTo FinalExitPoint
                    End Try

                Case CStr(3)
                    Try

                        sb.Clear()
                        sb.Append(" SELECT wrn_cur_SalesTax FROM WeeklyRentals ")
                        sb.Append(" WHERE wrn_txt_BoothType = '" & Replace(brd_txt_BoothType, "'", "''") & "'")
                        sb.Append(" AND wrn_txt_BoothNumber = '" & BoothNumber & "'")

                        DBFunctions.SQLQuery = sb.ToString()
                        oCommand.CommandText = sb.ToString
                        DBFunctions.GetDataSet(oDataSet, oCommand)

                        If oDataSet.Tables(0).Rows.Count > 0 Then
                            SalesTax = oDataSet.Tables(0).Rows(0).Item(0).ToString()
                        Else
                            returnValue = CStr(0)
                            GoTo FinalExitPoint
                        End If
                    Catch ex As Exception
                        returnValue = CStr(0)
                        GoTo FinalExitPoint
                    End Try

                Case CStr(4)
                    Try

                        sb.Clear()
                        sb.Append(" SELECT cmr_cur_SalesTax FROM CombinedMonthlyRentals ")
                        sb.Append(" WHERE cmr_txt_BoothType = '" & Replace(brd_txt_BoothType, "'", "''") & "'")
                        sb.Append(" AND cmr_txt_BoothNumber = '" & BoothNumber & "'")

                        DBFunctions.SQLQuery = sb.ToString()
                        oCommand.CommandText = sb.ToString
                        DBFunctions.GetDataSet(oDataSet, oCommand)

                        If oDataSet.Tables(0).Rows.Count > 0 Then
                            SalesTax = oDataSet.Tables(0).Rows(0).Item(0).ToString()
                        Else
                            returnValue = CStr(0)
                            GoTo FinalExitPoint
                        End If
                    Catch ex As Exception
                        returnValue = CStr(0)
                        GoTo FinalExitPoint
                    End Try

                Case CStr(5)
                    Try

                        sb.Clear()
                        sb.Append(" SELECT cwr_cur_SalesTax FROM CombinedWeeklyRentals ")
                        sb.Append(" WHERE cwr_txt_BoothType = '" & Replace(brd_txt_BoothType, "'", "''") & "'")
                        sb.Append(" AND cwr_txt_BoothNumber = '" & BoothNumber & "'")

                        DBFunctions.SQLQuery = sb.ToString()
                        oCommand.CommandText = sb.ToString
                        DBFunctions.GetDataSet(oDataSet, oCommand)

                        If oDataSet.Tables(0).Rows.Count > 0 Then
                            SalesTax = oDataSet.Tables(0).Rows(0).Item(0).ToString()
                        Else
                            returnValue = CStr(0)
                            GoTo FinalExitPoint
                        End If
                    Catch ex As Exception
                        returnValue = CStr(0)
                        GoTo FinalExitPoint
                    End Try

            End Select

            returnValue = returnValue & SalesTax

        Catch ex As Exception
            returnValue = CStr(0)
        End Try

FinalExitPoint:
        GetBoothData = returnValue
        Return GetBoothData

    End Function

    ''' <summary>
    ''' Looks up the description for a rental type id and returns "0" when there is no row, the
    ''' value is DBNull, or the query fails.
    ''' </summary>
    Public Shared Function GetRentalTypeDescription(ByVal RentalType As Int16) As String

        Dim returnValue As String = String.Empty
        Dim DBFunctions As New clsDBFunctions
        Dim sb As New Text.StringBuilder
        Dim oCommand As New Data.SqlClient.SqlCommand
        Dim oDataSet As New DataSet

        Try

            sb.Clear()
            sb.Append(" SELECT ren_txt_Description FROM RentalType")
            ' The Int16 is concatenated into a quoted literal, so 3 becomes '3'.
            sb.Append(" WHERE ren_num_RentalTypeId = '" & RentalType & "' ")

            DBFunctions.SQLQuery = sb.ToString()
            oCommand.CommandText = sb.ToString
            DBFunctions.GetDataSet(oDataSet, oCommand)

            If oDataSet.Tables(0).Rows.Count > 0 Then
                returnValue = oDataSet.Tables(0).Rows(0).Item(0) 'rentaldescription
            Else
                returnValue = CStr(0)
            End If

        Catch ex As Exception
            returnValue = CStr(0)
        End Try

        GetRentalTypeDescription = returnValue
        Return GetRentalTypeDescription

    End Function

End Class
