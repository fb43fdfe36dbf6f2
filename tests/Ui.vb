Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's windows on one UI thread with its own message loop, as Sub Main does, and
''' lets a test act on them from the test thread as a user would: it clicks buttons, fills the
''' text boxes of InputBoxes and dialogs, and answers message boxes.
''' </summary>
Module Ui
    Private pump As Control
    Private ReadOnly Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public ReadOnly Property ConfigDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config")
    Public ReadOnly Property DefaultConfig As String = Path.Combine(ConfigDir, "backup_config.fmbcfg.json")

    Private Sub StartLoop()
        If pump IsNot Nothing Then Return
        Dim ready As New ManualResetEvent(False)
        Dim loopThread As New Thread(Sub()
                                         pump = New Control()
                                         Dim unused = pump.Handle
                                         ready.Set()
                                         Application.Run()
                                     End Sub) With {.IsBackground = True}
        loopThread.SetApartmentState(ApartmentState.STA)
        loopThread.Start()
        ready.WaitOne()
    End Sub

    Public Function Run(Of T)(f As Func(Of T)) As T
        StartLoop()
        Return DirectCast(pump.Invoke(f), T)
    End Function

    Public Sub Run(a As Action)
        Run(Function()
                a()
                Return True
            End Function)
    End Sub

    ''' <summary>Starts an action on the UI thread without waiting; the task ends when it returns.</summary>
    Public Function Post(a As Action) As Task
        StartLoop()
        Dim done As New TaskCompletionSource(Of Boolean)
        pump.BeginInvoke(Sub()
                             Try
                                 a()
                                 done.SetResult(True)
                             Catch ex As Exception
                                 done.SetException(ex)
                             End Try
                         End Sub)
        Return done.Task
    End Function

    ''' <summary>A private or Friend member of the program's objects, such as a form's control.</summary>
    Public Function Member(obj As Object, name As String) As Object
        Dim p = obj.GetType().GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(obj)
        Return obj.GetType().GetField(name, Flags).GetValue(obj)
    End Function

    Public Function Ctl(Of T As Control)(form As Object, name As String) As T
        Return DirectCast(Member(form, name), T)
    End Function

    Public Function Click(form As Object, buttonName As String) As Task
        Return Post(Sub() Ctl(Of Button)(form, buttonName).PerformClick())
    End Function

    Public Function Text(form As Object, controlName As String) As String
        Return Run(Function() Ctl(Of Control)(form, controlName).Text)
    End Function

    Public Sub Until(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 30)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not Run(condition)
            If DateTime.Now > deadline Then Throw New TimeoutException(what)
            Thread.Sleep(50)
        End While
    End Sub

    Public Function FindForm(match As Func(Of Form, Boolean)) As Form
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso Not f.IsDisposed AndAlso match(f))
    End Function

    Public Function WaitForm(match As Func(Of Form, Boolean), what As String) As Form
        Dim found As Form = Nothing
        Until(Function()
                  found = FindForm(match)
                  Return found IsNot Nothing
              End Function, what)
        Return found
    End Function

    Private Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In AllControls(c)
                Yield child
            Next
        Next
    End Function

    ''' <summary>
    ''' Waits for the window titled caption (an InputBox, a message box or a dialog), types text into
    ''' its text box when text is given, and clicks the button whose label starts with button.
    ''' </summary>
    Public Sub Answer(caption As String, button As String, Optional typed As String = Nothing)
        Dim form = WaitForm(Function(f) f.Text = caption, caption)
        Run(Sub()
                If typed IsNot Nothing Then AllControls(form).OfType(Of TextBox)().First().Text = typed
                AllControls(form).OfType(Of Button)().First(Function(b) b.Text.StartsWith(button)).PerformClick()
            End Sub)
        Until(Function() form.IsDisposed OrElse Not form.Visible, $"{caption} closes")
    End Sub

    Private current As FolderBackupManagement

    ''' <summary>
    ''' Opens a new main window through its default instance, as Sub Main does, on an empty config
    ''' folder that prepare may fill first, and shows it.
    ''' </summary>
    Public Function OpenMain(Optional prepare As Action = Nothing) As FolderBackupManagement
        CloseMain()
        If Directory.Exists(ConfigDir) Then Directory.Delete(ConfigDir, True)
        If prepare IsNot Nothing Then
            Directory.CreateDirectory(ConfigDir)
            prepare()
        End If
        Dim myProject = GetType(FolderBackupManagement).Assembly.GetType("FolderBackUpManagement.My.MyProject")
        current = Run(Function()
                          ' My.Forms is kept per thread, so the default instance is read on the UI thread.
                          Dim forms = myProject.GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
                          Dim main = DirectCast(forms.GetType().GetProperty("FolderBackupManagement").GetValue(forms), FolderBackupManagement)
                          main.Show()
                          Return main
                      End Function)
        Return current
    End Function

    ''' <summary>
    ''' Closes the open main window as a user does, after any window a failed test left open, and
    ''' stops its minute timer.
    ''' </summary>
    Public Sub CloseMain()
        If current Is Nothing Then Return
        Until(Function()
                  Dim left = FindForm(Function(f) f.Modal)
                  If left IsNot Nothing Then left.DialogResult = DialogResult.Cancel
                  Return left Is Nothing
              End Function, "left windows close")
        Run(Sub()
                If Not current.IsDisposed Then current.Close()
                DirectCast(Member(current, "autoBackupTimer"), System.Windows.Forms.Timer).Stop()
            End Sub)
        current = Nothing
    End Sub

    Public Sub WriteConfig(name As String, json As String)
        File.WriteAllText(Path.Combine(ConfigDir, name & ".fmbcfg.json"), json)
    End Sub

    ''' <summary>A config file body holding one item per source and target pair, all checked.</summary>
    Public Function ConfigJson(name As String, computer As String, ParamArray pairs As String()) As String
        Dim items = Enumerable.Range(0, pairs.Length \ 2).Select(
            Function(i) $"{{""SourcePath"":{Quote(pairs(2 * i))},""TargetPath"":{Quote(pairs(2 * i + 1))},""IsSelected"":true}}")
        Return $"{{""ConfigName"":{Quote(name)},""AssociatedComputer"":{Quote(computer)},""BackupItems"":[{String.Join(",", items)}]}}"
    End Function

    Private Function Quote(s As String) As String
        Return """" & s.Replace("\", "\\") & """"
    End Function

    Public Function Rows(main As Object) As List(Of String)
        Return Run(Function() Ctl(Of ListView)(main, "lvFolders").Items.Cast(Of ListViewItem)().Select(Function(r) r.SubItems(1).Text).ToList())
    End Function
End Module

''' <summary>Each test gets its own temporary folder and closes the main window it opened.</summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Protected ReadOnly Tmp As String = Path.Combine(Path.GetTempPath(), "fbm-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Tmp)
    End Sub

    Protected Function TmpPath(ParamArray parts As String()) As String
        Return Path.Combine({Tmp}.Concat(parts).ToArray())
    End Function

    Protected Sub Put(path As String, content As String)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllText(path, content)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseMain()
        Directory.Delete(Tmp, True)
    End Sub
End Class
