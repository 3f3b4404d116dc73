' Two shared functions each run spManagementSummaryFields for today's date, read the first row of
' the first result table, and return chosen columns plus two computed totals as currency text
' joined by ": ". Neither function keeps state between calls, since each builds its own
' clsDBFunctions, SqlCommand and DataSet. When the result has no rows, the functions return an
' empty string. Any failure reaches the caller as a plain Exception holding only the original
' message.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.Math
Imports System.Web.UI.WebControls

Public Class clsOnlineMobileReports

    ''' <summary>
    ''' Returns 28 formatted values in a fixed order. The order is columns 0 to 5 and 37, then 8 to
    ''' 13 and 38, then 6 and the even columns 56 to 64, then 7 and the odd columns 57 to 65, and
    ''' last the two totals. Code that splits the result on ": " depends on these positions.
    ''' </summary>
    Public Shared Function OMR_RentalActivity() As String

        Dim objDBFunctions As New clsDBFunctions
        OMR_RentalActivity = Nothing

        Dim sb As New Text.StringBuilder
        Dim cmd2 As New SqlCommand
        Dim ds As New DataSet
        Dim strTableData As String = String.Empty
        Dim strMonthRentalIncome As String = String.Empty
        Dim strLeaseRentalIncome As String = String.Empty

        Try
            sb.Clear()


            ' The date is embedded in the command text as a quoted literal in MM/dd/yyyy form, so
            ' the procedure always reports on the server's current day.
            sb.Append(" EXEC spManagementSummaryFields '" & Format(Now, "MM/dd/yyyy") & "' ")
            objDBFunctions.SQLQuery = sb.ToString

            cmd2.CommandText = sb.ToString
            objDBFunctions.GetDataSet(ds, cmd2)

            cmd2.CommandText = sb.ToString
            objDBFunctions.GetDataSet(ds, cmd2)

            ' Only row 0 of table 0 is used. With no rows, strTableData stays String.Empty and
            ' that is what the function returns.
            If ds.Tables(0).Rows.Count > 0 Then

                ' The first total adds the same seven columns that lead the output string, and the
                ' second total adds the next seven. The values are added with late binding, so the
                ' sum is numeric only when the columns come back as numbers. The result is then
                ' held as a string for FormatCurrency.
                strMonthRentalIncome = ds.Tables(0).Rows(0).Item(0) + ds.Tables(0).Rows(0).Item(1) + ds.Tables(0).Rows(0).Item(2) + ds.Tables(0).Rows(0).Item(3) + ds.Tables(0).Rows(0).Item(4) + ds.Tables(0).Rows(0).Item(5) + ds.Tables(0).Rows(0).Item(37)
                strLeaseRentalIncome = ds.Tables(0).Rows(0).Item(8) + ds.Tables(0).Rows(0).Item(9) + ds.Tables(0).Rows(0).Item(10) + ds.Tables(0).Rows(0).Item(11) + ds.Tables(0).Rows(0).Item(12) + ds.Tables(0).Rows(0).Item(13) + ds.Tables(0).Rows(0).Item(38)


                ' Each FormatCurrency call uses two decimals, a leading zero, parentheses for
                ' negatives and digit grouping. Under en-US settings, 1234.5 becomes "$1,234.50"
                ' and -5 becomes "($5.00)".
                strTableData = FormatCurrency(ds.Tables(0).Rows(0).Item(0).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(1).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(2).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(3).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(4).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(5).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(37).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(8).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(9).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(10).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(11).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(12).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(13).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(38).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(6).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(56).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(58).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(60).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(62).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(64).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(7).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(57).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(59).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(61).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(63).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(65).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(strMonthRentalIncome.ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(strLeaseRentalIncome.ToString, 2, TriState.True, TriState.True, TriState.True)

            End If

        Catch ex As Exception
            ' Wrapping in a new Exception passes on the message text only. The caller does not get
            ' the original exception type or its stack trace.
            Throw New Exception(ex.Message)
        End Try

        Return strTableData

    End Function

    ''' <summary>
    ''' Returns 10 formatted values. These are columns 17, 19, 21 and 23, then 18, 20, 22 and 24,
    ''' then their two totals. It uses the same procedure call and the same empty-on-no-rows
    ''' behaviour as OMR_RentalActivity.
    ''' </summary>
    Public Shared Function OMR_PaymentsCollected() As String

        Dim objDBFunctions As New clsDBFunctions
        OMR_PaymentsCollected = Nothing

        Dim sb As New Text.StringBuilder
        Dim cmd2 As New SqlCommand
        Dim ds As New DataSet
        Dim strTableData As String = String.Empty
        Dim strMonthRentalIncome As String = String.Empty
        Dim strLeaseRentalIncome As String = String.Empty

        Try
            sb.Clear()


            sb.Append(" EXEC spManagementSummaryFields '" & Format(Now, "MM/dd/yyyy") & "' ")
            objDBFunctions.SQLQuery = sb.ToString

            cmd2.CommandText = sb.ToString
            objDBFunctions.GetDataSet(ds, cmd2)

            cmd2.CommandText = sb.ToString
            objDBFunctions.GetDataSet(ds, cmd2)

            ' As in OMR_RentalActivity, only the first row is read, and an empty result leaves the
            ' return value as String.Empty.
            If ds.Tables(0).Rows.Count > 0 Then

                ' The odd columns 17 to 23 are summed into the first total and the even columns 18
                ' to 24 into the second. Each total matches the group of four values it follows in
                ' the output.
                strMonthRentalIncome = ds.Tables(0).Rows(0).Item(17) + ds.Tables(0).Rows(0).Item(19) + ds.Tables(0).Rows(0).Item(21) + ds.Tables(0).Rows(0).Item(23)
                strLeaseRentalIncome = ds.Tables(0).Rows(0).Item(18) + ds.Tables(0).Rows(0).Item(20) + ds.Tables(0).Rows(0).Item(22) + ds.Tables(0).Rows(0).Item(24)


                ' The formatting matches OMR_RentalActivity, so negative amounts appear in
                ' parentheses. Four odd-column values come first, then four even-column values,
                ' then the odd-column and even-column totals.
                strTableData = FormatCurrency(ds.Tables(0).Rows(0).Item(17).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(19).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(21).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(23).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(18).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(20).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(22).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(ds.Tables(0).Rows(0).Item(24).ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(strMonthRentalIncome.ToString, 2, TriState.True, TriState.True, TriState.True) & ": " & _
                                FormatCurrency(strLeaseRentalIncome.ToString, 2, TriState.True, TriState.True, TriState.True)

            End If

        Catch ex As Exception
            ' Only the message survives, so the caller sees a general Exception whatever the
            ' underlying database or conversion error was.
            Throw New Exception(ex.Message)
        End Try

        Return strTableData

    End Function

End Class
