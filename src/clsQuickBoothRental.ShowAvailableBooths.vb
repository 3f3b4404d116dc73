Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class clsQuickBoothRental

    ''' <summary>
    ''' Reads orc_bln_SalesTaxable for one other-rental-charge id and returns False when no row
    ''' matches; a matching value is converted from its text with CBool, so text that is not a
    ''' boolean raises an error that is rethrown as a new Exception carrying only the message.
    ''' </summary>
    Public Shared Function GetOtherItemIsTaxable(ByVal ItemID As Long) As Boolean
        Dim dsData As DataSet
        Dim objDB As New clsDBFunctions
        Dim blnTaxable As Boolean
        Dim cmd As SqlCommand
        Dim sbQuery As New StringBuilder
        cmd = New SqlCommand
        dsData = New DataSet
        blnTaxable = False
        Try
            sbQuery.Clear()
            sbQuery.Append(" SELECT orc_bln_SalesTaxable")
            sbQuery.Append(" FROM OtherRentalCharges ")
            sbQuery.Append(" WHERE orc_seq_otherRentalChargeId=" & ItemID & "")
            objDB.SQLQuery = sbQuery.ToString
            cmd.CommandText = sbQuery.ToString
            objDB.GetDataSet(dsData, cmd)
            If dsData.Tables(0).Rows.Count > 0 Then
                blnTaxable = CBool(dsData.Tables(0).Rows(0)(0).ToString)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return blnTaxable
    End Function

    ''' <summary>
    ''' Returns the booths reported by MRA_ShowAvailableBooths as one semicolon-separated string of
    ''' fixed-width entries, or the literal string "False" when the procedure returns no rows.
    ''' PartName comes in as a part description and is replaced by its part id before the procedure
    ''' runs.
    ''' </summary>
    Public Shared Function ShowAvailableBooths(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String, ByVal MarketDay1 As String) As String
        Dim connection As New SqlConnection(_connStr)
        Dim dsBooths, dsPart As DataSet
        Dim objDB As New clsDBFunctions
        dsBooths = New DataSet
        dsPart = New DataSet
        Dim cmd As New SqlCommand
        Dim sbQuery As New StringBuilder
        Dim strResult As String = String.Empty
        Dim strNumber As String = String.Empty
        Dim strDescription As String = String.Empty
        Dim strSuffix As String = String.Empty
        Try
            ' PartName must not be Nothing here, since Equals is called on it directly. A
            ' description that matches no part becomes an empty string, so the procedure gets an
            ' empty part filter instead of the unmatched description.
            If Not PartName.Equals("") Then
                sbQuery.Clear()
                sbQuery.Append(" SELECT prt_seq_PartId FROM PARTS WHERE prt_txt_PartDescription = @PartName ")
                cmd.Parameters.AddWithValue("@PartName", PartName)
                objDB.SQLQuery = sbQuery.ToString
                cmd.CommandText = sbQuery.ToString
                objDB.GetDataSet(dsPart, cmd)
                If dsPart.Tables(0).Rows.Count > 0 Then
                    PartName = dsPart.Tables(0).Rows(0)(0).ToString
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
        cmd.Connection = connection
        Try
            sbQuery.Clear()
            ' The same command still holds @PartName from the lookup, and adding that name again
            ' would give it a duplicate parameter, so the list is cleared first.
            cmd.Parameters.Clear()
            sbQuery.Append(" EXEC MRA_ShowAvailableBooths @MarketDay, @BoothNumber , @PartName ,@BoothNotIn, @MarketDay1 ")
            ' Each Nothing argument is sent as an empty string, because a parameter whose value is
            ' Nothing is treated as not supplied when the procedure runs.
            cmd.Parameters.AddWithValue("@MarketDay", If(MarketDay, String.Empty))
            cmd.Parameters.AddWithValue("@BoothNumber", If(BoothNumber, String.Empty))
            cmd.Parameters.AddWithValue("@PartName", If(PartName, String.Empty))
            cmd.Parameters.AddWithValue("@BoothNotIn", If(BoothNotIn, String.Empty))
            cmd.Parameters.AddWithValue("@MarketDay1", If(MarketDay1, String.Empty))
            objDB.SQLQuery = sbQuery.ToString
            cmd.CommandText = sbQuery.ToString
            objDB.GetDataSet(dsBooths, cmd)
            If dsBooths.Tables(0).Rows.Count > 0 Then
                For i As Integer = 0 To dsBooths.Tables(0).Rows.Count - 1
                    ' Column 0 is padded with spaces to at least 25 characters, and longer values
                    ' are kept whole; for example, "A12" gets 22 trailing spaces.
                    strNumber = dsBooths.Tables(0).Rows(i)(0).ToString & Space(Math.Max(0, 25 - Len(dsBooths.Tables(0).Rows(i)(0).ToString)))
                    ' Column 1 is cut to 15 characters and then padded to at least 10. "Corner"
                    ' becomes "Corner" plus 4 spaces, while a 20-character description keeps its
                    ' first 15 characters and gets no padding.
                    strDescription = Left(dsBooths.Tables(0).Rows(i)(1).ToString, 15) & Space(Math.Max(0, 10 - Len(Left(dsBooths.Tables(0).Rows(i)(1).ToString, 15))))
                    strResult = strResult & strNumber & ": " & strDescription & " " & strSuffix & ";"
                Next
                ' The loop ran at least once, so the string is non-empty and only the final ";" is
                ' removed.
                strResult = Left(strResult, Len(strResult) - 1)
            Else
                strResult = "False"
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            objDB = Nothing
            connection.Close()
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Finds the first and last market days in a span and returns them as "MM/dd/yyyy$MM/dd/yyyy".
    ''' Market days are weekdays whose Sunday-based number, from 1 for Sunday to 7 for Saturday,
    ''' appears as a digit in strMarketDayCode; for example, "17" means Sundays and Saturdays.
    ''' </summary>
    Public Shared Function GetDateRangeForMonth(ByVal strMarketDayCode As String, ByVal p_blnMonthEndDate As Boolean, ByVal p_strMonthYear As String, ByVal strStartMonth As String, ByVal strEndMonth As String) As String
        Dim blnHasExclusions As Boolean
        Dim dsExclusive As DataSet
        Dim strDate, strRange As String
        Dim objDB As New clsDBFunctions
        dsExclusive = New DataSet
        Dim dtEnd, dtStart As Date
        Dim cmd As New SqlCommand
        Dim strQuery As String
        Dim iDay, jDay As Integer

        strDate = p_strMonthYear
        ' Day 0 of the following month is the last day of this month, so any day in April yields
        ' April 30.
        dtEnd = DateSerial(Year(CDate(strDate)), Month(CDate(strDate)) + 1, 0)
        ' The first of the month is rebuilt as month/01/year text, so this parse expects a culture
        ' that reads the month first.
        dtStart = CDate(Month(dtEnd) & "/01/" & Year(dtEnd))
        If p_strMonthYear <> strEndMonth Then
            dtEnd = DateSerial(Year(CDate(strEndMonth)), Month(CDate(strEndMonth)) + 1, 0)
        End If

        ' A start in the past moves to Now, which carries the current time of day into the forward
        ' walk.
        If dtStart <= Now Then
            dtStart = Now
        End If
        strDate = CStr(dtStart)
        ' Steps forward one day at a time until a market day is found. If none occurs before
        ' dtEnd, dtStart keeps its earlier value.
        Do While CDate(strDate) <= dtEnd
            For iDay = 0 To 6
                If Weekday(CDate(strDate), FirstDayOfWeek.Sunday) = iDay + 1 And InStr(strMarketDayCode, CStr(iDay + 1)) > 0 Then
                    dtStart = CDate(strDate)
                    Exit Do
                End If
            Next
            strDate = CStr(DateAdd("d", 1, strDate))
        Loop

        strDate = CStr(dtEnd)
        ' The excluded dates in the range are loaded once, so the backward walk can check each
        ' candidate against this table without running more queries.
        strQuery = "SELECT exd_dtm_exclusiveDate FROM Exclusivedates WHERE exd_dtm_Exclusivedate>='" & dtStart & "' AND exd_dtm_ExclusiveDate<='" & strDate & "' AND exd_bln_Exclude='TRUE'"
        objDB.SQLQuery = strQuery
        cmd.CommandText = strQuery
        objDB.GetDataSet(dsExclusive, cmd)
        If dsExclusive.Tables(0).Rows.Count > 0 Then
            blnHasExclusions = True
        End If

        ' Steps back from the last day of the range to the latest market day that is not excluded.
        ' If no such day is found, dtEnd stays at the last day of the range.
        Do While CDate(strDate) >= dtStart
            For jDay = 0 To 6
                If Weekday(CDate(strDate), FirstDayOfWeek.Sunday) = jDay + 1 And InStr(strMarketDayCode, CStr(jDay + 1)) > 0 Then
                    If blnHasExclusions Then
                        If dsExclusive.Tables(0).Select("exd_dtm_ExclusiveDate=#" & CDate(strDate).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#").Length = 0 Then
                            dtEnd = CDate(strDate)
                            Exit Do
                        End If
                    Else
                        dtEnd = CDate(strDate)
                        Exit Do
                    End If
                End If
            Next
            strDate = CStr(DateAdd("d", -1, strDate))
        Loop

        ' The start and end dates are joined with "$" as the separator.
        strRange = Format(dtStart, "MM/dd/yyyy") & "$" & Format(dtEnd, "MM/dd/yyyy")
        Return strRange
    End Function

End Class
