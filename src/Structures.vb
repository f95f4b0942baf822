''' <summary>
''' Plain data classes for a license row with its phone IDs and params, filled by Queries and
''' carried in sync responses. LicenseCode's strings start as "" and its child lists as empty lists,
''' so the LicenseCode returned when nothing matches has GUID "" and no children.
''' </summary>
Public Class Structures

    Public Class LicenseCode
        Public Property GUID As String = ""
        Public Property LicenseKey As String = ""
        Public Property SchemeGUID As String = ""
        Public Property CustomerNumber As String = ""
        Public Property InvoiceNumber As String = ""
        Public Property BrandID As Integer
        Public Property IsTestKey As Boolean
        Public Property IsActive As Boolean
        Public Property Deleted As Boolean
        Public Property LicenseDate As Date
        Public Property ValidUntil As Date
        Public Property RequestedOn As Date
        Public Property LicenseCounter As Integer
        Public Property LicenseCodePhoneIds As New List(Of LicenseCodePhoneId)
        Public Property LicenseCodeParams As New List(Of LicenseCodeParam)
    End Class

    Public Class LicenseCodeParam
        Public Property GUID As String
        Public Property LicenseGUID As String
        Public Property Name As String
        Public Property Value As String
    End Class

    Public Class LicenseCodePhoneId

        Public Property GUID As String
        Public Property LicenseGUID As String
        Public Property PhoneId As String
        Public Property PhoneStatus As PhoneStatuses

        'The values of Cloud.Response_Licensing.License.Enums.PhoneStatus
        Public Enum PhoneStatuses
            ''' <summary>
            ''' These are the numbers phone_status stores; lookups by machine without a key accept
            ''' only 0.
            ''' </summary>
            Registered = 0
            Unregistered = 1
        End Enum

    End Class

    Public Class LicensingWindowEntry
        Public Property LicensingWindowShown As Boolean
        Public Property RoboTimeStamp As Date
    End Class

End Class
