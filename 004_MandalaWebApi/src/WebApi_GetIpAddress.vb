Imports System.Web
Imports System.Security
Imports System.Text
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.ComponentModel.DataAnnotations
Imports System.Linq
Imports System.Security.Claims
Imports System.Security.Principal
Imports System.Web.Http.Controllers
Imports System.Web.Http
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Module WebApi_GetIpAddress


#Region "   -- IP Address Resolution Subs"

    ''' <summary>
    ''' Resolves the client IP for logging. It uses the first X-Forwarded-For entry when that server
    ''' variable is present, and UserHostAddress otherwise. An IPv6 address is swapped for an IPv4
    ''' address of the same host via DNS. The result is left-padded to 15 characters and also stored
    ''' in mIpaddr. Any exception sets both to the "xxx.xxx.xxx.xxx" placeholder.
    ''' </summary>
    Public Function GetIpAddress() As String
        Try

            Dim forward As String = HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            Dim remoteAddr As String = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
            ' hostAddress feeds only the debug line; the If substitutes an empty string so PadLeft
            ' is not called on Nothing.
            Dim hostAddress As String = If(forward, "")
            If mBolDebugLog Then WriteLog("IP ADDR: " + ipAddress.PadLeft(15) + " -- REMOTE_ADDR: " + remoteAddr.PadLeft(15) + " -- HTTP_X_FORWARDED_FOR: " + hostAddress.PadLeft(15) + ".", 0, Nothing)

            If IsNothing(forward) Then
                ipAddress = HttpContext.Current.Request.UserHostAddress
            Else
                ipAddress = HttpContext.Current.Request.Headers("X-Forwarded-For").Split(New Char() {","c}).FirstOrDefault()
            End If

            ' Returns without updating mIpaddr, so mIpaddr keeps whatever an earlier call stored.
            If ipAddress Is Nothing Then Return Nothing

            Dim addr As IPAddress = Nothing
            Net.IPAddress.TryParse(ipAddress, addr)

            If addr.AddressFamily = Sockets.AddressFamily.InterNetworkV6 Then
                ' GetHostEntry resolves the IPv6 address to its host, and First takes that host's
                ' first IPv4 address; if the host has none, First throws and the catch returns the
                ' placeholder.
                addr = Dns.GetHostEntry(addr).AddressList.First(Function(x) x.AddressFamily = Sockets.AddressFamily.InterNetwork)
            End If

            mIpaddr = addr.ToString.PadLeft(15)

            Return addr.ToString.PadLeft(15)

        Catch ex As Exception
            WriteLog("Error on GetIpAddress.", 3, ex)
            mIpaddr = "xxx.xxx.xxx.xxx"
            Return "xxx.xxx.xxx.xxx"
        End Try
    End Function

#End Region

End Module

Namespace Security
    ''' <summary>
    ''' Replaces Web API's AuthorizeAttribute within this namespace so that every request is
    ''' recorded through AddCardexTokens and WriteAuthActivityLog with an outcome code: 1 for
    ''' unauthenticated, 2 for forbidden, 3 for accepted. Rejected requests get a JSON body with a
    ''' Message field.
    ''' </summary>
    Public Class AuthorizeAttribute
        Inherits System.Web.Http.AuthorizeAttribute

        ''' <summary>
        ''' Picks the status from the OWIN identity: an unauthenticated caller gets 401, and an
        ''' authenticated caller who failed IsAuthorized gets 403.
        ''' </summary>
        Protected Overrides Sub HandleUnauthorizedRequest(actionContext As System.Web.Http.Controllers.HttpActionContext)
            If Not actionContext.Request.GetOwinContext().Request.User.Identity.IsAuthenticated Then

                ' The base call installs a default 401 response, which the assignment to
                ' actionContext.Response below overwrites with the JSON version.
                MyBase.HandleUnauthorizedRequest(actionContext)
                Dim headerValue As String = String.Empty
                With actionContext.Request
                    Dim headers As HttpRequestHeaders = .Headers
                    Dim methodvalue = .Method.ToString
                    If headers.Contains("Authorization") Then
                        headerValue = headers.GetValues("Authorization").FirstOrDefault()
                    End If
                    ' Turns "Bearer abc" into the raw token "abc" for logging; an absent header
                    ' leaves the empty string. Replace removes every occurrence, not only the
                    ' leading one.
                    If headerValue.StartsWith("Bearer ") Then headerValue = headerValue.Replace("Bearer ", "")

                    ' Each GetIpAddress call re-resolves the address and rewrites mIpaddr, so one
                    ' request resolves it twice: once trimmed for AddCardexTokens, once padded for
                    ' the log line.
                    AddCardexTokens(actionContext.Request.RequestUri.PathAndQuery, methodvalue, HttpStatusCode.Unauthorized, HttpStatusCode.Unauthorized.ToString, GetIpAddress.Trim, headerValue, 1)
                    WriteAuthActivityLog(GetIpAddress() & " -- " & mStrTokenUserName & " -- " & .RequestUri.PathAndQuery & " -- " & HttpStatusCode.Unauthorized & " -- " & HttpStatusCode.Unauthorized.ToString & " -- Authorization has been denied for this request.", 4, Nothing)
                    Dim bodyJson = JsonConvert.SerializeObject(New With {.Message = "Authorization has been denied for this request."})
                    actionContext.Response = New HttpResponseMessage() With {
                        .StatusCode = HttpStatusCode.Unauthorized,
                        .Content = New StringContent(bodyJson, Encoding.UTF8, "application/json")
                    }
                End With

            Else
                Dim headerValue = String.Empty
                With actionContext.Request
                    Dim headers As HttpRequestHeaders = .Headers
                    Dim methodvalue = .Method.ToString
                    If headers.Contains("Authorization") Then
                        headerValue = headers.GetValues("Authorization").FirstOrDefault()
                    End If
                    If headerValue.StartsWith("Bearer ") Then headerValue = headerValue.Replace("Bearer ", "")

                    ' Same recording as the 401 branch, but with Forbidden and outcome code 2.
                    AddCardexTokens(actionContext.Request.RequestUri.PathAndQuery, methodvalue, HttpStatusCode.Forbidden, HttpStatusCode.Forbidden.ToString, GetIpAddress.Trim, headerValue, 2)
                    WriteAuthActivityLog(GetIpAddress() & " -- " & mStrTokenUserName & " -- " & .RequestUri.PathAndQuery & " -- " & HttpStatusCode.Forbidden & " -- " & HttpStatusCode.Forbidden.ToString & " -- Client authenticated but does not have permission to access the requested resource.", 4, Nothing)
                    Dim bodyJson2 = JsonConvert.SerializeObject(New With {.Message = "Client authenticated but does not have permission to access the requested resource."})
                    actionContext.Response = New HttpResponseMessage() With {
                        .StatusCode = HttpStatusCode.Forbidden,
                        .Content = New StringContent(bodyJson2, Encoding.UTF8, "application/json")
                    }
                End With

            End If

        End Sub

        Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
            ' Stores the "user" claim in the shared mStrTokenUserName before any logging, so both
            ' branches can print it. The null-conditional chain yields Nothing when there is no
            ' principal, the identity is not a ClaimsIdentity, or the claim is missing.
            mStrTokenUserName = TryCast(actionContext.RequestContext.Principal?.Identity, ClaimsIdentity)?.FindFirst("user")?.Value
            ' IsAuthorized must run before the override check further down, because
            ' MyAuthorizeAttribute sets mBolAuthorizationOverride inside it.
            If Not IsAuthorized(actionContext) Then
                HandleUnauthorizedRequest(actionContext)

            Else
                Dim headerValue = String.Empty
                With actionContext.Request
                    Dim headers As HttpRequestHeaders = .Headers
                    Dim methodvalue = .Method.ToString
                    If headers.Contains("Authorization") Then
                        headerValue = headers.GetValues("Authorization").FirstOrDefault()
                    End If
                    If headerValue.StartsWith("Bearer ") Then headerValue = headerValue.Replace("Bearer ", "")
                    ' When IsAuthorized let the request through by override, the logged token is
                    ' replaced with "DEBUG MODE".
                    If mBolAuthorizationOverride Then headerValue = "DEBUG MODE"
                    ' The accepted path records status 202 but leaves actionContext.Response
                    ' unset, which lets the action run.
                    AddCardexTokens(actionContext.Request.RequestUri.PathAndQuery, methodvalue, HttpStatusCode.Accepted, HttpStatusCode.Accepted.ToString, GetIpAddress.Trim, headerValue, 3)
                    WriteAuthActivityLog(GetIpAddress() & " -- " & mStrTokenUserName & " -- " & .RequestUri.PathAndQuery & " -- " & HttpStatusCode.Accepted & " -- " & HttpStatusCode.Accepted.ToString, 1, Nothing)

                End With
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Lets every request through while GetDebugVar returns True, flagging this in
    ''' mBolAuthorizationOverride; otherwise it defers to the standard user and role check.
    ''' </summary>
    Public Class MyAuthorizeAttribute
        Inherits AuthorizeAttribute

        Protected Overrides Function IsAuthorized(actioncontext As System.Web.Http.Controllers.HttpActionContext) As Boolean
            ' Cleared on each call so an override from an earlier request does not mark this one
            ' as "DEBUG MODE".
            mBolAuthorizationOverride = False
            If GetDebugVar() Then
                mBolAuthorizationOverride = True
                Return True
            End If
            Return MyBase.IsAuthorized(actioncontext)
        End Function

    End Class

    Module UserAuthorization

        ''' <summary>
        ''' Builds a UserValidation from the principal's claims. With no claims, it returns an
        ''' Anonymous user with userid "999". Otherwise it reads the "user" claim and queries
        ''' QueryUserData unless both mBolAuthUsers and auth are False. A failed query gives a 503
        ''' "sqlite_error" response, and a valid value of empty or "0" gives 401 "invalid_grant".
        ''' Callers must send vRet.response whenever status is False.
        ''' </summary>
        Public Function ValidateUser(User As IPrincipal, request As HttpRequestMessage, strGUID As String, ip As String, Optional auth As Boolean = False) As UserValidation
            Dim vRet As New UserValidation
            Dim strUserId As String = String.Empty
            Dim identity As ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            Dim vData As New User_Data

            Try
                If identity.Claims.Count > 0 Then

                    If identity IsNot Nothing Then
                        strUserId = (From p As Claim In identity.Claims
                                    Where p.Type = "user"
                                    Select p).FirstOrDefault()?.Value
                    End If

                    ' Either mBolAuthUsers or the auth argument being True forces the lookup; only
                    ' when both are False is the claim accepted as is.
                    If mBolAuthUsers = False AndAlso auth = False Then
                        vData.user = strUserId
                        vData.status = True
                        vData.valid = "1"
                        vRet.status = True
                        vRet.user = vData
                        Return vRet
                    End If




                    vData = QueryUserData(strUserId, 0)

                    vRet.status = True
                    vRet.user = vData

                    ' status is set True just above and is reversed here and in the
                    ' inactive-account branch when a failure is found.
                    If vData.status = False Then
                        Dim err = New JSON_Token_ResponseError
                        err.error = "sqlite_error"
                        err.msg = vData.msg
                        WriteAuthActivityLog(ip & " -- " & strUserId & " -- " & err.error & " " & err.msg & " -- " & "SessionID: " & strGUID, 2, Nothing)
                        Dim bodyJson = JsonConvert.SerializeObject(err)
                        Dim response = request.CreateResponse(HttpStatusCode.ServiceUnavailable)

                        response.Content = New StringContent(bodyJson, Encoding.UTF8, "application/json")
                        ' Both error responses carry the request's own URI in the Location header.
                        response.Headers.Location = New Uri(request.RequestUri.ToString())

                        vRet.status = False
                        vRet.response = response

                        Return vRet

                    End If

                    ' Any value other than empty or "0" counts as active: "1" passes, "0" is
                    ' rejected.
                    If String.IsNullOrEmpty(vData.valid) OrElse vData.valid = "0" Then
                        Dim err = New JSON_Token_ResponseError
                        err.error = "invalid_grant"
                        err.msg = "Sorry your account is inactive. Please contact your administrator."
                        Dim bodyJson = JsonConvert.SerializeObject(err)
                        WriteAuthActivityLog(ip & " -- " & strUserId & " -- " & err.error & " " & err.msg & " -- " & "SessionID: " & strGUID, 4, Nothing)
                        Dim response = request.CreateResponse(HttpStatusCode.Unauthorized)

                        response.Content = New StringContent(bodyJson, Encoding.UTF8, "application/json")
                        response.Headers.Location = New Uri(request.RequestUri.ToString())


                        vRet.status = False
                        vRet.response = response
                        Return vRet
                    End If

                    Return vRet
                Else
                    ' Claim-less principals fall through to the final Return with this anonymous
                    ' record.
                    vData.status = True
                    vData.valid = "1"
                    vData.userid = "999"
                    vData.user = "Anonymous"
                    vRet.status = True
                    vRet.user = vData
                End If

            Catch ex As Exception
                ' The exception is logged and vRet is returned as it stood: status is False if no
                ' step had set it, but stays True if the failure came after it was set.
                WriteAuthActivityLog(ip & " -- " & strUserId & " -- " & "User Error! - ValidateUser ", 2, ex)
            End Try
            Return vRet
        End Function

    End Module

    ''' <summary>
    ''' Outcome of ValidateUser: user carries the account data, and response holds the ready error
    ''' reply when status is False.
    ''' </summary>
    Public Class UserValidation
        Public Property status As Boolean
        Public Property user As User_Data
        Public Property response As HttpResponseMessage

    End Class

    ''' <summary>
    ''' grant_type is the only member marked Required, and the other members default to "" or False,
    ''' so a body with only grant_type still binds.
    ''' </summary>
    Public Class AuthRequest
        Public Property username As String = ""
        Public Property password As String = ""
        <Required()> Public Property grant_type As String
        Public Property refresh_token As String = ""
        Public Property uploadReportsData As Boolean = False

    End Class

    ''' <summary>
    ''' IsValid and UserId are Integers here, while the response classes below carry isValid and
    ''' userid as strings.
    ''' </summary>
    Public Class Refresh_Token_Data
        Public Property Status As Boolean
        Public Property Msg As String
        Public Property RefreshToken As String
        Public Property UserId As Integer
        Public Property IsValid As Integer
        Public Property [Date] As Date
        Public Property Ip As String

    End Class

    Public Class Validate_Token_Post
        Public Property token As String

    End Class

    Public Class Validate_Token_Response
        Public Property msg As String
        Public Property isValid As String

    End Class

    Public Class Validate_Refresh_Token_Post
        Public Property refresh_token As String

    End Class

    ''' <summary>
    ''' All three members are strings, including the date, so any date formatting happens where this
    ''' object is filled.
    ''' </summary>
    Public Class Validate_Refresh_Token_Response
        Public Property userid As String
        Public Property isValid As String
        Public Property [date] As String

    End Class

    Public Class Auth_Response
        Public Property msg As String

    End Class

    Public Class ValidateUserClass
        Public Property user As String
        Public Property password As String

    End Class

End Namespace
