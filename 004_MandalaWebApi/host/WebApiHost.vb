' Does IIS's part here: starts the Web API's OWIN Startup on HttpListener at the URL of the
' first argument, or of the Url setting. Katana's default data protection (DPAPI) does not
' load under Mono, so tokens are protected with System.Web's MachineKey instead.
Imports System.Configuration
Imports System.Security.Principal
Imports Microsoft.Owin
Imports System.Web.Security
Imports Microsoft.Owin.Hosting
Imports Microsoft.Owin.Security.DataProtection
Imports Owin

Module WebApiHost

    Sub Main(args As String())
        Dim url As String = If(args.Length > 0, args(0), ConfigurationManager.AppSettings("Url"))
        Using WebApp.Start(url, Sub(app)
                                    app.SetDataProtectionProvider(New MachineKeyProtectionProvider)
                                    ' Like IIS, an anonymous request gets an unauthenticated user.
                                    AppBuilderUseExtensions.Use(app,
                                        Function(ctx As IOwinContext, siguiente As Func(Of Task))
                                            If ctx.Request.User Is Nothing Then ctx.Request.User = New GenericPrincipal(New GenericIdentity(""), Nothing)
                                            Return siguiente()
                                        End Function)
                                    Call New MandalaWebApi.Startup().Configuration(app)
                                End Sub)
            Console.WriteLine("MandalaWebApi en " & url)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

End Module

Class MachineKeyProtectionProvider
    Implements IDataProtectionProvider, IDataProtector

    Private purposes As String() = {}

    Public Function Create(ParamArray purposes As String()) As IDataProtector Implements IDataProtectionProvider.Create
        Return New MachineKeyProtectionProvider With {.purposes = purposes}
    End Function

    Public Function Protect(userData As Byte()) As Byte() Implements IDataProtector.Protect
        Return MachineKey.Protect(userData, purposes)
    End Function

    Public Function Unprotect(protectedData As Byte()) As Byte() Implements IDataProtector.Unprotect
        Return MachineKey.Unprotect(protectedData, purposes)
    End Function

End Class
