''' <summary>
''' Drives the licensing request handler end to end. Each test seeds the fresh database through
''' TestServer's helpers and sends an encrypted request with a given requ number through Licensing.
''' It then checks the exception codes and the decrypted license params of the XML answer, and
''' sometimes the rows the handler wrote. Fields ends with an open LicenseKey, so appending a key
''' completes the request and leaving it bare sends an empty key. Some tests pass Primary as the
''' server licence; the others pass none.
''' </summary>
Public Class LicensingServiceTests
    Inherits TestServer

    ''' <summary>
    ''' MachineID m1 and CustomerNumber 4711 match the m1 phones the tests add and AddLicense's
    ''' default customer number. A seeded licence therefore belongs to the caller unless a test
    ''' overrides one of them.
    ''' </summary>
    Private Const Fields As String = "SchemeGUID=" & SchemeGUID & ";BrandID=1;PartnerID=7;MachineID=m1;CustomerNumber=4711;LicenseKey="

    ''' <summary>
    ''' A Primary server licence with 5 trial days. The trial test below expects the scheme's 10
    ''' trial_days instead, so the scheme's value wins there.
    ''' </summary>
    Private Shared ReadOnly Primary As New AutoprovLibs.ServerLicense.Lic With {
        .serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary, .serverGUID = "primary", .customerGUID = "customer",
        .Licensing = New AutoprovLibs.ServerLicense.Lic.c_Licensing With {.TrialDays = 5}
    }

    <Fact>
    Public Sub UnknownOrMissingRequestTypeAnswers1001()
        ' Both an unrecognised requ (5) and requ 0 answer only 1001, although Fields is otherwise
        ' complete.
        Assert.Equal({1001}, ExceptionCodes(Licensing(5, Fields)))
        Assert.Equal({1001}, ExceptionCodes(Licensing(0, Fields)))
    End Sub

    <Fact>
    Public Sub RequestsWithoutSchemeMachineOrPartnerAreRefused()
        ' All three missing fields are reported together and in this order, rather than stopping
        ' at the first.
        Assert.Equal({2011, 2021, 2041}, ExceptionCodes(Licensing(6061, "BrandID=1;LicenseKey=A1")))
    End Sub

    <Fact>
    Public Sub SchemeChecks()
        ' Each step adds one more piece of the scheme, and the code moves on. No profiles row
        ' gives 3009, a profile without a schemes row gives 3011, an inactive scheme gives 3013,
        ' and an active one whose valid_until was yesterday gives 3015.
        Assert.Equal({3009}, ExceptionCodes(Licensing(6061, Fields)))
        Exec("INSERT INTO profiles (scheme_guid) VALUES (@p0)", SchemeGUID)
        Assert.Equal({3011}, ExceptionCodes(Licensing(6061, Fields)))
        Exec("INSERT INTO schemes (guid, active) VALUES (@p0, 0)", SchemeGUID)
        Assert.Equal({3013}, ExceptionCodes(Licensing(6061, Fields)))
        Exec("UPDATE schemes SET active = 1, valid_until = @p0", Today.AddDays(-1))
        Assert.Equal({3015}, ExceptionCodes(Licensing(6061, Fields)))
    End Sub

    <Fact>
    Public Sub PhoneStartupAnswersTheClearKeyBeforeTheTestKey()
        AddScheme(SchemeGUID)
        Exec("INSERT INTO profile_params (scheme_guid, name, value) VALUES (@p0, '\CompilerValue\MiaSDK\ParamsForRealLicenses', '<f table=""t1"">UPDATE x SET y = 1</f>')", SchemeGUID)
        ' A valid test key bound to m1, and a three-seat key bound to m1 and m2. The answer must
        ' pick the second key although the test key was added first.
        AddLicense("test", "7E57", testKey:=True, validUntil:=Today.AddDays(3))
        AddPhone("test", "m1")
        AddLicense("clear", "C1EA2", counter:=3)
        AddPhone("clear", "m1")
        AddPhone("clear", "m2")

        Dim answer = Licensing(6021, Fields, Primary)
        Assert.Empty(ExceptionCodes(answer))
        Dim params = LicenseParams(answer)
        Assert.Equal("C1EA2", params("LicenseKey"))
        Assert.Equal("1", params("Registered"))
        ' Counts the two phones of the chosen key, not the single phone of the test key.
        Assert.Equal("2", params("RegisteredPhones"))
        Assert.Equal("xxx_full", params("LicenseLevelOfProduct"))
        ' Comes from the text of the f element stored under ParamsForRealLicenses, which
        ' LicenseParams exposes as its SQL entry.
        Assert.Equal("UPDATE x SET y = 1", params("SQL"))
    End Sub

    <Fact>
    Public Sub RegisterPhone()
        AddScheme(SchemeGUID)
        AddLicense("lic1", "A1B2C3", counter:=1)

        ' Registering m1 on a one-seat key stores the phone with phone_status 0.
        Dim params = LicenseParams(Licensing(6031, Fields & "A1B2C3"))
        Assert.Equal("1", params("ActionRegistrationSuccess"))
        Assert.Equal(0L, Scalar("SELECT phone_status FROM ninja_keys_license_codes_phoneids WHERE license_guid = 'lic1' AND phone_id = 'm1'"))

        ' A second registration of the same machine is answered as already registered and adds no
        ' row, so the single seat is not used up twice.
        Dim again = Licensing(6031, Fields & "A1B2C3")
        Assert.Empty(ExceptionCodes(again))
        Assert.Equal("1", LicenseParams(again)("Registered"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids"))
    End Sub

    <Fact>
    Public Sub RegisterPhoneRefusals()
        AddScheme(SchemeGUID)
        AddLicense("other", "0DD", customerNumber:="999")
        AddLicense("inactive", "1AC", active:=False)
        AddLicense("expired", "E4B", validUntil:=Today.AddDays(-2))
        AddLicense("full", "F11", counter:=1)
        AddPhone("full", "m9")

        ' One refusal per key: an unknown key gives 3051, another customer's key 3071, an inactive
        ' key 3055, a key expired two days ago 3057, and a one-seat key already holding m9 3081.
        Assert.Equal({3051}, ExceptionCodes(Licensing(6031, Fields & "ABCDEF")))
        Assert.Equal({3071}, ExceptionCodes(Licensing(6031, Fields & "0DD")))
        Assert.Equal({3055}, ExceptionCodes(Licensing(6031, Fields & "1AC")))
        Assert.Equal({3057}, ExceptionCodes(Licensing(6031, Fields & "E4B")))
        Assert.Equal({3081}, ExceptionCodes(Licensing(6031, Fields & "F11")))
    End Sub

    <Fact>
    Public Sub UnregisterPhone()
        AddScheme(SchemeGUID)
        AddLicense("lic1", "A1B2C3", counter:=2)
        AddPhone("lic1", "m1")

        ' Unregistering keeps the machine's row and sets phone_status to 1.
        Assert.Equal("1", LicenseParams(Licensing(6041, Fields & "A1B2C3"))("ActionUnregistrationSuccess"))
        Assert.Equal(1L, Scalar("SELECT phone_status FROM ninja_keys_license_codes_phoneids WHERE phone_id = 'm1'"))

        'an unknown machine with a free seat is recorded as unregistered; with the seats full it is refused
        Dim unknown = Fields.Replace("MachineID=m1", "MachineID=m5") & "A1B2C3"
        ' The key has two seats and only m1 holds a row, so m5 takes the second seat.
        Assert.Equal("1", LicenseParams(Licensing(6041, unknown))("ActionUnregistrationSuccess"))
        ' m1's row still counts although it is unregistered, so m1 and m5 fill both seats and m6
        ' gets 3091.
        Assert.Equal({3091}, ExceptionCodes(Licensing(6041, unknown.Replace("MachineID=m5", "MachineID=m6"))))
    End Sub

    <Fact>
    Public Sub CheckLicenseOfARegisteredKey()
        AddScheme(SchemeGUID)
        AddLicense("lic1", "A1B2C3")
        AddPhone("lic1", "m1")

        ' A check by a registered machine succeeds and also writes a poll_requests row for m1.
        Dim answer = Licensing(6061, Fields & "A1B2C3")
        Assert.Empty(ExceptionCodes(answer))
        Dim params = LicenseParams(answer)
        Assert.Equal("A1B2C3", params("LicenseKey"))
        Assert.Equal("1", params("Registered"))
        Assert.Equal("1", params("ActionLicenseCheckSuccess"))
        Assert.Equal("xxx_full", params("LicenseLevelOfProduct"))
        Assert.Equal(1033L, Scalar("SELECT lcid FROM poll_requests WHERE machine_id = 'm1'"))
    End Sub

    <Fact>
    Public Sub CheckLicenseRefusals()
        AddScheme(SchemeGUID)
        AddLicense("other", "0DD", customerNumber:="999")
        AddLicense("deleted", "DE1")
        Exec("UPDATE ninja_keys_license_codes SET deleted = 1 WHERE guid = 'deleted'")
        AddLicense("inactive", "1AC", active:=False)
        AddLicense("expired", "E4B", validUntil:=Today.AddDays(-2))

        ' The same refusal codes as registration, plus 3053 for a key marked deleted.
        Assert.Equal({3051}, ExceptionCodes(Licensing(6061, Fields & "ABCDEF", Primary)))
        Assert.Equal({3071}, ExceptionCodes(Licensing(6061, Fields & "0DD", Primary)))
        Assert.Equal({3053}, ExceptionCodes(Licensing(6061, Fields & "DE1", Primary)))
        Assert.Equal({3055}, ExceptionCodes(Licensing(6061, Fields & "1AC", Primary)))
        Dim expired = Licensing(6061, Fields & "E4B", Primary)
        Assert.Equal({3057}, ExceptionCodes(expired))
        ' An expired key still gets encrypted data back beside its exception, at the basic level.
        Assert.Equal("xxx_basic", LicenseParams(expired)("LicenseLevelOfProduct"))
    End Sub

    <Fact>
    Public Sub CheckLicenseBasicMakesATrialKeyAndFindsItAgain()
        AddScheme(SchemeGUID, trialDays:=10)

        ' The key basic makes the handler create a trial key. It is 20 upper-case hex characters,
        ' stored as a test key valid for the scheme's 10 days.
        Dim first = LicenseParams(Licensing(6061, Fields & "basic", Primary))
        Dim trialKey = first("LicenseKey")
        Assert.Matches("^[0-9A-F]{20}$", trialKey)
        Dim validUntil As Date = Scalar("SELECT valid_until FROM ninja_keys_license_codes WHERE license_key = @p0 AND is_test_key = 1", trialKey)
        Assert.Equal(Today.AddDays(10), validUntil.Date)
        Assert.Equal("xxx_trial", first("LicenseLevelOfProduct"))

        ' A second basic request from the same machine returns the same key and creates no second
        ' licence row.
        Assert.Equal(trialKey, LicenseParams(Licensing(6061, Fields & "basic", Primary))("LicenseKey"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes"))
    End Sub

    <Fact>
    Public Sub CheckLicenseOnCiscoSchemeRegistersAndAsksForTheLicensingWindow()
        AddScheme(SchemeGUID, cisco:=True)
        AddLicense("lic1", "A1B2C3")

        ' On a cisco scheme the check registers m1 without a prior AddPhone. It reports cisco_full
        ' although the request names xxx_basic.
        Dim params = LicenseParams(Licensing(6061, Fields & "A1B2C3;LicenseLevelOfProduct=xxx_basic", Primary))
        Assert.Equal("1", params("Registered"))
        Assert.Equal("cisco_full", params("LicenseLevelOfProduct"))
        Assert.Equal("1:", params("ShowLicensingWindow"))
        ' The window is also recorded as shown for m1.
        Assert.Equal(1L, Scalar("SELECT shown FROM licensing_window WHERE machine_id = 'm1'"))
    End Sub

    <Fact>
    Public Sub CheckLicenseMIAPhoneUsesTheProfileSalt()
        Dim query = "&schemeguid=" & SchemeGUID
        ' Request 6088 is encrypted with the key salt. Without a schemeguid in the query it
        ' answers 2011, even before the scheme exists.
        Assert.Equal({2011}, ExceptionCodes(Licensing(6088, Fields & "A1B2C3", key:="salt")))
        AddScheme(SchemeGUID)
        AddLicense("lic1", "A1B2C3")
        AddPhone("lic1", "m1")
        ' With the schemeguid in the query but no \WebApp\ParamSalt param for the scheme, it
        ' answers 2015.
        Assert.Equal({2015}, ExceptionCodes(Licensing(6088, Fields & "A1B2C3", key:="salt", query:=query)))

        ' Once the profile's salt equals the encryption key, the request succeeds. The answer
        ' itself still decrypts with the SDK key in LicenseParams.
        Exec("INSERT INTO profile_params (scheme_guid, name, value) VALUES (@p0, '\WebApp\ParamSalt', 'salt')", SchemeGUID)
        Dim answer = Licensing(6088, Fields & "A1B2C3", key:="salt", query:=query)
        Assert.Empty(ExceptionCodes(answer))
        Assert.Equal("1", LicenseParams(answer)("Registered"))
    End Sub

End Class
