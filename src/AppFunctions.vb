Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Text
Imports System.IO

'**********************************************************
'* CLASS Name : AppFunctions
'* Purpose of the Class -  Common functions in the whole Application are to be kept in this class.
'**********************************************************

Public Class AppFunctions

#Region "GeneralFunctions"


    ''' <summary>
    ''' Looks for duplicate records by running strQuery and counting the rows it returns. With mode
    ''' "1", a single matching row is allowed and only two or more give True. Any other mode gives
    ''' True as soon as one row matches. For example, one row gives False in mode "1" and True in
    ''' mode "0".
    ''' </summary>
    Public Shared Function CheckDuplicate(ByVal strQuery As String, ByVal mode As String) As Boolean
        Dim objDB As New clsDBFunctions
        Dim dsData As New DataSet
        Dim blnFlag As Boolean = False
        objDB.SQLQuery = strQuery
        objDB.GetDataSet(dsData, Nothing)
        If IsNothing(dsData) = False Then
            If mode = "1" Then
                If dsData.Tables(0).Rows.Count > 1 Then
                    blnFlag = True
                End If
            Else
                If dsData.Tables(0).Rows.Count > 0 Then
                    blnFlag = True
                End If
            End If
        End If
        Return blnFlag
    End Function
    ''' <summary>
    ''' Fills the caller's dataset by reference. Returns False if the query throws and True
    ''' otherwise, so the return value shows whether the call succeeded, not whether any rows came
    ''' back.
    ''' </summary>
    Public Shared Function GetDataSet(ByRef dsData As DataSet, ByVal strQuery As String) As Boolean
        Dim objDB As New clsDBFunctions
        Try
            objDB.SQLQuery = strQuery
            objDB.GetDataSet(dsData, Nothing)
        Catch ex As Exception
            ' On an exception the dataset stays as it was before the failed call, so callers
            ' should check the return value before reading it.
            Return False
        Finally
            objDB = Nothing
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Returns the single value from the query as a string.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal SQL_Query As String) As String
        Dim objDB As New clsDBFunctions
        Dim strDBValue As String
        Try
            strDBValue = objDB.ExecuteScalar(SQL_Query, Nothing)
        Catch ex As Exception
            ' Any failure becomes an empty string, so a caller cannot tell a failed query from an
            ' empty result.
            Return ""
        Finally
            objDB = Nothing
        End Try
        Return strDBValue
    End Function
    ''' <summary>
    ''' Flags input that contains any listed keyword or symbol anywhere in it, and logs the input
    ''' when one is found.
    ''' </summary>
    Public Shared Function checkIsSQLInjected(ByVal strCheckstring As String, ByVal req As System.Web.HttpRequest) As Boolean
        Dim strSQLInjectCheckList As New ArrayList
        strSQLInjectCheckList.Add(";")
        strSQLInjectCheckList.Add(" AND ")
        strSQLInjectCheckList.Add("ALTER")
        strSQLInjectCheckList.Add("UPDATE")
        strSQLInjectCheckList.Add("INSERT")
        strSQLInjectCheckList.Add("SELECT")
        strSQLInjectCheckList.Add("TRUNCATE")
        strSQLInjectCheckList.Add("UNION ALL")
        strSQLInjectCheckList.Add("UNION")
        strSQLInjectCheckList.Add("1=1")
        strSQLInjectCheckList.Add("1<>1")
        strSQLInjectCheckList.Add("DELETE")
        strSQLInjectCheckList.Add("DROP")
        strSQLInjectCheckList.Add("INNER")
        strSQLInjectCheckList.Add("OUTER")
        strSQLInjectCheckList.Add("RIGHT")
        strSQLInjectCheckList.Add("JOIN")
        strSQLInjectCheckList.Add("WHERE")
        strSQLInjectCheckList.Add("GROUP BY")
        strSQLInjectCheckList.Add("HAVING")
        strSQLInjectCheckList.Add("xp_")
        strSQLInjectCheckList.Add("EXEC_")
        strSQLInjectCheckList.Add("CREATE")
        strSQLInjectCheckList.Add("HTTP://")
        strSQLInjectCheckList.Add("SET")
        strSQLInjectCheckList.Add(".js")
        strSQLInjectCheckList.Add("<script")
        Dim blnStringSQInjectList As Boolean = False
        Try
            For iSqlToInjectList As Integer = 0 To strSQLInjectCheckList.Count - 1
                ' Both sides are upper-cased, so the match ignores case and finds keywords inside
                ' words. For example, "Offset" contains "SET" and returns True. The loop stops at
                ' the first match.
                If strCheckstring.ToUpper.IndexOf(CStr(strSQLInjectCheckList(iSqlToInjectList)).ToUpper) <> -1 Then
                    blnStringSQInjectList = True
                    Exit For
                End If
            Next
            ' Logging happens only after a match, and its result is ignored. A Nothing input
            ' throws on ToUpper, which the empty Catch absorbs, so the function returns False.
            If blnStringSQInjectList = True Then
                WriteHackInfoToFile(strCheckstring, req)
            End If
        Catch ex As Exception

        Finally
            strSQLInjectCheckList = Nothing
        End Try

        Return blnStringSQInjectList
    End Function
    ''' <summary>
    ''' Appends the suspicious input to a log file in the application root and then emails the same
    ''' text.
    ''' </summary>
    Public Shared Function WriteHackInfoToFile(ByVal strCheck As String, ByVal req As System.Web.HttpRequest) As Boolean
        ' The file name is fixed, so every request writes to one shared file.
        Dim strFilePath As String = req.PhysicalApplicationPath & "ErrorDetails.txt"
        Dim fileinfo As New IO.FileInfo(strFilePath)
        Dim objclsmail As New clsmail
        Dim objstreamWriter As IO.StreamWriter = Nothing
        Dim strbMesage As New System.Text.StringBuilder
        Try
            If fileinfo.Exists = False Then
                fileinfo.Create().Close()
            End If
            fileinfo = Nothing
            ' The input, the URL and the client address are joined with no separators into one log
            ' line.
            strbMesage.Append(strCheck)
            strbMesage.Append(req.Url.ToString)
            strbMesage.Append(req.UserHostAddress)
            objstreamWriter = IO.File.AppendText(strFilePath)
            objstreamWriter.WriteLine(strbMesage.ToString)
            objstreamWriter.Close()
            objclsmail.MailHeading = "SQL Injection to Northwind Website"
            objclsmail.MailContent = strbMesage.ToString
            ' The mail goes out only after the file write succeeds, because any earlier exception
            ' jumps straight to the Catch block.
            objclsmail.Sendemail("HTML", "admin@site.example", "alerts@site.example", "", "", "", Nothing)
        Catch ex As Exception
            Return False
        Finally
            strbMesage = Nothing
            ' This closes the writer when an exception left it open. On the normal path it has
            ' already been closed above.
            If objstreamWriter IsNot Nothing Then objstreamWriter.Close()
            objstreamWriter = Nothing
        End Try
        Return True

    End Function
#End Region


End Class
