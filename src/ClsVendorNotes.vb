' Records, lists and deletes vendor notes, and reports vendor balances and a stored license image.
' Each function builds SQL text, sets it on a clsDBFunctions instance through SQLQuery, then calls
' ExecuteQuery or GetDataSet. Results always come back as strings: short codes ("0", "1", "2") for
' failure states, a success sentence, or rows joined with delimiter characters for the caller to
' split. InsertVendorNotes and GetVendorNotes first check the id with clsGeneral.ValidateVendorID.
' Exceptions are caught inside each function and turned into a code or message, not rethrown.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Collections.Specialized

Imports System.Text

Public Class ClsVendorNotes
    ''' <summary>
    ''' Read once, when the class is first touched; if no "ConnectionString" entry exists, ToString
    ''' on Nothing fails inside the type initializer and every member of the class becomes unusable.
    ''' </summary>
    Private Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    Private Shared connection As New SqlConnection(_connStr)

    ''' <summary>
    ''' Returns "1" for a vendor id that fails validation, "2" for empty notes, "0" on any
    ''' exception, otherwise the success sentence.
    ''' </summary>
    Public Shared Function InsertVendorNotes(ByVal VendorID As String, ByVal VendorNotes As String, ByVal StrImage As String, ByVal UserName As String) As String
        Dim appSettings As NameValueCollection = ConfigurationManager.AppSettings()
        Dim image As Byte()

        Dim LogFilePath As String = String.Empty
        Dim pObjclsAL As New clsDBFunctions

        Dim dsVendorNotes As New DataSet
        Dim strQueryINS As String
        Dim i As Integer
        Dim pObjSQLCmd As New SqlCommand
        Dim pObjSQLStr As New StringBuilder
        Dim param As New SqlParameter
        Dim Image_SQl As String
        Dim MarketId As String = clsGeneral.FetchMarketID()
        Dim StrValueStatus As String = String.Empty
        Dim intMarketId As Integer = 0
        Try
            ' The image parameter is prepared before validation, so invalid base64 throws
            ' FormatException here and the outer Catch returns "0" before anything is written.
            If MarketId = "7" Then
                If Trim(StrImage) <> "" Then
                    image = System.Convert.FromBase64String(StrImage)
                    'Parameter name of image 
                    param.SqlDbType = System.Data.SqlDbType.Binary
                    param.ParameterName = "pic"
                    param.Value = image
                End If

            End If

            StrValueStatus = clsGeneral.ValidateVendorID(VendorID)
            ' Only the exact strings "False" and empty count as invalid; any other value from
            ' ValidateVendorID lets the insert go ahead.
            If StrValueStatus = "False" Or StrValueStatus = String.Empty Then
                Return "1"

            Else
                ' Len of Nothing is 0, so both a null and an empty note return "2"; a note of only
                ' spaces still passes.
                If Len(VendorNotes) > 0 Then
                Else
                    Return "2"

                End If
            End If


            Try
                pObjSQLStr.Clear()
                pObjSQLStr.Append(" INSERT INTO VendorNotes (vno_num_VendorId, vno_dtm_EntryDate, ")
                pObjSQLStr.Append(" vno_mem_Notes, vno_num_UserId) ")
                ' CLng throws on non-numeric text, which the inner Catch logs and turns into "0";
                ' fractional text is rounded, so "12.5" becomes 12.
                pObjSQLStr.Append(" VALUES (" & CLng(VendorID) & ", GetDate(), ")
                ' The user id comes from a subquery on the name; if no Users row matches, the
                ' subquery yields NULL and the note is stored with a NULL user id.
                pObjSQLStr.Append("'" & Replace(VendorNotes, "'", "''") & "', (Select usr_num_UserId from Users where usr_txt_Name ='" & Replace(UserName, "'", "''") & "'))")
                pObjclsAL.SQLQuery = pObjSQLStr.ToString
                ' The note is committed by this separate call before the image update runs, so a
                ' failing image update leaves the note saved while the function returns "0".
                pObjclsAL.ExecuteQuery()
                If MarketId = "7" Then
                    If Trim(StrImage) <> "" Then
                        ' The bytes reach the Vendors row through the @pic parameter filled when
                        ' StrImage was decoded.
                        Image_SQl = "Update Vendors set ven_txt_LicensePhotoFile=@pic where ven_seq_VendorId=" & CLng(VendorID) & ""
                        pObjSQLCmd = New SqlCommand(Image_SQl.ToString())
                        pObjSQLCmd.Parameters.Add(param)
                        pObjclsAL.SQLQuery = Image_SQl.ToString()
                        pObjclsAL.ExecuteQuery(pObjSQLCmd)
                        ' A SqlParameter can belong to only one collection at a time, so clearing
                        ' detaches it from this command.
                        pObjSQLCmd.Parameters.Clear()
                    End If
                End If
                Return "Vendor Notes Saved Successfully"
            Catch Ex As Exception
                ' The month suffix is the upper-cased abbreviated month name of the current
                ' culture, e.g. "MRA_MAR" under English in March, appended after the LogFile app
                ' setting.
                LogFilePath = "MobilRental Log\MRA_" + Format(Now, "MMM").ToUpper
                clsGeneral.LogEntry("Vendor_Notes:Insertion into Vendor Notes failed. [" + VendorID + ", GetDate(), " + VendorNotes + ", " + UserName + "]", appSettings("LogFile") & LogFilePath)
                Return "0"
            End Try
        Catch ex As Exception
            ' Reached by failures outside the insert, such as base64 decoding or the validation
            ' call.
            Return "0"

        End Try

    End Function

    ''' <summary>
    ''' Lists every vendor row, with no filter on balance, ordered by name, as "id" + "œ " + "name"
    ''' + "œ " + "balance" + "æ" per row, with the "æ" also ending the last row.
    ''' </summary>
    Public Shared Function GetAllVendorsWithBalance() As String
        Dim pObjclsAL As New clsDBFunctions
        Dim pObjSQLCmd As New SqlCommand
        Dim dtVendorWithBalance As New DataSet
        Dim sbSQLQuery As String = String.Empty
        Dim strErrorMsg As String = String.Empty
        Dim rowIndex As Integer = 0
        Dim VendorID As String = String.Empty
        Dim VendorName As String = String.Empty
        Dim BalanceDue As String = String.Empty

        Try
            'This query fetches all the Vendors from the records .
            sbSQLQuery = " SELECT Vendors.ven_seq_VendorId AS VendorID,  Vendors.ven_txt_VendorName AS VendorName, " & _
                         " Vendors.ven_txt_CompanyName AS CompanyName,  " & _
                         " Vendors.ven_cur_OnAccount AS BalanceDue  FROM Vendors " & _
                         " ORDER BY VendorName"

            pObjclsAL.SQLQuery = sbSQLQuery
            pObjSQLCmd.CommandText = sbSQLQuery
            pObjclsAL.GetDataSet(dtVendorWithBalance, pObjSQLCmd)
            If dtVendorWithBalance.Tables(0).Rows.Count > 0 Then
                For rowIndex = 0 To dtVendorWithBalance.Tables(0).Rows.Count - 1
                    VendorID = dtVendorWithBalance.Tables(0).Rows(rowIndex).Item(0).ToString
                    VendorName = dtVendorWithBalance.Tables(0).Rows(rowIndex).Item(1).ToString
                    ' The stored amount is negated before formatting: -25.5 becomes 25.5 and shows
                    ' as "$25.50" under en-US, while 10 becomes -10 and shows as "($10.00)"
                    ' because negatives use parentheses.
                    BalanceDue = FormatCurrency(dtVendorWithBalance.Tables(0).Rows(rowIndex).Item(3) * -1, 2, TriState.True, TriState.True, TriState.True)
                    strErrorMsg = strErrorMsg & VendorID & "œ " & VendorName & "œ " & BalanceDue & "æ"
                Next
            Else
                strErrorMsg = "There are no records for Vendors with Balance Due"
            End If
        Catch ex As Exception
            ' Both the empty and error outcomes are plain sentences, so callers can only tell them
            ' apart from data by comparing text.
            strErrorMsg = "Error occurred while accessing Vendor Balance Due " + vbNewLine + ex.Message
        Finally
            pObjclsAL = Nothing
        End Try
        Return strErrorMsg
    End Function

    ''' <summary>
    ''' Returns the base64 image text, then "§", then the vendor name; a NULL image gives an empty
    ''' string before the "§".
    ''' </summary>
    Public Shared Function LoadBusLicensePhoto(ByVal VerNo As String) As String
        Dim pObjclsAL As New clsDBFunctions
        Dim pObjSQLCmd As New SqlCommand
        Dim dsPhoto As New DataSet
        Dim strQueryLoadPhoto As String = String.Empty
        Dim strError As String = String.Empty

        Try
            ' Long.Parse throws on non-numeric or out-of-range text, which the Catch turns into
            ' the error sentence.
            strQueryLoadPhoto = "select case when ven_txt_LicensePhotoFile IS NULL then '' else  dbo.f_BinaryToBase64(ven_txt_LicensePhotoFile) end as ImagetoShow,ven_txt_VendorName FROM Vendors where ven_seq_VendorId =" & Long.Parse(VerNo) & ""

            pObjclsAL.SQLQuery = strQueryLoadPhoto
            pObjSQLCmd.CommandText = strQueryLoadPhoto
            pObjclsAL.GetDataSet(dsPhoto, pObjSQLCmd)

            ' No Vendors row for the id gives the "no Photos" sentence rather than an empty
            ' result.
            If dsPhoto.Tables(0).Rows.Count > 0 Then
                strError = dsPhoto.Tables(0).Rows(0).Item(0).ToString + "§" + dsPhoto.Tables(0).Rows(0).Item(1).ToString
            Else
                strError = "There are no Photos of Busniess License Number"
            End If
        Catch ex As Exception
            strError = "Error occurred while Busniess License Number Photo " + vbNewLine + ex.Message
        Finally
            pObjclsAL = Nothing
        End Try
        Return strError
    End Function

    ''' <summary>
    ''' Runs the same query and builds the same delimited string as GetAllVendorsWithBalance, so a
    ''' change to either format should be matched in the other.
    ''' </summary>
    Public Shared Function GetActiveVendorWithBalance() As String
        Dim pObjclsAL As New clsDBFunctions
        Dim pObjSQLCmd As New SqlCommand
        Dim dtVendorWithBalance As New DataSet
        Dim sbSQLQuery As String = String.Empty
        Dim strErrorMsg As String = String.Empty
        Dim rowIndex As Integer = 0
        Dim VendorID As String = String.Empty
        Dim VendorName As String = String.Empty
        Dim BalanceDue As String = String.Empty

        Try
            'This query fetches all the Vendors from the records .
            sbSQLQuery = " SELECT Vendors.ven_seq_VendorId AS VendorID,  Vendors.ven_txt_VendorName AS VendorName, " & _
                         " Vendors.ven_txt_CompanyName AS CompanyName,  " & _
                         " Vendors.ven_cur_OnAccount AS BalanceDue  FROM Vendors " & _
                         "ORDER BY VendorName"

            pObjclsAL.SQLQuery = sbSQLQuery
            pObjSQLCmd.CommandText = sbSQLQuery
            pObjclsAL.GetDataSet(dtVendorWithBalance, pObjSQLCmd)
            If dtVendorWithBalance.Tables(0).Rows.Count > 0 Then
                For rowIndex = 0 To dtVendorWithBalance.Tables(0).Rows.Count - 1
                    VendorID = dtVendorWithBalance.Tables(0).Rows(rowIndex).Item(0).ToString
                    VendorName = dtVendorWithBalance.Tables(0).Rows(rowIndex).Item(1).ToString
                    BalanceDue = FormatCurrency(dtVendorWithBalance.Tables(0).Rows(rowIndex).Item(3) * -1, 2, TriState.True, TriState.True, TriState.True)
                    strErrorMsg = strErrorMsg & VendorID & "œ " & VendorName & "œ " & BalanceDue & "æ"
                Next
            Else
                strErrorMsg = "There are no records for Vendors with Balance Due"
            End If
        Catch ex As Exception
            strErrorMsg = "Error occurred while accessing Vendor Balance Due " + vbNewLine + ex.Message
        Finally
            pObjclsAL = Nothing
        End Try
        Return strErrorMsg
    End Function
    ''' <summary>
    ''' Returns the vendor's notes newest first, each as
    ''' "id::vendorName::mm/dd/yyyy::notes::userName ;; ".
    ''' </summary>
    Public Shared Function GetVendorNotes(ByVal VendorID As String) As String
        Dim pObjclsAL As New clsDBFunctions
        Dim pObjSQLStr As New StringBuilder
        Dim pObjSQLCmd As New SqlCommand
        Dim dtVendornotes As New DataSet
        Dim strListOfVendorNotes As String = String.Empty
        Dim ValidateId As String
        ' The function name serves as the accumulator, starting empty so rows can be appended.
        GetVendorNotes = ""
        Try
            ValidateId = clsGeneral.ValidateVendorID(VendorID)
            If ValidateId = "False" Or ValidateId = String.Empty Then
                Return "1"
            End If

            pObjSQLStr.Clear()
            pObjSQLStr.Append(" SELECT vno_seq_NotesId,ven_txt_VendorName,convert(varchar(10),vno_dtm_EntryDate,101),vno_mem_Notes,usr_txt_Name ")
            ' The inner join on Users drops notes whose user id matches no Users row, such as ones
            ' stored with a NULL user by InsertVendorNotes.
            pObjSQLStr.Append(" FROM VendorNotes inner join Vendors on Vendors.ven_seq_VendorId = VendorNotes.vno_num_VendorId")
            ' CInt throws for ids beyond Int32. The catch then returns "0".
            pObjSQLStr.Append(" inner join Users on Users.usr_num_UserId = VendorNotes.vno_num_UserId WHERE vno_num_VendorId = " & CInt(VendorID))
            pObjSQLStr.Append(" Order By vno_seq_NotesId Desc")

            pObjclsAL.SQLQuery = pObjSQLStr.ToString
            pObjSQLCmd.CommandText = pObjSQLStr.ToString
            pObjclsAL.GetDataSet(dtVendornotes, pObjSQLCmd)
            If dtVendornotes.Tables(0).Rows.Count > 0 Then
                For rowIndex As Integer = 0 To dtVendornotes.Tables(0).Rows.Count - 1
                    ' Fields are joined without escaping, so a note holding "::" or " ;; " splits
                    ' into extra pieces on the caller side.
                    strListOfVendorNotes = dtVendornotes.Tables(0).Rows(rowIndex).Item(0).ToString

                    strListOfVendorNotes = strListOfVendorNotes + "::" + dtVendornotes.Tables(0).Rows(rowIndex).Item(1).ToString

                    strListOfVendorNotes = strListOfVendorNotes + "::" + dtVendornotes.Tables(0).Rows(rowIndex).Item(2).ToString

                    strListOfVendorNotes = strListOfVendorNotes + "::" + dtVendornotes.Tables(0).Rows(rowIndex).Item(3).ToString

                    strListOfVendorNotes = strListOfVendorNotes + "::" + dtVendornotes.Tables(0).Rows(rowIndex).Item(4).ToString

                    GetVendorNotes = GetVendorNotes + strListOfVendorNotes + " ;; "
                Next
            Else
                ' "False" and empty already returned "1" above, so a valid vendor with no notes
                ' gets the ValidateVendorID value itself back.
                If ValidateId = "False" Or ValidateId = String.Empty Then
                    Return "0"
                Else
                    Return ValidateId

                End If

            End If

        Catch ex As Exception
            Return "0"

        End Try

        Return GetVendorNotes
    End Function

    ''' <summary>
    ''' Takes comma-separated note ids and returns "1" after the delete or "0" on any exception,
    ''' including when no row matched.
    ''' </summary>
    Public Shared Function DeleteVendorNotes(ByVal Seq_Id As String) As String
        Dim pObjclsAL As New clsDBFunctions
        Dim pObjSQLStr As New StringBuilder

        Try
            ' Each piece goes through CLng and back to text, so "5, 7" becomes "5,7"; an empty
            ' string or any non-numeric piece throws and returns "0" before any delete runs.
            Dim arrIds As String() = Seq_Id.Split(","c)
            For idIndex As Integer = 0 To arrIds.Length - 1
                arrIds(idIndex) = CLng(arrIds(idIndex)).ToString
            Next

            pObjSQLStr.Clear()
            pObjSQLStr.Append(" Delete FROM VendorNotes ")
            pObjSQLStr.Append("  WHERE vno_seq_NotesId in (" & String.Join(",", arrIds) & ")")

            pObjclsAL.SQLQuery = pObjSQLStr.ToString
            pObjclsAL.ExecuteQuery()
            Return "1"
        Catch ex As Exception
            Return "0"
        End Try
    End Function
End Class
