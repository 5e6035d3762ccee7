<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class JobImportWindow
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnReadTasks = New System.Windows.Forms.Button()
        Me.taskList = New System.Windows.Forms.CheckedListBox()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.outputBox = New System.Windows.Forms.TextBox()
        Me.btnSaveJobs = New System.Windows.Forms.Button()
        Me.btnSaveMessages = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.importedJobsList = New System.Windows.Forms.DataGridView()
        Me.jobSelected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ImportedObjectDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnEditObject = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabSource = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.targetComputerName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.rbLocalComputer = New System.Windows.Forms.RadioButton()
        Me.rbRemoteComputer = New System.Windows.Forms.RadioButton()
        Me.tabImport = New System.Windows.Forms.TabPage()
        Me.btnSelectNoTasks = New System.Windows.Forms.LinkLabel()
        Me.btnSelectAllTasks = New System.Windows.Forms.LinkLabel()
        Me.tabSave = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.connectUserId = New System.Windows.Forms.TextBox()
        Me.connectPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        CType(Me.importedJobsList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.tabSource.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.tabImport.SuspendLayout()
        Me.tabSave.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnReadTasks
        '
        Me.btnReadTasks.Location = New System.Drawing.Point(3, 277)
        Me.btnReadTasks.Name = "btnReadTasks"
        Me.btnReadTasks.Size = New System.Drawing.Size(138, 23)
        Me.btnReadTasks.TabIndex = 0
        Me.btnReadTasks.Text = "Read Scheduled Tasks"
        Me.btnReadTasks.UseVisualStyleBackColor = True
        '
        'taskList
        '
        Me.taskList.CheckOnClick = True
        Me.taskList.FormattingEnabled = True
        Me.taskList.Location = New System.Drawing.Point(6, 29)
        Me.taskList.Name = "taskList"
        Me.taskList.Size = New System.Drawing.Size(822, 244)
        Me.taskList.TabIndex = 1
        '
        'btnImport
        '
        Me.btnImport.Location = New System.Drawing.Point(3, 312)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(138, 23)
        Me.btnImport.TabIndex = 2
        Me.btnImport.Text = "Import"
        Me.btnImport.UseVisualStyleBackColor = True
        '
        'outputBox
        '
        Me.outputBox.Location = New System.Drawing.Point(12, 397)
        Me.outputBox.Multiline = True
        Me.outputBox.Name = "outputBox"
        Me.outputBox.ReadOnly = True
        Me.outputBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.outputBox.Size = New System.Drawing.Size(832, 144)
        Me.outputBox.TabIndex = 3
        '
        'btnSaveJobs
        '
        Me.btnSaveJobs.Location = New System.Drawing.Point(3, 315)
        Me.btnSaveJobs.Name = "btnSaveJobs"
        Me.btnSaveJobs.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveJobs.TabIndex = 4
        Me.btnSaveJobs.Text = "Save Jobs"
        Me.btnSaveJobs.UseVisualStyleBackColor = True
        '
        'btnSaveMessages
        '
        Me.btnSaveMessages.Location = New System.Drawing.Point(13, 547)
        Me.btnSaveMessages.Name = "btnSaveMessages"
        Me.btnSaveMessages.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveMessages.TabIndex = 5
        Me.btnSaveMessages.Text = "Save Log"
        Me.btnSaveMessages.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(108, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Select tasks to import"
        '
        'importedJobsList
        '
        Me.importedJobsList.AllowUserToAddRows = False
        Me.importedJobsList.AllowUserToDeleteRows = False
        Me.importedJobsList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.importedJobsList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.jobSelected, Me.ImportedObjectDescription, Me.btnEditObject})
        Me.importedJobsList.Location = New System.Drawing.Point(3, 18)
        Me.importedJobsList.MultiSelect = False
        Me.importedJobsList.Name = "importedJobsList"
        Me.importedJobsList.RowHeadersVisible = False
        Me.importedJobsList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.importedJobsList.Size = New System.Drawing.Size(825, 267)
        Me.importedJobsList.TabIndex = 1
        '
        'jobSelected
        '
        Me.jobSelected.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCellsExceptHeader
        Me.jobSelected.DataPropertyName = "Selected"
        Me.jobSelected.HeaderText = ""
        Me.jobSelected.Name = "jobSelected"
        Me.jobSelected.Width = 5
        '
        'ImportedObjectDescription
        '
        Me.ImportedObjectDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ImportedObjectDescription.DataPropertyName = "FullyQualifiedName"
        Me.ImportedObjectDescription.HeaderText = "Name"
        Me.ImportedObjectDescription.Name = "ImportedObjectDescription"
        '
        'btnEditObject
        '
        Me.btnEditObject.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.btnEditObject.HeaderText = ""
        Me.btnEditObject.Name = "btnEditObject"
        Me.btnEditObject.Text = "Edit..."
        Me.btnEditObject.UseColumnTextForButtonValue = True
        Me.btnEditObject.Width = 5
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabSource)
        Me.TabControl1.Controls.Add(Me.tabImport)
        Me.TabControl1.Controls.Add(Me.tabSave)
        Me.TabControl1.Location = New System.Drawing.Point(13, 24)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(843, 367)
        Me.TabControl1.TabIndex = 8
        '
        'tabSource
        '
        Me.tabSource.Controls.Add(Me.GroupBox2)
        Me.tabSource.Controls.Add(Me.GroupBox1)
        Me.tabSource.Controls.Add(Me.btnReadTasks)
        Me.tabSource.Location = New System.Drawing.Point(4, 22)
        Me.tabSource.Name = "tabSource"
        Me.tabSource.Padding = New System.Windows.Forms.Padding(3)
        Me.tabSource.Size = New System.Drawing.Size(835, 341)
        Me.tabSource.TabIndex = 0
        Me.tabSource.Text = "Source"
        Me.tabSource.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.targetComputerName)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.rbLocalComputer)
        Me.GroupBox1.Controls.Add(Me.rbRemoteComputer)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 17)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(405, 99)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Source"
        '
        'targetComputerName
        '
        Me.targetComputerName.Location = New System.Drawing.Point(123, 73)
        Me.targetComputerName.Name = "targetComputerName"
        Me.targetComputerName.Size = New System.Drawing.Size(263, 20)
        Me.targetComputerName.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 23)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(186, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Read Windows Schedule Tasks from:"
        '
        'rbLocalComputer
        '
        Me.rbLocalComputer.AutoSize = True
        Me.rbLocalComputer.Checked = True
        Me.rbLocalComputer.Location = New System.Drawing.Point(5, 53)
        Me.rbLocalComputer.Name = "rbLocalComputer"
        Me.rbLocalComputer.Size = New System.Drawing.Size(98, 17)
        Me.rbLocalComputer.TabIndex = 1
        Me.rbLocalComputer.TabStop = True
        Me.rbLocalComputer.Text = "Local computer"
        Me.rbLocalComputer.UseVisualStyleBackColor = True
        '
        'rbRemoteComputer
        '
        Me.rbRemoteComputer.AutoSize = True
        Me.rbRemoteComputer.Location = New System.Drawing.Point(5, 76)
        Me.rbRemoteComputer.Name = "rbRemoteComputer"
        Me.rbRemoteComputer.Size = New System.Drawing.Size(112, 17)
        Me.rbRemoteComputer.TabIndex = 2
        Me.rbRemoteComputer.Text = "Remote computer:"
        Me.rbRemoteComputer.UseVisualStyleBackColor = True
        '
        'tabImport
        '
        Me.tabImport.Controls.Add(Me.btnSelectNoTasks)
        Me.tabImport.Controls.Add(Me.btnSelectAllTasks)
        Me.tabImport.Controls.Add(Me.taskList)
        Me.tabImport.Controls.Add(Me.btnImport)
        Me.tabImport.Controls.Add(Me.Label1)
        Me.tabImport.Location = New System.Drawing.Point(4, 22)
        Me.tabImport.Name = "tabImport"
        Me.tabImport.Padding = New System.Windows.Forms.Padding(3)
        Me.tabImport.Size = New System.Drawing.Size(835, 341)
        Me.tabImport.TabIndex = 1
        Me.tabImport.Text = "Import"
        Me.tabImport.UseVisualStyleBackColor = True
        '
        'btnSelectNoTasks
        '
        Me.btnSelectNoTasks.AutoSize = True
        Me.btnSelectNoTasks.Location = New System.Drawing.Point(63, 276)
        Me.btnSelectNoTasks.Name = "btnSelectNoTasks"
        Me.btnSelectNoTasks.Size = New System.Drawing.Size(66, 13)
        Me.btnSelectNoTasks.TabIndex = 7
        Me.btnSelectNoTasks.TabStop = True
        Me.btnSelectNoTasks.Text = "Select None"
        '
        'btnSelectAllTasks
        '
        Me.btnSelectAllTasks.AutoSize = True
        Me.btnSelectAllTasks.Location = New System.Drawing.Point(6, 276)
        Me.btnSelectAllTasks.Name = "btnSelectAllTasks"
        Me.btnSelectAllTasks.Size = New System.Drawing.Size(51, 13)
        Me.btnSelectAllTasks.TabIndex = 6
        Me.btnSelectAllTasks.TabStop = True
        Me.btnSelectAllTasks.Text = "Select All"
        '
        'tabSave
        '
        Me.tabSave.Controls.Add(Me.importedJobsList)
        Me.tabSave.Controls.Add(Me.btnSaveJobs)
        Me.tabSave.Location = New System.Drawing.Point(4, 22)
        Me.tabSave.Name = "tabSave"
        Me.tabSave.Size = New System.Drawing.Size(835, 341)
        Me.tabSave.TabIndex = 2
        Me.tabSave.Text = "Save"
        Me.tabSave.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.connectPassword)
        Me.GroupBox2.Controls.Add(Me.connectUserId)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 132)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(405, 139)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Credentials"
        '
        'connectUserId
        '
        Me.connectUserId.Location = New System.Drawing.Point(71, 77)
        Me.connectUserId.Name = "connectUserId"
        Me.connectUserId.Size = New System.Drawing.Size(132, 20)
        Me.connectUserId.TabIndex = 4
        '
        'connectPassword
        '
        Me.connectPassword.Location = New System.Drawing.Point(71, 103)
        Me.connectPassword.Name = "connectPassword"
        Me.connectPassword.Size = New System.Drawing.Size(132, 20)
        Me.connectPassword.TabIndex = 5
        Me.connectPassword.UseSystemPasswordChar = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 84)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(46, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "User ID:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 106)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Password:"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(12, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(387, 35)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Enter Windows account credentials, or leave blank to connect under current identi" & _
    "ty."
        '
        'JobImportWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(856, 582)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnSaveMessages)
        Me.Controls.Add(Me.outputBox)
        Me.Name = "JobImportWindow"
        Me.ShowIcon = False
        Me.Text = "Windows Scheduler Import"
        CType(Me.importedJobsList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.tabSource.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tabImport.ResumeLayout(False)
        Me.tabImport.PerformLayout()
        Me.tabSave.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnReadTasks As System.Windows.Forms.Button
    Friend WithEvents taskList As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents outputBox As System.Windows.Forms.TextBox
    Friend WithEvents btnSaveJobs As System.Windows.Forms.Button
    Friend WithEvents btnSaveMessages As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents importedJobsList As System.Windows.Forms.DataGridView
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tabSource As System.Windows.Forms.TabPage
    Friend WithEvents tabImport As System.Windows.Forms.TabPage
    Friend WithEvents tabSave As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents targetComputerName As System.Windows.Forms.TextBox
    Friend WithEvents rbLocalComputer As System.Windows.Forms.RadioButton
    Friend WithEvents rbRemoteComputer As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents jobSelected As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents ImportedObjectDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnEditObject As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents btnSelectNoTasks As System.Windows.Forms.LinkLabel
    Friend WithEvents btnSelectAllTasks As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents connectPassword As System.Windows.Forms.TextBox
    Friend WithEvents connectUserId As System.Windows.Forms.TextBox
End Class
