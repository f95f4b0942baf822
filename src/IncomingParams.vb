Imports System.Xml.Serialization

Partial Public Class Cloud

    Partial Public Class IncomingParams

        Partial Public Class PhoneConfiguration

            Public Property sessionid As String

            Public Property bid As Integer
            Public Property pid As Integer
            Public Property lic As String
            Public Property prevlicid As String
            Public Property lcid As Integer

            Public Property id As String
            Public Property winuser As String
            Public Property workgroup As String
            Public Property domain As String
            Public Property comname As String
            Public Property pcip As String
            Public Property intusername As String
            Public Property intpassword As String

            Public Property akticketid As String


            Public Property user As String
            Public Property auth As String
            Public Property display As String
            Public Property password As String
            Public Property server_guid As String

        End Class

        Partial Public Class Licensing


            'NOT SENT FROM WEBAPP
            Public Property SessionID As String


            Public Property SchemeGUID As String
            Public Property BrandID As Integer
            Public Property PartnerID As Integer
            Public Property MachineID As String
            Public Property PrevMachineID As String


            Public Property LangCode As String
            Public Property LCID As String

            Public Property CustomerNumber As String
            Public Property LicenseKey As String


            Public Property ParentWindow As String

            'Mandatory
            Public Property PhoneState As Integer

            '2021 SDK bool sent
            Public Property SDKIsInDemoMode As Boolean


            Public Property LocalPCUsername As String

            'Not mandatory
            Public Property LocalIP As String

            <Obsolete>
            Public Property LocalUserIPAddress As String

            Public Property SoftwareVersion As String
            Public Property BuildNumber As String

            Public Property HasThisInstallationBeenActivated As Object


            Public Property LicenseLevelOfProduct As String
            Public Property enumLicenseLevelOfProduct As Cloud.Enums.LicenseLevelOfProduct


        End Class

        Partial Public Class CheckLicense

            Property aid As String 'Action Type (CheckLicense? GetLicenseandAccounts? ActivateLicense? ... )
            Property licid As String 'License Key
            Property lcid As String 'Language Code
            Property tagstr As String 'User Provided Key or Dummy Number (From the previous page) -- DO NOT USE IN AUTH RIGHT NOW, AS ITS EMPTY AT THE TIME OF LICENSING

            Property winuser As String 'Windows User Name
            Property localip As String 'Local Windows IP
            Property vid As String 'VolumeID of the c:\ drive

            Property user As String 'ADO Username
            Property sessionid As String 'Unique GUID that was sent at page load

        End Class

    End Class

End Class
