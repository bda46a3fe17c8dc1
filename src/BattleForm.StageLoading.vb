Imports System.IO

Partial Public Class BattleForm
    Inherits System.Windows.Forms.Form

#Region "ステージ読み込み"

    ''' <summary>
    ''' Enemy slots (_enemies, the controller's Monsters) a battle can have alive at once.
    ''' </summary>
    Private Const EnemySlotCount As Integer = 100

    ''' <summary>
    ''' Sets up the battle of _stageFilePath, and sets it up afresh on a retry (result or pause
    ''' screen): the map and its points, markers and special cells, the commanders of the squads
    ''' (Commander.sgf), the unit pool (Unit.sgf), the enemy templates, the waves and event lines,
    ''' the controller, the wave and timing state and the opening fade from 255 to the ready
    ''' screen. The images are loaded on the first start only. The stage file format is in README.
    ''' </summary>
    Private Sub StartBattle()

        Dim stageFile As String = Me._stageFilePath
        Dim commanderFile As String = GameSettings.CommanderFilePath
        Dim unitFile As String = GameSettings.UnitFilePath
        ' Skill and currency names come from the [ItemName] of the area's world map, as the map shows them.
        Dim worldMapFile As String = GameSettings.WorldMapPath & ".sgf"
        If Me._areaNo > 0 Then worldMapFile = GameSettings.WorldMapPath & Me._areaNo.ToString & ".sgf"

        Call Me.CloseRankingBrowser()

        '================================================================================
        'コントローラ
        ' The first call allocates the effect slots (and loads Effect.sgi once); a retry takes
        ' Initialize's reset branch. Slot values, phase, markers and the pool list are set below
        ' either way, since the first call leaves them unset.
        Call Me._controller.Initialize(2)
        Me._controller.RestoreWidget(24)
        Me._controller.RestoreWidget(25)
        Me._controller.RestoreWidget(26)
        Me._controller.SetPhase(0)
        Me._controller.SetTarget(New Point(0, 0), 1)
        Me._controller.ShakeStrength = 0
        Me._controller.Markers = New StatusCode() {}
        Me._controller.AllowedUnits = New ArrayList

        ' All twenty unit skill labels: the world map's keys and defaults, plus 1, 18 and 19.
        Dim skillKeys() As String = {"SkillArea", "SkillPierce", "SkillPower", "SkillChase", "SkillPoison", "SkillCurse", "SkillSlow", "SkillSeal", "SkillCure", "SkillParry", _
                                     "SkillGuard", "SkillTrade", "SkillSteal", "SkillMoveUp", "SkillATP", "SkillATI", "SkillEXP", "SkillGold", "SkillTrain", "SkillFrail"}
        Dim skillNames() As String = {"範囲", "貫通", "溜撃", "連撃", "毒化", "浄化", "鈍化", "封魔", "治癒", "受流", _
                                      "防御", "商人", "根刮", "移動", "攻UP", "速UP", "経UP", "金UP", "鍛錬", "虚弱"}
        Me._controller.SkillLabels = New String(19) {}
        For i As Integer = 0 To 19
            Me._controller.SkillLabels(i) = RecordCache.GetValue("ItemName", skillKeys(i), skillNames(i), worldMapFile)
        Next
        Me._currencyName = RecordCache.GetValue("ItemName", "StatusGold", "Gold", worldMapFile)

        ' Enemy ability labels, in the slot order of Unit2.ParseAbilities (狩 防 瘴 脆 鈍 封 気 再 回 産).
        Me._enemyAbilityLabels = New String() {"狩人", "防御", "瘴気", "脆化", "鈍足", "封技", "気絶", "再生", "回復", "召喚"}
        ' Enemy statuses 1, 2, 0 and 3 in the enemy panel.
        Me._poisonLabel = " 毒  Lv:"
        Me._frailLabel = "脆化 Lv:"
        Me._slowLabel = "鈍足 Lv:"
        Me._sealLabel = "封技 Lv:"
        ' Result screen labels (at most 23 Shift-JIS bytes each).
        Me._winTitle = "戦闘結果：勝利"
        Me._loseTitle = "戦闘結果：敗北"
        Me._killBonusLabel = "撃破ボーナス"
        Me._collectBonusLabel = "回収ボーナス"
        Me._remainingCurrencyLabel = "残り" & Me._currencyName
        Me._defenceRateLabel = "防衛率"
        Me._subtotalLabel = "小計"
        Me._noDamageBonusLabel = "無傷ボーナス"
        Me._damageLabel = "被害"
        Me._squadBonusLabel = "部隊ボーナス"
        Me._totalLabel = "合計"

        '================================================================================
        'マップ
        ' Rows Y00, Y01, ... are counted until the first empty one; Y00 gives the width. Terrain
        ' 0 is ground a unit may use (Placeable), 1-4 road (up, right, down, left), 5 the exit, 6
        ' the deployment anchor; anything else is ground no unit may use.
        Dim lastRow As Integer = -1
        Do While RecordCache.GetValue("MAP", "Y" & (lastRow + 1).ToString.PadLeft(2, "0"c), "", stageFile).Length > 0
            lastRow += 1
        Loop
        Me._cellGrid = New Tile2(RecordCache.GetValue("MAP", "Y00", "", stageFile).Split(","c).Length - 1, lastRow) {}
        Dim roads As New ArrayList
        Dim anchor As Point
        For row As Integer = 0 To Me._cellGrid.GetLength(1) - 1
            Dim col As Integer = 0
            For Each cell As String In RecordCache.GetValue("MAP", "Y" & row.ToString.PadLeft(2, "0"c), "", stageFile).Split(","c)
                Dim terrain As Integer
                If Not Integer.TryParse(cell, terrain) Then terrain = -1
                Me._cellGrid(col, row).Reset(terrain)
                Select Case terrain
                    Case 0
                        Me._cellGrid(col, row).Placeable = True
                    Case 1 To 5
                        roads.Add(New Point(col, row))
                    Case 6
                        anchor = New Point(col, row)
                End Select
                col += 1
            Next
        Next
        ' The road cells, whose enemies UpdateEnemies re-sorts after every update.
        Me._roadCells = DirectCast(roads.ToArray(GetType(Point)), Point())
        Me._controller.SetAnchor(anchor)
        Me._controller.SetPosition(anchor)

        ' Spawn points P00, P01, ... (x,y) and point groups G00, G01, ... (point indexes).
        Dim points As New ArrayList
        Do
            Dim xy() As String = RecordCache.GetValue("Point", "P" & points.Count.ToString.PadLeft(2, "0"c), "", stageFile).Split(","c)
            If xy.Length <> 2 Then Exit Do
            points.Add(New Point(Integer.Parse(xy(0)), Integer.Parse(xy(1))))
        Loop
        Me._pointTable = DirectCast(points.ToArray(GetType(Point)), Point())
        Me._pointGroups = New ArrayList
        Do
            Dim group As String = RecordCache.GetValue("Point", "G" & Me._pointGroups.Count.ToString.PadLeft(2, "0"c), "", stageFile)
            If group.Length = 0 Then Exit Do
            Me._pointGroups.Add(Me.ToIntegers(group))
        Loop

        ' Markers x,y,kind (1 拠点, 2 線, 3 対象, 4 護衛) joined by "/". Enemies that reach an exit
        ' with a marker take their damage from the gauge.
        For Each marker As String In Split(RecordCache.GetValue("StageInfo", "Marker", "", stageFile), "/")
            Dim values() As Integer = Me.ToIntegers(marker)
            If values.Length = 3 Then
                Me._controller.AddMarker(values(0), values(1), values(2))
            End If
        Next

        ' Special cells, ChargeCounter lines joined by "/": 1 poison, 2 slow, 3 seal, 4 damage
        ' to the unit standing on it, 5 an enemy summoned (level = template, bonus = point).
        Me._controller.SlotGroup1 = Me.ReadChargeCounters(RecordCache.GetValue("StageInfo", "SlotGroup1", "", stageFile))
        Me._controller.SlotGroup2 = Me.ReadChargeCounters(RecordCache.GetValue("StageInfo", "SlotGroup2", "", stageFile))
        Me._controller.SlotGroup3 = Me.ReadChargeCounters(RecordCache.GetValue("StageInfo", "SlotGroup3", "", stageFile))
        Me._controller.SlotGroup4 = Me.ReadChargeCounters(RecordCache.GetValue("StageInfo", "SlotGroup4", "", stageFile))
        Me._controller.SlotGroup5 = Me.ReadChargeCounters(RecordCache.GetValue("StageInfo", "SlotGroup5", "", stageFile))

        ' The base's gauge and the starting points.
        Me._controller.SetGauge(Integer.Parse(RecordCache.GetValue("StageInfo", "Life", "10", stageFile)))
        Me._controller.SetMaxHp(Integer.Parse(RecordCache.GetValue("StageInfo", "Cost", "0", stageFile)))

        ' The pool units this stage allows.
        For Each unitNo As Integer In Me.ToIntegers(RecordCache.GetValue("StageInfo", "UnitList", "", stageFile))
            Me._controller.AllowedUnits.Add(unitNo)
        Next

        '================================================================================
        '指揮官
        ' Counted and read as the world map reads them. The commander of squad k (TeamComrades)
        ' starts in slot 5 + k; the others stay out (0).
        Dim lastCommander As Integer
        For lastCommander = 0 To 99
            If RecordCache.GetValue(lastCommander.ToString, "IMG", "", commanderFile).Length = 0 Then
                lastCommander -= 1
                Exit For
            End If
        Next
        Me._commanders = New BattleState(lastCommander) {}
        For no As Integer = 0 To lastCommander
            Dim key As String = no.ToString
            Dim slot As Integer = 0
            Dim squad As Integer = Array.IndexOf(GlobalData.ActiveSession.TeamComrades, no)
            If squad >= 0 Then slot = 5 + squad
            Me._commanders(no).Initialize(slot, RecordCache.GetValue(key, "Name", "名無し", commanderFile), _
                Array.ConvertAll(Of String, Double)(RecordCache.GetValue(key, "ATP", "1", commanderFile).Split(","c), AddressOf Double.Parse), _
                Array.ConvertAll(Of String, Double)(RecordCache.GetValue(key, "ATI", "1", commanderFile).Split(","c), AddressOf Double.Parse), _
                Array.ConvertAll(Of String, Double)(RecordCache.GetValue(key, "EXP", "1", commanderFile).Split(","c), AddressOf Double.Parse), _
                Array.ConvertAll(Of String, Double)(RecordCache.GetValue(key, "Gold", "1", commanderFile).Split(","c), AddressOf Double.Parse), _
                RecordCache.GetValue(key, "Skill", "", commanderFile), _
                Me.ToIntegers(RecordCache.GetValue(key, "LVUP", "1", commanderFile)))
        Next
        For squad As Integer = 0 To 2
            Me._controller.SetSlotValue(5 + squad, GlobalData.ActiveSession.TeamComrades(squad))
        Next

        '================================================================================
        'ユニット
        ' Pool entries 0, 1, ... counted by IMGAI as the title screen counts the unit sheets; the
        ' entry number is the sprite index. Stat lists hold the value and its growth per level.
        Dim lastUnit As Integer
        For lastUnit = 0 To 99
            If RecordCache.GetValue(lastUnit.ToString, "IMGAI", "", unitFile).Length = 0 Then
                lastUnit -= 1
                Exit For
            End If
        Next
        Me._unitPool = New Unit(lastUnit) {}
        For no As Integer = 0 To lastUnit
            Dim key As String = no.ToString
            Me._unitPool(no).Initialize(-1, no, RecordCache.GetValue(key, "Name", "名無し", unitFile), _
                Me.ToIntegers(RecordCache.GetValue(key, "HP", "100", unitFile)), _
                Me.ToIntegers(RecordCache.GetValue(key, "ATP", "10", unitFile)), _
                Me.ToIntegers(RecordCache.GetValue(key, "DMG", "100,0,0", unitFile)), _
                RecordCache.GetValue(key, "ATI", "30", unitFile).Split(","c), _
                Me.ReadArea(RecordCache.GetValue(key, "AREA", "1,1,1/1,1,1/1,1,1", unitFile)), _
                Double.Parse(RecordCache.GetValue(key, "MOV", "4", unitFile)), _
                RecordCache.GetValue(key, "Skill", "", unitFile), _
                Me.ToIntegers(RecordCache.GetValue(key, "COST", "100", unitFile)), _
                Me.ToIntegers(RecordCache.GetValue(key, "CLASSUP", "-1", unitFile)), _
                Integer.Parse(RecordCache.GetValue(key, "Speed", "0", unitFile)), _
                Integer.Parse(RecordCache.GetValue(key, "Revive", "1", unitFile)), _
                RecordCache.GetValue(key, "Weapon", "剣１", unitFile))
        Next

        ' Fifteen empty slots, five per squad: the slot id (GetSlotId) that cells are locked by,
        ' and the squad's panel tag (GetSquadSlot, 5 to 7).
        Me._squadUnits = New Unit(14) {}
        For i As Integer = 0 To Me._squadUnits.Length - 1
            Me._squadUnits(i).SetSlotId(i)
            Me._squadUnits(i).SetSquadSlot(5 + i \ 5)
        Next

        '================================================================================
        '敵
        ' Templates [Enemy00], [Enemy01], ... up to the first without a Name. Each one's sprite
        ' kind is its own number.
        Dim lastEnemy As Integer = -1
        Do While RecordCache.GetValue("Enemy" & (lastEnemy + 1).ToString.PadLeft(2, "0"c), "Name", "", stageFile).Length > 0
            lastEnemy += 1
        Loop
        Me._enemyTemplates = New Unit2(lastEnemy) {}
        For no As Integer = 0 To lastEnemy
            Dim section As String = "Enemy" & no.ToString.PadLeft(2, "0"c)
            Dim spriteSize() As Integer = Me.ToIntegers(RecordCache.GetValue(section, "IMGSize", "32,32", stageFile))
            Dim offsets() As Integer = Me.ToIntegers(RecordCache.GetValue(section, "Offset", "0,0,0,0", stageFile))
            Me._enemyTemplates(no).Initialize(RecordCache.GetValue(section, "Name", "", stageFile), _
                Integer.Parse(RecordCache.GetValue(section, "HP", "10", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "ATP", "0", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "Damage", "1", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "Range", "1", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "Move", "30", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "Action", "0", stageFile)), _
                Me.ToIntegers(RecordCache.GetValue(section, "Rate", "100,100,100", stageFile)), _
                RecordCache.GetValue(section, "Skill", "", stageFile), _
                no, New Size(spriteSize(0), spriteSize(1)), _
                New Integer() {0, offsets(0), offsets(1), offsets(2), offsets(3), 0}, _
                Integer.Parse(RecordCache.GetValue(section, "Anim", "10", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "EXP", "0", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "Gold", "0", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "Wave", "0", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "Event", "-1", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "Partner", "-1", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "SummonInterval", "0", stageFile)), _
                Integer.Parse(RecordCache.GetValue(section, "SummonRank", "0", stageFile)), _
                Me.ToIntegers(RecordCache.GetValue(section, "Summon", "", stageFile)))
        Next

        ' Empty enemy slots; Kill(i) gives slot i the index its cells list it under.
        Me._enemies = New Unit2(EnemySlotCount - 1) {}
        For i As Integer = 0 To Me._enemies.Length - 1
            Me._enemies(i).Kill(i)
        Next

        Me._controller.Characters = Me._squadUnits
        Me._controller.Monsters = Me._enemies
        Me._controller.Partners = Me._enemyTemplates

        '================================================================================
        'ウェーブ・イベント
        ' Wave lines W00, W01, ... (AdvanceWave's grammar) and event lines E00, E01, ...
        ' (EventScript's), each up to the first empty key.
        Dim lines As New ArrayList
        Do
            Dim line As String = RecordCache.GetValue("Wave", "W" & lines.Count.ToString.PadLeft(2, "0"c), "", stageFile)
            If line.Length = 0 Then Exit Do
            lines.Add(line)
        Loop
        Me._waveLines = DirectCast(lines.ToArray(GetType(String)), String())

        Me._eventScript = New EventScript
        For no As Integer = 0 To 99
            Dim line As String = RecordCache.GetValue("Event", "E" & no.ToString.PadLeft(2, "0"c), "", stageFile)
            If line.Length = 0 Then Exit For
            Me._eventScript.AddLine(line)
        Next
        ' The event line run once when the gauge runs out, and the one run once when the waves are
        ' beaten, before the battle ends; none when the key is missing.
        Me._hasLoseEvent = Integer.TryParse(RecordCache.GetValue("StageInfo", "LoseEvent", "", stageFile), Me._loseEventLine)
        Me._hasClearEvent = Integer.TryParse(RecordCache.GetValue("StageInfo", "ClearEvent", "", stageFile), Me._clearEventLine)

        ' Wave 0 is split and its first line is read on the first AdvanceWave.
        If Me._waveLines.Length > 0 Then
            Me._waveIndex = 0
            Me._waveStatements = Me._waveLines(0).Split(","c)
        Else
            Me._waveIndex = -1
            Me._waveStatements = New String() {}
        End If
        Me._waveStatementIndex = -1
        Me._waveWait = 0
        Me._spawnTemplate = -1
        Me._spawnsLeft = 0
        Me._spawnInterval = 0
        Me._spawnCounter = 0
        If Me._pointTable.Length > 0 Then
            Me._currentSpawnPoints = New Point() {Me._pointTable(0)}
        Else
            Me._currentSpawnPoints = New Point() {}
        End If

        '================================================================================
        '画像 (初回のみ)
        If Me._backgrounds Is Nothing Then
            Call Me.LoadBattleImages(stageFile)
        End If

        '================================================================================
        '時間・フラグ・フェード
        ' 30 logic slots per second as on the world map, and one redraw slot per frame.
        ReDim GlobalData.ActiveSession.SteppedSlots(30 - 1)
        ReDim GlobalData.ActiveSession.DrawnSlots(GlobalData.ActiveSession.FrameRate - 1)
        Me._msPerTick = 1000 / 30

        Me._isBattleRunning = False
        Me._isResultScreen = False
        Me._isBattleOver = False
        Me._isRankingPage = False
        Me._isLeaving = False
        Me._isStageCleared = False
        Me._isRankUp = False
        Me._canShowRanking = False
        Me._squadBonusRate = 1
        Me._noDamageRate = 1

        Me._currentLevel = 0
        Me._targetLevel = 0
        Me._levelStep = 0
        Me._blinkAlpha = 0

        ' The opening fade from black down to the ready screen (held at 127 until 準備ＯＫ？).
        Me._fadeLevel = 255
        Me._fadeHoldCount = 0
        Me._isFadingToBlack = False
        Me._isFadingFromBlack = True
        Me._scrollOffset = 0
        Me._scrollStep = 1
        Me._bobPhase = 0
        Me._bobCounter = 0
        Me._bobDirection = True

        ' The two figures that walk in on the ready screen: used units, picked as the title does,
        ' standing on the 準備ＯＫ？ button.
        If GlobalData.ActiveSession.UsedUnitNumbers.Length > 0 Then
            Me._readyUnitLeft = GlobalData.ActiveSession.UsedUnitNumbers(Me._controller.Random.Next(GlobalData.ActiveSession.UsedUnitNumbers.Length))
            Me._readyUnitRight = GlobalData.ActiveSession.UsedUnitNumbers(Me._controller.Random.Next(GlobalData.ActiveSession.UsedUnitNumbers.Length))
        End If
        Me._readyLeftPos = New Point(0, Me._controller.GetWidgetRect(27).Y - 48)
        Me._readyRightPos = New Point(0, Me._controller.GetWidgetRect(27).Y - 48)

        If PB_Canvas.Visible = False Then PB_Canvas.Visible = True

        Call Me._frameClock.Reset()
        Call Me._frameClock.Start()
        Call Me._fpsClock.Reset()
        Call Me._fpsClock.Start()

    End Sub

    ''' <summary>
    ''' The battle's images. System.sgi holds the panel icons at fixed places (see README): the
    ''' eight 16 px icons, the gauge marker and its five level markers, the 32 px cursor tile and
    ''' the 3 x 5 status icons of 36 px, which the info panel shows at the portrait scale
    ''' (64 / cursor width). The stage's IMGBackground lists one 576 x 576 background per level
    ''' (H:n). Each enemy template's sheet (IMGName at IMGP, frames IMGSize) has three frames per
    ''' row and the rows down, left, right and up, as the unit sheets.
    ''' </summary>
    Private Sub LoadBattleImages(ByVal stageFile As String)

        Dim sheet As Bitmap = RecordCache.LoadBitmap(Path.Combine(GameSettings.ImageFolder, "System.sgi"))

        Me._attackIcon.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(0, 0, 16, 16)))
        Me._intervalIcon.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(16, 0, 16, 16)))
        Me._elementIcon0.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(32, 0, 16, 16)))
        Me._elementIcon1.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(48, 0, 16, 16)))
        Me._elementIcon2.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(64, 0, 16, 16)))
        ' Medals are drawn 13 px apart.
        Me._medalIcon0.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(80, 0, 12, 12)))
        Me._medalIcon1.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(96, 0, 12, 12)))
        Me._medalIcon2.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(112, 0, 12, 12)))

        Me._marker.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(0, 16, 20, 20)))
        Me._levelMarkers = New TextEffects.CachedTexture(4) {}
        For i As Integer = 0 To Me._levelMarkers.Length - 1
            Me._levelMarkers(i).BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(20 + 20 * i, 16, 20, 20)))
        Next

        Me._cursorTile.BuildTexture(TextEffects.CropBitmap(sheet, New Rectangle(0, 36, 32, 32)))
        Dim scale As Integer = 64 \ Me._cursorTile.Width

        Me._statusIcons = New TextEffects.CachedTexture(2, 4) {}
        Me._statusIconsLarge = New TextEffects.CachedTexture(2, 4) {}
        For frame As Integer = 0 To 2
            For status As Integer = 0 To 4
                Dim icon As Bitmap = TextEffects.CropBitmap(sheet, New Rectangle(36 * status, 68 + 36 * frame, 36, 36))
                Me._statusIcons(frame, status).BuildTexture(icon)
                Dim large As New Bitmap(36 * scale, 36 * scale, Imaging.PixelFormat.Format32bppArgb)
                Dim largeGraphics As Graphics = Graphics.FromImage(large)
                TextEffects.SetQualityHints(largeGraphics)
                largeGraphics.DrawImage(icon, 0, 0, large.Width, large.Height)
                Me._statusIconsLarge(frame, status).BuildTexture(large)
            Next
        Next

        Dim backgrounds() As String = RecordCache.GetValue("StageInfo", "IMGBackground", "", stageFile).Split(","c)
        Me._backgrounds = New TextEffects.CachedTexture(backgrounds.Length - 1) {}
        For level As Integer = 0 To backgrounds.Length - 1
            Me._backgrounds(level).BuildTexture(TextEffects.CropBitmap(RecordCache.LoadBitmap(Path.Combine(GameSettings.ImageFolder, backgrounds(level))), New Rectangle(0, 0, 576, 576)))
        Next

        ' Directions 1 up, 2 right, 3 down and 4 left (ActionType) take sheet rows 3, 2, 0 and
        ' 1; 0 and 5 take the down row.
        Me._enemySprites = New TextEffects.CachedTexture(Me._enemyTemplates.Length - 1, 5, 2) {}
        Me._enemyPortraits = New TextEffects.CachedTexture(Me._enemyTemplates.Length - 1, 5, 2) {}
        Dim lastFile As String = ""
        For kind As Integer = 0 To Me._enemyTemplates.Length - 1
            Dim section As String = "Enemy" & kind.ToString.PadLeft(2, "0"c)
            Dim file As String = RecordCache.GetValue(section, "IMGName", "", stageFile)
            If file.CompareTo(lastFile) <> 0 Then
                lastFile = file
                sheet = RecordCache.LoadBitmap(Path.Combine(GameSettings.ImageFolder, file))
            End If
            Dim origin() As Integer = Me.ToIntegers(RecordCache.GetValue(section, "IMGP", "0,0", stageFile))
            Dim size As Size = Me._enemyTemplates(kind).Footprint
            For direction As Integer = 0 To 5
                Dim row As Integer
                Select Case direction
                    Case 1
                        row = 3
                    Case 2
                        row = 2
                    Case 4
                        row = 1
                    Case Else
                        row = 0
                End Select
                For frame As Integer = 0 To 2
                    Dim cell As Bitmap = TextEffects.CropBitmap(sheet, New Rectangle(origin(0) + size.Width * frame, origin(1) + size.Height * row, size.Width, size.Height))
                    Me._enemySprites(kind, direction, frame).BuildTexture(cell)
                    ' The info panel's portrait: the frame scaled to 64 px wide.
                    Dim portrait As New Bitmap(64, size.Height * 64 \ size.Width, Imaging.PixelFormat.Format32bppArgb)
                    Dim portraitGraphics As Graphics = Graphics.FromImage(portrait)
                    TextEffects.SetQualityHints(portraitGraphics)
                    portraitGraphics.DrawImage(cell, 0, 0, portrait.Width, portrait.Height)
                    Me._enemyPortraits(kind, direction, frame).BuildTexture(portrait)
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' A comma list of numbers; an empty text gives an empty array.
    ''' </summary>
    Private Function ToIntegers(ByVal text As String) As Integer()
        If text.Length = 0 Then Return New Integer() {}
        Return Array.ConvertAll(Of String, Integer)(text.Split(","c), AddressOf Integer.Parse)
    End Function

    ''' <summary>
    ''' A range pattern, rows joined by "/" and cells by ",", as grid(x, y) with the unit on the
    ''' middle cell: "0,1,0/1,1,1/0,1,0" is the four neighbours and the unit's own cell.
    ''' </summary>
    Private Function ReadArea(ByVal text As String) As Integer(,)
        Dim rows() As String = Split(text, "/")
        Dim grid(rows(0).Split(","c).Length - 1, rows.Length - 1) As Integer
        For y As Integer = 0 To rows.Length - 1
            Dim cells() As Integer = Me.ToIntegers(rows(y))
            For x As Integer = 0 To cells.Length - 1
                grid(x, y) = cells(x)
            Next
        Next
        Return grid
    End Function

    ''' <summary>
    ''' ChargeCounter lines joined by "/"; Nothing when there are none, as the special-cell
    ''' groups are checked.
    ''' </summary>
    Private Function ReadChargeCounters(ByVal text As String) As ChargeCounter()
        If text.Length = 0 Then Return Nothing
        Dim lines() As String = Split(text, "/")
        Dim counters(lines.Length - 1) As ChargeCounter
        For i As Integer = 0 To lines.Length - 1
            counters(i) = New ChargeCounter(lines(i))
        Next
        Return counters
    End Function

#End Region

End Class
