Imports System.IO

''' <summary>
''' Drives backup, conflict handling, restore and the minute-based auto backup through the main
''' window, with each test working on files under its own temporary folder.
''' </summary>
Public Class BackupTests
    Inherits ProgramTest

    ''' <summary>
    ''' Opens the main window on a default config whose items come from the given source and target
    ''' pairs, all checked; an odd last path is dropped by ConfigJson's integer halving.
    ''' </summary>
    Private Function OpenWith(ParamArray pairs As String()) As FolderBackupManagement
        Return OpenMain(Sub() WriteConfig("backup_config", ConfigJson("backup_config", "", pairs)))
    End Function

    ''' <summary>
    ''' Sets the conflict mode by list index on the UI thread; the conflict test expects index 1 to
    ''' keep every target and index 0 to rewrite it.
    ''' </summary>
    Private Shared Sub SetMode(main As Object, mode As Integer)
        Run(Sub() Ctl(Of ComboBox)(main, "cmbConflictAction").SelectedIndex = mode)
    End Sub

    ''' <summary>
    ''' Leaves checked exactly the rows whose indices are listed; with no indices every row is
    ''' unchecked.
    ''' </summary>
    Private Shared Sub Check(main As Object, ParamArray rows As Integer())
        Run(Sub()
                For Each row As ListViewItem In Ctl(Of ListView)(main, "lvFolders").Items
                    row.Checked = rows.Contains(row.Index)
                Next
            End Sub)
    End Sub

    ''' <summary>Clicks backup and answers each conflict dialog with choose(file name, prompt number) until the run ends.</summary>
    Private Shared Function Backup(main As Object, Optional choose As Func(Of String, Integer, String) = Nothing) As Integer
        ' Clearing the status first stops the completion text left by an earlier run from ending
        ' the wait at once.
        Run(Sub() Ctl(Of Label)(main, "lblStatus").Text = "")
        Click(main, "btnBackup")
        ' Counts the conflict dialogs answered, which becomes the result.
        Dim prompts = 0
        Do
            Dim dialog As Form = Nothing
            ' Each poll either finds an open conflict dialog or sees the completion status; if
            ' neither shows within Until's 30 seconds, a TimeoutException names the wait.
            Until(Function()
                      dialog = FindForm(Function(f) TypeOf f Is ConflictDialog)
                      Return dialog IsNot Nothing OrElse Ctl(Of Label)(main, "lblStatus").Text = "备份完成"
                  End Function, "backup ends")
            ' No dialog means the status reached completion, so a run without conflicts returns 0.
            If dialog Is Nothing Then Return prompts
            prompts += 1
            Dim message = Text(dialog, "lblMessage")
            ' Takes the text between the first two single quotes, e.g. a message quoting 'yes.txt'
            ' gives yes.txt; with no quote, IndexOf gives -1, so the whole message is used.
            Dim name = message.Substring(message.IndexOf("'"c) + 1).Split("'"c)(0)
            ' The dialog's own title is passed to Answer so it finds the same window; choose is
            ' called unguarded, so it must be supplied whenever a dialog can appear.
            Answer(dialog.Text, choose(name, prompts))
        Loop
    End Function

    ''' <summary>
    ''' A two-file item must be copied with its nesting, logged per file, and stamped; with nothing
    ''' checked only a notice appears; and a missing source must still end in completion.
    ''' </summary>
    <Fact>
    Public Sub Backup_CopiesEveryFileOfCheckedItemsAndStampsTheTime_ReportsAMissingSource()
        Put(TmpPath("src", "a.txt"), "top")
        Put(TmpPath("src", "sub", "deeper", "b.txt"), "nested")
        Dim main = OpenWith(TmpPath("src"), TmpPath("dst"))
        ' The log outlives single tests, so its current length marks where this run's lines start.
        Dim logPath = Path.Combine(Application.StartupPath, ".log.txt")
        Dim logStart = New FileInfo(logPath).Length

        Assert.Equal(0, Backup(main))

        ' FileShare.ReadWrite lets the read open the file while another handle still has it open
        ' for writing.
        Using log As New FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            log.Seek(logStart, SeekOrigin.Begin)
            Dim written = New StreamReader(log).ReadToEnd()
            ' Each copied file's line counts that file.
            Assert.Contains("1/2个文件已完成, 0/1个项目已完成", written)
            Assert.Contains("2/2个文件已完成, 0/1个项目已完成", written)
            ' No progress line may show 0/2, so a line written before any file is copied fails the
            ' test.
            Assert.DoesNotContain("0/2个文件已完成", written)
        End Using
        Assert.Equal("top", File.ReadAllText(TmpPath("dst", "a.txt")))
        Assert.Equal("nested", File.ReadAllText(TmpPath("dst", "sub", "deeper", "b.txt")))
        ' The stamp shows both in the config file and in the time column, which must no longer
        ' hold the never-backed-up text.
        Assert.Contains("LastBackupTime", File.ReadAllText(DefaultConfig))
        Assert.NotEqual("从未备份", Run(Function() Ctl(Of ListView)(main, "lvFolders").Items(0).SubItems(3).Text))

        ' With every row unchecked, the click only raises a notice; the click's task ends when the
        ' handler returns.
        Check(main)
        Dim clicked = Click(main, "btnBackup")
        Answer("操作提示", "OK")
        clicked.Wait()

        ' With the source deleted and row 0 checked again, the run must report an error yet still
        ' reach completion and hide the progress bar.
        Directory.Delete(TmpPath("src"), True)
        Check(main, 0)
        Run(Sub() Ctl(Of Label)(main, "lblStatus").Text = "")
        Click(main, "btnBackup")
        Answer("错误", "OK")
        Until(Function() Ctl(Of Label)(main, "lblStatus").Text = "备份完成", "backup ends")
        Assert.False(Run(Function() Ctl(Of ProgressBar)(main, "progressBar").Visible))
    End Sub

    ''' <summary>
    ''' The four conflicts differ: f's target is a prefix of its source, x's is as long with other
    ''' text, y's is longer and z's is shorter but not a prefix.
    ''' </summary>
    <Fact>
    Public Sub Conflicts_OverwriteResumesAStartedCopyAndRewritesOthers_SkipKeepsThem()
        Put(TmpPath("src", "f.txt"), "abcdef")
        Put(TmpPath("dst", "f.txt"), "abc")
        Put(TmpPath("src", "x.txt"), "abc")
        Put(TmpPath("dst", "x.txt"), "xyz")
        Put(TmpPath("src", "y.txt"), "short")
        Put(TmpPath("dst", "y.txt"), "much longer old")
        Put(TmpPath("src", "z.txt"), "new text")
        Put(TmpPath("dst", "z.txt"), "old")
        Dim main = OpenWith(TmpPath("src"), TmpPath("dst"))
        Dim targets = Function() {"f.txt", "x.txt", "y.txt", "z.txt"}.Select(Function(n) File.ReadAllText(TmpPath("dst", n))).ToArray()

        ' In mode 1, no target may change.
        SetMode(main, 1)
        Assert.Equal(0, Backup(main))
        Assert.Equal({"abc", "xyz", "much longer old", "old"}, targets())

        ' In mode 0, every target must end equal to its source, whatever its old length or
        ' content.
        SetMode(main, 0)
        Assert.Equal(0, Backup(main))
        Assert.Equal({"abcdef", "abc", "short", "new text"}, targets())
    End Sub

    <Fact>
    Public Sub Conflicts_PromptModeFollowsTheDialogsChoices()
        ' Only the first item is checked until the last step, so these two files are the conflicts
        ' of the first three runs.
        Dim targets = {TmpPath("dst", "yes.txt"), TmpPath("dst", "no.txt")}
        Put(TmpPath("src", "yes.txt"), "full content")
        Put(TmpPath("src", "no.txt"), "full content")
        Put(TmpPath("src2", "same.txt"), "same")
        Put(TmpPath("dst2", "same.txt"), "same")
        Put(TmpPath("src2", "diff.txt"), "different")
        Put(TmpPath("dst2", "diff.txt"), "diff")
        Dim main = OpenWith(TmpPath("src"), TmpPath("dst"), TmpPath("src2"), TmpPath("dst2"))
        Check(main, 0)
        Dim contents = Function() targets.Select(Function(t) File.ReadAllText(t)).ToArray()
        ' Resets both targets to a prefix of their source, so each run meets the same two
        ' conflicts.
        Dim reset = Sub()
                        For Each t In targets
                            Put(t, "full")
                        Next
                    End Sub

        reset()
        ' A choice per file gives one dialog per conflict, two in all; only yes.txt is rewritten.
        Assert.Equal(2, Backup(main, Function(name, n) If(name = "yes.txt", "是", "否")))
        Assert.Equal({"full content", "full"}, contents())

        reset()
        ' A single apply-to-all yes ends the prompting after one dialog, and both targets are
        ' rewritten.
        Assert.Equal(1, Backup(main, Function(name, n) "全是"))
        Assert.Equal({"full content", "full content"}, contents())

        reset()
        ' A single apply-to-all no also ends after one dialog, and neither target changes.
        Assert.Equal(1, Backup(main, Function(name, n) "全否"))
        Assert.Equal({"full", "full"}, contents())

        ' Identical files are skipped silently; a different one is asked about again.
        Check(main, 1)
        ' n is the prompt number, so the first dialog gets the skip-identical choice and the
        ' second gets yes; two prompts in all.
        Assert.Equal(2, Backup(main, Function(name, n) If(n = 1, "跳过相同项", "是")))
        Assert.Equal("different", File.ReadAllText(TmpPath("dst2", "diff.txt")))
    End Sub

    <Fact>
    Public Sub Restore_CopiesTheBackupBack_AndStopsWhenItIsMissing()
        Put(TmpPath("backup", "sub", "r.txt"), "restored")
        ' The source folder does not exist while the backup does, so restoring must recreate it
        ' with its nested file.
        Dim main = OpenWith(TmpPath("gone"), TmpPath("backup"))

        ' Restore confirms with Yes first; the status is then polled for the one-of-one success
        ' text.
        Dim clicked = Click(main, "btnRestore")
        Answer("还原警告", "Yes")
        clicked.Wait()
        Until(Function() Ctl(Of Label)(main, "lblStatus").Text = "还原完成（成功1/1个项目）", "restore ends")
        Assert.Equal("restored", File.ReadAllText(TmpPath("gone", "sub", "r.txt")))

        ' With the backup gone, the error must be answered before the click's task can end, and
        ' the status must show the abnormal-end text.
        Directory.Delete(TmpPath("backup"), True)
        clicked = Click(main, "btnRestore")
        Answer("还原警告", "Yes")
        Answer("错误", "OK")
        clicked.Wait()
        Assert.Equal("还原异常终止", Text(main, "lblStatus"))
    End Sub

    <Fact>
    Public Sub AutoBackup_RunsAtTheSetMinuteOnlyWhenEnabled_ReportsAMissingSource()
        Put(TmpPath("src", "a.txt"), "auto")
        ' The first item's source does not exist, and only the second item can copy.
        Dim main = OpenWith(TmpPath("gone"), TmpPath("dst0"), TmpPath("src"), TmpPath("dst"))
        ' Sets the checkbox and time, then invokes the non-public CheckAutoBackup handler by
        ' reflection with Nothing and EventArgs.Empty, so no real minute has to pass.
        Dim tick = Sub(enabled As Boolean, time As DateTime)
                        Run(Sub()
                                Ctl(Of CheckBox)(main, "chkAutoBackup").Checked = enabled
                                Ctl(Of DateTimePicker)(main, "dtpBackupTime").Value = time
                                main.GetType().GetMethod("CheckAutoBackup", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, {Nothing, EventArgs.Empty})
                            End Sub)
                    End Sub

        ' Disabled with the current time, then enabled with a time five minutes off: neither may
        ' start a run, so dst must not exist.
        tick(False, DateTime.Now)
        tick(True, DateTime.Now.AddMinutes(-5))
        Assert.False(Directory.Exists(TmpPath("dst")))

        ' Near a minute's end, waiting 3 seconds keeps the time set here and the handler's own
        ' clock reading in the same minute, e.g. 10:41:59 could otherwise be checked at 10:42.
        If DateTime.Now.Second >= 58 Then Threading.Thread.Sleep(3000) ' the check compares hour and minute
        tick(True, DateTime.Now)
        ' The missing first source is reported; the next item is still copied and stamped.
        Answer("错误", "OK")
        Until(Function() Ctl(Of Label)(main, "lblStatus").Text.StartsWith("自动备份完成"), "auto backup ends")
        Assert.Equal("auto", File.ReadAllText(TmpPath("dst", "a.txt")))
        ' One occurrence means only the item that copied gained a stamp; the failed item gained
        ' none.
        Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(File.ReadAllText(DefaultConfig), "LastBackupTime").Count)
    End Sub
End Class
