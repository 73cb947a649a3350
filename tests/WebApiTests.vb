Imports System.Diagnostics
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq

'// bin/webapi copiado y arrancado en un puerto libre, con la base de usuarios (ana activa,
'// beto inactivo, clave "secreto") y, si se pide, un ajuste de Web.config en True.
Public Class Api
    Implements IDisposable

    ''' <summary>
    ''' Ends with a slash so routes such as "token" and "v1/catalogos" are appended directly.
    ''' </summary>
    Public ReadOnly Uri As String = "http://127.0.0.1:" & PuertoLibre() & "/"
    ''' <summary>
    ''' Initializers run before New, so the port is chosen and the folder copied before the
    ''' constructor edits and starts them.
    ''' </summary>
    Public ReadOnly Dir As String = Copiar(Path.Combine(Repo, "bin", "webapi"))
    Private ReadOnly cliente As New HttpClient
    Private ReadOnly proceso As Process

    Public Sub New(Optional ByVal ajuste As String = "")
        Dim config As String = Path.Combine(Dir, "WebApiHost.exe.config")
        ' A plain text replace flips one key from False to True. If the exact attribute text is
        ' not found, the config is left as it was.
        File.WriteAllText(config, File.ReadAllText(config).Replace("key=""" & ajuste & """ value=""False""", "key=""" & ajuste & """ value=""True"""))
        ' Both users get the same stored password value; only the valid flag differs.
        Const Clave As String = "df733656293a19c54f69093ba916f0a1a2a3c151fc95c13f3a794c2631eeb3a6"
        ' The database is built from mandala.sql plus two users, since Copiar left any .db out of
        ' the copy.
        EjecutarSql(Path.Combine(Dir, "mandala.db"), File.ReadAllText(Path.Combine(Dir, "mandala.sql")) &
                    "INSERT INTO users (user, password, valid) VALUES ('ana', '" & Clave & "', 1), ('beto', '" & Clave & "', 0);")
        proceso = Iniciar(Path.Combine(Dir, "WebApiHost.exe"), Uri)
        ' Blocks until the host writes its first line, used as a ready signal.
        proceso.StandardOutput.ReadLine()
    End Sub

    Public Function Token(ByVal usuario As String, ByVal clave As String) As JObject
        Dim datos As New Dictionary(Of String, String) From {{"grant_type", "password"}, {"username", usuario}, {"password", clave}}
        ' Sends a password-grant form to the token route and blocks on .Result. The body is parsed
        ' whether the grant succeeded or failed, so callers read either access_token or error.
        Return JObject.Parse(cliente.PostAsync(Uri & "token", New FormUrlEncodedContent(datos)).Result.Content.ReadAsStringAsync().Result)
    End Function

    Public Function Pedir(ByVal ruta As String, Optional ByVal token As String = Nothing, Optional ByVal encabezados As String() = Nothing) As HttpResponseMessage
        Dim req As New HttpRequestMessage(HttpMethod.Get, Uri & ruta)
        If token IsNot Nothing Then req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
        ' Headers come as a flat list of name and value pairs. For example, six entries give i =
        ' 0, 2 and 4. With Nothing the bound is -1, so the loop does not run.
        For i = 0 To If(encabezados?.Length, 0) - 1 Step 2
            req.Headers.Add(encabezados(i), encabezados(i + 1))
        Next
        ' Error statuses come back as responses rather than exceptions, so tests can assert 401 or
        ' 503.
        Return cliente.SendAsync(req).Result
    End Function

    Public Function Log(ByVal archivo As String) As String
        Return File.ReadAllText(Path.Combine(Dir, "Logs", archivo))
    End Function

    '// La ultima fila del cardex: status|token|kind.
    Public Function UltimoCardex() As String
        ' Ordering by id descending with LIMIT 1 returns the newest row only.
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(Dir, "mandala.db")),
              cmd As New Mono.Data.Sqlite.SqliteCommand("SELECT status || '|' || token || '|' || kind FROM cardex ORDER BY id DESC LIMIT 1", cn)
            cn.Open()
            Return CStr(cmd.ExecuteScalar())
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        proceso.Kill()
        proceso.Dispose()
    End Sub

End Class

Public Class WebApiTests

    Private Shared Function Texto(ByVal resp As HttpResponseMessage) As String
        Return resp.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub Token_solo_con_usuario_y_clave_correctos()
        Using api As New Api
            Assert.Equal("bearer", CStr(api.Token("ana", "secreto")("token_type")))
            Dim malo = api.Token("ana", "otra")
            Assert.Equal("invalid_grant", CStr(malo("error")))
            ' A refused grant carries an error but no access_token.
            Assert.Null(malo("access_token"))
        End Using
    End Sub

    <Fact>
    Public Sub Rutas_con_token_responden_Ok_y_dejan_bitacoras_y_cardex()
        Using api As New Api
            Dim token As String = CStr(api.Token("ana", "secreto")("access_token"))
            For Each ruta In {"v1/catalogos", "v1/ordenesdecompra"}
                Dim resp = api.Pedir(ruta, token)
                Assert.Equal(HttpStatusCode.OK, resp.StatusCode)
                Assert.Equal("{""Message"":""Ok""}", Texto(resp))
                Assert.Contains("REQUEST GET /" & ruta & " 200", api.Log("WebApi.log"))
                ' The auth log records 202 Accepted while the HTTP reply itself is 200.
                Assert.Contains("ana -- /" & ruta & " -- 202 -- Accepted", api.Log("AuthActivity.log"))
                Assert.Equal("202|" & token & "|3", api.UltimoCardex())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Sin_token_o_con_token_malo_401()
        Using api As New Api
            ' Nothing sends no Authorization header, and "malo" sends an unknown bearer. For
            ' Nothing, "401|" & Nothing gives "401||1", so the stored token must be an empty
            ' string.
            For Each token In {Nothing, "malo"}
                Dim resp = api.Pedir("v1/catalogos", token)
                Assert.Equal(HttpStatusCode.Unauthorized, resp.StatusCode)
                Assert.Equal("{""Message"":""Authorization has been denied for this request.""}", Texto(resp))
                Assert.Equal("401|" & token & "|1", api.UltimoCardex())
            Next
            Assert.Contains("/v1/catalogos -- 401 -- Unauthorized", api.Log("AuthActivity.log"))
        End Using
    End Sub

    <Fact>
    Public Sub Modo_debug_autoriza_sin_token()
        ' The Debug key is turned on, so no token is sent and the cardex stores DEBUG MODE in the
        ' token column.
        Using api As New Api("Debug")
            Assert.Equal(HttpStatusCode.OK, api.Pedir("v1/catalogos").StatusCode)
            Assert.Equal("202|DEBUG MODE|3", api.UltimoCardex())
        End Using
    End Sub

    <Fact>
    Public Sub AuthUsers_rechaza_usuario_inactivo_y_base_ilegible()
        ' With AuthUsers on, each request also checks the user against the database.
        Using api As New Api("AuthUsers")
            Assert.Equal(HttpStatusCode.OK, api.Pedir("v1/catalogos", CStr(api.Token("ana", "secreto")("access_token"))).StatusCode)

            Dim token As String = CStr(api.Token("beto", "secreto")("access_token"))
            Dim resp = api.Pedir("v1/catalogos", token)
            Assert.Equal(HttpStatusCode.Unauthorized, resp.StatusCode)
            ' The rejection of the inactive user shows at request time, with invalid_grant in the
            ' body instead of the standard denial message.
            Assert.Equal("invalid_grant", CStr(JObject.Parse(Texto(resp))("error")))

            ' Overwriting the database with text makes the user check fail with 503 and
            ' sqlite_error, reusing the same token.
            File.WriteAllText(Path.Combine(api.Dir, "mandala.db"), "no es una base")
            resp = api.Pedir("v1/catalogos", token)
            Assert.Equal(HttpStatusCode.ServiceUnavailable, resp.StatusCode)
            Assert.Equal("sqlite_error", CStr(JObject.Parse(Texto(resp))("error")))
        End Using
    End Sub

    <Fact>
    Public Sub Swagger_documenta_las_rutas_con_los_filtros_y_el_host_del_cliente()
        Using api As New Api
            ' The swagger document is fetched without a token.
            Dim doc = JObject.Parse(Texto(api.Pedir("swagger/docs/v1")))
            Assert.Equal("/myapi", CStr(doc("basePath")))
            ' Property names are sorted so the comparison does not depend on document order.
            Assert.Equal({"/v1/catalogos", "/v1/ordenesdecompra"}, CType(doc("paths"), JObject).Properties().Select(Function(p) p.Name).OrderBy(Function(n) n))
            For Each ruta As JProperty In doc("paths")
                Assert.Equal({"application/json"}, ruta.Value("get")("produces").Values(Of String)())
                Assert.Equal({"400", "401", "403", "500"}, CType(ruta.Value("get")("responses"), JObject).Properties().Select(Function(p) p.Name).OrderBy(Function(n) n))
            Next

            ' The forwarded host holds a comma list, and only its first entry becomes the host.
            ' Port 443 with https is left off the host.
            doc = JObject.Parse(Texto(api.Pedir("swagger/docs/v1", encabezados:={"X-Forwarded-Host", "api.ejemplo.com, interno", "X-Forwarded-Proto", "https", "X-Forwarded-Port", "443"})))
            Assert.Equal("api.ejemplo.com", CStr(doc("host")))
            Assert.Equal("https", CStr(doc("schemes")(0)))

            doc = JObject.Parse(Texto(api.Pedir("swagger/docs/v1", encabezados:={"X-Forwarded-Host", "api.ejemplo.com", "X-Forwarded-Proto", "https", "X-Forwarded-Port", "8443"})))
            ' A non-default port such as 8443 is appended to the host.
            Assert.Equal("api.ejemplo.com:8443", CStr(doc("host")))
        End Using
    End Sub

End Class
