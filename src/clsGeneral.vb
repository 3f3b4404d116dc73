Imports System.Data.SqlClient
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text
Imports System.Configuration
Imports System.Web

''' <summary>
''' Shared helpers with no instance state. Each method builds one or more SQL statements, runs them
''' through clsDBFunctions.GetDataSet or ExecuteQuery, or through its own SqlConnection and
''' SqlTransaction for writes. It then flattens the result rows into a delimited string, a number,
''' or a status text for the caller.
''' </summary>
Public Class clsGeneral

  ''' <summary>
  ''' Read once, when the class is first touched. SaveAndroidDeviceAccess, UpdateDeviceAccessModule
  ''' and RegisterDevice open their own connections from it, so a changed Web.config entry only
  ''' takes effect after the application reloads.
  ''' </summary>
  Public Shared connectionstring As String = ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
  Public Shared connection As New SqlConnection(connectionstring)

  Private Shared dstData As Object
  ''' <summary>
  ''' Returns 1 for expired or undeterminable and 0 only when an ExpiryDate entry is found whose
  ''' date is still in the future. Both the key and the value of each License row are stored
  ''' encrypted in columns 0 and 1, and both are decrypted before they are compared.
  ''' </summary>
  Public Shared Function GetAppExpiryDate() As Integer
    'Expiry Date Check Code starts here
    Dim adp As SqlDataAdapter
    Dim ds As New DataSet
    Dim cmd As New SqlCommand
    Dim strsql As New Text.StringBuilder
    Dim dtCurrentSysDate As DateTime = System.DateTime.Now
    Dim encDateStr, decDateStr, key As String
    Dim Trial As Integer
    Dim clsDBFunctions As New clsDBFunctions
    Dim adoFunctions As New clsUtility
    Try
      strsql.Clear()
      strsql.Append(" SELECT * FROM License ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      encDateStr = String.Empty
      key = String.Empty
      If ds.Tables(0).Rows.Count > 0 Then
        For s As Integer = 0 To ds.Tables(0).Rows.Count - 1
          ' clsUtility.Decrypt is given the cipher text together with its length. The result is
          ' trimmed because the comparison with "ExpiryDate" is exact and case-sensitive.
          key = adoFunctions.Decrypt(CStr(ds.Tables(0).Rows(s).Item(0)), Len(ds.Tables(0).Rows(s).Item(0)))
          key = key.Trim
          If key.Equals("ExpiryDate") Then
            encDateStr = adoFunctions.Decrypt(CStr(ds.Tables(0).Rows(s).Item(1)), Len(ds.Tables(0).Rows(s).Item(1)))
            encDateStr = encDateStr.Trim
            ' The comparison is inclusive: at the exact expiry moment the result is already 1.
            ' CDate parses the decrypted text with the current culture, and a value it cannot
            ' parse throws, which the catch turns into 1.
            If dtCurrentSysDate >= CDate(encDateStr) Then
              Return 1
            Else
              Return 0
            End If
          End If
        Next
        ' No License row decrypted to ExpiryDate, so the licence is treated as expired rather than
        ' unlimited.
        Return 1
      Else
        Return 1
      End If
    Catch ex As Exception
      ' Any failure, such as a decrypt error, a bad date or a database error, reports 1, never 0.
      Return 1
    End Try
  End Function
  ''' <summary>
  ''' Returns the names of registered devices whose allow flag reads "True", joined by the separator
  ''' character. For rows (A, True), (B, False) and (C, True) the result is A, the separator, then
  ''' C. With no allowed devices the result is an empty string.
  ''' </summary>
  Public Shared Function GetDeviceNames() As String

    Dim adp As SqlDataAdapter
    Dim ds As New DataSet
    Dim DeviceName As String
    Dim cmd As New SqlCommand
    Dim adoFunctions As New clsUtility
    Dim strsql As New Text.StringBuilder
    Dim strResponse As String = String.Empty
    Dim clsDBFunctions As New clsDBFunctions
    Dim DeviceNames As String = ""
    Dim DeviceAccess As String = ""


    Try

      DeviceNames = ""


      DeviceAccess = ""
      strsql.Clear()
      strsql.Append(" SELECT reg_txt_pcname, reg_bln_allow FROM RegisteredDevices ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        For i As Integer = 0 To ds.Tables(0).Rows.Count - 1

          DeviceName = ds.Tables(0).Rows(i).Item(0)
          ' The allow column is assigned to a String, so a bit value arrives as "True" or "False".
          ' That is why the next line compares text.
          DeviceAccess = ds.Tables(0).Rows(i).Item(1)
          If DeviceAccess.Equals("True") Then
            ' The separator goes in only before the second and later names, so the list never
            ' starts or ends with one.
            If DeviceNames <> "" Then
              DeviceNames = DeviceNames & "Ÿ"
            End If
            DeviceNames = DeviceNames & DeviceName
          End If

        Next
      Else
        DeviceNames = ""
      End If

      Return DeviceNames
    Catch ex As Exception
      Return -"" 'Device Validation Failure
    End Try

  End Function
  ''' <summary>
  ''' Builds a labelled, human-readable list of the module flags stored in AndroidDeviceAccess for
  ''' one device. Each entry is "Label: value" followed by the separator character, and every
  ''' matching row appends its own full block.
  ''' </summary>
  Public Shared Function GetDeviceAccessibleModule(ByVal DeviceName As String) As String
    Dim sql As String
    Dim key As Integer
    Dim str As String
    Dim cmd As New SqlCommand
    Dim dst As New DataSet
    Dim dstData As Object
    Dim ds As New clsDBFunctions
    Dim DailyRentals As String = String.Empty
    Dim key1 As Integer
    Dim CheckIn As String = String.Empty
    Dim Payments As String = String.Empty
    Dim QDR As String = String.Empty
    Dim VendorNotes As String = String.Empty
    Dim Qor As String = String.Empty
    Dim AvailableBooths As String = String.Empty
    Dim BoothStatus As String = String.Empty
    Dim MarketWalkThrough As String = String.Empty
    Dim OutSideBooths As String = String.Empty
    Dim ShopperAdmission As String = String.Empty
    Dim WeeklyRentals As String = String.Empty
    Dim MonthlyRentals As String = String.Empty
    Dim CreateVendor As String = String.Empty
    Dim CheckWeeklyRentals As String = String.Empty
    Dim CombinedMonthlyRentals As String = String.Empty

    str = String.Empty
    key1 = 0
    Try
      sql = ""
      sql = " SELECT ada_bln_DailyRental,ada_bln_MarketWalktrhough,ada_bln_OutSideBooths,ada_bln_ShopperAdmission, ada_bln_WeeklyRental,ada_bln_CreateVendor,ada_bln_MonthlyRental,ada_bln_CombinedWeeklyRental,ada_bln_CheckIn,ada_bln_Payments,ada_bln_QDR,ada_bln_QOR,ada_bln_VendorNotes,ada_bln_AvailableBooths,ada_bln_BoothStatus " & _
              " From AndroidDeviceAccess " & _
              "Where ada_txt_DeviceName ='" & Replace(DeviceName, "'", "''") & "'"

      ds.SQLQuery = sql
      cmd.CommandText = sql
      ' dstData starts as Nothing and is declared Object. The late-bound Tables call below only
      ' works if GetDataSet places a DataSet in it; otherwise it throws, and the error text in the
      ' catch is returned.
      ds.GetDataSet(dstData, cmd)
      If dstData.Tables(0).Rows.Count > 0 Then

        For key = 0 To dstData.Tables(0).Rows.Count - 1 Step 1
          DailyRentals = dstData.Tables(0).Rows(key).Item(0).ToString
          MarketWalkThrough = dstData.Tables(0).Rows(key).Item(1).ToString
          OutSideBooths = dstData.Tables(0).Rows(key).Item(2).ToString
          ShopperAdmission = dstData.Tables(0).Rows(key).Item(3).ToString
          WeeklyRentals = dstData.Tables(0).Rows(key).Item(4).ToString
          CreateVendor = dstData.Tables(0).Rows(key).Item(5).ToString
          MonthlyRentals = dstData.Tables(0).Rows(key).Item(6).ToString
          CheckWeeklyRentals = dstData.Tables(0).Rows(key).Item(7).ToString

          CheckIn = dstData.Tables(0).Rows(key).Item(8).ToString
          Payments = dstData.Tables(0).Rows(key).Item(9).ToString
          QDR = dstData.Tables(0).Rows(key).Item(10).ToString
          Qor = dstData.Tables(0).Rows(key).Item(11).ToString

          VendorNotes = dstData.Tables(0).Rows(key).Item(12).ToString
          AvailableBooths = dstData.Tables(0).Rows(key).Item(13).ToString
          BoothStatus = dstData.Tables(0).Rows(key).Item(14).ToString
          CombinedMonthlyRentals = dstData.Tables(0).Rows(key).Item(14).ToString


          str = str & " Daily Rentals: " & DailyRentals & "/œ" & "" & _
          " Market WalkThrough: " & MarketWalkThrough & "/œ" & _
          " Shopper Admission: " & ShopperAdmission & "/œ" & _
          " Weekly Rentals: " & WeeklyRentals & "/œ" & _
          " Create Vendor: " & CreateVendor & "/œ" & _
          " Monthly Rentals: " & MonthlyRentals & "/œ" & _
          " Combined Weekly Rentals: " & CheckWeeklyRentals & "/œ" & _
          " Check In: " & CheckIn & "/œ" & _
          " Payments: " & Payments & "/œ" & _
          " Quick Daily Rentals: " & QDR & "/œ" & _
          " Quick Other Rentals: " & Qor & "/œ" & _
          " Vendor Notes: " & VendorNotes & "/œ" & _
          " Available Booths: " & AvailableBooths & "/œ" & _
           " Booth Status: " & BoothStatus & "/œ" & _
          " Combined Monthly Rentals: " & CombinedMonthlyRentals & "/œ"

        Next

      Else
        ' With no row for the device, every entry reads 0. This branch writes fourteen labelled
        ' entries, one fewer than the row branch, because it has no Combined Monthly Rentals
        ' entry.
        str = str & " Daily Rentals: " & 0 & "/œ" & _
        " Market WalkThrough: " & 0 & "/œ" & _
        " Shopper Admission: " & 0 & "/œ" & _
        " Weekly Rentals: " & 0 & "/œ" & _
        " Create Vendor: " & 0 & "/œ" & _
        " Monthly Rentals: " & 0 & "/œ" & _
        " Combined Weekly Rentals: " & 0 & "/œ" & _
        " Check In: " & 0 & "/œ" & _
        " Payments: " & 0 & "/œ" & _
        " Quick Daily Rentals: " & 0 & "/œ" & _
        " Quick Other Rentals: " & 0 & "/œ" & _
         " Vendor Notes: " & 0 & "/œ" & _
        " Available Booths: " & 0 & "/œ" & _
         " Booth Status: " & 0 & "/œ"
      End If
    Catch ex As Exception
      ' The error text replaces anything built so far, so callers must check for this message
      ' before splitting on the separator.
      str = "Error occurred while accessing Android Device Module Settings " & vbCrLf & ex.Message
    Finally
      ds = Nothing
    End Try
    Return str
  End Function
  ''' <summary>
  ''' Same query as GetDeviceAccessibleModule, but returns bare values only, each followed by the
  ''' separator, in a fixed order that callers split by position. A found row gives sixteen values,
  ''' including OutSideBooths and CombinedMonthlyRentals; the no-row branch gives fifteen zeros.
  ''' </summary>
  Public Shared Function GetMRAccessibleModule(ByVal DeviceName As String) As String
    Dim sql As String
    Dim key As Integer
    Dim str As String
    Dim cmd As New SqlCommand
    Dim dst As New DataSet
    Dim dstData As Object
    Dim ds As New clsDBFunctions
    Dim DailyRentals As String = String.Empty
    Dim key1 As Integer
    Dim CheckIn As String = String.Empty
    Dim Payments As String = String.Empty
    Dim QDR As String = String.Empty
    Dim VendorNotes As String = String.Empty
    Dim Qor As String = String.Empty
    Dim AvailableBooths As String = String.Empty
    Dim BoothStatus As String = String.Empty
    Dim MarketWalkThrough As String = String.Empty
    Dim OutSideBooths As String = String.Empty
    Dim ShopperAdmission As String = String.Empty
    Dim WeeklyRentals As String = String.Empty
    Dim MonthlyRentals As String = String.Empty
    Dim CreateVendor As String = String.Empty
    Dim CheckWeeklyRentals As String = String.Empty
    Dim CombinedMonthlyRentals As String = String.Empty

    str = String.Empty
    key1 = 0
    Try
      sql = ""
      sql = " SELECT ada_bln_DailyRental,ada_bln_MarketWalktrhough,ada_bln_OutSideBooths,ada_bln_ShopperAdmission, ada_bln_WeeklyRental,ada_bln_CreateVendor,ada_bln_MonthlyRental,ada_bln_CombinedWeeklyRental,ada_bln_CheckIn,ada_bln_Payments,ada_bln_QDR,ada_bln_QOR,ada_bln_VendorNotes,ada_bln_AvailableBooths,ada_bln_BoothStatus " & _
              " From AndroidDeviceAccess " & _
              "Where ada_txt_DeviceName ='" & Replace(DeviceName, "'", "''") & "'"

      ds.SQLQuery = sql
      cmd.CommandText = sql
      ds.GetDataSet(dstData, cmd)
      If dstData.Tables(0).Rows.Count > 0 Then

        For key = 0 To dstData.Tables(0).Rows.Count - 1 Step 1
          DailyRentals = dstData.Tables(0).Rows(key).Item(0).ToString
          MarketWalkThrough = dstData.Tables(0).Rows(key).Item(1).ToString
          OutSideBooths = dstData.Tables(0).Rows(key).Item(2).ToString
          ShopperAdmission = dstData.Tables(0).Rows(key).Item(3).ToString
          WeeklyRentals = dstData.Tables(0).Rows(key).Item(4).ToString
          CreateVendor = dstData.Tables(0).Rows(key).Item(5).ToString
          MonthlyRentals = dstData.Tables(0).Rows(key).Item(6).ToString
          CheckWeeklyRentals = dstData.Tables(0).Rows(key).Item(7).ToString

          CheckIn = dstData.Tables(0).Rows(key).Item(8).ToString
          Payments = dstData.Tables(0).Rows(key).Item(9).ToString
          QDR = dstData.Tables(0).Rows(key).Item(10).ToString
          Qor = dstData.Tables(0).Rows(key).Item(11).ToString

          VendorNotes = dstData.Tables(0).Rows(key).Item(12).ToString
          AvailableBooths = dstData.Tables(0).Rows(key).Item(13).ToString
          BoothStatus = dstData.Tables(0).Rows(key).Item(14).ToString
          CombinedMonthlyRentals = dstData.Tables(0).Rows(key).Item(14).ToString


          ' The order here is the contract with the reader of this string. Inserting or moving a
          ' value shifts every later position.
          str = str & DailyRentals & "/œ" & "" & _
          MarketWalkThrough & "/œ" & _
          OutSideBooths & "/œ" & _
          ShopperAdmission & "/œ" & _
          WeeklyRentals & "/œ" & _
          CreateVendor & "/œ" & _
          MonthlyRentals & "/œ" & _
          CheckWeeklyRentals & "/œ" & _
          CheckIn & "/œ" & _
          Payments & "/œ" & _
          QDR & "/œ" & _
          Qor & "/œ" & _
          VendorNotes & "/œ" & _
          AvailableBooths & "/œ" & _
          BoothStatus & "/œ" & _
          CombinedMonthlyRentals & "/œ"

        Next

      Else
        str = str & "" & 0 & "/œ" & _
        "" & 0 & "/œ" & _
        "" & 0 & "/œ" & _
        "" & 0 & "/œ" & _
        "" & 0 & "/œ" & _
        "" & 0 & "/œ" & _
        0 & "/œ" & _
        0 & "/œ" & _
        0 & "/œ" & _
        0 & "/œ" & _
        0 & "/œ" & _
        0 & "/œ" & _
        0 & "/œ" & _
        0 & "/œ" & _
        0 & "/œ"

      End If
    Catch ex As Exception
      ' On error the whole string becomes a message, so the positional values are absent.
      str = "Error occurred While accessing Android Device Module Settings " & vbCrLf & ex.Message
    Finally
      ds = Nothing
    End Try
    Return str
  End Function
  Public Shared Function SaveAndroidDeviceAccess(ByVal UpdateString As String, ByVal DeviceName As String) As String
    Dim ResponseString As String = String.Empty
    Dim sqlCmd As SqlCommand

    Dim sqlConn As SqlConnection

    Dim UpdateStringArray() As String

    Dim strUpdateString As Text.StringBuilder = New Text.StringBuilder
    Dim strDeviceName, strModuleAccess As String
    Dim cmd As SqlCommand
    ' Each array has 21 slots (indexes 0 to 20). More than 21 pairs throws in the parsing loop,
    ' which rolls back and returns the failure message.
    Dim FieldArray(20) As String
    Dim FieldValueArray(20) As String
    Dim sqlTran As SqlTransaction
    Dim DataArray() As String
    Dim sql As String
    Dim cms As New SqlCommand
    Dim ds As New clsDBFunctions
    Dim dstData As Object

    strDeviceName = String.Empty
    strModuleAccess = String.Empty
    sqlConn = New SqlConnection(connectionstring)
    ' The connection is opened and the transaction begun outside the Try, so a connection failure
    ' reaches the caller as an exception rather than as the failure message.
    sqlConn.Open()
    sqlCmd = sqlConn.CreateCommand()

    sqlTran = sqlConn.BeginTransaction

    sqlCmd.Connection = sqlConn
    sqlCmd.Transaction = sqlTran
    Try
      'Checking records
      sql = " SELECT ada_bln_DailyRental,ada_bln_MarketWalktrhough,ada_bln_ShopperAdmission,ada_bln_WeeklyRental,ada_bln_CreateVendor,ada_bln_MonthlyRental,ada_bln_CombinedWeeklyRental " & _
        "ada_bln_CheckIn,ada_bln_Payments,ada_bln_QDR,ada_bln_QOR,ada_bln_VendorNotes,ada_bln_AvailableBooths,ada_bln_BoothStatus " & _
        "From AndroidDeviceAccess " & _
        "Where ada_txt_DeviceName ='" & Replace(DeviceName, "'", "''") & "'"

      ds.SQLQuery = sql
      cms.CommandText = sql
      ' The existence check runs on cms through clsDBFunctions, and cms is not attached to
      ' sqlTran.
      ds.GetDataSet(dstData, cms)
      UpdateStringArray = UpdateString.Split(";")
      For i As Integer = 0 To UpdateStringArray.Length - 1
        ' A pair without "=" yields a one-element array, so DataArray(1) throws and the whole save
        ' is rolled back.
        DataArray = UpdateStringArray(i).Split("=")
        FieldArray(i) = DataArray(0)
        FieldValueArray(i) = DataArray(1)
      Next
      If dstData.Tables(0).Rows.Count > 0 Then
        'Update section
        strUpdateString.Clear()
        strUpdateString.Append(" UPDATE AndroidDeviceAccess ")
        strUpdateString.Append(" SET ada_bln_DailyRental = @Value0, ada_bln_MarketWalktrhough= @Value1,")
        strUpdateString.Append(" ada_bln_ShopperAdmission = @Value2, ")
        strUpdateString.Append(" ada_bln_WeeklyRental = @Value3,ada_bln_CreateVendor = @Value4,ada_bln_MonthlyRental = @Value5,ada_bln_CombinedWeeklyRental = @Value6, ")

        strUpdateString.Append(" ada_bln_CheckIn = @Value7,ada_bln_Payments = @Value8,ada_bln_QDR = @Value9,ada_bln_QOR = @Value10, ")
        strUpdateString.Append(" ada_bln_VendorNotes = @Value11,ada_bln_AvailableBooths = @Value12,ada_bln_BoothStatus = @Value13 ")
        strUpdateString.Append(" WHERE ada_txt_DeviceName = @DeviceName ")
        sqlCmd.CommandText = strUpdateString.ToString
        ' Exactly fourteen values are bound. Pairs beyond the fourteenth are parsed but ignored.
        For n As Integer = 0 To 13
          ' Slots with no pair hold Nothing; appending "" turns them into empty strings, so
          ' AddWithValue always receives a String.
          sqlCmd.Parameters.AddWithValue("@Value" & n, FieldValueArray(n) & "")
        Next
        sqlCmd.Parameters.AddWithValue("@DeviceName", DeviceName & "")
        sqlCmd.ExecuteNonQuery()
        ResponseString = "Device Access Module successfully updated!"
        ' The commit happens only after the statement succeeds. Any exception before this point
        ' reaches the Rollback in the catch.
        sqlTran.Commit()
      Else
        strUpdateString.Clear()
        ' The insert branch writes the device name first, then the same fourteen positional values
        ' as the update.
        strUpdateString.Append(" Insert into AndroidDeviceAccess ")
        strUpdateString.Append(" (ada_txt_DeviceName,ada_bln_DailyRental, ada_bln_MarketWalktrhough, ada_bln_ShopperAdmission, ")
        strUpdateString.Append("ada_bln_WeeklyRental, ada_bln_CreateVendor, ada_bln_MonthlyRental, ada_bln_CombinedWeeklyRental, ")
        strUpdateString.Append("ada_bln_CheckIn, ada_bln_Payments, ada_bln_QDR, ada_bln_QOR, ada_bln_VendorNotes, ada_bln_AvailableBooths, ada_bln_BoothStatus) ")
        strUpdateString.Append(" VALUES (")
        strUpdateString.Append("@DeviceName,@Value0,@Value1,@Value2,@Value3,@Value4, @Value5,@Value6, ")
        strUpdateString.Append(" @Value7, @Value8,@Value9,@Value10, ")
        strUpdateString.Append(" @Value11,@Value12,@Value13 )")
        sqlCmd.CommandText = strUpdateString.ToString
        For n As Integer = 0 To 13
          sqlCmd.Parameters.AddWithValue("@Value" & n, FieldValueArray(n) & "")
        Next
        sqlCmd.Parameters.AddWithValue("@DeviceName", DeviceName & "")
        sqlCmd.ExecuteNonQuery()
        ResponseString = "Device Access Module successfully updated!"
        sqlTran.Commit()
      End If
    Catch ex As Exception
      ResponseString = "Device Access Module could not be updated at this time. Please try again later."
      sqlTran.Rollback()
    Finally
      ' Closing in Finally releases the connection on both the commit path and the rollback path.
      sqlConn.Close()
    End Try
    Return ResponseString
  End Function
  ''' <summary>
  ''' Looks up the device by the identifier stored in reg_txt_mac and uses only the first matching
  ''' row. It returns the device name, "-2" when the device is registered but not allowed, or "-1"
  ''' when the device is not found or the lookup fails.
  ''' </summary>
  Public Shared Function ValidateDevice(ByVal DeviceId As String) As String

    'Checks if the app is running on a Registered and Allowed Device
    'Returns the Devicename otherwise "" if the device is not Registered
    'or not allowed


    Dim adp As SqlDataAdapter
    Dim ds As New DataSet
    Dim DeviceName As String
    Dim DeviceAccess As String
    Dim cmd As New SqlCommand
    Dim adoFunctions As New clsUtility
    Dim strsql As New Text.StringBuilder
    Dim strResponse As String = String.Empty
    Dim clsDBFunctions As New clsDBFunctions

    DeviceName = String.Empty
    DeviceAccess = String.Empty
    Try
      'Validates by MAC ID rather than by PC name
      strsql.Clear()
      strsql.Append(" SELECT reg_txt_pcname, reg_bln_allow FROM RegisteredDevices ")
      strsql.Append(" WHERE reg_txt_mac = '" & Replace(DeviceId, "'", "''") & "'")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        ' A NULL name cannot be assigned to a String, so it throws here and the result becomes
        ' "-1".
        DeviceName = ds.Tables(0).Rows(0).Item(0)
        DeviceAccess = ds.Tables(0).Rows(0).Item(1)

        If DeviceAccess.Equals("True") Then
          strResponse = DeviceName    'Valid Device
        Else
          ' The Integer is converted implicitly, so callers receive the text "-2". The checks at
          ' 440 and 444 likewise yield "-1".
          strResponse = -2            'Device has not been validated.
        End If
      Else
        strResponse = -1              'Device Validation Failure
      End If

    Catch ex As Exception
      strResponse = -1                'Device Validation Failure
    End Try
    Return strResponse
  End Function
  ''' <summary>
  ''' Returns the colon-separated module string stored for a device name, such as the one
  ''' RegisterDevice composes. An unknown name and a failed query both return an empty string, so
  ''' callers cannot tell the two apart.
  ''' </summary>
  Public Shared Function DeviceModuleSettings(ByVal DeviceName As String) As String

    Dim adp As SqlDataAdapter
    Dim ds As New DataSet
    Dim cmd As New SqlCommand
    Dim adoFunctions As New clsUtility
    Dim strsql As New Text.StringBuilder
    Dim strResponse As String = String.Empty
    Dim clsDBFunctions As New clsDBFunctions

    Try
      strsql.Clear()
      strsql.Append(" SELECT reg_txt_DeviceModules FROM RegisteredDevices ")
      strsql.Append(" WHERE reg_txt_pcname = '" & Replace(DeviceName, "'", "''") & "'")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        strResponse = ds.Tables(0).Rows(0).Item(0)
      End If

    Catch ex As Exception

    End Try
    Return strResponse
  End Function
  ''' <summary>
  ''' Appends one time-stamped line to a log file. Every exception, including a path outside the log
  ''' folder, is swallowed, so logging never interrupts the caller.
  ''' </summary>
  Public Shared Sub LogEntry(ByVal MessageToLog As String, ByVal LogFilePathAndName As String)
    'logs error
    Try
      Dim dtTimeStamp As DateTime = Date.Now
      ' The file name carries the device name the client sends, so a path that leaves the
      ' LogFile folder is not written.
      If Not Path.GetFullPath(LogFilePathAndName).StartsWith(Path.GetFullPath(ConfigurationManager.AppSettings("LogFile") & ".")) Then Exit Sub
      ' Append mode: an existing file grows, and a missing file is created.
      Dim Log As New StreamWriter(LogFilePathAndName, True)

      ' WriteLine adds its own newline after the embedded NewLine, so consecutive entries are
      ' separated by a blank line.
      Log.WriteLine("MobilRental " & dtTimeStamp & " : " & MessageToLog & Environment.NewLine)
      Log.Close()
    Catch ex As Exception
    End Try

  End Sub
  ''' <summary>
  ''' Builds the card-gateway settings string: URL, token and gateway type joined by the separator
  ''' character. For the EDGEEXPRESS type it appends five more fields from sysparms1 (XWebId,
  ''' terminal ID, auth ID, secret, API key). When the market ID is 50 and the fee flag is set, it
  ''' appends the fee percentage as well, for nine fields in all.
  ''' </summary>
  Public Shared Function GetCCDetails() As String

    Dim GatewayURL, accessToken, CCGateWayType, Key, CCDetailString, XCardGateWayDetails, XWebId, AuthID, EEDetailsString, MarketId As String
    Dim ccProcessingFee As String
    Dim adp As SqlDataAdapter
    Dim ds As New DataSet
    Dim cmd As New SqlCommand
    Dim adoFunctions As New clsUtility
    Dim strsql As New Text.StringBuilder
    Dim strRes As String = String.Empty
    Dim clsDBFunctions As New clsDBFunctions
    Dim All As String = String.Empty
    Dim applyCCporcessingFeepercentage As String = String.Empty

    Dim clsTerminalID As String = String.Empty
    Dim clsXWebId As String = String.Empty
    Dim clsAuthId As String = String.Empty
    Dim apiKey As String = String.Empty
    Dim secretKey As String = String.Empty
    XCardGateWayDetails = String.Empty
    GatewayURL = String.Empty
    accessToken = String.Empty
    Key = String.Empty
    CCGateWayType = String.Empty
    XWebId = String.Empty
    EEDetailsString = String.Empty
    AuthID = String.Empty
    CCDetailString = String.Empty
    ccProcessingFee = String.Empty
    ' FetchMarketID is called outside the Try. It returns an empty string on its own errors, so
    ' both market-ID checks below are then false.
    MarketId = FetchMarketID()
    Try
      strsql.Clear()
      strsql.Append(" SELECT spm_txt_AndroidCCURL AS URL, spm_txt_AndroidCCToken AS TokenID, spm_txt_GatewayType as GateWayType ")
      strsql.Append(" FROM sysparms")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        GatewayURL = ds.Tables(0).Rows(0).Item(0)
        accessToken = ds.Tables(0).Rows(0).Item(1)
        CCGateWayType = ds.Tables(0).Rows(0).Item(2)
        CCDetailString = GatewayURL & "§" & accessToken & "§" & CCGateWayType
        ' This is an exact, case-sensitive match. Any other gateway type returns just the three
        ' base fields.
        If CCGateWayType = "EDGEEXPRESS" Then
          strsql.Clear()

          If MarketId.Equals("50") Then
            strsql.Append(" SELECT spm_vch_ExgeExpressTerminalID AS TerminalID, spm_vch_ExgeExpressXWebId AS XWebID, spm_vch_ExgeExpressAuthID as AuthKey, spm_vch_ApiSecret as APISecret,spm_vch_ApiKey as APIKey,spm_bln_ApplyCCporcessingFeepercentage,spm_dbl_CCFeeinPercentage ")
            strsql.Append(" FROM sysparms1")

          Else
            strsql.Append(" SELECT spm_vch_ExgeExpressTerminalID AS TerminalID, spm_vch_ExgeExpressXWebId AS XWebID, spm_vch_ExgeExpressAuthID as AuthKey, spm_vch_ApiSecret as APISecret,spm_vch_ApiKey as APIKey ")
            strsql.Append(" FROM sysparms1")
          End If

          clsDBFunctions.SQLQuery = strsql.ToString
          cmd.CommandText = strsql.ToString()
          ' ds is filled again, and Tables(0) is then read as sysparms1 columns. This relies on
          ' GetDataSet leaving the new result as the first table.
          clsDBFunctions.GetDataSet(ds, cmd)
          If ds.Tables(0).Rows.Count > 0 Then
            clsTerminalID = ds.Tables(0).Rows(0).Item(0)
            clsXWebId = ds.Tables(0).Rows(0).Item(1)
            clsAuthId = ds.Tables(0).Rows(0).Item(2)
            secretKey = ds.Tables(0).Rows(0).Item(3)
            apiKey = ds.Tables(0).Rows(0).Item(4)
            EEDetailsString = clsXWebId & "§" & clsTerminalID & "§" & clsAuthId & "§" & secretKey & "§" & apiKey
          End If

          If MarketId.Equals("50") Then
            ' This is read outside the row-count check. With no sysparms1 row, Rows(0) throws and
            ' the catch returns "0". A DBNull flag also throws when compared with True.
            If ds.Tables(0).Rows(0).Item(5) = True Then
              ccProcessingFee = ds.Tables(0).Rows(0).Item(6)
              EEDetailsString = EEDetailsString & "§" & ccProcessingFee
            End If

          End If
          ' When sysparms1 has no row, EEDetailsString is empty and the result ends with a
          ' trailing separator.
          CCDetailString = CCDetailString & "§" & EEDetailsString
        End If
      Else
        ' No need to set gateway URL and Token
        ' update as per the Gateway type needed for CC Payments
      End If

      Return CCDetailString
    Catch ex As Exception
      ' The Integer 0 becomes the string "0", which is the only error signal callers receive.
      CCDetailString = 0
      Return CCDetailString
    End Try

  End Function
  ''' <summary>
  ''' Returns the card fee percentage when the apply flag in sysparms1 is True, otherwise 0. For
  ''' example, a True flag with a stored 3.5 returns 3.5. There is no Try, so database errors reach
  ''' the caller.
  ''' </summary>
  Public Shared Function GetCreditCardCharge() As Double
    Dim CCProcessingFee As Double
    Dim strSQL As New Text.StringBuilder
    Dim adoFunctions As New clsUtility
    Dim clsDBFunctions As New clsDBFunctions
    Dim cmd As New SqlCommand
    Dim dsCCProce As New DataSet
    CCProcessingFee = 0
    'applying ccporcessingFeepercentage
    strSQL.Clear()

    strSQL.Append(" SELECT spm_bln_ApplyCCporcessingFeepercentage,spm_dbl_CCFeeinPercentage ")
    strSQL.Append(" FROM sysparms1")
    clsDBFunctions.SQLQuery = strSQL.ToString
    cmd.CommandText = strSQL.ToString()
    clsDBFunctions.GetDataSet(dsCCProce, cmd)
    If dsCCProce.Tables(0).Rows.Count > 0 Then
      ' Comparing the column with True requires a non-null flag. A DBNull value throws to the
      ' caller.
      If dsCCProce.Tables(0).Rows(0).Item(0) = True Then
        CCProcessingFee = dsCCProce.Tables(0).Rows(0).Item(1)

      End If
    End If
    Return CCProcessingFee
  End Function
  ''' <summary>
  ''' Returns the item ID used to charge the card fee, guarded by the same apply flag as
  ''' GetCreditCardCharge. It returns 0 when the flag is off or sysparms1 is empty, and lets errors
  ''' propagate.
  ''' </summary>
  Public Shared Function GetCreditCardOtherChargeID() As Integer
    Dim OtherChargeID As Integer

    Dim strsql As New Text.StringBuilder
    Dim adoFunctions As New clsUtility
    Dim clsDBFunctions As New clsDBFunctions
    Dim cmd As New SqlCommand

    Dim dsItemForccFee As New DataSet
    OtherChargeID = 0

    'OtherItemIDforCCFee
    strsql.Clear()

    strsql.Append(" SELECT spm_bln_ApplyCCporcessingFeepercentage,spm_int_OtherItemIDforCCFee ")
    strsql.Append(" FROM sysparms1")
    clsDBFunctions.SQLQuery = strsql.ToString
    cmd.CommandText = strsql.ToString()
    clsDBFunctions.GetDataSet(dsItemForccFee, cmd)
    If dsItemForccFee.Tables(0).Rows.Count > 0 Then
      If dsItemForccFee.Tables(0).Rows(0).Item(0) = True Then
        OtherChargeID = dsItemForccFee.Tables(0).Rows(0).Item(1)
      End If
    End If
    Return OtherChargeID

  End Function
  ''' <summary>
  ''' Strips leading occurrences of the first character of charToRemove. The scan is 1-based and
  ''' stops at the first different character. For ("0", "00123"), the scan stops at cntr = 3 and
  ''' keeps Right(s, 5 - 3 + 1) = "123".
  ''' </summary>
  Public Shared Function trimLeadingChar(ByVal charToRemove As String, ByVal stringToFix As String) As String '
    Dim cntr As Long

    For cntr = 1 To Len(stringToFix) 'look at each char in the string
      ' Only the first character of charToRemove counts. An empty charToRemove compares as "", so
      ' the first character always differs and the string is returned whole.
      If Mid(stringToFix, cntr, 1) <> Left(charToRemove, 1) Then 'can add parm for length if nec
        trimLeadingChar = Right(stringToFix, Len(stringToFix) - cntr + 1) 'remove the char
        Exit Function 'quick exit
      End If
    Next

    'to reach this point, the function didn't exit early, and needed to return empty
    trimLeadingChar = ""
  End Function
  ''' <summary>
  ''' Finds the vendor ID for an RFID code after stripping leading zeros. It returns the ID, an
  ''' empty string when no vendor matches, or "ERROR" when the query fails.
  ''' </summary>
  Public Shared Function GetVendorIDForRFID(ByVal strRFID As String) As String

    Dim adp As SqlDataAdapter
    Dim ds As New DataSet
    Dim cmd As New SqlCommand
    Dim adoFunctions As New clsUtility
    Dim strsql As New Text.StringBuilder
    Dim clsDBFunctions As New clsDBFunctions
    Dim strError As String = String.Empty
    Dim strResponse As String = String.Empty
    Dim strVendorId As String = String.Empty
    Dim strTrimmedRfid As String = String.Empty
    'removing leading zeros
    strTrimmedRfid = trimLeadingChar("0", strRFID)

    Try
      strsql.Clear()
      strsql.Append(" SELECT ven_seq_VendorId")
      strsql.Append(" FROM Vendors where ven_txt_RfidCode='" & Replace(Trim(strTrimmedRfid), "'", "''") & "'")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        strVendorId = ds.Tables(0).Rows(0).Item(0)
      End If
    Catch ex As Exception
      strVendorId = "ERROR"
      Return strVendorId
    End Try
    Return strVendorId
  End Function
  ''' <summary>
  ''' Returns the user ID of an active user with the given name, or "-4" when none matches or the
  ''' query fails. The -4 is converted to text by the String return type.
  ''' </summary>
  Public Shared Function ValidateActiveUser(ByVal Username As String) As String
    Dim strsql As New Text.StringBuilder
    Dim adoFunctions As New clsUtility
    Dim clsDBFunctions As New clsDBFunctions
    Dim cmd As New SqlCommand
    Dim ds As New DataSet
    Dim strError As String = String.Empty
    Dim strResponse As String = String.Empty
    Dim strUserId As String = String.Empty
    Dim strPassword As String = String.Empty

    Try
      strsql.Clear()
      strsql.Append(" SELECT usr_num_UserID AS UserID ")
      strsql.Append(" FROM Users")
      strsql.Append(" WHERE Users.usr_txt_Name = '" & Replace(Username, "'", "''") & "' and usr_bln_active='True'")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)

      If ds.Tables(0).Rows.Count > 0 Then
        strUserId = ds.Tables(0).Rows(0).Item(0)
        strPassword = adoFunctions.DecryptString(strPassword)

      Else
        Return -4
      End If
    Catch ex As Exception
      Return -4
    End Try
    Return strUserId
  End Function
  ''' <summary>
  ''' Returns the RFID read distance from Sysparms as text. It returns "0" when the table is empty,
  ''' the value is NULL (a DBNull cannot be assigned to the String), or the query fails.
  ''' </summary>
  Public Shared Function GetRFIDReadDistance() As String
    Dim strsql As New Text.StringBuilder
    Dim adoFunctions As New clsUtility
    Dim clsDBFunctions As New clsDBFunctions
    Dim cmd As New SqlCommand
    Dim ds As New DataSet
    Dim strError As String = String.Empty
    Dim strResponse As String = String.Empty
    Dim strRFIDReadDistance As String = String.Empty
    Dim strPassword As String = String.Empty

    Try
      strsql.Clear()
      strsql.Append(" SELECT spm_int_RFIDReadDistance")
      strsql.Append(" FROM Sysparms")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)

      If ds.Tables(0).Rows.Count > 0 Then
        strRFIDReadDistance = ds.Tables(0).Rows(0).Item(0)
      Else
        strRFIDReadDistance = "0"
      End If
    Catch ex As Exception
      strRFIDReadDistance = "0"
      Return strRFIDReadDistance
    End Try
    Return strRFIDReadDistance
  End Function
  ''' <summary>
  ''' Checks a login by name. It reads the stored password, decrypts it with
  ''' clsUtility.DecryptString and compares it exactly with the supplied text. It returns the user
  ''' ID on a match and "0" on a mismatch, an unknown name or an error.
  ''' </summary>
  Public Shared Function ValidateUserLogin(ByVal Username As String, ByVal Password As String, ByVal DeviceId As String) As String

    Dim strsql As New Text.StringBuilder
    Dim adoFunctions As New clsUtility
    Dim clsDBFunctions As New clsDBFunctions
    Dim cmd As New SqlCommand
    Dim ds As New DataSet
    Dim strError As String = String.Empty
    Dim strResponse As String = String.Empty
    Dim strUserId As String = String.Empty
    Dim strPassword As String = String.Empty

    Try
      strsql.Clear()
      strsql.Append(" SELECT usr_num_UserID AS UserID, Users.usr_txt_Password AS PassCode ")
      strsql.Append(" FROM Users")
      ' Unlike ValidateActiveUser, this query does not filter on usr_bln_active. Only the first
      ' row with the name is checked.
      strsql.Append(" WHERE Users.usr_txt_Name = '" & Replace(Username, "'", "''") & "' ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        strUserId = ds.Tables(0).Rows(0).Item(0)
        strPassword = ds.Tables(0).Rows(0).Item(1)
        strPassword = adoFunctions.DecryptString(strPassword)
        ' String "=" uses binary comparison by default, so the password check is case-sensitive.
        If strPassword = Password Then
          Return strUserId
        Else
          Return 0

        End If
      Else
        Return 0

      End If

    Catch ex As Exception
      Return 0

    End Try
  End Function
  ''' <summary>
  ''' Lists every registered device with its module string as "name:modules;name:modules". Module
  ''' strings written by RegisterDevice contain colons themselves, so a reader must split each entry
  ''' on its first colon only. Errors are swallowed, and whatever was gathered before the failure is
  ''' still returned.
  ''' </summary>
  Public Shared Function GetDeviceModuleAccess() As String
    ''Fetche all Registered devices and its accssible modules
    Dim strRes As String = String.Empty
    Dim resString1 As String = String.Empty
    Dim cmd As New SqlCommand
    Dim strsql As New Text.StringBuilder
    Dim ds As New DataSet

    Dim clsDBFunctions As New clsDBFunctions
    Dim StrDeviceModules As String = ""
    Dim DeviceModule As String = ""

    Try
      'Retain device list to maintain at CSS
      strsql.Clear()
      strsql.Append(" SELECT reg_txt_pcname, reg_txt_DeviceModules FROM RegisteredDevices ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
          StrDeviceModules = StrDeviceModules & ds.Tables(0).Rows(i).Item(0).ToString() & ":" & ds.Tables(0).Rows(i).Item(1).ToString() & ";"
        Next
      End If
    Catch ex As Exception

    End Try
    Dim strDeviceModuleList As String = String.Empty
    If Len(StrDeviceModules) > 0 Then
      ' Drops the trailing ";" appended after the last device. An empty list stays an empty
      ' string.
      strDeviceModuleList = Left(StrDeviceModules, Len(StrDeviceModules) - 1)
    End If
    Return strDeviceModuleList
  End Function
  ''' <summary>
  ''' The update string has the form "device=modules;device=modules". Each pair becomes one UPDATE
  ''' inside a single transaction, so one bad pair rolls back every pair. A device name with no
  ''' matching row updates nothing and is not an error.
  ''' </summary>
  Public Shared Function UpdateDeviceAccessModule(ByVal UpdateString As String) As String
    'THis method will save the updated device name and available module into the database to each of the registered devices
    Dim ResponseString As String = String.Empty
    Dim sqlCmd As SqlCommand

    Dim sqlConn As SqlConnection

    Dim UpdateStringArray() As String

    Dim strUpdateString As Text.StringBuilder = New Text.StringBuilder
    Dim strDeviceName, strModuleAccess As String

    Dim TransactionEffect As String

    Dim cmd As SqlCommand

    Dim sqlTran As SqlTransaction
    Dim DataArray() As String


    strDeviceName = String.Empty
    strModuleAccess = String.Empty
    sqlConn = New SqlConnection(connectionstring)
    sqlConn.Open()
    sqlCmd = sqlConn.CreateCommand()

    sqlTran = sqlConn.BeginTransaction

    sqlCmd.Connection = sqlConn
    sqlCmd.Transaction = sqlTran

    Try
      UpdateStringArray = UpdateString.Split(";")

      For i As Integer = 0 To UpdateStringArray.Length - 1
        ' An element without "=" makes DataArray(1) throw. A trailing ";" in UpdateString produces
        ' an empty final element and therefore rolls back the whole batch.
        DataArray = UpdateStringArray(i).Split("=")
        strDeviceName = DataArray(0)
        strModuleAccess = DataArray(1)
        strUpdateString.Clear()
        strUpdateString.Append(" UPDATE RegisteredDevices ")
        strUpdateString.Append(" SET reg_txt_DeviceModules = @ModuleAccess ")
        strUpdateString.Append(" WHERE reg_txt_pcname = @DeviceName ")
        sqlCmd.CommandText = strUpdateString.ToString
        ' The same command is reused for each pair. Clearing prevents a second @ModuleAccess and
        ' @DeviceName from being added on the next pass.
        sqlCmd.Parameters.Clear()
        sqlCmd.Parameters.AddWithValue("@ModuleAccess", strModuleAccess)
        sqlCmd.Parameters.AddWithValue("@DeviceName", strDeviceName)
        sqlCmd.ExecuteNonQuery()
      Next
      ResponseString = "Device Access Module successfully updated!"
      ' The commit comes after the loop, so either every pair is saved or none is.
      sqlTran.Commit()
    Catch ex As Exception
      ResponseString = "Device Access Module could not be updated at this time. Please try again later."
      sqlTran.Rollback()
    Finally
      sqlConn.Close()
    End Try

    Return ResponseString
  End Function

  ''' <summary>
  ''' Updates the Public IP which will be used for Remote (Wifi) connection in the web.config file.
  ''' </summary>
  Public Shared Function PublicIP_Update(ByVal PublicIP As String, ByVal PortNumber As String, ByVal SQLInstance As String, ByVal SQLLogin As String, ByVal SQLPassword As String) As Boolean

    '-Initiate Variables
    Dim blnSuccessStatus As Boolean = False         'Success status of update
    ' This is True when Web.config has no connectionStrings/add entry named ConnectionString, in
    ' which case a new element is built.
    Dim blnDataEntryAdd As Boolean = False          '0 = Edit Data Entry // 1 = Add Data Entry
    Dim blnSuccess As Boolean                       'Return value
    '-Set web.config path
    Dim strWebConfigPath As String = HttpContext.Current.Server.MapPath("~/Web.config")
    Dim strName As String
    '-Load configuration file as 'XmlDocument'
    Dim objXmlConfigFile As New XmlDocument()
    Dim strDBDataName = "'Booth Tracker'"
    Dim strDBName = "ConnectionString"

    Try
      'Build the Data Source String
      If Not String.IsNullOrEmpty(PortNumber) Then
        ' The data source is composed as host, then ",port", then "\instance". For port 1433 and
        ' instance INST, the result is "host,1433\INST". Empty parts add nothing.
        PortNumber = "," & PortNumber
      End If
      If Not String.IsNullOrEmpty(SQLInstance) Then
        SQLInstance = "\" & SQLInstance
      End If
      Dim DataSource As String = PublicIP & PortNumber & SQLInstance
      '-Add in config file to xmlDoc object
      objXmlConfigFile.XmlResolver = Nothing
      objXmlConfigFile.Load(strWebConfigPath)
      '*****-Find 'Connection String' key name in the web.config XML file settings
      Dim xmlConnectionString As XmlNodeList = objXmlConfigFile.DocumentElement.SelectNodes(String.Format("connectionStrings/add[@name='{0}']", strDBName))
      blnDataEntryAdd = xmlConnectionString.Count = 0
      Dim xmlNode As XmlNode
      If blnDataEntryAdd Then
        '-New Data Entry
        xmlNode = objXmlConfigFile.CreateNode(XmlNodeType.Element, "add", Nothing)
        Dim xmlAttr As XmlAttribute = objXmlConfigFile.CreateAttribute("name")
        xmlAttr.Value = strDBName
        xmlNode.Attributes.Append(xmlAttr)
        xmlAttr = objXmlConfigFile.CreateAttribute("connectionString")
        ' The new element starts with an empty connection string, so the builder below starts with
        ' no keys.
        xmlAttr.Value = ""
        xmlNode.Attributes.Append(xmlAttr)
        xmlAttr = objXmlConfigFile.CreateAttribute("providerName")
        xmlAttr.Value = "System.Data.SqlClient"
        xmlNode.Attributes.Append(xmlAttr)
      Else
        'Edit Data Entry
        xmlNode = xmlConnectionString(0)
      End If

      '*****-Edit Connection String
      Dim strCurrentConnString As String = xmlNode.Attributes("connectionString").Value
      ' Keys already present in an existing entry, other than the five set below, are kept in the
      ' rebuilt string.
      Dim connectionStringBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder(strCurrentConnString)
      connectionStringBuilder.InitialCatalog = "Booth Tracker"
      connectionStringBuilder.DataSource = DataSource
      connectionStringBuilder.IntegratedSecurity = False
      connectionStringBuilder.UserID = SQLLogin
      connectionStringBuilder.Password = SQLPassword


      xmlNode.Attributes("connectionString").Value = connectionStringBuilder.ConnectionString

      If blnDataEntryAdd Then
        ' If the file has no connectionStrings element, the list is empty, indexing it yields
        ' Nothing, and AppendChild throws. The catch then returns False.
        objXmlConfigFile.DocumentElement.SelectNodes("connectionStrings")(0).AppendChild(xmlNode)
      End If

      '-Save XmlDocument back to the 'Web.Config' file
      objXmlConfigFile.Save(strWebConfigPath)


      '-Assign return value 'true' if code was true
      blnSuccessStatus = True
    Catch ex As Exception
      ' Any failure while loading, editing or saving reports False without detail.
      blnSuccessStatus = False
    End Try
    blnSuccess = blnSuccessStatus
    '-Return return value
    Return blnSuccess
  End Function

  '***********************************************************************************

  Public Shared Function RegisterDevice(ByVal MACAddress As String, ByVal DeviceName As String, ByVal CheckInAccess As String, ByVal PaymentsAccess As String, ByVal QBRAccess As String, ByVal QORAccess As String, ByVal BoothStatusAccess As String, ByVal OMRReports As String) As String 'Registers the Device Name (which is the PC Name) and MAC Address for the calling PC
    ' This local connection is opened, closed and reopened by the method. The catch blocks do not
    ' rethrow, and the connection is closed in each Finally.
    Dim connection As New SqlConnection(connectionstring)
    Dim dtRD As DataTable
    Dim cmd As New SqlCommand
    Dim adp As New SqlDataAdapter
    Dim dst As New DataSet

    Dim strSQL As New Text.StringBuilder
    Dim strResponse As String = String.Empty
    Dim ModuleAccess As String = String.Empty
    Dim errEx As Exception
    ' Opening is outside the Try, so a connection failure reaches the caller as an exception.
    connection.Open()
    cmd.Connection = connection
    Dim sqlTran As SqlTransaction

    Dim regDeviceName As String
    Dim regDate As String
    Try
      strSQL.Clear()
      strSQL.Append(" SELECT reg_txt_pcname, reg_dtm_regdate FROM RegisteredDevices ")
      strSQL.Append(" WHERE reg_txt_mac = @MACAddress ")
      cmd.CommandText = strSQL.ToString
      cmd.CommandType = CommandType.Text
      cmd.Parameters.AddWithValue("@MACAddress", MACAddress)
      adp.SelectCommand = cmd
      adp.Fill(dst)
      ' A device already registered under this MAC is not inserted again. The caller gets a
      ' message with the stored name and the short registration date instead.
      If dst.Tables(0).Rows.Count > 0 Then
        regDeviceName = dst.Tables(0).Rows(0).Item(0).ToString
        ' The stored value is converted to text and parsed back with the current culture before it
        ' is formatted as a short date.
        Dim dtRegDate As DateTime = DateTime.Parse(dst.Tables(0).Rows(0).Item(1))
        regDate = dtRegDate.ToShortDateString()
        strResponse = "Device has been registered under the devcie name " & regDeviceName & " on the " & regDate & ""

      Else

        ' The jump leaves the Try, so Finally still runs and closes the connection. That is why
        ' the connection is opened again at the label.
        GoTo SkipRegister
      End If
    Catch ex As Exception
      strResponse = "Unable to register the device. Exception occurred. Alert MobilRental programmer."
    Finally
      connection.Close()
    End Try
    ' Reached only when the MAC is already registered or the lookup failed.
    Return strResponse

SkipRegister:
    connection.Open()
    sqlTran = connection.BeginTransaction
    cmd.Connection = connection
    cmd.Transaction = sqlTran
    Try

      ' Six flags are joined by colons in a fixed order: check-in, payments, QBR, QOR, booth
      ' status, OMR reports. For example, "1:1:0:0:1:0". Other readers of reg_txt_DeviceModules
      ' depend on this order.
      ModuleAccess = CheckInAccess & ":" & PaymentsAccess & ":" & QBRAccess & ":" & QORAccess & ":" & BoothStatusAccess & ":" & OMRReports
      strSQL.Clear()
      strSQL.Append(" INSERT INTO RegisteredDevices ")
      strSQL.Append(" (reg_txt_mac, reg_txt_pcname, reg_bln_allow, reg_dtm_regdate, reg_txt_DeviceModules) ")
      strSQL.Append(" VALUES ")
      strSQL.Append(" (@MACAddress, @DeviceName, @AllowAccess, @RegistrationDate, @ModuleAccess) ")
      cmd.CommandText = strSQL.ToString
      cmd.CommandType = CommandType.Text
      ' This removes the @MACAddress added for the lookup, so the insert's parameter list holds
      ' each name once.
      cmd.Parameters.Clear()
      cmd.Parameters.AddWithValue("@MACAddress", MACAddress)
      cmd.Parameters.AddWithValue("@DeviceName", DeviceName)
      cmd.Parameters.AddWithValue("@AllowAccess", "True") '**************Default allow access to device
      ' The registration time is the server's local clock.
      cmd.Parameters.AddWithValue("@RegistrationDate", DateTime.Now)
      cmd.Parameters.AddWithValue("@ModuleAccess", ModuleAccess)
      cmd.ExecuteNonQuery()
      cmd.Parameters.Clear()
      sqlTran.Commit()
      strResponse = "Device has been successfully registered. Please login to MobilRental to confirm."
    Catch ex As Exception
      sqlTran.Rollback()
      strResponse = "Unable to register the device. Exception occurred. Alert MobilRental programmer."
    Finally
      connection.Close()
    End Try

    Return strResponse
  End Function
  ''' <summary>
  ''' Finds a receipt ID by the date and time texts and the user. The date and time are embedded as
  ''' SQL literals, and the user ID must convert with CInt. A non-numeric user ID throws and gives
  ''' "0". It returns the first match's ID, or "0" when nothing matches or the query fails.
  ''' </summary>
  Public Shared Function GetAccountReceiptID(ByVal ReceiptDate As String, ByVal ReceiptTime As String, ByVal UserID As String) As String
    Dim strSQL As New Text.StringBuilder
    Dim cmd As New SqlCommand
    Dim ds As New DataSet
    Dim adp As SqlDataAdapter
    Dim ReceiptID As String = String.Empty
    Dim clsDBFunctions As New clsDBFunctions

    Try
      strSQL.Clear()
      strSQL.Append(" SELECT arc_seq_AccountReceiptId ")
      strSQL.Append(" FROM AccountReceipts ")
      strSQL.Append(" WHERE arc_dtm_SystemDate = ")
      strSQL.Append(" CONVERT(VarChar,'" & Replace(ReceiptDate, "'", "''") & "', 121) ")
      strSQL.Append(" AND arc_dtm_SystemTime = ")
      strSQL.Append(" CONVERT(VarChar,'" & Replace(ReceiptTime, "'", "''") & "', 121) ")
      ' CInt rounds a fractional text such as "12.6" to 13 before it is embedded in the SQL.
      strSQL.Append(" AND arc_num_UserID = " & CInt(UserID))


      clsDBFunctions.SQLQuery = strSQL.ToString
      cmd.CommandText = strSQL.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        ReceiptID = ds.Tables(0).Rows(0).Item(0).ToString
      Else
        ReceiptID = 0
      End If
    Catch ex As Exception
      ReceiptID = 0

    End Try
    Return ReceiptID

  End Function
  ''' <summary>
  ''' Same lookup as GetAccountReceiptID, narrowed further by the PC name stored on the receipt.
  ''' </summary>
  Public Shared Function GetAccountReceiptIDByPcName(ByVal ReceiptDate As String, ByVal ReceiptTime As String, ByVal UserID As String, ByVal PCNAME As String) As String
    Dim strSQL As New Text.StringBuilder
    Dim cmd As New SqlCommand
    Dim ds As New DataSet
    Dim adp As SqlDataAdapter
    Dim ReceiptID As String = String.Empty
    Dim clsDBFunctions As New clsDBFunctions

    Try
      strSQL.Clear()
      strSQL.Append(" SELECT arc_seq_AccountReceiptId ")
      strSQL.Append(" FROM AccountReceipts ")
      strSQL.Append(" WHERE arc_dtm_SystemDate = ")
      strSQL.Append(" CONVERT(VarChar,'" & Replace(ReceiptDate, "'", "''") & "', 121) ")
      strSQL.Append(" AND arc_dtm_SystemTime = ")
      strSQL.Append(" CONVERT(VarChar,'" & Replace(ReceiptTime, "'", "''") & "', 121) ")
      strSQL.Append(" AND arc_num_UserID = " & CInt(UserID))
      strSQL.Append(" AND arc_txt_PCName = '" & Replace(PCNAME, "'", "''") & "'")

      clsDBFunctions.SQLQuery = strSQL.ToString
      cmd.CommandText = strSQL.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        ReceiptID = ds.Tables(0).Rows(0).Item(0).ToString
      Else
        ReceiptID = 0
      End If
    Catch ex As Exception
      ReceiptID = 0

    End Try
    Return ReceiptID

  End Function
  ''' <summary>
  ''' Returns the vendor ID configured in Sysparms. If several rows exist, the loop keeps the last
  ''' row's value. An empty table gives "0". Errors are rethrown as a plain Exception that carries
  ''' only the original message.
  ''' </summary>
  Public Shared Function QuickDailyVendorId() As String

    Dim clsDBFunctions As New clsDBFunctions
    Dim ds As New DataSet
    Dim cms As New SqlCommand
    Dim sql As String
    Dim strVendorId As String = String.Empty

    Try

      sql = "SELECT spm_num_VendorId FROM Sysparms"
      clsDBFunctions.SQLQuery = sql
      cms.CommandText = sql
      clsDBFunctions.GetDataSet(ds, cms)

      If ds.Tables(0).Rows.Count > 0 Then
        For i As Integer = 0 To ds.Tables(0).Rows.Count - 1

          strVendorId = ds.Tables(0).Rows(i).Item(0).ToString
        Next
      Else
        strVendorId = 0
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return strVendorId

  End Function
  ''' <summary>
  ''' Returns "hold;note;" for a vendor. An empty or NULL comment is replaced by two spaces so the
  ''' note field is never empty. For example, a held vendor with no comments gives "True;  ;". An
  ''' unknown vendor gives just "False", with no semicolons.
  ''' </summary>
  Public Shared Function CheckOnHoldVendor(ByVal VendorID As String) As String

    Dim clsDBFunctions As New clsDBFunctions
    Dim ds As New DataSet
    Dim cms As New SqlCommand
    Dim sql As String
    Dim strOnHoldResponse As String = String.Empty
    Dim strOnHoldResponseNote As String = String.Empty
    Try
      ' Val takes the leading numeric part of the ID: "12abc" searches for 12, and a non-numeric
      ' ID searches for 0.
      sql = "SELECT Vendors.ven_bln_Hold As OnHold,ven_mem_Comments FROM Vendors where ven_seq_vendorid=" & Val(VendorID)
      clsDBFunctions.SQLQuery = sql
      cms.CommandText = sql
      clsDBFunctions.GetDataSet(ds, cms)

      If ds.Tables(0).Rows.Count > 0 Then
        For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
          ' A DBNull comment turns into "" through ToString, so NULL and blank comments take the
          ' same two-space branch.
          strOnHoldResponseNote = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(i).Item(1).ToString), "  ", IIf(ds.Tables(0).Rows(i).Item(1).ToString = "", "  ", ds.Tables(0).Rows(i).Item(1).ToString))
          strOnHoldResponse = ds.Tables(0).Rows(i).Item(0).ToString & ";" & strOnHoldResponseNote & ";"
        Next
      Else
        strOnHoldResponse = "False"
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return strOnHoldResponse

  End Function
  ''' <summary>
  ''' Clears the vendor's hold flag and returns "True" once the statement runs. It returns "True"
  ''' even when no vendor has that ID, because the affected row count is not checked.
  ''' </summary>
  Public Shared Function ReleaseOnHoldVendor(ByVal VendorID As String) As String

    Dim clsDBFunctions As New clsDBFunctions
    Dim ds As New DataSet
    Dim cms As New SqlCommand
    Dim strSql As New Text.StringBuilder
    Dim strOnHoldResponse As String = "False"

    Try
      strSql.Clear()
      strSql.Append("Update Vendors set ven_bln_Hold='False' where ven_seq_vendorid=" & Val(VendorID))
      clsDBFunctions.SQLQuery = strSql.ToString
      cms.CommandText = strSql.ToString()
      clsDBFunctions.ExecuteQuery(cms)
      strOnHoldResponse = "True"
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return strOnHoldResponse
  End Function
  ''' <summary>
  ''' Builds the kiosk record "vendorName;booths;product;company;coupons;". It uses the supplied
  ''' product, or else the vendor's priority-0 product. The ClsTransactions lookups run before the
  ''' vendor check, so they execute even when the result is empty.
  ''' </summary>
  Public Shared Function GetVendorDataForKiosk(ByVal VendorID As Integer, ByVal Product As String) As String
    Dim strVendorName As String = String.Empty
    Dim AllBookedBoothSring As String = String.Empty
    Dim CompanyName As String = String.Empty
    Dim CouponString As String = String.Empty
    Dim ProductId As String = String.Empty
    Dim VendorProduct As String = String.Empty
    Dim KioskData As String = String.Empty
    Dim CheckVendorName As String = String.Empty

    CheckVendorName = ValidateVendorID(VendorID) 'checks if the vendorname is propoer

    If String.IsNullOrEmpty(Product) Then 'derives vendor product if vendorProduct is null
      VendorProduct = GetVendorProduct(VendorID)
    Else
      VendorProduct = Product
    End If
    ProductId = ClsTransactions.GetProductId(VendorProduct) 'gets Product ID
    CompanyName = ClsTransactions.GetCompanyName(VendorID) 'gets the Company Name
    AllBookedBoothSring = ClsTransactions.GetAllBookedBooths_Product(VendorID, ProductId) 'Gets All Booked booths for the booth
    CouponString = ClsTransactions.GetCouponData(AllBookedBoothSring) 'gets the couponstring
    ' An empty coupon string becomes a single space, so the coupon field between semicolons is
    ' never empty.
    If Len(CouponString.ToString) <= 0 Then
      CouponString = " "
    End If

    ' ValidateVendorID returns "False" for an unknown vendor, and an empty name is treated the
    ' same way, so the kiosk receives an empty string.
    If CheckVendorName = "False" Or CheckVendorName = "" Then
      KioskData = ""
    Else
      KioskData = CheckVendorName & ";" & AllBookedBoothSring & ";" & VendorProduct & ";" & CompanyName & ";" & CouponString & ";" 'Compiles the String Array to be passed to the Kiosk
    End If

    Return KioskData

  End Function

  ''' <summary>
  ''' Returns the vendor's name, or "False" when no vendor has the ID. Because a name is returned
  ''' as-is, a vendor actually named "False" is indistinguishable from the not-found case. Errors
  ''' are rethrown with only their message.
  ''' </summary>
  Public Shared Function ValidateVendorID(ByVal VendorID As String) As String
    Dim clsDBFunctions As New clsDBFunctions

    Dim ds As New DataSet

    Dim cms As New SqlCommand
    Dim sql As String
    Dim strVendorName As String = String.Empty
    Dim VendorIdResponse As String

    Try
      sql = " SELECT Vendors.ven_txt_VendorName " _
                & " FROM Vendors " _
                  & " WHERE Vendors.ven_seq_VendorID = " & Val(VendorID)

      clsDBFunctions.SQLQuery = sql
      cms.CommandText = sql
      clsDBFunctions.GetDataSet(ds, cms)

      If ds.Tables(0).Rows.Count > 0 Then
        strVendorName = ds.Tables(0).Rows(0).Item(0).ToString
      Else
        strVendorName = "False"
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)

    Finally
      clsDBFunctions = Nothing
    End Try
    VendorIdResponse = strVendorName
    Return VendorIdResponse
  End Function
  ''' <summary>
  ''' Returns the description of the vendor's priority-0 product from the first matching row, or an
  ''' empty string when there is none.
  ''' </summary>
  Public Shared Function GetVendorProduct(ByVal VendorID As Integer) As String
    Dim clsDBFunctions As New clsDBFunctions

    Dim ds As New DataSet

    Dim cms As New SqlCommand
    Dim sql As String
    Dim strProduct As String = String.Empty

    Try


      sql = " SELECT Products.prd_txt_ProductDescr" _
                                                       & " FROM VendorProducts " _
                                                       & " INNER JOIN Products ON prd_seq_ProductId = vpr_num_ProductId " _
                                                       & " WHERE vpr_num_VendorId = " & VendorID _
                                                       & " AND vpr_num_Priority = 0 "


      clsDBFunctions.SQLQuery = sql
      cms.CommandText = sql
      clsDBFunctions.GetDataSet(ds, cms)


      If ds.Tables(0).Rows.Count > 0 Then
        strProduct = ds.Tables(0).Rows(0).Item(0).ToString
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)

    Finally
      clsDBFunctions = Nothing
    End Try
    Return strProduct
  End Function
  ''' <summary>
  ''' Looks up a user name by ID and returns the text "0" when no user matches. The Int16 parameter
  ''' limits IDs to the range -32768 to 32767, and a caller passing a larger value fails while
  ''' converting the argument.
  ''' </summary>
  Public Shared Function GetUserName(ByVal UserId As Int16) As String
    Dim strsql As New Text.StringBuilder
    Dim clsDBFunctions As New clsDBFunctions
    Dim cmd As New SqlCommand
    Dim ds As New DataSet
    Dim strError As String = String.Empty
    Dim strResponse As String = String.Empty
    Dim strUserName As String = String.Empty

    Try
      strsql.Clear()
      strsql.Append(" SELECT usr_txt_Name FROM Users WHERE usr_num_UserId = '" & UserId & "' ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.GetDataSet(ds, cmd)
      If ds.Tables(0).Rows.Count > 0 Then
        strUserName = ds.Tables(0).Rows(0).Item(0)
      Else
        strUserName = 0
      End If
    Catch ex As Exception
      Return strUserName = 0
    End Try
    Return strUserName

  End Function
  ''' <summary>
  ''' Returns the weekday number when VW_MarketDays lists it, otherwise "0", including on any error.
  ''' The view's numbers are compared with the ones GetMarketDays takes from Weekday, where 1 is
  ''' Sunday and 7 is Saturday.
  ''' </summary>
  Public Shared Function ValidateMarketDay(ByVal MarketWeekDay As Integer) As String

    Dim clsDBFunctions As New clsDBFunctions
    Dim adoFunctions As New clsUtility
    Dim cms As New SqlCommand
    Dim ds As New DataSet
    Dim strSql As String = ""
    Dim strLogError As String = ""
    Dim strMarketDay As String
    Try

      strSql = " SELECT Mktday FROM VW_MarketDays WHERE MktDay = " & MarketWeekDay

      clsDBFunctions.SQLQuery = strSql
      cms.CommandText = strSql
      clsDBFunctions.GetDataSet(ds, cms)

      If ds.Tables(0).Rows.Count > 0 Then
        strMarketDay = ds.Tables(0).Rows(0).Item(0)
      Else
        strMarketDay = 0
      End If
    Catch ex As Exception
      strMarketDay = 0
      Return strMarketDay
    End Try
    Return strMarketDay
  End Function
  ''' <summary>
  ''' Returns the market name from the first SysParms row. An empty table makes Rows(0) throw, and a
  ''' NULL name cannot be assigned to the String; both end in an empty result.
  ''' </summary>
  Public Shared Function FetchMarketName() As String
    'Gets the name of the market

    Dim adp As SqlDataAdapter
    Dim dst As New DataSet
    Dim strMarketName As String
    Dim clsDBFunctions As New clsDBFunctions
    Dim cms As New SqlCommand
    Dim adoFunctions As New clsUtility
    Dim strSql As String = ""

    Try
      strSql = " SELECT spm_txt_MarketName FROM SysParms "

      clsDBFunctions.SQLQuery = strSql
      cms.CommandText = strSql
      clsDBFunctions.GetDataSet(dst, cms)
      strMarketName = dst.Tables(0).Rows(0).Item(0)
    Catch ex As Exception
      strMarketName = String.Empty
    End Try
    Return strMarketName
  End Function
  ''' <summary>
  ''' Returns the shopper-zip tracking flag as "True" or "False". A missing row or a NULL value
  ''' gives an empty string.
  ''' </summary>
  Public Shared Function GetShopperZip() As String
    'Gets the shopper zip tracking setting of the market

    Dim adp As SqlDataAdapter
    Dim dst As New DataSet
    Dim strspm_bln_TrackShoppersZip As String
    Dim clsDBFunctions As New clsDBFunctions
    Dim cms As New SqlCommand
    Dim adoFunctions As New clsUtility
    Dim strSql As String = ""

    Try
      strSql = " SELECT spm_bln_TrackShoppersZip  FROM sysparms1 "

      clsDBFunctions.SQLQuery = strSql
      cms.CommandText = strSql
      clsDBFunctions.GetDataSet(dst, cms)
      strspm_bln_TrackShoppersZip = dst.Tables(0).Rows(0).Item(0)

    Catch ex As Exception
      strspm_bln_TrackShoppersZip = String.Empty
    End Try
    Return strspm_bln_TrackShoppersZip
  End Function
  '*******Function which is used to fetch the Market ID*********'
  Public Shared Function FetchMarketID() As String
    'Gets the Market ID of the market

    Dim adp As SqlDataAdapter
    Dim dst As New DataSet
    Dim strMarketID As String
    Dim clsDBFunctions As New clsDBFunctions
    Dim cms As New SqlCommand
    Dim adoFunctions As New clsUtility
    Dim strSql As String = ""

    Try
      strSql = " SELECT spm_int_MarketID FROM SysParms "

      clsDBFunctions.SQLQuery = strSql
      cms.CommandText = strSql
      clsDBFunctions.GetDataSet(dst, cms)
      strMarketID = dst.Tables(0).Rows(0).Item(0)


    Catch ex As Exception
      strMarketID = String.Empty

    End Try
    Return strMarketID
  End Function
  '*******Finds a market's time zone by its Windows name, or by the IANA name where zones are named so (Mono on Linux)*********'
  Public Shared Function FindTimeZone(ByVal WindowsId As String) As TimeZoneInfo
    Try
      Return TimeZoneInfo.FindSystemTimeZoneById(WindowsId)
    Catch ex As TimeZoneNotFoundException
      Select Case WindowsId
        Case "Pacific Standard Time" : Return TimeZoneInfo.FindSystemTimeZoneById("America/Los_Angeles")
        Case "Eastern Standard Time" : Return TimeZoneInfo.FindSystemTimeZoneById("America/New_York")
        Case Else : Return TimeZoneInfo.FindSystemTimeZoneById("America/Chicago")
      End Select
    End Try
  End Function

  ''' <summary>
  ''' Returns four parts joined by "--": "name:address:phone:fax:email:user", the default rental
  ''' notes, the market dates from GetMarketDays, and the market ID, in that order. The market ID is
  ''' read into MarketNote. Fields that themselves contain ":" or "--" shift the positions a reader
  ''' splits on.
  ''' </summary>
  Public Shared Function GetMarketInfo(ByVal UserId As String) As String
    ''Returns Market info & market days

    Dim str As String
    Dim dsMarket As New DataSet
    Dim MarketInfoString As String
    Dim MarketDayString As String
    Dim cd As New SqlCommand
    Dim clsDBFunctions As New clsDBFunctions
    Dim MarketNote As String
    Dim sql As New Text.StringBuilder
    MarketNote = ""
    MarketInfoString = ""
    ' This call is outside the Try, and GetMarketDays rethrows its errors, so a failure there
    ' propagates out of this method.
    MarketDayString = GetMarketDays()
    Try
      sql.Clear()
      ' COL_LENGTH returns NULL when the column is absent. The column is therefore added only
      ' once, and later calls do nothing.
      sql.Append(" IF COL_LENGTH('sysparms', 'spm_int_MarketID') IS NULL ")
      sql.Append(" BEGIN alter table sysparms add spm_int_MarketID int default 0 not null End ")
      clsDBFunctions.SQLQuery = sql.ToString
      cd.CommandText = sql.ToString()
      clsDBFunctions.ExecuteQuery(cd)

      sql.Clear()
      sql.Append(" SELECT spm_txt_MarketName, spm_txt_Address, spm_txt_Telephone, ")
      ' The user name comes from a subquery, so an unknown user leaves that field empty but still
      ' returns the market row.
      sql.Append(" spm_txt_Fax, spm_txt_EmailAddr, (SELECT usr_txt_Name FROM Users WHERE Users.usr_num_UserId = '" & Replace(UserId, "'", "''") & "') AS UserName, ")
      sql.Append(" spm_mem_DefaultRentalNotes,  ")
      sql.Append(" spm_int_MarketID FROM SysParms ")

      clsDBFunctions.SQLQuery = sql.ToString
      cd.CommandText = sql.ToString()
      clsDBFunctions.GetDataSet(dsMarket, cd)
      If dsMarket.Tables(0).Rows.Count > 0 Then
        For i As Integer = 0 To dsMarket.Tables(0).Rows.Count - 1
          ' Every pass reads Rows(0), so extra SysParms rows repeat the same values.
          MarketInfoString = dsMarket.Tables(0).Rows(0).Item(0) & ":" & dsMarket.Tables(0).Rows(0).Item(1) & ":" & dsMarket.Tables(0).Rows(0).Item(2) & ":" & dsMarket.Tables(0).Rows(0).Item(3) & ":" & dsMarket.Tables(0).Rows(0).Item(4) & ":" & dsMarket.Tables(0).Rows(0).Item(5) & "--" & dsMarket.Tables(0).Rows(0).Item(6)
          MarketNote = dsMarket.Tables(0).Rows(0).Item(7)
        Next
      Else
        ' On no row or an error the first part becomes "0" and MarketNote stays empty, giving
        ' "0--<days>--".
        MarketInfoString = 0
      End If
    Catch ex As Exception
      MarketInfoString = 0
    End Try
    str = MarketInfoString & "--" & MarketDayString & "--" & MarketNote
    Return str
  End Function

  ''To fetch the market days for the market
  Public Shared Function GetMarketDays() As String

    Dim dsMarketDays As DataSet
    Dim DateString As String
    ' Index 0 is never used. Slots 1 to TotDays hold the dates, so the array is resized to 31
    ' slots for the 30-day window.
    Dim DayArray(7) As String
    Dim i, j As Integer
    Dim TotDays As Integer
    Dim MarketDays As String
    Dim clsDBFunctions As New clsDBFunctions
    Dim MarketDayNo, MarketDayNoName As Integer
    Dim cms As New SqlCommand
    Dim sql As New Text.StringBuilder

    dsMarketDays = New DataSet
    DateString = String.Empty
    MarketDays = String.Empty

    j = 0
    i = 0
    TotDays = 0
    Try
      Try
        TotDays = 7

        sql.Clear()
        sql.Append(" SELECT spm_int_MarketID FROM SysParms ")

        clsDBFunctions.SQLQuery = sql.ToString
        cms.CommandText = sql.ToString()
        clsDBFunctions.GetDataSet(dsMarketDays, cms)
        If dsMarketDays.Tables(0).Rows.Count > 0 Then
          ' The integer column is compared with the text "8", which VB converts for the
          ' comparison. Any failure of this lookup leaves the 7-day window.
          If dsMarketDays.Tables(0).Rows(0)("spm_int_MarketID") = "8" Then
            TotDays = 30
            ReDim DayArray(TotDays)
          End If
        End If
      Catch ex As Exception
        TotDays = 7
      End Try


      DayArray(1) = Format(Now, "MM/dd/yyyy") 'to fetch the current date
      For i = 2 To TotDays
        ' Each date is the previous slot's text parsed back and advanced one day. This relies on
        ' the current culture reading MM/dd/yyyy back into the same date.
        DayArray(i) = Format(DateAdd("d", 1, DayArray(i - 1)), "MM/dd/yyyy")

      Next
      sql.Clear()
      sql.Append(" SELECT Mktday FROM VW_MarketDays ORDER BY Mktday ")

      clsDBFunctions.SQLQuery = sql.ToString
      cms.CommandText = sql.ToString()
      ' The DataSet is reused, and Tables(0) is then read as Mktday rows. This relies on
      ' GetDataSet leaving the new result first.
      clsDBFunctions.GetDataSet(dsMarketDays, cms)
      If dsMarketDays.Tables(0).Rows.Count > 0 Then
        For i = 1 To TotDays
          For j = 0 To dsMarketDays.Tables(0).Rows.Count - 1 'replace the month no with the numerical equivakemt i.e 1 to 7 (Sun to Sat)
            ' Weekday uses its default numbering, with 1 for Sunday and 7 for Saturday. Because
            ' the outer loop runs over dates, the output stays in date order whatever order the
            ' view returns.
            If Weekday(DayArray(i)) = dsMarketDays.Tables(0).Rows(j).Item(0).ToString Then
              MarketDays = MarketDays & DayArray(i) & ","
            End If
          Next
        Next
        ' Drops the trailing comma. When no date falls on a market day, the result stays empty.
        If Len(MarketDays) > 0 Then MarketDays = Left(MarketDays, Len(MarketDays) - 1)
      Else
        ' Callers receive this sentence instead of dates and must check for it before they split
        ' on commas.
        MarketDays = "There are no Market Days Set for the Flea Market"
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    Finally
      clsDBFunctions = Nothing
    End Try
    Return MarketDays

  End Function
  ''' <summary>
  ''' Makes sure five licence columns exist, then returns twelve licence flags from
  ''' AndroidLicenseSettings joined by the separator character. The last flag has no separator after
  ''' it, so with several rows the last value of one row runs into the first value of the next.
  ''' </summary>
  Public Shared Function GetAndroidLicenseSettings() As String
    Dim sql As String

    Dim cmd As New SqlCommand
    Dim dst As New DataSet
    Dim clsDBFunctions As New clsDBFunctions

    Dim ResponseString As String = String.Empty
    Dim strsql As New Text.StringBuilder
    Dim str As String = String.Empty
    Dim key As Integer = 0
    Dim LicensedDailyRentals, LicensedMarketWalkThrough, LicensedOutSideBooths, LicensedShopperAdmission, LicensedMgntReports, LicensedRfid, LicensedOnlineCC As String
    Dim LicensedWeeklyRentals, LicensedMonthlyRentals, LicensedCreateVendor, LicensedCheckWeeklyRentals, LicensedAvailableBooths, LicensedBoothStatus, LicensedCombinedMonthlyRentals As String

    Try
      strsql.Clear()
      ' Each block adds its column only when COL_LENGTH reports it missing, with a default of 0,
      ' so repeated calls leave the table unchanged.
      strsql.Append(" IF COL_LENGTH('AndroidLicenseSettings', 'adr_bln_MonthlyRental') IS NULL ")
      strsql.Append(" BEGIN alter table AndroidLicenseSettings add adr_bln_MonthlyRental int default 0 not null End ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.ExecuteQuery(cmd)

      strsql.Clear()
      strsql.Append(" IF COL_LENGTH('AndroidLicenseSettings', 'adr_bln_WeeklyRental') IS NULL ")
      strsql.Append(" BEGIN alter table AndroidLicenseSettings add adr_bln_WeeklyRental int default 0 not null End ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.ExecuteQuery(cmd)


      strsql.Clear()
      strsql.Append(" IF COL_LENGTH('AndroidLicenseSettings', 'adr_bln_CreateVendor') IS NULL ")
      strsql.Append(" BEGIN alter table AndroidLicenseSettings add adr_bln_CreateVendor int default 0 not null End ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.ExecuteQuery(cmd)

      strsql.Clear()
      strsql.Append(" IF COL_LENGTH('AndroidLicenseSettings', 'adr_bln_CombinedWeeklyRental') IS NULL ")
      strsql.Append(" BEGIN alter table AndroidLicenseSettings add adr_bln_CombinedWeeklyRental int default 0 not null End ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.ExecuteQuery(cmd)

      strsql.Clear()
      strsql.Append(" IF COL_LENGTH('AndroidLicenseSettings', 'adr_bln_CombinedMonthlyRental') IS NULL ")
      strsql.Append(" BEGIN alter table AndroidLicenseSettings add adr_bln_CombinedMonthlyRental int default 0 not null End ")
      clsDBFunctions.SQLQuery = strsql.ToString
      cmd.CommandText = strsql.ToString()
      clsDBFunctions.ExecuteQuery(cmd)

      ' The column order here fixes the position of each flag in the returned string.
      sql = " SELECT adr_bln_DailyRental, adr_bln_MarketWalktrhough,adr_bln_OutSideBooths,adr_bln_ShopperAdmission,  adr_bln_MgntReports,adr_bln_Rfid,   adr_bln_OnlineCC,adr_bln_WeeklyRental, adr_bln_CreateVendor, adr_bln_CombinedWeeklyRental,adr_bln_MonthlyRental,adr_bln_CombinedMonthlyRental  FROM AndroidLicenseSettings "


      clsDBFunctions.SQLQuery = sql
      cmd.CommandText = sql
      clsDBFunctions.GetDataSet(dst, cmd)

      If dst.Tables(0).Rows.Count > 0 Then
        For i As Integer = 0 To dst.Tables(0).Rows.Count - 1

          LicensedDailyRentals = dst.Tables(0).Rows(i).Item(0).ToString
          LicensedMarketWalkThrough = dst.Tables(0).Rows(i).Item(1).ToString
          LicensedOutSideBooths = dst.Tables(0).Rows(i).Item(2).ToString
          LicensedShopperAdmission = dst.Tables(0).Rows(i).Item(3).ToString
          LicensedMgntReports = dst.Tables(0).Rows(i).Item(4).ToString
          LicensedRfid = dst.Tables(0).Rows(i).Item(5).ToString
          LicensedOnlineCC = dst.Tables(0).Rows(i).Item(6).ToString
          LicensedWeeklyRentals = dst.Tables(0).Rows(i).Item(7).ToString
          LicensedCreateVendor = dst.Tables(0).Rows(i).Item(8).ToString
          LicensedCheckWeeklyRentals = dst.Tables(0).Rows(i).Item(9).ToString
          LicensedMonthlyRentals = dst.Tables(0).Rows(i).Item(10).ToString
          LicensedCombinedMonthlyRentals = dst.Tables(0).Rows(i).Item(11).ToString


          str = str & LicensedDailyRentals & "/œ" & _
          LicensedMarketWalkThrough & "/œ" & _
          LicensedOutSideBooths & "/œ" & _
          LicensedShopperAdmission & "/œ" & _
          LicensedMgntReports & "/œ" & _
          LicensedRfid & "/œ" & _
          LicensedOnlineCC & "/œ" & _
          LicensedWeeklyRentals & "/œ" & _
          LicensedCreateVendor & "/œ" & _
          LicensedCheckWeeklyRentals & "/œ" & _
          LicensedMonthlyRentals & "/œ" & _
          LicensedCombinedMonthlyRentals
        Next
      Else
        ' An empty table returns this sentence instead of flags.
        str = "There are no records for Android License Settings"
      End If

    Catch ex As Exception
      ' A failure, including one in the column checks above, returns this text with the exception
      ' message after a line break.
      str = "Error occurred while accessing Android License Settings " & vbCrLf & ex.Message
    Finally
      clsDBFunctions = Nothing
    End Try

    Return str
  End Function
  ''' <summary>
  ''' Returns the reward-points cost for a rental type only when every gate passes: a non-zero type,
  ''' the sysparms points switch reading "True", the receipt found, its vendor flagged for rewards,
  ''' and a RewardPointsSettings row allowing the type. For example, type 2 with all gates passing
  ''' and a stored cost of 5.00 returns 5.00. Any gate that fails returns 0.
  ''' </summary>
  Public Shared Function GetBTRewardPointsCost(ByVal RentalType As Integer, ByVal ReceiptId As String) As Decimal
    Dim clsDBFunctions As New clsDBFunctions

    Dim ds As New DataSet

    Dim dsRewards As New DataSet
    Dim dsVendor As New DataSet
    Dim dsSettings As New DataSet

    Dim stsql As New Text.StringBuilder
    Dim SQL As String
    Dim cd As New SqlCommand

    Dim RewardPointsCost As Decimal

    RewardPointsCost = 0
    ' Type 0 returns before any query runs.
    If RentalType = 0 Then
      Return RewardPointsCost
    End If
    Try
      Dim SQLAllow As String = "select spm_bln_AllowVendorPointsSystem from sysparms"
      clsDBFunctions.SQLQuery = SQLAllow
      cd.CommandText = SQLAllow
      clsDBFunctions.GetDataSet(dsSettings, cd)
      ' Rows(0) is read without a count check. An empty sysparms table throws, and the catch turns
      ' that into 0.
      If dsSettings.Tables(0).Rows(0).Item(0).ToString = "True" Then
        ' Val reduces a non-numeric receipt ID to 0 and a mixed one such as "45x" to 45.
        Dim sql_ As String = "select arc_num_VendorId  from AccountReceipts where arc_seq_AccountReceiptId  = " & Val(ReceiptId) & ""
        clsDBFunctions.SQLQuery = sql_
        cd.CommandText = sql_
        clsDBFunctions.GetDataSet(dsVendor, cd)
        If dsVendor.Tables(0).Rows.Count > 0 Then
          ' A NULL vendor on the receipt is replaced by 0 so the SQL stays well-formed. The vendor
          ' lookup then matches nothing, and the cost is 0.
          SQL = "select *  from vendors where ven_bln_RewardVendorPoints = 'True' and ven_seq_vendorid = " & IIf(String.IsNullOrEmpty(dsVendor.Tables(0).Rows(0).Item(0).ToString), 0, dsVendor.Tables(0).Rows(0).Item(0).ToString) & " "
          clsDBFunctions.SQLQuery = SQL
          cd.CommandText = SQL
          clsDBFunctions.GetDataSet(ds, cd)

          If ds.Tables(0).Rows.Count > 0 Then

            Dim strSql = "select * from RewardPointsSettings where rwp_bln_allowrewardspoints ='True' and rwp_num_rentaltypeid = " & RentalType
            clsDBFunctions.SQLQuery = strSql
            cd.CommandText = strSql
            clsDBFunctions.GetDataSet(dsRewards, cd)

            If dsRewards.Tables(0).Rows.Count > 0 Then
              ' The first matching settings row wins if several rows allow rewards for the same
              ' type.
              RewardPointsCost = dsRewards.Tables(0).Rows(0)("rwp_cur_RewardCost")
            Else
              RewardPointsCost = 0
            End If
            dsRewards.Dispose()
          Else
            RewardPointsCost = 0
          End If
          ds.Dispose()
        Else
          RewardPointsCost = 0
        End If
        dsVendor.Dispose()
      Else
        RewardPointsCost = 0
      End If
      dsSettings.Dispose()

    Catch ex As Exception
      RewardPointsCost = 0
    Finally
      clsDBFunctions = Nothing
    End Try
    Return RewardPointsCost
  End Function
End Class
