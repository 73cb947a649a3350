Imports System.Reflection
Imports System.Windows.Forms
Imports LordaTec_Dll
Imports Microsoft.Win32.TaskScheduler
Imports Newtonsoft.Json.Linq
Imports TicketsPOST

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own receiver and bin copy, and
''' Dispose stops that receiver.
''' </summary>
Public Class TicketsTests
    Implements IDisposable

    Private ReadOnly r As New Receptor
    ''' <summary>
    ''' Declared after r on purpose: initializers run in order and PrepararBin reads r.Uri.
    ''' </summary>
    Private ReadOnly dir As String = PrepararBin(r)

    Public Sub New()
        ' Shared globals point FrmMain at this test's copy. Because they are shared, the assembly
        ' turns off parallel test runs.
        mPathAppDocs = dir & Path.DirectorySeparatorChar
        mPathINIFile = Path.Combine(dir, "LordaTec.ini")
        Dim tareas As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tasks")
        ' A Tasks folder left under the test output folder by an earlier test is removed, so each
        ' test starts with no scheduled task.
        If Directory.Exists(tareas) Then Directory.Delete(tareas, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        r.Dispose()
    End Sub

    Private Function Abrir() As FrmMain
        Dim f As New FrmMain
        ' Show raises Load, which reads the ini and the task state into the text boxes before any
        ' assertion.
        f.Show()
        Return f
    End Function

    <Fact>
    Public Sub Abre_con_la_configuracion_y_la_tarea()
        Using f = Abrir()
            Assert.Equal("999", f.TxbSucursal.Text)
            Assert.Equal(r.Uri & "/tickets", f.TxbUri.Text)
            Assert.Contains("Datos leidos correctamente.", f.TxbTask.Text)
            Assert.Contains("No se encuentra tarea programada", f.TxbTask.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Grabar_guarda_los_campos_y_conserva_los_demas()
        Using f = Abrir()
            f.TxbSucursal.Text = "101"
            f.TxbToken.Text = "xyz"
            ' PerformClick runs the Save handler synchronously, so its message is already in
            ' TxbTask.
            f.BtnSave.PerformClick()
            Assert.Contains("Datos grabados correctamente.", f.TxbTask.Text)
        End Using
        Dim ini = File.ReadAllLines(mPathINIFile)
        Assert.Contains("Establecimiento=101", ini)
        Assert.Contains("TokenTickets=xyz", ini)
        ' UriAuditoria is not edited on the form but must survive the save unchanged.
        Assert.Contains("UriAuditoria=" & r.Uri & "/auditoria", ini)
    End Sub

    <Fact>
    Public Sub Enviar_escribe_y_publica_los_tickets_de_hoy()
        Using f = Abrir()
            f.BtnSend.PerformClick()
            Assert.StartsWith("POSTED ", f.TxbTask.Text)
            Assert.Contains("Recibido /tickets", f.TxbTask.Text)
        End Using
        Dim envio = r.Recibidos().Single()
        ' The sent body must equal the Data/tickets.json written in the copy; the stub holds one
        ' ticket for today, numbered 3.
        Assert.Equal(File.ReadAllText(Path.Combine(dir, "Data", "tickets.json")), envio(1))
        Assert.Equal(3, CInt(JArray.Parse(envio(1)).Single()("numero")))
    End Sub

    <Fact>
    Public Sub Enviar_con_token_con_error_del_receptor_y_con_base_mala()
        ' The ini now holds the key twice, and the route assertion below needs the appended True
        ' to take effect.
        File.AppendAllText(mPathINIFile, "TokenMandala=True" & vbLf)
        Using f = Abrir()
            f.BtnSend.PerformClick()
            ' With the key on, the TokenTickets value abc is appended to the route after
            ' /X-API-KEY/.
            Assert.Equal("/tickets/X-API-KEY/abc", r.Recibidos().Single()(0))

            ' The next sends use the form's fields, not the ini.
            f.TxbUri.Text = r.Uri & "/nada"
            f.BtnSend.PerformClick()
            Assert.StartsWith("Error POSTING file: ", f.TxbTask.Text)

            ' Pointing the server field at a folder makes generation fail before any POST.
            f.TxbSvrSql.Text = dir
            f.BtnSend.PerformClick()
            Assert.StartsWith("Error Generating file: ", f.TxbTask.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Dia_elegido_se_publica_y_Cancelar_no_envia()
        Dim ayer As Date = Date.Today.AddDays(-1)
        Dim aceptar As Boolean = True
        ' BtnDiasAnt opens FrmDate modally and PerformClick blocks. Application.Idle still fires
        ' inside the modal loop, so this handler sets yesterday's date and answers the dialog.
        ' ToList copies OpenForms so closing a form does not alter the collection being iterated.
        Dim responder As EventHandler = Sub()
                                            For Each d In Application.OpenForms.OfType(Of FrmDate)().ToList()
                                                d.DtpFecha.Value = ayer
                                                If aceptar Then d.BtnAceptar.PerformClick() Else d.BtnCancelar.PerformClick()
                                            Next
                                        End Sub
        AddHandler Application.Idle, responder
        Try
            Using f = Abrir()
                f.BtnDiasAnt.PerformClick()
                ' The second dialog is cancelled; the Single below proves it sent nothing.
                aceptar = False
                f.BtnDiasAnt.PerformClick()
            End Using
        Finally
            ' Removed in Finally so the handler cannot answer dialogs in later tests.
            RemoveHandler Application.Idle, responder
        End Try
        Dim envio = r.Recibidos().Single()
        ' A chosen day is written to tickets_yyyyMMdd.json, and the stub has two tickets for
        ' yesterday.
        Assert.Equal(File.ReadAllText(Path.Combine(dir, "Data", "tickets_" & ayer.ToString("yyyyMMdd") & ".json")), envio(1))
        Assert.Equal(2, JArray.Parse(envio(1)).Count)
    End Sub

    <Fact>
    Public Sub Crear_tarea_la_registra_y_un_nuevo_inicio_la_muestra()
        Using f = Abrir()
            f.NUpDw.Value = 15
            f.BtnCrear.PerformClick()
            Assert.Contains("se repite cada 15 minutos", f.TxbTask.Text)
        End Using
        ' A second form reads the task back from the scheduler, proving it was stored and not just
        ' displayed.
        Using f = Abrir()
            Assert.Contains("se repite cada 15 minutos", f.TxbTask.Text)
        End Using
        ' The scheduled task named TicketsPOST must run the exe with /post, the same headless mode
        ' tested last.
        Dim accion = New TaskService().GetFolder("\").Tasks.Single(Function(t) t.Name = "TicketsPOST").Definition.Actions(0)
        Assert.Equal("/post", accion.Arguments)
        Assert.EndsWith("TicketsPOST.exe", accion.Path)
    End Sub

    <Fact>
    Public Sub Doble_clic_en_Minutos_abre_el_administrador_de_tareas()
        Dim salida As New StringWriter, anterior = Console.Out
        Console.SetOut(salida)
        Try
            Using f = Abrir()
                ' OnDoubleClick is protected, so it is called through reflection on Label29 to
                ' raise DoubleClick without a mouse. Only the text written to Console.Out is
                ' checked.
                GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.Label29, {EventArgs.Empty})
            End Using
        Finally
            Console.SetOut(anterior)
        End Try
        Assert.Contains("Administrador de tareas", salida.ToString)
    End Sub

    <Fact>
    Public Sub Post_envia_los_tickets_de_hoy_y_termina()
        ' /post sends today's tickets without opening the form and exits; Ejecutar waits up to 60
        ' seconds.
        Ejecutar(Path.Combine(dir, "TicketsPOST.exe"), "/post")
        Assert.Equal("/tickets", r.Recibidos().Single()(0))
    End Sub

End Class
