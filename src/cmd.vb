' Runs one headless pass from command-line arguments. Values are read by position from
' CmdFixedParams: input path at 1, interval at 3, minimum volume at 4, extension at 5 and output
' path at 6. After checking the input file, it reads the waveform on a worker task, sets the
' shared thresholds, fills clipList through AsyncCheckWavePoint, picks the extension and encoder
' settings, resolves OutputPath and calls OutputFile. Everything travels through module-level
' state in common, so FILEPATH and the thresholds must be set before detection, and OutputPath
' before export.
Imports System.IO

Module Cmd
    Public Property CmdFixedParams As String() = Nothing
    Public Async Function CommandMode() As Task(Of Boolean)
        ' An argument is used only if the array reaches its index; otherwise it is an empty
        ' string. For example, with four entries both ext and outpath are empty and fall back to
        ' the defaults below.
        Dim inputFile As String = If(CmdFixedParams IsNot Nothing AndAlso CmdFixedParams.Length > 1, CmdFixedParams(1), "")
        Dim intTimeText As String = If(CmdFixedParams IsNot Nothing AndAlso CmdFixedParams.Length > 3, CmdFixedParams(3), "")
        Dim minVolumeText As String = If(CmdFixedParams IsNot Nothing AndAlso CmdFixedParams.Length > 4, CmdFixedParams(4), "")
        Dim ext As String = If(CmdFixedParams IsNot Nothing AndAlso CmdFixedParams.Length > 5, CmdFixedParams(5), "")
        Dim outpath As String = If(CmdFixedParams IsNot Nothing AndAlso CmdFixedParams.Length > 6, CmdFixedParams(6), "")

        ' 校验输入文件
        If String.IsNullOrWhiteSpace(inputFile) OrElse Not File.Exists(inputFile) Then
            echo("输入文件不存在: " & inputFile)
            CmdLog("输入文件不存在: " & inputFile)
            Return False
        End If

        ' 清理日志文件
        If File.Exists(cmdlogPath) Then File.Delete(cmdlogPath)
        ' FILEPATH is the shared input path that the waveform read and the output naming below
        ' both use.
        FILEPATH = inputFile
        echo("命令行参数解析完成，开始处理...")
        Await Task.Delay(200)
        Return Await Task.Run(
            Async Function()
                '音频处理
                tool_ffmpeg.waveDataSingle.Clear()
                tool_ffmpeg.waveDatadb.Clear()
                ' The waveform is read at Samp_Rate, and SampleIndexToTime divides by the same
                ' rate, so segment times are only right while both use one value.
                tool_ffmpeg.waveDataSingle = tool_ffmpeg.GetAudioWaveform(FILEPATH, Samp_Rate)
                WorkStep = 1
                echo($"波形读取完成: {waveDataSingle.Count:N0} 个浮点")
                ' An empty waveform leaves nothing to detect, so the run stops before the
                ' thresholds are parsed or any output is touched.
                If waveDataSingle.Count = 0 Then
                    echo("波形读取失败，终止导出")
                    CmdLog("波形读取失败，终止导出")
                    Return False
                End If

                ' 如果参数无效，使用默认值
                Try
                    ' Empty or unparseable values fall back to 0.3 s and −30 dB. Both are read with a
                    ' point decimal, whatever the machine's locale.
                    int_time = Single.Parse(intTimeText, System.Globalization.CultureInfo.InvariantCulture)
                Catch
                    int_time = 0.3
                End Try

                Try
                    min_volume = Single.Parse(minVolumeText, System.Globalization.CultureInfo.InvariantCulture)
                Catch
                    min_volume = -30
                End Try

                ' 执行静音检测
                clipList.Clear()
                ' Detection reads the int_time and min_volume just parsed, so the parsing above
                ' has to come first.
                AsyncCheckWavePoint()
                WorkStep = 2
                echo($"分析完成: {clipList.Count} 段剪辑")
                CmdLog($"分析完成: {clipList.Count} 段剪辑")
                Dim outExtension As String = (If(ext, "")).Trim().ToLowerInvariant()
                ' Accepts both "mp3" and ".mp3"; without -f the output is MP3.
                If outExtension = "" Then outExtension = ".mp3"
                If Not outExtension.StartsWith(".") Then outExtension = "." & outExtension
                ' Only mp3 and mp4 change encoder settings; any other extension keeps whatever
                ' outPutBitrate and outPutCRF already hold.
                Select Case outExtension
                    Case ".mp3"
                        outPutBitrate = 320
                    Case ".mp4"
                        outPutBitrate = 3000
                        outPutCRF = 27
                End Select
                CmdLog($"exName: {outExtension}")
                ' 生成输出文件名并执行导出
                Dim baseName As String = IO.Path.GetFileNameWithoutExtension(FILEPATH)
                ' The default output goes next to the input, e.g. take.wav exported as MP3 becomes
                ' galsaren_take.mp3.
                Dim outName As String = "galsaren_" & baseName & outExtension


                If String.IsNullOrEmpty(outpath) Then
                    outpath = IO.Path.Combine(IO.Path.GetDirectoryName(FILEPATH), outName)
                End If
                ' A given output path with no extension gets the chosen one appended; for example,
                ' "out" with mp4 becomes "out.mp4".
                If String.IsNullOrEmpty(IO.Path.GetExtension(outpath)) Then
                    outpath = outpath & outExtension
                End If
                ' 删除已存在的输出文件
                If File.Exists(outpath) Then File.Delete(outpath)
                ' 调用导出
                OutputPath = outpath
                echo("MainWindow - OutputPath: " & OutputPath)
                ' True is returned only when OutputFile reports success; every other path logs the
                ' failure and returns False.
                If Await OutputFile() Then
                    echo($"导出成功: {outpath}")
                    CmdLog($"导出成功: {outpath}")
                    Return True
                End If
                echo("导出失败")
                CmdLog("导出失败")
                Return False
            End Function)
    End Function
End Module
