' Stand-in for the scheduler's client library (RenroTia.adTempus.Client). The scheduler is a
' server that can't be had here: this is an in-memory store of groups, jobs, credential profiles
' and notification recipients, with only the members that the plug-in calls.
Imports RenroTia.adTempus.Shared

Namespace Client
    Public Class Scheduler
        Friend ReadOnly RootGroup As JobGroup
        Friend ReadOnly CredentialProfiles As New List(Of CredentialProfile)
        Friend ReadOnly Recipients As New List(Of NotificationIndividual)

        Public Sub New()
            RootGroup = New JobGroup(Me, Nothing)
        End Sub

        Public Function NewDataContext() As DataContext
            Return New DataContext(Me)
        End Function
    End Class

    Public Class DataContext
        Implements IDisposable

        Public ReadOnly Property Scheduler As Scheduler

        Friend Sub New(ByVal scheduler As Scheduler)
            Me.Scheduler = scheduler
        End Sub

        ''' <summary>
        ''' A new, unsaved object of the class that the id names.
        ''' </summary>
        Public Function CreateObject(ByVal id As ClassID) As Object
            Dim name As String = If(id = ClassID.CalendarSchedule, "Schedule", id.ToString())
            Return Activator.CreateInstance(GetType(Scheduler).Assembly.GetType("RenroTia.adTempus.Client." + name, True))
        End Function

        Public Function GetObject(ByVal oid As Guid) As Object
            Return If(oid = WellKnownOIDs.RootGroup, Scheduler.RootGroup, Nothing)
        End Function

        ''' <summary>
        ''' The stored profile for the user ID, ignoring case; the stand-in ignores the other
        ''' arguments.
        ''' </summary>
        Public Function GetCredentialProfile(ByVal userId As String, ByVal domain As String, ByVal password As String) As CredentialProfile
            Return Scheduler.CredentialProfiles.FirstOrDefault(Function(p) String.Equals(p.UserID, userId, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetNotificationRecipientsForAddress(ByVal addressType As NotificationAddressType, ByVal address As String) As List(Of NotificationIndividual)
            Return Scheduler.Recipients.Where(Function(r) r.Addresses.Any(Function(a) a.AddressType = addressType AndAlso String.Equals(a.RecipientAddress, address, StringComparison.OrdinalIgnoreCase))).ToList()
        End Function

        ''' <summary>
        ''' The stand-in stores each object as it is saved, so a unit of work holds nothing.
        ''' </summary>
        Public Sub CreateUnitOfWork()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class JobGroup
        Friend ReadOnly Scheduler As Scheduler
        Private ReadOnly m_Parent As JobGroup
        Friend ReadOnly Jobs As New List(Of Job)
        Private ReadOnly m_Groups As New List(Of JobGroup)

        Public Property Name As String

        Friend Sub New(ByVal scheduler As Scheduler, ByVal parent As JobGroup)
            Me.Scheduler = scheduler
            m_Parent = parent
        End Sub

        ''' <summary>
        ''' The saved jobs of this group alone; the plug-in never asks for those of subgroups.
        ''' </summary>
        Public Function GetJobs(ByVal options As ObjectFetchOptions, ByVal recursive As Boolean) As List(Of Job)
            Return New List(Of Job)(Jobs)
        End Function

        Public Function GetGroups(ByVal options As ObjectFetchOptions, ByVal recursive As Boolean) As Collections.JobGroupCollection
            Dim result As New Collections.JobGroupCollection()
            result.AddRange(m_Groups)
            Return result
        End Function

        Public Function NewJob() As Job
            Return New Job(Me)
        End Function

        Public Function NewGroup() As JobGroup
            Return New JobGroup(Scheduler, Me)
        End Function

        Public Sub Save()
            If Not m_Parent.m_Groups.Contains(Me) Then m_Parent.m_Groups.Add(Me)
        End Sub

        ''' <summary>
        ''' The child's name behind the names of this group and its parents, joined by
        ''' backslashes, the root left out: Reports\Backup.
        ''' </summary>
        Friend Function Qualify(ByVal childName As String) As String
            Return If(m_Parent Is Nothing, childName, m_Parent.Qualify(Name) + "\" + childName)
        End Function
    End Class

    Public Class Job
        Private ReadOnly m_Group As JobGroup

        Friend Sub New(ByVal group As JobGroup)
            m_Group = group
        End Sub

        Public Property Name As String
        Public Property Description As String
        Public Property Credentials As CredentialProfile
        Public ReadOnly Property Triggers As New List(Of Trigger)
        Public ReadOnly Property Steps As New List(Of JobStep)
        Public ReadOnly Property Responses As New List(Of Response)
        Public Property HoldType As HoldType
        Public Property RunElevated As Boolean
        Public Property UserInteractionMode As UserInteractionMode
        Public Property AlreadyRunningBehavior As AlreadyRunningBehavior
        Public Property WaitStartLimit As Integer
        Public Property RestartOptions As RestartOptions

        Public ReadOnly Property FullyQualifiedName As String
            Get
                Return m_Group.Qualify(Name)
            End Get
        End Property

        ''' <summary>
        ''' Stores the job in its group, with its credential profile and its e-mail recipients, so
        ''' that later look-ups find them. A job without a name, or whose name another job of the
        ''' group holds, adds an Error message and stores nothing.
        ''' </summary>
        Public Sub Save(ByVal messages As MessageCollection)
            If String.IsNullOrEmpty(Name) Then
                messages.Add(New Message(MessageSeverity.Error, "A job must have a name."))
            ElseIf m_Group.Jobs.Any(Function(j) j IsNot Me AndAlso String.Equals(j.Name, Name, StringComparison.OrdinalIgnoreCase)) Then
                messages.Add(New Message(MessageSeverity.Error, "A job named """ + Name + """ already exists in this group."))
            Else
                If Not m_Group.Jobs.Contains(Me) Then m_Group.Jobs.Add(Me)
                Dim store As Scheduler = m_Group.Scheduler
                If Credentials IsNot Nothing AndAlso Not store.CredentialProfiles.Contains(Credentials) Then store.CredentialProfiles.Add(Credentials)
                For Each notify As NotificationTask In Steps.Select(Function(s) s.Task).OfType(Of NotificationTask)()
                    store.Recipients.AddRange(notify.Recipients.Except(store.Recipients))
                Next
            End If
        End Sub
    End Class

    Public Class Trigger
        Public Property Enabled As Boolean
    End Class

    Public Class ScheduleTrigger
        Inherits Trigger
        Public ReadOnly Property Schedules As New List(Of Schedule)
    End Class

    Public Class Schedule
        Public Property DateCriterion As DateCriterion
        Public Property TimeCriterion As TimeCriterion
    End Class

    Public Class DateCriterion
        Public Property CriterionType As DateCriterionType
        Public Property StartDate As Date
        ''' <summary>Nothing: no end date.</summary>
        Public Property EndDate As Date?
        Public Property Interval As Integer
        Public ReadOnly Property Days As New List(Of DaySpecification)
    End Class

    ''' <summary>
    ''' The set days are read from the arrays, whose index 0 is unused: Weekdays(1) is Sunday,
    ''' Months(1) January, Days(31) the 31st; LastDayOfMonth stands for the last day of any month.
    ''' </summary>
    Public Class DaySpecification
        Public Property SpecificationType As DaySpecificationType
        Public Property Recurrence As Integer
        Public Property Occurrence As OccurrenceType
        Public ReadOnly Weekdays(7) As Boolean
        Public ReadOnly Months(12) As Boolean
        Public ReadOnly Days(31) As Boolean
        Public Property LastDayOfMonth As Boolean

        Public Sub SetWeekday(ByVal day As Integer, ByVal value As Boolean)
            Weekdays(day) = value
        End Sub

        Public Sub SetMonth(ByVal month As Integer, ByVal value As Boolean)
            Months(month) = value
        End Sub

        Public Sub SetDay(ByVal day As Integer, ByVal value As Boolean)
            Days(day) = value
        End Sub
    End Class

    Public Class TimeCriterion
        Public Property CriterionType As TimeCriterionType
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property IntervalType As DayTimeInterval
        Public Property Interval As Integer
        Public ReadOnly Property Times As New List(Of Date)
        ''' <summary>Seconds within which the run starts at random.</summary>
        Public Property StartWithin As Integer
    End Class

    Public Class JobStep
        ''' <summary>A ProgramExecutionTask or a NotificationTask.</summary>
        Public Property Task As Object
        Public ReadOnly Property Responses As New List(Of Response)
    End Class

    Public Class ProgramExecutionTask
        Public Property ExecutionTarget As String
        Public Property CommandLineParameters As String
        Public Property StartupDirectory As String
    End Class

    Public Class NotificationTask
        Public Property NotificationSubject As String
        Public Property NotificationMessage As String
        Public ReadOnly Property Recipients As New List(Of NotificationIndividual)
        Public ReadOnly Property Attachments As New List(Of FileCaptureSpec)
    End Class

    Public Class NotificationIndividual
        Public Property Name As String
        Public ReadOnly Property Addresses As New List(Of NotificationAddress)
    End Class

    Public Class NotificationAddress
        Public Property AddressType As NotificationAddressType
        Public Property RecipientAddress As String
    End Class

    Public Class CredentialProfile
        Public Property UserID As String
    End Class

    Public Class FileCaptureSpec
        Public Property FileSpecification As String
    End Class

    Public Class Response
        Public ReadOnly Property Events As New List(Of ResponseEvent)
        Public ReadOnly Property Actions As New List(Of JobControlAction)
    End Class

    Public Class ResponseEvent
        Public Property [Event] As JobEvent
        Public Property ThresholdType As EventThresholdType
        ''' <summary>Seconds.</summary>
        Public Property Threshold As Integer
    End Class

    Public Class JobControlAction
        Public Property ControlType As JobControlActionType
        ''' <summary>Seconds.</summary>
        Public Property RestartDelay As Integer
        Public Property RetryLimit As Integer
    End Class
End Namespace

Namespace Client.Collections
    Public Class JobGroupCollection
        Inherits List(Of JobGroup)
    End Class
End Namespace
