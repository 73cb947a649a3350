Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

'// Los programas comparten variables globales y carpetas: una prueba a la vez.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Comun

    Public ReadOnly Repo As String = BuscarRepo(AppDomain.CurrentDomain.BaseDirectory)

    Private Function BuscarRepo(ByVal dir As String) As String
        ' Each call moves up one parent folder until it finds a folder holding Backend.slnx.
        ' TrimEnd drops a trailing separator so GetDirectoryName returns the parent rather than
        ' the same folder.
        Return If(File.Exists(Path.Combine(dir, "Backend.slnx")), dir, BuscarRepo(Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))))
    End Function

    '// Copia los archivos de una carpeta de salida (sin bases ni bitacoras) a una carpeta temporal nueva.
    Public Function Copiar(ByVal origen As String) As String
        ' A new GUID-named folder for every call keeps each test's copy, its databases and its
        ' logs apart from every other test.
        Dim destino As String = Path.Combine(Path.GetTempPath(), "backend_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(destino)
        ' Only top-level files are copied. Dropping .db and .log files means each copy starts with
        ' no database and no activity log, so the tests build or read those fresh.
        For Each archivo In Directory.GetFiles(origen).Where(Function(a) Not a.EndsWith(".db") AndAlso Not a.EndsWith(".log"))
            File.Copy(archivo, Path.Combine(destino, Path.GetFileName(archivo)))
        Next
        Return destino
    End Function

    Public Function PuertoLibre() As Integer
        ' Port 0 makes the OS pick an unused port. The listener is stopped right after reading it
        ' so the program started next can bind the same port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        PuertoLibre = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Function Iniciar(ByVal exe As String, ByVal args As String, Optional ByVal display As Boolean = True) As Process
        ' The executable runs under mono, with its path quoted so spaces survive and args appended
        ' as given. The working directory is the exe's own folder, so relative paths resolve
        ' inside the copy.
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetDirectoryName(exe)}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Removing DISPLAY leaves the child without a screen. The audit test relies on this so the
        ' ini error is written to the log instead of shown.
        If Not display Then psi.EnvironmentVariables.Remove("DISPLAY")
        Return Process.Start(psi)
    End Function

    Public Sub Ejecutar(ByVal exe As String, ByVal args As String, Optional ByVal display As Boolean = True)
        Using p = Iniciar(exe, args, display)
            ' Fails the test if the process is still running after 60 seconds. Disposing the
            ' Process object only releases it and does not end the child.
            Assert.True(p.WaitForExit(60000), exe & " no termino")
        End Using
    End Sub

    Public Sub EjecutarSql(ByVal db As String, ByVal sql As String)
        ' The script may hold several statements, as stubs/pdv.sql and the INSERT appended by Api
        ' do, and all of them run in one ExecuteNonQuery.
        Using cn As New SqliteConnection("Data Source=" & db), cmd As New SqliteCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    '// Copia de bin/ con la base PDV de stubs/ y una configuracion que apunta al receptor.
    Public Function PrepararBin(ByVal r As Receptor) As String
        Dim dir As String = Copiar(Path.Combine(Repo, "bin"))
        ' pdv.db is rebuilt from the stub script because Copiar left every .db file out.
        EjecutarSql(Path.Combine(dir, "pdv.db"), File.ReadAllText(Path.Combine(Repo, "stubs", "pdv.sql")))
        ' Both ticket and audit URIs point at this receiver. The value 999 is what the audit
        ' payload and the form are later checked against, and the last key starts as False.
        File.WriteAllLines(Path.Combine(dir, "LordaTec.ini"), {"Establecimiento=999", "Instancia=pdv.db", "UriTickets=" & r.Uri & "/tickets",
                                                              "TokenTickets=abc", "UriAuditoria=" & r.Uri & "/auditoria", "TokenMandala=False"})
        Return dir
    End Function

    Public Function Bitacora(ByVal dir As String) As String
        Dim archivo As String = Path.Combine(dir, "ActivityLog.log")
        ' An empty string when the program never wrote a log, so Assert.Contains fails with a
        ' message rather than a missing-file exception.
        Return If(File.Exists(archivo), File.ReadAllText(archivo), "")
    End Function

End Module

'// El receptor de stubs/ en un puerto libre, con su propia carpeta Recibidos.
Public Class Receptor
    Implements IDisposable

    ''' <summary>
    ''' Base address with no trailing slash; callers append /tickets or /auditoria.
    ''' </summary>
    Public ReadOnly Uri As String
    ''' <summary>
    ''' A field initializer runs before the constructor body, so the receiver's copy exists before
    ''' Receiver.exe is started from it.
    ''' </summary>
    Private ReadOnly carpeta As String = Copiar(Path.Combine(Repo, "stubs", "Receptor", "bin", "Debug", "net48"))
    Private ReadOnly proceso As Process

    Public Sub New()
        Dim puerto As Integer = PuertoLibre()
        Uri = "http://127.0.0.1:" & puerto
        proceso = Iniciar(Path.Combine(carpeta, "Receptor.exe"), puerto.ToString)
        ' Blocks until the receiver writes its first output line, which serves as a ready signal
        ' so tests don't post before it listens.
        proceso.StandardOutput.ReadLine()
    End Sub

    '// Ruta y cuerpo de cada POST guardado, en orden.
    Public Function Recibidos() As List(Of String())
        Dim dir As String = Path.Combine(carpeta, "Recibidos")
        ' Each saved body X.json is paired with X.ruta holding its route, giving {route, body} per
        ' entry. Sorting by file name gives the order the tests rely on.
        Return Directory.GetFiles(dir, "*.json").OrderBy(Function(a) a).Select(Function(a) {File.ReadAllText(Path.ChangeExtension(a, ".ruta")), File.ReadAllText(a)}).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The receiver is stopped with Kill; its temp folder is left in place.
        proceso.Kill()
        proceso.Dispose()
    End Sub

End Class
