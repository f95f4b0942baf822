' Keeps phone-licence data in step between a primary autoprov server and its fallback, over binary
' POSTs to the partner's services.aspx endpoints. Each Send method builds a Sync.SyncRequest
' naming requester and target by GUID, serializes it with the licence salt key, posts it and turns
' the partner's Sync.SyncResponse into a Sync.SyncResult. The Receive methods on the other side
' check the licence, body, target GUID, requester GUID and request type, then run the matching
' query. Both sides must hold the same salt key, since each deserializes with its own licence's
' key. Errors are gathered in lists and returned rather than thrown, and receive-side exceptions
' go to a timestamped log file.
Imports AutoprovLibs.v2017
Imports System.IO
Imports AutoprovLibs
Imports AutoprovLibs.ServerLicense
Imports AutoprovLibs.v2.Structures
Imports HelpersTerziusPublic

Namespace Global.HelpersAutoprov
''' <summary>
''' Container for the sync helpers. Log is used by the PhoneLicensing receive paths and by the
''' license removal and reset senders.
''' </summary>
Public Class dbSync
    Friend Class Log
        ''' <summary>
        ''' Writes the message of the exception and of each inner exception, outermost first and one
        ''' per line, into a new file named from the local time to the second. With a null config it
        ''' writes to the fixed default folder. Otherwise it writes to the XmlResultsFolder of the
        ''' Phone_licences server sync entry. The folder is created first when missing. Any write
        ''' error is collected in err and not looked at here.
        ''' </summary>
        Friend Shared Sub WriteSyncErrorLog(config As v2.Structures.Config, ex As Exception)

            Dim logDir As String = "C:\NinjaAutoprovAppData\logs\sync_phone_licenses"
            If Not config Is Nothing Then
                logDir = config.ServerSyncs.Find(Function(x) x.Type = v2.Enums.ServerSyncType.Phone_licences).XmlResultsFolder
            End If
            Dim myLog As String = Path.Combine(logDir, String.Format("sync_error_{0:yyyyMMdd_HHmmss}.log", Now))
            Dim sb As New System.Text.StringBuilder

            ' Walking InnerException down to Nothing keeps the root cause, which the outer message
            ' alone often hides.
            While Not ex Is Nothing
                sb.AppendLine(ex.Message)
                ex = ex.InnerException
            End While

            Dim di As New IO.DirectoryInfo(logDir)
            If Not di.Exists Then
                di.Create()
            End If

            Dim err As Exception = Nothing
            InOut.WriteTextData(myLog, sb.ToString, err)
        End Sub
    End Class
    Public Class PhoneLicensing
        ''' <summary>
        ''' Decides whether this server has a partner to sync with. A Fallback server always does. A
        ''' Primary server does only when enableFallback is set. Any other server type gets False.
        ''' </summary>
        Public Shared Function HaveSyncServer(xLicense As AutoprovLibs.ServerLicense.Lic) As Boolean
            If xLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Fallback Then
                Return True
            ElseIf xLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary Then
                If xLicense.enableFallback Then
                    Return True
                End If
            End If
            Return False
        End Function

#Region "sending sync requests"
        ''' <summary>
        ''' Pulls licence data from the partner or partners and saves it locally through
        ''' SendSyncRequest, returning one SyncResult per request sent. The list is empty when
        ''' HaveSyncServer is False. A Primary sends one request to its fallback. A Fallback sends
        ''' one request to each enabled entry in PrimaryServers, so it sends none when no primary is
        ''' enabled.
        ''' </summary>
        Public Shared Function SyncLicenses(pServerLicense As AutoprovLibs.ServerLicense.Lic, config As v2.Structures.Config, requestTimeout As Integer, requestType As Enums.Sync.RequestType, licenseKey As String) As List(Of Sync.SyncResult)
            Dim results As New List(Of Sync.SyncResult)

            If dbSync.PhoneLicensing.HaveSyncServer(pServerLicense) = False Then
                Return results
            End If

            ' Default start of the change window: a fixed, very early date, so the partner is
            ' asked for everything. Only a full sync with a Phone_licences entry in config narrows
            ' it.
            Dim fromDate As Date = New Date(1899, 12, 31)
            If requestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                Dim syncServer As v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = v2.Enums.ServerSyncType.Phone_licences)
                If Not syncServer Is Nothing Then
                    ' The window reaches back one background-timer period before the last stored
                    ' sync time, so it overlaps the previous run. Example: a stored TimeStamp of
                    ' 10:00 with BgTaskTimerInMinutes of 15 gives fromDate 09:45.
                    fromDate = syncServer.TimeStamp.AddMinutes(-syncServer.BgTaskTimerInMinutes)
                End If
            ElseIf requestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                'do not add from date
            End If

            Dim syncResult As v2.Structures.Sync.SyncResult
            If pServerLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary Then
                syncResult = dbSync.PhoneLicensing.SendSyncRequest(config, requestTimeout, pServerLicense.Licensing.UseInternRequest, pServerLicense.serverGUID, pServerLicense.fallbackServerGUID, requestType, fromDate, licenseKey, pServerLicense.saltKey, pServerLicense.fallbackAutoprovURL)
                ' RequesterServer and TargetServer are filled after the call returns, so even a
                ' result that carries only errors shows which pair of servers it belongs to.
                syncResult.RequesterServer = New v2.Structures.Sync.SyncResult.Server With {.GUID = pServerLicense.serverGUID, .URI = pServerLicense.autoprovURL}
                syncResult.TargetServer = New v2.Structures.Sync.SyncResult.Server With {.GUID = pServerLicense.fallbackServerGUID, .Description = pServerLicense.fallbackDescription, .URI = pServerLicense.fallbackAutoprovURL}

                results.Add(syncResult)
            ElseIf pServerLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Fallback Then

                ' The filter on Enabled means disabled primaries are skipped here, although the
                ' receiving checks elsewhere in this class look up PrimaryServers without that
                ' filter.
                For Each server As LicPrimaryServer In pServerLicense.PrimaryServers.FindAll(Function(x) x.Enabled = True)
                    syncResult = dbSync.PhoneLicensing.SendSyncRequest(config, requestTimeout, pServerLicense.Licensing.UseInternRequest, pServerLicense.serverGUID, server.ServerGUID, requestType, fromDate, licenseKey, pServerLicense.saltKey, server.AutoprovURL)
                    syncResult.RequesterServer = New v2.Structures.Sync.SyncResult.Server With {.GUID = pServerLicense.serverGUID, .URI = pServerLicense.autoprovURL}
                    syncResult.TargetServer = New v2.Structures.Sync.SyncResult.Server With {.GUID = server.ServerGUID, .Description = server.Description, .URI = server.AutoprovURL}

                    results.Add(syncResult)
                Next
            End If
            Return results
        End Function
        ''' <summary>
        ''' Sends one licence sync request and stores what comes back. It serializes the request
        ''' with saltKey, posts it, deserializes the reply with the same key and, when the reply has
        ''' no errors, saves codes, params and phone IDs, then applies deletes. Failures never throw
        ''' out of this method: each becomes a Sync.Error in the result. A failed connection adds an
        ''' Exception error and then also No_data_received, because no bytes were read.
        ''' </summary>
        Public Shared Function SendSyncRequest(config As v2.Structures.Config, requestTimeout As Integer, licensingUseInternRequest As Boolean, requestServerGUID As String, targetServerGUID As String, requestType As Enums.Sync.RequestType, timeStamp As Date, licenseKey As String, saltKey As String, targetServerBaseURL As String) As Sync.SyncResult
            Dim result As New Sync.SyncResult

            Try
                Dim syncRequest As New Sync.SyncRequest
                syncRequest.RequestType = requestType
                syncRequest.TimeStamp = timeStamp
                syncRequest.LicenseKey = licenseKey
                syncRequest.RequestServer = requestServerGUID
                syncRequest.TargetServer = targetServerGUID
                Dim requestBytes As Byte() = HelpersTerziusPublic.Data.SerializeObject(syncRequest, True, saltKey)
                ' The endpoint is appended straight to the base URL with no separator, so
                ' targetServerBaseURL must already end with a slash.
                Dim targetURL As String = String.Format("{0}services.aspx?sync_lic", targetServerBaseURL)

                ' ServicePointManager.SecurityProtocol is process-wide, so this setting applies to
                ' every later outgoing connection in the process, not just this request.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
                Dim wreq As System.Net.WebRequest = System.Net.WebRequest.Create(targetURL)
                wreq.Method = "POST"
                wreq.ContentType = "application/octet-stream"
                wreq.ContentLength = requestBytes.Length
                If requestTimeout > 0 Then
                    ' requestTimeout is in seconds and WebRequest.Timeout in milliseconds. For
                    ' example, 30 becomes 30000. Zero or a negative value leaves the WebRequest
                    ' default.
                    wreq.Timeout = requestTimeout * 1000
                End If
                Using myOutputStream As System.IO.Stream = wreq.GetRequestStream()
                    myOutputStream.Write(requestBytes, 0, requestBytes.Length)
                    myOutputStream.Flush()
                End Using
                Dim response As Byte() = Nothing
                ' The moment is taken before the reply is read. If the sync succeeds, this is what
                ' the stored timestamp moves to, so changes made on the partner while the reply is
                ' being built fall inside the next window.
                Dim timeStampLastRunUpdate As DateTime = Now
                Dim wres As System.Net.WebResponse = Nothing

                ' Only GetResponse is wrapped here, so a connection or HTTP failure is recorded
                ' and execution continues with wres still Nothing. Failures while writing the body
                ' reach the outer catch instead.
                Try
                    wres = wreq.GetResponse()
                Catch ex As Exception
                    'error communicating with server
                    result.Errors.Add(New Sync.Error(Sync.ErrorType.Exception, ex.Message))
                End Try

                If Not wres Is Nothing Then
                    Using wres
                        Dim myResponseStream As System.IO.Stream = wres.GetResponseStream()
                        Dim myReader As New System.IO.BinaryReader(myResponseStream)
                        ' Exactly the byte count declared in the response's ContentLength is read.
                        ' A body of length zero leaves response empty, which leads to
                        ' No_data_received below.
                        Dim myLength As Integer = Convert.ToInt32(wres.ContentLength)
                        response = myReader.ReadBytes(myLength)
                        myReader.Close()
                        myResponseStream.Close()
                    End Using
                End If

                If Not response Is Nothing AndAlso response.Length > 0 Then
                    Dim syncResponse As Sync.SyncResponse = HelpersTerziusPublic.Data.DeserializeObject(Of Sync.SyncResponse)(response, True, saltKey)
                    If syncResponse Is Nothing Then
                        result.Errors.Add(New Sync.Error(Sync.ErrorType.Sync_response_is_null, ""))
                    ElseIf syncResponse.Errors.Count > 0 Then
                        ' The partner's error list replaces this result's list, so the partner's
                        ' errors are what the caller sees.
                        result.Errors = syncResponse.Errors
                    Else
                        Dim counterTotalUpdates As Integer = 0
                        Dim counterLicenseCodes As Integer = 0
                        Dim counterLicenseCodesParams As Integer = 0
                        Dim counterLicenseCodesPhoneIDs As Integer = 0
                        Dim counterLicenseCodesLogs As Integer = 0
                        Dim counterLicenseCodesPhoneIDsDeletes As Integer = 0

                        'Save license codes
                        Queries.Sync.SaveLicenseCodes(licensingUseInternRequest, syncResponse.LicenseCodes, counterTotalUpdates, 0, counterLicenseCodes)
                        'Save license codes params
                        Queries.Sync.SaveLicenseCodesParams(syncResponse.LicenseCodesParams, counterTotalUpdates, 0, counterLicenseCodesParams)
                        'Save license codes phone ids

                        Queries.Sync.SaveLicenseCodesPhoneIDs(syncResponse.LicenseCodesPhoneIDs, counterTotalUpdates, 0, counterLicenseCodesPhoneIDs)

                        'Delete phone id
                        Queries.Sync.DeletePhoneIDs(syncResponse.PhoneIdsDeletes, counterTotalUpdates, counterLicenseCodesPhoneIDsDeletes)

                        ' The counters are passed into the save and delete calls above and then
                        ' copied into the result. counterTotalUpdates ends up as CountUpdateErrors
                        ' and also gates the timestamp update below.
                        result.CountLicenseCodes = counterLicenseCodes
                        result.CountLicenseCodesParams = counterLicenseCodesParams
                        result.CountLicenseCodesPhoneIDs = counterLicenseCodesPhoneIDs
                        result.CountLicenseCodesLogs = counterLicenseCodesLogs
                        result.CountLicenseCodesPhoneIDsDeletes = counterLicenseCodesPhoneIDsDeletes
                        result.CountUpdateErrors = counterTotalUpdates

                        ' Only a global sync, with no license key and no failed save, moves the
                        ' stored timestamp forward. A single-license sync or a failed save must
                        ' leave it alone, or the next global run would skip changes.
                        If String.IsNullOrEmpty(licenseKey) AndAlso counterTotalUpdates = 0 Then
                            'only update last time when even perfomed as a global sync
                            Dim syncServer As v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = v2.Enums.ServerSyncType.Phone_licences)
                            If syncServer Is Nothing Then
                                result.Errors.Add(New Sync.Error(Sync.ErrorType.Could_not_find_server_sync_type_phone_licences, ""))
                            Else
                                ' The new timestamp is set in the in-memory config first, and
                                ' TimeStampUpdatedTo is reported only when SaveConfig succeeds. A
                                ' failed save therefore shows up as
                                ' Could_not_update_sync_time_stamp, while the in-memory value has
                                ' already changed.
                                syncServer.TimeStamp = timeStampLastRunUpdate
                                If v2.Config.SaveConfig(config) = True Then
                                    result.TimeStampUpdatedTo = timeStampLastRunUpdate
                                Else
                                    result.Errors.Add(New Sync.Error(Sync.ErrorType.Could_not_update_sync_time_stamp, ""))
                                End If
                            End If
                        End If
                    End If
                Else
                    result.Errors.Add(New Sync.Error(Sync.ErrorType.No_data_received, ""))
                End If
            Catch ex As Exception
                ' Any exception not caught earlier, from serialization, the request stream,
                ' deserialization or the save queries, becomes one Exception error carrying only
                ' its message.
                result.Errors.Add(New Sync.Error(Sync.ErrorType.Exception, ex.Message))
            End Try
            Return result
        End Function
#End Region
#Region "server - receive sync request and send back the response"
        ''' <summary>
        ''' Handles an incoming licence sync request on either server type and returns the response
        ''' to send back. The checks for a missing licence, zero length and an empty buffer each
        ''' return at once. After the request is deserialized, the target, requester and type checks
        ''' only add errors, so one response can carry several. The query runs only when no check
        ''' failed.
        ''' </summary>
        Public Shared Function ReceiveSyncRequest(xlicense As AutoprovLibs.ServerLicense.Lic, inputStream As IO.Stream, contentLength As Integer) As Sync.SyncResponse
            Dim syncResponse As New Sync.SyncResponse()
            Try
                If xlicense Is Nothing Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Server_license_could_not_be_loaded, ""))
                    Return syncResponse
                End If

                If contentLength = 0 Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Empty_input_stream_incomming, ""))
                    Return syncResponse
                End If

                ' contentLength bounds how much of the input stream is read into the buffer.
                Dim data As Byte() = InOut.StreamToByteArray(inputStream, contentLength)
                If data Is Nothing OrElse data.Length = 0 Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                    Return syncResponse
                End If

                Dim syncRequest As Sync.SyncRequest
                Try
                    ' ResponseServer is set before deserializing, so error responses also name
                    ' this server. A successful dispatch below replaces the whole response object
                    ' with the one the query returns.
                    syncResponse.ResponseServer = xlicense.serverGUID
                    ' The request is read with this server's own salt key, so a requester using a
                    ' different key fails here and lands in the inner catch.
                    syncRequest = HelpersTerziusPublic.Data.DeserializeObject(Of Sync.SyncRequest)(data, True, xlicense.saltKey)

                    If syncRequest.TargetServer <> xlicense.serverGUID Then
                        syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Target_server_does_not_match, ""))
                    End If

                    If xlicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary Then
                        ' A Primary accepts sync requests only from the single fallback GUID
                        ' stored in its licence.
                        If syncRequest.RequestServer <> xlicense.fallbackServerGUID Then
                            syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Request_server_does_not_match, ""))
                        End If
                    ElseIf xlicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Fallback Then
                        ' A Fallback accepts any GUID listed in PrimaryServers, with no check on
                        ' Enabled.
                        Dim server As LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = syncRequest.RequestServer)
                        If server Is Nothing Then
                            syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Request_server_does_not_match, ""))
                        End If
                    End If

                    ' Six request types are served through this endpoint. Removal and reset
                    ' requests are rejected here because they have their own endpoints below.
                    If syncRequest.RequestType <> Enums.Sync.RequestType.SendLicensesSyncRequest And syncRequest.RequestType <> Enums.Sync.RequestType.SendOneLicenseSyncRequest And syncRequest.RequestType <> Enums.Sync.RequestType.SendLicenseKeyIsActive And syncRequest.RequestType <> Enums.Sync.RequestType.SendLicenseKeyValidUntil And syncRequest.RequestType <> Enums.Sync.RequestType.SendPhoneIdUpdate And syncRequest.RequestType <> Enums.Sync.RequestType.SendPhoneIdDelete Then
                        syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Wrong_request_type, ""))
                    End If

                    If syncResponse.Errors.Count = 0 Then
                        If syncRequest.RequestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                            ' A full sync returns changes since the requester's timestamp, and a
                            ' one-licence sync looks up the licence by its key. The four push
                            ' types hand the request's PushObject to the matching update or
                            ' removal query.
                            syncResponse = Queries.Sync.GetLicenses(syncRequest.TimeStamp)
                        ElseIf syncRequest.RequestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                            syncResponse = Queries.Sync.GetLicenses(syncRequest.LicenseKey)
                        ElseIf syncRequest.RequestType = Enums.Sync.RequestType.SendLicenseKeyIsActive Then
                            syncResponse = Queries.Sync.UpdateLicenseKeyIsActive(syncRequest.PushObject)
                        ElseIf syncRequest.RequestType = Enums.Sync.RequestType.SendLicenseKeyValidUntil Then
                            syncResponse = Queries.Sync.UpdateLicenseKeyValidUntil(syncRequest.PushObject)
                        ElseIf syncRequest.RequestType = Enums.Sync.RequestType.SendPhoneIdUpdate Then
                            syncResponse = Queries.Sync.UpdatePhoneID(syncRequest.PushObject)
                        ElseIf syncRequest.RequestType = Enums.Sync.RequestType.SendPhoneIdDelete Then
                            syncResponse = Queries.Sync.RemovePhoneID(syncRequest.PushObject)
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure in deserialization, the checks or the query is logged and
                    ' reported as the same Could_not_convert_incoming_data_to_SyncRequest_object
                    ' error, so the error type alone does not tell which step failed.
                    dbSync.Log.WriteSyncErrorLog(Nothing, ex)
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
                End Try
            Catch ex As Exception
                ' Failures before deserialization, such as reading the stream, are logged only.
                ' The response is returned without an added error.
                dbSync.Log.WriteSyncErrorLog(Nothing, ex)
            End Try
            Return syncResponse
        End Function
        ''' <summary>
        ''' Serializes the response with saltKey and writes it as a binary data.bin body. The key
        ''' must match the one the requester uses to deserialize the reply in SendSyncRequest or
        ''' SendSyncPushOneLicenseOrPhoneID.
        ''' </summary>
        Public Shared Sub StreamSyncResponse(syncResponse As Sync.SyncResponse, saltKey As String)
            Dim data As Byte() = HelpersTerziusPublic.Data.SerializeObject(syncResponse, True, saltKey)
            HelpersTerziusPublic.HTTP.ResponseBYTE(data, "data.bin", HelpersTerziusPublic.HTTP.ResponseType.Binary, Nothing)
        End Sub
#End Region
#Region "license removal"
#Region "send license removal to fallback from primary"
        ''' <summary>
        ''' Asks a fallback to remove one licence, identified by both its GUID and its key. It uses
        ''' the same post-and-read pattern as SendSyncRequest against the license_removal endpoint.
        ''' On success the result simply has no errors and no counts. Unlike SendSyncRequest, its
        ''' outer catch also writes the exception to the sync error log.
        ''' </summary>
        Public Shared Function SendLicenseRemovalToFallback(requestTimeout As Integer, requestServerGUID As String, targetServerGUID As String, licenseGUID As String, licenseKey As String, saltKey As String, targetServerBaseURL As String) As Sync.SyncResult
            Dim result As New Sync.SyncResult

            Try
                Dim syncRequest As New Sync.SyncRequest
                syncRequest.RequestType = Enums.Sync.RequestType.SendLicenseRemovalRequest
                syncRequest.LicenseKey = licenseKey
                syncRequest.LicenseGUID = licenseGUID
                syncRequest.RequestServer = requestServerGUID
                syncRequest.TargetServer = targetServerGUID
                Dim requestbytes As Byte() = HelpersTerziusPublic.Data.SerializeObject(syncRequest, True, saltKey)
                Dim targetServerURL As String = String.Format("{0}services.aspx?license_removal", targetServerBaseURL)

                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
                Dim wreq As System.Net.WebRequest = System.Net.WebRequest.Create(targetServerURL)
                wreq.Method = "POST"
                wreq.ContentType = "application/octet-stream"
                wreq.ContentLength = requestbytes.Length
                If requestTimeout > 0 Then
                    wreq.Timeout = requestTimeout * 1000
                End If
                Using myOutputStream As System.IO.Stream = wreq.GetRequestStream()
                    myOutputStream.Write(requestbytes, 0, requestbytes.Length)
                    myOutputStream.Flush()
                End Using

                Dim wres As System.Net.WebResponse = Nothing
                Dim response As Byte() = Nothing

                Try
                    wres = wreq.GetResponse()
                Catch ex As Exception
                    result.Errors.Add(New Sync.Error(Sync.ErrorType.Exception, ex.Message))
                End Try

                If Not wres Is Nothing Then
                    Using wres
                        Dim myResponseStream As System.IO.Stream = wres.GetResponseStream()
                        Dim myReader As New System.IO.BinaryReader(myResponseStream)
                        Dim myLength As Integer = Convert.ToInt32(wres.ContentLength)
                        response = myReader.ReadBytes(myLength)
                        myReader.Close()
                        myResponseStream.Close()
                    End Using
                End If
                If Not response Is Nothing AndAlso response.Length > 0 Then
                    Dim syncResponse As Sync.SyncResponse = HelpersTerziusPublic.Data.DeserializeObject(Of Sync.SyncResponse)(response, True, saltKey)
                    If syncResponse Is Nothing Then
                        result.Errors.Add(New Sync.Error(Sync.ErrorType.Sync_response_is_null, ""))
                    ElseIf syncResponse.Errors.Count > 0 Then
                        ' The partner's errors replace any recorded here, as in SendSyncRequest.
                        result.Errors = syncResponse.Errors
                    Else
                        'success
                    End If
                Else
                    result.Errors.Add(New Sync.Error(Sync.ErrorType.No_data_received, ""))
                End If
            Catch ex As Exception
                dbSync.Log.WriteSyncErrorLog(Nothing, ex)
                result.Errors.Add(New Sync.Error(Sync.ErrorType.Exception, ex.Message))
            End Try
            Return result
        End Function
#End Region
#Region "receive license removal from primary"
        ''' <summary>
        ''' Receiving side of SendLicenseRemovalToFallback. It follows the same check sequence as
        ''' ReceiveSyncRequest, but a Primary always refuses the request. Only a Fallback whose
        ''' PrimaryServers lists the requester can act on it. The removal query runs only when every
        ''' check passed.
        ''' </summary>
        Public Shared Function ReceiveLicenseRemovalFromPrimary(xlicense As AutoprovLibs.ServerLicense.Lic, inputStream As IO.Stream, contentLength As Integer) As Sync.SyncResponse
            Dim syncResponse As New Sync.SyncResponse()
            Try
                If xlicense Is Nothing Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Server_license_could_not_be_loaded, ""))
                    Return syncResponse
                End If

                If contentLength = 0 Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Empty_input_stream_incomming, ""))
                    Return syncResponse
                End If

                Dim data As Byte() = InOut.StreamToByteArray(inputStream, contentLength)
                If data Is Nothing OrElse data.Length = 0 Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                    Return syncResponse
                End If

                Dim syncRequest As Sync.SyncRequest
                Try
                    syncResponse.ResponseServer = xlicense.serverGUID
                    syncRequest = HelpersTerziusPublic.Data.DeserializeObject(Of Sync.SyncRequest)(data, True, xlicense.saltKey)

                    If syncRequest.TargetServer <> xlicense.serverGUID Then
                        syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Target_server_does_not_match, ""))
                    End If

                    If xlicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary Then
                        ' On a Primary, this error is added whatever the requester GUID is, so the
                        ' request can never proceed there.
                        syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.License_removal_request_not_allowd_on_primary_server, ""))
                    Else
                        Dim server As LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = syncRequest.RequestServer)
                        If server Is Nothing Then
                            syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Request_server_does_not_match, ""))
                        End If
                    End If

                    If syncRequest.RequestType <> Enums.Sync.RequestType.SendLicenseRemovalRequest Then
                        syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Wrong_request_type, ""))
                    End If

                    If syncResponse.Errors.Count = 0 Then
                        ' The final False argument is passed as is to SUPERADMIN_RemoveLicense.
                        ' The query's outcome is not read back, so a response without errors means
                        ' only that the checks passed and the call did not throw.
                        AutoprovLibs.v2017.Queries.PhoneLicensing.SUPERADMIN_RemoveLicense(xlicense, syncRequest.LicenseGUID, syncRequest.LicenseKey, False)
                    End If
                Catch ex As Exception
                    ' Unlike ReceiveSyncRequest, this inner catch writes no log entry, and it uses
                    ' the same error type for any failure, including one raised by the removal
                    ' query.
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
                End Try
            Catch ex As Exception
                dbSync.Log.WriteSyncErrorLog(Nothing, ex)
            End Try
            Return syncResponse
        End Function
#End Region
#End Region
#Region "license reset"
#Region "send license reset to fallback from primary"
        ''' <summary>
        ''' Sends a reset request for one licence key under one scheme GUID to the partner's
        ''' license_reset endpoint, and reports only errors, or none on success. Both sides use
        ''' saltKey, so the partner must hold the same key.
        ''' </summary>
        Public Shared Function SendLicenseReset(requestTimeout As Integer, requestServerGUID As String, targetServerGUID As String, schemeGUID As String, licenseKey As String, saltKey As String, targetServerBaseURL As String) As Sync.SyncResult
            Dim result As New Sync.SyncResult

            Try
                Dim syncRequest As New Sync.SyncRequest
                syncRequest.RequestType = Enums.Sync.RequestType.SendLicenseResetRequest
                syncRequest.LicenseKey = licenseKey
                syncRequest.SchemeGUID = schemeGUID
                syncRequest.RequestServer = requestServerGUID
                syncRequest.TargetServer = targetServerGUID
                Dim requestbytes As Byte() = HelpersTerziusPublic.Data.SerializeObject(syncRequest, True, saltKey)
                Dim targetServerURL As String = String.Format("{0}services.aspx?license_reset", targetServerBaseURL)

                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
                Dim wreq As System.Net.WebRequest = System.Net.WebRequest.Create(targetServerURL)
                wreq.Method = "POST"
                wreq.ContentType = "application/octet-stream"
                wreq.ContentLength = requestbytes.Length
                If requestTimeout > 0 Then
                    wreq.Timeout = requestTimeout * 1000
                End If
                Using myOutputStream As System.IO.Stream = wreq.GetRequestStream()
                    myOutputStream.Write(requestbytes, 0, requestbytes.Length)
                    myOutputStream.Flush()
                End Using

                Dim wres As System.Net.WebResponse = Nothing
                Dim response As Byte() = Nothing

                Try
                    wres = wreq.GetResponse()
                Catch ex As Exception
                    result.Errors.Add(New Sync.Error(Sync.ErrorType.Exception, ex.Message))
                End Try

                If Not wres Is Nothing Then
                    Using wres
                        Dim myResponseStream As System.IO.Stream = wres.GetResponseStream()
                        Dim myReader As New System.IO.BinaryReader(myResponseStream)
                        Dim myLength As Integer = Convert.ToInt32(wres.ContentLength)
                        response = myReader.ReadBytes(myLength)
                        myReader.Close()
                        myResponseStream.Close()
                    End Using
                End If
                If Not response Is Nothing AndAlso response.Length > 0 Then
                    Dim syncResponse As Sync.SyncResponse = HelpersTerziusPublic.Data.DeserializeObject(Of Sync.SyncResponse)(response, True, saltKey)
                    If syncResponse Is Nothing Then
                        result.Errors.Add(New Sync.Error(Sync.ErrorType.Sync_response_is_null, ""))
                    ElseIf syncResponse.Errors.Count > 0 Then
                        result.Errors = syncResponse.Errors
                    Else
                    End If
                Else
                    result.Errors.Add(New Sync.Error(Sync.ErrorType.No_data_received, ""))
                End If
            Catch ex As Exception
                dbSync.Log.WriteSyncErrorLog(Nothing, ex)
                result.Errors.Add(New Sync.Error(Sync.ErrorType.Exception, ex.Message))
            End Try
            Return result
        End Function
#End Region
#Region "receive license reset from primary"
        ''' <summary>
        ''' Receiving side of SendLicenseReset. Unlike the removal handler, it accepts the request
        ''' on both server types. A Primary accepts it only from its own fallback and only while
        ''' enableFallback is set. A Fallback accepts it from any primary listed in its licence. The
        ''' reset runs only when every check passed.
        ''' </summary>
        Public Shared Function ReceiveLicenseReset(xlicense As AutoprovLibs.ServerLicense.Lic, inputStream As IO.Stream, contentLength As Integer) As Sync.SyncResponse
            Dim syncResponse As New Sync.SyncResponse()
            Try
                If xlicense Is Nothing Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Server_license_could_not_be_loaded, ""))
                    Return syncResponse
                End If

                If contentLength = 0 Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Empty_input_stream_incomming, ""))
                    Return syncResponse
                End If

                Dim data As Byte() = InOut.StreamToByteArray(inputStream, contentLength)
                If data Is Nothing OrElse data.Length = 0 Then
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                    Return syncResponse
                End If

                Dim syncRequest As Sync.SyncRequest
                Try
                    syncResponse.ResponseServer = xlicense.serverGUID
                    syncRequest = HelpersTerziusPublic.Data.DeserializeObject(Of Sync.SyncRequest)(data, True, xlicense.saltKey)

                    ' Only the single scheme GUID written here is accepted. Any other scheme adds
                    ' an error, but the remaining checks still run and add their own errors.
                    If syncRequest.SchemeGUID <> "6c5b17d5f660462cad2226eafe9c27c1" Then
                        syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Request_type_not_allowed_for_this_scheme, ""))
                    End If

                    If syncRequest.TargetServer <> xlicense.serverGUID Then
                        syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Target_server_does_not_match, ""))
                    End If

                    If xlicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary Then
                        If xlicense.enableFallback Then
                            If xlicense.fallbackServerGUID <> syncRequest.RequestServer Then
                                syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Request_server_does_not_match, ""))
                            End If
                        Else
                            ' A Primary with fallback disabled has no partner, so it rejects every
                            ' requester.
                            syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Request_server_does_not_match, ""))
                        End If
                    Else
                        Dim server As LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = syncRequest.RequestServer)
                        If server Is Nothing Then
                            syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Request_server_does_not_match, ""))
                        End If
                    End If

                    If syncRequest.RequestType <> Enums.Sync.RequestType.SendLicenseResetRequest Then
                        syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Wrong_request_type, ""))
                    End If

                    If syncResponse.Errors.Count = 0 Then
                        ' The reset query gets the scheme GUID and licence key from the request.
                        ' Its outcome is not read back into the response.
                        AutoprovLibs.v2017.Queries.PhoneLicensing.ResetLicense(xlicense, syncRequest.SchemeGUID, syncRequest.LicenseKey)
                    End If
                Catch ex As Exception
                    syncResponse.Errors.Add(New Sync.Error(Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
                End Try
            Catch ex As Exception
                dbSync.Log.WriteSyncErrorLog(Nothing, ex)
            End Try
            Return syncResponse
        End Function
#End Region
#End Region
#Region "push license or phone ID update to fallback from primary"
        ''' <summary>
        ''' Shared transport for push requests: it posts the bytes to the sync_lic endpoint and
        ''' returns the body, or Nothing when no response was obtained. A GetResponse failure is
        ''' handed back through ex instead of being thrown. Failures while creating the request or
        ''' writing the body are not caught here and reach the caller.
        ''' </summary>
        Private Shared Function PostData(ByRef ex As Exception, targetServerBaseURL As String, requestTimeout As Integer, requestBytes As Byte()) As Byte()
            Dim targetServerURL As String = String.Format("{0}services.aspx?sync_lic", targetServerBaseURL)

            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
            Dim wreq As System.Net.WebRequest = System.Net.WebRequest.Create(targetServerURL)
            wreq.Method = "POST"
            wreq.ContentType = "application/octet-stream"
            wreq.ContentLength = requestBytes.Length
            ' Seconds are converted to milliseconds, as in SendSyncRequest. Zero or a negative
            ' value keeps the default timeout.
            If requestTimeout > 0 Then
                wreq.Timeout = requestTimeout * 1000
            End If
            Using myOutputStream As System.IO.Stream = wreq.GetRequestStream()
                myOutputStream.Write(requestBytes, 0, requestBytes.Length)
                myOutputStream.Flush()
            End Using

            Dim response As Byte() = Nothing
            Dim wres As System.Net.WebResponse = Nothing

            Try
                wres = wreq.GetResponse()
            Catch ex2 As Exception
                'error communicating with server
                ex = ex2
            End Try

            If Not wres Is Nothing Then
                Using wres
                    Dim myResponseStream As System.IO.Stream = wres.GetResponseStream()
                    Dim myReader As New System.IO.BinaryReader(myResponseStream)
                    Dim myLength As Integer = Convert.ToInt32(wres.ContentLength)
                    response = myReader.ReadBytes(myLength)
                    myReader.Close()
                    myResponseStream.Close()
                End Using
            End If
            Return response
        End Function
#End Region
#Region "push license or phoneid update to fallback from primary"
        ''' <summary>
        ''' Validates an incoming push request and stops at the first failure, so at most one error
        ''' is set, in the order: licence, length, buffer, target, requester, type. syncRequest is
        ''' filled as soon as deserialization succeeds, so it may hold a request even when an error
        ''' was set afterwards. A deserialization exception is not caught here.
        ''' </summary>
        Private Shared Sub CheckSyncRequest(pServerLicense As AutoprovLibs.ServerLicense.Lic, inputStream As IO.Stream, contentLength As Integer, allowedRequestTypes As List(Of Enums.Sync.RequestType), ByRef syncResponseError As Sync.Error, ByRef syncRequest As Sync.SyncRequest)

            If pServerLicense Is Nothing Then
                syncResponseError = New Sync.Error(Sync.ErrorType.Server_license_could_not_be_loaded, "")
                Exit Sub
            End If

            If contentLength = 0 Then
                syncResponseError = New Sync.Error(Sync.ErrorType.Empty_input_stream_incomming, "")
                Exit Sub
            End If

            Dim requestData As Byte() = Nothing
            Try
                requestData = InOut.StreamToByteArray(inputStream, contentLength)
                If requestData Is Nothing OrElse requestData.Length = 0 Then
                    syncResponseError = New Sync.Error(Sync.ErrorType.Empty_data_buffer_in_incoming_stream, "")
                    Exit Sub
                End If
            Catch ex As Exception
                syncResponseError = New Sync.Error(Sync.ErrorType.Empty_data_buffer_in_incoming_stream, "")
                Exit Sub
            End Try

            syncRequest = HelpersTerziusPublic.Data.DeserializeObject(Of Sync.SyncRequest)(requestData, True, pServerLicense.saltKey)

            If syncRequest.TargetServer <> pServerLicense.serverGUID Then
                syncResponseError = New Sync.Error(Sync.ErrorType.Target_server_does_not_match, "")
                Exit Sub
            Else
                If pServerLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary Then
                    If syncRequest.RequestServer <> pServerLicense.fallbackServerGUID Then
                        syncResponseError = New Sync.Error(Sync.ErrorType.Request_server_does_not_match, "")
                        Exit Sub
                    End If
                ElseIf pServerLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Fallback Then
                    ' The GUID is copied to a local before the lambda, so the Find predicate
                    ' compares against a plain string.
                    Dim requestServer As String = syncRequest.RequestServer
                    Dim server As LicPrimaryServer = pServerLicense.PrimaryServers.Find(Function(x) x.ServerGUID = requestServer)
                    If server Is Nothing Then
                        syncResponseError = New Sync.Error(Sync.ErrorType.Request_server_does_not_match, "")
                        Exit Sub
                    End If
                End If

                Dim requestTypeAllowed As Boolean = False
                ' A request type passes only if it appears in allowedRequestTypes. An empty list
                ' therefore rejects every request.
                For Each allowedType As Enums.Sync.RequestType In allowedRequestTypes
                    If allowedType = syncRequest.RequestType Then
                        requestTypeAllowed = True
                        Exit For
                    End If
                Next
                If Not requestTypeAllowed Then
                    syncResponseError = New Sync.Error(Sync.ErrorType.Wrong_request_type, "")
                    Exit Sub
                End If
            End If

        End Sub
        ''' <summary>
        ''' This pushes one license or phone ID change to the partner server, and a fallback to each
        ''' of its enabled primaries. It returns an empty result when there is no partner.
        ''' </summary>
        Public Shared Function SendSyncPushOneLicenseOrPhoneID(pServerLicense As AutoprovLibs.ServerLicense.Lic, config As v2.Structures.Config, requestTimeout As Integer, pushObject As Sync.SyncRequest.clsPushObject, requestType As Enums.Sync.RequestType) As Sync.SyncResult
            ' The result gathers outcomes from every target. Each target's errors are appended
            ' rather than replacing the list, so one result can hold errors from several servers.
            Dim result As New Sync.SyncResult

            If dbSync.PhoneLicensing.HaveSyncServer(pServerLicense) = False Then
                Return result
            End If

            Dim saltKey As String = pServerLicense.saltKey
            Dim requestServerGUID As String = String.Empty
            ' GUID and base URL of each server the change goes to
            Dim targetServers As New List(Of Tuple(Of String, String))
            If pServerLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary Then
                requestServerGUID = pServerLicense.serverGUID
                targetServers.Add(Tuple.Create(pServerLicense.fallbackServerGUID, pServerLicense.fallbackAutoprovURL))
            ElseIf pServerLicense.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Fallback Then
                requestServerGUID = pServerLicense.serverGUID
                For Each server As LicPrimaryServer In pServerLicense.PrimaryServers.FindAll(Function(x) x.Enabled = True)
                    targetServers.Add(Tuple.Create(server.ServerGUID, server.AutoprovURL))
                Next
            End If

            ' Each target gets its own Try, so a failure for one primary does not stop the push to
            ' the rest.
            For Each targetServer In targetServers
                Dim targetServerGUID As String = targetServer.Item1
                Dim targetServerBaseURL As String = targetServer.Item2
                Try
                    Dim syncRequest As New Sync.SyncRequest
                    syncRequest.RequestType = requestType
                    syncRequest.PushObject = pushObject
                    syncRequest.RequestServer = requestServerGUID
                    syncRequest.TargetServer = targetServerGUID
                    Dim requestBytes As Byte() = HelpersTerziusPublic.Data.SerializeObject(syncRequest, True, saltKey)

                    Dim postException As Exception = Nothing
                    Dim response As Byte() = PostData(postException, targetServerBaseURL, requestTimeout, requestBytes)
                    ' A connection failure is recorded here. response is then Nothing, so
                    ' No_data_received is added for the same target as well.
                    If Not postException Is Nothing Then
                        result.Errors.Add(New Sync.Error(Sync.ErrorType.Exception, postException.Message))
                    End If

                    If Not response Is Nothing AndAlso response.Length > 0 Then
                        Dim syncResponse As Sync.SyncResponse = HelpersTerziusPublic.Data.DeserializeObject(Of Sync.SyncResponse)(response, True, saltKey)
                        If syncResponse Is Nothing Then
                            result.Errors.Add(New Sync.Error(Sync.ErrorType.Sync_response_is_null, ""))
                        ElseIf syncResponse.Errors.Count > 0 Then
                            result.Errors.AddRange(syncResponse.Errors)
                        Else
                            ' These flags are copied from every target that answers without
                            ' errors, so when several primaries succeed, the last one's values are
                            ' what the result shows.
                            result.LicenseUpdated = syncResponse.LicenseUpdated
                            result.LicenseCodePhoneIdUpdated = syncResponse.LicenseCodePhoneIdUpdated
                            result.LicenseCodePhoneIdDeleted = syncResponse.LicenseCodePhoneIdDeleted
                        End If
                    Else
                        result.Errors.Add(New Sync.Error(Sync.ErrorType.No_data_received, ""))
                    End If
                Catch ex As Exception
                    result.Errors.Add(New Sync.Error(Sync.ErrorType.Exception, ex.Message))
                End Try
            Next
            Return result
        End Function
#End Region
    End Class
End Class
End Namespace
