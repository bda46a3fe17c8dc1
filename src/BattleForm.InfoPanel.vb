Option Explicit On

Partial Public Class BattleForm
    Inherits Form

    '情報ウィンドウにウィンドウ描写を行う(主にユニット情報)
    Public Sub DrawBattleScreen(ByRef as橋 As System.Drawing.Graphics)

        ' Every phase starts from a black panel. Phase 1 draws nothing more.
        TextEffects.FillRect(as橋, Color.Black, New Rectangle(0, 0, _panelMessage.Bounds.Width, _panelMessage.Bounds.Height))
        Select Case _controller.GetPhase()
            Case 1
            Case 2
                Dim ar_i選択色 As Integer = _controller.GetSelectedIndex()
                ' This branch runs for a live unit when IsWaiting2 is false. A dead unit falls to
                ' the candidate list in summon mode, and IsWaiting2 shows the class-up list.
                If _activeUnits2(ar_i選択色).IsDeployed() = True AndAlso _controller.IsWaiting2() = False Then

                    Dim ar_textBrash As Drawing.SolidBrush
                    Dim ar_textBackBrash As Drawing.SolidBrush

                    If _activeUnits2(ar_i選択色).HasBuff(1) = True Then
                        ar_textBrash = New Drawing.SolidBrush(GameSettings.PinkColor)
                        ' _cursorX is used as an alpha value, and Color.FromArgb throws unless it
                        ' is between 0 and 255. The same rule applies to the badge colours below.
                        ar_textBackBrash = New Drawing.SolidBrush(Drawing.Color.FromArgb(_cursorX, GameSettings.PinkColor))
                    Else
                        ar_textBrash = New Drawing.SolidBrush(GameSettings.HighlightColor)
                        ar_textBackBrash = New Drawing.SolidBrush(Drawing.Color.FromArgb(_cursorX, GameSettings.HighlightColor))
                    End If

                    ''共通
                    Const status_x As Integer = 8
                    Const status_y As Integer = 5
                    Const lead_size As Integer = 64
                    Const width_space As Integer = 13
                    Dim w行数 As Integer = 0
                    Dim ax_font As Drawing.Font = New Drawing.Font("ＭＳ ゴシック", 8.5)
                    ' This is the portrait scale: a 32 px cursor tile gives 2 and a 64 px tile
                    ' gives 1. CInt rounds, so 48 px gives 1.
                    Dim drive As Integer = CInt(64 / _cursorTile.Width)

                    ''顔描写
                    TextEffects.DrawTexture(as橋, GlobalData.MapLayerRecords(_activeUnits2(ar_i選択色).GetHits(), _activeUnits2(ar_i選択色).GetTempo(), _activeUnits2(ar_i選択色).GetIndex()), _
                                        New Drawing.Point(6, 40))
                    ''クラス描写
                    TextEffects.DrawTexture(as橋, GlobalData.UnitRecords(_activeUnits2(ar_i選択色).GetCooldown()), New Drawing.Point(37 + status_x, status_y + width_space * w行数))
                    Dim statusCount As Integer = 0
                    If _activeUnits2(ar_i選択色).HasBuff(3) = True Then
                        ' All ailment icons share one position, so later ones cover earlier ones,
                        ' and the stun icon, drawn last, ends on top.
                        TextEffects.DrawTexture(as橋, _mapTilesBackup(_activeUnits2(ar_i選択色).GetHits(), 3), New Drawing.Point(6 - 2 * drive, 40 - 7 * drive))
                        statusCount += 1
                    End If
                    If _activeUnits2(ar_i選択色).HasBuff(4) = True Then
                        Dim tmpFont As Font = New Font("ＭＳ ゴシック", 16 * drive, FontStyle.Bold)
                        ' The cached badge key holds both _cursorX and drive because the badge's
                        ' alpha and size depend on them. Anything else that changes its look must
                        ' also go into the key, or a stale image is drawn. On a miss, the badge is
                        ' rendered into the cache under the same key and then drawn.
                        If Not TextEffects.DrawCachedImage(as橋, "封技:" & _cursorX.ToString & "," & drive, New Rectangle(-4, 62, 32 * drive + 20, 32 * drive + 20)) Then
                            Dim cacheGraphics As Graphics = TextEffects.BeginCachedImage()
                            TextEffects.FillRoundedRect(cacheGraphics, New Rectangle(10, 10, 32 * drive, 32 * drive), 10, Color.FromArgb(_cursorX, 255, 0, 0))
                            ' This black copy is offset by 2 px to act as a shadow under the two
                            ' glyphs drawn at (13, 21).
                            Call TextEffects.DrawText(cacheGraphics, "封", tmpFont, Color.FromArgb(_cursorX, 0, 0, 0), 15, 23)
                            Call TextEffects.DrawText(cacheGraphics, "封", tmpFont, Color.FromArgb(_cursorX, 255, 0, 0), 13, 21)
                            Call TextEffects.DrawText(cacheGraphics, "封", tmpFont, Color.FromArgb(_cursorX, GameSettings.HighlightColor), 13, 21)
                            TextEffects.StoreCachedImage("封技:" & _cursorX.ToString & "," & drive)
                            TextEffects.DrawCachedImage(as橋, "封技:" & _cursorX.ToString & "," & drive, New Rectangle(-4, 62, 32 * drive + 20, 32 * drive + 20))
                        End If
                        tmpFont.Dispose()
                        TextEffects.DrawTexture(as橋, _mapTilesBackup(_activeUnits2(ar_i選択色).GetHits(), 2), New Drawing.Point(6 - 2 * drive, 40 - 7 * drive))
                        statusCount += 1
                    End If
                    If _activeUnits2(ar_i選択色).HasBuff(2) = True Then
                        ' This icon's frame comes from the tick count, not GetAnimFrame. It steps
                        ' through frames 0 to 2, 8 ticks each, and the unit index offsets the
                        ' phase. Index 5 at StartTicks 100 gives 105 Mod 24 = 9, and 9 \ 8 = 1.
                        TextEffects.DrawTexture(as橋, _mapTilesBackup(Convert.ToInt32(((ar_i選択色 + GlobalData.StartTicks) Mod 24) \ 8), 4), New Drawing.Point(6 - 2 * drive, 40 - 7 * drive))
                        statusCount += 1
                    End If
                    If _activeUnits2(ar_i選択色).HasBuff(1) = True Then
                        TextEffects.DrawTexture(as橋, _mapTilesBackup(_activeUnits2(ar_i選択色).GetHits(), 1), New Drawing.Point(6 - 2 * drive, 40 - 7 * drive))
                        statusCount += 1
                    End If
                    If _activeUnits2(ar_i選択色).HasBuff(0) = True Then
                        TextEffects.DrawTexture(as橋, _mapTilesBackup(_activeUnits2(ar_i選択色).GetHits(), 0), New Drawing.Point(6 - 2 * drive, 40 - 7 * drive))

                        Dim sai_f As Integer
                        ' Remaining stun time in steps of 300, rounded up: 301 gives 2 and 300
                        ' gives 1. Above 9 is red, 4 to 9 is yellow, 3 or less is pale blue. The
                        ' digits are made full-width, and a single digit is padded to two
                        ' characters.
                        sai_f = Convert.ToInt32(Math.Ceiling(_activeUnits2(ar_i選択色).GetBuffTimer(0) / 300))
                        Dim sai_font As Drawing.Font = New Drawing.Font("ＭＳ ゴシック", 18, FontStyle.Bold)
                        If sai_f > 9 Then
                            Call TextEffects.DrawOutlinedText(as橋, StrConv(Math.Ceiling(_activeUnits2(ar_i選択色).GetBuffTimer(0) / 300).ToString, VbStrConv.Wide, 0).PadLeft(2, " "), sai_font, GameSettings.LightRedColor, 9, 38)
                        ElseIf sai_f > 3 Then
                            Call TextEffects.DrawOutlinedText(as橋, StrConv(Math.Ceiling(_activeUnits2(ar_i選択色).GetBuffTimer(0) / 300).ToString, VbStrConv.Wide, 0).PadLeft(2, " "), sai_font, GameSettings.LightYellowColor, 9, 38)
                        Else
                            Call TextEffects.DrawOutlinedText(as橋, StrConv(Math.Ceiling(_activeUnits2(ar_i選択色).GetBuffTimer(0) / 300).ToString, VbStrConv.Wide, 0).PadLeft(2, " "), sai_font, GameSettings.PaleBlueColor, 9, 38)
                        End If
                        sai_font.Dispose()
                        statusCount += 1
                    End If
                    If statusCount > 0 Then
                        Dim ai As Integer = status_y + 60
                        ' Five ailments means all of them. The list then starts one row higher (52
                        ' instead of 65), so the header and five rows end at y 130.
                        If statusCount >= 5 Then
                            ai -= width_space
                        End If
                        ' statusCount has finished counting icons and is reused here as the row
                        ' index of the text list. The list order (1, 2, 3, 4, 0) differs from the
                        ' icon order.
                        statusCount = 0
                        Call TextEffects.DrawOutlinedText(as橋, " 状態異常 ", ax_font, ar_textBrash.Color, status_x, ai + statusCount * width_space)
                        statusCount += 1
                        If _activeUnits2(ar_i選択色).HasBuff(1) = True Then
                            Call TextEffects.DrawOutlinedText(as橋, " 毒  Lv:" & _activeUnits2(ar_i選択色).GetBuffLevel(1).ToString.PadLeft(2, " "), ax_font, ar_textBrash.Color, status_x, ai + statusCount * width_space)
                            statusCount += 1
                        End If
                        If _activeUnits2(ar_i選択色).HasBuff(2) = True Then
                            Call TextEffects.DrawOutlinedText(as橋, "脆化 Lv:" & _activeUnits2(ar_i選択色).GetBuffLevel(2).ToString.PadLeft(2, " "), ax_font, ar_textBrash.Color, status_x, ai + statusCount * width_space)
                            statusCount += 1
                        End If
                        If _activeUnits2(ar_i選択色).HasBuff(3) = True Then
                            Call TextEffects.DrawOutlinedText(as橋, "鈍足 Lv:" & _activeUnits2(ar_i選択色).GetBuffLevel(3).ToString.PadLeft(2, " "), ax_font, ar_textBrash.Color, status_x, ai + statusCount * width_space)
                            statusCount += 1
                        End If
                        If _activeUnits2(ar_i選択色).HasBuff(4) = True Then
                            Call TextEffects.DrawOutlinedText(as橋, "封技 Lv:" & _activeUnits2(ar_i選択色).GetBuffLevel(4).ToString.PadLeft(2, " "), ax_font, ar_textBrash.Color, status_x, ai + statusCount * width_space)
                            statusCount += 1
                        End If
                        If _activeUnits2(ar_i選択色).HasBuff(0) = True Then
                            Call TextEffects.DrawOutlinedText(as橋, "気絶 Lv:" & _activeUnits2(ar_i選択色).GetBuffLevel(0).ToString.PadLeft(2, " "), ax_font, ar_textBrash.Color, status_x, ai + statusCount * width_space)
                            statusCount += 1
                        End If
                    End If


                    ' Arithmetic binds tighter than &, so the slot shows as (slot Mod 5) + 1: slot
                    ' 7 shows "No: 3". This text shares row 0 with the class image drawn above.
                    Call TextEffects.DrawText(as橋, "所属:　 " & _activeTemplates(_activeUnits2(ar_i選択色).GetCooldown()).GetName() & "部隊  No: " & _activeUnits2(ar_i選択色).GetRange() Mod 5 + 1, ax_font, ar_textBrash.Color, status_x, status_y + width_space * w行数)
                    w行数 += 1

                    ' Medal icons are placed right to left from x 183, 13 px apart, with entry 2
                    ' rightmost. GetMedals must return at least three entries.
                    Dim last() As Integer = _activeUnits2(ar_i選択色).GetMedals()
                    Dim i As Integer = 0
                    If last(2) > 0 Then
                        TextEffects.DrawTexture(as橋, _markedTile, New Drawing.Point(status_x + lead_size + 111, status_y + width_space * w行数 - 1))
                        i += 1
                    End If
                    If last(1) > 0 Then
                        TextEffects.DrawTexture(as橋, _previousTile, New Drawing.Point(status_x + lead_size + 111 - 13 * i, status_y + width_space * w行数 - 1))
                        i += 1
                    End If
                    If last(0) > 0 Then
                        TextEffects.DrawTexture(as橋, _goalTile, New Drawing.Point(status_x + lead_size + 111 - 13 * i, status_y + width_space * w行数 - 1))
                        i += 1
                    End If

                    Call TextEffects.DrawText(as橋, "クラス: " & _activeUnits2(ar_i選択色).GetName(), ax_font, ar_textBrash.Color, status_x, status_y + width_space * w行数)
                    w行数 += 1
                    ' With "MAX" there is no next value, so EXP is padded to 9 to fill the same
                    ' width as "nnnn/nnnn". "MAX" has three characters, so the Lv field keeps its
                    ' width.
                    If _activeUnits2(ar_i選択色).GetLevelText().CompareTo("MAX") <> 0 Then
                        Call TextEffects.DrawText(as橋, "Lv:" & _activeUnits2(ar_i選択色).GetLevelText().PadLeft(3) & "  EXP:" & _activeUnits2(ar_i選択色).GetStep().ToString.PadLeft(4) & "/" & _activeUnits2(ar_i選択色).GetAttack().ToString.PadLeft(4), ax_font, ar_textBrash.Color, status_x + lead_size, status_y + width_space * w行数)
                    Else
                        Call TextEffects.DrawText(as橋, "Lv:" & _activeUnits2(ar_i選択色).GetLevelText() & "  EXP:" & _activeUnits2(ar_i選択色).GetStep().ToString.PadLeft(9), ax_font, ar_textBrash.Color, status_x + lead_size, status_y + width_space * w行数)
                    End If
                    w行数 += 1
                    Call TextEffects.DrawText(as橋, "HP: " & _activeUnits2(ar_i選択色).GetHealth().ToString.PadLeft(5) & "/" & _activeUnits2(ar_i選択色).GetMaxHealth().ToString.PadLeft(5), ax_font, ar_textBrash.Color, status_x + lead_size, status_y + width_space * w行数)
                    w行数 += 1
                    Dim sub_c As Integer = GlobalData.LimitStat(_activeUnits2(ar_i選択色).GetAttack(_activeTemplates(_activeUnits2(ar_i選択色).GetCooldown())))
                    ' LimitStat results of six or more characters are shown as 99999 to keep the
                    ' field at five columns. The length includes a minus sign.
                    If sub_c.ToString.Length >= 6 Then
                        ' The attack multiplier adds the template rate minus 1 to the unit's
                        ' bonus: rate 2.0 and bonus 0.5 show "x1.5".
                        Call TextEffects.DrawText(as橋, "ATP:99999" & ("(" & _activeUnits2(ar_i選択色).GetAttackPower().ToString.PadLeft(4)).PadLeft(6) & ("x" & (_activeTemplates(_activeUnits2(ar_i選択色).GetCooldown()).GetTotalScore() - 1 + _activeUnits2(ar_i選択色).GetAttackMultiplier()).ToString("0.0")).PadLeft(5) & ")", ax_font, ar_textBrash.Color, status_x + lead_size, status_y + width_space * w行数)
                    Else
                        Call TextEffects.DrawText(as橋, "ATP:" & sub_c.ToString.PadLeft(5) & ("(" & _activeUnits2(ar_i選択色).GetAttackPower().ToString.PadLeft(4)).PadLeft(6) & ("x" & (_activeTemplates(_activeUnits2(ar_i選択色).GetCooldown()).GetTotalScore() - 1 + _activeUnits2(ar_i選択色).GetAttackMultiplier()).ToString("0.0")).PadLeft(5) & ")", ax_font, ar_textBrash.Color, status_x + lead_size, status_y + width_space * w行数)
                    End If
                    w行数 += 1
                    ' Unlike attack, the interval multiplier is the product of the template rate
                    ' and the unit rate: 1.2 and 0.5 show "x0.6".
                    Call TextEffects.DrawText(as橋, "ATI: " & _activeUnits2(ar_i選択色).ComputeHitChance(_activeTemplates(_activeUnits2(ar_i選択色).GetCooldown())).ToString.PadLeft(4) & " (" & _activeUnits2(ar_i選択色).GetHitChance().ToString.PadLeft(4) & ("x" & (_activeTemplates(_activeUnits2(ar_i選択色).GetCooldown()).GetIntervalRate() * _activeUnits2(ar_i選択色).GetIntervalRate()).ToString("0.0")).PadLeft(5) & ")", ax_font, ar_textBrash.Color, status_x + lead_size, status_y + width_space * w行数)
                    w行数 += 1

                    Dim as_選択色 As Drawing.Color
                    ' Skill text is grey while status 4 is set, or purple if status 1 is also set.
                    ' Otherwise it uses the row colour, which is already pink under status 1.
                    If _activeUnits2(ar_i選択色).HasBuff(4) = True Then
                        If _activeUnits2(ar_i選択色).HasBuff(1) = True Then as_選択色 = GameSettings.PurpleColor Else as_選択色 = Drawing.Color.DarkGray
                    Else
                        as_選択色 = ar_textBrash.Color
                    End If

                    Dim s1() As String = _activeUnits2(ar_i選択色).GetSkillNames(_controller.LabelList, _controller.Base36Digits)
                    If s1.Length > 0 Then
                        Dim s2 As String = ""
                        Dim s3 As String = "SKL:   "
                        Dim s4 As String = "       "
                        ' ct starts at 1, so the first row is drawn after two names behind the
                        ' seven-column "SKL:" prefix. Each flush resets ct to 0, so later full
                        ' rows hold three names and have no prefix. A closing partial row is drawn
                        ' behind s2, which becomes seven spaces only when the first flush happens
                        ' at j = 1. Six skills give rows of 2, 3 and 1, with the last one indented
                        ' seven columns.
                        Dim ct As Integer = 1
                        Dim j As Integer
                        For j = 0 To s1.Length - 1
                            ' Each skill name goes into exactly one of two strings drawn at the
                            ' same spot: s3 in the skill colour, or s4 in light red when the name
                            ' contains LabelList(19). The other string gets spaces equal to the
                            ' name's Shift-JIS byte count, so full-width characters take two
                            ' columns and both strings keep the same column positions.
                            If s1(j).IndexOf(_controller.LabelList(19)) > -1 Then
                                s3 = s3 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                s4 = s4 & s1(j)
                            Else
                                s3 = s3 & s1(j)
                                s4 = s4 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                            End If
                            ct += 1
                            If j = s1.Length - 1 OrElse ct = 3 Then
                                If ct = 3 Then
                                    Call TextEffects.DrawText(as橋, s3, ax_font, as_選択色, status_x + lead_size, status_y + width_space * w行数)
                                    Call TextEffects.DrawText(as橋, s4, ax_font, GameSettings.LightRedColor, status_x + lead_size, status_y + width_space * w行数)
                                    If j = 1 Then s2 = "       "
                                Else
                                    Call TextEffects.DrawText(as橋, s2 & s3, ax_font, as_選択色, status_x + lead_size, status_y + width_space * w行数)
                                    Call TextEffects.DrawText(as橋, s2 & s4, ax_font, GameSettings.LightRedColor, status_x + lead_size, status_y + width_space * w行数)
                                End If

                                s3 = ""
                                s4 = ""
                                ct = 0
                                w行数 += 1
                            End If
                        Next
                    End If

                    If _activeUnits2(ar_i選択色).GetAttack() > 0 Then   '次LevelUPまでの経験値
                        Dim lv_posi As Integer = _activeUnits2(ar_i選択色).GetAttack() - _activeUnits2(ar_i選択色).GetStep()
                        ' The LvUP button appears only when the experience still needed is no more
                        ' than _controller.GetHp(). Next 500 with EXP 380 shows "LvUP: 120". A
                        ' next value of 0 or less never shows it.
                        If lv_posi <= _controller.GetHp() Then
                            Call _controller.DrawWidget(as橋, _
                                     22, _
                                        "LvUP:" & lv_posi.ToString.PadLeft(4) & " " & _pathKey & " ")
                        End If
                    End If
                    ' The OrElse order matters: an empty target array already passes the length
                    ' test, so the (0) index is never read on it. Only a one-entry array holding
                    ' -1 hides the CLASS UP button.
                    If _activeUnits2(ar_i選択色).GetTiers().Length <> 1 OrElse _activeUnits2(ar_i選択色).GetTiers()(0) <> -1 Then
                        If _activeUnits2(ar_i選択色).GetState() >= 19 Then
                            Call _controller.DrawWidget(as橋, 23, "CLASS UP")
                        End If
                    End If
                    ' Unit effects are drawn last so they sit above the panel text.
                    Call _controller.DrawUnitEffects(as橋, 3)
                    ax_font.Dispose()
                    ar_textBrash.Dispose()
                    ar_textBackBrash.Dispose()
                Else
                    Dim selectUnitIndexTemp味 As Integer = _controller.GetSelectedIndex()
                    Dim tempflag As Boolean = _controller.IsWaiting2()
                    Dim itemA蝋, itemA理, itemA速 As Integer
                    Dim item蝋() As Integer
                    ' In class-up mode, candidate figures are shown relative to the selected unit.
                    ' HP and ATP are added to its own values, ATI is its base interval minus the
                    ' candidate's, and its skill bonuses go to GetSkillNames.
                    If tempflag Then
                        itemA蝋 = _activeUnits2(selectUnitIndexTemp味).GetMaxHealth()
                        itemA理 = _activeUnits2(selectUnitIndexTemp味).GetAttackPower()
                        itemA速 = _activeUnits2(selectUnitIndexTemp味).GetHitChance()
                        item蝋 = _activeUnits2(selectUnitIndexTemp味).GetTotals()
                    Else
                        itemA蝋 = 0
                        itemA理 = 0
                        itemA速 = 0
                        ' In summon mode the offsets are zero. The bonus array has 20 entries,
                        ' because the ReDim upper bound is 19.
                        ReDim item蝋(19)
                        For i As Integer = 0 To item蝋.Length - 1
                            item蝋(i) = 0
                        Next
                    End If
                    ' A sub index of -1 shows the grid of all candidates. Any other value shows
                    ' that one candidate's details.
                    If _controller.GetSubIndex() = -1 Then
                        Dim setuAX As Integer = 10
                        Dim setuAY As Integer = 6
                        Dim i取消水請求可上限 As Integer = 0
                        Dim height_setu As Integer = Convert.ToInt32(64 / _cursorTile.Width)
                        Dim ax_font As Font = New Drawing.Font("ＭＳ ゴシック", 8, FontStyle.Regular)
                        If _controller.IsWaiting2() = False Then
                            Call TextEffects.DrawText(as橋, "召喚可能ユニット一覧", ax_font, Color.White, 44, 2)
                            Call _controller.DrawWidget(as橋, 21, "取消")

                        Else
                            Call TextEffects.DrawText(as橋, "クラスアップ先一覧", ax_font, Color.White, 44, 2)
                            Call _controller.DrawWidget(as橋, 21, "戻る")
                        End If
                        ax_font = New Font("ＭＳ ゴシック", 4, FontStyle.Regular)
                        Dim rc As Integer = 0
                        Dim wc As Integer = 0
                        Dim i示標Y, i右 As Integer
                        For Each i値Begin As Integer In _controller.GetRowsB()
                            ' Three columns 62 px apart and rows 58 px apart: the fifth candidate
                            ' (rc 4) lands at x 70, y 80. Nothing here limits the number of rows.
                            i右 = 8 + 62 * (rc Mod 3)
                            i示標Y = 22 + 58 * wc
                            TextEffects.DrawTexture(as橋, GlobalData.StageRecords(_unitPool(i値Begin).GetIndex()), New Drawing.Point(i右, i示標Y))
                            Call TextEffects.DrawText(as橋, _unitPool(i値Begin).GetName(), ax_font, Color.White, i右 + 0, i示標Y - 8)
                            Call TextEffects.DrawText(as橋, "HP: " & (_unitPool(i値Begin).GetMaxHealth() + itemA蝋).ToString.PadLeft(4), ax_font, Color.White, i右 + 28, i示標Y + 0)
                            Call TextEffects.DrawText(as橋, "ATP:" & (_unitPool(i値Begin).GetAttackPower() + itemA理).ToString.PadLeft(4), ax_font, Color.White, i右 + 28, i示標Y + 7)
                            If tempflag Then
                                ' Current base interval 60 against a candidate's 45 shows ATI 15.
                                Call TextEffects.DrawText(as橋, "ATI:" & (itemA速 - _unitPool(i値Begin).GetHitChance()).ToString().PadLeft(4), ax_font, Color.White, i右 + 28, i示標Y + 14)
                            Else
                                Call TextEffects.DrawText(as橋, "ATI:" & _unitPool(i値Begin).GetHitChance().ToString().PadLeft(4), ax_font, Color.White, i右 + 28, i示標Y + 14)
                            End If
                            ''skill Begin
                            Dim i行 As Integer = 1
                            ' Same two-string skill layout as the unit panel, with 6 px rows
                            ' starting at i行 1.
                            Dim s1() As String = _unitPool(i値Begin).GetSkillNames(_controller.LabelList, _controller.Base36Digits, item蝋)
                            If s1.Length > 0 Then
                                Dim s2 As String = ""
                                Dim s3 As String = "SKL:   "
                                Dim s4 As String = "       "
                                Dim ct As Integer = 1
                                Dim j As Integer
                                For j = 0 To s1.Length - 1
                                    If s1(j).IndexOf(_controller.LabelList(19)) > -1 Then
                                        s3 = s3 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                        s4 = s4 & s1(j)
                                    Else
                                        s3 = s3 & s1(j)
                                        s4 = s4 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                    End If
                                    ct += 1
                                    If j = s1.Length - 1 OrElse ct = 3 Then
                                        If ct = 3 Then
                                            Call TextEffects.DrawText(as橋, s3, ax_font, Color.White, i右 + setuAX - 2, i示標Y + 15 + setuAY * i行)
                                            Call TextEffects.DrawText(as橋, s4, ax_font, GameSettings.LightRedColor, i右 + setuAX - 2, i示標Y + 15 + setuAY * i行)
                                            If j = 1 Then s2 = "       "
                                        Else
                                            Call TextEffects.DrawText(as橋, s2 & s3, ax_font, Color.White, i右 + setuAX - 2, i示標Y + 15 + setuAY * i行)
                                            Call TextEffects.DrawText(as橋, s2 & s4, ax_font, GameSettings.LightRedColor, i右 + setuAX - 2, i示標Y + 15 + setuAY * i行)
                                        End If

                                        s3 = ""
                                        s4 = ""
                                        ct = 0
                                        i行 += 1
                                    End If
                                Next
                            End If
                            ''skill End
                            If _controller.IsWaiting2() = False Then Call TextEffects.DrawText(as橋, "Cost:" & _unitPool(i値Begin).GetAttack().ToString.PadLeft(4) & " " & _pathKey, ax_font, Color.White, i右 + 0, i示標Y + 40)
                            rc += 1
                            If rc Mod 3 = 0 Then wc += 1
                        Next
                    Else      '召喚予定ニットステータス表示
                        ' GetSubIndex must be a valid index into GetRowsB.
                        Dim uNumTemp As Integer = _controller.GetRowsB()(_controller.GetSubIndex())
                        Dim i右 As Integer = 8
                        Dim i示標Y As Integer = 5
                        Dim i値方部隊 As Integer = 67
                        Dim stes_setu As Integer = 13
                        Dim i不能_標記 As Integer = 0
                        Dim height_setu As Integer = Convert.ToInt32(64 / _cursorTile.Width)
                        ' The previous and next buttons appear only when there is more than one
                        ' candidate.
                        If _controller.GetRowsB().Length > 1 Then
                            Call _controller.DrawWidget(as橋, 18, "前")
                            Call _controller.DrawWidget(as橋, 19, "次")
                        End If
                        If _controller.IsWaiting2() = False Then
                            ' The summon button appears only when the cost is no more than
                            ' _controller.GetHp(). The class-up confirm button is always shown.
                            If _unitPool(uNumTemp).GetAttack() <= _controller.GetHp() Then Call _controller.DrawWidget(as橋, 20, "召喚")
                        Else
                            Call _controller.DrawWidget(as橋, 20, "決定")
                        End If
                        Call _controller.DrawWidget(as橋, 21, "戻る")

                        TextEffects.DrawTexture(as橋, GlobalData.MapLayerRecords(1, _unitPool(uNumTemp).GetTempo(), _unitPool(uNumTemp).GetIndex()), New Drawing.Point(20, 30))

                        Dim ax_font As Drawing.Font = New Drawing.Font("ＭＳ ゴシック", 8.5)
                        Call TextEffects.DrawText(as橋, "クラス: " & _unitPool(uNumTemp).GetName(), ax_font, Color.White, i右 + 10, i示標Y + stes_setu * i不能_標記)
                        ' The counter is 1-based: index 0 of 7 reads " 1/ 7".
                        Call TextEffects.DrawText(as橋, (_controller.GetSubIndex() + 1).ToString.PadLeft(2) & "/" & _controller.GetRowsB().Length.ToString.PadLeft(2), ax_font, Color.White, i右 + 140, i示標Y + stes_setu * i不能_標記) '現在表示中ユニット数Printout
                        i不能_標記 += 1

                        Dim last() As Integer = _unitPool(uNumTemp).GetMedals()
                        Dim i As Integer = 0
                        If last(2) > 0 Then
                            TextEffects.DrawTexture(as橋, _markedTile, New Drawing.Point(i右 + i値方部隊 + 95, i示標Y + stes_setu * i不能_標記 - 1))
                            i += 1
                        End If
                        If last(1) > 0 Then
                            TextEffects.DrawTexture(as橋, _previousTile, New Drawing.Point(i右 + i値方部隊 + 95 - 13 * i, i示標Y + stes_setu * i不能_標記 - 1))
                            i += 1
                        End If
                        If last(0) > 0 Then
                            TextEffects.DrawTexture(as橋, _goalTile, New Drawing.Point(i右 + i値方部隊 + 95 - 13 * i, i示標Y + stes_setu * i不能_標記 - 1))
                            i += 1
                        End If

                        If _unitPool(uNumTemp).GetLevelText().CompareTo("MAX") <> 0 Then
                            Call TextEffects.DrawText(as橋, "Lv:" & _unitPool(uNumTemp).GetLevelText().PadLeft(3) & "  NextEXP:" & _unitPool(uNumTemp).GetAttack().ToString.PadLeft(4), ax_font, Color.White, i右 + 10, i示標Y + stes_setu * i不能_標記)
                        Else
                            Call TextEffects.DrawText(as橋, "Lv: " & _unitPool(uNumTemp).GetLevelText().PadLeft(3) & "  EXP:" & _unitPool(uNumTemp).GetStep().ToString.PadLeft(5), ax_font, Color.White, i右 + 10, i示標Y + stes_setu * i不能_標記)
                        End If
                        i不能_標記 += 1
                        Call TextEffects.DrawText(as橋, "HP: " & (_unitPool(uNumTemp).GetMaxHealth() + itemA蝋).ToString.PadLeft(4), ax_font, Color.White, i右 + i値方部隊, i示標Y + stes_setu * i不能_標記)
                        i不能_標記 += 1

                        ' A dark strip, 100 px wide and two 13 px rows high, sits behind the
                        ' ATP/ATI row.
                        TextEffects.FillRect(as橋, GameSettings.DarkOverlayColor, New Rectangle(i右 + i値方部隊, i示標Y + stes_setu * i不能_標記, 100, stes_setu * 2))
                        If tempflag Then
                            Call TextEffects.DrawText(as橋, "ATP:" & (_unitPool(uNumTemp).GetAttackPower() + itemA理).ToString.PadLeft(4) & " ATI:" & (itemA速 - _unitPool(uNumTemp).GetHitChance()).ToString().PadLeft(4), ax_font, Color.White, i右 + i値方部隊, i示標Y + stes_setu * i不能_標記)
                        Else
                            Call TextEffects.DrawText(as橋, "ATP:" & (_unitPool(uNumTemp).GetAttackPower() + itemA理).ToString.PadLeft(4) & " ATI:" & _unitPool(uNumTemp).GetHitChance().ToString().PadLeft(4), ax_font, Color.White, i右 + i値方部隊, i示標Y + stes_setu * i不能_標記)
                        End If
                        i不能_標記 += 1

                        ' Same skill layout, with the prefix moved to "   SKL:" and the rows drawn
                        ' 18 px left of the value column.
                        Dim s1() As String = _unitPool(uNumTemp).GetSkillNames(_controller.LabelList, _controller.Base36Digits, item蝋)
                        If s1.Length > 0 Then
                            Dim s2 As String = ""
                            Dim s3 As String = "   SKL:"
                            Dim s4 As String = "       "
                            Dim ct As Integer = 1
                            Dim j As Integer
                            For j = 0 To s1.Length - 1
                                If s1(j).IndexOf(_controller.LabelList(19)) > -1 Then
                                    s3 = s3 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                    s4 = s4 & s1(j)
                                Else
                                    s3 = s3 & s1(j)
                                    s4 = s4 & "".PadLeft(ShiftJisText.ByteCountShiftJis(s1(j)), " ")
                                End If
                                ct += 1
                                If j = s1.Length - 1 OrElse ct = 3 Then
                                    If ct = 3 Then
                                        Call TextEffects.DrawText(as橋, s3, ax_font, Color.White, i右 + i値方部隊 - 18, i示標Y + stes_setu * i不能_標記)
                                        Call TextEffects.DrawText(as橋, s4, ax_font, GameSettings.LightRedColor, i右 + i値方部隊 - 18, i示標Y + stes_setu * i不能_標記)
                                        If j = 1 Then s2 = "       "
                                    Else
                                        Call TextEffects.DrawText(as橋, s2 & s3, ax_font, Color.White, i右 + i値方部隊 - 18, i示標Y + stes_setu * i不能_標記)
                                        Call TextEffects.DrawText(as橋, s2 & s4, ax_font, GameSettings.LightRedColor, i右 + i値方部隊 - 18, i示標Y + stes_setu * i不能_標記)
                                    End If

                                    s3 = ""
                                    s4 = ""
                                    ct = 0
                                    i不能_標記 += 1
                                End If
                            Next
                        End If

                        If _controller.IsWaiting2() = False Then
                            ax_font = New Drawing.Font("ＭＳ ゴシック", 10, FontStyle.Bold)
                            ' The cost is placed 15 px above button 20, so it follows that
                            ' button's position.
                            Call TextEffects.DrawText(as橋, "Cost:" & _unitPool(uNumTemp).GetAttack().ToString.PadLeft(4) & " " & _pathKey, ax_font, Color.White, i右 + i値方部隊, _controller.GetWidgetRect(20).Y - 15)
                        End If

                    End If
                End If
            Case 3
                Dim temp_j地点 As Integer = _controller.GetSelectedIndex()
                If _activeUnits(temp_j地点).IsAlive() = True Then
                    Dim hx_width上限 As Integer = 8
                    Dim hx_height上限 As Integer = 5
                    Dim i示標X As Integer = 64
                    Dim w行数 As Integer = 13
                    Dim i不能_標記 As Integer = 0
                    Dim fontNormal As Font = New Drawing.Font("ＭＳ ゴシック", 8.5)
                    Dim fontSmall As Font = New Drawing.Font("ＭＳ ゴシック", 7.5)
                    Dim drive As Double = 64 / _layerTiles(_activeUnits(temp_j地点).GetImageKind(), _activeUnits(temp_j地点).ActionType, _activeUnits(temp_j地点).GetAnimFrame()).Width
                    TextEffects.DrawTexture(as橋, _snapshotTiles(_activeUnits(temp_j地点).GetImageKind(), _activeUnits(temp_j地点).ActionType, _activeUnits(temp_j地点).GetAnimFrame()), _
                                        New Drawing.Point(6, 40))
                    Call TextEffects.DrawText(as橋, "Name: " & _activeUnits(temp_j地点).GetName(), fontNormal, Color.White, hx_width上限, hx_height上限 + w行数 * i不能_標記)
                    i不能_標記 += 1
                    ' The padding before the maximum shrinks by one space for every two digits: 4
                    ' digits give 2 spaces and 9 digits give 0. A ten-digit maximum would give a
                    ' width of -1, which String.PadLeft rejects with an exception.
                    Call TextEffects.DrawText(as橋, "HP:" & _activeUnits(temp_j地点).GetHp().ToString.PadLeft(9) & "/" & "".PadLeft(4 - _activeUnits(temp_j地点).GetMaxHp().ToString.Length \ 2, " ") & _activeUnits(temp_j地点).GetMaxHp().ToString, fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                    i不能_標記 += 1
                    TextEffects.DrawTexture(as橋, _hoverTile, New Drawing.Point(hx_width上限 + i示標X + 28, hx_height上限 + w行数 * i不能_標記 - 1))
                    TextEffects.DrawTexture(as橋, _selectedTile, New Drawing.Point(hx_width上限 + i示標X + 91, hx_height上限 + w行数 * i不能_標記))

                    ' Attack and "(Rn)" are padded to 11 columns before the interval: 350 at range
                    ' 2 gives "   350(R2) " followed by "    40".
                    Call TextEffects.DrawOutlinedText(as橋, "ATP:" & (_activeUnits(temp_j地点).GetBaseAttack().ToString.PadLeft(6) & "(R" & _activeUnits(temp_j地点).GetAttackRange().ToString & ")").PadRight(11) & _activeUnits(temp_j地点).GetAttackInterval().ToString.PadLeft(6), fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                    i不能_標記 += 1

                    Call TextEffects.DrawText(as橋, "DF:", fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                    Dim width_space As Integer = 28
                    TextEffects.DrawTexture(as橋, _startTile, New Drawing.Point(hx_width上限 + i示標X + width_space, hx_height上限 + w行数 * i不能_標記 - 1))
                    ' Defence values use three ranges. 0 and above are shown as is. -1 to -999 are
                    ' shown as their absolute value in green. -1000 and below are shown as -value
                    ' - 1000 in pink, so -25 shows green 25 and -1030 shows pink 30. GetElementRates
                    ' must hold at least three entries.
                    Dim x防御力差引値 As Integer = _activeUnits(temp_j地点).GetElementRates()(0)
                    Dim as_色 As Drawing.SolidBrush
                    If x防御力差引値 >= 0 Then
                        as_色 = New Drawing.SolidBrush(GameSettings.HighlightColor)
                    ElseIf x防御力差引値 >= -999 Then
                        x防御力差引値 = x防御力差引値 * -1
                        as_色 = New Drawing.SolidBrush(GameSettings.GreenColor)
                    Else
                        x防御力差引値 = x防御力差引値 * -1 - 1000
                        as_色 = New Drawing.SolidBrush(GameSettings.PinkColor)
                    End If
                    TextEffects.DrawOutlinedText(as橋, x防御力差引値.ToString.PadLeft(3), fontSmall, as_色.Color, hx_width上限 + i示標X + width_space - 4, hx_height上限 + w行数 * i不能_標記)
                    as_色.Dispose()
                    width_space += 18
                    TextEffects.DrawTexture(as橋, _nextTile, New Drawing.Point(hx_width上限 + i示標X + width_space, hx_height上限 + w行数 * i不能_標記 - 1))
                    x防御力差引値 = _activeUnits(temp_j地点).GetElementRates()(1)
                    If x防御力差引値 >= 0 Then
                        as_色 = New Drawing.SolidBrush(GameSettings.HighlightColor)
                    ElseIf x防御力差引値 >= -999 Then
                        x防御力差引値 = x防御力差引値 * -1
                        as_色 = New Drawing.SolidBrush(GameSettings.GreenColor)
                    Else
                        x防御力差引値 = x防御力差引値 * -1 - 1000
                        as_色 = New Drawing.SolidBrush(GameSettings.PinkColor)
                    End If
                    TextEffects.DrawOutlinedText(as橋, x防御力差引値.ToString.PadLeft(3), fontSmall, as_色.Color, hx_width上限 + i示標X + width_space - 4, hx_height上限 + w行数 * i不能_標記)
                    as_色.Dispose()

                    width_space += 18
                    TextEffects.DrawTexture(as橋, _targetTile, New Drawing.Point(hx_width上限 + i示標X + width_space, hx_height上限 + w行数 * i不能_標記 - 1))
                    x防御力差引値 = _activeUnits(temp_j地点).GetElementRates()(2)
                    If x防御力差引値 >= 0 Then
                        as_色 = New Drawing.SolidBrush(GameSettings.HighlightColor)
                    ElseIf x防御力差引値 >= -999 Then
                        x防御力差引値 = x防御力差引値 * -1
                        as_色 = New Drawing.SolidBrush(GameSettings.GreenColor)
                    Else
                        x防御力差引値 = x防御力差引値 * -1 - 1000
                        as_色 = New Drawing.SolidBrush(GameSettings.PinkColor)
                    End If
                    TextEffects.DrawOutlinedText(as橋, x防御力差引値.ToString.PadLeft(3), fontSmall, as_色.Color, hx_width上限 + i示標X + width_space - 4, hx_height上限 + w行数 * i不能_標記)
                    as_色.Dispose()
                    width_space += 24

                    ' Move speeds of 1000 or more are shown as 999 to keep three columns.
                    If _activeUnits(temp_j地点).GetMaxGaugeRounded() < 1000 Then
                        Call TextEffects.DrawText(as橋, "MI:" & _activeUnits(temp_j地点).GetMaxGaugeRounded().ToString.PadLeft(3), fontNormal, Color.White, hx_width上限 + i示標X + width_space, hx_height上限 + w行数 * i不能_標記)
                    Else
                        Call TextEffects.DrawText(as橋, "MI:999", fontNormal, Color.White, hx_width上限 + i示標X + width_space, hx_height上限 + w行数 * i不能_標記)
                    End If

                    i不能_標記 += 1
                    Call TextEffects.DrawText(as橋, "EXP:" & _activeUnits(temp_j地点).GetShield().ToString.PadLeft(6) & " " & _pathKey & ":" & _activeUnits(temp_j地点).GetBarrier().ToString.PadLeft(5), fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                    i不能_標記 += 1

                    Dim font_list As Font = fontNormal
                    Dim skinum As Integer = _activeUnits(temp_j地点).CountAbilities()
                    If skinum > 0 Then
                        Dim tempS1, s2, tempS3 As String
                        tempS1 = "SKL:"
                        ' With five or more skills the "SKL:" label leaves this row. It is drawn
                        ' instead on the EXP row above, 70 px further left, followed by any
                        ' seventh and later names (s2).
                        If skinum >= 5 Then tempS1 = ""
                        Dim xline, tempi As Integer
                        Dim ct As Integer = 0
                        s2 = ""
                        For Each tempString As String In _activeUnits(temp_j地点).BuildAbilityLabels(_leftovers, _controller.Base36Digits, False)
                            ct += 1
                            If ct >= 7 Then
                                s2 &= tempString
                                Continue For
                            End If
                            ' Up to three names are separated by spaces. With more, they are
                            ' joined with no gap to fit the row.
                            If skinum <= 3 Then
                                tempS1 &= tempString & " "
                                Continue For
                            End If
                            tempS1 &= tempString
                        Next
                        ' More skills push the text further left, and from five skills on the font
                        ' shrinks and the text drops 1 px. Counts of 1, 2 or above 8 match no case
                        ' and keep xline and tempi at 0 with the normal font.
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

                        ' Under status 3, the names are drawn grey and then overlaid in light red
                        ' by a second pass with True.
                        If _activeUnits(temp_j地点).HasStatus(3) = True Then
                            If skinum >= 5 Then TextEffects.DrawOutlinedText(as橋, "SKL:" & s2, font_list, Color.DarkGray, hx_width上限 + i示標X + xline, hx_height上限 + w行数 * (i不能_標記 - 1) + tempi)
                            TextEffects.DrawOutlinedText(as橋, tempS1, font_list, Color.DarkGray, hx_width上限 + i示標X + xline, hx_height上限 + w行数 * i不能_標記 + tempi)
                            ' Four spaces match the width of "SKL:", so the red pass starts in the
                            ' same column as the grey one.
                            tempS3 = "    "
                            If skinum >= 5 Then tempS3 = ""
                            s2 = ""
                            ct = 0

                            For Each tempString As String In _activeUnits(temp_j地点).BuildAbilityLabels( _
                                    _leftovers, _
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
                            If skinum >= 5 Then TextEffects.DrawOutlinedText(as橋, "    " & s2, font_list, GameSettings.LightRedColor, hx_width上限 + i示標X + xline, hx_height上限 + w行数 * (i不能_標記 - 1) + tempi)
                            TextEffects.DrawOutlinedText(as橋, tempS3, font_list, GameSettings.LightRedColor, hx_width上限 + i示標X + xline, hx_height上限 + w行数 * i不能_標記 + tempi)
                        Else
                            If skinum >= 5 Then TextEffects.DrawOutlinedText(as橋, "SKL:" & s2, font_list, Color.White, hx_width上限 + i示標X + xline, hx_height上限 + w行数 * (i不能_標記 - 1) + tempi)
                            TextEffects.DrawOutlinedText(as橋, tempS1, font_list, Color.White, hx_width上限 + i示標X + xline, hx_height上限 + w行数 * i不能_標記 + tempi)
                        End If

                    End If
                    ' The header is skipped when four ailments are listed, keeping the list to
                    ' four rows. Only statuses 1, 2, 0 and 3 are listed here.
                    If _activeUnits(temp_j地点).CountStatuses() > 0 Then
                        If _activeUnits(temp_j地点).CountStatuses() < 4 Then
                            i不能_標記 += 1
                            Call TextEffects.DrawText(as橋, "状態異常一覧 ", fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                        End If
                        If _activeUnits(temp_j地点).HasStatus(1) = True Then
                            i不能_標記 += 1
                            Call TextEffects.DrawText(as橋, _pointText & _activeUnits(temp_j地点).GetStatusLevel(1).ToString.PadLeft(2), fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                        End If
                        If _activeUnits(temp_j地点).HasStatus(2) = True Then
                            i不能_標記 += 1
                            Call TextEffects.DrawText(as橋, _logText & _activeUnits(temp_j地点).GetStatusLevel(2).ToString.PadLeft(2), fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                        End If
                        If _activeUnits(temp_j地点).HasStatus(0) = True Then
                            i不能_標記 += 1
                            Call TextEffects.DrawText(as橋, _rankText & _activeUnits(temp_j地点).GetStatusLevel(0).ToString.PadLeft(2), fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                        End If
                        If _activeUnits(temp_j地点).HasStatus(3) = True Then
                            i不能_標記 += 1
                            Call TextEffects.DrawText(as橋, _coinText & _activeUnits(temp_j地点).GetStatusLevel(3).ToString.PadLeft(2), fontNormal, Color.White, hx_width上限 + i示標X, hx_height上限 + w行数 * i不能_標記)
                        End If
                    End If
                End If
        End Select

    End Sub

End Class
