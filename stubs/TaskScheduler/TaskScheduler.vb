' Stand-in for the TaskScheduler package (Windows Task Scheduler over COM), used off Windows:
' only the members TicketsPOST calls. Registered tasks are kept as text files in the Tasks
' folder beside the program so that a later start lists them; nothing runs them.
Imports System.Globalization
Imports System.IO

Public Enum TaskRunLevel
    LUA = 0
    Highest = 1
End Enum

Public Class TaskService

    Friend Shared ReadOnly Carpeta As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tasks")

    Public ReadOnly Property RootFolder As New TaskFolder

    ''' <summary>
    ''' folderName is ignored and the root folder is returned, unlike the library, which returns the
    ''' named folder.
    ''' </summary>
    Public Function GetFolder(ByVal folderName As String) As TaskFolder
        Return RootFolder
    End Function

    Public Function NewTask() As TaskDefinition
        Return New TaskDefinition
    End Function

    ''' <summary>
    ''' Only prints the folder path, while the library opens the Windows Task Scheduler console.
    ''' </summary>
    Public Sub StartSystemTaskSchedulerManager()
        Console.WriteLine("Administrador de tareas (stand-in): tareas en " & Carpeta)
    End Sub

End Class

Public Class TaskFolder

    Public ReadOnly Property Tasks As List(Of Task)
        Get
            Dim lista As New List(Of Task)
            If Directory.Exists(TaskService.Carpeta) Then
                For Each archivo In Directory.GetFiles(TaskService.Carpeta, "*.task")
                    lista.Add(New Task With {.Name = Path.GetFileNameWithoutExtension(archivo), .Definition = TaskDefinition.Leer(archivo)})
                Next
            End If
            Return lista
        End Get
    End Property

    ''' <summary>
    ''' Only saves the definition to a file; unlike the library, nothing is registered with a
    ''' scheduler, so the task never runs.
    ''' </summary>
    Public Function RegisterTaskDefinition(ByVal path As String, ByVal definition As TaskDefinition) As Task
        Directory.CreateDirectory(TaskService.Carpeta)
        definition.Guardar(IO.Path.Combine(TaskService.Carpeta, path & ".task"))
        Return New Task With {.Name = path, .Definition = definition}
    End Function

End Class

Public Class Task
    Public Property Name As String
    Public Property Definition As TaskDefinition
End Class

Public Class TaskDefinition
    Public ReadOnly Property RegistrationInfo As New TaskRegistrationInfo
    Public ReadOnly Property Triggers As New List(Of TimeTrigger)
    Public ReadOnly Property Actions As New List(Of ExecAction)
    Public ReadOnly Property Settings As New TaskSettings
    Public ReadOnly Property Principal As New TaskPrincipal

    '// Una linea por dato: descripcion, inicio y repeticion del trigger, programa, argumentos y carpeta.
    Friend Sub Guardar(ByVal archivo As String)
        ' Only the description, the first trigger and the first action are saved, so Settings and
        ' Principal are lost on reload.
        Dim tt = Triggers(0), accion = Actions(0)
        File.WriteAllLines(archivo, {RegistrationInfo.Description, tt.StartBoundary.ToString("o"), tt.Repetition.Interval.ToString(),
                                     accion.Path, accion.Arguments, accion.WorkingDirectory})
    End Sub

    Friend Shared Function Leer(ByVal archivo As String) As TaskDefinition
        Dim l = File.ReadAllLines(archivo)
        Dim td As New TaskDefinition
        td.RegistrationInfo.Description = l(0)
        Dim tt As New TimeTrigger With {.StartBoundary = DateTime.Parse(l(1), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)}
        tt.Repetition.Interval = TimeSpan.Parse(l(2), CultureInfo.InvariantCulture)
        td.Triggers.Add(tt)
        td.Actions.Add(New ExecAction(l(3), l(4), l(5)))
        Return td
    End Function
End Class

Public Class TaskRegistrationInfo
    Public Property Description As String
End Class

Public Class TaskSettings
    Public Property Enabled As Boolean
    Public Property WakeToRun As Boolean
    Public Property ExecutionTimeLimit As TimeSpan
    Public Property StartWhenAvailable As Boolean
    Public Property AllowDemandStart As Boolean
End Class

Public Class TaskPrincipal
    Public Property RunLevel As TaskRunLevel
End Class

Public Class RepetitionPattern
    Public Property Interval As TimeSpan
End Class

Public Class TimeTrigger
    Public Property Enabled As Boolean = True
    Public Property StartBoundary As DateTime
    Public ReadOnly Property Repetition As New RepetitionPattern

    Public Overrides Function ToString() As String
        Return "Inicia el " & StartBoundary.ToString("yyyy/MM/dd HH:mm") & ", se repite cada " & CInt(Repetition.Interval.TotalMinutes) & " minutos"
    End Function
End Class

Public Class ExecAction
    Public Sub New(ByVal path As String, ByVal arguments As String, ByVal workingDirectory As String)
        Me.Path = path
        Me.Arguments = arguments
        Me.WorkingDirectory = workingDirectory
    End Sub

    Public Property Path As String
    Public Property Arguments As String
    Public Property WorkingDirectory As String
End Class
