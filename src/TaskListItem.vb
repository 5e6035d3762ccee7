''' <summary>
''' Computes a Windows scheduled task's folder-qualified name once at construction and uses it as
''' its display text, without keeping the task object.
''' </summary>
Friend Class TaskListItem
	Private m_FullName As String
	Public Sub New(ByVal source As Microsoft.Win32.TaskScheduler.Task)
        m_FullName = Utility.FullyQualifiedTaskName(source)

    End Sub

    Public ReadOnly Property FullName As String
        Get
            Return m_FullName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_FullName
    End Function
End Class
