' Answers directory lookups for vendors, products, companies and deals active today, plus market
' days and a booth's coordinates. Most functions build SQL text, fill a DataSet through
' clsDBFunctions.GetDataSet and return that DataSet's XML loaded into an XmlDocument. "Today"
' means BoothRentaldates rows whose rental date, as mm/dd/yyyy text, equals the server date, with
' deletion log 0 and neither absentee nor vacation set. When there are no rows or an error occurs
' the XmlDocument has no root element, and the messages put in strError are never returned.
' VD_GetLatAndLong alone opens its own connection and calls a stored procedure.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Text


Public Class clsVendorDirectory
    ''' <summary>
    ''' Read once on first use of the class; a missing "ConnectionString" entry makes the type
    ''' initializer fail.
    ''' </summary>
    Public Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    ''' <summary>
    ''' VD_GetLatAndLong declares a local variable of the same name, which hides this shared one
    ''' inside that function.
    ''' </summary>
    Public Shared connection As New SqlConnection(_connStr)

    ''' <summary>
    ''' Returns companies of vendors renting today, with a NULL company name shown as "(N/A)" and an
    ''' optional substring filter.
    ''' </summary>
    Public Shared Function VD_CompanySearch(ByVal CompanyName As String) As Xml.XmlDocument
        Dim pObjclsAL As New clsDBFunctions
        Dim dsVendor As New DataSet
        Dim pObjSQLCmd As New SqlCommand
        Dim sbSQLQuery As New StringBuilder
        Dim strError As String = String.Empty
        Dim XmlDoc As New Xml.XmlDocument

        Try
            sbSQLQuery.Clear()
            sbSQLQuery.Append(" SELECT COALESCE(Vendors.ven_txt_CompanyName, '(N/A)') AS CompanyName, Vendors.ven_seq_VendorId AS VendorId")
            sbSQLQuery.Append(" FROM Vendors WHERE ven_seq_VendorId IN ")
            sbSQLQuery.Append(" (SELECT DISTINCT BoothRentaldates.brd_num_VendorId ")
            sbSQLQuery.Append(" FROM BoothRentaldates WHERE CONVERT(VarChar(15), BoothRentaldates.brd_dtm_RentalDate, 101) = CONVERT(VarChar(15), getdate(), 101) ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_num_DeletionLog = 0 ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_bln_Absentee = 0 ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_bln_Vacation = 0) ")
            ' Keeps vendors with a NULL company name but drops ones whose name is an empty string.
            sbSQLQuery.Append(" AND (ven_txt_CompanyName IS NULL OR ven_txt_CompanyName <> '')")

            If CompanyName <> "" Then
                ' A NULL name never matches LIKE, so "(N/A)" rows appear only when CompanyName is
                ' empty; a null CompanyName compares equal to "" in Visual Basic and adds no
                ' filter.
                sbSQLQuery.Append(" AND Vendors.ven_txt_CompanyName LIKE '%" & Replace(CompanyName, "'", "''") & "%' ")
            End If
            sbSQLQuery.Append(" ORDER BY Vendors.ven_txt_CompanyName ")

            pObjclsAL.SQLQuery = sbSQLQuery.ToString
            pObjSQLCmd.CommandText = sbSQLQuery.ToString
            pObjclsAL.GetDataSet(dsVendor, pObjSQLCmd)
            If dsVendor.Tables(0).Rows.Count > 0 Then
                ' The XML is produced from the filled DataSet, so element names follow the DataSet
                ' and table names set by GetDataSet and the column aliases in the query.
                XmlDoc.LoadXml(dsVendor.GetXml)
            Else
                strError = "No company names registered."
            End If
        Catch ex As Exception
            strError = "No company names registered."
        Finally
            pObjclsAL = Nothing
        End Try
        Return XmlDoc
    End Function

    ''' <summary>
    ''' Returns the coupon text for coupons attached to layouts of booths rented today that allow
    ''' ads; any exception is swallowed and gives an empty document.
    ''' </summary>
    Public Shared Function VD_DealsOfTheDay() As Xml.XmlDocument
        Dim pObjclsAL As New clsDBFunctions
        Dim pObjSQLStr As New StringBuilder
        Dim pObjSQLCmd As New SqlCommand
        Dim dsCateg As New DataSet
        Dim XmlDoc As New Xml.XmlDocument
        Dim strError As String = String.Empty

        Try
            pObjSQLStr.Append(" SELECT cpn_txt_CouponInfo FROM CouponData ")
            pObjSQLStr.Append(" WHERE cpn_num_CouponID ")
            ' Matching through IN means a coupon linked to several booths still appears once.
            pObjSQLStr.Append(" IN (SELECT lay_num_CouponID FROM Layouts ")
            pObjSQLStr.Append(" INNER JOIN BoothRentaldates ON lay_txt_BoothNumber = brd_txt_BoothNumber ")
            ' The rental date is converted to mm/dd/yyyy text so a row matches today whatever its
            ' time of day, and the same deletion, absentee and vacation filter applies here.
            pObjSQLStr.Append(" WHERE (CONVERT(VarChar(15), brd_dtm_RentalDate, 101) = CONVERT(VarChar(15), getdate(), 101)) AND brd_num_DeletionLog = 0 AND brd_bln_Absentee = 0 AND brd_bln_Vacation = 0 AND lay_bln_AllowAds = 1) ")
            pObjclsAL.SQLQuery = pObjSQLStr.ToString
            pObjSQLCmd.CommandText = pObjSQLStr.ToString
            pObjclsAL.GetDataSet(dsCateg, pObjSQLCmd)


            If dsCateg.Tables(0).Rows.Count > 0 Then
                XmlDoc.LoadXml(dsCateg.GetXml)
            End If
        Catch ex As Exception
        End Try
        Return XmlDoc
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of the days flagged in the first sysparms row, e.g. Sunday and
    ''' Saturday set gives "Sunday, Saturday".
    ''' </summary>
    Public Shared Function VD_MarketDays() As String
        Dim pObjclsAL As New clsDBFunctions
        Dim pObjSQLStr As New StringBuilder
        Dim pObjSQLCmd As New SqlCommand
        Dim dsDays As New DataSet
        Dim strMarketDays As String = String.Empty

        Try
            pObjSQLStr.Clear()
            pObjSQLStr.Append(" SELECT spm_bln_Sunday, spm_bln_Monday, spm_bln_Tuesday, spm_bln_Wednesday, ")
            pObjSQLStr.Append(" spm_bln_Thursday, spm_bln_Friday, spm_bln_Saturday FROM sysparms ")
            pObjclsAL.SQLQuery = pObjSQLStr.ToString
            pObjclsAL.GetDataSet(dsDays, pObjSQLCmd)
            If dsDays.Tables(0).Rows.Count > 0 Then
                ' Each flag is compared with the string "True"; a matching day adds its name plus
                ' ", ".
                If dsDays.Tables(0).Rows(0).Item(0) = "True" Then strMarketDays = strMarketDays & "Sunday" & ", "
                If dsDays.Tables(0).Rows(0).Item(1) = "True" Then strMarketDays = strMarketDays & "Monday" & ", "
                If dsDays.Tables(0).Rows(0).Item(2) = "True" Then strMarketDays = strMarketDays & "Tuesday" & ", "
                If dsDays.Tables(0).Rows(0).Item(3) = "True" Then strMarketDays = strMarketDays & "Wednesday" & ", "
                If dsDays.Tables(0).Rows(0).Item(4) = "True" Then strMarketDays = strMarketDays & "Thursday" & ", "
                If dsDays.Tables(0).Rows(0).Item(5) = "True" Then strMarketDays = strMarketDays & "Friday" & ", "
                If dsDays.Tables(0).Rows(0).Item(6) = "True" Then strMarketDays = strMarketDays & "Saturday" & ", "

                ' Drops the trailing ", ". If no day is flagged the string is empty, Left gets a
                ' length of -2 and throws, and the Catch returns "0"; an empty sysparms table
                ' returns an empty string.
                strMarketDays = Left(strMarketDays, Len(strMarketDays) - 2)
            End If

        Catch Ex As Exception
            strMarketDays = "0"
        End Try
        Return strMarketDays

    End Function

    ''' <summary>
    ''' Returns the booth number, vendor name and vendor id for each booth rented today, optionally
    ''' filtered by product and vendor name, ordered by booth number.
    ''' </summary>
    Public Shared Function VD_SearchVendorByProduct(ByVal Product_Name As String, ByVal FilterData As String) As Xml.XmlDocument
        Dim pObjclsAL As New clsDBFunctions
        Dim dtVendor As New DataSet
        Dim pObjSQLCmd As New SqlCommand
        Dim sbSQLQuery As New StringBuilder

        Dim strError As String = String.Empty
        Dim strVendorName As String = String.Empty
        Dim strVID As String = String.Empty
        Dim strProductName As String = String.Empty
        Dim strBoothNumber As String = String.Empty
        Dim XmlDoc As New Xml.XmlDocument
        Dim strCategoryId As String = String.Empty

        Try

            ' Only the text before the first colon is used, so "Honey:Food" searches for "Honey";
            ' an empty Product_Name gives one empty piece and no product filter, and a null one
            ' throws and returns an empty document.
            Dim strArr As String() = Product_Name.Split(":")
            Product_Name = strArr(0)
            sbSQLQuery.Clear()
            sbSQLQuery.Append(" SELECT BoothRentaldates.brd_txt_BoothNumber AS BoothNumber, ")
            sbSQLQuery.Append(" Vendors.ven_txt_VendorName AS VendorName, BoothRentaldates.brd_num_VendorId AS VendorId")
            sbSQLQuery.Append(" FROM BoothRentaldates ")
            sbSQLQuery.Append(" INNER JOIN Vendors ON Vendors.ven_seq_VendorId = BoothRentalDates.brd_num_VendorId ")
            ' Inner joins drop rental rows whose vendor or product id has no matching row.
            sbSQLQuery.Append(" INNER JOIN Products ON Products.prd_seq_ProductId = BoothRentaldates.brd_num_ProductId ")
            sbSQLQuery.Append(" WHERE CONVERT(VarChar(15), BoothRentaldates.brd_dtm_RentalDate, 101) = CONVERT(VarChar(15), GETDATE(), 101) ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_num_DeletionLog = 0 ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_bln_Absentee = 0 ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_bln_Vacation = 0 ")

            If Product_Name <> "" Then
                sbSQLQuery.Append(" AND Products.prd_txt_ProductDescr LIKE '%" & Replace(Product_Name, "'", "''") & "%' ")
            End If

            If FilterData <> "" Then
                sbSQLQuery.Append(" AND Vendors.ven_txt_VendorName LIKE '%" & Replace(FilterData, "'", "''") & "%' ")
            End If

            sbSQLQuery.Append(" ORDER BY BoothRentaldates.brd_txt_BoothNumber ")

            pObjclsAL.SQLQuery = sbSQLQuery.ToString
            pObjSQLCmd.CommandText = sbSQLQuery.ToString
            pObjclsAL.GetDataSet(dtVendor, pObjSQLCmd)

            If dtVendor.Tables(0).Rows.Count > 0 Then
                XmlDoc.LoadXml(dtVendor.GetXml)
            Else
                strError = "There are no Vendors associated to this Product in records"
            End If
        Catch ex As Exception
            strError = "There are no Vendor associated to this Product in the Database"
        Finally
            pObjclsAL = Nothing
        End Try
        Return XmlDoc
    End Function


    ''' <summary>
    ''' Returns distinct description and category pairs for products rented today, so several
    ''' product rows with the same pair collapse into one.
    ''' </summary>
    Public Shared Function VD_ProductsList(ByVal Product_Name As String) As Xml.XmlDocument
        Dim pObjclsAL As New clsDBFunctions
        Dim dtVendor As New DataSet
        Dim pObjSQLCmd As New SqlCommand
        Dim sbSQLQuery As New StringBuilder
        Dim strError As String = String.Empty
        Dim XmlDoc As New Xml.XmlDocument

        Try
            sbSQLQuery.Clear()
            sbSQLQuery.Append(" SELECT DISTINCT Products.prd_txt_ProductDescr AS ProductDescription, Categories.cat_txt_CategoryDescr AS ProductCategory")
            sbSQLQuery.Append(" FROM Products ")
            sbSQLQuery.Append(" INNER JOIN Categories ON Products.prd_num_CategoryId = Categories.cat_seq_CategoryId ")
            sbSQLQuery.Append(" WHERE Products.prd_seq_ProductId IN ")
            ' The subquery limits products to those on today's active rental rows; the optional
            ' name filter then narrows that set.
            sbSQLQuery.Append(" (SELECT DISTINCT brd_num_ProductId FROM BoothRentaldates ")
            sbSQLQuery.Append(" WHERE CONVERT(VarChar(15), brd_dtm_RentalDate, 101) = CONVERT(VarChar(15), GETDATE(), 101) ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_num_DeletionLog = 0 ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_bln_Absentee = 0 ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_bln_Vacation = 0) ")

            If Product_Name <> "" Then
                sbSQLQuery.Append(" AND Products.prd_txt_ProductDescr LIKE '%" & Replace(Product_Name, "'", "''") & "%' ")
            End If
            sbSQLQuery.Append(" ORDER BY Products.prd_txt_ProductDescr ")

            pObjclsAL.SQLQuery = sbSQLQuery.ToString
            pObjSQLCmd.CommandText = sbSQLQuery.ToString
            pObjclsAL.GetDataSet(dtVendor, pObjSQLCmd)
            If dtVendor.Tables(0).Rows.Count > 0 Then
                XmlDoc.LoadXml(dtVendor.GetXml)
            Else
                strError = "There are no Product in records"
            End If
        Catch ex As Exception
            strError = "There are no Product in the Database"
        Finally
            pObjclsAL = Nothing
        End Try
        Return XmlDoc
    End Function

    ''' <summary>
    ''' Returns the name and id of each vendor renting today, with an optional name substring
    ''' filter.
    ''' </summary>
    Public Shared Function VD_VendorsList(ByVal Vendor_Name As String) As Xml.XmlDocument
        Dim pObjclsAL As New clsDBFunctions
        Dim dtVendor As New DataSet
        Dim pObjSQLCmd As New SqlCommand
        Dim sbSQLQuery As New StringBuilder
        Dim VendorName As String = String.Empty
        Dim VID As String = String.Empty
        Dim strError As String = String.Empty
        Dim XmlDoc As New Xml.XmlDocument

        Try
            sbSQLQuery.Clear()
            sbSQLQuery.Append(" SELECT Vendors.ven_txt_VendorName AS VendorName, Vendors.ven_seq_VendorId AS VendorId FROM Vendors ")
            sbSQLQuery.Append(" WHERE ven_seq_VendorId ")
            ' Using IN on distinct vendor ids lists a vendor once even when it holds several
            ' booths today.
            sbSQLQuery.Append(" IN (SELECT DISTINCT BoothRentaldates.brd_num_VendorId FROM BoothRentaldates ")
            sbSQLQuery.Append(" WHERE CONVERT(VarChar(15), BoothRentaldates.brd_dtm_RentalDate, 101) = CONVERT(VarChar(15), getdate(), 101) ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_num_DeletionLog = 0 ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_bln_Absentee = 0 ")
            sbSQLQuery.Append(" AND BoothRentaldates.brd_bln_Vacation = 0) ")
            If Vendor_Name <> "" Then
                sbSQLQuery.Append(" AND Vendors.ven_txt_VendorName  LIKE '%" & Replace(Vendor_Name, "'", "''") & "%' ")
            End If
            sbSQLQuery.Append(" ORDER BY VendorName")

            pObjclsAL.SQLQuery = sbSQLQuery.ToString
            pObjSQLCmd.CommandText = sbSQLQuery.ToString
            pObjclsAL.GetDataSet(dtVendor, pObjSQLCmd)
            If dtVendor.Tables(0).Rows.Count > 0 Then
                XmlDoc.LoadXml(dtVendor.GetXml)
            Else
                strError = "There are no vendors in records"
            End If
        Catch ex As Exception
            strError = "There are no Vendors in the Database"
        Finally
            pObjclsAL = Nothing
        End Try
        Return XmlDoc
    End Function

    ''' <summary>
    ''' Returns the first two columns of the first row from spGetLatLong joined by a comma, or "0"
    ''' when there is no row or any error.
    ''' </summary>
    Public Shared Function VD_GetLatAndLong(ByVal BoothNumber As String) As String
        Dim SqlCmd As New SqlCommand
        Dim da As New SqlDataAdapter()
        Dim ds As New DataSet

        Dim strOutput As String = String.Empty
        Dim connection As New SqlConnection(_connStr)
        ' Open sits inside the Try, so a failure to open returns "0" and the Finally closes the
        ' connection.
        Try
            connection.Open()
            SqlCmd.Connection = connection
            SqlCmd.CommandText = "spGetLatLong"
            SqlCmd.CommandType = CommandType.StoredProcedure
            ' AddWithValue sends BoothNumber as text and the procedure receives it unchanged.
            SqlCmd.Parameters.AddWithValue("@BoothNo", BoothNumber)
            ' The procedure runs twice: ExecuteNonQuery discards its result, and Fill runs it
            ' again to read the first result set.
            SqlCmd.ExecuteNonQuery()
            da.SelectCommand = SqlCmd
            da.Fill(ds)
            SqlCmd.Parameters.Clear()
            If ds.Tables(0).Rows.Count > 0 Then
                ' Values use the current culture's ToString, e.g. 34.05 and -118.24 give
                ' "34.05,-118.24"; a culture with a comma decimal separator would put extra commas
                ' in the string.
                strOutput = strOutput & ds.Tables(0).Rows(0).Item(0).ToString & "," & ds.Tables(0).Rows(0).Item(1).ToString
            Else
                strOutput = "0"
            End If

        Catch EX As Exception
            ' Clearing here as well keeps the parameter list empty however the Try ends.
            SqlCmd.Parameters.Clear()
            strOutput = "0"
        Finally
            connection.Close()
        End Try
        Return strOutput
    End Function

End Class
