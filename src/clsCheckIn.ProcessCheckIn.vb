Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Text

Partial Public Class clsCheckIn

#Region "VendorCheckIn by VendorID"

    ''' <summary>
    ''' Checks in one vendor for a comma-separated list of booths and returns a message string,
    ''' never a status code. Booth i is paired with rental type i from GetRentalType, so a booth
    ''' list longer than the rental type list throws on RentalListArr(i). The inner Catch logs that
    ''' failure and returns it as an error.
    ''' </summary>
    Public Shared Function ProcessVendorCheckIN_Weltarex(ByVal VendorID As String, ByVal DeviceID As String, ByVal StrBooths As String) As String

        Dim appSettings As System.Collections.Specialized.NameValueCollection
        appSettings = ConfigurationManager.AppSettings()

        Dim OPPath As String = String.Empty
        Dim RLContent As String
        Dim VenID As String
        Dim BoothNumber As String
        Dim VendorIDArr() As String
        Dim clsDBfunctionsObj As New clsDBFunctions
        Dim dsRd As New DataSet
        Dim i As Integer
        Dim RentType As String
        Dim RentalListArr() As String
        Dim vendId, RentalType As String
        Dim CheckedinSuccess As String
        Dim vendorNumber As Long
        Dim cmd As New SqlCommand
        Dim sb As New StringBuilder

        VenID = String.Empty
        BoothNumber = String.Empty
        RentalType = String.Empty
        RentType = String.Empty
        vendId = String.Empty
        RLContent = String.Empty
        CheckedinSuccess = String.Empty
        i = 0

        Try

            'Check if Current Day is valid Market Day
            If clsGeneral.ValidateMarketDay(Weekday(Now, FirstDayOfWeek.Sunday)) <= 0 Then
                ' The weekday is numbered with Sunday as 1. A result of zero or less from
                ' ValidateMarketDay stops the check-in before any other lookup.
                Return "Today is not a Market Day..!"
            End If

            'Validate VendorID
            vendId = clsGeneral.ValidateVendorID(VendorID)
            ' ValidateVendorID reports an unknown vendor as either the text "False" or an empty
            ' string, so both are rejected here.
            If vendId = "False" Or vendId = String.Empty Then
                Return "There are no Vendor by this ID"
            End If
            ' The id must also parse as a whole number in the invariant culture. The parsed value,
            ' not the caller's text, goes into the INSERT. For example, " 42 " is trimmed and
            ' written as 42.
            If Not Long.TryParse(Trim(VendorID), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, vendorNumber) Then
                Return "There are no Vendor by this ID"
            End If

            'Trim the Booth String
            BoothNumber = Trim(StrBooths)

            'Fetch Rental Type from database
            RentType = ClsTransactions.GetRentalType(VendorID)
            ' The rental types are matched to the booths by position. The first type applies to
            ' the first booth in StrBooths.
            RentalListArr = Split(RentType, ",")

            'Check if already Checked In 
            RLContent = CheckIfAlreadyCheckedIN(VendorID)

            ' A booth string that is empty or only spaces gets the no-booths message, and nothing
            ' is written.
            If Len(BoothNumber) > 0 Then
                ' The items are not trimmed here. For "A1, B2", the row for the second booth
                ' stores " B2" with its leading space, even though the duplicate check trims
                ' before it compares.
                VendorIDArr = BoothNumber.Split(",")

                For i = 0 To VendorIDArr.GetUpperBound(0)
                    Try

                        ' Booths already listed for today are skipped silently. Only new booths
                        ' get a row.
                        If CompareboothswithCheckedinbooths(RLContent, VendorIDArr(i)) = False Then
                            'Perform Vendor Check In
                            RentalType = ClsTransactions.GetRentalTypeInitials(RentalListArr(i))
                            sb.Clear()
                            sb.Append(" INSERT INTO VendorCheckIN (vci_num_VendorId, vci_dtm_CheckInDate, ")
                            sb.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                            sb.Append(" VALUES (" & vendorNumber.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", GetDate(), ")
                            ' Single quotes are doubled before the values are placed in the SQL
                            ' text. DeviceID is cut to 18 characters before its quotes are
                            ' doubled.
                            sb.Append(" '" & Replace(VendorIDArr(i), "'", "''") & "', '" & RentalType & "', '" & Replace(Left(DeviceID, 18), "'", "''") & "') ")

                            clsDBfunctionsObj.SQLQuery = sb.ToString()
                            cmd.CommandText = sb.ToString()
                            ' The INSERT runs through GetDataSet. The same DataSet and SqlCommand
                            ' are reused for every booth.
                            clsDBfunctionsObj.GetDataSet(dsRd, cmd)
                            'Creating a record of booths those are checking in each time when Check in is successful
                            CheckedinSuccess = CheckedinSuccess & VendorIDArr(i) + ","
                        End If

                    Catch ex As Exception
                        ' The log file path is the LogFile app setting followed by "MobilRental
                        ' Log\MRA_", the device id, "_" and the upper-cased short month name for
                        ' the current culture.
                        OPPath = "MobilRental Log\MRA_" & DeviceID & "_" & Format(Now, "MMM").ToUpper()
                        clsGeneral.LogEntry("CHECK-IN: Check-in unsuccessful. Insertion into VendorCheckIn failed. [" & VendorID & ", " & VendorIDArr(i) & ", " & RentalType & ", " & Left(DeviceID, 18) & "]", appSettings("LogFile") & OPPath)
                        ' The loop stops at the first failed booth. Rows already inserted for
                        ' earlier booths in the list stay in place.
                        Return ("Error while Checking In the Vendor " & ex.Message)
                    End Try
                Next

                ' An empty success list means every booth was already checked in. One new row is
                ' enough to report success.
                If CheckedinSuccess.Length = 0 Then
                    Return "The Vendor has already Checked In"
                Else : Return "Vendor Checked in Successfully"
                End If
            Else
                Return "There are no Booths booked for this Vendor for Check In"
            End If

        Catch ex As Exception
            ' This covers failures in the lookups before the loop, such as the market-day, vendor
            ' or rental-type calls.
            Return ("Error while Checking In the Vendor " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' using this function we got to know that whether the Booth is inside the list of checked-in booths
    ''' the bool variable decides that and sends the output to the caller function
    ''' </summary>
    Public Shared Function CompareboothswithCheckedinbooths(ByVal CheckinBooths As String, ByVal boothNumber As String) As Boolean
        ' Splits the list on commas, skips empty items, and compares each item with the booth
        ' after trimming both. For example, "A1, B2," with "B2" gives True, and an empty list
        ' gives False. A Nothing list throws on ToString.
        Dim bln_status As Boolean = False

        Dim arrbooths As String() = New String() {}

        arrbooths = CheckinBooths.ToString().Split(",")
        For index As Integer = 0 To arrbooths.Length - 1
            If arrbooths(index).ToString() <> "" Then
                If arrbooths(index).ToString().Trim() = boothNumber.ToString().Trim() Then
                    bln_status = True
                    Exit For
                Else
                    bln_status = False
                End If
            End If
        Next
        Return bln_status
    End Function
#End Region

#Region "VendorCheckIn by BoothNumber"

    ''' <summary>
    ''' Checks in whichever vendor has the booth booked today. The vendor and rental type are looked
    ''' up from the booth number, and at most one row is inserted.
    ''' </summary>
    Public Shared Function ProcessBoothCheckIn(ByVal BoothNumber As String, ByVal DeviceID As String) As String
        Dim appSettings As System.Collections.Specialized.NameValueCollection
        appSettings = ConfigurationManager.AppSettings()
        Dim OPPath As String = String.Empty
        Dim clsDBfunctionsObj As New clsDBFunctions
        Dim dsRd As New DataSet
        Dim RentType As String
        Dim cmd As New SqlCommand
        Dim sb As New StringBuilder
        Dim RLContent As String
        Dim VenID As String
        Dim RentalType As String
        VenID = String.Empty
        RLContent = String.Empty
        RentType = String.Empty
        RentalType = String.Empty
        Dim BoothCheckedStatus As String = String.Empty

        Try

            'Check if Current Day is valid Market Day
            If clsGeneral.ValidateMarketDay(Weekday(Now, FirstDayOfWeek.Sunday)) <= 0 Then
                Return "Today is not a Market Day..!"
            End If

            sb.Clear()
            sb.Append(" SELECT brd_num_VendorId, brd_num_RentalType ")
            sb.Append(" FROM BoothRentaldates ")
            sb.Append(" WHERE brd_txt_BoothNumber = '" & Replace(BoothNumber, "'", "''") & "'")
            ' Style 101 turns both dates into mm/dd/yyyy text, so the booking matches by calendar
            ' day whatever its time.
            sb.Append(" AND CONVERT(VarChar(12), brd_dtm_RentalDate, 101)  = CONVERT(VarChar(12), GETDATE(), 101) ")


            clsDBfunctionsObj.SQLQuery = sb.ToString()
            cmd.CommandText = sb.ToString()
            clsDBfunctionsObj.GetDataSet(dsRd, cmd)

            If dsRd.Tables(0).Rows.Count > 0 Then
                ' When several bookings match, only the first returned row supplies the vendor and
                ' rental type.
                VenID = dsRd.Tables(0).Rows(0)(0).ToString()
                RentType = dsRd.Tables(0).Rows(0)(1).ToString()
            Else
                Return "Booth Not Booked For Today"
            End If

            'Check if already Checked In 
            RLContent = CheckIfAlreadyCheckedIN(VenID)

            ' This match is exact and untrimmed, unlike CompareboothswithCheckedinbooths. A listed
            ' " B2" does not block a check-in for "B2".
            If Array.IndexOf(RLContent.Split(","c), BoothNumber) < 0 Then
                'Perform Vendor Check In
                RentalType = ClsTransactions.GetRentalTypeInitials(RentType)
                Try

                    sb.Clear()
                    sb.Append(" INSERT INTO VendorCheckIN (vci_num_VendorId, vci_dtm_CheckInDate, ")
                    sb.Append(" vci_txt_BoothNumber, vci_txt_RentalType, vci_txt_PCName) ")
                    ' VenID is the vendor id read from BoothRentaldates. It is placed in the SQL
                    ' text without quotes.
                    sb.Append(" VALUES (" & VenID & ", GetDate(), ")
                    sb.Append(" '" & Replace(BoothNumber, "'", "''") & "', '" & RentalType & "', '" & Replace(Left(DeviceID, 18), "'", "''") & "') ")

                    clsDBfunctionsObj.SQLQuery = sb.ToString()
                    cmd.CommandText = sb.ToString()
                    clsDBfunctionsObj.GetDataSet(dsRd, cmd)
                    'Creating a record of booths those are checking in each time when Check in is successful
                    BoothCheckedStatus = BoothCheckedStatus & BoothNumber
                Catch ex As Exception
                    Return ("Error while Checking In the Vendor " & ex.Message)
                End Try
            End If

            ' BoothCheckedStatus is empty only when the booth was already in today's check-in
            ' list.
            If BoothCheckedStatus.Length = 0 Then
                Return "The Vendor has already Checked In"
            Else : Return "Vendor Checked in Successfully"
            End If

        Catch ex As Exception
            Return ("Error while Checking In the Vendor " & ex.Message)
        End Try
    End Function

#End Region

#Region "Check In Vendor"

    ''' <summary>
    ''' Inserts one check-in row marked as not checked in. The row has PC name "Android" and rental
    ''' renewal 0. The method returns True whenever the insert does not throw.
    ''' </summary>
    Public Shared Function CheckInVendor(ByVal VendorID As Integer, ByVal RentalType As String, ByVal BoothNumber As String, ByVal OtherItem As String) As Boolean
        Dim DSCheckIN As DataSet
        Dim ClsFunctions As New clsDBFunctions
        DSCheckIN = New DataSet

        Try
            Dim SQL As String
            SQL = " INSERT INTO VendorCheckIn "
            SQL = SQL & "(vci_num_VendorId, vci_dtm_CheckInDate, "
            SQL = SQL & " vci_txt_BoothNumber, vci_bln_CheckedInStatus, vci_bln_OtherItem, "
            SQL = SQL & " vci_txt_RentalType, vci_txt_PCName, vci_bln_RentalRenewal) "
            SQL = SQL & " VALUES (" & VendorID & ", GetDate(), "
            SQL = SQL & " '" & Replace(BoothNumber, "'", "''") & "', 'False', '" & Replace(OtherItem, "'", "''") & "', "
            SQL = SQL & " '" & Replace(RentalType, "'", "''") & "', 'Android', 0)"
            ClsFunctions.SQLQuery = SQL
            ClsFunctions.ExecuteQuery()

        Catch ex As Exception
            ' The new exception carries only the message text. The original exception type and
            ' stack trace are not passed on.
            Throw (New Exception(ex.Message))
        Finally
            ClsFunctions = Nothing
        End Try

        Return True
    End Function

#End Region

End Class
