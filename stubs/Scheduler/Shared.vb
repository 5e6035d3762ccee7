' Stand-in for the scheduler's shared library (RenroTia.adTempus.Shared): the ids, enums and
' message types that the plug-in uses.
Namespace [Shared]
    Public Enum ClassID
        JobStep
        ProgramExecutionTask
        NotificationTask
        NotificationIndividual
        NotificationAddress
        CredentialProfile
        FileCaptureSpec
        ScheduleTrigger
        CalendarSchedule
        DateCriterion
        DaySpecification
        TimeCriterion
        Response
        ResponseEvent
        JobControlAction
    End Enum

    Public Class WellKnownOIDs
        Public Shared ReadOnly RootGroup As New Guid("00000000-0000-0000-0000-000000000001")
    End Class

    Public Enum HoldType
        None
        HoldPending
        HoldForEver
    End Enum

    Public Enum UserInteractionMode
        FullyInteractive
    End Enum

    Public Enum AlreadyRunningBehavior
        AllowSimultaneousExecution
        Skip
        WaitForStart
    End Enum

    Public Enum RestartOptions
        None
        RunIfMissed
    End Enum

    Public Enum ObjectFetchOptions
        Simple
    End Enum

    Public Enum NotificationAddressType
        Email
    End Enum

    Public Enum EventThresholdType
        Duration
    End Enum

    Public Enum DateCriterionType
        SpecificDays
        DayInterval
    End Enum

    Public Enum DaySpecificationType
        SpecificMonthWeekDay
        SpecificWeekWeekDay
        SpecificWeekDayMonth
    End Enum

    Public Enum OccurrenceType
        FirstWeek
        SecondWeek
        ThirdWeek
        FourthWeek
        LastWeekOfMonth
    End Enum

    Public Enum TimeCriterionType
        TimeInterval
        Times
    End Enum

    Public Enum DayTimeInterval
        Minutes
    End Enum

    Public Enum JobEvent
        JobException
        StepIsRunning
    End Enum

    Public Enum JobControlActionType
        RestartStep
        TerminateStep
    End Enum

    Public Enum MessageSeverity
        Information
        Warning
        [Error]
    End Enum

    Public Module Bitmask
        Public Function HasBit(ByVal value As Integer, ByVal bit As Integer) As Boolean
            Return (value And (1 << bit)) <> 0
        End Function
    End Module

    Public Class EmailRecipient
        Public Property Name As String
        Public Property Address As String

        ''' <summary>
        ''' Parses "Name &lt;address&gt;" or a bare address; Nothing when the text is no address.
        ''' </summary>
        Public Shared Function FromString(ByVal text As String) As EmailRecipient
            Try
                Dim parsed As New System.Net.Mail.MailAddress(text.Trim())
                Return New EmailRecipient With {.Name = parsed.DisplayName, .Address = parsed.Address}
            Catch ex As FormatException
                Return Nothing
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function
    End Class

    Public Class Message
        <Flags()>
        Public Enum FormatOptions
            Simple = 1
            Multiline = 2
        End Enum

        Public Property Severity As MessageSeverity
        Public Property Text As String

        Public Sub New(ByVal severity As MessageSeverity, ByVal text As String)
            Me.Severity = severity
            Me.Text = text
        End Sub
    End Class

    Public Class MessageCollection
        Inherits List(Of Message)

        Public ReadOnly Property HighestSeverity As MessageSeverity
            Get
                Return If(Count = 0, MessageSeverity.Information, Me.Max(Function(m) m.Severity))
            End Get
        End Property

        ' The messages' texts, one a line with Multiline, else on one line.
        Public Overloads Function ToString(ByVal options As Message.FormatOptions) As String
            Dim separator As String = If(options.HasFlag(Message.FormatOptions.Multiline), Environment.NewLine, " ")
            Return String.Join(separator, Me.Select(Function(m) m.Text))
        End Function
    End Class

    Public Class MessageException
        Inherits Exception

        Public ReadOnly Property ContainedMessage As Message

        Public Sub New(ByVal message As Message)
            MyBase.New(message.Text)
            ContainedMessage = message
        End Sub
    End Class
End Namespace
