Imports System.Security.Claims
Imports System.Web.Http
Imports Microsoft.Owin
Imports Microsoft.Owin.Security.OAuth
Imports Owin

''' <summary>
''' OWIN start: tokens at /token (password grant against the users table), bearer
''' authentication, then Web API with its attribute routes and the swagger document.
''' </summary>
Public Class Startup

    ''' <summary>
    ''' Order matters here: the token server and bearer authentication are registered before Web
    ''' API, so a request has its bearer identity set before it reaches a controller.
    ''' </summary>
    Public Sub Configuration(ByVal app As IAppBuilder)
        ' Tokens issued at /token last 8 hours, and AllowInsecureHttp lets this endpoint answer
        ' over plain HTTP.
        app.UseOAuthAuthorizationServer(New OAuthAuthorizationServerOptions With {
            .TokenEndpointPath = New PathString("/token"),
            .AccessTokenExpireTimeSpan = TimeSpan.FromHours(8),
            .AllowInsecureHttp = True,
            .Provider = New AuthProvider})
        ' With default options, the bearer middleware reads tokens with the app's data protection
        ' provider, the same provider the token server uses to issue them.
        app.UseOAuthBearerAuthentication(New OAuthBearerAuthenticationOptions)

        Dim config As New HttpConfiguration
        config.MapHttpAttributeRoutes()
        SwaggerConfig.Register(config)
        app.UseWebApi(config)
    End Sub

End Class

Public Class AuthProvider
    Inherits OAuthAuthorizationServerProvider

    Public Overrides Function ValidateClientAuthentication(context As OAuthValidateClientAuthenticationContext) As Task
        ' Any client is validated, so only the user name and password decide whether a token is
        ' issued.
        context.Validated()
        Return Task.FromResult(0)
    End Function

    Public Overrides Function GrantResourceOwnerCredentials(context As OAuthGrantResourceOwnerCredentialsContext) As Task
        ' A missing password is passed as an empty string, so the hash in ValidateUserPassword
        ' never gets Nothing.
        If ValidateUserPassword(New Security.ValidateUserClass With {.user = context.UserName, .password = If(context.Password, "")}) Then
            Dim identity As New ClaimsIdentity(context.Options.AuthenticationType)
            ' The token carries only the user name, as a claim named "user".
            identity.AddClaim(New Claim("user", context.UserName))
            context.Validated(identity)
        Else
            ' With invalid_grant, the token endpoint answers with an OAuth error instead of a
            ' token.
            context.SetError("invalid_grant", "Usuario o contraseña incorrectos.")
        End If
        Return Task.FromResult(0)
    End Function

End Class
