' Takes at most one due event from _eventScript on each call, keyed by GlobalData.FrameTicks and
' the active session, and dispatches on its _eventType string. The four text kinds (Com, Unit,
' Enemy, Message) build a balloon image into the TextEffects cache only on a miss, then hand that
' cache key and a computed display time to _controller.QueueTextEffect. The other kinds change
' battle state directly: shaking, background level, reviving or killing wave units, or ending the
' wave script. Arrow overlays are drawn once, stored under the bare event type, and queued the
' same way. Every cache build follows the same order: CreateCache returns a Graphics, all drawing
' goes to it, and StoreCachedImage is then called with the key that HasCache and QueueTextEffect
' use.
Imports System.Drawing.Imaging
Partial Public Class BattleForm
    Inherits System.Windows.Forms.Form

#Region "フレームごとの処理"

    ''' <summary>
    ''' Runs at most one scheduled event per call. _eventType is matched exactly with String.CompareTo,
    ''' which compares by the current culture, and an unknown kind does nothing.
    ''' </summary>
    Private Sub ProcessEvent()
        ' All branches below read the due event from _eventScript's fields (_eventType, _unitId,
        ' _text, _delayTime, _amount, _effectQueue) after this call returns True. When it returns
        ' False, the frame does nothing here.
        If Me._eventScript.TryGetNextEvent(GlobalData.FrameTicks, GlobalData.ActiveSession) Then
            If Me._eventScript._eventType.CompareTo("Com") = 0 Then
                ' Stays 0 only if no branch below sets it. Both the cache-miss path and the
                ' cache-hit path assign it before QueueTextEffect reads it.
                Dim msgAlpha As Integer = 0
                ' This key includes _unitId, so the same text at different _unitId values is cached
                ' separately. The same key must be used in StoreCachedImage and QueueTextEffect.
                If Not TextEffects.HasCache(Me._eventScript._unitId & "," & Me._eventScript._text) Then
                    ' The canvas is 140 by 80. The balloon body uses rows 0 to 49, and the tail or
                    ' circle trail hangs below it down to about row 65, which is why the canvas is
                    ' taller than the body.
                    Dim ic As Graphics = TextEffects.CreateCache(New Rectangle(0, 0, 140, 80))
                    Dim isUsingFace As Boolean
                    ' The Length >= 2 guard keeps Substring from throwing on a one-character or
                    ' empty _text. A "心&" prefix picks the pale-grey balloon with a trail of
                    ' circles. Any other text, including one with no prefix, gets the white
                    ' balloon with a curved tail.
                    If (Me._eventScript._text.Length >= 2 AndAlso Me._eventScript._text.Substring(0, 2).CompareTo("心&") = 0) Then
                        isUsingFace = False
                    Else
                        isUsingFace = True
                    End If

                    If isUsingFace Then
                        ' The body is painted twice, with 0 and then 2 as the fourth argument. The
                        ' black 2-pixel pass comes second so it sits on top of the white pass.
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 0, Color.White)
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 2, Color.Black)

                        ' The two tail outlines differ only at their ends: x 20 and 40 for the
                        ' fill, x 19 and 41 for the line. The white fill covers the body's bottom
                        ' border between the tail's roots, and the slightly wider black curve
                        ' joins the tail edges to the border. The tip is at (10, 64).
                        Dim moreBack() As Point = New Point() {New Point(20, 49), New Point(18, 56), New Point(10, 64), New Point(28, 56), New Point(40, 49)}
                        Dim more() As Point = New Point() {New Point(19, 49), New Point(18, 56), New Point(10, 64), New Point(28, 56), New Point(41, 49)}
                        ic.FillClosedCurve(Brushes.White, moreBack)
                        ic.DrawCurve(New Pen(Brushes.Black), more)
                    Else
                        ' The circles are drawn before the body, so the body painted next covers
                        ' their upper parts. Each repeated rectangle is drawn first with 0 and
                        ' pale grey, then with 1 and black, so every circle gets a fill and an
                        ' outline.
                        TextEffects.DrawEllipses(ic, New Rectangle() {New Rectangle(20, 37, 16, 16), New Rectangle(16, 52, 10, 10), New Rectangle(16, 52, 10, 10), New Rectangle(10, 60, 5, 5), New Rectangle(10, 60, 5, 5)}, New Integer() {1, 0, 1, 0, 1}, New Color() {Color.Black, GameSettings.PaleGrayColor, Color.Black, GameSettings.PaleGrayColor, Color.Black})
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 0, GameSettings.PaleGrayColor)
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 2, Color.Black)
                        ' Repaints the first circle's interior in pale grey after the body's black
                        ' border. This removes the border line where that circle overlaps the
                        ' body, so the two shapes read as one.
                        TextEffects.DrawEllipse(ic, New Rectangle(21, 38, 15, 15), 0, GameSettings.PaleGrayColor)
                    End If
                    ' Each "+" starts a new line. Only 1, 2 or 3 segments are drawn, so with four
                    ' or more the balloon stays without text. The display time still counts every
                    ' segment.
                    Dim ss() As String = Split(Me._eventScript._text, "+")
                    If (Not isUsingFace) Then
                        ' Only the first segment carries the two-character prefix. Text that is
                        ' exactly "心&" leaves ss(0) empty, and the empty line is centred with 10
                        ' spaces.
                        ss(0) = ss(0).Substring(2, ss(0).Length - 2)
                    End If
                    If ss.Length = 1 Then
                        ' Centring counts Shift-JIS bytes, so a full-width character takes two of
                        ' the 20 columns. For example, 6 full-width characters are 12 bytes, and
                        ' (20 - 12) \ 2 gives 4 leading spaces. From 22 bytes on, the pad width is
                        ' -1 or less, and PadLeft throws ArgumentOutOfRangeException.
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(0))) \ 2, " "c) & ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 19)
                        ' The same string is drawn twice: light grey at (7,19), then dark grey at
                        ' (6,18). This gives a one-pixel shadow down and to the right of the
                        ' visible text.
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(0))) \ 2, " "c) & ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 18)
                    ElseIf ss.Length = 2 Then
                        ' With two lines, the first is left-aligned at y 10 and the second is
                        ' right-aligned at y 30. For a right-aligned line, 20 minus its byte count
                        ' is used as the pad, so 8 bytes get 12 spaces, and 21 bytes or more make
                        ' PadLeft throw.
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 10)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(1)), " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 30)
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 9)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(1)), " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 29)
                    ElseIf ss.Length = 3 Then
                        ' With three lines, the first is left-aligned, the second is centred and
                        ' the third is right-aligned. Their shadows sit at y 4, 20 and 36, and the
                        ' visible text one pixel up and left of each.
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 4)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(1))) \ 2, " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 20)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(2)), " "c) & ss(2), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 36)
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 3)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(1))) \ 2, " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 19)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(2)), " "c) & ss(2), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 35)
                    End If
                    ' Must use the same key string as the HasCache check above. Otherwise every
                    ' later event with this text would rebuild the image.
                    TextEffects.StoreCachedImage(Me._eventScript._unitId & "," & Me._eventScript._text)
                    ' Display time grows by three quarters of _delayTime for each extra line. With _delayTime =
                    ' 40 and three lines, 40 + 2*40*0.75 = 100. Convert.ToInt32 rounds halves to
                    ' even, so _delayTime = 6 with two lines gives 6 + 4 (from 4.5), not 6 + 5.
                    msgAlpha = Me._eventScript._delayTime + Convert.ToInt32((ss.Length - 1) * Me._eventScript._delayTime * 0.75)
                Else
                    ' On a cache hit the line count is taken again from _text, so the time matches
                    ' the first showing. The stripped prefix never changes the count because it
                    ' sits inside the first segment.
                    msgAlpha = Me._eventScript._delayTime + Convert.ToInt32((Split(Me._eventScript._text, "+").Length - 1) * Me._eventScript._delayTime * 0.75)
                End If
                ' The balloon is cached even when ShowEvents is off. Only the queuing depends on it.
                If GlobalData.ActiveSession.ShowEvents Then
                    ' This is the only branch that takes its queue argument from _effectQueue. The
                    ' other queued branches pass a fixed 2, except the TeamBUnit arrow, which
                    ' passes 6. The key passed here is the cached image's key.
                    Me._controller.QueueTextEffect(990, Me._eventScript._unitId & "," & Me._eventScript._text, msgAlpha, New Point(64, -10), New Point(0, 0), Me._eventScript._effectQueue)
                End If
            ElseIf Me._eventScript._eventType.CompareTo("Unit") = 0 Then
                ' Set by the same formula as msgAlpha in the Com branch, from _delayTime and the
                ' line count.
                Dim unitMsgAlpha As Integer = 0
                ' Same layout as the Com branch, but keyed by _eventType, so one image serves every _unitId.
                If Not TextEffects.HasCache(Me._eventScript._eventType & "," & Me._eventScript._text) Then
                    Dim ic As Graphics = TextEffects.CreateCache(New Rectangle(0, 0, 140, 80))
                    Dim isUsingFace As Boolean
                    ' Same prefix rule as the Com branch. "心&" selects the circle-trail style, and
                    ' the two prefix characters are removed from the first line before drawing.
                    If (Me._eventScript._text.Length >= 2 AndAlso Me._eventScript._text.Substring(0, 2).CompareTo("心&") = 0) Then
                        isUsingFace = False
                    Else
                        isUsingFace = True
                    End If

                    If isUsingFace Then
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 0, Color.White)
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 2, Color.Black)

                        Dim moreBack() As Point = New Point() {New Point(20, 49), New Point(18, 56), New Point(10, 64), New Point(28, 56), New Point(40, 49)}
                        Dim more() As Point = New Point() {New Point(19, 49), New Point(18, 56), New Point(10, 64), New Point(28, 56), New Point(41, 49)}
                        ic.FillClosedCurve(Brushes.White, moreBack)
                        ic.DrawCurve(New Pen(Brushes.Black), more)
                    Else
                        TextEffects.DrawEllipses(ic, New Rectangle() {New Rectangle(20, 37, 16, 16), New Rectangle(16, 52, 10, 10), New Rectangle(16, 52, 10, 10), New Rectangle(10, 60, 5, 5), New Rectangle(10, 60, 5, 5)}, New Integer() {1, 0, 1, 0, 1}, New Color() {Color.Black, GameSettings.PaleGrayColor, Color.Black, GameSettings.PaleGrayColor, Color.Black})
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 0, GameSettings.PaleGrayColor)
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 2, Color.Black)
                        TextEffects.DrawEllipse(ic, New Rectangle(21, 38, 15, 15), 0, GameSettings.PaleGrayColor)
                    End If
                    ' Text layout is the same as the Com branch: at most three "+" segments are
                    ' drawn, with the same 20-column Shift-JIS padding limits.
                    Dim ss() As String = Split(Me._eventScript._text, "+")
                    If (Not isUsingFace) Then
                        ss(0) = ss(0).Substring(2, ss(0).Length - 2)
                    End If
                    If ss.Length = 1 Then
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(0))) \ 2, " "c) & ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 19)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(0))) \ 2, " "c) & ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 18)
                    ElseIf ss.Length = 2 Then
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 10)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(1)), " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 30)
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 9)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(1)), " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 29)
                    ElseIf ss.Length = 3 Then
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 4)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(1))) \ 2, " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 20)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(2)), " "c) & ss(2), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 36)
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 3)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(1))) \ 2, " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 19)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(2)), " "c) & ss(2), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 35)
                    End If
                    ' The key begins with the literal event type "Unit". Because of that, it is
                    ' built and looked up separately from the Com key for identical text.
                    TextEffects.StoreCachedImage(Me._eventScript._eventType & "," & Me._eventScript._text)
                    unitMsgAlpha = Me._eventScript._delayTime + Convert.ToInt32((ss.Length - 1) * Me._eventScript._delayTime * 0.75)
                Else
                    ' On a cache hit, no image is drawn. Only the duration is recomputed, using
                    ' the full "+" count of _text.
                    unitMsgAlpha = Me._eventScript._delayTime + Convert.ToInt32((Split(Me._eventScript._text, "+").Length - 1) * Me._eventScript._delayTime * 0.75)
                End If
                ' Uses effect number 991, unlike the 990 used by Com and Message. The image key is
                ' still the shared "Unit," key.
                If GlobalData.ActiveSession.ShowEvents Then
                    ' _unitId gives the horizontal position of this balloon.
                    Me._controller.QueueTextEffect(991, Me._eventScript._eventType & "," & Me._eventScript._text, unitMsgAlpha, New Point(Me._eventScript._unitId, 0), New Point(0, 0), 2)
                End If
            ElseIf Me._eventScript._eventType.CompareTo("Enemy") = 0 Then
                Dim eneMsgAlpha As Integer = 0
                ' Enemy balloons always get the white tail style. No prefix is checked or
                ' stripped, so a leading "心&" would be drawn as part of the first line.
                If Not TextEffects.HasCache(Me._eventScript._eventType & "," & Me._eventScript._text) Then
                    Dim ic As Graphics = TextEffects.CreateCache(New Rectangle(0, 0, 140, 80))
                    TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 0, Color.White)
                    TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 2, Color.Black)
                    Dim moreBack() As Point = New Point() {New Point(20, 49), New Point(18, 56), New Point(10, 64), New Point(28, 56), New Point(40, 49)}
                    Dim more() As Point = New Point() {New Point(19, 49), New Point(18, 56), New Point(10, 64), New Point(28, 56), New Point(41, 49)}
                    ic.FillClosedCurve(Brushes.White, moreBack)
                    ic.DrawCurve(New Pen(Brushes.Black), more)
                    ' All segments are drawn verbatim, with the same 1-to-3 line limit and padding
                    ' rules as the other balloon kinds.
                    Dim ss() As String = Split(Me._eventScript._text, "+")
                    If ss.Length = 1 Then
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(0))) \ 2, " "c) & ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 19)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(0))) \ 2, " "c) & ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 18)
                    ElseIf ss.Length = 2 Then
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 10)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(1)), " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 30)
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 9)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(1)), " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 29)
                    ElseIf ss.Length = 3 Then
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 4)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(1))) \ 2, " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 20)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(2)), " "c) & ss(2), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 36)
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 3)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(1))) \ 2, " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 19)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(2)), " "c) & ss(2), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 35)
                    End If
                    TextEffects.StoreCachedImage(Me._eventScript._eventType & "," & Me._eventScript._text)
                    eneMsgAlpha = Me._eventScript._delayTime + Convert.ToInt32((ss.Length - 1) * Me._eventScript._delayTime * 0.75)
                Else
                    eneMsgAlpha = Me._eventScript._delayTime + Convert.ToInt32((Split(Me._eventScript._text, "+").Length - 1) * Me._eventScript._delayTime * 0.75)
                End If
                ' The balloon attaches to the first active unit of wave _unitId. If there is none,
                ' nothing is queued, although the image stays cached.
                For i = 0 To Me._enemies.Length - 1
                    ' Skips units that are not alive. It matches on GetWaveNo against _unitId, so
                    ' in this branch _unitId is a wave number, not a unit index.
                    If Me._enemies(i).IsAlive() AndAlso Me._enemies(i).GetWaveNo() = Me._eventScript._unitId Then
                        If GlobalData.ActiveSession.ShowEvents Then
                            ' The position argument carries the enemy array index and its wave
                            ' number, not pixel coordinates. The unit is chosen by array order, so
                            ' the lowest matching index gets the balloon.
                            Me._controller.QueueTextEffect(992, Me._eventScript._eventType & "," & Me._eventScript._text, eneMsgAlpha, New Point(i, Me._enemies(i).GetWaveNo()), New Point(0, 0), 2)
                            Exit For
                        Else
                            ' The loop stops at the first match whether or not ShowEvents is on.
                            ' With it off, the only effect of this branch is the cached image.
                            Exit For
                        End If
                    End If
                Next i
            ElseIf Me._eventScript._eventType.CompareTo("Message") = 0 Then
                Dim msgAlpha As Integer = 0
                ' Message images are keyed by "Message," plus the full text, prefix included. So
                ' the same words with different prefixes are cached as separate images.
                If Not TextEffects.HasCache(Me._eventScript._eventType & "," & Me._eventScript._text) Then
                    Dim ic As Graphics
                    ' The prefix picks the frame: "心&" gives the circle-trail balloon, "言&" the
                    ' white balloon with a tail, and "文&" a plain white box. ic is assigned only
                    ' inside these branches, which is why the fallthrough below leaves the method.
                    If (Me._eventScript._text.Length >= 2 AndAlso Me._eventScript._text.Substring(0, 2).CompareTo("心&") = 0) Then
                        ic = TextEffects.CreateCache(New Rectangle(0, 0, 140, 80))
                        TextEffects.DrawEllipses(ic, New Rectangle() {New Rectangle(20, 37, 16, 16), New Rectangle(16, 52, 10, 10), New Rectangle(16, 52, 10, 10), New Rectangle(10, 60, 5, 5), New Rectangle(10, 60, 5, 5)}, New Integer() {1, 0, 1, 0, 1}, New Color() {Color.Black, GameSettings.PaleGrayColor, Color.Black, GameSettings.PaleGrayColor, Color.Black})

                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 0, GameSettings.PaleGrayColor)
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 2, Color.Black)
                        TextEffects.DrawEllipse(ic, New Rectangle(21, 38, 15, 15), 0, GameSettings.PaleGrayColor)

                    ElseIf (Me._eventScript._text.Length >= 2 AndAlso Me._eventScript._text.Substring(0, 2).CompareTo("言&") = 0) Then
                        ic = TextEffects.CreateCache(New Rectangle(0, 0, 140, 80))
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 0, Color.White)
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 2, Color.Black)

                        Dim moreBack() As Point = New Point() {New Point(20, 49), New Point(18, 56), New Point(10, 64), New Point(28, 56), New Point(40, 49)}
                        Dim more() As Point = New Point() {New Point(19, 49), New Point(18, 56), New Point(10, 64), New Point(28, 56), New Point(41, 49)}
                        ic.FillClosedCurve(Brushes.White, moreBack)
                        ic.DrawCurve(New Pen(Brushes.Black), more)

                    ElseIf (Me._eventScript._text.Length >= 2 AndAlso Me._eventScript._text.Substring(0, 2).CompareTo("文&") = 0) Then
                        ' The "文&" style is just the filled body and its border, with no tail or
                        ' circles, so the area below row 50 stays empty.
                        ic = TextEffects.CreateCache(New Rectangle(0, 0, 140, 80))
                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 0, Color.White)

                        TextEffects.DrawRoundRect(ic, New Rectangle(0, 0, 140, 50), 10, 2, Color.Black)
                    Else
                        ' Text without one of the three prefixes is neither cached nor queued.
                        ' Each later event with that text reaches this point again, because
                        ' HasCache still misses.
                        Exit Sub
                    End If
                    Dim ss() As String = Split(Me._eventScript._text, "+")
                    ' Stripping is unconditional here because every path that reaches this line
                    ' has matched a two-character prefix.
                    ss(0) = ss(0).Substring(2, ss(0).Length - 2)
                    If ss.Length = 1 Then
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(0))) \ 2, " "c) & ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 19)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(0))) \ 2, " "c) & ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 18)
                    ElseIf ss.Length = 2 Then
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 10)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(1)), " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 30)
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 9)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(1)), " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 29)
                    ElseIf ss.Length = 3 Then
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 4)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(1))) \ 2, " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 20)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(2)), " "c) & ss(2), New Font("ＭＳ ゴシック", 9), GameSettings.LightGrayColor, 7, 36)
                        TextEffects.DrawText(ic, ss(0), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 3)
                        TextEffects.DrawText(ic, "".PadLeft((20 - ShiftJisText.ByteCountShiftJis(ss(1))) \ 2, " "c) & ss(1), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 19)
                        TextEffects.DrawText(ic, "".PadLeft(20 - ShiftJisText.ByteCountShiftJis(ss(2)), " "c) & ss(2), New Font("ＭＳ ゴシック", 9), GameSettings.DarkGrayColor, 6, 35)
                    End If
                    TextEffects.StoreCachedImage(Me._eventScript._eventType & "," & Me._eventScript._text)
                    ' Same duration rule as the other balloons: _delayTime plus three quarters of
                    ' _delayTime for each extra line, rounded by Convert.ToInt32.
                    msgAlpha = Me._eventScript._delayTime + Convert.ToInt32((ss.Length - 1) * Me._eventScript._delayTime * 0.75)
                Else
                    msgAlpha = Me._eventScript._delayTime + Convert.ToInt32((Split(Me._eventScript._text, "+").Length - 1) * Me._eventScript._delayTime * 0.75)
                End If
                If GlobalData.ActiveSession.ShowEvents Then
                    ' The position comes straight from the event as (_unitId, _amount). This is
                    ' the only branch that reads _amount.
                    Me._controller.QueueTextEffect(990, Me._eventScript._eventType & "," & Me._eventScript._text, msgAlpha, New Point(Me._eventScript._unitId, Me._eventScript._amount), New Point(0, 0), 2)
                End If
            ElseIf Me._eventScript._eventType.CompareTo("Quake") = 0 Then
                ' _unitId is passed straight through as the argument for the screen shake and sound.
                Me._controller.PlayHitSound(Me._eventScript._unitId)
            ElseIf Me._eventScript._eventType.CompareTo("H") = 0 Then
                ' The event's _unitId is passed unchanged as the level number.
                Me.SetBackgroundLevel(Me._eventScript._unitId)
            ElseIf Me._eventScript._eventType.CompareTo("EnemyReborn") = 0 Then
                ' Only the first active unit of wave _unitId is revived.
                For ipp = 0 To Me._enemies.Length - 1
                    If Me._enemies(ipp).IsAlive() AndAlso Me._enemies(ipp).GetWaveNo() = Me._eventScript._unitId Then
                        ' RebornAsPartner gets the controller, cell grid and enemy templates, so
                        ' it can act on the battlefield itself. The Exit For after it limits the
                        ' revival to one unit.
                        Me._enemies(ipp).RebornAsPartner(Me._controller, Me._cellGrid, Me._enemyTemplates)
                        Exit For
                    End If
                Next ipp
            ElseIf Me._eventScript._eventType.CompareTo("EnemyRebornAll") = 0 Then
                ' Every active unit of wave _unitId is revived.
                For ipp = 0 To Me._enemies.Length - 1
                    If Me._enemies(ipp).IsAlive() AndAlso Me._enemies(ipp).GetWaveNo() = Me._eventScript._unitId Then
                        ' With no Exit For, every live unit of the wave is revived in array order
                        ' during this single call.
                        Me._enemies(ipp).RebornAsPartner(Me._controller, Me._cellGrid, Me._enemyTemplates)
                    End If
                Next ipp
            ElseIf Me._eventScript._eventType.CompareTo("EnemyKillAll") = 0 Then
                ' Dead units are skipped, so repeating the event never damages or removes the same
                ' unit twice.
                For ipp = 0 To Me._enemies.Length - 1
                    If Me._enemies(ipp).IsAlive() Then
                        ' _unitId = -1 targets all active units, and any other value targets one wave
                        ' only.
                        If Me._eventScript._unitId = -1 OrElse Me._eventScript._unitId = Me._enemies(ipp).GetWaveNo() Then
                            ' The effect size is chosen by GetMaxHp: below 100000, below 1000000, or
                            ' above that.
                            If Me._enemies(ipp).GetMaxHp() < 100000 Then
                                ' QueueEffect is called with 103, 104 or 105 and a third argument
                                ' of 12, 9 or 7, each at the unit's aim point. For example, a unit
                                ' with GetMaxHp = 250000 fails the first test, passes the second
                                ' and gets the 104 call.
                                Me._controller.QueueEffect(103, 0, 12, Me._enemies(ipp).GetAimPoint(), New Point(0, 0), 2)
                            ElseIf Me._enemies(ipp).GetMaxHp() < 1000000 Then
                                Me._controller.QueueEffect(104, 0, 9, Me._enemies(ipp).GetAimPoint(), New Point(0, 0), 2)
                            Else
                                Me._controller.QueueEffect(105, 0, 7, Me._enemies(ipp).GetAimPoint(), New Point(0, 0), 2)
                            End If
                            ' Deals exactly the current HP, so the unit drops to zero regardless
                            ' of defence rules inside TakeFlatDamage.
                            Me._enemies(ipp).TakeFlatDamage(Me._enemies(ipp).GetHp())
                            ' The unit is taken off its grid cell right after the damage, using
                            ' its own column and row. This keeps _cellGrid from still holding a
                            ' unit that this event has removed.
                            Me._cellGrid(Me._enemies(ipp).GetColumn(), Me._enemies(ipp).GetRow()).RemoveOccupant(Me._enemies(ipp))
                        End If
                    End If
                Next ipp
                ' Only a kill of every wave also ends the wave script, using the same three
                ' assignments as WaveEnd. A kill limited to one wave leaves the script and spawn
                ' counters untouched.
                If Me._eventScript._unitId = -1 Then
                    ' This jumps the statement index to the last entry of _waveStatements. An
                    ' empty statement array would set it to -1.
                    Me._waveStatementIndex = Me._waveStatements.Length - 1
                    Me._spawnsLeft = -1
                    Me._waveWait = 1
                End If
            ElseIf Me._eventScript._eventType.CompareTo("WaveEnd") = 0 Then
                ' Ends the wave when _unitId matches _waveIndex or is -1. Any other _unitId is ignored.
                If Me._waveIndex = Me._eventScript._unitId OrElse Me._eventScript._unitId = -1 Then
                    ' Same state change as the full EnemyKillAll: the statement index goes to the
                    ' last entry, _spawnsLeft to -1 and _waveWait to 1.
                    Me._waveStatementIndex = Me._waveStatements.Length - 1
                    Me._spawnsLeft = -1
                    Me._waveWait = 1
                End If
            ElseIf Me._eventScript._eventType.CompareTo("↑TeamBUnit") = 0 Then
                ' Cached by _eventType alone, so the width of _panelSlot1 at the first draw is kept.
                If Not TextEffects.HasCache(Me._eventScript._eventType) Then
                    ' The canvas width is read from _panelSlot1 at the moment of the first draw.
                    ' Later panel resizes do not change the stored image, because it is never
                    ' rebuilt.
                    Dim ic As Graphics = TextEffects.CreateCache(New Rectangle(0, 0, Me._panelSlot1.Bounds.Width, 50))
                    For i = 0 To 4
                        ' The five arrows are spaced 37 pixels apart, since 5 * i + 32 * i = 37 *
                        ' i. Their x positions are 27, 64, 101, 138 and 175, all with the top
                        ' reference ct at y 10.
                        Dim cl As Integer = 27 + 5 * i + 32 * i, ct As Integer = 10
                        ' The black pass is shifted 2 pixels down and right as a shadow. The
                        ' matching TranslateTransform(-2, -2) must follow before the coloured
                        ' passes. Without it, the offset would build up over the five iterations.
                        ic.TranslateTransform(2, 2)
                        TextEffects.DrawLines(ic, New Point() {New Point(cl, ct), New Point(cl + 1, ct - 1), New Point(cl - 1, ct - 1)}, New Point() {New Point(cl, ct + 32), New Point(cl - 10, ct + 12), New Point(cl + 10, ct + 12)}, 2, Color.Black)
                        ic.TranslateTransform(-2, -2)
                        ' The 4-pixel blue pass and then the 2-pixel white pass are drawn over the
                        ' shadow. The white core must come last to stay visible inside the blue
                        ' edge.
                        TextEffects.DrawLines(ic, New Point() {New Point(cl, ct), New Point(cl + 2, ct - 2), New Point(cl - 2, ct - 2)}, New Point() {New Point(cl, ct + 32), New Point(cl - 10, ct + 12), New Point(cl + 10, ct + 12)}, 4, Color.FromArgb(240, 0, 0, 255))
                        TextEffects.DrawLines(ic, New Point() {New Point(cl, ct), New Point(cl + 1, ct - 1), New Point(cl - 1, ct - 1)}, New Point() {New Point(cl, ct + 32), New Point(cl - 10, ct + 12), New Point(cl + 10, ct + 12)}, 2, Color.FromArgb(240, 255, 255, 255))
                    Next i
                    TextEffects.StoreCachedImage(Me._eventScript._eventType)
                End If
                If GlobalData.ActiveSession.ShowEvents Then
                    ' No line count is involved here, so the display time is _delayTime unchanged.
                    ' This is the only queue call with queue argument 6.
                    Me._controller.QueueTextEffect(990, Me._eventScript._eventType, Me._eventScript._delayTime, New Point(0, -20), New Point(0, 0), 6)
                End If
            ElseIf Me._eventScript._eventType.CompareTo("↓Guild") = 0 Then
                If Not TextEffects.HasCache(Me._eventScript._eventType) Then
                    Dim ic As Graphics = TextEffects.CreateCache(New Rectangle(0, 0, Me._panelSlot1.Bounds.Width, 50))
                    For i = 0 To 4
                        ' cl and ct are fixed, so every iteration draws at x 16 with the reference
                        ' point at y 37. All passes land on the same spot.
                        Dim cl As Integer = 16, ct As Integer = 37
                        ic.TranslateTransform(2, 2)
                        TextEffects.DrawLines(ic, New Point() {New Point(cl, ct - 32), New Point(cl + 1, ct - 1), New Point(cl - 1, ct - 1)}, New Point() {New Point(cl, ct), New Point(cl - 10, ct - 12), New Point(cl + 10, ct - 12)}, 2, Color.Black)
                        ic.TranslateTransform(-2, -2)
                        TextEffects.DrawLines(ic, New Point() {New Point(cl, ct - 32), New Point(cl + 1, ct - 2), New Point(cl - 1, ct - 2)}, New Point() {New Point(cl, ct), New Point(cl - 10, ct - 12), New Point(cl + 10, ct - 12)}, 4, Color.FromArgb(240, 0, 0, 255))
                        TextEffects.DrawLines(ic, New Point() {New Point(cl, ct - 32), New Point(cl + 1, ct - 1), New Point(cl - 1, ct - 1)}, New Point() {New Point(cl, ct), New Point(cl - 10, ct - 12), New Point(cl + 10, ct - 12)}, 2, Color.FromArgb(240, 255, 255, 255))

                    Next i
                    TextEffects.StoreCachedImage(Me._eventScript._eventType)
                End If
                If GlobalData.ActiveSession.ShowEvents Then
                    ' Anchor is scaled by 32, the cell size also used in the EnemyRoad overlay
                    ' below. The -37 matches ct, which moves the image up by that amount relative
                    ' to the anchor cell.
                    Me._controller.QueueTextEffect(990, Me._eventScript._eventType, Me._eventScript._delayTime, New Point(Me._controller.Anchor.X * 32, -37 + Me._controller.Anchor.Y * 32), New Point(0, 0), 2)
                End If
            ElseIf Me._eventScript._eventType.CompareTo("↓EnemyRoad") = 0 Then
                If Not TextEffects.HasCache(Me._eventScript._eventType) Then
                    ' The canvas covers the whole game window, so the overlay can hold a marker
                    ' for every cell at i * 32, j * 32.
                    Dim ic As Graphics = TextEffects.CreateCache(New Rectangle(0, 0, Me._gameWindow.Bounds.Width, Me._gameWindow.Bounds.Height))
                    ' Cached once by _eventType, so the markers show the road directions at the first
                    ' draw, not any later changes.
                    For j = 0 To Me._cellGrid.GetLength(1) - 1
                        For i = 0 To Me._cellGrid.GetLength(0) - 1
                            ' GetTerrain 1 to 4 map to up, right, down and left arrows, and 5
                            ' to a ring. Other values draw nothing.
                            If Me._cellGrid(i, j).GetTerrain() = 4 Then
                                TextEffects.DrawTwoToneOutlinedText(ic, "←", New Font("ＭＳ ゴシック", 20), Color.White, Color.Red, i * 32, j * 32)
                            ElseIf Me._cellGrid(i, j).GetTerrain() = 1 Then
                                TextEffects.DrawTwoToneOutlinedText(ic, "↑", New Font("ＭＳ ゴシック", 20), Color.White, Color.Red, i * 32, j * 32)
                            ElseIf Me._cellGrid(i, j).GetTerrain() = 2 Then
                                TextEffects.DrawTwoToneOutlinedText(ic, "→", New Font("ＭＳ ゴシック", 20), Color.White, Color.Red, i * 32, j * 32)
                            ElseIf Me._cellGrid(i, j).GetTerrain() = 3 Then
                                TextEffects.DrawTwoToneOutlinedText(ic, "↓", New Font("ＭＳ ゴシック", 20), Color.White, Color.Red, i * 32, j * 32)
                            ElseIf Me._cellGrid(i, j).GetTerrain() = 5 Then
                                ' The ring's 48-pixel square starts 8 pixels up and left of the
                                ' cell, so it extends 8 pixels past each side of the 32-pixel
                                ' cell.
                                Dim r As New Rectangle(i * 32 - 8, j * 32 - 8, 48, 48)
                                ' Three passes on the same rectangle use widths 2, 10 and 1. The
                                ' 10-wide band uses GameSettings.OverlayAlpha, so it is drawn
                                ' between the other two outlines.
                                TextEffects.DrawEllipses(ic, New Rectangle() {r, r, r}, New Integer() {2, 10, 1}, New Color() {GameSettings.LightBlueColor, Color.FromArgb(GameSettings.OverlayAlpha, 0, 0, 255), GameSettings.HighlightColor})
                            End If
                        Next i
                    Next j
                    TextEffects.StoreCachedImage(Me._eventScript._eventType)
                End If
                If GlobalData.ActiveSession.ShowEvents Then
                    ' Uses the fixed position (-1, 1) and the raw _delayTime, with no line-based
                    ' extension.
                    Me._controller.QueueTextEffect(990, Me._eventScript._eventType, Me._eventScript._delayTime, New Point(-1, 1), New Point(0, 0), 2)
                End If
            End If
        End If
    End Sub

#End Region

End Class
