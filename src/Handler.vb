Imports System.Web

''' <summary>
''' The web application's entry: license.aspx goes to Cloud.Services.DoTask, services.aspx?sync_lic,
''' ?license_removal and ?license_reset to the license sync receivers. The server licence is the one the
''' application keeps in Application("AppVarName_License").
''' </summary>
Public Class Handler
    Implements IHttpHandler

    ''' <summary>
    ''' One instance may serve many requests, because ProcessRequest keeps all of its state in
    ''' locals.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' This is Nothing when the application variable was never set. DoTask gets it as it is,
        ' while the sync branch copes with Nothing when it streams the response.
        Dim xLicense As AutoprovLibs.ServerLicense.Lic = context.Application("AppVarName_License")

        ' Every path not ending in services.aspx, in any letter case, is handed to DoTask, not
        ' just license.aspx.
        If Not context.Request.Path.EndsWith("services.aspx", StringComparison.OrdinalIgnoreCase) Then
            Cloud.Services.DoTask(xLicense, ConfigurationManager.AppSettings("GlobalLog") = "1")
            Return
        End If

        Dim syncResponse As AutoprovLibs.v2.Structures.Sync.SyncResponse
        ' The query must equal one of these strings exactly, letter case included, so
        ' "?sync_lic&x=1" gets a 404.
        Select Case context.Request.Url.Query
            Case "?sync_lic"
                syncResponse = HelpersAutoprov.dbSync.PhoneLicensing.ReceiveSyncRequest(xLicense, context.Request.InputStream, context.Request.ContentLength)
            Case "?license_removal"
                syncResponse = HelpersAutoprov.dbSync.PhoneLicensing.ReceiveLicenseRemovalFromPrimary(xLicense, context.Request.InputStream, context.Request.ContentLength)
            Case "?license_reset"
                syncResponse = HelpersAutoprov.dbSync.PhoneLicensing.ReceiveLicenseReset(xLicense, context.Request.InputStream, context.Request.ContentLength)
            Case Else
                context.Response.StatusCode = 404
                Return
        End Select
        ' Without a licence, the response is streamed with an empty salt key.
        HelpersAutoprov.dbSync.PhoneLicensing.StreamSyncResponse(syncResponse, If(xLicense Is Nothing, String.Empty, xLicense.saltKey))
    End Sub

End Class
