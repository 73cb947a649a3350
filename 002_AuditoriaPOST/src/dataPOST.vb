' Builds the previous day's audit and uploads it as JSON to a configured endpoint. Main sets the
' running-system name, loads the INI settings, then calls POSTData. POSTData generates the audit
' as a JSON string, parses it into an auditoriaInternal, and continues only when its status is
' "200". It serializes the inner audResponse and POSTs it to mStrUriAuditoria. Failures are
' written to the activity log file.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports LordaTec_Dll

Module dataPOST

    <STAThread>
    Sub Main()
        RunningSystem = "Auditoria"
        ' Main loads the settings once before POSTData runs. POSTData reads them again and posts
        ' only when that second read returns True.
        ReadIniFile(mPathINIFile, False)
        POSTData()
    End Sub

    'POST DATA
    Public Sub POSTData()
        Dim dataModel As String = String.Empty

        Try
            Dim NewAudit As New PdvAud()
            Dim Datein As String

            ' Local clock time; one day back gives the previous day's audit as
            ' an 8-digit yyyyMMdd string.
            Dim auditDate = DateTime.Now
            auditDate = auditDate.AddDays(-1)
            Datein = auditDate.ToString("yyyyMMdd")

            ' GenerateAuditoria returns a JSON string, which is then parsed into the
            ' auditoriaInternal wrapper.
            Dim audit = NewAudit.GenerateAuditoria(Datein, True)
            Dim outFile As PdvOrders_Structures.auditoriaInternal = New PdvOrders_Structures.auditoriaInternal
            outFile = JsonConvert.DeserializeObject(Of PdvOrders_Structures.auditoriaInternal)(audit)

            If outFile.status = "200" Then

                ' Only the inner audResponse payload is sent, not the status wrapper around it.
                dataModel = JsonConvert.SerializeObject(outFile.audResponse)

                If ReadIniFile(mPathINIFile, False) Then
                    Dim objClient As HttpClient
                    Dim objResponse As HttpResponseMessage

                    Dim objContent As New StringContent(dataModel, System.Text.Encoding.UTF8, "application/json")

                    ' These ServicePointManager settings apply to the whole process and are set
                    ' before the client exists, so the request uses TLS 1.2.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    ServicePointManager.Expect100Continue = True
                    ServicePointManager.DefaultConnectionLimit = 9999

                    objClient = New HttpClient

                    objClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

                    ' .Result blocks until the POST finishes. Request failures surface as an
                    ' AggregateException, which the Catch below handles.
                    objResponse = objClient.PostAsync(New Uri(mStrUriAuditoria), objContent).Result()

                    If objResponse.IsSuccessStatusCode Then
                        Dim mRtarq As String = objResponse.Headers.Location?.ToString()
                        Dim status As String = objResponse.StatusCode.ToString()
                        Dim statusInt As String = objResponse.StatusCode
                        Dim mRtaDate As String = objResponse.Headers.Date.ToString()
                        Dim mRtaServer As String = objResponse.Headers.Server.ToString()
                        Dim mRtaAge As String = objResponse.Headers.Age.ToString()
                        Dim json As String = objResponse.Content.ReadAsStringAsync().Result
                    Else
                        WriteActivityLog("Error POST file, " & objResponse.StatusCode.ToString() & " - " & objResponse.RequestMessage.ToString(), VarsSubs.Targets.File, Nothing)
                        WriteActivityLog("", VarsSubs.Targets.File, Nothing)
                    End If
                Else
                    ' A failed settings read is logged and shown to the user, and End then
                    ' terminates the whole process.
                    WriteActivityLog("Error reading IniFile.", VarsSubs.Targets.File, Nothing)
                    MsgBox("Error leyendo configuracion!.", vbOKOnly)
                    End
                End If
            Else
                WriteActivityLog("Error JSON File, " & outFile.audResponse.ToString(), VarsSubs.Targets.File, Nothing)
            End If

        Catch ex As Exception
            ' Any exception is logged with the method name and not rethrown, so Main returns
            ' normally.
            WriteActivityLog(MethodBase.GetCurrentMethod().Name, VarsSubs.Targets.File, ex)
        End Try
    End Sub

End Module
