Imports System.Security.Cryptography
Imports AutoprovLibs

Partial Public Class Cloud

    ''' <summary>
    ''' Seeds ExpiryDays in InitResponseLicense until SetExpiryDays replaces it with zero or the
    ''' real remaining time.
    ''' </summary>
    Const pDefaultTrialDays As Integer = 7

    '08.07.2022 NEW AES_Encryption_DATABASE_INTERNAL_KEY
    Public Shared AES_Encryption_SDK_INTERN_KEY = "<AES_SDK_INTERN_KEY>"
    Public Shared AES_Encryption_DATABASE_INTERNAL_KEY = "<AES_DATABASE_INTERNAL_KEY>"


End Class
