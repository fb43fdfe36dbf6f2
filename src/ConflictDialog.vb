''' <summary>
''' Modal choice dialog: the constructor shows the caller's message, and each of the five buttons
''' stores its choice in Result, sets DialogResult to OK and closes, so callers read Result after
''' ShowDialog returns.
''' </summary>
Public Class ConflictDialog

    ' 对话框结果枚举
    Public Enum ConflictResult
        ''' <summary>
        ''' Yes is the zero value, so Result stays Yes if the form closes without a button click.
        ''' </summary>
        Yes
        No
        YesToAll
        NoToAll
        SkipIdentical
    End Enum

    ' 属性
    Public Property Result As ConflictResult

    ' 构造函数，接收提示信息
    Public Sub New(message As String)
        InitializeComponent()
        lblMessage.Text = message
    End Sub

    ' 按钮事件处理
    Private Sub btnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click
        Me.Result = ConflictResult.Yes
        ' Every button returns OK, even No and NoToAll, so only Result tells the choices apart.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
        Me.Result = ConflictResult.No
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnYesToAll_Click(sender As Object, e As EventArgs) Handles btnYesToAll.Click
        Me.Result = ConflictResult.YesToAll
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnNoToAll_Click(sender As Object, e As EventArgs) Handles btnNoToAll.Click
        Me.Result = ConflictResult.NoToAll
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnSkipIdentical_Click(sender As Object, e As EventArgs) Handles btnSkipIdentical.Click
        Me.Result = ConflictResult.SkipIdentical
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
