<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigEditDialog
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblConfigName = New System.Windows.Forms.Label()
        Me.txtboxConfigName = New System.Windows.Forms.TextBox()
        Me.lblAutoConfigBaseOnComputer = New System.Windows.Forms.Label()
        Me.txtboxAutoConfigBaseOnComputer = New System.Windows.Forms.TextBox()
        Me.btnConfigBaseOnComputer_SelectThisComputer = New System.Windows.Forms.Button()
        Me.btnNewConfig = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnApply
        '
        Me.btnApply.Location = New System.Drawing.Point(362, 108)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(90, 30)
        Me.btnApply.TabIndex = 1
        Me.btnApply.Text = "应用"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(266, 108)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 30)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblConfigName
        '
        Me.lblConfigName.AutoSize = True
        Me.lblConfigName.Location = New System.Drawing.Point(14, 16)
        Me.lblConfigName.Name = "lblConfigName"
        Me.lblConfigName.Size = New System.Drawing.Size(77, 12)
        Me.lblConfigName.TabIndex = 2
        Me.lblConfigName.Text = "配置文件名称"
        '
        'txtboxConfigName
        '
        Me.txtboxConfigName.Location = New System.Drawing.Point(97, 13)
        Me.txtboxConfigName.Name = "txtboxConfigName"
        Me.txtboxConfigName.Size = New System.Drawing.Size(331, 21)
        Me.txtboxConfigName.TabIndex = 3
        '
        'lblAutoConfigBaseOnComputer
        '
        Me.lblAutoConfigBaseOnComputer.AutoSize = True
        Me.lblAutoConfigBaseOnComputer.Location = New System.Drawing.Point(13, 46)
        Me.lblAutoConfigBaseOnComputer.Name = "lblAutoConfigBaseOnComputer"
        Me.lblAutoConfigBaseOnComputer.Size = New System.Drawing.Size(149, 12)
        Me.lblAutoConfigBaseOnComputer.TabIndex = 4
        Me.lblAutoConfigBaseOnComputer.Text = "自动应用配置文件的计算机"
        '
        'txtboxAutoConfigBaseOnComputer
        '
        Me.txtboxAutoConfigBaseOnComputer.Location = New System.Drawing.Point(12, 61)
        Me.txtboxAutoConfigBaseOnComputer.Name = "txtboxAutoConfigBaseOnComputer"
        Me.txtboxAutoConfigBaseOnComputer.Size = New System.Drawing.Size(416, 21)
        Me.txtboxAutoConfigBaseOnComputer.TabIndex = 5
        '
        'btnConfigBaseOnComputer_SelectThisComputer
        '
        Me.btnConfigBaseOnComputer_SelectThisComputer.Location = New System.Drawing.Point(12, 88)
        Me.btnConfigBaseOnComputer_SelectThisComputer.Name = "btnConfigBaseOnComputer_SelectThisComputer"
        Me.btnConfigBaseOnComputer_SelectThisComputer.Size = New System.Drawing.Size(416, 23)
        Me.btnConfigBaseOnComputer_SelectThisComputer.TabIndex = 6
        Me.btnConfigBaseOnComputer_SelectThisComputer.Text = "自动填充（当前计算机）"
        Me.btnConfigBaseOnComputer_SelectThisComputer.UseVisualStyleBackColor = True
        '
        'btnNewConfig
        '
        Me.btnNewConfig.Location = New System.Drawing.Point(170, 108)
        Me.btnNewConfig.Name = "btnNewConfig"
        Me.btnNewConfig.Size = New System.Drawing.Size(90, 30)
        Me.btnNewConfig.TabIndex = 7
        Me.btnNewConfig.Text = "新配置"
        Me.btnNewConfig.UseVisualStyleBackColor = True
        '
        'ConfigEditDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(464, 140)
        Me.Controls.Add(Me.btnNewConfig)
        Me.Controls.Add(Me.btnConfigBaseOnComputer_SelectThisComputer)
        Me.Controls.Add(Me.txtboxAutoConfigBaseOnComputer)
        Me.Controls.Add(Me.lblAutoConfigBaseOnComputer)
        Me.Controls.Add(Me.txtboxConfigName)
        Me.Controls.Add(Me.lblConfigName)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConfigEditDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "编辑配置文件"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblConfigName As Label
    Friend WithEvents txtboxConfigName As TextBox
    Friend WithEvents lblAutoConfigBaseOnComputer As Label
    Friend WithEvents txtboxAutoConfigBaseOnComputer As TextBox
    Friend WithEvents btnConfigBaseOnComputer_SelectThisComputer As Button
    Friend WithEvents btnNewConfig As Button
End Class
