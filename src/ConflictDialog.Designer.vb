<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConflictDialog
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
        components = New System.ComponentModel.Container()
        panelButtons = New Panel()
        btnSkipIdentical = New Button()
        btnNoToAll = New Button()
        btnYesToAll = New Button()
        btnNo = New Button()
        btnYes = New Button()
        lblMessage = New Label()
        panelButtons.SuspendLayout()
        SuspendLayout()
        ' 
        ' panelButtons
        ' 
        panelButtons.Controls.Add(btnSkipIdentical)
        panelButtons.Controls.Add(btnNoToAll)
        panelButtons.Controls.Add(btnYesToAll)
        panelButtons.Controls.Add(btnNo)
        panelButtons.Controls.Add(btnYes)
        panelButtons.Dock = DockStyle.Bottom
        panelButtons.Location = New Point(0, 90)
        panelButtons.Name = "panelButtons"
        panelButtons.Size = New Size(464, 50)
        panelButtons.TabIndex = 1
        ' 
        ' btnSkipIdentical
        ' 
        btnSkipIdentical.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnSkipIdentical.Location = New Point(12, 10)
        btnSkipIdentical.Name = "btnSkipIdentical"
        btnSkipIdentical.Size = New Size(90, 30)
        btnSkipIdentical.TabIndex = 4
        btnSkipIdentical.Text = "跳过相同项(&S)"
        btnSkipIdentical.UseVisualStyleBackColor = True
        ' 
        ' btnNoToAll
        ' 
        btnNoToAll.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnNoToAll.Location = New Point(362, 10)
        btnNoToAll.Name = "btnNoToAll"
        btnNoToAll.Size = New Size(90, 30)
        btnNoToAll.TabIndex = 3
        btnNoToAll.Text = "全否(&L)"
        btnNoToAll.UseVisualStyleBackColor = True
        ' 
        ' btnYesToAll
        ' 
        btnYesToAll.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnYesToAll.Location = New Point(266, 10)
        btnYesToAll.Name = "btnYesToAll"
        btnYesToAll.Size = New Size(90, 30)
        btnYesToAll.TabIndex = 2
        btnYesToAll.Text = "全是(&A)"
        btnYesToAll.UseVisualStyleBackColor = True
        ' 
        ' btnNo
        ' 
        btnNo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnNo.Location = New Point(170, 10)
        btnNo.Name = "btnNo"
        btnNo.Size = New Size(90, 30)
        btnNo.TabIndex = 1
        btnNo.Text = "否(&N)"
        btnNo.UseVisualStyleBackColor = True
        ' 
        ' btnYes
        ' 
        btnYes.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnYes.Location = New Point(74, 10)
        btnYes.Name = "btnYes"
        btnYes.Size = New Size(90, 30)
        btnYes.TabIndex = 0
        btnYes.Text = "是(&Y)"
        btnYes.UseVisualStyleBackColor = True
        ' 
        ' lblMessage
        ' 
        lblMessage.Dock = DockStyle.Fill
        lblMessage.Font = New Font("Microsoft Sans Serif", 10F, FontStyle.Regular, GraphicsUnit.Point, CByte(134))
        lblMessage.Location = New Point(0, 0)
        lblMessage.Name = "lblMessage"
        lblMessage.Padding = New Padding(20)
        lblMessage.Size = New Size(464, 90)
        lblMessage.TabIndex = 0
        lblMessage.Text = "文件已存在，是否覆盖？"
        lblMessage.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' ConflictDialog
        ' 
        AutoScaleDimensions = New SizeF(6F, 12F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(464, 140)
        Controls.Add(lblMessage)
        Controls.Add(panelButtons)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "ConflictDialog"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "文件冲突"
        panelButtons.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents panelButtons As Panel
    Friend WithEvents btnSkipIdentical As Button
    Friend WithEvents btnNoToAll As Button
    Friend WithEvents btnYesToAll As Button
    Friend WithEvents btnNo As Button
    Friend WithEvents btnYes As Button
    Friend WithEvents lblMessage As Label

End Class
