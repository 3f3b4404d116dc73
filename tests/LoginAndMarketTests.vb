Imports System.Data.SqlClient
Imports System.IO

' Log in, devices and their modules, licensed modules, re-pointing the database and the market profile.
Public Class LoginAndMarketTests
    ''' <summary>
    ''' Separator that the service writes after each value in its module and licence lists. It is
    ''' built from a character code so the expected answers are assembled from the same character.
    ''' </summary>
    Private Shared ReadOnly Sep As String = "/" & ChrW(&H153)

    ''' <summary>
    ''' Inserts a RegisteredDevices row straight into the database and dates it today. modules is
    ''' the six-flag text the service stores, for example "1:1:1:1:1:1".
    ''' </summary>
    Private Shared Sub AddDevice(mac As String, name As String, allow As Boolean, modules As String)
        Rows("INSERT INTO RegisteredDevices (reg_txt_mac, reg_txt_pcname, reg_bln_allow, reg_dtm_regdate, reg_txt_DeviceModules) " &
             "VALUES (@mac, @name, @allow, @date, @modules)", "@mac", mac, "@name", name, "@allow", allow, "@date", Date.Today, "@modules", modules)
    End Sub

    ''' <summary>
    ''' Reads a device's module flags by its name. If no device has that name, Value returns
    ''' Nothing, so the result is Nothing rather than an error.
    ''' </summary>
    Private Shared Function Modules(name As String) As String
        Return CStr(Value("SELECT reg_txt_DeviceModules FROM RegisteredDevices WHERE reg_txt_pcname = @name", "@name", name))
    End Function

    ' "k=v;..." with the given values, in the order SaveAndroidDeviceAccess writes them.
    Private Shared Function UpdateString(ParamArray values() As Integer) As String
        ' Keys are m0, m1, … in argument order, so UpdateString(1, 0, 1) gives "m0=1;m1=0;m2=1".
        ' Only a value's position decides which module it sets.
        Return String.Join(";", values.Select(Function(v, i) "m" & i & "=" & v))
    End Function

    ''' <summary>
    ''' Asserts an empty License table first, because the test depends on it. Without a licence, the
    ''' login answers "-3" both for a registered MAC and for an unknown one.
    ''' </summary>
    <Fact>
    Public Sub ValidateLoginAnswersExpiredWithoutALicence()
        Assert.Equal(0, CInt(Value("SELECT COUNT(*) FROM License")))
        AddDevice("FA:01:01", "FLogin", True, "1:1:1:1:1:1")
        ' An active user whose password is empty, matching the empty Password field posted below.
        Rows("INSERT INTO Users (usr_num_UserId, usr_txt_Name, usr_txt_Password, usr_bln_active) VALUES (1601, 'FLOGIN', '', 1)")
        Assert.Equal("-3", Post("ValidateLogin", "UserName", "FLOGIN", "Password", "", "DeviceId", "FA:01:01"))
        Assert.Equal("-3", Post("ValidateLogin", "UserName", "FLOGIN", "Password", "", "DeviceId", "FA:01:99"))
    End Sub

    <Fact>
    Public Sub AdminRegisterDeviceRegistersANewMacOnce()
        ' The six access flags are posted as "1" or "0" in the order CheckIn, Payments, QBR, QOR,
        ' BoothStatus, OMRReports.
        Dim answer = Post("Admin_RegisterDevice", "MACAddress", "FA:02:01", "DeviceName", "FRegister",
                          "CheckInAccess_1_OR_0", "1", "PaymentsAccess_1_OR_0", "0", "QBRAccess_1_OR_0", "1",
                          "QORAccess_1_OR_0", "1", "BoothStatusAccess_1_OR_0", "0", "OMRReports_1_OR_0", "1")
        ' Only the start of the answer is fixed; the rest of the text is not checked.
        Assert.StartsWith("Device has been successfully registered. Please login to ", answer)
        Dim row = Rows("SELECT reg_txt_pcname, reg_bln_allow, reg_dtm_regdate, reg_txt_DeviceModules FROM RegisteredDevices WHERE reg_txt_mac = 'FA:02:01'").Rows(0)
        Assert.Equal("FRegister", CStr(row(0)))
        Assert.True(CBool(row(1)))
        Assert.Equal(Date.Today, CDate(row(2)).Date)
        ' The flags are stored colon-joined in the posted order: 1, 0, 1, 1, 0, 1 becomes
        ' "1:0:1:1:0:1".
        Assert.Equal("1:0:1:1:0:1", CStr(row(3)))

        ' Registers the same MAC again, with a new name and all flags off. The service must refuse
        ' and name the first registration.
        answer = Post("Admin_RegisterDevice", "MACAddress", "FA:02:01", "DeviceName", "FOther",
                      "CheckInAccess_1_OR_0", "0", "PaymentsAccess_1_OR_0", "0", "QBRAccess_1_OR_0", "0",
                      "QORAccess_1_OR_0", "0", "BoothStatusAccess_1_OR_0", "0", "OMRReports_1_OR_0", "0")
        ' The expected text is compared exactly, including its wording and a date written M/d/yyyy
        ' without leading zeros.
        Assert.Equal("Device has been registered under the devcie name FRegister on the " & Date.Today.ToString("M/d/yyyy"), answer)
        Assert.Equal(1, CInt(Value("SELECT COUNT(*) FROM RegisteredDevices WHERE reg_txt_mac = 'FA:02:01'")))
        Assert.Equal("1:0:1:1:0:1", Modules("FRegister"))
    End Sub

    <Fact>
    Public Sub DeviceModulesRoundTripThroughRegisteredDevices()
        AddDevice("FA:03:01", "FModules", True, "1:1:1:1:1:1")
        AddDevice("FA:03:02", "FBlocked", False, "0:0:0:0:0:0")
        ' GetDeviceModuleAccess answers "name:flags" entries separated by ';'. That is why the
        ' answer is split on ';' and checked entry by entry.
        Assert.Contains("FModules:1:1:1:1:1:1", Post("GetDeviceModuleAccess").Split(";"c))

        ' The update string is "name=flags" pairs joined by ';'. It rewrites the blocked device as
        ' well as the allowed one.
        Assert.Equal("Device Access Module successfully updated!", Post("UpdateDeviceAccessModule", "UpdateString", "FModules=0:1:0:0:1:0;FBlocked=1:0:0:0:0:1"))
        Assert.Equal("0:1:0:0:1:0", Modules("FModules"))
        Assert.Equal("1:0:0:0:0:1", Modules("FBlocked"))
        Dim list = Post("GetDeviceModuleAccess").Split(";"c)
        Assert.Contains("FModules:0:1:0:0:1:0", list)
        Assert.Contains("FBlocked:1:0:0:0:0:1", list)

        ' Only allowed devices are named.
        Dim names = Post("GetDeviceNames").Split(ChrW(&H178))
        ' GetDeviceNames answers names joined by a single separator character; FBlocked, inserted
        ' with allow false, is absent.
        Assert.Contains("FModules", names)
        Assert.DoesNotContain("FBlocked", names)
    End Sub

    <Fact>
    Public Sub UpdateDeviceAccessModuleRejectsABadStringAndRollsBack()
        AddDevice("FA:04:01", "FRollback", True, "1:0:1:0:1:0")
        ' The same failure text is expected for an empty string, for a string that breaks partway,
        ' and for the Android save.
        Const Failed = "Device Access Module could not be updated at this time. Please try again later."
        ' An empty update string is refused outright.
        Assert.Equal(Failed, Post("UpdateDeviceAccessModule", "UpdateString", ""))
        ' The first device is written before the second part fails: the whole update is undone.
        Assert.Equal(Failed, Post("UpdateDeviceAccessModule", "UpdateString", "FRollback=0:0:0:0:0:0;FRollback"))
        Assert.Equal("1:0:1:0:1:0", Modules("FRollback"))
        Assert.Equal(Failed, Post("SaveAndroidDeviceAccess", "UpdateString", "", "DeviceName", "FRollback"))
        Assert.Equal(0, CInt(Value("SELECT COUNT(*) FROM AndroidDeviceAccess WHERE ada_txt_DeviceName = 'FRollback'")))
    End Sub

    ''' <summary>
    ''' Before any save, the MR list for an unknown device is fifteen zeros, each followed by Sep.
    ''' </summary>
    <Fact>
    Public Sub AndroidDeviceAccessRoundTrips()
        ' No row yet: zeros.
        Assert.Equal(String.Concat(Enumerable.Repeat("0" & Sep, 15)), Post("GetMRAccessibleModule", "DeviceName", "FAndroid"))

        ' Inserted: Daily, MWT, Shopper, Weekly, CreateVendor, Monthly, CombinedWeekly, CheckIn, Payments, QDR, QOR, VendorNotes, AvailableBooths, BoothStatus.
        Assert.Equal("Device Access Module successfully updated!",
                     Post("SaveAndroidDeviceAccess", "UpdateString", UpdateString(1, 0, 1, 1, 0, 0, 1, 0, 1, 1, 0, 1, 0, 0), "DeviceName", "FAndroid"))
        ' Checks six columns against the first update string (m0 to m13 =
        ' 1,0,1,1,0,0,1,0,1,1,0,1,0,0). Daily is m0=1, Shopper is m2=1, CombinedWeekly is m6=1,
        ' QDR is m9=1 and BoothStatus is m13=0. OutSideBooths is not among the fourteen values, so
        ' it reads 0.
        Dim row = Rows("SELECT ada_bln_DailyRental, ada_bln_ShopperAdmission, ada_bln_CombinedWeeklyRental, ada_bln_QDR, ada_bln_BoothStatus, ada_bln_OutSideBooths " &
                       "FROM AndroidDeviceAccess WHERE ada_txt_DeviceName = 'FAndroid'").Rows(0)
        Assert.Equal({1, 1, 1, 1, 0, 0}, row.ItemArray.Select(Function(v) CInt(v)))
        ' The labelled list has fifteen entries, each followed by Sep. Combined Monthly Rentals is
        ' the last entry and reads 0, because no update-string position sets it here.
        Assert.Equal(" Daily Rentals: 1" & Sep & " Market WalkThrough: 0" & Sep & " Shopper Admission: 1" & Sep & " Weekly Rentals: 1" & Sep &
                     " Create Vendor: 0" & Sep & " Monthly Rentals: 0" & Sep & " Combined Weekly Rentals: 1" & Sep & " Check In: 0" & Sep &
                     " Payments: 1" & Sep & " Quick Daily Rentals: 1" & Sep & " Quick Other Rentals: 0" & Sep & " Vendor Notes: 1" & Sep &
                     " Available Booths: 0" & Sep & " Booth Status: 0" & Sep & " Combined Monthly Rentals: 0" & Sep,
                     Post("GetDeviceAccessibleModule", "DeviceName", "FAndroid"))

        ' Updated: the MR list adds OutSideBooths third, and Combined Monthly follows Booth Status.
        Assert.Equal("Device Access Module successfully updated!",
                     Post("SaveAndroidDeviceAccess", "UpdateString", UpdateString(0, 1, 0, 0, 1, 1, 0, 1, 0, 0, 1, 0, 1, 1), "DeviceName", "FAndroid"))
        ' The second save rewrote the existing row instead of adding one, so the device still has
        ' exactly one row.
        Assert.Equal(1, CInt(Value("SELECT COUNT(*) FROM AndroidDeviceAccess WHERE ada_txt_DeviceName = 'FAndroid'")))
        ' With a row present, the MR list carries sixteen values, each followed by Sep, against
        ' fifteen when no row existed.
        Assert.Equal(String.Join(Sep, "0 1 0 0 0 1 1 0 1 0 0 1 0 1 1 1".Split(" "c)) & Sep, Post("GetMRAccessibleModule", "DeviceName", "FAndroid"))
    End Sub

    ''' <summary>
    ''' With an empty AndroidLicenseSettings table, the service answers a text message instead of
    ''' values.
    ''' </summary>
    <Fact>
    Public Sub GetAndroidLicenseSettingsReadsTheLicenceRow()
        Assert.Equal("There are no records for Android License Settings", Post("GetAndroidLicenseSettings"))
        ' Only the DailyRental column is given, yet all twelve values in the answer read 0.
        Rows("INSERT INTO AndroidLicenseSettings (adr_bln_DailyRental) VALUES (0)")
        Try
            ' Unlike the module lists, this answer has no Sep after its last value.
            Assert.Equal(String.Join(Sep, Enumerable.Repeat("0", 12)), Post("GetAndroidLicenseSettings"))
        Finally
            ' Emptied in Finally so the table is empty again for the no-records check, whichever
            ' test runs next.
            Rows("DELETE FROM AndroidLicenseSettings")
        End Try
    End Sub

    <Fact>
    Public Sub AdminPublicIPUpdateRewritesTheConnectionString()
        Dim folder = New DirectoryInfo(AppContext.BaseDirectory)
        Do Until folder Is Nothing OrElse File.Exists(Path.Combine(folder.FullName, ".run", "site", "Web.config"))
            folder = folder.Parent
        Loop
        Assert.NotNull(folder)
        Dim config = Path.Combine(folder.FullName, ".run", "site", "Web.config")
        ' Keeps the file's text so Finally can put it back even when an assertion fails.
        Dim original = File.ReadAllText(config)
        Dim server = New SqlConnectionStringBuilder(Db.ConnectionString)
        ' DataSource has the form "host,port"; the part after the comma is the port posted to the
        ' service.
        Dim port = server.DataSource.Split(","c)(1)
        Try
            ' The posted login and password come from the tests' own connection string, so the
            ' rewritten connection string targets the same server.
            Dim fields As New Dictionary(Of String, String) From {{"PublicIP", "127.0.0.1"}, {"PortNumber", port}, {"SQLInstance", ""},
                                                                 {"SQLLogin", server.UserID}, {"SQLPassword", server.Password}}
            ' Mono unloads the site as soon as its Web.config changes, and may abort, cut or empty this very answer on
            ' its way out; the rewrite itself is checked below.
            Dim body = ""
            Using client As New HttpClient()
                Try
                    ' .Result blocks until the answer arrives. A failed request surfaces as an
                    ' AggregateException wrapping an HttpRequestException; that case is swallowed
                    ' and body stays "".
                    body = client.PostAsync(Service.Url & "/Admin_PublicIPUpdate", New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
                Catch ex As AggregateException When TypeOf ex.InnerException Is HttpRequestException
                End Try
            End Using
            ' The boolean answer is only checked when it arrived whole enough to contain the
            ' element.
            If body.Contains("<boolean") Then Assert.Equal("true", XElement.Parse(body).Value)
            ' Single requires exactly one add element named ConnectionString; zero or several make
            ' it throw.
            Dim written = XElement.Load(config).Element("connectionStrings").Elements("add").Single(Function(e) e.@name = "ConnectionString").@connectionString
            Dim builder = New SqlConnectionStringBuilder(written)
            Assert.Equal("127.0.0.1," & port, builder.DataSource)
            ' The written catalogue must differ from the one the tests use, while host, port and
            ' user match what was posted.
            Assert.NotEqual(server.InitialCatalog, builder.InitialCatalog)
            Assert.Equal(server.UserID, builder.UserID)
            ' Waits for the restarted site and requires GetMarketName to answer the market name in
            ' the test database's SysParms row.
            Assert.Equal(CStr(Value("SELECT spm_txt_MarketName FROM SysParms")), Restarted())
        Finally
            ' Restores the original Web.config and waits for the restart, so later tests meet the
            ' site as it was.
            File.WriteAllText(config, original)
            Restarted()
        End Try
    End Sub

    ' The site restarts when its Web.config changes; a request that meets the old one going down gets no answer.
    Private Shared Function Restarted() As String
        ' Up to 20 tries, half a second apart, so about ten seconds in all. The When filter
        ' swallows failures on tries 1 to 19; a failure on try 20 is thrown to the caller.
        For attempt As Integer = 1 To 20
            Threading.Thread.Sleep(500)
            Try
                Return Post("GetMarketName")
            Catch ex As Exception When attempt < 20
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Dates from today for count days, optionally only those on weekday, as MM/dd/yyyy joined by
    ''' ','. For example, Days(7, today's weekday) is just today's date.
    ''' </summary>
    Private Shared Function Days(count As Integer, Optional weekday As DayOfWeek? = Nothing) As String
        Return String.Join(",", Enumerable.Range(0, count).Select(Function(i) Date.Today.AddDays(i)).
                           Where(Function(d) weekday Is Nothing OrElse d.DayOfWeek = weekday).Select(Function(d) d.ToString("MM/dd/yyyy")))
    End Function

    <Fact>
    Public Sub MarketProfileNamesTheUserAndTheMarket()
        ' Gives user 1602 the name FPROFILE that the profile answer must contain.
        Rows("INSERT INTO Users (usr_num_UserId, usr_txt_Name, usr_txt_Password, usr_bln_active) VALUES (1602, 'FPROFILE', '', 1)")
        Dim market = Rows("SELECT spm_txt_MarketName, spm_txt_Address, spm_txt_Telephone, spm_txt_Fax, spm_txt_EmailAddr, spm_mem_DefaultRentalNotes, spm_int_MarketID FROM SysParms").Rows(0)
        ' Expected layout: name, address, phone, fax and e-mail joined by ':', then ':' and the
        ' user name. After that come '--' and the rental notes, '--' and the next seven days, '--'
        ' and the market id.
        Assert.Equal(String.Join(":", market.ItemArray.Take(5)) & ":FPROFILE--" & CStr(market(5)) & "--" & Days(7) & "--" & CStr(market(6)),
                     Post("GetMarketInfo", "UserId", "1602"))
        Assert.Equal(CStr(market(0)), Post("GetMarketName"))
        ' GetShopperZip answers the Sysparms1 flag as text, compared with CStr of the stored
        ' value.
        Assert.Equal(CStr(Value("SELECT spm_bln_TrackShoppersZip FROM Sysparms1")), Post("GetShopperZip"))
    End Sub

    <Fact>
    Public Sub MarketDaysFollowTheOpenDaysAndTheMarket()
        ' The column names follow DayOfWeek order (Sunday = 0), so flags(Date.Today.DayOfWeek) is
        ' today's column.
        Dim flags = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}.Select(Function(d) "spm_bln_" & d).ToArray()
        Dim saved = Rows("SELECT " & String.Join(", ", flags) & ", spm_int_MarketID FROM SysParms").Rows(0)
        Dim today = flags(Date.Today.DayOfWeek)
        Try
            ' Market 8 looks 30 days ahead.
            Rows("UPDATE SysParms SET spm_int_MarketID = 8")
            ' User 1999 is never inserted; only the day list and the market id at the end are
            ' checked.
            Assert.EndsWith("--" & Days(30) & "--8", Post("GetMarketInfo", "UserId", "1999"))
            ' Only today's weekday open: one day a week.
            Rows("UPDATE SysParms SET spm_int_MarketID = 0, " & String.Join(", ", flags.Select(Function(f) f & " = 0")))
            Rows("UPDATE SysParms SET " & today & " = 1")
            ' With only today's weekday open, the seven days ahead hold exactly one market day:
            ' today.
            Assert.EndsWith("--" & Days(7, Date.Today.DayOfWeek) & "--0", Post("GetMarketInfo", "UserId", "1999"))
            ' No day open.
            Rows("UPDATE SysParms SET " & today & " = 0")
            ' With no day open, the day list is replaced by this message while the market id still
            ' follows.
            Assert.EndsWith("--There are no Market Days Set for the Flea Market--0", Post("GetMarketInfo", "UserId", "1999"))
            ' A user id that is no number: the profile part answers 0.
            Assert.StartsWith("0--", Post("GetMarketInfo", "UserId", "x"))
        Finally
            ' Rebinds @p0 to @p6 to the saved day flags and @p7 to the market id. SelectMany
            ' flattens them into the name, value pairs that Rows expects.
            Rows("UPDATE SysParms SET spm_int_MarketID = @p7, " & String.Join(", ", flags.Select(Function(f, i) f & " = @p" & i)),
                 Enumerable.Range(0, 8).SelectMany(Function(i) {"@p" & i, saved(i)}).ToArray())
        End Try
    End Sub
End Class

' The database scripts on a fresh database: the shipped rows make a whole market profile.
Public Class DatabaseTests
    ''' <summary>
    ''' On fresh shipped rows the profile holds only the market name "Market".
    ''' </summary>
    <Fact>
    Public Sub GetMarketInfoAnswersFromTheShippedRows()
        Dim days = String.Join(",", Enumerable.Range(0, 7).Select(Function(i) Date.Today.AddDays(i).ToString("MM/dd/yyyy")))
        ' For unknown user 1998 the layout reads "Market", four empty fields, ':', an empty user
        ' name, then '--' with empty notes, '--' with seven days and '--0'.
        Assert.Equal("Market:::::----" & days & "--0", Post("GetMarketInfo", "UserId", "1998"))
    End Sub
End Class
