Partial Class NotificationForm
    Inherits System.Windows.Forms.Form

    'Windows 窗体设计器所必需的
    Private ReadOnly components As System.ComponentModel.IContainer


    '窗体重写 dispose 以清理组件列表。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Private Sub InitializeComponent()
        TextHolder = New RichTextBox()
        SuspendLayout()
        ' 
        ' TextHolder
        ' 
        TextHolder.BorderStyle = BorderStyle.None
        TextHolder.Dock = DockStyle.Fill
        TextHolder.Location = New Point(0, 0)
        TextHolder.Name = "TextHolder"
        TextHolder.ReadOnly = True
        TextHolder.Size = New Size(547, 744)
        TextHolder.TabIndex = 0
        TextHolder.Rtf = ""
        ' 
        ' NotificationForm
        ' 
        AutoScaleDimensions = New SizeF(9F, 18F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(547, 744)
        Controls.Add(TextHolder)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        TopMost = True
        ResumeLayout(False)

    End Sub

    Friend WithEvents TextHolder As RichTextBox
End Class
