' A form that sends each log line to an append-only file and to a read-only text box. WriteLine
' stamps the line, writes it to the file when a writer exists, and queues it in a cache shared
' with a thread-pool timer under one lock. Every 100 ms the timer moves the queued lines into the
' text box on the UI thread. Lines written before InitLogFile succeeds reach only the cache, not
' the file. Closing the window hides it unless the application is shutting down.
Imports FolderBackUpManagement.FolderBackupManagement

Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Public Class ReadonlyConsole
    Private _fileStream As FileStream
    Private _writer As StreamWriter
    ' 日志缓存相关
    Private ReadOnly _logCache As New List(Of String)()
    Private ReadOnly _cacheLock As New Object()
    Private _updateTimer As Timer
    ''' <summary>
    ''' Time of the last queued line; the timer flushes only after 100 ms pass with no new line.
    ''' </summary>
    Private _lastWriteTime As DateTime = DateTime.Now
    Private Const UpdateDelayMs As Integer = 100 ' 100毫秒更新一次控件

    Public Sub New()
        InitializeComponent() ' 初始化控件（确保ContentHolder已加载）
        InitUpdateTimer()
        WriteLine("组件初始化完成")
        InitLogFile()
        WriteLine("日志初始化成功")
        WriteLine("应用程序版本: 2.0.0.0 Release 20251202")
        WriteLine("日志版本: logv1")
        WriteLine("基于VB.Net(net472)创建的应用程序")
        WriteLine("寻求帮助请前往https://support.example/product/fbm, 或直接通过developer@mail.example联系开发者")
        WriteLine("=" & New String("="c, 50))
    End Sub

    Private Sub InitLogFile()
        WriteLine("正在加载.log文件并锁定")
        Try
            Dim logPath As String = IO.Path.Combine(Application.StartupPath, ".log.txt")
            ' 初始化文件流与写入器（仅在类生命周期内持有）
            _fileStream = New FileStream(logPath, FileMode.Append, FileAccess.Write, FileShare.Read)
            _writer = New StreamWriter(_fileStream) With {.AutoFlush = True}
            WriteLine(".log文件就绪")
        Catch ex As Exception
            WriteLine("---异常信息---")
            WriteLine(ex.Message)
            WriteLine(ex.StackTrace)
            WriteLine(ex.Data.ToString)
            WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString))
            WriteLine(ex.Source)
            WriteLine(If(ex.TargetSite Is Nothing, "", ex.TargetSite.ToString))
            WriteLine("--------------")
            WriteLine(".log文件未就绪, 当前运行的实例将不会存储日志文件")
            ShowError($"尝试打开日志文件时发生错误, 很有可能的原因是你已经打开了本程序的一个实例，导致日志文件被锁定。{vbCrLf}关闭打开的实例后将你解决该问题, 应用程序将在无日志模式下运行", ex)
        End Try
    End Sub
    ''' <summary>
    ''' 初始化批量更新定时器
    ''' </summary>
    Private Sub InitUpdateTimer()
        _updateTimer = New Timer(AddressOf OnTimerElapsed, Nothing, UpdateDelayMs, UpdateDelayMs)
    End Sub

    ''' <summary>
    ''' 定时器触发：批量更新TextBox
    ''' </summary>
    Private Sub OnTimerElapsed(state As Object)

        ' Does nothing before the window handle exists or while the queue is empty.
        If Not Me.IsHandleCreated OrElse _logCache.Count = 0 Then Return
        ' If the lock is busy for 100 ms, this tick is skipped and the lines wait for a later one.
        If Monitor.TryEnter(_cacheLock, UpdateDelayMs) Then
            Try
                Try
                    ' Example: lines at 0, 50 and 120 ms. A tick at 150 ms sees 30 ms of quiet and
                    ' waits. A tick at 250 ms flushes all three. Steady writes less than 100 ms
                    ' apart keep delaying the flush.
                    If (DateTime.Now - _lastWriteTime).TotalMilliseconds >= UpdateDelayMs Then
                        Dim batchContent As String = String.Join(vbCrLf, _logCache) & vbCrLf ' 拼接缓存中的日志（用换行分隔）
                        ' 使用InvokeRequired确保所有UI操作都在UI线程执行
                        If ContentHolder.InvokeRequired Then
                            ' BeginInvoke does not wait, so the lock is released quickly. The
                            ' string is built before Clear runs.
                            ContentHolder.BeginInvoke(Sub() UpdateContentHolder(batchContent)) ' 通过BeginInvoke在UI线程追加内容
                        Else
                            UpdateContentHolder(batchContent)
                        End If
                        _logCache.Clear()
                    End If

                Catch ex As Exception
                    ' Monitor is reentrant, so this nested WriteLine takes the lock again on this
                    ' thread and queues the error line.
                    WriteLine($"批量更新UI失败：{ex.Message}")
                End Try
            Finally
                Monitor.Exit(_cacheLock)
            End Try
        End If
    End Sub

    Private Sub UpdateContentHolder(batchContent As String)
        Try
            ContentHolder.Text += batchContent
            ' Moves the caret to the end so the newest line stays in view.
            ContentHolder.SelectionStart = ContentHolder.Text.Length
            ContentHolder.ScrollToCaret()
        Catch ex As Exception
            WriteLine($"更新文本框失败：{ex.Message}")
        End Try
    End Sub
    ''' <summary>
    ''' 向实例IO流中写入信息(付加时间戳)
    ''' </summary>
    ''' <param name="content">想要写入的文本(使用WriteLine()方法)</param>
    Public Sub WriteLine(content As String, Optional DisabledTimestamp As Boolean = False)
        ' A null or empty input still produces a timestamped line.
        If String.IsNullOrEmpty(content) Then content = String.Empty
        Dim Timestamp As String = If(DisabledTimestamp, "", $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] ")
        Dim FinalContent As String = Timestamp & content
        ' 1. 写入流以持久化到日志文件
        If _writer IsNot Nothing Then
            Try
                _writer.WriteLine(FinalContent)
            Catch ex As IOException
                Debug.WriteLine($"写入日志文件失败：{ex.Message}")
            End Try
        End If
        ' If the lock is not taken within 100 ms, the line goes only to the file.
        If Monitor.TryEnter(_cacheLock, UpdateDelayMs) Then
            Try
                _logCache.Add(FinalContent) ' 缓存日志
                _lastWriteTime = DateTime.Now ' 更新最后写入时间
            Finally
                Monitor.Exit(_cacheLock)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 防止控件隐藏时更新空间造成卡顿
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ReadonlyConsole_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            ' Flushes at once when shown, still subject to the 100 ms quiet check.
            OnTimerElapsed(Nothing) ' 显示时触发一次更新
        End If
    End Sub

    ''' <summary>
    ''' 防止控件因x按钮被关闭
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ReadonlyConsole_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not FolderBackupManagement.ApplicationClosing Then
            ' Cancels the close and hides the window, so the instance and its open file stay
            ' alive.
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    Public Sub ShowError(message As String, ex As Exception)
        ' Shows the message with the exception's message and stack trace.
        MessageBox.Show(
        $"{message}：{ex.Message}{Environment.NewLine}详细信息：{ex.StackTrace}",
        "错误",
        MessageBoxButtons.OK,
        MessageBoxIcon.Error
    )
    End Sub

End Class
