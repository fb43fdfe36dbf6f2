Imports System.IO

Public Class ItemTests
    Inherits ProgramTest

    <Fact>
    Public Sub Add_TakesBothPathsThroughInputBoxes_RefusesSamePath()
        ' The typed paths use %FBM_TEST_DIR%, and the asserts look under Tmp, so the program is
        ' expected to expand the variable.
        Environment.SetEnvironmentVariable("FBM_TEST_DIR", Tmp)
        Dim main = OpenMain()

        Dim clicked = Click(main, "btnAdd")
        Answer("输入源路径", "OK", "%FBM_TEST_DIR%/new source")
        ' The source does not exist, so answering Yes must create the folder.
        Answer("路径不存在", "Yes")
        Answer("输入目标路径", "OK", "%FBM_TEST_DIR%/backup")
        Answer("添加成功", "OK")
        clicked.Wait()

        Assert.True(Directory.Exists(TmpPath("new source")))
        Assert.Equal({TmpPath("new source")}, Rows(main))
        Assert.Contains(TmpPath("backup"), File.ReadAllText(DefaultConfig))

        clicked = Click(main, "btnAdd")
        ' The same path as source and target must be refused with an error and add no row.
        Answer("输入源路径", "OK", TmpPath("backup"))
        Answer("输入目标路径", "OK", TmpPath("backup"))
        Answer("错误", "OK")
        clicked.Wait()
        Assert.Single(Rows(main))
    End Sub

    <Fact>
    Public Sub Delete_RemovesCheckedItemsAfterConfirming()
        ' Three items with plain names; unchecking row 1 leaves a and c checked, so deletion
        ' removes two and keeps b.
        Dim main = OpenMain(Sub() WriteConfig("backup_config", ConfigJson("backup_config", "", "a", "1", "b", "2", "c", "3")))
        Run(Sub() Ctl(Of ListView)(main, "lvFolders").Items(1).Checked = False)

        Dim clicked = Click(main, "btnDelete")
        Answer("确认删除", "Yes")
        clicked.Wait()

        Assert.Equal({"b"}, Rows(main))
        Assert.Equal("2 个项目已删除", Text(main, "lblStatus"))
        Assert.DoesNotContain("""a""", File.ReadAllText(DefaultConfig))

        ' With nothing checked, delete only shows a notice and b stays.
        Run(Sub() Ctl(Of ListView)(main, "lvFolders").Items(0).Checked = False)
        clicked = Click(main, "btnDelete")
        Answer("操作提示", "OK")
        clicked.Wait()
        Assert.Equal({"b"}, Rows(main))
    End Sub
End Class
