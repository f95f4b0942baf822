Imports HelpersAutoprov

Namespace Global.AutoprovLibs.v1

    ''' <summary>
    ''' Makes new license keys for the license tables named.
    ''' </summary>
    Public Class KeysLicense

        ''' <summary>
        ''' Part of every hash input for generated keys.
        ''' </summary>
        Private ReadOnly pSeed As String
        Private ReadOnly pTbKeys As String

        Public Sub New(trialDays As Integer, seed As String, tbKeys As String, tbPhoneIds As String, tbParams As String)
            pSeed = seed
            pTbKeys = tbKeys
        End Sub

        ''' <summary>
        ''' A key of 20 hex digits that no license holds yet.
        ''' </summary>
        Public Function GenerateLicenseKey(isCiscoBrand As Boolean, licenseDate As Date, isTestKey As Boolean) As String
            ' A fresh SHA256 is created per call and disposed once a key is returned.
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                Do
                    ' The hash input joins the seed, the date's ticks and a new GUID. The GUID
                    ' makes each try differ, even for the same seed and date.
                    Dim hash = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(String.Concat(pSeed, licenseDate.Ticks, Guid.NewGuid())))
                    ' Uses the first 10 of the 32 hash bytes. BitConverter writes them as
                    ' "0A-1B-...", and removing the hyphens leaves 20 uppercase hex digits.
                    Dim key As String = BitConverter.ToString(hash, 0, 10).Replace("-", "")
                    ' Tries again until no license row holds the key, ignoring case. The key is
                    ' not stored here, so it is only checked against the rows present now.
                    If DB.Read("SELECT guid FROM " & pTbKeys & " WHERE license_key = @p0 COLLATE NOCASE", key).Rows.Count = 0 Then Return key
                Loop
            End Using
        End Function

        Public Class Autoprovisioning

            Private Shared ReadOnly tbCodes As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
            Private Shared ReadOnly tbPhoneIds As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)

            ''' <summary>
            ''' The scheme's keys that the machine (or its previous ID) is on or that belong to the customer number.
            ''' </summary>
            Public Function GetPossibleLicenseKeys(schemeGUID As String, machineID As String, prevMachineID As String, licenseKey As String, customerNumber As String, xLicense As ServerLicense.Lic) As List(Of v2017.Structures.LicenseCode)
                ' A NULL key (Nothing binds as NULL) drops the key filter, while "" matches only
                ' an empty license_key. AND binds tighter than OR, so a license qualifies either
                ' by customer number (only when one is given; Nothing becomes "") or by either
                ' machine ID. Soft-deleted licenses are left out.
                Return v2017.Queries.ReadLicenseCodes(False, "scheme_guid = @p0 AND deleted = 0 AND (@p3 IS NULL OR license_key = @p3) AND (customer_number = @p4 AND @p4 <> '' OR guid IN (SELECT license_guid FROM " & tbPhoneIds & " WHERE phone_id IN (@p1, @p2)))",
                                                      schemeGUID, machineID, prevMachineID, licenseKey, If(customerNumber, ""))
            End Function

            Public Function SaveKeyJuggler(customerGUID As String, invoiceNumber As String, orderNumber As String, comment As String, customerNumber As String, endCustomerNumber As String,
                                           schemeGUID As String, brandID As Integer, licenseKey As String, licenseCounter As Integer, keyCount As Integer, isTestKey As Boolean,
                                           licenseDate As Date, validUntil As Date, isActive As Boolean, reseller As String, partner As String, createdBy As String, note As String) As Boolean
                ' licenseDate, bound as @p9, fills license_date, requested_on and changed_on.
                ' Returns True only when exactly one row is inserted under a new GUID.
                Return DB.Execute("INSERT INTO " & tbCodes & " (guid, license_key, customer_guid, customer_number, invoice_number, scheme_guid, brand_id, is_test_key, is_active, license_date, valid_until, requested_on, license_counter, changed_on) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p9, @p11, @p9)",
                                  v2017.Queries.NewGUID(), licenseKey, customerGUID, customerNumber, invoiceNumber, schemeGUID, brandID, isTestKey, isActive, licenseDate, validUntil, licenseCounter) = 1
            End Function

            Public Function UpdateLicenseCustomerNumber_CISCO_Brands(licenseGUID As String, customerNumber As String) As Boolean
                ' changed_on is stamped so the change goes out in the next sync.
                Return DB.Execute("UPDATE " & tbCodes & " SET customer_number = @p1, changed_on = @p2 WHERE guid = @p0", licenseGUID, customerNumber, Now) = 1
            End Function

        End Class

    End Class

End Namespace
