Imports System.IO
Imports System.Text
Imports System.Globalization

Module tool_ffmpeg
    '波形数据（单声道浮点）
    Public waveDataSingle As New List(Of Single)
    Public waveDatadb As New List(Of Single)
    Public ProcessBarCount As Integer = 0
    Public ProcessBarValue As Integer = 0

    ''' <summary>
    ''' Decodes the file's audio through ffmpeg as mono 32-bit float samples at sampleRate. A file
    ''' ffmpeg can't read gives an empty list.
    ''' </summary>
    Public Function GetAudioWaveform(filePath As String, sampleRate As Integer) As List(Of Single)
        Dim wave As New List(Of Single)
        Dim psi As New ProcessStartInfo(ffmpegPath, $"-v error -nostdin -i ""{filePath}"" -vn -ac 1 -ar {sampleRate} -f f32le -") With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        Using p As Process = Process.Start(psi)
            Dim errText = p.StandardError.ReadToEndAsync()
            Dim buffer(4 * 4096 - 1) As Byte
            Dim filled As Integer = 0
            Dim stream As Stream = p.StandardOutput.BaseStream
            Do
                Dim n As Integer = stream.Read(buffer, filled, buffer.Length - filled)
                If n = 0 Then Exit Do
                filled += n
                Dim whole As Integer = filled - filled Mod 4
                For i As Integer = 0 To whole - 4 Step 4
                    wave.Add(BitConverter.ToSingle(buffer, i))
                Next
                ' A sample split across two reads is carried over to the next one.
                Array.Copy(buffer, whole, buffer, 0, filled - whole)
                filled -= whole
            Loop
            p.WaitForExit()
            If p.ExitCode <> 0 Then
                echo("GetAudioWaveform Err: " & errText.Result)
                wave.Clear()
            End If
        End Using
        Return wave
    End Function

    ''' <summary>
    ''' The spans of the source that stay, {start s, end s} in order: all of it but the cuts, which
    ''' are the clip list's quiet entries ("0") whose end is after their start, as Subtitle.UsingClip
    ''' takes them. The source ends at waveDataSingle.Count / Samp_Rate.
    ''' </summary>
    Public Function KeptSpans(list As List(Of String())) As List(Of Double())
        Dim length As Double = waveDataSingle.Count / Samp_Rate
        Dim kept As New List(Of Double())
        Dim pos As Double = 0
        Dim cuts = From c In list Where c(0).Trim() = "0" AndAlso CDbl(c(2)) > CDbl(c(1)) Order By CDbl(c(1))
        For Each cut In cuts
            Dim cutStart As Double = Math.Min(CDbl(cut(1)), length)
            If cutStart > pos Then kept.Add({pos, cutStart})
            pos = Math.Max(pos, CDbl(cut(2)))
        Next
        If pos < length Then kept.Add({pos, length})
        Return kept
    End Function

    ''' <summary>
    ''' Filter graph that keeps only the spans of input inputIndex and joins them: labels [a] for
    ''' the audio and, with video, [v] for the picture.
    ''' </summary>
    Private Function BuildConcatGraph(list As List(Of String()), inputIndex As Integer, video As Boolean) As String
        Dim spans = KeptSpans(list)
        If spans.Count = 0 Then Return ""
        Dim graph As New StringBuilder()
        Dim joins As New StringBuilder()
        For i As Integer = 0 To spans.Count - 1
            Dim range As String = String.Format(CultureInfo.InvariantCulture, "start={0:0.######}:end={1:0.######}", spans(i)(0), spans(i)(1))
            If video Then
                graph.AppendLine($"[{inputIndex}:v]trim={range},setpts=PTS-STARTPTS[v{i}];")
                joins.Append($"[v{i}]")
            End If
            graph.AppendLine($"[{inputIndex}:a]atrim={range},asetpts=PTS-STARTPTS[a{i}];")
            joins.Append($"[a{i}]")
        Next
        graph.Append($"{joins}concat=n={spans.Count}:v={If(video, 1, 0)}:a=1")
        graph.Append(If(video, "[v][a]", "[a]"))
        Return graph.ToString()
    End Function

    Public Function BuildFFmpegCommand_Audio(list As List(Of String()), inputIndex As Integer) As String
        Return BuildConcatGraph(list, inputIndex, False)
    End Function

    Public Function BuildFFmpegCommand_Video(list As List(Of String())) As String
        Return BuildConcatGraph(list, 0, True)
    End Function

    Public Sub WriteFFmpegCommandToFile(command As String, cmdFile As String)
        File.WriteAllText(cmdFile, command, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Runs ffmpeg on FILEPATH with the filter graph read from cmdFile, so a long clip list never
    ''' lengthens the command line, and replaces outFile. True only when ffmpeg ends with 0 and
    ''' outFile exists.
    ''' </summary>
    Public Async Function ProcessMediaWithFFmpeg(cmdFile As String, outFile As String) As Task(Of Boolean)
        Dim outputArgs As String
        If Path.GetExtension(outFile).ToLowerInvariant() = ".mp4" Then
            outputArgs = $"-map ""[v]"" -map ""[a]"" -c:v libx264 -crf {outPutCRF} -c:a aac"
        Else
            outputArgs = "-map ""[a]"" " & GetBitrateParameter(outPutBitrate)
        End If
        Dim psi As New ProcessStartInfo(ffmpegPath, $"-v error -nostdin -y -i ""{FILEPATH}"" -filter_complex_script ""{cmdFile}"" {outputArgs} ""{outFile}""") With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardError = True
        }
        Return Await Task.Run(
            Function()
                Using p As Process = Process.Start(psi)
                    Dim errText As String = p.StandardError.ReadToEnd()
                    p.WaitForExit()
                    If p.ExitCode <> 0 Then
                        echo("ffmpeg Err: " & errText)
                        CmdLog("ffmpeg Err: " & errText)
                    End If
                    Return p.ExitCode = 0 AndAlso File.Exists(outFile)
                End Using
            End Function)
    End Function
End Module
