Imports System.Web.HttpContext
Imports System.Text
Imports HelpersTerziusPublic.Enums
Imports HelpersAutoprov.Enums
Imports System.Xml
Imports System.Linq
Imports System.Math
Imports System.Web

Partial Public Class Cloud

    Partial Public Class Services

        ''' <summary>
        ''' Handles one licensing request from start to finish. It reads requ, Data and SchemeGUID
        ''' from the query string, decrypts Data into a Licensing object, validates it, and
        ''' dispatches by request type. Every early exit calls Response_XML before Return, and the
        ''' normal path calls it at the end, so exactly one XML response is written per call.
        ''' </summary>
        Shared Sub DoTask(xLicense As ServerLicense.Lic, GLOBAL_LOG As Boolean)


            ' Errors are collected here rather than thrown. Later steps test exceptions.Count to
            ' decide whether to stop, so anything a helper adds (GetProfile, for instance) changes
            ' the control flow.
            Dim exceptions As New List(Of Exception)
            Dim profile As AutoprovLibs.v2.Structures.AutoprovProfile = Nothing

            'FIRST STEP READ REQUEST
            Dim request As Cloud.Request = HelpersTerziusPublic.Data.QueryStringToObject(Of Cloud.Request)(Current.Request.Url.Query, "&")

            Dim requestType As Cloud.Enums.RequestType = Cloud.Enums.RequestType.NotSet
            ' A value that parses but is not a declared member, such as an out-of-range number, is
            ' reset to NotSet so it takes the unknown-request branch below.
            If [Enum].TryParse(Of Cloud.Enums.RequestType)(request.requ, False, requestType) Then
                If [Enum].IsDefined(GetType(Cloud.Enums.RequestType), requestType) = False Then requestType = Cloud.Enums.RequestType.NotSet
            End If

            Dim rdata As String = request.Data
            ' Base64 can contain '+', which URL decoding turns into a space; this restores it
            ' before FromBase64 sees the string.
            rdata = Replace(rdata, " ", "+")

            'SECOND STEP READ ENCRYPTED DATA
            Dim requestData As Cloud.IncomingParams.Licensing = New Cloud.IncomingParams.Licensing

            ' Unknown types get an Unknown_request_type response with a blank Licensing object,
            ' before any decryption is tried.
            If requestType = Cloud.Enums.RequestType.NotSet Then

                exceptions.Add(New Cloud.Exception With {
                .Code = Cloud.Exception.ExceptionCode.Unknown_request_type
            })
                Response_XML(GLOBAL_LOG, exceptions, requestType, New Cloud.IncomingParams.Licensing, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                Return

            ElseIf requestType = Cloud.Enums.RequestType.CheckLicense_MIAPhone Then

                'CHECK ENCRYPTION TEST
                If String.IsNullOrEmpty(request.SchemeGUID) Then

                    ' For CheckLicense_MIAPhone the SchemeGUID comes from the plain query string,
                    ' not from the encrypted data. The profile must be loaded first, because its
                    ' ParamSalt is the key that decrypts Data.
                    Dim innerException = New Cloud.Exception With {
                        .Code = Cloud.Exception.ExceptionCode.NotSet,
                        .Message = String.Format("ParamSalt is empty for SchemeGUID: ""{0}""", request.SchemeGUID)
                    }

                    exceptions.Add(New Cloud.Exception With {
                        .Code = Cloud.Exception.ExceptionCode.Empty_scheme_guid,
                        .InnerException = innerException
                    })

                    Response_XML(GLOBAL_LOG, exceptions, requestType, New Cloud.IncomingParams.Licensing, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                    Return
                End If

                ' GetProfile adds an exception when the scheme is missing, inactive or expired.
                ' The Count check stops here before profile.AprParams is touched.
                profile = Cloud.Tools.GetProfile(request.SchemeGUID, exceptions)

                If exceptions.Count > 0 Then
                    Response_XML(GLOBAL_LOG, exceptions, requestType, New Cloud.IncomingParams.Licensing, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                    Return
                End If

                'MySalt
                Dim aprParams = profile.AprParams
                ' An absent "\WebApp\ParamSalt" param is treated the same as an empty value and is
                ' rejected just below.
                Dim profileParamSalt = aprParams.Find(Function(x) x.Name = "\WebApp\ParamSalt")
                Dim strProfileParamSalt = String.Empty
                If profileParamSalt IsNot Nothing Then strProfileParamSalt = profileParamSalt.Value

                'MySalt
                If String.IsNullOrEmpty(strProfileParamSalt) Then

                    Dim innerException = New Cloud.Exception With {
                        .Code = Cloud.Exception.ExceptionCode.NotSet,
                        .Message = String.Format("ParamSalt is empty for SchemeGUID: ""{0}""", request.SchemeGUID)
                    }

                    exceptions.Add(New Cloud.Exception With {
                        .Code = Cloud.Exception.ExceptionCode.param_salt_is_empty_for_profile,
                        .InnerException = innerException
                    })

                    Response_XML(GLOBAL_LOG, exceptions, requestType, New Cloud.IncomingParams.Licensing, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                    Return
                End If


                ' The per-profile salt is the AES key for this request type. Bad Base64 or a
                ' ciphertext that is not whole blocks gives Nothing, while a wrong salt still
                ' decrypts, just to unreadable text.
                rdata = AESCrypto.Decryption.String2String(rdata, strProfileParamSalt)
                ' The decrypted payload is a ";"-separated list of Name=Value pairs, the format
                ' Testing.CreateUri_License builds.
                requestData = HelpersTerziusPublic.Data.QueryStringToObject(Of Cloud.IncomingParams.Licensing)(rdata, ";")
                ' Normalizes requestData in place: trimming, filtering the license key, the
                ' customer number prefix, and filling LCID and LangCode from each other. The
                ' validation in the Else branch depends on this having run.
                Tools.ParseRequestData(requestData)

            Else

                ' All other request types share the fixed SDK key and carry SchemeGUID inside the
                ' encrypted payload.
                rdata = AESCrypto.Decryption.String2String(rdata, AES_Encryption_SDK_INTERN_KEY)
                requestData = HelpersTerziusPublic.Data.QueryStringToObject(Of Cloud.IncomingParams.Licensing)(rdata, ";")

                Tools.ParseRequestData(requestData)


                ' These checks do not return one by one; every missing field is collected so the
                ' client sees all of them in one response.
                If String.IsNullOrEmpty(requestData.SchemeGUID) Then

                    exceptions.Add(New Cloud.Exception With {
                        .Code = Cloud.Exception.ExceptionCode.Empty_scheme_guid
                    })

                End If

                If String.IsNullOrEmpty(requestData.MachineID) Then

                    exceptions.Add(New Cloud.Exception With {
                        .Code = Cloud.Exception.ExceptionCode.Empty_machine_ID
                    })

                End If

                ' PartnerID is an Integer, so a missing or unparsable value arrives as 0 and is
                ' reported as PID_is_null.
                If requestData.PartnerID = 0 Then

                    exceptions.Add(New Cloud.Exception With {
                        .Code = Cloud.Exception.ExceptionCode.PID_is_null
                    })

                End If

                ' The 1033 default is applied before the error check, so it also shows in the
                ' echoed requestData of an error response.
                If requestData.LCID = 0 Then

                    requestData.LCID = 1033

                End If

                If exceptions.Count > 0 Then
                    ' Unlike the other early exits, this one echoes the parsed requestData, so the
                    ' client can see which fields were read.
                    Response_XML(GLOBAL_LOG, exceptions, requestType, requestData, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                    Return
                End If

                ' Loads the profile from the SchemeGUID found in the decrypted data; any scheme
                ' problem ends the request here.
                profile = Cloud.Tools.GetProfile(requestData.SchemeGUID, exceptions)

                If exceptions.Count > 0 Then
                    Response_XML(GLOBAL_LOG, exceptions, requestType, New Cloud.IncomingParams.Licensing, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet)
                    Return
                End If

            End If

            'TO COMPOSE TO SEND 
            Dim responseLicense As Cloud.Response_Licensing.License


            'BEGIN CONTENT SERVICE NORMAL
            '_____________________________________________________________________
            responseLicense = Cloud.Tools.InitResponseLicense(requestData)

            ' This flag and licenseLevelOfProduct below are ByRef outputs. SetPhoneLicense or
            ' CheckLicense fill them, and Response_XML passes them on to BuildXML, where they
            ' become ShowLicensingWindow and LicenseLevelOfProduct.
            Dim forceShowLicensingWindow As Boolean = False

            'Cisco MIAuCSTA pIsCiscoMIAuCSTA
            Dim licenseLevelOfProduct = Cloud.Enums.LicenseLevelOfProduct.NotSet

            Select Case requestType

                Case Cloud.Enums.RequestType.NotSet

                    exceptions.Add(New Cloud.Exception With {
                        .Code = Cloud.Exception.ExceptionCode.Unknown_request_type
                    })

                Case Else

                    ' Reloaded using the SchemeGUID from the decrypted data for every type.
                    ' Problems found here are added to exceptions but do not stop the dispatch
                    ' below.
                    profile = Cloud.Tools.GetProfile(requestData.SchemeGUID, exceptions)

                    Dim pCisco As New AutoprovLibs.v3.Cisco
                    ' This flag changes the rules in every handler below. Schemes that pass this
                    ' check get automatic registration, fewer error entries, and the
                    ' licensing-window logic.
                    Dim pIsCiscoMIAuCSTA As Boolean = pCisco.IsCiscoMIAuCSTA(requestData.SchemeGUID)

                    Select Case requestType

                        ' Phone startup reads all license codes for the phone and lets
                        ' SetPhoneLicense choose one.
                        Case Cloud.Enums.RequestType.PhoneStartup

                            '_____________________________________________________________________
                            'TO COMPOSE INTO WIS RESPONSE

                            Dim xLic As ServerLicense.Lic = CType(Current.Application("AppVarName_License"), ServerLicense.Lic)
                            ' Filled by the query when it fails. In that case only the exception
                            ' is reported, and responseLicense keeps the blank values from
                            ' InitResponseLicense.
                            Dim externalException As System.Exception = Nothing

                            'THE MOST IMPORTANT PART DONT FORGET
                            Dim licensecodes = Queries.PhoneLicensing.GetPhoneLicenses___PHONE_STARTUP(xLic,
                                   profile, requestData, pIsCiscoMIAuCSTA,
                                   externalException)

                            If externalException IsNot Nothing Then

                                exceptions.Add(New Cloud.Exception With {
                                    .Code = Cloud.Exception.ExceptionCode.External_exception,
                                    .Message = externalException.Message
                                })

                            Else

                                ' Builds the response license, and through ByRef also sets
                                ' licenseLevelOfProduct and forceShowLicensingWindow.
                                responseLicense = SetPhoneLicense(requestData,
                                                                   licensecodes,
                                                                   profile.AprParams,
                                                                   pIsCiscoMIAuCSTA,
                                                                   licenseLevelOfProduct,
                                                                   forceShowLicensingWindow)
                            End If


                        Case Cloud.Enums.RequestType.RegisterPhone

                            ' The False argument is isInBasicMode, so the feature bits come from
                            ' the SDKSettings group.
                            responseLicense = RegisterPhone(requestData, False, profile.AprParams, exceptions)

                        Case Cloud.Enums.RequestType.UnregisterPhone

                            ' Same as RegisterPhone: basic mode is off, and errors are added to
                            ' the shared list.
                            responseLicense = UnregisterPhone(requestData, False, profile.AprParams, exceptions)

                        Case Cloud.Enums.RequestType.CheckLicense, Cloud.Enums.RequestType.CheckLicense_MIAPhone

                            ' CheckLicense sets licenseLevelOfProduct through ByRef. The poll
                            ' request on the next line relies on that, so the two calls must stay
                            ' in this order.
                            responseLicense = CheckLicense(requestData, profile, pIsCiscoMIAuCSTA, forceShowLicensingWindow, licenseLevelOfProduct, exceptions)

                            ' Queues a poll request for this machine with the level just computed.
                            ' CInt converts the string LCID, which ParseRequestData and the 1033
                            ' default filled in.
                            AutoprovLibs.v2.Queries.Polling.AddPollRequest(requestData.MachineID, CInt(requestData.LCID), requestData.SchemeGUID, "", False, licenseLevelOfProduct)

                    End Select

            End Select
            '_____________________________________________________________________

            Response_XML(GLOBAL_LOG, exceptions, requestType, requestData, responseLicense, forceShowLicensingWindow, licenseLevelOfProduct)

        End Sub

        ''' <summary>
        ''' Sends the response as a UTF-8 attachment named data.xml. This is the single exit point
        ''' DoTask uses for both error and success responses.
        ''' </summary>
        Private Shared Sub Response_XML(GLOBAL_LOG As Boolean,
                                            exceptions As List(Of Cloud.Exception),
                                            requestType As Cloud.Enums.RequestType,
                                            requestData As IncomingParams.Licensing,
                                            license As Cloud.Response_Licensing.License,
                                            forceShowLicensingWindow As Boolean,
                                            licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct)

            ' Requests Bytes output, so BuildXML returns the serialized outer XML document as a
            ' byte array.
            Dim bytes As Byte() = Tools.BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, license, forceShowLicensingWindow, licenseLevelOfProduct, Cloud.Enums.XmlOutputFormat.Bytes)
            HelpersTerziusPublic.HTTP.ResponseBYTE(bytes, "data.xml", HelpersTerziusPublic.HTTP.ResponseType.AttachmentDownload, System.Text.Encoding.UTF8)

        End Sub


        ''' <summary>
        ''' Chooses which of the phone's license codes to report. Only the first clear key and the
        ''' first test key in the list are considered. The first pass picks a code that is active
        ''' and has a Registered phone, the second one that is active and has an Unregistered phone,
        ''' and the third any code at all. In each pass the clear key wins over the test key. For
        ''' example, an active clear key with only Unregistered entries and an active test key with
        ''' one Registered entry picks the test key in the first pass.
        ''' </summary>
        Private Shared Function SetPhoneLicense(requestData As Cloud.IncomingParams.Licensing,
                                                    phoneLicenses As List(Of Structures.LicenseCode),
                                                    params As List(Of HelpersAutoprov.PhoneParams.AprParam),
                                                    ByVal pIsCiscoMIAuCSTA As Boolean,
                                                    ByRef licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct,
                                                    ByRef forceShowLicensingWindow As Boolean) As Cloud.Response_Licensing.License

            Dim responseLicense As Cloud.Response_Licensing.License = Cloud.Tools.InitResponseLicense(requestData)

            Dim activated As Boolean = False

            Dim licenseCodeParams As New List(Of Structures.LicenseCodeParam)

            ' With no codes, the blank license from InitResponseLicense is returned, and
            ' licenseLevelOfProduct and forceShowLicensingWindow keep the caller's values.
            If phoneLicenses Is Nothing OrElse phoneLicenses.Count = 0 Then

                Return responseLicense

            Else

                Dim clearCodeCouldBeUsed As Boolean = False
                Dim testCodeCouldBeUsed As Boolean = False

                ' List.Find returns the first match only, so later clear or test keys in the list
                ' are never looked at.
                Dim iClearCode = phoneLicenses.Find(Function(x) x.IsTestKey = False)
                Dim iTestCodes = phoneLicenses.Find(Function(x) x.IsTestKey = True)

                If iClearCode IsNot Nothing AndAlso iClearCode.IsActive AndAlso iClearCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Cloud.Response_Licensing.License.Enums.PhoneStatus.Registered) IsNot Nothing Then
                    clearCodeCouldBeUsed = True
                ElseIf iTestCodes IsNot Nothing AndAlso iTestCodes.IsActive AndAlso iTestCodes.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Cloud.Response_Licensing.License.Enums.PhoneStatus.Registered) IsNot Nothing Then
                    testCodeCouldBeUsed = True
                End If

                If Not clearCodeCouldBeUsed And Not testCodeCouldBeUsed Then
                    If iClearCode IsNot Nothing AndAlso iClearCode.IsActive AndAlso iClearCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Cloud.Response_Licensing.License.Enums.PhoneStatus.Unregistered) IsNot Nothing Then
                        clearCodeCouldBeUsed = True
                    ElseIf iTestCodes IsNot Nothing AndAlso iTestCodes.IsActive AndAlso iTestCodes.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Cloud.Response_Licensing.License.Enums.PhoneStatus.Unregistered) IsNot Nothing Then
                        testCodeCouldBeUsed = True
                    End If
                End If

                ' Last resort: even an inactive code, or one with no phone entries, is used, so
                ' the response describes some key whenever one exists.
                If Not clearCodeCouldBeUsed And Not testCodeCouldBeUsed Then
                    If iClearCode IsNot Nothing Then
                        clearCodeCouldBeUsed = True
                    ElseIf iTestCodes IsNot Nothing Then
                        testCodeCouldBeUsed = True
                    End If
                End If


                If clearCodeCouldBeUsed Then

                    With responseLicense
                        .BrandID = iClearCode.BrandID
                        .CustomerNumber = iClearCode.CustomerNumber
                        ' Always False here, since iClearCode was found by IsTestKey = False.
                        .IsTrial = iClearCode.IsTestKey
                        .IsActive = iClearCode.IsActive
                        .InvoiceNumber = iClearCode.InvoiceNumber
                        .LicenseDate = iClearCode.LicenseDate
                        .ValidUntil = iClearCode.ValidUntil
                        .Deleted = iClearCode.Deleted
                        .LicenseKey = iClearCode.LicenseKey
                        ' Counts Registered entries over all phones on this key, not just this
                        ' machine.
                        .RegisteredPhones = iClearCode.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Cloud.Response_Licensing.License.Enums.PhoneStatus.Registered).Count
                        ' Clear keys report their LicenseCounter; test keys report 1 instead.
                        .NumberOfLicenses = iClearCode.LicenseCounter
                        .TrialRequestedOn = New Date(1899, 12, 31)
                        ' Registered is about this MachineID only, and requires that machine's
                        ' entry to have Registered status.
                        .Registered = iClearCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered) IsNot Nothing
                    End With

                    activated = True
                    licenseCodeParams = iClearCode.LicenseCodeParams

                ElseIf testCodeCouldBeUsed Then

                    With responseLicense
                        .BrandID = iTestCodes.BrandID
                        .CustomerNumber = iTestCodes.CustomerNumber
                        .IsTrial = iTestCodes.IsTestKey
                        .IsActive = iTestCodes.IsActive
                        .Deleted = iTestCodes.Deleted
                        .InvoiceNumber = iTestCodes.InvoiceNumber
                        .LicenseDate = iTestCodes.LicenseDate
                        .ValidUntil = iTestCodes.ValidUntil
                        .LicenseKey = iTestCodes.LicenseKey
                        .RegisteredPhones = iTestCodes.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Cloud.Response_Licensing.License.Enums.PhoneStatus.Registered).Count
                        .NumberOfLicenses = 1
                        .TrialRequestedOn = iTestCodes.RequestedOn
                        .Registered = iTestCodes.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered) IsNot Nothing
                    End With
                    ' Only the test-key branch computes expiry; a clear key keeps ExpiryDays at
                    ' pDefaultTrialDays from InitResponseLicense.
                    Cloud.Tools.SetExpiryDays(responseLicense)

                    activated = True
                    licenseCodeParams = iTestCodes.LicenseCodeParams

                End If


                'NOTE ADD retrieval function for job parameters with registered tag 1
                If activated Then

                    Dim skipEntries As New List(Of Cloud.Response_Licensing.License.Param)


                    ' The \skiplist value is a "::"-separated list of Name=Value pairs. "A=x::B=y"
                    ' gives the entries (A, x) and (B, y). Items without '=' are dropped, and for
                    ' "A=x=y" only "x" is kept as the value.
                    Dim skiplistParam = params.Find(Function(x) HelpersTerziusPublic.Common.StringsEqual(x.Name, "\skiplist"))
                    If skiplistParam IsNot Nothing Then
                        Dim skiplist = Split(Trim(skiplistParam.Value), "::")
                        For Each ssk In skiplist
                            Dim sskSplit = Split(ssk, "=")
                            If sskSplit.Length > 1 Then
                                skipEntries.Add(New Cloud.Response_Licensing.License.Param With {
                                                .Name = sskSplit(0),
                                                .Value = sskSplit(1)})
                            End If
                        Next
                    End If

                    ' Copies every profile param except \skiplist itself. Skip is taken from a
                    ' skiplist entry whose name matches exactly, using a case-sensitive
                    ' Object.Equals, unlike the StringsEqual lookup used for \skiplist.
                    For Each pp In params.FindAll(Function(x) HelpersTerziusPublic.Common.StringsEqual(x.Name, "\skiplist") = False)
                        Dim xSkip As String = ""
                        Dim skipEntry = skipEntries.Find(Function(x) Object.Equals(x.Name, pp.Name))
                        If skipEntry IsNot Nothing Then
                            xSkip = skipEntry.Value
                        End If
                        responseLicense.Params.Add(New Cloud.Response_Licensing.License.Param With {
                                            .Name = pp.Name,
                                            .Value = pp.Value,
                                            .Skip = xSkip})
                    Next


                    ' Params from the license code override profile params of the same name, which
                    ' StringsEqual matches. New names are appended. Both kinds are marked Skip
                    ' "ALWAYS".
                    If licenseCodeParams IsNot Nothing Then

                        For Each lp In licenseCodeParams

                            Dim xParam = responseLicense.Params.Find(Function(x) HelpersTerziusPublic.Common.StringsEqual(x.Name, lp.Name))
                            If xParam Is Nothing Then
                                responseLicense.Params.Add(New Cloud.Response_Licensing.License.Param With {
                                            .Name = lp.Name,
                                            .Value = lp.Value,
                                            .Skip = "ALWAYS"
                                })
                            Else
                                xParam.Value = lp.Value
                                xParam.Skip = "ALWAYS"
                            End If

                        Next

                    End If

                    'NOTE SORT RESPONSE.xmlls.data BY PNAME LIKE TABLE HEADERS ... LASTLY I AM SORTING BY VALUESTAGINDEX
                    responseLicense.Params.Sort(Function(x, y) x.Name.CompareTo(y.Name))


                End If

                'UC.1053
                Dim isExpired = responseLicense.IsActive = False Or responseLicense.Deleted Or
                            (responseLicense.ValidUntil.Year > 1899) And (responseLicense.ValidUntil < Now)

                ' isExpired, computed just above, is true for an inactive or deleted license, or
                ' one with a set ValidUntil in the past; VB And binds tighter than Or. For schemes
                ' without the pIsCiscoMIAuCSTA flag, an expired license is reported as not
                ' registered and removed from the count. Only the response changes, not the stored
                ' registration.
                If pIsCiscoMIAuCSTA = False Then
                    'OLD CODE NEED TO CHECK IT
                    If responseLicense.Registered = True And isExpired = True Then
                        responseLicense.Registered = False
                        If responseLicense.RegisteredPhones > 0 Then
                            responseLicense.RegisteredPhones -= 1
                        End If
                    End If
                End If

                ' Feature bits use demo mode when the phone is not registered and basic mode when
                ' the license has expired.
                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, responseLicense.Registered = False, isExpired)

                Dim SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.NotSet
                ' The level the SDK reports is parsed case-insensitively. A name that is not
                ' defined, or that fails to parse, ends as NotSet.
                If [Enum].TryParse(Of Cloud.Enums.LicenseLevelOfProduct)(requestData.LicenseLevelOfProduct, True, SDKproductLic) Then
                    If [Enum].IsDefined(GetType(Cloud.Enums.LicenseLevelOfProduct), SDKproductLic) = False Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.NotSet
                End If

                ' Maps the reported level into the family matching the scheme, e.g. an SDK
                ' reporting xxx_trial on a pIsCiscoMIAuCSTA scheme becomes cisco_trial. This makes
                ' the comparison at the end meaningful.
                If pIsCiscoMIAuCSTA Then
                    If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_demo Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_demo
                    If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_basic Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_basic
                    If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_trial Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_trial
                    If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_full Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_full
                Else
                    If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_demo Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_demo
                    If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_basic Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_basic
                    If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_trial Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_trial
                    If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_full Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_full
                End If
                requestData.enumLicenseLevelOfProduct = SDKproductLic

                ' The server-side level comes only from the license state: expired gives basic, a
                ' trial gives trial, and everything else gives full.
                If isExpired Then
                    licenseLevelOfProduct = IIf(pIsCiscoMIAuCSTA, Cloud.Enums.LicenseLevelOfProduct.cisco_basic, Cloud.Enums.LicenseLevelOfProduct.xxx_basic)

                Else

                    If responseLicense.IsTrial Then
                        licenseLevelOfProduct = IIf(pIsCiscoMIAuCSTA, Cloud.Enums.LicenseLevelOfProduct.cisco_trial, Cloud.Enums.LicenseLevelOfProduct.xxx_trial)

                    Else
                        licenseLevelOfProduct = IIf(pIsCiscoMIAuCSTA, Cloud.Enums.LicenseLevelOfProduct.cisco_full, Cloud.Enums.LicenseLevelOfProduct.xxx_full)

                    End If

                End If

                If pIsCiscoMIAuCSTA Then

                    ' Forces the licensing window whenever the SDK's level differs from the
                    ' server's. For example, the SDK reports cisco_trial, the license has expired,
                    ' the server computes cisco_basic, and the window is forced. Unlike
                    ' CheckLicense, this also fires when the SDK reported nothing and
                    ' SDKproductLic is NotSet.
                    forceShowLicensingWindow = Not Object.Equals(SDKproductLic, licenseLevelOfProduct)

                End If


            End If

            Return responseLicense

        End Function


        ''' <summary>
        ''' Registers this machine on the requested license key. It checks, in order: key not found,
        ''' customer mismatch, inactive, expired, already registered, and no free slots; then it
        ''' writes the registration. Every refusal returns early with demo-mode feature bits, and
        ''' every success returns non-demo bits.
        ''' </summary>
        Private Shared Function RegisterPhone(requestData As Cloud.IncomingParams.Licensing, isInBasicMode As Boolean, params As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef exceptions As List(Of Cloud.Exception)) As Cloud.Response_Licensing.License

            Dim pCisco As New AutoprovLibs.v3.Cisco

            ' Looks up the code by scheme, machine, previous machine, brand and key. The fields
            ' copied below are all read from the result without a null check.
            Dim licenseCode = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)

            Dim responseLicense As Cloud.Response_Licensing.License = Cloud.Tools.InitResponseLicense(requestData)

            With responseLicense
                .CustomerNumber = licenseCode.CustomerNumber
                .LicenseKey = licenseCode.LicenseKey
                .IsTrial = licenseCode.IsTestKey
                .IsActive = licenseCode.IsActive
                .InvoiceNumber = licenseCode.InvoiceNumber
                ' An unset date (Nothing) is replaced by the 1899-12-31 marker used everywhere
                ' else.
                .LicenseDate = IIf(licenseCode.LicenseDate = Nothing, New Date(1899, 12, 31), licenseCode.LicenseDate)
                .LicenseKey = licenseCode.LicenseKey
                ' For test keys the license date doubles as the trial request date.
                .TrialRequestedOn = IIf(licenseCode.IsTestKey, licenseCode.LicenseDate, New Date(1899, 12, 31))
            End With

            ' Uses IsTrial and ValidUntil as they stand on responseLicense at this point.
            Cloud.Tools.SetExpiryDays(responseLicense)

            ' An empty key on the returned code means no license matched the request.
            If licenseCode.LicenseKey = "" Then

                exceptions.Add(New Cloud.Exception With {
                           .Code = Cloud.Exception.ExceptionCode.License_not_found
                       })

                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, isInBasicMode)
                Return responseLicense

            End If

            ' Exact comparison against the request's CustomerNumber, which ParseRequestData has
            ' already trimmed and stripped of a leading "7107-".
            If Not licenseCode.CustomerNumber = requestData.CustomerNumber Then

                exceptions.Add(New Cloud.Exception With {
                           .Code = Cloud.Exception.ExceptionCode.Customer_number_does_not_match
                       })

                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, isInBasicMode)
                Return responseLicense

            End If

            ' For pIsCiscoMIAuCSTA schemes no error is added, but the call still ends here without
            ' registering, and demo bits are returned.
            If licenseCode.IsActive = False Then

                If Not pCisco.IsCiscoMIAuCSTA(responseLicense.SchemeGUID) Then

                    exceptions.Add(New Cloud.Exception With {
                           .Code = Cloud.Exception.ExceptionCode.license_not_active
                       })

                End If


                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, isInBasicMode)
                Return responseLicense

            End If

            ' Compares dates only, so a license valid until today still passes; a Year of 1899
            ' means no expiry.
            If licenseCode.ValidUntil.Year > 1899 AndAlso (licenseCode.ValidUntil.Date < Today) Then

                If Not pCisco.IsCiscoMIAuCSTA(responseLicense.SchemeGUID) Then

                    exceptions.Add(New Cloud.Exception With {
                           .Code = Cloud.Exception.ExceptionCode.license_exipred
                       })

                End If


                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, isInBasicMode)
                Return responseLicense

            End If

            responseLicense.NumberOfLicenses = licenseCode.LicenseCounter

            Dim lcpids = licenseCode.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered)

            ' A machine already registered on this key succeeds without writing to the database,
            ' so repeated register calls are harmless.
            If licenseCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered) IsNot Nothing Then

                responseLicense.RegisteredPhones = lcpids.Count
                responseLicense.Registered = True
                responseLicense.ActionRegistrationSuccess = True
                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, False, isInBasicMode)

                Return responseLicense

            End If

            ' Refuses when the Registered count has reached LicenseCounter. For example, with a
            ' counter of 3 and 3 phones registered, a new machine is turned away.
            If lcpids.Count >= licenseCode.LicenseCounter Then

                If Not pCisco.IsCiscoMIAuCSTA(responseLicense.SchemeGUID) Then

                    exceptions.Add(New Cloud.Exception With {
                           .Code = Cloud.Exception.ExceptionCode.Max_number_of_licenses_reached
                       })

                End If

                responseLicense.RegisteredPhones = lcpids.Count
                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, isInBasicMode)

                Return responseLicense

            End If

            Dim licenseCodePhoneId As String = ""
            ' Reuses the GUID of any existing entry for this machine, for instance an Unregistered
            ' one. An empty GUID is passed when the machine has no entry yet.
            Dim iLcpid = licenseCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID)
            If iLcpid IsNot Nothing Then
                licenseCodePhoneId = iLcpid.GUID
            End If

            If Queries.PhoneLicensing.RegisterPhone(licenseCodePhoneId, requestData.LicenseKey, requestData.MachineID, True) = True Then

                ' The new count is derived locally as the previous Registered count plus one, not
                ' re-read from the database.
                responseLicense.RegisteredPhones = lcpids.Count + 1
                responseLicense.Registered = True
                responseLicense.ActionRegistrationSuccess = True
                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, False, isInBasicMode)

            Else

                exceptions.Add(New Cloud.Exception With {
                                    .Code = Cloud.Exception.ExceptionCode.Could_not_save_registration_in_db
                                    })

                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, isInBasicMode)

            End If

            Return responseLicense

        End Function

        ''' <summary>
        ''' Unregisters this machine from the key. It reports success without a write if the machine
        ''' is already Unregistered. It passes a blank GUID when the machine is unknown and the key
        ''' still has room, and it refuses an unknown machine on a full key.
        ''' </summary>
        Private Shared Function UnregisterPhone(requestData As Cloud.IncomingParams.Licensing, isInBasicMode As Boolean, params As List(Of HelpersAutoprov.PhoneParams.AprParam), ByRef exceptions As List(Of Cloud.Exception)) As Cloud.Response_Licensing.License

            Dim licenseCode = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)

            Dim responseLicense As Cloud.Response_Licensing.License = Cloud.Tools.InitResponseLicense(requestData)

            With responseLicense
                .CustomerNumber = licenseCode.CustomerNumber
                .LicenseKey = licenseCode.LicenseKey
                .IsTrial = licenseCode.IsTestKey
                .IsActive = licenseCode.IsActive
                .InvoiceNumber = licenseCode.InvoiceNumber
                .LicenseDate = IIf(licenseCode.LicenseDate = Nothing, New Date(1899, 12, 31), licenseCode.LicenseDate)
                .LicenseKey = licenseCode.LicenseKey
                .TrialRequestedOn = IIf(licenseCode.IsTestKey, licenseCode.LicenseDate, New Date(1899, 12, 31))
            End With

            Cloud.Tools.SetExpiryDays(responseLicense)

            ' Set before any checks, so every outcome, including errors, carries demo-mode feature
            ' bits.
            responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, isInBasicMode)

            If licenseCode.LicenseKey = "" Then

                exceptions.Add(New Cloud.Exception With {
                           .Code = Cloud.Exception.ExceptionCode.License_not_found
                       })

                Return responseLicense

            End If

            If Not licenseCode.CustomerNumber = requestData.CustomerNumber Then

                exceptions.Add(New Cloud.Exception With {
                           .Code = Cloud.Exception.ExceptionCode.Customer_number_does_not_match
                       })

                Return responseLicense

            End If


            responseLicense.NumberOfLicenses = licenseCode.LicenseCounter

            Dim lcrpids = licenseCode.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered)

            ' Checked before the Registered lookup below. Any Unregistered entry for this machine
            ' returns success immediately without touching the database.
            If licenseCode.LicenseCodePhoneIds.Find(Function(x) (x.PhoneId = requestData.MachineID) And (x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Unregistered)) IsNot Nothing Then

                responseLicense.RegisteredPhones = lcrpids.Count
                responseLicense.Registered = False
                responseLicense.ActionUnregistrationSuccess = True
                Return responseLicense

            End If

            'CHECK CASE 2: PhoneId ladder WITH PhoneStatus LADDER ... IN CASE OF DOUBLE ENTRIES .. EVEN
            'THE ONE WITH PhoneId ladder && PhoneStatus deregister WILL GET INTO
            'condition inside next if statement
            Dim ShouldWeUnRegisterThisPhone = False
            Dim licenseCodePhoneId As String = ""

            ' When a Registered entry exists, the GUID passed on is that of the first entry found
            ' for this machine.
            If licenseCode.LicenseCodePhoneIds.Find(Function(x) (x.PhoneId = requestData.MachineID) And (x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered)) IsNot Nothing Then

                'Remove 11.02.2022 Phone is registered
                licenseCodePhoneId = licenseCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID).GUID
                ShouldWeUnRegisterThisPhone = True

            End If

            ' Counts entries of any status against LicenseCounter. For example, a counter of 5
            ' with 2 entries lets an unknown machine through with an empty GUID, while 5 entries
            ' give Phone_has_not_been_yet_registered.
            If licenseCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID) Is Nothing Then

                If licenseCode.LicenseCodePhoneIds.Count < licenseCode.LicenseCounter Then

                    'NOTE HERE WHEN NO CHECK WITH WEBSERVICE IS NORMALLY DONE ... VELP DOES NOT KNOW WITH WHICH COMP IS STILL
                    'CONNECTED ... BUT IN RESPONSE WILL SEND 0 Registration Left

                    licenseCodePhoneId = ""
                    ShouldWeUnRegisterThisPhone = True

                Else

                    exceptions.Add(New Cloud.Exception With {
                           .Code = Cloud.Exception.ExceptionCode.Phone_has_not_been_yet_registered
                       })

                    Return responseLicense

                End If

            End If

            If ShouldWeUnRegisterThisPhone Then

                If Queries.PhoneLicensing.UnregisterPhone(licenseCodePhoneId, requestData.LicenseKey, requestData.MachineID, True) = True Then

                    ' The count is derived locally as one less than the Registered count read
                    ' before the call.
                    responseLicense.RegisteredPhones = lcrpids.Count - 1
                    responseLicense.Registered = False
                    responseLicense.ActionUnregistrationSuccess = True

                Else

                    exceptions.Add(New Cloud.Exception With {
                                    .Code = Cloud.Exception.ExceptionCode.Could_not_save_unregistration_in_db
                                    })

                End If

            End If

            Return responseLicense

        End Function


        ''' <summary>
        ''' Reads the license code for this phone, retrying through the ReadLicenseCode label. The
        ''' retries happen after one sync from the central store, after creating or finding a trial
        ''' key for the "basic" key, or after auto-registering on pIsCiscoMIAuCSTA schemes. It then
        ''' derives the product level and window flag, and builds the response. Errors are added to
        ''' exceptions, but a response license is always returned.
        ''' </summary>
        Private Shared Function CheckLicense(requestData As Cloud.IncomingParams.Licensing, profile As AutoprovLibs.v2.Structures.AutoprovProfile,
                                             ByVal pIsCiscoMIAuCSTA As Boolean,
                                             ByRef forceShowLicensingWindow As Boolean, ByRef licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct,
                                             ByRef exceptions As List(Of Cloud.Exception)) As Cloud.Response_Licensing.License

            Dim params As List(Of HelpersAutoprov.PhoneParams.AprParam) = profile.AprParams

            'NOTE THIS IS THE PROBLEM SOLUTION ... STILL DOES NOT HAS THE rowInserted ... of course as it has not been yet inserted
            Dim licenseCode As Structures.LicenseCode
            ' Declared before the label, so it keeps its value across GoTo jumps. Each of the two
            ' sync branches checks it first, so at most one sync is made per call.
            Dim licenseSyncTried = False
            Dim xKeysLicense As New AutoprovLibs.v1.KeysLicense.Autoprovisioning

ReadLicenseCode:
            Dim trialDays As Integer

            licenseCode = Queries.PhoneLicensing.GetPhoneLicense(requestData.SchemeGUID, requestData.MachineID, requestData.PrevMachineID, requestData.BrandID, requestData.LicenseKey)

            ' Recomputed on every pass through the label, so it always reflects the latest read.
            ' It is true when the code is inactive, deleted, or has a set ValidUntil in the past.
            Dim ValueLicenseIsExpired As Boolean = Not licenseCode.IsActive Or licenseCode.Deleted Or
                                                    ((licenseCode.ValidUntil.Year > 1899) And (licenseCode.ValidUntil < Now))

            ' An empty GUID means no local license row was found for this request.
            If String.IsNullOrEmpty(licenseCode.GUID) Then

                If licenseSyncTried = False Then
                    'MEANS THAT REPO FOR SpeedOfSound has license and has not been retrieved
                    licenseSyncTried = True

                    'UC.236 Speed Of Sound
                    Dim x_Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                    Dim x_RequestTimeout = 5
                    Dim xLic As ServerLicense.Lic = CType(Current.Application("AppVarName_License"), ServerLicense.Lic)

                    Dim syncResult = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(xLic, x_Config, x_RequestTimeout, HelpersAutoprov.Enums.Sync.RequestType.SendOneLicenseSyncRequest, requestData.LicenseKey)
                    ' A sync counts as not having delivered the license when it returns no result
                    ' or reports zero license codes.
                    Dim LicenseNotSynchedOn = syncResult.Count = 0
                    If syncResult.Count > 0 Then LicenseNotSynchedOn = syncResult.Item(0).CountLicenseCodes = 0

                    If LicenseNotSynchedOn Then

                        ' Only the literal key "basic" triggers the trial path. ParseRequestData
                        ' leaves "basic" unfiltered, while other keys are reduced to hex digits.
                        If HelpersTerziusPublic.Common.StringsEqual(requestData.LicenseKey, "basic") Then

                            ' Looks for keys already known for this scheme, machine and customer.
                            ' An existing test key is preferred over creating a new one.
                            Dim possibleKeys = xKeysLicense.GetPossibleLicenseKeys(
                                requestData.SchemeGUID,
                                requestData.MachineID,
                                requestData.PrevMachineID,
                                Nothing,
                                requestData.CustomerNumber,
                                xLic)

                            Dim noTestkeyFound = possibleKeys.Count = 0

                            If possibleKeys.Count > 0 Then

                                Dim testKey = possibleKeys.Find(Function(x) x.IsTestKey = True)
                                If testKey IsNot Nothing Then
                                    ' The request switches to the found test key, and the read is
                                    ' repeated with it.
                                    requestData.LicenseKey = testKey.LicenseKey
                                    'GOTO to evit code repetition and dangerous loops
                                    GoTo ReadLicenseCode
                                Else
                                    noTestkeyFound = True
                                End If

                            End If

                            If noTestkeyFound Then

                                ' Uses the larger of the scheme's and the server's trial days,
                                ' e.g. 14 and 7 give 14. If reading profile.Scheme throws, the
                                ' server value stays.
                                trialDays = xLic.Licensing.TrialDays
                                Try
                                    trialDays = Max(profile.Scheme.trialDays, xLic.Licensing.TrialDays)
                                Catch
                                End Try

                                Dim tb_licensekeys = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
                                Dim tb_licensekeysphoneids = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
                                Dim tb_licensekeysparams = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)

                                Dim licenseGenerator As New AutoprovLibs.v1.KeysLicense(trialDays, "<LICENSE_KEY_SEED>", tb_licensekeys, tb_licensekeysphoneids, tb_licensekeysparams)
                                ' BrandID values from 100 to 599 set the first argument of
                                ' GenerateLicenseKey.
                                Dim isCiscoBrand = requestData.BrandID >= 100 And requestData.BrandID < 600
                                Dim trialLicenseKey = licenseGenerator.GenerateLicenseKey(isCiscoBrand, Now, True)
                                Dim trialUntil = Now.AddDays(trialDays)

                                ' Only when the save succeeds does the request switch to the new
                                ' trial key and re-read it. On failure the flow continues with the
                                ' unfound code, which later yields License_not_found if its key is
                                ' empty.
                                If xKeysLicense.SaveKeyJuggler(xLic.customerGUID, "", "", "", requestData.CustomerNumber, requestData.CustomerNumber,
                                                           requestData.SchemeGUID, requestData.BrandID, trialLicenseKey, 1, 1, True,
                                                           Now, trialUntil, True, "", "", "", "") Then
                                    requestData.LicenseKey = trialLicenseKey
                                    'GOTO to evit code repetition and dangerous loops
                                    GoTo ReadLicenseCode
                                End If

                            End If

                        End If

                    Else
                        'phone id have still been found
                        If syncResult.Item(0).CountLicenseCodesPhoneIDs > 0 Then
                            ' When codes were synced, a re-read happens only if phone-id rows came
                            ' along too; codes alone do not cause a retry.
                            GoTo ReadLicenseCode
                        End If
                    End If
                End If

            Else

                ' A found code is still worth a sync when it is deleted, inactive, expired, or not
                ' registered for this machine, because the central store may hold a newer state.
                Dim possibleLicenseCodeFound As Boolean = False

                If licenseCode.Deleted Then possibleLicenseCodeFound = True
                If Not licenseCode.IsActive Then possibleLicenseCodeFound = True
                If licenseCode.ValidUntil.Year > 1899 And licenseCode.ValidUntil < Now Then possibleLicenseCodeFound = True
                If licenseCode.LicenseCodePhoneIds Is Nothing OrElse licenseCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID And x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered) Is Nothing Then possibleLicenseCodeFound = True


                If possibleLicenseCodeFound Then

                    If licenseSyncTried = False Then
                        'MEANS THAT REPO FOR SpeedOfSound has license and has not been retrieved
                        licenseSyncTried = True

                        'UC.236 Speed Of Sound
                        Dim x_Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                        ' This sync allows 10 seconds, against 5 when no code was found at all.
                        Dim x_RequestTimeout = 10
                        Dim xLic As ServerLicense.Lic = CType(Current.Application("AppVarName_License"), ServerLicense.Lic)

                        Dim syncResult = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(xLic, x_Config, x_RequestTimeout, HelpersAutoprov.Enums.Sync.RequestType.SendOneLicenseSyncRequest, requestData.LicenseKey)

                        If syncResult.Count > 0 Then
                            ' Re-reads when the sync brought anything: codes, phone ids, or a
                            ' master response.
                            If syncResult(0).CountLicenseCodes > 0 Or syncResult(0).CountLicenseCodesPhoneIDs > 0 Or syncResult(0).MasterSyncResponse IsNot Nothing Then
                                GoTo ReadLicenseCode
                            End If
                        End If

                    End If

                End If

                ' On pIsCiscoMIAuCSTA schemes the machine is registered automatically during a
                ' license check when it has no Registered entry. A brand-new entry triggers a
                ' re-read. An existing entry is only marked Registered in memory after the call
                ' succeeds.
                If pIsCiscoMIAuCSTA Then

                    If licenseCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered And x.PhoneId = requestData.MachineID) Is Nothing Then

                        Dim liphId = licenseCode.LicenseCodePhoneIds.Find(Function(x) x.PhoneId = requestData.MachineID)
                        If liphId Is Nothing Then
                            'NOTE HERE USE WEBSERVICE TO HANDLE REQUEST FROM SDK
                            If Queries.PhoneLicensing.RegisterPhone(String.Empty, requestData.LicenseKey, requestData.MachineID, True) = True Then
                                GoTo ReadLicenseCode
                            End If

                        Else
                            If Queries.PhoneLicensing.RegisterPhone(liphId.GUID, requestData.LicenseKey, requestData.MachineID, True) = True Then
                                liphId.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered
                            End If

                        End If

                    End If

                    ' On these schemes the customer number from the request is written to the
                    ' database. The local copy changes only if the update succeeds, and then the
                    ' mismatch check further down passes.
                    If Not HelpersTerziusPublic.Common.StringsEqual(licenseCode.CustomerNumber, requestData.CustomerNumber) Then
                        'Customer number could be changed by accessing homedirectory
                        'do a db update

                        'Try To Update DB 
                        If xKeysLicense.UpdateLicenseCustomerNumber_CISCO_Brands(licenseCode.GUID, requestData.CustomerNumber) Then licenseCode.CustomerNumber = requestData.CustomerNumber

                    End If

                End If

            End If

            ' Same level parsing and family mapping as in SetPhoneLicense: an undefined name ends
            ' as NotSet, and xxx_* and cisco_* are swapped to match the scheme.
            Dim SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.NotSet
            If [Enum].TryParse(Of Cloud.Enums.LicenseLevelOfProduct)(requestData.LicenseLevelOfProduct, True, SDKproductLic) Then
                If [Enum].IsDefined(GetType(Cloud.Enums.LicenseLevelOfProduct), SDKproductLic) = False Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.NotSet
            End If

            If pIsCiscoMIAuCSTA Then
                If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_demo Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_demo
                If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_basic Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_basic
                If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_trial Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_trial
                If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_full Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_full
            Else
                If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_demo Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_demo
                If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_basic Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_basic
                If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_trial Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_trial
                If SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.cisco_full Then SDKproductLic = Cloud.Enums.LicenseLevelOfProduct.xxx_full
            End If
            requestData.enumLicenseLevelOfProduct = SDKproductLic

            ' The server-side level comes from the last read: expired gives basic, a test key
            ' gives trial, and everything else gives full.
            If ValueLicenseIsExpired Then
                licenseLevelOfProduct = IIf(pIsCiscoMIAuCSTA, Cloud.Enums.LicenseLevelOfProduct.cisco_basic, Cloud.Enums.LicenseLevelOfProduct.xxx_basic)

            Else

                If licenseCode.IsTestKey Then
                    licenseLevelOfProduct = IIf(pIsCiscoMIAuCSTA, Cloud.Enums.LicenseLevelOfProduct.cisco_trial, Cloud.Enums.LicenseLevelOfProduct.xxx_trial)

                Else
                    licenseLevelOfProduct = IIf(pIsCiscoMIAuCSTA, Cloud.Enums.LicenseLevelOfProduct.cisco_full, Cloud.Enums.LicenseLevelOfProduct.xxx_full)

                End If

            End If

            '07.02.2022 Cisco MIAuCSTA ShowLicensingWindow
            If pIsCiscoMIAuCSTA Then
                ' Unlike SetPhoneLicense, the window is only forced when the SDK actually reported
                ' a level that differs. If the SDK sent nothing, the flag stays as the caller
                ' passed it.
                If SDKproductLic <> Cloud.Enums.LicenseLevelOfProduct.NotSet Then
                    forceShowLicensingWindow = Not Object.Equals(SDKproductLic, licenseLevelOfProduct)    'TEST UC.835
                End If
            End If


            Dim responseLicense As Cloud.Response_Licensing.License = Cloud.Tools.InitResponseLicense(requestData)
            With responseLicense
                .LicenseKey = licenseCode.LicenseKey
                .CustomerNumber = licenseCode.CustomerNumber
                .InvoiceNumber = licenseCode.InvoiceNumber
                .IsTrial = licenseCode.IsTestKey
                .IsActive = licenseCode.IsActive
                .Deleted = licenseCode.Deleted
                ' Date.Compare with Nothing tests for DateTime.MinValue; such an unset date
                ' becomes the 1899-12-31 marker.
                .ValidUntil = IIf(Date.Compare(licenseCode.ValidUntil, Nothing) = 0, New Date(1899, 12, 31), licenseCode.ValidUntil)
                .LicenseDate = IIf(Date.Compare(licenseCode.LicenseDate, Nothing) = 0, New Date(1899, 12, 31), licenseCode.LicenseDate)
                .TrialRequestedOn = IIf(licenseCode.IsTestKey, licenseCode.LicenseDate, New Date(1899, 12, 31))
                ' Set before the checks below, so it stays True in the error responses too.
                .ActionLicenseCheckSuccess = True
            End With

            Cloud.Tools.SetExpiryDays(responseLicense)

            If String.IsNullOrEmpty(licenseCode.LicenseKey) Then

                exceptions.Add(New Cloud.Exception With {
                               .Code = Cloud.Exception.ExceptionCode.License_not_found
                           })

                ' Without a key, demo bits are returned, and basic mode follows the expiry flag.
                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, ValueLicenseIsExpired)
                Return responseLicense

            End If

            If Not licenseCode.CustomerNumber = requestData.CustomerNumber Then

                exceptions.Add(New Cloud.Exception With {
                               .Code = Cloud.Exception.ExceptionCode.Customer_number_does_not_match
                           })

                responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, True, ValueLicenseIsExpired)
                Return responseLicense

            End If


            ' For schemes without the flag only one reason is reported, in priority order:
            ' deleted, then inactive, then expired. Processing continues, so the license details
            ' are still filled in.
            If Not pIsCiscoMIAuCSTA Then
                If licenseCode.Deleted Then

                    exceptions.Add(New Cloud.Exception With {
                                .Code = Cloud.Exception.ExceptionCode.license_deleted
                            })

                ElseIf Not licenseCode.IsActive Then

                    exceptions.Add(New Cloud.Exception With {
                                .Code = Cloud.Exception.ExceptionCode.license_not_active
                            })

                ElseIf licenseCode.ValidUntil.Year > 1899 AndAlso (licenseCode.ValidUntil.Date < Today) Then

                    exceptions.Add(New Cloud.Exception With {
                                .Code = Cloud.Exception.ExceptionCode.license_exipred
                            })

                End If
            End If

            Dim lcrpis = licenseCode.LicenseCodePhoneIds.FindAll(Function(x) x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered)

            responseLicense.NumberOfLicenses = licenseCode.LicenseCounter
            responseLicense.RegisteredPhones = lcrpis.Count
            ' Registered means this machine has a Registered entry; the total count comes from the
            ' same filtered list.
            responseLicense.Registered = (lcrpis.Find(Function(x) x.PhoneStatus = Structures.LicenseCodePhoneId.PhoneStatuses.Registered And x.PhoneId = requestData.MachineID) IsNot Nothing)

            ' For schemes without the flag, an expired license reports this phone as not
            ' registered and removes it from the count. The stored data is not changed.
            If Not pIsCiscoMIAuCSTA Then
                If responseLicense.Registered = True And ValueLicenseIsExpired = True Then
                    responseLicense.Registered = False
                    If responseLicense.RegisteredPhones > 0 Then responseLicense.RegisteredPhones -= 1
                End If
            End If

            ' Demo mode when the phone is not registered, basic mode when the license is expired.
            responseLicense.SDKLicensedFunctionality = Cloud.Tools.GetSDKFunctionality(responseLicense.SchemeGUID, (responseLicense.Registered = False), ValueLicenseIsExpired)
            Return responseLicense

        End Function

    End Class


End Class
