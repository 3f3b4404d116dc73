Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class clsUtility

    ''' <summary>
    ''' Chooses which part GetSQLParts stores. GetSQLParts compares it for equality, so pass one
    ''' member for one part or enmAll for all five; the values are not flags to be combined.
    ''' </summary>
    Enum SQLPARTS
        enmTableName = 1
        enmFields = 2
        enmCriteria = 3
        enmSort = 5
        enmsortAlias = 7
        enmAll = 210
    End Enum

    ''' <summary>
    ''' Builds a SqlParameter on the command itself and appends it. Direction defaults to Input, so
    ''' output or return-value parameters must pass the direction explicitly.
    ''' </summary>
    Function AddParameterToCommand(ByRef cmdCommand As SqlCommand, ByVal strParamName As String, ByVal strValue As Object, ByVal enmParameterType As DbType, Optional ByVal enmDirection As ParameterDirection = ParameterDirection.Input) As Boolean
        On Error GoTo err
        Dim objparameter As SqlParameter
        objparameter = cmdCommand.CreateParameter()
        objparameter.ParameterName = strParamName
        objparameter.DbType = enmParameterType
        objparameter.Direction = enmDirection
        objparameter.Value = strValue
        cmdCommand.Parameters.Add(objparameter)
        objparameter = Nothing
        Return True
' The False assignment is followed by Err.Raise, so the caller gets an error whose description
' starts with this function's name rather than a False result.
err:
        objparameter = Nothing
        AddParameterToCommand = False
        Err.Raise(Err.Number, "AddParameterToCommand", "AddParameterToCommand failed. " & vbCrLf & Err.Description)
    End Function

    ''' <summary>
    ''' Same as AddParameterToCommand, but it targets the adapter's SelectCommand, which must
    ''' already be set. There is no direction argument, so every parameter added here is an input.
    ''' </summary>
    Function AddParameterToAdapter(ByRef daAdaptor As SqlDataAdapter, ByVal strParamName As String, ByVal strValue As Object, ByVal enmParameterType As DbType) As Boolean
        On Error GoTo err
        Dim objparameter As SqlParameter
        objparameter = daAdaptor.SelectCommand.CreateParameter()
        objparameter.ParameterName = strParamName
        objparameter.DbType = enmParameterType
        objparameter.Value = strValue
        daAdaptor.SelectCommand.Parameters.Add(objparameter)
        objparameter = Nothing
        Return True
err:
        objparameter = Nothing
        AddParameterToAdapter = False
        Err.Raise(Err.Number, "AddParameterToAdaptor", "AddParameterToAdaptor failed" & vbCrLf & Err.Description)
    End Function

    ''' <summary>
    ''' Only DBNull is replaced; Nothing and other values pass through unchanged. With no default
    ''' given, a DBNull becomes an empty string.
    ''' </summary>
    Function NullToValue(ByVal vntValue As Object, Optional ByVal vntDefault As Object = "") As Object
        If IsDBNull(vntValue) Then
            NullToValue = vntDefault
        Else
            NullToValue = vntValue
        End If
    End Function
    ''' <summary>
    ''' Nothing compares equal to an empty string in VB, so both Nothing and "" become DBNull.Value.
    ''' Whitespace such as " " is not blank here and is kept.
    ''' </summary>
    Sub BlankToNull(ByRef vntBlank As Object)
        If CStr(vntBlank) = "" Then
            vntBlank = DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' Only text that is exactly "0" is nulled; "00" or "0.0" stay as they are.
    ''' </summary>
    Sub ZeroToNull(ByRef vntValue As Object)
        If CStr(vntValue) = "0" Then
            vntValue = DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' Returns the character code of the upper-cased first character, for example "abc" gives 65.
    ''' An empty box gives 0.
    ''' </summary>
    Function txtUpCase(ByVal txtBox As TextBox) As Int16
        If txtBox.Text = "" Then Return 0
        txtUpCase = Asc(UCase(txtBox.Text))
    End Function
    ''' <summary>
    ''' Rebuilds a SELECT from an array laid out as GetSQLParts leaves it: 0 fields, 1 table, 2
    ''' criteria, 3 sort. In VB a string compared with Nothing is treated as "", so empty criteria
    ''' or parts count as absent.
    ''' </summary>
    Function JoinSQLParts(ByRef vntParts As Object, Optional ByVal strCriteria As String = Nothing) As String
        Dim strSql As String
        strSql = "SELECT " & vntParts(0) & " FROM " & vntParts(1)
        If strCriteria <> Nothing Then
            ' A leading AND is stripped so that criteria written to be appended can stand first.
            ' For example, "and x=1" with parts ("a","T","y=2","a") gives "SELECT a FROM T WHERE
            ' x=1 AND y=2 ORDER BY a".
            strSql += " WHERE " & IIf(Left(Trim(UCase(strCriteria)), 3) = "AND", Mid(Trim(strCriteria), 4), strCriteria)
        End If
        ' The stored criteria are joined with AND when caller criteria already opened the WHERE,
        ' and with WHERE otherwise.
        If Not vntParts(2) = Nothing Then
            If strCriteria = Nothing Then
                strSql += " WHERE " & vntParts(2)
            Else
                strSql += " AND " & vntParts(2)
            End If
        End If
        If Not vntParts(3) = Nothing Then
            strSql += " ORDER BY " & vntParts(3)
        End If
        JoinSQLParts = strSql
    End Function
    ''' <summary>
    ''' Splits a SELECT statement into fields, table, criteria, sort, and sort-by-alias by cutting
    ''' clauses off the end: first ORDER BY, then WHERE, then FROM, leaving the field list. For
    ''' example, "SELECT a.Name AS Nm, b.Id FROM T a WHERE x=1 ORDER BY a.Name DESC" gives fields
    ''' "a.Name AS Nm, b.Id", table "T a", criteria "x=1", sort "a.Name DESC" and sort alias "Nm
    ''' DESC".
    ''' </summary>
    Function GetSQLParts(ByVal strSql As String, ByRef vntParts As Object, Optional ByVal enmPart As SQLPARTS = SQLPARTS.enmAll, _
        Optional ByVal blnHasSubquery As Boolean = False) As Boolean
        On Error GoTo err
        Dim lngStart As Integer
        Dim lngEnd As Integer
        Dim strWhere As String
        Dim strTable As String
        Dim strSelect As String
        Dim strTemp As String, strSort As String = ""
        ' On empty input the parts stay an empty string and the function returns False. Otherwise
        ' parts are stored at indexes 0 to 4.
        vntParts = ""
        strSql = Trim(strSql)
        If Len(strSql) <= 0 Then Exit Function
        ' Set up an array of SQL string parts
        ReDim vntParts(5)
        ' Reset the parts
        strWhere = ""
        strTable = ""
        strSelect = ""
        ' Look for an ORDER BY clause
        If InStrRev(strSql, " ORDER BY ", -1, vbTextCompare) > 0 Then
            ' The last ORDER BY is used, so an ORDER BY inside a subquery earlier in the text is
            ' left in place.
            strTemp = Mid(strSql, InStrRev(strSql, " ORDER BY ", -1, vbTextCompare))
            strSql = Replace(strSql, strTemp, "")
            ' Save the sort parts
            strSort = Replace(strTemp, " ORDER BY ", "", 1, , vbTextCompare)
        End If
        ' Look for the WHERE clause parts
        If InStr(1, strSql, " WHERE ", vbTextCompare) > 0 Then
            ' The first WHERE is taken, and everything after it, including any ORDER BY already
            ' removed, becomes criteria text.
            strTemp = Mid(strSql, InStr(1, strSql, " WHERE ", vbTextCompare))
            strSql = Replace(strSql, strTemp, "")
            ' Save the criteria (complex query may have more than one WHERE)
            If blnHasSubquery Then
                ' With a subquery only the first WHERE keyword is removed, so inner WHERE keywords
                ' stay in the criteria. Without one, every " WHERE " token is dropped.
                strWhere = Replace(strTemp, " WHERE ", "", 1, 1, vbTextCompare)
            Else
                strWhere = Replace(strTemp, " WHERE ", "", 1, , vbTextCompare)
            End If
        End If
        ' Look for the FROM clause parts
        If InStr(1, strSql, " FROM ", vbTextCompare) > 0 Then
            ' Everything between FROM and the WHERE or ORDER BY already cut off is the table text,
            ' including joins and table aliases.
            strTemp = Mid(strSql, InStr(1, strSql, " FROM ", vbTextCompare))
            strSql = Replace(strSql, strTemp, "")
            ' Save the table name
            strTable = Replace(strTemp, " FROM ", "", 1, , vbTextCompare)
        End If

        ' We are left with the selected fields so let's work them
        If InStr(1, strSql, "SELECT ", vbTextCompare) > 0 Then
            ' Whatever follows "SELECT " is the field list, including any DISTINCT or TOP text.
            strSelect = Mid(strSql, InStr(1, strSql, "SELECT ", vbTextCompare) + Len("SELECT "))
        End If
        Dim strFields() As String
        Dim lngIndex As Long
        Dim strSortDir As String
        Dim strSortFields As String = ""
        If Trim(strSort) <> "" Then
            strFields = Split(strSort, ",")

            For lngIndex = 0 To UBound(strFields)
                strTemp = ""
                strSortDir = ""
                ' Look for a sort designation
                lngStart = InStrRev(strFields(lngIndex), " ASC", -1, vbTextCompare)
                'Checking for having a ASC in field name, it was causing a BUG1095
                If lngStart <= 0 Then lngStart = InStrRev(strFields(lngIndex), " ASC,", -1, vbTextCompare)

                ' A direction found in the field keeps its leading space and all text after it,
                ' for example " DESC", so it can be appended straight after the alias.
                If lngStart > 0 Then
                    ' Save the sort sequence
                    strSortDir = Mid(strFields(lngIndex), lngStart)
                Else
                    ' Look for a sort designation
                    lngStart = InStrRev(strFields(lngIndex), " DESC", -1, vbTextCompare)
                    If lngStart > 0 Then
                        ' Save the sort sequence
                        strSortDir = Mid(strFields(lngIndex), lngStart)
                    End If
                End If
                ' Remove the sort order from the field name
                strFields(lngIndex) = Replace(Replace(strFields(lngIndex), " DESC", "", 1, -1, vbTextCompare), " ASC", "", 1, -1, vbTextCompare)

                ' Now, find the sort in the SELECT statement
                lngStart = InStr(1, strSelect, Trim(strFields(lngIndex)), vbBinaryCompare)
                ' Get the field alias in the select statement
                If lngStart > 0 Then
                    ' The field's select entry runs from its match up to the next comma. When
                    ' there is no comma, it is the last field and the rest of the select list is
                    ' used.
                    lngEnd = InStr(lngStart, strSelect, ",")
                    If lngEnd > 0 Then
                        strTemp = Mid(strSelect, lngStart, lngEnd - lngStart)
                    End If

                    'check what has been extracted from string
                    If Trim(strTemp) = "" Then
                        'in last field perhaps the ending ',' has been omitted and we have reached end of the string
                        strTemp = Mid(strSelect, lngStart)
                    End If

                    'in last field perhaps the ending ',' has been omitted but last field does not terminate the string
                    If (Trim(strTemp) <> "") Then
                        ' Check for a table alias name
                        lngEnd = InStrRev(strTemp, " AS ", -1, vbTextCompare)
                        ' The text after the last " AS " in the entry is the column alias, so
                        ' "a.Name AS Nm" sorts as "Nm". Without AS, the plain sort field is used.
                        If lngEnd > 0 Then
                            ' Get the name following
                            strTemp = Mid(strTemp, lngEnd + 4)
                        Else
                            ' Save the field name
                            strTemp = strFields(lngIndex)
                        End If
                    End If
                Else
                    ' Use the field name if alias is not found
                    strTemp = strFields(lngIndex)
                End If
                If Trim(strTemp) <> "" Then
                    ' Save the Parts

                    ' Look for a table alias name
                    lngEnd = InStr(1, strTemp, ".", vbBinaryCompare)
                    ' A table prefix is dropped, so "a.Name" becomes "Name" and the sort can run
                    ' against the result columns.
                    If lngEnd > 0 Then
                        strTemp = Mid(strTemp, lngEnd + 1)
                    End If

                    ' Each resolved field is re-joined with commas and keeps its direction, for
                    ' example "Nm DESC,Id".
                    strSortFields = strSortFields & IIf(Len(strSortFields) > 0, ",", "") & strTemp & strSortDir

                End If
            Next lngIndex
        End If
        ' If no field could be resolved, the alias sort falls back to the raw ORDER BY text.
        If Len(strSortFields) = 0 Then
            strSortFields = strSort
        End If
        ' Each slot is filled only for the requested part, or for enmAll; the other slots stay
        ' empty.
        If enmPart = SQLPARTS.enmFields Or enmPart = SQLPARTS.enmAll Then vntParts(0) = strSelect
        If enmPart = SQLPARTS.enmTableName Or enmPart = SQLPARTS.enmAll Then vntParts(1) = strTable
        If enmPart = SQLPARTS.enmCriteria Or enmPart = SQLPARTS.enmAll Then vntParts(2) = strWhere
        If enmPart = SQLPARTS.enmSort Or enmPart = SQLPARTS.enmAll Then vntParts(3) = strSort
        If enmPart = SQLPARTS.enmsortAlias Or enmPart = SQLPARTS.enmAll Then vntParts(4) = strSortFields
        Return True
' Any runtime error lands here and ends the function. It returns False with whatever parts were
' already stored.
err:
    End Function

    ''' <summary>
    ''' Reads a string of binary digits, most significant first, as a number. "101" is reversed to
    ''' "101", and 1*1 + 0*2 + 1*4 gives 5. Each character's Val is used, so a non-binary digit
    ''' still adds its value times the power of two.
    ''' </summary>
    Function EncodeRights(ByVal strRight As String) As Long
        Dim intIndex As Integer
        Dim lngResult As Long
        Dim strBinary As String
        strBinary = StrReverse(strRight)
        For intIndex = 0 To Len(strBinary) - 1
            lngResult = lngResult + Val(Mid(strBinary, intIndex + 1, 1)) * 2 ^ intIndex
        Next intIndex
        EncodeRights = lngResult
    End Function
    ''' <summary>
    ''' Inverse of EncodeRights. It builds binary digits least significant first, pads to at least
    ''' 36 characters, then reverses. For example, 5 gives "101" and then 33 zeros followed by
    ''' "101".
    ''' </summary>
    Function DecodeRights(ByVal lngRight As Long) As String
        Dim strBinary As String
        strBinary = String.Empty
        Do
            ' Mod binds tighter than &, so the next low bit is appended. Int of the half gives
            ' floor division, for example 5 becomes 2, then 1, then 0.
            strBinary = strBinary & lngRight Mod 2
            lngRight = Int(lngRight / 2)
        Loop While lngRight > 0
        ' PadRight only lengthens, so a value needing more than 36 bits keeps all of its digits.
        ' Zero gives 36 zeros.
        DecodeRights = (StrReverse(strBinary.PadRight(36, "0")))
    End Function
    Sub DisplayError(ByRef objResp As Object)
        ' The path is relative to the current page, so it resolves only from a page one folder
        ' below a sibling Forms folder.
        objResp.Redirect("../Forms/Error.aspx")
    End Sub
    Sub DisplayLogin(ByRef objResp As Object)
        objResp.Redirect("../Forms/UserLogin.aspx")
    End Sub
    ''' <summary>
    ''' Binds a list control to a query's rows through clsDBFunctions. An optional filter and sort
    ''' are appended to the query text, and a blank first item can be inserted. A failed fetch
    ''' leaves the control empty and returns False.
    ''' </summary>
    Function FillCombo(ByRef cboCombo As Object, ByVal strQuery As String, ByVal strTextField As String, _
        Optional ByVal strValueField As String = "", Optional ByVal blInsertBlank As Boolean = False, _
        Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "") As Boolean
        On Error GoTo err
        Dim dvView As New DataView
        Dim objItem As ListItem
        Dim objSql As New clsDBFunctions

        'Clean-up the combobox items
        cboCombo.Items.Clear()

        ' Now, apply the filter and sort (if any) to the query
        If Trim(strFilter) <> "" Then
            ' Any WHERE in the text, including one in a subquery, makes the filter be added with
            ' AND. The filter is appended at the very end, so the query must not already end in
            ' ORDER BY when a filter is given.
            If InStr(strQuery, " WHERE ", vbTextCompare) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery & strFilter
        End If
        If Trim(strSort) <> "" Then
            ' An existing ORDER BY gets the extra sort appended after a comma, so the new columns
            ' sort after the existing ones.
            If InStr(strQuery, " ORDER BY", vbTextCompare) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery & strSort
        End If

        With objSql
            .SQLQuery = strQuery

            ' now get the data
            If Not .GetReadOnlyData(dvView, Nothing) Then
                ' Leaves before the labelled exit, so the result stays False.
                Exit Function
            Else

                'Assign the list field to the combo
                cboCombo.DataTextField = strTextField  'the data field to be displayed as the item text in the combobox
                cboCombo.DataValueField = strValueField  'the data field to be used as the combobox item value
                cboCombo.DataSource = dvView  'name of the data view we declared in beginning
                cboCombo.DataBind()  'Bind the control with data.
                ' The blank is inserted after DataBind, because binding replaces the items.
                If blInsertBlank Then
                    'Add a blank item
                    cboCombo.Items.Insert(0, New ListItem("", ""))
                End If
                .CloseDBConnection()
                FillCombo = True
            End If
        End With
Exit_Function:
        objSql = Nothing
        objItem = Nothing
        dvView = Nothing
        ' Reached after the success path falls through, so a completed bind always returns True.
        FillCombo = True
        Exit Function
err:
        objSql = Nothing
        dvView = Nothing
        Err.Raise(Err.Number, "FillCombo", Err.Description)
        Resume Exit_Function
    End Function
    ''' <summary>
    ''' Fills the list from the query using the connection string in the SP_ConnectionString app
    ''' setting, and always binds the inc_num_IncidentId column as both text and value.
    ''' </summary>
    Function FillIncidentIdCombo(ByRef cboCombo As Object, ByVal strQuery As String) As Boolean
        Dim dvView As New DataView
        Dim sdaCommand As New SqlClient.SqlDataAdapter
        Dim cmdCommand As New SqlClient.SqlCommand
        Dim scConn As SqlClient.SqlConnection
        Dim myDS As New DataSet
        Try
            scConn = New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.AppSettings("SP_ConnectionString").ToString)
            scConn.Open()
            cmdCommand = New SqlClient.SqlCommand(strQuery, scConn)
            cmdCommand.CommandText = strQuery
            With sdaCommand
                .SelectCommand = cmdCommand
                .Fill(myDS)
            End With

            dvView = myDS.Tables(0).DefaultView
            'Assign the list field to the combo
            cboCombo.DataTextField = "inc_num_IncidentId"
            cboCombo.DataValueField = "inc_num_IncidentId"
            cboCombo.DataSource = dvView
            cboCombo.DataBind()
            ' The blank and "General" (value "0") rows are inserted after binding, so data rows
            ' start at index 2.
            cboCombo.Items.Insert(0, New ListItem("", ""))
            cboCombo.Items.Insert(1, New ListItem("General", "0"))
            Return True

        Catch ex As Exception
            ' Only the message is kept; the original exception type and stack do not reach the
            ' caller.
            Throw New Exception(ex.Message)
        Finally
            ' The connection is closed whether the fill succeeded or threw.
            If Not scConn Is Nothing Then scConn.Close()
            cmdCommand = Nothing
            sdaCommand = Nothing
            myDS = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Like FillCombo, but items are added row by row instead of by data binding. The same filter
    ''' and sort rules apply, with the ORDER BY check including the trailing space.
    ''' </summary>
    Function FillHTMLCombo(ByRef cboCombo As Object, ByVal strQuery As String, ByVal strTextField As String, _
       Optional ByVal strValueField As String = "", Optional ByVal blInsertBlank As Boolean = False, _
       Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "") As Boolean
        On Error GoTo err
        Dim dvView As New DataView
        Dim objItem As ListItem
        Dim objSql As New clsDBFunctions
        Dim iCount As Integer

        'Clean-up the combobox items
        cboCombo.Items.Clear()

        ' Now, apply the filter and sort (if any) to the query
        If Trim(strFilter) <> "" Then
            If InStr(strQuery, " WHERE ", vbTextCompare) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery & strFilter
        End If
        If Trim(strSort) <> "" Then
            If InStr(strQuery, " ORDER BY ", vbTextCompare) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery & strSort
        End If

        With objSql
            .SQLQuery = strQuery

            ' now get the data
            If Not .GetReadOnlyData(dvView, Nothing) Then
                Exit Function
            Else

                With dvView
                    ' With no rows, not even the blank item is added, so the list ends up empty.
                    If .Count > 0 Then

                        If blInsertBlank Then
                            objItem = New ListItem
                            objItem.Text = ""
                            objItem.Value = ""
                            cboCombo.Items.Add(objItem)
                        End If

                        For iCount = 0 To .Count - 1
                            ' Rows whose text is empty or whitespace are skipped, and DBNull is
                            ' concatenated into an empty string first.
                            If Trim(CStr(.Item(iCount)(strTextField) & "")) <> "" Then
                                objItem = New ListItem
                                objItem.Text = CStr(.Item(iCount)(strTextField) & "")
                                ' Without a value field the item's Value is left unset, and
                                ' ListItem then reports its Text as the value.
                                If Trim(strValueField).Length > 0 Then
                                    objItem.Value = CStr(.Item(iCount)(strValueField) & "")
                                End If
                                cboCombo.Items.Add(objItem)
                            End If
                        Next
                    End If
                End With
                .CloseDBConnection()
                FillHTMLCombo = True
            End If
        End With
Exit_Function:
        objSql = Nothing
        objItem = Nothing
        dvView = Nothing
        FillHTMLCombo = True
        Exit Function
err:
        objSql = Nothing
        dvView = Nothing
        Err.Raise(Err.Number, "FillHTMLCombo", Err.Description)
        Resume Exit_Function
    End Function

    ''' <summary>
    ''' Turns a value into a SQL literal. Nothing, empty or whitespace gives the unquoted word Null.
    ''' Otherwise single quotes are doubled and the text is wrapped, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Function Str2SQL(ByVal strValue) As String
        Dim strString As String
        strString = strValue & ""
        If Len(Trim(strString)) = 0 Then
            Str2SQL = "Null"
            Exit Function
        End If
        Str2SQL = "'" & Replace(strString, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Base64 decoding read as ASCII, the inverse of EncryptStringNew. Invalid Base64 raises a
    ''' FormatException from Convert.
    ''' </summary>
    Function DecryptStringNew(ByVal encrString As String) As String
        Dim b As Byte() = Convert.FromBase64String(encrString)
        Dim decrypted As String = System.Text.Encoding.ASCII.GetString(b)
        Return decrypted
    End Function
    'In this method pass string to be encrypted 
    Function EncryptStringNew(ByVal strEncrypted As String) As String
        ' ASCII encoding turns any non-ASCII character into "?", so such text does not come back
        ' unchanged.
        Dim b As Byte() = System.Text.Encoding.ASCII.GetBytes(strEncrypted)
        'encrypt the sent string and return the value 
        Dim encryptstring As String = System.Convert.ToBase64String(b)
        Return encryptstring
    End Function


    ''' <summary>
    ''' Pads the trimmed input with spaces up to nLength, then shifts each character code down by
    ''' 100 plus its 1-based position. For example, code 166 at position 1 gives 65.
    ''' </summary>
    Function Decrypt(ByVal sInput As String, ByVal nLength As Integer) As String
        Dim sTemp As String
        Dim n As Integer

        sTemp = Trim$(sInput)
        If Len(sTemp) < nLength Then
            sTemp = sTemp & Left("        ", nLength - Len(sTemp))
        End If
        Decrypt = ""
        For n = 1 To Len(Trim(sTemp))
            ' The loop length comes from the trimmed text, so trailing padding is not processed.
            Decrypt = Decrypt & Chr(Asc(Mid$(sTemp, n, 1)) - 100 - n)
        Next

    End Function

    ''' <summary>
    ''' Each character code is XORed with 30, for example 'A' (65) gives 95 '_'. XOR is its own
    ''' inverse, so DecryptString applies the same step to recover the text.
    ''' </summary>
    Function EncryptString(ByVal strInput_IN As String) As String
        Dim i As Integer
        EncryptString = String.Empty
        For i = 1 To Len(strInput_IN)
            EncryptString = EncryptString & Chr(Asc(Mid(strInput_IN, i, 1)) Xor 30)
        Next i
    End Function

    Function DecryptString(ByVal strInput_IN As String) As String
        Dim i As Integer
        DecryptString = String.Empty
        For i = 1 To Len(strInput_IN)
            DecryptString = DecryptString & Chr(Asc(Mid(strInput_IN, i, 1)) Xor 30)
        Next i
    End Function


    ''' <summary>
    ''' Reverses EncryptPassword. It reads bytes up to a zero byte or the array end, then lowers
    ''' each character code by 4 times its 1-based position. For example, bytes 69, 74 give "AB".
    ''' </summary>
    Function DecryptPassword(ByVal arrBytPass) As String
        Dim i As Integer, n As Long, sTemp As String
        Dim strPassword As String
        strPassword = String.Empty
        DecryptPassword = Nothing
        Try
            ' DBNull input returns Nothing.
            If IsDBNull(arrBytPass) Then Exit Function
            For i = LBound(arrBytPass) To UBound(arrBytPass)
                ' the byte array is ended by a zero value byte
                If arrBytPass(i) = 0 Then Exit For
                ' Bytes after the first zero are ignored.
                n = arrBytPass(i)
                strPassword = strPassword & Chr(n)
            Next i
            For i = 1 To Len(strPassword)
                sTemp = Mid$(strPassword, i, 1)
                ' Position 1 drops by 4, position 2 by 8, matching the amount EncryptPassword
                ' added.
                Mid$(strPassword, i, 1) = Chr(Asc(sTemp) - 4 * i)
            Next i

        Catch ex As Exception
            ' Any failure returns the literal text "False" instead of raising.
            strPassword = "False"
        End Try
        DecryptPassword = strPassword
    End Function
    ''' <summary>
    ''' Raises each character code by 4 times its 1-based position and stores the codes as bytes,
    ''' without a trailing zero. An empty password returns Nothing.
    ''' </summary>
    Function EncryptPassword(ByVal strPassword As String) As Byte()
        Dim arrBytPass() As Byte = Nothing
        Dim iCount As Integer
        Dim lChar As Long
        Dim sChar As String
        For iCount = 1 To Len(strPassword)
            sChar = Mid$(strPassword, iCount, 1)
            Mid$(strPassword, iCount, 1) = Chr(Asc(sChar) + 4 * iCount)
        Next
        ' fill the byte array
        For iCount = 1 To Len(strPassword)
            ' The array grows one byte per character, keeping the earlier bytes.
            ReDim Preserve arrBytPass(iCount - 1)
            lChar = Asc(Mid$(strPassword, iCount, 1))
            arrBytPass(iCount - 1) = lChar
        Next
        EncryptPassword = arrBytPass
    End Function
    Function IsValidSession(ByRef objSession As Object, ByRef objResp As Object) As Boolean

        IsValidSession = False
        If Not objSession Is Nothing Then
            If Not objSession("PrideVel") Is Nothing Then
            End If
        End If
    End Function
    ''' <summary>
    ''' Sends the button and tab indices to the NoRights page in its query string.
    ''' </summary>
    Sub DiaplayNoRights(ByRef objResp As Object, ByVal intButIndex As Integer, ByVal intTabIndex As Integer, Optional ByVal strMsg As String = "")
        objResp.Redirect("../Forms/NoRights.aspx?ButIndex=" & intButIndex & "&TabIndex=" & intTabIndex)
    End Sub
    ''' <summary>
    ''' With no page given, it goes to the Product page with ButIndex 0. Redirect below differs only
    ''' in defaulting to ButIndex 2.
    ''' </summary>
    Sub CloseForm(ByRef objResp As Object, Optional ByVal strPage As String = "")
        If Trim(strPage) = "" Then strPage = "../Forms/Product.aspx?ButIndex=0&TabIndex=0"
        objResp.Redirect(strPage)
    End Sub
    Sub Redirect(ByRef objResp As Object, Optional ByVal strPage As String = "")
        If Trim(strPage) = "" Then strPage = "../Forms/Product.aspx?ButIndex=2&TabIndex=0"
        objResp.Redirect(strPage)
    End Sub
    ''' <summary>
    ''' Runs the query with the same filter and sort appending as FillCombo and returns one field of
    ''' the first row. No rows gives DBNull; a failed fetch returns Nothing and leaves colData
    ''' untouched.
    ''' </summary>
    Function GetFieldValue(ByVal strQuery As String, ByVal strField As String, _
        Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "", _
        Optional ByRef colData As Collection = Nothing) As Object
        On Error GoTo err
        Dim vntData As Object = Nothing
        Dim dvView As New DataView
        Dim objSql As New clsDBFunctions
        ' Now, apply the filter and sort (if any) to the query
        If Trim(strFilter) <> "" Then
            If InStr(strQuery, " WHERE ", vbTextCompare) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery & strFilter
        End If
        If Trim(strSort) <> "" Then
            If InStr(strQuery, " ORDER BY ", vbTextCompare) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery & strSort
        End If

        With objSql
            .SQLQuery = strQuery
            ' now get the data
            If Not .GetReadOnlyData(dvView, Nothing) Then
                Exit Function
            Else
                With dvView
                    ' Now, set the actual data
                    If .Count > 0 Then
                        vntData = .Item(0)(strField)
                    Else
                        vntData = DBNull.Value
                    End If
                    ' colData is replaced with a new collection even when there are no rows, in
                    ' which case it stays empty.
                    colData = New Collection
                    If .Count > 0 Then
                        For intIndex As Integer = 0 To .Table.Columns.Count - 1
                            ' Every column of the first row is stored, keyed by caption.
                            ' Collection keys must be unique, so duplicate captions raise an error
                            ' that the handler re-raises.
                            colData.Add(.Item(0)(intIndex), .Table.Columns(intIndex).Caption)
                        Next intIndex
                    End If
                End With
                .CloseDBConnection()

            End If
        End With
Exit_Function:
        objSql = Nothing
        dvView = Nothing
        Return vntData
err:
        objSql = Nothing
        dvView = Nothing
        Err.Raise(Err.Number, "GetFieldValue", Err.Description)
        Resume Exit_Function
    End Function

    ''' <summary>
    ''' Fills the select with months 1 to 12, or years 1980 to 2500 (521 items), with an optional
    ''' blank first item. The item value is always the number.
    ''' </summary>
    Function FillHTMLStaticCombo(ByRef cboCombo As HtmlControls.HtmlSelect, Optional ByVal blIsMonth As Boolean = False, Optional ByVal blInsertBlank As Boolean = False) As Boolean
        On Error GoTo err

        Dim intCount As Integer, intEnd As Integer
        Dim objItem As ListItem
        'Clean-up the combobox items
        cboCombo.Items.Clear()
        If blInsertBlank Then
            objItem = New ListItem
            objItem.Text = ""
            objItem.Value = ""
            cboCombo.Items.Add(objItem)
        End If
        ' Month text comes from MonthName, so it follows the current culture while the value stays
        ' 1 to 12.
        If blIsMonth Then
            intCount = 1
            intEnd = 12
        Else
            intCount = 1980
            intEnd = 2500
        End If
        While intCount <= intEnd
            objItem = New ListItem
            If blIsMonth Then
                objItem.Text = MonthName(intCount)
            Else
                objItem.Text = intCount
            End If
            objItem.Value = intCount
            cboCombo.Items.Add(objItem)
            intCount = intCount + 1

        End While
        FillHTMLStaticCombo = True
Exit_Function:
        objItem = Nothing
        Exit Function
err:

        Err.Raise(Err.Number, "FillHTMLStaticCombo", Err.Description)
        Resume Exit_Function

    End Function
    ''' <summary>
    ''' Escapes text for a JavaScript string literal in either quote style. For example, It's
    ''' becomes It\'s and a line break becomes \n.
    ''' </summary>
    Function ReplaceChars(ByVal strValue As String, Optional ByRef objServer As Object = Nothing, Optional ByVal blTrim As Boolean = True) As String
        If blTrim Then strValue = Trim(strValue)
        If Len(strValue) <> 0 Then
            ' Backslashes are doubled first, so the backslashes added by the later steps are not
            ' doubled again.
            strValue = Replace(strValue, "\", "\\")
            strValue = Replace(strValue, "'", "\'")
            ' CRLF is replaced before LF so that a Windows line break becomes a single \n. A lone
            ' CR is left as is.
            strValue = Replace(strValue, vbCrLf, "\n")
            strValue = Replace(strValue, """", "\""")
            strValue = Replace(strValue, vbLf, "\n")
        End If
        ReplaceChars = strValue
    End Function

    ''' <summary>
    ''' Applies the same escaping as ReplaceChars, but the server argument is required.
    ''' </summary>
    Function ReplaceSpecialChars(ByVal strValue As String, ByRef objServer As Object, Optional ByVal blTrim As Boolean = True) As String
        If blTrim Then strValue = Trim(strValue)
        If Len(strValue) <> 0 Then
            strValue = Replace(strValue, "\", "\\")
            strValue = Replace(strValue, "'", "\'")
            strValue = Replace(strValue, vbCrLf, "\n")
            strValue = Replace(strValue, """", "\""")
            strValue = Replace(strValue, vbLf, "\n")
        End If
        ReplaceSpecialChars = strValue
    End Function
    ''' <summary>
    ''' Hides the last row of a DetailsView once its footer row exists, and returns True in that
    ''' case. With a single row (index 0) nothing is hidden, yet the result is still True.
    ''' </summary>
    Public Shared Function hideDTLVCommandRow(ByRef dtlv As System.Web.UI.WebControls.DetailsView) As Boolean
        Dim blnResult As Boolean = False
        ' Ensure Footer Row exists
        If Not IsNothing(dtlv.FooterRow) Then
            Dim iLastrowIndx As Integer = dtlv.Rows.Count - 1
            If iLastrowIndx > 0 Then
                Dim dtlvRow As System.Web.UI.WebControls.DetailsViewRow = dtlv.Rows(iLastrowIndx)
                dtlvRow.Visible = False
            End If
            blnResult = True
        End If

        Return blnResult
    End Function
End Class
