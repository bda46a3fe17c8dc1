''' <summary>
''' Runs the title menu: it loads unit sprite sheets, sound effects and the title music, then drives
''' two timer loops over a one-second grid of slots. SpsTimer advances menu logic in 30 slots per
''' second and makes up to four missed slots per tick, while FpsTimer repaints in FrameRate slots
''' per second. The two loops share SteppedSlots, DrawnSlots and FrameRate in
''' GlobalData.ActiveSession plus the step and redraw stopwatches, and neither does anything until
''' InitFrameTiming has started the step stopwatch. Canvas clicks are hit-tested through obj_Select.
''' Start and end fade to black and, once audio has stopped, open the world map or close the form;
''' config opens a modal dialog, and help shows an embedded browser. Canvas_Paint draws the
''' background, button panel, two bobbing unit sprites with idle gestures, the credits and the fade
''' overlay.
''' </summary>
Public Class MenuForm
    ''' <summary>
    ''' Widget indices passed to obj_Select for hit tests and drawing. SEL_HELP, declared further
    ''' down, is 1, and index 4 (written as SEL_CONFIG + 1 + 1 in the click handler) is the back
    ''' widget shown while help is open.
    ''' </summary>
    Private Const SEL_START As Integer = &H0
    Private Const SEL_CONFIG As Integer = &H2
    Private Const SEL_END As Integer = &H3

    ''' <summary>
    ''' Stage number handed to WorldMapForm. Nothing in this class changes it from 0.
    ''' </summary>
    Private nn_CurStgNo As Integer
    ''' <summary>
    ''' Milliseconds per logic slot. It stays 0 until InitFrameTiming sets it to 1000 / 30.
    ''' </summary>
    Private nn_StepIntervalMS As Double
    Private s_LastCountTicks As Integer
    ''' <summary>
    ''' Milliseconds per drawing slot, 1000 / FrameRate. With FrameRate 20 it is 50.
    ''' </summary>
    Private nn_RedrawIntervalMS As Double
    ''' <summary>
    ''' Steps and redraws counted since the last rate window. SpsCheckTimer_Tick copies them into
    ''' the per-second fields and zeroes them.
    ''' </summary>
    Private nn_StepCount As Integer
    Private nn_StepsPerSecond As Integer
    Private nn_RedrawCount As Integer
    Private nn_RedrawsPerSecond As Integer
    ''' <summary>
    ''' Set by InitFrameTiming from GameSpeeds, or to 0 and 1 when no speed change is asked for.
    ''' </summary>
    Private nn_SpeedIndex As Integer
    Private nn_StepsPerSlot As Integer

    ''' <summary>
    ''' The step stopwatch times the logic second and also gates FpsTimer. The redraw stopwatch
    ''' times the drawing second, and the counter stopwatch times the rate display window.
    ''' </summary>
    Private obj_StepStopwatch As New Stopwatch
    Private obj_CounterStopwatch As New Stopwatch
    Private obj_RedrawStopwatch As New Stopwatch
    ''' <summary>
    ''' True only while FpsTimer_Tick is inside RefreshCanvas, so Canvas_Paint can tell a scheduled
    ''' paint from any other.
    ''' </summary>
    Private b_Drawing As Boolean
    Private b_JustDrawing As Boolean
    Private b_LoadingNextArea As Boolean
    ''' <summary>
    ''' PlayNow and EndNow choose what happens once the fade to black completes. ShowHelp and Config
    ''' hide the buttons and pause idle gestures. InitializeMenu clears all of them.
    ''' </summary>
    Private b_PlayNowClick As Boolean
    Private b_ShowHelpClick As Boolean
    Private b_ConfigClick As Boolean
    Private b_EndNowClick As Boolean
    ''' <summary>
    ''' Set by QuitGame and passed to SaveSettings when the form closes.
    ''' </summary>
    Private b_QuitOnError As Boolean = False

    ''' <summary>
    ''' Background texture. While its Brush is Nothing, InitializeMenu treats the assets as not yet
    ''' loaded.
    ''' </summary>
    Private s_os_MenuBase As TextEffects.CachedTexture

    ''' <summary>
    ''' Indices into the unit texture arrays for the left and right title sprites, picked from
    ''' UsedUnitNumbers in InitializeMenu.
    ''' </summary>
    Private nn_LeftUnitNo As Integer = 0
    Private nn_RightUnitNo As Integer = 0
    ''' <summary>
    ''' Walk-cycle frame (0..2), the step counter that advances it every 8 steps, and the direction
    ''' of the 0,1,2,1 bounce.
    ''' </summary>
    Private nn_AnimFrame As Integer = 0
    Private nn_AnimTicks As Integer = 0
    Private b_AnimForward As Boolean = True
    ''' <summary>
    ''' Sprite heights: entry 0 is the rest spot, and entries 1 to 4 line up with the four buttons.
    ''' </summary>
    Private nn_SpriteYStops() As Integer

    ''' <summary>
    ''' Indexed by frame (0..2), pose (1..4 built) and side (0 left, 1 right).
    ''' </summary>
    Private gs_TitleSprites(,,) As TextEffects.CachedTexture
    ''' <summary>
    ''' 0 means no gesture; 2 is the hop that Canvas_Paint turns into a vertical lift, and 3 is the
    ''' pose cycle.
    ''' </summary>
    Private nn_IdleGesture As Integer = 0

    Private Const SEL_HELP As Integer = &H1

    ''' <summary>
    ''' Steps left in the current gesture. While it is positive, sprite sliding waits.
    ''' InitializeMenu sets it to -1, which every test here reads as no gesture.
    ''' </summary>
    Private nn_GestureCountdown As Integer = 0
    Private nn_IdleStartTicks As Long
    Private nn_SpriteYGoal As Integer
    Private nn_SpriteY As Integer
    ''' <summary>
    ''' Holds the menu widgets, selection state, an animation value and the random source used for
    ''' unit picks. It is used throughout this class.
    ''' </summary>
    Private obj_Select As BattleState2
    ''' <summary>
    ''' At most one of these is True at a time. Either one blocks mouse input, keys and the slot
    ''' bookkeeping in Canvas_Paint.
    ''' </summary>
    Private b_FadingFromBlack As Boolean
    Private b_FadingToBlack As Boolean

    ''' <summary>
    ''' Alpha of the black overlay, from 0 (clear) to 255 (black). nn_BlinkAlpha takes obj_Select's
    ''' animation value on every logic step.
    ''' </summary>
    Private nn_FadeAlpha As Integer = 0
    Private nn_BlinkAlpha As Integer = 0
    ''' <summary>
    ''' Nothing whenever the help page is not shown; ShowBrowser creates it and CloseBrowser
    ''' disposes it.
    ''' </summary>
    Private obj_WebBrowser As WebBrowser
    ''' <summary>
    ''' Sets the form to owner-drawn and double-buffered, loads the saved settings, and fixes the
    ''' redraw interval from FrameRate before any timer runs.
    ''' </summary>
    Sub New()
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.CacheText, True)

        InitializeComponent()
        nn_CurStgNo = 0

        GlobalData.ActiveSession.LoadSettings(Me)

        ' Any FrameRate outside 1..29 becomes 30. For example, 0 or 45 gives 30 and 33.3 ms, while
        ' 20 keeps 20 and gives 50 ms per drawing slot.
        If Not (0 < GlobalData.ActiveSession.FrameRate AndAlso GlobalData.ActiveSession.FrameRate < 30) OrElse GlobalData.ActiveSession.FrameRate.ToString.Length = 0 Then
            GlobalData.ActiveSession.FrameRate = 30
            nn_RedrawIntervalMS = 1000 / 30
        Else
            nn_RedrawIntervalMS = 1000 / GlobalData.ActiveSession.FrameRate
        End If
    End Sub

    ''' <summary>
    ''' The canvas stays hidden until FadeIn shows it, so nothing is seen before the first fade
    ''' starts.
    ''' </summary>
    Private Sub MenuForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Location = GlobalData.ActiveSession.WindowLocation
        Me.Canvas.Visible = False
    End Sub

    Private Sub MenuForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        ' Layout is captured and applied before any paint or mouse handler is attached.
        GlobalData.WindowedLayout.CaptureLayout(Me)
        GlobalData.WindowedLayout.ApplyLayout(Me, Me.BasePanel)

        ' Handlers are attached here, so canvas paint and mouse events only reach this code once
        ' the form has been shown.
        AddHandler Me.Canvas.Paint, AddressOf Canvas_Paint
        AddHandler Me.Canvas.MouseUp, AddressOf Canvas_MouseUp
        AddHandler Me.Canvas.MouseMove, AddressOf Canvas_MouseMove
        AddHandler Me.KeyUp, AddressOf MenuForm_KeyUp

        ' Tag 1 selects the only branch in Canvas_Paint and Canvas_MouseUp. Canvas_MouseMove uses
        ' DirectCast to Integer, so the Tag must stay a boxed Integer.
        Canvas.Tag = 1

        ' Blocks the UI thread for 600 ms before the timers are switched on.
        System.Threading.Thread.Sleep(600)

        ' Both loop timers are enabled before InitializeMenu, but their ticks exit until
        ' InitFrameTiming, at the end of InitializeMenu, starts the step stopwatch.
        SpsTimer.Enabled = True

        FpsTimer.Enabled = True

        ' The rate counter only runs when the session asks for the rate display; Canvas_Paint
        ' draws it only while this timer is on.
        If GlobalData.ActiveSession.ShowFps Then
            SpsCheckTimer.Enabled = True
        Else
            SpsCheckTimer.Enabled = False
        End If

        b_JustDrawing = True

        b_Drawing = False

        ' The first call loads all assets; it also starts music, frame timing and the fade in.
        InitializeMenu()
    End Sub

    ''' <summary>
    ''' Releases the browser and audio and then saves settings with the error flag and window
    ''' position. The Sleep blocks for a second after that.
    ''' </summary>
    Private Sub MenuForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        CloseBrowser()

        AudioPlayer.CloseAllEffects()
        AudioPlayer.CloseAllMusic()

        GlobalData.ActiveSession.SaveSettings(b_QuitOnError, Me.Location)

        System.Threading.Thread.Sleep(1000)
    End Sub

    Private Sub MenuForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing

    End Sub

    Private Sub MenuForm_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Key presses are considered only when no fade is running.
    ''' </summary>
    Private Sub MenuForm_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If Not Me.b_FadingFromBlack Then
            If Not Me.b_FadingToBlack Then
                Select Case e.KeyCode
                    Case Keys.Escape, Keys.Space

                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Brings the menu back after the map screen. The assets are already loaded, so InitializeMenu
    ''' only repicks sprites, rebuilds layout and music, restarts timing and fades in. This method
    ''' then turns back on the form, timers and stopwatches that the map path switched off.
    ''' </summary>
    Public Sub RestartTitle()
        InitializeMenu()

        ' Moves the selection target to the canvas origin on tag 1, away from any button.
        Me.obj_Select.SetTarget(New Point(0, 0), 1)

        If Not GlobalData.ActiveSession.UseFullScreen Then
            Me.Location = GlobalData.ActiveSession.WindowLocation
        End If

        Me.Enabled = True

        Me.SpsTimer.Enabled = True
        Me.FpsTimer.Enabled = True

        ' Restarts both stopwatches together, because FpsTimer_Tick checks the step stopwatch and
        ' both second grids must start from zero.
        Me.obj_StepStopwatch.Reset()
        Me.obj_StepStopwatch.Start()
        Me.obj_RedrawStopwatch.Reset()
        Me.obj_RedrawStopwatch.Start()

        ' Restarts idle timing, so gestures begin counting afresh.
        Me.nn_IdleStartTicks = 0
    End Sub

    ''' <summary>
    ''' Starts the fade from fully black. SpsTimer_Tick lowers nn_FadeAlpha by 8 each step, and the
    ''' Refresh paints at once because Canvas_Paint skips the slot check during a fade.
    ''' </summary>
    Public Sub FadeIn()
        If Not Me.Canvas.Visible Then
            Me.Canvas.Visible = True
        End If
        Me.nn_FadeAlpha = 255
        Me.b_FadingFromBlack = True
        Me.b_FadingToBlack = False
        RefreshCanvas()
    End Sub

    ''' <summary>
    ''' Starts the fade to black from a clear overlay. SpsTimer_Tick raises the alpha and, at 255,
    ''' acts on b_PlayNowClick or b_EndNowClick.
    ''' </summary>
    Public Sub FadeOut()
        If Not Me.Canvas.Visible Then
            Me.Canvas.Visible = True
        End If
        Me.nn_FadeAlpha = 0
        Me.b_FadingFromBlack = False
        Me.b_FadingToBlack = True
        RefreshCanvas()

        If Me.b_EndNowClick OrElse Me.b_PlayNowClick Then
            AudioPlayer.PlayBgm(-3)
        End If
    End Sub

    ''' <summary>
    ''' Control.Refresh paints synchronously, so the b_Drawing flag set around this call in
    ''' FpsTimer_Tick is still True inside Canvas_Paint.
    ''' </summary>
    Private Sub RefreshCanvas()
        Me.Canvas.Refresh()
    End Sub

    Private Sub SpsTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles SpsTimer.Tick
        ' Ticks do nothing until the frame stopwatch runs. InitFrameTiming sets nn_StepIntervalMS
        ' before starting it, so the division below never sees the initial zero.
        If Not Me.obj_StepStopwatch.IsRunning Then Exit Sub
        ' Once a full second has passed, all 30 slots are freed and the second restarts; that tick
        ' runs no step.
        If Me.obj_StepStopwatch.ElapsedMilliseconds >= 1000 Then
            For ii As Integer = 0 To GlobalData.ActiveSession.SteppedSlots.Length - 1
                GlobalData.ActiveSession.SteppedSlots(ii) = False
            Next
            Me.obj_StepStopwatch.Reset()
            Me.obj_StepStopwatch.Start()
        Else

            ' Slot index on the 30-per-second grid. For example, 100 ms gives 3, and 990 ms gives
            ' CInt(29.7) = 30, which the bound check below rejects.
            Dim wnn_CurFrame As Integer = CInt(Me.obj_StepStopwatch.ElapsedMilliseconds / Me.nn_StepIntervalMS)

            If wnn_CurFrame < 30 AndAlso Not GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame) Then
                Me.b_JustDrawing = True
                If Not Me.BasePanel.Visible Then
                    Me.BasePanel.Visible = True
                End If

                ' Counts free slots just before the current one, up to four, stopping at the first
                ' slot already taken. For example, at slot 5 with slots 4 and 3 free and 2 taken,
                ' it marks 4 and 3, gets 2, and the loop below runs three steps.
                Dim wnn_AddFrame As Integer = 0

                If 0 < wnn_CurFrame AndAlso GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame - 1) = False Then
                    wnn_AddFrame += 1
                    GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame - 1) = True
                    If 1 < wnn_CurFrame AndAlso GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame - 2) = False Then
                        wnn_AddFrame += 1
                        GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame - 2) = True
                        If 2 < wnn_CurFrame AndAlso GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame - 3) = False Then
                            wnn_AddFrame += 1
                            GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame - 3) = True
                            If 3 < wnn_CurFrame AndAlso GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame - 4) = False Then
                                wnn_AddFrame += 1
                                GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame - 4) = True
                            End If
                        End If
                    End If
                End If

                ' Runs wnn_AddFrame + 1 logic steps: one for the current slot plus one for each
                ' slot made up.
                For ii As Integer = 0 To wnn_AddFrame

                    Me.nn_BlinkAlpha = Me.obj_Select.GetAnimationValue()

                    ' obj_Select's queues are compacted and its frame advanced once per logic
                    ' step, so catch-up steps move its animation too.
                    Me.obj_Select.CompactQueues()
                    Me.obj_Select.AdvanceFrame()


                    ' Sprite bob: every 8 steps nn_AnimFrame walks 0,1,2,1,0,1,2 and so on.
                    ' It must stay in 0..2, the first bound of gs_TitleSprites.
                    Me.nn_AnimTicks += 1
                    If Me.nn_AnimTicks >= 8 Then
                        Me.nn_AnimTicks = 0

                        If Me.b_AnimForward Then
                            Me.nn_AnimFrame += 1
                            If Me.nn_AnimFrame > 2 Then
                                Me.b_AnimForward = False
                                Me.nn_AnimFrame = 1
                            End If
                        Else
                            Me.nn_AnimFrame -= 1
                            If Me.nn_AnimFrame < 0 Then
                                Me.b_AnimForward = True
                                Me.nn_AnimFrame = 1
                            End If
                        End If
                    End If

                    ' Sprites slide 4 px per step toward nn_SpriteYGoal and snap onto it. While a
                    ' gesture is still counting down, the counter drains first and the slide
                    ' waits.
                    If Me.nn_SpriteY < Me.nn_SpriteYGoal Then
                        If Me.nn_GestureCountdown <= 0 Then
                            Me.nn_SpriteY += 4
                            If Me.nn_SpriteY >= Me.nn_SpriteYGoal Then
                                Me.nn_SpriteY = Me.nn_SpriteYGoal
                            End If
                            ' Any movement restarts idle timing, so gestures wait until the
                            ' sprites have rested.
                            Me.nn_IdleStartTicks = 0
                        Else

                            Me.nn_GestureCountdown -= 1

                            If Me.nn_GestureCountdown <= 0 Then
                                Me.nn_GestureCountdown = 0
                                ' When the countdown runs out, the gesture ends, and the slide
                                ' resumes on the next step.
                                Me.nn_IdleGesture = 0
                            End If
                        End If
                    ElseIf Me.nn_SpriteY > Me.nn_SpriteYGoal Then
                        If Me.nn_GestureCountdown <= 0 Then
                            Me.nn_SpriteY -= 4
                            If Me.nn_SpriteY <= Me.nn_SpriteYGoal Then
                                Me.nn_SpriteY = Me.nn_SpriteYGoal
                            End If
                            Me.nn_IdleStartTicks = 0
                        Else

                            Me.nn_GestureCountdown -= 1

                            If Me.nn_GestureCountdown <= 0 Then
                                Me.nn_GestureCountdown = 0
                                Me.nn_IdleGesture = 0
                            End If
                        End If
                    Else
                        ' Idle gestures play only with the sprites at rest, no dialog or help
                        ' open, and the logic timer enabled. Times are in GlobalData.FrameTicks
                        ' units, and 0 in nn_IdleStartTicks means not yet started.
                        If Not Me.b_ConfigClick AndAlso Not Me.b_ShowHelpClick AndAlso Me.SpsTimer.Enabled Then
                            If Me.nn_IdleStartTicks = 0 Then
                                ' Starts the idle clock the first step the sprites are at rest.
                                Me.nn_IdleStartTicks = GlobalData.FrameTicks
                            ElseIf Me.nn_IdleStartTicks > 0 Then
                                If Me.nn_GestureCountdown > 0 Then
                                    Me.nn_GestureCountdown -= 1

                                    If Me.nn_GestureCountdown <= 0 Then
                                        Me.nn_GestureCountdown = 0
                                        Me.nn_IdleGesture = 0
                                    End If
                                Else
                                    ' With no gesture running, the elapsed idle time picks the
                                    ' next one. From 300 ticks, gesture 2 plays for 32 steps and
                                    ' repeats; from 600, gesture 3 repeats; at 900, everything
                                    ' resets and idle timing starts over.
                                    If Me.nn_IdleStartTicks + 900 <= GlobalData.FrameTicks Then
                                        Me.nn_IdleStartTicks = 0
                                        Me.nn_GestureCountdown = 0
                                        Me.nn_IdleGesture = 0
                                    ElseIf Me.nn_IdleStartTicks + 600 <= GlobalData.FrameTicks Then
                                        Me.nn_IdleGesture = 3
                                        Me.nn_GestureCountdown = 32
                                    ElseIf Me.nn_IdleStartTicks + 300 <= GlobalData.FrameTicks Then
                                        Me.nn_IdleGesture = 2
                                        Me.nn_GestureCountdown = 32
                                    End If
                                End If
                            End If
                        Else
                            ' Opening help or the dialog, or stopping the timer, restarts idle
                            ' timing.
                            Me.nn_IdleStartTicks = 0
                        End If
                    End If

                    ' b_FadingFromBlack lowers the black overlay's alpha by 8 per step: 255 reaches -1
                    ' after 32 steps and is clamped to 0, about a second at 30 steps. b_FadingToBlack
                    ' raises it the same way to 255. FadeIn sets b_FadingFromBlack, and FadeOut sets
                    ' b_FadingToBlack.
                    If Me.b_FadingFromBlack Then
                        Me.nn_FadeAlpha -= 8
                        If Me.nn_FadeAlpha < 0 Then
                            Me.b_FadingFromBlack = False
                            Me.nn_FadeAlpha = 0
                        End If
                    ElseIf Me.b_FadingToBlack Then
                        Me.nn_FadeAlpha += 8
                        If Me.nn_FadeAlpha > 255 Then
                            Me.nn_FadeAlpha = 255
                            ' The screen stays black, and this is checked again each step until
                            ' AudioPlayer.GetPlayingCount() returns 0. Only then does the map screen open or
                            ' the form close.
                            If Me.b_PlayNowClick AndAlso AudioPlayer.GetPlayingCount() = 0 Then
                                ' Hiding the canvas and clearing b_PlayNowClick makes this branch
                                ' run once.
                                Me.Canvas.Visible = False
                                Me.b_PlayNowClick = False


                                Dim wobj_FormMap As WorldMapForm = Nothing
                                Try
                                    CloseBrowser()

                                    ' Kept so RestartTitle can restore the window position.
                                    If Not GlobalData.ActiveSession.UseFullScreen Then
                                        GlobalData.ActiveSession.WindowLocation = Me.Location
                                    End If

                                    ' The menu loops halt while the map is shown; RestartTitle
                                    ' turns them back on.
                                    Me.SpsTimer.Enabled = False
                                    Me.FpsTimer.Enabled = False
                                    Me.obj_StepStopwatch.Stop()
                                    Me.obj_RedrawStopwatch.Stop()

                                    ' The map form gets this form and the stage number.
                                    wobj_FormMap = New WorldMapForm(Me, Me.nn_CurStgNo)
                                    wobj_FormMap.Show()
                                    ' Ends the fade loop; the overlay stays at 255 until the next
                                    ' FadeIn.
                                    Me.b_FadingToBlack = False
                                Catch ex As Exception
                                    ' A failure while opening the map closes what was built of it
                                    ' and brings the menu back from black with a message.
                                    If wobj_FormMap IsNot Nothing Then wobj_FormMap.Dispose()
                                    ' Re-enables the form that the start click disabled, then
                                    ' fades in and restarts the loops that were stopped above.
                                    Me.Visible = True
                                    Me.Enabled = True
                                    MessageBox.Show("ファイルが破損しています", "エラー：ステージファイル取得失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Me.FadeIn()
                                    Me.obj_StepStopwatch.Reset()
                                    Me.obj_StepStopwatch.Start()
                                    Me.obj_RedrawStopwatch.Reset()
                                    Me.obj_RedrawStopwatch.Start()
                                    Me.SpsTimer.Enabled = True
                                    Me.FpsTimer.Enabled = True
                                End Try

                            ElseIf Me.b_EndNowClick AndAlso AudioPlayer.GetPlayingCount() = 0 Then
                                ' Clearing the flag before Close keeps later steps from acting on
                                ' the finished fade again.
                                Me.b_FadingToBlack = False

                                Threading.Thread.Sleep(300)

                                ' Input went off when the fade began; Mono ignores Close on a disabled form.
                                Me.Enabled = True
                                Me.Close()
                            End If
                        End If
                    End If

                    ' Each step is counted for the rate display, and the current slot is marked
                    ' taken so later ticks in this slot do nothing.
                    Me.nn_StepCount += 1
                    GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame) = True
                Next
            End If

            ' Cleared after every tick within the second, whether or not a step ran.
            b_JustDrawing = False
        End If
    End Sub

    ''' <summary>
    ''' Repaints once per drawing slot on a grid of FrameRate slots per second, using the same
    ''' free-slot idea as SpsTimer_Tick but without catch-up.
    ''' </summary>
    Private Sub FpsTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles FpsTimer.Tick
        ' Gated on the step stopwatch, not the redraw one; the two are always restarted together
        ' in this class.
        If Not Me.obj_StepStopwatch.IsRunning Then Exit Sub

        ' After a full second, all drawing slots are freed and the redraw second restarts.
        If Me.obj_RedrawStopwatch.ElapsedMilliseconds >= 1000 Then
            For ii As Integer = 0 To GlobalData.ActiveSession.DrawnSlots.Length - 1
                GlobalData.ActiveSession.DrawnSlots(ii) = False
            Next
            Me.obj_RedrawStopwatch.Reset()
            Me.obj_RedrawStopwatch.Start()
        End If

        ' Drawing slot on a grid of FrameRate slots per second. With FrameRate 20 each slot is 50
        ' ms, and 525 ms gives 10 (CInt rounds 10.5 to even). Missed drawing slots are not made
        ' up.
        Dim wnn_CurFrame As Integer = CInt(Me.obj_RedrawStopwatch.ElapsedMilliseconds / Me.nn_RedrawIntervalMS)

        ' DrawnSlots must hold FrameRate entries. InitFrameTiming sizes it, so any change to FrameRate
        ' needs InitFrameTiming after it.
        If wnn_CurFrame < GlobalData.ActiveSession.FrameRate AndAlso Not GlobalData.ActiveSession.DrawnSlots(wnn_CurFrame) Then
            ' Marks this paint as scheduled, so Canvas_Paint neither takes a logic slot nor counts
            ' it a second time.
            b_Drawing = True

            RefreshCanvas()

            b_Drawing = False

            ' Music is updated once per drawn frame.
            AudioPlayer.UpdateBgm()

            ' Drawn frames feed the "フレームレート" figure; logic steps (nn_StepCount) feed "システムレート".
            Me.nn_RedrawCount += 1
            GlobalData.ActiveSession.DrawnSlots(wnn_CurFrame) = True
        End If
    End Sub

    ''' <summary>
    ''' Publishes steps and redraws per second for the rate display.
    ''' </summary>
    Private Sub SpsCheckTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles SpsCheckTimer.Tick
        ' Start resumes a stopped Stopwatch without clearing it. After InitFrameTiming stops it,
        ' the window goes on from its old elapsed time, while the counts begin again from zero.
        If Not Me.obj_CounterStopwatch.IsRunning Then
            Me.obj_CounterStopwatch.Start()
            Me.nn_StepCount = 0
            Me.nn_RedrawCount = 0
        End If

        ' Every second the counts are published to nn_StepsPerSecond and nn_RedrawsPerSecond and the window
        ' restarts.
        If Me.obj_CounterStopwatch.ElapsedMilliseconds >= 1000 Then
            Me.nn_StepsPerSecond = Me.nn_StepCount
            Me.nn_StepCount = 0
            Me.nn_RedrawsPerSecond = Me.nn_RedrawCount
            Me.nn_RedrawCount = 0
            Me.obj_CounterStopwatch.Reset()
            Me.obj_CounterStopwatch.Start()
        End If
    End Sub

    ''' <summary>
    ''' Right click clears the selection and closes help. Left click tests the buttons in order
    ''' start, help, config, end, back, and the first hit wins.
    ''' </summary>
    Private Sub Canvas_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Clicks are ignored during any fade.
        If Me.b_FadingFromBlack OrElse Me.b_FadingToBlack Then Exit Sub

        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.obj_Select.SetPhase(0)
            Me.obj_Select.SetSelectedIndex(-1)
            CloseBrowser()
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            ' Tag is parsed from text here, so any Tag whose text is an integer works in this
            ' handler.
            Dim wnn_Tag As Integer = Integer.Parse(CType(sender, PictureBox).Tag.ToString)

            Select Case wnn_Tag
                Case 1
                    If Me.obj_Select.TestWidgetHit(SEL_START, e.Location) Then
                        Me.b_PlayNowClick = True
                        ' FadeOut runs before the form is disabled. From then on, SpsTimer_Tick
                        ' finishes the transition once the overlay is black and audio is silent.
                        FadeOut()
                        ' The form stays disabled through the fade until RestartTitle or the map
                        ' error path enables it again.
                        Me.Enabled = False
                        Exit Sub
                    ElseIf GlobalData.ActiveSession.EnableNetConnect AndAlso Me.obj_Select.TestWidgetHit(SEL_HELP, e.Location) Then
                        ' The flag hides the buttons and pauses idle gestures while the page is
                        ' up, and CloseBrowser clears it.
                        Me.b_ShowHelpClick = True
                        ShowBrowser()
                        Exit Sub
                    ElseIf Me.obj_Select.TestWidgetHit(SEL_CONFIG, e.Location) Then
                        ' Set for the whole time the modal dialog is open. Timer ticks still paint
                        ' during it, and the flag keeps the buttons hidden and idle gestures
                        ' paused.
                        Me.b_ConfigClick = True
                        Dim formConfig As New ConfigDialog()
                        Dim formConfigResult As DialogResult = formConfig.ShowDialog()

                        If formConfigResult = Windows.Forms.DialogResult.OK Then
                            ' Layout is applied again, because the dialog may have changed window
                            ' settings.
                            GlobalData.WindowedLayout.ApplyLayout(Me, Me.BasePanel)

                            ' Rebuilds the slot tables so DrawnSlots matches a FrameRate changed in the
                            ' dialog, and restarts all timing.
                            InitFrameTiming(False)

                            If GlobalData.ActiveSession.ShowFps Then
                                Me.SpsCheckTimer.Enabled = True
                            Else
                                Me.SpsCheckTimer.Enabled = False
                            End If

                            If GlobalData.ActiveSession.EnableNetConnect Then
                                GlobalData.CheckSiteReachable()
                            End If
                        End If
                        ' Volumes are applied after the dialog whether it was accepted or
                        ' cancelled.
                        AudioPlayer.ApplyVolumes()
                        formConfig.Dispose()
                        Me.b_ConfigClick = False
                        Exit Sub
                    ElseIf Me.obj_Select.TestWidgetHit(SEL_END, e.Location) Then
                        Me.b_EndNowClick = True
                        FadeOut()
                        Me.Enabled = False
                        Exit Sub
                    ElseIf Me.obj_Select.TestWidgetHit(SEL_CONFIG + 1 + 1, e.Location) Then
                        CloseBrowser()
                        Exit Sub
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Passes the pointer position and canvas tag to obj_Select as the selection target, except
    ''' during a fade.
    ''' </summary>
    Private Sub Canvas_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The Tag is read before the fade check, so a Tag that is not a boxed Integer fails here
        ' even during a fade.
        Dim wnn_Tag As Integer = DirectCast(CType(sender, PictureBox).Tag, Integer)

        If Me.b_FadingFromBlack OrElse Me.b_FadingToBlack Then Exit Sub

        Me.obj_Select.SetTarget(New Point(e.X, e.Y), wnn_Tag)

    End Sub

    Private Sub Canvas_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Paints not started by FpsTimer and outside a fade use up the current logic slot in
        ' SteppedSlots, so SpsTimer_Tick skips that slot's step. When the slot is already taken,
        ' nothing is painted.
        If Not Me.b_Drawing AndAlso Not Me.b_FadingFromBlack AndAlso Not Me.b_FadingToBlack Then
            ' Same slot arithmetic as SpsTimer_Tick. For example, 200 ms gives slot 6, which the
            ' paint takes and counts as a redraw.
            Dim wnn_CurFrame As Integer = CInt(Me.obj_StepStopwatch.ElapsedMilliseconds / Me.nn_StepIntervalMS)

            If wnn_CurFrame < 30 AndAlso Not GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame) Then
                GlobalData.ActiveSession.SteppedSlots(wnn_CurFrame) = True
                Me.nn_RedrawCount += 1
            Else
                Exit Sub
            End If
        End If

        ' The layers go in this order: background, rate text, button panel, buttons, sprites,
        ' version and credits, unit effects, and the fade overlay last, so it covers everything.
        Dim wgr_Canvas As Graphics = e.Graphics
        TextEffects.SetQualityHints(wgr_Canvas)

        Dim wpnl_Canvas As PictureBox = CType(sender, PictureBox)
        Dim wnn_Tag As Integer = Integer.Parse(wpnl_Canvas.Tag.ToString)

        Select Case wnn_Tag
            Case 1
                TextEffects.DrawTexture(wgr_Canvas, Me.s_os_MenuBase, New Point(0, 0))

                ' Drawn only when ShowFps turned the rate timer on and its window has started.
                ' Counts are padded to three places and made full-width, so the text keeps its
                ' width.
                If Me.SpsCheckTimer.Enabled AndAlso Me.obj_CounterStopwatch.IsRunning Then
                    Dim wobj_Font As New Font("ＭＳ ゴシック", 8.5, FontStyle.Bold)
                    TextEffects.DrawOutlinedText(wgr_Canvas, "フレームレート：" & StrConv(Me.nn_RedrawsPerSecond.ToString.PadLeft(3, " "c), VbStrConv.Wide, 0) & "　システムレート：" & StrConv(Me.nn_StepsPerSecond.ToString.PadLeft(3, " "c), VbStrConv.Wide, 0), wobj_Font, Color.White, 0, 0)
                    wobj_Font.Dispose()
                End If

                ' The panel hangs off widget 0: 20 px margin on each side and a fixed height of
                ' 242. For example, widget 0 at (300, 300) with width 200 gives the rectangle
                ' (280, 280, 240, 242).
                Dim wnn_Radius As Integer = 20
                Dim wrct_Filter As New Rectangle(Me.obj_Select.GetWidgetRect(0).X - 20, Me.obj_Select.GetWidgetRect(0).Y - 20, Me.obj_Select.GetWidgetRect(0).Width + 20 * 2, 121 * 2)
                ' Three rounded layers with radius 20: translucent black at pen width 0, a white 5
                ' px border, and a white 1 px line inset 5 px on each side.
                Dim wrct_a() As Rectangle = {wrct_Filter, wrct_Filter, New Rectangle(wrct_Filter.X + 5, wrct_Filter.Y + 5, wrct_Filter.Width - 5 * 2, wrct_Filter.Height - 5 * 2)}
                Dim wnn_RadiusArray() As Integer = {wnn_Radius, wnn_Radius, wnn_Radius}
                Dim wnn_PenWidthArray() As Integer = {0, 5, 1}
                Dim wclr_Array() As Color = {Color.FromArgb(150, 0, 0, 0), Color.White, Color.White}
                TextEffects.DrawRoundRects(wgr_Canvas, wrct_a, wnn_RadiusArray, wnn_PenWidthArray, wclr_Array)


                ' A True from DrawWidget moves the sprites' goal to that button's row, nn_SpriteYStops(index
                ' + 1). All four buttons are hidden while help or the dialog is open.
                If Not Me.b_ShowHelpClick AndAlso Not Me.b_ConfigClick AndAlso Me.obj_Select.DrawWidget(wgr_Canvas, SEL_START, "開　始") Then
                    If Not Me.b_ShowHelpClick AndAlso Not Me.b_ConfigClick Then
                        If Me.nn_SpriteYGoal <> Me.nn_SpriteYStops(1) Then
                            Me.nn_SpriteYGoal = Me.nn_SpriteYStops(1)
                        End If
                    End If
                End If

                ' The help button is drawn only when net connection is enabled, matching the hit
                ' test in Canvas_MouseUp.
                If Not Me.b_ShowHelpClick AndAlso Not Me.b_ConfigClick AndAlso GlobalData.ActiveSession.EnableNetConnect Then
                    If Me.obj_Select.DrawWidget(wgr_Canvas, SEL_HELP, "説　明") Then
                        If Me.nn_SpriteYGoal <> Me.nn_SpriteYStops(2) Then
                            Me.nn_SpriteYGoal = Me.nn_SpriteYStops(2)
                        End If
                    End If
                End If

                If Not Me.b_ShowHelpClick AndAlso Not Me.b_ConfigClick AndAlso Me.obj_Select.DrawWidget(wgr_Canvas, SEL_CONFIG, "設　定") Then
                    If Me.nn_SpriteYGoal <> Me.nn_SpriteYStops(3) Then
                        Me.nn_SpriteYGoal = Me.nn_SpriteYStops(3)
                    End If
                End If

                If Not Me.b_ShowHelpClick AndAlso Not Me.b_ConfigClick AndAlso Me.obj_Select.DrawWidget(wgr_Canvas, SEL_END, "終　了") Then
                    If Me.nn_SpriteYGoal <> Me.nn_SpriteYStops(4) Then
                        Me.nn_SpriteYGoal = Me.nn_SpriteYStops(4)
                    End If
                End If

                ' The back widget is drawn only while help is open.
                If Me.b_ShowHelpClick Then
                    Me.obj_Select.DrawWidget(wgr_Canvas, 4, "戻　る")
                End If

                ' Pose is the second index of gs_TitleSprites. Only rows 1..4 are built, so it
                ' never takes 0.
                If GlobalData.ActiveSession.UsedUnitNumbers.Length > 0 Then


                    Dim wnn_LiftY As Integer
                    Dim wnn_Pose As Integer

                    ' Gesture 3 steps through poses 4, 1, 2, then 3 as nn_GestureCountdown falls
                    ' from 32.
                    If Me.nn_IdleGesture = 3 Then
                        Select Case Me.nn_GestureCountdown
                            Case 28 To 32
                                wnn_Pose = 4
                            Case 23 To 27
                                wnn_Pose = 1
                            Case 18 To 22
                                wnn_Pose = 2
                            Case Else
                                wnn_Pose = 3
                        End Select

                        wnn_LiftY = 0
                    Else
                        ' The hop lifts the sprites by these offsets as the countdown falls. The
                        ' peak of -48 holds for two steps, and the sprites are back on the row
                        ' from 24 down.
                        If Me.nn_IdleGesture = 2 Then
                            Select Case Me.nn_GestureCountdown
                                Case 32
                                    wnn_LiftY = -20
                                Case 31
                                    wnn_LiftY = -30
                                Case 30
                                    wnn_LiftY = -35
                                Case 29
                                    wnn_LiftY = -37
                                Case 28
                                    wnn_LiftY = -48
                                Case 27
                                    wnn_LiftY = -48
                                Case 26
                                    wnn_LiftY = -32
                                Case 25
                                    wnn_LiftY = -16
                                Case Else
                                    wnn_LiftY = 0
                            End Select
                        Else
                            wnn_LiftY = 0
                        End If

                        ' Without gesture 3, the pose follows the slide direction: pose 1 while
                        ' moving up the screen, and pose 3 while moving down or at rest.
                        If Me.nn_SpriteY <= Me.nn_SpriteYGoal Then
                            wnn_Pose = 3
                        ElseIf Me.nn_SpriteY > Me.nn_SpriteYGoal Then
                            wnn_Pose = 1
                        End If
                    End If

                    ' The left sprite sits at x 130 and the right one at canvas width minus 290,
                    ' which is 510 on an 800 px canvas; both share the same height and lift.
                    TextEffects.DrawTexture(wgr_Canvas, Me.gs_TitleSprites(Me.nn_AnimFrame, wnn_Pose, 0), New Point(130, Me.nn_SpriteY + wnn_LiftY))
                    TextEffects.DrawTexture(wgr_Canvas, Me.gs_TitleSprites(Me.nn_AnimFrame, wnn_Pose, 1), New Point(Me.Canvas.Width - 290, Me.nn_SpriteY + wnn_LiftY))
                End If


                Dim wobj_Font2 As New Font("ＭＳ ゴシック", 8.5, FontStyle.Bold)
                ' Fixed positions such as this one place text on an 800 by 600 canvas, the size
                ' the title image is cropped to.
                TextEffects.DrawOutlinedText(wgr_Canvas, "Version：" & StrConv(GameSettings.VersionText, VbStrConv.Wide, 0), wobj_Font2, Color.White, 680, 588)

                ' Credit lines start at y 435, 15 px apart. Adding 2 to the line counter leaves
                ' one blank line between the groups.
                Dim wnn_X As Integer = 20
                Dim wnn_Y As Integer = 440 - 5
                Dim wnn_Height As Integer = 15
                Dim wnn_Lines As Integer = 0
                TextEffects.DrawOutlinedText(wgr_Canvas, "制作：サンプル工房 (http://studio.example/)", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wnn_Lines += 1
                TextEffects.DrawOutlinedText(wgr_Canvas, "　　　協力者Ｂ", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wnn_Lines += 2
                TextEffects.DrawOutlinedText(wgr_Canvas, "素材提供", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wnn_Lines += 1
                TextEffects.DrawOutlinedText(wgr_Canvas, "素材サイトＡ (http://assets-a.example/)", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wnn_Lines += 1
                TextEffects.DrawOutlinedText(wgr_Canvas, "素材サイトＢ (http://assets-b.example/)", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wnn_Lines += 1
                TextEffects.DrawOutlinedText(wgr_Canvas, "素材サイトＣ (http://assets-c.example/)", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wnn_Lines += 1
                TextEffects.DrawOutlinedText(wgr_Canvas, "素材サイトＤ (http://assets-d.example/)", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wnn_Lines += 1
                TextEffects.DrawOutlinedText(wgr_Canvas, "素材サイトＥ (http://assets-e.example/)", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wnn_Lines += 1
                TextEffects.DrawOutlinedText(wgr_Canvas, "ニュースレ・ディフェンス！は各素材サイト様の素材を使用し作成しております。同梱されているデータの２次使用を禁止致します。", wobj_Font2, Color.White, wnn_X, wnn_Y + wnn_Height * wnn_Lines)
                wobj_Font2.Dispose()

                Me.obj_Select.DrawUnitEffects(wgr_Canvas, 1)

                If Me.b_FadingFromBlack OrElse Me.b_FadingToBlack Then
                    Dim wClearColor As Color = Color.FromArgb(Me.nn_FadeAlpha, 0, 0, 0)
                    Dim rct_All As New Rectangle(0, 0, wpnl_Canvas.Width, wpnl_Canvas.Height)
                    TextEffects.FillRect(wgr_Canvas, wClearColor, rct_All)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Shows the help page in a browser control placed on the form, creating it once and checking
    ''' reachability first. A failed check or any exception resets the selection and closes help.
    ''' </summary>
    Public Sub ShowBrowser()
        If Not GlobalData.ActiveSession.EnableNetConnect Then Exit Sub

        Try
            If Me.obj_WebBrowser Is Nothing Then
                If GlobalData.CheckSiteReachable() Then
                    Me.obj_WebBrowser = New WebBrowser
                    Me.obj_WebBrowser.MinimumSize = New Size(0, 0)
                    Me.obj_WebBrowser.Name = "WebBrowser"
                    Me.obj_WebBrowser.Size = New System.Drawing.Size(576, 350)
                    ' Coordinates are relative to the form, because the control is added to the
                    ' form and not to the canvas. The page is centred across the canvas width and
                    ' 160 px below its top; on an 800 px canvas it is offset by (800 - 576) \ 2 =
                    ' 112.
                    Me.obj_WebBrowser.Location = New System.Drawing.Point( _
                        Me.BasePanel.Location.X + Me.Canvas.Location.X + (Me.Canvas.Size.Width - Me.obj_WebBrowser.Size.Width) \ 2, _
                        Me.BasePanel.Location.Y + Me.Canvas.Location.Y + 160)
                    ' Keeps script errors on the page from opening dialogs.
                    Me.obj_WebBrowser.ScriptErrorsSuppressed = True
                    Me.obj_WebBrowser.Navigate("http://studio.example/Game01.html")
                    Me.Controls.Add(Me.obj_WebBrowser)
                    ' Puts the browser above the panel and canvas.
                    Me.obj_WebBrowser.BringToFront()

                Else
                    MessageBox.Show("studio.exampleに接続できませんでした", "インターネット接続エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.obj_Select.SetPhase(0)
                    Me.obj_Select.SetSelectedIndex(-1)
                    CloseBrowser()
                End If
            End If
        Catch ex As Exception
            Me.obj_Select.SetPhase(0)
            Me.obj_Select.SetSelectedIndex(-1)
            CloseBrowser()
        End Try
    End Sub
    ''' <summary>
    ''' Disposes the browser if one exists. The help flag is cleared in either case, so the buttons
    ''' come back.
    ''' </summary>
    Public Sub CloseBrowser()
        If Not Me.obj_WebBrowser Is Nothing Then
            Me.obj_WebBrowser.Dispose()
            Me.obj_WebBrowser = Nothing
            Me.Controls.Remove(Me.obj_WebBrowser)
        End If
        Me.b_ShowHelpClick = False
    End Sub

    Public Sub QuitGame()
        ' b_QuitOnError is passed to SaveSettings on close. Close does not end the caller, so code
        ' after a QuitGame call still runs.
        Me.b_QuitOnError = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' STAThread gives the UI thread the single-threaded apartment that Windows Forms and the
    ''' WebBrowser control need.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()

        ' Any other running process with the same name counts as a second copy and stops this
        ' start.
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            MessageBox.Show("多重起動はできません。")
            Exit Sub
        End If

        Application.Run(New MenuForm)
    End Sub
    ''' <summary>
    ''' Resets the menu. On the first call it also loads the background, unit textures and sound
    ''' effects; every call repicks the title sprites, computes sprite rows, restarts music and
    ''' frame timing, and fades in.
    ''' </summary>
    Private Sub InitializeMenu()
        ' Clears all click and fade flags, so a menu coming back from the map or an error starts
        ' with nothing pending.
        Me.b_FadingFromBlack = False
        Me.b_FadingToBlack = False
        Me.b_PlayNowClick = False
        Me.b_ShowHelpClick = False
        Me.b_ConfigClick = False
        Me.b_EndNowClick = False

        ' Assets load only while s_os_MenuBase has no Brush. Later calls, such as from RestartTitle,
        ' only repick sprites, redo the layout and restart music.
        If Me.s_os_MenuBase.Brush Is Nothing Then
            ' Placeholder bitmap; the crop below replaces it, and the unit loop reuses the
            ' variable for each sheet.
            Dim ImgBase As New Bitmap(1, 1)
            Try
                Dim wstr_TitlePath As String = System.IO.Path.Combine(GameSettings.ImageFolder, "Title.sgi")
                Dim wbmp_Title As Bitmap = RecordCache.LoadBitmap(wstr_TitlePath)
                ' Only the top-left 800 by 600 of the title image is used as the background.
                ImgBase = TextEffects.CropBitmap(wbmp_Title, New Rectangle(0, 0, 800, 600))
                Me.s_os_MenuBase.BuildTexture(ImgBase)
            Catch ex As FileIO.MalformedLineException
                MessageBox.Show("Title" & ex.ToString())
                ' Close does not return early from here, so loading goes on after QuitGame.
                QuitGame()
            End Try

            ' Finds the last unit index by probing keys "0" to "99" for IMGAI. For example, if
            ' entries 0 to 11 exist, the probe of 12 is empty and the result is 11.
            Dim wnn_LastUnit As Integer
            For wnn_LastUnit = 0 To 99
                If RecordCache.GetValue(wnn_LastUnit.ToString, "IMGAI", "", GameSettings.UnitFilePath).Length = 0 Then
                    wnn_LastUnit -= 1
                    Exit For
                End If
            Next

            ' With no unit 0 the result is -1, and the menu quits.
            If wnn_LastUnit < 0 Then
                QuitGame()
            End If

            ' Bounds are upper bounds: 3 frames by 5 poses by (last + 1) units, and for the title
            ' sprites 3 by 5 by 2 sides.
            GlobalData.UnitSprites = New TextEffects.CachedTexture(2, 4, wnn_LastUnit) {}
            GlobalData.UnitPortraits = New TextEffects.CachedTexture(2, 4, wnn_LastUnit) {}
            GlobalData.UnitIcons = New TextEffects.CachedTexture(wnn_LastUnit) {}
            Me.gs_TitleSprites = New TextEffects.CachedTexture(2, 4, 1) {}

            ' A sheet loads only when a unit's IMGName differs from the previous one. A missing
            ' IMGName returns the previous name as its default, so such a unit reuses the earlier
            ' sheet; units sharing a file load it once.
            Dim ImgFileName As String = "Dummy.sgi"
            For ii As Integer = 0 To GlobalData.UnitSprites.GetLength(2) - 1

                If ImgFileName.CompareTo(RecordCache.GetValue(ii.ToString, "IMGName", ImgFileName, GameSettings.UnitFilePath)) <> 0 Then
                    ImgFileName = RecordCache.GetValue(ii.ToString, "IMGName", ImgFileName, GameSettings.UnitFilePath)
                    Dim ImgAddress As String = System.IO.Path.Combine(GameSettings.ImageFolder, ImgFileName)
                    ImgBase = RecordCache.LoadBitmap(ImgAddress)
                End If

                ' Frame size defaults to 32 by 48 and sheet origin to 0,0. Values that are not two
                ' comma-separated integers quit the menu.
                Dim wstr_ImgSize() As String = Split(RecordCache.GetValue(ii.ToString, "IMGSize", "32,48", GameSettings.UnitFilePath), ",")
                Dim size_os_ImgBase_1 As Size
                If wstr_ImgSize.Length = 2 Then
                    If Integer.TryParse(wstr_ImgSize(0), size_os_ImgBase_1.Width) AndAlso Integer.TryParse(wstr_ImgSize(1), size_os_ImgBase_1.Height) Then
                    Else
                        QuitGame()
                    End If
                Else
                    QuitGame()
                End If

                Dim wstr_ImgBasePoint() As String = Split(RecordCache.GetValue(ii.ToString, "IMGP", "0,0", GameSettings.UnitFilePath), ",")
                Dim point_ImgBase_1 As Point
                If wstr_ImgBasePoint.Length = 2 Then
                    If Integer.TryParse(wstr_ImgBasePoint(0), point_ImgBase_1.X) AndAlso Integer.TryParse(wstr_ImgBasePoint(1), point_ImgBase_1.Y) Then
                    Else
                        QuitGame()
                    End If
                Else
                    QuitGame()
                End If

                Try
                    For y As Integer = 0 To GlobalData.UnitSprites.GetLength(1) - 1

                        Dim wnn_Y_i As Integer

                        ' Maps pose to sheet row: pose 1 is row 3, 2 is row 2, 3 is row 0, and 4
                        ' is row 1. Pose 0 gets -1 and is skipped, so index 0 is never built.
                        Select Case y
                            Case 1
                                wnn_Y_i = size_os_ImgBase_1.Height * 3
                            Case 4
                                wnn_Y_i = size_os_ImgBase_1.Height * 1
                            Case 2
                                wnn_Y_i = size_os_ImgBase_1.Height * 2
                            Case 3
                                wnn_Y_i = size_os_ImgBase_1.Height * 0
                            Case Else
                                wnn_Y_i = -1
                        End Select

                        If 0 <= wnn_Y_i Then
                            For x As Integer = 0 To GlobalData.UnitSprites.GetLength(0) - 1

                                ' Frame x sits across the row. For example, with origin 0,0 and 32
                                ' by 48 frames, frame 2 of pose 2 is the rectangle (64, 96, 32,
                                ' 48).
                                Dim rct_ImgSrc As New Rectangle(point_ImgBase_1.X + x * size_os_ImgBase_1.Width, point_ImgBase_1.Y + wnn_Y_i, size_os_ImgBase_1.Width, size_os_ImgBase_1.Height)

                                Dim wP As Bitmap = TextEffects.CropBitmap(ImgBase, rct_ImgSrc)
                                GlobalData.UnitSprites(x, y, ii).BuildTexture(wP)

                                ' Portraits are each frame scaled to 64 by 96, twice the default
                                ' frame size.
                                Dim wB As New Bitmap(64, 96, Imaging.PixelFormat.Format32bppArgb)
                                Dim gr_ImgBase_1 As Graphics = Graphics.FromImage(wB)
                                TextEffects.SetQualityHints(gr_ImgBase_1)
                                gr_ImgBase_1.DrawImage(wP, 0, 0, 64, 96)
                                GlobalData.UnitPortraits(x, y, ii).BuildTexture(wB)

                                ' The icon comes from pose 3, frame 1, scaled to 26 by 40.
                                If y = 3 AndAlso x = 1 Then
                                    wB = New Bitmap(26, 40, Imaging.PixelFormat.Format32bppArgb)
                                    gr_ImgBase_1 = Graphics.FromImage(wB)
                                    TextEffects.SetQualityHints(gr_ImgBase_1)
                                    gr_ImgBase_1.DrawImage(wP, 0, 0, 26, 40)
                                    GlobalData.UnitIcons(ii).BuildTexture(wB)
                                End If
                            Next
                        End If
                    Next
                Catch ex As Exception
                    QuitGame()
                End Try
            Next
            Dim wstr_SEPath As String
            ' Probes SE_000 to SE_999 and opens each file that exists under its name without
            ' extension, for example SE_007.
            For ii As Integer = 0 To 999
                wstr_SEPath = System.IO.Path.Combine(GameSettings.SoundFolder, "SE_" & ii.ToString.PadLeft(3, CChar("0")) & ".sgs")

                If System.IO.File.Exists(wstr_SEPath) Then
                    AudioPlayer.OpenEffect(System.IO.Path.GetFileNameWithoutExtension(wstr_SEPath), wstr_SEPath, GlobalData.ActiveSession.SeVolume)
                End If
            Next


            ' Initialized only on the first load; later calls keep obj_Select's widget layout.
            Me.obj_Select.Initialize(0)
        End If

        ' Each side picks a UsedUnitNumbers entry on its own, so both sides can show the same
        ' unit.
        If GlobalData.ActiveSession.UsedUnitNumbers.Length > 0 Then

            Me.nn_LeftUnitNo = GlobalData.ActiveSession.UsedUnitNumbers(Me.obj_Select.Random.Next(GlobalData.ActiveSession.UsedUnitNumbers.Length))
            Me.nn_RightUnitNo = GlobalData.ActiveSession.UsedUnitNumbers(Me.obj_Select.Random.Next(GlobalData.ActiveSession.UsedUnitNumbers.Length))

            ' Poses start at 1, since pose 0 has no textures.
            For y As Integer = 1 To GlobalData.UnitSprites.GetLength(1) - 1
                For x As Integer = 0 To GlobalData.UnitSprites.GetLength(0) - 1

                    ' Frames are drawn into a fixed 32 by 48 bitmap, the default frame size, then
                    ' cut out with a shadow of width 5.
                    Dim wB As New Bitmap(32, 48, Imaging.PixelFormat.Format32bppArgb)
                    Dim gr_ImgBase_1 As Graphics = Graphics.FromImage(wB)
                    TextEffects.SetQualityHints(gr_ImgBase_1)
                    TextEffects.DrawTexture(gr_ImgBase_1, GlobalData.UnitSprites(x, y, Me.nn_LeftUnitNo), New Point(0, 0))
                    Me.gs_TitleSprites(x, y, 0).BuildTexture(TextEffects.CropBitmapWithShadow(wB, New Rectangle(0, 0, wB.Width, wB.Height), 5))

                    ' The bitmap is cleared to transparent, so the right unit is not drawn over
                    ' the left one.
                    TextEffects.ClearBitmap(wB, Color.FromArgb(0, 0, 0, 0))
                    TextEffects.DrawTexture(gr_ImgBase_1, GlobalData.UnitSprites(x, y, Me.nn_RightUnitNo), New Point(0, 0))
                    Me.gs_TitleSprites(x, y, 1).BuildTexture(TextEffects.CropBitmapWithShadow(wB, New Rectangle(0, 0, wB.Width, wB.Height), 5))
                    gr_ImgBase_1.Dispose()
                    wB.Dispose()
                Next
            Next



        End If

        Me.nn_AnimFrame = 0
        Me.nn_AnimTicks = 0
        Me.nn_IdleGesture = 0
        ' nn_SpriteYStops(0) is the rest height, and nn_SpriteYStops(1..4) hold one height per button.
        ReDim Me.nn_SpriteYStops(5 - 1)

        For ii As Integer = 0 To Me.nn_SpriteYStops.Length - 1
            ' Values are tenths of a button gap: 25 for the rest spot, and 10 times the index for
            ' each button row.
            Dim wnn_TempNum As Integer = 10

            If ii = 0 Then
                wnn_TempNum = 25
            Else
                wnn_TempNum *= ii
            End If

            ' Depends on obj_Select.Initialize having run. With widget 0 at y 300 and widget 1 at
            ' 340, nn_SpriteYStops is 230, 170, 210, 250, 290, so the rest spot is 2.5 gaps down.
            Me.nn_SpriteYStops(ii) = Me.obj_Select.GetWidgetRect(0).Y - 170 + (Me.obj_Select.GetWidgetRect(1).Y - Me.obj_Select.GetWidgetRect(0).Y) * wnn_TempNum \ 10
        Next

        ' Sprites start at the rest spot with no slide pending.
        Me.nn_SpriteY = Me.nn_SpriteYStops(0)
        Me.nn_SpriteYGoal = Me.nn_SpriteYStops(0)
        Me.nn_IdleStartTicks = 0

        Me.nn_GestureCountdown = -1

        AudioPlayer.CloseAllMusic()

        Dim wAL_BackMusic As New ArrayList

        ' The title track number comes from BGM_00 in CommonSetting, default "00", and is padded
        ' to two digits for the file name. For example, "7" opens BGM_07.sgs.
        Dim wstr_BGM_CS As String = RecordCache.GetValue("CommonSetting", "BGM_" & 0.ToString.PadLeft(2, CChar("0")), "00", GameSettings.SettingFilePath)
        Dim wnn_BackMusic As Integer
        If 0 < wstr_BGM_CS.Length AndAlso Integer.TryParse(wstr_BGM_CS, wnn_BackMusic) Then

            Dim wstr_BGMPath As String = System.IO.Path.Combine(GameSettings.SoundFolder, "BGM_" & wnn_BackMusic.ToString.PadLeft(2, CChar("0")) & ".sgs")

            AudioPlayer.OpenMusic(System.IO.Path.GetFileNameWithoutExtension(wstr_BGMPath), wstr_BGMPath, GlobalData.ActiveSession.BgmVolume)
            wAL_BackMusic.Add(wnn_BackMusic)
        End If

        ' With no usable track number the list is empty, and the menu quits.
        If wAL_BackMusic.Count < 1 Then
            QuitGame()
        End If

        AudioPlayer.BgmTracks = CType(wAL_BackMusic.ToArray(GetType(Integer)), Integer())

        AudioPlayer.PlayBgm(0)

        ' Rebuilds the slot tables and restarts the stopwatches before the fade begins.
        Me.InitFrameTiming(False)

        ' The fade in comes last, once timing runs, so SpsTimer_Tick can lower the overlay.
        Me.FadeIn()

    End Sub


    ''' <summary>
    ''' Resets speed and rebuilds both slot tables, then restarts the loop stopwatches. It must run
    ''' after any FrameRate change, and before either loop does any work.
    ''' </summary>
    Private Sub InitFrameTiming(ByVal bln_NextSpeed As Boolean)
        Dim wnn_Tries As Integer

        ' Tries at most five GameSpeeds positions, wrapping to 0, for a positive entry, and falls
        ' back to nn_StepsPerSlot = 1. Both calls in this class pass False.
        If bln_NextSpeed Then

            wnn_Tries = 5

            Do While wnn_Tries > 0
                Me.nn_SpeedIndex += 1
                If Me.nn_SpeedIndex >= GlobalData.ActiveSession.GameSpeeds.Length Then Me.nn_SpeedIndex = 0

                If GlobalData.ActiveSession.GameSpeeds(Me.nn_SpeedIndex) > 0 Then
                    Exit Do
                End If
                wnn_Tries -= 1
            Loop

            If wnn_Tries = 0 Then
                Me.nn_StepsPerSlot = 1
            Else
                Me.nn_StepsPerSlot = GlobalData.ActiveSession.GameSpeeds(Me.nn_SpeedIndex)
            End If
        Else
            Me.nn_SpeedIndex = 0
            Me.nn_StepsPerSlot = 1
        End If

        ' 30 logic slots, all free.
        ReDim GlobalData.ActiveSession.SteppedSlots(30 - 1)
        For ii As Integer = 0 To GlobalData.ActiveSession.SteppedSlots.Length - 1
            GlobalData.ActiveSession.SteppedSlots(ii) = False
        Next

        ' 30 logic slots of 33.3 ms each per second, independent of FrameRate.
        Me.nn_StepIntervalMS = 1000 / 30

        ' Expects FrameRate of at least 1; only the constructor clamps it.
        ReDim GlobalData.ActiveSession.DrawnSlots(GlobalData.ActiveSession.FrameRate - 1)
        For ii As Integer = 0 To GlobalData.ActiveSession.DrawnSlots.Length - 1
            GlobalData.ActiveSession.DrawnSlots(ii) = False
        Next
        Me.nn_RedrawIntervalMS = 1000 / GlobalData.ActiveSession.FrameRate

        ' Both stopwatches restart together, since FpsTimer_Tick checks the step stopwatch.
        Me.obj_StepStopwatch.Reset()
        Me.obj_StepStopwatch.Start()
        Me.obj_RedrawStopwatch.Reset()
        Me.obj_RedrawStopwatch.Start()
        ' Stopping the counter makes the next SpsCheckTimer tick zero the counts and start a new
        ' rate window.
        Me.obj_CounterStopwatch.Stop()
    End Sub
End Class
