' Renders one full frame of the battle screen onto the given Graphics in painter's order: the
' background, defence markers and level darkening, then the map row by row, then the header, speed
' banner, controller effects, the selection and hover overlays, and last the fade, pause or result
' panels. Each map row is swept in six passes, so sprites on lower rows overdraw those on the rows
' above. The method reads shared form state such as _cellGrid, _squadUnits, _enemies, _commanders,
' _controller and _blinkAlpha. Of the form's own fields it assigns only the X positions of the two
' ready figures. Whenever it fills _panelWindow.Bounds it shifts the Graphics transform and then
' restores it before drawing on.
Partial Public Class BattleForm
    Inherits Form

    ''' <summary>
    ''' The transform changes made below are made on the caller's Graphics object, so each
    ''' TranslateTransform is undone by a matching call before any later drawing. The tables indexed
    ''' here (_backgrounds, _cellGrid, _squadUnits, _enemies, _commanders and the sprite arrays)
    ''' must be loaded before the call, because every index is used as it stands.
    ''' </summary>
    Public Sub DrawStage(ByRef g As Graphics)

        ' Kind, direction and frame index _enemySprites in that order. They are set only for a
        ' live enemy, and the selection ring and gauge code below reads them again.
        Dim enemyKind As Integer
        Dim enemyDir As Integer
        Dim enemyFrame As Integer
        Dim dir As Integer

        ' offsetX and offsetY move a unit sprite away from its cell's top-left corner. They are
        ' computed for each unit before drawX and drawY.
        Dim offsetX As Integer
        Dim offsetY As Integer
        Dim col As Integer
        Dim row As Integer

        Dim textFont As Font

        Dim walkFrame As Integer
        Dim spriteNo As Integer
        Dim drawX As Integer
        Dim drawY As Integer

        Dim markerFont As Font
        Dim markerLabel As String

        ' Give each pass its sweep over the columns. Only pass 4 runs from right to left.
        Dim startCol As Integer
        Dim endCol As Integer
        Dim stepCol As Integer

        Dim highlightBrush As SolidBrush

        ' Holds the single source id in pass 20, or the cell's target list in pass 21.
        Dim unitIds() As Integer

        Dim gaugeWidth As Integer
        Dim gaugeX As Integer

        Dim gaugeBrush As SolidBrush
        Dim mainBrush As SolidBrush

        Dim smallFont As Font

        Dim shade As Integer
        Dim chargeShade As Integer

        Dim sealFont As Font

        ' Graphics from BeginCachedImage, used only while a seal image is built on a cache miss.
        Dim cacheGraphics As Graphics

        Dim timerValue As Integer

        Dim ringRect As Rectangle

        Dim greenBrush As SolidBrush
        Dim purpleBrush As SolidBrush
        Dim redBrush As SolidBrush

        Dim enemyIds() As Integer

        Dim hpWidth As Integer
        Dim hpX As Integer

        Dim enemyRing As Rectangle

        Dim hpWidth2 As Integer
        Dim hpX2 As Integer

        Dim speedText As String

        Dim reachBrush As SolidBrush
        Dim blockedBrush As SolidBrush

        Dim remaining As Integer

        Dim dragBrush As SolidBrush
        Dim dragUnitId As Integer
        Dim dragEnemyId As Integer

        Dim idleUnitId As Integer

        Dim deadRing As Rectangle

        Dim leftDir As Integer
        Dim rightDir As Integer

        Dim overlayFont As Font
        Dim escortRect As Rectangle
        Dim overlayLabel As String
        Dim defendRect As Rectangle

        ' Kills over commander slots 5 to 7. The sum feeds the kill bonus line, and the best count
        ' picks the commander body image.
        Dim totalKills As Integer
        Dim bestKills As Integer
        Dim bestId As Integer

        ' Three sets of layout values serve the ranking page, the battle summary and the pause
        ' ranking. Each screen assigns its own set before drawing.
        Dim colWidth As Integer
        Dim lineHeight As Integer
        Dim leftMargin As Integer
        Dim topY As Integer
        Dim lineIndex As Integer

        Dim colWidth2 As Integer
        Dim lineHeight2 As Integer
        Dim leftMargin2 As Integer
        Dim topY2 As Integer

        Dim rateLabel As String
        Dim rateScore As Integer

        Dim colWidth3 As Integer
        Dim lineHeight3 As Integer
        Dim leftMargin3 As Integer
        Dim topY3 As Integer
        Dim lineIndex2 As Integer

        ' The background shakes only while a redraw is in progress and the controller reports
        ' shaking. Even then, when input is blocked outside the result screen (the pause screen),
        ' it is drawn at the origin, so the paused frame stays still.
        If _isRedrawing AndAlso _controller.IsShaking() Then
            If _isResultScreen OrElse Not _isInputBlocked Then
                ' Only the background takes the shake offset. Markers, units and enemies drawn
                ' later use unshifted cell coordinates.
                TextEffects.DrawTexture(g, _backgrounds(_currentLevel), _controller.GetShakeOffset())
            Else
                TextEffects.DrawTexture(g, _backgrounds(_currentLevel), New Point(0, 0))
            End If
        Else
            TextEffects.DrawTexture(g, _backgrounds(_currentLevel), New Point(0, 0))
        End If

        ' Defence markers are drawn here only while _isBattleRunning. Kind 0 and 4 are skipped
        ' here; 4 appears only in the fade overlay as an escort label. " 線 " is padded with a
        ' half-width space on each side to match the two full-width characters of the other
        ' labels.
        If _isBattleRunning Then

            markerFont = New Font("ＭＳ ゴシック", 10, FontStyle.Bold)

            For Each marker As StatusCode In _controller.Markers

                If Not marker.Kind = 0 AndAlso Not marker.Kind = 4 Then
                    If marker.Kind = 1 Then
                        markerLabel = "拠点"
                    ElseIf marker.Kind = 2 Then
                        markerLabel = " 線 "
                    Else
                        markerLabel = "対象"
                    End If
                    ' Each label is two stacked strings. The upper one is drawn at cell y + 1 and
                    ' the lower 16 px below it, both 1 px left of the cell corner. The red outline
                    ' takes its alpha from GetAnimationValue, so that value must stay within 0 to
                    ' 255.
                    TextEffects.DrawTwoToneOutlinedText(g, "防衛", markerFont, Color.White, Color.FromArgb(_controller.GetAnimationValue(), 255, 0, 0), marker.CellX * 32 - 1, marker.CellY * 32 + 1)
                    TextEffects.DrawTwoToneOutlinedText(g, markerLabel, markerFont, Color.White, Color.FromArgb(_controller.GetAnimationValue(), 255, 0, 0), marker.CellX * 32 - 1, marker.CellY * 32 + 17)

                End If

            Next marker
        End If
        ' _levelStep doubles as the alpha of a black veil over the whole game window. Zero skips
        ' the veil, and values above 255 would make Color.FromArgb throw.
        If _levelStep > 0 Then
            TextEffects.FillRect(g, Color.FromArgb(_levelStep, 0, 0, 0), New Rectangle(0, 0, _gameWindow.Bounds.Width, _gameWindow.Bounds.Height))
        End If

        ' Rows run top to bottom, so anything drawn for a lower row overlaps the sprites of the
        ' row above. This gives the map its depth order.
        For row = 0 To _cellGrid.GetLength(1) - 1

            ' Within a row the passes run in this fixed order: enemy passes 1, 4 and 2, then
            ' stationary units on locked cells (20), then enemy pass 3, then units listed as
            ' targets of a cell (21). A later pass overdraws an earlier one on the same row, so
            ' reordering this array changes which sprites appear in front.
            For Each pass As Integer In New Integer() {1, 4, 2, 20, 3, 21}

                Select Case pass

                    Case 1
                        startCol = 0
                        endCol = _cellGrid.GetLength(0) - 1
                        stepCol = 1
                    ' Pass 4 sweeps its columns backwards, so within that pass the leftmost sprite
                    ' is drawn last and ends up in front. Cases 2, 3 and Else use the same range
                    ' as case 1.
                    Case 4
                        startCol = _cellGrid.GetLength(0) - 1
                        endCol = 0
                        stepCol = -1
                    Case 2
                        startCol = 0
                        endCol = _cellGrid.GetLength(0) - 1
                        stepCol = 1
                    Case 3
                        startCol = 0
                        endCol = _cellGrid.GetLength(0) - 1
                        stepCol = 1
                    Case Else
                        startCol = 0
                        endCol = _cellGrid.GetLength(0) - 1
                        stepCol = 1
                End Select

                For col = startCol To endCol Step stepCol

                    ' Passes 20 and 21 draw only units and never reach the enemy branch, even on
                    ' an occupied cell. Passes 1, 4, 2 and 3 draw only enemies.
                    If pass = 20 OrElse pass = 21 Then

                        ' _blinkAlpha serves as an alpha value here and throughout, so it must
                        ' stay within 0 to 255.
                        highlightBrush = New SolidBrush(Color.FromArgb(_blinkAlpha, GameSettings.HighlightColor))

                        ' Pass 20 draws a locked cell's source unit only while that unit is not
                        ' moving. Pass 21 draws whatever ids the cell lists as targets. For any
                        ' other cell the brush is released and the loop skips to the next column.
                        If pass = 20 AndAlso _cellGrid(col, row).IsLocked() AndAlso Not _squadUnits(_cellGrid(col, row).GetSourceId()).IsMoving() Then
                        ElseIf pass = 21 AndAlso _cellGrid(col, row).HasTargets() Then
                        Else
                            highlightBrush.Dispose()
                            Continue For
                        End If

                        ' A fresh one-element array holds the single source id for pass 20. Pass
                        ' 21 replaces this array with the one GetTargets returns.
                        ReDim unitIds(0)

                        If pass = 20 Then
                            unitIds(0) = _cellGrid(col, row).GetSourceId()
                        Else
                            unitIds = _cellGrid(col, row).GetTargets()
                        End If

                        For Each unitId As Integer In unitIds

                            ' Units that are not deployed are skipped entirely, including their
                            ' selection ring. That ring is drawn instead from the controller
                            ' position further down.
                            If _squadUnits(unitId).IsDeployed() Then

                                ' walkFrame, dir and spriteNo index GlobalData.UnitSprites as
                                ' (frame, direction, sprite). Every sprite size used below comes
                                ' from that same frame.
                                spriteNo = _squadUnits(unitId).GetIndex()
                                walkFrame = _squadUnits(unitId).GetAnimFrame()

                                ' Sprites are centred on the 32 px cell and bottom-aligned to
                                ' it. For example, a 48x64 frame gives offsetX -8 and offsetY
                                ' -32. CInt rounds halves to even, so a 33 px wide frame gives
                                ' -0.5, which becomes 0. Pose 1 also lifts the sprite by the
                                ' pose frames left: 4 lifts 4 px, 3 lifts 7, 2 lifts 9, 1 lifts
                                ' 5, and other counts are not lifted.
                                Select Case _squadUnits(unitId).GetPose()
                                    Case 1
                                        dir = _squadUnits(unitId).GetFacing()
                                        offsetX = CInt((GlobalData.UnitSprites(walkFrame, dir, spriteNo).Width - 32) / -2)
                                        offsetY = (GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height - 32) * -1

                                        Select Case _squadUnits(unitId).GetPoseFrames()
                                            Case 4
                                                offsetY = (GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height - 32) * -1 - 4
                                            Case 3
                                                offsetY = (GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height - 32) * -1 - 7
                                            Case 2
                                                offsetY = (GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height - 32) * -1 - 9
                                            Case 1
                                                offsetY = (GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height - 32) * -1 - 5
                                        End Select

                                    ' Offsets come from the direction-3 frame whatever
                                    ' direction is then chosen. Pose frames left map to
                                    ' directions: 7/8 to 4, 5/6 to 1, 3/4 to 2, and 1/2 to 3.
                                    ' A count outside 1 to 8 leaves dir at the value it last
                                    ' held.
                                    Case 2
                                        offsetX = CInt((GlobalData.UnitSprites(walkFrame, 3, spriteNo).Width - 32) / -2)
                                        offsetY = (GlobalData.UnitSprites(walkFrame, 3, spriteNo).Height - 32) * -1

                                        Select Case _squadUnits(unitId).GetPoseFrames()
                                            Case 7, 8
                                                dir = 4
                                            Case 5, 6
                                                dir = 1
                                            Case 3, 4
                                                dir = 2
                                            Case 1, 2
                                                dir = 3
                                        End Select

                                    Case Else
                                        dir = _squadUnits(unitId).GetFacing()
                                        offsetX = CInt((GlobalData.UnitSprites(walkFrame, dir, spriteNo).Width - 32) / -2)
                                        offsetY = (GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height - 32) * -1
                                End Select

                                ' mainBrush is pink while buff 1 is active and HighlightColor
                                ' otherwise. Its colour tints the timer arc, the slot digit and
                                ' the level text.
                                If _squadUnits(unitId).HasBuff(1) Then
                                    mainBrush = New SolidBrush(GameSettings.PinkColor)
                                Else
                                    mainBrush = New SolidBrush(GameSettings.HighlightColor)
                                End If

                                ' A moving unit is drawn between cells: its cell position times
                                ' 32, plus its move direction times the distance moved. For
                                ' example, PosX 3, MoveDirX 1, distance 12 and offsetX -8 give
                                ' drawX 96 + 12 - 8 = 100. A moving unit gets no timer ring.
                                If _squadUnits(unitId).IsMoving() Then

                                    drawX = CInt(_squadUnits(unitId).GetPosX() * 32 + _squadUnits(unitId).GetMoveDirX() * _squadUnits(unitId).GetMoveDistance() + offsetX)
                                    drawY = CInt(_squadUnits(unitId).GetPosY() * 32 + _squadUnits(unitId).GetMoveDirY() * _squadUnits(unitId).GetMoveDistance() + offsetY)
                                    ' The blinking marker at the starting cell is a 20x13 box in
                                    ' the lower half of the cell, from x 6 to 26 and y 16 to 29.
                                    TextEffects.FillRoundedRect(g, New Rectangle(_squadUnits(unitId).GetPosX() * 32 + 6, _squadUnits(unitId).GetPosY() * 32 + 16, 20, 13), 0, highlightBrush.Color)

                                Else
                                    drawX = _squadUnits(unitId).GetPosX() * 32 + offsetX
                                    drawY = _squadUnits(unitId).GetPosY() * 32 + offsetY

                                    ' A unit with skill 2 available shows a full ring darkened by
                                    ' its streak bonus when that bonus exceeds 1, and the timer
                                    ' arc otherwise. In both cases a charge arc follows when
                                    ' GetCombo is positive. A unit without skill 2 shows only the
                                    ' timer arc.
                                    If _squadUnits(unitId).CanUseSkill(2) Then
                                        If _squadUnits(unitId).GetStreakBonus() > 1 Then
                                            ' Each streak level takes 20 off the shade, and the
                                            ' result is clamped at 0. For example, bonus 3 gives
                                            ' 195, so the ring is (255,195,195), or (195,0,195)
                                            ' under buff 1. A bonus of 13 or more gives 0.
                                            shade = 255 - _squadUnits(unitId).GetStreakBonus() * 20
                                            If shade < 0 Then shade = 0
                                            If _squadUnits(unitId).HasBuff(1) Then
                                                TextEffects.DrawArc(g, New Rectangle(_squadUnits(unitId).GetPosX() * 32 - 8, _squadUnits(unitId).GetPosY() * 32 - 8, 48, 48), -90, 360, Color.FromArgb(GameSettings.OverlayAlpha, shade, 0, shade))
                                            Else
                                                TextEffects.DrawArc(g, New Rectangle(_squadUnits(unitId).GetPosX() * 32 - 8, _squadUnits(unitId).GetPosY() * 32 - 8, 48, 48), -90, 360, Color.FromArgb(GameSettings.OverlayAlpha, 255, shade, shade))
                                            End If
                                        Else
                                            ' The arc starts at -90 degrees, the top, and sweeps
                                            ' GetTimer/ComputeInterval of a full turn. For example, 3
                                            ' of 4 sweeps 270 degrees. ComputeInterval must not
                                            ' return 0, since the infinite or NaN quotient makes
                                            ' CInt throw.
                                            TextEffects.DrawArc(g, New Rectangle(_squadUnits(unitId).GetPosX() * 32 - 8, _squadUnits(unitId).GetPosY() * 32 - 8, 48, 48), -90, CInt(_squadUnits(unitId).GetTimer() / _squadUnits(unitId).ComputeInterval(_commanders(_squadUnits(unitId).GetCommanderIndex())) * 360), Color.FromArgb(GameSettings.OverlayAlpha, mainBrush.Color))
                                        End If

                                        If _squadUnits(unitId).GetCombo() > 0 Then
                                            ' For example, streak bonus 2 gives a ring shade of
                                            ' 215 and a charge shade of 255 - 3*20 = 195. A bonus
                                            ' of 12 or more clamps the charge shade to 0.
                                            chargeShade = 255 - (_squadUnits(unitId).GetStreakBonus() + 1) * 20
                                            If chargeShade < 0 Then chargeShade = 0
                                            ' The charge arc is coloured by the next charge
                                            ' level, one step darker on the same 20-per-level
                                            ' scale than the ring beneath it.
                                            If _squadUnits(unitId).HasBuff(1) Then
                                                ' The charge arc is drawn over the level ring, so
                                                ' its sweep of GetCombo/ComputeInterval shows on top.
                                                TextEffects.DrawArc(g, New Rectangle(_squadUnits(unitId).GetPosX() * 32 - 8, _squadUnits(unitId).GetPosY() * 32 - 8, 48, 48), -90, CInt(_squadUnits(unitId).GetCombo() / _squadUnits(unitId).ComputeInterval(_commanders(_squadUnits(unitId).GetCommanderIndex())) * 360), Color.FromArgb(GameSettings.OverlayAlpha, chargeShade, 0, chargeShade))
                                            Else
                                                TextEffects.DrawArc(g, New Rectangle(_squadUnits(unitId).GetPosX() * 32 - 8, _squadUnits(unitId).GetPosY() * 32 - 8, 48, 48), -90, CInt(_squadUnits(unitId).GetCombo() / _squadUnits(unitId).ComputeInterval(_commanders(_squadUnits(unitId).GetCommanderIndex())) * 360), Color.FromArgb(GameSettings.OverlayAlpha, 255, chargeShade, chargeShade))
                                            End If
                                        End If
                                    Else
                                        ' This is the same timer arc as above, for units that
                                        ' cannot use skill 2. ComputeInterval receives the
                                        ' commander at GetCommanderIndex, so that index must be
                                        ' valid in _commanders.
                                        TextEffects.DrawArc(g, New Rectangle(_squadUnits(unitId).GetPosX() * 32 - 8, _squadUnits(unitId).GetPosY() * 32 - 8, 48, 48), -90, CInt(_squadUnits(unitId).GetTimer() / _squadUnits(unitId).ComputeInterval(_commanders(_squadUnits(unitId).GetCommanderIndex())) * 360), Color.FromArgb(GameSettings.OverlayAlpha, mainBrush.Color))
                                    End If
                                End If

                                ' The sprite is drawn after its rings, so it covers their inner
                                ' part. It is drawn before the status icons and labels, which sit
                                ' on top of it.
                                TextEffects.DrawTexture(g, GlobalData.UnitSprites(walkFrame, dir, spriteNo), New Point(drawX, drawY))

                                ' Each flag picks a column of _statusIcons: flag 3 uses 3, flag 4
                                ' uses 2, flag 1 uses 1 and flag 0 uses 0. The row is the
                                ' unit's walking frame, so GetAnimFrame must be a valid row.
                                If _squadUnits(unitId).HasBuff(3) Then
                                    TextEffects.DrawTexture(g, _statusIcons(_squadUnits(unitId).GetAnimFrame(), 3), New Point(drawX - 2, drawY - 7))
                                End If

                                If _squadUnits(unitId).HasBuff(4) Then
                                    sealFont = New Font("ＭＳ ゴシック", 16, FontStyle.Bold)

                                    ' The seal icon is cached under a key that includes
                                    ' _blinkAlpha, because that alpha is baked into the image.
                                    ' Each distinct alpha is built once and reused on later
                                    ' frames. Anything else added to the image must also go
                                    ' into the key.
                                    If Not TextEffects.DrawCachedImage(g, "封技:" & _blinkAlpha.ToString(), New Rectangle(drawX - 10, drawY, 52, 52)) Then
                                        ' On a cache miss the image is painted in local
                                        ' coordinates: a 32x32 red rounded square at (10,16), then
                                        ' the glyph three times. The first glyph is a black shadow
                                        ' 1 px down and right, and the red and highlight glyphs
                                        ' share the same spot. StoreCachedImage files the image
                                        ' under the key, and the second DrawCachedImage shows it
                                        ' on this frame.
                                        cacheGraphics = TextEffects.BeginCachedImage()
                                        TextEffects.FillRoundedRect(cacheGraphics, New Rectangle(10, 16, 32, 32), 10, Color.FromArgb(_blinkAlpha, 255, 0, 0))
                                        TextEffects.DrawText(cacheGraphics, "封", sealFont, Color.FromArgb(_blinkAlpha, 0, 0, 0), 12, 24)
                                        TextEffects.DrawText(cacheGraphics, "封", sealFont, Color.FromArgb(_blinkAlpha, 255, 0, 0), 11, 23)
                                        TextEffects.DrawText(cacheGraphics, "封", sealFont, Color.FromArgb(_blinkAlpha, GameSettings.HighlightColor), 11, 23)
                                        TextEffects.StoreCachedImage("封技:" & _blinkAlpha.ToString())
                                        TextEffects.DrawCachedImage(g, "封技:" & _blinkAlpha.ToString(), New Rectangle(drawX - 10, drawY, 52, 52))
                                    End If
                                    ' The font is created and released once per sealed unit on
                                    ' every frame, whether or not the cache was hit.
                                    sealFont.Dispose()

                                    ' The buff 4 icon is drawn after the seal image, so it stays
                                    ' on top of it. Unlike the icons for flags 3 and 0, it is not
                                    ' raised by 7 px.
                                    TextEffects.DrawTexture(g, _statusIcons(_squadUnits(unitId).GetAnimFrame(), 2), New Point(drawX - 2, drawY))
                                End If

                                If _squadUnits(unitId).HasBuff(2) Then
                                    ' The row cycles 0, 1, 2 as (unitId + FrameTicks) mod 24
                                    ' runs through 0-7, 8-15 and 16-23. Adding unitId staggers
                                    ' units against each other. For example, unitId 5 and
                                    ' FrameTicks 100 give 105 mod 24 = 9, which is row 1.
                                    TextEffects.DrawTexture(g, _statusIcons(CInt(((unitId + GlobalData.FrameTicks) Mod 24) \ 8), 4), New Point(drawX - 2, drawY))
                                End If

                                If _squadUnits(unitId).HasBuff(1) Then
                                    TextEffects.DrawTexture(g, _statusIcons(_squadUnits(unitId).GetAnimFrame(), 1), New Point(drawX - 2, drawY))
                                End If

                                If _squadUnits(unitId).HasBuff(0) Then
                                    TextEffects.DrawTexture(g, _statusIcons(_squadUnits(unitId).GetAnimFrame(), 0), New Point(drawX - 2, drawY - 7))

                                    ' The remaining time is shown in whole steps of 300, rounded
                                    ' up: 901 gives 4 and 300 gives 1. Values above 9 are light
                                    ' red, 4 to 9 light yellow, and 3 or less pale blue. The
                                    ' number is widened and then left-padded to two characters, so
                                    ' 4 is drawn as a space followed by the full-width digit.
                                    timerValue = CInt(Math.Ceiling(_squadUnits(unitId).GetBuffTimer(0) / 300))
                                    Dim timerFont As Font = New Font("ＭＳ ゴシック", 9, FontStyle.Bold)
                                    If timerValue > 9 Then
                                        TextEffects.DrawOutlinedText(g, StrConv(Math.Ceiling(_squadUnits(unitId).GetBuffTimer(0) / 300).ToString(), VbStrConv.Wide).PadLeft(2, " "c), timerFont, GameSettings.LightRedColor, drawX + 1, drawY + 13)
                                    ElseIf timerValue > 3 Then
                                        TextEffects.DrawOutlinedText(g, StrConv(Math.Ceiling(_squadUnits(unitId).GetBuffTimer(0) / 300).ToString(), VbStrConv.Wide).PadLeft(2, " "c), timerFont, GameSettings.LightYellowColor, drawX + 1, drawY + 13)
                                    Else
                                        TextEffects.DrawOutlinedText(g, StrConv(Math.Ceiling(_squadUnits(unitId).GetBuffTimer(0) / 300).ToString(), VbStrConv.Wide).PadLeft(2, " "c), timerFont, GameSettings.PaleBlueColor, drawX + 1, drawY + 13)
                                    End If
                                    timerFont.Dispose()

                                End If

                                smallFont = New Font("ＭＳ ゴシック", 8.5F)

                                ' Dark translucent strips sit behind the labels: 22x10 at the top
                                ' for the commander icon and slot digit, and 32x12 at y + 40 for
                                ' the level text.
                                TextEffects.FillRect(g, Color.FromArgb(80, 0, 0, 0), New Rectangle(drawX, drawY - 5, 22, 10))

                                TextEffects.FillRect(g, Color.FromArgb(80, 0, 0, 0), New Rectangle(drawX, drawY + 40, 32, 12))

                                TextEffects.DrawTexture(g, GlobalData.CommanderIcons(_squadUnits(unitId).GetCommanderIndex()), New Point(drawX, drawY - 5))
                                ' The slot id is shown as (slot mod 5) + 1, so it cycles 1 to 5.
                                ' For example, slot 7 shows 3.
                                TextEffects.DrawText(g, (_squadUnits(unitId).GetSlotId() Mod 5 + 1).ToString(), smallFont, mainBrush.Color, drawX + 12, drawY - 5)

                                ' Any level text other than exactly MAX is padded to two
                                ' characters after "Lv:", so 7 becomes "Lv: 7". MAX is drawn as
                                ' "LvMAX", 1 px further right.
                                If _squadUnits(unitId).GetLevelText().CompareTo("MAX") <> 0 Then
                                    TextEffects.DrawText(g, "Lv:" & _squadUnits(unitId).GetLevelText().PadLeft(2, " "c), smallFont, mainBrush.Color, drawX, drawY + 40)
                                Else
                                    TextEffects.DrawText(g, "LvMAX", smallFont, mainBrush.Color, drawX + 1, drawY + 40)
                                End If
                                smallFont.Dispose()
                                mainBrush.Dispose()

                                ' The experience gauge is 22 px wide, centred on the sprite,
                                ' inside a 24x7 black border, with red as the empty part. The
                                ' fill is exp/nextExp*22. For example, 30/120 gives 5.5, which
                                ' CInt rounds to 6. At MAX (no next value) the gauge is full.
                                gaugeBrush = New SolidBrush(GameSettings.RedColor)

                                ' gaugeX centres the 22 px gauge under the sprite, so a 48 px wide
                                ' frame gives drawX + 13. The gauge sits 3 px below the sprite's
                                ' bottom edge, which is drawY plus the frame height.
                                gaugeX = drawX + CInt((GlobalData.UnitSprites(walkFrame, dir, spriteNo).Width - 22) / 2)
                                gaugeWidth = If(_squadUnits(unitId).GetNextLevelCost() > 0, CInt(_squadUnits(unitId).GetExperience() / _squadUnits(unitId).GetNextLevelCost() * 22), 22)
                                TextEffects.FillRect(g, Color.Black, New Rectangle(gaugeX - 1, drawY + GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height + 3 - 1, 24, 7))

                                ' Drawing order matters here: the black frame, then the full red
                                ' bar, then the fill over it. Only the part beyond the fill stays
                                ' red. The fill is dark purple under buff 1 and blue otherwise.
                                TextEffects.FillRect(g, gaugeBrush.Color, New Rectangle(gaugeX, drawY + GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height + 3, 22, 5))

                                If _squadUnits(unitId).HasBuff(1) Then
                                    TextEffects.FillRect(g, GameSettings.DarkPurpleColor, New Rectangle(gaugeX, drawY + GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height + 3, gaugeWidth, 5))
                                Else
                                    TextEffects.FillRect(g, GameSettings.BlueColor, New Rectangle(gaugeX, drawY + GlobalData.UnitSprites(walkFrame, dir, spriteNo).Height + 3, gaugeWidth, 5))
                                End If

                                ' Selection kind 2 means the selected id indexes
                                ' _squadUnits, and kind 3 means it indexes _enemies. The
                                ' three rings are drawn with widths 2, 10 and 1.
                                If _controller.GetPhase() = 2 AndAlso _controller.GetSelectedIndex() = unitId Then
                                    ringRect = New Rectangle(drawX - 8, drawY + 2, 48, 48)
                                    TextEffects.DrawEllipses(g, {ringRect, ringRect, ringRect}, {2, 10, 1}, {GameSettings.LightBlueColor, Color.FromArgb(_blinkAlpha, 0, 0, 255), GameSettings.HighlightColor})
                                End If

                            End If

                        Next unitId
                        ' Both exits of this branch release highlightBrush: the Continue path
                        ' above and this line.
                        highlightBrush.Dispose()

                    ElseIf _cellGrid(col, row).IsOccupied() Then

                        ' Three brushes are made for each occupied cell on each pass, and only
                        ' their colours are read. They are released after the cell's enemies are
                        ' drawn.
                        redBrush = New SolidBrush(GameSettings.RedColor)
                        greenBrush = New SolidBrush(GameSettings.GreenColor)
                        purpleBrush = New SolidBrush(GameSettings.DarkPurpleColor)

                        ' SelectTargets receives the pass number and the row, so it decides which
                        ' enemies belong to each pass. A single -1 means none, and every other id
                        ' must index _enemies.
                        enemyIds = _cellGrid(col, row).SelectTargets(_enemies, pass, row)

                        If enemyIds.Length = 1 AndAlso enemyIds(0) = -1 Then
                        Else
                            For Each enemyId As Integer In enemyIds

                                If _enemies(enemyId).IsAlive() Then

                                    enemyFrame = _enemies(enemyId).GetAnimFrame()
                                    enemyDir = _enemies(enemyId).ActionType
                                    enemyKind = _enemies(enemyId).GetImageKind()

                                    ' Enemies are placed by their own pixel PosX and PosY, not by
                                    ' cell. GetSpriteOffset adds a vertical shift for the current
                                    ' ActionType, which also serves as the sprite's direction
                                    ' index.
                                    TextEffects.DrawTexture(g, _enemySprites(enemyKind, enemyDir, enemyFrame), New Point(_enemies(enemyId).PosX, _enemies(enemyId).PosY + _enemies(enemyId).GetSpriteOffset(enemyDir)))

                                    If _enemies(enemyId).ShowGauge Then
                                        TextEffects.FillRect(g, Color.Black, New Rectangle(_enemies(enemyId).PosX + CInt((_enemySprites(enemyKind, enemyDir, enemyFrame).Width - 22) / 2) - 1, _enemies(enemyId).PosY + _enemySprites(enemyKind, enemyDir, enemyFrame).Height + 3 - 1, 24, 7))
                                        TextEffects.FillRect(g, redBrush.Color, New Rectangle(_enemies(enemyId).PosX + CInt((_enemySprites(enemyKind, enemyDir, enemyFrame).Width - 22) / 2), _enemies(enemyId).PosY + _enemySprites(enemyKind, enemyDir, enemyFrame).Height + 3, 22, 5))
                                        hpX = _enemies(enemyId).PosX + CInt((_enemySprites(enemyKind, enemyDir, enemyFrame).Width - 22) / 2)
                                        ' The HP fill is hp/maxHp*22, rounded by CInt. For
                                        ' example, 45 of 60 gives 16.5, which rounds to the even
                                        ' value 16. GetMaxHp must not return 0, because an
                                        ' infinite or NaN quotient makes CInt throw.
                                        hpWidth = CInt(_enemies(enemyId).GetHp() / _enemies(enemyId).GetMaxHp() * 22)
                                        ' Status 1 turns the fill dark purple, the same colour a
                                        ' unit's gauge takes under buff 1.
                                        If _enemies(enemyId).HasStatus(1) Then
                                            TextEffects.FillRect(g, purpleBrush.Color, New Rectangle(hpX, _enemies(enemyId).PosY + _enemySprites(enemyKind, enemyDir, enemyFrame).Height + 3, hpWidth, 5))
                                        Else
                                            TextEffects.FillRect(g, greenBrush.Color, New Rectangle(hpX, _enemies(enemyId).PosY + _enemySprites(enemyKind, enemyDir, enemyFrame).Height + 3, hpWidth, 5))
                                        End If
                                    End If

                                End If

                                ' The enemy ring is centred on GetAimPoint, offset by -24 and
                                ' -30. The alive test ensures the kind, direction and frame
                                ' used below were set for this enemy. A selected enemy shows
                                ' its HP gauge even when ShowGauge is off.
                                If _controller.GetPhase() = 3 AndAlso _controller.GetSelectedIndex() = enemyId AndAlso _enemies(enemyId).IsAlive() Then
                                    enemyRing = New Rectangle(_enemies(enemyId).GetAimPoint().X - 16 - 8, _enemies(enemyId).GetAimPoint().Y - 32 + 2, 48, 48)
                                    TextEffects.DrawEllipses(g, {enemyRing, enemyRing, enemyRing}, {2, 10, 1}, {GameSettings.LightRedColor, Color.FromArgb(_blinkAlpha, 255, 0, 0), GameSettings.HighlightColor})
                                    ' This repeats the gauge drawing above only when ShowGauge is
                                    ' off, so a selected enemy never gets its gauge twice.
                                    If Not _enemies(enemyId).ShowGauge Then
                                        TextEffects.FillRect(g, Color.Black, New Rectangle(_enemies(enemyId).PosX + CInt((_enemySprites(enemyKind, enemyDir, enemyFrame).Width - 22) / 2) - 1, _enemies(enemyId).PosY + _enemySprites(enemyKind, enemyDir, enemyFrame).Height + 3 - 1, 24, 7))
                                        TextEffects.FillRect(g, redBrush.Color, New Rectangle(_enemies(enemyId).PosX + CInt((_enemySprites(enemyKind, enemyDir, enemyFrame).Width - 22) / 2), _enemies(enemyId).PosY + _enemySprites(enemyKind, enemyDir, enemyFrame).Height + 3, 22, 5))
                                        hpX2 = _enemies(enemyId).PosX + CInt((_enemySprites(enemyKind, enemyDir, enemyFrame).Width - 22) / 2)
                                        hpWidth2 = CInt(_enemies(enemyId).GetHp() / _enemies(enemyId).GetMaxHp() * 22)
                                        If _enemies(enemyId).HasStatus(1) Then
                                            TextEffects.FillRect(g, purpleBrush.Color, New Rectangle(hpX2, _enemies(enemyId).PosY + _enemySprites(enemyKind, enemyDir, enemyFrame).Height + 3, hpWidth2, 5))
                                        Else
                                            TextEffects.FillRect(g, greenBrush.Color, New Rectangle(hpX2, _enemies(enemyId).PosY + _enemySprites(enemyKind, enemyDir, enemyFrame).Height + 3, hpWidth2, 5))
                                        End If
                                    End If
                                End If

                            Next enemyId
                        End If
                        redBrush.Dispose()
                        greenBrush.Dispose()
                        purpleBrush.Dispose()

                    End If

                Next col

            Next pass

        Next row

        ' The header is a 245x17 shadow strip at the top-left, holding the wave count and the
        ' score in 12 pt bold.
        textFont = New Font("ＭＳ ゴシック", 12, FontStyle.Bold)
        TextEffects.FillRect(g, GameSettings.ShadowColor, New Rectangle(0, 0, 245, 17))
        ' The header reads END once _spawnCounter reaches the number of pending lines. The score
        ' is padded to seven characters.
        If _spawnCounter = _waveLines.Length Then
            TextEffects.DrawText(g, "敵群:    END　 SCORE:" & _controller.GetAp().ToString().PadLeft(7, " "c), textFont, Color.White, 2, 1)
        Else
            ' For example, 3 of 12 lines reads "敵群:  3/ 12" followed by the score padded to seven
            ' characters. Both counts pad to two characters, so a three-digit count widens the
            ' line.
            TextEffects.DrawText(g, "敵群: " & _spawnCounter.ToString().PadLeft(2, " "c) & "/ " & _waveLines.Length.ToString().PadLeft(2, " "c) & "　 SCORE:" & _controller.GetAp().ToString().PadLeft(7, " "c), textFont, Color.White, 2, 1)
        End If

        ' The banner is right-aligned and 32 px per character. For example, _gameSpeed 2 gives
        ' "▶▶２倍速", five characters in a 160 px box.
        If _gameSpeed > 1 Then
            textFont = New Font("ＭＳ ゴシック", 22, FontStyle.Bold)
            speedText = "▶▶" & StrConv(_gameSpeed.ToString(), VbStrConv.Wide) & "倍速"
            TextEffects.FillRect(g, GameSettings.ShadowColor, New Rectangle(_gameWindow.Bounds.Width - speedText.Length * 32, 0, speedText.Length * 32, 32))
            TextEffects.DrawText(g, speedText, textFont, Color.White, _gameWindow.Bounds.Width - speedText.Length * 32 + 16, 2)
        End If

        ' Drawn after the map and the header, so its output lies over units, enemies and the
        ' header strip.
        _controller.DrawUnitEffects(g, 2)

        ' While a deployed unit is selected in phase 2, every placeable and unlocked cell gets a
        ' 22x22 square inset by 5 px. That leaves a 5 px margin on each side of the 32 px cell.
        If _controller.GetPhase() = 2 AndAlso _squadUnits(_controller.GetSelectedIndex()).IsDeployed() Then
            reachBrush = New SolidBrush(Color.FromArgb(_blinkAlpha, 80, 80, 255))
            blockedBrush = New SolidBrush(Color.FromArgb(_blinkAlpha, 0, 0, 0))

            For row = 0 To _cellGrid.GetLength(1) - 1

                For col = 0 To _cellGrid.GetLength(0) - 1

                    If _cellGrid(col, row).Placeable AndAlso Not _cellGrid(col, row).IsLocked() Then
                        ' Under buff 0 the squares turn black while more than 3 steps of 300
                        ' remain, using the same rounding as the countdown on the sprite. A timer
                        ' of 901 shows 4 and black squares, and 900 shows 3 and blue ones.
                        If _squadUnits(_controller.GetSelectedIndex()).HasBuff(0) Then
                            remaining = CInt(Math.Ceiling(_squadUnits(_controller.GetSelectedIndex()).GetBuffTimer(0) / 300))
                            If remaining <= 3 Then
                                TextEffects.FillRect(g, reachBrush.Color, New Rectangle(col * 32 + 5, row * 32 + 5, 22, 22))
                            Else
                                TextEffects.FillRect(g, blockedBrush.Color, New Rectangle(col * 32 + 5, row * 32 + 5, 22, 22))
                            End If
                        Else
                            TextEffects.FillRect(g, reachBrush.Color, New Rectangle(col * 32 + 5, row * 32 + 5, 22, 22))
                        End If
                    End If

                Next col

            Next row

        End If

        ' Hover feedback depends on the phase. The hover cell is used directly as a _cellGrid
        ' index, so it must lie inside the grid whenever IsMouseOverMap is true.
        If _controller.IsMouseOverMap() Then
            dragBrush = New SolidBrush(Color.FromArgb(_blinkAlpha, GameSettings.HighlightColor))
            If _controller.GetPhase() = 2 Then
                dragUnitId = _controller.GetSelectedIndex()
                If _squadUnits(dragUnitId).IsDeployed() Then
                    ' A hover cell qualifies if it is placeable, or if it has terrain 6 and the
                    ' selected unit is its source. It must also be unlocked, unless the selected
                    ' unit holds it. On success, the move cells are computed from the hover cell
                    ' and GoTo fin skips the fallback. Otherwise the hover square is still drawn,
                    ' but the move cells come from the unit's current position.
                    If _cellGrid(_controller.GetHoverCell().X, _controller.GetHoverCell().Y).Placeable OrElse (_cellGrid(_controller.GetHoverCell().X, _controller.GetHoverCell().Y).GetTerrain() = 6 AndAlso _cellGrid(_controller.GetHoverCell().X, _controller.GetHoverCell().Y).GetSourceId() = dragUnitId) Then
                        If Not _cellGrid(_controller.GetHoverCell().X, _controller.GetHoverCell().Y).IsLocked() OrElse _cellGrid(_controller.GetHoverCell().X, _controller.GetHoverCell().Y).GetSourceId() = _controller.GetSelectedIndex() Then
                            TextEffects.FillRect(g, dragBrush.Color, New Rectangle(_controller.GetHoverCell().X * 32 + 5, _controller.GetHoverCell().Y * 32 + 5, 22, 22))
                            For Each cell As Point In _squadUnits(dragUnitId).GetMoveCells(_controller.GetHoverCell(), _cellGrid)
                                TextEffects.FillRect(g, Color.FromArgb(_blinkAlpha, GameSettings.CrimsonColor), New Rectangle(cell.X * 32 + 5, cell.Y * 32 + 5, 22, 22))
                            Next cell
                            GoTo fin
                        End If
                    End If
                    TextEffects.FillRect(g, dragBrush.Color, New Rectangle(_controller.GetHoverCell().X * 32 + 5, _controller.GetHoverCell().Y * 32 + 5, 22, 22))
                    For Each cell As Point In _squadUnits(dragUnitId).GetMoveCells(_squadUnits(dragUnitId).GetPosition(), _cellGrid)
                        TextEffects.FillRect(g, Color.FromArgb(_blinkAlpha, GameSettings.CrimsonColor), New Rectangle(cell.X * 32 + 5, cell.Y * 32 + 5, 22, 22))
                    Next cell
' The success path and the fallback both end here, inside the IsDeployed test. In phase 2, a unit
' that is not deployed draws no hover square at all.
fin:
                End If

            ElseIf _controller.GetPhase() = 3 Then

                dragEnemyId = _controller.GetSelectedIndex()
                ' In phase 3, a live enemy with a positive attack range shows the hover square
                ' plus the tiles from GetNearbyTiles. A dead enemy, or one with no range, shows
                ' nothing.
                If _enemies(dragEnemyId).IsAlive() AndAlso _enemies(dragEnemyId).GetAttackRange() > 0 Then
                    TextEffects.FillRect(g, dragBrush.Color, New Rectangle(_controller.GetHoverCell().X * 32 + 5, _controller.GetHoverCell().Y * 32 + 5, 22, 22))
                    For Each cell As Point In _enemies(dragEnemyId).GetNearbyTiles()
                        TextEffects.FillRect(g, Color.FromArgb(_blinkAlpha, GameSettings.CrimsonColor), New Rectangle(cell.X * 32 + 5, cell.Y * 32 + 5, 22, 22))
                    Next cell
                End If

            Else
                ' In any other phase only the hover square is drawn.
                TextEffects.FillRect(g, dragBrush.Color, New Rectangle(_controller.GetHoverCell().X * 32 + 5, _controller.GetHoverCell().Y * 32 + 5, 22, 22))
            End If

        Else
            ' With the mouse off the map, a deployed selected unit still shows its move cells from
            ' its current position, but no hover square.
            If _controller.GetPhase() = 2 Then
                idleUnitId = _controller.GetSelectedIndex()
                If _squadUnits(idleUnitId).IsDeployed() Then
                    For Each cell As Point In _squadUnits(idleUnitId).GetMoveCells(_squadUnits(idleUnitId).GetPosition(), _cellGrid)
                        TextEffects.FillRect(g, Color.FromArgb(_blinkAlpha, GameSettings.CrimsonColor), New Rectangle(cell.X * 32 + 5, cell.Y * 32 + 5, 22, 22))
                    Next cell
                End If

            End If
        End If

        ' A selected unit that is not deployed has no sprite to anchor to, so its ring is placed
        ' at the controller's GetPosition cell: 8 px left and 15 px above the cell corner, 48 px
        ' across.
        If _controller.GetPhase() = 2 AndAlso Not _squadUnits(_controller.GetSelectedIndex()).IsDeployed() Then
            deadRing = New Rectangle(_controller.GetPosition().X * 32 - 8, _controller.GetPosition().Y * 32 - 15, 48, 48)
            TextEffects.DrawEllipses(g, {deadRing, deadRing, deadRing}, {2, 10, 1}, {GameSettings.LightBlueColor, Color.FromArgb(_blinkAlpha, 0, 0, 255), GameSettings.HighlightColor})
        End If

        If _isFadingFromBlack OrElse _isFadingToBlack Then

            If Not _isLeaving Then

                ' The transform is shifted by minus the game window's location while
                ' _panelWindow.Bounds is filled, then shifted back. The second call must mirror
                ' the first, or everything drawn later in this frame would be offset.
                g.TranslateTransform(-_gameWindow.Bounds.X, -_gameWindow.Bounds.Y)
                TextEffects.FillRect(g, Color.FromArgb(_fadeLevel, 0, 0, 0), _panelWindow.Bounds)
                g.TranslateTransform(_gameWindow.Bounds.X, _gameWindow.Bounds.Y)

            End If

            If Not _isBattleRunning Then

                ' The two figures move in mirror image: the left X is _scrollOffset - 32 and the
                ' right X is 576 - _scrollOffset. For example, 100 gives 68 and 476, and 178 gives
                ' 146 and 398. Both face direction 3 only at exactly 178. Any other value, below
                ' or above, uses 2 for the left figure and 4 for the right.
                If _scrollOffset <= 177 Then
                    _readyLeftPos.X = _scrollOffset - 32
                    leftDir = 2
                    _readyRightPos.X = 576 - _scrollOffset
                    rightDir = 4
                ElseIf _scrollOffset = 178 Then
                    _readyLeftPos.X = _scrollOffset - 32
                    leftDir = 3
                    _readyRightPos.X = 576 - _scrollOffset
                    rightDir = 3
                Else
                    _readyLeftPos.X = _scrollOffset - 32
                    leftDir = 2
                    _readyRightPos.X = 576 - _scrollOffset
                    rightDir = 4
                End If

                ' _bobPhase is used as the walking frame index for both figures.
                If GlobalData.ActiveSession.UsedUnitNumbers.Length > 0 Then
                    TextEffects.DrawTexture(g, GlobalData.UnitSprites(_bobPhase, leftDir, _readyUnitLeft), New Point(_readyLeftPos.X, _readyLeftPos.Y))
                    TextEffects.DrawTexture(g, GlobalData.UnitSprites(_bobPhase, rightDir, _readyUnitRight), New Point(_readyRightPos.X, _readyRightPos.Y))
                End If

                ' Widgets 27 and 28 appear only when the fade stands at exactly 127. The markers
                ' below appear at any level of 127 or less, so they can show without the buttons.
                If _fadeLevel = 127 Then
                    _controller.DrawWidget(g, 27, "準備ＯＫ？")
                    _controller.DrawWidget(g, 28, "戻　る")
                End If

                If _fadeLevel <= 127 Then
                    overlayFont = New Font("ＭＳ ゴシック", 10, FontStyle.Bold)
                    For Each overlayMarker As StatusCode In _controller.Markers
                        ' Kind 0 is never drawn. Kind 4 gets its escort labels here and nowhere
                        ' else. The other kinds get the same 防衛 labels as during battle, plus a
                        ' ring.
                        If overlayMarker.Kind <> 0 Then
                            If overlayMarker.Kind = 4 Then
                                TextEffects.DrawTwoToneOutlinedText(g, "護衛", overlayFont, Color.White, Color.FromArgb(_controller.GetAnimationValue(), 255, 0, 0), overlayMarker.CellX * 32 - 1, overlayMarker.CellY * 32 + 1)
                                TextEffects.DrawTwoToneOutlinedText(g, "対象", overlayFont, Color.White, Color.FromArgb(_controller.GetAnimationValue(), 255, 0, 0), overlayMarker.CellX * 32 - 1, overlayMarker.CellY * 32 + 17)

                                escortRect = New Rectangle(overlayMarker.CellX * 32 - 8, overlayMarker.CellY * 32 - 8, 48, 48)
                                ' Overlay rings use OverlayAlpha for alpha, so they do not blink
                                ' as the labels do.
                                TextEffects.DrawEllipses(g, {escortRect, escortRect, escortRect}, {2, 10, 1}, {GameSettings.LightBlueColor, Color.FromArgb(GameSettings.OverlayAlpha, 0, 0, 255), GameSettings.HighlightColor})
                            Else
                                If overlayMarker.Kind = 1 Then
                                    overlayLabel = "拠点"
                                ElseIf overlayMarker.Kind = 2 Then
                                    overlayLabel = " 線 "
                                Else
                                    overlayLabel = "対象"
                                End If
                                TextEffects.DrawTwoToneOutlinedText(g, "防衛", overlayFont, Color.White, Color.FromArgb(_controller.GetAnimationValue(), 255, 0, 0), overlayMarker.CellX * 32 - 1, overlayMarker.CellY * 32 + 1)
                                TextEffects.DrawTwoToneOutlinedText(g, overlayLabel, overlayFont, Color.White, Color.FromArgb(_controller.GetAnimationValue(), 255, 0, 0), overlayMarker.CellX * 32 - 1, overlayMarker.CellY * 32 + 17)

                                defendRect = New Rectangle(overlayMarker.CellX * 32 - 8, overlayMarker.CellY * 32 - 8, 48, 48)
                                TextEffects.DrawEllipses(g, {defendRect, defendRect, defendRect}, {2, 10, 1}, {GameSettings.LightBlueColor, Color.FromArgb(GameSettings.OverlayAlpha, 0, 0, 255), GameSettings.HighlightColor})
                            End If
                        End If
                    Next overlayMarker
                End If
            End If

            ' When leaving, the fade is drawn after the figures and commands and covers them.
            ' Otherwise it is drawn before them.
            If _isLeaving Then
                g.TranslateTransform(-_gameWindow.Bounds.X, -_gameWindow.Bounds.Y)
                TextEffects.FillRect(g, Color.FromArgb(_fadeLevel, 0, 0, 0), _panelWindow.Bounds)
                g.TranslateTransform(_gameWindow.Bounds.X, _gameWindow.Bounds.Y)
            End If

        ElseIf _isInputBlocked Then
            ' This uses the same balanced transform shift as the fade, here to cover the panel
            ' with DarkOverlayColor behind the pause or result text.
            g.TranslateTransform(-_gameWindow.Bounds.X, -_gameWindow.Bounds.Y)
            TextEffects.FillRect(g, GameSettings.DarkOverlayColor, _panelWindow.Bounds)
            g.TranslateTransform(_gameWindow.Bounds.X, _gameWindow.Bounds.Y)
            textFont = New Font("ＭＳ ゴシック", 24, FontStyle.Bold)

            ' _isResultScreen selects the result screen; otherwise this is the pause screen.
            If _isResultScreen Then

                ' bestKills starts at -1, so a first slot with 0 kills still becomes the best, and
                ' the strict comparison keeps the earlier slot on a tie. For example, kills of 4,
                ' 7 and 7 in slots 5, 6 and 7 choose the commander in slot 6 and total 18.
                bestKills = -1
                bestId = 0
                totalKills = 0

                For Each slot As Integer In New Integer() {5, 6, 7}

                    If bestKills < _commanders(_controller.GetSlotValue(slot)).GetKills() Then
                        bestId = _controller.GetSlotValue(slot)
                        bestKills = _commanders(_controller.GetSlotValue(slot)).GetKills()
                    End If

                    totalKills += _commanders(_controller.GetSlotValue(slot)).GetKills()

                Next slot

                ' _isStageCleared selects overlay row 0 with "STAGE CLEAR!" or row 1 with "STAGE
                ' FAILED". Both are positioned from command 25's bounds.
                If _isStageCleared Then

                    ' The body image comes from row 0 on a clear and row 1 on a failure. It is
                    ' bottom-aligned to the game window height and right-aligned 30 px inside the
                    ' panel's right edge.
                    TextEffects.DrawTexture(g, GlobalData.CommanderBodies(0, bestId), New Point(_panelWindow.Bounds.Right - GlobalData.CommanderBodies(0, bestId).Width - 30, _gameWindow.Bounds.Height - GlobalData.CommanderBodies(0, bestId).Height))
                    ' The title sits at x 199, 125 px above widget 25. The score lines below use
                    ' 80 px above it, and the ranking starts 80 px below it.
                    TextEffects.DrawText(g, "STAGE CLEAR!", textFont, Color.White, 199, _controller.GetWidgetRect(25).Y - 125)

                Else
                    TextEffects.DrawTexture(g, GlobalData.CommanderBodies(1, bestId), New Point(_panelWindow.Bounds.Right - GlobalData.CommanderBodies(1, bestId).Width - 30, _gameWindow.Bounds.Height - GlobalData.CommanderBodies(1, bestId).Height))
                    TextEffects.DrawText(g, "STAGE FAILED", textFont, Color.White, 199, _controller.GetWidgetRect(25).Y - 125)
                End If

                textFont = New Font("ＭＳ ゴシック", 20, FontStyle.Bold)
                If _isRankingPage Then
                    If _isRankUp Then
                        ' The score is padded to seven characters and then widened, so it takes a
                        ' fixed width whether or not this is a new high score.
                        TextEffects.DrawText(g, "ハイスコア更新：" & StrConv(_controller.GetAp().ToString().PadLeft(7, " "c), VbStrConv.Wide) & "点", textFont, Color.White, 30, _controller.GetWidgetRect(25).Y - 80)
                    Else
                        TextEffects.DrawText(g, "  今回のスコア：" & StrConv(_controller.GetAp().ToString().PadLeft(7, " "c), VbStrConv.Wide) & "点", textFont, Color.White, 30, _controller.GetWidgetRect(25).Y - 80)
                    End If

                    leftMargin = 20
                    topY = _controller.GetWidgetRect(25).Y + 80
                    colWidth = 100
                    lineHeight = 30
                    col = 0
                    row = 0

                    ' The shadow box covers the title row plus one row per ranking line. Its
                    ' height is 30*(1+n)+10, so 5 lines give 190 px. It starts 15 px above topY
                    ' and spans the window width less 20 px on each side.
                    TextEffects.FillRect(g, GameSettings.ShadowColor, New Rectangle(leftMargin + colWidth * col, topY + lineHeight * row - 15, _gameWindow.Bounds.Width - leftMargin * 2, lineHeight * (row + 1 + _rankingLines.Length) + 10))
                    textFont = New Font("ＭＳ ゴシック", 18, FontStyle.Bold)
                    TextEffects.DrawText(g, "ローカルランキング", textFont, Color.White, leftMargin + colWidth * col + 150, topY + lineHeight * row - 10)
                    row += 1

                    textFont = New Font("ＭＳ ゴシック", 14, FontStyle.Bold)
                    If _rankingLines.Length > 0 Then
                        lineIndex = 0
                        For Each line As String In _rankingLines
                            ' Line i is drawn at topY + 30*(1+i), one row below the title.
                            ' lineIndex counts alongside the loop and picks the same string as the
                            ' loop variable.
                            TextEffects.DrawText(g, _rankingLines(lineIndex), textFont, Color.White, leftMargin, topY + lineHeight * (row + lineIndex))
                            lineIndex += 1
                        Next line
                    End If

                    ' Button 26 offers to send the score after a rank-up. Otherwise its label
                    ' depends on whether _browser is Nothing.
                    If _canShowRanking Then
                        If _isRankUp Then
                            _controller.DrawWidget(g, 26, "スコア送信")
                        ElseIf _browser Is Nothing Then
                            _controller.DrawWidget(g, 26, "ネットランキング")
                        Else
                            _controller.DrawWidget(g, 26, "ローカルランキング")
                        End If
                    End If

                    ' Widgets 24 and 25 are drawn on the ranking page whether or not button 26 is
                    ' shown.
                    _controller.DrawWidget(g, 24, "再 挑 戦")
                    _controller.DrawWidget(g, 25, "ステージ選択 ")

                ElseIf _isBattleOver Then

                    leftMargin2 = 20
                    topY2 = 70
                    colWidth2 = 100
                    lineHeight2 = 30
                    col = 0
                    row = 0

                    If _isStageCleared Then
                        ' The title uses the current 20 pt font at y 70. The summary lines start
                        ' two rows lower, at y 130, and their 250 px shadow box begins 10 px above
                        ' that.
                        TextEffects.DrawText(g, " " & _winTitle, textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)
                    Else
                        TextEffects.DrawText(g, " " & _loseTitle, textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)
                    End If

                    textFont = New Font("ＭＳ ゴシック", 14, FontStyle.Bold)
                    row += 1
                    row += 1

                    TextEffects.FillRect(g, GameSettings.ShadowColor, New Rectangle(leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row - 10, _gameWindow.Bounds.Width - leftMargin2 * 2, 250))
                    ' Each summary line is a full-width space, the label, spaces up to 23
                    ' Shift_JIS bytes, a sign, the value padded to 12 and widened, and a unit. A
                    ' label of 8 full-width characters counts 16 bytes and gets 7 spaces. A label
                    ' over 23 bytes makes PadLeft throw. The kill bonus is twice the kills summed
                    ' above, so 18 kills add 36.
                    TextEffects.DrawText(g, "　" & _killBonusLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(_killBonusLabel), " "c) & "＋" & StrConv((totalKills * 2).ToString().PadLeft(12, " "c), VbStrConv.Wide) & "点", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)

                    row += 1
                    ' The second line shows twice GetHpRestored, in the same layout.
                    TextEffects.DrawText(g, "　" & _collectBonusLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(_collectBonusLabel), " "c) & "＋" & StrConv((_controller.GetHpRestored() * 2).ToString().PadLeft(12, " "c), VbStrConv.Wide) & "点", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)

                    If _isStageCleared Then
                        row += 1
                        ' On a clear, GetHp is added as it stands, without doubling.
                        TextEffects.DrawText(g, "　" & _remainingCurrencyLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(_remainingCurrencyLabel), " "c) & "＋" & StrConv(_controller.GetHp().ToString().PadLeft(12, " "c), VbStrConv.Wide) & "点", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)

                        row += 1
                        If _controller.GetGauge() = _controller.GetGaugeMax() Then
                            rateLabel = _defenceRateLabel & " x 1000"
                            ' The rate score is floor(gauge/max*100) times 1000 when the
                            ' gauge is full, else times 500. For example, 37/50 gives
                            ' 74*500 = 37000, and a full gauge gives 100000. GetGaugeMax must
                            ' not return 0.
                            rateScore = CInt(Math.Floor(_controller.GetGauge() / _controller.GetGaugeMax() * 100) * 1000)
                        Else
                            rateLabel = _defenceRateLabel & " x 500"
                            rateScore = CInt(Math.Floor(_controller.GetGauge() / _controller.GetGaugeMax() * 100) * 500)
                        End If

                        TextEffects.DrawText(g, "　" & rateLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(rateLabel), " "c) & "＋" & StrConv(rateScore.ToString().PadLeft(12, " "c), VbStrConv.Wide) & "点", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)
                    Else
                        ' Skips the two rows the _isStageCleared branch uses, so the subtotal
                        ' lands on the same row either way.
                        row += 2
                    End If

                    ' With or without a clear, the subtotal falls on row 6 (y 250), and the total
                    ' later on row 9 (y 340).
                    row += 1
                    TextEffects.DrawText(g, "　" & _subtotalLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(_subtotalLabel), " "c) & "＝" & StrConv(_controller.GetApGained().ToString().PadLeft(12, " "c), VbStrConv.Wide) & "点", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)
                    row += 1
                    ' The no-damage multiplier is shown only with no penalty and a positive score;
                    ' otherwise the penalty is shown.
                    If _controller.GetApLost() = 0 AndAlso _controller.GetAp() > 0 Then
                        ' _noDamageRate is shown through ToString, padded and widened, and
                        ' followed by 倍 rather than 点.
                        TextEffects.DrawText(g, "　" & _noDamageBonusLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(_noDamageBonusLabel), " "c) & "×" & StrConv(_noDamageRate.ToString().PadLeft(12, " "c), VbStrConv.Wide) & "倍", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)
                    Else
                        TextEffects.DrawText(g, "　" & _damageLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(_damageLabel), " "c) & "－" & StrConv(_controller.GetApLost().ToString().PadLeft(12, " "c), VbStrConv.Wide) & "点", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)
                    End If

                    ' The row advances whether or not the squad bonus is shown, so a missing bonus
                    ' leaves a blank line and the total stays on row 9.
                    row += 1
                    If _isStageCleared AndAlso _squadBonusRate > 1.0 Then
                        TextEffects.DrawText(g, "　" & _squadBonusLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(_squadBonusLabel), " "c) & "×" & StrConv(_squadBonusRate.ToString().PadLeft(12, " "c), VbStrConv.Wide) & "倍", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)
                    End If

                    row += 1
                    TextEffects.DrawText(g, "　" & _totalLabel & "".PadLeft(23 - ShiftJisText.ByteCountShiftJis(_totalLabel), " "c) & "＝" & StrConv(_controller.GetAp().ToString().PadLeft(12, " "c), VbStrConv.Wide) & "点", textFont, Color.White, leftMargin2 + colWidth2 * col, topY2 + lineHeight2 * row)

                    ' Only widget 26 is drawn on this summary page.
                    _controller.DrawWidget(g, 26, "次 へ")

                End If

            Else
                ' The pause title is drawn at the same x and the same height above widget 25 as
                ' the score line on the ranking page.
                TextEffects.DrawText(g, "Ｐａｕｓｅ", textFont, Color.White, 199, _controller.GetWidgetRect(25).Y - 80)

                ' The local ranking appears under the pause title only while _browser is Nothing
                ' and ranking lines exist. It uses the same layout as the ranking page.
                If _browser Is Nothing Then
                    leftMargin3 = 20
                    topY3 = _controller.GetWidgetRect(25).Y + 80
                    colWidth3 = 100
                    lineHeight3 = 30
                    col = 0
                    row = 0
                    If _rankingLines IsNot Nothing AndAlso _rankingLines.Length > 0 Then
                        TextEffects.FillRect(g, GameSettings.ShadowColor, New Rectangle(leftMargin3 + colWidth3 * col, topY3 + lineHeight3 * row - 15, _gameWindow.Bounds.Width - leftMargin3 * 2, lineHeight3 * (row + 1 + _rankingLines.Length) + 10))
                        textFont = New Font("ＭＳ ゴシック", 18, FontStyle.Bold)
                        TextEffects.DrawText(g, "ローカルランキング", textFont, Color.White, leftMargin3 + colWidth3 * col + 150, topY3 + lineHeight3 * row - 10)
                        row += 1

                        textFont = New Font("ＭＳ ゴシック", 14, FontStyle.Bold)
                        If _rankingLines.Length > 0 Then
                            lineIndex2 = 0
                            For Each line As String In _rankingLines
                                TextEffects.DrawText(g, _rankingLines(lineIndex2), textFont, Color.White, leftMargin3, topY3 + lineHeight3 * (row + lineIndex2))
                                lineIndex2 += 1
                            Next line
                        End If
                    End If
                End If

                ' The pause screen always offers widgets 24, 25 and 26, whether or not the ranking
                ' is shown.
                _controller.DrawWidget(g, 24, "ポーズ解除")
                _controller.DrawWidget(g, 25, "ステージ選択 ")
                _controller.DrawWidget(g, 26, "最初から挑戦")

            End If
        End If
    End Sub
End Class
