Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

''' <summary>
''' Wraps one SqlConnection, held in m_cnMP2, which each query method opens through OpenDBConnection
''' and closes through CloseDBConnection. The class also holds an optional transaction and paging
''' state: Pagesize and CurrentPage are inputs that the paging methods read, and they overwrite
''' PageCount, CurPagesize, TotalRecordsCount, CurrentPage and the Is* flags as outputs. Most query
''' methods take their SQL from SQLQuery rather than from a parameter, so callers set SQLQuery
''' before calling them.
''' </summary>
Public Class clsDBFunctions
    ''' <summary>
    ''' This connection is shared by every method of the instance. It is set to Nothing after each
    ''' CloseDBConnection and after a failed open, so methods must go through OpenDBConnection
    ''' rather than use the field directly.
    ''' </summary>
    Private m_cnMP2 As SqlConnection
    ''' <summary>
    ''' Created by BeginTransactions on the current connection and used only by CommitTransactions
    ''' and RollBackTrans.
    ''' </summary>
    Private SqlTrans As SqlTransaction
    ''' <summary>
    ''' m_IsTransactionStarted guards every use of SqlTrans. The other four flags hold the
    ''' navigation results that the paging methods compute after each call.
    ''' </summary>
    Private m_IsTransactionStarted, m_blFirst, m_blLast, m_blNext, m_blPrev As Boolean
    Private m_intConnectionTimeout As Integer
    Private m_strConnectionString, m_strSQLQuery As String
    ''' <summary>
    ''' Per paging call, m_lngPagesize and m_lngCurrentPage act as inputs, defaulted when zero.
    ''' m_lngTotalRec, m_lngPageCount, m_lngCurPagesize and a possibly adjusted m_lngCurrentPage are
    ''' written back as outputs.
    ''' </summary>
    Private m_lngPageCount, m_lngTotalRec, m_lngPagesize, m_lngCurrentPage, m_lngCurPagesize As Long

    ' start a connection object
    Public Sub New()
        m_IsTransactionStarted = False
        ' Reads the configuration entry named "ConnectionString". If that entry is absent, the
        ' indexer returns Nothing and ToString throws while the object is being constructed.
        ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    End Sub

    Public Sub New(ByVal strDB As String)
        m_IsTransactionStarted = False
        ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("ConnectionString").ToString()
    End Sub

    ' open a connection
    Public Function OpenDBConnection() As Boolean

        Try
            ' Reuses the connection when it is already open, so the repeated calls the paging
            ' methods make within one operation do not reconnect. Any other state, or no object at
            ' all, leads to a new connection.
            If Not m_cnMP2 Is Nothing Then
                If m_cnMP2.State <> ConnectionState.Open Then
                    ' A new object is built instead of reopening the old one, because
                    ' CloseDBConnection disposes the connections it closes and a reader opened
                    ' with CloseConnection leaves its connection closed.
                    m_cnMP2 = New SqlConnection
                    With m_cnMP2
                        .ConnectionString = ConnectionString
                        .Open()
                    End With
                End If
            Else
                m_cnMP2 = New SqlConnection
                With m_cnMP2
                    .ConnectionString = ConnectionString
                    .Open()
                End With
            End If
            ' Failures never come back as False. They are rethrown below, so callers only ever see
            ' True or an exception.
            OpenDBConnection = True
        Catch ex As Exception
            ' Clearing the field makes the next call build a fresh connection instead of
            ' inspecting one that failed to open.
            m_cnMP2 = Nothing
            ' Only the message is carried into the new exception. The original exception type,
            ' such as SqlException, and its stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function


    Public Function BeginTransactions() As Boolean
        If OpenDBConnection() Then
            Try
                ' An error from BeginTransaction is caught here and reported only through the
                ' False return value, with the flag left False.
                SqlTrans = m_cnMP2.BeginTransaction()
                m_IsTransactionStarted = True
            Catch ex As Exception
                m_IsTransactionStarted = False
            End Try
        Else
            m_IsTransactionStarted = False
        End If

        BeginTransactions = m_IsTransactionStarted
    End Function

    Public Sub CommitTransactions()
        ' And (not AndAlso) evaluates both operands, so OpenDBConnection runs even when no
        ' transaction is started. The commit itself happens only when the flag is set.
        If (OpenDBConnection() And m_IsTransactionStarted) Then
            Try
                SqlTrans.Commit()
                m_IsTransactionStarted = False
            Catch ex As Exception
                ' After a failed commit the flag stays True, so the caller can still call
                ' RollBackTrans. Throw without an argument rethrows the original exception with
                ' its stack intact.
                m_IsTransactionStarted = True
                Throw
            End Try

        End If
    End Sub
    Public Sub RollBackTrans()
        ' Mirrors CommitTransactions. The rollback runs only when the flag is set, and a rollback
        ' failure keeps the flag True before rethrowing.
        If (OpenDBConnection() And m_IsTransactionStarted) Then
            Try
                SqlTrans.Rollback()
                m_IsTransactionStarted = False
            Catch ex As Exception
                m_IsTransactionStarted = True
                Throw
            End Try

        End If
    End Sub

    Public Property ConnectionString() As String
        Get
            ConnectionString = m_strConnectionString
        End Get
        Set(ByVal Value As String)
            m_strConnectionString = Value
        End Set
    End Property

    Public Property ConnectionTimeout() As Integer
        Get
            ConnectionTimeout = m_intConnectionTimeout
        End Get
        Set(ByVal Value As Integer)
            m_intConnectionTimeout = Value
        End Set
    End Property

    Public Property SQLQuery() As String
        Get
            SQLQuery = m_strSQLQuery
        End Get
        Set(ByVal Value As String)
            m_strSQLQuery = Value
        End Set
    End Property

    ' Gets read only data after executing a passed sql statement
    ' Returns a dataview of data 
    Public Function GetReadOnlyData(ByRef dvData As DataView, Optional ByVal cmdRead As SqlCommand = Nothing) As Boolean
        Dim daRead As SqlDataAdapter
        Dim dsRead As DataSet
        Try
            ' Fills a new DataSet from SQLQuery and hands back the first table's DefaultView. A
            ' caller may pass a prepared SqlCommand, for example one with parameters already
            ' added, but its CommandText and Connection are overwritten here.
            If OpenDBConnection() Then
                If cmdRead Is Nothing Then
                    cmdRead = New SqlCommand()
                End If
                With cmdRead
                    .CommandText = SQLQuery
                    .Connection = m_cnMP2
                End With

                daRead = New SqlDataAdapter()
                dsRead = New DataSet()
                daRead.SelectCommand = cmdRead
                ' The connection is already open at this point, so Fill leaves it open, and the
                ' Finally block is what closes it.
                daRead.Fill(dsRead)
                ' A statement that produces no result set leaves Tables empty, so this line throws
                ' and the Catch rethrows. A query matching no rows still gives an empty table
                ' whose view has Count 0.
                dvData = dsRead.Tables(0).DefaultView
                GetReadOnlyData = True
            Else
                GetReadOnlyData = False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The connection closes on every path, success included, so the DataView is
            ' disconnected data and each call opens its own connection.
            CloseDBConnection()
            ' cmdRead is ByVal, so clearing it does not touch the caller's command object.
            cmdRead = Nothing
            daRead = Nothing
            dsRead = Nothing
        End Try
    End Function
    ' Gets the data after executing a passed sql statement
    ' Returns the actual dataset with the data 
    Public Function GetDataSet(ByRef dsData As DataSet, Optional ByVal cmdQuery As SqlCommand = Nothing) As Boolean
        Dim daUpdate As SqlDataAdapter
        ' On Error sends any runtime error to lblError. That path closes the connection, sets the
        ' caller's dsData to Nothing and re-raises the error with the source set to "GetDataSet".
        On Error GoTo lblError
        If Not OpenDBConnection() Then GoTo ExitHere
        If cmdQuery Is Nothing Then
            cmdQuery = New SqlCommand()
        End If
        daUpdate = New SqlDataAdapter()

        cmdQuery.CommandText = SQLQuery
        cmdQuery.Connection = m_cnMP2
        ' A CommandTimeout of 0 removes the time limit for this query only. GetReadOnlyData keeps
        ' the SqlCommand default of 30 seconds.
        cmdQuery.CommandTimeout = 0
        ' dataset for update
        dsData = New DataSet()

        With daUpdate
            .SelectCommand = cmdQuery
            .Fill(dsData)
        End With
        GetDataSet = True
ExitHere:
        CloseDBConnection()
        cmdQuery = Nothing
        daUpdate = Nothing
        GetDataSet = True
        Exit Function
lblError:
        CloseDBConnection()
        cmdQuery = Nothing
        daUpdate = Nothing
        dsData = Nothing
        Err.Raise(Err.Number, "GetDataSet", Err.Description)
        Resume
        Exit Function
    End Function

    ' Execute the query, return T/F 
    Public Function ExecuteQuery(Optional ByRef cmdQuery As SqlCommand = Nothing) As Boolean

        On Error GoTo lblError
        If Not OpenDBConnection() Then GoTo ExitHere


        ' cmdQuery is ByRef, so a caller passing its own command, for example with output
        ' parameters, gets the same object back after execution. A command created here is also
        ' handed back through that parameter.
        If cmdQuery Is Nothing Then
            cmdQuery = New SqlCommand()
        End If

        With cmdQuery
            .CommandText = SQLQuery
            .Connection = m_cnMP2

            ' execute the insert
            .ExecuteNonQuery()
        End With
        ExecuteQuery = True
ExitHere:
        CloseDBConnection()
        Return True
lblError:
        CloseDBConnection()
        ' On the error path the caller's command variable is set to Nothing through the ByRef
        ' parameter before the error is re-raised.
        cmdQuery = Nothing
        Err.Raise(Err.Number, "ExecuteQuery", Err.Description)
        Resume
    End Function

    ' Pages all the data using the converted stored procs
    ''' <summary>
    ''' Paging function using SPRs. Method populates all of the class level variables.
    ''' </summary>
    ''' <param name="drData">Reference to sqlDataReader.</param>
    ''' <param name="strTableName">Table or view to query.</param>
    ''' <param name="strFields">Fields delimited by comma that will be returned in the dataset.</param>
    ''' <param name="strFilter">Optional WHERE clause criteria. Do not include the WHERE in the string.</param>
    ''' <param name="strSort">Optional sort criteria for inner SELECT statement. This will be the default sort order</param>
    ''' <param name="strSortAlias">Main sort request. This is for any sorting overriding the default.</param>
    ''' <param name="blWasError">Sets to true if error encountered.</param>
    Public Function SetLimitedReader(ByRef drData As SqlDataReader, ByVal strTableName As String, Optional ByVal strFields As String = "*", Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "", Optional ByVal strSortAlias As String = "", Optional ByRef blWasError As Boolean = False, Optional ByRef strErrMsg As String = "") As Boolean
        Dim sqlCmd As SqlCommand
        Dim lngRemainder As Integer
        Dim blDesc As Boolean
        Dim nCommaPosition As Integer
        Dim arrSortAlias As Object
        Dim i As Integer
        Dim objUtilities As clsUtility
        Dim strSort2 As String = Nothing
        Dim strSortMain As String = Nothing

        ' Any runtime error jumps to lblError. That path closes the reader, resets the navigation
        ' state, sets blWasError and re-raises the error with strErrMsg prepended.
        On Error GoTo lblError
        blWasError = False
        strErrMsg = "DBFunctions.SetLimitedReader() failed."
        If Not OpenDBConnection Then
            GoTo ExitHere
        End If

        ' An empty sort becomes the literal 1, giving ORDER BY 1 (the first selected column). This
        ' way the paging procedures always receive an ORDER BY clause.
        If Len(Trim(strSort)) = 0 Then
            'set sorting to be non-relevant value
            strSort = "1"
            strSortAlias = "1"
        End If
        sqlCmd = New SqlCommand
        With sqlCmd
            ' set defaults
            If Pagesize = 0 Then Pagesize = 10
            If CurrentPage <= 0 Then CurrentPage = 1

            If Len(strSort) > 0 Then
                strSort2 = strSort
            Else
                strSort2 = ""
            End If
            If Len(Trim(strSortAlias)) = 0 Then strSortAlias = strSort2
            ' strSortMain is strSortAlias with every direction reversed: " DESC" becomes " ASC", "
            ' ASC" becomes " DESC", and a term with no direction gets " DESC" appended. For
            ' example, "Name, Date DESC" splits into "Name" and " Date DESC" and becomes " ORDER
            ' BY Name DESC, Date ASC".
            nCommaPosition = InStr(1, strSortAlias, ",")
            If nCommaPosition > 0 Then
                arrSortAlias = Split(strSortAlias, ",")
                For i = 0 To UBound(arrSortAlias)
                    If InStr(1, arrSortAlias(i), " DESC") > 0 Then
                        arrSortAlias(i) = Replace(arrSortAlias(i), " DESC", " ASC")
                        blDesc = True
                    ElseIf InStr(1, arrSortAlias(i), " ASC") > 0 Then
                        arrSortAlias(i) = Replace(arrSortAlias(i), " ASC", " DESC")
                        blDesc = True
                    ElseIf Len(Trim(arrSortAlias(i))) > 0 Then
                        arrSortAlias(i) = arrSortAlias(i) & " DESC"
                        blDesc = True
                    Else
                        blDesc = False
                    End If
                Next
                strSortMain = " ORDER BY " & Join(arrSortAlias, ",")
            Else
                If InStr(1, strSortAlias, " DESC") > 0 Then
                    strSortMain = " ORDER BY " & Replace(strSortAlias, " DESC", " ASC")
                    blDesc = True
                ElseIf InStr(1, strSortAlias, " ASC") > 0 Then
                    strSortMain = " ORDER BY " & Replace(strSortAlias, " ASC", " DESC")
                    blDesc = True
                ElseIf Len(Trim(strSortAlias)) > 0 Then
                    strSortMain = " ORDER BY " & strSortAlias & " DESC"
                    blDesc = True
                Else
                    blDesc = False
                End If
            End If

            ' The ORDER BY prefix is added only after the reversal above has used the bare text.
            ' For a sort of "Name", the three values sent are " ORDER BY Name" (sub), " ORDER BY
            ' Name DESC" (main1) and " ORDER BY Name" (main2).
            If Len(Trim(strSort2)) > 0 Then strSort2 = " ORDER BY " & strSort2
            If Len(Trim(strSortAlias)) > 0 Then strSortAlias = " ORDER BY " & strSortAlias

            .Connection = m_cnMP2
            ' The first round trip returns a row whose TOT column holds the total row count. The
            ' filter goes to the procedure as raw SQL text prefixed with " WHERE ", so it must be
            ' valid WHERE syntax.
            .CommandText = "spr_LookupCount"
            .CommandType = CommandType.StoredProcedure
            objUtilities = New clsUtility
            ' AddParameterToCommand signals failure by returning False. That leaves through
            ' ExitHere with a False result and no error raised, and blWasError stays False.
            If Not objUtilities.AddParameterToCommand(sqlCmd, "@IN_TABLE", strTableName, DbType.String, ParameterDirection.Input) Then GoTo ExitHere
            If Not objUtilities.AddParameterToCommand(sqlCmd, "@IN_CRITERIA", IIf(Len(strFilter) > 0, " WHERE " & strFilter, ""), DbType.String, ParameterDirection.Input) Then GoTo ExitHere

            ' drData is ByRef. A reader the caller still holds is closed first, because the count
            ' reader below needs the connection.
            If Not drData Is Nothing Then
                If Not drData.IsClosed Then
                    drData.Close()
                End If
                drData = Nothing
            End If
            ' CommandBehavior.CloseConnection ties the connection to the reader, so closing this
            ' reader also closes m_cnMP2.
            drData = .ExecuteReader(CommandBehavior.CloseConnection)
            If Not drData.Read Then
                GoTo ExitHere
            End If
            m_lngTotalRec = drData.Item("TOT")
            .Parameters.Clear()

            ' Example: 23 rows at Pagesize 10 give remainder 3 and PageCount 2 + 1 = 3. Asking for
            ' page 3 or higher sets CurrentPage to 3 and CurPagesize to 3, while page 2 gets 10.
            ' With 20 rows, PageCount is 2 and the last page holds 10. With 0 rows, CurrentPage
            ' becomes 0.
            lngRemainder = m_lngTotalRec Mod Pagesize
            PageCount = (Int(m_lngTotalRec / Pagesize) + IIf(lngRemainder > 0, 1, 0))
            If PageCount <= CurrentPage Then
                CurPagesize = IIf(lngRemainder > 0, lngRemainder, Pagesize)
                CurrentPage = PageCount
            Else
                CurPagesize = Pagesize
            End If

            ' The same command object is reused for the page query. Its parameters were cleared
            ' after the count read, so only the set below is sent.
            .CommandText = "spr_Lookup"
            .CommandType = CommandType.StoredProcedure
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_TABLE", strTableName, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_FIELDS", strFields, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_ORDERBYSUB", strSort2, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_ORDERBYMAIN1", strSortMain, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_ORDERBYMAIN2", strSortAlias, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_PAGESIZE", CurPagesize, DbType.Int32, ParameterDirection.Input)
            ' @IN_MAXSIZE is the number of rows up to the end of the requested page; for example,
            ' Pagesize 10 on page 3 gives 30. @IN_PAGESIZE is that page's own size, either
            ' Pagesize or the remainder on a partial last page.
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_MAXSIZE", Pagesize * CurrentPage, DbType.Int64, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_CRITERIA", IIf(Len(strFilter) > 0, " WHERE " & strFilter, ""), DbType.String, ParameterDirection.Input)
            ' Closing the count reader also closes the connection through CloseConnection. So the
            ' OpenDBConnection call below builds a new connection, and the command must be pointed
            ' at it again.
            If Not drData Is Nothing Then
                If Not drData.IsClosed Then
                    drData.Close()
                End If
                drData = Nothing
            End If
            OpenDBConnection()
            .Connection = m_cnMP2
            ' The page reader is returned to the caller still open. Its connection closes only
            ' when the caller closes the reader, so the caller owns that cleanup.
            drData = .ExecuteReader(CommandBehavior.CloseConnection)
            .Parameters.Clear()
        End With
        sqlCmd = Nothing

        ' IsFirst and IsPrevious are True from page 2 on. IsNext is True while CurrentPage is
        ' below PageCount.
        IsFirst = CurrentPage > 1
        IsNext = CurrentPage < PageCount
        IsLast = CurrentPage < PageCount
        IsPrevious = CurrentPage > 1
        ' An empty strErrMsg marks success for callers that inspect the ByRef message rather than
        ' the return value.
        strErrMsg = ""
        SetLimitedReader = True
        Exit Function
ExitHere:
        CloseDBConnection()
        sqlCmd = Nothing
        SetLimitedReader = False
        Exit Function
lblError:
        If Not drData Is Nothing Then
            If Not drData.IsClosed Then
                drData.Close()
            End If
        End If
        drData = Nothing
        CloseDBConnection()
        sqlCmd = Nothing
        PageCount = 0
        CurrentPage = 0
        IsFirst = False
        IsNext = False
        IsLast = False
        IsPrevious = False
        blWasError = True
        Err.Raise(Err.Number, "clsDBFunctions", strErrMsg & vbCrLf & Err.Description)
        Resume
        Exit Function
    End Function

    ' Executes the strSql and returns a object.
    ' Eg. for getting the records count for a strSql.
    ' Should be used for Non-paging purposes.
    Public Function getExecuteScalar(ByVal strSql As String) As Object
        Dim cmdToExec As SqlCommand
        Dim objResult As Object
        objResult = Nothing
        On Error GoTo lblError
        If Not OpenDBConnection() Then
            GoTo ExitHere
        End If

        cmdToExec = New SqlCommand
        With cmdToExec
            .Connection = m_cnMP2
            .CommandText = strSql
            .CommandType = CommandType.Text
        End With

        ' ExecuteScalar returns the first column of the first row. With no rows it returns
        ' Nothing, and a SQL NULL comes back as DBNull.Value, so callers should test for both.
        getExecuteScalar = cmdToExec.ExecuteScalar()
        CloseDBConnection()
        cmdToExec = Nothing
        Exit Function
ExitHere:
        ' When the connection cannot be opened, the function ends without assigning a result, so
        ' the caller receives Nothing.
        CloseDBConnection()
        cmdToExec = Nothing
        Exit Function
lblError:
        CloseDBConnection()
        cmdToExec = Nothing
        Err.Raise(Err.Number, "clsDBFunctions", Err.Description)
        Resume
        Exit Function
    End Function

    ''' <summary>
    ''' Input to the paging methods. A value of 0 is replaced by 10 when paging starts, and
    ''' GetPagedDataset also replaces negative values.
    ''' </summary>
    Public Property Pagesize() As Long
        Get
            Pagesize = m_lngPagesize
        End Get
        Set(ByVal Value As Long)
            m_lngPagesize = Value
        End Set

    End Property

    ''' <summary>
    ''' Set by the paging methods to the total row count divided by Pagesize and rounded up. It is
    ''' reset to 0 on an empty page or an error.
    ''' </summary>
    Public Property PageCount() As Long
        Get
            PageCount = m_lngPageCount
        End Get
        Set(ByVal Value As Long)
            m_lngPageCount = Value
        End Set

    End Property
    ''' <summary>
    ''' The row count of the current page: Pagesize, or the remainder of TotalRecordsCount when the
    ''' current page is a partial last page.
    ''' </summary>
    Public Property CurPagesize() As Long
        Get
            CurPagesize = m_lngCurPagesize
        End Get
        Set(ByVal Value As Long)
            m_lngCurPagesize = Value
        End Set

    End Property

    ''' <summary>
    ''' A one-based page number on input. The paging methods may change it: clamped to the last
    ''' page, reset to 1 by GetPagedDataset, or set to 0 when nothing came back.
    ''' </summary>
    Public Property CurrentPage() As Long
        Get
            CurrentPage = m_lngCurrentPage
        End Get
        Set(ByVal Value As Long)
            m_lngCurrentPage = Value
        End Set

    End Property

    Public Property TotalRecordsCount() As Long
        Get
            TotalRecordsCount = m_lngTotalRec
        End Get
        Set(ByVal Value As Long)
            m_lngTotalRec = Value
        End Set

    End Property

    Public Property IsFirst() As Boolean
        Get
            IsFirst = m_blFirst
        End Get
        Set(ByVal Value As Boolean)
            m_blFirst = Value
        End Set

    End Property

    Public Property IsLast() As Boolean
        Get
            IsLast = m_blLast
        End Get
        Set(ByVal Value As Boolean)
            m_blLast = Value
        End Set

    End Property

    Public Property IsNext() As Boolean
        Get
            IsNext = m_blNext
        End Get
        Set(ByVal Value As Boolean)
            m_blNext = Value
        End Set

    End Property

    Public Property IsPrevious() As Boolean
        Get
            IsPrevious = m_blPrev
        End Get
        Set(ByVal Value As Boolean)
            m_blPrev = Value
        End Set

    End Property
    ''' <summary>
    ''' Resets the page counters and navigation flags to the same state the error paths leave.
    ''' Pagesize, CurPagesize and TotalRecordsCount are not touched.
    ''' </summary>
    Public Sub SetAllFalse()
        PageCount = 0
        CurrentPage = 0
        IsFirst = False
        IsNext = False
        IsLast = False
        IsPrevious = False
    End Sub

    ''' <summary>
    ''' Uses the same count-then-page procedure sequence and sort reversal as SetLimitedReader, but
    ''' fills DataSets through one reused SqlDataAdapter. It can also switch to the distinct
    ''' procedure variants. dsData ends up holding only the page rows.
    ''' </summary>
    Public Function SetLimitedDataset(ByRef dsData As DataSet, ByVal strTableName As String, Optional ByVal strFields As String = "*", Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "", Optional ByVal strSortAlias As String = "", Optional ByRef blWasError As Boolean = False, Optional ByRef strErrMsg As String = "", Optional ByVal blDistinct As Boolean = False, Optional ByVal strDistField As String = "") As Boolean
        Dim daData As SqlDataAdapter
        Dim sqlCmd As SqlCommand
        Dim lngRemainder As Integer
        Dim blDesc As Boolean
        Dim nCommaPosition As Integer
        Dim arrSortAlias As Object
        Dim i As Integer
        Dim nPageCount As Integer = 0
        Dim objUtilities As clsUtility
        Dim strSort2 As String = Nothing
        Dim strSortMain As String = Nothing
        Dim nparamnum As Integer = 0

        On Error GoTo lblError
        blWasError = False
        strErrMsg = "clsDBFunctions.SetLimitedDataset() failed."
        If Not OpenDBConnection Then
            GoTo ExitHere
        End If

        If Len(Trim(strSort)) = 0 Then
            'set sorting to be non-relevant value
            strSort = "1"
            strSortAlias = "1"
        End If


        sqlCmd = New SqlCommand
        With sqlCmd
            ' set defaults
            If Pagesize = 0 Then Pagesize = 10
            If CurrentPage <= 0 Then CurrentPage = 1
            If Len(strSort) > 0 Then
                strSort2 = strSort
            Else
                strSort2 = ""
            End If

            If Len(Trim(strSortAlias)) = 0 Then strSortAlias = strSort2

            'strSort is empty alias may be required in same manner
            nCommaPosition = InStr(1, strSortAlias, ",")
            If nCommaPosition > 0 Then
                arrSortAlias = Split(strSortAlias, ",")
                For i = 0 To UBound(arrSortAlias)
                    If InStr(1, arrSortAlias(i), " DESC") > 0 Then
                        arrSortAlias(i) = Replace(arrSortAlias(i), " DESC", " ASC")
                        blDesc = True
                    ElseIf InStr(1, arrSortAlias(i), " ASC") > 0 Then
                        arrSortAlias(i) = Replace(arrSortAlias(i), " ASC", " DESC")
                        blDesc = True
                    ElseIf Len(Trim(arrSortAlias(i))) > 0 Then
                        arrSortAlias(i) = arrSortAlias(i) & " DESC"
                        blDesc = True
                    Else
                        blDesc = False
                    End If
                Next
                strSortMain = " ORDER BY " & Join(arrSortAlias, ",")
            Else
                If InStr(1, strSortAlias, " DESC") > 0 Then
                    strSortMain = " ORDER BY " & Replace(strSortAlias, " DESC", " ASC")
                    blDesc = True
                ElseIf InStr(1, strSortAlias, " ASC") > 0 Then
                    strSortMain = " ORDER BY " & Replace(strSortAlias, " ASC", " DESC")
                    blDesc = True
                ElseIf Len(Trim(strSortAlias)) > 0 Then
                    strSortMain = " ORDER BY " & strSortAlias & " DESC"
                    blDesc = True
                Else
                    blDesc = False
                End If
            End If

            If Len(Trim(strSort2)) > 0 Then strSort2 = " ORDER BY " & strSort2
            If Len(Trim(strSortAlias)) > 0 Then strSortAlias = " ORDER BY " & strSortAlias

            .Connection = m_cnMP2
            'Get a count of all records
            If blDistinct And Len(Trim(strDistField)) > 0 Then
                .CommandText = "spr_Distinct_LookupCount"
            Else
                .CommandText = "spr_LookupCount"
            End If
            .CommandType = CommandType.StoredProcedure
            objUtilities = New clsUtility
            If blDistinct And Len(Trim(strDistField)) > 0 Then
                If Not objUtilities.AddParameterToCommand(sqlCmd, "@IN_FIELD", strDistField, DbType.String, ParameterDirection.Input) Then GoTo ExitHere
            End If

            If Not objUtilities.AddParameterToCommand(sqlCmd, "@IN_TABLE", strTableName, DbType.String, ParameterDirection.Input) Then GoTo ExitHere
            If Not objUtilities.AddParameterToCommand(sqlCmd, "@IN_CRITERIA", IIf(Len(strFilter) > 0, " WHERE " & strFilter, ""), DbType.String, ParameterDirection.Input) Then GoTo ExitHere
            daData = New SqlDataAdapter
            daData.SelectCommand = sqlCmd
            dsData = New DataSet
            ' Fill puts the count in Tables(0). An empty result jumps to ExitHere while strErrMsg
            ' still holds the failure text, so the method returns False there.
            daData.Fill(dsData) ' get count
            If dsData.Tables(0).Rows.Count = 0 Then
                GoTo ExitHere
            End If
            m_lngTotalRec = dsData.Tables(0).Rows(0).Item("TOT")
            ' The count DataSet is dropped, so the DataSet handed back holds only the page query's
            ' result.
            dsData = Nothing
            .Parameters.Clear()
            'Calculate number of pages
            lngRemainder = m_lngTotalRec Mod Pagesize
            ' Uses the same page arithmetic as SetLimitedReader. For example, 45 rows at Pagesize
            ' 20 give PageCount 3, and the last page has CurPagesize 5.
            PageCount = Int(m_lngTotalRec / Pagesize) + IIf(lngRemainder > 0, 1, 0)
            If PageCount <= CurrentPage Then
                CurPagesize = IIf(lngRemainder > 0, lngRemainder, Pagesize)
                CurrentPage = PageCount
            Else
                CurPagesize = Pagesize
            End If


            If blDistinct And Len(Trim(strDistField)) > 0 Then
                ' The page query follows the same distinct choice as the count query, so the count
                ' and the rows come from matching procedures.
                .CommandText = "spr_Distinct_Lookup"
            Else
                .CommandText = "spr_Lookup"
            End If
            .CommandType = CommandType.StoredProcedure
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_TABLE", strTableName, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_FIELDS", strFields, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_ORDERBYSUB", strSort2, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_ORDERBYMAIN1", strSortMain, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_ORDERBYMAIN2", strSortAlias, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_PAGESIZE", CurPagesize, DbType.Int32, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_MAXSIZE", Pagesize * CurrentPage, DbType.Int64, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_CRITERIA", IIf(Len(strFilter) > 0, " WHERE " & strFilter, ""), DbType.String, ParameterDirection.Input)
            ' The adapter keeps the same command object. Its parameters were cleared after the
            ' count, so the page procedure receives only the parameters added just above.
            daData.SelectCommand = sqlCmd
            dsData = New DataSet
            daData.Fill(dsData)
            .Parameters.Clear()

        End With

        sqlCmd = Nothing

        ' An empty page resets CurrentPage and PageCount to 0 and clears every flag. The Else
        ' branch here differs from SetLimitedReader, which cannot count the rows of a reader it
        ' hands back.
        If dsData.Tables(0).Rows.Count > 0 Then
            IsFirst = CurrentPage > 1
            IsNext = CurrentPage < PageCount
            IsLast = CurrentPage < PageCount
            IsPrevious = CurrentPage > 1
        Else
            CurrentPage = 0
            PageCount = 0
            IsFirst = False
            IsNext = False
            IsLast = False
            IsPrevious = False
        End If

        ' Execution falls through into ExitHere, which closes the connection and returns True
        ' exactly when strErrMsg is empty. Success and the early exits therefore share one exit
        ' path.
        strErrMsg = ""
        SetLimitedDataset = True
ExitHere:
        CloseDBConnection()
        sqlCmd = Nothing
        daData = Nothing
        SetLimitedDataset = (strErrMsg = "")
        Return SetLimitedDataset
lblError:
        CloseDBConnection()
        sqlCmd = Nothing
        daData = Nothing
        PageCount = 0
        CurrentPage = 0
        IsFirst = False
        IsNext = False
        IsLast = False
        IsPrevious = False
        blWasError = True
        Err.Raise(Err.Number, "clsDBFunctions", strErrMsg & vbCrLf & Err.Description)
        Resume
        Exit Function
    End Function
    ' Checks existence of data.
    '
    ' Return true if data exists
    Public Function DataExists(Optional ByRef dvData As DataView = Nothing, Optional ByVal blReturnData As Boolean = False _
        ) As Boolean
        ' Runs SQLQuery through GetReadOnlyData and returns whether any row came back. The view
        ' reaches the caller only when blReturnData is True; otherwise Finally clears the ByRef
        ' argument.
        Try
            If GetReadOnlyData(dvData) Then
                If dvData.Count > 0 Then
                    DataExists = True
                Else
                    DataExists = False
                End If
            End If
        Catch ex As Exception
            ' On an error the caller's view is cleared before the exception is rethrown with only
            ' its message kept.
            dvData = Nothing
            Throw New Exception(ex.Message)
        Finally
            If Not blReturnData Then dvData = Nothing
        End Try
    End Function

    'To perform Data Entry Page's Save functionality
    'For every save on a page only one connection w/ DataBase is made
    Public Function SaveUsingDataSet(ByRef dsData As DataSet, ByVal strSQL As String) As Boolean
        Dim daUpdate As SqlDataAdapter
        Dim builder As SqlCommandBuilder

        On Error GoTo lblError
        If Not OpenDBConnection() Then GoTo ExitHere
        ' SqlCommandBuilder derives the INSERT, UPDATE and DELETE commands from strSQL. It
        ' therefore needs a SELECT over a single table that returns a primary key or unique
        ' column.
        daUpdate = New SqlDataAdapter(strSQL, m_cnMP2)
        builder = New SqlCommandBuilder(daUpdate)
        ' Update sends one command for each added, modified or deleted row. On success those rows
        ' are accepted, so afterwards they show as Unchanged in dsData.
        daUpdate.Update(dsData)
        SaveUsingDataSet = True
ExitHere:
        CloseDBConnection()
        daUpdate = Nothing
        builder = Nothing
        SaveUsingDataSet = True
        Exit Function
lblError:
        CloseDBConnection()
        daUpdate = Nothing
        dsData = Nothing
        Err.Raise(Err.Number, "SaveUsingDataSet", Err.Description)
        Resume
        SaveUsingDataSet = False
        Exit Function

    End Function

    ' close the connection
    Public Function CloseDBConnection() As Boolean
        ' Closes and disposes the connection only if it is open. The lblError label is also
        ' reached on the normal path, so the field is always set to Nothing and any error raised
        ' while closing is discarded.
        On Error GoTo lblError
        If (Not m_cnMP2 Is Nothing) Then
            If m_cnMP2.State = ConnectionState.Open Then
                m_cnMP2.Close()
                m_cnMP2.Dispose()
            End If
        End If
lblError: m_cnMP2 = Nothing
    End Function
    ' Check data existence
    ' COUNT(*) as result from the query counts those rows selected and returns
    ' one row with that info. If no rows are selected from the query,
    ' the row count will return [0] = 0.
    Public Function DataCountMoreThanZero() As Boolean
        ' Expects SQLQuery to return a count. It reads the first column of the first row and
        ' returns True only when that value is greater than zero.
        Dim dData As DataView = Nothing
        On Error GoTo lblError
        If Not GetReadOnlyData(dData) Then GoTo ExitHere
        If dData.Count > 0 Then
            If dData.Item(0).Item(0) > 0 Then
                DataCountMoreThanZero = True
            End If
        Else
            DataCountMoreThanZero = False
        End If
ExitHere:
        dData = Nothing
        Exit Function
lblError:
        dData = Nothing
        Err.Raise(Err.Number, "DataExists", Err.Description)
        Resume
        Return False
    End Function
    ' Pages all the data
    'Flag to specify whether the strSQL contains subquery
    Public Function GetPagedDataset(ByRef dstData As DataSet, ByVal strSQL As String, ByVal strTable As String, Optional ByVal blDistinct As Boolean = False, Optional ByVal strDistField As String = "", Optional ByVal blnHasSubquery As Boolean = False) As Boolean
        ' Counts rows with the lookup procedures, using table and criteria parsed out of strSQL.
        ' It then runs strSQL itself and lets the adapter keep only the requested page. Results
        ' are stored in dstData under the table name strTable.
        Dim sqlCmd As New SqlCommand
        Dim sqlAdapter As New SqlDataAdapter
        Dim lngRemainder As Integer
        Dim lngStartRow As Long
        Dim strTemp As New Object
        Dim objUtilities As clsUtility
        Dim strTableNames, strCriteria As String
        Try

            objUtilities = New clsUtility

            ' GetSQLParts breaks strSQL into pieces returned in strTemp; index 1 is used as the
            ' table list and index 2 as the WHERE criteria. blnHasSubquery is passed through to
            ' that parser.
            objUtilities.GetSQLParts(strSQL, strTemp, clsUtility.SQLPARTS.enmAll, blnHasSubquery)
            strTableNames = strTemp(1)
            strCriteria = strTemp(2)

            OpenDBConnection()
            sqlCmd.Connection = m_cnMP2

            ' set defaults
            If Pagesize <= 0 Then Pagesize = 10
            If CurrentPage <= 0 Then CurrentPage = 1

            If blDistinct And Len(Trim(strDistField)) > 0 Then
                sqlCmd.CommandText = "spr_Distinct_LookupCount"
            Else
                sqlCmd.CommandText = "spr_LookupCount"
            End If
            sqlCmd.CommandType = CommandType.StoredProcedure


            If blDistinct And Len(Trim(strDistField)) > 0 Then
                objUtilities.AddParameterToCommand(sqlCmd, "@IN_FIELD", strDistField, DbType.String, ParameterDirection.Input)
            End If


            objUtilities.AddParameterToCommand(sqlCmd, "@IN_TABLE", strTableNames, DbType.String, ParameterDirection.Input)
            objUtilities.AddParameterToCommand(sqlCmd, "@IN_CRITERIA", IIf(Len(strCriteria) > 0, " WHERE " & strCriteria, ""), DbType.String, ParameterDirection.Input)
            sqlAdapter.SelectCommand = sqlCmd
            dstData = New DataSet
            sqlAdapter.Fill(dstData, strTable) ' get count
            If dstData.Tables(strTable).Rows.Count > 0 Then
                m_lngTotalRec = CLng(Val(dstData.Tables(strTable).Rows(0).Item("TOT")))
                sqlCmd.Parameters.Clear()

                lngRemainder = m_lngTotalRec Mod Pagesize
                PageCount = Int(m_lngTotalRec / Pagesize) + IIf(lngRemainder > 0, 1, 0)
                ' CurPagesize is chosen before CurrentPage is corrected. For example, with 23 rows
                ' at Pagesize 10, page 3 gets 3 rows, while page 7 gets 10 rows and is then reset
                ' to page 1 below.
                If PageCount = CurrentPage Then
                    CurPagesize = IIf(lngRemainder > 0, lngRemainder, Pagesize)
                Else
                    CurPagesize = Pagesize
                End If
                If CurrentPage > PageCount Or CurrentPage = 0 Then CurrentPage = 1

                'we need actual datarow number, not number of pages
                lngStartRow = Int(Pagesize) * Int(CurrentPage) - Int(Pagesize)
                ' then query
                sqlCmd.CommandText = strSQL
                sqlCmd.CommandType = CommandType.Text
                sqlAdapter.SelectCommand = sqlCmd
                dstData.Dispose()
                dstData = Nothing
                dstData = New DataSet
                ' This Fill overload runs the whole of strSQL, skips lngStartRow records and keeps
                ' CurPagesize of them. The earlier rows are still read from the server and then
                ' discarded.
                sqlAdapter.Fill(dstData, lngStartRow, CurPagesize, strTable)

                If dstData.Tables(strTable).Rows.Count > 0 Then
                    IsFirst = CurrentPage > 1
                    IsNext = CurrentPage < PageCount
                    IsLast = CurrentPage < PageCount
                    IsPrevious = CurrentPage > 1
                Else
                    CurrentPage = 0
                    PageCount = 0
                    IsFirst = False
                    IsNext = False
                    IsLast = False
                    IsPrevious = False
                End If
            End If

            GetPagedDataset = True
            Return True
        Catch ex As Exception
            GetPagedDataset = False
            Throw New Exception(ex.Message & " Source = " & ex.Source)
        Finally
            ' GetPagedDataset is True here only when the Try block completed. After an exception
            ' it is False, so the paging state and dstData are reset before the wrapped exception
            ' leaves the method.
            If Not GetPagedDataset Then
                PageCount = 0
                CurrentPage = 0
                IsFirst = False
                IsNext = False
                IsLast = False
                IsPrevious = False
                If Not dstData Is Nothing Then
                    dstData.Dispose()
                End If
                dstData = Nothing
            End If

            objUtilities = Nothing
            If Not sqlCmd Is Nothing Then
                sqlCmd.Dispose()
            End If
            sqlCmd = Nothing
            If Not sqlAdapter Is Nothing Then
                sqlAdapter.Dispose()
            End If
            sqlAdapter = Nothing
            ' The connection closes on every path, because both the count and the page query ran
            ' on this method's own opened connection.
            CloseDBConnection()
        End Try
    End Function
    ' Gets latest pricing data into current price table
    Public Sub GetLatestPrice(ByVal strMaxDate As String)
        Dim cmd As SqlCommand
        Dim objUtilities As clsUtility
        Dim daStored As New SqlDataAdapter
        objUtilities = New clsUtility
        On Error GoTo lblError
        If Not OpenDBConnection() Then GoTo ExitHere

        ' get the rows from the price table with the latest valuedate
        cmd = New SqlCommand
        With cmd
            .CommandText = "spr_CurrentPrice"
            .CommandType = CommandType.StoredProcedure
            .Connection = m_cnMP2

            ' strMaxDate is passed as text but declared as DbType.DateTime, so it must hold a
            ' value that converts to a date. A conversion failure goes to lblError.
            If Not objUtilities.AddParameterToCommand(cmd, "@dtm_LatestDate", strMaxDate, DbType.DateTime, ParameterDirection.Input) Then GoTo ExitHere
            daStored.SelectCommand = cmd
            ' The procedure runs for its effect only; nothing it returns is read back.
            .ExecuteNonQuery()
            .Parameters.Clear()

        End With
ExitHere:
        CloseDBConnection()
        cmd = Nothing
        daStored = Nothing
        Exit Sub
lblError:
        CloseDBConnection()
        cmd = Nothing
        daStored = Nothing
        Err.Raise(Err.Number, "GetLatestPrice", Err.Description)
        Resume
    End Sub
    '  This is a generic function used to execute a scalar query. Scalar queries are those where
    '  a single value is returned such as a count or an aggregate query.
    '
    '  Function is passed the SQL and it returns the result. 
    Public Function ExecuteScalar(ByVal strSQL As String, Optional ByVal cmdRead As SqlCommand = Nothing) As Object

        ' Empty SQL is rejected before any connection is opened, with a plain Exception.
        If Len(strSQL) = 0 Then Throw New Exception("strSQL is empty string.")

        Try
            If OpenDBConnection() Then
                If cmdRead Is Nothing Then
                    cmdRead = New SqlCommand()
                End If
                With cmdRead
                    .CommandText = strSQL
                    .Connection = m_cnMP2
                End With
                ' The value is returned from inside Try, but Finally still closes the connection
                ' before the caller receives the value.
                Return cmdRead.ExecuteScalar()
            End If
        Catch ex As SqlException
            ' Both catch branches wrap the message and source in a plain Exception. The original
            ' exception type and stack trace are not kept.
            Throw New Exception(ex.Message & " Source = " & ex.Source)
        Catch ex As Exception
            Throw New Exception(ex.Message & " Source = " & ex.Source)
        Finally
            CloseDBConnection()
            cmdRead = Nothing
        End Try
        Return TotalRecordsCount
    End Function

    '  This is a generic function used to fill a combobox with a distinct text and value field.
    '  Function is passed a combobox and this method simply fills it.
    Public Function FillCombo(ByRef cboCombo As Object, ByVal strQuery As String, ByVal strTextField As String, Optional ByVal strValueField As String = "", Optional ByVal blInsertBlank As Boolean = False, Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "", Optional ByVal strBlankItemCaption As String = "", Optional ByVal strDataBase As String = "") As Boolean
        Dim dvCombo As New DataView
        Dim litem As ListItem
        Dim obj As clsDBFunctions
        On Error GoTo lblError
        ' cboCombo is late-bound, so it must expose Items, DataTextField, DataValueField,
        ' DataSource, DataBind and Enabled, as a web ListControl does. A missing member fails at
        ' run time and goes to lblError.
        cboCombo.Items.Clear()
        If strDataBase <> "" Then
            obj = New clsDBFunctions
        Else
            obj = New clsDBFunctions
        End If
        ' The filter is joined with AND when the query already contains " WHERE " (matched
        ' case-insensitively), and with WHERE otherwise. For example, "SELECT Id, Name FROM T"
        ' with filter "Active = 1" and sort "Name" becomes "SELECT Id, Name FROM T WHERE Active =
        ' 1 ORDER BY Name".
        If Trim(strFilter) <> "" Then
            If InStr(strQuery, " WHERE ", CompareMethod.Text) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery & strFilter
        End If
        If Trim(strSort) <> "" Then
            ' When the query already has an ORDER BY, the new sort is appended as an extra column
            ' after a comma.
            If InStr(strQuery, " ORDER BY", CompareMethod.Text) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery & strSort
        End If

        ' A separate instance runs the query, so this object's SQLQuery and connection are left
        ' unchanged.
        With obj
            .SQLQuery = strQuery
            If .GetReadOnlyData(dvCombo) Then
                cboCombo.DataTextField = strTextField
                cboCombo.DataValueField = strValueField
                cboCombo.DataSource = dvCombo
                cboCombo.DataBind()

                'False when 1    
                If cboCombo.Items.Count = 1 Then
                    cboCombo.Enabled = False
                Else
                    cboCombo.Enabled = True
                End If

                If blInsertBlank Then
                    'Default value can be passed other wise it is null space
                    'For combo box for all available insert that value other wise blank will be displayed
                    If strBlankItemCaption <> "" Then
                        ' The blank entry's value is a single space, not an empty string. Code
                        ' reading SelectedValue must trim it or compare it with " ".
                        cboCombo.Items.Insert(0, New ListItem(strBlankItemCaption, " "))
                    Else
                        cboCombo.Items.Insert(0, New ListItem("", " "))
                    End If
                End If

            Else
                GoTo ExitHere
            End If
        End With


ExitHere:
        obj = Nothing
        litem = Nothing
        dvCombo = Nothing
        Return True
lblError:
        obj = Nothing
        dvCombo = Nothing
        Err.Raise(Err.Number, "FillCombo", Err.Description)
        Resume ExitHere
        Resume
    End Function
    '  This is a generic function used to fill a combobox with a distinct text and value field.
    '  Function is passed a combobox and this method simply fills it.
    Public Function FillComboBTDB(ByRef cboCombo As Object, ByVal strQuery As String, ByVal strTextField As String, Optional ByVal strValueField As String = "", Optional ByVal blInsertBlank As Boolean = False, Optional ByVal strFilter As String = "", Optional ByVal strSort As String = "", Optional ByVal strBlankItemCaption As String = "") As Boolean
        Dim dvCombo As New DataView
        Dim litem As ListItem
        ' Works like FillCombo but builds its query instance with the "BT" argument. A list with
        ' exactly one item is not disabled; it keeps whatever Enabled state it already had.
        Dim obj As New clsDBFunctions("BT")
        On Error GoTo lblError
        cboCombo.Items.Clear()

        If Trim(strFilter) <> "" Then
            If InStr(strQuery, " WHERE ", CompareMethod.Text) > 0 Then
                strFilter = " AND " & strFilter
            Else
                strFilter = " WHERE " & strFilter
            End If
            strQuery = strQuery & strFilter
        End If
        If Trim(strSort) <> "" Then
            If InStr(strQuery, " ORDER BY", CompareMethod.Text) > 0 Then
                strSort = "," & strSort
            Else
                strSort = " ORDER BY " & strSort
            End If
            strQuery = strQuery & strSort
        End If

        With obj
            .SQLQuery = strQuery
            If .GetReadOnlyData(dvCombo) Then
                cboCombo.DataTextField = strTextField
                cboCombo.DataValueField = strValueField
                cboCombo.DataSource = dvCombo
                cboCombo.DataBind()

                If cboCombo.Items.Count = 1 Then
                Else
                    cboCombo.Enabled = True
                End If

                ' As in FillCombo, the blank entry is inserted at index 0 after binding, with a
                ' single-space value and either the given caption or empty text.
                If blInsertBlank Then
                    If strBlankItemCaption <> "" Then
                        cboCombo.Items.Insert(0, New ListItem(strBlankItemCaption, " "))
                    Else
                        cboCombo.Items.Insert(0, New ListItem("", " "))
                    End If
                End If

            Else
                GoTo ExitHere
            End If

        End With

ExitHere:
        obj = Nothing
        litem = Nothing
        dvCombo = Nothing
        Return True
lblError:
        obj = Nothing
        dvCombo = Nothing
        Err.Raise(Err.Number, "FillCombo", Err.Description)
        Resume ExitHere
        Resume
    End Function
End Class
