' Plays sound effects and background music through the Windows MCI string interface in winmm.dll.
' Each opened file gets a string alias, and two Hashtables map each alias to whether its file
' existed. An effect is opened as six aliases, name0 to name5, so one sound can overlap itself; a
' play uses the first copy that is stopped. Music has one alias per track. PlayBgm and
' PlayResultJingle only set nextBgmIndex and fadeCount; UpdateBgm must be called repeatedly to
' fade, switch tracks and restart a track that has run out.
Imports System.IO
Imports System.Text

Partial Module AudioPlayer
    ''' <summary>
    ''' Keys are effect aliases, name plus a digit 0 to 5, and values are Booleans for whether the
    ''' file existed. A missing file leaves only name0, set to False.
    ''' </summary>
    Private effectTable As Hashtable
    ''' <summary>
    ''' Maps each music alias to whether its file existed when OpenMusic ran.
    ''' </summary>
    Private musicTable As Hashtable
    ''' <summary>
    ''' Maps a BGM index to a track number. The alias is "BGM_" plus the number padded to two
    ''' digits, so 3 gives "BGM_03" and 12 gives "BGM_12".
    ''' </summary>
    Public BgmTracks As Integer()

    ''' <summary>
    ''' Auto marshals the strings as Unicode on current Windows. Every call in this module discards
    ''' the returned MCI error code.
    ''' </summary>
    Private Declare Auto Function mciSendString Lib "winmm.dll" (ByVal command As String, ByVal returnString As StringBuilder, ByVal returnLength As Integer, ByVal callback As IntPtr) As Integer

    Private currentTrackName As String = ""
    ''' <summary>
    ''' Index into BgmTracks of the track UpdateBgm keeps playing. A value of -1, or any index
    ''' outside BgmTracks, means no track.
    ''' </summary>
    Private currentBgmIndex As Integer = -1
    ''' <summary>
    ''' Index UpdateBgm moves to once fadeCount reaches 0. While it differs from currentBgmIndex, a
    ''' switch is pending.
    ''' </summary>
    Private nextBgmIndex As Integer = -1
    ''' <summary>
    ''' Fade steps still left before the switch. PlayBgm sets it to 60, PlayResultJingle sets it to
    ''' 0, and UpdateBgm counts it down.
    ''' </summary>
    Private fadeCount As Integer = 0

    '効果音を開く
    Public Sub OpenEffect(ByVal name As String, ByVal filePath As String, ByVal volume As Integer)
        ' The table is created on the first call. Later calls test for name0, so opening the same
        ' name again does nothing, even with a different file.
        If effectTable Is Nothing Then
            effectTable = New Hashtable
        ElseIf effectTable.ContainsKey(name & "0") Then
            Exit Sub
        End If
        Dim exists As Boolean = File.Exists(filePath)
        Dim command As String
        ' Six aliases let up to six copies of one sound play at once. When the file is missing,
        ' only name0 is added, as False, and the loop ends before any MCI call.
        For i As Integer = 0 To 5
            effectTable.Add(name & i.ToString, exists)
            If Not exists Then
                Exit For
            End If
            command = "open """ & filePath & """ type MPEGVideo alias " & name & i.ToString
            mciSendString(command, Nothing, 0, IntPtr.Zero)
            ' A volume outside 0 to 100 becomes 100. For example, 150 is sent as setaudio 1000.
            If volume < 0 OrElse 100 < volume Then
                volume = 100
            End If
            SetVolume(name & i.ToString, volume)
        Next
    End Sub

    '効果音を再生
    Public Sub PlayEffect(ByVal name As String)
        ' A session SE volume of 0 skips every effect without any MCI call.
        If GlobalData.ActiveSession.SeVolume = 0 Then
            Exit Sub
        End If
        Dim command As String
        Dim status As StringBuilder
        ' effectTable exists only after the first OpenEffect, so this lookup needs at least one
        ' effect to have been opened. A name that was never opened plays nothing.
        If effectTable.ContainsKey(name & "0") Then
            If Not CBool(effectTable(name & "0")) Then
                Exit Sub
            End If
            status = New StringBuilder
            ' The first copy whose mode is "stopped" is restarted from the beginning. If all six
            ' are busy, this request is dropped.
            For i As Integer = 0 To 5
                command = "status " & name & i.ToString & " mode"
                mciSendString(command, status, 255, IntPtr.Zero)
                If status.ToString.CompareTo("stopped") = 0 Then
                    command = "play " & name & i.ToString & " from 0"
                    mciSendString(command, Nothing, 0, IntPtr.Zero)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only stops the track; it stays open and registered. If it is the current BGM, the next
    ''' UpdateBgm finds it stopped and plays it again from the start.
    ''' </summary>
    Public Sub StopMusic(ByVal name As String)
        If musicTable IsNot Nothing Then
            If Not musicTable.ContainsKey(name) Then
                Exit Sub
            End If
            Dim command As String = "stop " & name
            mciSendString(command, Nothing, 0, IntPtr.Zero)
        End If
    End Sub

    ''' <summary>
    ''' Stops the track at currentBgmIndex but leaves the index unchanged. With no valid current
    ''' index, or an alias that was never opened, it does nothing.
    ''' </summary>
    Public Sub StopBgm()
        If currentBgmIndex >= 0 AndAlso BgmTracks.Length > currentBgmIndex Then
            Dim name As String = "BGM_" & BgmTracks(currentBgmIndex).ToString.PadLeft(2, "0"c)
            If musicTable IsNot Nothing Then
                If Not musicTable.ContainsKey(name) Then
                    Exit Sub
                End If
                Dim command As String = "stop " & name
                mciSendString(command, Nothing, 0, IntPtr.Zero)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same volume goes to every alias in both tables, without the 0 to 100 clamp used when
    ''' opening.
    ''' </summary>
    Public Sub SetAllVolume(ByVal volume As Integer)
        If effectTable IsNot Nothing AndAlso effectTable.Count > 0 Then
            For Each entry As DictionaryEntry In effectTable
                SetVolume(entry.Key.ToString, volume)
            Next
        End If
        If musicTable IsNot Nothing AndAlso musicTable.Count > 0 Then
            For Each entry As DictionaryEntry In musicTable
                SetVolume(entry.Key.ToString, volume)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets effects to the session SeVolume and music to BgmVolume. During a fade, this raises the
    ''' fading track to full volume until the next UpdateBgm step lowers it again.
    ''' </summary>
    Public Sub ApplyVolumes()
        If effectTable IsNot Nothing AndAlso effectTable.Count > 0 Then
            For Each entry As DictionaryEntry In effectTable
                SetVolume(entry.Key.ToString, GlobalData.ActiveSession.SeVolume)
            Next
        End If
        If musicTable IsNot Nothing AndAlso musicTable.Count > 0 Then
            For Each entry As DictionaryEntry In musicTable
                SetVolume(entry.Key.ToString, GlobalData.ActiveSession.BgmVolume)
            Next
        End If
    End Sub

    Public Sub SetEffectVolume(ByVal volume As Integer)
        If effectTable IsNot Nothing AndAlso effectTable.Count > 0 Then
            For Each entry As DictionaryEntry In effectTable
                SetVolume(entry.Key.ToString, volume)
            Next
        End If
    End Sub

    Public Sub SetMusicVolume(ByVal volume As Integer)
        If musicTable IsNot Nothing AndAlso musicTable.Count > 0 Then
            For Each entry As DictionaryEntry In musicTable
                SetVolume(entry.Key.ToString, volume)
            Next
        End If
    End Sub

    '効果音をすべて閉じる
    Public Sub CloseAllEffects()
        ' Only aliases whose file existed are closed. The table is then emptied, so the same names
        ' can be opened again.
        Dim keys As ArrayList
        Dim command As String
        If effectTable IsNot Nothing Then
            If effectTable.Count = 0 Then
                Exit Sub
            End If
            keys = New ArrayList
            ' Keys are gathered here and removed after the loop, because removing entries from a
            ' Hashtable while enumerating it throws InvalidOperationException.
            For Each entry As DictionaryEntry In effectTable
                If CBool(effectTable(entry.Key.ToString)) Then
                    command = "close " & entry.Key.ToString
                    mciSendString(command, Nothing, 0, IntPtr.Zero)
                End If
                keys.Add(entry.Key.ToString)
            Next
            For Each key As String In keys
                effectTable.Remove(key)
            Next
        End If
    End Sub

    'BGMの切り替え・フェード
    Public Sub UpdateBgm()
        ' After PlayBgm, each call lowers fadeCount by one and sets the volume. Call 60 reaches
        ' fadeCount 0 at volume 0, and call 61 takes the switch branch.
        If currentBgmIndex <> nextBgmIndex Then
            If fadeCount = 0 Then
                ' The faded track is stopped whatever comes next, so GetPlayingCount no longer
                ' counts it. An out-of-range next index, such as -1, starts no new track.
                StopBgm()
                If nextBgmIndex >= 0 AndAlso nextBgmIndex < BgmTracks.Length Then
                    ' The new track goes back to full BgmVolume, because an earlier fade may have
                    ' left this same alias at 0.
                    SetVolume("BGM_" & BgmTracks(nextBgmIndex).ToString.PadLeft(2, "0"c), GlobalData.ActiveSession.BgmVolume)
                End If
                ' Making the indexes equal ends the switch. The PlayMusic call below starts the
                ' new track during this same call.
                currentBgmIndex = nextBgmIndex
            ElseIf fadeCount <= 60 Then
                fadeCount -= 1
                If currentBgmIndex >= 0 AndAlso currentBgmIndex < BgmTracks.Length Then
                    ' For example, with BgmVolume 60 and fadeCount 45 after the decrement, 60 / 60
                    ' * 45 = 45, sent as 450. Convert.ToInt32 rounds halves to even, so 50 / 60 *
                    ' 3 = 2.5 gives 2.
                    SetVolume("BGM_" & BgmTracks(currentBgmIndex).ToString.PadLeft(2, "0"c), Convert.ToInt32(GlobalData.ActiveSession.BgmVolume / 60 * fadeCount))
                Else
                    ' With no current track to fade, such as at start-up with -1, the fade is
                    ' skipped and the next call switches at once.
                    fadeCount = 0
                End If
            End If
        End If
        ' This runs on every call, so a current track that MCI reports as stopped restarts from 0
        ' and loops.
        If currentBgmIndex >= 0 AndAlso currentBgmIndex < BgmTracks.Length Then
            PlayMusic("BGM_" & BgmTracks(currentBgmIndex).ToString.PadLeft(2, "0"c))
        End If
    End Sub

    ''' <summary>
    ''' Volume is 0 to 100 as in the settings. MCI's MPEGVideo scale is 0 to 1000, so it is sent times 10.
    ''' </summary>
    Private Sub SetVolume(ByVal name As String, ByVal volume As Integer)
        Dim command As String = "setaudio " & name & " volume to " & (volume * 10).ToString
        mciSendString(command, Nothing, 0, IntPtr.Zero)
    End Sub

    'BGMを開く
    Public Sub OpenMusic(ByVal name As String, ByVal filePath As String, ByVal volume As Integer)
        ' Follows the same rules as OpenEffect, with one alias: a name already in the table is
        ' ignored.
        If musicTable Is Nothing Then
            musicTable = New Hashtable
        ElseIf musicTable.ContainsKey(name) Then
            Exit Sub
        End If
        ' As with effects, a missing file is recorded as False and never sent to MCI.
        Dim exists As Boolean = File.Exists(filePath)
        musicTable.Add(name, exists)
        If Not exists Then
            Exit Sub
        End If
        Dim command As String = "open """ & filePath & """ type MPEGVideo alias " & name
        mciSendString(command, Nothing, 0, IntPtr.Zero)
        ' Applies the same clamp as for effects: outside 0 to 100 becomes 100.
        If volume < 0 OrElse 100 < volume Then
            volume = 100
        End If
        SetVolume(name, volume)
    End Sub

    'BGMをすべて止めて閉じる
    Public Sub CloseAllMusic()
        ' Tracks whose file existed are stopped and then closed. currentBgmIndex is left
        ' unchanged, so UpdateBgm does nothing until that track is opened again.
        If musicTable IsNot Nothing Then
            For Each entry As DictionaryEntry In musicTable
                If CBool(entry.Value) Then
                    mciSendString("stop " & entry.Key.ToString, Nothing, 0, IntPtr.Zero)
                    mciSendString("close " & entry.Key.ToString, Nothing, 0, IntPtr.Zero)
                End If
            Next
            musicTable.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Asks UpdateBgm for track index of BgmTracks. The current track fades over the next 60 calls
    ''' first. An index outside BgmTracks, such as -1 or -3, fades to silence and stops the track.
    ''' </summary>
    Public Sub PlayBgm(ByVal index As Integer)
        ' Requesting the index already current has no audible effect, because UpdateBgm only fades
        ' when the two indexes differ.
        nextBgmIndex = index
        fadeCount = 60
    End Sub

    ''' <summary>
    ''' Result jingle, 1 for a win and 2 for a loss: track index of BgmTracks starts on the next
    ''' UpdateBgm without a fade, after the current track is stopped.
    ''' </summary>
    Public Sub PlayResultJingle(ByVal index As Integer)
        ' If the index equals the current one, the stopped track is simply restarted from 0 by
        ' UpdateBgm's PlayMusic call.
        StopBgm()
        nextBgmIndex = index
        fadeCount = 0
    End Sub

    ''' <summary>
    ''' Called by UpdateBgm for the current track, so a track that has run out starts again.
    ''' </summary>
    Private Sub PlayMusic(ByVal name As String)
        ' Unknown aliases, and aliases whose file was missing, are ignored.
        If musicTable Is Nothing OrElse Not musicTable.ContainsKey(name) OrElse Not CBool(musicTable(name)) Then
            Exit Sub
        End If
        Dim status As New StringBuilder(255)
        mciSendString("status " & name & " mode", status, 255, IntPtr.Zero)
        ' Only the "stopped" mode triggers a play. A "playing" or "paused" track is left as it is.
        If status.ToString.CompareTo("stopped") = 0 Then
            mciSendString("play " & name & " from 0", Nothing, 0, IntPtr.Zero)
        End If
    End Sub

    ''' <summary>
    ''' Number of opened music tracks that are playing. Screens wait for 0, which comes once a fade
    ''' to silence has stopped the track.
    ''' </summary>
    Public Function GetPlayingCount() As Integer
        Dim count As Integer = 0
        If musicTable IsNot Nothing Then
            ' One buffer is reused for each status query. Each call overwrites it, and its
            ' capacity matches the 255 passed as the return length.
            Dim status As New StringBuilder(255)
            For Each entry As DictionaryEntry In musicTable
                If CBool(entry.Value) Then
                    mciSendString("status " & entry.Key.ToString & " mode", status, 255, IntPtr.Zero)
                    ' Only the "playing" mode is counted; other modes are not.
                    If status.ToString.CompareTo("playing") = 0 Then
                        count += 1
                    End If
                End If
            Next
        End If
        Return count
    End Function
End Module
