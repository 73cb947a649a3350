' Serves two authorized GET endpoints under the v1 route prefix, and each one answers with a fixed
' JSON message and logs the call. Each action times itself with a stopwatch and gathers the client
' IP, a fresh session GUID, the path and the verb. It passes the user, the request, the session ID
' and the IP to UserAuthorization.ValidateUser. A failed validation returns its prepared response
' at once and writes no log line. Otherwise the action builds a 200 response, counts its bytes and
' writes one line with the timing and the size.
Imports System.Web.Http
Imports System.Net.Http
Imports System.ComponentModel.DataAnnotations
Imports System.Net
Imports System.Web.Http.Description
Imports Newtonsoft.Json
Imports MandalaWebApi.Security
Imports Swagger.Net.Annotations
Imports System.Diagnostics
Imports System.Text





Namespace Controllers
    ''' <summary>
    ''' These class-level attributes apply to both actions: the SwaggerResponse entries document the
    ''' 401, 403, 400 and 500 replies, MyAuthorizeAttribute guards each call, and ShowInSwagger
    ''' keeps both paths in the filtered document.
    ''' </summary>
    <Swagger.Net.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized, "Ha sido negada esta solicitud por falta de autorizacion.")>
    <Swagger.Net.Annotations.SwaggerResponse(HttpStatusCode.Forbidden, "No tiene permisos para esta solicitud.")>
    <Swagger.Net.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, "Error en solicitud.")>
    <Swagger.Net.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, "Error interno de aplicacion.")>
    <MandalaWebApi.Security.MyAuthorizeAttribute()>
    <ShowInSwagger()>
    <RoutePrefix("v1")>
    Public Class OperacionController
        Inherits System.Web.Http.ApiController


        <HttpGet()>
        <Route("catalogos")>
        <SwaggerProduces("application/json")>
        Public Async Function GetCatalogos() As Task(Of IHttpActionResult)
            Dim mClock As New Stopwatch()
            mClock.Start()
            ' Stays -1 if counting fails.
            Dim mintResponseBytes As Integer = -1
            Dim mStrClientIP As String = WebApi_GetIpAddress.GetIpAddress()
            ' A new GUID is made on every call, so it ties the validation and the log line to this
            ' single request.
            Dim mStrSessionID As String = Guid.NewGuid.ToString
            Dim mStrMethodName As String = Me.ActionContext.Request.RequestUri.PathAndQuery
            Dim mStrHttpVerb As String = Me.ActionContext.Request.Method.ToString
            Dim mUserValidation As UserValidation = UserAuthorization.ValidateUser(Me.User, Me.Request, mStrSessionID, mStrClientIP, False)
            If Not mUserValidation.status Then
                Return Me.ResponseMessage(mUserValidation.response)
            End If


            Dim oReturn As HttpResponseMessage
            Await CompletedTask()
            ' This serializes to {"Message":"Ok"}, which is 16 characters.
            Dim mStrResp As String = JsonConvert.SerializeObject(New With {.Message = "Ok"})

            oReturn = Request.CreateResponse(HttpStatusCode.OK)
            oReturn.Content = New StringContent(mStrResp, Encoding.UTF8, "application/json")
            Try
                ' Every character is ASCII, so the ASCII count of 16 equals the number of UTF-8
                ' bytes actually sent.
                mintResponseBytes = Encoding.ASCII.GetByteCount(mStrResp)
            Catch ex As Exception

            End Try
            mClock.Stop()
            ' The elapsed time is zero-padded to 8 digits, so 42 ms prints as 00000042. The size
            ' uses group separators and is space-padded to 10 characters, so 16 prints as eight
            ' spaces followed by 16, and a failed count prints as -1.
            WriteLog("SessionID: " & mStrSessionID & " -- " & mStrClientIP & " -- " & "REQUEST " & mStrHttpVerb & " " & mStrMethodName & " " & CInt(oReturn.StatusCode) & " Time Elapsed: " + mClock.ElapsedMilliseconds.ToString.PadLeft(8, "0"c) + " ms size: " & mintResponseBytes.ToString("N0").PadLeft(10, " "c) & " bytes.", 1, Nothing)
            Return Me.ResponseMessage(oReturn)
        End Function

        <HttpGet()>
        <Route("ordenesdecompra")>
        <SwaggerProduces("application/json")>
        Public Async Function GetUsers() As Task(Of IHttpActionResult)
            Dim mClock As New Stopwatch()
            mClock.Start()
            Dim mintResponseBytes As Integer = -1
            Dim mStrClientIP As String = WebApi_GetIpAddress.GetIpAddress()
            Dim mStrSessionID As String = Guid.NewGuid.ToString
            Dim mStrMethodName As String = Me.ActionContext.Request.RequestUri.PathAndQuery
            Dim mStrHttpVerb As String = Me.ActionContext.Request.Method.ToString
            ' The last argument matches the one GetCatalogos passes, so both endpoints are
            ' validated the same way.
            Dim mUserValidation As UserValidation = UserAuthorization.ValidateUser(Me.User, Me.Request, mStrSessionID, mStrClientIP, False)
            If Not mUserValidation.status Then
                Return Me.ResponseMessage(mUserValidation.response)
            End If


            Dim oReturn As HttpResponseMessage
            Await CompletedTask()
            Dim mStrResp As String = JsonConvert.SerializeObject(New With {.Message = "Ok"})

            oReturn = Request.CreateResponse(HttpStatusCode.OK)
            oReturn.Content = New StringContent(mStrResp, Encoding.UTF8, "application/json")
            Try
                mintResponseBytes = Encoding.ASCII.GetByteCount(mStrResp)
            Catch ex As Exception

            End Try
            mClock.Stop()
            WriteLog("SessionID: " & mStrSessionID & " -- " & mStrClientIP & " -- " & "REQUEST " & mStrHttpVerb & " " & mStrMethodName & " " & CInt(oReturn.StatusCode) & " Time Elapsed: " + mClock.ElapsedMilliseconds.ToString.PadLeft(8, "0"c) + " ms size: " & mintResponseBytes.ToString("N0").PadLeft(10, " "c) & " bytes.", 1, Nothing)
            Return Me.ResponseMessage(oReturn)
        End Function


    End Class

End Namespace
