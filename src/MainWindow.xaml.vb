' Main window of a tool that cuts quiet stretches out of an audio or video file, relying on
' ffmpeg.exe in the program folder. A file picked by dialog or dropped on the window goes through
' LoadMediaFileAsync, which reads waveform samples on a background task. RunClipAnalysisAsync then
' fills clipList, estimates the new length and size, and draws the waveform. StartOutput names the
' output file and calls common.OutputFile. common.WorkStep records progress (0 nothing loaded, 1
' loaded, 2 analysed) and gates export. Batch mode runs the same steps for each listed file, and
' command mode hides the window and exits with a status code.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Wpf.Ui.Appearance
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports Line = System.Windows.Shapes.Line


Partial Public Class MainWindow
    ''' <summary>
    ''' Counts the pvSelect changes seen so far. CB_pvSelectionChanged ignores the first one, so the
    ''' preset restored at load does not overwrite the saved interval.
    ''' </summary>
    Private CB_pvSelection_used As Integer = 0
    ''' <summary>
    ''' Length in seconds of the loaded source: the sample count divided by Samp_Rate.
    ''' </summary>
    Private timeLength1 As Single
    ''' <summary>
    ''' Length in seconds after the cuts. RunClipAnalysisAsync sets it and GetNewFileSize bases its
    ''' estimate on it.
    ''' </summary>
    Private timeLength2 As Single
    Private filesize1 As Byte
    Private filesize2 As Byte

    Public GalsarenAPP As New GalsarenAPP
    Friend NewConfig As New common.Config()

    Private _dispatcherFrame As DispatcherFrame

    ''' <summary>
    ''' Set on every resize. The waveform is redrawn on the next mouse move over the window rather
    ''' than once per SizeChanged event.
    ''' </summary>
    Private MW_SizeChange As Boolean = False
    Private modesw As Boolean = False


    ''' <summary>
    ''' Holds the input path, minimum gap in seconds, volume threshold in dB, output format index
    ''' and output path, each with a default.
    ''' </summary>
    Public Class Config
        Public Property InputFilePath As String = "" ' 播客PV文件 - 文件路径（带文件名）
        Public Property SepTime As Double = 0.3 ' 设定分离最小间隔
        Public Property CheckMinVol As Double = -32 ' 设定音量阈值
        Public Property Format As Integer = 0 '输出格式
        Public Property OutfilePath As String = ""  '输出文件路径（带文件名）
    End Class


    ' 无UI冻结刷新
    Private Sub SuspendUI()
        ' A new frame for each call. The nested loop keeps processing messages until this frame's
        ' Continue is set to False.
        _dispatcherFrame = New DispatcherFrame()
        System.Windows.Threading.Dispatcher.CurrentDispatcher.InvokeAsync(Sub()
                                                                              ' PushFrame blocks inside the queued callback and
                                                                              ' runs a nested message loop, so the UI keeps
                                                                              ' repainting while the frame is active.
                                                                              System.Windows.Threading.Dispatcher.PushFrame(_dispatcherFrame)
                                                                          End Sub, DispatcherPriority.Background)
    End Sub


    ''' <summary>
    ''' modesw turns on two seconds after a UI-mode load. Until then CB_WorkMode_SelectionChanged
    ''' sends no report, so selection changes during startup are not counted. Command mode never
    ''' calls this, so modesw stays False there.
    ''' </summary>
    Private Async Sub await_2s()
        Await System.Threading.Tasks.Task.Delay(2000)
        modesw = True
    End Sub

    Public Sub New()

        InitializeComponent()

        ' A GUID setting of "0", which is also the default when none is stored, marks a first run.
        ' That run gets a fresh setup and a centred window; later runs restore the saved position
        ' and count the run.
        If GalsarenSetting.GetSetting("GUID", "0") = "0" Then
            '重新生成一个GUID
            GalsarenSetting.SETUP()
            Me.WindowStartupLocation = WindowStartupLocation.CenterScreen
        Else
            ' Position is parsed with the current culture, the same culture Closing used to write
            ' it.
            Me.Left = Double.Parse(GalsarenSetting.GetSetting("WPX", "0"))
            Me.Top = Double.Parse(GalsarenSetting.GetSetting("WPY", "0"))
            Dim runCount As Integer = Integer.Parse(GalsarenSetting.GetSetting("Run", "0"))
            GalsarenSetting.SaveSetting("Run", (runCount + 1))
        End If

        ' All title and progress-box bindings go through the shared common.ThisViewModel, so the
        ' background steps below can update the window without holding a reference to it.
        Me.DataContext = common.ThisViewModel
        common.ThisViewModel.ProcessBox_Visibility = Visibility.Hidden


    End Sub


    ' 事件 - CB_PV_SelectionChanged
    Private Sub CB_pvSelectionChanged()
        ' The first selection change is swallowed. At load, restoring pvSelect raises this event
        ' before intTime is restored, and applying the preset then would overwrite the saved
        ' interval. Later changes map index 0..4 to 0.5..0.1 seconds, written in the machine's
        ' locale as DataParse reads them; any other index leaves the text as is.
        If CB_pvSelection_used < 1 Then
            ' Only the first call is skipped; every later change applies a preset.
            CB_pvSelection_used += 1
            Return
        End If


        Select Case CB_pvSelect.SelectedIndex
            Case 0
                ' Assigning a Double to Text converts it with the current culture, so DataParse's
                ' Single.Parse reads the value back the same way.
                inputBox_intTime.Text = 0.5
            Case 1
                inputBox_intTime.Text = 0.4
            Case 2
                inputBox_intTime.Text = 0.3
            Case 3
                inputBox_intTime.Text = 0.2
            Case 4
                inputBox_intTime.Text = 0.1
        End Select

    End Sub


    ' 事件 - 主窗口 - 拖拽选择文件
    ' 拖放事件处理函数
    Private Sub Window_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)

        ' Only file drops are considered. The first path alone decides whether the drop is allowed
        ' and which hint icon is shown.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim filePaths As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            If filePaths IsNot Nothing AndAlso filePaths.Length > 0 Then
                Dim file As String = filePaths(0)
                If IsValidMediaFile(file) Then
                    '只能从第一项
                    If CB_WorkMode.SelectedIndex < 2 Then
                        ' 选择的文件合法，允许拖放
                        e.Effects = DragDropEffects.Copy
                        ' Mode indexes 0 and 1 (single file and batch) accept a drop. Other modes
                        ' show the box with the second icon and leave Effects unchanged.
                        common.ThisViewModel.MeTitle = "拖放文件"
                        AddFileBox.Visibility = Visibility.Visible
                        AddfileBoxIcon1.Visibility = Visibility.Visible
                        AddfileBoxIcon2.Visibility = Visibility.Collapsed
                    Else
                        ' 实时监视模式下，不接受拖入文件开始剪辑
                        common.ThisViewModel.MeTitle = "当前是实时监视模式"
                        AddFileBox.Visibility = Visibility.Visible
                        AddfileBoxIcon1.Visibility = Visibility.Collapsed
                        AddfileBoxIcon2.Visibility = Visibility.Visible
                    End If
                Else

                    ' 选择的文件不合法，禁止拖放
                    e.Effects = DragDropEffects.None
                End If
            End If
        Else
            ' 拖入的对象不是文件，禁止拖放
            e.Effects = DragDropEffects.None
        End If

    End Sub

    ''' <summary>
    ''' Restores the normal title and hides the drop hint that DragEnter showed.
    ''' </summary>
    Private Sub Window_DragLeave(ByVal sender As Object, ByVal e As DragEventArgs)
        common.ThisViewModel.MeTitle = common.MeTitle
        AddFileBox.Visibility = Visibility.Hidden
    End Sub


    Private Sub Window_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        common.ThisViewModel.MeTitle = common.MeTitle
        AddFileBox.Visibility = Visibility.Hidden
        ' 处理放置事件，获取文件路径
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim filePaths As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            If filePaths IsNot Nothing AndAlso filePaths.Length > 0 Then

                ' In single-file mode only the first dropped path is used, and loading starts
                ' right away.
                If CB_WorkMode.SelectedIndex = 0 Then
                    '只能从第一项
                    Dim file As String = filePaths(0)
                    TBfilePath.Text = file
                    common.FILEPATH = file
                    LoadMediaFile()
                End If

                ' In batch mode every dropped path is appended as its own line.
                If CB_WorkMode.SelectedIndex = 1 Then
                    '加入批处理列表
                    Dim newString As String = ""
                    For Each file As String In filePaths
                        newString = newString & file & vbCrLf
                    Next
                    '追加到列表后
                    WorkMode2_BatchFilesPath.Text = WorkMode2_BatchFilesPath.Text.Trim & vbCrLf & newString
                    ' The second Trim drops the leading line break left when the list was empty.
                    ' Example: "" & CrLf & "a.mp4" & CrLf trims to "a.mp4".
                    WorkMode2_BatchFilesPath.Text = WorkMode2_BatchFilesPath.Text.Trim
                End If

            End If
        End If
    End Sub


    Private Function IsValidMediaFile(ByVal filePath As String) As Boolean
        ' The extension is lowercased before the lookup, so ".MP4" matches. A path with no
        ' extension yields "" and returns False.
        Dim extension As String = System.IO.Path.GetExtension(filePath).ToLower()
        ' 判断文件扩展名是否为视频格式
        Dim videoExtensions As List(Of String) = New List(Of String) From {".mp4", ".avi", ".mov", ".mkv", ".wmv", ".flv"}
        ' 判断文件扩展名是否为音频格式
        Dim audioExtensions As List(Of String) = New List(Of String) From {".mp3", ".wav", ".aac", ".flac", ".ogg", ".wma"}
        Return videoExtensions.Contains(extension) OrElse audioExtensions.Contains(extension)
    End Function


    ' 选择播客PV文件（单一文件）
    Private Sub BtnOpenFile()
        Dim dialog As New OpenFileDialog()
        dialog.Title = "选择文件"
        dialog.Filter = "所有文件 (*.*)|*.*|视频文件 (*.mp4;*.mov;*.avi;*.mpeg;*.wmv)|*.mp4;*.mov;*.avi;*.mpeg;*.wmv|音频文件 (*.wav;*.mp3;*.ogg;*.m4s)|*.wav;*.mp3;*.ogg;*.m4s"
        dialog.Multiselect = False ' 是否允许选择多个文件

        ' If the dialog is cancelled, the previous path is kept. A TextBox whose text is empty
        ' compares equal to Nothing in VB, so an empty box gets the placeholder.
        If dialog.ShowDialog() = True Then
            ' 处理用户选择的文件路径
            TBfilePath.Text = dialog.FileName
            common.FILEPATH = dialog.FileName
            NewConfig.InputFilePath = dialog.FileName
        Else
            If TBfilePath.Text = Nothing Then
                TBfilePath.Text = "未选择文件"
            End If
        End If

        ' Called whether or not a file was chosen. LoadMediaFileAsync returns at once when
        ' common.FILEPATH is not an existing file.
        LoadMediaFile()

    End Sub


    ' 数据处理
    Public Sub DataParse()
        ' 输入时长
        Try
            ' 使用Single.Parse方法将字符串转换为Single类型
            common.int_time = Single.Parse(inputBox_intTime.Text)
        Catch ex As Exception
            ' 解析失败，处理异常情况
            common.int_time = 0.3
            inputBox_intTime.Text = 0.3
        End Try

        ' 输入阈值
        Try
            ' 使用Single.Parse方法将字符串转换为Single类型
            common.min_volume = Single.Parse(inputBox_Vol.Text)
        Catch ex As Exception
            ' 解析失败，处理异常情况
            common.min_volume = -30
            inputBox_Vol.Text = -30
        End Try

    End Sub

    '生成XML
    Private Sub BtnOutputMore_Click()
        ' WorkStep reaches 2 only after an analysis completes, so XML output needs a clip list.
        If WorkStep > 1 Then
            Fcpx_XML.OutputXML()

            GalsarenAPP.GalsarenToServer(6)
        End If

    End Sub


    ' 绘制波形
    Private Sub DrawWave()

        ' Drawing is skipped unless the waveform panel is visible; CB_WorkModeChanged shows it
        ' only in mode 0.
        If UiGrapWave.Visibility = Visibility.Visible Then
            CanvasWave.Children.Clear()

            Dim lineX As Double = 0
            Dim canvasWidth = CanvasWave.ActualWidth
            ' 控制幅度的系数
            Dim samplesPerPixel As Integer = waveDataSingle.Count / canvasWidth '采样点
            Dim Waveheight As Double = 90
            ' Every step advances x by 0.5 px, so taking every (samplesPerPixel / 2)th sample
            ' gives about two lines per pixel. With the 500 above the step is 250: 1,764 lines
            ' reaching x = 882. The step is at least 1.
            For i2 As Integer = 0 To waveDataSingle.Count - 1 Step Math.Max(1, samplesPerPixel / 2)

                lineX = lineX + 0.5

                Dim level = Math.Abs(SampleToDecibel(waveDataSingle(i2)))

                ' Level is the absolute dB value, compressed by a 0.6 power and clamped to 0..90.
                ' Each line runs from the bottom (y 90) up to y = lineTop, so louder samples
                ' (smaller level) draw longer lines. Example: level 30 gives 90 × (1/3)^0.6 ≈ 46.5.
                Dim lineTop As Single = Math.Max(0, Waveheight * Math.Pow(level / Waveheight, 0.6F))
                lineTop = Math.Min(Waveheight, lineTop)
                ' The sample index goes along so the line can show its time on hover, and
                ' CheckClipListState colours lines that fall inside a cut.
                DrawVerticalLine(i2, lineX, Waveheight, lineX, lineTop, CheckClipListState(i2))
            Next

        End If

    End Sub

    ''' <summary>
    ''' Each line keeps its sample index in ToolTip, which Line_MouseMove reads back, and starts
    ''' with no Tag. Type 1 marks a sample inside a cut and gets the red stroke.
    ''' </summary>
    Private Sub DrawVerticalLine(i As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double, Optional type As Integer = 0)
        Dim line As New Line()
        line.X1 = x1
        line.Y1 = y1
        line.X2 = x2
        line.Y2 = y2
        ' 添加事件处理程序
        AddHandler line.MouseMove, AddressOf Line_MouseMove
        AddHandler line.MouseLeave, AddressOf Line_MouseLeave

        Dim baseColor As Color = CType(ColorConverter.ConvertFromString("#908da6"), Color)

        If type = 1 Then
            baseColor = CType(ColorConverter.ConvertFromString("#DC3545"), Color)
        End If

        line.Stroke = New SolidColorBrush(baseColor)
        line.StrokeThickness = 0.65
        line.ToolTip = i

        CanvasWave.Children.Add(line)
    End Sub

    ''' <summary>
    ''' Highlights the hovered line and shows its time. Before changing anything, the line's
    ''' original Y1, Y2 and stroke colour are saved as JSON in Tag, so Line_MouseLeave can restore
    ''' them.
    ''' </summary>
    Private Sub Line_MouseMove(sender As Object, e As MouseEventArgs)
        ' 在这里处理事件
        Dim SL As Line = CType(sender, Line)
        ' A Tag of Nothing compares equal to "" in VB, so a fresh line goes straight to saving its
        ' state.
        If Not SL.Tag = "" Then
            Dim propertiesList As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(SL.Tag)
            Dim RKey As String = "MM"
            Dim Rval As String = "1"
            ' MouseMove fires repeatedly while the pointer rests on a line. The "MM" marker stops
            ' later events from overwriting the saved originals with the highlighted values.
            If propertiesList.TryGetValue(RKey, Rval) Then
                ' 已记录对象属性
                Return
            End If
        End If

        Dim propertiesList2 As New Dictionary(Of String, String)
        ' 添加对象属性到列表
        propertiesList2.Add("Y1", SL.Y1)
        propertiesList2.Add("Y2", SL.Y2)
        propertiesList2.Add("MM", 1)
        ' 获取线条的画刷中的颜色值
        Dim brushColor As String = TryCast(SL.Stroke, SolidColorBrush).Color.ToString()
        propertiesList2.Add("Stroke", brushColor)

        ' 序列化对象属性列表为 JSON 格式
        SL.Tag = JsonConvert.SerializeObject(propertiesList2, Formatting.Indented)

        SL.Stroke = New SolidColorBrush(Colors.DarkRed)

        ' The highlighted line spans the full 0 to 90 height of the waveform area.
        SL.Y1 = 90
        SL.Y2 = 0

        Dim i As Integer = SL.ToolTip
        ' The sample index is divided by Samp_Rate to give seconds. Example: at a rate of 44100,
        ' sample 88200 shows 2 seconds.
        CanvasTimeCode.Text = String.Format("时间 {0} 秒（{1}）  |  第 {2:N0} 采样",
                                     (i / Samp_Rate).ToString("#.##"),
                                     FormatDuration(i / Samp_Rate),
                                     i)

        CanvasTimeCode.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Restores the geometry and colour saved by Line_MouseMove. Clearing Tag lets the next hover
    ''' save state again.
    ''' </summary>
    Private Sub Line_MouseLeave(sender As Object, e As MouseEventArgs)
        ' 在这里处理事件
        Dim SL As Line = CType(sender, Line)
        Dim propertiesList As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(SL.Tag)

        SL.Y1 = Double.Parse(propertiesList("Y1"))
        SL.Y2 = Double.Parse(propertiesList("Y2"))
        propertiesList("MM") = 0
        SL.Stroke = New SolidColorBrush(CType(ColorConverter.ConvertFromString(propertiesList("Stroke")), Color))

        CanvasTimeCode.Text = ""
        CanvasTimeCode.Visibility = Visibility.Hidden
        SL.Tag = ""
    End Sub

    ' 辅助函数 - 判断指定采样点是否处于"剪辑"列表内, 并返回状态编号（1:在列表内，0:不在）
    Private Function CheckClipListState(ByVal index As Integer) As Integer
        ' The binary search needs clipList sorted by start value with no overlapping entries. Both
        ' bounds are inclusive and are compared to the value from SampleIndexToTime, so that
        ' value must use the same unit as items 1 and 2. An empty list returns 0.
        Dim seconds As Single = SampleIndexToTime(index)

        ' 使用二分查找来查找范围内是否包含二级数组参数
        Dim low As Integer = 0
        ' The search range is indexes 0 to Count-1. An empty list leaves high at -1, so the loop
        ' never runs.
        Dim high As Integer = clipList.Count - 1

        While low <= high
            ' Writing the midpoint this way keeps low + high from overflowing on very large lists.
            Dim mid As Integer = low + (high - low) \ 2
            Dim thisData = clipList.Item(mid)
            ' 剪辑列表数据(开始时间 秒, 结束时间 秒, 分片文件名)
            Dim minValue As Single = Convert.ToSingle(thisData(1))
            Dim maxValue As Single = Convert.ToSingle(thisData(2))

            If seconds < minValue Then
                high = mid - 1
            ElseIf seconds > maxValue Then
                low = mid + 1
            Else
                Return 1
            End If
        End While

        Return 0

    End Function


    ' 辅助函数 - 尺寸转换器
    Private Function FormatSize(bytes As Long) As String
        ' The size is divided by 1024 until it is below 1024 or reaches GB, then shown with at
        ' most one decimal. Example: 10,584,000 bytes → 10,335.9 KB → "10.1 MB".
        Dim units As String() = {"B", "KB", "MB", "GB"}
        Dim unitIndex As Integer = 0
        Dim size As Double = bytes

        While size >= 1024 AndAlso unitIndex < units.Length - 1
            size /= 1024
            unitIndex += 1
        End While

        Return $"{size:0.#} {units(unitIndex)}"
    End Function

    ''' <summary>
    ''' Estimates the output size from timeLength2 and the selected format. Index 0 assumes
    ''' uncompressed 44.1 kHz, 16-bit stereo: 60 s × 44100 × 16 × 2 / 8 = 10,584,000 bytes, about
    ''' 10.1 MB. The other formats use kilobits per second × 1024 / 8. For example, 320 gives 40,960
    ''' bytes a second, so 60 s ≈ 2.3 MB.
    ''' </summary>
    Private Function GetNewFileSize() As String
        Dim fsize As String
        Select Case CB_OutputEx.SelectedIndex
            Case 0 ' 保留源格式
                '需要根据仅输出的二进制（纯声音）大小预测最终大小
                fsize = FormatSize(timeLength2 * 44100 * 16 * 2 / 8)
            Case 1 ' .aac (超高保真 320kbps)
                '需要根据仅输出的二进制（纯声音）大小预测最终大小
                fsize = FormatSize(timeLength2 * 1024 * 320 / 8)
            Case 2 ' .mp3 (高保真 192kbps)
                '需要根据仅输出的二进制（纯声音）大小预测最终大小
                fsize = FormatSize(timeLength2 * 1024 * 192 / 8)
            Case 3 ' .mp4 (视频，无失真）
                '需要根据仅输出的二进制（纯声音）大小预测最终大小
                fsize = FormatSize(timeLength2 * 1024 * 20000 / 8)
            Case 4 ' .mp4 (视频，质量降低）
                '需要根据仅输出的二进制（纯声音）大小预测最终大小
                fsize = "(约) " & FormatSize(timeLength2 * 1024 * 2000 / 8)
            Case Else
                ' Any unlisted index is estimated at the 192 kbps rate.
                fsize = FormatSize(timeLength2 * 1024 * 192 / 8)
        End Select

        Return fsize
    End Function

    'Ver 按钮事件
    Private Sub TextVer_Events(sender As Object, e As RoutedEventArgs)

        ' Handles hover, press and release on the version text by routed event name. Pressing also
        ' opens the project page, and a failure to start the browser is ignored.
        Select Case e.RoutedEvent.Name
            Case "MouseMove"
                TextVer.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#8899BB"), Color))
            Case "MouseLeave"
                TextVer.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#AAAAAA"), Color))
            Case "MouseDown"
                TextVer.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#777777"), Color))
                Try
                    Process.Start("https://app.example/")
                Catch ex As Exception
                    ' 异常处理
                End Try
            Case "MouseUp"
                TextVer.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#AAAAAA"), Color))
            Case Else

        End Select

    End Sub

    '触发更新按钮事件
    Private Sub TextUpdate_Events(sender As Object, e As RoutedEventArgs)

        ' Same colour handling as TextVer_Events, but for the update notice; pressing opens the
        ' download page.
        Select Case e.RoutedEvent.Name
            Case "MouseMove"
                TextUpdate.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#8899BB"), Color))
            Case "MouseLeave"
                TextUpdate.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#AAAAAA"), Color))
            Case "MouseDown"
                TextUpdate.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#777777"), Color))
                Try
                    Process.Start("https://app.example/index.php/archives/27/")
                Catch ex As Exception
                    ' 异常处理
                End Try
            Case "MouseUp"
                TextUpdate.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#AAAAAA"), Color))
            Case Else

        End Select

    End Sub


    '广告点击事件
    Private Sub AD_MouseDown()
        Try
            Process.Start("https://fanyi.example")
        Catch ex As Exception
            ' 异常处理
        End Try
    End Sub


    ' 按钮点击事件 - 检查FFMPEG
    Private Sub FFMPEG_MouseDown()
        ' Explains that ffmpeg.exe is required and offers to open the download page; only Yes
        ' opens it.
        Dim result As MsgBoxResult = MsgBox($"本软件必须依赖 FFmpeg.exe 才能使用，你不用管它什么，总之没它没法工作{vbCrLf}{vbCrLf}重新下载本工具即可解决，点击确定按钮打开下载页", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "缺少FFmpeg.exe")

        If result = MsgBoxResult.Yes Then
            Try
                Process.Start("https://app.example/index.php/archives/27/")
            Catch ex As Exception
                ' 异常处理
            End Try
        End If


    End Sub


    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The window is hidden before saving. Interval and threshold are saved as raw text and
        ' Loaded parses them, so non-numeric text there aborts its settings block. The position
        ' saved is the normal one, also when the window is minimized or maximized.
        Me.Visibility = Visibility.Hidden

        ' RestoreBounds gives the normal window position, which the constructor reads back as WPX
        ' and WPY.
        GalsarenSetting.SaveSetting("WPX", Me.RestoreBounds.Left)
        GalsarenSetting.SaveSetting("WPY", Me.RestoreBounds.Top)

        GalsarenSetting.SaveSetting("pvSelect", CB_pvSelect.SelectedIndex)
        GalsarenSetting.SaveSetting("OutputFormat", CB_OutputEx.SelectedIndex)

        GalsarenSetting.SaveSetting("intTime", inputBox_intTime.Text)
        GalsarenSetting.SaveSetting("minVol", inputBox_Vol.Text)
    End Sub


    ' 回调函数 - 接受 GalsarenAPP.GetGalsarenAPP 返回的参数
    Public Sub CallGalsarenAPP(ByVal serverData() As String)
        ' The new-version notice is shown only when the first fixed command parameter compares
        ' equal to 0. serverData(0) is the version text, and serverData(1) becomes the notice's
        ' tooltip.
        If Cmd.CmdFixedParams(0) = 0 Then
            '有新版本
            TextUpdate.Visibility = Visibility.Visible
            TextUpdate.Text = $"有新版本 (v{serverData(0)}) 可下载"
            TextUpdate.ToolTip = serverData(1)
        End If

    End Sub


    ''' <summary>
    ''' Event handler for pushed messages. All three buttons and the title are hidden first, so old
    ''' pushes never stay visible. State 1 shows each button whose text is not blank, and the title
    ''' if any is shown. Any other state shows one fallback button and points its link at the
    ''' download page.
    ''' </summary>
    Public Sub CallPushData(ByVal state As Integer)
        Try
            PushLinkBtn1.Visibility = Visibility.Collapsed
            PushLinkBtn2.Visibility = Visibility.Collapsed
            PushLinkBtn3.Visibility = Visibility.Collapsed
            TBPushTitle.Visibility = Visibility.Collapsed

            If state = 1 Then
                If GalsarenAPP.NewServerData.PushText1.Trim.Length > 0 Then
                    PushLinkBtn1.Visibility = Visibility.Visible
                    PushLinkBtn1.Content = GalsarenAPP.NewServerData.PushText1
                    TBPushTitle.Visibility = Visibility.Visible
                End If
                If GalsarenAPP.NewServerData.PushText2.Trim.Length > 0 Then
                    PushLinkBtn2.Visibility = Visibility.Visible
                    PushLinkBtn2.Content = GalsarenAPP.NewServerData.PushText2
                    TBPushTitle.Visibility = Visibility.Visible
                End If
                If GalsarenAPP.NewServerData.PushText3.Trim.Length > 0 Then
                    PushLinkBtn3.Visibility = Visibility.Visible
                    PushLinkBtn3.Content = GalsarenAPP.NewServerData.PushText3
                    TBPushTitle.Visibility = Visibility.Visible
                End If
            Else
                PushLinkBtn1.Visibility = Visibility.Visible
                PushLinkBtn1.Content = "(推送获取失败)"
                GalsarenAPP.NewServerData.PushText1_Url = "https://app.example/index.php/archives/27/"
            End If

        Catch ex As Exception
            ' 异常处理
        End Try


    End Sub


    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        MW_SizeChange = True
    End Sub

    Private Sub MainWindow_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        ' Redraws once for any number of resize events since the last mouse move, then clears the
        ' flag.
        If MW_SizeChange = True Then
            DrawWave()
            MW_SizeChange = False
        End If
    End Sub

    '模式下拉列表事件
    '发送报告阻止
    Private Sub CB_WorkMode_SelectionChanged()
        ' Sends report 4 only after await_2s has set modesw, which happens in UI mode only.
        If modesw Then
            GalsarenAPP.GalsarenToServer(4)
        End If
    End Sub


    '工作模式选择事件
    Private Sub CB_WorkModeChanged()
        ' Every panel and the waveform are collapsed first, so exactly the chosen mode's panel is
        ' visible afterwards.
        WorkMode1.Visibility = Visibility.Collapsed
        WorkMode2.Visibility = Visibility.Collapsed
        WorkMode3.Visibility = Visibility.Collapsed
        UiGrapWave.Visibility = Visibility.Collapsed
        Select Case CB_WorkMode.SelectedIndex
            Case 0 '本地文件分析
                WorkMode1.Visibility = Visibility.Visible
                UiGrapWave.Visibility = Visibility.Visible
                ' Mode 2 shows only its panel and leaves common.BatchMode unchanged.
                common.BatchMode = False
            Case 1 '批处理
                WorkMode2.Visibility = Visibility.Visible
                common.BatchMode = True
                ' The replace option is copied when batch mode is chosen; BtnBatchOutput copies it
                ' again before a run.
                common.BatchFileReplace = CB_BatchFileReplace.IsChecked
            Case 2 '不破坏视频实时监听
                WorkMode3.Visibility = Visibility.Visible
            Case Else

        End Select

    End Sub

    '批处理 - 替换存在的输出文件
    Private Sub CB_BatchFileReplace_Click()
        Try
            GalsarenSetting.SaveSetting("BatchFileReplace", CB_BatchFileReplace.IsChecked)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Addfile returns an empty array on cancel, so the list is then only re-trimmed. The double
    ''' Trim works as in Window_Drop.
    ''' </summary>
    Private Sub BtnAddFileBatch()
        Dim newString As String = ""
        For Each file As String In Addfile()
            newString = newString & file & vbCrLf
        Next
        '追加到列表后
        WorkMode2_BatchFilesPath.Text = WorkMode2_BatchFilesPath.Text.Trim & vbCrLf & newString
        WorkMode2_BatchFilesPath.Text = WorkMode2_BatchFilesPath.Text.Trim
    End Sub


    ' 按钮事件 - 批处理 - 添加文件
    Private Function Addfile() As String()
        Dim filePaths As String() = New String() {}

        Dim fileDialog As New OpenFileDialog()
        fileDialog.Title = "选择文件"
        fileDialog.Filter = "所有文件 (*.*)|*.*|视频文件 (*.mp4;*.mov;*.avi;*.mpeg;*.wmv)|*.mp4;*.mov;*.avi;*.mpeg;*.wmv|音频文件 (*.wav;*.mp3;*.ogg;*.m4s)|*.wav;*.mp3;*.ogg;*.m4s"
        fileDialog.Multiselect = True ' 允许选择多个文件

        If fileDialog.ShowDialog() = True Then
            filePaths = fileDialog.FileNames
        End If

        ' 现在，filePaths 数组包含了选择的所有文件的路径
        Return filePaths
    End Function


    ' 按钮事件 - 推送的链接（高优先级）
    Private Sub PushLinkBtn1_Click(sender As Object, e As RoutedEventArgs)
        ' A button does nothing unless both its text and its link are non-blank; errors from
        ' opening the link are swallowed.
        If GalsarenAPP.NewServerData.PushText1.Trim.Length > 0 Then
            If GalsarenAPP.NewServerData.PushText1_Url.Trim.Length > 0 Then
                Try
                    '打开超链接
                    OpenPushLink(GalsarenAPP.NewServerData.PushText1_Url)
                Catch ex As Exception
                    ' 异常处理
                End Try
            End If
        End If
    End Sub
    Private Sub PushLinkBtn2_Click(sender As Object, e As RoutedEventArgs)
        If GalsarenAPP.NewServerData.PushText2.Trim.Length > 0 Then
            If GalsarenAPP.NewServerData.PushText2_Url.Trim.Length > 0 Then
                Try
                    '打开超链接
                    OpenPushLink(GalsarenAPP.NewServerData.PushText2_Url)
                Catch ex As Exception
                    ' 异常处理
                End Try
            End If
        End If
    End Sub
    Private Sub PushLinkBtn3_Click(sender As Object, e As RoutedEventArgs)
        If GalsarenAPP.NewServerData.PushText3.Trim.Length > 0 Then
            If GalsarenAPP.NewServerData.PushText3_Url.Trim.Length > 0 Then
                Try
                    '打开超链接
                    OpenPushLink(GalsarenAPP.NewServerData.PushText3_Url)
                Catch ex As Exception
                    ' 异常处理
                End Try
            End If
        End If
    End Sub

    ' 仅以浏览器打开 http / https 链接
    Private Sub OpenPushLink(ByVal url As String)
        Dim target As Uri = Nothing
        ' Only absolute http or https addresses are opened. Anything else, including relative or
        ' malformed text, is ignored without a message.
        If Uri.TryCreate(url.Trim(), UriKind.Absolute, target) AndAlso
           (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
            Process.Start(target.AbsoluteUri)
        End If
    End Sub

    Private Sub SW_LinkSubtitle_Click(sender As Object, e As RoutedEventArgs)
        Subtitle.SW_LinkSubtitle_State = SW_LinkSubtitle.IsChecked
        GalsarenSetting.SaveSetting("Link_Subtitle", Subtitle.SW_LinkSubtitle_State)
    End Sub

    '跟随文件名自动查找文件
    Private Function AutoLinkSubtitleFile(ByVal thisFilePath As String) As Boolean
        ' Looks for a subtitle file with the media file's base name in the same folder. A .srt
        ' file is preferred over .ass, and the path is stored only when one exists.
        If File.Exists(thisFilePath) Then
            Dim directoryPath As String = Path.GetDirectoryName(thisFilePath)
            Dim fileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(thisFilePath)

            Dim srtFilePath As String = Path.Combine(directoryPath, fileNameWithoutExtension & ".srt")
            Dim assFilePath As String = Path.Combine(directoryPath, fileNameWithoutExtension & ".ass")

            If File.Exists(srtFilePath) Then
                Subtitle.SW_LinkSubtitle_Path = srtFilePath
                Return True
            ElseIf File.Exists(assFilePath) Then
                Subtitle.SW_LinkSubtitle_Path = assFilePath
                Return True
            End If

        End If
        Return False
    End Function

    ' 手动弹窗选择
    Private Sub BtnLinkSubtitleFile_Click()
        Set_LinkSubtitle_State(LinkSubtitleFile())
    End Sub

    ''' <summary>
    ''' Returns True only when the user picks an existing file whose name ends in ".srt". The check
    ''' is case-sensitive, so ".SRT" is rejected. Cancelling returns False.
    ''' </summary>
    Private Function LinkSubtitleFile() As Boolean
        Dim dialog As New OpenFileDialog()
        dialog.Title = "选择字幕文件"
        dialog.Filter = "Srt 文件 (*.srt)|*.srt"
        dialog.Multiselect = False ' 是否允许选择多个文件

        If dialog.ShowDialog() = True Then
            ' 获取用户选择的文件路径
            Dim filePath As String = dialog.FileName
            If filePath.EndsWith(".srt") Then
                If File.Exists(filePath) Then
                    Subtitle.SW_LinkSubtitle_Path = filePath
                    Return True
                Else
                    Subtitle.SW_LinkSubtitle_Path = ""
                End If
            End If
        End If
        Return False
    End Function

    Private Sub Set_LinkSubtitle_State(ByVal state As Boolean)
        ' Green "(已链接)" with the file name as tooltip when linked; black "(未找到)" and an empty
        ' tooltip otherwise.
        If state Then
            TB_LinkSubtitle_State.Text = "(已链接)"
            Dim ThisColor1 As Color = ColorConverter.ConvertFromString("#00DD00")
            TB_LinkSubtitle_State.Foreground = New SolidColorBrush(ThisColor1)
            TB_LinkSubtitle_State.ToolTip = "已链接字幕文件：" & Path.GetFileName(Subtitle.SW_LinkSubtitle_Path)
        Else
            TB_LinkSubtitle_State.Text = "(未找到)"
            Dim ThisColor1 As Color = ColorConverter.ConvertFromString("#000000")
            TB_LinkSubtitle_State.Foreground = New SolidColorBrush(ThisColor1)
            TB_LinkSubtitle_State.ToolTip = ""
        End If

    End Sub

    ''' <summary>
    ''' Async Sub wrapper for UI events. It loads and then starts analysis, and callers cannot await
    ''' it.
    ''' </summary>
    Private Async Sub LoadMediaFile()
        Await LoadMediaFileAsync(True)
    End Sub


    '核心功能 - 加载音频文件
    Private Async Function LoadMediaFileAsync(autoAnalyze As Boolean) As Task(Of Boolean)
        ' Returns False when the path is missing or the waveform read throws. Otherwise it fills
        ' waveDataSingle, sets WorkStep to 1, updates the duration, size and subtitle fields, and
        ' returns True.
        If Not File.Exists(common.FILEPATH) Then
            echo("LoadMediaFile Err: " & common.FILEPATH & " 文件不存在")
            Return False
        End If


        ' In command mode the window is hidden, so progress text is skipped.
        If Not common.cmdMode Then
            ' 显示"正在加载"
            common.ThisViewModel.ProcessBox_Visibility = Visibility.Visible
            common.ThisViewModel.MeTitle = $"{common.MeTitle} - 步骤(1/2)：读取中..."
            common.ThisViewModel.ProcessBox_Title = "读取波形中..."
            common.ThisViewModel.ProcessBox_Msg = $"{System.IO.Path.GetFileName(common.FILEPATH)}"
        End If


        ' 清除当前进度
        tool_ffmpeg.ProcessBarCount = 0
        tool_ffmpeg.ProcessBarValue = 0
        ' The short await lets the dispatcher render the progress box before the read starts.
        Await System.Threading.Tasks.Task.Delay(50)


        ' 使用 Task.Run()方法在后台线程中运行方法
        Try
            tool_ffmpeg.waveDataSingle.Clear()
            tool_ffmpeg.waveDatadb.Clear()
            ' The read runs on a thread-pool thread. The result is assigned after the Await, back
            ' on the UI thread.
            Dim newdata = Await Task.Run(Function() tool_ffmpeg.GetAudioWaveform(common.FILEPATH, common.Samp_Rate))
            tool_ffmpeg.waveDataSingle = newdata
        Catch ex As Exception
            common.ThisViewModel.MeTitle = $"{common.MeTitle} - 读取失败"
            common.ThisViewModel.ProcessBox_Visibility = Visibility.Collapsed
            ' Batch runs skip the message box so one bad file does not stop the queue; the caller
            ' logs and moves on.
            If Not common.BatchMode Then
                MsgBox($"读取错误:{vbCrLf} {ex.Message} {vbCrLf}{vbCrLf}{ex.StackTrace}", MsgBoxStyle.Critical, "错误")
            End If

            Return False
        End Try


        common.ThisViewModel.ProcessBox_Title = "浮点转换中..."
        common.ThisViewModel.ProcessBox_Msg = $"共 {tool_ffmpeg.waveDataSingle.Count:N0} 个浮点"

        Await System.Threading.Tasks.Task.Delay(100)

        common.ThisViewModel.ProcessBox_Visibility = Visibility.Collapsed
        common.ThisViewModel.ProcessBox_Msg = $"{common.MeTitle} - {tool_ffmpeg.waveDataSingle.Count:N0} 个浮点"

        WorkStep = 1

        timeLength1 = tool_ffmpeg.waveDataSingle.Count / Samp_Rate
        TB_info1.Text = FormatDuration(timeLength1)

        Try
            Set_LinkSubtitle_State(AutoLinkSubtitleFile(common.FILEPATH))
        Catch ex As Exception

        End Try

        If File.Exists(common.FILEPATH) Then
            ' 获取新的文件大小
            Try
                Dim fileInfo As New FileInfo(common.FILEPATH)
                TB_info3.Text = FormatSize(fileInfo.Length) & " (原)"
            Catch ex As Exception
                TB_info3.Text = "未知"
            End Try
        Else
            TB_info3.Text = "无法读取"
        End If

        ' Report 1 marks a completed load.
        GalsarenAPP.GalsarenToServer(1)

        If autoAnalyze Then
            ' BtnRunClip is Async Sub, so this method returns True before the analysis finishes.
            ' Batch mode passes False and awaits the analysis itself.
            BtnRunClip()
        End If


        Return True

    End Function


    ' 输出格式改变后重新分析
    Private Async Sub CB_OutputEx_SelectionChanged(sender As Object, e As RoutedEventArgs)
        ' It re-analyses without a report so the size estimate follows the chosen format. Before a
        ' file loads (step 0) it does nothing.
        If common.WorkStep >= 1 Then
            Await RunClipAnalysisAsync(True)
        End If
    End Sub


    ' CMD 模式 - 手动分析（步骤1 + 步骤2）
    Private Async Sub BtnRunClip()
        ' Analyses the loaded file and sends report 2.
        Await RunClipAnalysisAsync()
    End Sub


    ' 波形分析（根据函数参数执行不同的任务）
    Private Async Function RunClipAnalysisAsync(Optional notReportServer As Boolean = False) As Task(Of Boolean)
        Try
            ' Both checks are evaluated because this is Or, not OrElse. File.Exists returns False
            ' for Nothing without throwing.
            If common.FILEPATH = Nothing Or Not File.Exists(common.FILEPATH) Then
                TBfilePath.Text = "未选择文件"
                Return False
            End If

            ' Parameters are read from the boxes on every run, so edits since the last run take
            ' effect.
            DataParse()
            ' Clearing first means the counts, length and red markings reflect only this run.
            clipList.Clear()

            ' 显示"正在加载"
            ThisViewModel.ProcessBox_Visibility = Visibility.Visible
            ThisViewModel.ProcessBox_Title = "分析波形中..."
            ThisViewModel.ProcessBox_Msg = ""


            TB_info2.Text = ""
            TB_info4.Text = ""
            echo("BtnRunClip: " & common.FILEPATH)

            ' 解析音频波形数组
            Await System.Threading.Tasks.Task.Delay(100)
            Call AsyncCheckWavePoint()
            Await System.Threading.Tasks.Task.Delay(100)


            ThisViewModel.MeTitle = $"{common.MeTitle} - 步骤(2/2)：分析中..."
            ThisViewModel.ProcessBox_Msg = $"{tool_ffmpeg.waveDataSingle.Count:N0} 个浮点 - 共{clipList.Count:N0}段剪辑"

            ' 计算剪辑后的文件长度
            Dim totallength As Single = 0
            ' The new length is the sum of the spans the export keeps: all but the quiet cuts.
            ' Example: 120 s with cuts 2.0–3.5 and 10.0–10.5 gives 118 s.
            ' timeLength2 must be set before GetNewFileSize reads it.
            For Each data As Double() In tool_ffmpeg.KeptSpans(clipList)
                totallength = totallength + data(1) - data(0)
            Next

            timeLength2 = totallength
            TB_info2.Text = FormatDuration(timeLength2)


            If System.IO.File.Exists(common.FILEPATH) Then
                ' 获取新的文件大小
                Try
                    ' timeLength2 has just been set, so the estimate matches this run's cuts.
                    TB_info4.Text = GetNewFileSize() & " (新)"
                Catch ex As Exception
                    TB_info4.Text = "未知"
                End Try
            Else
                TB_info3.Text = "无法读取"
            End If

            ' 仅修改工作流为：已选择目标文件、输出格式，并监听中
            common.WorkStep = 2

            ' 改变"正在加载"
            ThisViewModel.MeTitle = $"{common.MeTitle} - {tool_ffmpeg.waveDataSingle.Count:N0} 个浮点 {clipList.Count:N0} 段剪辑"
            ThisViewModel.ProcessBox_Visibility = Visibility.Hidden

            DrawWave()

            If Not notReportServer Then
                ' CB_OutputEx_SelectionChanged passes True so a format change re-analyses without
                ' sending report 2.
                GalsarenAPP.GalsarenToServer(2)
            End If


            Return True

        Catch ex As Exception
            ThisViewModel.MeTitle = $"{common.MeTitle} - 分析失败"
            ThisViewModel.ProcessBox_Visibility = Visibility.Collapsed
            ' As with a failed read, batch runs skip the file without a message box.
            If Not common.BatchMode Then
                MsgBox($"分析错误:{vbCrLf} {ex.Message}", MsgBoxStyle.Critical, "错误")
            End If
            Return False
        End Try

    End Function

    '手动导出
    Private Async Sub BtnOutput()

        ' Export needs a loaded file (step 1) and a finished analysis (step 2).
        If common.WorkStep = 0 Then
            MsgBox("请先选择媒体文件")
            Return
        End If

        If common.WorkStep = 1 Then
            MsgBox("请进行音频分析处理")
            Return
        End If

        ' The short wait lets the UI settle before the export starts.
        Await System.Threading.Tasks.Task.Delay(200)
        Await StartOutput()

    End Sub


    ' 导出文件
    Private Async Function StartOutput() As Task
        If Not common.cmdMode Then
            common.ThisViewModel.ProcessBox_Visibility = Visibility.Visible
            common.ThisViewModel.ProcessBox_Title = "导出中..."
            common.ThisViewModel.MeTitle = $"{common.MeTitle} - 共 {clipList.Count} 处剪辑"
            common.ThisViewModel.ProcessBox_Msg = $"共 {clipList.Count} 处剪辑"
        End If


        '生成导出文件路径
        Dim outPutExtension = ".mp3"
        ' Maps the format index to an extension and encoder settings in common. Index 0 writes
        ' .wav and leaves outPutBitrate and outPutCRF as they were. An unlisted index keeps the
        ' .mp3 default.
        Select Case CB_OutputEx.SelectedIndex
            Case 0 ' 保留源格式
                outPutExtension = ".wav"
            Case 1 ' .aac (超高保真 320kbps)
                outPutExtension = ".aac"
                common.outPutBitrate = 320
            Case 2 ' .mp3 (高保真 192kbps)
                outPutExtension = ".mp3"
                common.outPutBitrate = 192
            Case 3 ' .mp4 (视频，无失真）
                outPutExtension = ".mp4"
                common.outPutBitrate = 20000
                common.outPutCRF = 0
            Case 4 ' .mp4 (视频，质量降低）
                outPutExtension = ".mp4"
                common.outPutBitrate = 3000
                common.outPutCRF = 25
        End Select

        Dim oldname As String = System.IO.Path.GetFileNameWithoutExtension(common.FILEPATH)
        ' The output goes next to the source with a "galsaren_" prefix. Example: talk.mp4 with
        ' index 2 becomes galsaren_talk.mp3 in the same folder.
        Dim newName = "galsaren_" & oldname & outPutExtension
        common.OutputPath = Path.Combine(System.IO.Path.GetDirectoryName(common.FILEPATH), newName)
        echo("MainWindow - OutputPath: " & common.OutputPath)

        Try
            ' The overwrite question is asked only in batch mode with replacement off. Declining
            ' returns before report 3 is sent.
            If BatchMode AndAlso Not BatchFileReplace AndAlso System.IO.File.Exists(common.OutputPath) Then
                If MsgBox("文件已存在，是否覆盖", MsgBoxStyle.YesNo, "提示") = MsgBoxResult.Yes Then
                    System.IO.File.Delete(common.OutputPath)
                Else
                    common.ThisViewModel.ProcessBox_Visibility = Visibility.Collapsed
                    Return
                End If
            End If

            ' 输出处理
            Await System.Threading.Tasks.Task.Delay(200)

            If Await common.OutputFile() = True Then
                common.ThisViewModel.MeTitle = common.MeTitle
                common.ThisViewModel.ProcessBox_Visibility = Visibility.Collapsed
                ' The open-folder question appears only in single-file mode, so batch runs are not
                ' interrupted after each file.
                If CB_WorkMode.SelectedIndex = 0 Then
                    If MsgBox("导出成功，是否打开目录？", MsgBoxStyle.YesNo, "提示") = MsgBoxResult.Yes Then
                        Process.Start("explorer.exe", System.IO.Path.GetDirectoryName(common.FILEPATH))
                    End If
                End If

            Else
                common.ThisViewModel.MeTitle = $"{common.MeTitle} - 导出错误"
            End If

        Catch ex As Exception
            common.ThisViewModel.ProcessBox_Visibility = Visibility.Collapsed
            MsgBox("导出文件时发生了错误：" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "错误")
        End Try

        ' Report 3 is sent after both successful and failed exports.
        GalsarenAPP.GalsarenToServer(3)

    End Function


    '批处理导出
    Private Async Sub BtnBatchOutput()
        ' Disables the start button for the whole run so the queue cannot start twice, and
        ' re-enables it at the end.
        If String.IsNullOrEmpty(Me.WorkMode2_BatchFilesPath.Text) Then
            MsgBox("请先导入文件路径列表", MsgBoxStyle.OkOnly, "提示")
            Exit Sub
        End If

        common.BatchFileReplace = CB_BatchFileReplace.IsChecked

        Me.BtnStartBatch.IsEnabled = False

        Dim fList As New List(Of String)
        ' One path per CRLF-separated line; blank lines are dropped.
        fList.AddRange(WorkMode2_BatchFilesPath.Text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries))


        '检查文件是否都存在
        For Each batchFile As String In fList.ToList
            If Not File.Exists(batchFile) Then
                fList.Remove(batchFile)
            End If
        Next


        ' The count is taken after missing files are dropped, so progress and the final message
        ' refer only to existing files, including any skipped later.
        Dim fListCount As Integer = fList.Count
        Dim index As Integer = 0

        ' Each file is loaded without auto-analysis, analysed, exported, and reported, all in
        ' sequence. A failed load or analysis logs the file, advances the index and continues with
        ' the next.
        For Each batchFile As String In fList
            '延迟100ms，准备下一个文件,并更新UI
            Await System.Threading.Tasks.Task.Delay(100)
            BtnStartBatch.Content = $"处理中 ({index + 1}/{fListCount})"

            ' 更新文件路径
            common.FILEPATH = batchFile
            NewConfig.InputFilePath = common.FILEPATH

            ' 加载媒体文件
            Dim isLoaded = Await LoadMediaFileAsync(False)

            If Not isLoaded Then
                echo($"批量：读取失败，跳过 {batchFile}")
                index = index + 1
                Continue For
            End If

            ' 移除静音片段
            Dim isAnalysed = Await RunClipAnalysisAsync()

            If Not isAnalysed Then
                echo($"批量：分析失败，跳过 {batchFile}")
                index = index + 1
                Continue For
            End If

            '输出文件
            Await StartOutput()

            '延迟500ms，等待文件写入完成
            Await System.Threading.Tasks.Task.Delay(500)
            index = index + 1

            '数据报告（推送计数）
            GalsarenAPP.GalsarenToServer(5)

        Next

        '复位按钮功能
        BtnStartBatch.IsEnabled = True
        Me.BtnStartBatch.Content = "开始队列"
        MsgBox($"{fListCount} 个文件处理完成！", MsgBoxStyle.Information, "完成")

    End Sub


    Public Async Sub MainWindow_Loaded() Handles Me.Loaded
        ' On Windows 10 and later, modern path handling and long paths are enabled so deep paths
        ' in the list can be opened.
        If Environment.OSVersion.Version.Major >= 10 Then
            AppContext.SetSwitch("System.IO.UseLegacyPathHandling", False)
            AppContext.SetSwitch("System.IO.PathEnableLongPaths", True)
        End If

        ' 读取命令行参数
        Dim IsCmd As Boolean = False
        ' Command mode is chosen when the first fixed parameter is "1".
        If Cmd.CmdFixedParams IsNot Nothing AndAlso Cmd.CmdFixedParams.Length >= 1 AndAlso Cmd.CmdFixedParams(0) = "1" Then
            IsCmd = True
        End If


        ' 加载时检查ffmpeg模块是否存在
        ffmpegPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ffmpeg.exe")
        ' Without ffmpeg.exe, command mode logs the problem and exits with code 2. UI mode shows a
        ' warning and the download offer but keeps running.
        If Not System.IO.File.Exists(ffmpegPath) Then
            If IsCmd Then
                echo($"ffmpeg.exe 模块不存在: {ffmpegPath}")
                common.CmdLog($"ffmpeg.exe 模块不存在: {ffmpegPath}")
                Application.Current.Shutdown(2)
                Exit Sub
            Else
                TextFFMPEG.Visibility = Visibility.Visible

                Dim result As MsgBoxResult = MsgBox($"ffmpeg.exe 模块不存在，需要下载该组件，并放在本工具同目录位置，才能正常使用。{vbCrLf}{vbCrLf}或重新下载本工具，也能解决问题。点击确定打开下载页面。", MsgBoxStyle.Critical + MsgBoxStyle.YesNo, "错误")
                If result = MsgBoxResult.Yes Then
                    Try
                        Process.Start("https://app.example/index.php/archives/27/")
                    Catch ex As Exception
                        ' 异常处理
                    End Try
                End If
            End If
        End If


        '执行加载的自定义代码
        Try
            ' All saved settings are restored in one Try, so a failed parse skips the remaining
            ' ones. pvSelect is set before intTime because the first pvSelect change is ignored by
            ' CB_pvSelectionChanged, which lets the saved interval win.
            CB_pvSelect.SelectedIndex = Integer.Parse(GalsarenSetting.GetSetting("pvSelect", "2"))
            CB_OutputEx.SelectedIndex = Integer.Parse(GalsarenSetting.GetSetting("OutputFormat", "1"))

            inputBox_intTime.Text = Single.Parse(GalsarenSetting.GetSetting("intTime", 0.2))
            inputBox_Vol.Text = Single.Parse(GalsarenSetting.GetSetting("minVol", "-32"))

            CB_BatchFileReplace.IsChecked = Boolean.Parse(GalsarenSetting.GetSetting("BatchFileReplace", "False"))
        Catch ex As Exception

        End Try

        common.ThisViewModel.MeTitle = common.MeTitle

        TextVer.Text = "EvdaLio 2026  |  ver " & My.Application.Info.Version.ToString

        ' 第三方字幕功能（默认关闭）
        Try
            ' Missing or unreadable values fall back to off.
            Dim thisData As Boolean = Boolean.Parse(GalsarenSetting.GetSetting("Link_Subtitle", "0"))
            SW_LinkSubtitle.IsChecked = thisData
            Subtitle.SW_LinkSubtitle_State = thisData
        Catch ex As Exception
            SW_LinkSubtitle.IsChecked = False
            Subtitle.SW_LinkSubtitle_State = False


        End Try

        ' The handlers are attached before GalsarenToServer(0), so replies to it reach
        ' CallPushData and CallGalsarenAPP.
        AddHandler GalsarenAPP.GetPushData, AddressOf CallPushData
        AddHandler GalsarenAPP.GetGalsarenAPP, AddressOf CallGalsarenAPP
        GalsarenAPP.GalsarenToServer(0)

        If IsCmd Then
            'CMD模式
            Me.Visibility = Visibility.Collapsed
            ' cmdMode makes LoadMediaFileAsync and StartOutput skip their progress UI. The exit
            ' code is 0 on success and 1 on failure.
            common.cmdMode = True
            echo("CommandMode: True")
            ' Cmd.CommandMode's Boolean result decides the final log line and the exit code.
            Dim success = Await Cmd.CommandMode()
            echo(If(success, "GALSAREN_CMD_DONE", "GALSAREN_CMD_FAIL"))
            common.CmdLog(If(success, "GALSAREN_CMD_DONE", "GALSAREN_CMD_FAIL"))
            Application.Current.Shutdown(If(success, 0, 1))

        Else
            'UI模式
            await_2s()
        End If

    End Sub


End Class
