Imports System.IO

Public Class WindowTests
    Inherits ProgramTest

    <Fact>
    Public Sub Manual_ShowsTheUserManualAndEula()
        Dim main = OpenMain()

        Dim clicked = Click(main, "UserManualAndEULAbtn")
        ' Found by type name and closed directly; the click's task ends only after the window
        ' closes.
        Dim window = WaitForm(Function(f) f.GetType().Name = "NotificationForm", "manual")
        Dim shown = Text(window, "TextHolder")
        Run(Sub() window.Close())
        clicked.Wait()

        Assert.Contains("用户手册", shown)
        Assert.Contains("EULA", shown)
    End Sub

    <Fact>
    Public Sub Console_ShowsTheLog_HidesOnClose_AndWritesLogFile()
        Dim main = OpenMain()
        Dim console = DirectCast(Member(main, "ReadonlyConsole"), ReadonlyConsole)
        Dim marker = Guid.NewGuid().ToString()
        ' A unique marker written before the console is opened must show in its text box and in
        ' the log file.
        console.WriteLine(marker)

        Click(main, "btnOpenReadonlyConsole").Wait()
        Until(Function() console.Visible AndAlso Ctl(Of RichTextBox)(console, "ContentHolder").Text.Contains(marker), "console shows the line")
        Assert.Contains("自动备份定时器已初始化并启动", Text(console, "ContentHolder"))

        ' Closing the console must hide it without disposing it, so it can be shown again.
        Run(Sub() console.Close())
        Assert.False(Run(Function() console.Visible OrElse console.IsDisposed))

        ' Shared read access lets the log be read while the program may still hold it open.
        Using log As New FileStream(Path.Combine(Application.StartupPath, ".log.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Assert.Contains(marker, New StreamReader(log).ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub Exit_ClosingTheMainWindowClosesTheConsole()
        Dim main = OpenMain()
        Dim console = DirectCast(Member(main, "ReadonlyConsole"), Form)

        ' Closing the main window on the UI thread must dispose both it and its console.
        Run(Sub() main.Close())

        Assert.True(main.IsDisposed)
        Assert.True(console.IsDisposed)
    End Sub
End Class
