Imports System.IO
Imports System.Xml.Linq

Module Fcpx_XML
    ' Timeline times are whole frames at 30 fps, written as rational seconds (100/3000s a frame).
    Private Const FrameRate As Integer = 30

    ''' <summary>
    ''' Writes a frame count as rational seconds over 3000 without reducing it, so 45 frames give
    ''' "4500/3000s", which is 1.5 s, and 1 frame gives "100/3000s".
    ''' </summary>
    Private Function FcpTime(frames As Long) As String
        Return $"{frames * 100}/3000s"
    End Function

    ''' <summary>
    ''' Writes galsaren_&lt;source name&gt;.fcpxml beside FILEPATH: one asset for the source and a
    ''' timeline whose spine holds the kept spans of the last analysis in order.
    ''' </summary>
    Public Sub OutputXML()
        Dim name As String = Path.GetFileNameWithoutExtension(FILEPATH)
        ' Only the file extension decides whether the asset claims video, and the match ignores
        ' case; any other extension gets hasVideo "0".
        Dim hasVideo As Boolean = {".mp4", ".avi", ".mov", ".mkv", ".wmv", ".flv"}.Contains(Path.GetExtension(FILEPATH).ToLowerInvariant())
        Dim spine As New XElement("spine")
        Dim offset As Long = 0
        ' Each end of a span is rounded to a frame on its own. With kept spans {0, 1.15} and
        ' {2.848, 4}, 34.5 rounds to even 34 and 85.44 to 85, giving durations of 34 and 35
        ' frames.
        For Each span In tool_ffmpeg.KeptSpans(clipList)
            Dim startFrame As Long = Math.Round(span(0) * FrameRate)
            Dim duration As Long = Math.Round(span(1) * FrameRate) - startFrame
            ' A span shorter than about half a frame can round to no length. It is skipped, so no
            ' empty clip is written and the offset does not move.
            If duration <= 0 Then Continue For
            spine.Add(New XElement("asset-clip",
                New XAttribute("ref", "r2"), New XAttribute("name", name),
                New XAttribute("offset", FcpTime(offset)), New XAttribute("start", FcpTime(startFrame)),
                New XAttribute("duration", FcpTime(duration))))
            ' The offset adds up so each clip starts where the last one ended on the timeline; its
            ' final value becomes the sequence duration.
            offset += duration
        Next
        ' The asset covers the whole source: the sample count divided by Samp_Rate, turned into
        ' frames.
        Dim sourceFrames As Long = Math.Round(waveDataSingle.Count / Samp_Rate * FrameRate)

        ' Every asset-clip refers to asset r2 through its ref attribute. The asset and the
        ' sequence share format r1, whose frame lasts 100/3000 s, that is 1/30 s.
        Dim doc As New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
            New XDocumentType("fcpxml", Nothing, Nothing, Nothing),
            New XElement("fcpxml", New XAttribute("version", "1.8"),
                New XElement("resources",
                    New XElement("format", New XAttribute("id", "r1"), New XAttribute("frameDuration", FcpTime(1)),
                        New XAttribute("width", "1920"), New XAttribute("height", "1080")),
                    New XElement("asset", New XAttribute("id", "r2"), New XAttribute("name", name),
                        New XAttribute("src", New Uri(FILEPATH).AbsoluteUri), New XAttribute("start", "0s"),
                        New XAttribute("duration", FcpTime(sourceFrames)), New XAttribute("hasAudio", "1"),
                        New XAttribute("hasVideo", If(hasVideo, "1", "0")), New XAttribute("format", "r1"))),
                New XElement("library",
                    New XElement("event", New XAttribute("name", MeTitle),
                        New XElement("project", New XAttribute("name", "galsaren_" & name),
                            New XElement("sequence", New XAttribute("format", "r1"), New XAttribute("duration", FcpTime(offset)),
                                New XAttribute("tcStart", "0s"), New XAttribute("tcFormat", "NDF"), spine))))))

        ' The file is written beside the source, and Save replaces any earlier file of the same
        ' name.
        Dim xmlPath As String = Path.Combine(Path.GetDirectoryName(FILEPATH), "galsaren_" & name & ".fcpxml")
        doc.Save(xmlPath)
        echo("Fcpx_XML - OutputXML: " & xmlPath)
    End Sub
End Module
