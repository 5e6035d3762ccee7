' Stand-in for the Windows Task Scheduler library (Microsoft.Win32.TaskScheduler), which talks to
' the Task Scheduler service that these machines lack. It reads task files instead: the folder
' named by the environment variable TASKSCHEDULER_ROOT holds a folder per computer (localhost for
' the local one), and in it each file is one task, named as the task, in folders named as the task
' folders, in Task Scheduler's own XML task format. The user name, domain and password are taken
' and not checked.
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq

Public Class TaskService
    Implements IDisposable

    Private ReadOnly m_Root As String

    ''' <summary>
    ''' The forceV1 argument is ignored here, while in the library true makes it use the Task
    ''' Scheduler 1.0 interface even where 2.0 is available.
    ''' </summary>
    Public Sub New(ByVal server As String, ByVal user As String, ByVal domain As String, ByVal password As String, ByVal forceV1 As Boolean)
        Dim computer As String = If(String.IsNullOrEmpty(server), "localhost", server)
        m_Root = Path.Combine(If(Environment.GetEnvironmentVariable("TASKSCHEDULER_ROOT"), ""), computer)
        If Not Directory.Exists(m_Root) Then Throw New IOException("The computer " + computer + " cannot be reached.")
    End Sub

    ''' <summary>
    ''' Every task of every folder, ordered by path.
    ''' </summary>
    Public ReadOnly Property AllTasks As List(Of Task)
        Get
            Dim files As String() = Directory.GetFiles(m_Root, "*", SearchOption.AllDirectories)
            Return files.OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f) New Task(f, m_Root)).ToList()
        End Get
    End Property

    ''' <summary>
    ''' The task at a path such as Reports\Backup or \Backup; Nothing when there is none.
    ''' </summary>
    Public Function GetTask(ByVal taskPath As String) As Task
        Dim file As String = Path.Combine({m_Root}.Concat(taskPath.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)).ToArray())
        Return If(IO.File.Exists(file), New Task(file, m_Root), Nothing)
    End Function

    ''' <summary>
    ''' Releases nothing here, while the library lets go of its connection to the Task Scheduler
    ''' service.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class Task
    Public ReadOnly Property Name As String
    Public ReadOnly Property Folder As TaskFolder
    Public ReadOnly Property Enabled As Boolean
    Public ReadOnly Property Definition As TaskDefinition

    Friend Sub New(ByVal file As String, ByVal root As String)
        Name = Path.GetFileName(file)
        Folder = New TaskFolder("\", Nothing)
        For Each part As String In Path.GetDirectoryName(file).Substring(root.Length).Split({Path.DirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
            Folder = New TaskFolder(part, Folder)
        Next
        Dim element As XElement = XDocument.Load(file).Root
        Enabled = TaskXml.Bool(element, "Settings/Enabled", True)
        Definition = New TaskDefinition(element)
    End Sub
End Class

Public Class TaskFolder
    Public ReadOnly Property Name As String
    Public ReadOnly Property Parent As TaskFolder

    Friend Sub New(ByVal name As String, ByVal parent As TaskFolder)
        Me.Name = name
        Me.Parent = parent
    End Sub

    ''' <summary>
    ''' The folder's path: \, \Reports, \Reports\Daily.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Parent Is Nothing Then Return Name
        Return Parent.ToString().TrimEnd("\"c) + "\" + Name
    End Function
End Class

Public Class TaskDefinition
    Public ReadOnly Property RegistrationInfo As TaskRegistrationInfo
    Public ReadOnly Property Principal As TaskPrincipal
    Public ReadOnly Property Settings As TaskSettings
    Public ReadOnly Property Triggers As List(Of Trigger)
    Public ReadOnly Property Actions As List(Of Action)

    ''' <summary>
    ''' An element that is absent reads as the format's default.
    ''' </summary>
    Friend Sub New(ByVal task As XElement)
        RegistrationInfo = New TaskRegistrationInfo With {.Description = TaskXml.Text(task, "RegistrationInfo/Description")}
        Principal = New TaskPrincipal With {
            .Account = TaskXml.Text(task, "Principals/Principal/UserId"),
            .RunLevel = If(TaskXml.Text(task, "Principals/Principal/RunLevel") = "HighestAvailable", TaskRunLevel.Highest, TaskRunLevel.LUA)}
        Settings = New TaskSettings With {
            .AllowDemandStart = TaskXml.Bool(task, "Settings/AllowStartOnDemand", True),
            .MultipleInstances = [Enum].Parse(GetType(TaskInstancesPolicy), If(TaskXml.Text(task, "Settings/MultipleInstancesPolicy"), "IgnoreNew")),
            .StartWhenAvailable = TaskXml.Bool(task, "Settings/StartWhenAvailable", False),
            .RestartCount = CInt(If(TaskXml.Text(task, "Settings/RestartOnFailure/Count"), "0")),
            .RestartInterval = TaskXml.Duration(task, "Settings/RestartOnFailure/Interval", TimeSpan.Zero),
            .ExecutionTimeLimit = TaskXml.Duration(task, "Settings/ExecutionTimeLimit", TimeSpan.FromHours(72))}
        Triggers = TaskXml.Children(task, "Triggers").Select(AddressOf Trigger.Read).ToList()
        Actions = TaskXml.Children(task, "Actions").Select(AddressOf Action.Read).ToList()
    End Sub
End Class

Public Class TaskRegistrationInfo
    Public Property Description As String
End Class

Public Class TaskPrincipal
    Public Property Account As String
    Public Property RunLevel As TaskRunLevel
End Class

Public Class TaskSettings
    Public Property AllowDemandStart As Boolean
    Public Property MultipleInstances As TaskInstancesPolicy
    Public Property StartWhenAvailable As Boolean
    Public Property RestartCount As Integer
    Public Property RestartInterval As TimeSpan
    ''' <summary>Zero: no limit.</summary>
    Public Property ExecutionTimeLimit As TimeSpan
End Class

Public Class RepetitionPattern
    Public Property Interval As TimeSpan
    Public Property Duration As TimeSpan

    Public Function IsSet() As Boolean
        Return Interval <> TimeSpan.Zero OrElse Duration <> TimeSpan.Zero
    End Function
End Class

Public Class Trigger
    Public Property TriggerType As TaskTriggerType
    Public Property Enabled As Boolean
    Public Property StartBoundary As Date
    ''' <summary>DateTime.MaxValue when the trigger has no end.</summary>
    Public Property EndBoundary As Date
    Public Property Repetition As RepetitionPattern
    Public Property RandomDelay As TimeSpan

    ''' <summary>
    ''' Gives only the type here, such as "Daily trigger", while the library's ToString describes
    ''' the trigger's schedule in words.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return TriggerType.ToString() + " trigger"
    End Function

    ''' <summary>
    ''' A TimeTrigger, a CalendarTrigger by its schedule, or any other trigger element as a
    ''' Trigger of its own type.
    ''' </summary>
    Friend Shared Function Read(ByVal e As XElement) As Trigger
        Dim result As Trigger
        If e.Name.LocalName = "TimeTrigger" Then
            result = New TimeTrigger With {.TriggerType = TaskTriggerType.Time}
        ElseIf TaskXml.Child(e, "ScheduleByDay") IsNot Nothing Then
            result = New DailyTrigger With {.TriggerType = TaskTriggerType.Daily,
                .DaysInterval = CShort(If(TaskXml.Text(e, "ScheduleByDay/DaysInterval"), "1"))}
        ElseIf TaskXml.Child(e, "ScheduleByWeek") IsNot Nothing Then
            result = New WeeklyTrigger With {.TriggerType = TaskTriggerType.Weekly,
                .WeeksInterval = CShort(If(TaskXml.Text(e, "ScheduleByWeek/WeeksInterval"), "1")),
                .DaysOfWeek = TaskXml.Flags(e, "ScheduleByWeek/DaysOfWeek", GetType(DaysOfTheWeek), 0)}
        ElseIf TaskXml.Child(e, "ScheduleByMonth") IsNot Nothing Then
            Dim days As List(Of String) = TaskXml.Children(e, "ScheduleByMonth/DaysOfMonth").Select(Function(d) d.Value).ToList()
            result = New MonthlyTrigger With {.TriggerType = TaskTriggerType.Monthly,
                .DaysOfMonth = days.Where(Function(d) d <> "Last").Select(AddressOf Integer.Parse).ToArray(),
                .RunOnLastDayOfMonth = days.Contains("Last"),
                .MonthsOfYear = TaskXml.Flags(e, "ScheduleByMonth/Months", GetType(MonthsOfTheYear), MonthsOfTheYear.AllMonths)}
        ElseIf TaskXml.Child(e, "ScheduleByMonthDayOfWeek") IsNot Nothing Then
            Dim weeks As IEnumerable(Of String) = TaskXml.Children(e, "ScheduleByMonthDayOfWeek/Weeks").Select(Function(w) w.Value)
            result = New MonthlyDOWTrigger With {.TriggerType = TaskTriggerType.MonthlyDOW,
                .WeeksOfMonth = weeks.Aggregate(0, Function(all, w) all Or If(w = "Last", WhichWeek.LastWeek, 1 << (CInt(w) - 1))),
                .DaysOfWeek = TaskXml.Flags(e, "ScheduleByMonthDayOfWeek/DaysOfWeek", GetType(DaysOfTheWeek), 0),
                .MonthsOfYear = TaskXml.Flags(e, "ScheduleByMonthDayOfWeek/Months", GetType(MonthsOfTheYear), MonthsOfTheYear.AllMonths)}
        Else
            ' Boot, logon, idle, event and other trigger elements give a plain Trigger of the
            ' matching type here, while the library returns its own subclass, such as BootTrigger
            ' or LogonTrigger, with that trigger's settings.
            Dim type As TaskTriggerType = TaskTriggerType.Custom
            [Enum].TryParse(e.Name.LocalName.Replace("Trigger", ""), type)
            result = New Trigger With {.TriggerType = type}
        End If

        Dim start As String = TaskXml.Text(e, "StartBoundary")
        Dim finish As String = TaskXml.Text(e, "EndBoundary")
        result.Enabled = TaskXml.Bool(e, "Enabled", True)
        result.StartBoundary = If(start Is Nothing, Date.MinValue, XmlConvert.ToDateTime(start, XmlDateTimeSerializationMode.Local))
        result.EndBoundary = If(finish Is Nothing, Date.MaxValue, XmlConvert.ToDateTime(finish, XmlDateTimeSerializationMode.Local))
        result.Repetition = New RepetitionPattern With {
            .Interval = TaskXml.Duration(e, "Repetition/Interval", TimeSpan.Zero),
            .Duration = TaskXml.Duration(e, "Repetition/Duration", TimeSpan.Zero)}
        result.RandomDelay = TaskXml.Duration(e, "RandomDelay", TimeSpan.Zero)
        Return result
    End Function
End Class

Public Class TimeTrigger
    Inherits Trigger
End Class

Public Class DailyTrigger
    Inherits Trigger
    Public Property DaysInterval As Short
End Class

Public Class WeeklyTrigger
    Inherits Trigger
    Public Property WeeksInterval As Short
    Public Property DaysOfWeek As DaysOfTheWeek
End Class

Public Class MonthlyTrigger
    Inherits Trigger
    Public Property DaysOfMonth As Integer()
    Public Property RunOnLastDayOfMonth As Boolean
    Public Property MonthsOfYear As MonthsOfTheYear
End Class

Public Class MonthlyDOWTrigger
    Inherits Trigger
    Public Property WeeksOfMonth As WhichWeek
    Public Property DaysOfWeek As DaysOfTheWeek
    Public Property MonthsOfYear As MonthsOfTheYear
End Class

Public Class Action
    Public Property ActionType As TaskActionType

    Public Overrides Function ToString() As String
        Return ActionType.ToString() + " action"
    End Function

    Friend Shared Function Read(ByVal e As XElement) As Action
        Select Case e.Name.LocalName
            Case "Exec"
                Return New ExecAction With {.ActionType = TaskActionType.Execute, .Path = TaskXml.Text(e, "Command"),
                    .Arguments = TaskXml.Text(e, "Arguments"), .WorkingDirectory = TaskXml.Text(e, "WorkingDirectory")}
            Case "SendEmail"
                Return New EmailAction With {.ActionType = TaskActionType.SendEmail, .Subject = TaskXml.Text(e, "Subject"),
                    .Body = TaskXml.Text(e, "Body"), .To = TaskXml.Text(e, "To"), .Cc = TaskXml.Text(e, "Cc"),
                    .Attachments = TaskXml.Children(e, "Attachments").Select(Function(f) CObj(f.Value)).ToArray()}
            ' A ShowMessage element gives a plain Action here, without the title and message text
            ' that the library's ShowMessageAction carries, and any other element, COM handler or
            ' not, is read as a ComHandler action with no class id.
            Case "ShowMessage"
                Return New Action With {.ActionType = TaskActionType.ShowMessage}
            Case Else
                Return New Action With {.ActionType = TaskActionType.ComHandler}
        End Select
    End Function
End Class

Public Class ExecAction
    Inherits Action
    Public Property Path As String
    Public Property Arguments As String
    Public Property WorkingDirectory As String
End Class

''' <summary>
''' Only these members are read here, while the library's EmailAction also carries the server,
''' sender, Bcc, reply-to address and header fields.
''' </summary>
Public Class EmailAction
    Inherits Action
    Public Property Subject As String
    Public Property Body As String
    Public Property [To] As String
    Public Property Cc As String
    Public Property Attachments As Object()
End Class

''' <summary>
''' Reads the task format's elements by their paths below an element, such as
''' "Settings/RestartOnFailure/Count".
''' </summary>
Friend Module TaskXml
    Private ReadOnly Ns As XNamespace = "http://schemas.microsoft.com/windows/2004/02/mit/task"

    Public Function Child(ByVal e As XElement, ByVal path As String) As XElement
        For Each name As String In path.Split("/"c)
            e = e?.Element(Ns + name)
        Next
        Return e
    End Function

    Public Function Children(ByVal e As XElement, ByVal path As String) As IEnumerable(Of XElement)
        Return If(Child(e, path)?.Elements(), Enumerable.Empty(Of XElement)())
    End Function

    Public Function Text(ByVal e As XElement, ByVal path As String) As String
        Return Child(e, path)?.Value
    End Function

    Public Function Bool(ByVal e As XElement, ByVal path As String, ByVal absent As Boolean) As Boolean
        Dim value As String = Text(e, path)
        Return If(value Is Nothing, absent, XmlConvert.ToBoolean(value))
    End Function

    Public Function Duration(ByVal e As XElement, ByVal path As String, ByVal absent As TimeSpan) As TimeSpan
        Dim value As String = Text(e, path)
        Return If(value Is Nothing, absent, XmlConvert.ToTimeSpan(value))
    End Function

    ''' <summary>
    ''' The sum of the enum's members named by the element's children, such as Monday and Friday.
    ''' </summary>
    Public Function Flags(ByVal e As XElement, ByVal path As String, ByVal type As Type, ByVal absent As Integer) As Integer
        If Child(e, path) Is Nothing Then Return absent
        Return Children(e, path).Sum(Function(x) CInt([Enum].Parse(type, x.Name.LocalName)))
    End Function
End Module

Public Enum TaskTriggerType
    [Event]
    Time
    Daily
    Weekly
    Monthly
    MonthlyDOW
    Idle
    Registration
    Boot
    Logon
    SessionStateChange
    Custom
End Enum

''' <summary>
''' These values run from 0 to 3 here, while the library follows the Task Scheduler API: Execute 0,
''' ComHandler 5, SendEmail 6 and ShowMessage 7. Code that compares by name sees no difference.
''' </summary>
Public Enum TaskActionType
    Execute
    ComHandler
    SendEmail
    ShowMessage
End Enum

Public Enum TaskRunLevel
    LUA
    Highest
End Enum

Public Enum TaskInstancesPolicy
    Parallel
    Queue
    IgnoreNew
    StopExisting
End Enum

<Flags()>
Public Enum DaysOfTheWeek
    Sunday = 1
    Monday = 2
    Tuesday = 4
    Wednesday = 8
    Thursday = 16
    Friday = 32
    Saturday = 64
End Enum

<Flags()>
Public Enum MonthsOfTheYear
    January = 1
    February = 2
    March = 4
    April = 8
    May = 16
    June = 32
    July = 64
    August = 128
    September = 256
    October = 512
    November = 1024
    December = 2048
    AllMonths = 4095
End Enum

<Flags()>
Public Enum WhichWeek
    FirstWeek = 1
    SecondWeek = 2
    ThirdWeek = 4
    FourthWeek = 8
    LastWeek = 16
    AllWeeks = 31
End Enum
