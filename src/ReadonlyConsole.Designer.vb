<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReadonlyConsole
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' 释放资源时安全关闭文件流与写入器
    ''' </summary>
    ''' <param name="disposing"></param>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' 1. 停止定时器，避免异步任务访问已释放资源
            If _updateTimer IsNot Nothing Then
                _updateTimer.Change(-1, -1) ' 停止定时器
                _updateTimer.Dispose()
                _updateTimer = Nothing
            End If
            ' 2. 强制批量更新剩余日志到控件
            OnTimerElapsed(Nothing)

            ' 3. 安全关闭并释放文件流和写入器（由类持有，这里统一释放）
            If _writer IsNot Nothing Then
                _writer.Dispose()
                _writer = Nothing
            End If
            If _fileStream IsNot Nothing Then
                _fileStream.Dispose()
                _fileStream = Nothing
            End If
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(ReadonlyConsole))
        ContentHolder = New RichTextBox()
        SuspendLayout()
        ' 
        ' ContentHolder
        ' 
        ContentHolder.BackColor = Color.Black
        ContentHolder.Dock = DockStyle.Fill
        ContentHolder.ForeColor = Color.LawnGreen
        ContentHolder.Location = New Point(0, 0)
        ContentHolder.Name = "ContentHolder"
        ContentHolder.ReadOnly = True
        ContentHolder.Size = New Size(800, 450)
        ContentHolder.TabIndex = 0
        ' 
        ' ReadonlyConsole
        ' 
        AutoScaleDimensions = New SizeF(6F, 12F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Controls.Add(ContentHolder)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "ReadonlyConsole"
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents ContentHolder As RichTextBox
End Class
