Imports System.Xml.Serialization

Partial Public Class Cloud

    Partial Public Class Response_Licensing

        'Append from RequestData will be useful for outputting
        Public Property RequestType As Cloud.Enums.RequestType
        Public Property RequestTypeString As String
        ''' <summary>
        ''' The decrypted request, already normalized by Tools.ParseRequestData.
        ''' </summary>
        Public Property RequestData As IncomingParams.Licensing


        Public Property Exceptions As List(Of Exception)
        Public Property LicenseData As License

        Partial Public Class License

            Public Property SchemeGUID As String
            Public Property MachineID As String
            Public Property BrandID As Integer

            Public Property IsActive As Boolean
            Public Property IsTrial As Boolean

            Public Property LicenseKey As String
            Public Property CustomerNumber As String
            Public Property InvoiceNumber As String

            ''' <summary>
            ''' A date of 1899-12-31 is the "no date" marker: the checks in Services and Tools treat
            ''' a date as set only when its Year is greater than 1899.
            ''' </summary>
            Public Property LicenseDate As Date = New Date(1899, 12, 31)
            Public Property ValidUntil As Date = New Date(1899, 12, 31)

            Public Property NumberOfLicenses As Integer
            Public Property TrialRequestedOn As Date = New Date(1899, 12, 31)

            ''' <summary>
            ''' Filled by Tools.SetExpiryDays only for trial licenses with a set ValidUntil. It is
            ''' zero otherwise, except that ExpiryDays keeps pDefaultTrialDays from
            ''' InitResponseLicense when SetExpiryDays is never called.
            ''' </summary>
            Public Property ExpiryDays As Integer
            Public Property ExpiryHours As Integer
            Public Property ExpiryMinutes As Integer

            ''' <summary>
            ''' True only when the requesting MachineID has an entry with Registered status.
            ''' </summary>
            Public Property Registered As Boolean

            Public Property ActionRegistrationSuccess As Boolean
            Public Property ActionUnregistrationSuccess As Boolean
            Public Property ActionLicenseCheckSuccess As Boolean

            ''' <summary>
            ''' Count of all entries with Registered status. It is reduced by one when an expired
            ''' license's own registration is reported as dropped.
            ''' </summary>
            Public Property RegisteredPhones As Integer

            Partial Public Class Enums

                Public Enum PhoneStatus
                    Registered = 0
                    Unregistered = 1
                End Enum

            End Class

            Public Property Params As New List(Of Param)

            Public Class Param
                Public Property Name As String
                Public Property Value As String
                ''' <summary>
                ''' Holds the value of the matching "\skiplist" entry for profile params, or
                ''' "ALWAYS" for params coming from the license code, as set in
                ''' Services.SetPhoneLicense.
                ''' </summary>
                Public Property Skip As String
            End Class


            Public Enum ActionType
                ActionRegistration = 0
                ActionUnregistration = 1
                ActionLicenseCheck = 2
            End Enum


            ''' <summary>
            ''' A "0x" prefix plus 16 lowercase hex digits, as built by Tools.GetSDKFunctionality.
            ''' </summary>
            Public Property SDKLicensedFunctionality As String

            Public Property Deleted As Boolean

        End Class

    End Class

End Class
