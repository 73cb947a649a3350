' Two operation filters let an action override the content types that Swagger lists for it. Each
' attribute stores the strings passed to its constructor. When the attribute is present, the
' matching filter replaces the operation's produces or consumes list with those strings. Without
' it, the generated list is left as it is. ShowInSwaggerAttribute has no members and serves only
' as the marker that ShowInSwaggerAttributeFilter looks for.
Imports System.Web.Http

Public Class Produces
    Implements Swagger.Net.IOperationFilter

    Public Sub Apply(operation As Swagger.Net.Operation, schemaRegistry As Swagger.Net.SchemaRegistry, apiDescription As Description.ApiDescription) Implements Swagger.Net.IOperationFilter.Apply
        Dim attributes = apiDescription.GetControllerAndActionAttributes(Of SwaggerProducesAttribute)()
        ' AttributeUsage limits the attribute to methods, and AllowMultiple keeps its default of
        ' False, so an action carries at most one instance and SingleOrDefault never meets two.
        Dim attr = attributes.SingleOrDefault()

        If attr IsNot Nothing Then
            operation.produces.Clear()
            operation.produces = attr.ContentTypes.ToList()
        End If
    End Sub
End Class

Public Class Consumes
    Implements Swagger.Net.IOperationFilter

    Public Sub Apply(operation As Swagger.Net.Operation, schemaRegistry As Swagger.Net.SchemaRegistry, apiDescription As Description.ApiDescription) Implements Swagger.Net.IOperationFilter.Apply
        Dim attributes = apiDescription.GetControllerAndActionAttributes(Of SwaggerConsumesAttribute)()
        ' The same single-instance rule as in Produces holds here, since SwaggerConsumesAttribute
        ' is also restricted to methods.
        Dim attr = attributes.SingleOrDefault()

        If attr IsNot Nothing Then
            operation.consumes.Clear()
            operation.consumes = attr.ContentTypes.ToList()
        End If
    End Sub
End Class

<AttributeUsage(AttributeTargets.Method)>
Public Class SwaggerConsumesAttribute
    Inherits Attribute

    Private _ContentTypes As IEnumerable(Of String)
    ''' <summary>
    ''' ParamArray lets callers list the types inline, so SwaggerConsumes("application/json") stores
    ''' a one-element array.
    ''' </summary>
    Public Sub New(ParamArray contentTypes As String())
        _ContentTypes = contentTypes
    End Sub

    Public ReadOnly Property ContentTypes As IEnumerable(Of String)
        Get
            Return _ContentTypes
        End Get
    End Property
End Class

<AttributeUsage(AttributeTargets.Method)>
Public Class SwaggerProducesAttribute
    Inherits Attribute

    Private _ContentTypes As IEnumerable(Of String)
    Public Sub New(ParamArray contentTypes As String())
        _ContentTypes = contentTypes
    End Sub

    Public ReadOnly Property ContentTypes As IEnumerable(Of String)
        Get
            Return _ContentTypes
        End Get
    End Property
End Class

''' <summary>
''' It has no AttributeUsage, so it can be placed on a class, as OperacionController does, or on an
''' action.
''' </summary>
Public Class ShowInSwaggerAttribute
    Inherits Attribute
End Class
