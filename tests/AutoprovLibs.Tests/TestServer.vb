Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh database from the schema file for each test, and requests run in-process through an HttpContext
''' whose answer is read back.
''' </summary>
Public MustInherit Class TestServer

    ''' <summary>
    ''' The scheme AddLicense defaults to, and the one the tests' request fields name.
    ''' </summary>
    Public Const SchemeGUID As String = "6c5b17d5f660462cad2226eafe9c27c1"

    'Settings are read before any HttpContext: outside a web host System.Web's configuration cannot find them
    Private Shared ReadOnly connectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("Autoprov").ConnectionString

    Shared Sub New()
        ' System.Web's runtime reads the application's physical and virtual path from these
        ' AppDomain keys. Outside a web host they are set here to the test output folder and the
        ' root.
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
    End Sub

    Protected Sub New()
        ' Pooled connections are cleared so that none keeps the old database file open while it is
        ' deleted.
        SqliteConnection.ClearAllPools()
        ' File.Delete does nothing when the file is absent, so the first test needs no special
        ' case.
        File.Delete("autoprov-test.db")
        File.Delete("autoprov-test-config.xml")
        ' The schema script runs on a new connection before any test code touches the database.
        Exec(File.ReadAllText("schema.sql"))
        HelpersAutoprov.Profiles.GetProfile("")
        AutoprovLibs.v2.Config.GetConfig(False, 0)
        ' These calls run once per test before any request. Clearing the context afterwards means
        ' the first request starts without one.
        HttpContext.Current = Nothing
    End Sub

    Public Shared Function Exec(sql As String, ParamArray values() As Object) As Integer
        ' Returns the number of rows the statement affected.
        Return Run(sql, values, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    Public Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return Run(sql, values, Function(cmd) cmd.ExecuteScalar())
    End Function

    Private Shared Function Run(Of T)(sql As String, values() As Object, execute As Func(Of SqliteCommand, T)) As T
        Using cn As New SqliteConnection(connectionString)
            cn.Open()
            Dim cmd As New SqliteCommand(sql, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return execute(cmd)
        End Using
    End Function

    Public Shared Sub AddScheme(guid As String, Optional active As Boolean = True, Optional validUntil As Object = Nothing, Optional trialDays As Integer = 0, Optional cisco As Boolean = False)
        ' The profiles row comes first. SchemeChecks shows that a missing profile is reported
        ' before the schemes row is looked at.
        Exec("INSERT INTO profiles (scheme_guid) VALUES (@p0)", guid)
        ' A validUntil of Nothing is stored as NULL.
        Exec("INSERT INTO schemes (guid, active, valid_until, trial_days, cisco_miaucsta) VALUES (@p0, @p1, @p2, @p3, @p4)", guid, active, If(validUntil, DBNull.Value), trialDays, cisco)
    End Sub

    Public Shared Sub AddLicense(guid As String, key As String, Optional customerNumber As String = "4711", Optional counter As Integer = 1, Optional active As Boolean = True, Optional testKey As Boolean = False, Optional validUntil As Object = Nothing, Optional scheme As String = SchemeGUID)
        ' Defaults give a one-seat, active, non-test key of customer 4711 on SchemeGUID with no
        ' expiry.
        Exec("INSERT INTO ninja_keys_license_codes (guid, license_key, customer_number, scheme_guid, is_test_key, is_active, valid_until, license_counter) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
             guid, key, customerNumber, scheme, testKey, active, If(validUntil, DBNull.Value), counter)
    End Sub

    Public Shared Sub AddPhone(licenseGUID As String, machineID As String, Optional status As Integer = 0)
        ' The row guid is the licence guid and machine joined by "-", for example "lic1-m1".
        ' Status 0 is what a fresh registration stores.
        Exec("INSERT INTO ninja_keys_license_codes_phoneids (guid, license_guid, phone_id, phone_status) VALUES (@p0, @p1, @p2, @p3)", licenseGUID & "-" & machineID, licenseGUID, machineID, status)
    End Sub

    ''' <summary>
    ''' Runs DoTask for "requ" with the fields encrypted as the phones send them; the answer's XML.
    ''' </summary>
    Public Shared Function Licensing(requ As Integer, fields As String, Optional license As AutoprovLibs.ServerLicense.Lic = Nothing, Optional key As String = Nothing, Optional query As String = "") As XmlDocument
        ' Without a key the SDK key is used. Request 6088 passes its own key instead.
        Dim data = Cloud.AESCrypto.Encryption.String2String(fields, If(key, Cloud.AES_Encryption_SDK_INTERN_KEY))
        ' Any extra query is appended after data. With no body the request is a GET.
        Dim request As New WorkerRequest("license.aspx", String.Format("requ={0}&data={1}{2}", requ, data, query), Nothing)
        Dim context = request.Open()
        context.Application("AppVarName_License") = license
        ' The licence goes both into the Application slot and into DoTask.
        Cloud.Services.DoTask(license, False)
        Dim answer As New XmlDocument
        ' Close flushes the response before the bytes are read, so the XML is complete.
        answer.LoadXml(System.Text.Encoding.UTF8.GetString(request.Close()))
        Return answer
    End Function

    Public Shared Function ExceptionCodes(answer As XmlDocument) As List(Of Integer)
        ' Codes come back in document order. An answer without exceptions gives an empty list,
        ' which Assert.Empty checks.
        Return answer.SelectNodes("/root/provisioning/exceptions/exception/@code").Cast(Of XmlNode).Select(Function(x) CInt(x.Value)).ToList()
    End Function

    ''' <summary>
    ''' The license params of the answer's EncryptedProvisioningData, and its SQL node as "SQL".
    ''' </summary>
    Public Shared Function LicenseParams(answer As XmlDocument) As Dictionary(Of String, String)
        Dim encrypted = answer.SelectSingleNode("/root/provisioning/encryptedprovisioningdata").InnerText
        Dim data As New XmlDocument
        ' The payload is always decrypted with the SDK key, whatever key encrypted the request.
        data.LoadXml(Cloud.AESCrypto.Decryption.String2String(encrypted, Cloud.AES_Encryption_SDK_INTERN_KEY))
        ' Keyed by each param's name attribute; two params with the same name would make
        ' ToDictionary throw.
        Dim params = data.SelectNodes("/root/license/param").Cast(Of XmlElement).ToDictionary(Function(x) x.GetAttribute("name"), Function(x) x.GetAttribute("value"))
        Dim sql = data.SelectSingleNode("/root/SQL")
        ' Added only when the answer carries a SQL node.
        If sql IsNot Nothing Then params("SQL") = sql.InnerText
        Return params
    End Function

    ''' <summary>
    ''' One request of the web server: its body, and the bytes answered.
    ''' </summary>
    Public Class WorkerRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly body As Byte()
        ''' <summary>
        ''' Collects every byte the runtime sends, in order, until Close reads it.
        ''' </summary>
        Private ReadOnly answer As New MemoryStream

        Public Sub New(page As String, query As String, body As Byte())
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, page, query, New StringWriter)
            Me.body = body
        End Sub

        Public Function Open() As HttpContext
            ' The context is installed as current so that code reading HttpContext.Current sees
            ' this request.
            HttpContext.Current = New HttpContext(Me)
            Return HttpContext.Current
        End Function

        Public Function Close() As Byte()
            HttpContext.Current.Response.Flush()
            ' Clearing the context keeps the next request from seeing this one.
            HttpContext.Current = Nothing
            Return answer.ToArray()
        End Function

        Public Overrides Function GetHttpVerbName() As String
            ' A request with a body is a POST, and one without a body is a GET.
            Return If(body Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            ' Content-Length is reported only for a body; other headers fall back to the base
            ' class.
            If index = HeaderContentLength AndAlso body IsNot Nothing Then Return body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function MapPath(path As String) As String
            ' Virtual paths resolve under the test output folder, for example /schema.sql to that
            ' folder's schema.sql.
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path.TrimStart("/"c))
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            ' The whole body is in GetPreloadedEntityBody, so the runtime needs no further reads.
            Return True
        End Function

        Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
            ' The bytes are captured here instead of going to the StringWriter given to the base
            ' class.
            answer.Write(data, 0, length)
        End Sub

    End Class

End Class
