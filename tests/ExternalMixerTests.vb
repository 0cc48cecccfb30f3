Imports System.Threading
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Multimedia5
Imports Xunit

''' <summary>Levels pushed by an external mixer, and the silence detection every monitor shares</summary>
Public Class ExternalMixerTests

    ''' <summary>
    ''' Both silence lengths are one second, so sleeps of about 1.1 s cross them and sleeps of 0.6 s
    ''' do not. xUnit builds a new instance for each test, so each test gets its own monitor and
    ''' lists.
    ''' </summary>
    Private ReadOnly _Monitor As New AudioMonitorExternalMixer(New AudioMonitorSettings With {
        .SilenceLengthStart = TimeSpan.FromSeconds(1), .SilenceLengthEnd = TimeSpan.FromSeconds(1)})
    ''' <summary>
    ''' The handlers added in the constructor append every event argument here in the order raised,
    ''' so a test can check both the order and the count.
    ''' </summary>
    Private ReadOnly _Levels As New List(Of LevelsStructure)
    Private ReadOnly _SilentChanges As New List(Of Boolean)

    Public Sub New()
        AddHandler _Monitor.LevelsChanged, Sub(sender, e) _Levels.Add(e.Levels)
        AddHandler _Monitor.IsSilentChanged, Sub(sender, e) _SilentChanges.Add(e.IsSilent)
    End Sub

    Private Sub SetLevel(level As Double)
        ' Forcing each update bypasses the 75 ms limit on forwarded updates, so every call raises
        ' LevelsChanged.
        _Monitor.SetLevels(New LevelsStructure(level, level), True)
    End Sub

    <Fact>
    Public Sub SetLevelsForwardsOneUpdatePer75MsUnlessForcedAndClampsThem()
        ' Traced: (150,-5) goes out limited to (100,0); (30,30) comes within 75 ms and is dropped;
        ' the forced (40,40) goes out; (45,45) is dropped. After 100 ms, (60,60) goes out, giving
        ' three events.
        _Monitor.SetLevels(New LevelsStructure(150, -5))
        _Monitor.SetLevels(New LevelsStructure(30, 30))
        _Monitor.SetLevels(New LevelsStructure(40, 40), True)
        _Monitor.SetLevels(New LevelsStructure(45, 45))
        Thread.Sleep(100)
        _Monitor.SetLevels(New LevelsStructure(60, 60))

        Assert.Equal({New LevelsStructure(100, 0), New LevelsStructure(40, 40), New LevelsStructure(60, 60)}, _Levels)
        ' Levels holds the last forwarded value.
        Assert.Equal(New LevelsStructure(60, 60), _Monitor.Levels)
    End Sub

    <Fact>
    Public Sub SilenceStartsAndEndsAfterTheirLengths()
        ' A quiet level of 2 that lasts past the one-second start length. The second quiet call,
        ' 1.1 s later, is the one the test expects to find the monitor silent.
        SetLevel(2)
        Thread.Sleep(1100)
        Dim beforeSilence = Date.UtcNow
        SetLevel(2)
        Assert.True(_Monitor.IsSilent)
        Assert.True(_Monitor.LastSilenceStartUtc >= beforeSilence)

        ' Sound ends the silence once it has lasted SilenceLengthEnd without a quiet break
        SetLevel(50)
        ' A quiet 2 after 600 ms of sound breaks the sound, and the sound is timed again from the
        ' next 50. After another 600 ms it is still silent; 500 ms more makes 1.1 s, which ends
        ' the silence.
        Thread.Sleep(600)
        SetLevel(2)
        SetLevel(50)
        Thread.Sleep(600)
        SetLevel(50)
        Assert.True(_Monitor.IsSilent)
        Thread.Sleep(500)
        SetLevel(50)
        Assert.False(_Monitor.IsSilent)
        Assert.True(_Monitor.LastSilenceEndUtc >= _Monitor.LastSilenceStartUtc)
        ' Exactly one start and one end were raised. The seven forced calls above each raised a
        ' LevelsChanged.
        Assert.Equal({True, False}, _SilentChanges)
        Assert.Equal(7, _Levels.Count)
    End Sub

    <Fact>
    Public Sub AShorterQuietSpellRaisesNothing()
        ' The quiet spells of 600 ms are split by 600 ms of sound. Timed from the first spell, the
        ' gap would total 1.8 s; timed from its own start, each spell stays under a second, so
        ' nothing is raised.
        SetLevel(2)
        Thread.Sleep(600)
        SetLevel(50)
        Thread.Sleep(600)
        ' Quiet again: timed from its own start, not from the first spell's
        SetLevel(2)
        Thread.Sleep(600)
        SetLevel(2)
        Assert.False(_Monitor.IsSilent)
        Assert.Empty(_SilentChanges)
    End Sub

End Class
