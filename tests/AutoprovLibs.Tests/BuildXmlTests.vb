Imports Sandbox.MiaProvisioing

''' <summary>
''' Each test calls Cloud.Tools.BuildXML and checks what comes back. It looks at the params inside
''' the encrypted provisioning data, at the sip account and exception elements that stay readable
''' outside it, and at which license SQL is picked for a given license state.
''' </summary>
Public Class BuildXmlTests
    Inherits TestServer

    ''' <summary>
    ''' Takes the encryptedprovisioningdata text under /root/provisioning, decrypts it with the SDK
    ''' internal key and parses the result as XML. It then maps each param's name attribute to its
    ''' value attribute under /root/&lt;section&gt;. A missing node fails on InnerText, because
    ''' SelectSingleNode gives Nothing, and two params with the same name make ToDictionary throw.
    ''' </summary>
    Private Shared Function DecryptedParams(answer As XmlDocument, section As String) As Dictionary(Of String, String)
        Dim encrypted = answer.SelectSingleNode("/root/provisioning/encryptedprovisioningdata").InnerText
        Dim data As New XmlDocument
        data.LoadXml(Cloud.AESCrypto.Decryption.String2String(encrypted, Cloud.AES_Encryption_SDK_INTERN_KEY))
        Return data.SelectNodes("/root/" & section & "/param").Cast(Of XmlElement).ToDictionary(Function(x) x.GetAttribute("name"), Function(x) x.GetAttribute("value"))
    End Function

    ''' <summary>
    ''' Builds an autoconfig answer that holds one param, Server = sip.example. It returns Object
    ''' because the result's type depends on the format, and each caller assigns it to the type that
    ''' format yields through implicit narrowing from Object. The sixth argument is False here,
    ''' while the raw-XML test passes True.
    ''' </summary>
    Private Shared Function Autoconfig(format As Cloud.Enums.XmlOutputFormat) As Object
        Dim config As New Cloud.Response_Autoconfig.Autoconfig
        config.Params.Add(New Cloud.Response_Autoconfig.Autoconfig.Param With {.Name = "Server", .Value = "sip.example"})
        Return Cloud.Tools.BuildXML(False, New List(Of Cloud.Exception), Cloud.Enums.RequestType.AutoConfiguration, Nothing, config, False, False, Cloud.Enums.LicenseLevelOfProduct.NotSet, format)
    End Function

    <Fact>
    Public Sub AutoconfigAnswerComesInEveryFormat()
        ' The XMLDocument format gives a document that can be read directly.
        Dim doc As XmlDocument = Autoconfig(Cloud.Enums.XmlOutputFormat.XMLDocument)
        Assert.Equal("sip.example", DecryptedParams(doc, "autoconfig")("Server"))

        ' The other three formats are each turned into one string so they can be checked the same
        ' way: XMLString as it is, Bytes decoded as UTF-8, and Base64 first decoded from base64
        ' and then from UTF-8. Each string must parse and hold the same decrypted Server param.
        Dim asString As String = Autoconfig(Cloud.Enums.XmlOutputFormat.XMLString)
        Dim fromBytes = System.Text.Encoding.UTF8.GetString(Autoconfig(Cloud.Enums.XmlOutputFormat.Bytes))
        Dim fromBase64 = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Autoconfig(Cloud.Enums.XmlOutputFormat.Base64)))
        For Each answer In {asString, fromBytes, fromBase64}
            Dim parsed As New XmlDocument
            parsed.LoadXml(answer)
            Assert.Equal("sip.example", DecryptedParams(parsed, "autoconfig")("Server"))
        Next

        ' In the EncryptedString format the whole answer is ciphertext. Only the presence of the
        ' value in the decrypted text is checked, not its structure.
        Dim encrypted As String = Autoconfig(Cloud.Enums.XmlOutputFormat.EncryptedString)
        Assert.Contains("sip.example", Cloud.AESCrypto.Decryption.String2String(encrypted, Cloud.AES_Encryption_SDK_INTERN_KEY))
    End Sub

    <Fact>
    Public Sub AutoconfigGivenAsXmlIsEncryptedAsItIs()
        ' The sixth argument is True here and the exception list is Nothing. The single param
        ' named "xml" holds raw markup, and the decrypted answer must be exactly that markup, with
        ' no root or param element wrapped around it.
        Dim config As New Cloud.Response_Autoconfig.Autoconfig
        config.Params.Add(New Cloud.Response_Autoconfig.Autoconfig.Param With {.Name = "xml", .Value = "<cfg a=""1""/>"})
        Dim encrypted As String = Cloud.Tools.BuildXML(False, Nothing, Cloud.Enums.RequestType.AutoConfiguration, Nothing, config, True, False, Cloud.Enums.LicenseLevelOfProduct.NotSet, Cloud.Enums.XmlOutputFormat.EncryptedString)
        Assert.Equal("<cfg a=""1""/>", Cloud.AESCrypto.Decryption.String2String(encrypted, Cloud.AES_Encryption_SDK_INTERN_KEY))
    End Sub

    <Fact>
    Public Sub PollingAndSipAccountAnswersCarryTheirData()
        ' Each Polling property is expected to come out as a param named after that property and
        ' carrying its value.
        Dim polling As New Cloud.Response_Polling.Polling With {.Command = "reload", .ActionURL = "http://localhost/x"}
        Dim doc As XmlDocument = Cloud.Tools.BuildXML(False, New List(Of Cloud.Exception), Cloud.Enums.RequestType.Polling, Nothing, polling, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet, Cloud.Enums.XmlOutputFormat.XMLDocument)
        Dim params = DecryptedParams(doc, "polling")
        Assert.Equal("reload", params("Command"))
        Assert.Equal("http://localhost/x", params("ActionURL"))

        ' For ExternalProvisioning, the sip account is expected outside the encrypted data, with
        ' its table attribute fixed to tblSettingsSIPAccountsValues. The External_exception code
        ' is expected to appear as code 9999, with its enum name as the message.
        Dim account As New HandlerRequest.c_SipAccount With {.UniqueIDOfAccount = "acc-1"}
        doc = Cloud.Tools.BuildXML(False, New List(Of Cloud.Exception) From {New Cloud.Exception With {.Code = Cloud.Exception.ExceptionCode.External_exception}},
                                   Cloud.Enums.RequestType.ExternalProvisioning, Nothing, account, Nothing, False, Cloud.Enums.LicenseLevelOfProduct.NotSet, Cloud.Enums.XmlOutputFormat.XMLDocument)
        Dim sip = CType(doc.SelectSingleNode("/root/provisioning/sipaccounts/sipaccount"), XmlElement)
        Assert.Equal("acc-1", sip.GetAttribute("uniqueid"))
        Assert.Equal("tblSettingsSIPAccountsValues", sip.GetAttribute("table"))
        Dim exception = CType(doc.SelectSingleNode("/root/provisioning/exceptions/exception"), XmlElement)
        Assert.Equal("9999", exception.GetAttribute("code"))
        Assert.Equal("External_exception", exception.GetAttribute("message"))
    End Sub

    <Fact>
    Public Sub LicenseAnswerCarriesTheSqlOfItsLicenseState()
        ' Stores one profile param per license kind, under a path that ends in
        ' ParamsFor<kind>Licenses. Its value is an element whose text is the kind, so the SQL
        ' param that comes back shows which of the three paths BuildXML read.
        AddScheme(SchemeGUID)
        For Each kind In {"Real", "RealTrial", "EndedTrial"}
            Exec("INSERT INTO profile_params (scheme_guid, name, value) VALUES (@p0, @p1, @p2)", SchemeGUID, "\CompilerValue\MiaSDK\ParamsFor" & kind & "Licenses", "<f table=""t1"">" & kind & "</f>")
        Next
        Dim requestData As New Cloud.IncomingParams.Licensing With {.SchemeGUID = SchemeGUID, .MachineID = "m1"}
        Dim sqlOf = Function(license As Cloud.Response_Licensing.License)
                        Dim doc As XmlDocument = Cloud.Tools.BuildXML(False, Nothing, Cloud.Enums.RequestType.CheckLicense, requestData, license, False, Cloud.Enums.LicenseLevelOfProduct.NotSet, Cloud.Enums.XmlOutputFormat.XMLDocument)
                        Return LicenseParams(doc)("SQL")
                    End Function

        ' A license that is registered and active but not on trial gives Real. A trial that ends
        ' three days from now gives RealTrial, and one that ended yesterday gives EndedTrial. A
        ' license that is active but neither registered nor given a ValidUntil also falls to
        ' EndedTrial.
        Assert.Equal("Real", sqlOf(New Cloud.Response_Licensing.License With {.SchemeGUID = SchemeGUID, .IsActive = True, .Registered = True}))
        Assert.Equal("RealTrial", sqlOf(New Cloud.Response_Licensing.License With {.SchemeGUID = SchemeGUID, .IsActive = True, .IsTrial = True, .Registered = True, .ValidUntil = Now.AddDays(3)}))
        Assert.Equal("EndedTrial", sqlOf(New Cloud.Response_Licensing.License With {.SchemeGUID = SchemeGUID, .IsActive = True, .IsTrial = True, .Registered = True, .ValidUntil = Now.AddDays(-1)}))
        Assert.Equal("EndedTrial", sqlOf(New Cloud.Response_Licensing.License With {.SchemeGUID = SchemeGUID, .IsActive = True}))
    End Sub

End Class
