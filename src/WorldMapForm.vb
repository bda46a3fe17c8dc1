'World map screen
Public Class WorldMapForm

#Region "fields"
    ''' <summary>
    ''' Set from the constructor. ReturnToTitle restarts, fades in and shows this form, and
    ''' WorldMapForm_Shown hides it once the map takes over.
    ''' </summary>
    Private titleForm As MenuForm              'title screen form
    ''' <summary>
    ''' Area number from the constructor. A value above 0 is appended to the stage file and world
    ''' map image names. Its digits also start every key in UnlockedStages and ClearedStages that
    ''' belongs to this area, e.g. area 1, stage 3 gives "103".
    ''' </summary>
    Private stageFileNo As Integer             'stage file number
    ''' <summary>
    ''' Built in LoadStageSettings and passed to every RecordCache.GetValue call that reads map
    ''' rows, stage entries, item names and BGM numbers.
    ''' </summary>
    Private stageFilePath As String            'stage settings
    Private commonSettingsPath As String       'common settings

    ''' <summary>
    ''' Length of one logic frame, set to 1000 / 30 in InitFrameTiming. SpsTimer_Tick divides
    ''' elapsed milliseconds by it to find the current slot.
    ''' </summary>
    Private frameMilliseconds As Double        'milliseconds per frame
    Private baseFrameRate As Integer           'initial frame rate (dummy)
    ''' <summary>
    ''' Length of one redraw slot, 1000 / FrameRate, set in the constructor after FrameRate has been
    ''' clamped to 1..30.
    ''' </summary>
    Private fpsFrameMilliseconds As Double     'milliseconds per frame (for fps)
    ''' <summary>
    ''' frameCount and fpsCount are raised by SpsTimer_Tick and TimerFPS_Tick. CheckTimer_Tick moves
    ''' them into lastFrameCount and lastFpsCount once a second, and Canvas_Paint prints that last
    ''' pair.
    ''' </summary>
    Private frameCount As Integer              'frames counted in the current second
    Private lastFrameCount As Integer          'frames counted in the previous second
    Private fpsCount As Integer                'redraws counted in the current second
    Private lastFpsCount As Integer            'redraws counted in the previous second
    Private fadeInSpeed As Integer             'fade-in speed
    Private fadeOutSpeed As Integer            'fade-out speed

    ''' <summary>
    ''' Restarted at the end of LoadStageEntries. SpsTimer_Tick does nothing while it is stopped, so
    ''' stopping it when a battle opens or in ReturnToTitle freezes the map animation.
    ''' </summary>
    Private frameWatch As New Stopwatch        'stopwatch (for frames)
    ''' <summary>
    ''' Started by CheckTimer_Tick. While it is stopped, Canvas_Paint leaves out the rate text.
    ''' </summary>
    Private counterWatch As New Stopwatch      'stopwatch (for the counters)
    ''' <summary>
    ''' Times the redraw slots in TimerFPS_Tick. It is started and stopped together with frameWatch.
    ''' </summary>
    Private fpsWatch As New Stopwatch          'stopwatch (for fps)

    ''' <summary>
    ''' True only while TimerFPS_Tick runs RefreshCanvas. DrawMap applies the shake offset only
    ''' then, so redraws made by BeginFadeIn and BeginFadeOut draw the map unshaken.
    ''' </summary>
    Private redrawForFps As Boolean            'redraw requested by the fps timer
    Private redrawForFrame As Boolean          'redraw requested by the frame timer
    Private fadingToMapchip As Boolean         'during fade to mapchip select screen
    ''' <summary>
    ''' Set by the Yes widget in phase 11. Once the fade-out reaches full black and no sound is
    ''' playing, SpsTimer_Tick opens the battle form. This flag and fadingToTitle also make
    ''' BeginFadeOut silence the BGM.
    ''' </summary>
    Private fadingToBattle As Boolean          'during fade to battle screen
    Private fadingToTitle As Boolean           'during fade to title screen
    ''' <summary>
    ''' Set by FailAndExit, by a failed map parse and by LoadStageSettings when the stage file is
    ''' absent. WorldMapForm_Load returns to the title when it is set, and WndProc passes it to
    ''' SaveSettings.
    ''' </summary>
    Private hasError As Boolean = False        'error occurred (return to the title screen)
    ''' <summary>
    ''' The whole 800 x 600 canvas, set in the constructor. It is used for the tiled background and
    ''' for the fade cover.
    ''' </summary>
    Private screenRect As RectHolder           'screen location information
    ''' <summary>
    ''' The 768 x 576 map area at (16,12). Canvas_Paint translates by its corner before DrawMap, and
    ''' mouse points inside it are made relative to that corner.
    ''' </summary>
    Private mapRect As RectHolder              'stage location information
    Private stageGraphics As Graphics          'stage screen Graphics
    ''' <summary>
    ''' Indexed (column, row). Each cell holds a stage number, 600 for an event cell, or -1 for a
    ''' cell whose text is not a number.
    ''' </summary>
    Private tiles(,) As Tile2                  'mapchip information
    ''' <summary>
    ''' Stays Nothing until InitializeWorldMap fills it. That Nothing check decides whether
    ''' InitializeWorldMap loads the map, images and commanders at all.
    ''' </summary>
    Private backgrounds() As TextEffects.CachedTexture  'stage backgrounds
    ''' <summary>
    ''' Indexed by stage number and sized to the largest number on the map plus one. Slot 0 is never
    ''' filled by LoadStageEntries, and a number without a Title keeps Number 0.
    ''' </summary>
    Private stages() As StageRecord            'information of each stage
    ''' <summary>
    ''' Stage numbers parsed from this area's keys in UnlockedStages.
    ''' </summary>
    Private openStages() As Integer            'opened stages of this area
    ''' <summary>
    ''' Filled by LoadClearFlags from this area's keys in ClearedStages, as stage numbers. It is an
    ''' empty array, not Nothing, when no key matches.
    ''' </summary>
    Private clearedStages() As Integer         'stages of this area cleared with ☆
    Private startPoints() As Point             'start index (for each stage)
    ''' <summary>
    ''' Holds the screen state. Phase 0 is the plain map, 11 is the stage prompt for the stage in
    ''' the selected index, and 6 is the commander panel with selected index 600. Its sub-phase is 0
    ''' with no squad chosen and 5 to 7 for squads A to C. It also does widget hit tests and
    ''' drawing, and supplies the shake and blink values.
    ''' </summary>
    Private selector As BattleState2           'choices on the stage screen
    Private fadingFromBlack As Boolean         'screen is fading in from black
    Private fadingToBlack As Boolean           'screen is fading out to black
    ''' <summary>
    ''' Alpha of the black cover, kept within 0..255. Fading in lowers it by 8 per frame and fading
    ''' out raises it by 8.
    ''' </summary>
    Private fadeAlpha As Integer = 0           'fade value
    ''' <summary>
    ''' Refreshed every frame from selector.GetAnimationValue. It is the alpha of the white tile
    ''' marks, the stage numbers and the blinking ring, so these all pulse together.
    ''' </summary>
    Private blinkAlpha As Integer = 0          'transparency value (for general)
    Private formationUnits() As BattleState    'characters in the formation
    ''' <summary>
    ''' One entry per commander section found in CommanderFilePath. The values held in TeamComrades
    ''' index it.
    ''' </summary>
    Private commanders() As BattleState        'commanders
    ''' <summary>
    ''' Read from ItemName/StatusGold with "Gold" as the default. It labels the gold rate in
    ''' DrawUnitPanel.
    ''' </summary>
    Private goldName As String                 'gold name
    ''' <summary>
    ''' Nothing while no ranking page is open. While it exists, the back widget reads as close, and
    ''' right or left clicks on it close the page instead of leaving the prompt.
    ''' </summary>
    Private rankingBrowser As WebBrowser       'ブラウザ
#End Region

    ''' <summary>
    ''' Called from WorldMapForm_Shown. It clears fades and selection, and loads the map, stages,
    ''' backgrounds and commanders only when backgrounds is Nothing. It then sets frame timing and
    ''' starts the fade-in. Each failure path reaches ReturnToTitle and leaves at once, because the
    ''' form is closed and disposed by then.
    ''' </summary>
    Private Sub InitializeWorldMap()
        fadingFromBlack = False
        fadingToBlack = False
        fadingToBattle = False
        fadingToTitle = False

        'Choices each initialized
        selector.SetPhase(0)
        ' -1 means no stage or event cell is chosen. DrawMap and the mouse handlers compare this
        ' index with tile numbers.
        selector.SetSelectedIndex(-1)

        'Map and images are loaded only once
        If backgrounds Is Nothing Then

            ' A placeholder only. The first LoadBitmap result replaces it, and the variable then
            ' holds whichever sheet was loaded last.
            Dim image As New Bitmap(1, 1)
            ' Name of the sheet last loaded into image, so commanders sharing one sheet read it
            ' only once.
            Dim lastFile As String = ""

            'Skill names
            selector.SkillLabels = New String(19) {}

            ' Twenty label slots are allocated. Indexes 0 and 2 to 17 are filled below, and 1,
            ' 18 and 19 stay unset. Each name goes to a fixed index, not in call order, and
            ' the array is later passed with Base36Digits to GetSkillNames in DrawUnitPanel.
            selector.SkillLabels(6) = RecordCache.GetValue("ItemName", "SkillSlow", "鈍化", stageFilePath)
            selector.SkillLabels(5) = RecordCache.GetValue("ItemName", "SkillCurse", "浄化", stageFilePath)
            selector.SkillLabels(4) = RecordCache.GetValue("ItemName", "SkillPoison", "毒化", stageFilePath)
            selector.SkillLabels(11) = RecordCache.GetValue("ItemName", "SkillTrade", "商人", stageFilePath)
            selector.SkillLabels(12) = RecordCache.GetValue("ItemName", "SkillSteal", "根刮", stageFilePath)
            selector.SkillLabels(0) = RecordCache.GetValue("ItemName", "SkillArea", "範囲", stageFilePath)
            selector.SkillLabels(2) = RecordCache.GetValue("ItemName", "SkillPower", "溜撃", stageFilePath)
            selector.SkillLabels(3) = RecordCache.GetValue("ItemName", "SkillChase", "連撃", stageFilePath)
            selector.SkillLabels(7) = RecordCache.GetValue("ItemName", "SkillSeal", "封魔", stageFilePath)
            selector.SkillLabels(8) = RecordCache.GetValue("ItemName", "SkillCure", "治癒", stageFilePath)
            selector.SkillLabels(14) = RecordCache.GetValue("ItemName", "SkillATP", "攻UP", stageFilePath)
            selector.SkillLabels(15) = RecordCache.GetValue("ItemName", "SkillATI", "速UP", stageFilePath)
            selector.SkillLabels(16) = RecordCache.GetValue("ItemName", "SkillEXP", "経UP", stageFilePath)
            selector.SkillLabels(17) = RecordCache.GetValue("ItemName", "SkillGold", "金UP", stageFilePath)
            selector.SkillLabels(13) = RecordCache.GetValue("ItemName", "SkillMoveUp", "移動", stageFilePath)
            selector.SkillLabels(9) = RecordCache.GetValue("ItemName", "SkillParry", "受流", stageFilePath)
            selector.SkillLabels(10) = RecordCache.GetValue("ItemName", "SkillGuard", "防御", stageFilePath)

            'Name of the gold
            goldName = RecordCache.GetValue("ItemName", "StatusGold", "Gold", stageFilePath)

            'Read stage background
            Dim backgroundInfo As String() = Split(RecordCache.GetValue("StageInfo", "IMGBackground", "System.sgi,20,20,64,32", stageFilePath), ",")
            ' IMGBackground is "file,x,y,width,height", the source rectangle of one background
            ' tile inside the image. The default takes a 64 x 32 cell at (20,20).
            Dim imagePath As String = IO.Path.Combine(GameSettings.ImageFolder, backgroundInfo(0))
            image = RecordCache.LoadBitmap(imagePath)
            Dim srcX As Integer
            Dim srcY As Integer
            Dim srcWidth As Integer
            Dim srcHeight As Integer

            ' A missing or non-numeric field throws here and returns to the title. With more
            ' than five fields no tiled texture is built and loading carries on. (A missing
            ' image file has already ended the program in LoadBitmap.)
            Try
                srcX = Integer.Parse(backgroundInfo(1))
                srcY = Integer.Parse(backgroundInfo(2))
                srcWidth = Integer.Parse(backgroundInfo(3))
                srcHeight = Integer.Parse(backgroundInfo(4))

                ' A background is built only with exactly five fields and an existing file.
                ' Otherwise MapBackground gets no brush and Canvas_Paint skips it.
                If backgroundInfo.Length = 5 AndAlso IO.File.Exists(imagePath) Then
                    'The image is tiled over the stage screen
                    Dim tiled As New Bitmap(screenRect.Bounds.Width, screenRect.Bounds.Height)
                    Dim tiledGraphics As Graphics = Graphics.FromImage(tiled)
                    ' This takes two steps. The cropped cell becomes a wrap-mode texture that
                    ' tiles an 800 x 600 bitmap, then MapBackground is rebuilt from that finished
                    ' bitmap so each paint fills the screen with one screen-sized image.
                    GlobalData.MapBackground.BuildTextureWithWrap(TextEffects.CropBitmap(image, New Rectangle(srcX, srcY, srcWidth, srcHeight)), System.Drawing.Drawing2D.WrapMode.Tile)
                    TextEffects.FillTexturedRect(tiledGraphics, GlobalData.MapBackground, screenRect.Bounds)
                    GlobalData.MapBackground.BuildTexture(tiled)
                End If

            Catch ex As Exception
                FailAndExit()
                Exit Sub
            End Try

            '===========================================================================================================================
            'Get number of mapchip rows
            Dim lastRow As Integer = -1
            ' Probes Y00, Y01, ... until a key returns empty, and lastRow ends as the last index
            ' present. With Y00 to Y17 present, Y18 is empty and lastRow is 17, giving 18 rows.
            Do
                lastRow += 1
                If RecordCache.GetValue("MAP", "Y" & lastRow.ToString.PadLeft(2, "0"c), "", stageFilePath).CompareTo("") = 0 Then
                    lastRow -= 1
                    Exit Do
                End If
            Loop


            Dim maxStageNo As Integer = 0          'highest stage number on the map

            ' The column count comes from Y00 alone. A later row with more cells indexes past the
            ' first dimension and throws into the Catch below. A shorter row leaves its last cells
            ' at their default.
            Try
                'Resize the mapchip information
                ReDim tiles(RecordCache.GetValue("MAP", "Y00", "", stageFilePath).Split(","c).Length - 1, lastRow)

                For row As Integer = 0 To tiles.GetLength(1) - 1   'Row
                    Dim col As Integer = 0
                    For Each cell As String In RecordCache.GetValue("MAP", "Y" & row.ToString.PadLeft(2, "0"c), "", stageFilePath).Split(","c)

                        'An event mapchip "◎" gets the number 600
                        Select Case cell
                            ' The event cell is stored as 600 and kept out of maxStageNo, so it
                            ' does not size the stages array.
                            Case "◎"
                                tiles(col, row).Reset(600)
                            Case Else
                                Dim tileNo As Integer
                                ' A cell such as "03" becomes stage 3 and may raise maxStageNo. A
                                ' blank or other text becomes -1, which matches no stage key and
                                ' draws nothing.
                                If Not Integer.TryParse(cell, tileNo) Then tileNo = -1
                                tiles(col, row).Reset(tileNo)
                                If maxStageNo < tileNo Then maxStageNo = tileNo
                        End Select

                        'Next mapchip of the row
                        col += 1
                    Next

                Next

            Catch ex As Exception
                ' A parse failure shows an error box, marks the error and goes back to the title.
                ' Exit Sub is needed because ReturnToTitle has already closed and disposed this
                ' form.
                MessageBox.Show("マップの初期化に失敗しました", "エラー：項目の値に誤りがあります", _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                hasError = True
                ReturnToTitle()
                Exit Sub
            End Try
            '===========================================================================================================================
            ReDim stages(maxStageNo)


            'Initialize the stage information
            Call LoadStageEntries()
            ' LoadStageEntries calls FailAndExit when no BGM entry is usable. This flag stops the
            ' rest of the loading on the closed form.
            If hasError Then Exit Sub

            'World map image
            ReDim backgrounds(0)

            ' Uses the same naming as the stage file: area 2 reads WorldMap2.sgi and area 0 reads
            ' WorldMap.sgi.
            If stageFileNo > 0 Then
                imagePath = IO.Path.Combine(GameSettings.ImageFolder, "WorldMap" & stageFileNo.ToString & ".sgi")
            Else
                imagePath = IO.Path.Combine(GameSettings.ImageFolder, "WorldMap.sgi")
            End If

            image = RecordCache.LoadBitmap(imagePath)
            ' The crop is exactly the 768 x 576 map area, which DrawMap draws at the map's own
            ' origin.
            backgrounds(0).BuildTexture(TextEffects.CropBitmap(image, New Rectangle(0, 0, 768, 576)))

            '===========================================================================================================================
            'Count the commanders
            Dim lastCommander As Integer
            ' Commander sections are named "0", "1", ..., and the first section without IMG ends
            ' the count. If sections 0 to 4 have IMG, section 5 stops the loop with lastCommander
            ' at 4, giving five commanders.
            For lastCommander = 0 To 99
                If RecordCache.GetValue(lastCommander.ToString, "IMG", "", GameSettings.CommanderFilePath).Length = 0 Then
                    lastCommander -= 1
                    Exit For
                End If
            Next

            ' If section 0 has no image there is no commander at all, so no squad can be shown and
            ' the form returns to the title.
            If lastCommander < 0 Then FailAndExit() : Exit Sub
            ReDim commanders(lastCommander)
            ' Each commander has seven 64 x 64 face cells and two 220 x 450 body cells, with one
            ' column per commander index.
            ReDim GlobalData.CommanderFaces(6, lastCommander)
            ReDim GlobalData.CommanderBodies(1, lastCommander)
            ReDim GlobalData.CommanderIcons(lastCommander)

            lastFile = "Dummy.sgi"
            For unitNo As Integer = 0 To commanders.Length - 1
                With commanders(unitNo)
                    ' Every commander gets ID 0 here, so they are told apart only by array index.
                    Dim id As Integer = 0                                                                                                                                          'ID
                    Dim unitName As String = RecordCache.GetValue(unitNo.ToString, "Name", "名無し", GameSettings.CommanderFilePath)                                                   'name
                    ' Each rate key is a comma-separated list parsed to numbers. A missing key
                    ' gives the single value 1.
                    Dim atpRates() As Double = Array.ConvertAll(Of String, Double)(RecordCache.GetValue(unitNo.ToString, "ATP", "1", GameSettings.CommanderFilePath).Split(","c), AddressOf Double.Parse)    'ATP UP
                    Dim atiRates() As Double = Array.ConvertAll(Of String, Double)(RecordCache.GetValue(unitNo.ToString, "ATI", "1", GameSettings.CommanderFilePath).Split(","c), AddressOf Double.Parse)    'ATI UP
                    Dim expRates() As Double = Array.ConvertAll(Of String, Double)(RecordCache.GetValue(unitNo.ToString, "EXP", "1", GameSettings.CommanderFilePath).Split(","c), AddressOf Double.Parse)   'EXP UP
                    Dim goldRates() As Double = Array.ConvertAll(Of String, Double)(RecordCache.GetValue(unitNo.ToString, "Gold", "1", GameSettings.CommanderFilePath).Split(","c), AddressOf Double.Parse) 'Gold UP
                    Dim skill As String = RecordCache.GetValue(unitNo.ToString, "Skill", "", GameSettings.CommanderFilePath)                                                           'Skill Name
                    Dim levelUps() As Integer = Array.ConvertAll(Of String, Integer)(RecordCache.GetValue(unitNo.ToString, "LVUP", "1", GameSettings.CommanderFilePath).Split(","c), AddressOf Integer.Parse)

                    .Initialize(id, unitName, atpRates, atiRates, expRates, goldRates, skill, levelUps)

                    'Read images
                    Dim imageInfo() As String = RecordCache.GetValue(unitNo.ToString, "IMG", "Dummy.sgi,0,0,32,32", GameSettings.CommanderFilePath).Split(","c)

                    ' IMG must have five fields: sheet name, face x and y, and body x and y. Any
                    ' other count returns to the title.
                    If imageInfo.Length <> 5 Then FailAndExit() : Exit Sub

                    ' The sheet is reloaded only when its name differs from the previous
                    ' commander's, so consecutive commanders on one sheet share a single load.
                    If lastFile.CompareTo(imageInfo(0)) <> 0 Then
                        'Avoid reading the same file twice
                        lastFile = imageInfo(0)
                        imagePath = IO.Path.Combine(GameSettings.ImageFolder, imageInfo(0))
                        image = RecordCache.LoadBitmap(imagePath)
                    End If


                    Try
                        Dim srcPos As New Point(Integer.Parse(imageInfo(1)), Integer.Parse(imageInfo(2)))
                        Dim cellSize As New Size(64, 64)

                        '=====================================================================================
                        'Small image (shown on the map)
                        Dim smallImage As Bitmap
                        Dim smallGraphics As Graphics

                        ' The map icon is the first 64 x 64 face cell scaled down to 10 x 10. It
                        ' is drawn on a 32-bit ARGB bitmap, so transparency is kept.
                        smallImage = New Bitmap(10, 10, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                        smallGraphics = Graphics.FromImage(smallImage)
                        TextEffects.SetQualityHints(smallGraphics)
                        smallGraphics.DrawImage(TextEffects.CropBitmap(image, New Rectangle(srcPos.X, srcPos.Y, cellSize.Width, cellSize.Height)), 0, 0, 10, 10)
                        smallGraphics.Dispose()

                        GlobalData.CommanderIcons(unitNo).BuildTexture(smallImage)
                        '=====================================================================================
                        '概観画像 - 上下左右に変わる顔の 各
                        For direction As Integer = 0 To GlobalData.CommanderFaces.GetLength(0) - 1
                            ' Face cells lie in a column below the face origin, with direction d
                            ' starting 64 * d pixels lower. With a face origin of (0,0), direction
                            ' 3 is read from (0,192).
                            GlobalData.CommanderFaces(direction, unitNo).BuildTexture(TextEffects.CropBitmap(image, New Rectangle(srcPos.X, srcPos.Y + (cellSize.Height * direction), cellSize.Width, cellSize.Height)))
                        Next


                        ' Body cells come from the second origin and also stack vertically, with
                        ' part 1 starting 450 pixels below part 0.
                        srcPos = New Point(Integer.Parse(imageInfo(3)), Integer.Parse(imageInfo(4)))
                        cellSize = New Size(220, 450)

                        '=====================================================================================
                        '全身画像
                        For part As Integer = 0 To GlobalData.CommanderBodies.GetLength(0) - 1
                            GlobalData.CommanderBodies(part, unitNo).BuildTexture(TextEffects.CropBitmap(image, New Rectangle(srcPos.X, srcPos.Y + (cellSize.Height * part), cellSize.Width, cellSize.Height)))
                        Next

                    Catch ex As Exception
                        FailAndExit()
                        Exit Sub

                    End Try

                End With
            Next
            '===========================================================================================================================
            selector.Initialize(1)
        End If


        ' Runs even when loading was skipped, so the slot tables always match the current
        ' FrameRate.
        InitFrameTiming()
        selector.SetMouseOverMap(True)
        ' Starts the fade from full black. Frames only begin to advance once LoadStageEntries has
        ' started frameWatch.
        BeginFadeIn()
    End Sub

    'Frame timing set-up: slot tables and stopwatches
    Private Sub InitFrameTiming()
        ' 30 frame slots of 33.3 ms each per second, whatever the fps setting.
        ReDim GlobalData.ActiveSession.SteppedSlots(30 - 1)
        ' Logic frames are fixed at 30 per second; FrameRate changes only how often the screen is
        ' redrawn.
        frameMilliseconds = 1000 / 30

        ' One redraw slot per configured frame; the constructor keeps FrameRate within 1..30.
        ReDim GlobalData.ActiveSession.DrawnSlots(GlobalData.ActiveSession.FrameRate - 1)

        ' Stopped, not reset; CheckTimer_Tick restarts it and zeros the counters.
        counterWatch.Stop()
    End Sub

    ''' <summary>
    ''' Advances the map 30 steps per second, however often the timer actually fires. It finds which
    ''' 1/30-second slot of the current second has been reached and runs one step for it, plus up to
    ''' four steps for earlier slots that were missed. It also ends a fade-out by opening the battle
    ''' form or returning to the title.
    ''' </summary>
    Private Sub SpsTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles SpsTimer.Tick
        '=======================================================================
        'Advance the frame animation
        If frameWatch.IsRunning = False Then Exit Sub
        Dim battle As BattleForm
        ' Once a full second has passed, every SteppedSlots slot is cleared and the stopwatch restarts,
        ' so slot numbers always count from the start of the current second.
        If frameWatch.ElapsedMilliseconds >= 1000 Then
            For i As Integer = 0 To GlobalData.ActiveSession.SteppedSlots.Length - 1
                GlobalData.ActiveSession.SteppedSlots(i) = False
            Next
            frameWatch.Reset()
            frameWatch.Start()
        Else
            ' Slot index of the current frame within this second: elapsed milliseconds divided
            ' by the frame length, rounded to the nearest slot. Each handled slot is marked in
            ' SteppedSlots, so a tick that lands in an already handled slot does nothing.
            Dim frame As Integer = Convert.ToInt32(frameWatch.ElapsedMilliseconds / frameMilliseconds)
            If frame < 30 AndAlso GlobalData.ActiveSession.SteppedSlots(frame) = False Then
                redrawForFrame = True
                If Me.P_Base.Visible = False Then Me.P_Base.Visible = True

                'Catch up on up to four skipped frames
                Dim skipped As Integer = 0
                ' Slots are checked backwards from frame - 1, and the chain stops at the first one
                ' already done. At slot 10, with slots 9 and 8 unmarked and 7 marked, skipped
                ' becomes 2 and the loop below runs three steps.
                If frame > 0 AndAlso GlobalData.ActiveSession.SteppedSlots(frame - 1) = False Then
                    skipped += 1 : GlobalData.ActiveSession.SteppedSlots(frame - 1) = True
                    If frame > 1 AndAlso GlobalData.ActiveSession.SteppedSlots(frame - 2) = False Then
                        skipped += 1 : GlobalData.ActiveSession.SteppedSlots(frame - 2) = True
                        If frame > 2 AndAlso GlobalData.ActiveSession.SteppedSlots(frame - 3) = False Then
                            skipped += 1 : GlobalData.ActiveSession.SteppedSlots(frame - 3) = True
                            If frame > 3 AndAlso GlobalData.ActiveSession.SteppedSlots(frame - 4) = False Then
                                skipped += 1 : GlobalData.ActiveSession.SteppedSlots(frame - 4) = True
                            End If
                        End If
                    End If
                End If

                ' Runs skipped + 1 passes, each a full logic step. Animation, shake and fade
                ' therefore keep their per-frame speed even when ticks arrive late.
                For i As Integer = 0 To skipped
                    blinkAlpha = selector.GetAnimationValue()
                    selector.CompactQueues()
                    selector.AdvanceFrame()
                    If selector.IsShaking() Then selector.TickShake()

                    ' Fading in lowers alpha by 8 each step. Once it drops below 0 it is set to 0
                    ' and the flag is cleared, 32 steps after starting from 255.
                    If fadingFromBlack Then
                        fadeAlpha -= 8
                        If fadeAlpha < 0 Then
                            fadingFromBlack = False
                            fadeAlpha = 0
                        End If
                    ElseIf fadingToBlack Then
                        fadeAlpha += 8
                        ' Clamped at 255. The screen stays fully black, and this check repeats
                        ' every frame until AudioPlayer.GetPlayingCount() returns 0, so the screen switch
                        ' waits on that value.
                        If fadeAlpha > 255 Then
                            fadeAlpha = 255
                            ' The battle branch is tried before the title branch. Only one of the
                            ' two flags is ever set, by the phase 11 and phase 0 click branches
                            ' respectively.
                            If fadingToBattle AndAlso AudioPlayer.GetPlayingCount() = 0 Then
                                'Open the battle screen
                                PB_Canvas.Visible = False
                                fadingToBattle = False
                                fadingToBlack = False
                                Try
                                    ' The window position is kept in the session unless UseFullScreen is
                                    ' set, the same rule used when returning to the title.
                                    If GlobalData.ActiveSession.UseFullScreen = False Then GlobalData.ActiveSession.WindowLocation = Me.Location
                                    ' Both stopwatches stop, so SpsTimer_Tick returns at once and
                                    ' the redraw slots stay as they are while the battle form
                                    ' runs.
                                    frameWatch.Stop()
                                    fpsWatch.Stop()
                                    ' The battle form receives this form, the area number and the
                                    ' selected stage number.
                                    battle = New BattleForm(Me, stageFileNo, selector.GetSelectedIndex())
                                    battle.Show()
                                Catch ex As Exception
                                    ' If the battle form could not be built, input is turned
                                    ' back on, BeginFadeIn() runs again and both stopwatches restart
                                    ' so the map keeps animating. The fade flags were already
                                    ' cleared above, so no new fade starts.
                                    Me.Enabled = True
                                    MessageBox.Show("ファイルが破損しています", "エラー：ステージファイル取得失敗", _
                                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    BeginFadeIn()
                                    frameWatch.Reset()
                                    frameWatch.Start()
                                    fpsWatch.Reset()
                                    fpsWatch.Start()
                                End Try
                            ElseIf fadingToTitle AndAlso AudioPlayer.GetPlayingCount() = 0 Then
                                ' Leaving for the title waits on AudioPlayer.GetPlayingCount() in the same
                                ' way as the battle.
                                fadingToBlack = False
                                ' ReturnToTitle disables both timers, then closes and disposes
                                ' this form.
                                ReturnToTitle()
                            End If
                        End If
                    End If

                    ' Counts every step, catch-up steps included, for the system rate shown on
                    ' screen.
                    frameCount += 1
                    ' Marks the current slot; the catch-up slots were already marked above.
                    GlobalData.ActiveSession.SteppedSlots(frame) = True
                Next
            End If
            redrawForFrame = False
        End If
    End Sub

    ''' <summary>
    ''' Paces redraws to FrameRate per second, using fpsWatch and DrawnSlots the same way
    ''' SpsTimer_Tick paces logic steps. There is no catch-up here: a missed redraw slot is simply
    ''' skipped.
    ''' </summary>
    Private Sub TimerFPS_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerFPS.Tick
        'Redraw at the configured fps
        If fpsWatch.ElapsedMilliseconds >= 1000 Then
            For i As Integer = 0 To GlobalData.ActiveSession.DrawnSlots.Length - 1
                GlobalData.ActiveSession.DrawnSlots(i) = False
            Next
            fpsWatch.Reset()
            fpsWatch.Start()
        Else
            ' FPS slots are 1000 / FrameRate ms long. With FrameRate = 20 each slot is 50 ms, so at most 20
            ' redraws happen per second. DrawnSlots marks the slots already drawn and is cleared each
            ' second.
            Dim frame As Integer = Convert.ToInt32(fpsWatch.ElapsedMilliseconds / fpsFrameMilliseconds)

            '今時点の値が未処理なら
            If frame < GlobalData.ActiveSession.FrameRate AndAlso GlobalData.ActiveSession.DrawnSlots(frame) = False Then
                ' Refresh paints the canvas at once, so redrawForFps is true for exactly this
                ' paint. That lets DrawMap tell it apart from the redraws made by the fade
                ' methods.
                redrawForFps = True
                RefreshCanvas()
                redrawForFps = False
                ' The BGM is serviced once per redraw, so it follows the redraw rate rather than
                ' the logic rate.
                AudioPlayer.UpdateBgm()

                fpsCount += 1
                GlobalData.ActiveSession.DrawnSlots(frame) = True

                System.Threading.Thread.Sleep(1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs before Shown. If the constructor set hasError because the stage file was absent, the
    ''' form goes straight back to the title.
    ''' </summary>
    Private Sub WorldMapForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If hasError Then
            ReturnToTitle()
        Else
            ' The stored window position is reused, so the map opens where the previous screen
            ' was.
            Me.Location = GlobalData.ActiveSession.WindowLocation
            ' The canvas stays hidden until BeginFadeIn shows it. P_Base is made visible on
            ' the first processed frame.
            PB_Canvas.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Applies the layout, attaches input and paint handlers, starts the timers, hides the title
    ''' and then runs InitializeWorldMap.
    ''' </summary>
    Private Sub WorldMapForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        GlobalData.WindowedLayout.ApplyLayout(Me, P_Base)

        'Set the mouse and keyboard events
        AddHandler PB_Canvas.Paint, AddressOf Me.Canvas_Paint
        ' The handlers are attached only after the form is shown.
        AddHandler PB_Canvas.MouseUp, AddressOf Me.Canvas_MouseUp
        AddHandler PB_Canvas.MouseMove, AddressOf Me.Canvas_MouseMove
        AddHandler Me.KeyUp, AddressOf Me.WorldMapForm_KeyUp
        PB_Canvas.Tag = 1

        'Start the timers
        System.Threading.Thread.Sleep(600)
        ' SpsTimer_Tick stays idle until LoadStageEntries starts frameWatch.
        SpsTimer.Enabled = True
        TimerFPS.Enabled = True
        ' CheckTimer, which keeps the per-second frame and redraw counts, runs only when ShowFps is
        ' set.
        If GlobalData.ActiveSession.ShowFps Then
            ' CheckTimer keeps the counters that Canvas_Paint prints.
            CheckTimer.Enabled = True
        Else
            CheckTimer.Enabled = False
        End If

        redrawForFrame = True
        redrawForFps = False

        'Hide the title screen
        titleForm.Visible = False

        'Initialization of the world map
        InitializeWorldMap()
    End Sub

    ''' <summary>
    ''' Stops timers and stopwatches and stores the window position, then restarts and shows the
    ''' title. It hands topmost from this form to the title with short pauses, so the title is in
    ''' front when this form closes and is disposed. Callers must return at once afterwards, because
    ''' the form no longer exists.
    ''' </summary>
    Private Sub ReturnToTitle()
        'Disable the timer events
        SpsTimer.Enabled = False
        TimerFPS.Enabled = False

        frameWatch.Stop()
        fpsWatch.Stop()
        fadingToTitle = False

        Me.TopMost = True
        ' The window position is saved only in windowed mode, the same rule used when a battle
        ' opens.
        If GlobalData.ActiveSession.UseFullScreen = False Then GlobalData.ActiveSession.WindowLocation = Me.Location

        'Returns to the title screen
        titleForm.RestartTitle()
        titleForm.FadeIn()
        titleForm.Visible = True
        titleForm.Update()
        System.Threading.Thread.Sleep(300)
        Me.TopMost = False
        titleForm.TopMost = True
        System.Threading.Thread.Sleep(300)
        Me.Close()
        titleForm.TopMost = False
        Me.Dispose()
    End Sub

    'Shared handling of errors
    Public Sub FailAndExit()
        hasError = True      'Error occurred, return to the title
        ReturnToTitle()
    End Sub

    ''' <summary>
    ''' Called from the constructor, before the form is shown. An absent stage file only sets
    ''' hasError, and WorldMapForm_Load then returns to the title.
    ''' </summary>
    Private Sub LoadStageSettings()
        '-----------------------------------------------------------------------------------------------------------
        'Get the file of the stage
        If stageFileNo > 0 Then
            ' Area 2 gives WorldMapPath + "2.sgf", and area 0 gives WorldMapPath + ".sgf".
            stageFilePath = GameSettings.WorldMapPath + CStr(stageFileNo) + ".sgf"
        Else
            stageFilePath = GameSettings.WorldMapPath + ".sgf"
        End If

        'File pre-validation
        If IO.File.Exists(stageFilePath) = False Then
            MessageBox.Show("設定ファイルが見つかりませんでした" & vbCrLf & vbCrLf & _
                            "場所『" & stageFilePath & "』", "エラー：ファイルが存在しません", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            hasError = True      'Error occurred, return to the title
        End If

        '-----------------------------------------------------------------------------------------------------------
        LoadClearFlags()
        '-----------------------------------------------------------------------------------------------------------
    End Sub

    '開かれたステージと、クリアアイコン(☆)データの読み込み
    Private Sub LoadClearFlags()
        ' Keys are three characters: the area digit followed by a two-digit stage number. With
        ' area 2, "203" passes both tests and "03" is parsed to stage 3; keys of other lengths or
        ' areas are ignored. It reads both session lists as they are now, so it runs again after
        ' LoadStageEntries has added clears and unlocks.
        Dim list As New ArrayList

        'Opened stages
        If GlobalData.ActiveSession.UnlockedStages.Count > 0 Then '何らかのステージを開くことが可能になってるなら
            Dim openKey As String
            For Each openKey In GlobalData.ActiveSession.UnlockedStages
                If openKey.Length = 3 AndAlso openKey.StartsWith(stageFileNo.ToString) Then
                    list.Add(openKey.Substring(1, 2))
                End If
            Next
            If list.Count > 0 Then
                ' Integer.Parse throws if the two characters after the area digit are not digits.
                openStages = Array.ConvertAll(Of String, Integer)(DirectCast(list.ToArray(GetType(String)), String()), AddressOf Integer.Parse)
            Else
                ' ReDim to -1 leaves an empty array rather than Nothing.
                ReDim openStages(-1)
            End If
        Else
            ReDim openStages(-1)
        End If


        'Stages cleared with ☆
        list.Clear()
        If GlobalData.ActiveSession.ClearedStages.Count > 0 Then
            Dim clearKey As String
            For Each clearKey In GlobalData.ActiveSession.ClearedStages
                If clearKey.Length = 3 AndAlso clearKey.StartsWith(stageFileNo.ToString) Then
                    list.Add(clearKey.Substring(1, 2))
                End If
            Next
            If list.Count > 0 Then
                clearedStages = Array.ConvertAll(Of String, Integer)(DirectCast(list.ToArray(GetType(String)), String()), AddressOf Integer.Parse)
            Else
                ReDim clearedStages(-1)
            End If
        Else
            ReDim clearedStages(-1)
        End If
    End Sub

#Region "Initialization"
    ''' <summary>
    ''' Reads each stage's title, unlock list, comments and local ranking, and records ☆ clears and
    ''' the unlocks they give. It then refreshes the open and clear lists, opens the BGM tracks,
    ''' resets the selection, starts both stopwatches and begins the BGM. The stages array and
    ''' stageFilePath must already be set, as InitializeWorldMap does.
    ''' </summary>
    Public Sub LoadStageEntries()
        ' The stored position is applied only in windowed mode.
        If GlobalData.ActiveSession.UseFullScreen = False Then Me.Location = GlobalData.ActiveSession.WindowLocation
        ' Puts the pointer at the origin of area 1, outside the map, until the first mouse move.
        selector.SetTarget(New Point(0, 0), 1)

        '===============================================================================================================================
        '各ステージの情報を読み込む
        For stageNo As Integer = 1 To stages.Length - 1

            'Stage key (area number + stage number)
            Dim stageKey As String = stageFileNo.ToString & stageNo.ToString.PadLeft(2, "0"c)

            ' Sections are named by two-digit stage numbers such as "03". An empty Title marks a
            ' number with no stage.
            stages(stageNo).Title = RecordCache.GetValue(stageNo.ToString.PadLeft(2, "0"c), "Title", "", stageFilePath)

            'Only if the stage exists
            If stages(stageNo).Title.Length > 0 Then
                ' StageUnLock lists keys that are added as they are to the open list once this
                ' stage is cleared. PendingUnlocks also receives this list when the stage is chosen.
                stages(stageNo).UnlockKeys = Split(RecordCache.GetValue(stageNo.ToString.PadLeft(2, "0"c), "StageUnLock", "0", stageFilePath), ",")
                stages(stageNo).Number = stageNo

                'Comment1 ~ 4
                Dim list As New ArrayList
                ' There are always four comment lines, empty when a key is absent, so
                ' DrawStageInfo always draws four lines under the title.
                For commentNo As Integer = 1 To 4
                    list.Add(RecordCache.GetValue(stageNo.ToString.PadLeft(2, "0"c), "Comment" & commentNo.ToString, "", stageFilePath))
                Next
                stages(stageNo).Comments = DirectCast(list.ToArray(GetType(String)), String())
                ' The same list is reused to collect the ranking lines.
                list.Clear()


                'Local ranking: score/date/mark
                Dim entries() As String = Split(RecordCache.GetValue(stageFileNo.ToString, stageNo.ToString.PadLeft(2, "0"c), "", GameSettings.RankingFilePath), ",")
                ' The ranking file has one section per area and one key per two-digit stage. The
                ' value is a comma list of "score/date/mark" entries. An empty value splits into
                ' one empty string, which this test skips.
                If entries.Length <> 1 OrElse entries(0).Length <> 0 Then
                    For rank As Integer = 0 To entries.Length - 1
                        Dim parts() As String = Split(entries(rank), "/")
                        Dim score As Integer
                        ' A score that fails to parse stays 0. It produces no line, but its mark
                        ' is still checked.
                        Integer.TryParse(parts(0), score)
                        ' Negative scores are ignored entirely.
                        If score >= 0 Then
                            Try
                                ' The line is the rank padded to two, then the score padded to
                                ' ten, both made full-width. Then come the mark, a full-width
                                ' space and the date number laid out through the digit pattern. An
                                ' entry lacking a date or mark throws, and the empty Catch drops
                                ' it.
                                If score > 0 Then
                                    list.Add( _
                                    StrConv((rank + 1).ToString.PadLeft(2, " "c), VbStrConv.Wide) & "位" & _
                                    StrConv(score.ToString.PadLeft(10, " "c), VbStrConv.Wide) & "点" & _
                                    parts(2) & "　" & _
                                    Long.Parse(parts(1)).ToString("0000/00/00 00:00:00"))
                                End If

                                '☆は倒せた事を意味してるので記録する
                                If parts(2).CompareTo("☆") = 0 AndAlso _
                                GlobalData.ActiveSession.ClearedStages.IndexOf(stageKey) = -1 Then
                                    ' Any ranking entry marked ☆ records the stage as cleared,
                                    ' once.
                                    GlobalData.ActiveSession.ClearedStages.Add(stageKey)
                                End If

                            Catch ex As Exception

                            End Try
                        End If
                    Next

                    'クリア済みなら、そこから新しく開かれるステージを開く
                    If GlobalData.ActiveSession.ClearedStages.IndexOf(stageKey) > -1 Then
                        ' A clear found now, or one recorded earlier, opens every stage listed
                        ' in StageUnLock. The IndexOf checks keep UnlockedStages free of duplicates.
                        For Each unlockKey As String In stages(stageNo).UnlockKeys
                            ' Keys are added exactly as written in StageUnLock, whose default is
                            ' "0".
                            If GlobalData.ActiveSession.UnlockedStages.IndexOf(unlockKey) = -1 Then
                                GlobalData.ActiveSession.UnlockedStages.Add(unlockKey)
                            End If
                        Next
                    End If
                End If


                ' RankingLines is set for every titled stage, even when it is empty. DrawStageInfo
                ' reads its length.
                stages(stageNo).RankingLines = DirectCast(list.ToArray(GetType(String)), String())
            Else
                '未知の領域
                stages(stageNo).Number = 0
            End If
        Next
        '===============================================================================================================================

        LoadClearFlags()
        '-----------------------------------------------------------------------------------------------------------
        'BGM元情報の取得
        AudioPlayer.CloseAllMusic()

        Dim bgmList As New ArrayList

        ' Reads BGM_00 upward in the CommonSetting section and stops at the first empty value. A
        ' numeric value such as "5" opens BGM_05.sgs under the name BGM_05 at the session volume.
        ' A non-numeric value is skipped but does not end the loop.
        For i As Integer = 0 To 99

            Dim value As String = RecordCache.GetValue("CommonSetting", "BGM_" & i.ToString.PadLeft(2, "0"c), "", stageFilePath)
            If value.Length <= 0 Then Exit For

            Dim bgmNo As Integer
            If Integer.TryParse(value, bgmNo) Then
                Dim bgmFile As String = IO.Path.Combine(GameSettings.SoundFolder, "BGM_" & bgmNo.ToString.PadLeft(2, "0"c) & ".sgs")
                AudioPlayer.OpenMusic(IO.Path.GetFileNameWithoutExtension(bgmFile), bgmFile, GlobalData.ActiveSession.BgmVolume)

                bgmList.Add(bgmNo)
            End If
        Next

        ' With no usable track the map has no music, so it returns to the title.
        If bgmList.Count < 1 Then FailAndExit() : Exit Sub

        ' Holds the track numbers in the order they were read.
        AudioPlayer.BgmTracks = DirectCast(bgmList.ToArray(GetType(Integer)), Integer())
        '-----------------------------------------------------------------------------------------------------------
        selector.SetPhase(0)
        selector.SetSelectedIndex(-1)
        ' Starting frameWatch here is what lets SpsTimer_Tick begin stepping.
        frameWatch.Reset()
        frameWatch.Start()
        fpsWatch.Reset()
        fpsWatch.Start()


        AudioPlayer.PlayBgm(0)
        ' Input is enabled again here, after all stage and BGM data are in place.
        Me.Enabled = True
    End Sub
#End Region

#Region "Fade processing"
    'Show the canvas and fade in from black (also the return from a battle)
    Public Sub BeginFadeIn()
        ' The canvas is hidden at Load and when a battle opens, so it is shown again before the
        ' first fade frame.
        If PB_Canvas.Visible = False Then PB_Canvas.Visible = True

        ' SpsTimer_Tick lowers it by 8 per frame, so the map is clear after 32 frames.
        fadeAlpha = 255
        fadingFromBlack = True
        fadingToBlack = False
        ' Paints the black frame at once, before the first timer step.
        RefreshCanvas()
    End Sub

    'Start fading the screen to black
    Public Sub BeginFadeOut()
        If PB_Canvas.Visible = False Then PB_Canvas.Visible = True

        ' Rises by 8 per step. After 32 steps it passes 255 and is clamped there, and
        ' SpsTimer_Tick then waits for silence before switching screens.
        fadeAlpha = 0

        fadingFromBlack = False
        fadingToBlack = True
        RefreshCanvas()

        'Silence the BGM
        If fadingToTitle OrElse fadingToBattle Then
            AudioPlayer.PlayBgm(-3)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Sets the paint styles, creates the controls, stores the title form and area, and sets the
    ''' screen and map rectangles. It then loads the stage settings and clamps FrameRate. The other
    ''' files are read later, in InitializeWorldMap.
    ''' </summary>
    Public Sub New(ByRef menu As MenuForm, ByVal areaNo As Integer)
        ' User painting with double buffering keeps the full-canvas redraws from flickering.
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.CacheText, True)

        InitializeComponent()

        titleForm = menu
        stageFileNo = areaNo
        screenRect = New RectHolder
        mapRect = New RectHolder
        ' The map sits at (16,12) with size 768 x 576. That leaves 16 pixels left and right (16 +
        ' 768 + 16 = 800) and 12 pixels top and bottom (12 + 576 + 12 = 600).
        screenRect.SetBounds(0, 0, 800, 600)
        mapRect.SetBounds(16, 12, 768, 576)

        LoadStageSettings()

        ' Values of 30 or more, and 0 or less, become 30, so FrameRate stays in 1..30 and an FPS slot
        ' lasts between 33.3 and 1000 ms.
        If GlobalData.ActiveSession.FrameRate >= 30 OrElse GlobalData.ActiveSession.FrameRate <= 0 OrElse GlobalData.ActiveSession.FrameRate.ToString.Length = 0 Then
            ' For example, 20 stays 20 with 50 ms slots, while 45 or 0 becomes 30 with 33.3 ms
            ' slots.
            GlobalData.ActiveSession.FrameRate = 30
            fpsFrameMilliseconds = 1000 / 30
        Else
            fpsFrameMilliseconds = 1000 / GlobalData.ActiveSession.FrameRate
        End If
    End Sub

    Private Sub RefreshCanvas()
        PB_Canvas.Refresh()
    End Sub

    ''' <summary>
    ''' Runs on every canvas refresh. It draws the tiled background over the whole screen, the rate
    ''' text when counting is on, and then the map in its own coordinates.
    ''' </summary>
    Private Sub Canvas_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        TextEffects.SetQualityHints(g)

        'Tiled background over the whole screen (not built when IMGBackground is unusable)
        If GlobalData.MapBackground.Brush IsNot Nothing Then
            TextEffects.FillTexturedRect(g, GlobalData.MapBackground, screenRect.Bounds)
        End If

        ' The rate text needs both ShowFps, which enables CheckTimer, and a running counterWatch.
        ' It therefore appears only after the first CheckTimer tick.
        If CheckTimer.Enabled AndAlso counterWatch.IsRunning Then
            Dim fpsFont As New Font("ＭＳ ゴシック", 8.5, FontStyle.Bold)
            TextEffects.DrawOutlinedText(g, "フレームレート：" & StrConv(lastFpsCount.ToString.PadLeft(3, " "c), VbStrConv.Wide, 0) & "　システムレート：" & StrConv(lastFrameCount.ToString.PadLeft(3, " "c), VbStrConv.Wide, 0), fpsFont, Color.White, 0, 0)
        End If

        'The map is drawn in its own coordinates, offset by the map's corner
        g.TranslateTransform(mapRect.Bounds.X, mapRect.Bounds.Y)
        DrawMap(g)
        ' The translation is undone so that further drawing on this Graphics is back in screen
        ' coordinates.
        g.TranslateTransform(-(mapRect.Bounds.X), -(mapRect.Bounds.Y))
    End Sub

    ''' <summary>
    ''' Mouse moves are ignored during fades. Otherwise the pointer position goes to the selector,
    ''' in the same two areas Canvas_MouseUp uses.
    ''' </summary>
    Private Sub Canvas_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If fadingFromBlack OrElse fadingToBlack Then Exit Sub

        ' The areas of Canvas_MouseUp: a point inside the map is made relative to its (16,12)
        ' corner and reported as area 2, the one the map's widgets answer to.
        If mapRect.Bounds.Contains(e.Location) Then
            selector.SetTarget(New Point(e.X - mapRect.Bounds.X, e.Y - mapRect.Bounds.Y), 2)
        Else
            selector.SetTarget(e.Location, 1)
        End If
    End Sub

    Private Sub WorldMapForm_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' As on the title screen, no key does anything on the map.
    End Sub

    ''' <summary>
    ''' The right button steps back; the left button hits widgets and map cells depending on the
    ''' phase. Both are ignored during fades.
    ''' </summary>
    Private Sub Canvas_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        'No input while fading
        If fadingFromBlack OrElse fadingToBlack Then Exit Sub

        ' In phase 11 it leaves the prompt, or only closes the ranking page if one is open. In
        ' phase 6 it first drops a chosen squad, then leaves the panel. In any other phase it
        ' closes the page and clears the selection.
        If e.Button = MouseButtons.Right Then
            If selector.GetPhase() = 11 Then
                If rankingBrowser Is Nothing Then
                    selector.SetPhase(0)
                    selector.SetSelectedIndex(-1)
                Else
                    CloseRankingBrowser()
                End If
            ElseIf selector.GetPhase() = 6 Then
                If selector.GetSubPhase() > 0 Then
                    selector.SetSubPhase(0)
                Else
                    selector.SetPhase(0)
                    selector.SetSelectedIndex(-1)
                End If
            Else
                CloseRankingBrowser()
                selector.SetPhase(0)
                selector.SetSelectedIndex(-1)
            End If

        ElseIf e.Button = MouseButtons.Left Then
            Dim pt As Point
            Dim area As Integer
            If mapRect.Bounds.Contains(e.Location) Then
                pt = New Point(e.X - mapRect.Bounds.X, e.Y - mapRect.Bounds.Y)
                area = 2
            Else
                pt = e.Location
                area = 1
            End If

            If area = 2 Then
                ' Converts pixels to a cell: subtract 16, divide by 32 and round with CInt.
                ' Example: x = 100 gives 84 / 32 = 2.625, column 3, the cell drawn from 96 to 128.
                ' Math.Abs folds points left of or above 16 back to small positive values.
                Dim col As Integer = CInt(Math.Abs((pt.X - 16) / 32))
                Dim row As Integer = CInt(Math.Abs((pt.Y - 16) / 32))

                ' A click on a cell outside the parsed grid is ignored.
                If col < tiles.GetLength(0) AndAlso row < tiles.GetLength(1) Then
                    If selector.GetPhase() = 11 Then
                        'Stage selected
                        If selector.TestWidgetHit(1, pt) Then
                            fadingToBattle = True
                            ' The chosen stage's StageUnLock keys are handed over before the fade
                            ' starts.
                            GlobalData.ActiveSession.PendingUnlocks = stages(selector.GetSelectedIndex()).UnlockKeys
                            BeginFadeOut()
                            ' Disabling the form blocks input until LoadStageEntries or the battle
                            ' error path enables it again.
                            Me.Enabled = False
                        ElseIf selector.TestWidgetHit(2, pt) Then
                            selector.SetPhase(0)
                            selector.SetSelectedIndex(-1)
                            CloseRankingBrowser()
                        ElseIf GlobalData.ActiveSession.EnableNetConnect AndAlso selector.TestWidgetHit(3, pt) Then
                            ' OpenRankingBrowser does nothing if a page is already open.
                            OpenRankingBrowser()
                        ElseIf selector.TestWidgetHit(0, pt) Then
                            If rankingBrowser Is Nothing Then
                                selector.SetPhase(0)
                                selector.SetSelectedIndex(-1)
                            Else
                                CloseRankingBrowser()
                            End If
                        End If

                    ElseIf selector.GetPhase() = 6 Then
                        'Commander assignment
                        If selector.TestWidgetHit(4, pt) Then
                            ' Widgets 4 to 6 are squads A to C and set sub-phases 5 to 7, so
                            ' the sub-phase minus 5 is the squad's slot in TeamComrades.
                            selector.SetSubPhase(5)
                        ElseIf selector.TestWidgetHit(5, pt) Then
                            selector.SetSubPhase(6)
                        ElseIf selector.TestWidgetHit(6, pt) Then
                            selector.SetSubPhase(7)
                        ElseIf selector.GetSubPhase() > 0 Then
                            If selector.TestWidgetHit(0, pt) Then
                                selector.SetSubPhase(0)
                            Else
                                ' Widgets 7 to 16 map to picks 0 to 9.
                                Dim picked As Integer = -1
                                If selector.TestWidgetHit(7, pt) Then
                                    picked = 0
                                ElseIf selector.TestWidgetHit(8, pt) Then
                                    picked = 1
                                ElseIf selector.TestWidgetHit(9, pt) Then
                                    picked = 2
                                ElseIf selector.TestWidgetHit(10, pt) Then
                                    picked = 3
                                ElseIf selector.TestWidgetHit(11, pt) Then
                                    picked = 4
                                ElseIf selector.TestWidgetHit(12, pt) Then
                                    picked = 5
                                ElseIf selector.TestWidgetHit(13, pt) Then
                                    picked = 6
                                ElseIf selector.TestWidgetHit(14, pt) Then
                                    picked = 7
                                ElseIf selector.TestWidgetHit(15, pt) Then
                                    picked = 8
                                ElseIf selector.TestWidgetHit(16, pt) Then
                                    picked = 9
                                End If

                                ' Only picks 0 to 2 have any effect, matching the three commander
                                ' icons drawn in DrawUnitPanel.
                                If picked > -1 AndAlso picked < 3 Then
                                    'Swap with the squad that had this commander
                                    Dim slot As Integer = selector.GetSubPhase() - 5
                                    Dim previous As Integer = GlobalData.ActiveSession.TeamComrades(slot)
                                    For k As Integer = 0 To 2
                                        If picked = GlobalData.ActiveSession.TeamComrades(k) Then
                                            GlobalData.ActiveSession.TeamComrades(k) = previous
                                            Exit For
                                        End If
                                    Next
                                    GlobalData.ActiveSession.TeamComrades(slot) = picked
                                    selector.SetSubPhase(0)
                                End If
                            End If
                        ElseIf selector.TestWidgetHit(0, pt) Then
                            selector.SetPhase(0)
                            selector.SetSelectedIndex(-1)
                        End If

                    Else
                        ' On the plain map, widget 0 starts the fade to the title. The cell test
                        ' below still runs for the same click.
                        If selector.TestWidgetHit(0, pt) AndAlso rankingBrowser Is Nothing Then
                            fadingToTitle = True
                            BeginFadeOut()
                            Me.Enabled = False
                        End If

                        ' A cell counts as an opened stage when the area digit plus its two-digit
                        ' number is in UnlockedStages; area 1 and cell 3 look up "103".
                        If GlobalData.ActiveSession.UnlockedStages.IndexOf(stageFileNo.ToString & tiles(col, row).GetTerrain().ToString.PadLeft(2, "0"c)) > -1 Then
                            selector.SetPhase(11)
                            selector.SetSelectedIndex(tiles(col, row).GetTerrain())
                            CloseRankingBrowser()
                        ElseIf tiles(col, row).GetTerrain() = 600 Then
                            ' The event cell opens the commander panel with no squad chosen.
                            selector.SetPhase(6)
                            selector.SetSelectedIndex(600)
                            selector.SetSubPhase(0)
                            CloseRankingBrowser()
                        Else
                            selector.SetPhase(0)
                            selector.SetSelectedIndex(-1)
                            CloseRankingBrowser()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#Region "Drawing"
    ''' <summary>
    ''' Draws the world map
    ''' </summary>
    ''' <param name="g">描き込み先</param>
    ''' <remarks></remarks>
    Public Sub DrawMap(ByRef g As Graphics)
        'Background
        If redrawForFps AndAlso selector.IsShaking() Then
            ' The shake offset is used only for redraws made by TimerFPS_Tick and only outside
            ' phase 0. Otherwise the map image sits at the origin.
            If selector.GetPhase() <> 0 Then
                TextEffects.DrawTexture(g, backgrounds(0), selector.GetShakeOffset())
            Else
                TextEffects.DrawTexture(g, backgrounds(0), New Point(0, 0))
            End If
        Else
            TextEffects.DrawTexture(g, backgrounds(0), New Point(0, 0))
        End If

        ' One brush per call, whose alpha is the blink value, shared by every white mark and
        ' disposed at the end.
        Dim brush As SolidBrush = New SolidBrush(Color.FromArgb(blinkAlpha, 255, 255, 255))

        '全てのマップチップ
        For row As Integer = 0 To tiles.GetLength(1) - 1
            ' Rows are the outer loop and columns the inner one. Each cell is 32 pixels, drawn at
            ' (column * 32, row * 32) in map coordinates.
            For col As Integer = 0 To tiles.GetLength(0) - 1

                If GlobalData.ActiveSession.UnlockedStages.IndexOf(stageFileNo.ToString & tiles(col, row).GetTerrain().ToString.PadLeft(2, "0"c)) > -1 Then
                    'Opened stage
                    Dim posX As Integer = col * 32
                    Dim posY As Integer = row * 32

                    ' During the stage prompt only the selected stage is drawn, with its mark,
                    ' ring, information panels and Yes/No widgets, plus Net when enabled. Other
                    ' opened stages are not drawn.
                    If selector.GetPhase() = 11 Then
                        If selector.GetSelectedIndex() = tiles(col, row).GetTerrain() Then
                            'White mark
                            TextEffects.FillRect(g, brush.Color, New Rectangle(posX + 6, posY + 6, 22, 22))

                            ' The 48 x 48 ring starts 8 pixels before the 32-pixel cell and ends 8
                            ' pixels after it, so it is centred on the cell.
                            Dim marker As Rectangle = New Rectangle(posX - 8, posY - 8, 48, 48)

                            'Selection frame
                            TextEffects.DrawEllipses(g, _
                                  New Rectangle() {marker, marker, marker}, _
                                  New Integer() {2, 10, 1}, _
                                  New Color() {Color.FromArgb(255, 120, 120, 255), _
                                               Color.FromArgb(blinkAlpha, 0, 0, 255), _
                                               Color.FromArgb(255, 255, 255, 255)})

                            DrawStageInfo(g)

                            selector.DrawWidget(g, 1, "は" & "　" & "い")
                            selector.DrawWidget(g, 2, "いいえ")
                            If GlobalData.ActiveSession.EnableNetConnect Then selector.DrawWidget(g, 3, "ネット")

                        End If

                    Else
                        'White mark
                        TextEffects.FillRect(g, brush.Color, New Rectangle(posX + 6, posY + 6, 22, 22))

                        If GlobalData.ActiveSession.UnlockedStages.Count > 0 Then
                            Dim labelFont As Font = New Font("ＭＳ ゴシック", 18, System.Drawing.FontStyle.Bold)
                            Dim label As String = tiles(col, row).GetTerrain().ToString
                            ' One-digit stage numbers are drawn in their full-width form, and
                            ' longer numbers as they are.
                            If label.Length = 1 Then
                                label = StrConv(label, VbStrConv.Wide)
                            End If
                            ' The colour shows the clear state: red when the stage key is not in
                            ' ClearedStages, blue when it is, both using the blink alpha.
                            If GlobalData.ActiveSession.ClearedStages.IndexOf(stageFileNo.ToString & tiles(col, row).GetTerrain().ToString.PadLeft(2, "0"c)) = -1 Then
                                'Not cleared: red
                                TextEffects.DrawTwoToneOutlinedText(g, label, labelFont, Color.White, Color.FromArgb(blinkAlpha, 255, 0, 0), posX, posY + 4)
                            Else
                                'Cleared: blue
                                TextEffects.DrawTwoToneOutlinedText(g, label, labelFont, Color.White, Color.FromArgb(blinkAlpha, 0, 0, 255), posX, posY + 4)
                            End If
                            labelFont.Dispose()
                        End If

                    End If

                ElseIf tiles(col, row).GetTerrain() = 600 Then
                    'Event mapchip
                    Dim eventX As Integer = col * 32
                    Dim eventY As Integer = row * 32

                    ' The event cell gets its ring and the squad panel only while selected in
                    ' phase 6. In every other phase, the stage prompt included, only its white
                    ' mark is drawn.
                    If selector.GetPhase() = 6 Then
                        If selector.GetSelectedIndex() = tiles(col, row).GetTerrain() Then
                            'White mark
                            TextEffects.FillRect(g, brush.Color, New Rectangle(eventX + 6, eventY + 6, 22, 22))

                            Dim marker As Rectangle = New Rectangle(eventX - 8, eventY - 8, 48, 48)

                            'Selection frame
                            TextEffects.DrawEllipses(g, _
                                  New Rectangle() {marker, marker, marker}, _
                                  New Integer() {2, 10, 1}, _
                                  New Color() {Color.FromArgb(255, 120, 120, 255), _
                                               Color.FromArgb(blinkAlpha, 0, 0, 255), _
                                               Color.FromArgb(255, 255, 255, 255)})

                            DrawUnitPanel(g)

                        End If

                    Else
                        'White mark
                        TextEffects.FillRect(g, brush.Color, New Rectangle(eventX + 6, eventY + 6, 22, 22))

                    End If
                End If
            Next
        Next


        'Return button
        If rankingBrowser Is Nothing Then
            ' The back widget reads as title screen on the plain map, as back in any other phase,
            ' and as close while a ranking page is open.
            If selector.GetPhase() > 0 Then
                selector.DrawWidget(g, 0, "戻　る")
            Else
                selector.DrawWidget(g, 0, "タイトル画面")
            End If
        Else
            selector.DrawWidget(g, 0, "閉じる")
        End If
        selector.DrawUnitEffects(g, 2)
        brush.Dispose()

        'Fade processing
        If fadingFromBlack OrElse fadingToBlack Then
            ' The fade cover is drawn in screen coordinates. The map offset is undone, the whole
            ' 800 x 600 screen is filled black at fadeAlpha, and the offset is put back for
            ' Canvas_Paint to undo.
            g.TranslateTransform(-(mapRect.Bounds.X), -(mapRect.Bounds.Y))
            TextEffects.FillRect(g, _
                 Color.FromArgb(fadeAlpha, 0, 0, 0), _
                 screenRect.Bounds)
            g.TranslateTransform(mapRect.Bounds.X, mapRect.Bounds.Y)
        End If
    End Sub

    ''' <summary>
    ''' 現在のステージ情報を描き込む
    ''' </summary>
    ''' <param name="g">描き込み先</param>
    ''' <remarks></remarks>
    Friend Sub DrawStageInfo(ByRef g As Drawing.Graphics)
        ' Draws three panels in map coordinates: text at (34,10), question at (434,210) and
        ' ranking at (34,210).
        Dim radius As Integer = 20

        'Text area
        Dim textArea As New Rectangle(34, 10, 700, 200)
        'Question area
        Dim questionArea As New Rectangle(434, 210, 300, 114)
        'Rankings
        Dim rankingArea As Rectangle
        If rankingBrowser Is Nothing Then
            ' The ranking box height grows with the list as 60 + (lines + 1) * 25, so three lines
            ' give 160 pixels. With a page open, the box moves to x = -18.
            rankingArea = New Rectangle(34, 210, 400, 60 + ((stages(selector.GetSelectedIndex()).RankingLines.Length + 1) * 25))
        Else
            rankingArea = New Rectangle(-18, 210, 400, 60 + ((stages(selector.GetSelectedIndex()).RankingLines.Length + 1) * 25))
        End If

        ' Each panel is three entries in the parallel arrays. The first is the panel with the
        ' value 0 in translucent black, the second the panel with 5 in white, and the third the
        ' panel shrunk by 5 on every side with 1 in white.
        TextEffects.DrawRoundRects(g, _
              New Rectangle() {textArea, textArea, New Rectangle(textArea.X + 5, textArea.Y + 5, textArea.Width - 10, textArea.Height - 10), _
                               questionArea, questionArea, New Rectangle(questionArea.X + 5, questionArea.Y + 5, questionArea.Width - 10, questionArea.Height - 10), _
                               rankingArea, rankingArea, New Rectangle(rankingArea.X + 5, rankingArea.Y + 5, rankingArea.Width - 10, rankingArea.Height - 10)}, _
              New Integer() {radius, radius, radius, _
                             radius, radius, radius, _
                             radius, radius, radius}, _
              New Integer() {0, 5, 1, _
                             0, 5, 1, _
                             0, 5, 1}, _
              New Color() {Color.FromArgb(150, 0, 0, 0), Color.White, Color.White, _
                           Color.FromArgb(150, 0, 0, 0), Color.White, Color.White, _
                           Color.FromArgb(150, 0, 0, 0), Color.White, Color.White})

        '---------------------------------------------------------------------

        Dim textFont As New Font("ＭＳ ゴシック", 14, System.Drawing.FontStyle.Bold)

        Dim textX As Integer = textArea.X + 30
        Dim textY As Integer = textArea.Y + 30
        Dim line As Integer = 0
        Dim lineHeight As Integer = 30

        'Stage number and title
        TextEffects.DrawText(g, _
              "Stage:" & stages(selector.GetSelectedIndex()).Number.ToString.PadLeft(2, "0"c) & "　" & _
                stages(selector.GetSelectedIndex()).Title, _
              textFont, _
              Color.White, _
              textX, textY + (line * lineHeight))
        line += 1

        'Comments of the stage
        For Each comment As String In stages(selector.GetSelectedIndex()).Comments
            TextEffects.DrawText(g, _
                  comment, _
                  textFont, _
                  Color.White, _
                  textX, textY + (line * lineHeight))
            line += 1
        Next

        '----------------------------------------------------------------------------------------------
        'Question
        textX = questionArea.X + 30
        textY = questionArea.Y + 30
        line = 0
        TextEffects.DrawText(g, _
              "依頼を引き受けますか？", _
              textFont, _
              Color.White, _
              textX, textY + (line * lineHeight))
        '----------------------------------------------------------------------------------------------

        '----------------------------------------------------------------------------------------------
        'Rankings
        textX = rankingArea.X + 15
        textY = rankingArea.Y + 30
        line = 0
        TextEffects.DrawText(g, _
              "ランキング(ローカル)", _
              textFont, _
              Color.White, _
              textX + 15, textY + (line * lineHeight))
        line = 0

        ' Ranking lines start 70 pixels below the panel top and are 25 pixels apart in a smaller
        ' font, which the height formula above allows for.
        textY = rankingArea.Y + 70
        lineHeight = 25
        textFont.Dispose()
        textFont = New Font("ＭＳ ゴシック", 10, System.Drawing.FontStyle.Bold)
        For Each entry As String In stages(selector.GetSelectedIndex()).RankingLines
            TextEffects.DrawText(g, _
                  entry, _
                  textFont, _
                  Color.White, _
                  textX, textY + (line * lineHeight))
            line += 1
        Next
        textFont.Dispose()
        '----------------------------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Draws the squads and their commanders
    ''' </summary>
    ''' <param name="g"></param>
    ''' <remarks></remarks>
    Friend Sub DrawUnitPanel(ByRef g As Graphics)
        ' Draws the three squad panels. Once a squad is chosen, it also draws the ring round that
        ' squad and the commander list.
        Dim brush As New SolidBrush(Color.FromArgb(blinkAlpha, 255, 255, 255))

        Dim radius As Integer = 20

        Dim panel As Rectangle    'Information field
        For squad As Integer = 0 To 2

            ' Squad panels use widgets 4 to 6, the same rectangles that Canvas_MouseUp hit-tests.
            panel = selector.GetWidgetRect(4 + squad)
            Dim title As String
            Select Case squad
                Case 0
                    title = "部隊 Ａ"
                Case 1
                    title = "部隊 Ｂ"
                Case Else
                    title = "部隊 Ｃ"

            End Select

            TextEffects.DrawRoundRects(g, _
                  New Rectangle() {panel, panel, New Rectangle(panel.X + 5, panel.Y + 5, panel.Width - 10, panel.Height - 10)}, _
                  New Integer() {radius, radius, radius}, _
                  New Integer() {0, 5, 1}, _
                  New Color() {Color.FromArgb(150, 0, 0, 0), Color.White, Color.White})

            '----------------------------------------------------------------------------------------------
            Dim unitNo As Integer = GlobalData.ActiveSession.TeamComrades(squad)

            ' unitNo, taken from TeamComrades, indexes both commanders and CommanderFaces, so every TeamComrades
            ' entry has to stay below the commander count.
            Dim baseX As Integer = panel.X + 18
            ' Lays out a title line, a blank line, then the name, level, two rate lines and the
            ' skills, 15 pixels apart. The text starts 68 pixels to the right of the face icon.
            Dim baseY As Integer = panel.Y + 15
            Dim indent As Integer = 68
            Dim lineHeight As Integer = 15
            Dim line As Integer = 0

            Dim textFont As Font = New Font("ＭＳ ゴシック", 17)
            TextEffects.DrawOutlinedText(g, title, textFont, Color.White, baseX + 49, baseY + (lineHeight * line))

            line += 2
            textFont.Dispose()
            textFont = New Font("ＭＳ ゴシック", 8.5!)
            'Icon
            TextEffects.DrawTexture(g, GlobalData.CommanderFaces(0, unitNo), New Point(baseX, baseY + 5 + (lineHeight * line)))

            'Name
            TextEffects.DrawText(g, "Name: " & commanders(unitNo).GetName(), textFont, Color.White, baseX + indent, baseY + (lineHeight * line))
            'Lv exp
            line += 1

            ' A commander at maximum level shows only experience, padded to 9, in place of level
            ' and next-level cost.
            If commanders(unitNo).GetLevelText().CompareTo("MAX") <> 0 Then
                TextEffects.DrawText(g, "Lv:" & commanders(unitNo).GetLevelText().PadLeft(3, " "c) & _
                            " EXP:" & _
                            commanders(unitNo).GetExperience().ToString.PadLeft(4, " "c) & "/" & _
                            commanders(unitNo).GetNextLevelCost().ToString.PadLeft(4, " "c), textFont, Color.White, baseX + indent, baseY + (lineHeight * line))
            Else
                TextEffects.DrawText(g, "Lv:MAX EXP:" & _
                            commanders(unitNo).GetExperience().ToString.PadLeft(9, " "c), textFont, Color.White, baseX + indent, baseY + (lineHeight * line))
            End If

            line += 1
            'ATP / ATI
            TextEffects.DrawText(g, _
                  "ATP:" & ("x" & Format(commanders(unitNo).GetAtpRate(), "0.0")).PadLeft(5, " "c) & _
                  "  " & _
                  "ATI:" & ("x" & commanders(unitNo).GetIntervalRate().ToString("0.0")).PadLeft(5, " "c), _
                  textFont, Color.White, baseX + indent, baseY + (lineHeight * line))
            line += 1
            'EXP / Gold
            TextEffects.DrawText(g, _
                  "EXP:" & ("x" & Format(commanders(unitNo).GetExpRate(), "0.0")).PadLeft(5, " "c) & _
                  " " & _
                  goldName & ":" & ("x" & commanders(unitNo).GetGoldRate().ToString("0.0")).PadLeft(5, " "c), _
                  textFont, Color.White, baseX + indent, baseY + (lineHeight * line))
            line += 1

            'Skill - two per line
            '-------------------------------------------------------
            Dim skills As String() = commanders(unitNo).GetSkillNames(selector.SkillLabels, selector.Base36Digits)
            ' Skills go two per line, with "SKL: " before the first line and four spaces before
            ' the rest. Five skills a to e give "SKL: a b", "    c d" and "    e". An odd last
            ' skill ends a line alone, and no skills draw nothing.
            Dim prefix As String = "SKL: "
            Dim lineText As String = ""
            Dim newLine As Boolean
            For k As Integer = 0 To skills.Length - 1
                If k Mod 2 = 1 OrElse k = skills.Length - 1 Then
                    lineText += skills(k)
                    newLine = True
                Else
                    lineText += skills(k) & " "
                    newLine = False
                End If

                If newLine Then
                    TextEffects.DrawText(g, prefix & lineText, textFont, Color.White, baseX + indent, baseY + (lineHeight * line))
                    prefix = "    "
                    lineText = ""
                    line += 1
                End If
            Next
            '-------------------------------------------------------
            textFont.Dispose()

        Next

        ' Sub-phases 5 to 7 map back to widgets 4 to 6.
        If selector.GetSubPhase() > 0 Then
            '選択中の部隊を点滅
            panel = selector.GetWidgetRect(4 + selector.GetSubPhase() - 5)

            'Flashing border
            Dim highlight As Rectangle = New Rectangle(panel.X - 16, panel.Y - ((panel.Width - panel.Height) \ 2 + 16), _
                                                       panel.Width + 32, panel.Width + 32)
            ' The ring is a square whose side is the panel width + 32, raised so its centre
            ' matches the panel's. A 200 x 100 panel gives a 232-pixel square starting 66 pixels
            ' above the panel, centred 50 pixels below the panel top.
            TextEffects.DrawEllipses(g, _
                  New Rectangle() {highlight, highlight, highlight}, _
                  New Integer() {2, 10, 1}, _
                  New Color() {Color.FromArgb(255, 120, 120, 255), _
                               Color.FromArgb(blinkAlpha, 0, 0, 255), _
                               Color.FromArgb(255, 255, 255, 255)})


            '指揮官一覧の枠
            panel = selector.GetWidgetRect(7)
            panel.X -= 10
            panel.Y -= 18
            panel.Width = 320
            panel.Height = 99
            ' The list box is fixed at 320 x 99 and centred across the 768-pixel map: (768 - 320)
            ' \ 2 = 224.
            panel.X = (768 - panel.Width) \ 2
            TextEffects.DrawRoundRects(g, _
                  New Rectangle() {panel, panel, New Rectangle(panel.X + 5, panel.Y + 5, panel.Width - 10, panel.Height - 10)}, _
                  New Integer() {radius, radius, radius}, _
                  New Integer() {0, 5, 1}, _
                  New Color() {Color.FromArgb(150, 0, 0, 0), Color.White, Color.White})

            'Commander icons
            '-----------------------------------------------------------------------
            ' Only the first three commanders are offered.
            For k As Integer = 0 To 2
                ' Commanders 0 to 2 are drawn at widgets 7 to 9, each with a blinking white cover
                ' over its 64 x 64 face.
                TextEffects.DrawTexture(g, GlobalData.CommanderFaces(0, k), New Point(selector.GetWidgetRect(k + 7).X, selector.GetWidgetRect(k + 7).Y))
                TextEffects.FillRect(g, brush.Color, New Rectangle(selector.GetWidgetRect(k + 7).X, selector.GetWidgetRect(k + 7).Y, 64, 64))
            Next
        End If

        '部隊選択
        If selector.GetSubPhase() = 0 Then
            ' The first caption is drawn in both cases; the second appears once a squad is chosen.
            TextEffects.DrawCaption(g, "指揮官を変更する部隊を選択", Color.White, Color.FromArgb(120, 0, 0, 0), New Rectangle(125, selector.GetWidgetRect(4).Y - 60, 518, 40))
        Else
            TextEffects.DrawCaption(g, "指揮官を変更する部隊を選択", Color.White, Color.FromArgb(120, 0, 0, 0), New Rectangle(125, selector.GetWidgetRect(4).Y - 60, 518, 40))
            TextEffects.DrawCaption(g, "担当する指揮官を選択", Color.White, Color.FromArgb(120, 0, 0, 0), New Rectangle(125, selector.GetWidgetRect(7).Y - 78, 518, 40))
        End If
    End Sub
#End Region

#Region "Timer"
    ''' <summary>
    ''' The first tick after InitFrameTiming stopped counterWatch starts it and zeros both counters.
    ''' After that, each full second publishes the counts and restarts the watch.
    ''' </summary>
    Private Sub CheckTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles CheckTimer.Tick
        If counterWatch.IsRunning = False Then
            counterWatch.Start()
            frameCount = 0
            fpsCount = 0
        End If
        If counterWatch.ElapsedMilliseconds >= 1000 Then
            lastFrameCount = frameCount
            frameCount = 0

            lastFpsCount = fpsCount
            fpsCount = 0

            counterWatch.Reset()
            counterWatch.Start()
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Opens the online ranking page
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenRankingBrowser()
        ' Opens at most one page. It does nothing when net access is off or a page already exists.
        If GlobalData.ActiveSession.EnableNetConnect = False Then Exit Sub

        Try
            If rankingBrowser Is Nothing Then

                ' CheckSiteReachable() is checked before anything is created. When it fails, only a message is
                ' shown and no browser is kept.
                If GlobalData.CheckSiteReachable() Then

                    rankingBrowser = New WebBrowser

                    'Size adjustment
                    rankingBrowser.MinimumSize = New Size(0, 0)
                    rankingBrowser.Name = "WebBrowser"
                    rankingBrowser.Size = New Size(576, 350)
                    ' The page is right-aligned in the map area: x = P_Base.X + 16 + (768 - 576) +
                    ' 16 = P_Base.X + 224, so the 576-pixel page ends at P_Base.X + 800. It sits
                    ' 100 pixels below the map top.
                    rankingBrowser.Location = New Point(P_Base.Location.X + mapRect.Bounds.Location.X + _
                                             (mapRect.Bounds.Width - rankingBrowser.Size.Width) + 16, _
                                             P_Base.Location.Y + mapRect.Bounds.Y + 100)
                    rankingBrowser.ScriptErrorsSuppressed = True

                    ' In the stage prompt, the page name is built from the area number and the
                    ' two-digit stage number. Otherwise a general page is shown.
                    If selector.GetPhase() = 11 Then
                        rankingBrowser.Navigate("http://www.game-site.example/Ranking01" & stageFileNo.ToString & selector.GetSelectedIndex().ToString.PadLeft(2, "0"c) & ".html")
                    Else
                        rankingBrowser.Navigate("http://www.game-site.example/Game01.html")
                    End If


                    Me.Controls.Add(rankingBrowser)
                    rankingBrowser.BringToFront()

                Else
                    MessageBox.Show("game-site.exampleに接続できませんでした", "インターネット接続エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        Catch ex As Exception

            ' Any failure while building or navigating discards the page through
            ' CloseRankingBrowser.
            CloseRankingBrowser()

        End Try
    End Sub

    ''' <summary>
    ''' Closes the online ranking page
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseRankingBrowser()
        ' Disposes the page and clears the field, which returns the back widget and right-click to
        ' their no-page behaviour.
        If rankingBrowser Is Nothing = False Then
            rankingBrowser.Dispose()
            rankingBrowser = Nothing
            Me.Controls.Remove(rankingBrowser)
        End If
    End Sub

    'クローズ要求が来たならば、そこで一度保存する場面
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Intercepts the window's close command before default handling. It closes the page, stops
        ' all sound, saves settings with the error flag and window position, waits a second and
        ' ends the process. Other messages go to the base handler, and exceptions are swallowed.
        Try
            ' &H112 is WM_SYSCOMMAND, and &HF060 is its close command.
            If m.Msg = &H112 Then
                If m.WParam.ToInt32 = &HF060 Then
                    'SC_CLOSE
                    CloseRankingBrowser()
                    AudioPlayer.CloseAllEffects()
                    AudioPlayer.CloseAllMusic()
                    GlobalData.ActiveSession.SaveSettings(hasError, Me.Location)

                    'Wait for the music to stop
                    System.Threading.Thread.Sleep(1000)

                    ' Environment.Exit ends the process here, so the close command never reaches
                    ' MyBase.WndProc.
                    Environment.Exit(0)
                End If
            End If
            MyBase.WndProc(m)
        Catch ex As Exception

        End Try
    End Sub

End Class
