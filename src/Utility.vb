''' <summary>
''' Helpers that build a unique name for a Windows scheduled task and switch the wait cursor on and
''' off.
''' </summary>
Friend Module Utility
    Public Function FullyQualifiedTaskName(ByVal winTask As Microsoft.Win32.TaskScheduler.Task) As String
        Dim sb As New System.Text.StringBuilder
        ' For example, if the folder text is \Ops\Nightly and the task is Backup, the result is
        ' Ops\Nightly\Backup.
        sb.Append(winTask.Folder.ToString().TrimStart("\"c)) 'names are only unique in context to the Folder
        sb.Append("\")
        sb.Append(winTask.Name)
        Return sb.ToString()
    End Function

    Public Sub ShowHourglass(ByVal bShow As Boolean)
        If bShow = True Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Else
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End If
    End Sub
End Module
