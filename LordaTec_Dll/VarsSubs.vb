Imports System.IO

''' <summary>
''' Configuracion y bitacora compartidas por Init, AuditoriaPOST y TicketsPOST.
''' </summary>
Public Module VarsSubs

    Public Enum Targets
        Activity = 0
        File = 2
    End Enum

    ''' <summary>
    ''' Name written into every log line; it stays empty until a program sets it.
    ''' </summary>
    Public RunningSystem As String = String.Empty

    '// Carpeta del programa (termina en separador) y archivo de configuracion comun.
    Public mPathAppDocs As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Computed from mPathAppDocs when the module initializes, so changing mPathAppDocs later
    ''' doesn't move it.
    ''' </summary>
    Public mPathINIFile As String = Path.Combine(mPathAppDocs, "LordaTec.ini")

    Public mStrEstablecimiento As String = String.Empty
    Public mStrPdvSvrSQL As String = String.Empty
    Public mStrUriTickets As String = String.Empty
    Public mStrTokenTickets As String = String.Empty
    Public mStrUriAuditoria As String = String.Empty
    Public mBolTokenMandala As Boolean = False

    ''' <summary>
    ''' Keys match case-insensitively and a repeated key keeps its last value; missing keys give
    ''' empty strings, and TokenMandala is True only for the text True in any case. If the file
    ''' can't be read, the error is logged and the result is False, with the settings unchanged.
    ''' </summary>
    Public Function ReadIniFile(ByVal strPath As String, ByVal bolFlag As Boolean) As Boolean
        Try
            Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each linea As String In File.ReadAllLines(strPath)
                Dim pos As Integer = linea.IndexOf("="c)
                ' Lines with no "=" or starting with it, such as "[Configuracion]" or blank lines,
                ' are skipped; " Instancia = ventas.db " gives key Instancia and value ventas.db.
                If pos > 0 Then valores(linea.Substring(0, pos).Trim) = linea.Substring(pos + 1).Trim
            Next

            mStrEstablecimiento = LeerValor(valores, "Establecimiento")
            mStrPdvSvrSQL = LeerValor(valores, "Instancia")
            mStrUriTickets = LeerValor(valores, "UriTickets")
            mStrTokenTickets = LeerValor(valores, "TokenTickets")
            mStrUriAuditoria = LeerValor(valores, "UriAuditoria")
            mBolTokenMandala = String.Equals(LeerValor(valores, "TokenMandala"), "True", StringComparison.OrdinalIgnoreCase)
            Return True
        Catch ex As Exception
            WriteActivityLog("ReadIniFile", Targets.File, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the whole file in the layout ReadIniFile reads, so any other keys or comments in it
    ''' are lost.
    ''' </summary>
    Public Function SaveIniFile(ByVal strPath As String, ByVal bolFlag As Boolean) As Boolean
        Try
            File.WriteAllLines(strPath, {
                "[Configuracion]",
                "Establecimiento=" & mStrEstablecimiento,
                "Instancia=" & mStrPdvSvrSQL,
                "UriTickets=" & mStrUriTickets,
                "TokenTickets=" & mStrTokenTickets,
                "UriAuditoria=" & mStrUriAuditoria,
                "TokenMandala=" & mBolTokenMandala.ToString})
            Return True
        Catch ex As Exception
            WriteActivityLog("SaveIniFile", Targets.File, ex)
            Return False
        End Try
    End Function

    Private Function LeerValor(valores As Dictionary(Of String, String), clave As String) As String
        Dim valor As String = String.Empty
        ' TryGetValue sets valor to Nothing when the key is absent, hence the If on the next line.
        valores.TryGetValue(clave, valor)
        Return If(valor, String.Empty)
    End Function

    '// Toda linea va a ActivityLog.log en la carpeta del programa.
    Public Sub WriteActivityLog(ByVal strText As String, ByVal target As Targets, ByVal ex As Exception)
        ' The empty Catch drops a failed write, so logging never throws to its caller.
        Try
            Dim linea As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & RunningSystem & " - " & strText
            If ex IsNot Nothing Then linea &= " - " & ex.Message
            File.AppendAllText(Path.Combine(mPathAppDocs, "ActivityLog.log"), linea & Environment.NewLine)
        Catch
        End Try
    End Sub

End Module
