Imports System.IO

''' <summary>
''' Covers how configs are found, chosen and edited at start and later, each test starting OpenMain
''' on a fresh config folder.
''' </summary>
Public Class ConfigTests
    Inherits ProgramTest

    ''' <summary>
    ''' The config combo's text, read on the UI thread, is the display name of the chosen config.
    ''' </summary>
    Private Shared Function Selected(main As Object) As String
        Return Run(Function() Ctl(Of ComboBox)(main, "cmbConfigFile").Text)
    End Function

    <Fact>
    Public Sub Start_CreatesDefaultConfigAndSelectsIt()
        Dim main = OpenMain()

        Assert.True(File.Exists(DefaultConfig))
        Assert.Equal(1, Run(Function() Ctl(Of ComboBox)(main, "cmbConfigFile").Items.Count))
        Assert.Equal("backup_config", Selected(main))
        Assert.Empty(Rows(main))
        Assert.True(Run(Function() DirectCast(Member(main, "ReadonlyConsole"), Form).IsHandleCreated))
    End Sub

    <Fact>
    Public Sub Start_LeavesOutAnUnreadableConfig()
        Dim main = OpenMain(Sub()
                                ' The unparsable file must be left out, while the valid one and
                                ' the created default are listed; list order is not fixed, so
                                ' names are sorted first.
                                WriteConfig("broken", "{ not json")
                                WriteConfig("fine", ConfigJson("fine", "", TmpPath("s"), TmpPath("t")))
                            End Sub)

        Dim names = Run(Function() Ctl(Of ComboBox)(main, "cmbConfigFile").Items.Cast(Of Object)().Select(Function(i) Member(i, "DisplayName")).ToList())
        Assert.Equal({"backup_config", "fine"}, names.OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub Start_ReportsAnUnwritableDefaultAndSelectsAnotherConfig()
        ' A folder in the default file's place makes writing it fail, as a read-only config folder does.
        Dim main As FolderBackupManagement = Nothing
        ' Opening is posted, not run, because start raises modal error boxes that would block a
        ' synchronous UI call until answered here.
        Dim opening = Post(Sub() main = OpenMain(Sub()
                                                     Directory.CreateDirectory(DefaultConfig)
                                                     WriteConfig("fine", ConfigJson("fine", "", TmpPath("s"), TmpPath("t")))
                                                 End Sub))
        ' Two error and fatal-error pairs must appear in this order; a caption that never shows
        ' makes Answer time out after 30 seconds.
        For Each caption In {"错误", "严重错误", "错误", "严重错误"}
            Answer(caption, "OK")
        Next
        Until(Function() opening.IsCompleted, "main window opens")
        Assert.Equal("fine", Selected(main))
    End Sub

    <Fact>
    Public Sub Start_SelectsTheConfigTiedToThisComputer()
        Dim main = OpenMain(Sub()
                                ' Mine holds this machine's name upper-cased with spaces around it
                                ' and must still be chosen, so the match is expected to ignore
                                ' case and surrounding spaces.
                                WriteConfig("other", ConfigJson("other", "not-" & Environment.MachineName, TmpPath("x"), TmpPath("y")))
                                WriteConfig("mine", ConfigJson("mine", $"  {Environment.MachineName.ToUpper()} ", TmpPath("a"), TmpPath("b")))
                            End Sub)

        Assert.Equal("mine", Selected(main))
        Assert.Equal({TmpPath("a")}, Rows(main))
    End Sub

    <Fact>
    Public Sub SwitchingConfig_ListsItsItems()
        ' Four paths make two items, a to b and c to d; the default stays chosen at start, so no
        ' rows show until the combo is switched.
        Dim main = OpenMain(Sub() WriteConfig("second", ConfigJson("second", "", TmpPath("a"), TmpPath("b"), TmpPath("c"), TmpPath("d"))))
        Assert.Empty(Rows(main))

        Run(Sub()
                Dim combo = Ctl(Of ComboBox)(main, "cmbConfigFile")
                ' Setting SelectedIndex raises the combo's selection change, which must load that
                ' config's items, listed by source path.
                combo.SelectedIndex = combo.FindStringExact("second")
            End Sub)

        Assert.Equal({TmpPath("a"), TmpPath("c")}, Rows(main))
    End Sub

    ''' <summary>
    ''' The click's task ends only when the modal editor closes; the editor itself is found by type.
    ''' </summary>
    Private Shared Function OpenEditor(main As Object) As Tuple(Of Task, Form)
        Dim clicked = Click(main, "btnConfigNameEdit")
        Return Tuple.Create(clicked, WaitForm(Function(f) TypeOf f Is ConfigEditDialog, "config editor"))
    End Function

    <Fact>
    Public Sub EditConfig_ApplyRenamesAndTiesToComputer_RefusesBadNames_CancelKeepsFile_ReportsABrokenFile()
        Dim main = OpenMain()

        Dim editor = OpenEditor(main)
        Run(Sub() Ctl(Of TextBox)(editor.Item2, "txtboxConfigName").Text = "Home")
        ' Waiting on this click makes sure the computer name is set before Apply.
        Click(editor.Item2, "btnConfigBaseOnComputer_SelectThisComputer").Wait()
        Click(editor.Item2, "btnApply")
        Answer("成功", "OK")
        editor.Item1.Wait()
        Assert.Equal("Home", Selected(main))
        Assert.Contains($"""AssociatedComputer"": ""{Environment.MachineName}""", File.ReadAllText(DefaultConfig))

        ' The saved text proves that refused names and Cancel write nothing.
        Dim before = File.ReadAllText(DefaultConfig)
        editor = OpenEditor(main)
        ' An empty name and one with a slash must each be refused, leaving the editor open for the
        ' next try.
        For Each bad In {"", "a/b"}
            ' Typed into the box, which then loses the focus to Apply as on a click.
            Run(Sub()
                    Dim box = Ctl(Of TextBox)(editor.Item2, "txtboxConfigName")
                    Assert.True(box.Focus())
                    box.Text = bad
                    Assert.True(Ctl(Of Button)(editor.Item2, "btnApply").Focus())
                End Sub)
            Click(editor.Item2, "btnApply")
            Answer("验证失败", "OK")
        Next
        Click(editor.Item2, "btnCancel")
        editor.Item1.Wait()
        Assert.Equal(before, File.ReadAllText(DefaultConfig))
        Assert.Equal("Home", Selected(main))

        ' A config broken on disk after the start shows the error and opens no editor.
        File.WriteAllText(DefaultConfig, "{ not json")
        ' Wait(30000) returns False on timeout, so a hang fails the assert instead of blocking the
        ' test.
        Dim clicked = Click(main, "btnConfigNameEdit")
        Answer("错误", "OK")
        Assert.True(clicked.Wait(30000))
        Assert.Null(Run(Function() FindForm(Function(f) TypeOf f Is ConfigEditDialog)))
    End Sub

    ''' <summary>
    ''' Creates a config through the editor's new button and waits for the editor to close.
    ''' </summary>
    Private Shared Sub NewConfig(main As Object, name As String)
        Dim editor = OpenEditor(main)
        Run(Sub() Ctl(Of TextBox)(editor.Item2, "txtboxConfigName").Text = name)
        Click(editor.Item2, "btnNewConfig")
        Answer("创建成功", "OK")
        editor.Item1.Wait()
    End Sub

    <Fact>
    Public Sub EditConfig_NewCreatesAFreshFileAndSelectsIt()
        Dim main = OpenMain()

        NewConfig(main, "Work")
        Assert.True(File.Exists(Path.Combine(ConfigDir, "Work.fmbcfg.json")))
        Assert.Equal("Work", Selected(main))

        ' A second Work is saved as Work_1 but still displays Work, so only the selected item's
        ' FilePath tells them apart; with the default, three configs are listed.
        NewConfig(main, "Work")
        Assert.True(File.Exists(Path.Combine(ConfigDir, "Work_1.fmbcfg.json")))
        Assert.Equal("Work", Selected(main))
        Assert.Equal("Work_1.fmbcfg.json", Path.GetFileName(Run(Function() Member(Ctl(Of ComboBox)(main, "cmbConfigFile").SelectedItem, "FilePath"))))
        Assert.Equal(3, Run(Function() Ctl(Of ComboBox)(main, "cmbConfigFile").Items.Count))
    End Sub
End Class
