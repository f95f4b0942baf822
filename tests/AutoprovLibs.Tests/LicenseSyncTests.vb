Imports AutoprovLibs.ServerLicense
Imports AutoprovLibs.v2.Structures
Imports RequestType = HelpersAutoprov.Enums.Sync.RequestType

''' <summary>
''' Runs HelpersAutoprov.dbSync.PhoneLicensing between the test side and a SyncServer partner that
''' answers under the Lic it is given. Both sides use the salt "salt", with P as the primary's GUID
''' and F as the fallback's. The partner works on the same database that the test reads, so each
''' assertion sees the rows the receiver changed.
''' </summary>
Public Class LicenseSyncTests
    Inherits TestServer

    ''' <summary>
    ''' Returns primary P with fallback enabled and partner F at the given URL. The empty default
    ''' URL is for a license that only a SyncServer serves and that never sends anything itself.
    ''' </summary>
    Private Shared Function Primary(Optional fallbackURL As String = "") As Lic
        Return New Lic With {.serverType = Enums.ServerType.Primary, .serverGUID = "P", .saltKey = "salt", .autoprovURL = "http://primary/",
                             .enableFallback = True, .fallbackServerGUID = "F", .fallbackAutoprovURL = fallbackURL}
    End Function

    ''' <summary>
    ''' Returns fallback F together with the primaries it accepts. Because the parameter is a
    ''' ParamArray, Fallback() gives an empty primary list.
    ''' </summary>
    Private Shared Function Fallback(ParamArray primaries() As LicPrimaryServer) As Lic
        Return New Lic With {.serverType = Enums.ServerType.Fallback, .serverGUID = "F", .saltKey = "salt", .PrimaryServers = primaries.ToList()}
    End Function

    ''' <summary>
    ''' Primary P is enabled but has no AutoprovURL. That is enough for a fallback that only
    ''' receives from P and never contacts it.
    ''' </summary>
    Private Shared ReadOnly PrimaryP As New LicPrimaryServer With {.ServerGUID = "P", .Enabled = True}

    ''' <summary>
    ''' Reduces the result's errors to their types so they can be compared as a whole array.
    ''' </summary>
    Private Shared Function Errors(result As Sync.SyncResult) As Sync.ErrorType()
        Return result.Errors.Select(Function(x) x.Type).ToArray()
    End Function

    <Fact>
    Public Sub PrimaryPullsWhatChangedSinceItsTimeStamp()
        ' The first ServerSync's time stamp is set to an hour ago. A full sync should send only
        ' rows changed after it.
        Dim config = AutoprovLibs.v2.Config.GetConfig(False, 0)
        Dim lastRun = Now.AddHours(-1)
        config.ServerSyncs(0).TimeStamp = lastRun
        config.ServerSyncs(0).BgTaskTimerInMinutes = 15
        ' The "new" license, its phone and its Lines param are fresh. The "old" license and its
        ' phone are backdated to 2000, before the stamp, but the old-gone phone id is recorded in
        ' phoneids_deleted now, so exactly one delete is due.
        AddLicense("new", "AAA1")
        AddLicense("old", "BBB2")
        Exec("UPDATE ninja_keys_license_codes SET changed_on = '2000-01-01 00:00:00' WHERE guid = 'old'")
        AddPhone("new", "m1")
        Exec("INSERT INTO ninja_keys_license_codes_params (guid, license_guid, name, value) VALUES ('p1', 'new', 'Lines', '4')")
        AddPhone("old", "gone")
        Exec("UPDATE ninja_keys_license_codes_phoneids SET changed_on = '2000-01-01 00:00:00' WHERE guid = 'old-gone'")
        Exec("INSERT INTO phoneids_deleted (guid, deleted_on) VALUES ('old-gone', @p0)", Now)

        Using fallbackServer As New SyncServer(Fallback(PrimaryP))
            ' The expected counts 1, 1, 1 and 1 are the new license, its Lines param, its m1 phone
            ' and the old-gone delete. After this full sync the old-gone row must be gone and the
            ' stored stamp must have moved past lastRun.
            Dim results = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(Primary(fallbackServer.BaseURL), config, 10, RequestType.SendLicensesSyncRequest, "")
            Dim result = Assert.Single(results)
            Assert.Empty(result.Errors)
            Assert.Equal({1, 1, 1, 1}, {result.CountLicenseCodes, result.CountLicenseCodesParams, result.CountLicenseCodesPhoneIDs, result.CountLicenseCodesPhoneIDsDeletes})
            Assert.Equal("F", result.TargetServer.GUID)
            Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids WHERE guid = 'old-gone'"))
            Assert.True(AutoprovLibs.v2.Config.GetConfig(False, 0).ServerSyncs(0).TimeStamp > lastRun)

            'one license key: only its rows, and the time stamp stays
            Dim stamp = AutoprovLibs.v2.Config.GetConfig(False, 0).ServerSyncs(0).TimeStamp
            ' BBB2 is the backdated license, so its row is sent even though it is older than the
            ' stamp. It has no params, and its only phone row was deleted above, hence the zeros.
            ' A single-license sync must also leave the stored stamp where it was.
            Dim one = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(Primary(fallbackServer.BaseURL), config, 10, RequestType.SendOneLicenseSyncRequest, "BBB2").Single()
            Assert.Equal({1, 0, 0}, {one.CountLicenseCodes, one.CountLicenseCodesParams, one.CountLicenseCodesPhoneIDs})
            Assert.Equal(stamp, AutoprovLibs.v2.Config.GetConfig(False, 0).ServerSyncs(0).TimeStamp)
        End Using
    End Sub

    <Fact>
    Public Sub FallbackPullsFromEachEnabledPrimary()
        AddLicense("lic1", "AAA1")
        Using primaryServer As New SyncServer(Primary())
            ' P points at a live server and is enabled, while P2 is disabled. A single result that
            ' targets P shows that only enabled primaries are pulled from.
            Dim fallbackLicense = Fallback(New LicPrimaryServer With {.ServerGUID = "P", .AutoprovURL = primaryServer.BaseURL, .Enabled = True},
                                           New LicPrimaryServer With {.ServerGUID = "P2", .AutoprovURL = "http://127.0.0.1:9/", .Enabled = False})
            Dim result = Assert.Single(HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(fallbackLicense, AutoprovLibs.v2.Config.GetConfig(False, 0), 10, RequestType.SendOneLicenseSyncRequest, "AAA1"))
            Assert.Empty(result.Errors)
            Assert.Equal(1, result.CountLicenseCodes)
            Assert.Equal("P", result.TargetServer.GUID)
        End Using
    End Sub

    <Fact>
    Public Sub AServerWithoutPartnerSendsNothing()
        ' Without enableFallback a primary has no partner, so nothing is sent even though the
        ' config is Nothing. A default Lic has no partner either. A fallback with an empty primary
        ' list still counts as having a sync server.
        Dim alone = Primary()
        alone.enableFallback = False
        Assert.False(HelpersAutoprov.dbSync.PhoneLicensing.HaveSyncServer(alone))
        Assert.Empty(HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(alone, Nothing, 10, RequestType.SendLicensesSyncRequest, ""))
        Assert.False(HelpersAutoprov.dbSync.PhoneLicensing.HaveSyncServer(New Lic))
        Assert.True(HelpersAutoprov.dbSync.PhoneLicensing.HaveSyncServer(Fallback()))
    End Sub

    <Fact>
    Public Sub PushesChangeTheReceiversRows()
        AddLicense("lic1", "AAA1")
        AddPhone("lic1", "m1")
        Using fallbackServer As New SyncServer(Fallback(PrimaryP))
            Dim primaryLicense = Primary(fallbackServer.BaseURL)
            ' Each push sends one change for key AAA1 or for a phone GUID. The receiver applies
            ' it, and the following query reads that change back from the shared database.
            Dim push = Function(o As Sync.SyncRequest.clsPushObject, type As RequestType) HelpersAutoprov.dbSync.PhoneLicensing.SendSyncPushOneLicenseOrPhoneID(primaryLicense, Nothing, 10, o, type)

            Assert.True(push(New Sync.SyncRequest.clsPushObject With {.LicenseKey = "AAA1", .IsActive = False}, RequestType.SendLicenseKeyIsActive).LicenseUpdated)
            Assert.Equal(0L, Scalar("SELECT is_active FROM ninja_keys_license_codes"))

            Dim until = New Date(2031, 5, 6)
            Assert.True(push(New Sync.SyncRequest.clsPushObject With {.LicenseKey = "AAA1", .ValidUntil = until}, RequestType.SendLicenseKeyValidUntil).LicenseUpdated)
            Assert.Equal(until, CDate(Scalar("SELECT valid_until FROM ninja_keys_license_codes")))

            ' The new phone row ph2 is expected to be linked to lic1, which the receiver looks up
            ' from the license key AAA1.
            Assert.True(push(New Sync.SyncRequest.clsPushObject With {.LicenseKey = "AAA1", .PhoneIdGUID = "ph2", .PhoneId = "m2", .PhoneStatus = 0}, RequestType.SendPhoneIdUpdate).LicenseCodePhoneIdUpdated)
            Assert.Equal("lic1", Scalar("SELECT license_guid FROM ninja_keys_license_codes_phoneids WHERE guid = 'ph2'"))

            ' lic1-m1 is the GUID AddPhone gave the m1 phone, in the form license-phone.
            Assert.True(push(New Sync.SyncRequest.clsPushObject With {.PhoneIdGUID = "lic1-m1"}, RequestType.SendPhoneIdDelete).LicenseCodePhoneIdDeleted)
            Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids WHERE guid = 'lic1-m1'"))
        End Using
    End Sub

    <Fact>
    Public Sub AFallbackPushesToEachEnabledPrimary()
        AddLicense("lic1", "AAA1")
        Dim secondLicense = Primary()
        secondLicense.serverGUID = "P2"
        ' Two primaries each run their own server. A single push from the fallback must reach
        ' both, one request each, and the combined result must carry no errors.
        Using first As New SyncServer(Primary()), second As New SyncServer(secondLicense)
            Dim fallbackLicense = Fallback(New LicPrimaryServer With {.ServerGUID = "P", .AutoprovURL = first.BaseURL, .Enabled = True},
                                           New LicPrimaryServer With {.ServerGUID = "P2", .AutoprovURL = second.BaseURL, .Enabled = True})
            Dim result = HelpersAutoprov.dbSync.PhoneLicensing.SendSyncPushOneLicenseOrPhoneID(fallbackLicense, Nothing, 10, New Sync.SyncRequest.clsPushObject With {.LicenseKey = "AAA1", .IsActive = False}, RequestType.SendLicenseKeyIsActive)
            Assert.Empty(result.Errors)
            Assert.True(result.LicenseUpdated)
            Assert.Equal({1, 1}, {first.Requests, second.Requests})
        End Using
    End Sub

    <Fact>
    Public Sub SendersReportAnUnreachablePartner()
        ' The server is disposed before use, so its base URL is expected to refuse connections.
        ' Both a pull and a push must then report a single Exception error rather than throw.
        Dim unreachable As String
        Using gone As New SyncServer(Nothing)
            unreachable = gone.BaseURL
        End Using
        Dim pulled = HelpersAutoprov.dbSync.PhoneLicensing.SendSyncRequest(Nothing, 10, False, "P", "F", RequestType.SendOneLicenseSyncRequest, Now, "AAA1", "salt", unreachable)
        Assert.Equal({Sync.ErrorType.Exception}, Errors(pulled))
        Dim pushed = HelpersAutoprov.dbSync.PhoneLicensing.SendSyncPushOneLicenseOrPhoneID(Primary(unreachable), Nothing, 10, New Sync.SyncRequest.clsPushObject With {.LicenseKey = "AAA1"}, RequestType.SendLicenseKeyIsActive)
        Assert.Equal({Sync.ErrorType.Exception}, Errors(pushed))
    End Sub

    <Fact>
    Public Sub LicenseRemovalOnFallbackOnly()
        AddLicense("lic1", "AAA1")
        AddPhone("lic1", "m1")
        Using receiver As New SyncServer(Primary())
            ' The request goes from F to a receiver that serves a primary license. It is refused
            ' after exactly one request, and the license row stays. Once the receiver serves a
            ' fallback license, the same call with the roles swapped removes the license and its
            ' phone rows.
            Dim refused = HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseRemovalToFallback(10, "F", "P", "lic1", "AAA1", "salt", receiver.BaseURL)
            Assert.Contains(Sync.ErrorType.License_removal_request_not_allowd_on_primary_server, Errors(refused))
            Assert.Equal(1, receiver.Requests)
            Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes"))

            receiver.License = Fallback(PrimaryP)
            Dim removed = HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseRemovalToFallback(10, "P", "F", "lic1", "AAA1", "salt", receiver.BaseURL)
            Assert.Empty(removed.Errors)
            Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes"))
            Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids"))
        End Using
    End Sub

    <Fact>
    Public Sub LicenseResetOfTheAllowedSchemeOnly()
        AddLicense("lic1", "AAA1")
        AddPhone("lic1", "m1")
        Using fallbackServer As New SyncServer(Fallback(PrimaryP))
            ' A reset for a scheme other than the base SchemeGUID is refused and the phone row is
            ' kept. The same reset for SchemeGUID clears the license's phone rows.
            Dim refused = HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseReset(10, "P", "F", "another", "AAA1", "salt", fallbackServer.BaseURL)
            Assert.Equal({Sync.ErrorType.Request_type_not_allowed_for_this_scheme}, Errors(refused))
            Assert.Equal(1, fallbackServer.Requests)
            Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids"))

            Assert.Empty(HelpersAutoprov.dbSync.PhoneLicensing.SendLicenseReset(10, "P", "F", SchemeGUID, "AAA1", "salt", fallbackServer.BaseURL).Errors)
            Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids"))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiversRefuse()
        Using fallbackServer As New SyncServer(Fallback(PrimaryP))
            ' Pulls one license from fallback F with the requester and target chosen by the
            ' caller. Target X is not F, requester Z is not among its primaries, and a removal
            ' request is the wrong type for this exchange. Each case must give exactly one
            ' matching error.
            Dim send = Function(requester As String, target As String, type As RequestType) Errors(HelpersAutoprov.dbSync.PhoneLicensing.SendSyncRequest(Nothing, 10, False, requester, target, type, Now, "AAA1", "salt", fallbackServer.BaseURL))
            Assert.Equal({Sync.ErrorType.Target_server_does_not_match}, send("P", "X", RequestType.SendOneLicenseSyncRequest))
            Assert.Equal({Sync.ErrorType.Request_server_does_not_match}, send("Z", "F", RequestType.SendOneLicenseSyncRequest))
            Assert.Equal({Sync.ErrorType.Wrong_request_type}, send("P", "F", RequestType.SendLicenseRemovalRequest))

            ' Once the partner serves no license, the requester is expected to report
            ' Sync_response_is_null.
            fallbackServer.License = Nothing
            Assert.Equal({Sync.ErrorType.Sync_response_is_null}, send("P", "F", RequestType.SendOneLicenseSyncRequest))
        End Using

        ' A receiver called directly with a Nothing license fails on the license even though the
        ' body holds one byte. With a valid fallback license, a zero-length body gives the empty
        ' input stream error instead.
        Dim noLicence = HelpersAutoprov.dbSync.PhoneLicensing.ReceiveSyncRequest(Nothing, New IO.MemoryStream({1}), 1)
        Assert.Equal(Sync.ErrorType.Server_license_could_not_be_loaded, noLicence.Errors.Single().Type)
        Dim emptyBody = HelpersAutoprov.dbSync.PhoneLicensing.ReceiveSyncRequest(Fallback(PrimaryP), New IO.MemoryStream(), 0)
        Assert.Equal(Sync.ErrorType.Empty_input_stream_incomming, emptyBody.Errors.Single().Type)
    End Sub

End Class
