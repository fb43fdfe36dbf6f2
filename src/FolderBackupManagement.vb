' Keeps a list of folder pairs in JSON configuration files in a config folder beside the
' executable, shows them in a checked list view, and copies every file of the checked pairs from
' source to target, or from target to source for a restore. At start-up the constructor creates
' the folder and the default file, fills the configuration combo box, picks the first entry whose
' associated computer matches the machine name, and loads it into currentConfig; every later combo
' box change reloads through the same LoadBackupConfig. Copying runs in BackupFolderAsync on a
' thread-pool thread, which asks NeedOverwrite about existing files and calls CopyFileWithResume
' for each copy, while the buttons and a one-minute timer await it one pair at a time on the UI
' thread. List view rows and currentConfig.BackupItems are matched by position, and check boxes
' reach the model only when SaveBackupConfig runs without arguments. All progress goes to a
' ReadonlyConsole window through Invoke.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.Encodings.Web
Imports System.ComponentModel

Public Class FolderBackupManagement
    Sub New()
        Me.ReadonlyConsole = New ReadonlyConsole
        ' Show then Hide gives the console window its handle before anything else runs;
        ' Control.Invoke throws on a control whose handle does not exist yet, and the
        ' ReadonlyConsole.Invoke calls made during this constructor depend on it.
        Me.ReadonlyConsole.Show()
        Me.ReadonlyConsole.Hide()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 设置列表视图样式以获得更好的显示效果
        lvFolders.FullRowSelect = True
        lvFolders.HideSelection = True
        ' 设置默认冲突处理方式
        cmbConflictAction.SelectedIndex = 2 ' 默认提示

        ' DEFAULT_CONFIG_PATH is ReadOnly and can only be assigned here, so it must be set before
        ' InitConfigFolder and the later steps that compare against it or write it; with the
        ' constants below it resolves to the base directory plus config\backup_config.fmbcfg.json.
        DEFAULT_CONFIG_PATH = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CONFIG_FOLDER, $"{DEFAULT_CONFIG_NAME}{CONFIG_FILE_EXT}")
        ' The order below matters: the folder and default file must exist before the list is
        ' scanned, and each selection change made while filling and matching the combo box raises
        ' SelectedIndexChanged, which already loads a configuration; the final LoadBackupConfig
        ' covers the case where no selection change fired, such as an empty list.
        currentConfigPath = DEFAULT_CONFIG_NAME

        ' 1. 初始化配置文件夹和默认配置
        InitConfigFolder()
        ' 2. 加载配置文件列表
        LoadConfigFiles()

        ' 3. 按当前计算机名称自动选中配置
        AutoSelectConfigByComputerName()

        ' 4. 加载配置
        LoadBackupConfig()

        ' 初始化自动备份定时器
        InitializeAutoBackup()
    End Sub

    ''' <summary>
    ''' Creates the config folder, and creates a default file with no backup items only when that
    ''' file is missing, so an existing default file is never overwritten. Errors are logged and not
    ''' rethrown, so callers carry on with whatever exists on disk.
    ''' </summary>
    Private Sub InitConfigFolder()
        ' 检查并创建config文件夹
        Dim configFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CONFIG_FOLDER)
        Try
            If Not Directory.Exists(configFolder) Then
                Directory.CreateDirectory(configFolder)
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"配置文件夹已创建：{configFolder}", False))
            End If

            ' 检查默认配置文件，不存在则创建
            If Not File.Exists(DEFAULT_CONFIG_PATH) Then
                ' AssociatedComputer is the empty string rather than Nothing, so it is still
                ' written to the file; an empty value never matches a machine in
                ' AutoSelectConfigByComputerName.
                Dim defaultConfig = New BackupConfig With {
                    .ConfigName = DEFAULT_CONFIG_NAME,
                    .AssociatedComputer = "",
                    .BackupItems = New List(Of BackupItem)
                }
                ' WhenWritingDefault drops null strings, False booleans and DateTime.MinValue, so
                ' an unchecked item that has never been copied is stored with only its two paths;
                ' reading it back restores those defaults. SaveBackupConfig uses the same options.
                Dim options = New JsonSerializerOptions With {
                    .WriteIndented = True,
                    .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
                    .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingDefault
                }
                Dim json = JsonSerializer.Serialize(defaultConfig, options)
                File.WriteAllText(DEFAULT_CONFIG_PATH, json)

                Me.ReadonlyConsole.Invoke(
                    Sub()
                        Me.ReadonlyConsole.WriteLine($"默认配置文件已创建：{DEFAULT_CONFIG_PATH}", False)
                    End Sub
                )
                Me.ReadonlyConsole.Invoke(
                    Sub()
                        Me.ReadonlyConsole.WriteLine($"默认配置内容：{json}", False)
                    End Sub
                )
            End If
        Catch ex As Exception
            Me.ReadonlyConsole.Invoke(
                Sub()
                    Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                    Me.ReadonlyConsole.WriteLine(ex.Message, False)
                    Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                    Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                    Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                    Me.ReadonlyConsole.WriteLine(ex.Source, False)
                    Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                    Me.ReadonlyConsole.WriteLine($"--------------", False)
                End Sub)
            ' The failure is reported twice, by ShowError and then by a second message box, and
            ' start-up continues without the folder or file.
            ShowError("创建配置文件夹/默认配置失败", ex)
            MessageBox.Show($"无法初始化配置：{ex.Message}，程序可能无法正常运行", "严重错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' 加载指定文件夹下的所有.fmbcfg.json文件到下拉框
    Private Sub LoadConfigFiles()
        ' Rebuilds the combo box from the files on disk, one ConfigItem per file that can be read.
        ' When the folder has to be created here, the method returns before SelectDefaultConfig,
        ' leaving the list empty and nothing selected.
        cmbConfigFile.Items.Clear()
        Dim configFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CONFIG_FOLDER)

        Try
            If Not Directory.Exists(configFolder) Then
                Directory.CreateDirectory(configFolder)
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"配置文件夹已创建：{configFolder}", False))
                Return
            End If
            ' 枚举所有.fmbcfg.json文件
            Dim configFiles = Directory.EnumerateFiles(configFolder, $"*{CONFIG_FILE_EXT}", SearchOption.TopDirectoryOnly).ToList()
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"扫描到 {configFiles.Count} 个配置文件", False))

            ' 添加到下拉框
            For Each configFile In configFiles
                Try
                    Dim json = File.ReadAllText(configFile)
                    ' Deserialize uses default options, which match property names
                    ' case-sensitively, so the keys must be the PascalCase names SaveBackupConfig
                    ' writes. JSON null yields Nothing, which the checks below turn into the
                    ' file-name fallback; malformed JSON throws and only this file is skipped.
                    Dim config = JsonSerializer.Deserialize(Of BackupConfig)(json)
                    Dim displayName = ""
                    Dim associatedComputer = ""

                    If config IsNot Nothing AndAlso Not String.IsNullOrEmpty(config.ConfigName) Then
                        displayName = config.ConfigName
                    Else
                        ' Two strips are needed because the extension contains two dots:
                        ' backup_config.fmbcfg.json becomes backup_config.fmbcfg, and then
                        ' backup_config.
                        displayName = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(configFile))
                    End If
                    If config IsNot Nothing AndAlso Not String.IsNullOrEmpty(config.AssociatedComputer) Then
                        associatedComputer = config.AssociatedComputer
                    End If

                    cmbConfigFile.Items.Add(New ConfigItem With {
                .DisplayName = displayName,
                .FilePath = configFile,
                .AssociatedComputer = associatedComputer ' 保存关联的计算机标识
            })

                    Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"加载配置：{displayName}（路径：{configFile}，关联计算机：{associatedComputer}）", False))
                Catch ex As Exception
                    Me.ReadonlyConsole.Invoke(
                        Sub()
                            Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                            Me.ReadonlyConsole.WriteLine(ex.Message, False)
                            Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                            Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                            Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                            Me.ReadonlyConsole.WriteLine(ex.Source, False)
                            Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                            Me.ReadonlyConsole.WriteLine($"--------------", False)
                        End Sub)
                    Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"加载配置文件 {configFile} 失败：{ex.Message}", False))
                End Try
            Next

            ' 设置下拉框显示名称
            cmbConfigFile.DisplayMember = "DisplayName"
            ' DisplayMember makes the box show DisplayName, while SelectedItem still returns the
            ' whole ConfigItem, which is what every caller casts.
            cmbConfigFile.ValueMember = "FilePath"

            ' 默认选中config/default.fmbcfg.json
            SelectDefaultConfig()
        Catch ex As Exception
            Me.ReadonlyConsole.Invoke(
                Sub()
                    Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                    Me.ReadonlyConsole.WriteLine(ex.Message, False)
                    Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                    Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                    Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                    Me.ReadonlyConsole.WriteLine(ex.Source, False)
                    Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                    Me.ReadonlyConsole.WriteLine($"--------------", False)
                End Sub)
            ShowError("加载配置列表失败", ex)
            MessageBox.Show($"扫描配置文件时出错：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' 选中config/default.fmbcfg.json
    Private Sub SelectDefaultConfig()
        ' Paths are compared ignoring case; entries come from EnumerateFiles over the same base
        ' directory as DEFAULT_CONFIG_PATH, so the default file normally matches here.
        For Each item As ConfigItem In cmbConfigFile.Items
            If item.FilePath.Equals(DEFAULT_CONFIG_PATH, StringComparison.OrdinalIgnoreCase) Then
                ' When this changes the selection, SelectedIndexChanged runs at once, stores the
                ' full path in currentConfigPath and loads the file; the next line then replaces
                ' that value with the bare name.
                cmbConfigFile.SelectedItem = item
                ' 把选中的默认配置名称赋给currentConfigPath
                currentConfigPath = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(item.FilePath))
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"默认配置已选中：{item.FilePath}", False))
                Return
            End If
        Next

        ' 若默认配置文件不存在，再初始化并选中
        If Not File.Exists(DEFAULT_CONFIG_PATH) Then
            ' InitConfigFolder writes the default file, and the nested LoadConfigFiles calls this
            ' method again, which then finds it in its first loop. When the write failed, the list
            ' is not scanned again, since that would land here once more.
            InitConfigFolder()
            If File.Exists(DEFAULT_CONFIG_PATH) Then LoadConfigFiles()
            ' 重新查找默认文件
            For Each item As ConfigItem In cmbConfigFile.Items
                If item.FilePath.Equals(DEFAULT_CONFIG_PATH, StringComparison.OrdinalIgnoreCase) Then
                    cmbConfigFile.SelectedItem = item
                    currentConfigPath = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(item.FilePath))
                    Return
                End If
            Next
        End If

        ' 兜底：选中第一个配置
        If cmbConfigFile.Items.Count > 0 Then
            ' Last resort when the default file is not in the list, for example when it exists but
            ' failed to parse: the first scanned file is chosen. With an empty list nothing is
            ' selected, and LoadBackupConfig takes its no-selection branch.
            cmbConfigFile.SelectedIndex = 0
            currentConfigPath = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(DirectCast(cmbConfigFile.SelectedItem, ConfigItem).FilePath))
        End If
    End Sub

    ' 按计算机名称自动选中配置文件
    Private Sub AutoSelectConfigByComputerName()
        ' With no entries there is nothing to match, and the selection made by LoadConfigFiles
        ' stays as it is.
        If cmbConfigFile.Items.Count = 0 Then Return

        ' 获取当前计算机名称 (统一转小写避免大小写问题，去除空格)
        Dim currentComputerName = Environment.MachineName.Trim().ToLower()
        Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"当前计算机名称：{currentComputerName}", False))
        ' 遍历所有配置项匹配计算机名称
        For i As Integer = 0 To cmbConfigFile.Items.Count - 1
            Dim item = TryCast(cmbConfigFile.Items(i), ConfigItem)
            If item Is Nothing Then Continue For

            ' 匹配关联的计算机名称
            If Not String.IsNullOrEmpty(item.AssociatedComputer) Then
                ' Both names are trimmed and lower-cased, so machine PC-01 matches a stored "
                ' pc-01 "; the first match in list order wins, and an entry with an empty
                ' AssociatedComputer is never considered.
                Dim configComputerName = item.AssociatedComputer.Trim().ToLower()
                If configComputerName = currentComputerName Then
                    ' 匹配成功，选中该配置
                    cmbConfigFile.SelectedIndex = i
                    ' If the index changed, the line above has already loaded this file through
                    ' SelectedIndexChanged; currentConfigPath is then overwritten with the display
                    ' name.
                    currentConfigPath = item.DisplayName
                    lblStatus.Text = $"自动匹配计算机配置：{item.DisplayName}"
                    Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动选中配置：{item.DisplayName}（关联计算机：{item.AssociatedComputer}）", False))
                    Return ' 找到匹配的就退出，优先第一个匹配的配置
                End If
            End If
        Next

        ' 没有匹配到，保持默认选中
        lblStatus.Text = "未找到当前计算机专属配置，使用默认配置"
        Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"未找到当前计算机专属配置，使用默认配置", False))
    End Sub

    ' 加载备份配置
    Private Sub LoadBackupConfig()
        ' Replaces currentConfig with the selected file's contents and rebuilds the list view from
        ' it, so check boxes not yet copied back by SaveBackupConfig are lost. Any failure,
        ' including a file that holds JSON null, ends in the catch below with an empty
        ' configuration, so currentConfig is not left Nothing.
        Try
            ' 处理下拉框未选中的情况，防止空引用
            If cmbConfigFile.SelectedItem Is Nothing Then
                ' 未选中下拉框，加载默认的配置并初始化
                currentConfig = New BackupConfig With {
                    .ConfigName = DEFAULT_CONFIG_NAME,
                    .AssociatedComputer = "",
                    .BackupItems = New List(Of BackupItem)
                }
                ' 尝试加载默认配置文件，不存在则使用空的默认配置
                If File.Exists(DEFAULT_CONFIG_PATH) Then
                    ' Reached when nothing is selected, for instance when no file in the folder
                    ' parsed; the default file is read directly, bypassing the list.
                    Dim json = File.ReadAllText(DEFAULT_CONFIG_PATH)
                    currentConfig = JsonSerializer.Deserialize(Of BackupConfig)(json)
                    ' A file can set BackupItems to null explicitly, which overrides the property
                    ' initializer, so the list is recreated here.
                    If currentConfig.BackupItems Is Nothing Then currentConfig.BackupItems = New List(Of BackupItem)
                End If
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"已加载默认配置", False))
            Else
                ' 已选中下拉框，加载选中的配置
                Dim selectedItem = DirectCast(cmbConfigFile.SelectedItem, ConfigItem)
                Dim configPath = selectedItem.FilePath

                ' A file deleted after the scan is recreated: a fresh empty configuration keeping
                ' the entry's name and computer is written to the same path.
                If File.Exists(configPath) Then
                    Dim json = File.ReadAllText(configPath)
                    currentConfig = JsonSerializer.Deserialize(Of BackupConfig)(json)
                    If currentConfig.BackupItems Is Nothing Then currentConfig.BackupItems = New List(Of BackupItem)
                    Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"已加载配置：{configPath}", False))
                Else
                    ' 文件不存在（被删除），创建空的新配置
                    currentConfig = New BackupConfig With {
                        .ConfigName = selectedItem.DisplayName, ' 默认配置名为显示名称
                        .AssociatedComputer = selectedItem.AssociatedComputer, ' 保留关联的计算机标识
                        .BackupItems = New List(Of BackupItem)
                    }
                    ' Passing the configuration explicitly keeps SaveBackupConfig from copying
                    ' list view check boxes into it.
                    SaveBackupConfig(currentConfig, configPath)
                    Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"创建新配置：{configPath}", False))
                End If
            End If

            ' Runs after every branch that succeeded, so the list view always reflects the
            ' configuration just loaded.
            UpdateFolderList()
            lblStatus.Text = "配置加载完成"
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"配置加载完成", False))
        Catch ex As Exception
            Me.ReadonlyConsole.Invoke(
                Sub()
                    Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                    Me.ReadonlyConsole.WriteLine(ex.Message, False)
                    Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                    Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                    Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                    Me.ReadonlyConsole.WriteLine(ex.Source, False)
                    Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                    Me.ReadonlyConsole.WriteLine($"--------------", False)
                End Sub)
            ' The fallback below is not saved here; a later no-argument SaveBackupConfig writes it
            ' to the selected file's path.
            ShowError("加载配置失败", ex)
            ' 发生任何异常都使用空的默认配置兜底，不插入默认路径
            currentConfig = New BackupConfig With {
                .ConfigName = DEFAULT_CONFIG_NAME,
                .BackupItems = New List(Of BackupItem)
            }
            UpdateFolderList()
            lblStatus.Text = "配置加载失败，使用默认空配置"
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"配置加载失败，使用默认空配置", False))
        End Try
    End Sub

    ' 保存备份配置
    Private Sub SaveBackupConfig(Optional config As BackupConfig = Nothing, Optional targetPath As String = "")
        ' 保存前更新复选框状态到配置项
        If config Is Nothing Then
            ' With no arguments the current configuration is saved, and it first takes the list
            ' view check boxes by position: with three rows and three items, row i sets item i.
            ' The copy runs only when the row count equals the item count.
            config = currentConfig
            ' 将列表视图的勾选状态同步到模型
            If lvFolders.Items.Count = config.BackupItems.Count Then
                For i As Integer = 0 To lvFolders.Items.Count - 1
                    If config.BackupItems(i) IsNot Nothing Then
                        config.BackupItems(i).IsSelected = lvFolders.Items(i).Checked
                    End If
                Next
            End If
        End If

        ' 处理路径为空的情况，防止空引用
        If String.IsNullOrEmpty(targetPath) Then
            ' An empty targetPath falls back to the selected file, or to the default path when
            ' nothing is selected, so a save always has a destination.
            If cmbConfigFile.SelectedItem Is Nothing Then
                targetPath = DEFAULT_CONFIG_PATH
            Else
                targetPath = DirectCast(cmbConfigFile.SelectedItem, ConfigItem).FilePath
            End If
        End If

        Try
            ' InitConfigFolder recreates the config folder if it was deleted in the meantime and
            ' handles its own errors, so a failure there does not stop this write.
            InitConfigFolder()
            ' 增加缩进以提高可读性
            Dim options = New JsonSerializerOptions With {
                .WriteIndented = True,
                .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
                .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingDefault
            }
            Dim json = JsonSerializer.Serialize(config, options)
            File.WriteAllText(targetPath, json)
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"保存配置成功：{targetPath}", False))
            lblStatus.Text = "配置已保存"
        Catch ex As IOException
            ' Access denied raises UnauthorizedAccessException, which does not derive from
            ' IOException, so that case reaches the general handler below instead of this one.
            Me.ReadonlyConsole.Invoke(
                Sub()
                    Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                    Me.ReadonlyConsole.WriteLine(ex.Message, False)
                    Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                    Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                    Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                    Me.ReadonlyConsole.WriteLine(ex.Source, False)
                    Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                    Me.ReadonlyConsole.WriteLine($"--------------", False)
                End Sub)
            ShowError("保存配置失败（I/O错误）", ex)
            MessageBox.Show($"无法写入配置文件：{ex.Message}，请检查文件权限", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            Me.ReadonlyConsole.Invoke(
                Sub()
                    Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                    Me.ReadonlyConsole.WriteLine(ex.Message, False)
                    Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                    Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                    Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                    Me.ReadonlyConsole.WriteLine(ex.Source, False)
                    Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                    Me.ReadonlyConsole.WriteLine($"--------------", False)
                End Sub)
            ShowError("保存配置失败", ex)
            MessageBox.Show($"保存配置失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' 配置文件选择变化事件
    Private Sub cmbConfigFile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbConfigFile.SelectedIndexChanged
        ' Every selection change, whether made by the user or by code, reloads the chosen file,
        ' discarding check box changes on the previous configuration that were not saved.
        If cmbConfigFile.SelectedItem IsNot Nothing Then
            Dim selectedItem = DirectCast(cmbConfigFile.SelectedItem, ConfigItem)
            currentConfigPath = selectedItem.FilePath
            lblStatus.Text = $"正在加载配置：{selectedItem.DisplayName}"
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"正在加载配置：{selectedItem.DisplayName}", False))
            LoadBackupConfig()
        End If
    End Sub

    ' 更新文件夹列表显示
    Private Sub UpdateFolderList()
        ' Rebuilds all rows from currentConfig.BackupItems. Nothing entries are skipped, so row i
        ' matches item i only while the list holds none; the delete, backup and restore handlers
        ' all rely on that match through item.Index.
        lvFolders.Items.Clear()
        If currentConfig?.BackupItems Is Nothing Then Return

        For Each item In currentConfig.BackupItems
            If item Is Nothing Then Continue For
            ' 添加列表项（确保匹配3列）
            Dim lvItem As New ListViewItem()
            ' A new ListViewItem already owns one subitem, its own empty text in the check box
            ' column, so the three values added below land in the second to fourth columns.
            lvItem.Checked = item.IsSelected
            lvItem.SubItems.Add(If(item.SourcePath, "未知源路径"))
            lvItem.SubItems.Add(If(item.TargetPath, "未知目标路径"))
            ' DateTime.MinValue is what a new item, or a time missing from the JSON, carries; an
            ' item added by btnAdd_Click shows as never backed up until its first successful copy.
            lvItem.SubItems.Add(If(item.LastBackupTime = DateTime.MinValue, "从未备份", item.LastBackupTime.ToString("yyyy-MM-dd HH:mm:ss")))

            lvFolders.Items.Add(lvItem)
        Next

        ' 自动调整列宽度
        For Each column As ColumnHeader In lvFolders.Columns
            ' -2 is the ListView's special width value that makes it size each column
            ' automatically.
            column.Width = -2
        Next
    End Sub

    ' 添加备份项按钮点击事件
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' Either prompt returns Nothing when the user cancels, enters nothing or declines to
        ' create the folder, or when the folder cannot be created, and the add is abandoned.
        Dim sourcePath = PromptForSourcePath()
        If sourcePath Is Nothing Then Return

        ' The last path segment seeds the target suggestion: C:\Users\me\Desktop gives Desktop,
        ' while a path ending in a separator gives an empty name and a suggestion of just the
        ' backup folder.
        Dim folderName As String = Path.GetFileName(sourcePath)
        Dim destinationPath = PromptForTargetPath(folderName)
        If destinationPath Is Nothing Then Return

        ' 验证源路径和目标路径不能相同
        If String.Compare(sourcePath, destinationPath, StringComparison.OrdinalIgnoreCase) = 0 Then
            ' The comparison is on the expanded text ignoring case, so C:\Data and c:\data are
            ' rejected, but C:\Data and C:\Data\ count as different.
            MessageBox.Show("源路径和目标路径不能相同！", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' 添加到备份项
        currentConfig.BackupItems.Add(New BackupItem With {
            .SourcePath = sourcePath,
            .TargetPath = destinationPath,
            .LastBackupTime = Nothing,
            .IsSelected = False
        })
        ' The new item starts unchecked, with MinValue as its time.
        SaveBackupConfig()

        ' 更新列表显示
        UpdateFolderList()
        MessageBox.Show($"备份项已成功添加！", "添加成功", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ' 提示用户输入目标文件夹路径
    Private Function PromptForTargetPath(suggestedName As String) As String
        ' The suggestion keeps the variable unexpanded so the user sees it; for the name Desktop,
        ' Path.Combine gives %AppData%\BackUp\Desktop.
        Dim defaultPath As String = Path.Combine("%AppData%\BackUp\", suggestedName)
        Dim input As String = InputBox("请输入目标文件夹路径 (可使用 %userprofile% 等环境变量):",
                                       "输入目标路径",
                                       defaultPath)

        If String.IsNullOrEmpty(input) Then
            Return Nothing
        End If

        ' Variables are expanded only after input, so %AppData%\BackUp\Desktop becomes the roaming
        ' application data folder plus BackUp\Desktop; a variable that is not defined stays as
        ' typed.
        Dim expandedPath As String = Environment.ExpandEnvironmentVariables(input)

        Try
            ' The target folder is created as soon as it is entered, before btnAdd_Click compares
            ' it with the source.
            If Not Directory.Exists(expandedPath) Then
                Directory.CreateDirectory(expandedPath)
            End If
            Return expandedPath
        Catch ex As Exception
            Me.ReadonlyConsole.Invoke(
                Sub()
                    Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                    Me.ReadonlyConsole.WriteLine(ex.Message, False)
                    Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                    Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                    Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                    Me.ReadonlyConsole.WriteLine(ex.Source, False)
                    Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                    Me.ReadonlyConsole.WriteLine($"--------------", False)
                End Sub)
            ShowError("创建目标文件夹失败", ex)
            MessageBox.Show(Me, $"无法创建或访问文件夹 '{expandedPath}'。请检查路径和权限。",
                            "目标路径无效", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

    ' 提示用户输入源文件夹路径
    Private Function PromptForSourcePath() As String
        Dim defaultPath As String = "%userprofile%\Desktop"
        Dim input As String = InputBox("请输入源文件夹路径 (可使用 %userprofile% 等环境变量):",
                                       "输入源路径",
                                       defaultPath)

        If String.IsNullOrEmpty(input) Then
            Return Nothing
        End If

        Dim expandedPath As String = Environment.ExpandEnvironmentVariables(input)

        ' Unlike the target, a missing source is created only after the user agrees; answering No
        ' returns Nothing.
        If Directory.Exists(expandedPath) Then
            Return expandedPath
        Else
            Dim result As DialogResult = MessageBox.Show(Me, $"路径 '{expandedPath}' 不存在。是否要创建它？",
                                                         "路径不存在",
                                                         MessageBoxButtons.YesNo,
                                                         MessageBoxIcon.Question)

            If result = DialogResult.Yes Then
                Try
                    Directory.CreateDirectory(expandedPath)
                    Return expandedPath
                Catch ex As Exception
                    Me.ReadonlyConsole.Invoke(
                        Sub()
                            Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                            Me.ReadonlyConsole.WriteLine(ex.Message, False)
                            Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                            Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                            Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                            Me.ReadonlyConsole.WriteLine(ex.Source, False)
                            Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                            Me.ReadonlyConsole.WriteLine($"--------------", False)
                        End Sub)
                    ShowError("创建文件夹失败", ex)
                    MessageBox.Show(Me, $"无法创建文件夹 '{expandedPath}'。请检查权限。",
                                    "创建失败", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        End If
    End Function

    ' 列表项鼠标按下事件（确保复选框可点击）
    Private Sub lvFolders_MouseDown(sender As Object, e As MouseEventArgs) Handles lvFolders.MouseDown
        ' Clicks at x of 16 or less are left to the ListView's own check box, and a click anywhere
        ' else on a row toggles Checked here, so the whole row acts as the check box. The change
        ' stays in the list view until SaveBackupConfig copies it into the model.
        Dim hitTest = lvFolders.HitTest(e.X, e.Y)
        If hitTest.Item IsNot Nothing Then
            Dim checkboxArea = 16 ' 复选框区域宽度
            If e.X > checkboxArea Then
                hitTest.Item.Checked = Not hitTest.Item.Checked
            End If
        End If

        ' These settings are reapplied on every mouse down, so each click keeps single selection
        ' with full-row highlighting.
        lvFolders.MultiSelect = False
        lvFolders.HideSelection = True
        lvFolders.FullRowSelect = True
    End Sub

    ' 计算相对路径
    Private Function GetRelativePath(sourceDir As String, targetPath As String) As String
        ' The trailing separator makes Uri treat the source as a directory; without it
        ' MakeRelativeUri would resolve against the parent and prefix the folder's own name. For
        ' source C:\Src and file C:\Src\a b\x.txt the relative URI is a%20b/x.txt, which comes
        ' back as a b\x.txt.
        Dim uriSource = New Uri(Path.GetFullPath(sourceDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
        Dim uriTarget = New Uri(Path.GetFullPath(targetPath))

        ' Paths on different hosts, such as two UNC servers, have no relative form, and the path
        ' is returned unchanged.
        If uriSource.Scheme <> uriTarget.Scheme OrElse uriSource.Host <> uriTarget.Host Then
            Return targetPath
        End If

        Dim relativeUri = uriSource.MakeRelativeUri(uriTarget)
        ' Slashes become the platform separator, and unescaping restores characters Uri encoded,
        ' such as a space written as %20.
        Return Uri.UnescapeDataString(relativeUri.ToString().Replace("/", Path.DirectorySeparatorChar))
    End Function

    ' 断点续传文件复制
    Private Sub CopyFileWithResume(sourceFile As String, targetFile As String)
        ' The target is opened with OpenOrCreate and ReadWrite so that an existing partial copy
        ' can be read and extended instead of replaced.
        Using sourceStream = New FileStream(sourceFile, FileMode.Open, FileAccess.Read)
            Using targetStream = New FileStream(targetFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                ' Only a shorter target that holds the source's first bytes is resumed from its
                ' length; any other target is rewritten from the start.
                Dim sameStart = targetStream.Length < sourceStream.Length
                ' Trace: a 10,000-byte source and a 4,096-byte target whose bytes all match leave
                ' both streams at offset 4,096, and only 5,904 bytes are appended; a first
                ' mismatch ends the loop, and the target is emptied.
                Do While sameStart AndAlso targetStream.Position < targetStream.Length
                    sameStart = targetStream.ReadByte() = sourceStream.ReadByte()
                Loop
                ' Truncating also covers a target as long as the source or longer, so an
                ' equal-length target is always rewritten in full, and an empty source leaves an
                ' empty target.
                If Not sameStart Then targetStream.SetLength(0)
                If targetStream.Length < sourceStream.Length Then
                    ' Both streams are positioned explicitly because after a truncation the source
                    ' is still at the offset where the mismatch was found.
                    targetStream.Seek(targetStream.Length, SeekOrigin.Begin)
                    sourceStream.Seek(targetStream.Length, SeekOrigin.Begin)
                    ' VB array bounds are inclusive, so this buffer holds 4,097 bytes.
                    Dim buffer As Byte() = New Byte(4096) {}
                    Dim bytesRead As Integer

                    Do
                        bytesRead = sourceStream.Read(buffer, 0, buffer.Length)
                        If bytesRead = 0 Then Exit Do
                        targetStream.Write(buffer, 0, bytesRead)
                    Loop
                End If
            End Using
        End Using
    End Sub

    ' 判断是否需要覆盖文件
    Private batchConflictChoice As ConflictDialog.ConflictResult = ConflictDialog.ConflictResult.No
    ''' <summary>
    ''' The configuration shown in the list view; LoadBackupConfig replaces it wholesale, and the
    ''' add, delete, backup, restore and timer handlers change it in place.
    ''' </summary>
    Private currentConfig As BackupConfig
    Private backupConfigPath As String = DEFAULT_CONFIG_NAME
    Public Const CONFIG_FOLDER As String = "config"
    Public Const CONFIG_FILE_EXT As String = ".fmbcfg.json"
    Private Const DEFAULT_CONFIG_NAME As String = "backup_config"
    ''' <summary>
    ''' Full path of the default file, fixed in the constructor and compared against list entries
    ''' ignoring case.
    ''' </summary>
    Private ReadOnly DEFAULT_CONFIG_PATH As String
    ''' <summary>
    ''' Receives a full file path on a combo box change, and a bare configuration name from
    ''' SelectDefaultConfig, the machine match and save-as.
    ''' </summary>
    Private currentConfigPath As String
    Private backupItems As List(Of BackupItem)
    ''' <summary>
    ''' A Windows Forms timer, as its Tick event shows, so CheckAutoBackup runs on the UI thread.
    ''' </summary>
    Private autoBackupTimer As Timer

    ''' <summary>
    ''' Called on BackupFolderAsync's worker thread for a target that already exists, and returns
    ''' whether to copy over it. The mode is read again on every call: 0 always gives True, 1 always
    ''' gives False, and any other value prompts, reusing a YesToAll, NoToAll or SkipIdentical
    ''' answer kept in batchConflictChoice, which BackupFolderAsync resets to No for each folder
    ''' pair.
    ''' </summary>
    Private Function NeedOverwrite(sourceFile As String, targetFile As String) As Boolean
        ' 根据外部冲突处理选项决定批量行为
        ' This runs on the worker thread, so the combo box is read through Invoke.
        Dim conflictMode As Integer = Me.Invoke(Function() cmbConflictAction.SelectedIndex)
        If conflictMode = 0 Then
            batchConflictChoice = ConflictDialog.ConflictResult.YesToAll
        ElseIf conflictMode = 1 Then
            batchConflictChoice = ConflictDialog.ConflictResult.NoToAll
        End If

        If batchConflictChoice = ConflictDialog.ConflictResult.YesToAll Then
            Return True
        ElseIf batchConflictChoice = ConflictDialog.ConflictResult.NoToAll Then
            Return False
        End If

        ' Reached in prompt mode after an earlier SkipIdentical answer: files with equal content
        ' are skipped without asking, and a differing file falls through to the dialog.
        If batchConflictChoice = ConflictDialog.ConflictResult.SkipIdentical AndAlso File.Exists(targetFile) Then
            If AreFilesIdentical(sourceFile, targetFile) Then
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"跳过相同文件：{sourceFile}", False))
                Return False
            End If
        End If

        Using conflictDlg As New ConflictDialog($"文件 '{Path.GetFileName(targetFile)}' 已存在，如何处理？")
            conflictDlg.TopMost = True
            ' The dialog is shown through Invoke so that its modal loop runs on the form's thread
            ' while this worker waits; any close other than OK ends at the final Return False and
            ' keeps the existing file.
            Dim dlgResult As DialogResult = Me.Invoke(Function() conflictDlg.ShowDialog(Me))

            If dlgResult = System.Windows.Forms.DialogResult.OK Then
                Select Case conflictDlg.Result
                    Case ConflictDialog.ConflictResult.Yes
                        Return True

                    Case ConflictDialog.ConflictResult.No
                        Return False

                    Case ConflictDialog.ConflictResult.YesToAll
                        batchConflictChoice = ConflictDialog.ConflictResult.YesToAll
                        Return True

                    Case ConflictDialog.ConflictResult.NoToAll
                        batchConflictChoice = ConflictDialog.ConflictResult.NoToAll
                        Return False

                    Case ConflictDialog.ConflictResult.SkipIdentical
                        batchConflictChoice = ConflictDialog.ConflictResult.SkipIdentical
                        If AreFilesIdentical(sourceFile, targetFile) Then
                            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"跳过相同文件：{sourceFile}", False))
                            Return False
                        End If
                        ' The recursive call reads the mode again, finds SkipIdentical stored in
                        ' prompt mode, compares the files once more and, because they differ,
                        ' shows the dialog again for this same file.
                        Return NeedOverwrite(sourceFile, targetFile)
                End Select
            End If
        End Using

        Return False
    End Function

    ' 检查文件是否相同（通过MD5哈希）
    Private Function AreFilesIdentical(file1 As String, file2 As String) As Boolean
        Try
            Dim fi1 As New FileInfo(file1)
            Dim fi2 As New FileInfo(file2)

            ' Different lengths prove the files differ without reading them; only files of the
            ' same length are hashed in full.
            If fi1.Length <> fi2.Length Then Return False

            Using stream1 = New FileStream(file1, FileMode.Open, FileAccess.Read)
                Using stream2 = New FileStream(file2, FileMode.Open, FileAccess.Read)
                    ' Each hash becomes a lowercase hex string, so equal strings mean equal MD5
                    ' digests.
                    Return GetFileHash(stream1) = GetFileHash(stream2)
                End Using
            End Using
        Catch ex As Exception
            Me.ReadonlyConsole.Invoke(
                Sub()
                    Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                    Me.ReadonlyConsole.WriteLine(ex.Message, False)
                    Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                    Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                    Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                    Me.ReadonlyConsole.WriteLine(ex.Source, False)
                    Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                    Me.ReadonlyConsole.WriteLine($"--------------", False)
                End Sub)
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"比较文件时出错：{ex.Message}", False))
            ' A read error counts as different, so NeedOverwrite goes on to ask instead of
            ' skipping.
            Return False
        End Try
    End Function

    ' 计算文件哈希值
    Private Function GetFileHash(stream As Stream) As String
        Using md5 = New System.Security.Cryptography.MD5CryptoServiceProvider()
            Dim hash = md5.ComputeHash(stream)
            Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ' 安全更新UI
    Private Sub UpdateUI(uiAction As Action)
        ' Controls may only be touched on the thread that created them; from another thread the
        ' action is marshalled with Invoke, which waits for it, otherwise it runs directly.
        If Me.InvokeRequired Then
            Me.Invoke(uiAction)
        Else
            uiAction.Invoke()
        End If
    End Sub

    ' 删除备份项按钮点击事件
    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ' Deletes the checked rows, not the highlighted one, mapping each row to BackupItems by
        ' its index.
        Dim selectedItems As ListView.CheckedListViewItemCollection = lvFolders.CheckedItems

        If selectedItems.Count = 0 Then
            MessageBox.Show("请勾选要删除的项目", "操作提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim result As DialogResult = MessageBox.Show(
            If(selectedItems.Count > 1,
               $"确定删除勾选的 {selectedItems.Count} 个项目？", "确定删除勾选的项目？"),
            "确认删除",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question
        )

        If result = DialogResult.No Then Return

        ' 按索引倒序删除避免错乱
        Dim indicesToRemove As List(Of Integer) = selectedItems.Cast(Of ListViewItem)().Select(Function(item) item.Index).OrderByDescending(Function(i) i).ToList()

        ' Descending order keeps pending indices valid: for checked rows 1 and 3, removing 3 first
        ' leaves item 1 in place, while removing 1 first would shift the old item 3 to index 2.
        For Each index In indicesToRemove
            ' Rows without a matching item are skipped rather than throwing.
            If index < currentConfig.BackupItems.Count Then
                currentConfig.BackupItems.RemoveAt(index)
            End If
        Next

        SaveBackupConfig()
        UpdateFolderList()
        lblStatus.Text = $"{indicesToRemove.Count} 个项目已删除"
    End Sub

    ' 初始化自动备份定时器
    Private Sub InitializeAutoBackup()
        ' 先停止并清理已有定时器（避免重复初始化）
        If autoBackupTimer IsNot Nothing Then
            ' Removing the handler and disposing the old timer first means a repeated call leaves
            ' a single timer, not two that would each start a backup in the same minute.
            autoBackupTimer.Stop()
            RemoveHandler autoBackupTimer.Tick, AddressOf CheckAutoBackup
            autoBackupTimer.Dispose()
        End If

        ' 60,000 ms gives one tick a minute; CheckAutoBackup compares only hour and minute, so a
        ' tick anywhere inside the set minute starts the run.
        autoBackupTimer = New Timer With {.Interval = 60000} ' 每分钟检查
        AddHandler autoBackupTimer.Tick, AddressOf CheckAutoBackup
        autoBackupTimer.Start()
        Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动备份定时器已初始化并启动", False))
    End Sub

    ' 检查自动备份
    Private Async Sub CheckAutoBackup(sender As Object, e As EventArgs)
        ' An Async Sub tick handler: it starts on the UI thread and each Await resumes there, so
        ' controls are read directly, and the Me.Invoke calls below run at once on that same
        ' thread.
        Try
            If Not chkAutoBackup.Checked Then
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动备份：开关未勾选，跳过", False))
                Return
            End If

            If currentConfig Is Nothing OrElse currentConfig.BackupItems Is Nothing Then
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动备份：无有效配置/备份项，跳过", False))
                Return
            End If

            Dim currentTime = DateTime.Now
            ' Only the time of day counts: with the picker at 02:30, a tick at 02:30:41 on any
            ' date passes, and one at 02:31:05 does not.
            Dim backupTime = dtpBackupTime.Value

            ' 先检查当前是否已达到设定时间
            If currentTime.Hour <> backupTime.Hour OrElse currentTime.Minute <> backupTime.Minute Then
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动备份：未到设定时间（当前：{currentTime:HH:mm}，设定：{backupTime:HH:mm}）", False))
                Return
            End If

            ' 获取所有选中的备份项
            Dim selectedBackupItems = currentConfig.BackupItems.
                                Where(Function(item) item?.IsSelected = True).
                                ToList()

            ' Items are chosen by their IsSelected flag, which matches the list view check boxes
            ' only as of the last load or no-argument save; a Nothing entry yields no value and is
            ' left out.
            If selectedBackupItems.Count = 0 Then
                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动备份：无选中的备份项，跳过", False))
                Return
            End If

            ' 顺序处理选中的备份项
            Dim itemIndex As Integer = 0
            For Each item In selectedBackupItems
                If item Is Nothing Then Continue For

                Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动备份：开始处理 {item.SourcePath} → {item.TargetPath}", False))
                Try
                    ' 等待备份完成
                    Await BackupFolderAsync(item.SourcePath, item.TargetPath, selectedBackupItems.Count, itemIndex)
                    ' 更新单个备份项的最后备份时间
                    item.LastBackupTime = DateTime.Now
                Catch ex As Exception
                    ' As with the backup button, a missing source fails only this item, which keeps
                    ' its old time.
                    ShowError($"项目{item.SourcePath}自动备份失败", ex)
                End Try
                ' Counted even when the item failed, so the status text for the next item treats
                ' it as done.
                itemIndex += 1
            Next

            ' 保存配置并刷新UI
            SaveBackupConfig()
            ' The save above copies the current check boxes into the model and writes the new
            ' times, and the rebuild shows them.
            UpdateFolderList()

            Me.Invoke(Sub()
                          lblStatus.Text = $"自动备份完成：{currentTime:HH:mm:ss}（共{selectedBackupItems.Count}个项）"
                      End Sub)
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动备份：全部完成，共处理 {selectedBackupItems.Count} 个备份项", False))
        Catch ex As Exception
            Me.ReadonlyConsole.Invoke(
                Sub()
                    Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                    Me.ReadonlyConsole.WriteLine(ex.Message, False)
                    Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                    Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                    Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                    Me.ReadonlyConsole.WriteLine(ex.Source, False)
                    Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                    Me.ReadonlyConsole.WriteLine($"--------------", False)
                End Sub)
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"自动备份失败：{ex.Message}", False))
            Me.Invoke(Sub() lblStatus.Text = $"自动备份失败：{ex.Message}")
        End Try
    End Sub

    ' 统一的错误提示方法
    Public Sub ShowError(message As String, ex As Exception)
        ' Includes the stack trace in the box the user sees, after the caller's message and the
        ' exception message.
        MessageBox.Show($"{message}：{ex.Message}{Environment.NewLine}详细信息：{ex.StackTrace}",
                    "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub UserManualAndEULAbtn_Click(sender As Object, e As EventArgs) Handles UserManualAndEULAbtn.Click
        Using notificationDlg As New NotificationForm("NotificationForm", "NotificationForm", Misc.UserManualAndEulaRtf, True)
            ' ShowDialog throws for a form that is already visible, so Visible is cleared first.
            notificationDlg.Visible = False
            notificationDlg.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Only an existing selected file can be edited. The dialog result decides what is reloaded: OK
    ''' for an edit in place, Yes for a save-as whose new path the dialog leaves in Tag; any other
    ''' result changes nothing.
    ''' </summary>
    Private Sub btnConfigNameEdit_Click(sender As Object, e As EventArgs) Handles btnConfigNameEdit.Click
        If cmbConfigFile.SelectedItem Is Nothing Then
            MessageBox.Show("请先选择一个配置文件！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim selectedItem = DirectCast(cmbConfigFile.SelectedItem, ConfigItem)

        ' 直接获取选中配置的文件路径
        Dim targetConfigPath As String = selectedItem.FilePath
        If String.IsNullOrEmpty(targetConfigPath) OrElse Not File.Exists(targetConfigPath) Then
            MessageBox.Show("选中的配置文件不存在或路径无效！", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' 打开配置编辑对话框
        Using editDlg As New ConfigEditDialog(targetConfigPath)
            Dim editResult = editDlg.ShowDialog(Me)
            Select Case editResult
                Case DialogResult.OK ' 确认更新：重新加载修改后的配置
                    ' LoadConfigFiles selects the default entry again, so the edited file is found
                    ' by path and reselected; if it is the default itself the index does not
                    ' change and no event fires, which the explicit LoadBackupConfig below covers.
                    LoadConfigFiles() ' 刷新下拉框数据（因为配置名/计算机名可能变了）
                    ' 重新选中修改后的配置项
                    For i As Integer = 0 To cmbConfigFile.Items.Count - 1
                        Dim item = DirectCast(cmbConfigFile.Items(i), ConfigItem)
                        If item.FilePath.Equals(targetConfigPath, StringComparison.OrdinalIgnoreCase) Then
                            cmbConfigFile.SelectedIndex = i
                            Exit For
                        End If
                    Next
                    LoadBackupConfig() ' 加载修改后的配置内容
                    lblStatus.Text = "配置修改完成"
                    Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"当前配置已修改", False))
                Case DialogResult.Yes ' 另存为：选中新创建的配置并加载
                    ' 从编辑对话框的Tag中获取新配置路径
                    Dim newConfigPath As String = ""
                    If editDlg.Tag IsNot Nothing Then
                        newConfigPath = editDlg.Tag.ToString()
                    End If

                    ' A missing Tag, or a path that does not exist, turns the save-as result into
                    ' a no-op.
                    If Not String.IsNullOrEmpty(newConfigPath) AndAlso File.Exists(newConfigPath) Then
                        LoadConfigFiles()
                        Dim newConfigName = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(newConfigPath))
                        For i As Integer = 0 To cmbConfigFile.Items.Count - 1
                            Dim item = DirectCast(cmbConfigFile.Items(i), ConfigItem)
                            ' The new file is found by its full path, as in the OK branch above.
                            If item.FilePath.Equals(newConfigPath, StringComparison.OrdinalIgnoreCase) Then
                                cmbConfigFile.SelectedIndex = i
                                currentConfigPath = newConfigName ' 标记当前使用新配置
                                Exit For
                            End If
                        Next
                        LoadBackupConfig() ' 加载新创建的配置内容
                        lblStatus.Text = $"已创建并选中新配置：{newConfigName}"
                        Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"配置已创建: {newConfigName}", False))
                    End If
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' ApplicationClosing is set before the console is closed, so anything reading it during that
    ''' close already sees True.
    ''' </summary>
    Private Sub FolderBackupManagement_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ApplicationClosing = True
        Me.ReadonlyConsole.Close()
    End Sub

    Private Sub btnOpenReadonlyConsole_Click(sender As Object, e As EventArgs) Handles btnOpenReadonlyConsole.Click
        ' Shows the same console instance created in the constructor; only the Closing handler
        ' closes it.
        Me.ReadonlyConsole.Show()
    End Sub

    ' 备份配置模型
    Public Class BackupConfig
        ''' <summary>
        ''' Property names are the JSON keys: deserialization matches them case-sensitively and
        ''' ignores unknown keys, so renaming one makes existing files load without that value.
        ''' </summary>
        Public Property ConfigName As String             ' 配置名称
        Public Property AssociatedComputer As String     ' 关联的计算机名称
        ''' <summary>
        ''' The initializer supplies a list when the key is absent, but an explicit null in the file
        ''' overrides it, which is why the loaders check for Nothing.
        ''' </summary>
        Public Property BackupItems As List(Of BackupItem) = New List(Of BackupItem)
    End Class

    ' 备份项模型（标准3列）
    Public Class BackupItem
        Public Property SourcePath As String
        Public Property TargetPath As String
        ''' <summary>
        ''' MinValue means never copied; it is left out of the file and shown as never backed up.
        ''' </summary>
        Public Property LastBackupTime As DateTime
        ''' <summary>
        ''' Mirrors the list view check box; set only by SaveBackupConfig's copy and as False by
        ''' btnAdd_Click.
        ''' </summary>
        Public Property IsSelected As Boolean
    End Class

    ''' <summary>
    ''' One combo box entry per readable file; lookups go by FilePath, and AssociatedComputer drives
    ''' the machine match.
    ''' </summary>
    Private Class ConfigItem
        Public Property DisplayName As String                ' 下拉框显示的名称
        Public Property FilePath As String                   ' 配置文件完整路径
        Public Property AssociatedComputer As String         ' 关联的计算机名称
    End Class


    ' 开始备份按钮点击事件（使用Async/Await避免UI冻结）
    Private Async Sub btnBackup_Click(sender As Object, e As EventArgs) Handles btnBackup.Click
        ' Copies each checked pair in list order, one at a time; each Await keeps the UI
        ' responsive and resumes on the UI thread, so the code after it touches controls directly.
        Dim selectedItems As ListView.CheckedListViewItemCollection = lvFolders.CheckedItems

        If selectedItems.Count = 0 Then
            MessageBox.Show("请勾选要备份的项目", "操作提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' 在主线程更新UI
        progressBar.Visible = True
        lblStatus.Text = "开始备份..."
        Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"启动总的备份操作", False))
        Dim completeditemcount As Integer = 0
        ' 顺序处理所选项目
        For Each item As ListViewItem In selectedItems
            Dim index As Integer = item.Index
            Me.ReadonlyConsole.Invoke(Sub()
                                          Me.ReadonlyConsole.WriteLine("=" & New String("="c, 50), False)
                                          Me.ReadonlyConsole.WriteLine($"【备份任务开始】源路径：{currentConfig.BackupItems(index).SourcePath} → 目标路径：{currentConfig.BackupItems(index).TargetPath}", False)
                                          Me.ReadonlyConsole.WriteLine($"开始时间：{DateTime.Now:yyyy-MM-dd HH:mm:ss}", False)
                                          Me.ReadonlyConsole.WriteLine("=" & New String("="c, 50), False)
                                      End Sub)

            ' A row beyond BackupItems is skipped but still counted as completed below.
            If index < currentConfig.BackupItems.Count Then
                Dim source = currentConfig.BackupItems(index).SourcePath
                Dim target = currentConfig.BackupItems(index).TargetPath
                Try
                    ' completeditemcount goes in by value, so it advances only at the bottom of
                    ' this loop.
                    Await BackupFolderAsync(source, target, selectedItems.Count, completeditemcount)
                    ' Set whenever BackupFolderAsync returns normally; copy errors for single
                    ' files are caught inside it, so a pair with some failed files still gets a
                    ' new time.
                    currentConfig.BackupItems(index).LastBackupTime = DateTime.Now
                Catch ex As Exception
                    ' A missing source fails only this item, which keeps its old time.
                    ShowError($"项目{source}备份失败", ex)
                End Try
            End If
            ' The globals hold the latest pair's numbers: for 40 files with one failed copy this
            ' shows 39/40, and completeditemcount_global is this loop's count plus one.
            Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"{currentFileCount_global}/{totalFiles_global}个文件已完成, {completeditemcount_global}/{itemcount_global}个项目已完成", False))
            Me.ReadonlyConsole.Invoke(Sub()
                                          Me.ReadonlyConsole.WriteLine("=" & New String("="c, 50), False)
                                          Me.ReadonlyConsole.WriteLine($"【备份任务完成】", False)
                                          Me.ReadonlyConsole.WriteLine($"结束时间：{DateTime.Now:yyyy-MM-dd HH:mm:ss}", False)
                                          Me.ReadonlyConsole.WriteLine("=" & New String("="c, 50), False)
                                      End Sub)
            completeditemcount += 1
        Next

        ' The no-argument save copies the check boxes into the model and writes the new
        ' LastBackupTime values; the rebuild then shows them.
        SaveBackupConfig()
        UpdateFolderList()
        lblStatus.Text = "备份完成"
        Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"备份操作成功的完成", False))
        progressBar.Visible = False
    End Sub

    ' 开始备份
    Private totalFiles_global As Integer = 0
    ''' <summary>
    ''' Written on the worker thread by BackupFolderAsync and read by the handlers after each Await
    ''' for their console summary lines.
    ''' </summary>
    Private currentFileCount_global As Integer = 0
    Private itemcount_global As Integer = 0
    Private completeditemcount_global As Integer = 0
    ''' <summary>
    ''' The whole copy runs on a thread-pool thread, so every control access goes through Me.Invoke.
    ''' completeditemcount is passed by value: increasing it inside changes only the local copy and
    ''' completeditemcount_global, never the caller's counter.
    ''' </summary>
    Private Async Function BackupFolderAsync(source As String, target As String, itemcount As Integer, completeditemcount As Integer) As Task
        ' Exceptions thrown inside, such as DirectoryNotFoundException for a missing source, end
        ' the task and are rethrown at the caller's Await.
        Await Task.Run(Sub()
                           itemcount_global = itemcount
                           ' Reset for each call, so a YesToAll or NoToAll given during one pair
                           ' does not carry into the next.
                           batchConflictChoice = ConflictDialog.ConflictResult.No
                           Dim conflictMode As Integer = 0

                           Me.Invoke(Sub()
                                         If cmbConflictAction IsNot Nothing AndAlso
                                   cmbConflictAction.SelectedIndex >= 0 Then
                                             ' 0 overwrite, 1 skip, 2 prompt.
                                             ' The combo box belongs to the UI thread, so it is
                                             ' read through Invoke. With no selection it stays 0
                                             ' and acts as overwrite.
                                             conflictMode = cmbConflictAction.SelectedIndex
                                         End If
                                     End Sub)

                           ' Every file below source is listed before copying, so totalFiles is
                           ' known up front; empty subfolders contain no files and are not
                           ' recreated in the target.
                           Dim allFiles = Directory.EnumerateFiles(source, "*", SearchOption.AllDirectories).ToList()
                           Dim processedFiles = 0

                           Dim totalFiles As Integer = allFiles.Count
                           totalFiles_global = totalFiles

                           For Each filePath In allFiles
                               Dim relativePath = GetRelativePath(source, filePath)
                               ' For source C:\Src and file C:\Src\a b\x.txt, the relative part a
                               ' b\x.txt is joined under target.
                               Dim targetPath = Path.Combine(target, relativePath)
                               Dim targetDir = Path.GetDirectoryName(targetPath)

                               ' Parent folders are created file by file, which also creates the
                               ' target root with the first file.
                               If Not Directory.Exists(targetDir) Then
                                   Directory.CreateDirectory(targetDir)
                               End If

                               Dim needCopy As Boolean = False
                               If Not File.Exists(targetPath) Then
                                   needCopy = True
                               Else
                                   ' Mode 0 still goes through NeedOverwrite, which reads the
                                   ' combo box again and returns True; mode 1 skips without
                                   ' asking; 2 and anything else prompt.
                                   Select Case conflictMode
                                       Case 0 ' 覆盖所有
                                           needCopy = NeedOverwrite(filePath, targetPath)
                                       Case 1 ' 跳过所有
                                           needCopy = False
                                       Case Else
                                           needCopy = NeedOverwrite(filePath, targetPath) ' 提示选择
                                   End Select
                               End If

                               If needCopy Then
                                   Try
                                       CopyFileWithResume(filePath, targetPath)
                                       Me.Invoke(Sub() lblStatus.Text = $"已处理  ({completeditemcount}/{itemcount}个项目已完成): {filePath}")
                                       Me.ReadonlyConsole.Invoke(Sub()
                                                                     Me.ReadonlyConsole.WriteLine($"已处理 {filePath}", False)
                                                                     ' processedFiles is increased only after this, so
                                                                     ' the file just copied is added here.
                                                                     Me.ReadonlyConsole.WriteLine($"{processedFiles + 1}/{totalFiles}个文件已完成, {completeditemcount}/{itemcount}个项目已完成", False)
                                                                 End Sub)
                                   Catch ex As Exception
                                       Me.ReadonlyConsole.Invoke(
                                           Sub()
                                               Me.ReadonlyConsole.WriteLine($"---异常信息---", False)
                                               Me.ReadonlyConsole.WriteLine(ex.Message, False)
                                               Me.ReadonlyConsole.WriteLine(ex.StackTrace, False)
                                               Me.ReadonlyConsole.WriteLine(ex.Data.ToString, False)
                                               Me.ReadonlyConsole.WriteLine(If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), False)
                                               Me.ReadonlyConsole.WriteLine(ex.Source, False)
                                               Me.ReadonlyConsole.WriteLine(ex.TargetSite.ToString, False)
                                               Me.ReadonlyConsole.WriteLine($"--------------", False)
                                           End Sub)
                                       Me.Invoke(Sub() lblStatus.Text = $"错误: 无法复制 {filePath} - {ex.Message}")
                                       Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"错误: 无法复制 {filePath} - {ex.Message}", False))
                                       ' Cancels the increment below, so a failed copy does not
                                       ' advance progress: with 10 files and one failure,
                                       ' processedFiles ends at 9 and the bar at 90.
                                       processedFiles -= 1
                                   End Try
                               Else
                                   Me.ReadonlyConsole.Invoke(Sub() Me.ReadonlyConsole.WriteLine($"[跳过] 目标文件已存在：{targetPath}（冲突模式：{If(conflictMode = 0, "覆盖", "跳过")}）", False))
                               End If

                               processedFiles += 1
                               ' VB's / divides in floating point, so 3 of 7 gives 42.857, which
                               ' CInt rounds to 43; totalFiles cannot be zero inside the loop,
                               ' since an empty list never enters it.
                               Me.Invoke(Sub() progressBar.Value = CInt(processedFiles / totalFiles * 100))
                               currentFileCount_global = processedFiles
                           Next

                           ' Only this call's copy grows, so the status text and
                           ' completeditemcount_global show the caller's value plus one.
                           completeditemcount += 1
                           processedFiles += 1
                           completeditemcount_global = completeditemcount
                           Me.Invoke(Sub()
                                         progressBar.Value = 0
                                         lblStatus.Text = $"备份完成：共处理 {totalFiles} 个文件（{completeditemcount}/{itemcount} 项目）"
                                     End Sub)
                       End Sub)
    End Function

    ''' <summary>
    ''' The log window used by every method, created before InitializeComponent in the constructor
    ''' and closed with the form.
    ''' </summary>
    Private ReadonlyConsole As ReadonlyConsole

    ' 开始还原（倒置源/目标路径，实现目标→源还原）
    Private Async Sub btnRestore_Click(sender As Object, e As EventArgs) Handles btnRestore.Click
        ' Restores by calling BackupFolderAsync with the pair reversed, so files flow from the
        ' backup target back into the source under the same conflict rules as a backup.
        Dim selectedItems As ListView.CheckedListViewItemCollection = lvFolders.CheckedItems
        If selectedItems.Count = 0 Then
            MessageBox.Show("请勾选要还原的项目", "操作提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If MessageBox.Show("确定要还原吗？这可能会覆盖现有文件！" & vbCrLf & "还原路径：目标 → 源",
                           "还原警告", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
            Return
        End If

        UpdateUI(Sub()
                     progressBar.Visible = True
                     lblStatus.Text = "开始还原..."
                 End Sub)
        Try
            ' This handler runs on the UI thread, so the console is written directly here instead
            ' of through Invoke.
            Me.ReadonlyConsole.WriteLine("启动总的还原操作", False)
            Dim restoredItemCount As Integer = 0

            For Each item As ListViewItem In selectedItems
                Dim index As Integer = item.Index
                ' These checks throw outside the per-item Try, so any of them aborts the whole
                ' restore in the outer Catch: later items are not processed and the configuration
                ' is not saved.
                If currentConfig Is Nothing Then
                    Throw New NullReferenceException("当前备份配置未初始化（currentConfig = Nothing）")
                End If

                If index < 0 OrElse index >= currentConfig.BackupItems.Count Then
                    Throw New IndexOutOfRangeException($"还原项目索引越界：index={index}，配置项总数={currentConfig.BackupItems.Count}")
                End If

                Dim restoreItem = currentConfig.BackupItems(index)
                If restoreItem Is Nothing Then
                    Throw New NullReferenceException($"索引{index}对应的还原项为空")
                End If

                ' The backup folder must exist, since it is the copy's source; the original folder
                ' may be missing and is created below.
                If Not Directory.Exists(restoreItem.TargetPath) Then
                    Throw New DirectoryNotFoundException($"还原源路径不存在：{restoreItem.TargetPath}（还原操作是从备份目标→原始源）")
                End If

                Me.ReadonlyConsole.WriteLine("=" & New String("="c, 50), False)
                Me.ReadonlyConsole.WriteLine($"【还原任务开始】源路径（备份文件）：{restoreItem.TargetPath} → 目标路径（原始目录）：{restoreItem.SourcePath}", False)
                Me.ReadonlyConsole.WriteLine($"开始时间：{DateTime.Now:yyyy-MM-dd HH:mm:ss}", False)
                Me.ReadonlyConsole.WriteLine("=" & New String("="c, 50), False)

                Try
                    batchConflictChoice = ConflictDialog.ConflictResult.No
                    Dim restoreSourceCheck = restoreItem.SourcePath
                    Try
                        If Not Directory.Exists(restoreSourceCheck) Then
                            Directory.CreateDirectory(restoreSourceCheck)
                            Me.ReadonlyConsole.WriteLine($"【还原准备】目标文件夹不存在，已自动创建：{restoreSourceCheck}", False)
                        Else
                            Me.ReadonlyConsole.WriteLine($"【还原准备】目标文件夹已存在：{restoreSourceCheck}", False)
                        End If
                    Catch ex As Exception
                        Throw New Exception($"创建还原目标文件夹失败：{restoreSourceCheck} → {ex.Message}", ex)
                    End Try

                    Try
                        ' A throwaway file with a GUID name proves the folder is writable before
                        ' any copying starts, and is deleted at once.
                        Dim restorePermissionTestFile = Path.Combine(restoreSourceCheck, $"restore_test_{Guid.NewGuid()}.tmp")
                        File.WriteAllText(restorePermissionTestFile, "权限测试")
                        File.Delete(restorePermissionTestFile)
                        Me.ReadonlyConsole.WriteLine($"【还原准备】目标文件夹写入权限校验通过：{restoreSourceCheck}", False)
                    Catch ex As Exception
                        Throw New Exception($"还原目标文件夹无写入权限：{restoreSourceCheck} → {ex.Message}", ex)
                    End Try

                    ' restoredItemCount counts only successes, so the status text during the copy
                    ' shows restored items, not attempted ones.
                    Await BackupFolderAsync(restoreItem.TargetPath, restoreItem.SourcePath, selectedItems.Count, restoredItemCount)
                    ' A restore also stamps LastBackupTime, as a backup does.
                    currentConfig.BackupItems(index).LastBackupTime = DateTime.Now
                    restoredItemCount += 1

                    Me.ReadonlyConsole.WriteLine($"{currentFileCount_global}/{totalFiles_global}个文件已完成, {restoredItemCount}/{selectedItems.Count}个项目已完成", False)
                    Me.ReadonlyConsole.WriteLine("=" & New String("="c, 50), False)
                    Me.ReadonlyConsole.WriteLine("【还原任务完成】", False)
                    Me.ReadonlyConsole.WriteLine($"结束时间：{DateTime.Now:yyyy-MM-dd HH:mm:ss}", False)
                    Me.ReadonlyConsole.WriteLine("=" & New String("="c, 50), False)

                Catch ex As Exception
                    ' Failures inside the per-item Try are reported and the loop moves on to the
                    ' next item, unlike the checks above.
                    Me.ReadonlyConsole.WriteLine($"【还原任务失败】索引{index}的项目还原出错：{ex.Message}", False)
                    Me.ReadonlyConsole.WriteLine($"异常详情：{ex.StackTrace}", False)
                    MessageBox.Show($"项目{restoreItem.TargetPath}还原失败：{ex.Message}", "还原警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Continue For
                End Try
            Next

            ' 保存配置+更新UI+显示总的结果
            SaveBackupConfig()
            UpdateFolderList()
            UpdateUI(Sub() lblStatus.Text = $"还原完成（成功{restoredItemCount}/{selectedItems.Count}个项目）")

            Me.ReadonlyConsole.WriteLine($"还原操作成功完成：共处理{selectedItems.Count}个项目，成功{restoredItemCount}个", False)

        Catch ex As Exception
            UpdateUI(Sub()
                         lblStatus.Text = "还原异常终止"
                         progressBar.Visible = False
                     End Sub)
            Me.ReadonlyConsole.WriteLine($"【还原全局异常】{ex.Message}", False)
            Me.ReadonlyConsole.WriteLine($"异常堆栈：{ex.StackTrace}", False)
            ShowError("还原操作终止", ex)
        Finally
            ' Hides the progress bar whether the loop finished or aborted.
            UpdateUI(Sub() progressBar.Visible = False)
        End Try
    End Sub

    ''' <summary>
    ''' Public flag set by the Closing handler; nothing else in this class changes it.
    ''' </summary>
    Public ApplicationClosing As Boolean = False
End Class
