Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Xml

''' <summary>
''' Exposes a web service, callable over SOAP and, through ScriptService, from browser script, that
''' runs the field app's login, device setup, vendor check-in, booth status, payments, booth and
''' item rentals, walk-throughs, shopper admission and rental saves. Almost every web method hands
''' its arguments to a shared helper class (ClsGeneral, ClsCheckIn, ClsQuickBoothRental and others)
''' and returns that helper's string, Boolean or XmlDocument unchanged. Only a few methods do their
''' own work: vendor ID and amount checks, parsing delimited booth strings, and booth availability
''' rechecks before saving. Results are plain messages, status codes such as "0", "-1", "-3" and
''' "-4", or delimited strings that clients split by position. The only shared state is the
''' AppSettings collection, read for the log folder.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://203.0.113.10/mobilrentaltest/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<ScriptService()> _
Public Class BTCheckIn
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Supplies the "LogFile" setting, which is joined directly to "MobilRental Log\..." with no
    ''' separator added, so the setting must end in a backslash for logs to land in that subfolder.
    ''' </summary>
    Private appSettings As Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
    Private appSetting As New System.Configuration.ConnectionStringSettingsCollection

#Region "Mobil Rental User Tab"
    ''' <summary>
    ''' Returns "-3" for an expired app, "-1" or "-2" for an unregistered device, "0" for bad
    ''' credentials, "-4" for an inactive user in selected markets, and otherwise
    ''' "credential;device;modules". The checks run in that order, and each rejection except expiry
    ''' writes one log line before returning.
    ''' </summary>
    <WebMethod()> _
    Public Function ValidateLogin(ByVal UserName As String, ByVal Password As String, ByVal DeviceId As String) As String
        Dim Str_ValidateUserCred As String = String.Empty
        Dim Str_ValidateDeviceId As String = String.Empty
        Dim LogEntries As String = String.Empty
        Dim LogFileName As String = String.Empty
        Dim Str_DeviceModules As String = String.Empty

        Dim Str_ReturnResult As String = String.Empty
        ' The market ID is read before any check, but it is used only after the credentials pass,
        ' to decide whether the extra active-user check runs.
        Dim Str_MarketID As String = ClsGeneral.FetchMarketID()
        Dim AppExpired As Integer = ClsGeneral.GetAppExpiryDate()
        ' An expired app returns at once without logging. The Integer -3 becomes the string "-3"
        ' because the function returns String.
        If AppExpired = 1 Then
            Return -3
        Else
            Str_ValidateDeviceId = ClsGeneral.ValidateDevice(DeviceId)
            ' Module settings are looked up with the identifier that ValidateDevice returned, not
            ' the raw DeviceId. The lookup happens before that identifier is checked, so it also
            ' runs for devices that are then rejected.
            Str_DeviceModules = ClsGeneral.DeviceModuleSettings(Str_ValidateDeviceId) 'get the modules which are to be hide in android device.

            ' A rejected device has no registered identifier to name a log file, so the attempt
            ' goes to the general log. For example, a March attempt goes to "<LogFile>MobilRental
            ' Log\MRA_GENERAL_MAR.txt".
            If Str_ValidateDeviceId = "-1" Or Str_ValidateDeviceId = "-2" Then
                ' Format "MMM" gives the current culture's abbreviated month name and ToUpper
                ' capitalises it, so each month gets its own file and the file name depends on the
                ' server's culture.
                LogFileName = "MobilRental Log\MRA_GENERAL_" & Format(Now(), "MMM").ToUpper() & ".txt"
                ' The password is never written to the log; every entry records the fixed mask
                ' "*****" in its place.
                LogEntries = DeviceId & "," & UserName & "," & "*****" & " >> LOGIN: Unregistered device login attempt."
                ClsGeneral.LogEntry(LogEntries, appSettings("LogFile") & LogFileName)
                Return Str_ValidateDeviceId
            End If
            ' ValidateUserLogin signals failure with "0". Any other value counts as success and
            ' becomes the first field of the success result.
            Str_ValidateUserCred = ClsGeneral.ValidateUserLogin(UserName, Password, DeviceId)
            If Str_ValidateUserCred = "0" Then
                ' Once the device is known, each log entry goes to a per-device monthly file. For
                ' example, device "7" in March logs to "MRA_7_MAR.txt".
                LogFileName = "MobilRental Log\MRA_" & Str_ValidateDeviceId & "_" & Format(Now(), "MMM").ToUpper() & ".txt"
                LogEntries = DeviceId & "," & UserName & "," & "*****" & " >>LOGIN: " & UserName.ToUpper & " Login failed. Invalid user credentials."
                ClsGeneral.LogEntry(LogEntries, appSettings("LogFile") & LogFileName)
                Return 0
            Else
                ' The active-user check runs only for market IDs "90", "15", "16", "17", "5" and
                ' "6". The comparison is exact on strings, so "05" would not match "5".
                If Str_MarketID.Equals("90") Or Str_MarketID.Equals("15") Or Str_MarketID.Equals("16") Or _
                       Str_MarketID.Equals("17") Or Str_MarketID.Equals("5") Or Str_MarketID.Equals("6") Then
                    ' For these markets the credential result is overwritten here, so the first
                    ' field of the success string comes from ValidateActiveUser, not
                    ' ValidateUserLogin.
                    Str_ValidateUserCred = ClsGeneral.ValidateActiveUser(UserName)
                    ' Only "-4" blocks the login. Any other value from ValidateActiveUser lets the
                    ' login continue.
                    If Str_ValidateUserCred = "-4" Then
                        LogFileName = "MobilRental Log\MRA_" & Str_ValidateDeviceId & "_" & Format(Now(), "MMM").ToUpper() & ".txt"
                        LogEntries = DeviceId & "," & UserName & "," & "*****" & " >>LOGIN: " & UserName.ToUpper & " Login failed. Inactive user."
                        ClsGeneral.LogEntry(LogEntries, appSettings("LogFile") & LogFileName)
                        Return -4
                    End If
                End If

                LogFileName = "MobilRental Log\MRA_" & Str_ValidateDeviceId & "_" & Format(Now(), "MMM").ToUpper() & ".txt"
                LogEntries = DeviceId & "," & UserName & "," & "*****" & " >>LOGIN: " & UserName & " successfully logged in. Device: " & Str_ValidateDeviceId
                ClsGeneral.LogEntry(LogEntries, appSettings("LogFile") & LogFileName)
                ' The three parts are joined with semicolons. For example, credential "25", device
                ' "7" and modules "M" give "25;7;M", and the client splits on ";" by position.
                Str_ReturnResult = Str_ValidateUserCred & ";" & Str_ValidateDeviceId & ";" & Str_DeviceModules
            End If
            Return Str_ReturnResult
        End If
    End Function
    ''' <summary>
    ''' Returns the license settings string exactly as ClsGeneral builds it; nothing is checked or
    ''' reformatted here.
    ''' </summary>
    <WebMethod()> _
    Public Function GetAndroidLicenseSettings() As String
        Dim StrReturn As String
        StrReturn = ClsGeneral.GetAndroidLicenseSettings()
        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns the device module access string from ClsGeneral unchanged; no device or user is
    ''' given, so the helper decides the scope.
    ''' </summary>
    <WebMethod()> _
    Public Function GetDeviceModuleAccess() As String
        Dim StrReturn As String
        StrReturn = ClsGeneral.GetDeviceModuleAccess()
        Return StrReturn
    End Function
    ''' <summary>
    ''' UpdateString is passed through without any parsing. Its format and the meaning of the
    ''' returned string belong to ClsGeneral.UpdateDeviceAccessModule.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateDeviceAccessModule(ByVal UpdateString As String) As String
        Dim StrReturnBoolean As String
        StrReturnBoolean = ClsGeneral.UpdateDeviceAccessModule(UpdateString)
        Return StrReturnBoolean
    End Function
    ''' <summary>
    ''' Forwards the public IP, port, SQL instance and SQL login and password to
    ''' ClsGeneral.PublicIP_Update as given, and returns that helper's Boolean result.
    ''' </summary>
    <WebMethod()> _
    Public Function Admin_PublicIPUpdate(ByVal PublicIP As String, ByVal PortNumber As String, ByVal SQLInstance As String, ByVal SQLLogin As String, ByVal SQLPassword As String) As Boolean
        Dim StrReturnBoolean As Boolean
        StrReturnBoolean = ClsGeneral.PublicIP_Update(PublicIP, PortNumber, SQLInstance, SQLLogin, SQLPassword)
        Return StrReturnBoolean
    End Function
    ''' <summary>
    ''' Each access flag travels as a string that, by its parameter name, is "1" or "0". Nothing
    ''' here checks those values, and all eight arguments keep their order when passed to
    ''' RegisterDevice.
    ''' </summary>
    <WebMethod()> _
    Public Function Admin_RegisterDevice(ByVal MACAddress As String, ByVal DeviceName As String, ByVal CheckInAccess_1_OR_0 As String, ByVal PaymentsAccess_1_OR_0 As String, ByVal QBRAccess_1_OR_0 As String, ByVal QORAccess_1_OR_0 As String, ByVal BoothStatusAccess_1_OR_0 As String, ByVal OMRReports_1_OR_0 As String) As String
        Dim StrReturnString As String
        StrReturnString = ClsGeneral.RegisterDevice(MACAddress, DeviceName, CheckInAccess_1_OR_0, PaymentsAccess_1_OR_0, QBRAccess_1_OR_0, QORAccess_1_OR_0, BoothStatusAccess_1_OR_0, OMRReports_1_OR_0)
        Return StrReturnString
    End Function
#End Region

#Region "Vendor"
#Region "CheckIn"
    ''' <summary>
    ''' Val reads the leading digits and IsNumeric checks the whole string. So "abc" or "0" gets the
    ''' first message, "12abc" passes Val (12) but gets the numeric message, and only a fully
    ''' numeric, non-zero ID reaches the lookup.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorForCheckIn(ByVal Vendor_ID As String) As String
        Dim StrReturn As String

        If Val(Vendor_ID) = 0 Then
            StrReturn = "Please enter a valid Vendor ID"
            Return StrReturn
        End If
        If Not IsNumeric(Vendor_ID) Then
            StrReturn = "Please enter a valid numeric Vendor ID"
            Return StrReturn
        End If

        'Get the details of the Vendor
        StrReturn = ClsCheckIn.GetVendorDetailsForCheckIN(Vendor_ID)

        Return StrReturn

    End Function
    ''' <summary>
    ''' Passes the name filter and ordering status straight to ClsCheckIn and returns its list
    ''' string; neither value is checked here.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorListForCheckIn(ByVal VendorName As String, ByVal OrderingStatus As String) As String

        Dim StrReturn As String

        StrReturn = ClsCheckIn.GetVendorListForCheckIn(VendorName, OrderingStatus)

        Return StrReturn

    End Function
    ''' <summary>
    ''' Same pass-through as GetVendorListForCheckIn but routed to the matching suffixed list helper
    ''' in ClsCheckIn.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorListForCheckIn_Symeto(ByVal VendorName As String, ByVal OrderingStatus As String) As String

        Dim StrReturn As String

        StrReturn = ClsCheckIn.GetVendorListForCheckIn_Symeto(VendorName, OrderingStatus)

        Return StrReturn

    End Function
    ''' <summary>
    ''' Same pass-through as GetVendorListForCheckIn but routed to the matching suffixed list helper
    ''' in ClsCheckIn.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorListForCheckIn_Weltarex(ByVal VendorName As String, ByVal OrderingStatus As String) As String

        Dim StrReturn As String

        StrReturn = ClsCheckIn.GetVendorListForCheckIn_Weltarex(VendorName, OrderingStatus)

        Return StrReturn

    End Function
    ''' <summary>
    ''' OptionToken picks the search: 1 treats SearchValue as a vendor ID, 2 as a booth value, and
    ''' anything else returns "No Vendor". Only the vendor branch validates its input, using the
    ''' same Val-then-IsNumeric order as GetVendorForCheckIn.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckInVendor(ByVal SearchValue As String, ByVal DeviceID As String, ByVal OptionToken As String) As String
        Dim StrReturn As String
        ' The string token is compared with the Integer case values, so it is converted to a
        ' number for the match rather than compared as text.
        Select Case OptionToken
            Case 1
                If Val(SearchValue) = 0 Then
                    StrReturn = "Please enter a valid Vendor ID"
                    Return StrReturn
                End If
                If Not IsNumeric(SearchValue) Then
                    StrReturn = "Please enter a valid numeric Vendor ID"
                    Return StrReturn
                End If
                StrReturn = ClsCheckIn.ProcessVendorCheckIN(SearchValue, DeviceID)
            Case 2
                ' Booth check-in gets SearchValue as entered; no numeric check applies on this
                ' branch.
                StrReturn = ClsCheckIn.ProcessBoothCheckIn(SearchValue, DeviceID)

            Case Else
                StrReturn = "No Vendor"

        End Select
        ' Assigning to the function name sets the value returned when the function ends.
        CheckInVendor = StrReturn
    End Function
    ''' <summary>
    ''' SelectedBoothsInfo holds entries separated by "æ", and each entry holds fields separated by
    ''' "Œ" with a type code first. "B" entries are checked in through the plain booth list, while
    ''' "R" and "RO" entries go to the two reserved-booth helpers before that.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckInVendor_Weltarex(ByVal SearchValue As String, ByVal DeviceID As String, ByVal OptionToken As String, ByVal PaymentAmt As String, ByVal SelectedBoothsInfo As String, ByVal StrUserID As String) As String
        Dim StrReturn As String = ""
        Dim ArrReservedBoothInfo() As String = New String() {}
        Dim ArrROBoothInfo() As String = New String() {}
        ' An empty SelectedBoothsInfo splits into one empty entry, which the loop skips, so all
        ' three collections stay empty.
        Dim SelectedBoothInfoArr As String() = SelectedBoothsInfo.Split("æ")
        For index As Integer = 0 To SelectedBoothInfoArr.Length - 1
            If Not SelectedBoothInfoArr(index).ToString() = "" Then
                ' Field 0 is the type code and, for "B" entries, field 1 is the booth number.
                ' Codes other than "B", "R" and "RO" are ignored.
                Dim GridDetails As String() = SelectedBoothInfoArr(index).ToString().Split("Œ")
                If GridDetails(0).ToString().Trim() = "B" Then
                    ' StrReturn also serves as the comma-joined booth accumulator until the Select
                    ' below. For example, "BŒ12æBŒ14" yields "12,14".
                    If (Not StrReturn = "") Then
                        StrReturn = StrReturn & "," & GridDetails(1).ToString().Trim()
                    Else
                        StrReturn = GridDetails(1).ToString().Trim()
                    End If
                ElseIf GridDetails(0).ToString().Trim() = "R" Then
                    ' The array grows by one slot per match and stores the whole raw entry, so the
                    ' reserved helper receives every field, not just the booth number.
                    Array.Resize(ArrReservedBoothInfo, ArrReservedBoothInfo.Length + 1)
                    ArrReservedBoothInfo(ArrReservedBoothInfo.Length - 1) = SelectedBoothInfoArr(index)
                ElseIf GridDetails(0).ToString().Trim() = "RO" Then
                    Array.Resize(ArrROBoothInfo, ArrROBoothInfo.Length + 1)
                    ArrROBoothInfo(ArrROBoothInfo.Length - 1) = SelectedBoothInfoArr(index)
                End If
            End If
        Next

        ' The booth string is parsed whatever the token is, but only option 1 uses the results.
        ' Option 2 does a booth check-in from SearchValue alone.
        Select Case OptionToken
            Case 1
                ' On a validation failure the message replaces the accumulated booth list, so no
                ' booths are checked in.
                If Val(SearchValue) = 0 Then
                    StrReturn = "Please enter a valid Vendor ID"
                    Return StrReturn
                End If
                If Not IsNumeric(SearchValue) Then
                    StrReturn = "Please enter a valid numeric Vendor ID"
                    Return StrReturn
                End If
                Dim ReservedBoothStatus As Boolean = False
                Dim ROBoothStatus As Boolean = False
                Dim IsWithReserveBooths As Boolean = False
                ' newBooth starts at 0 and noOfFund at 1. The same variables go to both reserved
                ' calls, so any change the first call makes through them reaches the second.
                Dim newBooth As Int64 = 0
                Dim noOfFund As Integer = 1
                ' When there are no "R" entries, this step counts as successful so that the later
                ' steps still run.
                If (ArrReservedBoothInfo.Length > 0) Then
                    IsWithReserveBooths = True
                    ReservedBoothStatus = ClsCheckIn.Weltarex_CheckInVendorReserved(SearchValue, DeviceID, PaymentAmt, StrUserID, ArrReservedBoothInfo, newBooth, noOfFund)
                Else
                    ReservedBoothStatus = True
                End If
                ' "RO" entries are processed only after the "R" step succeeded.
                ' IsWithReserveBooths tells that call whether "R" entries were handled in this
                ' same request.
                If (ArrROBoothInfo.Length > 0 And ReservedBoothStatus = True) Then
                    ROBoothStatus = ClsCheckIn.Weltarex_CheckInVendorReservedOnly(SearchValue, DeviceID, PaymentAmt, StrUserID, ArrROBoothInfo, newBooth, IsWithReserveBooths, noOfFund)
                Else
                    ROBoothStatus = True
                End If

                ' With plain booths and both reserved steps successful, the booth list is checked
                ' in. With no plain booths and both steps successful, a fixed success message is
                ' returned. If either step failed, the generic error message is returned and plain
                ' booths are skipped.
                If (Not StrReturn = "" And ReservedBoothStatus = True And ROBoothStatus = True) Then
                    StrReturn = ClsCheckIn.ProcessVendorCheckIN_Weltarex(SearchValue, DeviceID, StrReturn)
                ElseIf (ReservedBoothStatus = True And ROBoothStatus = True And StrReturn = "") Then
                    StrReturn = "Vendor Checked in Successfully"
                Else
                    StrReturn = "Error while Checking In the Vendor "
                End If
            Case 2
                StrReturn = ClsCheckIn.ProcessBoothCheckIn(SearchValue, DeviceID)

            Case Else
                StrReturn = "No Vendor"

        End Select
        CheckInVendor_Weltarex = StrReturn
    End Function
    ''' <summary>
    ''' The numeric check applies only when OptionToken is exactly "1". Unlike the check-in methods
    ''' there is no Val test, so "0" passes through; other tokens send SearchValue unchecked.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCheckInDetails(ByVal SearchValue As String, ByVal OptionToken As String) As String
        Dim StrReturn As String

        If OptionToken.Equals("1") Then
            If Not IsNumeric(SearchValue) Then
                StrReturn = "Please enter a valid numeric Vendor ID"
                Return StrReturn
            End If
        End If

        StrReturn = ClsVendors.GetCheckInDetails(SearchValue, OptionToken)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Same token-"1" numeric check as GetCheckInDetails, then the matching suffixed lookup in
    ''' ClsVendors.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCheckInDetails_Belvilio(ByVal SearchValue As String, ByVal OptionToken As String) As String
        Dim StrReturn As String

        If OptionToken.Equals("1") Then
            If Not IsNumeric(SearchValue) Then
                StrReturn = "Please enter a valid numeric Vendor ID"
                Return StrReturn
            End If
        End If

        StrReturn = ClsVendors.GetCheckInDetails_Belvilio(SearchValue, OptionToken)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Same token-"1" numeric check as GetCheckInDetails, then the matching suffixed lookup in
    ''' ClsVendors.
    ''' </summary>
    <WebMethod()> _
      Public Function GetCheckInDetails_Symeto(ByVal SearchValue As String, ByVal OptionToken As String) As String
        Dim StrReturn As String

        If OptionToken.Equals("1") Then
            If Not IsNumeric(SearchValue) Then
                StrReturn = "Please enter a valid numeric Vendor ID"
                Return StrReturn
            End If
        End If

        StrReturn = ClsVendors.GetCheckInDetails_Symeto(SearchValue, OptionToken)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Booth check-in with a payment amount. Nothing is validated here and the helper's Boolean is
    ''' the whole result.
    ''' </summary>
    <WebMethod()> _
    Public Function Coliseum_CheckInBooth(ByVal BoothNumber As String, ByVal DeviceId As String, ByVal PaymentAmount As String, ByVal UserId As String) As Boolean
        Return ClsCheckIn.Coliseum_CheckInBooth(BoothNumber, DeviceId, PaymentAmount, UserId)
    End Function
    ''' <summary>
    ''' Vendor check-in with a payment amount. Nothing is validated here and the helper's Boolean is
    ''' returned unchanged.
    ''' </summary>
    <WebMethod()> _
    Public Function Coliseum_CheckInVendor(ByVal VendorId As String, ByVal DeviceId As String, ByVal PaymentAmount As String, ByVal UserId As String) As Boolean
        Return ClsCheckIn.Coliseum_CheckInVendor(VendorId, DeviceId, PaymentAmount, UserId)
    End Function
    ''' <summary>
    ''' Takes both a payment amount and a paid amount and passes them, in that order, to the helper,
    ''' which returns the Boolean result.
    ''' </summary>
    <WebMethod()> _
    Public Function Symeto_CheckInBooth(ByVal BoothNumber As String, ByVal DeviceId As String, ByVal PaymentAmount As String, ByVal PaidAmount As String, ByVal UserId As String) As Boolean
        Return ClsCheckIn.Symeto_CheckInBooth(BoothNumber, DeviceId, PaymentAmount, PaidAmount, UserId)
    End Function
    ''' <summary>
    ''' Unlike its booth counterpart this returns a string, and it passes BoothExcluded through
    ''' unparsed to the helper.
    ''' </summary>
    <WebMethod()> _
    Public Function Symeto_CheckInVendor(ByVal VendorId As String, ByVal DeviceId As String, ByVal PaymentAmount As String, ByVal PaidAmount As String, ByVal UserId As String, ByVal BoothExcluded As String) As String
        Dim result As String = ClsCheckIn.Symeto_CheckInVendor(VendorId, DeviceId, PaymentAmount, PaidAmount, UserId, BoothExcluded)
        Return result


    End Function
#End Region

#Region "Booth Details"
    ''' <summary>
    ''' Booth status for a rental date and part, built entirely by ClsBoothStatus; the date string
    ''' is not parsed here.
    ''' </summary>
    <WebMethod()> _
    Public Function Booth_Status(ByVal RentalDate As String, ByVal PartId As String) As String

        Dim StrReturn As String

        StrReturn = ClsBoothStatus.Booth_Status(RentalDate, PartId)

        Return StrReturn

    End Function

    ''' <summary>
    ''' Same inputs as Booth_Status, but the helper variant also includes vendor balances in the
    ''' returned string.
    ''' </summary>
    <WebMethod()> _
    Public Function Booth_Status_WithVenBal(ByVal RentalDate As String, ByVal PartId As String) As String

        Dim StrReturn As String

        StrReturn = ClsBoothStatus.Booth_Status_WithVenBal(RentalDate, PartId)

        Return StrReturn

    End Function

    ''' <summary>
    ''' Passes Status and ZeroOutRefund through as strings. Their allowed values and any refund
    ''' effect are decided in ClsBoothStatus.MarkAbsentee.
    ''' </summary>
    <WebMethod()> _
    Public Function MarkAbsentee(ByVal UserId As String, ByVal PCName As String, ByVal BoothNumber As String, ByVal Status As String, ByVal BoothDate As String, ByVal ZeroOutRefund As String) As String

        Dim StrReturn As String

        StrReturn = ClsBoothStatus.MarkAbsentee(UserId, PCName, BoothNumber, Status, BoothDate, ZeroOutRefund)

        Return StrReturn

    End Function
    ''' <summary>
    ''' Removes booked booths for a date through ClsBoothStatus. The user and PC name go along with
    ''' the request, and the result string is the helper's.
    ''' </summary>
    <WebMethod()> _
    Public Function DeleteBookedBooths(ByVal UserId As String, ByVal PCName As String, ByVal BoothNumber As String, ByVal BoothDate As String) As String

        Dim StrReturn As String

        StrReturn = ClsBoothStatus.DeleteBookedBooths(UserId, PCName, BoothNumber, BoothDate)

        Return StrReturn

    End Function
#End Region

#Region "Payments"
    ''' <summary>
    ''' Last-name search done entirely by ClsPayments; an empty name is passed through as is.
    ''' </summary>
    <WebMethod()> _
    Public Function LastNameSearch(ByVal LastName As String) As String
        Dim StrReturn As String

        StrReturn = ClsPayments.LastNameSearch(LastName)
        Return StrReturn

    End Function
    ''' <summary>
    ''' Builds one colon-joined line: vendor info, booked booths, balance, late fee, total and fee
    ''' flag. An invalid or unknown vendor, or any exception, returns a single message instead.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorDue(ByVal Vendor_ID As String) As String
        Dim VendorBalance As String = String.Empty
        Dim StrReturnInfo As String = String.Empty
        Dim StrValue As String() = Nothing
        Dim Str_ValidateVendor As String = String.Empty
        Dim LateFeeString As String = String.Empty
        Dim BoothInfoString As String = String.Empty
        Dim LateFeeAmount As String = String.Empty
        Try
            ' Only Val is checked, so "0", "-3" and "abc" are rejected, while "12abc" passes and
            ' the full string goes to the lookups.
            If (Val(Vendor_ID) <= 0) Then
                VendorBalance = "Invalid Customer code; Please enter a valid Customer code"
                Return VendorBalance
            End If
            ' Besides serving as the existence test, this result becomes the first field of the
            ' returned line.
            Str_ValidateVendor = ClsGeneral.ValidateVendorID(Vendor_ID)
            If Str_ValidateVendor = "False" Or IsNothing(Str_ValidateVendor) Then
                StrReturnInfo = "There are no Vendor in database by this ID"
                VendorBalance = StrReturnInfo
                Return VendorBalance
            End If
            'Get all booked booth for the selected Vendor
            BoothInfoString = ClsTransactions.GetAllBookedBooths(Vendor_ID)

            ' A null or empty booth list is replaced by a message, so the second field is never
            ' blank.
            If String.IsNullOrEmpty(BoothInfoString) Then BoothInfoString = "No Booths booked for this day"

            VendorBalance = ClsVendors.GetVendorBalanceDue(Vendor_ID)
            ' If the vendor passed validation but has no balance row, the not-found message is
            ' returned instead of a partial line.
            If VendorBalance = "False" Or IsNothing(VendorBalance) Then
                StrReturnInfo = "There are no Vendor in database by this ID"
            Else
                'Remove neg sign infront of Vendor Balance
                VendorBalance = CDbl(VendorBalance) * -1
                'Check if Late Fee is applicable
                Dim ApplicableLateFee As Boolean = ClsVendors.IsLateFeeApplicable

                ' The negated balance makes an amount owed positive. For example, "-42.5" becomes
                ' 42.5 and can attract a fee, while a credit of "10" becomes -10 and gets "0.00".
                If Val(VendorBalance) > 0 And ApplicableLateFee Then
                    'get LateFee if Vendor Balance is greater than 0
                    LateFeeString = ClsVendors.GetVendorLateFee(Vendor_ID)
                    ' Only the text before the first colon of the late-fee string is used as the
                    ' amount.
                    StrValue = LateFeeString.Split(":")
                    LateFeeAmount = StrValue(0)
                Else
                    LateFeeAmount = "0.00"
                End If
                ' For example, a 42.5 balance and a 5 fee give
                ' "<vendor>:<booths>:$42.50:$5.00:$47.50:True". FormatCurrency uses the server
                ' culture's currency format, and booth text containing colons would shift the
                ' later fields for clients that split on ":".
                StrReturnInfo = Str_ValidateVendor & ":" & BoothInfoString & ":" & FormatCurrency(VendorBalance, 2, , True) & ":" & FormatCurrency(Val(LateFeeAmount), 2, True) & ":" & FormatCurrency(Val(VendorBalance) + Val(LateFeeAmount), 2, , True) & ":" & ApplicableLateFee
            End If
        Catch ex As Exception
            ' Any exception in the steps above is written, with its full text, to the general
            ' monthly log under the vendor ID, and the client gets only the apology message.
            ClsGeneral.LogEntry(Vendor_ID & " >> GetVendorDue: " & ex.ToString(), appSettings("LogFile") & "MobilRental Log\MRA_GENERAL_" & Format(Now(), "MMM").ToUpper() & ".txt")
            StrReturnInfo = "User inconvenience regretted !"
        End Try

        ' Every non-early path returns through StrReturnInfo, whether it holds the built line, the
        ' not-found message or the apology.
        VendorBalance = StrReturnInfo
        Return VendorBalance
    End Function
    ''' <summary>
    ''' Returns all payments due as built by ClsPayments; the service adds no filter.
    ''' </summary>
    <WebMethod()> _
    Public Function PaymentsDue() As String
        Dim StrReturn As String

        StrReturn = ClsPayments.GetAllPaymentsDue()
        Return StrReturn
    End Function
    ''' <summary>
    ''' Same as PaymentsDue, but ClsPayments builds the list for outside booths only.
    ''' </summary>
    <WebMethod()> _
    Public Function OutsidePaymentsDue() As String
        Dim StrReturn As String

        StrReturn = ClsPayments.GetAllOutsideBoothsPaymentsDue()
        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns every vendor with a balance; ActiveVendorWithBalance below narrows this to active
    ''' vendors.
    ''' </summary>
    <WebMethod()> _
    Public Function AllVendorWithBalance() As String
        Dim StrReturn As String

        StrReturn = ClsVendorNotes.GetAllVendorsWithBalance()
        Return StrReturn
    End Function
    <WebMethod()> _
    Public Function ActiveVendorWithBalance() As String
        Dim StrReturn As String

        StrReturn = ClsVendorNotes.GetActiveVendorWithBalance()
        Return StrReturn
    End Function

    ''' <summary>
    ''' Deletes one note by its sequence ID, with no check here that Seq_ID is numeric.
    ''' </summary>
    <WebMethod()> _
    Public Function DeleteVendorNotes(ByVal Seq_ID As String) As String
        Dim StrReturn As String

        StrReturn = ClsVendorNotes.DeleteVendorNotes(Seq_ID)
        Return StrReturn
    End Function
    ''' <summary>
    ''' Val rejects a zero or non-numeric ID first, then a zero amount, then a partly numeric ID. So
    ''' vendor "12x" with amount "0" gets the amount message. A negative amount such as "-5" passes
    ''' all three checks.
    ''' </summary>
    <WebMethod()> _
    Public Function MakeCashPayments(ByVal Vendor_ID As String, ByVal VendorName As String, ByVal Paid_Amount As String, ByVal PaidMode As Integer, ByVal InstrumentNo As String, ByVal UserID As String, ByVal DeviceID As String, ByVal CCTransactionType As String) As String
        Dim StrReturn As String

        If Val(Vendor_ID) = 0 Then
            StrReturn = "Please enter a valid Vendor ID"
            Return StrReturn
        End If
        If Val(Paid_Amount) = 0 Then
            StrReturn = "Please enter a valid Amount"
            Return StrReturn
        End If

        If Not IsNumeric(Vendor_ID) Then
            StrReturn = "Please enter a valid numeric Vendor ID"
            Return StrReturn
        End If

        ' A missing instrument number is stored as "0", so the payment helper never receives an
        ' empty or null value.
        If String.IsNullOrEmpty(InstrumentNo) Then InstrumentNo = "0"

        StrReturn = ClsPayments.ProcessPaymentNew(Vendor_ID, VendorName, Paid_Amount, PaidMode, InstrumentNo, UserID, DeviceID, CCTransactionType)

        Return StrReturn

    End Function
    ''' <summary>
    ''' Forwards 22 card-terminal transaction fields, all strings, to ClsPaymentGateway in the same
    ''' order. A swapped argument would still compile, so the order must match the helper's
    ''' signature exactly.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveVerifoneUnsaved(ByVal TranID As String, ByVal OrderID As String, ByVal OpenEdgeTransType As String, ByVal CardType As String, ByVal CardNumber As String, ByVal EntryLegend As String, ByVal EntryMethod As String, ByVal approvalCode As String, ByVal ResponseCode As String, ByVal ResponseMessage As String, ByVal ReceiptMessage As String, ByVal PCName As String, ByVal UserName As String, ByVal Amount As String, ByVal Card As String, ByVal ProcessStatus As String, ByVal AIDName As String, ByVal TVR As String, ByVal ATC As String, ByVal TSI As String, ByVal RESPCD As String, ByVal strTotalAmt As String) As String
        Dim StrReturn As String

        StrReturn = ClsPaymentGateway.SaveVerifoneUnsaved(TranID, OrderID, OpenEdgeTransType, CardType, CardNumber, EntryLegend, EntryMethod, approvalCode, ResponseCode, ResponseMessage, ReceiptMessage, PCName, UserName, Amount, Card, ProcessStatus, AIDName, TVR, ATC, TSI, RESPCD, strTotalAmt)

        Return StrReturn
    End Function
#End Region
#End Region

#Region "QBR"
    ''' <summary>
    ''' Lists booths open on one market day. Every filter, including BoothNotIn, goes to
    ''' ClsQuickBoothRental unparsed.
    ''' </summary>
    <WebMethod()> _
    Public Function ListAvailableBooths(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailableBooths(MarketDay, BoothNumber, PartName, BoothNotIn)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Adds a second market day to the single-day listing; both days go to the helper as strings.
    ''' </summary>
    <WebMethod()> _
      Public Function ListAvailableBoothsMulti(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String, ByVal MarketDay1 As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailableBoothsMulti(MarketDay, BoothNumber, PartName, BoothNotIn, MarketDay1)

        Return StrReturn
    End Function

    ''' <summary>
    ''' Same parameters as the multi-day listing but routed to the daily helper in
    ''' ClsQuickBoothRental.
    ''' </summary>
    <WebMethod()> _
    Public Function ListAvailableBoothsDaily(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String, ByVal MarketDay1 As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailableBoothsDaily(MarketDay, BoothNumber, PartName, BoothNotIn, MarketDay1)

        Return StrReturn
    End Function
    ''' <summary>
    ''' The misspelled "Availabel" is the operation name that clients call. Renaming the method
    ''' changes the service contract and breaks existing callers.
    ''' </summary>
    <WebMethod()> _
    Public Function ListAvailabelBoothsWeekly(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal strSelectedMarketDayCodes As String, ByVal strSelectedMarketDays As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailabelBoothsWeekly(cboRentalStartPeriod, cboRentalEndPeriod, strSelectedMarketDayCodes, strSelectedMarketDays, BoothNumber, PartName, BoothNotIn)

        Return StrReturn
    End Function
    ''' <summary>
    ''' The public name says "CombinedWeekly" but the helper called is ListAvailabelBoothsCWeekly.
    ''' </summary>
    <WebMethod()> _
        Public Function ListAvailabelBoothsCombinedWeekly(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal strSelectedMarketDayCodes As String, ByVal strSelectedMarketDays As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailabelBoothsCWeekly(cboRentalStartPeriod, cboRentalEndPeriod, strSelectedMarketDayCodes, strSelectedMarketDays, BoothNumber, PartName, BoothNotIn)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Same parameters as the weekly listing, passed to the monthly helper in ClsQuickBoothRental.
    ''' </summary>
    <WebMethod()> _
    Public Function ListAvailabelBoothsMonthly(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal strSelectedMarketDayCodes As String, ByVal strSelectedMarketDays As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailabelBoothsMonthly(cboRentalStartPeriod, cboRentalEndPeriod, strSelectedMarketDayCodes, strSelectedMarketDays, BoothNumber, PartName, BoothNotIn)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Unlike the other period listings, this one takes no market-day codes or booth number, only
    ''' the period, part name and exclusions.
    ''' </summary>
    <WebMethod()> _
        Public Function ListAvailabelBoothsCMonthlyFirstMonday(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailabelBoothsCMonthlyFirstMonday(cboRentalStartPeriod, cboRentalEndPeriod, PartName, BoothNotIn)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Same parameters as ListAvailabelBoothsMonthly, routed to the combined-monthly helper.
    ''' </summary>
    <WebMethod()> _
        Public Function ListAvailabelBoothsCMonthly(ByVal cboRentalStartPeriod As String, ByVal cboRentalEndPeriod As String, ByVal strSelectedMarketDayCodes As String, ByVal strSelectedMarketDays As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailabelBoothsCMonthly(cboRentalStartPeriod, cboRentalEndPeriod, strSelectedMarketDayCodes, strSelectedMarketDays, BoothNumber, PartName, BoothNotIn)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Outside-booth listing. The public name capitalises "OutSide" but the helper's name does not.
    ''' </summary>
    <WebMethod()> _
    Public Function ListAvailableBoothsOutSideBooths(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String, ByVal MarketDay1 As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.ListAvailableBoothsOutsideBooths(MarketDay, BoothNumber, PartName, BoothNotIn, MarketDay1)

        Return StrReturn
    End Function

    ''' <summary>
    ''' Same five parameters as ListAvailableBoothsMulti, routed to the ShowAvailableBooths helper.
    ''' </summary>
    <WebMethod()> _
    Public Function ShowAvailableBooths(ByVal MarketDay As String, ByVal BoothNumber As String, ByVal PartName As String, ByVal BoothNotIn As String, ByVal MarketDay1 As String) As String
        Dim StrReturn As String


        StrReturn = ClsQuickBoothRental.ShowAvailableBooths(MarketDay, BoothNumber, PartName, BoothNotIn, MarketDay1)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns market days and parts for the single-day rental screen, built by
    ''' ClsQuickBoothRental.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMarketDetails() As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.GetMarketDaysAndParts()

        Return StrReturn
    End Function


    ''' <summary>
    ''' Multi-day counterpart of GetMarketDetails, built by its own helper.
    ''' </summary>
    <WebMethod()> _
      Public Function GetMarketDetailsMulti() As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.GetMarketDaysAndPartsMulti()

        Return StrReturn
    End Function
    ''' <summary>
    ''' Outside-booth counterpart of GetMarketDetails, built by its own helper.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMarketDetailsOutSideBooths() As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.GetMarketDaysAndPartsOutSideBooths()

        Return StrReturn
    End Function
    ''' <summary>
    ''' Looks up a vendor ID by name for outside booths; the name is passed as entered.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorIdByVendorNameForOutSideBooths(ByVal StrVendorName As String) As String
        Dim StrReturn As String

        StrReturn = ClsVendors.GetVendorIdByVendorNameForOutSideBooths(StrVendorName)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns the next market day exactly as ClsQuickBoothRental formats it.
    ''' </summary>
    <WebMethod()> _
    Public Function GetNextMarketDay() As String
        Dim StrReturn As String

        StrReturn = ClsQuickBoothRental.GetNextMarketDay()

        Return StrReturn
    End Function
    ''' <summary>
    ''' Rechecks the single booth just before saving. "0" and "-1" come back as is, "1" saves, and
    ''' any other status returns an empty string without saving.
    ''' </summary>
    <WebMethod()> _
    Public Function Save_QBOR(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal CCTransactionType As String) As String
        Dim StrReturn As String = ""
        Dim AvailablityStatus As String

        AvailablityStatus = ClsQuickBoothRental.RecheckBoothAvailablity(BoothNumber, RentalDate)
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            StrReturn = ClsQuickBoothRental.Save_QBOR(VendorId, VendorName, RentalDate, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, CCTransactionType)
        End If
        Return StrReturn

    End Function

    ''' <summary>
    ''' Each entry in BookingList, separated by ";", is rechecked before anything is saved. The
    ''' first entry that comes back "0" or "-1" stops the call, so either all listed booths are free
    ''' or nothing is saved.
    ''' </summary>
    <WebMethod()> _
    Public Function Save_QBOR_Daily(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal OtherItemBooths As String, ByVal CCTransactionType As String) As String
        Dim StrReturn As String
        Dim AvailablityStatus As String
        Dim strBoothNo As String
        Dim strBoothDate As String
        Dim BookingListnew As String
        Dim BookingInfo As String()
        Dim BookingListInfo As String()
        BookingListnew = BookingList.ToString()
        BookingListnew = BookingListnew.Trim()
        Dim BookingCounter As Integer
        StrReturn = ""
        AvailablityStatus = "0"
        ' Each entry is split on ":". Field 0 is the booth number and field 2 the date; field 1 is
        ' not read here. Every non-blank entry therefore needs at least three fields.
        BookingInfo = BookingListnew.Split(";"c)
        If Not BookingList.ToString().Equals("") Then
            For BookingCounter = 0 To BookingInfo.Length - 1
                BookingListInfo = BookingInfo(BookingCounter).Split(":"c)
                ' Blank entries, such as the one after a trailing ";", are skipped. For example,
                ' "A12:x:D1;A13:x:D2;" makes two availability checks.
                If Not BookingListInfo(0).Trim().ToString().Equals("") Then
                    strBoothNo = BookingListInfo(0).ToString().Trim()
                    strBoothDate = BookingListInfo(2).ToString().Trim()
                    AvailablityStatus = ClsQuickBoothRental.RecheckBoothAvailablity(strBoothNo, strBoothDate)
                    If (AvailablityStatus = "0") Then
                        StrReturn = "0"
                        Return StrReturn
                    ElseIf (AvailablityStatus = "-1") Then
                        StrReturn = "-1"
                        Return StrReturn
                    End If
                End If
            Next
        Else
            ' An empty list skips the rechecks and saves directly. The emptiness test uses the
            ' untrimmed value, so a list of only spaces splits to one blank entry, makes no check,
            ' and returns "0" without saving.
            AvailablityStatus = "1"
        End If
        ' After the loop the status is the last checked booth's result, which is "1" when every
        ' check passed.
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            StrReturn = ClsQuickBoothRental.Save_QBOR_Daily(VendorId, VendorName, RentalDate, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, BookingList, OtherItemBooths, CCTransactionType)
        End If
        Return StrReturn
    End Function

    ''' <summary>
    ''' Same recheck-then-save flow as Save_QBOR_Daily. PaidAmount is also forwarded, to the
    ''' payments variant of the save helper.
    ''' </summary>
    <WebMethod()> _
    Public Function Save_QBOR_Daily_With_Payments(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal OtherItemBooths As String, ByVal CCTransactionType As String, ByVal PaidAmount As String) As String
        Dim StrReturn As String
        Dim AvailablityStatus As String
        Dim strBoothNo As String
        Dim strBoothDate As String
        Dim BookingListnew As String
        Dim BookingInfo As String()
        Dim BookingListInfo As String()
        BookingListnew = BookingList.ToString()
        BookingListnew = BookingListnew.Trim()
        Dim BookingCounter As Integer
        StrReturn = ""
        AvailablityStatus = "0"
        BookingInfo = BookingListnew.Split(";"c)
        If Not BookingList.ToString().Equals("") Then
            For BookingCounter = 0 To BookingInfo.Length - 1
                BookingListInfo = BookingInfo(BookingCounter).Split(":"c)
                If Not BookingListInfo(0).Trim().ToString().Equals("") Then
                    strBoothNo = BookingListInfo(0).ToString().Trim()
                    strBoothDate = BookingListInfo(2).ToString().Trim()
                    AvailablityStatus = ClsQuickBoothRental.RecheckBoothAvailablity(strBoothNo, strBoothDate)
                    If (AvailablityStatus = "0") Then
                        StrReturn = "0"
                        Return StrReturn
                    ElseIf (AvailablityStatus = "-1") Then
                        StrReturn = "-1"
                        Return StrReturn
                    End If
                End If
            Next
        Else
            AvailablityStatus = "1"
        End If
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            StrReturn = ClsQuickBoothRental.Save_QBOR_Daily_With_Payments(VendorId, VendorName, RentalDate, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, BookingList, OtherItemBooths, CCTransactionType, PaidAmount)
        End If
        Return StrReturn
    End Function
    ''' <summary>
    ''' Same recheck-then-save flow as Save_QBOR_Daily, ending in the outside-booth save helper,
    ''' which also receives VenPaidAmt.
    ''' </summary>
    <WebMethod()> _
    Public Function Save_QBOR_Daily_OutSideBooths(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal OtherItemBooths As String, ByVal CCTransactionType As String, ByVal VenPaidAmt As String) As String
        Dim StrReturn As String
        Dim AvailablityStatus As String
        Dim strBoothNo As String
        Dim strBoothDate As String
        Dim BookingListnew As String
        Dim BookingInfo As String()
        Dim BookingListInfo As String()
        BookingListnew = BookingList.ToString()
        BookingListnew = BookingListnew.Trim()
        Dim BookingCounter As Integer
        StrReturn = ""
        AvailablityStatus = "0"
        BookingInfo = BookingListnew.Split(";"c)
        If Not BookingList.ToString().Equals("") Then
            For BookingCounter = 0 To BookingInfo.Length - 1
                BookingListInfo = BookingInfo(BookingCounter).Split(":"c)
                If Not BookingListInfo(0).Trim().ToString().Equals("") Then
                    strBoothNo = BookingListInfo(0).ToString().Trim()
                    strBoothDate = BookingListInfo(2).ToString().Trim()
                    AvailablityStatus = ClsQuickBoothRental.RecheckBoothAvailablity(strBoothNo, strBoothDate)
                    If (AvailablityStatus = "0") Then
                        StrReturn = "0"
                        Return StrReturn
                    ElseIf (AvailablityStatus = "-1") Then
                        StrReturn = "-1"
                        Return StrReturn
                    End If
                End If
            Next
        Else
            AvailablityStatus = "1"
        End If
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            StrReturn = ClsQuickBoothRental.Save_QBOR_Daily_OutSideBoothsSave(VendorId, VendorName, RentalDate, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, BookingList, OtherItemBooths, CCTransactionType, VenPaidAmt)
        End If
        Return StrReturn
    End Function

    ''' <summary>
    ''' Same per-entry recheck as Save_QBOR_Daily but with no empty-list branch. An empty or blank
    ''' BookingList leaves the status at "0", so the call returns "0" without saving.
    ''' </summary>
    <WebMethod()> _
      Public Function Save_QBOR_Multi(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String) As String
        Dim StrReturn As String
        Dim AvailablityStatus As String
        Dim strBoothNo As String
        Dim strBoothDate As String
        Dim BookingListnew As String
        Dim BookingInfo As String()
        Dim BookingListInfo As String()
        BookingListnew = BookingList.ToString()
        BookingListnew = BookingListnew.Trim()
        Dim BookingCounter As Integer
        StrReturn = ""
        AvailablityStatus = "0"
        BookingInfo = BookingListnew.Split(";"c)
        For BookingCounter = 0 To BookingInfo.Length - 1
            BookingListInfo = BookingInfo(BookingCounter).Split(":"c)
            If Not BookingListInfo(0).Trim().ToString().Equals("") Then
                strBoothNo = BookingListInfo(0).ToString().Trim()
                strBoothDate = BookingListInfo(2).ToString().Trim()
                AvailablityStatus = ClsQuickBoothRental.RecheckBoothAvailablity(strBoothNo, strBoothDate)
                If (AvailablityStatus = "0") Then
                    StrReturn = "0"
                    Return StrReturn
                ElseIf (AvailablityStatus = "-1") Then
                    StrReturn = "-1"
                    Return StrReturn
                End If
            End If
        Next
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            StrReturn = ClsQuickBoothRental.Save_QBOR_Multi(VendorId, VendorName, RentalDate, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, BookingList)
        End If
        Return StrReturn
    End Function

#End Region

#Region "QOR"
    ''' <summary>
    ''' Returns the item list for quick other-item rentals, built by ClsQuickOtherItem.
    ''' </summary>
    <WebMethod()> _
    Public Function QOR_ItemsList() As String
        Dim StrReturn As String

        StrReturn = ClsQuickOtherItem.QOR_ItemsList()

        Return StrReturn

    End Function
    ''' <summary>
    ''' Daily counterpart of QOR_ItemsList, built by its own helper.
    ''' </summary>
    <WebMethod()> _
    Public Function QOR_ItemsList_Daily() As String
        Dim StrReturn As String

        StrReturn = ClsQuickOtherItem.QOR_ItemsList_Daily()

        Return StrReturn
    End Function
    ''' <summary>
    ''' Saves an item rental with no booth or vendor ID, only the vendor name. Quantity and charge
    ''' go through as strings, unchecked.
    ''' </summary>
    <WebMethod()> _
    Public Function QOR_ItemSave(ByVal UserId As String, ByVal VendorName As String, ByVal PCName As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String) As String
        Dim StrReturn As String

        StrReturn = ClsQuickOtherItem.QOR_ItemSave(UserId, VendorName, PCName, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference)

        Return StrReturn

    End Function
#End Region

#Region "QVR"

    ''' <summary>
    ''' Returns card settings from ClsGeneral as a string, with no parameters and no formatting
    ''' here.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCCDetails() As String
        Dim StrReturn As String

        StrReturn = ClsGeneral.GetCCDetails()

        Return StrReturn
    End Function

    ''' <summary>
    ''' Maps an RFID value to a vendor ID; the tag string is passed through unchanged.
    ''' </summary>
    <WebMethod()> _
   Public Function GetVendorIDForRFID(ByVal strRFID As String) As String
        Dim StrReturn As String

        StrReturn = ClsGeneral.GetVendorIDForRFID(strRFID)

        Return StrReturn
    End Function

    ''' <summary>
    ''' Returns the configured RFID read distance as a string; any conversion is left to the caller.
    ''' </summary>
    <WebMethod()> _
    Public Function GetRFIDReadDistance() As String
        Dim StrReturn As String

        StrReturn = ClsGeneral.GetRFIDReadDistance()

        Return StrReturn
    End Function

#End Region

#Region "Check Out"
    ''' <summary>
    ''' Returns the vendor ID that ClsGeneral provides for quick daily rentals.
    ''' </summary>
    <WebMethod()> _
    Public Function QuickDailyVendorId() As String
        Dim StrReturn As String

        StrReturn = ClsGeneral.QuickDailyVendorId()

        Return StrReturn

    End Function
    ''' <summary>
    ''' Checks a vendor's on-hold state; unlike GetVendorData, the ID is not validated here.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckOnHoldVendor(ByVal Vendor_ID As String) As String
        Dim StrReturn As String

        StrReturn = ClsGeneral.CheckOnHoldVendor(Vendor_ID)

        Return StrReturn

    End Function
    ''' <summary>
    ''' Releases a held vendor through ClsGeneral, again without checking the ID here.
    ''' </summary>
    <WebMethod()> _
    Public Function ReleaseOnHoldVendor(ByVal Vendor_ID As String) As String
        Dim StrReturn As String

        StrReturn = ClsGeneral.ReleaseOnHoldVendor(Vendor_ID)

        Return StrReturn

    End Function
#End Region

#Region "Vendor Notes"
    ''' <summary>
    ''' Uses the same Val-then-IsNumeric checks as GetVendorForCheckIn before calling the kiosk data
    ''' helper with the product filter.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorData(ByVal Vendor_ID As String, ByVal Product As String) As String
        Dim StrReturn As String

        If Val(Vendor_ID) = 0 Then
            StrReturn = "Please enter a valid Vendor ID"
            Return StrReturn
        End If
        If Not IsNumeric(Vendor_ID) Then
            StrReturn = "Please enter a valid numeric Vendor ID"
            Return StrReturn
        End If

        StrReturn = ClsGeneral.GetVendorDataForKiosk(Vendor_ID, Product)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns the notes for a vendor, with no check here that the ID is numeric.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorNotes(ByVal Vendor_ID As String) As String
        Dim StrReturn As String

        StrReturn = ClsVendorNotes.GetVendorNotes(Vendor_ID)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Saves a note, its image string and the user name; the image text is passed through without
    ''' decoding or size checks.
    ''' </summary>
    <WebMethod()> _
    Public Function InsertVendorNotes(ByVal Vendor_ID As String, ByVal VendorNotes As String, ByVal StrImage As String, ByVal UserName As String) As String
        Dim strSaveResult As String

        strSaveResult = ClsVendorNotes.InsertVendorNotes(Vendor_ID, VendorNotes, StrImage, UserName)

        Return strSaveResult
    End Function

    ''' <summary>
    ''' Fetches a business license photo by VerNo and returns the helper's string as is.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadBusLicensePhoto(ByVal VerNo As String) As String
        Dim StrReturn As String

        StrReturn = ClsVendorNotes.LoadBusLicensePhoto(VerNo)

        Return StrReturn
    End Function

#End Region

#Region "Generic"
    ''' <summary>
    ''' clsGeneral and ClsGeneral name the same class, because Visual Basic identifiers are not
    ''' case-sensitive.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMarketInfo(ByVal UserId As String) As String
        Dim StrReturn As String

        StrReturn = clsGeneral.GetMarketInfo(UserId)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns the market name that clsGeneral.FetchMarketName provides.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMarketName() As String
        Dim StrReturn As String

        StrReturn = clsGeneral.FetchMarketName()
        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns the shopper zip value from clsGeneral; no parameters are needed.
    ''' </summary>
    <WebMethod()> _
    Public Function GetShopperZip() As String
        Dim StrReturn As String

        StrReturn = clsGeneral.GetShopperZip()
        Return StrReturn
    End Function
#End Region

#Region "Market Walk Through"

    ''' <summary>
    ''' SortOrder is passed through unchecked; ClsVendors decides which orders it accepts.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadAllVendors(ByVal SortOrder As String) As String
        Dim StrReturn As String

        StrReturn = ClsVendors.LoadAllVendors(SortOrder)

        Return StrReturn

    End Function

#End Region


#Region "VendorDirectory"

#Region " VENDOR DIRECTORY CHANGES"

    ''' <summary>
    ''' Returns an XmlDocument, which the service writes into the response as XML rather than as a
    ''' delimited string.
    ''' </summary>
    <WebMethod()> _
    Public Function VendorDirectory_CompanySearch(ByVal CompanyName As String) As XmlDocument
        Return clsVendorDirectory.VD_CompanySearch(CompanyName)
    End Function

    ''' <summary>
    ''' Unlike its neighbours in this region, this returns a string instead of an XmlDocument.
    ''' </summary>
    <WebMethod()> _
    Public Function MarketDays() As String
        Dim StrReturn As String
        StrReturn = clsVendorDirectory.VD_MarketDays()
        Return StrReturn
    End Function

    ''' <summary>
    ''' Product search with an extra filter string, both passed unparsed; the result is XML.
    ''' </summary>
    <WebMethod()> _
    Public Function VendorDirectory_SearchVendorByProduct(ByVal Product_Name As String, ByVal FilterData As String) As XmlDocument
        Return clsVendorDirectory.VD_SearchVendorByProduct(Product_Name, FilterData)
    End Function

    <WebMethod()> _
    Public Function VendorDirectory_ProductsList(ByVal Product_Name As String) As XmlDocument
        Return clsVendorDirectory.VD_ProductsList(Product_Name)
    End Function

    <WebMethod()> _
    Public Function VendorDirectory_VendorsList(ByVal Vendor_Name As String) As XmlDocument
        Return clsVendorDirectory.VD_VendorsList(Vendor_Name)
    End Function

    ''' <summary>
    ''' Returns a booth's coordinates as one string, formatted by clsVendorDirectory.
    ''' </summary>
    <WebMethod()> _
    Public Function VendorDirectory_GetLatAndLong(ByVal BoothNumber As String) As String
        Return clsVendorDirectory.VD_GetLatAndLong(BoothNumber)
    End Function

#End Region

#End Region
#Region "Market Walk Through"
    ''' <summary>
    ''' Returns the list of market walk-throughs built by clsMarketWalkThrough.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadMarketWalkThroughs() As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.LoadMarketWalkThrough()


        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns the walk-through reasons; "Resons" is the spelling used by both this operation and
    ''' the helper.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadMarketWalkThroughResons() As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.LoadMarketWalkThroughResons()

        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns walk-through data with no filter parameters.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadWalkThroughData() As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.LoadWalkThroughData()

        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns the walk-through setup details from clsMarketWalkThrough.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadWalkThroughSetupDetails() As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.LoadWalkThroughSetupDetails()

        Return StrReturn
    End Function
    ''' <summary>
    ''' VendorId is typed Long here, unlike the string IDs elsewhere, so a value that is not an
    ''' integer cannot be bound to this call.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadWalkThroughNotes(ByVal VendorId As Long, ByVal BoothNum As String) As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.LoadMarketWalkThroughNotes(VendorId, BoothNum)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Saves the walk-through rows held in StringList. Iscompleted and WalkID go through as strings
    ''' for the helper to interpret.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveWalkThroughData(ByVal StringList As String, ByVal Str_MW_UserID As String, ByVal strAndroidDevId As String, ByVal Iscompleted As String, ByVal WalkID As String) As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.SaveWalkThroughData(StringList, Str_MW_UserID, strAndroidDevId, Iscompleted, WalkID)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Saves one observation, including its image string, under an existing WalkID.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveWalkThroughObservationDetails(ByVal WalkID As String, ByVal StrVenId As String, ByVal StrVendorName As String, ByVal StrBoothNum As String, ByVal StrViolation As String, ByVal StrMRNotes As String, ByVal StrImage As String, ByVal Str_MW_UserID As String) As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.SaveWalkThroughObservationDetails(WalkID, StrVenId, StrVendorName, StrBoothNum, StrViolation, StrMRNotes, StrImage, Str_MW_UserID)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Saves the walk-through header for a user, device and WalkID.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveWalkThroughHeader(ByVal Str_MW_UserID As String, ByVal strAndroidDevId As String, ByVal WalkID As String) As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.SaveWalkThroughHeader(Str_MW_UserID, strAndroidDevId, WalkID)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns one walk-through photo by serial number, as a string.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadMarketWalkThroughPhoto(ByVal SerNo As String) As String
        Dim strReturn As String

        strReturn = clsMarketWalkThrough.LoadMarketWalkThroughPhoto(SerNo)

        Return strReturn
    End Function
    ''' <summary>
    ''' Passes 12 fine and payment fields, including the transaction ID, type and instrument number,
    ''' to the helper in the same order; none are checked here.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveMarketWalkThroughFine(ByVal OtherItemID As String, ByVal OtherItemCatID As String, ByVal VendorID As String, ByVal BoothNum As String, ByVal OtherItemCharge As String, ByVal PaidAmount As String, ByVal UserId As String, ByVal DeviceID As String, ByVal PaymentMode As String, ByVal Str_VerisignTransactionId As String, ByVal Str_VerisignTransactionType As String, ByVal Str_InstrumentNo As String) As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.SaveMarketWalkThroughFine(OtherItemID, OtherItemCatID, VendorID, BoothNum, OtherItemCharge, PaidAmount, UserId, DeviceID, PaymentMode, Str_VerisignTransactionId, Str_VerisignTransactionType, Str_InstrumentNo)

        Return StrReturn

    End Function

    ''' <summary>
    ''' Returns the violation cut-off for an item, looked up by the item's name rather than its ID.
    ''' </summary>
    <WebMethod()> _
    Public Function GetItemViolationCutOff(ByVal OtherItemName As String) As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.GetItemViolationCutOff(OtherItemName)

        Return StrReturn
    End Function
    ''' <summary>
    ''' Returns an item's details, again looked up by name.
    ''' </summary>
    <WebMethod()> _
    Public Function GetOtherItemDetails(ByVal OtherItemName As String) As String
        Dim StrReturn As String

        StrReturn = clsMarketWalkThrough.GetOtherItemDetails(OtherItemName)

        Return StrReturn
    End Function

#End Region
#Region "Shopper Admission"
    ''' <summary>
    ''' TransDate.ToString() returns the same text, but a Nothing TransDate throws before the helper
    ''' runs.
    ''' </summary>
    <WebMethod()> _
    Public Function ShopperLoadCategoryCharges(ByVal TransDate As String) As String
        Dim StrReturn As String

        StrReturn = ClsShoperAdmission.ShopperLoadCategoryCharges(TransDate.ToString())

        Return StrReturn

    End Function

    ''' <summary>
    ''' ReasonForNegativeQty suggests negative quantities are accepted. Quantity, charge and zip are
    ''' all passed through unchecked.
    ''' </summary>
    <WebMethod()> _
    Public Function ShopperAdmissionTicketSaveTicket(ByVal UserId As String, ByVal PCname As String, ByVal SACategoryID As String, ByVal Quantity As String, ByVal SACategoryCharge As String, ByVal ReasonForNegativeQty As String, ByVal ZipCode As String) As String
        Dim StrReturn As String

        StrReturn = ClsShoperAdmission.ShopperAdmissionTicket_Save(UserId, PCname, SACategoryID, Quantity, SACategoryCharge, ReasonForNegativeQty, ZipCode)
        Return StrReturn
    End Function

#End Region
#Region " NEW SHOP SCAN"

    ''' <summary>
    ''' Returns the next market day for the shop scan screen, from ClsShoperAdmission.
    ''' </summary>
    <WebMethod()> _
    Public Function GetNextMarketDayShop() As String
        Dim StrReturn As String

        StrReturn = ClsShoperAdmission.GetNextMarketDayShop()

        Return StrReturn
    End Function

#End Region

#Region " ANDROID DEVICE ACCESS"


    ''' <summary>
    ''' Returns the device names from ClsGeneral, assigned through the function name.
    ''' </summary>
    <WebMethod()> _
    Public Function GetDeviceNames() As String
        Dim Result As String
        Result = ClsGeneral.GetDeviceNames
        GetDeviceNames = Result
    End Function

    ''' <summary>
    ''' Returns the modules a named device can use.
    ''' </summary>
    <WebMethod()> _
    Public Function GetDeviceAccessibleModule(ByVal DeviceName As String) As String
        Dim Result As String
        Result = ClsGeneral.GetDeviceAccessibleModule(DeviceName)
        GetDeviceAccessibleModule = Result
    End Function

    ''' <summary>
    ''' Same device-name input as GetDeviceAccessibleModule but a separate module lookup in
    ''' ClsGeneral.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMRAccessibleModule(ByVal DeviceName As String) As String
        Dim Result As String
        Result = ClsGeneral.GetMRAccessibleModule(DeviceName)
        GetMRAccessibleModule = Result
    End Function


    ''' <summary>
    ''' Saves module access for one device name. UpdateString is not parsed here.
    ''' </summary>
    <WebMethod()> _
     Public Function SaveAndroidDeviceAccess(ByVal UpdateString As String, ByVal DeviceName As String) As String
        Dim Result As String
        Result = ClsGeneral.SaveAndroidDeviceAccess(UpdateString, DeviceName)
        Return Result
    End Function


#End Region

#Region " Weekly Rentals"


    ''' <summary>
    ''' Returns market days and parts for weekly rentals, built by ClsWeeklyRental.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMarketDetailsWeekly() As String
        Dim StrReturn As String

        StrReturn = ClsWeeklyRental.GetMarketDaysAndPartsWeekly()

        Return StrReturn
    End Function

    ''' <summary>
    ''' Loc_TransDate is typed Date, so the end period is worked out from a parsed date and the
    ''' rental type string.
    ''' </summary>
    <WebMethod()> _
    Public Function LoadEndPeroid(ByVal strRentaltype As String, ByVal Loc_TransDate As Date) As String
        Dim Result As String
        Result = ClsWeeklyRental.LoadEndPeroid(strRentaltype, Loc_TransDate)
        Return Result
    End Function

    ''' <summary>
    ''' The status is fixed at "1", so this always calls the weekly save. Unlike the daily saves,
    ''' booth availability is not rechecked here.
    ''' </summary>
    <WebMethod()> _
     Public Function Save_Weekly(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal hidSelectedMarketDays As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String
        Dim StrReturn As String
        Dim AvailablityStatus As String
        Dim BookingListnew As String
        Dim selectedmkds As String
        selectedmkds = hidSelectedMarketDays
        BookingListnew = BookingList.ToString()
        BookingListnew = BookingListnew.Trim()
        StrReturn = ""
        AvailablityStatus = "1"
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            ' hidSelectedMarketDays is passed twice, once directly and once through selectedmkds,
            ' which holds the same value.
            StrReturn = ClsWeeklyRental.Save_Weekly(VendorId, VendorName, RentalDate, hidSelectedMarketDays, selectedmkds, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, BookingList, StrQORBoothNo, CCTransactionType)
        End If
        Return StrReturn
    End Function

    ''' <summary>
    ''' Same fixed-status flow as Save_Weekly, calling ClsWeeklyRental.Save_CWeekly with the market
    ''' days passed twice.
    ''' </summary>
    <WebMethod()> _
        Public Function Save_CWeekly(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal hidSelectedMarketDays As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String
        Dim StrReturn As String
        Dim AvailablityStatus As String
        Dim BookingListnew As String
        Dim selectedmkds As String
        selectedmkds = hidSelectedMarketDays
        BookingListnew = BookingList.ToString()
        BookingListnew = BookingListnew.Trim()
        StrReturn = ""
        AvailablityStatus = "1"
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            StrReturn = ClsWeeklyRental.Save_CWeekly(VendorId, VendorName, RentalDate, hidSelectedMarketDays, selectedmkds, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, BookingList, StrQORBoothNo, CCTransactionType)
        End If
        Return StrReturn

    End Function

#End Region


#Region "VENDOR TAB"
    ''' <summary>
    ''' Returns the data the vendor create screen needs, as one string from ClsVendors.
    ''' </summary>
    <WebMethod()> _
    Public Function GetDetailsForVendorCreate() As String
        Dim StrReturn As String

        StrReturn = ClsVendors.GetDetailsForVendorCreate()

        Return StrReturn

    End Function

    ''' <summary>
    ''' Passes all twelve vendor fields, including ProductString and Primary, to the helper in
    ''' order. No field is validated here.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveVendorDetails(ByVal Vendor_ID As String, ByVal Vendor_Name As String, ByVal Vendor_Address As String, ByVal Vendor_City As String, ByVal Vendor_State As String, ByVal Vendor_ZipCode As String, _
                                      ByVal Vendor_Telephone As String, ByVal Vendor_CellPhone As String, ByVal Vendor_DLNum As String, ByVal Vendor_DLExp As String, ByVal ProductString As String, ByVal Primary As String) As String
        Dim StrReturn As String

        StrReturn = ClsVendors.SaveVendorDetails(Vendor_ID, Vendor_Name, Vendor_Address, Vendor_City, Vendor_State, Vendor_ZipCode, Vendor_Telephone, Vendor_CellPhone, Vendor_DLNum, Vendor_DLExp, ProductString, Primary)

        Return StrReturn
    End Function

    ''' <summary>
    ''' Returns a vendor's details by ID; the ID is not checked to be numeric.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVendorDetails(ByVal strVendorID As String) As String
        Dim StrReturn As String

        StrReturn = ClsVendors.GetVendorDetails(strVendorID)

        Return StrReturn
    End Function

#End Region

#Region "MonthlyRentals"
    ''' <summary>
    ''' Returns market days and parts for monthly rentals, built by ClsMonthlyRental.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMarketDetailsMonthly() As String
        Dim StrReturn As String

        StrReturn = ClsMonthlyRental.GetMarketDaysAndPartsMonthly()

        Return StrReturn
    End Function

    ''' <summary>
    ''' Same fixed-status flow as Save_Weekly. The save always reaches
    ''' ClsMonthlyRental.Save_Monthly, with no availability recheck.
    ''' </summary>
    <WebMethod()> _
 Public Function Save_Monthly(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal hidSelectedMarketDays As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String
        Dim StrReturn As String
        Dim AvailablityStatus As String
        Dim BookingListnew As String
        Dim selectedmkds As String
        selectedmkds = hidSelectedMarketDays
        BookingListnew = BookingList.ToString()
        BookingListnew = BookingListnew.Trim()
        StrReturn = ""
        AvailablityStatus = "1"
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            StrReturn = ClsMonthlyRental.Save_Monthly(VendorId, VendorName, RentalDate, hidSelectedMarketDays, selectedmkds, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, BookingList, StrQORBoothNo, CCTransactionType)
        End If
        Return StrReturn
    End Function
#End Region

#Region "CMonthlyRentals"
    ''' <summary>
    ''' Calls the same helper as GetMarketDetailsMonthly, so both operations return identical data.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMarketDetailsCMonthly() As String
        Dim StrReturn As String

        StrReturn = ClsMonthlyRental.GetMarketDaysAndPartsMonthly()

        Return StrReturn
    End Function
    ''' <summary>
    ''' Same fixed-status flow, ending in ClsMonthlyRental.Save_CMonthly with the selected market
    ''' days passed twice.
    ''' </summary>
    <WebMethod()> _
    Public Function Save_CMonthly(ByVal VendorId As String, ByVal VendorName As String, ByVal RentalDate As String, ByVal PCName As String, ByVal UserId As String, ByVal BoothNumber As String, ByVal BoothCharge As String, ByVal RentalChargeId As String, ByVal Quantity As String, ByVal ItemCharge As String, ByVal ModeOfPayment As String, ByVal ChequeNumber As String, ByVal Reference As String, ByVal BookingList As String, ByVal hidSelectedMarketDays As String, ByVal StrQORBoothNo As String, ByVal CCTransactionType As String) As String
        Dim StrReturn As String
        Dim AvailablityStatus As String
        Dim BookingListnew As String
        Dim selectedmkds As String
        selectedmkds = hidSelectedMarketDays
        BookingListnew = BookingList.ToString()
        BookingListnew = BookingListnew.Trim()
        StrReturn = ""
        AvailablityStatus = "1"
        If (AvailablityStatus = "0") Then
            StrReturn = "0"
        ElseIf (AvailablityStatus = "-1") Then
            StrReturn = "-1"
        ElseIf (AvailablityStatus = "1") Then
            StrReturn = ClsMonthlyRental.Save_CMonthly(VendorId, VendorName, RentalDate, hidSelectedMarketDays, selectedmkds, PCName, UserId, BoothNumber, BoothCharge, RentalChargeId, Quantity, ItemCharge, ModeOfPayment, ChequeNumber, Reference, BookingList, StrQORBoothNo, CCTransactionType)
        End If
        Return StrReturn
    End Function
#End Region
End Class
