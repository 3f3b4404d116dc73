Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Collections.Specialized
Imports System.Configuration

Public Class clsPaymentGateway
    ''' <summary>
    ''' Read once, when the class is first used, from the connectionStrings entry named
    ''' "ConnectionString". If that entry is absent, ToString on Nothing throws, and the shared
    ''' initializer fails with it.
    ''' </summary>
    Private Shared _connStr As String = ConfigurationManager.ConnectionStrings("ConnectionString").ToString
    Private Shared connection As SqlConnection = New SqlConnection(_connStr)
    ''' <summary>
    ''' Returns up to 10 walkthrough rows, newest transaction first, flattened into one string. It
    ''' builds exactly the same query and output as LoadMarketWalkThrough. Callers get a message
    ''' string instead of an exception on empty results or on errors, so they must tell data from
    ''' messages by content.
    ''' </summary>
    Public Shared Function LoadOpenEdge() As String
        Dim objDB As New clsDBFunctions
        Dim objcmd As New SqlCommand
        Dim objRs As New DataSet
        Dim TransQuery As String = String.Empty
        Dim StrLoad As String = String.Empty
        Dim i As Integer = 0
        Dim MaxMW_ID, UserName, TransTime, CompleteTime, Status As String
        MaxMW_ID = ""
        UserName = ""
        TransTime = ""
        CompleteTime = ""
        Status = ""

        Try

            ' "order by 3" sorts on the third selected column, the transaction time. Columns are
            ' later read by position 0 to 4, so the select list order must not change.
            TransQuery = "Select top 10 mwt_seq_WalkthroughID as MWId,usr_txt_Name as UserName, mwt_dtm_TransactionDateTime as TransTime,mwc_dtm_CompletedDateTime as CompleteTime, " & _
                         "mwc_txt_WalkthroughStatus as Status from MarketWalkthrough INNER JOIN Users ON mwt_num_UserId=usr_num_UserId order by 3 desc "

            objDB.SQLQuery = TransQuery
            objcmd.CommandText = TransQuery
            objDB.GetDataSet(objRs, objcmd)
            If objRs.Tables(0).Rows.Count > 0 Then

                For i = 0 To objRs.Tables(0).Rows.Count - 1 Step 1
                    ' All values are built from the current row alone, so the variables set before
                    ' Try only matter if the loop never runs.
                    MaxMW_ID = objRs.Tables(0).Rows(i).Item(0).ToString
                    UserName = objRs.Tables(0).Rows(i).Item(1).ToString
                    ' Format with "MM/dd/yyyy" always gives 10 characters for a date, so the
                    ' Left(...,10) below keeps the whole date.
                    TransTime = Format(objRs.Tables(0).Rows(i).Item(2), "MM/dd/yyyy")
                    ' A NULL completion time reads as an empty string through ToString. That value
                    ' is kept as is, so an unfinished walkthrough shows a blank field.
                    If Trim(objRs.Tables(0).Rows(i).Item(3).ToString) <> "" Then
                        CompleteTime = Format(objRs.Tables(0).Rows(i).Item(3), "MM/dd/yyyy")
                    Else
                        CompleteTime = objRs.Tables(0).Rows(i).Item(3).ToString
                    End If
                    Status = objRs.Tables(0).Rows(i).Item(4).ToString
                    ' Each record is "id<> user<> trans<> complete<> status;", with "<> " between
                    ' fields and ";" after each row. A row with ID 42, user u1, no completion and
                    ' status Open gives "42<> u1<> MM/dd/yyyy<> <> Open;". Field values are not
                    ' escaped, so a value holding ";" or "<>" splits differently when parsed.
                    StrLoad &= MaxMW_ID & "<> " & UserName & "<> " & Left(Replace(TransTime, " ", "  "), 10) & "<> " & Left(Replace(CompleteTime, " ", "  "), 10) & "<> " & Status & ";"
                Next
            Else
                StrLoad = "There are no records of WalkThroughs"
            End If
        Catch ex As Exception
            ' The exception text is returned inside the result instead of being rethrown.
            StrLoad = "Error occurred while accessing Market WalkThrough " & vbCrLf & ex.Message
        Finally
            ' Setting objDB to Nothing only drops this reference; nothing is closed or disposed
            ' here.
            objDB = Nothing
        End Try
        LoadOpenEdge = StrLoad
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' literal in the SQL text. For
    ''' example, O'Neil becomes O''Neil. Every text argument of SaveVerifoneUnsaved except the date
    ''' goes through here.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Writes one terminal payment result to VerifoneUnsaved. It returns "1" when the insert runs
    ''' without an exception and "0" otherwise. Everything is passed as strings, so Amount and
    ''' strTotalAmt are stored in whatever form the caller sends.
    ''' </summary>
    Public Shared Function SaveVerifoneUnsaved(ByVal TranID As String, ByVal OrderID As String, ByVal OpenEdgeTransType As String, ByVal CardType As String, _
                                                   ByVal CardNumber As String, ByVal EntryLegend As String, ByVal EntryMethod As String, ByVal approvalCode As String, _
                                                   ByVal ResponseCode As String, ByVal ResponseMessage As String, ByVal ReceiptMessage As String, ByVal PCName As String, _
                                                   ByVal UserName As String, ByVal Amount As String, ByVal Card As String, ByVal ProcessStatus As String, ByVal strAIDName As String, _
                                                   ByVal strTVR As String, ByVal strATC As String, ByVal strTSI As String, ByVal strRESPCD As String, ByVal strTotalAmt As String) As String
        Dim _Result As String
        Dim AppSettings As NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Dim CurrentDate As DateTime
        Dim objRs As New DataSet
        Dim ErrorMsg As String = String.Empty
        Dim objDB As New clsDBFunctions
        Dim objCmd As New SqlCommand
        Dim strSqlString As New StringBuilder

        CurrentDate = DateTime.Now
        Dim MaiillingAddress As String = String.Empty
        Dim TransactionID As Integer = 0

        Try
            ' Only these three status values count as success. Any other value, including an empty
            ' one, becomes "Failed". For example, "DECLINED" is stored as "Failed".
            If ProcessStatus = "APPROVED" Or ProcessStatus = "APPROVED_SIGNATURE_REQUIRED" Or ProcessStatus = "Approval" Then
                ProcessStatus = "Completed"
            Else
                ProcessStatus = "Failed"
                ' A failed payment stores empty strings for the chip-card fields and the approved
                ' total, whatever the caller passed.
                strTVR = ""
                strATC = ""
                strTSI = ""
                strRESPCD = ""
                strTotalAmt = ""
            End If

            Try
                strSqlString.Clear()
                strSqlString.Append(" INSERT INTO VerifoneUnsaved (vfs_dtm_PayDate,vfs_txt_Pcname,vfs_txt_Card,vfs_cur_Amount,vfs_txt_UserID,vfs_txt_ProcessStatus, vfs_txt_TerminalID,vfs_txt_TranID, ")
                strSqlString.Append(" vfs_txt_OrderID, vfs_txt_TransType,vfs_txt_OpenEdgeTranseType,vfs_dtm_TransTime,vfs_txt_CardType,vfs_txt_CardNumber,vfs_txt_EntryLegend,vfs_txt_EntryMethod,vfs_txt_ApprovalCode,vfs_txt_ResponseCode,vfs_txt_ResponseMessage,vfs_txt_ReceiptResponse,vfs_txt_AIDName,vfs_txt_TVR,vfs_txt_ATC,vfs_txt_TSI,vfs_txt_RESPCD,vfs_txt_ApprovedTotal) ")
                ' vfs_dtm_PayDate gets the client's DateTime.Now, turned to text by the current
                ' culture. vfs_dtm_TransTime, set in the next part, uses the server's GetDate(),
                ' so the two times can differ. The terminal ID is always stored as an empty
                ' string.
                strSqlString.Append(" VALUES ('" & CurrentDate & "','" & SqlText(PCName) & "','" & SqlText(Card) & "','" & SqlText(Amount) & "','" & SqlText(UserName) & "','" & SqlText(ProcessStatus) & "','','" & SqlText(TranID) & "', ")
                ' vfs_txt_TransType is always the fixed value 'Payment'. The caller's
                ' OpenEdgeTransType goes into its own column.
                strSqlString.Append("'" & SqlText(OrderID) & "','Payment','" & SqlText(OpenEdgeTransType) & "',GetDate(),'" & SqlText(CardType) & "','" & SqlText(CardNumber) & "','" & SqlText(EntryLegend) & "','" & SqlText(EntryMethod) & "','" & SqlText(approvalCode) & "','" & SqlText(ResponseCode) & "','" & SqlText(ResponseMessage) & "', ")
                strSqlString.Append("'" & SqlText(ReceiptMessage) & "','" & SqlText(strAIDName) & "','" & SqlText(strTVR) & "','" & SqlText(strATC) & "','" & SqlText(strTSI) & "','" & SqlText(strRESPCD) & "','" & SqlText(strTotalAmt) & "')")

                objDB.SQLQuery = strSqlString.ToString
                ' Any failure while running the statement drops into the inner Catch, which logs
                ' it. The "1" below is only reached after the call returns.
                objDB.ExecuteQuery(Nothing)
                _Result = "1"
            Catch ex As Exception
                _Result = "0"
                ' Builds the log file suffix from the upper-cased month abbreviation, so entries
                ' are grouped per month name, for example MRA_MAR. The suffix is added to the
                ' LogFile app setting.
                ErrorMsg = "MobilRental Log\MRA_" & Format(Now, "MMM").ToUpper
                ' The log line carries the order ID, the local time and the terminal response
                ' message, so a failed insert can be matched to its transaction.
                clsGeneral.LogEntry("EDGEEXPRESS:Insertion into VerifoneUnsaved failed. [" & OrderID & ", " & CurrentDate & ", " & ResponseMessage & "] " & ex.Message, AppSettings("LogFile") & ErrorMsg)
            End Try

        Catch ex As Exception
            ' Failures outside the insert block return "0" without writing a log entry.
            _Result = "0"
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Builds the same top-10 walkthrough list as LoadOpenEdge. It returns "id&lt;&gt; user&lt;&gt;
    ''' trans&lt;&gt; complete&lt;&gt; status;" records, a no-records message, or an error message.
    ''' </summary>
    Public Shared Function LoadMarketWalkThrough() As String
        Dim objDB As New clsDBFunctions
        Dim objcmd As New SqlCommand
        Dim objRs As New DataSet
        Dim TransQuery As String = String.Empty
        Dim StrLoad As String = String.Empty
        Dim i As Integer = 0
        Dim MaxMW_ID, UserName, TransTime, CompleteTime, Status As String
        MaxMW_ID = ""
        UserName = ""
        TransTime = ""
        CompleteTime = ""
        Status = ""

        Try

            TransQuery = "Select top 10 mwt_seq_WalkthroughID as MWId,usr_txt_Name as UserName, mwt_dtm_TransactionDateTime as TransTime,mwc_dtm_CompletedDateTime as CompleteTime, " & _
                         "mwc_txt_WalkthroughStatus as Status from MarketWalkthrough INNER JOIN Users ON mwt_num_UserId=usr_num_UserId order by 3 desc "

            objDB.SQLQuery = TransQuery
            objcmd.CommandText = TransQuery
            objDB.GetDataSet(objRs, objcmd)
            If objRs.Tables(0).Rows.Count > 0 Then

                For i = 0 To objRs.Tables(0).Rows.Count - 1 Step 1
                    MaxMW_ID = objRs.Tables(0).Rows(i).Item(0).ToString
                    UserName = objRs.Tables(0).Rows(i).Item(1).ToString
                    TransTime = Format(objRs.Tables(0).Rows(i).Item(2), "MM/dd/yyyy")
                    ' DBNull.ToString gives an empty string, so an incomplete walkthrough keeps a
                    ' blank completion field instead of being formatted.
                    If Trim(objRs.Tables(0).Rows(i).Item(3).ToString) <> "" Then
                        CompleteTime = Format(objRs.Tables(0).Rows(i).Item(3), "MM/dd/yyyy")
                    Else
                        CompleteTime = objRs.Tables(0).Rows(i).Item(3).ToString
                    End If
                    Status = objRs.Tables(0).Rows(i).Item(4).ToString
                    ' The record layout and delimiters must match what LoadOpenEdge produces,
                    ' because both feed the same string format.
                    StrLoad &= MaxMW_ID & "<> " & UserName & "<> " & Left(Replace(TransTime, " ", "  "), 10) & "<> " & Left(Replace(CompleteTime, " ", "  "), 10) & "<> " & Status & ";"
                Next
            Else
                StrLoad = "There are no records of WalkThroughs"
            End If
        Catch ex As Exception
            StrLoad = "Error occurred while accessing Market WalkThrough " & vbCrLf & ex.Message
        Finally
            objDB = Nothing
        End Try
        LoadMarketWalkThrough = StrLoad
    End Function
    ''' <summary>
    ''' Returns the highest walkthrough ID plus one, so a new walkthrough can take that number. For
    ''' example, if the maximum is 57, it returns 58.
    ''' </summary>
    Private Shared Function GetMaxWalkthroughID() As Long
        Dim objDB As New clsDBFunctions
        Dim strSqlString As New StringBuilder
        Dim objcmd As New SqlCommand
        Dim objRs As New DataSet
        Dim nextWalkthroughj As Long
        Dim tempNumber As Long
        tempNumber = 0
        strSqlString.Clear()
        strSqlString.Append("Select Max(mwt_seq_WalkthroughID) as MaxMW_ID from MarketWalkthrough")
        objDB.SQLQuery = strSqlString.ToString
        objcmd.CommandText = strSqlString.ToString
        objDB.GetDataSet(objRs, objcmd) ' pass the command object to the getdataset function 

        ' MAX over an empty table still returns one row holding NULL. This check leaves tempNumber
        ' at 0, so the first ID handed out is 1.
        If Not objRs.Tables(0).Rows(0).IsNull(0) Then
            tempNumber = Convert.ToInt64(objRs.Tables(0).Rows(0).Item(0))
        End If

        ' The DataSet is disposed once the value is read, because only the single number is
        ' needed.
        objRs.Dispose()
        nextWalkthroughj = tempNumber + 1

        Return nextWalkthroughj

    End Function
End Class
