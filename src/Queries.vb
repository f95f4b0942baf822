Imports HelpersAutoprov
Imports SyncStructures = AutoprovLibs.v2.Structures.Sync

Public Class Queries

    ''' <summary>
    ''' These are resolved once, when the class is first used, from the enum member names.
    ''' </summary>
    Private Shared ReadOnly tbCodes As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
    Private Shared ReadOnly tbPhoneIds As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
    Private Shared ReadOnly tbParams As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)

    Friend Shared Function ReadLicenseCodes(withPhoneIdsAndParams As Boolean, where As String, ParamArray values() As Object) As List(Of Structures.LicenseCode)
        Dim codes As New List(Of Structures.LicenseCode)
        ' values is handed on as the array itself, so its order decides which @p each value binds
        ' to.
        For Each row As DataRow In DB.Read("SELECT * FROM " & tbCodes & " WHERE " & where & " ORDER BY rowid", values).Rows
            Dim code As New Structures.LicenseCode With {
                .GUID = row("guid"),
                .LicenseKey = row("license_key"),
                .SchemeGUID = row("scheme_guid"),
                .CustomerNumber = row("customer_number"),
                .InvoiceNumber = row("invoice_number"),
                .BrandID = row("brand_id"),
                .IsTestKey = CBool(row("is_test_key")),
                .IsActive = CBool(row("is_active")),
                .Deleted = CBool(row("deleted")),
                .LicenseDate = DateOf(row("license_date")),
                .ValidUntil = DateOf(row("valid_until")),
                .RequestedOn = DateOf(row("requested_on")),
                .LicenseCounter = row("license_counter")
            }
            ' Otherwise the child lists stay the empty lists that LicenseCode starts with. This is
            ' how the sync responses use it, carrying phone IDs and params in lists of their own.
            If withPhoneIdsAndParams Then
                code.LicenseCodePhoneIds = ReadPhoneIds("license_guid = @p0", code.GUID)
                code.LicenseCodeParams = ReadParams("license_guid = @p0", code.GUID)
            End If
            codes.Add(code)
        Next
        Return codes
    End Function

    Private Shared Function ReadPhoneIds(where As String, ParamArray values() As Object) As List(Of Structures.LicenseCodePhoneId)
        Dim phoneIds As New List(Of Structures.LicenseCodePhoneId)
        For Each row As DataRow In DB.Read("SELECT guid, license_guid, phone_id, phone_status FROM " & tbPhoneIds & " WHERE " & where & " ORDER BY rowid", values).Rows
            ' phone_status is read as an integer and taken as a PhoneStatuses value: 0 is
            ' Registered and 1 is Unregistered.
            phoneIds.Add(New Structures.LicenseCodePhoneId With {.GUID = row("guid"), .LicenseGUID = row("license_guid"), .PhoneId = row("phone_id"), .PhoneStatus = CInt(row("phone_status"))})
        Next
        Return phoneIds
    End Function

    Private Shared Function ReadParams(where As String, ParamArray values() As Object) As List(Of Structures.LicenseCodeParam)
        Dim params As New List(Of Structures.LicenseCodeParam)
        For Each row As DataRow In DB.Read("SELECT guid, license_guid, name, value FROM " & tbParams & " WHERE " & where & " ORDER BY rowid", values).Rows
            params.Add(New Structures.LicenseCodeParam With {.GUID = row("guid"), .LicenseGUID = row("license_guid"), .Name = row("name"), .Value = If(IsDBNull(row("value")), "", row("value"))})
        Next
        Return params
    End Function

    ''' <summary>
    ''' NULL dates become 1899-12-31, the same value that c_Scheme.validUntil starts with.
    ''' </summary>
    Private Shared Function DateOf(value As Object) As Date
        Return If(IsDBNull(value), New Date(1899, 12, 31), CDate(value))
    End Function

    ''' <summary>
    ''' Adds the phone ID to the license of the key; the number of rows added.
    ''' </summary>
    Private Shared Function AddPhoneId(phoneIdGUID As String, phoneId As String, status As Integer, licenseKey As String) As Integer
        ' The INSERT ... SELECT adds one row per license whose key matches, ignoring case. An
        ' unknown key inserts nothing and returns 0, which callers treat as failure.
        Return DB.Execute("INSERT INTO " & tbPhoneIds & " (guid, license_guid, phone_id, phone_status, changed_on) SELECT @p0, guid, @p1, @p2, @p3 FROM " & tbCodes & " WHERE license_key = @p4 COLLATE NOCASE",
                          phoneIdGUID, phoneId, status, Now, licenseKey)
    End Function

    Friend Shared Function NewGUID() As String
        ' The "N" format gives 32 hex digits without hyphens.
        Return Guid.NewGuid().ToString("N")
    End Function

    Public Shared Function check_show_licensing_window_GetLastEntry(schemeGUID As String, machineID As String) As Structures.LicensingWindowEntry
        ' Takes the latest entry by rowid; the result is Nothing when the scheme and machine have
        ' none.
        Dim rows = DB.Read("SELECT shown, robo_time_stamp FROM licensing_window WHERE scheme_guid = @p0 AND machine_id = @p1 ORDER BY rowid DESC LIMIT 1", schemeGUID, machineID).Rows
        If rows.Count = 0 Then Return Nothing
        Return New Structures.LicensingWindowEntry With {.LicensingWindowShown = CBool(rows(0)("shown")), .RoboTimeStamp = rows(0)("robo_time_stamp")}
    End Function

    Public Shared Sub check_show_licensing_window_AddEntry(schemeGUID As String, machineID As String, licensingWindowShown As Boolean)
        ' Stamped with the server's local time.
        DB.Execute("INSERT INTO licensing_window (scheme_guid, machine_id, shown, robo_time_stamp) VALUES (@p0, @p1, @p2, @p3)", schemeGUID, machineID, licensingWindowShown, Now)
    End Sub

    Public Class PhoneLicensing

        ''' <summary>
        ''' The scheme's licenses that the machine (or its previous ID) is on, and the one of the key sent.
        ''' </summary>
        Public Shared Function GetPhoneLicenses___PHONE_STARTUP(xLicense As AutoprovLibs.ServerLicense.Lic, profile As AutoprovLibs.v2.Structures.AutoprovProfile, requestData As Cloud.IncomingParams.Licensing, isCiscoMIAuCSTA As Boolean, ByRef externalException As Exception) As List(Of Structures.LicenseCode)
            ' Errors do not propagate: the exception goes to externalException and the result is
            ' Nothing.
            Try
                ' A license is taken when its key matches (ignoring case) or when either machine
                ' ID is on it, in any phone status. Each license appears once, with its phone IDs
                ' and params.
                Return ReadLicenseCodes(True, "scheme_guid = @p0 AND (license_key = @p1 COLLATE NOCASE OR guid IN (SELECT license_guid FROM " & tbPhoneIds & " WHERE phone_id IN (@p2, @p3)))",
                                        requestData.SchemeGUID, requestData.LicenseKey, requestData.MachineID, requestData.PrevMachineID)
            Catch ex As Exception
                externalException = ex
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The license of the key, or without a key the one the machine is registered on; never Nothing.
        ''' </summary>
        Public Shared Function GetPhoneLicense(schemeGUID As String, machineID As String, prevMachineID As String, brandID As Integer, licenseKey As String) As Structures.LicenseCode
            Dim codes As List(Of Structures.LicenseCode)
            ' Without a key, only phone IDs in status 0 (Registered) count. A machine whose phone
            ' IDs are all unregistered therefore finds no license this way.
            If String.IsNullOrEmpty(licenseKey) Then
                codes = ReadLicenseCodes(True, "scheme_guid = @p0 AND guid IN (SELECT license_guid FROM " & tbPhoneIds & " WHERE phone_id IN (@p1, @p2) AND phone_status = 0)", schemeGUID, machineID, prevMachineID)
            Else
                codes = ReadLicenseCodes(True, "scheme_guid = @p0 AND license_key = @p1 COLLATE NOCASE", schemeGUID, licenseKey)
            End If
            ' When several licenses match, the one with the lowest rowid is returned.
            If codes.Count > 0 Then Return codes(0)
            ' When nothing is found, the result is an empty LicenseCode whose GUID is "", so
            ' callers test the GUID rather than Nothing.
            Return New Structures.LicenseCode
        End Function

        Public Shared Function RegisterPhone(licenseCodePhoneIdGUID As String, licenseKey As String, machineID As String, stampChange As Boolean) As Boolean
            Return SetPhoneStatus(licenseCodePhoneIdGUID, licenseKey, machineID, Structures.LicenseCodePhoneId.PhoneStatuses.Registered, stampChange)
        End Function

        Public Shared Function UnregisterPhone(licenseCodePhoneIdGUID As String, licenseKey As String, machineID As String, stampChange As Boolean) As Boolean
            Return SetPhoneStatus(licenseCodePhoneIdGUID, licenseKey, machineID, Structures.LicenseCodePhoneId.PhoneStatuses.Unregistered, stampChange)
        End Function

        ''' <summary>
        ''' Without a phone ID GUID the machine gets a new phone ID on the key's license.
        ''' </summary>
        Private Shared Function SetPhoneStatus(licenseCodePhoneIdGUID As String, licenseKey As String, machineID As String, status As Structures.LicenseCodePhoneId.PhoneStatuses, stampChange As Boolean) As Boolean
            ' Returns True only when exactly one row is inserted; an unknown key inserts none.
            If String.IsNullOrEmpty(licenseCodePhoneIdGUID) Then
                Return AddPhoneId(NewGUID(), machineID, status, licenseKey) = 1
            End If
            ' Now is always bound as @p2 but is only used when stampChange adds changed_on.
            ' Without the stamp, Sync.GetLicenses(timeStamp) does not pick up the change, because
            ' it selects rows by changed_on.
            Return DB.Execute("UPDATE " & tbPhoneIds & " SET phone_status = @p1" & If(stampChange, ", changed_on = @p2", "") & " WHERE guid = @p0", licenseCodePhoneIdGUID, CInt(status), Now) = 1
        End Function

        ''' <summary>
        ''' Removes the license with its phone IDs and params; a primary hands the removal on to its fallback when asked.
        ''' </summary>
        Public Shared Function SUPERADMIN_RemoveLicense(xLicense As AutoprovLibs.ServerLicense.Lic, licenseGUID As String, licenseKey As String, sendToFallback As Boolean) As Boolean
            ' Children are found through the code row, which must match both its GUID and its key.
            ' The key is compared case-sensitively here.
            Dim ofLicense As String = "license_guid IN (SELECT guid FROM " & tbCodes & " WHERE guid = @p0 AND license_key = @p1)"
            ' Phone IDs and params are removed first: once the code row is gone, this subquery
            ' finds nothing and they would stay behind.
            DeletePhoneIds(ofLicense, licenseGUID, licenseKey)
            DB.Execute("DELETE FROM " & tbParams & " WHERE " & ofLicense, licenseGUID, licenseKey)
            Dim removed = DB.Execute("DELETE FROM " & tbCodes & " WHERE guid = @p0 AND license_key = @p1", licenseGUID, licenseKey) > 0
            ' AndAlso short-circuits, so xLicense is only read after a removal with sendToFallback
            ' set. Forwarding happens only from a primary with fallback enabled.
            If removed AndAlso sendToFallback AndAlso xLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary AndAlso xLicense.enableFallback Then
                dbSync.PhoneLicensing.SendLicenseRemovalToFallback(0, xLicense.serverGUID, xLicense.fallbackServerGUID, licenseGUID, licenseKey, xLicense.saltKey, xLicense.fallbackAutoprovURL)
            End If
            Return removed
        End Function

        ''' <summary>
        ''' Frees every seat of the key: its phone IDs are removed.
        ''' </summary>
        Public Shared Function ResetLicense(xLicense As AutoprovLibs.ServerLicense.Lic, schemeGUID As String, licenseKey As String) As Boolean
            ' Only phone IDs are removed; the license row stays. Returns False when the key has no
            ' phone IDs or is not in the scheme.
            Return DeletePhoneIds("license_guid IN (SELECT guid FROM " & tbCodes & " WHERE scheme_guid = @p0 AND license_key = @p1 COLLATE NOCASE)", schemeGUID, licenseKey) > 0
        End Function

        ''' <summary>
        ''' Deletes the phone IDs and lists them as deleted, so that the partner's next sync deletes them too.
        ''' </summary>
        Private Shared Function DeletePhoneIds(where As String, ParamArray values() As Object) As Integer
            ' The time stamp takes the next placeholder after the caller's values: with @p0 and
            ' @p1 in where, Now binds as @p2. The GUIDs are recorded before the delete because
            ' this SELECT needs the rows to still exist.
            DB.Execute("INSERT OR REPLACE INTO phoneids_deleted (guid, deleted_on) SELECT guid, @p" & values.Length & " FROM " & tbPhoneIds & " WHERE " & where, values.Concat({Now}).ToArray())
            ' Returns the number of phone IDs deleted, with the same where and values as the
            ' record step.
            Return DB.Execute("DELETE FROM " & tbPhoneIds & " WHERE " & where, values)
        End Function

    End Class

    ''' <summary>
    ''' Both ends of the license synchronisation between servers.
    ''' </summary>
    Public Class Sync

        ''' <summary>
        ''' Each code is written with INSERT OR REPLACE and changed_on set to this server's Now.
        ''' Received rows therefore count as changed here and show up in this server's own
        ''' GetLicenses(timeStamp).
        ''' </summary>
        Public Shared Sub SaveLicenseCodes(useInternRequest As Boolean, licenseCodes As List(Of Structures.LicenseCode), ByRef counterUpdateErrors As Integer, debugLevel As Integer, ByRef counter As Integer)
            For Each code In licenseCodes
                ' Rows are saved one at a time without a transaction. A failing row only raises
                ' counterUpdateErrors, and the rest still save.
                Save(counterUpdateErrors, counter, "INSERT OR REPLACE INTO " & tbCodes & " (guid, license_key, customer_number, invoice_number, scheme_guid, brand_id, is_test_key, is_active, deleted, license_date, valid_until, requested_on, license_counter, changed_on) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)",
                     code.GUID, code.LicenseKey, code.CustomerNumber, code.InvoiceNumber, code.SchemeGUID, code.BrandID, code.IsTestKey, code.IsActive, code.Deleted, code.LicenseDate, code.ValidUntil, code.RequestedOn, code.LicenseCounter, Now)
            Next
        End Sub

        Public Shared Sub SaveLicenseCodesParams(params As List(Of Structures.LicenseCodeParam), ByRef counterUpdateErrors As Integer, debugLevel As Integer, ByRef counter As Integer)
            For Each param In params
                Save(counterUpdateErrors, counter, "INSERT OR REPLACE INTO " & tbParams & " (guid, license_guid, name, value, changed_on) VALUES (@p0, @p1, @p2, @p3, @p4)",
                     param.GUID, param.LicenseGUID, param.Name, param.Value, Now)
            Next
        End Sub

        Public Shared Sub SaveLicenseCodesPhoneIDs(phoneIds As List(Of Structures.LicenseCodePhoneId), ByRef counterUpdateErrors As Integer, debugLevel As Integer, ByRef counter As Integer)
            For Each phoneId In phoneIds
                Save(counterUpdateErrors, counter, "INSERT OR REPLACE INTO " & tbPhoneIds & " (guid, license_guid, phone_id, phone_status, changed_on) VALUES (@p0, @p1, @p2, @p3, @p4)",
                     phoneId.GUID, phoneId.LicenseGUID, phoneId.PhoneId, CInt(phoneId.PhoneStatus), Now)
            Next
        End Sub

        ''' <summary>
        ''' counter grows by the rows actually deleted, so an unknown GUID adds 0; Save, by
        ''' contrast, counts statements.
        ''' </summary>
        Public Shared Sub DeletePhoneIDs(phoneIdGUIDs As List(Of String), ByRef counterUpdateErrors As Integer, ByRef counter As Integer)
            For Each phoneIdGUID In phoneIdGUIDs
                Try
                    counter += DB.Execute("DELETE FROM " & tbPhoneIds & " WHERE guid = @p0", phoneIdGUID)
                Catch ex As Exception
                    counterUpdateErrors += 1
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Counts statements that ran without an exception, not rows; the exception itself is
        ''' dropped.
        ''' </summary>
        Private Shared Sub Save(ByRef counterUpdateErrors As Integer, ByRef counter As Integer, sql As String, ParamArray values() As Object)
            Try
                DB.Execute(sql, values)
                counter += 1
            Catch ex As Exception
                counterUpdateErrors += 1
            End Try
        End Sub

        ''' <summary>
        ''' Every license row changed since the time stamp, with the phone IDs deleted since then.
        ''' </summary>
        Public Shared Function GetLicenses(timeStamp As Date) As SyncStructures.SyncResponse
            ' The test changed_on >= timeStamp includes the bound, so rows stamped exactly at the
            ' time stamp are sent again on the next run. Codes come without children. Params and
            ' phone IDs changed since then arrive in their own lists, even when their code did not
            ' change.
            Dim response As New SyncStructures.SyncResponse With {
                .LicenseCodes = ReadLicenseCodes(False, "changed_on >= @p0", timeStamp),
                .LicenseCodesParams = ReadParams("changed_on >= @p0", timeStamp),
                .LicenseCodesPhoneIDs = ReadPhoneIds("changed_on >= @p0", timeStamp)
            }
            ' These are the GUIDs DeletePhoneIds recorded since the time stamp, so the receiver
            ' can delete phone IDs it still holds.
            For Each row As DataRow In DB.Read("SELECT guid FROM phoneids_deleted WHERE deleted_on >= @p0", timeStamp).Rows
                response.PhoneIdsDeletes.Add(row("guid"))
            Next
            Return response
        End Function

        Public Shared Function GetLicenses(licenseKey As String) As SyncStructures.SyncResponse
            ' Ignores changed_on and sends no deletions: this is the whole current state of one
            ' key, matched ignoring case.
            Dim ofLicense As String = "license_guid IN (SELECT guid FROM " & tbCodes & " WHERE license_key = @p0 COLLATE NOCASE)"
            Return New SyncStructures.SyncResponse With {
                .LicenseCodes = ReadLicenseCodes(False, "license_key = @p0 COLLATE NOCASE", licenseKey),
                .LicenseCodesParams = ReadParams(ofLicense, licenseKey),
                .LicenseCodesPhoneIDs = ReadPhoneIds(ofLicense, licenseKey)
            }
        End Function

        ''' <summary>
        ''' Every license with the key (ignoring case) is set, and changed_on is restamped.
        ''' LicenseUpdated is True when at least one row changed.
        ''' </summary>
        Public Shared Function UpdateLicenseKeyIsActive(pushObject As SyncStructures.SyncRequest.clsPushObject) As SyncStructures.SyncResponse
            Return New SyncStructures.SyncResponse With {
                .LicenseUpdated = DB.Execute("UPDATE " & tbCodes & " SET is_active = @p1, changed_on = @p2 WHERE license_key = @p0 COLLATE NOCASE", pushObject.LicenseKey, pushObject.IsActive, Now) > 0
            }
        End Function

        ''' <summary>
        ''' Works like the IsActive update but for valid_until, so the change also travels on in the
        ''' next sync.
        ''' </summary>
        Public Shared Function UpdateLicenseKeyValidUntil(pushObject As SyncStructures.SyncRequest.clsPushObject) As SyncStructures.SyncResponse
            Return New SyncStructures.SyncResponse With {
                .LicenseUpdated = DB.Execute("UPDATE " & tbCodes & " SET valid_until = @p1, changed_on = @p2 WHERE license_key = @p0 COLLATE NOCASE", pushObject.LicenseKey, pushObject.ValidUntil, Now) > 0
            }
        End Function

        ''' <summary>
        ''' Updates the phone ID, or adds it to the key's license when it is not here yet.
        ''' </summary>
        Public Shared Function UpdatePhoneID(pushObject As SyncStructures.SyncRequest.clsPushObject) As SyncStructures.SyncResponse
            ' The phone ID is found by GUID alone; the pushed LicenseKey is only used when no row
            ' has that GUID.
            Dim updated = DB.Execute("UPDATE " & tbPhoneIds & " SET phone_id = @p1, phone_status = @p2, changed_on = @p3 WHERE guid = @p0",
                                     pushObject.PhoneIdGUID, pushObject.PhoneId, pushObject.PhoneStatus, Now)
            If updated = 0 Then
                ' The added row keeps the pushed GUID, so both servers share it. An unknown key
                ' leaves updated at 0.
                updated = AddPhoneId(pushObject.PhoneIdGUID, pushObject.PhoneId, pushObject.PhoneStatus, pushObject.LicenseKey)
            End If
            Return New SyncStructures.SyncResponse With {.LicenseCodePhoneIdUpdated = updated > 0}
        End Function

        Public Shared Function RemovePhoneID(pushObject As SyncStructures.SyncRequest.clsPushObject) As SyncStructures.SyncResponse
            ' Unlike DeletePhoneIds, this delete is not recorded in phoneids_deleted, so
            ' GetLicenses does not pass it on.
            Return New SyncStructures.SyncResponse With {
                .LicenseCodePhoneIdDeleted = DB.Execute("DELETE FROM " & tbPhoneIds & " WHERE guid = @p0", pushObject.PhoneIdGUID) > 0
            }
        End Function

    End Class

End Class
