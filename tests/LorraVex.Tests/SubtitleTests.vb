Imports System.IO
Imports Xunit

Public Class SubtitleTests
    Private ReadOnly dir As String = Media.NewFolder()

    ''' <summary>Links the subtitle and runs the analysis over 1 s tone, 2 s silence, 1 s tone.</summary>
    Private Function AnalyseWithSubtitle(srt As String) As String
        Dim srtPath As String = Path.Combine(dir, "take.srt")
        File.WriteAllText(srtPath, srt)
        Subtitle.SW_LinkSubtitle_Path = srtPath
        Subtitle.SW_LinkSubtitle_State = True
        Media.LoadToneSilenceTone()
        Try
            common.AsyncCheckWavePoint()
        Finally
            Subtitle.SW_LinkSubtitle_State = False
        End Try
        Return Path.Combine(dir, "galsaren_take.srt")
    End Function

    ''' <summary>The same on a machine whose locale writes decimal commas (de-DE).</summary>
    <Theory, InlineData("en-US"), InlineData("de-DE")>
    Public Sub Analysis_WritesTheSubtitleWithTheCutTakenOut(locale As String)
        Dim before As String = Media.SetCulture(locale)
        Dim written As String
        Try
            written = AnalyseWithSubtitle(
                "1" & vbCrLf & "00:00:00,200 --> 00:00:00,800" & vbCrLf & "before" & vbCrLf & vbCrLf &
                "2" & vbCrLf & "00:00:01,500 --> 00:00:02,500" & vbCrLf & "inside" & vbCrLf & vbCrLf &
                "3" & vbCrLf & "00:00:03,200 --> 00:00:03,800" & vbCrLf & "after" & vbCrLf)
        Finally
            Media.SetCulture(before)
        End Try
        ' The cut runs from 1.150 s to 2.848 s, so 1.698 s come out of every later time.
        Assert.Equal(
            "1" & vbCrLf & "00:00:00,200 --> 00:00:00,800" & vbCrLf & "before" & vbCrLf & vbCrLf &
            "2" & vbCrLf & "00:00:01,502 --> 00:00:02,102" & vbCrLf & "after" & vbCrLf,
            File.ReadAllText(written))
    End Sub

    <Fact>
    Public Sub SubtitleWithoutTimingLines_WritesNothing()
        Dim written As String = AnalyseWithSubtitle("1" & vbCrLf & "no times here" & vbCrLf & vbCrLf & "2" & vbCrLf & "nor here")
        Assert.False(File.Exists(written))
    End Sub
End Class
