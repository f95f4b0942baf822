Imports System.Xml.Serialization
Partial Public Class Cloud

    Partial Public Class Enums

        Public Enum RequestType
            <XmlEnum("0")>
            NotSet = 0

            <XmlEnum("6021")>
            PhoneStartup = 6021

            <XmlEnum("6031")>
            RegisterPhone = 6031

            <XmlEnum("6041")>
            UnregisterPhone = 6041

            <XmlEnum("6061")>
            CheckLicense = 6061

            <XmlEnum("6088")>
            CheckLicense_MIAPhone = 6088

            <XmlEnum("11421")>
            ExternalProvisioning = 11421

            ''' <summary>
            ''' Licensing request type for apps outside MIA VB and MIA asp.net
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("12051")>
            FormLicensing = 12051

            ''' <summary>
            ''' Licensing request type for apps outside MIA VB and MIA asp.net
            ''' With Asp.Net there are 2 profiles_level_active_for asp.net part
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("12058")>
            FormLicensing_EldatroSoftphonePlus = 12058

            ''' <summary>
            ''' Autoconfig request, invoked by external devices based on their uniq mac address
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("21666")>
            AutoConfiguration = 21666

            ''' <summary>
            ''' Polling character is defined inside the license package per license and reloaded on every license check
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("23777")>
            Polling = 23777

            ''' <summary>
            ''' PCStartup request made after downloading the MIA package if new updates are available.
            ''' </summary>
            ''' <remarks></remarks>
            <XmlEnum("25888")>
            Update = 25888


        End Enum


        Public Enum XmlOutputFormat
            Bytes
            Base64
            XMLDocument
            XMLString
            EncryptedString
        End Enum

        Public Enum LicenseLevelOfProduct
            NotSet = 0

            'Values set for different types of Licenses in SDK / Each Divisor should have a "different" number
            cisco_demo = 1001
            cisco_basic = 1003
            cisco_trial = 1005
            cisco_full = 1009

            xxx_demo = 3001
            xxx_basic = 3003
            xxx_trial = 3005
            xxx_full = 3009

        End Enum

    End Class

End Class
