' Makes sure a SierraWebApi folder exists at the root of the system drive, then places a
' Tickets_Cfg shortcut there to TicketsPOST.exe in this program's own folder. ReadIniFile runs
' first, and the shortcut is only created when missing.
Imports System.IO
Imports System.Reflection

Module Module1
    Sub Main()

        ReadIniFile(mPathINIFile, False)

        ' The folder sits at the drive root, for example "C:\" plus "SierraWebApi\".
        ' CreateDirectory does nothing if the folder already exists, so repeated runs are
        ' harmless.
        Directory.CreateDirectory(Path.GetPathRoot(Environment.SystemDirectory) & "SierraWebApi\")

        Dim mExeDir As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        mExeDir = Path.GetDirectoryName(mExeDir)


        ' An existing shortcut is never overwritten. CreateShortCut's True/False result is ignored
        ' here.
        If Not (File.Exists(Path.GetPathRoot(Environment.SystemDirectory) & "SierraWebApi\Tickets_Cfg.lnk")) Then
            CreateShortCut(mExeDir & "\TicketsPOST.exe", Path.GetPathRoot(Environment.SystemDirectory) & "SierraWebApi\", "Tickets_Cfg")
        End If

    End Sub

    Public Function CreateShortCut(ByVal TargetName As String, ByVal ShortCutPath As String, ByVal ShortCutName As String) As Boolean
        Try
            Dim MyShortcut As Object
            ' ShortCutPath is joined without a separator, so it must end in a backslash.
            MyShortcut = CreateObject("WScript.Shell").CreateShortcut(ShortCutPath & ShortCutName & ".lnk")
            MyShortcut.WorkingDirectory = Path.GetDirectoryName(TargetName)
            MyShortcut.TargetPath = TargetName
            ' ", 0" uses the first icon inside the target executable.
            MyShortcut.IconLocation = TargetName & ", 0"
            ' WindowStyle 1 opens the target in a normal window.
            MyShortcut.WindowStyle = 1
            MyShortcut.Save()
        Catch ex As Exception

            ' Any failure is logged and returns False instead of throwing.
            WriteActivityLog(MethodBase.GetCurrentMethod().Name, VarsSubs.Targets.File, ex)
            Return False

        End Try

        Return True

    End Function

End Module
