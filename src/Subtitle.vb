' Shortens an SRT subtitle file to match a video from which silent stretches are cut. Each
' subtitle time is moved earlier by the silent time that falls before it, and the result is
' written as a new SRT file. ClipSubtitle runs the steps in order: ConvSrt2List fills SubTitleStr,
' UsingClip builds SubTitleStr_New from it, and WriteForSrt writes SubTitleStr_New. These
' module-level lists carry the data between steps, so calling UsingClip or WriteForSrt on its own
' uses whatever an earlier call left behind.
Imports System.Text.RegularExpressions
Module Subtitle
    ''' <summary>
    ''' Each row holds times as seconds with three decimals in invariant form, such as "62.500".
    ''' </summary>
    Private SubTitleStr As List(Of String())
    ''' <summary>
    ''' Each row holds times as whole milliseconds, such as "62500". Field 0 starts empty and is
    ''' filled once all rows are kept.
    ''' </summary>
    Private SubTitleStr_New As List(Of String())
    Public SW_LinkSubtitle_State As Boolean = False
    Public SW_LinkSubtitle_Path As String = ""
    '对 剪辑列表 进行 字幕同步剪辑
    Public Function ClipSubtitle(ClipList As List(Of String())) As Boolean
        Try
            If Not System.IO.File.Exists(SW_LinkSubtitle_Path) Then Return False
            Dim SrtStr As String = System.IO.File.ReadAllText(SW_LinkSubtitle_Path)
            ' ConvSrt2List returns True even when no block parsed. UsingClip then returns False
            ' because SubTitleStr is empty.
            If Not ConvSrt2List(SrtStr) Then Return False
            ' UsingClip returns False when the clip list has no silent ranges, so no file is
            ' written and the result is False.
            If UsingClip(ClipList) Then
                WriteForSrt()
                Return True
            End If
        Catch ex As Exception
            echo("ClipSubtitle Err: " & ex.Message)
        End Try
        Return False
    End Function

    'String -> List(Of String()) 
    'List(Of String()) #{0:字幕编号[int]|1:开始时间戳[string]|2:结束时间戳[string]|3:字幕内容[string]}
    Public Function ConvSrt2List(Srt As String) As Boolean
        Try
            SubTitleStr = New List(Of String())
            If String.IsNullOrWhiteSpace(Srt) Then Return False
            ' Blocks are separated by a blank line. A block without a matching time line in its
            ' first two lines is dropped.
            Dim blocks() As String = Regex.Split(Srt.Trim(), "\r?\n\r?\n")
            Dim fallbackIndex As Integer = 0
            For Each block In blocks
                Dim lines() As String = Regex.Split(block.Trim(), "\r?\n")
                If lines.Length < 1 Then Continue For

                Dim firstLine As String = lines(0).Trim()
                Dim timeLine As String = String.Empty
                Dim contentLines As IEnumerable(Of String) = Enumerable.Empty(Of String)()

                If firstLine.Contains("-->") OrElse firstLine.Contains("->") Then
                    fallbackIndex += 1
                    timeLine = firstLine
                    contentLines = lines.Skip(1)
                Else
                    fallbackIndex += 1
                    If lines.Length >= 2 Then
                        timeLine = lines(1).Trim()
                        If lines.Length >= 3 Then
                            contentLines = lines.Skip(2)
                        End If
                    End If
                End If

                If String.IsNullOrEmpty(timeLine) Then Continue For

                ' Accepts "-->" or "->" and a comma or dot before one to three fraction digits,
                ' for example "0:01:02,5 -> 00:01:04.250".
                Dim timeMatch As Match = Regex.Match(timeLine, "(\d{1,2}:\d{2}:\d{2}[,\.]\d{1,3})\s*--?>\s*(\d{1,2}:\d{2}:\d{2}[,\.]\d{1,3})")
                If Not timeMatch.Success Then Continue For

                Dim beginStr As String = ParseSrtTimeToSeconds(timeMatch.Groups(1).Value)
                Dim endStr As String = ParseSrtTimeToSeconds(timeMatch.Groups(2).Value)

                ' When an index line exists, its text is kept as it stands, but UsingClip
                ' renumbers all rows later anyway.
                Dim indexValue As String = firstLine
                If firstLine.Contains("-->") OrElse firstLine.Contains("->") Then
                    indexValue = fallbackIndex.ToString()
                End If

                Dim contentStr As String = String.Join(vbCrLf, contentLines).Trim()

                SubTitleStr.Add({indexValue, beginStr, endStr, contentStr})
            Next
            echo("SubTitleStr.Count: " & SubTitleStr.Count)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function ParseSrtTimeToSeconds(timeStr As String) As String
        Try
            ' Example: "00:01:02,5" becomes "00:01:02.5". The fraction "5" is padded to "500",
            ' giving 62500 ms and the result "62.500". Fraction digits past the third are cut off,
            ' and any parse failure gives "0.000".
            If String.IsNullOrWhiteSpace(timeStr) Then Return "0.000"
            Dim s() As String = timeStr.Trim().Replace(",", ".").Split(":"c)
            If s.Length <> 3 Then Return "0.000"
            Dim hh As Integer = Integer.Parse(s(0))
            Dim mm As Integer = Integer.Parse(s(1))
            Dim sArr() As String = s(2).Split("."c)
            Dim ss As Integer = Integer.Parse(sArr(0))
            Dim ms As Integer = 0
            If sArr.Length > 1 Then
                Dim msStr As String = sArr(1)
                If msStr.Length >= 3 Then msStr = msStr.Substring(0, 3) Else msStr = msStr.PadRight(3, "0"c)
                Integer.TryParse(msStr, ms)
            End If
            Dim totalMs As Long = ((hh * 60L + mm) * 60L + ss) * 1000L + ms
            Dim totalSec As Double = totalMs / 1000.0
            Return totalSec.ToString("0.000", System.Globalization.CultureInfo.InvariantCulture)
        Catch
            Return "0.000"
        End Try
    End Function

    ''' <summary>Subtitle times are written invariantly; clip times come in the current culture.</summary>
    Private Function ParseToMs(s As String, Optional culture As IFormatProvider = Nothing) As Long
        Try
            ' Rounds to the nearest millisecond; for example, "62.500" gives 62500. Unparsable
            ' text counts as 0.
            Return CLng(Math.Round(Double.Parse(s.Trim(), If(culture, System.Globalization.CultureInfo.InvariantCulture)) * 1000, MidpointRounding.AwayFromZero))
        Catch
            Return 0L
        End Try
    End Function

    Private Function MergeSilentClips(silentClips As List(Of String())) As List(Of Long())
        Dim merged As New List(Of Long())
        If silentClips Is Nothing OrElse silentClips.Count = 0 Then Return merged
        ' Fields 1 and 2 of each clip row are its start and end in seconds. Ranges with zero or
        ' negative length are dropped, and the rest are sorted by start.
        Dim sorted = (From c In silentClips Select p = New Long() {ParseToMs(c(1), System.Globalization.CultureInfo.CurrentCulture), ParseToMs(c(2), System.Globalization.CultureInfo.CurrentCulture)} Where p(1) > p(0) Order By p(0)).ToList()
        For Each p In sorted
            ' Ranges that overlap or touch are joined. For example, [1000,3000] and [2500,4000]
            ' become [1000,4000], while a later [5000,6000] stays separate.
            If merged.Count > 0 AndAlso p(0) <= merged(merged.Count - 1)(1) Then
                If p(1) > merged(merged.Count - 1)(1) Then merged(merged.Count - 1)(1) = p(1)
            Else
                merged.Add(New Long() {p(0), p(1)})
            End If
        Next
        Return merged
    End Function

    ''' <summary>
    ''' Needs the sorted list of separate ranges that MergeSilentClips returns. Example with
    ''' [1000,4000] and [5000,6000] at t=5500: 3000 plus 500 gives 3500 removed, so the new time is
    ''' 2000.
    ''' </summary>
    Private Function GetRemovedMsBefore(tMs As Long, mergedSilent As List(Of Long())) As Long
        Dim removed As Long = 0
        For Each p In mergedSilent
            ' A range that contains tMs counts only its part before tMs. The loop stops at the
            ' first range that starts at or after tMs.
            If p(1) <= tMs Then removed += (p(1) - p(0)) Else If p(0) >= tMs Then Exit For Else removed += (tMs - p(0))
        Next
        Return removed
    End Function

    Private Function UsingClip(ClipList As List(Of String())) As Boolean
        If SubTitleStr Is Nothing OrElse SubTitleStr.Count = 0 Then Return False
        If ClipList Is Nothing OrElse ClipList.Count = 0 Then Return False
        SubTitleStr_New = New List(Of String())
        ' Only clip rows whose field 0 is "0" are treated as silent and cut out. Other rows do not
        ' change the times.
        Dim mergedSilent = MergeSilentClips((From x In ClipList Where x(0).Trim() = "0").ToList())
        If mergedSilent.Count = 0 Then
            echo("UsingClip False 没有需要剪掉的无声片段")
            Return False
        End If
        For Each sub1 In SubTitleStr
            Dim tS = ParseToMs(sub1(1))
            Dim tE = ParseToMs(sub1(2))
            ' A subtitle that lies wholly inside one silent range ends up with n1 equal to n2. For
            ' example, 2000 to 3500 inside [1000,4000] maps to 1000 to 1000 and is then dropped.
            Dim n1 = tS - GetRemovedMsBefore(tS, mergedSilent)
            Dim n2 = tE - GetRemovedMsBefore(tE, mergedSilent)
            ' Keeps both times non-negative.
            If n1 < 0 Then n1 = 0
            If n2 < 0 Then n2 = 0
            If n2 > n1 Then SubTitleStr_New.Add(New String() {"", n1.ToString(System.Globalization.CultureInfo.InvariantCulture), n2.ToString(System.Globalization.CultureInfo.InvariantCulture), sub1(3)})
        Next

        ' Numbers the rows from 1 after the drops, so the output numbering has no gaps.
        For i = 0 To SubTitleStr_New.Count - 1
            SubTitleStr_New(i)(0) = (i + 1).ToString()
        Next

        Dim totalRemoved As Long = 0
        For Each p In mergedSilent
            totalRemoved += (p(1) - p(0))
        Next

        Dim prevEnd As Long = -1
        Dim anomalyCount As Integer = 0
        ' Overlapping or empty entries are only logged. They are still written, and the result
        ' stays True.
        For Each sub1 In SubTitleStr_New
            Dim actualStart As Long = Long.Parse(sub1(1), System.Globalization.CultureInfo.InvariantCulture)
            Dim actualEnd As Long = Long.Parse(sub1(2), System.Globalization.CultureInfo.InvariantCulture)

            If actualEnd <= actualStart OrElse actualStart < prevEnd Then
                anomalyCount += 1
                echo("校验警告 字幕#" & sub1(0) & " 时间异常: " & actualStart & "ms -> " & actualEnd & "ms")
            End If
            prevEnd = actualEnd
        Next

        echo("UsingClip 校验: 无声段 " & mergedSilent.Count & " 个, 共剪掉 " & totalRemoved & "ms, 保留字幕 " & SubTitleStr_New.Count & " 条, 异常 " & anomalyCount & " 条")
        Return True
    End Function

    Private Function MsToSrtTime(msStr As String) As String
        Try
            Dim totalMs As Long = Long.Parse(msStr.Trim(), System.Globalization.CultureInfo.InvariantCulture)
            If totalMs < 0 Then totalMs = 0
            ' Example: "3723045" gives 01:02:03,045. A value of 100 hours or more simply prints
            ' more hour digits. Unparsable text gives zero.
            Dim h As Long = totalMs \ 3600000
            Dim m As Long = (totalMs Mod 3600000) \ 60000
            Dim s As Long = (totalMs Mod 60000) \ 1000
            Dim ms As Long = totalMs Mod 1000
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:D2}:{1:D2}:{2:D2},{3:D3}", h, m, s, ms)
        Catch
            Return "00:00:00,000"
        End Try
    End Function

    Public Sub WriteForSrt()
        Dim outDir = System.IO.Path.GetDirectoryName(SW_LinkSubtitle_Path)
        ' The output sits beside the source with an "galsaren_" prefix, replacing any earlier file of
        ' that name.
        Dim outFileName = "galsaren_" & System.IO.Path.GetFileNameWithoutExtension(SW_LinkSubtitle_Path) & ".srt"
        Dim outFilePath = System.IO.Path.Combine(outDir, outFileName)
        ' Nothing is written when no subtitles remain.
        If SubTitleStr_New Is Nothing OrElse SubTitleStr_New.Count = 0 Then
            Return
        End If
        Dim lines As New List(Of String)()
        For i = 0 To SubTitleStr_New.Count - 1
            Dim sub1 As String() = SubTitleStr_New(i)
            Dim idx As String = sub1(0)
            Dim tBegStr As String = MsToSrtTime(sub1(1))
            Dim tEndStr As String = MsToSrtTime(sub1(2))
            Dim content As String = sub1(3)
            lines.Add(idx)
            lines.Add(tBegStr & " --> " & tEndStr)
            ' A subtitle with empty text produces no text line, only its index and time lines.
            If Not String.IsNullOrEmpty(content) Then lines.Add(content)
            ' A blank line goes between blocks but not after the last one.
            If i < SubTitleStr_New.Count - 1 Then lines.Add("")
        Next

        ' Written as UTF-8 without a byte order mark, with CRLF line ends and a final line break.
        System.IO.File.WriteAllText(outFilePath, String.Join(vbCrLf, lines) & vbCrLf, New System.Text.UTF8Encoding(False))
    End Sub
End Module
