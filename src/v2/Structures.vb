Namespace Global.AutoprovLibs.v2

    Public Class Structures

        Public Class AutoprovProfile

            ''' <summary>
            ''' Starts as a c_Scheme with GUID "", which GetProfile keeps when the scheme table has
            ''' no row.
            ''' </summary>
            Public Property Scheme As New c_Scheme
            Public Property AprParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)

            Public Class c_Scheme
                Public Property GUID As String = ""
                Public Property active As Boolean
                ''' <summary>
                ''' 1899-12-31 is what stays here when valid_until is NULL, the same value
                ''' Queries.DateOf gives for NULL dates.
                ''' </summary>
                Public Property validUntil As Date = New Date(1899, 12, 31)
                Public Property trialDays As Integer
            End Class

        End Class

        Public Class Config

            Public Property ServerSyncs As New List(Of ServerSync)

            Public Class ServerSync
                Public Property Type As Enums.ServerSyncType
                Public Property XmlResultsFolder As String
                ''' <summary>
                ''' Starts at 1899-12-31 when no saved config supplies a value, as in the default
                ''' config from GetConfig.
                ''' </summary>
                Public Property TimeStamp As Date = New Date(1899, 12, 31)
                Public Property BgTaskTimerInMinutes As Integer
            End Class

        End Class

        Public Class Sync

            ''' <summary>
            ''' The members have no explicit numbers, so each takes its position counting from 0.
            ''' Inserting a member shifts the numbers of those after it.
            ''' </summary>
            Public Enum ErrorType
                Exception
                Sync_response_is_null
                No_data_received
                Could_not_find_server_sync_type_phone_licences
                Could_not_update_sync_time_stamp
                Server_license_could_not_be_loaded
                Empty_input_stream_incomming
                Empty_data_buffer_in_incoming_stream
                Target_server_does_not_match
                Request_server_does_not_match
                Wrong_request_type
                Could_not_convert_incoming_data_to_SyncRequest_object
                License_removal_request_not_allowd_on_primary_server
                Request_type_not_allowed_for_this_scheme
            End Enum

            Public Class [Error]
                Public Property Type As ErrorType
                Public Property Message As String

                Public Sub New()
                End Sub

                Public Sub New(type As ErrorType, message As String)
                    Me.Type = type
                    Me.Message = message
                End Sub
            End Class

            Public Class SyncRequest

                Public Property RequestType As HelpersAutoprov.Enums.Sync.RequestType
                Public Property TimeStamp As Date
                Public Property LicenseKey As String
                Public Property LicenseGUID As String
                Public Property SchemeGUID As String
                Public Property RequestServer As String
                Public Property TargetServer As String
                Public Property PushObject As clsPushObject

                ''' <summary>
                ''' One change pushed to the partner: the license by its key, the phone ID by its GUID.
                ''' </summary>
                Public Class clsPushObject
                    ''' <summary>
                    ''' LicenseKey picks the license for the IsActive and ValidUntil updates, and
                    ''' for adding a phone ID that is missing.
                    ''' </summary>
                    Public Property LicenseKey As String
                    Public Property IsActive As Boolean
                    Public Property ValidUntil As Date
                    ''' <summary>
                    ''' Found by GUID alone in UpdatePhoneID and RemovePhoneID.
                    ''' </summary>
                    Public Property PhoneIdGUID As String
                    Public Property PhoneId As String
                    ''' <summary>
                    ''' Holds the integer values of LicenseCodePhoneId.PhoneStatuses: 0 is
                    ''' Registered and 1 is Unregistered.
                    ''' </summary>
                    Public Property PhoneStatus As Integer
                End Class

            End Class

            Public Class SyncResponse
                Public Property ResponseServer As String
                ''' <summary>
                ''' All lists start empty, so a response to a flag update carries empty lists rather
                ''' than Nothing.
                ''' </summary>
                Public Property Errors As New List(Of [Error])
                Public Property LicenseCodes As New List(Of v2017.Structures.LicenseCode)
                Public Property LicenseCodesParams As New List(Of v2017.Structures.LicenseCodeParam)
                Public Property LicenseCodesPhoneIDs As New List(Of v2017.Structures.LicenseCodePhoneId)
                ''' <summary>
                ''' GUIDs of phone IDs deleted on the sender, taken from phoneids_deleted.
                ''' </summary>
                Public Property PhoneIdsDeletes As New List(Of String)
                Public Property LicenseUpdated As Boolean
                Public Property LicenseCodePhoneIdUpdated As Boolean
                Public Property LicenseCodePhoneIdDeleted As Boolean
            End Class

            Public Class SyncResult

                Public Property Errors As New List(Of [Error])
                Public Property CountLicenseCodes As Integer
                Public Property CountLicenseCodesParams As Integer
                Public Property CountLicenseCodesPhoneIDs As Integer
                Public Property CountLicenseCodesLogs As Integer
                Public Property CountLicenseCodesPhoneIDsDeletes As Integer
                Public Property CountUpdateErrors As Integer
                Public Property RequesterServer As Server
                Public Property TargetServer As Server
                Public Property TimeStampUpdatedTo As Date
                Public Property LicenseUpdated As Boolean
                Public Property LicenseCodePhoneIdUpdated As Boolean
                Public Property LicenseCodePhoneIdDeleted As Boolean
                Public Property MasterSyncResponse As SyncResponse

                Public Class Server
                    Public Property GUID As String
                    Public Property URI As String
                    Public Property Description As String
                End Class

            End Class

        End Class

    End Class

    Public Class Enums
        Public Enum ServerSyncType
            Phone_licences
        End Enum
    End Class

    ''' <summary>
    ''' The server's config file, its path the application setting "ConfigFile".
    ''' </summary>
    Public Class Config

        ''' <summary>
        ''' Read once, when the class is first used; Nothing when the setting is missing.
        ''' </summary>
        Private Shared ReadOnly Property path As String = ConfigurationManager.AppSettings("ConfigFile")

        Public Shared Function GetConfig(reload As Boolean, debugLevel As Integer) As Structures.Config
            ' Without the setting or the file, a default config with one Phone_licences sync is
            ' returned, and nothing is written to disk.
            If Not String.IsNullOrEmpty(path) AndAlso IO.File.Exists(path) Then
                Using stream = IO.File.OpenRead(path)
                    ' The file is read again on each call. A file that does not deserialize as a
                    ' Config makes Deserialize throw, and that is not caught here.
                    Return New XmlSerializer(GetType(Structures.Config)).Deserialize(stream)
                End Using
            End If
            Dim config As New Structures.Config
            config.ServerSyncs.Add(New Structures.Config.ServerSync With {.Type = Enums.ServerSyncType.Phone_licences})
            Return config
        End Function

        Public Shared Function SaveConfig(config As Structures.Config) As Boolean
            Try
                ' File.Create overwrites an existing file. Any failure, including a missing path
                ' setting, returns False instead of throwing.
                Using stream = IO.File.Create(path)
                    Dim serializer As New XmlSerializer(GetType(Structures.Config))
                    serializer.Serialize(stream, config)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' A scheme's parameter values, with the parameter definitions whose bit patterns make the SDK functionality.
    ''' </summary>
    Public Class libParams

        ''' <summary>
        ''' Names are compared ignoring case, so "Foo" and "foo" share one entry and the value read
        ''' last wins.
        ''' </summary>
        Public Property Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property BaseParams As New Structures.BaseParams

        Public Shared Function GetParams(schemeGUID As String, accountGUID As String) As libParams
            Dim result As New libParams
            ' Values come from profile_params, where NULL values have already become "".
            For Each param In HelpersAutoprov.Profiles.GetParams(schemeGUID)
                result.Values(param.Name) = param.Value
            Next
            ' All definitions are read for every scheme. Groups are created in the order their IDs
            ' first appear, and each definition joins its group in reading order.
            For Each row As DataRow In HelpersAutoprov.DB.Read("SELECT group_id, param_name, bit_pattern FROM param_definitions").Rows
                Dim groupId As String = row("group_id")
                Dim group = result.BaseParams.Params.Groups.Find(Function(x) x.GroupId = groupId)
                If group Is Nothing Then
                    group = New Structures.Group With {.GroupId = groupId}
                    result.BaseParams.Params.Groups.Add(group)
                End If
                ' NULL bit patterns become "".
                group.Params.Add(New Structures.Param With {.ParamName = row("param_name"), .BitPattern = If(IsDBNull(row("bit_pattern")), "", row("bit_pattern"))})
            Next
            Return result
        End Function

        Public Function GetParamValue(name As String) As String
            Dim value As String = ""
            ' TryGetValue sets value to Nothing when the name is missing. That overwrites the ""
            ' start value, so a missing name returns Nothing.
            Values.TryGetValue(name, value)
            Return value
        End Function

        Public Function ParamValueIsTrue(name As String) As Boolean
            Dim value As String = GetParamValue(name)
            ' True only for "1" or "true" in any letter case; "yes", " 1" or a missing name give
            ' False.
            Return value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Class Structures

            Public Class BaseParams
                Public Property Params As New ParamGroups
            End Class

            Public Class ParamGroups
                Public Property Groups As New List(Of Group)
            End Class

            Public Class Group
                Public Property GroupId As String
                Public Property Params As New List(Of Param)
            End Class

            Public Class Param
                Public Property ParamName As String
                Public Property BitPattern As String
            End Class

        End Class

    End Class

    Public Class Queries
        Public Class Polling

            Public Shared Sub AddPollRequest(machineID As String, lcid As Integer, schemeGUID As String, accountGUID As String, isDemo As Boolean, licenseLevelOfProduct As v2017.Cloud.Enums.LicenseLevelOfProduct)
                ' The enum is stored as its integer, and requested_on as the server's local time.
                HelpersAutoprov.DB.Execute("INSERT INTO poll_requests (machine_id, lcid, scheme_guid, account_guid, is_demo, license_level, requested_on) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                           machineID, lcid, schemeGUID, accountGUID, isDemo, CInt(licenseLevelOfProduct), Now)
            End Sub

        End Class
    End Class

End Namespace
