' Edits the display name and associated computer of one backup configuration stored as JSON, or
' creates a new configuration file when no existing file is given. The constructor stores the path
' and then loads the file into currentConfig and the text boxes. Apply rewrites that same file and
' closes with OK. New writes a fresh file under a unique name in the configuration folder, puts
' its full path in Tag and closes with Yes. Gray text in the name box marks the placeholder, and
' both save paths treat gray text as no name.
Imports System.IO
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Class ConfigEditDialog
    ' 当前配置文件路径
    Private currentConfigPath As String
    ' 当前配置数据（全局变量，用于保存修改）
    Private currentConfig As BackupConfig

    ' 构造函数（接收配置文件路径，加载可编辑元数据）
    Public Sub New(configPath As String)
        InitializeComponent()
        ' The path must be stored before LoadConfigMetadata runs, because loading reads it to
        ' choose between editing and new-config mode.
        currentConfigPath = configPath
        LoadConfigMetadata() ' 加载可编辑的元数据字段
    End Sub

    '同时加载配置名称 + 关联计算机
    Private Sub LoadConfigMetadata()
        Try
            ' 检查路径有效性
            If String.IsNullOrEmpty(currentConfigPath) OrElse Not File.Exists(currentConfigPath) Then
                '文件路径不存在，直接创建空白配置
                currentConfig = New BackupConfig() With {
                .ConfigName = "",
                .AssociatedComputer = "",
                .BackupItems = New List(Of BackupItem)()
                }
                ' 同步界面显示为空白 + 占位文本
                txtboxConfigName.Text = ""
                ' The gray color is what marks the placeholder. Apply and New check ForeColor
                ' rather than comparing the text, so they reject this as a name.
                txtboxConfigName.ForeColor = System.Drawing.Color.Gray
                txtboxConfigName.Text = "请输入新配置名称（必填）"
                txtboxAutoConfigBaseOnComputer.Text = ""
            Else
                ' 读取配置文件（只读取 ConfigName 和 AssociatedComputer）
                Dim fileContent = File.ReadAllText(currentConfigPath)
                ' A file holding only the JSON literal null deserializes to Nothing and is
                ' replaced below. Malformed JSON throws and goes to the Catch, which leaves
                ' currentConfig as Nothing.
                currentConfig = JsonSerializer.Deserialize(Of BackupConfig)(fileContent)
                If currentConfig Is Nothing Then
                    ' 容错：空白配置创建逻辑
                    currentConfig = New BackupConfig() With {
                    .BackupItems = New List(Of BackupItem)()
                }
                End If
                ' 填充配置名称
                If String.IsNullOrEmpty(currentConfig.ConfigName) Then
                    ' Strips two extensions, so a file named "Home.fmbcfg.json" first becomes
                    ' "Home.fmbcfg" and then "Home".
                    currentConfig.ConfigName = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(currentConfigPath))
                End If
                txtboxConfigName.Text = currentConfig.ConfigName
                ' Black marks the text as a real name, so saving does not discard it as
                ' placeholder.
                txtboxConfigName.ForeColor = System.Drawing.Color.Black
                txtboxAutoConfigBaseOnComputer.Text = currentConfig.AssociatedComputer
            End If
            ' 同步按钮文本（使用系统计算机名称）
            btnConfigBaseOnComputer_SelectThisComputer.Text = $"自动填充当前计算机名称（{Environment.MachineName}）"
        Catch ex As Exception
            ' Any read or parse exception ends up here. If it happens before currentConfig is
            ' assigned, the field stays Nothing, and Apply checks for that.
            MessageBox.Show($"加载配置元数据失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Debug.WriteLine($"ConfigEditDialog 加载失败：{ex.StackTrace}")
            ' Cancel tells the caller that loading failed and nothing can be edited. The form has
            ' no window yet, so it closes as soon as the caller's ShowDialog loads it.
            DialogResult = DialogResult.Cancel
            AddHandler Me.Load, Sub() Me.Close()
        End Try
    End Sub

    ' 按钮点击事件：自动填充当前计算机名
    Private Sub btnConfigBaseOnComputer_SelectThisComputer_Click(sender As Object, e As EventArgs) Handles btnConfigBaseOnComputer_SelectThisComputer.Click
        txtboxAutoConfigBaseOnComputer.Text = Environment.MachineName
    End Sub

    ' 应用按钮点击事件：保存配置名称+计算机修改
    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        ' 校验当前配置数据是否初始化
        If currentConfig Is Nothing Then
            ' This is reached when loading failed before any configuration object was created.
            MessageBox.Show("配置数据未初始化！", "验证失败", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' In new-config mode there is no file to overwrite, so Apply creates one as New does.
        If String.IsNullOrEmpty(currentConfigPath) Then
            ' New does its own validation, picks a unique file name, sets Tag and returns Yes
            ' rather than OK. The caller must therefore check for both results.
            btnNewConfig_Click(sender, e)
            Return
        End If

        ' 1. 校验输入合法性
        Dim newConfigName = txtboxConfigName.Text.Trim() ' 新配置名称
        ' 占位文本不作为名称
        If txtboxConfigName.ForeColor = System.Drawing.Color.Gray Then newConfigName = ""
        ' 验证1：名称不能为空
        If String.IsNullOrEmpty(newConfigName) Then
            MessageBox.Show("配置显示名称不能为空！", "验证失败", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtboxConfigName.Focus() ' 聚焦到输入框
            Return
        End If
        ' 验证2：名称不能包含非法字符（文件名非法）
        Dim invalidChars = Path.GetInvalidFileNameChars() ' 系统非法文件字符（\ / : * ? " < > |）
        ' IndexOfAny returns -1 when no character matches. For example, "Home/PC" matches '/' and
        ' is rejected, because the name also serves as a file name in New.
        If newConfigName.IndexOfAny(invalidChars) <> -1 Then
            MessageBox.Show($"配置显示名称包含非法字符（如 \ / : * ? "" < > |），请修改！", "验证失败", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtboxConfigName.Focus()
            Return
        End If
        ' 2. 保存配置修改
        Try
            ' 更新配置数据
            currentConfig.ConfigName = newConfigName
            ' An empty computer name is written as "". WhenWritingDefault skips only null for
            ' strings, not empty strings.
            currentConfig.AssociatedComputer = txtboxAutoConfigBaseOnComputer.Text.Trim() ' 计算机可为空，仅做 trim 处理
            ' 配置序列化选项
            Dim jsonOptions As New JsonSerializerOptions With {
            .WriteIndented = True,
            .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping, ' 保留中文
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingDefault ' 默认值不序列化
        }
            ' 序列化修改后的配置
            Dim jsonContent = JsonSerializer.Serialize(currentConfig, jsonOptions)
            ' 写入硬盘（覆盖原文件）
            File.WriteAllText(currentConfigPath, jsonContent)
            ' 操作成功
            MessageBox.Show($"配置修改成功！{vbCrLf}显示名称：{newConfigName}{vbCrLf}关联计算机：{currentConfig.AssociatedComputer}", "成功", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' OK tells the caller that the existing file was rewritten in place.
            DialogResult = DialogResult.OK
            Me.Close()
        Catch ioEx As IOException
            ' 处理写入失败（如文件被占用、权限不足）
            MessageBox.Show($"保存失败：文件被占用或权限不足！{vbCrLf}{ioEx.Message}", "I/O 错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            ' 处理其他错误
            MessageBox.Show($"保存配置失败：{vbCrLf}{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Debug.WriteLine($"ConfigEditDialog 保存失败：{ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Shares Apply's validation. It never touches currentConfigPath and always builds a new file
    ''' from the two text boxes with an empty item list.
    ''' </summary>
    Private Sub btnNewConfig_Click(sender As Object, e As EventArgs) Handles btnNewConfig.Click
        Try
            ' 1. 校验输入合法性
            Dim newConfigName = txtboxConfigName.Text.Trim() ' 新配置名称
            ' 占位文本不作为名称
            If txtboxConfigName.ForeColor = System.Drawing.Color.Gray Then newConfigName = ""
            ' 验证1：名称不能为空
            If String.IsNullOrEmpty(newConfigName) Then
                MessageBox.Show("配置名称不能为空！", "验证失败", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtboxConfigName.Focus() ' 聚焦输入框，引导用户输入
                Return
            End If
            ' 验证2：名称不包含非法文件字符
            Dim invalidChars = Path.GetInvalidFileNameChars() ' 系统非法文件字符集合
            If newConfigName.IndexOfAny(invalidChars) <> -1 Then
                MessageBox.Show($"配置名称包含非法字符（\ / : * ? "" < > |）！", "验证失败", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtboxConfigName.Focus()
                Return
            End If

            ' 2. 生成唯一配置文件路径（避免覆盖现有文件）
            Dim configDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CONFIG_FOLDER) ' 配置目录
            ' 格式化文件名称（配置名称+拓展名）
            Dim fileName = $"{newConfigName}{CONFIG_FILE_EXT}"
            ' For example, the name "Home" gives "Home" followed by CONFIG_FILE_EXT inside the
            ' configuration folder under the application's base directory.
            Dim targetPath = Path.Combine(configDir, fileName)
            ' 自动追加索引（如已存在则生成"_1.fmbcfg.json"）
            Dim index = 1
            ' Tries "Home_1", then "Home_2" and so on, until no file with that name exists. The
            ' index is raised after each attempt.
            While File.Exists(targetPath)
                fileName = $"{newConfigName}_{index}{CONFIG_FILE_EXT}"
                targetPath = Path.Combine(configDir, fileName)
                index += 1
            End While

            ' 3. 创建空白配置（使用修改后的名称和计算机字段）
            Dim newConfig = New BackupConfig() With {
            .ConfigName = newConfigName, ' 使用编辑后的名称（非占位文本）
            .AssociatedComputer = txtboxAutoConfigBaseOnComputer.Text.Trim(), ' 使用编辑后的计算机
            .BackupItems = New List(Of BackupItem)()
        }

            ' 4. 序列化并保存配置文件
            Dim jsonOptions = New JsonSerializerOptions With {
            .WriteIndented = True,
            .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingDefault
        }
            Dim newConfigJson = JsonSerializer.Serialize(newConfig, jsonOptions)
            ' If the configuration folder does not exist, this throws DirectoryNotFoundException,
            ' which derives from IOException and is reported by the I/O branch below.
            File.WriteAllText(targetPath, newConfigJson)

            ' 5. 提示成功并返回路径
            MessageBox.Show($"新配置创建成功！{vbCrLf}文件名称：{Path.GetFileName(targetPath)}{vbCrLf}显示名称：{newConfigName}", "创建成功", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' 将新配置路径存入Tag，供MainForm获取
            Me.Tag = targetPath ' 新配置文件的完整路径
            ' The caller reads the new file's path from Tag only when the result is Yes.
            DialogResult = DialogResult.Yes ' 标记为创建成功
            Me.Close()

        Catch ioEx As IOException
            MessageBox.Show($"创建失败：文件被占用或权限不足！{vbCrLf}{ioEx.Message}", "I/O 错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show($"创建新配置失败：{vbCrLf}{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Debug.WriteLine($"btnNewConfig 错误：{ex.StackTrace}")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Cancel leaves every file untouched and sets nothing in Tag.
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ' 配置名称输入框获得焦点时，清空占位文本
    Private Sub txtboxConfigName_Enter(sender As Object, e As EventArgs) Handles txtboxConfigName.Enter
        ' Both the text and the gray color must match, so a user who types the placeholder wording
        ' in black keeps it.
        If txtboxConfigName.Text = "请输入新配置名称（必填）" AndAlso txtboxConfigName.ForeColor = System.Drawing.Color.Gray Then
            txtboxConfigName.Text = ""
            txtboxConfigName.ForeColor = System.Drawing.Color.Black
        End If
    End Sub

    ' 配置名称输入框失去焦点时，若为空恢复占位文本
    Private Sub txtboxConfigName_Leave(sender As Object, e As EventArgs) Handles txtboxConfigName.Leave
        ' Whitespace-only input counts as empty. It is turned back into the gray placeholder,
        ' which saving then rejects.
        If String.IsNullOrEmpty(txtboxConfigName.Text.Trim()) Then
            txtboxConfigName.ForeColor = System.Drawing.Color.Gray
            txtboxConfigName.Text = "请输入新配置名称（必填）"
        End If
    End Sub
End Class
