Imports System.IO
Imports System.Threading
Imports GaldeLio.AudioMonitorCore5
Imports NAudio.Wave
Imports Xunit

''' <summary>The line-in monitor, on the stand-in sound card whose input is the WAV file in LINEIN_WAV</summary>
Public Class AudioMonitorLineInTests
    Implements IDisposable

    Private ReadOnly _Settings As New AudioMonitorSettings With {
        .UseShareTcpPort = False, .LevelUpdateInterval = TimeSpan.FromMilliseconds(50), .SilenceLengthStart = TimeSpan.FromSeconds(1)}

    ''' <summary>300 ms of a 1 kHz tone, the left channel at half scale and the right at a quarter</summary>
    Private Shared Function WriteTone() As String
        ' A new name on each call, so tests that run side by side never share a file.
        Dim file = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".wav")
        ' The file is 16-bit stereo PCM. WriteSample scales each float into that format and takes
        ' the channels interleaved, left then right.
        Using writer As New WaveFileWriter(file, New WaveFormat(44100, 2))
            ' n runs from 0 to 13230, which is 13231 frames, or about 300 ms at 44100 Hz.
            For n = 0 To 44100 * 3 \ 10
                ' The sine peaks near 1, so the left channel peaks near 0.5 (level 50) and the
                ' right near 0.25 (level 25).
                Dim sample = Math.Sin(2 * Math.PI * 1000 * n / 44100)
                writer.WriteSample(CSng(sample / 2))
                writer.WriteSample(CSng(sample / 4))
            Next
        End Using
        Return file
    End Function

    <Fact>
    Public Sub LevelsFollowTheInputsPeaksThenSilence()
        Environment.SetEnvironmentVariable("LINEIN_WAV", WriteTone())
        Dim monitor As New AudioMonitorLineIn(_Settings)
        Dim levels As New List(Of Double())
        AddHandler monitor.LevelsChanged, Sub(sender, e) levels.Add({e.Levels.LeftLevel, e.Levels.RightLevel})

        Assert.True(monitor.Startup())
        Assert.True(WaitUntil(Function() levels.Count > 0))
        ' A precision of 0 rounds both values to whole numbers, so any level from 49.5 to 50.5
        ' passes.
        Assert.Equal(50, levels(0)(0), 0)
        Assert.Equal(25, levels(0)(1), 0)
        Assert.True(WaitUntil(Function() monitor.IsSilent))

        Assert.True(monitor.Shutdown())
        Dim count = levels.Count
        ' 200 ms is four of the 50 ms LevelUpdateInterval set above, so any event raised after
        ' Shutdown would show up in the count.
        Thread.Sleep(200)
        Assert.Equal(count, levels.Count)
    End Sub

    <Fact>
    Public Sub StartupIsFalseWithNoInputDevice()
        ' With no file named, DeviceCount is 0, so Startup has no input device.
        Environment.SetEnvironmentVariable("LINEIN_WAV", Nothing)
        Assert.False(New AudioMonitorLineIn(_Settings).Startup())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The variable is process-wide, so it is cleared after each test and the next test starts
        ' with no device.
        Environment.SetEnvironmentVariable("LINEIN_WAV", Nothing)
    End Sub

End Class
