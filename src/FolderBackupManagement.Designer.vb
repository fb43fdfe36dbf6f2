<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FolderBackupManagement
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FolderBackupManagement))
        Me.lvFolders = New System.Windows.Forms.ListView()
        Me.colCheckbox = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colSource = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colTarget = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colLastBackup = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnOpenReadonlyConsole = New System.Windows.Forms.Button()
        Me.UserManualAndEULAbtn = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnRestore = New System.Windows.Forms.Button()
        Me.btnBackup = New System.Windows.Forms.Button()
        Me.pnlOptions = New System.Windows.Forms.Panel()
        Me.btnConfigNameEdit = New System.Windows.Forms.Button()
        Me.cmbConfigFile = New System.Windows.Forms.ComboBox()
        Me.lblConfig = New System.Windows.Forms.Label()
        Me.cmbConflictAction = New System.Windows.Forms.ComboBox()
        Me.lblConflict = New System.Windows.Forms.Label()
        Me.dtpBackupTime = New System.Windows.Forms.DateTimePicker()
        Me.chkAutoBackup = New System.Windows.Forms.CheckBox()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.progressBar = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.pnlButtons.SuspendLayout()
        Me.pnlOptions.SuspendLayout()
        Me.pnlStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvFolders
        '
        Me.lvFolders.CheckBoxes = True
        Me.lvFolders.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colCheckbox, Me.colSource, Me.colTarget, Me.colLastBackup})
        Me.lvFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvFolders.FullRowSelect = True
        Me.lvFolders.HideSelection = False
        Me.lvFolders.Location = New System.Drawing.Point(0, 92)
        Me.lvFolders.Name = "lvFolders"
        Me.lvFolders.Size = New System.Drawing.Size(800, 277)
        Me.lvFolders.TabIndex = 0
        Me.lvFolders.UseCompatibleStateImageBehavior = False
        Me.lvFolders.View = System.Windows.Forms.View.Details
        '
        'colCheckbox
        '
        Me.colCheckbox.Text = ""
        Me.colCheckbox.Width = 30
        '
        'colSource
        '
        Me.colSource.Text = "源文件夹"
        Me.colSource.Width = 250
        '
        'colTarget
        '
        Me.colTarget.Text = "目标文件夹"
        Me.colTarget.Width = 250
        '
        'colLastBackup
        '
        Me.colLastBackup.Text = "上次备份时间"
        Me.colLastBackup.Width = 180
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOpenReadonlyConsole)
        Me.pnlButtons.Controls.Add(Me.UserManualAndEULAbtn)
        Me.pnlButtons.Controls.Add(Me.btnAdd)
        Me.pnlButtons.Controls.Add(Me.btnDelete)
        Me.pnlButtons.Controls.Add(Me.btnRestore)
        Me.pnlButtons.Controls.Add(Me.btnBackup)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlButtons.Location = New System.Drawing.Point(0, 0)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(800, 46)
        Me.pnlButtons.TabIndex = 1
        '
        'btnOpenReadonlyConsole
        '
        Me.btnOpenReadonlyConsole.Location = New System.Drawing.Point(637, 9)
        Me.btnOpenReadonlyConsole.Name = "btnOpenReadonlyConsole"
        Me.btnOpenReadonlyConsole.Size = New System.Drawing.Size(160, 28)
        Me.btnOpenReadonlyConsole.TabIndex = 5
        Me.btnOpenReadonlyConsole.Text = "打开控制台 (只读)"
        Me.btnOpenReadonlyConsole.UseVisualStyleBackColor = True
        '
        'UserManualAndEULAbtn
        '
        Me.UserManualAndEULAbtn.Location = New System.Drawing.Point(504, 9)
        Me.UserManualAndEULAbtn.Name = "UserManualAndEULAbtn"
        Me.UserManualAndEULAbtn.Size = New System.Drawing.Size(127, 28)
        Me.UserManualAndEULAbtn.TabIndex = 4
        Me.UserManualAndEULAbtn.Text = "用户手册和EULA"
        Me.UserManualAndEULAbtn.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(12, 9)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(90, 28)
        Me.btnAdd.TabIndex = 0
        Me.btnAdd.Text = "添加 (&A)"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(398, 9)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(90, 28)
        Me.btnDelete.TabIndex = 3
        Me.btnDelete.Text = "删除 (&D)"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnRestore
        '
        Me.btnRestore.Location = New System.Drawing.Point(292, 9)
        Me.btnRestore.Name = "btnRestore"
        Me.btnRestore.Size = New System.Drawing.Size(90, 28)
        Me.btnRestore.TabIndex = 2
        Me.btnRestore.Text = "还原 (&R)"
        Me.btnRestore.UseVisualStyleBackColor = True
        '
        'btnBackup
        '
        Me.btnBackup.Location = New System.Drawing.Point(196, 9)
        Me.btnBackup.Name = "btnBackup"
        Me.btnBackup.Size = New System.Drawing.Size(90, 28)
        Me.btnBackup.TabIndex = 1
        Me.btnBackup.Text = "备份 (&B)"
        Me.btnBackup.UseVisualStyleBackColor = True
        '
        'pnlOptions
        '
        Me.pnlOptions.Controls.Add(Me.btnConfigNameEdit)
        Me.pnlOptions.Controls.Add(Me.cmbConfigFile)
        Me.pnlOptions.Controls.Add(Me.lblConfig)
        Me.pnlOptions.Controls.Add(Me.cmbConflictAction)
        Me.pnlOptions.Controls.Add(Me.lblConflict)
        Me.pnlOptions.Controls.Add(Me.dtpBackupTime)
        Me.pnlOptions.Controls.Add(Me.chkAutoBackup)
        Me.pnlOptions.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlOptions.Location = New System.Drawing.Point(0, 46)
        Me.pnlOptions.Name = "pnlOptions"
        Me.pnlOptions.Size = New System.Drawing.Size(800, 46)
        Me.pnlOptions.TabIndex = 2
        '
        'btnConfigNameEdit
        '
        Me.btnConfigNameEdit.Location = New System.Drawing.Point(690, 11)
        Me.btnConfigNameEdit.Name = "btnConfigNameEdit"
        Me.btnConfigNameEdit.Size = New System.Drawing.Size(107, 23)
        Me.btnConfigNameEdit.TabIndex = 6
        Me.btnConfigNameEdit.Text = "编辑配置文件"
        Me.btnConfigNameEdit.UseVisualStyleBackColor = True
        '
        'cmbConfigFile
        '
        Me.cmbConfigFile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConfigFile.FormattingEnabled = True
        Me.cmbConfigFile.Items.AddRange(New Object() {"Default"})
        Me.cmbConfigFile.Location = New System.Drawing.Point(587, 15)
        Me.cmbConfigFile.Name = "cmbConfigFile"
        Me.cmbConfigFile.Size = New System.Drawing.Size(96, 20)
        Me.cmbConfigFile.TabIndex = 5
        '
        'lblConfig
        '
        Me.lblConfig.AutoSize = True
        Me.lblConfig.Location = New System.Drawing.Point(522, 17)
        Me.lblConfig.Name = "lblConfig"
        Me.lblConfig.Size = New System.Drawing.Size(59, 12)
        Me.lblConfig.TabIndex = 4
        Me.lblConfig.Text = "配置文件:"
        '
        'cmbConflictAction
        '
        Me.cmbConflictAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConflictAction.FormattingEnabled = True
        Me.cmbConflictAction.Items.AddRange(New Object() {"覆盖", "跳过", "提示"})
        Me.cmbConflictAction.Location = New System.Drawing.Point(420, 15)
        Me.cmbConflictAction.Name = "cmbConflictAction"
        Me.cmbConflictAction.Size = New System.Drawing.Size(96, 20)
        Me.cmbConflictAction.TabIndex = 3
        '
        'lblConflict
        '
        Me.lblConflict.AutoSize = True
        Me.lblConflict.Location = New System.Drawing.Point(331, 17)
        Me.lblConflict.Name = "lblConflict"
        Me.lblConflict.Size = New System.Drawing.Size(83, 12)
        Me.lblConflict.TabIndex = 2
        Me.lblConflict.Text = "冲突处理方式:"
        '
        'dtpBackupTime
        '
        Me.dtpBackupTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpBackupTime.Location = New System.Drawing.Point(182, 14)
        Me.dtpBackupTime.Name = "dtpBackupTime"
        Me.dtpBackupTime.ShowCheckBox = True
        Me.dtpBackupTime.Size = New System.Drawing.Size(133, 21)
        Me.dtpBackupTime.TabIndex = 1
        '
        'chkAutoBackup
        '
        Me.chkAutoBackup.AutoSize = True
        Me.chkAutoBackup.Location = New System.Drawing.Point(12, 16)
        Me.chkAutoBackup.Name = "chkAutoBackup"
        Me.chkAutoBackup.Size = New System.Drawing.Size(168, 16)
        Me.chkAutoBackup.TabIndex = 0
        Me.chkAutoBackup.Text = "启用每日自动备份 (时间):"
        Me.chkAutoBackup.UseVisualStyleBackColor = True
        '
        'pnlStatus
        '
        Me.pnlStatus.Controls.Add(Me.progressBar)
        Me.pnlStatus.Controls.Add(Me.lblStatus)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlStatus.Location = New System.Drawing.Point(0, 369)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(800, 46)
        Me.pnlStatus.TabIndex = 3
        '
        'progressBar
        '
        Me.progressBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.progressBar.Location = New System.Drawing.Point(0, 32)
        Me.progressBar.Name = "progressBar"
        Me.progressBar.Size = New System.Drawing.Size(800, 14)
        Me.progressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.progressBar.TabIndex = 1
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatus.Location = New System.Drawing.Point(0, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(800, 46)
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.Text = "就绪"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FolderBackupManagement
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 415)
        Me.Controls.Add(Me.lvFolders)
        Me.Controls.Add(Me.pnlStatus)
        Me.Controls.Add(Me.pnlOptions)
        Me.Controls.Add(Me.pnlButtons)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FolderBackupManagement"
        Me.Text = "文件夹备份与还原工具"
        Me.pnlButtons.ResumeLayout(False)
        Me.pnlOptions.ResumeLayout(False)
        Me.pnlOptions.PerformLayout()
        Me.pnlStatus.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lvFolders As ListView
    Friend WithEvents colCheckbox As ColumnHeader
    Friend WithEvents colSource As ColumnHeader
    Friend WithEvents colTarget As ColumnHeader
    Friend WithEvents colLastBackup As ColumnHeader
    Friend WithEvents pnlButtons As Panel
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnRestore As Button
    Friend WithEvents btnBackup As Button
    Friend WithEvents pnlOptions As Panel
    Friend WithEvents cmbConflictAction As ComboBox
    Friend WithEvents lblConflict As Label
    Friend WithEvents dtpBackupTime As DateTimePicker
    Friend WithEvents chkAutoBackup As CheckBox
    Friend WithEvents pnlStatus As Panel
    Friend WithEvents progressBar As ProgressBar
    Friend WithEvents lblStatus As Label
    Friend WithEvents UserManualAndEULAbtn As Button
    Friend WithEvents lblConfig As Label
    Friend WithEvents cmbConfigFile As ComboBox
    Friend WithEvents btnConfigNameEdit As Button
    Friend WithEvents btnOpenReadonlyConsole As Button
End Class
