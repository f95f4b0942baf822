Imports HelpersTerziusPublic.Enums
Imports HelpersAutoprov.Enums
Imports System.Web.HttpContext
Imports System.Text
Imports System.Xml
Imports System.Web


Imports AutoprovLibs.v2.libParams.Structures
Imports HelpersAutoprov

Partial Public Class Cloud

    Partial Public Class Tools


        ''' <summary>
        ''' Normalizes the decrypted request in place. Callers rely on it before validation and
        ''' lookups.
        ''' </summary>
        Shared Sub ParseRequestData(ByRef data As IncomingParams.Licensing)
            ' VB Trim returns "" for Nothing, so missing text fields become empty strings from
            ' here on.
            data.MachineID = Trim(data.MachineID)
            data.PrevMachineID = Trim(data.PrevMachineID)
            data.SchemeGUID = Trim(data.SchemeGUID)
            data.CustomerNumber = Trim(data.CustomerNumber)
            data.LicenseKey = Trim(data.LicenseKey)

            ' A string comparison with "" that is true for any non-empty value.
            If data.CustomerNumber > "" Then
                ' Removes a single leading "7107-", e.g. "7107-12345" becomes "12345"; the limit
                ' of one replacement leaves later occurrences alone.
                If data.CustomerNumber.StartsWith("7107-") Then
                    data.CustomerNumber = Replace(data.CustomerNumber, "7107-", "", 1, 1)
                End If
            End If

            ' Keys other than "basic" keep only their hex digits, e.g. "AB-12 cd" becomes
            ' "AB12cd". "basic" is kept because CheckLicense uses it to start the trial path.
            If Not HelpersTerziusPublic.Common.StringsEqual(data.LicenseKey, "basic") Then
                data.LicenseKey = System.Text.RegularExpressions.Regex.Replace(data.LicenseKey, "[^a-fA-F0-9]", "")
            End If

            '12.06.2022
            If String.IsNullOrEmpty(data.LCID) Then data.LCID = data.LangCode
            ' LCID and LangCode fill each other; when both are empty, both stay empty.
            If String.IsNullOrEmpty(data.LangCode) Then data.LangCode = data.LCID

        End Sub

        ''' <summary>
        ''' Builds the baseline response: SchemeGUID, BrandID and MachineID are echoed from the
        ''' request, every date is set to the 1899-12-31 marker, every flag is False, and the counts
        ''' are zero. The handlers then overwrite what they know.
        ''' </summary>
        Shared Function InitResponseLicense(requestData As Cloud.IncomingParams.Licensing) As Cloud.Response_Licensing.License

            ' ExpiryDays starts at pDefaultTrialDays and keeps it unless SetExpiryDays runs.
            ' SDKLicensedFunctionality starts with all bits off, in the same "0x" plus 16 hex
            ' digits form GetSDKFunctionality returns.
            Dim license As New Cloud.Response_Licensing.License With {
                .SchemeGUID = requestData.SchemeGUID,
                .BrandID = requestData.BrandID,
                .MachineID = requestData.MachineID,
                .CustomerNumber = "",
                .LicenseKey = "",
                .InvoiceNumber = "",
                .IsTrial = False,
                .IsActive = False,
                .LicenseDate = New Date(1899, 12, 31),
                .ValidUntil = New Date(1899, 12, 31),
                .TrialRequestedOn = New Date(1899, 12, 31),
                .RegisteredPhones = 0,
                .NumberOfLicenses = 0,
                .ExpiryDays = pDefaultTrialDays,
                .ExpiryHours = 0,
                .ExpiryMinutes = 0,
                .Registered = False,
                .ActionRegistrationSuccess = False,
                .ActionUnregistrationSuccess = False,
                .ActionLicenseCheckSuccess = False,
                .SDKLicensedFunctionality = "0x0000000000000000"
            }

            Return license

        End Function

        ''' <summary>
        ''' Loads the profile and records at most one problem, checked in this order: not in the
        ''' list, GUID empty, not active, expired. The profile is returned even when a problem was
        ''' recorded, and it may be Nothing, so callers must check exceptions.Count before using it.
        ''' </summary>
        Public Shared Function GetProfile(schemeGUID As String, ByRef exceptions As List(Of Cloud.Exception)) As AutoprovLibs.v2.Structures.AutoprovProfile

            Dim profile As AutoprovLibs.v2.Structures.AutoprovProfile = HelpersAutoprov.Profiles.GetProfile(schemeGUID)

            If profile Is Nothing Then
                Dim innerException As New Cloud.Exception With {
                    .Code = Cloud.Exception.ExceptionCode.NotSet,
                    .Message = String.Format("Please evaluate scheme id transmitted, id: ""{0}""", schemeGUID)
                }
                exceptions.Add(New Cloud.Exception With {
                    .Code = Cloud.Exception.ExceptionCode.Scheme_not_found_in_profiles_list__reload_profiles,
                    .InnerException = innerException
                })
            ElseIf profile.Scheme.GUID = "" Then
                Dim innerException As New Cloud.Exception With {
                    .Code = Cloud.Exception.ExceptionCode.NotSet,
                    .Message = String.Format("Please evaluate scheme id transmitted, id: ""{0}""", schemeGUID)
                }
                exceptions.Add(New Cloud.Exception With {
                    .Code = Cloud.Exception.ExceptionCode.Scheme_not_found_in_db,
                    .InnerException = innerException
                })
            ElseIf Not profile.Scheme.active Then
                exceptions.Add(New Cloud.Exception With {
               .Code = Cloud.Exception.ExceptionCode.Scheme_not_active
           })

            ElseIf profile.Scheme.validUntil.Year > 1899 And profile.Scheme.validUntil < Today Then
                exceptions.Add(New Cloud.Exception With {
               .Code = Cloud.Exception.ExceptionCode.Scheme_no_more_active
           })
            End If

            Return profile

        End Function

        ''' <summary>
        ''' Writes every property of the request as a "Name: value" line. The text is wrapped in an
        ''' Exception because that is what Log.Global accepts.
        ''' </summary>
        Friend Shared Sub WriteLogs(GLOBAL_LOG As Boolean, requestData As IncomingParams.Licensing)

            If GLOBAL_LOG Then

                Dim logString As New StringBuilder
                For Each pi In GetType(Cloud.IncomingParams.Licensing).GetProperties().ToList()
                    logString.AppendFormat("{0}: {1}", pi.Name, pi.GetValue(requestData))
                    logString.AppendLine()
                Next

                Dim ex As New System.Exception(logString.ToString)
                HelpersAutoprov.Log.Global(ex, "WebService SVC")

            End If


        End Sub

        ''' <summary>
        ''' Computes the time left for trial licenses with a set ValidUntil; all other licenses get
        ''' zeros. For example, 2 days, 5 hours and 30 minutes left gives 2, 5 and 30. A date
        ''' already passed gives negative parts, e.g. 3 hours ago gives 0 days and -3 hours.
        ''' </summary>
        Shared Sub SetExpiryDays(license As Cloud.Response_Licensing.License)

            license.ExpiryDays = 0
            license.ExpiryHours = 0
            license.ExpiryMinutes = 0

            If license.IsTrial = True And license.ValidUntil.Year > 1899 Then

                Dim iTimeSpan As TimeSpan = license.ValidUntil.Subtract(Now)

                license.ExpiryDays = iTimeSpan.Days
                license.ExpiryHours = iTimeSpan.Hours
                license.ExpiryMinutes = iTimeSpan.Minutes

            End If

        End Sub

        ''' <summary>
        ''' A null list is treated as empty.
        ''' </summary>
        Shared Sub SetExceptionsInfo(exceptions As List(Of Cloud.Exception))
            If exceptions Is Nothing Then exceptions = New List(Of Cloud.Exception)

            For Each ex In exceptions
                SetExceptionInfo(ex)
            Next

        End Sub

        ''' <summary>
        ''' Fills an empty Message with the enum name of its Code, e.g. License_not_found becomes
        ''' "License_not_found". It recurses down the InnerException chain. In VB, Nothing = "" is
        ''' True, so null messages are filled too.
        ''' </summary>
        Private Shared Sub SetExceptionInfo(ex As Cloud.Exception)

            If ex IsNot Nothing Then
                If ex.Message = "" Then ex.Message = [Enum].GetName(GetType(Cloud.Exception.ExceptionCode), ex.Code)
                SetExceptionInfo(ex.InnerException)
            End If

        End Sub

        ''' <summary>
        ''' Loads the scheme's params and hands them to the overload below.
        ''' </summary>
        Shared Function GetSDKFunctionality(schemeGUID As String, isInDemoMode As Boolean, isInBasicMode As Boolean) As String

            Dim pParams = AutoprovLibs.v2.libParams.GetParams(schemeGUID, "")
            Return GetSDKFunctionality(pParams, isInDemoMode, isInBasicMode)

        End Function

        ''' <summary>
        ''' Builds the SDK feature word as a UInt64. It adds the bit pattern of every true param in
        ''' the SDKSettings group (SDKSettingsBASIC in basic mode), then MaxLines, then MaxProxies
        ''' shifted left by 8. The LIC_DEMO_MODE param only counts in demo mode. For example, true
        ''' params with patterns 0x10000 and 0x20000, MaxLines 2 and MaxProxies 1 give 0x30102,
        ''' returned as "0x0000000000030102". When the scheme's MiaSDK\enabled param is not true,
        ''' the result is all zeros.
        ''' </summary>
        Shared Function GetSDKFunctionality(schemeParams As AutoprovLibs.v2.libParams, isInDemoMode As Boolean, isInBasicMode As Boolean) As String

            Dim iReturn As UInt64 = 0

            Dim enabled = schemeParams.ParamValueIsTrue("\CompilerValue\MiaSDK\enabled")
            If enabled Then

                'NOTE:  DESCRIPTION FROM GROUPID = %%CALL_CENTER_AGENT%%
                '< param name = "\CompilerValue\MiaSDK\LIC_CCAGENT" description = "vepref\modules_enabled\CALL_CENTER_AGENT" value = "False" ignorelang = "False" options = "" hidden = "False" compilerconstant = "0x0001" grouptitle = "" autoenableifnotblank = "False" storeinprofile = "False" copybit = "False" />


                Dim groupid As String = "SDKSettings"
                Dim lic_demo_modeParam As String = "\CompilerValue\MiaSDK\LIC_DEMO_MODE"
                ' Basic mode switches both the group and the name of the demo-mode param.
                If (isInBasicMode) Then
                    groupid = "SDKSettingsBASIC"
                    lic_demo_modeParam = "\CompilerValue\MiaSDKBASIC\LIC_DEMO_MODE"
                End If

                Dim coll = schemeParams.BaseParams.Params.Groups.Find(Function(x) x.GroupId = groupid)
                If coll IsNot Nothing Then

                    ' Only params with a bit pattern count. Convert.ToUInt64 with base 16 accepts
                    ' patterns written with a "0x" prefix.
                    For Each item In coll.Params.FindAll(Function(x) String.IsNullOrEmpty(x.BitPattern) = False)

                        Dim paramName As String = item.ParamName

                        If HelpersTerziusPublic.Common.StringsEqual(paramName, lic_demo_modeParam) Then

                            If isInDemoMode Then

                                If schemeParams.ParamValueIsTrue(paramName) Then
                                    iReturn += System.Convert.ToUInt64(item.BitPattern, 16)
                                End If

                            End If

                        Else

                            If schemeParams.ParamValueIsTrue(paramName) Then
                                iReturn += System.Convert.ToUInt64(item.BitPattern, 16)
                            End If

                        End If

                    Next

                    Dim MaxLinesParam As String = schemeParams.GetParamValue("\CompilerValue\MiaSDK\MaxLines")
                    Dim MaxLines As Integer = 0
                    ' A missing or non-numeric value leaves MaxLines at 0.
                    Integer.TryParse(MaxLinesParam, MaxLines)
                    iReturn += MaxLines

                    Dim MaxProxiesParam As String = schemeParams.GetParamValue("\CompilerValue\MiaSDK\MaxProxies")
                    Dim MaxProxies As Integer = 0
                    Integer.TryParse(MaxProxiesParam, MaxProxies)
                    ' Moves the proxy count 8 bits up, e.g. 3 proxies become 768 (0x300).
                    MaxProxies = MaxProxies << 8 '256
                    iReturn += MaxProxies

                End If

            End If

            ' The "x16" format gives lowercase hex padded to 16 digits.
            Return String.Format("0x{0}", iReturn.ToString("x16"))

        End Function

        ''' <summary>
        ''' The public overloads each fill the private BuildXML below, passing Nothing for the parts
        ''' they do not carry: SIP account, license, polling or autoconfig.
        ''' </summary>
        Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of Cloud.Exception), requestType As Cloud.Enums.RequestType, requestData As IncomingParams.Licensing, sipAccount As Sandbox.MiaProvisioing.HandlerRequest.c_SipAccount, license As Cloud.Response_Licensing.License, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct, outputFormat As Cloud.Enums.XmlOutputFormat) As Object
            Return BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, sipAccount, license, Nothing, Nothing, False, forceShowLicensingWindow, licenseLevelOfProduct, outputFormat)
        End Function

        Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of Cloud.Exception), requestType As Cloud.Enums.RequestType, requestData As IncomingParams.Licensing, license As Cloud.Response_Licensing.License, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct, outputFormat As Cloud.Enums.XmlOutputFormat) As Object
            Return BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, Nothing, license, Nothing, Nothing, False, forceShowLicensingWindow, licenseLevelOfProduct, outputFormat)
        End Function

        Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of Cloud.Exception), requestType As Cloud.Enums.RequestType, requestData As IncomingParams.Licensing, polling As Cloud.Response_Polling.Polling, license As Cloud.Response_Licensing.License, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct, outputFormat As Cloud.Enums.XmlOutputFormat) As Object
            Return BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, Nothing, license, Nothing, polling, False, forceShowLicensingWindow, licenseLevelOfProduct, outputFormat)
        End Function

        Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of Cloud.Exception), requestType As Cloud.Enums.RequestType, requestData As IncomingParams.Licensing, autoConfig As Cloud.Response_Autoconfig.Autoconfig, autoConfigParamsAreXmlFormatted As Boolean, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct, outputFormat As Cloud.Enums.XmlOutputFormat) As Object
            Return BuildXML(GLOBAL_LOG, exceptions, requestType, requestData, Nothing, Nothing, autoConfig, Nothing, autoConfigParamsAreXmlFormatted, forceShowLicensingWindow, licenseLevelOfProduct, outputFormat)
        End Function

        ''' <summary>
        ''' Builds the outer response XML. Exceptions and SIP accounts are written in plain form,
        ''' while license, polling, autoconfig and the optional SQL payload are serialized as an
        ''' inner XML, encrypted with the SDK key, and placed in EncryptedProvisioningData. The
        ''' result is returned in the requested outputFormat.
        ''' </summary>
        Private Shared Function BuildXML(GLOBAL_LOG As Boolean, exceptions As List(Of Cloud.Exception), requestType As Cloud.Enums.RequestType, requestData As IncomingParams.Licensing, sipAccount As Sandbox.MiaProvisioing.HandlerRequest.c_SipAccount, license As Cloud.Response_Licensing.License, autoConfig As Cloud.Response_Autoconfig.Autoconfig, polling As Cloud.Response_Polling.Polling, autoConfigParamsAreXmlFormatted As Boolean, forceShowLicensingWindow As Boolean, licenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct, outputFormat As Cloud.Enums.XmlOutputFormat) As Object

            If GLOBAL_LOG Then
                If requestData IsNot Nothing Then
                    Dim logString As New StringBuilder
                    For Each prt In GetType(Cloud.IncomingParams.Licensing).GetProperties().ToList()
                        Dim value = prt.GetValue(requestData)
                        If TypeOf (value) Is String AndAlso Not String.IsNullOrEmpty(value) Then
                            ' Long values are cut for the log: anything over 300 characters is
                            ' logged as its first 299 followed by "........".
                            If value.Length > 300 Then value = value.Substring(0, 299) & "........"
                            logString.AppendFormat("{0}: {1}", prt.Name, value)
                            logString.AppendLine()
                        End If
                    Next
                    Dim ex As New System.Exception(logString.ToString)
                    HelpersAutoprov.Log.Global(ex, "BuildXML")
                End If
            End If

            ' Fills empty messages first, so the response never carries a blank Message.
            SetExceptionsInfo(exceptions)

            Dim responseExceptions As New List(Of Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning.c_Provisioning.c_Exception)

            If exceptions IsNot Nothing Then

                For Each exc In exceptions
                    ' Only one level of InnerException is copied into the response.
                    Dim exc_Code As Integer = exc.Code
                    Dim exc_Message = exc.Message
                    Dim recExXml As Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning.c_Provisioning.c_Exception = Nothing
                    If exc.InnerException IsNot Nothing Then
                        recExXml = New Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning.c_Provisioning.c_Exception With {
                                .Code = exc.InnerException.Code,
                                .Message = exc.InnerException.Message
                            }
                    End If
                    responseExceptions.Add(New Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning.c_Provisioning.c_Exception With {
                        .Code = exc_Code,
                        .Message = exc_Message,
                        .InnerException = recExXml
                    })
                Next

            End If

            Dim responseSipAccounts As List(Of Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount) = Nothing
            If sipAccount IsNot Nothing Then

                responseSipAccounts = New List(Of Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount)

                Dim respParams As New List(Of Sandbox.MiaProvisioing.Structures.ResponseXML.Param)
                With respParams
                    For Each prInfo In GetType(Sandbox.MiaProvisioing.HandlerRequest.c_SipAccount).GetProperties.ToList
                        ' Every property except UniqueIDOfAccount becomes a param;
                        ' UniqueIDOfAccount is set on the account element itself.
                        If prInfo.Name <> "UniqueIDOfAccount" Then
                            .Add(New Sandbox.MiaProvisioing.Structures.ResponseXML.Param With {
                                .Name = prInfo.Name,
                                .Value = prInfo.GetValue(sipAccount)
                            })
                        End If
                    Next
                End With
                responseSipAccounts.Add(New Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning.c_Provisioning.c_SipAccount With {
                       .Table = "tblSettingsSIPAccountsValues",
                       .prefix = "attr_SIPAcc_",
                       .UniqueIDOfAccount = sipAccount.UniqueIDOfAccount,
                       .Params = respParams
                })

            End If

            '28.02.2022
            Dim localIP As String = ""
            ' LocalIP is echoed back in the license section when the request is present.
            If requestData IsNot Nothing Then localIP = requestData.LocalIP

            Dim responseData As New Sandbox.MiaProvisioing.Structures.ResponseXML.EncryptedProvisioningData

            If license IsNot Nothing Then

                '26.03.2022 ADDED NEW TEST
                Dim validUntilIsBiggerThanToday = (license.ValidUntil.Year = 1899) Or (license.ValidUntil > Now)

                'Removed 11.02.2022 validUntilIsBiggerThanToday Is licensecodestatus
                'Readded 12.05.2022 on cisco basic license the device should always be in basic mode
                Dim licCheckSuccess = validUntilIsBiggerThanToday
                ' On cisco_basic the date test is overridden, so an expired license can still
                ' count as checked.
                If licenseLevelOfProduct = Enums.LicenseLevelOfProduct.cisco_basic Then
                    licCheckSuccess = True
                End If

                ' 1 only when the license is not deleted, is active, passes the date test and is
                ' registered for this machine.
                Dim iActivated As Integer = IIf((license.Deleted = False And license.IsActive = True And licCheckSuccess = True And license.Registered), 1, 0)

                Dim pCisco As New AutoprovLibs.v3.Cisco
                ' Runs after iActivated is computed, so it does not affect that value. For schemes
                ' without the pIsCiscoMIAuCSTA flag, an unregistered license is then reported as
                ' inactive and not trial, and this changes the caller's object.
                If Not String.IsNullOrEmpty(license.SchemeGUID) Then
                    If Not pCisco.IsCiscoMIAuCSTA(license.SchemeGUID) Then
                        If Not license.Registered Then
                            license.IsActive = False
                            license.IsTrial = False
                        End If
                    End If
                End If

                ' Available and total license counts are both NumberOfLicenses. Dates use
                ' "yyyy-MM-ddTHH-mm-ss", so the marker date appears as "1899-12-31T00-00-00".
                Dim responseLicense As New Sandbox.MiaProvisioing.HandlerRequest.c_License With {
                    .SDKLicensedFunctionality = license.SDKLicensedFunctionality,
                    .CustomerNumber = license.CustomerNumber,
                    .LicenseKey = license.LicenseKey,
                    .IsCurrentlyInTrialMode = IIf(license.IsTrial And validUntilIsBiggerThanToday, 1, 0),
                    .IsLicenseKeyActive = If(license.IsActive And (Not license.Deleted), 1, 0),
                    .CachedValueAvailableNumOfLicenses = license.NumberOfLicenses,
                    .CachedValueTotalNumOfLicensesAllowed = license.NumberOfLicenses,
                    .HasThisInstallationBeenActivated = iActivated,
                    .InvoiceNumber = license.InvoiceNumber,
                    .LicenseDate = Format(license.LicenseDate, "yyyy-MM-ddTHH-mm-ss"),
                    .ValidUntil = Format(license.ValidUntil, "yyyy-MM-ddTHH-mm-ss"),
                    .Registered = IIf(license.Registered, 1, 0),
                    .NumberOfLicenses = license.NumberOfLicenses,
                    .RegisteredPhones = license.RegisteredPhones,
                    .LocalIP = localIP,
                    .ActionLicenseCheckSuccess = IIf(license.ActionLicenseCheckSuccess, 1, 0),
                    .ActionRegistrationSuccess = IIf(license.ActionRegistrationSuccess, 1, 0),
                    .ActionUnregistrationSuccess = IIf(license.ActionUnregistrationSuccess, 1, 0)
                }

                If requestData IsNot Nothing Then

                    '14.03.2022 MOVED HERE FROM RESPONSE (REDUCE LOAD SENT TO DEVICE)
                    If Not String.IsNullOrEmpty(requestData.SchemeGUID) Then

                        ' Only for pIsCiscoMIAuCSTA schemes: the last window log entry for this
                        ' scheme and machine decides whether the licensing window is forced and
                        ' what gets logged.
                        If pCisco.IsCiscoMIAuCSTA(requestData.SchemeGUID) Then

                            'If LicenseKey is not found in TblACSCheckShowLicensingWindow for SchemeGUID and MachineID then
                            'maybe this call "CheckLicense" this request is very very old ...

                            Dim plast = Queries.check_show_licensing_window_GetLastEntry(requestData.SchemeGUID, requestData.MachineID)

                            ' A forced window is logged as shown (True) unless the last entry is
                            ' still unshown.
                            If forceShowLicensingWindow And (plast Is Nothing OrElse plast.LicensingWindowShown) Then
                                Queries.check_show_licensing_window_AddEntry(requestData.SchemeGUID, requestData.MachineID, True)
                            End If
                            If plast IsNot Nothing Then
                                ' An existing entry with LicensingWindowShown False forces the
                                ' window for this response.
                                If Not plast.LicensingWindowShown Then
                                    forceShowLicensingWindow = True
                                End If
                            End If

                            If Not forceShowLicensingWindow Then
                                If requestType = Cloud.Enums.RequestType.PhoneStartup Or requestType = Cloud.Enums.RequestType.CheckLicense Or requestType = Cloud.Enums.RequestType.CheckLicense_MIAPhone Then
                                    ' For a trial ending within the next 7 days, e.g. ValidUntil 3
                                    ' days from now, an unshown entry is written. That happens at
                                    ' most once per calendar day, when the last entry's
                                    ' RoboTimeStamp is not today. A later request then finds that
                                    ' entry unshown and forces the window.
                                    If license.IsTrial = True And license.ValidUntil.Year > 1899 And license.ValidUntil > Now And license.ValidUntil < Now.AddDays(7) Then

                                        If plast Is Nothing Then
                                            Queries.check_show_licensing_window_AddEntry(requestData.SchemeGUID, requestData.MachineID, False)
                                        Else
                                            If Not plast.RoboTimeStamp.Date = Today Then
                                                Queries.check_show_licensing_window_AddEntry(requestData.SchemeGUID, requestData.MachineID, False)
                                            End If
                                        End If

                                    End If
                                End If
                            End If

                        End If

                    End If

                    If forceShowLicensingWindow Then
                        ' "1:" is the value sent when the window should be shown; the field stays
                        ' empty otherwise and is dropped from the output.
                        responseLicense.ShowLicensingWindow = "1:"
                    End If

                    ' The level name is only sent when one was computed.
                    If Not Object.Equals(licenseLevelOfProduct, Cloud.Enums.LicenseLevelOfProduct.NotSet) Then
                        responseLicense.LicenseLevelOfProduct = [Enum].GetName(GetType(Cloud.Enums.LicenseLevelOfProduct), licenseLevelOfProduct)
                    End If

                Else

                    ' Without request data, only polling responses carry the window flag and the
                    ' level.
                    If polling IsNot Nothing Then

                        If forceShowLicensingWindow Then
                            responseLicense.ShowLicensingWindow = "1:"
                        End If

                        If Not Object.Equals(licenseLevelOfProduct, Cloud.Enums.LicenseLevelOfProduct.NotSet) Then
                            responseLicense.LicenseLevelOfProduct = [Enum].GetName(GetType(Cloud.Enums.LicenseLevelOfProduct), licenseLevelOfProduct)
                        End If

                    End If

                End If

                Dim respParams As New List(Of Sandbox.MiaProvisioing.Structures.ResponseXML.Param)
                With respParams
                    For Each prInfo In GetType(Sandbox.MiaProvisioing.HandlerRequest.c_License).GetProperties.ToList
                        ' Each value is converted to String, so numbers such as 0 still appear as
                        ' "0". Only null or empty strings are left out.
                        Dim propval As String = prInfo.GetValue(responseLicense)
                        If Not String.IsNullOrEmpty(propval) Then
                            .Add(New Sandbox.MiaProvisioing.Structures.ResponseXML.Param With {
                                .Name = prInfo.Name,
                                .Value = prInfo.GetValue(responseLicense)
                            })
                        End If
                    Next
                End With

                Dim iLicense As New Sandbox.MiaProvisioing.Structures.ResponseXML.EncryptedProvisioningData.c_License With {
                    .Params = respParams
                }
                responseData.License = iLicense

            End If


            'Polling
            Dim iPolling As Sandbox.MiaProvisioing.Structures.ResponseXML.EncryptedProvisioningData.c_Polling = Nothing
            If polling IsNot Nothing Then

                Dim respParams As New List(Of Sandbox.MiaProvisioing.Structures.ResponseXML.Param)
                With respParams
                    For Each prInfo In GetType(Cloud.Response_Polling.Polling).GetProperties.ToList
                        ' Same reflection copy as the license section; empty properties are left
                        ' out.
                        Dim propval As String = prInfo.GetValue(polling)
                        If Not String.IsNullOrEmpty(propval) Then
                            .Add(New Sandbox.MiaProvisioing.Structures.ResponseXML.Param With {
                                .Name = prInfo.Name,
                                .Value = prInfo.GetValue(polling)
                            })
                        End If
                    Next
                End With

                iPolling = New Sandbox.MiaProvisioing.Structures.ResponseXML.EncryptedProvisioningData.c_Polling With {
                    .Params = respParams
                }
                responseData.Polling = iPolling

            End If


            'Autoconfig
            Dim iAutoConfig As Sandbox.MiaProvisioing.Structures.ResponseXML.EncryptedProvisioningData.c_Autoconfig = Nothing
            If autoConfig IsNot Nothing Then

                Dim respParams As New List(Of Sandbox.MiaProvisioing.Structures.ResponseXML.Param)
                With respParams
                    For Each item In autoConfig.Params
                        .Add(New Sandbox.MiaProvisioing.Structures.ResponseXML.Param With {
                            .Name = item.Name,
                            .Value = item.Value
                        })
                    Next
                End With

                iAutoConfig = New Sandbox.MiaProvisioing.Structures.ResponseXML.EncryptedProvisioningData.c_Autoconfig With {
                    .Params = respParams
                }
                responseData.Autoconfig = iAutoConfig

            End If

            'ENCRYPTEDPROVISIONING

            Dim FlexiblePayLoadTableCollection As New List(Of HelpersTerziusPublic.XML.XmlBuilder.XmlNodeAttribute)

            Dim SQLText As String = String.Empty
            Dim encryptedProvisioningData As String = String.Empty
            ' In this mode the first autoconfig param's Value is already the payload; it is
            ' encrypted on its own, and the license and polling sections are not sent.
            If autoConfigParamsAreXmlFormatted Then
                If responseData.Autoconfig.Params.Count > 0 Then
                    encryptedProvisioningData = AESCrypto.Encryption.String2String(responseData.Autoconfig.Params(0).Value, AES_Encryption_SDK_INTERN_KEY)
                End If
            Else

                If requestData IsNot Nothing Then

                    Dim SchemeParams = AutoprovLibs.v2.libParams.GetParams(requestData.SchemeGUID, "")

                    If license IsNot Nothing Then

                        Dim bTrialDaysOver As Boolean = False
                        Dim bLicenseKeyNotFound As Boolean = False

                        ' Picks a param set from the license state: deleted, inactive or expired
                        ' uses ParamsForEndedTrialLicenses; a valid trial uses
                        ' ParamsForRealTrialLicenses; everything else uses ParamsForRealLicenses.
                        If license.Deleted Then
                            bLicenseKeyNotFound = True
                        ElseIf Not license.IsActive Then
                            bLicenseKeyNotFound = True
                        ElseIf license.ValidUntil.Year > 1899 And license.ValidUntil < Now Then
                            bLicenseKeyNotFound = True
                        ElseIf license.IsTrial Then
                            bTrialDaysOver = True
                        End If

                        Dim ParamsText As String = String.Empty
                        If bLicenseKeyNotFound Then
                            ParamsText = SchemeParams.GetParamValue("\CompilerValue\MiaSDK\ParamsForEndedTrialLicenses")
                        ElseIf bTrialDaysOver Then
                            ParamsText = SchemeParams.GetParamValue("\CompilerValue\MiaSDK\ParamsForRealTrialLicenses")
                        Else
                            ParamsText = SchemeParams.GetParamValue("\CompilerValue\MiaSDK\ParamsForRealLicenses")
                        End If

                        If Not String.IsNullOrEmpty(ParamsText) Then

                            'UC.6999 20220304
                            ' Insert TimeStamp
                            ParamsText = Replace(ParamsText, "::", Environment.NewLine)
                            ParamsText = Replace(ParamsText, "%%TimeStamp%%", Format(Now, "yyyyMMddHHmmss"))

                            Dim xmlParamsText As XmlDocument = HelpersTerziusPublic.XML.XmlBuilder.XmlInitXmlDoc("root")
                            ' The param text is parsed as the inner XML of the document's second
                            ' child node. Its first child element supplies SQLText from its inner
                            ' XML, and its attributes are collected for the SQL node.
                            xmlParamsText.ChildNodes(1).InnerXml = ParamsText

                            If xmlParamsText.FirstChild.NextSibling.FirstChild IsNot Nothing Then

                                Dim xfield As XmlNode = xmlParamsText.FirstChild.NextSibling.FirstChild
                                SQLText = xfield.InnerXml

                                For Each attr As XmlAttribute In xfield.Attributes

                                    FlexiblePayLoadTableCollection.Add(New HelpersTerziusPublic.XML.XmlBuilder.XmlNodeAttribute(attr.Name, attr.Value))

                                Next

                            End If

                        End If
                    End If
                End If

                Dim xml = HelpersTerziusPublic.Data.GenericToXML(Of Sandbox.MiaProvisioing.Structures.ResponseXML.EncryptedProvisioningData)(responseData, "root")

                ' LicenseKey and CustomerNumber params are always present in the license node. If
                ' the reflection loop dropped them as empty, they are added with an empty value.
                Dim paramLicenseKey = xml.SelectSingleNode("/root/license")
                If paramLicenseKey IsNot Nothing Then
                    If paramLicenseKey.SelectSingleNode("param[@name='LicenseKey']") Is Nothing Then
                        Dim nodeAttributes As New List(Of HelpersTerziusPublic.XML.XmlBuilder.XmlNodeAttribute)
                        nodeAttributes.Add(New HelpersTerziusPublic.XML.XmlBuilder.XmlNodeAttribute("name", "LicenseKey"))
                        nodeAttributes.Add(New HelpersTerziusPublic.XML.XmlBuilder.XmlNodeAttribute("value", String.Empty))
                        HelpersTerziusPublic.XML.XmlBuilder.XmlAppendNode(xml, xml.SelectSingleNode("/root/license"), "param", nodeAttributes, String.Empty)
                    End If
                    If paramLicenseKey.SelectSingleNode("param[@name='CustomerNumber']") Is Nothing Then
                        Dim nodeAttributes As New List(Of HelpersTerziusPublic.XML.XmlBuilder.XmlNodeAttribute)
                        nodeAttributes.Add(New HelpersTerziusPublic.XML.XmlBuilder.XmlNodeAttribute("name", "CustomerNumber"))
                        nodeAttributes.Add(New HelpersTerziusPublic.XML.XmlBuilder.XmlNodeAttribute("value", String.Empty))
                        HelpersTerziusPublic.XML.XmlBuilder.XmlAppendNode(xml, xml.SelectSingleNode("/root/license"), "param", nodeAttributes, String.Empty)
                    End If
                End If

                ' The SQL node, with the collected attributes, is added only when the param text
                ' produced content.
                If Not String.IsNullOrEmpty(SQLText) Then
                    HelpersTerziusPublic.XML.XmlBuilder.XmlAppendNode(xml,
                                            xml.ChildNodes(1), "SQL", FlexiblePayLoadTableCollection, SQLText)

                End If

                If GLOBAL_LOG Then

                    Dim encryptedProvisioningLog As New StringBuilder
                    encryptedProvisioningLog.AppendLine(String.Format("Is SIPACCOUNT: {0}", sipAccount IsNot Nothing))
                    encryptedProvisioningLog.AppendLine(String.Format("Is LICENSE: {0}", license IsNot Nothing))
                    encryptedProvisioningLog.AppendLine(String.Format("Is AUTOCONFIG: {0}", autoConfig IsNot Nothing))
                    encryptedProvisioningLog.AppendLine(String.Format("Is POLLIGN: {0}", polling IsNot Nothing))

                    Dim xmlLogText As New XmlDocument
                    ' The log uses a copy with the SQL node emptied, so SQL text is kept out of
                    ' the log while the XML that is sent stays intact.
                    xmlLogText.InnerXml = xml.InnerXml

                    Try
                        Dim sqlNode As XmlNode = xmlLogText.SelectSingleNode("//SQL")
                        If sqlNode IsNot Nothing Then sqlNode.RemoveAll()
                    Catch ex As System.Exception

                    End Try

                    encryptedProvisioningLog.AppendLine(HelpersTerziusPublic.XML.Converts.IndentXML(xmlLogText))
                    HelpersAutoprov.Log.Global(New System.Exception(encryptedProvisioningLog.ToString), "Global_BeginRequest")

                End If

                Dim xmlBytes As Byte() = HelpersTerziusPublic.XML.Converts.XmlDocToBytes(xml)
                ' The whole inner XML is encrypted with the SDK key and Base64-encoded; the client
                ' needs the same key to read it.
                encryptedProvisioningData = Cloud.AESCrypto.Encryption.Bytes2String(xmlBytes, AES_Encryption_SDK_INTERN_KEY)

            End If

            ' Exceptions and SIP accounts stay readable outside the encrypted part.
            Dim responseRoot As New Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning With {
                .Provisioning = New Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning.c_Provisioning With {
                       .Exceptions = responseExceptions,
                       .SipSccounts = responseSipAccounts,
                       .EncryptedProvisioningData = encryptedProvisioningData
                }
            }

            Dim xdoc As XmlDocument = HelpersTerziusPublic.Data.GenericToXML(Of Sandbox.MiaProvisioing.Structures.ResponseXML.RootProvisioning)(responseRoot, "root")
            Dim strExceptions As String = String.Empty

            If GLOBAL_LOG Then
                Dim logEndString As New StringBuilder
                logEndString.AppendLine(String.Format("Exceptions: {0}", IIf(String.IsNullOrEmpty(strExceptions), "NO EXCEPTIONS HERE", strExceptions)))
                logEndString.AppendLine(HelpersTerziusPublic.XML.Converts.IndentXML(xdoc))
                HelpersAutoprov.Log.Global(New System.Exception(logEndString.ToString), "Global_BeginRequest")
            End If

            Dim oReturn As Object = Nothing

            ' Bytes and XMLString serialize the outer document, Base64 encodes its string form,
            ' XMLDocument returns it as is, and EncryptedString returns only the encrypted
            ' payload. Any other value returns Nothing.
            If outputFormat = Enums.XmlOutputFormat.Bytes Then
                oReturn = HelpersTerziusPublic.XML.Converts.XmlDocToBytes(xdoc)

            ElseIf outputFormat = Enums.XmlOutputFormat.Base64 Then
                oReturn = HelpersTerziusPublic.XML.Converts.XmlDocToString(xdoc)
                oReturn = HelpersTerziusPublic.Common.Base64Encode(oReturn, HelpersTerziusPublic.Common.Base64Coding.UTF8)

            ElseIf outputFormat = Enums.XmlOutputFormat.XMLDocument Then
                oReturn = xdoc

            ElseIf outputFormat = Enums.XmlOutputFormat.XMLString Then
                oReturn = HelpersTerziusPublic.XML.Converts.XmlDocToString(xdoc)

            ElseIf outputFormat = Enums.XmlOutputFormat.EncryptedString Then
                oReturn = encryptedProvisioningData

            End If

            Return oReturn

        End Function

    End Class


End Class
