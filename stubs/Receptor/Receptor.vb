' Stand-in for the server that receives tickets and audits (the UriTickets and UriAuditoria
' settings). Listens on 127.0.0.1 (port from the first argument, 8085 by default), accepts a
' POST under /tickets or /auditoria, keeps each body in the Recibidos folder beside it and
' answers with the path and size of what it got; any other path gets 404.
Imports System.IO
Imports System.Net
Imports System.Text

Module Receptor

    Sub Main(args As String())
        Dim puerto As String = If(args.Length > 0, args(0), "8085")
        Dim carpeta As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Recibidos")
        Directory.CreateDirectory(carpeta)

        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & puerto & "/")
        listener.Start()
        Console.WriteLine("Receptor escuchando en http://127.0.0.1:" & puerto & "/")

        Do
            Dim ctx = listener.GetContext()
            Dim ruta As String = ctx.Request.Url.AbsolutePath
            Dim respuesta As String
            If ctx.Request.HttpMethod = "POST" AndAlso (ruta.StartsWith("/tickets") OrElse ruta.StartsWith("/auditoria")) Then
                Dim cuerpo As String = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
                Dim nombre As String = Path.Combine(carpeta, DateTime.Now.ToString("yyyyMMddHHmmssfff"))
                File.WriteAllText(nombre & ".json", cuerpo)
                File.WriteAllText(nombre & ".ruta", ruta)
                respuesta = "{""Message"":""Recibido " & ruta & ", " & Encoding.UTF8.GetByteCount(cuerpo) & " bytes""}"
                ctx.Response.StatusCode = 200
            Else
                respuesta = "{""Message"":""No existe " & ruta & """}"
                ctx.Response.StatusCode = 404
            End If
            Console.WriteLine(ctx.Request.HttpMethod & " " & ruta & " " & ctx.Response.StatusCode)
            Dim datos = Encoding.UTF8.GetBytes(respuesta)
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(datos, 0, datos.Length)
            ctx.Response.Close()
        Loop
    End Sub

End Module
