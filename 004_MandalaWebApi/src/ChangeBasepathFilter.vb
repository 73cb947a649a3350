' Two Swagger document filters rewrite the table of generated paths. ShowInSwaggerAttributeFilter
' keeps only the paths of actions whose controller or action carries ShowInSwaggerAttribute.
' ChangeBasepathFilter sets the document base path and strips that prefix from each path key.
Imports System.Web.Http.Description
Imports Swagger.Net

Public Class ShowInSwaggerAttributeFilter
    Implements IDocumentFilter

    Public Sub Apply(ByVal swaggerDoc As Swagger.Net.SwaggerDocument, schemaRegistry As SchemaRegistry, apiExplorer As IApiExplorer) Implements IDocumentFilter.Apply
        Dim apis As System.Collections.ObjectModel.Collection(Of ApiDescription) = apiExplorer.ApiDescriptions
        Dim filteredApis As IEnumerable(Of ApiDescription) = apis.Where(Function(a) a.GetControllerAndActionAttributes(Of ShowInSwaggerAttribute).Any())

        ' The copy is taken before Clear so that the original entries can still be looked up after
        ' the live table is emptied.
        Dim paths = New Dictionary(Of String, PathItem)(swaggerDoc.paths)

        swaggerDoc.paths.Clear()
        For Each apiDescription As ApiDescription In filteredApis
            Dim path As String = "/" & apiDescription.RelativePathSansQueryString()
            ' Several actions can share one path, such as a GET and a POST on "/v1/catalogos", so
            ' ContainsKey stops the second one from adding the path again.
            If paths.Any(Function(p) p.Key = path) AndAlso Not swaggerDoc.paths.ContainsKey(path) Then
                Dim pathEntry = paths.FirstOrDefault(Function(p) p.Key = path)
                swaggerDoc.paths.Add(pathEntry)
            End If
        Next
    End Sub
End Class

Public Class ChangeBasepathFilter
    Implements IDocumentFilter
    Public Sub Apply(ByVal swaggerDoc As Swagger.Net.SwaggerDocument, schemaRegistry As SchemaRegistry, apiExplorer As IApiExplorer) Implements IDocumentFilter.Apply
        ' Change the basepath to something more desireable.
        swaggerDoc.basePath = "/myapi"

        ' ToList takes a snapshot first, because removing and adding keys while enumerating the
        ' live dictionary would throw.
        For Each path In swaggerDoc.paths.ToList()
            swaggerDoc.paths.Remove(path.Key)
            swaggerDoc.paths.Add(path.Key.Replace(swaggerDoc.basePath, String.Empty), path.Value)
        Next
    End Sub
End Class
