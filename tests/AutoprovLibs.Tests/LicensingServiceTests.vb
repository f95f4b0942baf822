Public Class LicensingServiceTests
    Inherits TestServer

    Private Const Fields As String = "SchemeGUID=" & SchemeGUID & ";BrandID=1;PartnerID=7;MachineID=m1;CustomerNumber=4711;LicenseKey="

    <Fact>
    Public Sub UnknownOrMissingRequestTypeAnswers1001()
        Assert.Contains(1001, ExceptionCodes(Licensing(5, Fields)))
    End Sub

    <Fact>
    Public Sub CheckLicenseOfARegisteredKey()
        AddScheme(SchemeGUID)
        AddLicense("lic1", "A1B2C3")
        AddPhone("lic1", "m1")

        Dim answer = Licensing(6061, Fields & "A1B2C3")
        Assert.Empty(ExceptionCodes(answer))
        Dim params = LicenseParams(answer)
        Assert.Equal("A1B2C3", params("LicenseKey"))
        Assert.Equal("1", params("Registered"))
        Assert.Equal("1", params("ActionLicenseCheckSuccess"))
        Assert.Equal("xxx_full", params("LicenseLevelOfProduct"))
        Assert.Equal(1033L, Scalar("SELECT lcid FROM poll_requests WHERE machine_id = 'm1'"))
    End Sub

End Class
