Imports System.Text

Partial Public Class Cloud

    Public Class Testing

        ''' <summary>
        ''' Builds a licensing URL in the shape DoTask expects. The fields are URL-encoded, joined
        ''' with ";", encrypted with the SDK key and Base64-encoded into data, while requ carries
        ''' FormLicensing as a number. DoTask reverses this: it turns spaces back into '+',
        ''' decrypts, and splits on ";".
        ''' </summary>
        Public Shared Function CreateUri_License(SchemeGUID As String, BrandID As String, PartnerID As String, MachineID As String, PrevMachineID As String, LangCode As String, LicenseKey As String, CustomerNumber As String, SDKIsInDemoMode As Boolean, SoftwareVersion As String, BuildNumber As String, LocalPCUsername As String, parentWindowIsSettingEditor As Boolean) As String

            Dim uriParams As New ArrayList
            Dim data As String
            Dim uri As StringBuilder

            With uriParams
                ' The tick count makes every generated SessionID different.
                .Add("SessionID=" & Now.Ticks)
                .Add("SchemeGUID=" & System.Web.HttpUtility.UrlEncode(SchemeGUID))
                .Add("BrandID=" & System.Web.HttpUtility.UrlEncode(BrandID))
                .Add("PartnerID=" & System.Web.HttpUtility.UrlEncode(PartnerID))
                .Add("MachineID=" & System.Web.HttpUtility.UrlEncode(MachineID))
                .Add("PrevMachineID=" & System.Web.HttpUtility.UrlEncode(PrevMachineID))
                .Add("LangCode=" & System.Web.HttpUtility.UrlEncode(LangCode))
                .Add("LicenseKey=" & System.Web.HttpUtility.UrlEncode(LicenseKey))
                .Add("CustomerNumber=" & System.Web.HttpUtility.UrlEncode(CustomerNumber))
                ' PhoneState is always sent empty.
                .Add("PhoneState=")
                ' IIf gives 1 or 0 for the Boolean.
                .Add("SDKIsInDemoMode=" & IIf(SDKIsInDemoMode, 1, 0))
                .Add("SoftwareVersion=" & System.Web.HttpUtility.UrlEncode(SoftwareVersion))
                .Add("BuildNumber=" & System.Web.HttpUtility.UrlEncode(BuildNumber))
                .Add("LocalPCUsername=" & System.Web.HttpUtility.UrlEncode(LocalPCUsername))
                .Add("parentWindow=" & IIf(parentWindowIsSettingEditor, "TfrmSettingsEditor", "TfrmLicenseSplash"))
            End With

            ' The ";" separator must match the one DoTask passes to QueryStringToObject when it
            ' reads the decrypted data.
            data = HelpersTerziusPublic.Common.ArrayToString(uriParams, ";")
            ' Same key DoTask uses for every request type except CheckLicense_MIAPhone, which is
            ' decrypted with the profile's ParamSalt.
            data = AESCrypto.Encryption.String2String(data, AES_Encryption_SDK_INTERN_KEY)

            uri = New StringBuilder
            uri.Append("http://localhost/Autoprov2016/Interface/licensing/devMia/license.aspx")
            ' The "D" format writes the enum's numeric value rather than its name.
            uri.AppendFormat("?requ={0:D}", Enums.RequestType.FormLicensing)
            ' data is appended without URL encoding, so a '+' in the Base64 arrives as a space;
            ' DoTask's Replace undoes this.
            uri.AppendFormat("&data={0}", data)
            Return uri.ToString()

        End Function

        ''' <summary>
        ''' Builds a polling URL the same way: the fields are joined with ";", then encrypted with
        ''' the SDK key and Base64-encoded. Here schemeguid is also added in plain text next to the
        ''' encrypted data.
        ''' </summary>
        Public Shared Function CreateUri_Polling(schemeGUID As String, MachineID As String, PrevMachineID As String, LangCode As String, AccountGUID As String, LicenseKey As String, AppVersion As String, EncryptResponse As Boolean, ACSUsername As String, ACSPassword As String, IsDemo As Boolean) As String

            Dim uriParams As New ArrayList
            Dim data As String
            Dim uri As StringBuilder

            With uriParams
                .Add("SchemeGUID=" & System.Web.HttpUtility.UrlEncode(schemeGUID))
                .Add("MachineID=" & System.Web.HttpUtility.UrlEncode(MachineID))
                .Add("PrevMachineID=" & System.Web.HttpUtility.UrlEncode(PrevMachineID))
                .Add("LangCode=" & System.Web.HttpUtility.UrlEncode(LangCode))
                .Add("AccountGUID=" & System.Web.HttpUtility.UrlEncode(AccountGUID))
                .Add("LicenseKey=" & System.Web.HttpUtility.UrlEncode(LicenseKey))
                .Add("AppVersion=" & System.Web.HttpUtility.UrlEncode(AppVersion))
                .Add("EncryptResponse=" & IIf(EncryptResponse, 1, 0))
                .Add("ACSUsername=" & System.Web.HttpUtility.UrlEncode(ACSUsername))
                .Add("ACSPassword=" & System.Web.HttpUtility.UrlEncode(ACSPassword))
                .Add("IsDemo=" & IIf(IsDemo, 1, 0))
                ' The timestamp uses '-' instead of ':' in the time part, so it contains no
                ' characters that need escaping.
                .Add("_t=" & Format(Now, "yyyy-MM-ddTHH-mm-ss"))
            End With

            data = HelpersTerziusPublic.Common.ArrayToString(uriParams, ";")
            data = AESCrypto.Encryption.String2String(data, AES_Encryption_SDK_INTERN_KEY)

            uri = New StringBuilder
            uri.Append("http://localhost/Autoprov2016/Interface/poll.aspx")
            uri.AppendFormat("?requ={0:D}", Enums.RequestType.Polling)
            uri.AppendFormat("&schemeguid={0}", schemeGUID)
            uri.AppendFormat("&data={0}", data)
            Return uri.ToString()

        End Function

    End Class

End Class
