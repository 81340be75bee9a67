Imports System.Globalization
Imports System.IO
Imports Xunit

' The modules share their state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Inputs the tests make: media files through ffmpeg's lavfi sources, and waveforms as
''' GetAudioWaveform returns them.
''' </summary>
Module Media
    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "lorravex-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Public Function Run(exe As String, args As String) As String
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Dim text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>1 s of tone, 2 s of silence, 1 s of tone.</summary>
    Public Function ToneSilenceTone(dir As String, name As String) As String
        Dim file As String = Path.Combine(dir, name)
        Run("ffmpeg", "-v error -y -f lavfi -i sine=f=1000:d=1 -f lavfi -i anullsrc=r=44100:cl=mono:d=2 -f lavfi -i sine=f=1000:d=1 " &
            $"-filter_complex [0][1][2]concat=n=3:v=0:a=1 ""{file}""")
        Return file
    End Function

    ''' <summary>Makes name the locale of this and every later thread, as on a machine set to it; returns the one before.</summary>
    Public Function SetCulture(name As String) As String
        Dim before As String = CultureInfo.CurrentCulture.Name
        CultureInfo.CurrentCulture = New CultureInfo(name)
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.CurrentCulture
        Return before
    End Function

    Public Function Probe(file As String, entry As String) As String
        Return Run("ffprobe", $"-v error -show_entries {entry} -of csv=p=0 ""{file}""").Trim()
    End Function

    ''' <summary>The same shape as a waveform at Samp_Rate: 1 s at 0.5, 2 s of zeros, 1 s at 0.5.</summary>
    Public Sub LoadToneSilenceTone()
        Dim second As Integer = common.Samp_Rate
        tool_ffmpeg.waveDataSingle = Enumerable.Repeat(0.5F, second).Concat(Enumerable.Repeat(0F, 2 * second)).Concat(Enumerable.Repeat(0.5F, second)).ToList()
        common.int_time = 0.3
        common.min_volume = -32
        common.clipList.Clear()
    End Sub
End Module
