''' <summary>
''' Wraps an adTempus job as a list entry that starts out selected and displays as the job's fully
''' qualified name, while keeping the job itself for later use.
''' </summary>
Friend Class JobListItem
	Private m_Job As RenroTia.adTempus.Client.Job
    Public Property Selected As Boolean
    Public Sub New(ByVal source As RenroTia.adTempus.Client.Job)
        m_Job = source
        Me.Selected = True
    End Sub

    Public ReadOnly Property Job() As RenroTia.adTempus.Client.Job
        Get
            Return m_Job
        End Get
    End Property

    Public ReadOnly Property FullyQualifiedName As String
        Get
            Return Me.Job.FullyQualifiedName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.FullyQualifiedName
    End Function
End Class
