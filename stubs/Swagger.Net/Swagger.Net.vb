' Stand-in for the Swagger-Net package, which is not served: the document types, filter
' interfaces and annotations the Web API uses, and EnableSwagger, which serves at
' swagger/docs/{apiVersion} a document built from Web API's ApiExplorer (a path per route,
' its operation with produces, consumes and SwaggerResponse responses), then run through the
' registered operation and document filters.
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Description
Imports Newtonsoft.Json

Public Interface IDocumentFilter
    Sub Apply(swaggerDoc As SwaggerDocument, schemaRegistry As SchemaRegistry, apiExplorer As IApiExplorer)
End Interface

Public Interface IOperationFilter
    Sub Apply(operation As Operation, schemaRegistry As SchemaRegistry, apiDescription As ApiDescription)
End Interface

''' <summary>
''' This class is empty here; in Swagger-Net the schema registry builds and holds the model
''' definitions, so filters get no schemas from this stub.
''' </summary>
Public Class SchemaRegistry
End Class

Public Class Info
    Public Property version As String
    Public Property title As String
End Class

Public Class SwaggerDocument
    Public Property swagger As String = "2.0"
    Public Property info As Info
    Public Property host As String
    Public Property basePath As String
    Public Property schemes As IList(Of String)
    Public Property paths As IDictionary(Of String, PathItem) = New Dictionary(Of String, PathItem)
End Class

Public Class PathItem
    Public Property [get] As Operation
    Public Property put As Operation
    Public Property post As Operation
    Public Property delete As Operation
End Class

''' <summary>
''' Unlike the Swagger 2.0 operation object, which also has parameters and a summary, this stub's
''' operation has neither, so no parameters appear in its document.
''' </summary>
Public Class Operation
    Public Property tags As IList(Of String)
    Public Property operationId As String
    Public Property consumes As IList(Of String)
    Public Property produces As IList(Of String)
    Public Property responses As IDictionary(Of String, Response) = New Dictionary(Of String, Response)
End Class

Public Class Response
    Public Property description As String
End Class

Namespace Annotations
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, AllowMultiple:=True)>
    Public Class SwaggerResponseAttribute
        Inherits Attribute

        Public Sub New(statusCode As HttpStatusCode, description As String)
            Me.StatusCode = statusCode
            Me.Description = description
        End Sub

        Public ReadOnly Property StatusCode As HttpStatusCode
        Public ReadOnly Property Description As String
    End Class
End Namespace

Public Class SwaggerDocsConfig
    Friend Version As String, Title As String
    Friend RootUrlResolver As Func(Of HttpRequestMessage, String) = Function(req) req.RequestUri.GetLeftPart(UriPartial.Authority)
    Friend ReadOnly DocumentFilters As New List(Of IDocumentFilter)
    Friend ReadOnly OperationFilters As New List(Of IOperationFilter)

    Public Sub SingleApiVersion(version As String, title As String)
        Me.Version = version
        Me.Title = title
    End Sub

    Public Sub RootUrl(resolver As Func(Of HttpRequestMessage, String))
        RootUrlResolver = resolver
    End Sub

    Public Sub DocumentFilter(Of T As {IDocumentFilter, New})()
        DocumentFilters.Add(New T)
    End Sub

    Public Sub OperationFilter(Of T As {IOperationFilter, New})()
        OperationFilters.Add(New T)
    End Sub
End Class

Public Module SwaggerExtensions

    ''' <summary>
    ''' In Swagger-Net, EnableSwagger returns a configuration used to enable the swagger UI; this
    ''' stub returns nothing and serves only the JSON document.
    ''' </summary>
    <Extension>
    Public Sub EnableSwagger(config As HttpConfiguration, configure As Action(Of SwaggerDocsConfig))
        Dim docs As New SwaggerDocsConfig
        configure(docs)
        config.Routes.MapHttpRoute("swagger_docs", "swagger/docs/{apiVersion}", Nothing, Nothing, New SwaggerDocsHandler(config, docs))
    End Sub

    <Extension>
    Public Function GetControllerAndActionAttributes(Of T As Class)(apiDescription As ApiDescription) As IEnumerable(Of T)
        Dim action = apiDescription.ActionDescriptor
        Return action.ControllerDescriptor.GetCustomAttributes(Of T)().Concat(action.GetCustomAttributes(Of T)())
    End Function

    <Extension>
    Public Function RelativePathSansQueryString(apiDescription As ApiDescription) As String
        Return apiDescription.RelativePath.Split("?"c)(0)
    End Function

End Module

Friend Class SwaggerDocsHandler
    Inherits HttpMessageHandler

    Private ReadOnly config As HttpConfiguration, docs As SwaggerDocsConfig

    Public Sub New(config As HttpConfiguration, docs As SwaggerDocsConfig)
        Me.config = config
        Me.docs = docs
    End Sub

    Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
        If Not String.Equals(request.GetRouteData().Values("apiVersion")?.ToString(), docs.Version, StringComparison.OrdinalIgnoreCase) Then
            Return Task.FromResult(request.CreateResponse(HttpStatusCode.NotFound))
        End If

        Dim root As New Uri(docs.RootUrlResolver(request))
        Dim doc As New SwaggerDocument With {
            .info = New Info With {.version = docs.Version, .title = docs.Title},
            .host = root.Authority, .basePath = root.AbsolutePath, .schemes = {root.Scheme}}
        Dim explorer = config.Services.GetApiExplorer()
        Dim registry As New SchemaRegistry

        For Each api In explorer.ApiDescriptions
            Dim op As New Operation With {
                .tags = {api.ActionDescriptor.ControllerDescriptor.ControllerName},
                .operationId = api.ActionDescriptor.ControllerDescriptor.ControllerName & "_" & api.ActionDescriptor.ActionName,
                .consumes = api.SupportedRequestBodyFormatters.SelectMany(Function(f) f.SupportedMediaTypes).Select(Function(m) m.MediaType).Distinct().ToList(),
                .produces = api.SupportedResponseFormatters.SelectMany(Function(f) f.SupportedMediaTypes).Select(Function(m) m.MediaType).Distinct().ToList()}
            For Each attr In api.GetControllerAndActionAttributes(Of Annotations.SwaggerResponseAttribute)()
                op.responses(CInt(attr.StatusCode).ToString()) = New Response With {.description = attr.Description}
            Next
            For Each filtro In docs.OperationFilters
                filtro.Apply(op, registry, api)
            Next

            Dim path As String = "/" & api.RelativePathSansQueryString()
            Dim item As PathItem = Nothing
            If Not doc.paths.TryGetValue(path, item) Then
                item = New PathItem
                doc.paths.Add(path, item)
            End If
            Select Case api.HttpMethod.Method
                Case "GET" : item.get = op
                Case "PUT" : item.put = op
                Case "POST" : item.post = op
                Case "DELETE" : item.delete = op
            End Select
        Next

        For Each filtro In docs.DocumentFilters
            filtro.Apply(doc, registry, explorer)
        Next

        Dim json As String = JsonConvert.SerializeObject(doc, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        Return Task.FromResult(New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(json, Encoding.UTF8, "application/json")})
    End Function

End Class
