Imports System.Web.Http
Imports System.Net.Http
Imports System.Web.Http.Controllers
Imports System.Security.Principal
Imports Newtonsoft.Json

''' <summary>
''' Allowed only once on a class, and carries a single controller name.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
Public Class SwaggerControllerNameAttribute
    Inherits Attribute

    Public Sub New(ctrlrName As String)
        ' Null and empty names both throw ArgumentNullException, so every constructed attribute
        ' holds a non-empty name.
        If String.IsNullOrEmpty(ctrlrName) Then Throw New ArgumentNullException("ctrlrName")

        ControllerName = ctrlrName
    End Sub

    Public Property ControllerName As String
End Class
