' Builds the lists of bookable market dates and layout part names used for booth rental, and
' rechecks whether requested booths are still free. GetMarketDaysAndPartsMulti and
' GetMarketDaysAndPartsOutSideBooths each lay out a window of calendar days starting today. They
' keep the days whose weekday matches a VW_MarketDays row or that CheckAdditionalMarketDay reports
' as added, then drop any day that CheckExcludedMarketDay flags. The exclusion check reports
' through the shared m_IsExcluded field, so each caller resets it before the call and reads it
' right after. Both list builders return one colon-separated string of dates, part names and booth
' tax, GetNextMarketDay returns only the earliest matching date within seven days, and
' RecheckBoothAvailablity turns the ListAvailableBooths reply into a status code.
Imports System.Data
Imports System.Data.SqlTypes
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.UI.WebControls
Partial Public Class clsQuickBoothRental
    ''' <summary>
    ''' Returns "dates:parts:tax". The dates are MM/dd/yyyy joined by commas, the parts start with
    ''' "All Parts" and each name carries a trailing comma, and the tax is the booth tax or "0.00".
    ''' When VW_MarketDays has no rows, the first field holds a message instead of dates.
    ''' </summary>
    Public Shared Function GetMarketDaysAndPartsMulti() As String

        Dim MarketID As String = String.Empty
        Dim Mkt As String
        Dim dsMarketDays As DataSet
        Dim Flag As Integer
        Dim Flag1 As Integer
        Dim strMarketDate As String
        Dim MarketDays As String = String.Empty
        Dim MarketParts As String
        Dim objDatabase As clsDBFunctions
        Dim sbSQLQuery As System.Text.StringBuilder
        Dim sbPartSQLQuery As System.Text.StringBuilder
        Dim totaltx As String
        Dim ptax As String
        Dim dstPrts As DataSet
        Dim Count2 As Integer
        Dim strPartsList As String = String.Empty
        Dim strPartstr As String
        Dim cmd As SqlClient.SqlCommand
        Dim Movepart_Flag As Boolean
        Dim strBoothTaxes As String
        Dim tax_bln_Option As String
        Dim strTax As String
        Dim strSplitBoothTaxes() As String
        Dim mktID As String
        Dim mktName As String
        Dim dstsysparms As DataSet

        objDatabase = New clsDBFunctions
        dsMarketDays = New DataSet
        cmd = New SqlClient.SqlCommand
        sbSQLQuery = New System.Text.StringBuilder
        sbPartSQLQuery = New System.Text.StringBuilder
        ' Slot 0 is never filled. Slots 1 to NoofDays1 hold consecutive dates, so 31 slots cover
        ' every window up to 30 days, and the 60-day cases enlarge the array before filling it.
        Dim dtMrks(30) As String
        Flag1 = 0
        Flag = 0
        mktID = FetchMarketID()
        strBoothTaxes = String.Empty
        tax_bln_Option = String.Empty
        strTax = String.Empty
        strBoothTaxes = GetBoothTaxes()
        ' GetBoothTaxes is read as "flag:amount". The amount is used only when the flag is exactly
        ' "True"; otherwise the tax is reported as "0.00".
        strSplitBoothTaxes = strBoothTaxes.Split(":")
        tax_bln_Option = strSplitBoothTaxes(0)
        If tax_bln_Option.Equals("True") Then
            strTax = strSplitBoothTaxes(1)
        Else
            strTax = "0.00"
        End If
        Try
            ' Today is slot 1, so a window of N days runs from today through today plus N minus 1.
            dtMrks(1) = Format(Now, "MM/dd/yyyy")
            Dim i As Integer
            Dim NoofDays1 As Integer

            dstsysparms = New DataSet
            sbSQLQuery.Clear()
            sbSQLQuery.Append(" SELECT spm_txt_MarketName,spm_int_MarketID FROM sysparms ")
            objDatabase.SQLQuery = sbSQLQuery.ToString
            cmd.CommandText = sbSQLQuery.ToString
            objDatabase.GetDataSet(dstsysparms, cmd)
            ' The window length comes from the first sysparms row. A fixed market name, a fetched
            ' market ID of "50" or a stored market ID of "4" give 60 days; stored IDs "1", "3",
            ' "13" and "8" give 7, 30, 21 and 28; anything else, or no row, gives 14. The name is
            ' tested first, so it wins over the ID tests.
            If dstsysparms.Tables(0).Rows.Count > 0 Then
                If dstsysparms.Tables(0).Rows(Flag)(0).ToString().Equals("SOLMEVIA Flea Market") Then
                    ' ReDim Preserve keeps the date already in slot 1 while growing the array to
                    ' 61 slots for the 60-day loop.
                    ReDim Preserve dtMrks(60)
                    NoofDays1 = 60
                ElseIf mktID = "50" Then
                    ReDim Preserve dtMrks(60)
                    NoofDays1 = 60
                ElseIf dstsysparms.Tables(0).Rows(Flag)(1).ToString().Equals("1") Then
                    NoofDays1 = 7
                ElseIf dstsysparms.Tables(0).Rows(Flag)(1).ToString().Equals("3") Then
                    NoofDays1 = 30
                ElseIf dstsysparms.Tables(0).Rows(Flag)(1).ToString().Equals("13") Then
                    NoofDays1 = 21
                ElseIf dstsysparms.Tables(0).Rows(Flag)(1).ToString().Equals("8") Then
                    NoofDays1 = 28
                ElseIf dstsysparms.Tables(0).Rows(Flag)(1).ToString().Equals("4") Then
                    ReDim Preserve dtMrks(60)
                    NoofDays1 = 60
                Else
                    NoofDays1 = 14
                End If
            Else
                NoofDays1 = 14
            End If


            ' Each date is derived from the previous slot's string. Because DateAdd works on the
            ' parsed date, the last day of a month rolls over to the first day of the next month.
            For i = 2 To NoofDays1
                dtMrks(i) = Format(DateAdd("d", 1, dtMrks(i - 1)), "MM/dd/yyyy")
            Next
            'Get the Market Days which are set

            sbSQLQuery.Clear()
            sbSQLQuery.Append(" SELECT Mktday FROM VW_MarketDays ORDER BY Mktday ")
            objDatabase.SQLQuery = sbSQLQuery.ToString
            cmd.CommandText = sbSQLQuery.ToString
            objDatabase.GetDataSet(dsMarketDays, cmd)
            If dsMarketDays.Tables(0).Rows.Count > 0 Then
                For i = 1 To NoofDays1
                    ' Days form the outer loop, so dates are appended in calendar order.
                    For Flag1 = 0 To dsMarketDays.Tables(0).Rows.Count - 1
                        ' Weekday with Sunday first returns 1 to 7, so a Mktday of 7 matches every
                        ' Saturday in the window. The Or accepts an added day whatever its
                        ' weekday, and since CheckAdditionalMarketDay runs once per Mktday row,
                        ' the same date can match more than once.
                        If Weekday(CDate(dtMrks(i)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday) = CDbl(dsMarketDays.Tables(0).Rows(Flag1)(0).ToString) Or (CheckAdditionalMarketDay(dtMrks(i).ToString)) Then
                            Dim indexCheck As Integer
                            ' The IndexOf test on the accumulated string stops a date from being
                            ' listed twice when it matched several Mktday rows, or matched both by
                            ' weekday and as an added day.
                            indexCheck = MarketDays.IndexOf(dtMrks(i).ToString)
                            ' m_IsExcluded is shared state written by CheckExcludedMarketDay.
                            ' Resetting it here and reading it right after the call ties the
                            ' result to this date.
                            m_IsExcluded = False
                            CheckExcludedMarketDay(dtMrks(i))
                            If Not m_IsExcluded And indexCheck < 0 Then
                                MarketDays = MarketDays & dtMrks(i) & ","
                            End If
                        End If
                    Next
                Next
                ' Removes the trailing comma left by the last append. The step is skipped when
                ' nothing matched, so Left is never given a negative length.
                If MarketDays <> "" Then
                    MarketDays = Left(MarketDays, Len(MarketDays) - 1)
                End If
            Else
                MarketDays = "There are no Market Days Set for the Flea Market"
            End If
        Catch xpect As Exception
            Throw New Exception(xpect.Message)
        Finally
            objDatabase = Nothing
        End Try

        'Get the Parts associated with the MarketDay(It gives the list of Layout Parts.)

        Flag1 = 0
        objDatabase = Nothing         'destroy
        objDatabase = New clsDBFunctions
        ' "All Parts" always leads the parts list, even when the PARTS query returns no rows or
        ' fails.
        strPartsList = "All Parts" & ","
        sbPartSQLQuery.Clear()

        sbPartSQLQuery.Append(" SELECT prt_txt_PartDescription AS PartName, prt_seq_PartId AS PartID FROM PARTS ")
        objDatabase.SQLQuery = sbPartSQLQuery.ToString
        Try
            cmd.CommandText = sbPartSQLQuery.ToString
            ' Only the description column is appended, and each name gets a trailing comma, so the
            ' parts field ends with a comma.
            objDatabase.GetDataSet(dsMarketDays, cmd)
            If dsMarketDays.Tables(0).Rows.Count > 0 Then
                For Flag1 = 0 To dsMarketDays.Tables(0).Rows.Count - 1
                    strPartsList = strPartsList & dsMarketDays.Tables(0).Rows(Flag1)(0).ToString() & ","
                Next

            End If
        Catch xpect As Exception
            ' A parts failure does not raise an exception. It replaces the dates field with this
            ' message, so callers see the error in the first colon-separated field while the parts
            ' field still holds "All Parts,".
            MarketDays = "System was not able to get the Layout Parts for the Defined Market"
        End Try

        ' Dates contain slashes and parts are comma-joined, so splitting the result on ":" yields
        ' three fields unless a part name itself contains a colon.
        GetMarketDaysAndPartsMulti = MarketDays & ":" & strPartsList & ":" & strTax.Trim
    End Function
    ''' <summary>
    ''' Returns True when ExclusiveDates has a row for the given date that is marked as added, not
    ''' excluded, and not before today. Both sides are compared as mm/dd/yyyy text through CONVERT
    ''' style 101.
    ''' </summary>
    Public Shared Function CheckAdditionalMarketDay(ByVal strMarketDay As String) As Boolean
        Dim objdatabase As New clsDBFunctions
        Dim dtstExcludeDates As DataSet
        dtstExcludeDates = New DataSet
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sbSQLQuery As New System.Text.StringBuilder
        sbSQLQuery.Clear()
        sbSQLQuery.Append(" SELECT exd_dtm_ExclusiveDate FROM ExclusiveDates WHERE CONVERT(VARCHAR(10), exd_dtm_ExclusiveDate, 101) = CONVERT(VARCHAR(10), @MarketDay, 101) and  CONVERT(VARCHAR(10), exd_dtm_ExclusiveDate, 101) >= CONVERT(VARCHAR(10), GETDATE(), 101)  and exd_bln_Exclude='False' and exd_bln_Add='True'")
        objdatabase.SQLQuery = sbSQLQuery.ToString
        sqlCmd.CommandText = sbSQLQuery.ToString
        ' A Nothing date is sent as an empty string. The callers pass MM/dd/yyyy strings, which
        ' already have the same shape as the style-101 text of the stored date.
        sqlCmd.Parameters.AddWithValue("@MarketDay", If(strMarketDay, String.Empty))
        objdatabase.GetDataSet(dtstExcludeDates, sqlCmd)
        If dtstExcludeDates.Tables(0).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Follows the same flow and return format as GetMarketDaysAndPartsMulti. The window is 60 days
    ''' only for the fixed market name and 14 otherwise, and the parts list is limited to part IDs 8
    ''' and 9.
    ''' </summary>
    Public Shared Function GetMarketDaysAndPartsOutSideBooths() As String

        Dim MarketID As String = String.Empty
        Dim Mkt As String
        Dim dsMarketDays As DataSet
        Dim Flag As Integer
        Dim Flag1 As Integer
        Dim strMarketDate As String
        Dim MarketDays As String = String.Empty
        Dim MarketParts As String
        Dim objDatabase As clsDBFunctions
        Dim sbSQLQuery As System.Text.StringBuilder
        Dim sbPartSQLQuery As System.Text.StringBuilder
        Dim totaltx As String
        Dim ptax As String
        Dim dstPrts As DataSet
        Dim Count2 As Integer
        Dim strPartsList As String = String.Empty
        Dim strPartstr As String
        Dim cmd As SqlClient.SqlCommand
        Dim Movepart_Flag As Boolean
        Dim strBoothTaxes As String
        Dim tax_bln_Option As String
        Dim strTax As String
        Dim strSplitBoothTaxes() As String

        objDatabase = New clsDBFunctions
        dsMarketDays = New DataSet
        cmd = New SqlClient.SqlCommand
        sbSQLQuery = New System.Text.StringBuilder
        sbPartSQLQuery = New System.Text.StringBuilder
        Dim dtMrks(30) As String
        Flag1 = 0
        Flag = 0
        Dim mktID As String
        Dim dstsysparms As DataSet
        Dim mktName As String
        strBoothTaxes = String.Empty
        tax_bln_Option = String.Empty
        strTax = String.Empty
        strBoothTaxes = GetBoothTaxes()
        strSplitBoothTaxes = strBoothTaxes.Split(":")
        tax_bln_Option = strSplitBoothTaxes(0)
        If tax_bln_Option.Equals("True") Then
            strTax = strSplitBoothTaxes(1)
        Else
            strTax = "0.00"
        End If

        Try
            dtMrks(1) = Format(Now, "MM/dd/yyyy")
            Dim i As Integer
            Dim NoofDays1 As Integer

            dstsysparms = New DataSet
            sbSQLQuery.Clear()
            sbSQLQuery.Append(" SELECT spm_txt_MarketName FROM sysparms ")

            objDatabase.SQLQuery = sbSQLQuery.ToString
            cmd.CommandText = sbSQLQuery.ToString
            objDatabase.GetDataSet(dstsysparms, cmd)
            If dstsysparms.Tables(0).Rows.Count > 0 Then
                If dstsysparms.Tables(0).Rows(Flag)(0).ToString().Equals("SOLMEVIA Flea Market") Then
                    ReDim Preserve dtMrks(60)
                    NoofDays1 = 60
                Else
                    NoofDays1 = 14
                End If
            Else
                NoofDays1 = 14
            End If

            For i = 2 To NoofDays1
                dtMrks(i) = Format(DateAdd("d", 1, dtMrks(i - 1)), "MM/dd/yyyy")
            Next
            'Get the Market Days which are set

            sbSQLQuery.Clear()
            sbSQLQuery.Append(" SELECT Mktday FROM VW_MarketDays ORDER BY Mktday ")
            objDatabase.SQLQuery = sbSQLQuery.ToString
            cmd.CommandText = sbSQLQuery.ToString
            objDatabase.GetDataSet(dsMarketDays, cmd)
            If dsMarketDays.Tables(0).Rows.Count > 0 Then
                ' Here the Mktday rows form the outer loop, so dates are grouped by weekday rather
                ' than in calendar order. For example, with Mktday rows 6 and 7, all Fridays in
                ' the window come before all Saturdays.
                For Flag1 = 0 To dsMarketDays.Tables(0).Rows.Count - 1
                    For i = 1 To NoofDays1
                        If Weekday(CDate(dtMrks(i)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday) = CDbl(dsMarketDays.Tables(0).Rows(Flag1)(0).ToString) Or (CheckAdditionalMarketDay(dtMrks(i).ToString)) Then
                            Dim indexCheck As Integer
                            indexCheck = MarketDays.IndexOf(dtMrks(i).ToString)
                            m_IsExcluded = False
                            CheckExcludedMarketDay(dtMrks(i))
                            If Not m_IsExcluded And indexCheck < 0 Then
                                MarketDays = MarketDays & dtMrks(i) & ","
                            End If
                        End If
                    Next
                Next
                If MarketDays <> "" Then
                    MarketDays = Left(MarketDays, Len(MarketDays) - 1)
                End If
            Else
                MarketDays = "There are no Market Days Set for the Flea Market"
            End If
        Catch xpect As Exception
            Throw New Exception(xpect.Message)
        Finally
            objDatabase = Nothing
        End Try

        'Get the Parts associated with the MarketDay(It gives the list of Layout Parts.)

        Flag1 = 0
        objDatabase = Nothing         'destroy
        objDatabase = New clsDBFunctions
        strPartsList = "All Parts" & ","
        sbPartSQLQuery.Clear()

        ' Only parts 8 and 9 are listed after the leading "All Parts" entry.
        sbPartSQLQuery.Append(" SELECT prt_txt_PartDescription AS PartName, prt_seq_PartId AS PartID FROM PARTS where prt_seq_PartId =8 or prt_seq_PartId=9")
        objDatabase.SQLQuery = sbPartSQLQuery.ToString
        Try
            cmd.CommandText = sbPartSQLQuery.ToString
            objDatabase.GetDataSet(dsMarketDays, cmd)
            If dsMarketDays.Tables(0).Rows.Count > 0 Then
                For Flag1 = 0 To dsMarketDays.Tables(0).Rows.Count - 1
                    strPartsList = strPartsList & dsMarketDays.Tables(0).Rows(Flag1)(0).ToString() & ","

                Next

            End If
        Catch xpect As Exception
            ' As in the multi-booth version, a parts failure overwrites the dates field with this
            ' message instead of raising.
            MarketDays = "System was not able to get the Layout Parts for the Defined Market"
        End Try
        GetMarketDaysAndPartsOutSideBooths = MarketDays & ":" & strPartsList & ":" & strTax.Trim

    End Function
    ''' <summary>
    ''' Reports its answer only through the shared m_IsExcluded field. The field is set True when
    ''' ExclusiveDates holds an exclude-flagged row for that date that is not before today, and
    ''' callers must read it before any other call can overwrite it.
    ''' </summary>
    Public Shared Sub CheckExcludedMarketDay(ByVal strMarketDay As String)
        Dim objdatabase As New clsDBFunctions
        Dim ExcludeDates As DataSet
        ExcludeDates = New DataSet
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sbSQLQuery As New System.Text.StringBuilder
        sbSQLQuery.Clear()
        sbSQLQuery.Append(" SELECT exd_dtm_ExclusiveDate FROM ExclusiveDates WHERE CONVERT(VARCHAR(10), exd_dtm_ExclusiveDate, 101) = CONVERT(VARCHAR(10), @MarketDay, 101) and  CONVERT(VARCHAR(10), exd_dtm_ExclusiveDate, 101) >= CONVERT(VARCHAR(10), GETDATE(), 101)  and exd_bln_Exclude='True'")
        objdatabase.SQLQuery = sbSQLQuery.ToString
        sqlCmd.CommandText = sbSQLQuery.ToString
        sqlCmd.Parameters.AddWithValue("@MarketDay", If(strMarketDay, String.Empty))
        objdatabase.GetDataSet(ExcludeDates, sqlCmd)
        ' Any matching row counts, so several rows for the same date give the same result as one.
        If ExcludeDates.Tables(0).Rows.Count > 0 Then
            m_IsExcluded = True
        Else
            m_IsExcluded = False
        End If
    End Sub
    ''' <summary>
    ''' Collects the dates in the next seven days, today included, whose weekday matches a
    ''' VW_MarketDays row, and returns the earliest as MM/dd/yyyy. Added and excluded dates are not
    ''' consulted here.
    ''' </summary>
    Public Shared Function GetNextMarketDay() As String

        Dim MarketID As String = String.Empty
        Dim Mkt As String
        Dim dsMarketDays As DataSet
        Dim Flag As Integer
        Dim Flag1 As Integer
        Dim strMarketDate As String
        Dim MarketDays As String = String.Empty
        Dim MarketParts As String
        Dim objDatabase As clsDBFunctions
        Dim sbSQLQuery As StringBuilder
        Dim sbPartSQLQuery As StringBuilder
        Dim dtMrks(7) As String
        Dim strTempArr() As String
        Dim dtsValue As String = String.Empty

        objDatabase = New clsDBFunctions
        dsMarketDays = New DataSet
        Dim cmd As New SqlClient.SqlCommand
        sbSQLQuery = New StringBuilder
        sbPartSQLQuery = New StringBuilder

        Flag1 = 0
        Flag = 0

        Try
            'To get the next 7 days

            dtMrks(1) = Format(Now, "MM/dd/yyyy")
            ' Seven consecutive days cover every weekday once, so each Mktday value matches at
            ' most one date.
            For i As Integer = 2 To 7
                dtMrks(i) = Format(DateAdd("d", 1, dtMrks(i - 1)), "MM/dd/yyyy")
            Next

            'Get the Market Days which are set

            sbSQLQuery.Clear()
            sbSQLQuery.Append(" Select Mktday FROM VW_MarketDays ORDER BY Mktday ")
            objDatabase.SQLQuery = sbSQLQuery.ToString
            cmd.CommandText = sbSQLQuery.ToString
            objDatabase.GetDataSet(dsMarketDays, cmd)
            If dsMarketDays.Tables(0).Rows.Count > 0 Then
                ' Dates are appended grouped by Mktday, not by date, so the list must be sorted
                ' before the first entry can be taken.
                For Flag1 = 0 To dsMarketDays.Tables(0).Rows.Count - 1
                    For i As Integer = 1 To 7
                        If Weekday(CDate(dtMrks(i)), Microsoft.VisualBasic.FirstDayOfWeek.Sunday) = CDbl(dsMarketDays.Tables(0).Rows(Flag1)(0).ToString) Then
                            MarketDays = MarketDays & dtMrks(i) & ","
                        End If
                    Next
                Next
                MarketDays = Left(MarketDays, Len(MarketDays) - 1)
                strTempArr = MarketDays.Split(",")
                ' The sort compares parsed dates rather than strings. For example, with Mktday
                ' rows 1 and 7 and today a Wednesday, Sunday is appended before Saturday, and the
                ' sort moves Saturday to the front.
                Array.Sort(strTempArr, Function(a As String, b As String) Date.Compare(CDate(a), CDate(b)))
                MarketDays = strTempArr(0).ToString
            Else
                MarketDays = "There are no Market Days Set For the Flea Market"
            End If
        Catch xpect As Exception
            Throw New Exception(xpect.Message)
        Finally
            objDatabase = Nothing
        End Try
        dtsValue = MarketDays

        Return dtsValue
    End Function
    ''' <summary>
    ''' Returns "1" when ListAvailableBooths reports exactly as many booths as were requested and
    ''' "-1" when it reports fewer. It returns "0" when the reply is "False" or "No Spaces
    ''' Available", "-2" on an exception, and an empty string when more booths come back than were
    ''' requested.
    ''' </summary>
    Public Shared Function RecheckBoothAvailablity(ByVal BoothNumber As String, ByVal RentalDate As String) As String
        Dim sResult As String = String.Empty
        Dim arrLines() As String
        Dim arrCheckLines() As String
        Dim strAvailable As String = String.Empty
        Dim sAction As String
        Dim BoothNumbers As String = BoothNumber

        Dim sCollType As String = String.Empty
        Dim sComments As String = String.Empty
        Dim InsNO As String = String.Empty
        Dim sMode As String = String.Empty
        Dim sModule As String = String.Empty

        Try

            ' Requested booths are counted by comma, while available booths come back separated by
            ' semicolons. For example, a request of "A1,A2" with a reply of "A1;A2" gives "1", and
            ' a reply of "A1" gives "-1".
            arrCheckLines = BoothNumber.Split(",")

            'check avaliablity and split
            strAvailable = ListAvailableBooths(RentalDate, BoothNumber, sMode, sModule)
            ' Exit Try jumps past the rest of the block to the Return, keeping the code chosen
            ' here.
            If strAvailable.Equals("False") Then
                sAction = "0"
                Exit Try
            End If
            If strAvailable.Equals("No Spaces Available") Then

                sAction = "0"
                Exit Try
            End If

            arrLines = strAvailable.Split(";")
            If arrLines.Length < arrCheckLines.Length Then
                sAction = "-1"
                Exit Try
            ElseIf arrLines.Length = arrCheckLines.Length Then
                sAction = "1"
                Exit Try
            End If
            ' Reached only when more booths come back than were requested, and sResult is still
            ' empty at this point.
            sAction = sResult
        Catch ex As Exception
            sAction = "-2"
        End Try
        Return sAction
    End Function
End Class
