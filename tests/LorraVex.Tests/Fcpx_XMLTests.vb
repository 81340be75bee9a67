Imports System.IO
Imports System.Xml.Linq
Imports Xunit

Public Class Fcpx_XMLTests
    ''' <summary>
    ''' Turns a value such as "3400/3000s" into seconds by dropping the trailing s and dividing the
    ''' two parts.
    ''' </summary>
    Private Shared Function Seconds(time As XAttribute) As Double
        Dim parts As String() = time.Value.TrimEnd("s"c).Split("/"c)
        Return CDbl(parts(0)) / CDbl(parts(1))
    End Function

    <Fact>
    Public Sub OutputXML_LaysTheKeptSpansOnTheTimeline()
        Dim dir As String = Media.NewFolder()
        common.FILEPATH = Path.Combine(dir, "take.wav")
        Media.LoadToneSilenceTone()
        ' The analysis fills clipList, which OutputXML reads through KeptSpans.
        common.AsyncCheckWavePoint()
        common.WorkStep = 2

        Fcpx_XML.OutputXML()

        Dim clips = XDocument.Load(Path.Combine(dir, "galsaren_take.fcpxml")).Descendants("spine").Elements("asset-clip").ToList()
        ' The single cut splits the source into exactly two clips.
        Assert.Equal(2, clips.Count)
        ' 4 s less the cut of 1.150 s to 2.848 s, within a frame.
        Assert.InRange(Seconds(clips(0).Attribute("duration")) + Seconds(clips(1).Attribute("duration")), 2.302 - 1 / 30, 2.302 + 1 / 30)
        Assert.Equal(0, Seconds(clips(0).Attribute("offset")))
        ' The second clip begins on the timeline exactly where the first one ends, with no gap.
        Assert.Equal(Seconds(clips(0).Attribute("duration")), Seconds(clips(1).Attribute("offset")))
        ' In source time, the second clip starts at the end of the cut.
        Assert.InRange(Seconds(clips(1).Attribute("start")), 2.848 - 1 / 30, 2.848 + 1 / 30)
    End Sub
End Class
