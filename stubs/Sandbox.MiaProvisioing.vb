' Stand-in for the web application's response structures (Sandbox.MiaProvisioing). Only the members that
' Cloud.Tools.BuildXML sets, laid out as XML elements "license", "param" with attributes "name" and "value".

Namespace Sandbox.MiaProvisioing

    Public Class HandlerRequest

        Public Class c_License
            Public Property SDKLicensedFunctionality As String
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
            Public Property IsCurrentlyInTrialMode As String
            Public Property IsLicenseKeyActive As String
            Public Property CachedValueAvailableNumOfLicenses As String
            Public Property CachedValueTotalNumOfLicensesAllowed As String
            Public Property HasThisInstallationBeenActivated As String
            Public Property InvoiceNumber As String
            Public Property LicenseDate As String
            Public Property ValidUntil As String
            Public Property Registered As String
            Public Property NumberOfLicenses As String
            Public Property RegisteredPhones As String
            Public Property LocalIP As String
            Public Property ActionLicenseCheckSuccess As String
            Public Property ActionRegistrationSuccess As String
            Public Property ActionUnregistrationSuccess As String
            Public Property ShowLicensingWindow As String
            Public Property LicenseLevelOfProduct As String
        End Class

        Public Class c_SipAccount
            Public Property UniqueIDOfAccount As String
        End Class

    End Class

    Public Class Structures

        Public Class ResponseXML

            Public Class Param
                <XmlAttribute("name")>
                Public Property Name As String
                <XmlAttribute("value")>
                Public Property Value As String
            End Class

            Public Class RootProvisioning

                <XmlElement("provisioning")>
                Public Property Provisioning As c_Provisioning

                Public Class c_Provisioning

                    <XmlArray("exceptions"), XmlArrayItem("exception")>
                    Public Property Exceptions As List(Of c_Exception)
                    <XmlArray("sipaccounts"), XmlArrayItem("sipaccount")>
                    Public Property SipSccounts As List(Of c_SipAccount)
                    <XmlElement("encryptedprovisioningdata")>
                    Public Property EncryptedProvisioningData As String

                    Public Class c_Exception
                        <XmlAttribute("code")>
                        Public Property Code As Integer
                        <XmlAttribute("message")>
                        Public Property Message As String
                        <XmlElement("innerexception")>
                        Public Property InnerException As c_Exception
                    End Class

                    Public Class c_SipAccount
                        <XmlAttribute("table")>
                        Public Property Table As String
                        <XmlAttribute("prefix")>
                        Public Property prefix As String
                        <XmlAttribute("uniqueid")>
                        Public Property UniqueIDOfAccount As String
                        <XmlElement("param")>
                        Public Property Params As List(Of Param)
                    End Class

                End Class

            End Class

            Public Class EncryptedProvisioningData

                <XmlElement("license")>
                Public Property License As c_License
                <XmlElement("polling")>
                Public Property Polling As c_Polling
                <XmlElement("autoconfig")>
                Public Property Autoconfig As c_Autoconfig

                Public Class c_License
                    <XmlElement("param")>
                    Public Property Params As List(Of Param)
                End Class

                Public Class c_Polling
                    <XmlElement("param")>
                    Public Property Params As List(Of Param)
                End Class

                Public Class c_Autoconfig
                    <XmlElement("param")>
                    Public Property Params As List(Of Param)
                End Class

            End Class

        End Class

    End Class

End Namespace
