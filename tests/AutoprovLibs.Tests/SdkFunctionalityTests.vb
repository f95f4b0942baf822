''' <summary>
''' Checks the hex bit mask that GetSDKFunctionality builds from the test scheme's profile params
''' and their bit_pattern definitions. Param stores each param for that scheme.
''' </summary>
Public Class SdkFunctionalityTests
    Inherits TestServer

    Private Shared Sub Param(name As String, value As String)
        Exec("INSERT INTO profile_params (scheme_guid, name, value) VALUES (@p0, @p1, @p2)", SchemeGUID, name, value)
    End Sub

    <Fact>
    Public Sub BitsOfTheEnabledParamsWithLinesAndProxies()
        Exec("INSERT INTO param_definitions (group_id, param_name, bit_pattern) VALUES ('SDKSettings', '\CompilerValue\MiaSDK\LIC_CCAGENT', '0x0001'), ('SDKSettings', '\CompilerValue\MiaSDK\LIC_VIDEO', '0x0010'), ('SDKSettings', '\CompilerValue\MiaSDK\LIC_DEMO_MODE', '0x1000'), ('SDKSettingsBASIC', '\CompilerValue\MiaSDKBASIC\LIC_CHAT', '0x0400')")
        Param("\CompilerValue\MiaSDK\LIC_CCAGENT", "True")
        Param("\CompilerValue\MiaSDK\LIC_VIDEO", "False")
        Param("\CompilerValue\MiaSDK\LIC_DEMO_MODE", "1")
        Param("\CompilerValue\MiaSDKBASIC\LIC_CHAT", "1")
        Param("\CompilerValue\MiaSDK\MaxLines", "2")
        Param("\CompilerValue\MiaSDK\MaxProxies", "3")

        ' Without the enabled param the mask is zero, whatever else is set.
        Assert.Equal("0x0000000000000000", Cloud.Tools.GetSDKFunctionality(SchemeGUID, False, False))
        Param("\CompilerValue\MiaSDK\enabled", "1")
        ' 0x0303 is LIC_CCAGENT's 0x0001 plus 0x0302, which no definition holds and which every
        ' enabled answer shares. LIC_VIDEO set to False adds nothing.
        Assert.Equal("0x0000000000000303", Cloud.Tools.GetSDKFunctionality(SchemeGUID, False, False))
        ' The second flag adds LIC_DEMO_MODE's 0x1000.
        Assert.Equal("0x0000000000001303", Cloud.Tools.GetSDKFunctionality(SchemeGUID, True, False))
        ' The third flag uses the BASIC group instead: 0x0302 plus LIC_CHAT's 0x0400, without
        ' 0x0001.
        Assert.Equal("0x0000000000000702", Cloud.Tools.GetSDKFunctionality(SchemeGUID, False, True))
    End Sub

End Class
