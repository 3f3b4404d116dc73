' Builds and runs the SQL queries behind vendor check-in. It finds which booths a vendor has
' already checked in today, optionally leaving out given booths, and assembles a vendor's details
' for confirmation. It also lists today's rented booths that no one has checked in yet. Every
' query is built as a string, passed to clsDBFunctions.GetDataSet, and its rows are flattened into
' one delimited string for the caller. Each method is Shared, stands alone, and can be called in
' any order.
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class clsCheckIn

    ''' <summary>
    ''' Read once, when the class is first used; if no "ConnectionString" entry exists, ToString on
    ''' Nothing throws and the type fails to initialize.
    ''' </summary>
    Private Shared _connStr As String = System.Configuration.ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    ''' <summary>
    ''' One SqlConnection instance, created from _connStr and shared by all callers of the class.
    ''' </summary>
    Private Shared connection As New SqlConnection(_connStr)


    ''' <summary>
    ''' Returns today's booth numbers for the vendor joined by commas, e.g. rows "12","14" give
    ''' "12,14"; with no rows it returns an empty string, and after any exception it returns "0".
    ''' </summary>
    Public Shared Function CheckIfAlreadyCheckedIN(ByVal VendorID As Integer) As String
        ''Method to check if vendor already checked in before ,so that they are not checked in again.

        Dim DBObject As New clsDBFunctions
        Dim SqlCommand = New SqlCommand
        Dim DS As New DataSet
        Dim SQLstring As String = String.Empty
        Dim MyIndex As Integer = 0
        Dim AlreadyCheckedIN As String = String.Empty
        Try
            AlreadyCheckedIN = String.Empty
            'Fetch Current day transaction of that vendor which are checked in
            SQLstring = " SELECT vci_txt_BoothNumber FROM VendorCheckIn " & _
                    " WHERE (vci_num_VendorId = " & VendorID & ") " & " AND CONVERT(VarChar(12), vci_dtm_CheckInDate, 101) = '" & Format(Now(), "MM/dd/yyyy") & "' "
            DBObject.SQLQuery = SQLstring
            SqlCommand.CommandText = SQLstring
            DBObject.GetDataSet(DS, SqlCommand)
            If DS.Tables(0).Rows.Count > 0 Then
                For MyIndex = 0 To DS.Tables(0).Rows.Count - 1
                    AlreadyCheckedIN = AlreadyCheckedIN & DS.Tables(0).Rows(MyIndex).Item(0) & ","
                Next
            Else
                ' The integer 0 becomes the string "0", whose length of 1 lets the trim below cut
                ' it to "", so "no rows" ends up empty.
                AlreadyCheckedIN = 0
            End If
            If AlreadyCheckedIN.Length > 0 Then
                ' Drops the trailing comma left by the loop above.
                AlreadyCheckedIN = Left(AlreadyCheckedIN, AlreadyCheckedIN.Length - 1)
            End If
        Catch ex As Exception
            ' Set after the trim step, so an exception yields "0" rather than an empty string.
            AlreadyCheckedIN = 0
        Finally
            DBObject = Nothing
        End Try
        Return AlreadyCheckedIN
    End Function
    ''' <summary>
    ''' Works like CheckIfAlreadyCheckedIN, but first normalizes BoothExcluded through
    ''' BuildBoothList and leaves out those booths; it gives the same "", "0" and comma-joined
    ''' results.
    ''' </summary>
    Public Shared Function CheckIfAlreadyCheckedINSymeto(ByVal VendorID As Integer, ByVal BoothExcluded As String) As String
        ''Method to check if vendor already checked in before ,so that they are not checked in again.

        Dim DBObject As New clsDBFunctions
        Dim SqlCommand = New SqlCommand
        Dim DS As New DataSet
        Dim MyIndex As Integer = 0
        Dim AlreadyCheckedInBooths As String = String.Empty
        Dim adapter As New SqlDataAdapter
        Dim strBuilder As New StringBuilder
        Try
            AlreadyCheckedInBooths = String.Empty

            strBuilder.Clear()
            strBuilder.Append(" SELECT vci_txt_BoothNumber FROM VendorCheckIn ")
            strBuilder.Append(" WHERE (vci_num_VendorId = " & VendorID & ") ")
            Dim excludedList As String = BuildBoothList(BoothExcluded)
            ' An empty or all-blank exclusion list adds no NOT IN clause, because "NOT IN ()" is
            ' not valid SQL.
            If excludedList <> "" Then
                strBuilder.Append(" and vci_txt_BoothNumber not in (" & excludedList & ") ")
            End If
            strBuilder.Append(" AND CONVERT(VarChar(12), vci_dtm_CheckInDate, 101) = '" & Format(Now(), "MM/dd/yyyy") & "' ")

            'Fetch Current day transaction of that vendor which are checked in
            DBObject.SQLQuery = strBuilder.ToString
            SqlCommand.CommandText = strBuilder.ToString
            DBObject.GetDataSet(DS, SqlCommand)
            If DS.Tables(0).Rows.Count > 0 Then
                For MyIndex = 0 To DS.Tables(0).Rows.Count - 1
                    AlreadyCheckedInBooths = AlreadyCheckedInBooths & DS.Tables(0).Rows(MyIndex).Item(0) & ","
                Next
            Else
                AlreadyCheckedInBooths = 0
            End If
            If AlreadyCheckedInBooths.Length > 0 Then
                AlreadyCheckedInBooths = Left(AlreadyCheckedInBooths, AlreadyCheckedInBooths.Length - 1)
            End If
        Catch ex As Exception
            AlreadyCheckedInBooths = 0
        Finally
            DBObject = Nothing
        End Try
        Return AlreadyCheckedInBooths
    End Function
    ''' <summary>
    ''' Turns a comma-separated booth list into quoted SQL literals, e.g. " A1, 'B''2' ,," becomes
    ''' "'A1','B''2'". Blank parts are skipped, and quotes the caller already added are taken off,
    ''' so they are not doubled twice.
    ''' </summary>
    Private Shared Function BuildBoothList(ByVal booths As String) As String
        Dim items As New List(Of String)
        If String.IsNullOrEmpty(booths) Then
            Return String.Empty
        End If
        For Each part As String In booths.Split(","c)
            Dim booth As String = part.Trim()
            If booth = "" Then
                Continue For
            End If
            ' Strips one pair of surrounding quotes and un-doubles inner quotes, so the escape on
            ' the next step is applied exactly once.
            If booth.Length >= 2 AndAlso booth.StartsWith("'") AndAlso booth.EndsWith("'") Then
                booth = booth.Substring(1, booth.Length - 2).Replace("''", "'")
            End If
            items.Add("'" & booth.Replace("'", "''") & "'")
        Next
        Return String.Join(",", items)
    End Function
    ''' <summary>
    ''' Returns either an error text or "id info;booked booths;rental type;product" joined with ";",
    ''' so each of the four values should not contain ";" itself.
    ''' </summary>
    Public Shared Function GetVendorDetailsForCheckIN(ByVal VendorID As Integer) As String
        'Validate VendorID
        'Function for displaying confirmation on the check in page than writing into database in order to prevent multiple check in.


        Dim ConfirmationMessage As String
        Dim ValidateVendorId As String
        Dim BookedBooths As String
        Dim RentalType As String
        Dim VendorProduct As String
        Try
            ValidateVendorId = String.Empty
            BookedBooths = String.Empty
            RentalType = String.Empty
            VendorProduct = String.Empty

            'Check weather id entered by vendor exist or not.
            ValidateVendorId = clsGeneral.ValidateVendorID(VendorID)
            ' Returns early for an unknown vendor, so the lookups below run only for IDs that
            ' validate.
            If ValidateVendorId = "False" Or ValidateVendorId = String.Empty Then
                ConfirmationMessage = "Invalid Vendor ID"
                Return ConfirmationMessage
            End If


            'Retrieve booth rented by the vendor for the week
            BookedBooths = ClsTransactions.GetBookedBooths(VendorID)

            'Get the renatl type for vendor
            RentalType = ClsTransactions.GetRentalType(VendorID)

            'Get Vendor Product
            VendorProduct = clsGeneral.GetVendorProduct(VendorID)

            ' Because of the early return above, only the Else branch is reached from here.
            If ValidateVendorId = "" Then
                ConfirmationMessage = ""
            ElseIf ValidateVendorId = "False" Then
                ConfirmationMessage = "Invalid Vendor ID"
            Else
                'Concatenate all the above information one by one here and divide the information using ";" in order to avoid multiple substrings.
                ConfirmationMessage = ValidateVendorId & ";" & BookedBooths & ";" & RentalType & ";" & VendorProduct

            End If
            Return ConfirmationMessage
        Catch ex As Exception
            ' The exception message follows a line break after the fixed text, so callers get both
            ' in one string.
            ConfirmationMessage = "System was unable to save the information. Please try again." & vbCrLf & ex.Message
            Return ConfirmationMessage
        End Try
    End Function
    ''' <summary>
    ''' Lists today's rented booths that are not yet checked in, for vendors whose name starts with
    ''' VendorName. It returns "booth: id: name;" entries, with an amount added for one market, or
    ''' "No Vendor" when there are no rows or the query fails.
    ''' </summary>
    Public Shared Function GetVendorListForCheckIn(ByVal VendorName As String, ByVal OrderingStatus As String) As String
        Dim Condition As String = String.Empty
        Dim appSettings = ConfigurationManager.AppSettings
        Dim pagesize As String = String.Empty
        Dim DB As New clsDBFunctions
        Dim DS As New DataSet
        Dim Command = New SqlCommand
        Dim sb As New StringBuilder
        Dim BoothNumberList As String = String.Empty
        Dim tempBN As String = String.Empty
        Dim tempVID As String = String.Empty
        Dim tempVCN As String = String.Empty
        Dim tempTotAmt As String = String.Empty
        Dim marketname As String
        Dim mnth As String
        Dim day As String
        Try
            marketname = clsGeneral.FetchMarketName()
            sb.Clear()
            sb.Append(" SELECT brd_txt_BoothNumber, ven_seq_VendorId, ven_txt_VendorName")

            ' For this market, two charge columns are added at positions 3 and 4, which moves the
            ' rental description to position 5.
            If marketname.Contains("Coliseum") Then
                mnth = Date.Today.ToString("MMM")
                day = Date.Today.ToString("ddd")
                ' The column name comes from the month and weekday abbreviations in the current
                ' culture, e.g. a Tuesday in March gives awrc_cur_MarTueCharge.
                sb.Append(" , ISNULL(WeeklyRentalCharges.awrc_cur_" & mnth & day & "Charge, '0.00') ")
                sb.Append(" , ISNULL(WeeklyRentalCharges.wrc_cur_" & mnth & day & "Charge, '0.00') ")
            End If

            sb.Append(" , RentalType.ren_txt_Description ")
            sb.Append(" FROM Vendors ")
            sb.Append(" INNER JOIN BoothRentaldates ON ven_seq_VendorId = brd_num_VendorId ")
            If marketname.Contains("Coliseum") Then
                sb.Append(" INNER JOIN WeeklyRentalCharges ON wrc_txt_BoothType = brd_txt_BoothType ")
            End If
            sb.Append(" INNER JOIN RentalType ON ren_num_RentalTypeId = brd_num_RentalType ")
            ' Doubling single quotes keeps a name such as O'Neil inside the LIKE literal; the
            ' trailing % makes it a prefix match.
            sb.Append(" WHERE ven_txt_VendorName LIKE '" & Replace(VendorName, "'", "''") & "%' ")
            sb.Append(" AND brd_num_DeletionLog = 0 ")
            sb.Append(" AND brd_bln_Absentee = 0 ")
            sb.Append(" AND brd_bln_Vacation = 0 ")
            sb.Append(" AND brd_dtm_RentalDate = CONVERT(VARCHAR(10), GETDATE(), 101) ")

            If marketname.Contains("Orange County  Market Place") Then
                sb.Append("   AND ren_num_RentalTypeId = 2 ")
            End If

            sb.Append(" AND brd_txt_BoothNumber NOT IN ")
            ' Leaves out any booth checked in today by any vendor, not just the one being listed.
            sb.Append(" (SELECT vci_txt_boothnumber FROM VendorCheckIn WHERE CONVERT(VARCHAR(10), vci_dtm_CheckInDate, 101) = CONVERT(VARCHAR(10), GETDATE(), 101)) ")

            ' "0" sorts by booth and "1" by vendor ID; any other value, including an unexpected
            ' one, sorts by name.
            If (OrderingStatus.Equals("0")) Then
                sb.Append(" ORDER BY brd_txt_BoothNumber ")
            ElseIf (OrderingStatus.Equals("1")) Then
                sb.Append(" ORDER BY ven_seq_VendorId ")
            Else
                sb.Append(" ORDER BY ven_txt_VendorName ")
            End If


            DB.SQLQuery = sb.ToString
            Command.CommandText = sb.ToString
            DB.GetDataSet(DS, Command)

            If DS.Tables(0).Rows.Count > 0 Then
                For i = 0 To DS.Tables(0).Rows.Count - 1
                    tempBN = DS.Tables(0).Rows(i).Item(0).ToString
                    tempVID = DS.Tables(0).Rows(i).Item(1).ToString
                    ' Semicolons are removed from the name because ";" separates entries in the
                    ' returned string.
                    tempVCN = Replace(DS.Tables(0).Rows(i).Item(2).ToString, ";", "")
                    If marketname.Contains("Coliseum") Then
                        ' Monthly and Combined Monthly use column 3 (the awrc charge) and Weekly
                        ' uses column 4 (the wrc charge); any other type shows $0.00.
                        If DS.Tables(0).Rows(i).Item(5).ToString().Equals("Monthly") Then
                            tempTotAmt = FormatCurrency(DS.Tables(0).Rows(i).Item(3).ToString(), 2, , TriState.True, TriState.True)
                        ElseIf DS.Tables(0).Rows(i).Item(5).ToString().Equals("Weekly") Then
                            tempTotAmt = FormatCurrency(DS.Tables(0).Rows(i).Item(4).ToString(), 2, , TriState.True, TriState.True)
                        ElseIf DS.Tables(0).Rows(i).Item(5).ToString().Equals("Combined Monthly") Then
                            tempTotAmt = FormatCurrency(DS.Tables(0).Rows(i).Item(3).ToString(), 2, , TriState.True, TriState.True)
                        Else
                            tempTotAmt = FormatCurrency("0.00", 2, , TriState.True, TriState.True)
                        End If
                        BoothNumberList = BoothNumberList & tempBN & ": " & tempVID & ": " & tempVCN & ": " & tempTotAmt & ";"
                    Else
                        ' For other markets there is no amount, and the rental description column
                        ' is selected but not read.
                        BoothNumberList = BoothNumberList & tempBN & ": " & tempVID & ": " & tempVCN & ";"
                    End If
                Next
            Else
                BoothNumberList = "No Vendor"
            End If
        Catch ex As Exception
            BoothNumberList = "No Vendor"
        End Try
        Return BoothNumberList
    End Function

End Class
