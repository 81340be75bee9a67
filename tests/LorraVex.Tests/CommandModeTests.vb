Imports System.Globalization
Imports System.IO
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own temporary folder.
''' </summary>
Public Class CommandModeTests
    Private ReadOnly dir As String = Media.NewFolder()

    ''' <summary>As Application_Startup and MainWindow's Loaded handler join it.</summary>
    Private Function RunCommandMode(input As String, ext As String, Optional output As String = "") As Task(Of Boolean)
        ' The gap "0.3" is written with a point, which the comma-locale test depends on. An empty
        ' output slot leads to the galsaren_ name beside the input.
        Cmd.CmdFixedParams = {"1", input, "", "0.3", "-32", ext, output}
        common.cmdMode = True
        Return Cmd.CommandMode()
    End Function

    Private Function Duration(file As String) As Double
        ' ffprobe writes the duration with a point whatever the locale, so it is parsed with the
        ' invariant culture.
        Return Double.Parse(Media.Probe(file, "format=duration"), CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Async Function Mp3_IsWrittenBesideTheInputWithoutTheSilence() As Task
        Dim input As String = Media.ToneSilenceTone(dir, "take.wav")
        Assert.True(Await RunCommandMode(input, "mp3"))
        ' About 2.29 s of the 4 s remain; the mp3 encoder adds a few ms.
        Assert.InRange(Duration(Path.Combine(dir, "galsaren_take.mp3")), 2.25, 2.4)
    End Function

    <Fact>
    Public Async Function WithoutFormat_WritesMp3() As Task
        Dim input As String = Media.ToneSilenceTone(dir, "take.wav")
        ' An empty format falls back to mp3, as the galsaren_take.mp3 file shows.
        Assert.True(Await RunCommandMode(input, ""))
        Assert.InRange(Duration(Path.Combine(dir, "galsaren_take.mp3")), 2.25, 2.4)
    End Function

    <Fact>
    Public Async Function CommaDecimalLocale_ReadsThePointGapAsTenths() As Task
        Dim input As String = Media.ToneSilenceTone(dir, "take.wav")
        ' The locale is put back in Finally, so tests that run later are not left in a comma
        ' locale even when the run throws.
        Dim before As String = Media.SetCulture("de-DE")
        Try
            Assert.True(Await RunCommandMode(input, "wav"))
        Finally
            Media.SetCulture(before)
        End Try
        ' Wav has no encoder padding, so the upper bound is tighter than for mp3.
        Assert.InRange(Duration(Path.Combine(dir, "galsaren_take.wav")), 2.25, 2.35)
    End Function

    <Fact>
    Public Async Function GivenOutputWithoutExtension_GetsTheRequestedOne() As Task
        Dim input As String = Media.ToneSilenceTone(dir, "take.wav")
        ' The requested extension is added to an output path given without one.
        Assert.True(Await RunCommandMode(input, "wav", Path.Combine(dir, "cut")))
        Assert.InRange(Duration(Path.Combine(dir, "cut.wav")), 2.25, 2.35)
    End Function

    <Fact>
    Public Async Function Mp4_KeepsVideoAndAudioWithoutTheSilence() As Task
        Dim audio As String = Media.ToneSilenceTone(dir, "take.wav")
        Dim input As String = Path.Combine(dir, "clip.mp4")
        ' Builds a 4 s mp4 from a 25 fps test pattern and the tone file, so both a video stream
        ' and an audio stream exist.
        Media.Run("ffmpeg", $"-v error -y -f lavfi -i testsrc=size=160x120:rate=25:d=4 -i ""{audio}"" -c:v libx264 -c:a aac ""{input}""")
        Assert.True(Await RunCommandMode(input, ".mp4"))
        Dim output As String = Path.Combine(dir, "galsaren_clip.mp4")
        ' ffprobe prints one codec_type per line; exactly video followed by audio is expected.
        Assert.Equal({"video", "audio"}, Media.Probe(output, "stream=codec_type").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Assert.InRange(Duration(output), 2.2, 2.4)
    End Function

    <Fact>
    Public Async Function MissingUnreadableOrUnknownFormat_Fails() As Task
        ' The log is deleted first, so the check below only finds the message from this run.
        File.Delete(GalsarenSetting.cmdlogPath)
        Dim missing As String = Path.Combine(dir, "missing.wav")
        Assert.False(Await RunCommandMode(missing, "mp3"))
        Assert.Contains("输入文件不存在: " & missing, File.ReadAllText(GalsarenSetting.cmdlogPath))

        Dim unreadable As String = Path.Combine(dir, "notes.wav")
        File.WriteAllText(unreadable, "not media")
        ' The file has a .wav name but text content, which ffmpeg cannot decode.
        Assert.False(Await RunCommandMode(unreadable, "mp3"))

        ' An unhandled format fails and leaves no output file behind.
        Assert.False(Await RunCommandMode(Media.ToneSilenceTone(dir, "take.wav"), "ogg"))
        Assert.False(File.Exists(Path.Combine(dir, "galsaren_take.ogg")))
    End Function
End Class
