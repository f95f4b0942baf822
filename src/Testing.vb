Imports System.Text

Partial Public Class Cloud

    Public Class Testing

        Public Shared Function CreateUri_License(SchemeGUID As String, BrandID As String, PartnerID As String, MachineID As String, PrevMachinaID As String, LangCode As String, LicenseKey As String, CustomerNumber As String, SDKIsInDemoMode As Boolean, SoftwareVersion As String, BuildNumber As String, LocalPCUsername As String, parentWindowIsSettingEditor As Boolean) As String

            Dim uriParams As New ArrayList
            Dim data As String
            Dim uri As StringBuilder

            With uriParams
                .Add("SessionID=" & Now.Ticks)
                .Add("SchemeGUID=" & SchemeGUID)
                .Add("BrandID=" & BrandID)
                .Add("PartnerID=" & PartnerID)
                .Add("MachineID=" & MachineID)
                .Add("PrevMachineID=" & PrevMachinaID)
                .Add("LangCode=" & LangCode)
                .Add("LicenseKey=" & LicenseKey)
                .Add("CustomerNumber=" & CustomerNumber)
                .Add("PhoneState=")
                .Add("SDKIsInDemoMode=" & IIf(SDKIsInDemoMode, 1, 0))
                .Add("SoftwareVersion=" & SoftwareVersion)
                .Add("BuildNumber=" & BuildNumber)
                .Add("LocalPCUsername=" & LocalPCUsername)
                .Add("parentWindow=" & IIf(parentWindowIsSettingEditor, "TfrmSettingsEditor", "TfrmLicenseSplash"))
            End With

            data = HelpersTerziusPublic.Common.ArrayToString(uriParams, ";")
            data = AESCrypto.Encryption.String2String(data, AES_Encryption_SDK_INTERN_KEY)

            uri = New StringBuilder
            uri.Append("http://localhost/Autoprov2016/Interface/licensing/devMia/license.aspx")
            uri.AppendFormat("?requ={0}", 12051)
            uri.AppendFormat("&data={0}", data)
            Return uri.ToString()

        End Function

        Public Shared Function CreateUri_Polling(schemeGUID As String, MachineID As String, PrevMachinaID As String, LangCode As String, AccountGUID As String, LicenseKey As String, AppVersion As String, EncryptResponse As Boolean, ACSUsername As String, ACSPassword As String, IsDemo As Boolean) As String

            Dim uriParams As New ArrayList
            Dim data As String
            Dim uri As StringBuilder

            With uriParams
                .Add("SchemeGUID=" & schemeGUID)
                .Add("MachineID=" & MachineID)
                .Add("PrevMachineID=" & PrevMachinaID)
                .Add("LangCode=" & LangCode)
                .Add("AccountGUID=" & AccountGUID)
                .Add("LicenseKey=" & LicenseKey)
                .Add("AppVersion=" & AppVersion)
                .Add("EncryptResponse=" & IIf(EncryptResponse, 1, 0))
                .Add("ACSUsername=" & ACSUsername)
                .Add("ACSPassword=" & ACSPassword)
                .Add("IsDemo=" & IIf(IsDemo, 1, 0))
                .Add("_t=" & Format(Now, "yyyy-MM-ddTHH-mm-ss"))
            End With

            data = HelpersTerziusPublic.Common.ArrayToString(uriParams, ";")
            data = AESCrypto.Encryption.String2String(data, AES_Encryption_SDK_INTERN_KEY)

            uri = New StringBuilder
            uri.Append("http://localhost/Autoprov2016/Interface/poll.aspx")
            uri.AppendFormat("?requ={0}", 23777)
            uri.AppendFormat("&schemeguid={0}", schemeGUID)
            uri.AppendFormat("&data={0}", data)
            Return uri.ToString()

        End Function

    End Class

End Class
