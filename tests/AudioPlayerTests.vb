Imports System.IO

''' <summary>
''' AudioPlayer through the winmm stand-in (stubs/winmm, mapped by Battle.exe.config under Mono).
''' The stand-in logs each MCI command to the file named by WINMM_LOG, and its alias state
''' (playing for the WAV's length) answers GetPlayingCount.
''' </summary>
Public Class AudioPlayerTests
    Inherits GameStateTest

    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly logPath As String = Path.Combine(folder, "mci.log")

    Public Sub New()
        Environment.SetEnvironmentVariable("WINMM_LOG", logPath)
        GlobalData.ActiveSession.BgmVolume = 60
    End Sub

    Public Overrides Sub Dispose()
        Environment.SetEnvironmentVariable("WINMM_LOG", Nothing)
        Directory.Delete(folder, True)
        MyBase.Dispose()
    End Sub

    ''' <summary>8 kHz 8-bit mono WAV of the given length, as the placeholder sounds are.</summary>
    Private Function MakeWav(ByVal name As String, ByVal ms As Integer) As String
        Dim file As String = Path.Combine(folder, name & ".sgs")
        Dim size As Integer = ms * 8
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + size) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000)
            w.Write(CShort(1)) : w.Write(CShort(8))
            w.Write("data".ToCharArray()) : w.Write(size) : w.Write(New Byte(size - 1) {})
        End Using
        Return file
    End Function

    ''' <summary>Opens the tracks as a screen does and leaves track 0 playing.</summary>
    Private Sub StartScreen(ByVal ms As Integer, ByVal ParamArray numbers As Integer())
        ' Whatever the last test left, -1 ends it while no track is open (a track left current
        ' would otherwise start the new list's first one); that one then starts without a fade.
        AudioPlayer.CloseAllMusic()
        AudioPlayer.BgmTracks = numbers
        AudioPlayer.PlayBgm(-1)
        Frames(62)
        For Each n As Integer In numbers
            Dim file As String = MakeWav("BGM_" & n.ToString.PadLeft(2, "0"c), ms)
            AudioPlayer.OpenMusic(Path.GetFileNameWithoutExtension(file), file, GlobalData.ActiveSession.BgmVolume)
        Next
        AudioPlayer.PlayBgm(0)
        Frames(2)
    End Sub

    Private Sub Frames(ByVal count As Integer)
        For i As Integer = 1 To count
            AudioPlayer.UpdateBgm()
        Next
    End Sub

    Private Function LogLines() As String()
        If Not File.Exists(logPath) Then Return New String() {}
        ' Each line is "<ms> <command> => <result>[ "<answer>"]"; the time is dropped.
        Return Array.ConvertAll(File.ReadAllLines(logPath), Function(l) l.Trim().Substring(l.Trim().IndexOf(" "c) + 1))
    End Function

    <Fact>
    Public Sub TitleMusicPlaysThenFadeToSilenceStopsIt()
        StartScreen(5000, 7)
        Dim lines As String() = LogLines()
        Assert.Contains("open """ & Path.Combine(folder, "BGM_07.sgs") & """ type MPEGVideo alias BGM_07 => 0", lines)
        Assert.Contains("setaudio BGM_07 volume to 600 => 0", lines)
        Assert.Contains("play BGM_07 from 0 => 0", lines)
        Assert.Equal(1, AudioPlayer.GetPlayingCount())

        File.Delete(logPath)
        AudioPlayer.PlayBgm(-3)
        Frames(60)
        ' 60 steps from 59/60 down to 0 of BgmVolume, the track still playing.
        Dim volumes As String() = Array.FindAll(LogLines(), Function(l) l.StartsWith("setaudio BGM_07"))
        Assert.Equal(60, volumes.Length)
        Assert.Equal("setaudio BGM_07 volume to 590 => 0", volumes(0))
        Assert.Equal("setaudio BGM_07 volume to 0 => 0", volumes(59))
        Assert.Equal(1, AudioPlayer.GetPlayingCount())
        Frames(1)
        Assert.Contains("stop BGM_07 => 0", LogLines())
        Assert.Equal(0, AudioPlayer.GetPlayingCount())

        ' The map fades out with -3 before a battle, which then asks for -2: silence stays silent.
        File.Delete(logPath)
        AudioPlayer.PlayBgm(-2)
        Frames(3)
        Assert.Empty(LogLines())
        Assert.Equal(0, AudioPlayer.GetPlayingCount())
    End Sub

    <Fact>
    Public Sub SwitchStartsNextTrackAtFullVolumeOnlyAfterTheFade()
        StartScreen(5000, 3, 4)
        File.Delete(logPath)
        AudioPlayer.PlayBgm(1)
        Frames(60)
        Assert.DoesNotContain(LogLines(), Function(l) l.Contains("BGM_04"))
        Frames(1)
        Dim lines As String() = LogLines()
        Assert.Contains("stop BGM_03 => 0", lines)
        Assert.Contains("setaudio BGM_04 volume to 600 => 0", lines)
        Assert.Contains("play BGM_04 from 0 => 0", lines)
        ' The faded track was stopped, so a later fade to silence leaves nothing playing.
        AudioPlayer.PlayBgm(-1)
        Frames(61)
        Assert.Equal(0, AudioPlayer.GetPlayingCount())
    End Sub

    <Fact>
    Public Sub TrackThatRanOutStartsAgainOnTheNextUpdate()
        StartScreen(300, 5)
        Threading.Thread.Sleep(600)
        Assert.Equal(0, AudioPlayer.GetPlayingCount())
        Frames(1)
        Assert.Equal(1, AudioPlayer.GetPlayingCount())
        Assert.Equal(2, Array.FindAll(LogLines(), Function(l) l = "play BGM_05 from 0 => 0").Length)
    End Sub

    <Fact>
    Public Sub ResultJingleStopsTheTrackAndStartsWithoutFade()
        StartScreen(5000, 0, 11, 12)
        File.Delete(logPath)
        AudioPlayer.PlayResultJingle(2)
        Frames(1)
        Dim lines As String() = LogLines()
        Assert.Contains("stop BGM_00 => 0", lines)
        Assert.Contains("play BGM_12 from 0 => 0", lines)
        Assert.Equal(1, AudioPlayer.GetPlayingCount())
    End Sub

    <Fact>
    Public Sub ClosingAllMusicStopsAndClosesEachTrack()
        StartScreen(5000, 2)
        File.Delete(logPath)
        AudioPlayer.CloseAllMusic()
        Dim lines As String() = LogLines()
        Assert.Contains("stop BGM_02 => 0", lines)
        Assert.Contains("close BGM_02 => 0", lines)
        Assert.Equal(0, AudioPlayer.GetPlayingCount())
    End Sub

    <Fact>
    Public Sub MissingMusicFileIsNeitherOpenedNorPlayed()
        AudioPlayer.CloseAllMusic()
        AudioPlayer.OpenMusic("BGM_09", Path.Combine(folder, "BGM_09.sgs"), 100)
        AudioPlayer.BgmTracks = New Integer() {9}
        AudioPlayer.PlayBgm(0)
        Frames(62)
        Assert.DoesNotContain(LogLines(), Function(l) l.StartsWith("open") OrElse l.StartsWith("play BGM_09"))
        Assert.Equal(0, AudioPlayer.GetPlayingCount())
    End Sub
End Class
