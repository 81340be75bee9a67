' Holds the shared state and helpers behind processing: the detection thresholds, sample rate,
' input and output paths, encoder settings and clipList. AsyncCheckWavePoint walks the waveform,
' marks each checked sample loud or quiet against min_volume, and merges runs into {state, start,
' end} string entries, dropping short runs and trimming longer ones. OutputFile sorts those
' entries, builds an audio or video ffmpeg command from the OutputPath extension, writes it to a
' text file and runs it. Console and log output, duration formatting, a settings record and a
' change-notifying view model complete the module.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports Newtonsoft.Json

Module common
    Public int_time As Single = 0.3
    Public min_volume As Single = -30
    Public Samp_Rate As Integer = 11025
    Public WorkStep As Integer = 0
    Public MeTitle As String = "GALSAREN 自动剪辑配音空隙"

    ''' <summary>
    ''' Maps the output extension to ffmpeg audio arguments; for example, 320 with ".m4a" gives
    ''' "-b:a 320k -c:a aac". ".wav" adds nothing, and any unlisted extension is encoded with
    ''' libmp3lame at the given bitrate.
    ''' </summary>
    Public Function GetBitrateParameter(ByVal bitrate As Integer) As String
        Dim ext As String = Path.GetExtension(OutputPath).ToLower()
        Dim result As String

        Select Case ext
            Case ".mp3"
                result = $"-b:a {bitrate}k"
            Case ".m4a", ".aac"
                result = $"-b:a {bitrate}k -c:a aac"
            Case ".wav"
                result = ""
            Case ".flac"
                result = "-c:a flac"
            Case Else
                result = $"-b:a {bitrate}k -c:a libmp3lame"
        End Select
        Return result
    End Function

#Region "constant parameter"
    Public ffmpegPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ffmpeg.exe")

    Public FILEPATH As String = Nothing
    Public OutputPath As String = Nothing
    Public outPutBitrate As String = 320
    Public outPutCRF As String = 27
    Public chunkCount As Integer = 100 '将音频转为二进制，截取为chunk（块）个数
    Public tempFileList As New List(Of String) '需要删除的临时文件
    Public BatchMode As Boolean = False
    Public BatchFileReplace As Boolean = False

    '裁剪完成的列表
    Public clipList As New List(Of String()) From {}
#End Region

#Region "命令行模式工具"
    ''' <summary>
    ''' CmdLog writes to cmdlogPath only while this is True; echo always writes to the console.
    ''' </summary>
    Public cmdMode As Boolean = False
    ''' <summary>
    ''' 输出到普通命令行
    ''' </summary>
    ''' <param name="input"></param>
    Public Sub echo(input As String)
        Console.WriteLine(input)
    End Sub

    ''' <summary>
    ''' 输出到日志
    ''' </summary>
    ''' <param name="log"></param>
    Public Sub CmdLog(log As String)
        If cmdMode = True Then
            If File.Exists(cmdlogPath) Then
                File.AppendAllText(cmdlogPath, log + vbCrLf)
            Else
                File.WriteAllText(cmdlogPath, log + vbCrLf)
            End If
        End If
    End Sub
#End Region


#Region "导出剪辑的片段和间隔静音时间，输出剪辑后的列表"
    ''' <summary>
    ''' The seed entry {0,0,0} is a quiet segment at time zero, so the first comparison has a last
    ''' state to read.
    ''' </summary>
    Public Sub AsyncCheckWavePoint()
        clipList.Add(New String() {0, 0, 0}) '初始化clipList
        ' Only every 25th sample is checked; at the default 11025 Hz one step is 25/11025, about
        ' 0.00227 s.
        For i As Integer = 0 To waveDataSingle.Count - 1 Step 25
            Dim checkVolume As Boolean = CheckMinVolume(waveDataSingle(i))
            '检查当前音量
            '判断最小分贝（checkVolume）是否等于clipList中最新的状态
            'clip_state 表示当前是否处于说话中
            If (checkVolume = GetClip_State()) = True Then
                EditClipList_EndTime(SampleIndexToTime(i))
            Else
                ' On a state change, the closing segment is kept only if it is longer than
                ' int_time, and is then shrunk by int_time/2 at each end. For example, with 0.3, a
                ' segment from 1.0 to 2.0 becomes 1.15 to 1.85, while a 0.2 s segment is removed.
                If CheckIntervalTime() = True Then
                    Dim item As String() = clipList(clipList.Count - 1)
                    Dim segStart As Single = CType(item(1), Single)
                    Dim segEnd As Single = CType(item(2), Single)
                    clipList(clipList.Count - 1)(1) = segStart + (int_time / 2)
                    clipList(clipList.Count - 1)(2) = segEnd - (int_time / 2)
                Else
                    clipList.RemoveAt(clipList.Count - 1)
                End If
                ' A new segment opens at this sample's time with state 1 if loud and 0 if quiet.
                ' Because each removal is followed by this add, the list never empties during the
                ' loop.
                clipList.Add(New String() {If(checkVolume, 1, 0), SampleIndexToTime(i), SampleIndexToTime(i)})
            End If
        Next
        ' After the loop, the last segment's start moves forward by int_time; for example, 5.0
        ' becomes 5.3 with the default 0.3.
        Dim lastStart As Single = CType(clipList(clipList.Count - 1)(1), Single)
        clipList(clipList.Count - 1)(1) = (lastStart + int_time)

        '检查是否有关联字幕
        If SW_LinkSubtitle_State = True Then
            ClipSubtitle(clipList)
        End If
    End Sub

    ''' <summary>
    ''' Reads the state column of the last entry; any value other than "1" counts as quiet.
    ''' </summary>
    Function GetClip_State() As Boolean
        Dim clipState As Boolean = Nothing
        If clipList(clipList.Count - 1)(0) = "1" Then
            clipState = True
        Else
            clipState = False
        End If
        Return clipState
    End Function

    ''' <summary>
    ''' A sample counts as loud when its level is at or above min_volume. For example, 0.01 is -40
    ''' dB, which is below -30, so it is quiet.
    ''' </summary>
    Private Function CheckMinVolume(inputWave As Single) As Boolean
        Dim cVRet As Boolean = Nothing
        Dim cVol As Single = SampleToDecibel(inputWave)
        If cVol < min_volume Then '如果当前分贝小于设置值
            cVRet = False
        Else
            cVRet = True
        End If
        Return cVRet
    End Function

    ''' <summary>
    ''' The test is strictly greater than, so a segment exactly int_time long is discarded.
    ''' </summary>
    Private Function CheckIntervalTime() As Boolean
        Dim cIRet As Boolean = Nothing
        Dim segStart As Single = CType(clipList(clipList.Count - 1)(1), Single)
        Dim segEnd As Single = CType(clipList(clipList.Count - 1)(2), Single)
        If (segEnd - segStart) > int_time Then
            cIRet = True
        Else
            cIRet = False
        End If
        Return cIRet
    End Function

    ''' <summary>
    ''' Computes 20·log10(|sample|) clamped to -96..0 dBFS; for example, 0.5 gives about -6.02, and
    ''' any magnitude above 1 gives 0.
    ''' </summary>
    Public Function SampleToDecibel(sample As Single) As Single
        Dim absoluteSample As Single = Math.Abs(sample)
        If absoluteSample < Single.Epsilon Then
            Return -96.0F ' 避免log10(0)的情况
        Else
            Return Math.Min(Math.Max(20.0F * CSng(Math.Log10(absoluteSample)), -96.0F), 0F) ' 限制在-96到0 dBFS之间
        End If
    End Function

    ''' <summary>
    ''' The array is edited in place, and since clipList holds that same array, the change shows in
    ''' the list.
    ''' </summary>
    Private Sub EditClipList_EndTime(endTime As Single)
        Dim temp As String() = clipList(clipList.Count - 1)
        temp(2) = CStr(endTime)
    End Sub

    ''' <summary>
    ''' For example, index 11025 at the default rate is 1.0 s.
    ''' </summary>
    Public Function SampleIndexToTime(sampleIndex As Single) As Single
        Return sampleIndex / Samp_Rate
    End Function

#Region "格式化显示剪辑时长"
    ''' <summary>
    ''' 将秒数格式化为易读的时间字符串。
    ''' 例如：33 -> "33s", 163 -> "2:43", 3691 -> "1:01:31"
    ''' </summary>
    ''' <param name="seconds">秒数</param>
    ''' <returns>格式化后的时间字符串</returns>
    Public Function FormatDuration(seconds As Single) As String
        ' The fraction is dropped first, so 59.9 gives "59s" and 3600 gives "1:00:00". Any
        ' exception echoes the input and returns "err".
        Try
            Dim totalSeconds As Integer = Math.Floor(seconds)

            Dim hours As Integer = totalSeconds \ 3600
            Dim minutes As Integer = (totalSeconds Mod 3600) \ 60
            Dim remainingSeconds As Integer = totalSeconds Mod 60

            If hours > 0 Then
                ' 如果有小时，格式为 H:MM:SS
                Return $"{hours}:{minutes:D2}:{remainingSeconds:D2}"
            ElseIf minutes > 0 Then
                ' 如果有分钟，格式为 MM:SS
                Return $"{minutes}:{remainingSeconds:D2}"
            Else
                ' 如果只有秒，格式为 S
                Return $"{remainingSeconds}s"
            End If
        Catch ex As Exception
            echo("err, seconds: " + CStr(seconds))
            Return "err"
        End Try
    End Function
#End Region

    ''' <summary>
    ''' A plain settings record; no code in this module reads it, and its CheckMinVol default of -32
    ''' differs from min_volume.
    ''' </summary>
    Public Class Config
        ''' <summary>
        ''' 输入文件地址
        ''' </summary>
        ''' <returns></returns>
        Public Property InputFilePath As String = ""


        Public Property SepTime As Double = 0.3
        Public Property CheckMinVol As Double = -32

        ''' <summary>
        ''' 0为replace，1为add(xx_1.ext)
        ''' </summary>
        ''' <returns></returns>
        Public Property Format As Integer = 0

        ''' <summary>
        ''' 输出文件地址
        ''' </summary>
        ''' <returns></returns>
        Public Property OutfilePath As String = ""
    End Class
#End Region

#Region "FFmpeg执行函数"
    ' 导出文件
    Public Async Function OutputFile() As Task(Of Boolean)
        '将clipList按时间进行排列
        clipList = clipList.OrderBy(Function(x) Convert.ToDouble(x(1))).ToList()
        ' The list is ordered by start time, parsed from its string column, before this check; an
        ' empty list ends the export with False.
        If clipList Is Nothing OrElse clipList.Count = 0 Then
            echo("没有可导出的剪辑列表")
            Return False
        End If

        Dim ffmpeg_cmd As String = ""
        ' An empty OutputPath is treated as mp3. Only mp3, aac and wav take the audio builder and
        ' mp4 the video builder, so any other extension leaves the command empty and returns
        ' False.
        Dim ext As String = (If(String.IsNullOrWhiteSpace(OutputPath), ".mp3", IO.Path.GetExtension(OutputPath))).ToLowerInvariant()
        If ext = ".mp3" OrElse ext = ".aac" OrElse ext = ".wav" Then
            ffmpeg_cmd = BuildFFmpegCommand_Audio(clipList, 0)
        ElseIf ext = ".mp4" Then
            ffmpeg_cmd = BuildFFmpegCommand_Video(clipList)
        End If
        If String.IsNullOrEmpty(ffmpeg_cmd) Then Return False
        ' The command goes to a text file beside the output, for example out.mp3_ffmpeg.txt, which
        ' ProcessMediaWithFFmpeg is then given.
        Dim cmdFile As String = OutputPath + "_ffmpeg.txt"
        WriteFFmpegCommandToFile(ffmpeg_cmd, cmdFile)
        Await Task.Delay(30)
        Return Await ProcessMediaWithFFmpeg(cmdFile, OutputPath) 'outfile为输出文件
    End Function

#End Region


#Region "ViewModels"
    ''' <summary>
    ''' Each setter raises PropertyChanged only when the value actually changes, so bound controls
    ''' update without repeated events.
    ''' </summary>
    Public Class ViewModel : Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _meTitle As String = "GALSAREN 自动剪辑配音空隙"
        Public Property MeTitle As String
            Get
                Return _meTitle
            End Get
            Set(value As String)
                If _meTitle <> value Then
                    _meTitle = value
                    OnPropertyChanged("MeTitle")
                End If
            End Set
        End Property

        Private _processBox_Title As String = "进度标题"
        Public Property ProcessBox_Title As String
            Get
                Return _processBox_Title
            End Get
            Set(value As String)
                If _processBox_Title <> value Then
                    _processBox_Title = value
                    OnPropertyChanged("ProcessBox_Title")
                End If
            End Set
        End Property

        Private _processBox_Msg As String = "进度消息文字"
        Public Property ProcessBox_Msg As String
            Get
                Return _processBox_Msg
            End Get
            Set(value As String)
                If _processBox_Msg <> value Then
                    _processBox_Msg = value
                    OnPropertyChanged("ProcessBox_Msg")
                End If
            End Set
        End Property

        Private _processBox_Visibility As Visibility = Visibility.Collapsed
        Public Property ProcessBox_Visibility As Visibility
            Get
                Return _processBox_Visibility
            End Get
            Set(value As Visibility)
                If _processBox_Visibility <> value Then
                    _processBox_Visibility = value
                    OnPropertyChanged("ProcessBox_Visibility")
                End If
            End Set
        End Property

        Private _ffmpegLogText As String = ""
        Public Property FFmpegLogText As String
            Get
                Return _ffmpegLogText
            End Get
            Set(value As String)
                If _ffmpegLogText <> value Then
                    _ffmpegLogText = value
                    OnPropertyChanged("FFmpegLogText")
                End If
            End Set
        End Property

        Private _ffmpegProgressValue As Double = 0
        Public Property FFmpegProgressValue As Double
            Get
                Return _ffmpegProgressValue
            End Get
            Set(value As Double)
                If _ffmpegProgressValue <> value Then
                    _ffmpegProgressValue = value
                    OnPropertyChanged("FFmpegProgressValue")
                    ' The string form is derived from this value, so it is announced too; for
                    ' example, 42.6 shows as "43%".
                    OnPropertyChanged("FFmpegProgressValueString")
                End If
            End Set
        End Property

        Public ReadOnly Property FFmpegProgressValueString As String
            Get
                Return $"{Me.FFmpegProgressValue.ToString("N0")}%"
            End Get
        End Property

        Private _processRingVisibility As Visibility = Visibility.Collapsed
        Public Property ProcessRingVisibility As Visibility
            Get
                Return _processRingVisibility
            End Get
            Set(value As Visibility)
                If _processRingVisibility <> value Then
                    _processRingVisibility = value
                    OnPropertyChanged("ProcessRingVisibility")
                End If
            End Set
        End Property
    End Class
#End Region

    ''' <summary>
    ''' A single shared instance that the window and processing code can update.
    ''' </summary>
    Public ThisViewModel As New ViewModel
End Module
