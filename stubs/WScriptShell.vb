' Stand-in for the Windows COM object WScript.Shell, compiled into Init off Windows so that
' CreateObject("WScript.Shell") finds it. Save writes the shortcut's fields as text.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WScriptShell

    Public Function CreateShortcut(ByVal strPath As String) As WScriptShortcut
        Return New WScriptShortcut With {.FullName = strPath}
    End Function

End Class

Public Class WScriptShortcut
    Public Property FullName As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property IconLocation As String
    Public Property WindowStyle As Integer

    Public Sub Save()
        File.WriteAllLines(FullName, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory,
                                      "IconLocation=" & IconLocation, "WindowStyle=" & WindowStyle})
    End Sub
End Class
