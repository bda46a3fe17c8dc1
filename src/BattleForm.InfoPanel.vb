' Draws the battle info panel for the controller's current phase, first filling it with black and
' then painting everything through TextEffects into the Graphics passed in. In phase 2 it reads
' the selected entry of _squadUnits. A deployed unit gets a portrait, status icons and a status
' list, stat rows, skill rows and level-up or class-up widgets. Otherwise it shows _unitPool
' entries listed by GetRowsB, either as a 3-column grid or one entry in detail, as GetSubIndex
' decides. In phase 3 it shows the selected live enemy's stats, element defences, abilities and
' statuses, and most text rows are placed at a top offset plus a running row count times the row
' height.
Option Explicit On

Partial Public Class BattleForm
    Inherits Form

    '情報ウィンドウにウィンドウ描写を行う(主にユニット情報)
    Public Sub DrawInfoPanel(ByRef g As System.Drawing.Graphics)

        ' The rectangle starts at 0,0 and takes its size from _panelMessage, so it covers the
        ' whole panel. Everything after is drawn over this black fill, which wipes whatever the
        ' previous call drew.
        TextEffects.FillRect(g, Color.Black, New Rectangle(0, 0, _panelMessage.Bounds.Width, _panelMessage.Bounds.Height))
        ' Phase 2 reads _squadUnits and phase 3 reads _enemies, both through GetSelectedIndex.
        ' Phase 1, and any value not listed, leaves only the black fill.
        Select Case _controller.GetPhase()
            Case 1
            Case 2
                ' unitId indexes _squadUnits directly and is not range-checked here, so
                ' GetSelectedIndex must return a valid index whenever the phase is 2.
                Dim unitId As Integer = _controller.GetSelectedIndex()
                ' This branch runs for a live unit when IsClassUpOpen is false. A dead unit falls to
                ' the candidate list in summon mode, and IsClassUpOpen shows the class-up list.
                If _squadUnits(unitId).IsDeployed() = True AndAlso _controller.IsClassUpOpen() = False Then

                    ' Only the brush's Color is read; every text line in this branch uses it. It
                    ' is pink when buff 1 is active and the highlight colour otherwise, and it is
                    ' disposed at the end of the branch.
                    Dim textBrush As Drawing.SolidBrush

                    If _squadUnits(unitId).HasBuff(1) = True Then
                        textBrush = New Drawing.SolidBrush(GameSettings.PinkColor)
                    Else
                        textBrush = New Drawing.SolidBrush(GameSettings.HighlightColor)
                    End If
                    ' _blinkAlpha is used as an alpha value, and Color.FromArgb throws unless it
                    ' is between 0 and 255. The same rule applies to the badge colours below.

                    ''共通
                    Const status_x As Integer = 8
                    ' status_x and status_y are the panel origin for text. lead_size moves the
                    ' stat column 64 px right, clear of the portrait, and width_space is the 13 px
                    ' row height. rowNo counts rows from the top.
                    Const status_y As Integer = 5
                    Const lead_size As Integer = 64
                    Const width_space As Integer = 13
                    Dim rowNo As Integer = 0
                    Dim ax_font As Drawing.Font = New Drawing.Font("ＭＳ ゴシック", 8.5)
                    ' Scale factor for the status icon offset and the badge size. A 32 px cursor
                    ' tile gives 64 / 32 = 2 and a 64 px tile gives 1. CInt rounds the quotient,
                    ' and a zero width gives an infinite quotient that CInt cannot convert.
                    Dim portraitScale As Integer = CInt(64 / _cursorTile.Width)

                    ''顔描写
                    TextEffects.DrawTexture(g, GlobalData.UnitPortraits(_squadUnits(unitId).GetAnimFrame(), _squadUnits(unitId).GetFacing(), _squadUnits(unitId).GetIndex()), _
                                        New Drawing.Point(6, 40))
                    ''クラス描写
                    TextEffects.DrawTexture(g, GlobalData.CommanderIcons(_squadUnits(unitId).GetCommanderIndex()), New Drawing.Point(37 + status_x, status_y + width_space * rowNo))
                    ' Counts the buffs drawn as icons. All icons share one point beside the
                    ' portrait, so later ones cover earlier ones; in the order 3, 4, 2, 1, 0, buff
                    ' 0 ends on top. The count is reused below to place the status list.
                    Dim statusCount As Integer = 0
                    If _squadUnits(unitId).HasBuff(3) = True Then
                        TextEffects.DrawTexture(g, _statusIconsLarge(_squadUnits(unitId).GetAnimFrame(), 3), New Drawing.Point(6 - 2 * portraitScale, 40 - 7 * portraitScale))
                        statusCount += 1
                    End If
                    If _squadUnits(unitId).HasBuff(4) = True Then
                        ' The font size grows with portraitScale, e.g. 32 pt at scale 2. It is
                        ' disposed after the badge whether or not the cache already held the
                        ' image.
                        Dim tmpFont As Font = New Font("ＭＳ ゴシック", 16 * portraitScale, FontStyle.Bold)
                        ' The cached badge key holds both _blinkAlpha and portraitScale because the badge's
                        ' alpha and size depend on them. Anything else that changes its look must
                        ' also go into the key, or a stale image is drawn. On a miss, the badge is
                        ' rendered into the cache under the same key and then drawn.
                        If Not TextEffects.DrawCachedImage(g, "封技:" & _blinkAlpha.ToString & "," & portraitScale, New Rectangle(-4, 62, 32 * portraitScale + 20, 32 * portraitScale + 20)) Then
                            ' The badge is built in cache space with a 10 px margin. The rounded
                            ' square is 32 * portraitScale wide, and the destination rectangle
                            ' adds 20 px (10 per side). At scale 2 the square is 64 px and the
                            ' drawn area is 84 px from x -4, y 62.
                            Dim cacheGraphics As Graphics = TextEffects.BeginCachedImage()
                            TextEffects.FillRoundedRect(cacheGraphics, New Rectangle(10, 10, 32 * portraitScale, 32 * portraitScale), 10, Color.FromArgb(_blinkAlpha, 255, 0, 0))
                            ' The glyph is drawn three times: a black copy offset 2 px as a
                            ' shadow, then red, then the highlight colour at the same point on top
                            ' of the red.
                            Call TextEffects.DrawText(cacheGraphics, "封", tmpFont, Color.FromArgb(_blinkAlpha, 0, 0, 0), 15, 23)
                            Call TextEffects.DrawText(cacheGraphics, "封", tmpFont, Color.FromArgb(_blinkAlpha, 255, 0, 0), 13, 21)
                            Call TextEffects.DrawText(cacheGraphics, "封", tmpFont, Color.FromArgb(_blinkAlpha, GameSettings.HighlightColor), 13, 21)
                            TextEffects.StoreCachedImage("封技:" & _blinkAlpha.ToString & "," & portraitScale)
                            TextEffects.DrawCachedImage(g, "封技:" & _blinkAlpha.ToString & "," & portraitScale, New Rectangle(-4, 62, 32 * portraitScale + 20, 32 * portraitScale + 20))
                        End If
                        tmpFont.Dispose()
                        ' Besides the badge, buff 4 also puts its own column-2 icon in the shared
                        ' icon spot.
                        TextEffects.DrawTexture(g, _statusIconsLarge(_squadUnits(unitId).GetAnimFrame(), 2), New Drawing.Point(6 - 2 * portraitScale, 40 - 7 * portraitScale))
                        statusCount += 1
                    End If
                    If _squadUnits(unitId).HasBuff(2) = True Then
                        ' This icon's frame comes from the tick count, not GetAnimFrame. It steps
                        ' through frames 0 to 2, 8 ticks each, and the unit index offsets the
                        ' phase. Index 5 at FrameTicks 100 gives 105 Mod 24 = 9, and 9 \ 8 = 1.
                        TextEffects.DrawTexture(g, _statusIconsLarge(Convert.ToInt32(((unitId + GlobalData.FrameTicks) Mod 24) \ 8), 4), New Drawing.Point(6 - 2 * portraitScale, 40 - 7 * portraitScale))
                        statusCount += 1
                    End If
                    If _squadUnits(unitId).HasBuff(1) = True Then
                        TextEffects.DrawTexture(g, _statusIconsLarge(_squadUnits(unitId).GetAnimFrame(), 1), New Drawing.Point(6 - 2 * portraitScale, 40 - 7 * portraitScale))
                        statusCount += 1
                    End If
                    ' Buff 0 is checked last, so its icon and the countdown drawn over it sit on
                    ' top of every other status icon.
                    If _squadUnits(unitId).HasBuff(0) = True Then
                        TextEffects.DrawTexture(g, _statusIconsLarge(_squadUnits(unitId).GetAnimFrame(), 0), New Drawing.Point(6 - 2 * portraitScale, 40 - 7 * portraitScale))

                        Dim timerValue As Integer
                        ' The timer is shown in units of 300, rounded up. A timer of 2500 gives
                        ' 2500 / 300 = 8.33, shown as 9, and 3100 gives 11. A timer of 0 gives 0.
                        timerValue = Convert.ToInt32(Math.Ceiling(_squadUnits(unitId).GetBuffTimer(0) / 300))
                        Dim timerFont As Drawing.Font = New Drawing.Font("ＭＳ ゴシック", 18, FontStyle.Bold)
                        ' Colour bands for the countdown: above 9 is light red, 4 to 9 is light
                        ' yellow, and 3 or less (0 included) is pale blue. The text is recomputed
                        ' from GetBuffTimer, turned into full-width digits by StrConv and padded
                        ' to 2 characters.
                        If timerValue > 9 Then
                            Call TextEffects.DrawOutlinedText(g, StrConv(Math.Ceiling(_squadUnits(unitId).GetBuffTimer(0) / 300).ToString, VbStrConv.Wide, 0).PadLeft(2, " "), timerFont, GameSettings.LightRedColor, 9, 38)
                        ElseIf timerValue > 3 Then
                            Call TextEffects.DrawOutlinedText(g, StrConv(Math.Ceiling(_squadUnits(unitId).GetBuffTimer(0) / 300).ToString, VbStrConv.Wide, 0).PadLeft(2, " "), timerFont, GameSettings.LightYellowColor, 9, 38)
                        Else
                            Call TextEffects.DrawOutlinedText(g, StrConv(Math.Ceiling(_squadUnits(unitId).GetBuffTimer(0) / 300).ToString, VbStrConv.Wide, 0).PadLeft(2, " "), timerFont, GameSettings.PaleBlueColor, 9, 38)
                        End If
                        timerFont.Dispose()
                        statusCount += 1
                    End If
                    ' The status list is anchored at a fixed top rather than rowNo, so it never
                    ' moves with the stat rows. It starts at 5 + 60 = 65, and with all five buffs
                    ' it moves up one row to 52. Both cases end at y 117: 65 + 4 * 13 = 117 and 52
                    ' + 5 * 13 = 117.
                    If statusCount > 0 Then
                        Dim listTop As Integer = status_y + 60
                        If statusCount >= 5 Then
                            listTop -= width_space
                        End If
                        ' statusCount is reset and reused as the list row index, with the heading
                        ' at row 0. The list order (1, 2, 3, 4, 0) differs from the icon order
                        ' above.
                        statusCount = 0
                        Call TextEffects.DrawOutlinedText(g, " 状態異常 ", ax_font, textBrush.Color, status_x, listTop + statusCount * width_space)
                        statusCount += 1
                        If _squadUnits(unitId).HasBuff(1) = True Then
                            Call TextEffects.DrawOutlinedText(g, " 毒  Lv:" & _squadUnits(unitId).GetBuffLevel(1).ToString.PadLeft(2, " "), ax_font, textBrush.Color, status_x, listTop + statusCount * width_space)
                            statusCount += 1
                        End If
                        If _squadUnits(unitId).HasBuff(2) = True Then
                            Call TextEffects.DrawOutlinedText(g, "脆化 Lv:" & _squadUnits(unitId).GetBuffLevel(2).ToString.PadLeft(2, " "), ax_font, textBrush.Color, status_x, listTop + statusCount * width_space)
                            statusCount += 1
                        End If
                        If _squadUnits(unitId).HasBuff(3) = True Then
                            Call TextEffects.DrawOutlinedText(g, "鈍足 Lv:" & _squadUnits(unitId).GetBuffLevel(3).ToString.PadLeft(2, " "), ax_font, textBrush.Color, status_x, listTop + statusCount * width_space)
                            statusCount += 1
                        End If
                        If _squadUnits(unitId).HasBuff(4) = True Then
                            Call TextEffects.DrawOutlinedText(g, "封技 Lv:" & _squadUnits(unitId).GetBuffLevel(4).ToString.PadLeft(2, " "), ax_font, textBrush.Color, status_x, listTop + statusCount * width_space)
                            statusCount += 1
                        End If
                        If _squadUnits(unitId).HasBuff(0) = True Then
                            Call TextEffects.DrawOutlinedText(g, "気絶 Lv:" & _squadUnits(unitId).GetBuffLevel(0).ToString.PadLeft(2, " "), ax_font, textBrush.Color, status_x, listTop + statusCount * width_space)
                            statusCount += 1
                        End If
                    End If


                    ' Row 0 shows the commander name, looked up in _commanders by the unit's
                    ' commander index, and the slot number folded into 1 to 5. Slot 7 gives 7 Mod
                    ' 5 + 1 = 3. Arithmetic binds tighter than &, so the sum is done before it is
                    ' concatenated.
                    Call TextEffects.DrawText(g, "所属:　 " & _commanders(_squadUnits(unitId).GetCommanderIndex()).GetName() & "部隊  No: " & _squadUnits(unitId).GetSlotId() Mod 5 + 1, ax_font, textBrush.Color, status_x, status_y + width_space * rowNo)
                    rowNo += 1

                    ' Medal icons are right-aligned at x 8 + 64 + 111 = 183 on row 1. Each drawn
                    ' medal moves the next one 13 px left, so when medal 2 is absent, medal 1
                    ' takes the rightmost spot. GetMedals must return at least three entries.
                    Dim medals() As Integer = _squadUnits(unitId).GetMedals()
                    Dim i As Integer = 0
                    If medals(2) > 0 Then
                        TextEffects.DrawTexture(g, _medalIcon2, New Drawing.Point(status_x + lead_size + 111, status_y + width_space * rowNo - 1))
                        i += 1
                    End If
                    If medals(1) > 0 Then
                        TextEffects.DrawTexture(g, _medalIcon1, New Drawing.Point(status_x + lead_size + 111 - 13 * i, status_y + width_space * rowNo - 1))
                        i += 1
                    End If
                    If medals(0) > 0 Then
                        TextEffects.DrawTexture(g, _medalIcon0, New Drawing.Point(status_x + lead_size + 111 - 13 * i, status_y + width_space * rowNo - 1))
                        i += 1
                    End If

                    Call TextEffects.DrawText(g, "クラス: " & _squadUnits(unitId).GetName(), ax_font, textBrush.Color, status_x, status_y + width_space * rowNo)
                    rowNo += 1
                    ' When the level text does not compare equal to "MAX", the line shows
                    ' experience against the next-level cost. At MAX it shows only experience,
                    ' padded to 9, to fill the same width.
                    If _squadUnits(unitId).GetLevelText().CompareTo("MAX") <> 0 Then
                        Call TextEffects.DrawText(g, "Lv:" & _squadUnits(unitId).GetLevelText().PadLeft(3) & "  EXP:" & _squadUnits(unitId).GetExperience().ToString.PadLeft(4) & "/" & _squadUnits(unitId).GetNextLevelCost().ToString.PadLeft(4), ax_font, textBrush.Color, status_x + lead_size, status_y + width_space * rowNo)
                    Else
                        Call TextEffects.DrawText(g, "Lv:" & _squadUnits(unitId).GetLevelText() & "  EXP:" & _squadUnits(unitId).GetExperience().ToString.PadLeft(9), ax_font, textBrush.Color, status_x + lead_size, status_y + width_space * rowNo)
                    End If
                    rowNo += 1
                    Call TextEffects.DrawText(g, "HP: " & _squadUnits(unitId).GetHealth().ToString.PadLeft(5) & "/" & _squadUnits(unitId).GetMaxHealth().ToString.PadLeft(5), ax_font, textBrush.Color, status_x + lead_size, status_y + width_space * rowNo)
                    rowNo += 1
                    ' The displayed attack is GetAttack for the unit's commander, passed through
                    ' LimitStat. A result of 6 or more characters is printed as 99999 to keep the
                    ' 5-character column.
                    Dim attackValue As Integer = GlobalData.LimitStat(_squadUnits(unitId).GetAttack(_commanders(_squadUnits(unitId).GetCommanderIndex())))
                    If attackValue.ToString.Length >= 6 Then
                        ' The bracket shows base attack power and a multiplier that adds the
                        ' commander rate minus 1 to the unit multiplier. Rates 1.2 and 1.5 give
                        ' 1.7, shown as " x1.7".
                        Call TextEffects.DrawText(g, "ATP:99999" & ("(" & _squadUnits(unitId).GetAttackPower().ToString.PadLeft(4)).PadLeft(6) & ("x" & (_commanders(_squadUnits(unitId).GetCommanderIndex()).GetAtpRate() - 1 + _squadUnits(unitId).GetAttackMultiplier()).ToString("0.0")).PadLeft(5) & ")", ax_font, textBrush.Color, status_x + lead_size, status_y + width_space * rowNo)
                    Else
                        Call TextEffects.DrawText(g, "ATP:" & attackValue.ToString.PadLeft(5) & ("(" & _squadUnits(unitId).GetAttackPower().ToString.PadLeft(4)).PadLeft(6) & ("x" & (_commanders(_squadUnits(unitId).GetCommanderIndex()).GetAtpRate() - 1 + _squadUnits(unitId).GetAttackMultiplier()).ToString("0.0")).PadLeft(5) & ")", ax_font, textBrush.Color, status_x + lead_size, status_y + width_space * rowNo)
                    End If
                    rowNo += 1
                    ' Unlike ATP, the interval multiplier is the product of the commander and unit
                    ' interval rates. Rates 0.9 and 0.8 give 0.72, formatted "0.0" as 0.7.
                    Call TextEffects.DrawText(g, "ATI: " & _squadUnits(unitId).ComputeInterval(_commanders(_squadUnits(unitId).GetCommanderIndex())).ToString.PadLeft(4) & " (" & _squadUnits(unitId).GetBaseInterval().ToString.PadLeft(4) & ("x" & (_commanders(_squadUnits(unitId).GetCommanderIndex()).GetIntervalRate() * _squadUnits(unitId).GetIntervalRate()).ToString("0.0")).PadLeft(5) & ")", ax_font, textBrush.Color, status_x + lead_size, status_y + width_space * rowNo)
                    rowNo += 1

                    ' Skill text colour: buff 4 together with buff 1 gives purple, buff 4 alone
                    ' gives dark gray, and otherwise the text colour (pink under buff 1) is used.
                    Dim skillColor As Drawing.Color
                    If _squadUnits(unitId).HasBuff(4) = True Then
                        If _squadUnits(unitId).HasBuff(1) = True Then skillColor = GameSettings.PurpleColor Else skillColor = Drawing.Color.DarkGray
                    Else
                        skillColor = textBrush.Color
                    End If

                    Dim s1() As String = _squadUnits(unitId).GetSkillNames(_controller.SkillLabels, _controller.Base36Digits)
                    ' A row is drawn when ct reaches 3 or at the last name. ct starts at 1 for the
                    ' first row and at 0 afterwards, so the first row holds two names after the
                    ' 7-character prefix and later rows hold three. With five names, row 1 has
                    ' names 0 and 1 and row 2 has names 2 to 4.
                    If s1.Length > 0 Then
                        Dim s2 As String = ""
                        Dim s3 As String = "SKL:   "
                        Dim s4 As String = "       "
                        Dim ct As Integer = 1
                        Dim j As Integer
                        For j = 0 To s1.Length - 1
                            ' Each skill name goes into exactly one of two strings drawn at the
                            ' same spot: s3 in the skill colour, or s4 in light red when the name
                            ' contains SkillLabels(19). The other string gets spaces equal to the
                            ' name's Shift-JIS byte count, so full-width characters take two
                            ' columns and both strings keep the same column positions.
                            If s1(j).IndexOf(_controller.SkillLabels(19)) > -1 Then
                                s3 = s3 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                s4 = s4 & s1(j)
                            Else
                                s3 = s3 & s1(j)
                                s4 = s4 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                            End If
                            ct += 1
                            If j = s1.Length - 1 OrElse ct = 3 Then
                                If ct = 3 Then
                                    Call TextEffects.DrawText(g, s3, ax_font, skillColor, status_x + lead_size, status_y + width_space * rowNo)
                                    Call TextEffects.DrawText(g, s4, ax_font, GameSettings.LightRedColor, status_x + lead_size, status_y + width_space * rowNo)
                                    ' s2 becomes seven spaces only when the first row filled up at
                                    ' j = 1. It is added only to a short final row, which then
                                    ' starts under the first row's names instead of under the
                                    ' prefix. A single skill is drawn with an empty s2 after the
                                    ' prefix.
                                    If j = 1 Then s2 = "       "
                                Else
                                    Call TextEffects.DrawText(g, s2 & s3, ax_font, skillColor, status_x + lead_size, status_y + width_space * rowNo)
                                    Call TextEffects.DrawText(g, s2 & s4, ax_font, GameSettings.LightRedColor, status_x + lead_size, status_y + width_space * rowNo)
                                End If

                                s3 = ""
                                s4 = ""
                                ct = 0
                                rowNo += 1
                            End If
                        Next
                    End If

                    ' The level-up widget appears only when a next-level cost exists and the
                    ' remaining experience (cost minus current experience) is no more than the
                    ' controller's GetHp value. Cost 500 with 420 experience needs 80.
                    If _squadUnits(unitId).GetNextLevelCost() > 0 Then   '次LevelUPまでの経験値
                        Dim expToNext As Integer = _squadUnits(unitId).GetNextLevelCost() - _squadUnits(unitId).GetExperience()
                        If expToNext <= _controller.GetHp() Then
                            Call _controller.DrawWidget(g, _
                                     22, _
                                        "LvUP:" & expToNext.ToString.PadLeft(4) & " " & _currencyName & " ")
                        End If
                    End If
                    ' The class-up widget needs tiers that are not the single value -1, and level
                    ' 19 or above. An empty tiers array passes, because the length test is already
                    ' true and OrElse never reads element 0.
                    If _squadUnits(unitId).GetTiers().Length <> 1 OrElse _squadUnits(unitId).GetTiers()(0) <> -1 Then
                        If _squadUnits(unitId).GetLevel() >= 19 Then
                            Call _controller.DrawWidget(g, 23, "CLASS UP")
                        End If
                    End If
                    Call _controller.DrawUnitEffects(g, 3)
                    ax_font.Dispose()
                    textBrush.Dispose()
                Else
                    ' Both modes share one list layout. In class-up mode the current unit's max
                    ' HP, attack and skill totals are added to each pool entry, so the list shows
                    ' totals after the change. In summon mode everything is zero and nothing is
                    ' added.
                    Dim isClassUp As Boolean = _controller.IsClassUpOpen()
                    Dim baseMaxHp, baseAttack, baseInterval As Integer
                    Dim skillBonus() As Integer
                    If isClassUp Then
                        baseMaxHp = _squadUnits(unitId).GetMaxHealth()
                        baseAttack = _squadUnits(unitId).GetAttackPower()
                        baseInterval = _squadUnits(unitId).GetBaseInterval()
                        skillBonus = _squadUnits(unitId).GetTotals()
                    Else
                        baseMaxHp = 0
                        baseAttack = 0
                        baseInterval = 0
                        ' ReDim makes 20 elements, indices 0 to 19, all zero. This matches the
                        ' bonus array passed to GetSkillNames in class-up mode.
                        ReDim skillBonus(19)
                        For i As Integer = 0 To skillBonus.Length - 1
                            skillBonus(i) = 0
                        Next
                    End If
                    ' A sub-index of -1 selects the grid of every entry in GetRowsB. Any other
                    ' value is taken as a position in GetRowsB and shows that one entry in detail.
                    If _controller.GetSubIndex() = -1 Then
                        ' Offsets for grid skill text: it starts at cellX + 10 - 2 = cellX + 8,
                        ' and rows are 6 px apart.
                        Dim setuAX As Integer = 10
                        Dim setuAY As Integer = 6
                        Dim ax_font As Font = New Drawing.Font("ＭＳ ゴシック", 8, FontStyle.Regular)
                        If _controller.IsClassUpOpen() = False Then
                            Call TextEffects.DrawText(g, "召喚可能ユニット一覧", ax_font, Color.White, 44, 2)
                            Call _controller.DrawWidget(g, 21, "取消")

                        Else
                            Call TextEffects.DrawText(g, "クラスアップ先一覧", ax_font, Color.White, 44, 2)
                            Call _controller.DrawWidget(g, 21, "戻る")
                        End If
                        ' The header font is replaced by a 4 pt font for the crowded grid cells.
                        ax_font = New Font("ＭＳ ゴシック", 4, FontStyle.Regular)
                        Dim rc As Integer = 0
                        Dim wc As Integer = 0
                        Dim cellY, cellX As Integer
                        ' Cells are laid out three per row, 62 px wide and 58 px tall. rc counts
                        ' cells and wc counts rows. The fifth entry (rc 4, wc 1) sits at x 8 + 62
                        ' = 70, y 22 + 58 = 80.
                        For Each poolIndex As Integer In _controller.GetRowsB()
                            cellX = 8 + 62 * (rc Mod 3)
                            cellY = 22 + 58 * wc
                            TextEffects.DrawTexture(g, GlobalData.UnitIcons(_unitPool(poolIndex).GetIndex()), New Drawing.Point(cellX, cellY))
                            Call TextEffects.DrawText(g, _unitPool(poolIndex).GetName(), ax_font, Color.White, cellX + 0, cellY - 8)
                            Call TextEffects.DrawText(g, "HP: " & (_unitPool(poolIndex).GetMaxHealth() + baseMaxHp).ToString.PadLeft(4), ax_font, Color.White, cellX + 28, cellY + 0)
                            Call TextEffects.DrawText(g, "ATP:" & (_unitPool(poolIndex).GetAttackPower() + baseAttack).ToString.PadLeft(4), ax_font, Color.White, cellX + 28, cellY + 7)
                            ' In class-up mode the pool entry's interval is subtracted from the
                            ' current unit's base interval. Base 120 and pool value 20 show 100.
                            ' In summon mode the pool value is shown as is.
                            If isClassUp Then
                                Call TextEffects.DrawText(g, "ATI:" & (baseInterval - _unitPool(poolIndex).GetBaseInterval()).ToString().PadLeft(4), ax_font, Color.White, cellX + 28, cellY + 14)
                            Else
                                Call TextEffects.DrawText(g, "ATI:" & _unitPool(poolIndex).GetBaseInterval().ToString().PadLeft(4), ax_font, Color.White, cellX + 28, cellY + 14)
                            End If
                            ''skill Begin
                            Dim skillRow As Integer = 1
                            ' Same two-string skill layout as the unit panel, with 6 px rows
                            ' starting at skillRow 1.
                            Dim s1() As String = _unitPool(poolIndex).GetSkillNames(_controller.SkillLabels, _controller.Base36Digits, skillBonus)
                            If s1.Length > 0 Then
                                Dim s2 As String = ""
                                Dim s3 As String = "SKL:   "
                                Dim s4 As String = "       "
                                Dim ct As Integer = 1
                                Dim j As Integer
                                For j = 0 To s1.Length - 1
                                    If s1(j).IndexOf(_controller.SkillLabels(19)) > -1 Then
                                        s3 = s3 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                        s4 = s4 & s1(j)
                                    Else
                                        s3 = s3 & s1(j)
                                        s4 = s4 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                    End If
                                    ct += 1
                                    If j = s1.Length - 1 OrElse ct = 3 Then
                                        If ct = 3 Then
                                            Call TextEffects.DrawText(g, s3, ax_font, Color.White, cellX + setuAX - 2, cellY + 15 + setuAY * skillRow)
                                            Call TextEffects.DrawText(g, s4, ax_font, GameSettings.LightRedColor, cellX + setuAX - 2, cellY + 15 + setuAY * skillRow)
                                            If j = 1 Then s2 = "       "
                                        Else
                                            Call TextEffects.DrawText(g, s2 & s3, ax_font, Color.White, cellX + setuAX - 2, cellY + 15 + setuAY * skillRow)
                                            Call TextEffects.DrawText(g, s2 & s4, ax_font, GameSettings.LightRedColor, cellX + setuAX - 2, cellY + 15 + setuAY * skillRow)
                                        End If

                                        s3 = ""
                                        s4 = ""
                                        ct = 0
                                        skillRow += 1
                                    End If
                                Next
                            End If
                            ''skill End
                            If _controller.IsClassUpOpen() = False Then Call TextEffects.DrawText(g, "Cost:" & _unitPool(poolIndex).GetNextLevelCost().ToString.PadLeft(4) & " " & _currencyName, ax_font, Color.White, cellX + 0, cellY + 40)
                            ' wc moves to the next row after every third cell, which is when rc
                            ' Mod 3 returns to 0.
                            rc += 1
                            If rc Mod 3 = 0 Then wc += 1
                        Next
                    Else      '召喚予定ニットステータス表示
                        ' The entry is picked through GetRowsB at the sub-index, so GetSubIndex
                        ' must stay within that array's bounds.
                        Dim poolIndex As Integer = _controller.GetRowsB()(_controller.GetSubIndex())
                        Dim leftX As Integer = 8
                        Dim topY As Integer = 5
                        Dim valueX As Integer = 67
                        Dim lineHeight As Integer = 13
                        Dim rowNo As Integer = 0
                        ' Previous and next widgets (slots 18 and 19) appear only when there is
                        ' more than one entry to page through.
                        If _controller.GetRowsB().Length > 1 Then
                            Call _controller.DrawWidget(g, 18, "前")
                            Call _controller.DrawWidget(g, 19, "次")
                        End If
                        ' In summon mode, widget 20 appears only when the entry's cost is no more
                        ' than GetHp. In class-up mode it is always shown with the confirm label.
                        If _controller.IsClassUpOpen() = False Then
                            If _unitPool(poolIndex).GetNextLevelCost() <= _controller.GetHp() Then Call _controller.DrawWidget(g, 20, "召喚")
                        Else
                            Call _controller.DrawWidget(g, 20, "決定")
                        End If
                        Call _controller.DrawWidget(g, 21, "戻る")

                        ' The portrait always uses frame 1 here, so the preview does not animate
                        ' like the deployed unit's portrait.
                        TextEffects.DrawTexture(g, GlobalData.UnitPortraits(1, _unitPool(poolIndex).GetFacing(), _unitPool(poolIndex).GetIndex()), New Drawing.Point(20, 30))

                        Dim ax_font As Drawing.Font = New Drawing.Font("ＭＳ ゴシック", 8.5)
                        Call TextEffects.DrawText(g, "クラス: " & _unitPool(poolIndex).GetName(), ax_font, Color.White, leftX + 10, topY + lineHeight * rowNo)
                        ' Position counter at the right of row 0. Sub-index 2 of 7 entries prints
                        ' " 3/ 7".
                        Call TextEffects.DrawText(g, (_controller.GetSubIndex() + 1).ToString.PadLeft(2) & "/" & _controller.GetRowsB().Length.ToString.PadLeft(2), ax_font, Color.White, leftX + 140, topY + lineHeight * rowNo) '現在表示中ユニット数Printout
                        rowNo += 1

                        ' Same right-aligned medal layout as the unit panel, anchored at x 8 + 67
                        ' + 95 = 170.
                        Dim medals() As Integer = _unitPool(poolIndex).GetMedals()
                        Dim i As Integer = 0
                        If medals(2) > 0 Then
                            TextEffects.DrawTexture(g, _medalIcon2, New Drawing.Point(leftX + valueX + 95, topY + lineHeight * rowNo - 1))
                            i += 1
                        End If
                        If medals(1) > 0 Then
                            TextEffects.DrawTexture(g, _medalIcon1, New Drawing.Point(leftX + valueX + 95 - 13 * i, topY + lineHeight * rowNo - 1))
                            i += 1
                        End If
                        If medals(0) > 0 Then
                            TextEffects.DrawTexture(g, _medalIcon0, New Drawing.Point(leftX + valueX + 95 - 13 * i, topY + lineHeight * rowNo - 1))
                            i += 1
                        End If

                        If _unitPool(poolIndex).GetLevelText().CompareTo("MAX") <> 0 Then
                            Call TextEffects.DrawText(g, "Lv:" & _unitPool(poolIndex).GetLevelText().PadLeft(3) & "  NextEXP:" & _unitPool(poolIndex).GetNextLevelCost().ToString.PadLeft(4), ax_font, Color.White, leftX + 10, topY + lineHeight * rowNo)
                        Else
                            Call TextEffects.DrawText(g, "Lv: " & _unitPool(poolIndex).GetLevelText().PadLeft(3) & "  EXP:" & _unitPool(poolIndex).GetExperience().ToString.PadLeft(5), ax_font, Color.White, leftX + 10, topY + lineHeight * rowNo)
                        End If
                        rowNo += 1
                        Call TextEffects.DrawText(g, "HP: " & (_unitPool(poolIndex).GetMaxHealth() + baseMaxHp).ToString.PadLeft(4), ax_font, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                        rowNo += 1

                        ' A dark band 100 px wide and two rows (26 px) tall goes behind the
                        ' ATP/ATI row and the row after it.
                        TextEffects.FillRect(g, GameSettings.DarkOverlayColor, New Rectangle(leftX + valueX, topY + lineHeight * rowNo, 100, lineHeight * 2))
                        ' ATP always adds baseAttack, which is zero in summon mode. ATI follows
                        ' the same subtract-from-base rule as the grid.
                        If isClassUp Then
                            Call TextEffects.DrawText(g, "ATP:" & (_unitPool(poolIndex).GetAttackPower() + baseAttack).ToString.PadLeft(4) & " ATI:" & (baseInterval - _unitPool(poolIndex).GetBaseInterval()).ToString().PadLeft(4), ax_font, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                        Else
                            Call TextEffects.DrawText(g, "ATP:" & (_unitPool(poolIndex).GetAttackPower() + baseAttack).ToString.PadLeft(4) & " ATI:" & _unitPool(poolIndex).GetBaseInterval().ToString().PadLeft(4), ax_font, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                        End If
                        rowNo += 1

                        Dim s1() As String = _unitPool(poolIndex).GetSkillNames(_controller.SkillLabels, _controller.Base36Digits, skillBonus)
                        If s1.Length > 0 Then
                            Dim s2 As String = ""
                            ' Here the prefix is "   SKL:", still 7 characters, so the column
                            ' positions match the other layouts. It is drawn 18 px left of the
                            ' value column.
                            Dim s3 As String = "   SKL:"
                            Dim s4 As String = "       "
                            Dim ct As Integer = 1
                            Dim j As Integer
                            For j = 0 To s1.Length - 1
                                If s1(j).IndexOf(_controller.SkillLabels(19)) > -1 Then
                                    s3 = s3 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                    s4 = s4 & s1(j)
                                Else
                                    s3 = s3 & s1(j)
                                    s4 = s4 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                End If
                                ct += 1
                                If j = s1.Length - 1 OrElse ct = 3 Then
                                    If ct = 3 Then
                                        Call TextEffects.DrawText(g, s3, ax_font, Color.White, leftX + valueX - 18, topY + lineHeight * rowNo)
                                        Call TextEffects.DrawText(g, s4, ax_font, GameSettings.LightRedColor, leftX + valueX - 18, topY + lineHeight * rowNo)
                                        If j = 1 Then s2 = "       "
                                    Else
                                        Call TextEffects.DrawText(g, s2 & s3, ax_font, Color.White, leftX + valueX - 18, topY + lineHeight * rowNo)
                                        Call TextEffects.DrawText(g, s2 & s4, ax_font, GameSettings.LightRedColor, leftX + valueX - 18, topY + lineHeight * rowNo)
                                    End If

                                    s3 = ""
                                    s4 = ""
                                    ct = 0
                                    rowNo += 1
                                End If
                            Next
                        End If

                        ' The cost line sits 15 px above widget 20's rectangle, so it follows that
                        ' widget's position.
                        If _controller.IsClassUpOpen() = False Then
                            ax_font = New Drawing.Font("ＭＳ ゴシック", 10, FontStyle.Bold)
                            Call TextEffects.DrawText(g, "Cost:" & _unitPool(poolIndex).GetNextLevelCost().ToString.PadLeft(4) & " " & _currencyName, ax_font, Color.White, leftX + valueX, _controller.GetWidgetRect(20).Y - 15)
                        End If

                    End If
                End If
            Case 3
                Dim enemyId As Integer = _controller.GetSelectedIndex()
                ' An enemy that is not alive leaves only the black fill.
                If _enemies(enemyId).IsAlive() = True Then
                    Dim leftX As Integer = 8
                    Dim topY As Integer = 5
                    Dim valueX As Integer = 64
                    Dim lineHeight As Integer = 13
                    Dim rowNo As Integer = 0
                    Dim fontNormal As Font = New Drawing.Font("ＭＳ ゴシック", 8.5)
                    Dim fontSmall As Font = New Drawing.Font("ＭＳ ゴシック", 7.5)
                    ' The enemy portrait is chosen by image kind, ActionType and animation frame,
                    ' at the same point as the unit portrait.
                    TextEffects.DrawTexture(g, _enemyPortraits(_enemies(enemyId).GetImageKind(), _enemies(enemyId).ActionType, _enemies(enemyId).GetAnimFrame()), _
                                        New Drawing.Point(6, 40))
                    Call TextEffects.DrawText(g, "Name: " & _enemies(enemyId).GetName(), fontNormal, Color.White, leftX, topY + lineHeight * rowNo)
                    rowNo += 1
                    ' Spaces before the max HP are 4 minus half its digit count, and \ binds
                    ' tighter than -. Max 12345 gives 4 - 2 = 2 spaces and max 100 gives 3. A
                    ' 10-character value would make the count negative, which PadLeft rejects.
                    Call TextEffects.DrawText(g, "HP:" & _enemies(enemyId).GetHp().ToString.PadLeft(9) & "/" & "".PadLeft(4 - _enemies(enemyId).GetMaxHp().ToString.Length \ 2, " ") & _enemies(enemyId).GetMaxHp().ToString, fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                    rowNo += 1
                    TextEffects.DrawTexture(g, _attackIcon, New Drawing.Point(leftX + valueX + 28, topY + lineHeight * rowNo - 1))
                    TextEffects.DrawTexture(g, _intervalIcon, New Drawing.Point(leftX + valueX + 91, topY + lineHeight * rowNo))

                    ' Attack is padded to 6 and followed by "(R range)". That part is padded right
                    ' to 11, so the interval starts in a fixed column. Attack 250, range 3 gives "
                    ' 250(R3)" plus one space.
                    Call TextEffects.DrawOutlinedText(g, "ATP:" & (_enemies(enemyId).GetBaseAttack().ToString.PadLeft(6) & "(R" & _enemies(enemyId).GetAttackRange().ToString & ")").PadRight(11) & _enemies(enemyId).GetAttackInterval().ToString.PadLeft(6), fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                    rowNo += 1

                    Call TextEffects.DrawText(g, "DF:", fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                    ' Here width_space is an x offset, not a row height. The element icons sit at
                    ' +28, +46 and +64, each value drawn 4 px left of its icon, and +24 more puts
                    ' the MI text at +88.
                    Dim width_space As Integer = 28
                    TextEffects.DrawTexture(g, _elementIcon0, New Drawing.Point(leftX + valueX + width_space, topY + lineHeight * rowNo - 1))
                    ' Defence values use three ranges. 0 and above are shown as is. -1 to -999 are
                    ' shown as their absolute value in green. -1000 and below are shown as -value
                    ' - 1000 in pink, so -25 shows green 25 and -1030 shows pink 30. GetElementRates
                    ' must hold at least three entries.
                    Dim defenceValue As Integer = _enemies(enemyId).GetElementRates()(0)
                    Dim valueBrush As Drawing.SolidBrush
                    If defenceValue >= 0 Then
                        valueBrush = New Drawing.SolidBrush(GameSettings.HighlightColor)
                    ElseIf defenceValue >= -999 Then
                        defenceValue = defenceValue * -1
                        valueBrush = New Drawing.SolidBrush(GameSettings.GreenColor)
                    Else
                        defenceValue = defenceValue * -1 - 1000
                        valueBrush = New Drawing.SolidBrush(GameSettings.PinkColor)
                    End If
                    TextEffects.DrawOutlinedText(g, defenceValue.ToString.PadLeft(3), fontSmall, valueBrush.Color, leftX + valueX + width_space - 4, topY + lineHeight * rowNo)
                    valueBrush.Dispose()
                    width_space += 18
                    TextEffects.DrawTexture(g, _elementIcon1, New Drawing.Point(leftX + valueX + width_space, topY + lineHeight * rowNo - 1))
                    defenceValue = _enemies(enemyId).GetElementRates()(1)
                    If defenceValue >= 0 Then
                        valueBrush = New Drawing.SolidBrush(GameSettings.HighlightColor)
                    ElseIf defenceValue >= -999 Then
                        defenceValue = defenceValue * -1
                        valueBrush = New Drawing.SolidBrush(GameSettings.GreenColor)
                    Else
                        defenceValue = defenceValue * -1 - 1000
                        valueBrush = New Drawing.SolidBrush(GameSettings.PinkColor)
                    End If
                    TextEffects.DrawOutlinedText(g, defenceValue.ToString.PadLeft(3), fontSmall, valueBrush.Color, leftX + valueX + width_space - 4, topY + lineHeight * rowNo)
                    valueBrush.Dispose()

                    width_space += 18
                    TextEffects.DrawTexture(g, _elementIcon2, New Drawing.Point(leftX + valueX + width_space, topY + lineHeight * rowNo - 1))
                    defenceValue = _enemies(enemyId).GetElementRates()(2)
                    If defenceValue >= 0 Then
                        valueBrush = New Drawing.SolidBrush(GameSettings.HighlightColor)
                    ElseIf defenceValue >= -999 Then
                        defenceValue = defenceValue * -1
                        valueBrush = New Drawing.SolidBrush(GameSettings.GreenColor)
                    Else
                        defenceValue = defenceValue * -1 - 1000
                        valueBrush = New Drawing.SolidBrush(GameSettings.PinkColor)
                    End If
                    TextEffects.DrawOutlinedText(g, defenceValue.ToString.PadLeft(3), fontSmall, valueBrush.Color, leftX + valueX + width_space - 4, topY + lineHeight * rowNo)
                    valueBrush.Dispose()
                    width_space += 24

                    ' Gauge values of 1000 or more are shown as 999, so the field never exceeds
                    ' three digits.
                    If _enemies(enemyId).GetMaxGaugeRounded() < 1000 Then
                        Call TextEffects.DrawText(g, "MI:" & _enemies(enemyId).GetMaxGaugeRounded().ToString.PadLeft(3), fontNormal, Color.White, leftX + valueX + width_space, topY + lineHeight * rowNo)
                    Else
                        Call TextEffects.DrawText(g, "MI:999", fontNormal, Color.White, leftX + valueX + width_space, topY + lineHeight * rowNo)
                    End If

                    rowNo += 1
                    Call TextEffects.DrawText(g, "EXP:" & _enemies(enemyId).GetExperience().ToString.PadLeft(6) & " " & _currencyName & ":" & _enemies(enemyId).GetReward().ToString.PadLeft(5), fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                    rowNo += 1

                    ' font_list starts as the normal font. Five or more abilities switch it to a
                    ' smaller font, and the text is then drawn 1 px lower (tempi).
                    Dim font_list As Font = fontNormal
                    ' Labels after the sixth go to s2 for the line above. With three or fewer
                    ' abilities each label is followed by a space, otherwise labels are run
                    ' together. From five abilities on, the "SKL:" prefix moves to the upper line.
                    Dim skinum As Integer = _enemies(enemyId).CountAbilities()
                    If skinum > 0 Then
                        Dim tempS1, s2, tempS3 As String
                        tempS1 = "SKL:"
                        If skinum >= 5 Then tempS1 = ""
                        Dim xline, tempi As Integer
                        Dim ct As Integer = 0
                        s2 = ""
                        For Each tempString As String In _enemies(enemyId).BuildAbilityLabels(_enemyAbilityLabels, _controller.Base36Digits, False)
                            ct += 1
                            If ct >= 7 Then
                                s2 &= tempString
                                Continue For
                            End If
                            If skinum <= 3 Then
                                tempS1 &= tempString & " "
                                Continue For
                            End If
                            tempS1 &= tempString
                        Next
                        ' Line start relative to the value column: 3 abilities start 34 px left, 4
                        ' start 64 px left, and 5 to 8 start 70 px left. One or two, or more than
                        ' eight, leave xline at 0 with the normal font.
                        Select Case skinum
                            Case 3
                                xline = -34
                            Case 4
                                xline = -64
                            Case 5
                                xline = -70
                                font_list = New Font("ＭＳ ゴシック", 8.1)
                                tempi = 1
                            Case 6 To 8
                                xline = -70
                                font_list = New Font("ＭＳ ゴシック", 6.8)
                                tempi = 1
                        End Select

                        ' When status 3 is active, the lines are drawn in dark gray and then
                        ' overdrawn in light red at the same positions, using labels built with
                        ' True. Four spaces stand in for "SKL:" so the columns line up.
                        If _enemies(enemyId).HasStatus(3) = True Then
                            ' s2 goes one row above rowNo, at the same y as the EXP line.
                            If skinum >= 5 Then TextEffects.DrawOutlinedText(g, "SKL:" & s2, font_list, Color.DarkGray, leftX + valueX + xline, topY + lineHeight * (rowNo - 1) + tempi)
                            TextEffects.DrawOutlinedText(g, tempS1, font_list, Color.DarkGray, leftX + valueX + xline, topY + lineHeight * rowNo + tempi)
                            tempS3 = "    "
                            If skinum >= 5 Then tempS3 = ""
                            s2 = ""
                            ct = 0

                            For Each tempString As String In _enemies(enemyId).BuildAbilityLabels( _
                                    _enemyAbilityLabels, _
                                    _controller.Base36Digits, _
                                     True)

                                ct += 1
                                If ct >= 7 Then
                                    s2 &= tempString
                                ElseIf skinum <= 3 Then
                                    tempS3 &= tempString & " "
                                Else
                                    tempS3 &= tempString
                                End If
                            Next
                            If skinum >= 5 Then TextEffects.DrawOutlinedText(g, "    " & s2, font_list, GameSettings.LightRedColor, leftX + valueX + xline, topY + lineHeight * (rowNo - 1) + tempi)
                            TextEffects.DrawOutlinedText(g, tempS3, font_list, GameSettings.LightRedColor, leftX + valueX + xline, topY + lineHeight * rowNo + tempi)
                        Else
                            If skinum >= 5 Then TextEffects.DrawOutlinedText(g, "SKL:" & s2, font_list, Color.White, leftX + valueX + xline, topY + lineHeight * (rowNo - 1) + tempi)
                            TextEffects.DrawOutlinedText(g, tempS1, font_list, Color.White, leftX + valueX + xline, topY + lineHeight * rowNo + tempi)
                        End If

                    End If
                    ' The heading is drawn only when there are fewer than four statuses, which
                    ' saves a row when many are listed. Each status is drawn on the next row after
                    ' the ability line, in the order 1, 2, 0, 3.
                    If _enemies(enemyId).CountStatuses() > 0 Then
                        If _enemies(enemyId).CountStatuses() < 4 Then
                            rowNo += 1
                            Call TextEffects.DrawText(g, "状態異常一覧 ", fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                        End If
                        If _enemies(enemyId).HasStatus(1) = True Then
                            rowNo += 1
                            Call TextEffects.DrawText(g, _poisonLabel & _enemies(enemyId).GetStatusLevel(1).ToString.PadLeft(2), fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                        End If
                        If _enemies(enemyId).HasStatus(2) = True Then
                            rowNo += 1
                            Call TextEffects.DrawText(g, _frailLabel & _enemies(enemyId).GetStatusLevel(2).ToString.PadLeft(2), fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                        End If
                        If _enemies(enemyId).HasStatus(0) = True Then
                            rowNo += 1
                            Call TextEffects.DrawText(g, _slowLabel & _enemies(enemyId).GetStatusLevel(0).ToString.PadLeft(2), fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                        End If
                        If _enemies(enemyId).HasStatus(3) = True Then
                            rowNo += 1
                            Call TextEffects.DrawText(g, _sealLabel & _enemies(enemyId).GetStatusLevel(3).ToString.PadLeft(2), fontNormal, Color.White, leftX + valueX, topY + lineHeight * rowNo)
                        End If
                    End If
                End If
        End Select

    End Sub

End Class
