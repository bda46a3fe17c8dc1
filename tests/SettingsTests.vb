''' <summary>
''' GameSettings2 over an encrypted Setting.sgf, and WindowLayout on a real Form (run under Xvfb).
''' </summary>
Public Class SettingsTests
    Inherits GameStateTest

    ''' <summary>Setting.sgf with the CommonSetting keys and values given, read from disk (WriteSgf).</summary>
    Private Shared Function WriteSettingFile(ByVal ParamArray keyValues() As String) As String
        ' Turns key/value pairs into the flat section, key, value triples WriteSgf takes, all
        ' under CommonSetting. For example, ("Config", "x") becomes CommonSetting, Config, x.
        Dim triples As New List(Of String)
        For i As Integer = 0 To keyValues.Length - 1 Step 2
            triples.AddRange({"CommonSetting", keyValues(i), keyValues(i + 1)})
        Next
        ' The raw file is checked below not to contain the section name, so True here gives an
        ' encrypted file.
        Return WriteSgf("Setting.sgf", True, triples.ToArray())
    End Function

    ''' <summary>
    ''' SettingFilePath is shared, so it is pointed at the file before LoadSettings reads it. The
    ''' form passed in receives the loaded window location.
    ''' </summary>
    Private Shared Function Load(ByVal file As String, ByVal frm As Form) As GameSettings2
        Dim settings As GameSettings2 = Nothing
        GameSettings.SettingFilePath = file
        settings.LoadSettings(frm)
        Return settings
    End Function

    <Fact>
    Public Sub LoadsEncryptedFileAndSavesChangesBack()
        ' Config holds nine comma-separated fields in this order: frame rate, show fps, six speeds
        ' split by /, BGM volume, SE volume, net connect, full screen, window x/y, show events.
        ' The empty fields here read as False.
        Dim file As String = WriteSettingFile(
            "Config", "20,True,1/2/3/4/5/6,70,40,,True,10/20,",
            "TeamComList", "2,0,1", "UnitFidelityList", "5/6,7", "UseUnitNo", "4,2",
            "RankingName", "テスト", "RankingKeyCode", "0123", "UnLockStages", "7,2", "ClearStages", "2")
        Assert.DoesNotContain("CommonSetting", IO.File.ReadAllText(file))

        Using frm As New Form
            Dim settings As GameSettings2 = Load(file, frm)

            Assert.Equal(20, settings.FrameRate)
            Assert.True(settings.ShowFps)
            Assert.Equal(New Integer() {1, 2, 3, 4, 5, 6}, settings.GameSpeeds)
            Assert.Equal(70, settings.BgmVolume)
            Assert.Equal(40, settings.SeVolume)
            Assert.False(settings.EnableNetConnect)
            Assert.True(settings.UseFullScreen)
            Assert.Equal(New Point(10, 20), settings.WindowLocation)
            Assert.Equal(New Point(10, 20), frm.Location)
            Assert.False(settings.ShowEvents)
            Assert.Equal(New Integer() {2, 0, 1}, settings.TeamComrades)
            ' In UnitFidelityList, commas separate commanders and slashes separate their units, so
            ' 5/6,7 gives (0)(1) = 6 and (1)(0) = 7. Unlisted slots read as 0.
            Assert.Equal(6, settings.UnitFidelity(0)(1))
            Assert.Equal(7, settings.UnitFidelity(1)(0))
            Assert.Equal(0, settings.UnitFidelity(2)(24))
            Assert.Equal(New Integer() {4, 2}, settings.UsedUnitNumbers)
            Assert.Equal("テスト", settings.RankingName)
            Assert.Equal("0123", settings.RankingKeyCode)
            ' The value 7,2 comes back padded to three digits and sorted, with 001 present even
            ' though the file does not list it.
            Assert.Equal(New Object() {"001", "002", "007"}, settings.UnlockedStages.ToArray())
            Assert.Equal(New Object() {"002"}, settings.ClearedStages.ToArray())

            settings.BgmVolume = 55
            settings.UnlockedStages.Add("003")
            Dim before() As Byte = IO.File.ReadAllBytes(file)
            ' With True as the first argument, the changed volume and the new stage are not
            ' written, and the bytes stay the same.
            settings.SaveSettings(True, New Point(1, 1))
            Assert.Equal(before, IO.File.ReadAllBytes(file))

            settings.SaveSettings(False, New Point(1, 1))
        End Using

        Dim saved As String = CopyToNewFolder(file)
        ' The location stays 10/20 from the file rather than the Point(1, 1) passed, and 003 is
        ' placed in order among the unlocked stages.
        Assert.Equal("20,True,1/2/3/4/5/6,55,40,,True,10/20,", RecordCache.GetValue("CommonSetting", "Config", "", saved))
        Assert.Equal("001,002,003,007", RecordCache.GetValue("CommonSetting", "UnLockStages", "", saved))
        Assert.Equal("2,0,1", RecordCache.GetValue("CommonSetting", "TeamComList", "", saved))
    End Sub

    ''' <summary>
    ''' A Config record one field short gets that field's default (ranking on); bad values and keys
    ''' fall back one by one.
    ''' </summary>
    <Fact>
    Public Sub ShortRecordAndBadValuesFallBack()
        ' Eight fields, one short of nine. A frame rate of 5 falls back to 30, one bad speed (x)
        ' resets all six speeds to the defaults, 150 and abc give volume 50, and a/-99999 gives x
        ' 0 with y centred.
        Dim file As String = WriteSettingFile(
            "Config", "5,,1/x/3,150,abc,,,a/-99999",
            "TeamComList", "0,5,1", "UnitFidelityList", "2000/5", "UseUnitNo", "3,30,x,4",
            "RankingKeyCode", "12345", "UnLock0", "3,x")

        Using frm As New Form
            Dim settings As GameSettings2 = Load(file, frm)
            Dim area As Rectangle = Screen.FromControl(frm).WorkingArea

            Assert.Equal(30, settings.FrameRate)
            Assert.Equal(New Integer() {1, 8, 0, 0, 0, 0}, settings.GameSpeeds)
            Assert.Equal(50, settings.BgmVolume)
            Assert.Equal(50, settings.SeVolume)
            Assert.False(settings.UseFullScreen)
            ' x does not parse and becomes 0; y is off the screen and is centred.
            Assert.Equal(New Point(0, area.Y + (area.Height - frm.Height) \ 2), settings.WindowLocation)
            Assert.True(settings.ShowEvents)
            ' The list 0,5,1 falls back as a whole to 0,1,2, while 2000/5 falls back per value:
            ' 2000 becomes 0 and 5 is kept.
            Assert.Equal(New Integer() {0, 1, 2}, settings.TeamComrades)
            Assert.Equal(0, settings.UnitFidelity(0)(0))
            Assert.Equal(5, settings.UnitFidelity(0)(1))
            ' Only 30 and x are dropped from 3,30,x,4; the valid entries keep their order.
            Assert.Equal(New Integer() {3, 4}, settings.UsedUnitNumbers)
            ' The value 12345 is not kept as it stands, and only the length of its replacement is
            ' checked.
            Assert.Equal(4, settings.RankingKeyCode.Length)
            ' The UnLock0 value 3,x gives 003 with x dropped, and 001 appears again. With no
            ' ClearStages key, the cleared list is empty.
            Assert.Equal(New Object() {"001", "003"}, settings.UnlockedStages.ToArray())
            Assert.Empty(settings.ClearedStages)
        End Using
    End Sub

    ''' <summary>
    ''' A Setting.sgf whose last line is no record (a torn write) fails to read; a value set on it is
    ''' saved all the same, with the records read before that line.
    ''' </summary>
    <Fact>
    Public Sub ValueSetOnAFileThatFailsToReadKeepsWhatWasRead()
        Dim file As String = WriteSettingFile("TeamComList", "2,0,1", "ClearStages", "2")
        ' An unencrypted line that is no record, added after the records WriteSgf wrote.
        IO.File.AppendAllText(file, "#torn" & vbCrLf)
        RecordCache.SetValue("CommonSetting", "UseUnitNo", "4", file, True)

        Dim saved As String = CopyToNewFolder(file)
        ' Both the newly set value and the record read before the torn line are in the saved file.
        Assert.Equal("4", RecordCache.GetValue("CommonSetting", "UseUnitNo", "", saved))
        Assert.Equal("2,0,1", RecordCache.GetValue("CommonSetting", "TeamComList", "", saved))
    End Sub

    <Fact>
    Public Sub LayoutSwitchesBetweenWindowAndFullScreen()
        ' Not shown: without a window manager (Xvfb) Mono cannot maximise a shown window.
        Using frm As New Form
            Dim panel As New Panel
            panel.Size = New Size(100, 50)
            frm.Controls.Add(panel)
            frm.FormBorderStyle = FormBorderStyle.FixedSingle
            frm.ClientSize = New Size(200, 150)

            Dim layout As WindowLayout
            ' Records the windowed border and client size that ApplyLayout restores when full
            ' screen is switched off.
            layout.CaptureLayout(frm)
            GlobalData.ActiveSession.UseFullScreen = True
            layout.ApplyLayout(frm, panel)
            Assert.Equal(FormBorderStyle.None, frm.FormBorderStyle)
            Assert.Equal(FormWindowState.Maximized, frm.WindowState)
            ' Full screen centres the panel in the maximised client area. For example, a client of
            ' 800 by 600 would put the 100 by 50 panel at (350, 275).
            Assert.Equal(New Point((frm.ClientSize.Width - 100) \ 2, (frm.ClientSize.Height - 50) \ 2), panel.Location)
            Assert.NotEqual(New Point(0, 0), panel.Location)
            Assert.True(GlobalData.IsFullscreen)

            GlobalData.ActiveSession.UseFullScreen = False
            ' Switching back restores the captured border and the 200 by 150 client size, moves
            ' the panel to the origin and clears IsFullscreen.
            layout.ApplyLayout(frm, panel)
            Assert.Equal(FormBorderStyle.FixedSingle, frm.FormBorderStyle)
            Assert.Equal(FormWindowState.Normal, frm.WindowState)
            Assert.Equal(New Size(200, 150), frm.ClientSize)
            Assert.Equal(New Point(0, 0), panel.Location)
            Assert.False(GlobalData.IsFullscreen)
        End Using
    End Sub

End Class
