' Checks a vendor in at a booth for today and returns a status message instead of throwing. The
' steps run in order and stop at the first failure: the market-day check, today's booking lookup
' for the booth, a test against the vendor's already checked-in booths, and then an insert into
' VendorCheckIN. One command, dataset and query builder are shared by both SQL statements, so the
' builder is cleared before each statement is built.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Configuration
Imports System.Collections.Specialized

Partial Public Class clsQuickBoothRental

    ''' <summary>
    ''' Checks the vendor in at the booth booked for today.
    ''' </summary>
    ''' <param name="BoothNumber">Booth to check in at.</param>
    ''' <param name="DeviceID">Device performing the check-in.</param>
    ''' <param name="QBR_ReceiptId">Receipt of the booth rental.</param>
    ''' <returns>A message describing the result.</returns>
    Public Shared Function ProcessBoothCheckIn(ByVal BoothNumber As String, ByVal DeviceID As String, ByVal QBR_ReceiptId As String) As String

        Dim appSetting As NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Dim sqlcmd As SqlCommand
        Dim ErrMsg As String = String.Empty
        Dim ReturnMsg As String
        Dim BoothCheckInConfirmation As String
        Dim objDBCheckin As clsDBFunctions
        Dim dsCheckin As DataSet
        Dim sbQuery As StringBuilder
        Dim VendorExistCheck As String
        Dim RentalType As String
        Dim FeeType As String
        Dim AllBoothsCheckInString As String

        objDBCheckin = New clsDBFunctions
        dsCheckin = New DataSet
        sqlcmd = New SqlCommand
        sbQuery = New StringBuilder
        VendorExistCheck = String.Empty
        BoothCheckInConfirmation = String.Empty
        RentalType = String.Empty
        FeeType = String.Empty
        AllBoothsCheckInString = String.Empty

        Try

            'Check for Valid Market day
            If clsGeneral.ValidateMarketDay(Weekday(Now, FirstDayOfWeek.Sunday)) <= 0 Then
                ' ValidateMarketDay is given today's weekday with Sunday as day 1, and any result
                ' of zero or less ends the check-in.
                Return "Today is not a Market Day..!"
            End If

            sbQuery.Clear()
            sbQuery.Append(" SELECT brd_num_VendorId, brd_num_RentalType ")
            sbQuery.Append(" FROM BoothRentaldates ")
            sbQuery.Append(" WHERE brd_txt_BoothNumber = '" + Replace(BoothNumber, "'", "''") + "'")
            ' Style 101 drops the time part, so a rental stored at any hour matches whenever its
            ' calendar day equals the server's current day.
            sbQuery.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")
            objDBCheckin.SQLQuery = sbQuery.ToString
            sqlcmd.CommandText = sbQuery.ToString
            objDBCheckin.GetDataSet(dsCheckin, sqlcmd)
            If dsCheckin.Tables(0).Rows.Count > 0 Then
                ' Only the first booking row is used, and column 0 is the vendor id. A non-numeric
                ' value fails at the CInt below and ends in the outer Catch.
                VendorExistCheck = dsCheckin.Tables(0).Rows(0)(0).ToString
                RentalType = dsCheckin.Tables(0).Rows(0)(1).ToString
            Else
                Return "Booth Not Booked For Today"
            End If

            'Check If Already Checked In
            BoothCheckInConfirmation = clsCheckIn.CheckIfAlreadyCheckedIN(CInt(VendorExistCheck))
            ' Check-in proceeds only when BoothNumber is not one of the booths returned for this
            ' vendor. The match is case-sensitive.
            If Not clsCheckIn.CompareboothswithCheckedinbooths(BoothCheckInConfirmation, BoothNumber) Then

                ' The initials, not the raw rental type from the booking, are what is stored in
                ' vci_txt_RentalType.
                FeeType = ClsTransactions.GetRentalTypeInitials(RentalType)

                'Begin the CheckIn Process
                Try
                    sbQuery.Clear()
                    sbQuery.Append(" INSERT INTO VendorCheckIN (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sbQuery.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName, vci_int_ReceiptID,vci_bln_RentalRenewal) ")
                    sbQuery.Append(" VALUES (" + VendorExistCheck + ", GetDate(), ")
                    ' DeviceID is cut to 18 characters before quotes are doubled. A non-numeric
                    ' receipt makes Long.Parse throw, and the inner Catch reports it.
                    sbQuery.Append(" '" & Replace(BoothNumber, "'", "''") & "', '" + FeeType + "', '" & Replace(Left(DeviceID, 18), "'", "''") & "', " & Long.Parse(QBR_ReceiptId).ToString & ",'True') ")
                    objDBCheckin.SQLQuery = sbQuery.ToString
                    sqlcmd.CommandText = sbQuery.ToString
                    objDBCheckin.GetDataSet(dsCheckin, sqlcmd)
                    ' Only a completed insert makes this string non-empty, which is how the check
                    ' below tells a new check-in from a skipped one.
                    AllBoothsCheckInString = AllBoothsCheckInString + BoothNumber
                Catch ex As Exception
                    ReturnMsg = "Error while Checking In the Vendor " + ex.Message
                    Return ReturnMsg
                End Try

            End If

            'Our response
            If AllBoothsCheckInString.Length = 0 Then
                ' Reached when the comparison above found the booth among those the vendor has
                ' already checked in.
                ReturnMsg = "The Vendor has already Checked In"
                Return ReturnMsg
            Else
                ReturnMsg = "Vendor Checked in Successfully"
            End If

        Catch ex As Exception
            ' Failures in the lookup, the vendor-id conversion or the already-checked-in query all
            ' end here, with the exception text appended.
            ReturnMsg = "Error while Checking In the Vendor " + ex.Message
        End Try
        Return ReturnMsg

    End Function

End Class
