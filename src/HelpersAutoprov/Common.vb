Imports Mono.Data.Sqlite

Namespace Global.AutoprovConsts

    ''' <summary>
    ''' Member names are the table names: GetTableName turns a member into its name, so renaming a
    ''' member renames the table the SQL uses.
    ''' </summary>
    Public Enum dbTables
        ninja_keys_license_codes
        ninja_keys_license_codes_phoneids
        ninja_keys_license_codes_params
    End Enum

End Namespace

Namespace Global.HelpersAutoprov

    Public Class Enums
        Public Class Sync
            ''' <summary>
            ''' The numbers are given explicitly, so adding or reordering members leaves the
            ''' existing values unchanged.
            ''' </summary>
            Public Enum RequestType
                NotSet = 0
                SendLicensesSyncRequest = 1
                SendOneLicenseSyncRequest = 2
                SendLicenseKeyIsActive = 3
                SendLicenseKeyValidUntil = 4
                SendPhoneIdUpdate = 5
                SendPhoneIdDelete = 6
                SendLicenseRemovalRequest = 7
                SendLicenseResetRequest = 8
            End Enum
        End Class
    End Class

    Public Class PhoneParams
        Public Class AprParam
            Public Property Name As String
            Public Property Value As String
        End Class
    End Class

    ''' <summary>
    ''' The database named by the connection string "Autoprov" of the application's config file.
    ''' SQL takes its values as parameters @p0, @p1, ... in the order given.
    ''' </summary>
    Public Class DB

        ''' <summary>
        ''' Nothing until ConnectionString is first read; after that the value is kept for the life
        ''' of the process.
        ''' </summary>
        Private Shared pConnectionString As String

        'Read once: System.Web's configuration may stand in for the application's config later on
        Private Shared ReadOnly Property ConnectionString As String
            Get
                ' ConnectionStrings gives Nothing for a missing "Autoprov" entry, so reading
                ' .ConnectionString throws here.
                If pConnectionString Is Nothing Then pConnectionString = ConfigurationManager.ConnectionStrings("Autoprov").ConnectionString
                Return pConnectionString
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for a number that has no member.
        ''' </summary>
        Public Shared Function GetTableName(table As AutoprovConsts.dbTables) As String
            Return [Enum].GetName(GetType(AutoprovConsts.dbTables), table)
        End Function

        ''' <summary>
        ''' Each call opens and disposes its own connection. The result is ExecuteNonQuery's count
        ''' of rows changed, which callers compare to 0 or 1.
        ''' </summary>
        Friend Shared Function Execute(sql As String, ParamArray values() As Object) As Integer
            Using cn As New SqliteConnection(ConnectionString)
                cn.Open()
                Return CreateCommand(cn, sql, values).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The reader is loaded completely into the DataTable before the connection closes, so the
        ''' table stays usable after return.
        ''' </summary>
        Friend Shared Function Read(sql As String, ParamArray values() As Object) As DataTable
            Using cn As New SqliteConnection(ConnectionString)
                cn.Open()
                Dim table As New DataTable
                Using reader = CreateCommand(cn, sql, values).ExecuteReader()
                    table.Load(reader)
                End Using
                Return table
            End Using
        End Function

        Private Shared Function CreateCommand(cn As SqliteConnection, sql As String, values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, cn)
            For i = 0 To values.Length - 1
                ' The value at index i binds to @pi, and Nothing binds as SQL NULL. For example,
                ' Execute("... @p0, @p1", "a", Nothing) gives @p0 = 'a' and @p1 = NULL.
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

    End Class

    Public Class Profiles

        ''' <summary>
        ''' Nothing when the scheme has no profile; Scheme.GUID is "" when the scheme is not in the scheme table.
        ''' </summary>
        Public Shared Function GetProfile(schemeGUID As String) As AutoprovLibs.v2.Structures.AutoprovProfile
            ' With no row in profiles there is no profile, even when the scheme table has the
            ' GUID.
            If DB.Read("SELECT scheme_guid FROM profiles WHERE scheme_guid = @p0", schemeGUID).Rows.Count = 0 Then Return Nothing

            Dim profile As New AutoprovLibs.v2.Structures.AutoprovProfile With {.AprParams = GetParams(schemeGUID)}

            Dim schemes = DB.Read("SELECT guid, active, valid_until, trial_days FROM schemes WHERE guid = @p0", schemeGUID)
            ' Without a scheme row the defaults of c_Scheme remain: GUID "" and validUntil
            ' 1899-12-31.
            If schemes.Rows.Count > 0 Then
                With schemes.Rows(0)
                    profile.Scheme.GUID = .Item("guid")
                    profile.Scheme.active = CBool(.Item("active"))
                    If Not IsDBNull(.Item("valid_until")) Then profile.Scheme.validUntil = .Item("valid_until")
                    profile.Scheme.trialDays = .Item("trial_days")
                End With
            End If
            Return profile
        End Function

        ''' <summary>
        ''' The parameter values stored for the scheme's profile.
        ''' </summary>
        Friend Shared Function GetParams(schemeGUID As String) As List(Of PhoneParams.AprParam)
            Dim params As New List(Of PhoneParams.AprParam)
            For Each row As DataRow In DB.Read("SELECT name, value FROM profile_params WHERE scheme_guid = @p0", schemeGUID).Rows
                ' A NULL value becomes "", so callers never see Nothing as a value.
                params.Add(New PhoneParams.AprParam With {.Name = row("name"), .Value = If(IsDBNull(row("value")), "", row("value"))})
            Next
            Return params
        End Function

    End Class

    Public Class Log

        Public Shared Sub [Global](ex As Exception, source As String)
            ' Only the message and source are stored. Any failure of the insert is swallowed, so
            ' logging never throws into the caller.
            Try
                DB.Execute("INSERT INTO logs (source, message, logged_on) VALUES (@p0, @p1, @p2)", source, ex.Message, Now)
            Catch
            End Try
        End Sub

    End Class

End Namespace
