Namespace Global.AutoprovLibs.ServerLicense

    ''' <summary>
    ''' The server licence as the web application keeps it in Application("AppVarName_License").
    ''' </summary>
    Public Class Lic

        Public Property customerGUID As String
        ''' <summary>
        ''' When this is Primary and enableFallback is set, SUPERADMIN_RemoveLicense forwards
        ''' removals to the fallback server.
        ''' </summary>
        Public Property serverType As Enums.ServerType
        Public Property serverGUID As String
        ''' <summary>
        ''' Passed along with each streamed sync response and each removal forwarded to the
        ''' fallback. Handler uses "" when no licence is loaded.
        ''' </summary>
        Public Property saltKey As String
        Public Property autoprovURL As String

        Public Property enableFallback As Boolean
        Public Property fallbackServerGUID As String
        Public Property fallbackAutoprovURL As String
        Public Property fallbackDescription As String

        ''' <summary>
        ''' Both start as empty objects, so they are not Nothing unless set to it.
        ''' </summary>
        Public Property PrimaryServers As New List(Of LicPrimaryServer)
        Public Property Licensing As New c_Licensing

        Public Class c_Licensing
            Public Property TrialDays As Integer
            Public Property UseInternRequest As Boolean
        End Class

    End Class

    Public Class LicPrimaryServer
        Public Property ServerGUID As String
        Public Property AutoprovURL As String
        Public Property Description As String
        Public Property Enabled As Boolean
    End Class

    Public Class Enums
        Public Enum ServerType
            ''' <summary>
            ''' 0 is the default, so a new Lic has NotSet and does not count as a primary.
            ''' </summary>
            NotSet = 0
            Primary = 1
            Fallback = 2
        End Enum
    End Class

End Namespace
