''' <summary>
''' Checks the request URIs that Cloud.Testing builds. DataOf takes each URI apart the way the
''' server does: it reads the query, decrypts the data field with the SDK key and parses the clear
''' text as ';'-separated licensing fields. The asserts then compare those fields with the arguments
''' given.
''' </summary>
Public Class TestingUriTests

    Private Shared Function DataOf(uri As String) As Cloud.IncomingParams.Licensing
        Dim request = HelpersTerziusPublic.Data.QueryStringToObject(Of Cloud.Request)(New Uri(uri).Query, "&")
        ' Spaces are turned back into '+' before decrypting, since the encrypted text's '+' may
        ' arrive as a space after query parsing.
        Dim data = Cloud.AESCrypto.Decryption.String2String(request.Data.Replace(" ", "+"), Cloud.AES_Encryption_SDK_INTERN_KEY)
        Return HelpersTerziusPublic.Data.QueryStringToObject(Of Cloud.IncomingParams.Licensing)(data, ";")
    End Function

    <Fact>
    Public Sub LicenseUriCarriesTheGivenFields()
        Dim uri = Cloud.Testing.CreateUri_License("scheme1", "105", "7", "machine1", "machine0", "1031", "ABC123", "4711", True, "1.2", "345", "user", True)
        ' The license URI always uses requ 12051 and carries everything else only in the encrypted
        ' data.
        Assert.StartsWith("http://localhost/Autoprov2016/Interface/licensing/devMia/license.aspx?requ=12051&data=", uri)

        Dim data = DataOf(uri)
        Assert.Equal("scheme1", data.SchemeGUID)
        ' The brand and partner arguments are passed as strings and read back as integers.
        Assert.Equal(105, data.BrandID)
        Assert.Equal(7, data.PartnerID)
        Assert.Equal("machine1", data.MachineID)
        Assert.Equal("machine0", data.PrevMachineID)
        Assert.Equal("1031", data.LangCode)
        Assert.Equal("ABC123", data.LicenseKey)
        Assert.Equal("4711", data.CustomerNumber)
        Assert.True(data.SDKIsInDemoMode)
        ' Not passed by the caller; CreateUri_License sets this value itself.
        Assert.Equal("TfrmSettingsEditor", data.ParentWindow)
    End Sub

    <Fact>
    Public Sub PollingUriCarriesTheGivenFields()
        Dim uri = Cloud.Testing.CreateUri_Polling("scheme1", "machine1", "machine0", "1031", "account1", "ABC123", "1.2", True, "acs", "secret", False)
        ' The polling URI names the scheme in clear in the query as well as inside data, and uses
        ' requ 23777.
        Assert.Contains("poll.aspx?requ=23777&schemeguid=scheme1&data=", uri)

        Dim data = DataOf(uri)
        Assert.Equal("scheme1", data.SchemeGUID)
        Assert.Equal("machine1", data.MachineID)
        Assert.Equal("machine0", data.PrevMachineID)
        Assert.Equal("ABC123", data.LicenseKey)
    End Sub

End Class
