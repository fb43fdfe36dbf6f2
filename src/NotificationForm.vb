''' <summary>
''' Builds a form from a given name, title and body text, and loads the body into TextHolder as RTF
''' markup when usingrtf is true, otherwise as plain text.
''' </summary>
Class NotificationForm

    Public Sub New(Optional ByVal name As String = "NotificationForm",
                   Optional title As String = "NotificationForm",
                   Optional ByVal content As String = "",
                   Optional usingrtf As Boolean = False
                     )
        Me.Name = name
        Me.Text = title
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        If usingrtf Then
            TextHolder.Rtf = content
        Else
            TextHolder.Text = content
        End If


    End Sub

End Class
