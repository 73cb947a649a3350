Imports System.Reflection
Imports Newtonsoft.Json.Linq

Public Class InitTests

    <Fact>
    Public Sub CreateShortCut_escribe_el_acceso_directo_o_devuelve_False()
        ' A fresh copy of bin, so the shortcut is written into a temp folder.
        Dim dir As String = Copiar(Path.Combine(Repo, "bin"))
        ' Loads the Init assembly by name and gets the shared CreateShortCut method; Invoke with
        ' Nothing as the instance calls it statically.
        Dim crear = Assembly.Load("Init").GetType("Init.Module1").GetMethod("CreateShortCut")
        Dim destino As String = Path.Combine(dir, "TicketsPOST.exe")

        ' The folder argument ends with a separator, and the shortcut file is named from the third
        ' argument plus .lnk. The call returns True here.
        Assert.True(crear.Invoke(Nothing, {destino, dir & Path.DirectorySeparatorChar, "Tickets_Cfg"}))
        ' The .lnk written in this environment is plain text with one key=value per line, so the
        ' lines can be matched exactly.
        Dim lineas = File.ReadAllLines(Path.Combine(dir, "Tickets_Cfg.lnk"))
        Assert.Contains("TargetPath=" & destino, lineas)
        Assert.Contains("WorkingDirectory=" & dir, lineas)

        ' A folder that does not exist makes the method return False instead of throwing.
        Assert.False(crear.Invoke(Nothing, {destino, Path.Combine(dir, "no_existe") & Path.DirectorySeparatorChar, "Tickets_Cfg"}))
    End Sub

End Class

Public Class AuditoriaTests

    <Fact>
    Public Sub Publica_la_auditoria_de_ayer_del_establecimiento()
        ' The receiver must exist first, because PrepararBin writes its Uri into the ini.
        Using r As New Receptor
            Dim dir As String = PrepararBin(r)
            Ejecutar(Path.Combine(dir, "AuditoriaPOST.exe"), "")

            ' Single also asserts that exactly one POST reached the receiver.
            Dim aud = r.Recibidos().Single()
            Assert.Equal("/auditoria", aud(0))
            ' Expected figures come from the stub database for yesterday. DeepEquals compares
            ' token types, so the establishment must be the string "999" and the counts must be
            ' numbers. Passing aud(1) as the message shows the received body on failure.
            Dim esperada = New JObject From {{"establecimiento", "999"}, {"fecha", Date.Today.AddDays(-1).ToString("yyyyMMdd")},
                                             {"tickets", 1}, {"cancelados", 1}, {"total", 120.5}}
            Assert.True(JToken.DeepEquals(esperada, JObject.Parse(aud(1))), aud(1))
        End Using
    End Sub

    <Fact>
    Public Sub Registra_error_del_receptor_auditoria_mala_y_configuracion_faltante()
        Using r As New Receptor
            Dim dir As String = PrepararBin(r)
            Dim ini As String = Path.Combine(dir, "LordaTec.ini")
            Dim exe As String = Path.Combine(dir, "AuditoriaPOST.exe")

            ' Routing the audit to /nada makes the receiver answer NotFound, which the program
            ' writes to the log.
            File.WriteAllText(ini, File.ReadAllText(ini).Replace("/auditoria", "/nada"))
            Ejecutar(exe, "")
            Assert.Contains("Error POST file, NotFound", Bitacora(dir))

            ' Instancia now names a folder, so the database cannot be read and building the JSON
            ' fails.
            File.WriteAllText(ini, File.ReadAllText(ini).Replace("Instancia=pdv.db", "Instancia=" & dir))
            Ejecutar(exe, "")
            Assert.Contains("Error JSON File, ", Bitacora(dir))

            '// Sin pantalla el mensaje no se muestra; la linea queda en la bitacora.
            File.Delete(ini)
            Ejecutar(exe, "", display:=False)
            Assert.Contains("Error reading IniFile.", Bitacora(dir))
            ' None of the three runs left a saved POST, not even the request sent to /nada.
            Assert.Empty(r.Recibidos())
        End Using
    End Sub

End Class
