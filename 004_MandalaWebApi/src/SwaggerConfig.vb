Imports System.Web.Http
Imports Swagger.Net

Public Module SwaggerConfig

    ''' <summary>
    ''' Filters run in the order they are added: document filters act on the whole document, and
    ''' operation filters act on each operation.
    ''' </summary>
    Public Sub Register(ByVal config As HttpConfiguration)
        config.EnableSwagger(Sub(c)
                                 c.SingleApiVersion("v1", "MandalaWebApi")
                                 c.RootUrl(Function(req) req.ComputeHostAsSeenByOriginalClient())
                                 c.DocumentFilter(Of ShowInSwaggerAttributeFilter)()
                                 c.DocumentFilter(Of ChangeBasepathFilter)()
                                 c.OperationFilter(Of Produces)()
                                 c.OperationFilter(Of Consumes)()
                             End Sub)
    End Sub

End Module
