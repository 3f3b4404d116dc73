' Builds semicolon-separated booth lists that a caller can split for display. An optional part
' description is first turned into its part ID, then passed with the market day and booth filters
' to a stored procedure. All three functions run the same two phases. First, an optional SELECT on
' PARTS swaps the description for its ID, or for an empty string when nothing matches. Then an
' EXEC returns rows whose columns are padded into fixed-width text and joined with ';'. Each
' function closes its local connection in the first Finally, opens it, attaches it to the command
' for the EXEC, and closes it again in the last Finally.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Threading.Thread
Imports System.Web
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Text

Partial Public Class clsQuickBoothRental
    ''' <summary>
    ''' Each method builds, opens and closes its own connection from this connection string, so the
    ''' close in every Finally is what releases it.
    ''' </summary>
    Public Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
    ''' <summary>
    ''' Each function declares a local variable with this same name, which hides this shared
    ''' instance inside it, so the functions here never open or close this one.
    ''' </summary>
    Public Shared connection As New SqlConnection(_connStr)
    Public Shared m_IsExcluded As Boolean = False

    ''' <summary>
    ''' Returns one entry per available booth in the form 'booth: text: price', joined by ';', or
    ''' the text No Spaces Available when the procedure returns no rows.
    ''' </summary>
    Public Shared Function ListAvailableBooths(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim objclsDBFunctions As New clsDBFunctions
        Dim objDs As New DataSet
        Dim objDs1 As New DataSet
        Dim objDA As SqlDataAdapter
        Dim SQLQuery As New SqlCommand
        Dim objDA1 As New SqlDataAdapter
        Dim sqlstr As New System.Text.StringBuilder
        Dim strBooths As String = String.Empty
        Dim strBooth As String = String.Empty
        Dim strSpace As String = String.Empty
        Dim strCharItem As String = String.Empty
        Dim strPrice As String = String.Empty
        Dim intCount, intPartID As Integer
        Dim connection As New SqlConnection(_connStr)

        Try

            'for fetching part ID
            If Not PartName.Equals("") Then
                sqlstr.Clear()
                ' The description must match exactly, and single quotes are doubled so that, for
                ' example, Kid's Tent is sent as 'Kid''s Tent'.
                sqlstr.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = '" & Replace(PartName, "'", "''") & "' ")
                objclsDBFunctions.SQLQuery = sqlstr.ToString
                SQLQuery.CommandText = sqlstr.ToString
                objclsDBFunctions.GetDataSet(objDs1, SQLQuery)
                ' Only the first matching row is used. When no part matches, PartName becomes
                ' empty, so the procedure receives the same third argument as when no part name
                ' was given.
                If objDs1.Tables(0).Rows.Count > 0 Then
                    PartName = objDs1.Tables(0).Rows(0).Item(0).ToString
                Else
                    PartName = String.Empty
                End If
            End If
        Catch ex As Exception
            ' Rethrowing as a new Exception keeps only the message, so callers see neither the
            ' original exception type, such as SqlException, nor its stack trace.
            Throw New Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        ' Open throws InvalidOperationException on a connection that is already open, so the
        ' Finally above must always close the connection before this point, even when no
        ' part name was given.
        connection.Open()
        ' The command object is reused from the part lookup, so only its CommandText and this
        ' connection change for the EXEC.
        SQLQuery.Connection = connection


        Try
            sqlstr.Clear()
            ' All four values go in as quoted string literals with quotes doubled, so the
            ' procedure receives the part ID as text and an empty PartName as ''.
            sqlstr.Append(" EXEC MRA_GetAllAvailableBooths '" + Replace(MarketDay, "'", "''") + "', '" + Replace(BoothNumber, "'", "''") + "' , '" + Replace(PartName, "'", "''") + "' ,'" + Replace(BoothNotIn, "'", "''") + "' ")
            objclsDBFunctions.SQLQuery = sqlstr.ToString
            SQLQuery.CommandText = sqlstr.ToString
            objclsDBFunctions.GetDataSet(objDs, SQLQuery)
            If objDs.Tables(0).Rows.Count > 0 Then
                For intCount = 0 To objDs.Tables(0).Rows.Count - 1
                    ' Column 0 is left-aligned in a 10-character field: A12 becomes A12 followed
                    ' by seven spaces. Space rejects a negative count, so this value must be at
                    ' most 10 characters.
                    strBooth = objDs.Tables(0).Rows(intCount).Item(0).ToString + Space(10 - Len(objDs.Tables(0).Rows(intCount).Item(0).ToString))
                    ' Column 1 is cut to 15 characters and padded back to 15, so this field is
                    ' always exactly 15 wide.
                    strSpace = Left(objDs.Tables(0).Rows(intCount).Item(1).ToString, 15) + Space(15 - Len(Left(objDs.Tables(0).Rows(intCount).Item(1).ToString, 15)))
                    ' The padding is 10 minus the length of the raw value, not of the formatted
                    ' one, so the symbol and decimals widen the field. Raw 25 gets 8 spaces, then
                    ' FormatCurrency adds the current culture's currency symbol and two decimals,
                    ' e.g. $25.00 under en-US. Negative amounts appear in parentheses and
                    ' thousands are grouped.
                    strPrice = Space(10 - Len(objDs.Tables(0).Rows(intCount).Item(2).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(2).ToString, 2, TriState.UseDefault, True, True)

                    ' Every entry ends with ';'. The Left call after the loop drops the last one,
                    ' so a single-row result contains no separator at all.
                    strBooths = strBooths + strBooth + ": " + strSpace + ": " + strPrice + ";"
                Next
                ' Strip off trailing separator
                strBooths = Left(strBooths, Len(strBooths) - 1)
            Else
                ' Callers receive this literal text, not an empty string, when the procedure
                ' returns no rows.
                strBooths = "No Spaces Available"
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objclsDBFunctions = Nothing
            connection.Close()
        End Try
        Return strBooths

    End Function

    ''' <summary>
    ''' Uses the same part lookup as ListAvailableBooths but calls the Multi procedure with a second
    ''' market day and emits seven fields per booth instead of three.
    ''' </summary>
    Public Shared Function ListAvailableBoothsMulti(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String, ByVal MarketDay1 As String) As String
        Dim objclsDBFunctions As New clsDBFunctions
        Dim objDs As New DataSet
        Dim objDs1 As New DataSet
        Dim objDA As SqlDataAdapter
        Dim SQLQuery As New SqlCommand
        Dim objDA1 As New SqlDataAdapter
        Dim sqlstr As New System.Text.StringBuilder
        Dim strBooths As String = String.Empty
        Dim strBooth As String = String.Empty
        Dim strSpace As String = String.Empty
        Dim strCharItem As String = String.Empty
        Dim strPrice, strTotAll, strFirst6, strExtra, strNsf As String
        Dim strAppFee1, strAppFee2, strAppFee As String
        Dim strPrice1 As String = String.Empty
        Dim intCount, intPartID As Integer
        Dim connection As New SqlConnection(_connStr)

        strNsf = String.Empty


        Try

            'for fetching part ID
            If Not PartName.Equals("") Then
                sqlstr.Clear()
                sqlstr.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = '" & Replace(PartName, "'", "''") & "' ")
                objclsDBFunctions.SQLQuery = sqlstr.ToString
                SQLQuery.CommandText = sqlstr.ToString
                objclsDBFunctions.GetDataSet(objDs1, SQLQuery)
                If objDs1.Tables(0).Rows.Count > 0 Then
                    PartName = objDs1.Tables(0).Rows(0).Item(0).ToString
                Else
                    PartName = String.Empty
                End If
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        connection.Open()
        SQLQuery.Connection = connection

        Try
            sqlstr.Clear()
            ' MarketDay1 is sent as the fifth argument, after BoothNotIn, and is quoted the same
            ' way.
            sqlstr.Append(" EXEC MRA_GetAllAvailableBoothsMulti '" + Replace(MarketDay, "'", "''") + "', '" + Replace(BoothNumber, "'", "''") + "' , '" + Replace(PartName, "'", "''") + "' ,'" + Replace(BoothNotIn, "'", "''") + "', '" + Replace(MarketDay1, "'", "''") + "' ")
            objclsDBFunctions.SQLQuery = sqlstr.ToString
            SQLQuery.CommandText = sqlstr.ToString
            objclsDBFunctions.GetDataSet(objDs, SQLQuery)
            If objDs.Tables(0).Rows.Count > 0 Then
                For intCount = 0 To objDs.Tables(0).Rows.Count - 1
                    ' Booth IDs longer than 7 characters get no padding.
                    strBooth = objDs.Tables(0).Rows(intCount).Item(0).ToString + Space(Math.Max(0, 7 - Len(objDs.Tables(0).Rows(intCount).Item(0).ToString)))
                    ' The text is cut to 15 characters but padded only to 10. Any value over 10
                    ' characters gets no padding.
                    strSpace = Left(objDs.Tables(0).Rows(intCount).Item(1).ToString, 15) + Space(Math.Max(0, 10 - Len(Left(objDs.Tables(0).Rows(intCount).Item(1).ToString, 15))))
                    ' Columns 4, 5 and 6 are right-aligned to 10 characters and columns 2 and 3 to
                    ' 15. Each width is measured on the raw value before FormatCurrency adds the
                    ' symbol and decimals. These lines have no Math.Max guard, so each raw value
                    ' must fit its width.
                    strFirst6 = Space(10 - Len(objDs.Tables(0).Rows(intCount).Item(4).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(4).ToString, 2, TriState.UseDefault, True, True)
                    strNsf = Space(10 - Len(objDs.Tables(0).Rows(intCount).Item(5).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(5).ToString, 2, TriState.UseDefault, True, True)
                    strPrice = Space(15 - Len(objDs.Tables(0).Rows(intCount).Item(2).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(2).ToString, 2, TriState.UseDefault, True, True)
                    strPrice1 = Space(15 - Len(objDs.Tables(0).Rows(intCount).Item(3).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(3).ToString, 2, TriState.UseDefault, True, True)
                    strAppFee = Space(10 - Len(objDs.Tables(0).Rows(intCount).Item(6).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(6).ToString, 2, TriState.UseDefault, True, True)

                    ' Fields come out in the order 0, 1, 4, 5, 6, 2, 3, not in column order. The
                    ' first four separators are ': ' and the last two are a bare ':', so a caller
                    ' splitting on ':' has to trim the pieces.
                    strBooths = strBooths + strBooth + ": " + strSpace + ": " + strFirst6 + ": " + strNsf + ": " + strAppFee + ":" + strPrice + ":" + strPrice1 + ";"

                Next
                ' Strip off trailing separator
                strBooths = Left(strBooths, Len(strBooths) - 1)
            Else
                ' Unlike the other two functions, an empty result here is the text False, which
                ' callers must test for before splitting.
                strBooths = "False"
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objclsDBFunctions = Nothing
            connection.Close()
        End Try
        Return strBooths

    End Function

    ''' <summary>
    ''' Uses the same part lookup and field widths as the Multi version, but first reads SysParms to
    ''' choose between two daily procedures. It reports no rows as No Spaces Available.
    ''' </summary>
    Public Shared Function ListAvailableBoothsDaily(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String, ByVal MarketDay1 As String) As String
        Dim objclsDBFunctions As New clsDBFunctions
        Dim objDs As New DataSet
        Dim objDs1 As New DataSet
        Dim objDA As SqlDataAdapter
        Dim SQLQuery As New SqlCommand
        Dim objDA1 As New SqlDataAdapter
        Dim sqlstr As New System.Text.StringBuilder
        Dim strBooths As String = String.Empty
        Dim strBooth As String = String.Empty
        Dim strSpace As String = String.Empty
        Dim strCharItem As String = String.Empty
        Dim strPrice, strTotAll, strFirst6, strExtra, strNsf As String
        Dim strAppFee1, strAppFee2, strAppFee As String
        Dim strPrice1 As String = String.Empty
        Dim intCount, intPartID As Integer
        Dim i_IsLabor As Integer
        Dim connection As New SqlConnection(_connStr)

        strNsf = String.Empty


        Try

            'for fetching part ID
            If Not PartName.Equals("") Then
                sqlstr.Clear()
                sqlstr.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = '" & Replace(PartName, "'", "''") & "' ")
                objclsDBFunctions.SQLQuery = sqlstr.ToString
                SQLQuery.CommandText = sqlstr.ToString
                objclsDBFunctions.GetDataSet(objDs1, SQLQuery)
                If objDs1.Tables(0).Rows.Count > 0 Then
                    PartName = objDs1.Tables(0).Rows(0).Item(0).ToString
                Else
                    PartName = String.Empty
                End If
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            connection.Close()
        End Try

        connection.Open()
        SQLQuery.Connection = connection

        Try

            sqlstr.Clear()
            sqlstr.Append(" select spm_int_MarketID FROM SysParms ")
            objclsDBFunctions.SQLQuery = sqlstr.ToString
            SQLQuery.CommandText = sqlstr.ToString
            ' Only the first SysParms row is read. With no rows, i_IsLabor keeps its default of 0
            ' and the plain daily procedure is chosen.
            objclsDBFunctions.GetDataSet(objDs, SQLQuery)

            If objDs.Tables(0).Rows.Count > 0 Then
                i_IsLabor = objDs.Tables(0).Rows(0).Item(0)
            End If

            sqlstr.Clear()

            ' A value of 1 selects the slabwise procedure. Any other value, including 0 and 3,
            ' selects the plain daily one.
            If i_IsLabor = 1 Then
                ' The slabwise call takes a sixth argument, the number 2, passed unquoted after
                ' MarketDay1.
                sqlstr.Append(" EXEC MRA_GetAllAvailableBoothsDailySlabwise '" + Replace(MarketDay, "'", "''") + "', '" + Replace(BoothNumber, "'", "''") + "' , '" + Replace(PartName, "'", "''") + "' ,'" + Replace(BoothNotIn, "'", "''") + "' ,'" + Replace(MarketDay1, "'", "''") + "' ,2 ")
            Else
                sqlstr.Append(" EXEC MRA_GetAllAvailableBoothsDaily '" + Replace(MarketDay, "'", "''") + "', '" + Replace(BoothNumber, "'", "''") + "' , '" + Replace(PartName, "'", "''") + "' ,'" + Replace(BoothNotIn, "'", "''") + "' ,'" + Replace(MarketDay1, "'", "''") + "' ")
            End If
            objDs.Dispose()

            objclsDBFunctions.SQLQuery = sqlstr.ToString
            SQLQuery.CommandText = sqlstr.ToString
            objclsDBFunctions.GetDataSet(objDs, SQLQuery)
            If objDs.Tables(0).Rows.Count > 0 Then
                For intCount = 0 To objDs.Tables(0).Rows.Count - 1
                    strBooth = objDs.Tables(0).Rows(intCount).Item(0).ToString + Space(Math.Max(0, 7 - Len(objDs.Tables(0).Rows(intCount).Item(0).ToString)))
                    strSpace = Left(objDs.Tables(0).Rows(intCount).Item(1).ToString, 15) + Space(Math.Max(0, 10 - Len(Left(objDs.Tables(0).Rows(intCount).Item(1).ToString, 15))))
                    strFirst6 = Space(10 - Len(objDs.Tables(0).Rows(intCount).Item(4).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(4).ToString, 2, TriState.UseDefault, True, True)
                    strNsf = Space(10 - Len(objDs.Tables(0).Rows(intCount).Item(5).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(5).ToString, 2, TriState.UseDefault, True, True)
                    strPrice = Space(15 - Len(objDs.Tables(0).Rows(intCount).Item(2).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(2).ToString, 2, TriState.UseDefault, True, True)
                    strPrice1 = Space(15 - Len(objDs.Tables(0).Rows(intCount).Item(3).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(3).ToString, 2, TriState.UseDefault, True, True)
                    strAppFee = Space(10 - Len(objDs.Tables(0).Rows(intCount).Item(6).ToString)) + FormatCurrency(objDs.Tables(0).Rows(intCount).Item(6).ToString, 2, TriState.UseDefault, True, True)

                    ' VB converts the string 3 to a number for this comparison. Both branches
                    ' build the same entry: booth, text, the column 5 value in both the third and
                    ' fourth fields, then columns 6, 2 and 3, with the same separators as the
                    ' Multi version.
                    If i_IsLabor = "3" Then
                        strBooths = strBooths + strBooth + ": " + strSpace + ": " + strNsf + ": " + strNsf + ": " + strAppFee + ":" + strPrice + ":" + strPrice1 + ";"
                    Else
                        strBooths = strBooths + strBooth + ": " + strSpace + ": " + strNsf + ": " + strNsf + ": " + strAppFee + ":" + strPrice + ":" + strPrice1 + ";"
                    End If

                Next
                ' Strip off trailing separator
                strBooths = Left(strBooths, Len(strBooths) - 1)
            Else
                ' Callers of the daily listing receive this text rather than the False returned by
                ' the Multi version, so each caller must check for the string its own function
                ' uses.
                strBooths = "No Spaces Available"
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objclsDBFunctions = Nothing
            connection.Close()
        End Try
        Return strBooths

    End Function

End Class
