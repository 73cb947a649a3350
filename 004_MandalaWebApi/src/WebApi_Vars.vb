Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Mono.Data.Sqlite

''' <summary>
''' Settings (appSettings of Web.config), logs and the SQLite users and cardex tables.
''' </summary>
Public Module WebApi_Vars

    ''' <summary>
    ''' Settings are read once, when the module is first used; a missing key, or any text other than
    ''' True in any case, gives False.
    ''' </summary>
    Public mBolDebugLog As Boolean = LeerBool("DebugLog")
    Public mBolAuthUsers As Boolean = LeerBool("AuthUsers")
    ''' <summary>
    ''' A missing BasePath gives an empty string rather than Nothing.
    ''' </summary>
    Public mStrBasePath As String = If(ConfigurationManager.AppSettings("BasePath"), String.Empty)
    Public mBolAuthorizationOverride As Boolean = False
    Public mIpaddr As String = String.Empty
    Public mStrTokenUserName As String = String.Empty

    ''' <summary>
    ''' Logs and the database are placed relative to the application's base directory, not the
    ''' working directory.
    ''' </summary>
    Private ReadOnly mPathBase As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Lock object that serializes appends to both log files, so concurrent requests don't collide
    ''' on a file.
    ''' </summary>
    Private ReadOnly mObjLog As New Object

    Private Function LeerBool(ByVal clave As String) As Boolean
        Return String.Equals(ConfigurationManager.AppSettings(clave), "True", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads the Debug setting at each call instead of keeping it in a field like the settings
    ''' above.
    ''' </summary>
    Public Function GetDebugVar() As Boolean
        Return LeerBool("Debug")
    End Function

    Public Sub WriteLog(ByVal strText As String, ByVal level As Integer, ByVal ex As Exception)
        EscribirLog("WebApi.log", strText, level, ex)
    End Sub

    Public Sub WriteAuthActivityLog(ByVal strText As String, ByVal level As Integer, ByVal ex As Exception)
        EscribirLog("AuthActivity.log", strText, level, ex)
    End Sub

    ''' <summary>
    ''' Each line has the time, the level in brackets, the text, and the exception message after "
    ''' -- "; for example, level 3 with "Error on AddCardexTokens." gives "... [3] Error on
    ''' AddCardexTokens. -- &lt;message&gt;". The Logs folder is created when needed.
    ''' </summary>
    Private Sub EscribirLog(ByVal archivo As String, ByVal strText As String, ByVal level As Integer, ByVal ex As Exception)
        Dim linea As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " [" & level & "] " & strText
        If ex IsNot Nothing Then linea &= " -- " & ex.Message
        SyncLock mObjLog
            Directory.CreateDirectory(Path.Combine(mPathBase, "Logs"))
            File.AppendAllText(Path.Combine(mPathBase, "Logs", archivo), linea & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Opens a new connection on each call, from the DataBase setting under the base directory; the
    ''' caller owns it and disposes it with Using.
    ''' </summary>
    Private Function AbrirBase() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & Path.Combine(mPathBase, ConfigurationManager.AppSettings("DataBase")))
        cn.Open()
        Return cn
    End Function

    ''' <summary>
    ''' An unknown user still gives status True, with userid and valid left Nothing; status False
    ''' and msg come only from an exception, such as an unreachable database.
    ''' </summary>
    Public Function QueryUserData(ByVal strUser As String, ByVal intModo As Integer) As User_Data
        Dim vData As New User_Data With {.user = strUser}
        Try
            Using cn = AbrirBase(), cmd As New SqliteCommand("SELECT userid, valid FROM users WHERE user = @user", cn)
                cmd.Parameters.AddWithValue("@user", strUser)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        vData.userid = dr(0).ToString
                        vData.valid = dr(1).ToString
                    End If
                End Using
            End Using
            vData.status = True
        Catch ex As Exception
            vData.status = False
            vData.msg = ex.Message
        End Try
        Return vData
    End Function

    ''' <summary>
    ''' The password is compared as the lowercase hex SHA-256 of its UTF-8 bytes, so the users table
    ''' must store hashes in that 64-character form. Unlike QueryUserData, a database error
    ''' propagates to the caller.
    ''' </summary>
    Public Function ValidateUserPassword(ByVal vUser As Security.ValidateUserClass) As Boolean
        Dim hash As String
        Using sha = SHA256.Create()
            hash = String.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(vUser.password)).Select(Function(b) b.ToString("x2")))
        End Using
        Using cn = AbrirBase(), cmd As New SqliteCommand("SELECT COUNT(*) FROM users WHERE user = @user AND password = @password", cn)
            cmd.Parameters.AddWithValue("@user", vUser.user)
            cmd.Parameters.AddWithValue("@password", hash)
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Failures are logged at level 3 to WebApi.log and swallowed, so recording a request never
    ''' breaks it; fecha is stored as local time text.
    ''' </summary>
    Public Sub AddCardexTokens(ByVal strPath As String, ByVal strMethod As String, ByVal intStatus As Integer, ByVal strStatus As String, ByVal strIp As String, ByVal strToken As String, ByVal intKind As Integer)
        Try
            Using cn = AbrirBase(), cmd As New SqliteCommand("INSERT INTO cardex (fecha, path, method, status, statustext, ip, token, kind) VALUES (@fecha, @path, @method, @status, @statustext, @ip, @token, @kind)", cn)
                cmd.Parameters.AddWithValue("@fecha", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                cmd.Parameters.AddWithValue("@path", strPath)
                cmd.Parameters.AddWithValue("@method", strMethod)
                cmd.Parameters.AddWithValue("@status", intStatus)
                cmd.Parameters.AddWithValue("@statustext", strStatus)
                cmd.Parameters.AddWithValue("@ip", strIp)
                cmd.Parameters.AddWithValue("@token", strToken)
                cmd.Parameters.AddWithValue("@kind", intKind)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            WriteLog("Error on AddCardexTokens.", 3, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives an already completed task for overrides that have nothing to await.
    ''' </summary>
    Public Function CompletedTask() As Task
        Return Task.FromResult(0)
    End Function

End Module

''' <summary>
''' userid and valid hold the column values as text, whatever their types in the table.
''' </summary>
Public Class User_Data
    Public Property user As String
    Public Property userid As String
    Public Property valid As String
    Public Property status As Boolean
    Public Property msg As String
End Class

Public Class JSON_Token_ResponseError
    ''' <summary>
    ''' Brackets are needed because Error is a Visual Basic keyword; the JSON key is still "error".
    ''' </summary>
    Public Property [error] As String
    Public Property msg As String
End Class
