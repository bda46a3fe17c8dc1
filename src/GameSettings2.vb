''' <summary>
''' Holds the game's saved settings, kept as text keys in section "CommonSetting" of the file at
''' GameSettings.SettingFilePath and read and written through RecordCache. LoadSettings parses each
''' key, replaces missing, unparsable or out-of-range values with defaults, moves the given form to
''' the stored window position, and runs the site check when net connect is on. SaveSettings
''' rebuilds the same text formats, writes only the keys whose text differs from what is stored, and
''' calls SaveEncryptedIni once if any key changed. The two methods share formats: Config is nine
''' comma-separated fields, team and unit lists are comma-separated, and stage lists hold sorted
''' three-digit strings.
''' </summary>
Structure GameSettings2
    Dim FrameRate As Integer
    Dim ShowFps As Boolean
    ''' <summary>
    ''' Six integers from Config field 2, defaulting to 1/8/0/0/0/0.
    ''' </summary>
    Dim GameSpeeds As Integer()
    ''' <summary>
    ''' After loading, this is between 0 and 100; a stored value outside that range becomes 50.
    ''' </summary>
    Dim BgmVolume As Integer
    ''' <summary>
    ''' Uses the same range and default as BgmVolume.
    ''' </summary>
    Dim SeVolume As Integer
    Dim EnableNetConnect As Boolean
    Dim UseFullScreen As Boolean
    Dim WindowLocation As Point
    ''' <summary>
    ''' Entries are three-character zero-padded strings such as "007". After loading, "001" is
    ''' always present.
    ''' </summary>
    Dim UnlockedStages As ArrayList '開放済み連番リスト
    Dim ClearedStages As ArrayList 'クリア済み連番リスト
    Dim PendingUnlocks As String()
    Dim RankingName As String
    Dim ShowEvents As Boolean
    ''' <summary>
    ''' After loading, this holds exactly three values, each from 0 to 2. Duplicates are kept.
    ''' </summary>
    Dim TeamComrades As Integer()
    ''' <summary>
    ''' Three arrays of 25 values each. Each value is 0 to 1000 after loading, and anything else
    ''' becomes 0.
    ''' </summary>
    Dim UnitFidelity As Integer()()
    ''' <summary>
    ''' Values are 0 to 24, in any number, including none.
    ''' </summary>
    Dim UsedUnitNumbers As Integer()
    Dim DrawnSlots As Boolean()
    Dim SteppedSlots As Boolean()
    ''' <summary>
    ''' Exactly four characters after loading.
    ''' </summary>
    Dim RankingKeyCode As String

    ''' <summary>
    ''' The form's Location is changed several times here. It is used to look up the screen area and
    ''' centre position, and it ends at WindowLocation.
    ''' </summary>
    Friend Sub LoadSettings(ByRef Frm As Form)
        GlobalData.WindowedLayout.GetScreenArea(Frm)
        Dim teamList As ArrayList
        Dim unitList As ArrayList
        Dim centerPosition As Point
        Dim index As Integer
        ' Config holds nine comma-separated fields: 0 frame rate, 1 show-FPS flag, 2 six game speeds
        ' joined by "/", 3 BGM volume, 4 SE volume, 5 net-connect flag, 6 full-screen flag, 7 "x/y"
        ' window position, 8 show-events flag. A missing key yields the single field "30".
        Dim tempstr As String() = Split(RecordCache.GetValue("CommonSetting", "Config", "30", GameSettings.SettingFilePath), ",")
        Dim screenArea As Rectangle
        Dim stageNo As Integer
        Dim stageText As String
        Dim positionParts As String()
        Dim fidelityParts As String()
        Dim value As Integer
        Dim joined As String
        Dim teamParts As String()
        Dim unitNoParts As String()
        Dim rateParts As String()
        Dim x As Integer
        Dim y As Integer
        Dim teamNo As Integer
        Dim unitNo As Integer
        Dim unitParts As String()

        '不足している項目を補完
        If tempstr.Length <> 9 Then
            If tempstr.Length = 1 Then
                ReDim Preserve tempstr(tempstr.Length)
                tempstr(1) = ""
            End If
            If tempstr.Length = 2 Then
                ReDim Preserve tempstr(tempstr.Length)
                tempstr(2) = "1/8/0/0/0/0"
            End If
            If tempstr.Length = 3 Then
                ReDim Preserve tempstr(tempstr.Length)
                tempstr(3) = "50"
            End If
            If tempstr.Length = 4 Then
                ReDim Preserve tempstr(tempstr.Length)
                tempstr(4) = "50"
            End If
            If tempstr.Length = 5 Then
                ReDim Preserve tempstr(tempstr.Length)
                tempstr(5) = "True"
            End If
            If tempstr.Length = 6 Then
                ReDim Preserve tempstr(tempstr.Length)
                tempstr(6) = ""
            End If
            If tempstr.Length = 7 Then
                ReDim Preserve tempstr(tempstr.Length)
                ' The form is moved to (0, 0) before the centre is computed, so the stored default
                ' is the centre for that placement.
                Frm.Location = New Point(0, 0)
                centerPosition = GlobalData.WindowedLayout.GetCenterPosition(Frm)
                tempstr(7) = centerPosition.X.ToString & "/" & centerPosition.Y.ToString
            End If
            If tempstr.Length = 8 Then
                ReDim Preserve tempstr(tempstr.Length)
                tempstr(8) = "True"
            End If
        End If

        '値の検証
        If Not Integer.TryParse(tempstr(0), value) Then
            value = 30
        End If
        If value < 10 OrElse value > 30 Then
            value = 30
        End If
        tempstr(0) = value.ToString

        joined = ""
        ' Parts that are not integers are dropped, and six integers must remain. For example,
        ' "1/x/8/0/0/0/0" leaves six and becomes "1/8/0/0/0/0", while "1/8" falls back to the
        ' default.
        For Each part As String In Split(tempstr(2), "/")
            If Integer.TryParse(part, value) Then
                If joined.Length > 0 Then
                    joined &= "/"
                End If
                joined &= value.ToString
            End If
        Next
        If Split(joined, "/").Length <> 6 Then
            joined = "1/8/0/0/0/0"
        End If
        tempstr(2) = joined

        If Not Integer.TryParse(tempstr(3), value) Then
            value = 50
        End If
        ' A volume outside 0 to 100, such as "120", becomes 50.
        If 0 > value OrElse value > 100 Then
            value = 50
        End If
        tempstr(3) = value.ToString

        If Not Integer.TryParse(tempstr(4), value) Then
            value = 50
        End If
        If 0 > value OrElse value > 100 Then
            value = 50
        End If
        tempstr(4) = value.ToString

        positionParts = Split(tempstr(7), "/")
        If positionParts.Length <> 2 Then
            Frm.Location = New Point(0, 0)
            centerPosition = GlobalData.WindowedLayout.GetCenterPosition(Frm)
            tempstr(7) = centerPosition.X.ToString & "/" & centerPosition.Y.ToString
        Else
            If Not Integer.TryParse(positionParts(0), x) Then
                x = 0
            End If
            If Not Integer.TryParse(positionParts(1), y) Then
                y = 0
            End If
            ' The form is placed at the stored point first, so the screen area and centre are
            ' taken for the form at that point.
            Frm.Location = New Point(x, y)
            centerPosition = GlobalData.WindowedLayout.GetCenterPosition(Frm)
            screenArea = GlobalData.WindowedLayout.GetScreenArea(Frm)
            ' The form must fit inside the screen area on each axis, checked separately. For
            ' example, with area X 0 and width 1920 and a form 800 wide, x = 1500 reaches 2300 and
            ' is replaced by the centre X.
            If x < screenArea.X OrElse screenArea.X + screenArea.Width < x + Frm.Size.Width Then
                x = centerPosition.X
            End If
            tempstr(7) = x.ToString
            If y < screenArea.Y OrElse screenArea.Y + screenArea.Height < y + Frm.Size.Height Then
                y = centerPosition.Y
            End If
            tempstr(7) &= "/" & y.ToString
        End If

        'チーム
        teamParts = Split(RecordCache.GetValue("CommonSetting", "TeamComList", "0,1,2", GameSettings.SettingFilePath), ",")
        ' There must be three fields, each from 0 to 2. "0,1,3" keeps two values and so falls back
        ' to {0, 1, 2}, while "2,2,2" is kept.
        If teamParts.Length <> 3 Then
            teamParts = New String() {"0", "1", "2"}
        End If
        teamList = New ArrayList
        For i As Integer = 0 To teamParts.Length - 1
            If Not Integer.TryParse(teamParts(i), teamNo) Then
                teamNo = -1
            End If
            If 0 <= teamNo AndAlso teamNo < 3 Then
                teamList.Add(teamNo)
            End If
        Next
        TeamComrades = CType(teamList.ToArray(GetType(Integer)), Integer())
        If TeamComrades.Length <> 3 Then
            TeamComrades = New Integer(2) {}
            For i As Integer = 0 To TeamComrades.Length - 1
                TeamComrades(i) = i
            Next
        End If

        'ユニット
        UnitFidelity = New Integer(2)() {}
        ' With the default "", VB's Split returns one empty field. Padding to three, and each
        ' group to 25, adds Nothing entries that fail TryParse and become 0, so all 75 values
        ' start at 0.
        fidelityParts = Split(RecordCache.GetValue("CommonSetting", "UnitFidelityList", "", GameSettings.SettingFilePath), ",")
        If fidelityParts.Length < 3 Then
            ReDim Preserve fidelityParts(2)
        End If
        For i As Integer = 0 To UnitFidelity.GetLength(0) - 1
            UnitFidelity(i) = New Integer(24) {}
            unitParts = Split(fidelityParts(i), "/")
            If unitParts.Length < 25 Then
                ReDim Preserve unitParts(24)
            End If
            For j As Integer = 0 To 24
                If Not Integer.TryParse(unitParts(j), UnitFidelity(i)(j)) Then
                    UnitFidelity(i)(j) = 0
                End If
                If UnitFidelity(i)(j) < 0 OrElse UnitFidelity(i)(j) > 1000 Then
                    UnitFidelity(i)(j) = 0
                End If
            Next
        Next

        ' Entries that are not integers from 0 to 24 are dropped. The count is not checked, and
        ' duplicates are kept.
        unitNoParts = Split(RecordCache.GetValue("CommonSetting", "UseUnitNo", "", GameSettings.SettingFilePath), ",")
        unitList = New ArrayList
        For i As Integer = 0 To unitNoParts.Length - 1
            If Not Integer.TryParse(unitNoParts(i), unitNo) Then
                unitNo = -1
            End If
            If 0 <= unitNo AndAlso unitNo < 25 Then
                unitList.Add(unitNo)
            End If
        Next
        UsedUnitNumbers = CType(unitList.ToArray(GetType(Integer)), Integer())

        '設定の反映
        If Not Integer.TryParse(tempstr(0), FrameRate) Then
            FrameRate = 30
        End If
        ' Any non-empty text counts as on, so a stored "False" would also set the flag.
        ' SaveSettings writes "True" or "".
        If tempstr(1).Length > 0 Then
            ShowFps = True
        Else
            ShowFps = False
        End If
        rateParts = Split(tempstr(2), "/")
        ' tempstr(2) was already reduced to six integers, so GameSpeeds always has six entries.
        GameSpeeds = New Integer(rateParts.Length - 1) {}
        index = 0
        For Each ratePart As String In rateParts
            If Not Integer.TryParse(ratePart, GameSpeeds(index)) Then
                GameSpeeds(index) = 1
            End If
            index += 1
        Next
        If Not Integer.TryParse(tempstr(3), BgmVolume) Then
            BgmVolume = 100
        End If
        If Not Integer.TryParse(tempstr(4), SeVolume) Then
            SeVolume = 100
        End If
        If tempstr(5).Length > 0 Then
            EnableNetConnect = True
            ' The site check runs only when net connect is on.
            GlobalData.CheckSiteReachable()
        Else
            EnableNetConnect = False
        End If
        If tempstr(6).Length > 0 Then
            UseFullScreen = True
        Else
            UseFullScreen = False
        End If
        ' Field 7 was already repaired above, so both parts parse here.
        positionParts = Split(tempstr(7), "/")
        If positionParts.Length <> 2 Then
            WindowLocation = GlobalData.WindowedLayout.GetCenterPosition(Frm)
        Else
            If Not Integer.TryParse(positionParts(0), WindowLocation.X) Then
                screenArea = GlobalData.WindowedLayout.GetScreenArea(Frm)
                WindowLocation.X = screenArea.X
            End If
            If Not Integer.TryParse(positionParts(1), WindowLocation.Y) Then
                screenArea = GlobalData.WindowedLayout.GetScreenArea(Frm)
                WindowLocation.Y = screenArea.Y
            End If
        End If
        ' The form is placed at WindowLocation whether or not UseFullScreen is set.
        Frm.Location = WindowLocation
        If tempstr(8).Length > 0 Then
            ShowEvents = True
        Else
            ShowEvents = False
        End If

        'ランキング
        RankingName = RecordCache.GetValue("CommonSetting", "RankingName", "", GameSettings.SettingFilePath)
        RankingKeyCode = RecordCache.GetValue("CommonSetting", "RankingKeyCode", "", GameSettings.SettingFilePath)
        ' Any stored code that is not exactly four characters is replaced with a random number
        ' from 0 to 9999, padded to four digits, so 42 becomes "0042". The new code is only saved
        ' by SaveSettings.
        If RankingKeyCode.Length <> 4 Then
            RankingKeyCode = New Random().Next(0, 10000).ToString.PadLeft(4, "0"c)
        End If

        'ステージ
        UnlockedStages = New ArrayList
        stageText = RecordCache.GetValue("CommonSetting", "UnLockStages", "", GameSettings.SettingFilePath)
        If stageText.Length = 0 Then
            ' The UnLock0 key is read only when UnLockStages is empty.
            stageText = RecordCache.GetValue("CommonSetting", "UnLock0", "", GameSettings.SettingFilePath)
        End If
        If stageText.Length > 0 Then
            For Each stage As String In Split(stageText, ",")
                If Integer.TryParse(stage, stageNo) Then
                    ' The original text is padded, not the parsed number, so "7" becomes "007".
                    ' Duplicates are not removed.
                    UnlockedStages.Add(stage.PadLeft(3, "0"c))
                End If
            Next
        End If
        ' Stage 001 is always unlocked, even with no stored list.
        If UnlockedStages.IndexOf("001") = -1 Then
            UnlockedStages.Add("001")
        End If
        ' This is a string sort. Three-digit padding makes it match numeric order for stages up to
        ' 999.
        UnlockedStages.Sort()

        ClearedStages = New ArrayList
        ' No fallback key is used here and no stage is forced, so this list may be empty.
        stageText = RecordCache.GetValue("CommonSetting", "ClearStages", "", GameSettings.SettingFilePath)
        If stageText.Length > 0 Then
            For Each stage As String In Split(stageText, ",")
                If Integer.TryParse(stage, stageNo) Then
                    ClearedStages.Add(stage.PadLeft(3, "0"c))
                End If
            Next
        End If
        ClearedStages.Sort()
    End Sub

    ''' <summary>
    ''' When SkipWrite is set nothing is written. Otherwise each key is written only if its text
    ''' differs from the stored value, and the file is saved once at the end.
    ''' </summary>
    Friend Sub SaveSettings(ByVal SkipWrite As Boolean, ByVal DefaultWindowPosition As Point)
        If SkipWrite Then
            Exit Sub
        End If
        '====================================================================================================
        '■メイン
        '====================================================================================================
        Dim Updated As Boolean = False

        'コンフィグデータの作成
        Dim tempstr(8) As String
        tempstr(0) = FrameRate.ToString
        '------------------------------------------------------------------------------------------------------------------------
        'フラグ
        If ShowFps Then
            tempstr(1) = "True"
        Else
            tempstr(1) = ""
        End If
        '------------------------------------------------------------------------------------------------------------------------
        'その他
        tempstr(2) = ""
        ' For example, {1, 8, 0, 0, 0, 0} becomes "1/8/0/0/0/0", the same form LoadSettings checks
        ' for.
        For Each i As Integer In GameSpeeds
            If tempstr(2).Length > 0 Then
                tempstr(2) &= "/"
            End If
            tempstr(2) &= i.ToString
        Next
        tempstr(3) = BgmVolume.ToString
        tempstr(4) = SeVolume.ToString
        If EnableNetConnect Then
            tempstr(5) = "True"
        Else
            tempstr(5) = ""
        End If
        If UseFullScreen Then
            tempstr(6) = "True"
        Else
            tempstr(6) = ""
            ' When full screen is off, the default position replaces WindowLocation on this
            ' instance and is written as field 7.
            WindowLocation = DefaultWindowPosition
        End If
        tempstr(7) = WindowLocation.X.ToString & "/" & WindowLocation.Y.ToString
        If ShowEvents Then
            tempstr(8) = "True"
        Else
            tempstr(8) = ""
        End If

        '注意：最後に区切り文字(,)は入れないこと
        Dim text As String = ""
        ' Fields are joined with commas only between them. Compared against a stored default of
        ' "", the first save always writes Config.
        For i As Integer = 0 To 8
            If text.Length > 0 Then
                text &= ","
            End If
            text &= tempstr(i)
        Next
        If text.CompareTo(RecordCache.GetValue("CommonSetting", "Config", "", GameSettings.SettingFilePath)) <> 0 Then
            RecordCache.SetValue("CommonSetting", "Config", text, GameSettings.SettingFilePath, False)
            Updated = True
        End If

        'チーム
        text = ""
        ' An out-of-range entry leaves an empty field. For example, {0, 5, 2} is written as
        ' "0,,2", which the next load reads as two values and replaces with {0, 1, 2}.
        For i As Integer = 0 To TeamComrades.Length - 1
            If text.Length > 0 Then
                text &= ","
            End If
            If 0 <= TeamComrades(i) AndAlso TeamComrades(i) < 3 Then
                text &= TeamComrades(i).ToString
            End If
        Next
        If text.CompareTo(RecordCache.GetValue("CommonSetting", "TeamComList", "", GameSettings.SettingFilePath)) <> 0 Then
            RecordCache.SetValue("CommonSetting", "TeamComList", text, GameSettings.SettingFilePath, False)
            Updated = True
        End If

        'ユニット
        text = ""
        ' Teams are separated by "," and units by "/". Values outside 0 to 1000 are written as
        ' "0", matching what LoadSettings would produce.
        For i As Integer = 0 To UnitFidelity.Length - 1
            If i > 0 Then
                text &= ","
            End If
            For j As Integer = 0 To UnitFidelity(i).Length - 1
                If j > 0 Then
                    text &= "/"
                End If
                If UnitFidelity(i)(j) < 0 OrElse UnitFidelity(i)(j) > 1000 Then
                    text &= "0"
                Else
                    text &= UnitFidelity(i)(j).ToString
                End If
            Next
        Next
        If text.CompareTo(RecordCache.GetValue("CommonSetting", "UnitFidelityList", "", GameSettings.SettingFilePath)) <> 0 Then
            RecordCache.SetValue("CommonSetting", "UnitFidelityList", text, GameSettings.SettingFilePath, False)
            Updated = True
        End If

        text = ""
        ' An entry outside 0 to 24 also leaves an empty field. For example, {3, 30} is written as
        ' "3,", and the next load keeps only 3.
        For i As Integer = 0 To UsedUnitNumbers.Length - 1
            If text.Length > 0 Then
                text &= ","
            End If
            If 0 <= UsedUnitNumbers(i) AndAlso UsedUnitNumbers(i) < 25 Then
                text &= UsedUnitNumbers(i).ToString
            End If
        Next
        If text.CompareTo(RecordCache.GetValue("CommonSetting", "UseUnitNo", "", GameSettings.SettingFilePath)) <> 0 Then
            RecordCache.SetValue("CommonSetting", "UseUnitNo", text, GameSettings.SettingFilePath, False)
            Updated = True
        End If

        'ランキング
        If RankingName.CompareTo(RecordCache.GetValue("CommonSetting", "RankingName", "", GameSettings.SettingFilePath)) <> 0 Then
            RecordCache.SetValue("CommonSetting", "RankingName", RankingName, GameSettings.SettingFilePath, False)
            Updated = True
        End If
        ' A key code generated during LoadSettings reaches the file here, on the first save after
        ' it was made.
        If RankingKeyCode.CompareTo(RecordCache.GetValue("CommonSetting", "RankingKeyCode", "", GameSettings.SettingFilePath)) <> 0 Then
            RecordCache.SetValue("CommonSetting", "RankingKeyCode", RankingKeyCode, GameSettings.SettingFilePath, False)
            Updated = True
        End If

        'ステージ
        Dim stageText As String = ""
        ' Sorting works in place, so the in-memory list is reordered too. For example, {"003",
        ' "001"} is written as "001,003".
        UnlockedStages.Sort()
        For Each stage As String In UnlockedStages
            If stageText.Length > 0 Then
                stageText = stageText & "," & stage
            Else
                stageText = stage
            End If
        Next
        If stageText.CompareTo(RecordCache.GetValue("CommonSetting", "UnLockStages", "", GameSettings.SettingFilePath)) <> 0 Then
            RecordCache.SetValue("CommonSetting", "UnLockStages", stageText, GameSettings.SettingFilePath, False)
            Updated = True
        End If

        stageText = ""
        ClearedStages.Sort()
        For Each stage As String In ClearedStages
            If stageText.Length > 0 Then
                stageText = stageText & "," & stage
            Else
                stageText = stage
            End If
        Next
        If stageText.CompareTo(RecordCache.GetValue("CommonSetting", "ClearStages", "", GameSettings.SettingFilePath)) <> 0 Then
            RecordCache.SetValue("CommonSetting", "ClearStages", stageText, GameSettings.SettingFilePath, False)
            Updated = True
        End If

        ' All the SetValue calls above only stage their changes. The file is written once here,
        ' and only when something differed.
        If Updated Then
            RecordCache.SaveEncryptedIni(GameSettings.SettingFilePath)
        End If
    End Sub

End Structure
