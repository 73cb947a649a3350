Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json
Imports System.Reflection
Imports Microsoft.Win32.TaskScheduler
Imports LordaTec_Dll

''' <summary>
''' Lets an operator edit connection settings, register a Windows scheduled task that reruns this
''' program, and generate and POST the day's tickets as JSON. On load, the INI file fills the shared
''' m-prefixed settings. A "/p" command-line argument sends today's file and exits without showing
''' the form. SaveIni copies the text boxes back into those settings and writes them before every
''' send, so SendFile uses what is on screen. SendFile gets JSON from PdvTickets, writes it under
''' mPathAppDocs\Data and posts it. Create_task registers the scheduled task under strNombreTarea,
''' and List_task looks it up by that same name.
''' </summary>
Public Class FrmMain

    Private ts As New TaskService
    Private strNombreTarea As String = "TicketsPOST"
    Dim taskStartTime As DateTime

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        RunningSystem = "Tickets"

        Dim MiResp1 As String = String.Empty
        Dim MiResp2 As String = String.Empty

        '//Pone las variables en control default
        NUpDw.Value = 10
        TxbTask.Clear()

        ' The settings read here fill the text boxes below and are used by any send triggered from
        ' the command line.
        If ReadIniFile(mPathINIFile, False) Then
            MiResp1 = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos leidos correctamente."

            '// Checa si se ejecuto con el paramentro /p para postear el file de tickets de hoy
            For index = 0 To Environment.GetCommandLineArgs().Count - 1
                ' The scheduled task built in Create_task passes "/post", which also starts with
                ' "/p", so each scheduled run takes this branch: it sends today's tickets with the
                ' plain file name and then asks the application to exit.
                If Environment.GetCommandLineArgs()(index).StartsWith("/p") Then
                    mTicketDate = False
                    SendFile("today")
                    Application.Exit()
                End If
            Next

            TxbSucursal.Text = mStrEstablecimiento
            TxbSvrSql.Text = mStrPdvSvrSQL
            TxbUri.Text = mStrUriTickets
            TxbToken.Text = mStrTokenTickets

            MiResp2 = List_task()

        Else
            WriteActivityLog("Error reading IniFile.", VarsSubs.Targets.File, Nothing)
            MsgBox("Error leyendo configuracion!.")
            ' The form is closed from its own Load handler when configuration cannot be read,
            ' because no send can work without it.
            Me.Close()
        End If

        TxbTask.Text = MiResp1 & vbCrLf & MiResp2

    End Sub

    ''' <summary>
    ''' Returns a status line for the UI that shows the first trigger of the task named
    ''' strNombreTarea in the root folder, or a "not found" text. Any exception, including one from
    ''' a matching task that has no triggers, is returned as its message instead of being raised.
    ''' </summary>
    Public Function List_task() As String

        Dim MiResp As String = String.Empty

        Try

            Dim runningFolder As TaskFolder = ts.GetFolder("\")
            MiResp = "Datos de tarea programada: ( No se encuentra tarea programada )"
            For Each oTask As Microsoft.Win32.TaskScheduler.Task In runningFolder.Tasks
                If oTask.Name = strNombreTarea Then
                    MiResp = "Datos de tarea programada: ( " & oTask.Definition.Triggers(0).ToString & " )"
                    Exit For
                End If
            Next

        Catch ex As Exception

            MiResp = ex.Message

        End Try

        Return MiResp

    End Function

    Public Sub Create_task()

        Try

            ' The NUpDw value is used both as the delay to the first run and as the repeat
            ' interval. For example, 10 gives a first run 10 minutes from now, then one every 10
            ' minutes.
            Dim intTaskMinutes As Integer = Convert.ToInt32(NUpDw.Value)
            taskStartTime = DateTime.Now.AddMinutes(intTaskMinutes)

            '// Create a new task definition and assign properties
            Dim td As TaskDefinition = ts.NewTask()

            '//Guarda el path y nombre del programa a ejecutar
            Dim MyPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location

            td.RegistrationInfo.Description = "Generacion y envio de tickets."

            '// Crea Trigger que se ejecutara repetidamente.
            Dim tt As New TimeTrigger
            tt.Enabled = True
            tt.StartBoundary = DateTime.Now.AddMinutes(intTaskMinutes)

            tt.Repetition.Interval = TimeSpan.FromMinutes(intTaskMinutes)

            '//add the time trigger to the task.
            td.Triggers.Add(tt)

            '// Create an action that will launch the program whenever the trigger fires
            td.Actions.Add(New ExecAction(MyPath, "/post", CurDir))

            td.Settings.Enabled = True
            td.Settings.WakeToRun = True
            ' A zero time limit means Task Scheduler never stops a run for taking too long.
            td.Settings.ExecutionTimeLimit = TimeSpan.Zero
            td.Settings.StartWhenAvailable = True
            td.Settings.AllowDemandStart = True
            ' The task runs with highest privileges and may wake the machine. StartWhenAvailable
            ' runs a missed start as soon as possible.
            td.Principal.RunLevel = TaskRunLevel.Highest

            '//  Register the task in the root folder
            ts.RootFolder.RegisterTaskDefinition(strNombreTarea, td)

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub

    Private Sub BtnCrear_Click(sender As Object, e As EventArgs) Handles BtnCrear.Click

        TxbTask.Clear()

        Create_task()

        TxbTask.Text = List_task()

    End Sub

    Private Sub Label29_DoubleClick(sender As Object, e As EventArgs) Handles Label29.DoubleClick

        ' Double-clicking this label opens the system Task Scheduler console.
        ts.StartSystemTaskSchedulerManager()

    End Sub

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click

        '// Graba inifile...
        SaveIni()
        ' Clearing mTicketDate makes SendFile write the fixed tickets.json name rather than a
        ' dated one.
        mTicketDate = False
        SendFile("today")

    End Sub

    ''' <summary>
    ''' Works synchronously on the UI thread. PostAsync(...).Result blocks until the server answers
    ''' or the 160-second timeout expires. The outcome goes to TxbTask and the log, and mTicketDate
    ''' is always reset at the end.
    ''' </summary>
    Public Sub SendFile(Optional fecha As String = "today")

        Dim strResp As String, strFile As String = mPathAppDocs & "Data\tickets.json"
        TxbTask.Clear()

        Dim rtrJson = New PdvTickets().GenerateTickets(fecha)
        Dim objResults As New PdvOrders_Structures.TicketsInternal

        objResults = JsonConvert.DeserializeObject(Of PdvOrders_Structures.TicketsInternal)(rtrJson)

        ' Status is compared as the string "200". Any other value skips writing and posting, and
        ' the msg text is logged.
        If objResults.status = "200" Then

            '// Crea el df para escribir el file
            Directory.CreateDirectory(mPathAppDocs & "Data")

            Try

                '// Genera el json
                Dim TicketsEnviar As String = JsonConvert.SerializeObject(objResults.ticketsResponse, Formatting.Indented)

                If mTicketDate = True Then
                    ' For a date chosen in FrmDate, the file name carries that date, giving
                    ' Data\tickets_<fecha>.json. Otherwise it is Data\tickets.json.
                    strFile = mPathAppDocs & "Data\tickets_" & fecha & ".json"
                Else
                    strFile = mPathAppDocs & "Data\tickets.json"
                End If

                '// Escribe el file
                Try
                    ' A failed write is only logged. The same JSON is still posted below.
                    File.WriteAllText(strFile, TicketsEnviar, Encoding.UTF8)
                Catch ex As Exception
                    WriteActivityLog(MethodBase.GetCurrentMethod().Name, VarsSubs.Targets.File, ex)
                End Try

                ' The figure later logged as bytes is the character count of the JSON string.
                Dim contentLength As Integer = TicketsEnviar.Length

                Dim content As New StringContent(TicketsEnviar, Encoding.UTF8, "application/json")

                '// TLS 1.1 and TLS 1.2 y Ssl3
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3 Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                ServicePointManager.Expect100Continue = True
                ServicePointManager.DefaultConnectionLimit = 9999

                '// Solo se acepta un certificado sin errores de confianza
                ServicePointManager.ServerCertificateValidationCallback =
                    Function(se As Object,
                             cert As System.Security.Cryptography.X509Certificates.X509Certificate,
                             chain As System.Security.Cryptography.X509Certificates.X509Chain,
                             sslerror As System.Net.Security.SslPolicyErrors) sslerror = System.Net.Security.SslPolicyErrors.None

                Dim server = New HttpClient
                server.DefaultRequestHeaders.Accept.Clear()
                server.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                server.Timeout = New TimeSpan(0, 0, 160)

                ' When mBolTokenMandala is set, the token travels in the URL path. Trimming a
                ' trailing slash first keeps a single separator before "X-API-KEY".
                If mBolTokenMandala Then
                    mStrUriTickets = mStrUriTickets.TrimEnd("/"c) & "/X-API-KEY/" & mStrTokenTickets
                End If

                Dim response = server.PostAsync(New Uri(mStrUriTickets), content).Result

                ' A success response body is logged to the activity target. A failure logs the
                ' status code and the request description to the file target.
                If response.IsSuccessStatusCode Then
                    Dim MisTickets2 As String = response.Content.ReadAsStringAsync.Result
                    strResp = "POSTED " & strFile & ", " & contentLength.ToString & " bytes - " & MisTickets2
                    WriteActivityLog(strResp, VarsSubs.Targets.Activity, Nothing)
                Else
                    strResp = "Error POSTING file: " & strFile & " - " & response.StatusCode.ToString & " - " & response.RequestMessage.ToString
                    WriteActivityLog(strResp, VarsSubs.Targets.File, Nothing)
                End If

                response.Dispose()
                server.Dispose()

            Catch ex As Exception
                strResp = "Error: " & ex.Message
                WriteActivityLog(strResp, VarsSubs.Targets.File, ex)
            End Try

        Else
            strResp = "Error Generating file: " & strFile & " - " & objResults.status & " - " & objResults.msg
            WriteActivityLog(strResp, VarsSubs.Targets.File, Nothing)
        End If

        TxbTask.Text = strResp

        mTicketDate = False

    End Sub

    Public Sub SaveIni()

        TxbTask.Clear()

        '//Grabar los datos
        mStrEstablecimiento = TxbSucursal.Text.Trim
        mStrPdvSvrSQL = TxbSvrSql.Text.Trim
        mStrUriTickets = TxbUri.Text.Trim
        mStrTokenTickets = TxbToken.Text.Trim

        Dim MiResp1 As String = String.Empty
        Dim MiResp2 As String = String.Empty

        If SaveIniFile(mPathINIFile, False) Then
            MiResp1 = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos grabados correctamente."
        End If

        ' The file is read back after saving so the in-memory settings match what was actually
        ' stored.
        If ReadIniFile(mPathINIFile, False) Then
            MiResp2 = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & "Datos leidos correctamente."
        End If

        TxbTask.Text = MiResp1 & vbCrLf & MiResp2

    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click

        '// Llama sub
        SaveIni()

    End Sub

    Private Sub BtnDiasAnt_Click(sender As Object, e As EventArgs) Handles BtnDiasAnt.Click

        ' mCancelDate is cleared before the dialog opens. The send only runs if it is still False
        ' after FrmDate closes, and then it uses the date left in mDate.
        mCancelDate = False

        Dim NewForm As New FrmDate With {.StartPosition = FormStartPosition.CenterParent}
        NewForm.ShowDialog()

        If mCancelDate = False Then
            mTicketDate = True
            SaveIni()
            SendFile(mDate)
        End If

    End Sub

End Class
