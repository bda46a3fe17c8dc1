' Holds the state of one screen for one of three layouts: the team's HP, AP and gauge with running
' totals of every change, the UI phase and selection, the button rectangles, and a fixed pool of
' effect slots split into numbered queues. Initialize picks the layout and the queue split from
' its kind, and it must run before any widget, effect or marker call. ResolveAttacks and
' ResolveSingleHit work on units, monsters and tiles passed by reference and report their outcome
' through queued sprite and text effects and a comma-separated event string. AdvanceFrame and
' CompactQueues animate and trim the queues, and DrawUnitEffects and DrawWidget paint them.
Imports System.Math

''' <summary>
''' BattleState2 is a Structure, so a copy duplicates its Integer, Boolean and Point fields but
''' shares every array, ArrayList and Random with the original. Queue and slot changes made through
''' a copy therefore show in both, while HP, AP and phase changes do not.
''' </summary>
Friend Structure BattleState2

#Region "変数"

    ''' <summary>
    ''' Screen kind passed to Initialize. Kind 2 builds the six battle queues and layout 2; kind 1
    ''' builds a ten-slot queue 2 with layout 1; any other kind builds a ten-slot queue 1 with
    ''' layout 0. CompactQueues reads this field to choose which queues to step.
    ''' </summary>
    Private _kind As Integer

    ''' <summary>
    ''' Commander values for squad slots 5, 6 and 7, written by SetSlotValue and AssignCommander and
    ''' read by PlaceUnit and PlaceUnitAt. Initialize's battle reset sets all three to -1.
    ''' </summary>
    Private _slot5Value As Integer

    Private _slot6Value As Integer

    Private _slot7Value As Integer

    ''' <summary>
    ''' Gates the sound in QueueEffect for queue 2. ResolveAttacks turns it off for every target
    ''' except the first entry of its hit list and turns it back on when it finishes, so only
    ''' effects queued for the first target can play a sound.
    ''' </summary>
    Private _soundEnabled As Boolean

    Friend SkillLabels() As String

    ''' <summary>
    ''' 元の配置時の位置グリッド座標
    ''' </summary>
    ''' <remarks></remarks>
    Private _position As Point

    ''' <summary>
    ''' 現在の位置グリッド座標
    ''' </summary>
    ''' <remarks></remarks>
    Friend Anchor As Point

    ''' <summary>
    ''' Grows by one element on each AddMarker call, and FindMarker searches it from the start.
    ''' Initialize with kind 2 creates it empty only on the first allocation, so a battle reset
    ''' keeps the earlier markers.
    ''' </summary>
    Friend Markers() As StatusCode

    ''' <summary>
    ''' チームの現在の生命力
    ''' </summary>
    ''' <remarks></remarks>
    Private _hp As Integer

    ''' <summary>
    ''' チームの配置時の生命力
    ''' </summary>
    ''' <remarks></remarks>
    Private _maxHp As Integer

    ''' <summary>
    ''' Running totals of HP changes: _hpRestored counts RestoreHp, _hpSpent counts TryConsumeHp and
    ''' _hpHealed counts ApplyHeal. IsHpConsistent checks _hp against them, DescribeStatus prints
    ''' them, and Initialize's battle reset zeroes all three.
    ''' </summary>
    Private _hpRestored As Integer

    Private _hpSpent As Integer

    Private _hpHealed As Integer

    ''' <summary>
    ''' コマンドMPの現在値
    ''' </summary>
    ''' <remarks></remarks>
    Private _ap As Integer

    ''' <summary>
    ''' AP totals: _apGained adds up GainAp amounts and _apLost adds up what AdvanceGauge takes
    ''' away. SetAp changes _ap without touching either.
    ''' </summary>
    Private _apGained As Integer

    Private _apLost As Integer

    ''' <summary>
    ''' 武器MPの現在数値
    ''' </summary>
    ''' <remarks></remarks>
    Private _gauge As Integer

    ''' <summary>
    ''' 武器MPの配置時の数値
    ''' </summary>
    ''' <remarks></remarks>
    Private _gaugeMax As Integer

    ''' <summary>
    ''' Countdown for TickCounter, refilled to CounterReset (10) each time it reaches 0 or below.
    ''' </summary>
    Private _counter As Integer
    Private Const CounterReset As Integer = 10
    ''' <summary>
    ''' UI phase. SetPhase(0) also clears the selection, the sub-index, the sub-phase and the
    ''' class-up flag. In phase 3 _selectedIndex names a monster, and the attack code clears both
    ''' when that monster falls. In phase 2 it names a unit slot id, and the Show methods then draw
    ''' an extra copy in queue 3.
    ''' </summary>
    Private _phase As Integer
    Private _selectedIndex As Integer
    ''' <summary>
    ''' _subPhase picks which slot value PlaceUnit passes to SetCommanderIndex (5, 6 or 7).
    ''' _subIndex picks the entry of _rowsA that AssignCommander stores.
    ''' </summary>
    Private _subPhase As Integer
    Private _subIndex As Integer
    ''' <summary>
    ''' Class-up panel flag. While it is True, the level-up, damage and heal displays skip their
    ''' queue 3 copy.
    ''' </summary>
    Private _classUpOpen As Boolean

    ''' <summary>
    ''' Set and read through SetRowsA/SetRowsB and their getters. AssignCommander reads
    ''' _rowsA(_subIndex).
    ''' </summary>
    Private _rowsA() As Integer

    Private _rowsB() As Integer

    Public AllowedUnits As ArrayList

    ''' <summary>
    ''' Indices 0 to 14, allocated by Initialize's first kind-2 run.
    ''' </summary>
    Public SlotIndices() As Integer

    Public SlotPositions() As Point
    Private _mouseOverMap As Boolean
    Private _hoverCell As Point
    ''' <summary>
    ''' Press point and value stored by SetTarget. DrawWidget passes both to IsPressed to decide
    ''' whether to draw a button as pressed.
    ''' </summary>
    Private _targetPosition As Point
    Private _targetValue As Integer

    ''' <summary>
    ''' Button rectangles of the current layout. They are built once, by the first Initialize that
    ''' finds this field Nothing. _widgetDefaults is a copy taken at the end of layout 2 only, and
    ''' RestoreWidget uses it to put a single button back where it was built.
    ''' </summary>
    Private _widgets() As ScreenRegion

    Private _widgetDefaults() As ScreenRegion

    ''' <summary>
    ''' Wraps from 255 to 0 in AdvanceFrame and drives the pulse stored in _animationValue.
    ''' </summary>
    Private _frameCounter As Integer

    ''' <summary>
    ''' Pulse value between 48 and 176, recomputed by each AdvanceFrame. DrawWidget uses it as the
    ''' alpha of the button fill, so buttons pulse.
    ''' </summary>
    Private _animationValue As Integer

    ''' <summary>
    ''' Pool of effect slots shared by all queues. Each queue owns a fixed block of indices from
    ''' _queueStart to _queueLimit. QueueEffect and QueueTextEffect fill free slots in a block,
    ''' DrawUnitEffects paints them, and CompactQueues steps and trims them.
    ''' </summary>
    Private _effectSlots() As TargetInfo

    ''' <summary>
    ''' One past the highest slot index in use for each queue; it starts equal to _queueStart.
    ''' QueueEffect raises it when it fills the slot at that index, and CompactQueues lowers it when
    ''' the top slot is free or finishes. A queue's live range is therefore _queueStart to _queueEnd
    ''' - 1.
    ''' </summary>
    Private _queueEnd() As Integer

    ''' <summary>
    ''' エフェクトの開始位置
    ''' </summary>
    Private _queueStart() As Integer

    ''' <summary>
    ''' エフェクトの終了位置
    ''' </summary>
    Private _queueLimit() As Integer

    ''' <summary>
    ''' DrawUnitEffects looks up the text of effects 991 and 992 in these arrays, using the index
    ''' stored in the slot's X position.
    ''' </summary>
    Public Characters() As Unit

    Public Monsters() As Unit2

#Region "戦闘に関わる変数"

    ''' <summary>
    ''' ResolveAttacks adds at most one per call, when reflected damage brings the attacker's health
    ''' to 0 or below. Initialize resets it.
    ''' </summary>
    Friend DefeatCount As Integer

    Friend SlotGroup1() As ChargeCounter
    Friend SlotGroup2() As ChargeCounter

    Friend SlotGroup3() As ChargeCounter

    Friend SlotGroup4() As ChargeCounter
    Friend SlotGroup5() As ChargeCounter

    ''' <summary>
    ''' Source records for monsters whose _partnerIndex is 0 or more. When such a monster is
    ''' defeated, it is overwritten with Partners(_partnerIndex) and placed back on its cell.
    ''' </summary>
    Friend Partners() As Unit2

#End Region

    ''' <summary>
    ''' Recreated by every Initialize with a seed built from the current date and time.
    ''' GetShakeOffset draws from it.
    ''' </summary>
    Friend Random As System.Random

    ''' <summary>
    ''' Thirty-six one-character strings, so index n gives the digit for n in base 36; for example
    ''' 10 gives A and 35 gives Z.
    ''' </summary>
    Friend Base36Digits() As String

    ''' <summary>
    ''' Names of sounds already started. QueueEffect and PlayHitSound play a name only when it is
    ''' missing from this list and then add it, so a name already in the list is not played again.
    ''' </summary>
    Friend PlayedSounds As ArrayList

    ''' <summary>
    ''' Screen-shake strength. PlayHitSound raises it, TickShake lowers it by one per call and parks
    ''' it at -1, IsShaking treats any positive value as shaking, and GetShakeOffset uses it as the
    ''' offset range.
    ''' </summary>
    Friend ShakeStrength As Integer

#End Region

#Region "メソッド"

    ''' <summary>
    ''' Prepares the state for a screen kind. Kind 2 allocates the 300-slot effect pool and its
    ''' queues only on the first call; later kind-2 calls take the reset branch instead, which
    ''' refills HP and gauge, zeroes the totals and frees every slot. Kind 1 and the other kinds
    ''' rebuild a ten-slot pool on every call. All kinds then reseed Random and reset the sound
    ''' list, the sound flag and DefeatCount.
    ''' </summary>
    Public Sub Initialize(ByVal kind As Integer)
        _kind = kind
        If kind = 2 Then
            ' _effectSlots being Nothing marks the first kind-2 call. Later kind-2 calls skip
            ' allocation and reset the battle counters in the Else branch below.
            If _effectSlots Is Nothing Then
                ReDim Markers(-1)
                ' Indices 0 to 299. Every slot is started as effect -1 with duration 0 and zero
                ' points.
                ReDim _effectSlots(299)
                For i As Integer = 0 To _effectSlots.Length - 1
                    With _effectSlots(i)
                        .Start(-1, 0, 0, New Point(0, 0), New Point(0, 0))
                    End With
                Next i

                ' ReDim to 8 gives indices 0 to 8, so queue numbers can be used directly as
                ' indices. Queues 0, 1 and 8 keep start, limit and end at 0.
                ReDim _queueEnd(8)
                ReDim _queueStart(8)
                ReDim _queueLimit(8)

                ' The six blocks cover the pool without overlap. Queue 2 gets slots 0–199 (200
                ' slots), queues 5, 6 and 7 get 15 each (200–244), queue 4 gets 245–279 (35) and
                ' queue 3 gets 280–299 (20). Each end starts at its start, which means the block
                ' is empty.
                _queueStart(2) = 0
                _queueLimit(2) = 199
                _queueEnd(2) = _queueStart(2)

                _queueStart(5) = 200
                _queueLimit(5) = 214
                _queueEnd(5) = _queueStart(5)

                _queueStart(6) = 215
                _queueLimit(6) = 229
                _queueEnd(6) = _queueStart(6)

                _queueStart(7) = 230
                _queueLimit(7) = 244
                _queueEnd(7) = _queueStart(7)

                _queueStart(4) = 245
                _queueLimit(4) = 279
                _queueEnd(4) = _queueStart(4)

                _queueStart(3) = 280
                _queueLimit(3) = 299
                _queueEnd(3) = _queueStart(3)

                'エフェクトグラフィック生成
                If GlobalData.Effect10Frames Is Nothing Then
                    ' Effect10Frames is the first table LoadEffectGraphics fills, so a value that
                    ' is not Nothing means the shared sprite tables are already loaded.
                    LoadEffectGraphics()
                End If

                ' Widgets are built only when _widgets is Nothing, so a later Initialize with
                ' another kind keeps the layout built first.
                If _widgets Is Nothing Then
                    BuildWidgets(2)
                End If

                ReDim SlotIndices(14)
                ReDim SlotPositions(14)

                AllowedUnits = New ArrayList

            Else
                ' Battle reset: HP and gauge go back to the values last given to SetMaxHp and
                ' SetGauge, and every total is zeroed, which makes IsHpConsistent true again.
                _hp = _maxHp

                _gauge = _gaugeMax

                _ap = 0
                _hpRestored = 0
                _hpSpent = 0
                _hpHealed = 0
                _apGained = 0
                _apLost = 0

                ' TickCounter will next return True after ten calls.
                _counter = CounterReset

                ' -1 marks a slot with no commander value, and _selectedIndex -1 means nothing is
                ' selected, as SetPhase(0) also sets.
                _slot5Value = -1
                _slot6Value = -1
                _slot7Value = -1
                _phase = 0
                _selectedIndex = -1
                _subIndex = 0
                _subPhase = 0

                _classUpOpen = False
                ' Slots are cleared in place while the _queueEnd values stay as they were.
                ' CompactQueues lowers them as it finds the top slots free.
                For i As Integer = 0 To _effectSlots.Length - 1
                    _effectSlots(i).Clear()
                Next i
            End If

        ElseIf kind = 1 Then
            ' Kind 1 reallocates a ten-slot pool on every call and gives all of it to queue 2
            ' (slots 0–9). The queue arrays have indices 0 to 2.
            ReDim _effectSlots(9)
            For i As Integer = 0 To _effectSlots.Length - 1
                With _effectSlots(i)
                    .Start(-1, 0, 0, New Point(0, 0), New Point(0, 0))
                End With
            Next i

            ReDim _queueEnd(2)
            ReDim _queueStart(2)
            ReDim _queueLimit(2)

            _queueStart(2) = 0
            _queueLimit(2) = 9
            _queueEnd(2) = _queueStart(2)

            If _widgets Is Nothing Then
                BuildWidgets(1)
            End If

        Else
            ' Kinds other than 1 and 2 also use ten slots, but give them to queue 1 instead of
            ' queue 2.
            ReDim _effectSlots(9)
            For i As Integer = 0 To _effectSlots.Length - 1
                With _effectSlots(i)
                    .Start(-1, 0, 0, New Point(0, 0), New Point(0, 0))
                End With
            Next i

            ReDim _queueEnd(2)
            ReDim _queueStart(2)
            ReDim _queueLimit(2)

            _queueStart(1) = 0
            _queueLimit(1) = 9
            _queueEnd(1) = _queueStart(1)

            If _widgets Is Nothing Then
                BuildWidgets(0)
            End If

        End If

        '乱数をセット
        Random = New System.Random(DateTime.Now.Year * DateTime.Now.Month * DateTime.Now.Day + DateTime.Now.Hour * DateTime.Now.Minute * DateTime.Now.Second * DateTime.Now.Millisecond)

        Base36Digits = New String() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}

        PlayedSounds = New ArrayList

        _soundEnabled = True

        DefeatCount = 0

    End Sub

    Friend Function GetAnimationValue() As Integer
        Return _animationValue
    End Function

    ''' <summary>
    ''' Fills _widgets for one layout through SetWidgetRect, which writes bounds and a style number
    ''' into an element that already exists. Each Case therefore resizes the array first: 5 widgets
    ''' for layout 0, 17 for layout 1 and 35 for layout 2. The ReDim must come before any
    ''' SetWidgetRect call of that case.
    ''' </summary>
    Private Sub BuildWidgets(ByVal layout As Integer)

        Select Case layout
            Case 0
                ' Layout 0 stacks four 120×24 buttons in one column at X 340 and Y 240, 300, 360
                ' and 420 (60 apart), plus a 152×40 button at (536, 530).
                ReDim _widgets(4)

                'タイトル画面用を作成
                Dim left As Integer = 340
                Dim top As Integer = 240
                Dim spacing As Integer = 60
                Dim row As Integer = 0

                'new in game
                SetWidgetRect(0, New Rectangle(left, top + spacing * row, 120, 24), 1)
                row += 1

                'continue
                SetWidgetRect(1, New Rectangle(left, top + spacing * row, 120, 24), 1)
                row += 1

                'version
                SetWidgetRect(2, New Rectangle(left, top + spacing * row, 120, 24), 1)
                row += 1

                'back the title
                SetWidgetRect(3, New Rectangle(left, top + spacing * row, 120, 24), 1)

                'close
                SetWidgetRect(4, New Rectangle(536, 530, 152, 40), 1)

            Case 1
                ' Layout 1: widgets 0–3 are fixed rectangles, 4–6 are three 220×130 panels, and 7
                ' onward is a row of 64×64 icons below the panels.
                ReDim _widgets(16)

                'close
                SetWidgetRect(0, New Rectangle(560, 497, 152, 40), 2)

                'win
                SetWidgetRect(1, New Rectangle(496, 270, 80, 24), 2)

                'lose
                SetWidgetRect(2, New Rectangle(596, 270, 80, 24), 2)

                SetWidgetRect(3, New Rectangle(312, 240, 80, 20), 2)

                Dim box As Rectangle
                ' The panels sit 256 pixels apart, at X 18, 274 and 530, all at Y 80.
                For column As Integer = 0 To 2
                    box = New Rectangle(18 + 256 * column, 80, 220, 130)
                    Select Case column
                        Case 0
                            SetWidgetRect(4, box, 2)
                        Case 1
                            SetWidgetRect(5, box, 2)
                        Case 2
                            SetWidgetRect(6, box, 2)
                    End Select
                Next column

                ' After the loop, box still holds the last panel. It is moved 100 pixels below the
                ' panels (Y 80 + 130 + 100 = 310), resized to 320×90 and centred on a 768-pixel
                ' width at X (768 - 320) \ 2 = 224.
                box.Y = box.Y + box.Height + 100
                box.Width = 320
                box.Height = 90
                box.X = (768 - box.Width) \ 2

                'アイコン
                Dim between As Integer = box.X + 18 + 10
                ' Icons start 28 pixels in from the box (X 252) and step 100 pixels across and 81
                ' down.
                Dim yy As Integer = box.Y
                Dim widthSpan As Integer = 100
                Dim heightSpan As Integer = 81
                Dim yspan As Integer = -1
                Dim xspan As Integer = -1
                For xx As Integer = 0 To 2
                    ' Every fifth icon starts a new row: yspan rises and xspan resets. With xx
                    ' running from 0 to 2, the icons land at X 252, 352 and 452, all at Y 310, as
                    ' widgets 7, 8 and 9.
                    If (xx Mod 5) = 0 Then
                        yspan += 1
                        xspan = -1
                    End If
                    xspan += 1
                    Dim icon As New Rectangle(between + widthSpan * xspan, yy + heightSpan * yspan, 64, 64)

                    Select Case xx
                        Case 0
                            SetWidgetRect(7, icon, 2)
                        Case 1
                            SetWidgetRect(8, icon, 2)
                        Case 2
                            SetWidgetRect(9, icon, 2)
                        Case 3
                            SetWidgetRect(10, icon, 2)
                        Case 4
                            SetWidgetRect(11, icon, 2)
                        Case 5
                            SetWidgetRect(12, icon, 2)
                        Case 6
                            SetWidgetRect(13, icon, 2)
                        Case 7
                            SetWidgetRect(14, icon, 2)
                        Case 8
                            SetWidgetRect(15, icon, 2)
                        Case Else
                            SetWidgetRect(16, icon, 2)
                    End Select
                Next

            Case 2
                ' Layout 2 has three panels, each with one 64×64 icon at (8, 5) and five 32×48
                ' buttons at Y 79, followed by side strips, tabs, dialog buttons and six stat
                ' boxes. Styles 5, 6 and 7 separate the widgets of the three panels.
                ReDim _widgets(34)

                'キャラアイコン
                SetWidgetRect(15, New Rectangle(8, 5, 64, 64), 5)

                Dim ax As Integer = 0

                ' Button X is 10 + 37 × ax, so the five buttons sit at X 10, 47, 84, 121 and 158.
                ' The Show methods aim at their centres with the same 37-pixel spacing.
                SetWidgetRect(0, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 5)

                ax += 1
                SetWidgetRect(1, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 5)

                ax += 1
                SetWidgetRect(2, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 5)

                ax += 1
                SetWidgetRect(3, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 5)

                ax += 1
                SetWidgetRect(4, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 5)

                SetWidgetRect(16, New Rectangle(8, 5, 64, 64), 6)

                ' Each panel's five buttons start again from X 10.
                ax = 0
                SetWidgetRect(5, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 6)

                ax += 1
                SetWidgetRect(6, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 6)

                ax += 1
                SetWidgetRect(7, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 6)

                ax += 1
                SetWidgetRect(8, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 6)

                ax += 1
                SetWidgetRect(9, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 6)

                SetWidgetRect(17, New Rectangle(8, 5, 64, 64), 7)

                ax = 0
                SetWidgetRect(10, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 7)

                ax += 1
                SetWidgetRect(11, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 7)

                ax += 1
                SetWidgetRect(12, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 7)

                ax += 1
                SetWidgetRect(13, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 7)

                ax += 1
                SetWidgetRect(14, New Rectangle(10 + 5 * ax + 32 * ax, 79, 32, 48), 7)

                SetWidgetRect(18, New Rectangle(1, 36, 16, 72), 3)
                SetWidgetRect(19, New Rectangle(182, 36, 16, 72), 3)

                'キャラチェンジ
                SetWidgetRect(20, New Rectangle(70, 128, 40, 14), 3)
                SetWidgetRect(21, New Rectangle(125, 128, 40, 14), 3)
                SetWidgetRect(22, New Rectangle(80, 128, 110, 14), 3)
                SetWidgetRect(23, New Rectangle(141, 17, 53, 12), 3)

                SetWidgetRect(24, New Rectangle(121, 150, 152, 40), 2)
                SetWidgetRect(25, New Rectangle(301, 150, 152, 40), 2)
                SetWidgetRect(26, New Rectangle(400, 450, 152, 40), 2)
                SetWidgetRect(27, New Rectangle(188, 268, 200, 40), 2)
                SetWidgetRect(28, New Rectangle(400, 450, 152, 40), 2)

                ax = 0

                Dim ox As Integer = 0

                ' Stat boxes are 55×50, in columns 62 apart (X 10, 72, 134). The top row is at Y
                ' 16 (widgets 29–31) and the second row at 16 + 50 + 8 = 74 (widgets 32–34).
                Dim basebX As Integer = 10
                Dim basebY As Integer = 16
                Dim width As Integer = 62
                Dim height As Integer = 50

                'HP
                SetWidgetRect(29, New Rectangle(basebX + width * ax, basebY + height * ox, 55, 50), 3)
                ox = 1
                SetWidgetRect(32, New Rectangle(basebX + width * ax, basebY + height * ox + 8, 55, 50), 3)
                ox = 0
                ax += 1

                'AT
                SetWidgetRect(30, New Rectangle(basebX + width * ax, basebY + height * ox, 55, 50), 3)
                ox = 1
                SetWidgetRect(33, New Rectangle(basebX + width * ax, basebY + height * ox + 8, 55, 50), 3)
                ox = 0
                ax += 1

                'MP
                SetWidgetRect(31, New Rectangle(basebX + width * ax, basebY + height * ox, 55, 50), 3)
                ox = 1
                SetWidgetRect(34, New Rectangle(basebX + width * ax, basebY + height * ox + 8, 55, 50), 3)

                ' Only layout 2 stores this copy, so RestoreWidget has an effect only after layout
                ' 2 was built.
                _widgetDefaults = CType(_widgets.Clone(), ScreenRegion())

        End Select

    End Sub

    ''' <summary>
    ''' 指定のコントロールのみ変更
    ''' </summary>
    ''' <param name="index"></param>
    ''' <remarks></remarks>
    Friend Sub RestoreWidget(ByVal index As Integer)
        ' Does nothing before layout 2 has been built or when the two array lengths differ. index
        ' must lie inside the array.
        If _widgetDefaults Is Nothing = False Then
            If _widgets.Length <> _widgetDefaults.Length Then
                Return
            End If
            _widgets(index) = _widgetDefaults(index)
        End If
    End Sub

    ''' <summary>
    ''' コントロールを描画
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="index">コントロール番号</param>
    ''' <param name="text">ボタンの名前
    ''' 文字列がない場合は枠のみ
    ''' </param>
    ''' <remarks></remarks>
    Public Function DrawWidget(ByRef g As Graphics, ByVal index As Integer, ByVal text As String) As Boolean

        'コントロールの基本となるボーダー
        Dim bounds As Rectangle = _widgets(index).GetBounds()

        ' IsPressed decides from the point and value last given to SetTarget. The same result is
        ' returned, so callers can react to a press while drawing.
        Dim pressed As Boolean = _widgets(index).IsPressed(GetTargetPosition(), GetTargetValue())

        Dim alpha As Integer = GetAnimationValue()

        ' Pressed buttons get a white rectangle reaching past the bounds, a darker fill and white
        ' edges. Unpressed buttons get black under a lighter fill, with black edges. Both fills
        ' take their alpha from the pulse value.
        If pressed Then '押している瞬間
            TextEffects.FillRect(g, Color.White, New Rectangle(bounds.X - 1, bounds.Y - 1, bounds.Width + 3, bounds.Height + 3))
            TextEffects.FillRect(g, Color.FromArgb(alpha, 140, 140, 140), bounds)
            ' The four start and end points trace the rectangle's edges: top-left to top-right and
            ' to bottom-left, then bottom-right to top-right and to bottom-left.
            TextEffects.DrawLines(g, New Point() {bounds.Location, bounds.Location, New Point(bounds.Right, bounds.Bottom), New Point(bounds.Right, bounds.Bottom)}, _
                    New Point() {New Point(bounds.Right, bounds.Y), New Point(bounds.X, bounds.Bottom), New Point(bounds.Right, bounds.Y), _
                    New Point(bounds.X, bounds.Bottom)}, _
                    1, Color.White)
        Else

            TextEffects.FillRect(g, Color.Black, bounds)
            TextEffects.FillRect(g, Color.FromArgb(alpha, 180, 180, 180), bounds)
            TextEffects.DrawLines(g, New Point() {bounds.Location, bounds.Location, New Point(bounds.Right, bounds.Bottom), _
                    New Point(bounds.Right, bounds.Bottom)}, _
                      New Point() {New Point(bounds.Right, bounds.Y), New Point(bounds.X, bounds.Bottom), _
                    New Point(bounds.Right, bounds.Y), New Point(bounds.X, bounds.Bottom)}, _
                    1, Color.Black)

        End If

        Dim fontSize As Double
        Dim heightScale As Double
        Dim sizeScale As Double
        Dim textLength As Double
        Dim textFont As Font
        Dim location As Point

        'テキスト描画
        If text.Length > 0 Then
            ' The font size is scaled against the longer side. Example: a 152×40 button with a
            ' text length of 5 from ByteCountShiftJis gives 152 / (40 × 5 / 2) = 1.52, which is
            ' not below 1, so the size is 40 × 0.75 = 30, minus 1 = 29. For an 80×24 button and
            ' length 8, the ratio is 80 / 96 ≈ 0.83, so the size is 24 × 0.83 × 0.75 = 15, minus 1
            ' = 14.
            sizeScale = 0.75
            heightScale = 4 / 3

            textLength = ShiftJisText.ByteCountShiftJis(text)

            If bounds.Width > bounds.Height Then
                fontSize = bounds.Width / (bounds.Height * textLength / 2)
                If fontSize < 1 Then
                    fontSize = bounds.Height * fontSize * sizeScale
                Else
                    fontSize = bounds.Height * sizeScale
                End If
            Else
                fontSize = bounds.Height / (bounds.Width * textLength / 2)
                If fontSize < 1 Then
                    fontSize = bounds.Width * fontSize * sizeScale
                Else
                    fontSize = bounds.Width * sizeScale
                End If
            End If
            fontSize -= 1

            'ボタンの長さに合わせフォントを決定
            If fontSize < 17 Then
                ' Sizes under 17 are drawn bold and larger ones regular, both in the font named
                ' here.
                textFont = New Font("ＭＳ ゴシック", Convert.ToSingle(fontSize), FontStyle.Bold)
            Else
                textFont = New Font("ＭＳ ゴシック", Convert.ToSingle(fontSize), FontStyle.Regular)
            End If

            ' The centring offsets estimate the text width as (size + 0.5) × 4/3 × length / 2 and
            ' its height as (size + 0.5) × 4/3 / 2, and each is nudged left or up by a fraction of
            ' the size. For size 29 and length 5 on 152×40, X = (152 − 98.33) / 2 − 7.63 ≈ 19, and
            ' Y = (40 − 19.67) / 2 − 9.67 = 0.5, which Convert.ToInt32 rounds to the even value 0.
            Dim offsetX As Integer = Convert.ToInt32((bounds.Width - (fontSize + 0.5) * heightScale * textLength / 2) / 2 - fontSize / 3.8)
            Dim offsetY As Integer = Convert.ToInt32((bounds.Height - (fontSize + 0.5) * heightScale / 2) / 2 - fontSize / 3)

            location = New Point(bounds.X + offsetX, bounds.Y + offsetY)

            ' A new Font is created on every call, so it is disposed right after drawing.
            TextEffects.DrawOutlinedText(g, text, textFont, Color.White, location.X, location.Y)
            textFont.Dispose()

        End If

        Return pressed

    End Function

    Friend Sub DrawLabels(ByRef g As Graphics, ByVal labels As String(), ByVal flag As Boolean)

    End Sub

    ''' <summary>
    ''' 全てのエフェクトが止まっているかを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AreAllEffectsFinished() As Boolean
        ' True when no slot in the whole pool is valid, whatever its queue.
        For gx As Integer = 0 To _effectSlots.Length - 1
            If _effectSlots(gx).IsValid() Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Looks only at live slots with effect ids 990, 991 or 992, the ids that DrawUnitEffects draws
    ''' as cached text. Other effects may still be running.
    ''' </summary>
    Friend Function AreMessagesFinished() As Boolean
        For gx As Integer = 0 To _effectSlots.Length - 1
            If _effectSlots(gx).IsValid() Then
                If _effectSlots(gx).GetIndex() = 990 OrElse _effectSlots(gx).GetIndex() = 991 OrElse _effectSlots(gx).GetIndex() = 992 Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' 拠点ゲージの増減エフェクト
    ''' </summary>
    ''' <param name="amount">増減量</param>
    ''' <remarks></remarks>
    Friend Sub ShowGaugeDelta(ByVal amount As Integer)
        ' Queued on queue 4, which only kind 2's Initialize sets up, at (45, 5) with velocity (0,
        ' -100) for 10 frames. The number is padded to three characters, so 25 shows as "＋  25".
        ' An amount of zero queues nothing.
        If amount > 0 Then

            QueueTextEffect(91, "＋ " + amount.ToString().PadLeft(3, " "c), 10, New Point(45, 5), New Point(0, -100), 4)

        ElseIf amount < 0 Then

            QueueTextEffect(92, "－ " + (amount * -1).ToString().PadLeft(3, " "c), 10, New Point(45, 5), New Point(0, -100), 4)

        End If
    End Sub

    ''' <summary>
    ''' HP の増減エフェクト
    ''' </summary>
    ''' <param name="amount">増減量</param>
    ''' <remarks></remarks>
    Friend Sub ShowHpDelta(ByVal amount As Integer)
        ' An amount of zero shows nothing, so a zero drain or heal in ResolveAttacks and
        ' ResolveSingleHit adds no text. This uses queue 4 as well.
        If amount > 0 Then

            ' Padded to 7 characters at X 174, so HP changes line up further to the right.
            QueueTextEffect(91, "＋ " + amount.ToString().PadLeft(7, " "c), 10, New Point(174, 5), New Point(0, -100), 4)

        ElseIf amount < 0 Then

            QueueTextEffect(92, "－ " + (amount * -1).ToString().PadLeft(7, " "c), 10, New Point(174, 5), New Point(0, -100), 4)

        End If
    End Sub

    ''' <summary>
    ''' Cuts every shared GlobalData effect table out of the single Effect.sgi sheet. The origin and
    ''' frame size of each call fix where its strip lies on the sheet. Frame counts here must match
    ''' the durations that callers pass to QueueEffect for the same id.
    ''' </summary>
    Private Sub LoadEffectGraphics()

        Dim bm As System.Drawing.Bitmap = RecordCache.LoadBitmap(System.IO.Path.Combine(GameSettings.ImageFolder, "Effect.sgi"))

        LoadEffectFrames(bm, GlobalData.Effect10Frames, New Point(0, 0), New Size(48, 48), 5)

        ' Example: Effect11Frames starts at X 48 × 5 = 240, and its seven 48×48 frames sit at X
        ' 240, 288, … 528 on row 0, directly after Effect10's five.
        LoadEffectFrames(bm, GlobalData.Effect11Frames, New Point(48 * 5, 0), New Size(48, 48), 7)
        LoadEffectFrames(bm, GlobalData.Effect12Frames, New Point(48 * 12, 0), New Size(48, 48), 7)
        LoadEffectFrames(bm, GlobalData.Effect39Frames, New Point(48 * 19, 0), New Size(48, 48), 8)

        LoadEffectFrames(bm, GlobalData.Effect19Frames, New Point(0, 48 * 3), New Size(48, 48), 9)

        LoadEffectFrames(bm, GlobalData.Effect20Frames, New Point(0, 48), New Size(48, 48), 8)
        LoadEffectFrames(bm, GlobalData.Effect21Frames, New Point(48 * 8, 48), New Size(48, 48), 8)

        LoadEffectFrames(bm, GlobalData.Effect30Frames, New Point(0, 48 * 2), New Size(48, 48), 5)
        LoadEffectFrames(bm, GlobalData.Effect31Frames, New Point(48 * 5, 48 * 2), New Size(48, 48), 5)
        LoadEffectFrames(bm, GlobalData.Effect32Frames, New Point(48 * 10, 48 * 2), New Size(48, 48), 5)
        LoadEffectFrames(bm, GlobalData.Effect33Frames, New Point(48 * 15, 48 * 2), New Size(48, 48), 5)

        LoadEffectFrames(bm, GlobalData.Effect34Frames, New Point(48 * 9, 48 * 3), New Size(48, 48), 7)
        LoadEffectFrames(bm, GlobalData.Effect35Frames, New Point(48 * 16, 48 * 3), New Size(48, 48), 7)

        ' These frames are 120 wide and 240 tall, taller than wide, so they run along X.
        ' Effect100's ten frames start at X 0, 120, 240 and so on, at Y 640.
        LoadEffectFrames(bm, GlobalData.Effect100Frames, New Point(0, 640), New Size(48 * 2 + 24, 48 * 5), 10)
        LoadEffectFrames(bm, GlobalData.Effect101Frames, New Point(48 * 25, 640), New Size(48 * 2 + 24, 48 * 5), 8)

        LoadEffectFrames(bm, GlobalData.Effect102Frames, New Point(0, 48 * 4), New Size(64, 64), 10)

        LoadEffectFrames(bm, GlobalData.Effect120Frames, New Point(64 * 25, 64 * 5), New Size(64, 64), 5)

        LoadEffectFrames(bm, GlobalData.Effect110Frames, New Point(0, 64 * 4), New Size(64, 64), 10)
        LoadEffectFrames(bm, GlobalData.Effect114Frames, New Point(0, 64 * 5), New Size(64, 64), 10)
        LoadEffectFrames(bm, GlobalData.Effect106Frames, New Point(64 * 10, 64 * 5), New Size(64, 64), 15)

        LoadEffectFrames(bm, GlobalData.Effect116Frames, New Point(64 * 13, 64 * 3), New Size(64, 64), 15)

        LoadEffectFrames(bm, GlobalData.Effect125Frames, New Point(64 * 20, 64 * 4), New Size(64, 64), 10)

        LoadEffectFrames(bm, GlobalData.Effect103Frames, New Point(1200, 880), New Size(64, 64), 12)

        LoadEffectFrames(bm, GlobalData.Effect104Frames, New Point(0, 64 * 17 + 32), New Size(64 * 5, 120), 9)
        LoadEffectFrames(bm, GlobalData.Effect105Frames, New Point(64 * 5, 64 * 21 + 16), New Size(64 * 5, 120), 7)

        '文字
        LoadEffectFrames(bm, GlobalData.Effect109Frames, New Point(64 * 5, 64 * 17 + 32), New Size(48, 48), 10)
        LoadEffectFrames(bm, GlobalData.Effect107Frames, New Point(64 * 12 + 32, 64 * 17 + 32), New Size(48, 48), 8)

        LoadEffectFrames(bm, GlobalData.Effect115Frames, New Point(64 * 11, 64 * 18 + 16), New Size(48, 48), 8)

        LoadEffectFrames(bm, GlobalData.Effect111Frames, New Point(64 * 5, 64 * 18 + 16), New Size(48, 48), 8)
        LoadEffectFrames(bm, GlobalData.Effect112Frames, New Point(64 * 5, 1312), New Size(48, 48), 8)
        LoadEffectFrames(bm, GlobalData.Effect113Frames, New Point(64 * 5, 1264), New Size(48, 48), 8)
        LoadEffectFrames(bm, GlobalData.Effect121Frames, New Point(64 * 5, 64 * 19), New Size(48, 48), 13)

        LoadEffectFrames(bm, GlobalData.Effect119Frames, New Point(64 * 10, 64 * 4), New Size(64, 64), 10)
        LoadEffectFrames(bm, GlobalData.Effect117Frames, New Point(0, 64 * 6), New Size(64 * 2, 64 * 2), 15)
        LoadEffectFrames(bm, GlobalData.Effect122Frames, New Point(64 * 22, 64 * 8), New Size(64, 64), 9)

        LoadEffectFrames(bm, GlobalData.Effect123Frames, New Point(0, 880), New Size(64 * 2 - 8, 64 * 4 - 16), 10)
        LoadEffectFrames(bm, GlobalData.Effect124Frames, New Point(0, 64 * 8), New Size(64 * 2, 64 * 2), 11)

    End Sub

    ''' <summary>
    ''' エフェクトグラフィックを作成
    ''' </summary>
    ''' <param name="origin">基点位置</param>
    ''' <param name="frameSize">１コマの大きさ</param>
    ''' <param name="count">読み込むグラフィックの数</param>
    ''' <remarks></remarks>
    Private Sub LoadEffectFrames(ByRef bitmap As Bitmap, ByRef frames() As CachedTexture, ByVal origin As Point, ByVal frameSize As Size, ByVal count As Integer)

        ' frames is ByRef, so the new array replaces the caller's table. Frames run along X
        ' from origin, or down Y when a frame is wider than tall. Effect104Frames (320 × 120)
        ' stacks 9 frames at Y 1120, 1240 and on to 2080.
        ReDim frames(count - 1)

        For i As Integer = 0 To frames.Length - 1

            If frameSize.Width > frameSize.Height Then
                frames(i).BuildTexture(TextEffects.CropBitmap(bitmap, New Rectangle(origin.X, origin.Y + frameSize.Height * i, frameSize.Width, frameSize.Height)))
            Else
                frames(i).BuildTexture(TextEffects.CropBitmap(bitmap, New Rectangle(origin.X + frameSize.Width * i, origin.Y, frameSize.Width, frameSize.Height)))
            End If

        Next

    End Sub

    ''' <summary>
    ''' Resolves one attack by attacker against the monsters on its target tiles. It builds a hit
    ''' list from tile occupants, or heals the attacker's group when nothing is hit and skill 8 is
    ''' usable. It then computes damage with the skill-3 repeat cycle and the multi-hit falloff. For
    ''' each live target it applies damage, status skills, drains and effects, and on a defeat it
    ''' hands out rewards and reverts partners.
    ''' </summary>
    Public Function ResolveAttacks(ByRef tiles As Tile2(,), ByRef attacker As Unit, ByRef characters() As Unit, ByRef state As BattleState, ByRef monsters() As Unit2) As String

        ' An attacker with no target tiles goes on only when it can use skill 8.
        If attacker.GetTargetTiles() Is Nothing OrElse attacker.GetTargetTiles().Length = 0 Then
            If attacker.CanUseSkill(8) = False Then
                Return ""
            End If
        End If

        Dim attackerDefeated As Boolean
        Dim result As String
        Dim damages() As Integer
        Dim hitList As System.Collections.ArrayList
        Dim targetTiles() As Point = attacker.GetTargetTiles()
        ' Lets the loop run zero times for a skill-8 attacker whose GetTargetTiles() is Nothing,
        ' so it can reach the heal branch.
        If targetTiles Is Nothing Then targetTiles = New Point() {}

        hitList = New System.Collections.ArrayList

        ' Which occupants are hit depends on skills 0 and 1. With neither, only the first occupant
        ' of the first occupied tile is hit. With skill 1, with or without skill 0, every occupant
        ' of the first occupied tile is hit. With skill 0 alone, every occupant of every target
        ' tile is hit.
        For i As Integer = 0 To targetTiles.Length - 1

            If tiles(targetTiles(i).X, targetTiles(i).Y).GetOccupants().Count > 0 Then

                For Each occupant As Object In tiles(targetTiles(i).X, targetTiles(i).Y).GetOccupants()
                    ' The damage loop below reads each entry as an Integer index into monsters.
                    hitList.Add(occupant)

                    If attacker.CanUseSkill(1) = False AndAlso attacker.CanUseSkill(0) = False Then
                        Exit For
                    End If

                Next occupant

                If attacker.CanUseSkill(0) = False Then
                    Exit For
                Else
                    If attacker.CanUseSkill(1) Then
                        Exit For
                    End If
                End If
            End If
        Next i

        If hitList.Count <= 0 Then

            ' A miss during a skill-3 run ends the run. The timer becomes the unused part,
            ' GetTotal(3) − GetFatigue(), or 0 when fatigue is not below the total, and fatigue
            ' drops to 0. A total of 3 with fatigue 1 gives a timer of 2.
            If attacker.CanUseSkill(3) AndAlso attacker.GetFatigue() > 0 Then
                If attacker.GetFatigue() < attacker.GetTotal(3) Then
                    attacker.SetTimer(attacker.GetTotal(3) - attacker.GetFatigue())
                Else
                    attacker.SetTimer(0)
                End If
                attacker.SetFatigue(0)
            End If

            If attacker.CanUseSkill(8) Then
                Dim group As Integer
                ' GetSquadSlot() of 5 picks characters 0–4, 6 picks 5–9, and any other value picks
                ' 10–14.
                Select Case attacker.GetSquadSlot()
                    Case 5
                        group = 0
                    Case 6
                        group = 1
                    Case Else
                        group = 2
                End Select

                Dim healed As Boolean = False

                Dim amount As Integer
                ' Members run from 5 × group to 5 × group + 4; for example group 1 covers
                ' characters 5–9. Only deployed members that are not moving and are below max
                ' health are healed.
                For member As Integer = 5 * group To 5 * group + 4
                    If characters(member).IsDeployed() AndAlso characters(member).IsMoving() = False AndAlso characters(member).GetHealth() < characters(member).GetMaxHealth() Then

                        ' The heal per member is (max HP / 100 × t + t) ×
                        ' GetAttackMultiplier() × GetAtpRate(), where t = GetTotal(8). The
                        ' / is floating, so max HP 150 with t 10 and both factors 1 gives 1.5
                        ' × 10 + 10 = 25.
                        amount = System.Convert.ToInt32((characters(member).GetMaxHealth() / 100 * attacker.GetTotal(8) + attacker.GetTotal(8)) * attacker.GetAttackMultiplier() * state.GetAtpRate())
                        characters(member).AdjustHealth(amount, attacker.GetTotal(8))
                        ShowHeal(characters(member), amount)

                        ' The attacker earns GetTotal(8) experience for each member healed, and
                        ' its state is refreshed after every level-up.
                        If attacker.AddExperience(attacker.GetTotal(8)) Then
                            ShowLevelUpUnit(attacker)
                            attacker.UpdateState(state, tiles)
                        End If

                        healed = True
                    End If
                Next member

                ' The animation and the timer reset happen only when at least one member was
                ' healed. Otherwise the attacker keeps its timer.
                If healed Then

                    attacker.SetAnimation(1, 4)

                    attacker.SetTimer(0)

                End If
            End If

            Return ""

        End If

        ' Cuts a skill-3 run short when the attack interval minus 1 is no more than 1 +
        ' GetTotal(3) − GetFatigue(). With interval 3, total 3 and fatigue 1, 2 ≤ 3, so the run
        ' ends. With interval 5 it goes on, because 4 > 3.
        If attacker.CanUseSkill(3) AndAlso attacker.GetFatigue() > 0 AndAlso attacker.ComputeInterval(state) - 1 <= 1 + attacker.GetTotal(3) - attacker.GetFatigue() Then
            attacker.SetFatigue(0)
        End If

        result = ""
        '表示するダメージの計算
        If attacker.CanUseSkill(3) Then
            ' Skill 3 repeats a damage array. The first attack computes it and sets fatigue to
            ' GetTotal(3). Each later attack halves every counter, rounding down, and lowers
            ' fatigue by one. When fatigue reaches 0, the timer is set to GetTotal(3). Total 3
            ' with counters 100 and 41 gives 100/41, then 50/20, 25/10 and 12/5, after which the
            ' next attack computes the array afresh.
            If attacker.GetFatigue() > 0 Then

                attacker.SetFatigue(attacker.GetFatigue() - 1)

                Dim counters() As Integer = attacker.GetCounters()
                For j As Integer = 0 To counters.Length - 1
                    counters(j) = Convert.ToInt32(Floor(counters(j) * 0.5))
                Next j
                attacker.SetCounters(counters)

                If attacker.GetFatigue() = 0 Then
                    attacker.SetTimer(attacker.GetTotal(3) - attacker.GetFatigue())
                End If
            Else
                attacker.SetFatigue(attacker.GetTotal(3))

                attacker.SetCounters(attacker.ComputeDamage(state))
            End If
        Else
            ' Without skill 3, every attack zeroes the timer.
            attacker.SetTimer(0)
        End If

        attackerDefeated = False
        If attacker.CanUseSkill(3) Then
            damages = attacker.GetCounters()
        Else
            damages = attacker.ComputeDamage(state)
        End If

        ' Skill 2 calls HalveStreak once per attack, before any target is processed.
        If attacker.CanUseSkill(2) Then

            attacker.HalveStreak()

        End If

        ' The multi-target falloff applies with skill 0 or 1 while GetTotal(0) + GetTotal(1) is
        ' under 21. Each hit beyond that total + 1 costs 20 %, and each counted hit after the
        ' first costs 2 %; the rate never drops below 1 / hits. Totals summing to 2 with 5 hits
        ' give excess 2 and a rate of 1 − (0.4 + 0.04) = 0.56. A sum of 0 with 10 hits gives 1 −
        ' 1.8, which is clamped to 0.1.
        If attacker.CanUseSkill(0) OrElse attacker.CanUseSkill(1) Then
            If attacker.GetTotal(0) + attacker.GetTotal(1) < 21 Then
                Dim limit As Integer = attacker.GetTotal(0) + attacker.GetTotal(1)
                Dim excess As Integer = hitList.Count - (limit + 1)

                Dim rate As Double
                Dim counted As Integer
                If excess <= 0 Then
                    excess = 0
                    rate = 0
                    counted = hitList.Count
                Else
                    rate = 0.2 * excess
                    counted = hitList.Count - excess
                End If

                Dim spread As Double = 0.02 * (counted - 1)

                rate = 1 - (rate + spread)
                spread = 1 / hitList.Count
                If rate < spread Then
                    '最低値
                    rate = spread
                End If

                ' Truncate drops the fraction, so 100 at a rate of 0.56 becomes 56, and 15 at 0.1
                ' becomes 1.
                For j As Integer = 0 To damages.Length - 1
                    damages(j) = System.Convert.ToInt32(Truncate(damages(j) * rate))
                Next j

            End If
        End If

        For Each index As Integer In hitList

            ' A target that is already dead or at 0 HP is only taken off its tile. No damage,
            ' effect or reward follows.
            If monsters(index).IsAlive() = False OrElse monsters(index).GetHp() <= 0 Then

                tiles(monsters(index).GetColumn(), monsters(index).GetRow()).RemoveOccupant(monsters(index))

            Else

                ' Only the first entry of the hit list may play sounds; all other targets queue
                ' their effects silently.
                If index <> DirectCast(hitList(0), Integer) Then
                    _soundEnabled = False
                Else
                    _soundEnabled = True
                End If

                Dim monsterDefeated As Boolean = False

                Dim offset As Point = New Point((monsters(index).GetAimPoint().X * 100) - (attacker.GetPosX() * 32 + 16), (monsters(index).GetAimPoint().Y * 100) - (attacker.GetPosY() * 32 + 16))

                ' CalculateDamage gives the number to display. It is called before TakeDamage,
                ' which applies the same damages and reports whether the monster fell.
                Dim damage As Integer = monsters(index).CalculateDamage(damages, attacker.GetPosition())

                monsterDefeated = monsters(index).TakeDamage(damages, attacker.GetPosition())

                ' The attacker's swing starts only from pose 0: SetAnimation(2, 8) with skill 0,
                ' otherwise SetAnimation(1, 4).
                If attacker.GetPose() = 0 Then
                    If attacker.CanUseSkill(0) Then
                        attacker.SetAnimation(2, 8)
                    Else
                        attacker.SetAnimation(1, 4)
                    End If
                End If

                ' Skills 4 to 7 each try one status, using GetTotal of the same number. The
                ' matching effect is queued only when the Apply call returns True.
                If attacker.CanUseSkill(4) AndAlso monsters(index).ApplyPoison(attacker.GetTotal(4), attacker.GetSlotId()) Then
                    QueueEffect(111, 0, 8, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                End If

                If attacker.CanUseSkill(5) AndAlso monsters(index).ApplyFragile(attacker.GetTotal(5)) Then
                    QueueEffect(109, 0, 10, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                End If

                If attacker.CanUseSkill(6) AndAlso monsters(index).ApplySlow(attacker.GetTotal(6)) Then
                    QueueEffect(107, 0, 8, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                End If

                If attacker.CanUseSkill(7) AndAlso monsters(index).ApplySeal(attacker.GetTotal(7)) Then
                    QueueEffect(115, 0, 8, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                End If

                ' For skill 11, the amount from ConsumePendingDamage is added with ApplyHeal.
                ' It therefore counts in _hpHealed, not _hpRestored.
                If attacker.CanUseSkill(11) Then

                    Dim drained As Integer = monsters(index).ConsumePendingDamage(Convert.ToInt32(Math.Floor(attacker.GetTotal(11) * state.GetGoldRate())))

                    If drained > 0 Then
                        ApplyHeal(drained)
                        QueueEffect(113, 0, 8, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                        ShowHpDelta(drained)
                    End If
                End If

                ' Skill 12 scales the value by GetGoldRate() after fetching it. A value that
                ' floors to 0 is dropped.
                If attacker.CanUseSkill(12) Then

                    Dim gained As Integer = monsters(index).TakePendingHeal()

                    If gained > 0 Then

                        gained = Convert.ToInt32(Math.Floor(gained * state.GetGoldRate()))

                        If gained > 0 Then
                            ApplyHeal(gained)
                            QueueEffect(112, 0, 8, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                            ShowHpDelta(gained)
                        End If
                    End If
                End If

                ' Weapon kinds 20, 21 and 39 always travel for 5 frames and pass the direction
                ' where other effects pass 0. DrawUnitEffects indexes their 8-frame tables by
                ' GetCategory(), which matches directions 0–7. Other kinds animate for
                ' GetEffectFrames() frames.
                Select Case attacker.GetWeaponKind()
                    Case 20, 21, 39
                        offset = attacker.GetScreenLocation()

                        Dim direction As Integer

                        ' The velocity is the screen gap × 100 split over 5 frames with integer
                        ' division, so over the effect's life it covers the whole gap. An aim
                        ' point of (300, 200) from (140, 280) gives (3200, -1600).
                        offset = New Point(((monsters(index).GetAimPoint().X - offset.X) * 100 \ 5), ((monsters(index).GetAimPoint().Y - offset.Y) * 100 \ 5))

                        '原点を0とした場合の角度取得
                        Dim angle As Double = Math.Atan2(offset.Y, offset.X) * (180 / Math.PI)
                        ' The angle is in degrees, from −180 to 180, with Y growing downward, so
                        ' −90 points up the screen. The first matching Case wins, so a boundary
                        ' goes to the lower direction number; for example −57.5 gives 0. Up is 0,
                        ' right 2, down 4 and left 6. The example velocity (3200, -1600) is about
                        ' −26.6° and gives 2.
                        Select Case angle
                            Case -122.5 To -57.5
                                direction = 0
                            Case -57.5 To -32.5
                                direction = 1
                            Case -32.5 To 32.5
                                direction = 2
                            Case 32.5 To 57.5
                                direction = 3
                            Case 57.5 To 122.5
                                direction = 4
                            Case 122.5 To 147.5
                                direction = 5
                            Case 147.5 To 180, -180 To -147.5
                                direction = 6
                            Case -147.5 To -122.5
                                direction = 7
                            Case Else
                                direction = 0
                        End Select

                        QueueEffect(attacker.GetWeaponKind(), direction, 5, attacker.GetScreenLocation(), offset, 2)

                    Case Else
                        offset = attacker.GetScreenLocation()

                        ' The gap × 100 is divided by GetEffectFrames(), which is also the duration,
                        ' so GetEffectFrames() must not be 0.
                        offset = New Point(((monsters(index).GetAimPoint().X - offset.X) * 100 \ attacker.GetEffectFrames()), ((monsters(index).GetAimPoint().Y - offset.Y) * 100 \ attacker.GetEffectFrames()))

                        QueueEffect(attacker.GetWeaponKind(), 0, attacker.GetEffectFrames(), attacker.GetScreenLocation(), offset, 2)

                End Select

                ' Damage numbers appear only for attackers with positive attack power. A reflected
                ' hit that did not defeat the monster adds the reflect label. Positive damage
                ' shows in white, negative damage in green as its absolute value, and 0 shows Miss
                ' only when nothing was reflected. Numbers are converted to full-width digits.
                If attacker.GetAttackPower() > 0 Then

                    If monsters(index).ReflectedDamage > 0 And monsterDefeated = False Then
                        QueueTextEffect(90, "反射！", 10, monsters(index).GetAimPoint(), New Point(0, -500), 2)
                    End If

                    If damage > 0 Then
                        QueueTextEffect(90, StrConv(damage.ToString(), VbStrConv.Wide, 0), 10, monsters(index).GetAimPoint(), New Point(0, -500), 2)
                    ElseIf damage < 0 Then
                        QueueTextEffect(91, StrConv((-damage).ToString(), VbStrConv.Wide, 0), 10, monsters(index).GetAimPoint(), New Point(0, -500), 2)
                    Else
                        If monsters(index).ReflectedDamage = 0 Then
                            QueueTextEffect(90, StrConv("Miss!", VbStrConv.Wide, 0), 10, monsters(index).GetAimPoint(), New Point(0, -500), 2)
                        End If
                    End If

                End If

                If monsterDefeated Then
                    ' Clears the selection only when the fallen monster is the one selected in
                    ' phase 3. Here the selection is compared with the hit-list index.
                    If _phase = 3 AndAlso _selectedIndex = index Then
                        _phase = 0
                        _selectedIndex = -1
                    End If

                    ' The defeat sprite grows with max HP: below 100 000 it is effect 103 for 12
                    ' frames, below 1 000 000 effect 104 for 9 frames, and otherwise effect 105
                    ' for 7 frames. Each duration matches the frame count loaded for that table.
                    If monsters(index).GetMaxHp() < 100000 Then
                        QueueEffect(103, 0, 12, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                    ElseIf monsters(index).GetMaxHp() < 1000000 Then
                        QueueEffect(104, 0, 9, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                    Else
                        QueueEffect(105, 0, 7, monsters(index).GetAimPoint(), New Point(0, 0), 2)
                    End If

                    tiles(monsters(index).GetColumn(), monsters(index).GetRow()).RemoveOccupant(monsters(index))

                    Dim experience As Integer
                    ' CInt rounds halves to even, so 15 experience at a rate of 1.5 gives 22. AP
                    ' rises by twice the team's share.
                    experience = CInt(monsters(index).GetExperience() * state.GetExpRate())

                    GainAp(experience * 2)

                    If state.GainExperience(experience) Then
                        ' This is recomputed after a team level-up. If GainExperience changes
                        ' GetExpRate, the attacker's share below uses the new value.
                        experience = CInt(monsters(index).GetExperience() * state.GetExpRate())

                        ' The result is a comma-separated list: "COMLVUP" for a team level-up,
                        ' plus the DeathEventLine of each defeated monster whose DeathEventLine is 0 or
                        ' more. An attack with no such events returns an empty string.
                        If result.Length > 0 Then
                            result += ","
                        End If
                        result += "COMLVUP"

                        ShowCommanderLevelUp(state)
                    End If

                    ' The attacker's share is added after the team's, and a level-up refreshes its
                    ' state against the tiles.
                    If attacker.AddExperience(experience) Then
                        ShowLevelUpUnit(attacker)
                        attacker.UpdateState(state, tiles)
                    End If

                    'ドレイン
                    Dim drain As Integer

                    ' Drain on defeat goes through RestoreHp, so it counts in _hpRestored.
                    ' Action points rise by twice the amount.
                    drain = CInt(monsters(index).GetReward() * state.GetGoldRate())
                    ' A reward of 40 at gold rate 1.25 gives a drain of 50, so HP and _hpRestored
                    ' rise by 50 and AP by 100. A drain of 0 shows no text.
                    RestoreHp(drain)

                    GainAp(drain * 2)

                    ShowHpDelta(drain)

                    If monsters(index).DeathEventLine >= 0 Then
                        If result.Length > 0 Then
                            result += ","
                        End If
                        result += monsters(index).DeathEventLine.ToString
                    End If

                    ' A monster with a partner does not stay defeated. A partner effect is queued,
                    ' the monster's data is replaced by its partner's, and it returns to the cell
                    ' it was just removed from, keeping its gauge fraction.
                    If monsters(index)._partnerIndex >= 0 Then

                        QueueEffect(123, 0, 10, monsters(index).GetAimPoint(), New Point(0, 0), 2)

                        Dim cell As Point = monsters(index).GetPosition()
                        ' Read before CopyFrom, because CopyFrom replaces the gauge values. The /
                        ' is floating, so 30 of 120 gives 0.25.
                        Dim gaugeRatio As Double = monsters(index).GetGauge() / monsters(index).GetMaxGauge()

                        Dim previousAction As Integer
                        previousAction = monsters(index).ActionType

                        'もとの値に戻す
                        monsters(index).CopyFrom(Partners(monsters(index)._partnerIndex))

                        ' previousAction and the tile's terrain are joined as text; for example 2
                        ' and 5 give "25". The single-character reads below rely on each being one
                        ' digit.
                        Dim code As String = previousAction & tiles(cell.X, cell.Y).GetTerrain()

                        monsters(index).PlaceAt(cell, code)

                        ' At half gauge or more, the new ActionType is the second character
                        ' (terrain 5 in the example); below half it is the first (the previous
                        ' action, 2).
                        If gaugeRatio >= 1 / 2 Then
                            monsters(index).ActionType = Integer.Parse(code.Substring(1, 1))
                        Else
                            monsters(index).ActionType = Integer.Parse(code.Substring(0, 1))
                        End If

                        ' Keeps the same fraction of the partner's maximum, so 0.25 of 200 gives
                        ' 50. The Double product is converted on assignment.
                        monsters(index)._gauge = monsters(index).GetMaxGauge() * gaugeRatio

                        tiles(cell.X, cell.Y).AddOccupant(monsters(index))
                    End If

                ElseIf monsters(index).ReflectedDamage > 0 Then

                    ' A surviving monster with reflected damage hurts the attacker. The number is
                    ' shown first, and the damage is applied only while the attacker still has
                    ' health.
                    ShowDamage(attacker, monsters(index).ReflectedDamage)

                    If attacker.GetHealth() > 0 Then
                        attacker.ReceiveDamage(monsters(index).ReflectedDamage, 0)

                        ' attackerDefeated keeps DefeatCount to one increment per call, even when
                        ' several targets reflect.
                        If attacker.GetHealth() <= 0 AndAlso attackerDefeated = False Then
                            attackerDefeated = True
                            DefeatCount += 1
                        End If
                    End If

                    ' The reflected projectile mirrors the outgoing one. It starts at the
                    ' monster's aim point and travels toward the attacker, with direction and
                    ' velocity computed the same way from the reversed gap.
                    Select Case attacker.GetWeaponKind()
                        Case 20, 21, 39
                            offset = monsters(index).GetAimPoint()

                            offset = New Point(((attacker.GetScreenLocation().X - offset.X) * 100 \ 5), ((attacker.GetScreenLocation().Y - offset.Y) * 100 \ 5))

                            Dim angle As Double = Math.Atan2(offset.Y, offset.X) * (180 / Math.PI)

                            Dim direction As Integer

                            Select Case angle
                                Case -122.5 To -57.5
                                    direction = 0
                                Case -57.5 To -32.5
                                    direction = 1
                                Case -32.5 To 32.5
                                    direction = 2
                                Case 32.5 To 57.5
                                    direction = 3
                                Case 57.5 To 122.5
                                    direction = 4
                                Case 122.5 To 147.5
                                    direction = 5
                                Case 147.5 To 180, -180 To -147.5
                                    direction = 6
                                Case -147.5 To -122.5
                                    direction = 7
                                Case Else
                                    direction = 0
                            End Select

                            QueueEffect(attacker.GetWeaponKind(), direction, 5, monsters(index).GetAimPoint(), offset, 2)

                        Case Else

                            offset = monsters(index).GetAimPoint()

                            offset = New Point(((attacker.GetScreenLocation().X - offset.X) * 100 \ attacker.GetEffectFrames()), ((attacker.GetScreenLocation().Y - offset.Y) * 100 \ attacker.GetEffectFrames()))

                            QueueEffect(attacker.GetWeaponKind(), 0, attacker.GetEffectFrames(), monsters(index).GetAimPoint(), offset, 2)
                    End Select
                End If
            End If
        Next index

        ' Turns sound back on for later QueueEffect calls, because the loop may end with it off.
        _soundEnabled = True

        Return result
    End Function

    ''' <summary>
    ''' Handles one tick of ongoing damage on a single monster. It shows effect 121 for its 13
    ''' loaded frames and the tick amount. If the tick defeats the monster, it runs the same reward,
    ''' event and partner steps as ResolveAttacks and credits the experience to attacker. It returns
    ''' the same kind of event string.
    ''' </summary>
    Public Function ResolveSingleHit(ByRef tiles As Tile2(,), ByRef attacker As Unit, ByRef state As BattleState, ByRef monster As Unit2) As String

        Dim amount As Integer
        Dim result As String = ""

        QueueEffect(121, 0, 13, monster.GetAimPoint(), New Point(0, 0), 2)

        ' PreviewTickDamage supplies the displayed number before ApplyTickDamage applies the
        ' damage. An amount of 0 or less shows nothing.
        amount = monster.PreviewTickDamage()
        If amount > 0 Then
            QueueTextEffect(90, StrConv(amount.ToString(), VbStrConv.Wide, 0), 10, monster.GetAimPoint(), New Point(0, -200), 2)
        End If

        ' Everything below runs only when ApplyTickDamage returns True, and follows the defeat
        ' path of ResolveAttacks.
        If monster.ApplyTickDamage() Then
            ' Here the selection is compared with GetSlotIndex(), not with a monster index.
            If _phase = 3 AndAlso _selectedIndex = monster.GetSlotIndex() Then
                _phase = 0
                _selectedIndex = -1
            End If

            If monster.GetMaxHp() < 100000 Then
                QueueEffect(103, 0, 12, monster.GetAimPoint(), New Point(0, 0), 2)
            ElseIf monster.GetMaxHp() < 1000000 Then
                QueueEffect(104, 0, 9, monster.GetAimPoint(), New Point(0, 0), 2)
            Else
                QueueEffect(105, 0, 7, monster.GetAimPoint(), New Point(0, 0), 2)
            End If

            tiles(monster.GetColumn(), monster.GetRow()).RemoveOccupant(monster)

            Dim experience As Integer
            experience = CInt(monster.GetExperience() * state.GetExpRate())

            GainAp(experience * 2)

            ' As in ResolveAttacks, a team level-up recomputes the attacker's share and adds
            ' "COMLVUP" to the result.
            If state.GainExperience(experience) Then

                experience = CInt(monster.GetExperience() * state.GetExpRate())

                If result.Length > 0 Then
                    result += ","
                End If
                result += "COMLVUP"

                ShowCommanderLevelUp(state)
            End If

            If attacker.AddExperience(experience) Then
                ShowLevelUpUnit(attacker)
                attacker.UpdateState(state, tiles)
            End If

            Dim drain As Integer
            drain = CInt(monster.GetReward() * state.GetGoldRate())
            RestoreHp(drain)

            GainAp(drain * 2)

            ShowHpDelta(drain)

            If monster.DeathEventLine >= 0 Then
                If result.Length > 0 Then
                    result += ","
                End If
                result += monster.DeathEventLine.ToString
            End If

            ' Partner reversion works as in ResolveAttacks: the gauge fraction is kept, ActionType
            ' is read from the joined code, and the monster is put back on its cell.
            If monster._partnerIndex >= 0 Then

                QueueEffect(123, 0, 10, monster.GetAimPoint(), New Point(0, 0), 2)

                Dim cell As Point = monster.GetPosition()
                Dim gaugeRatio As Double = monster.GetGauge() / monster.GetMaxGauge()

                Dim previousAction As Integer
                previousAction = monster.ActionType

                'もとの値に戻す
                monster.CopyFrom(Partners(monster._partnerIndex))

                Dim code As String = previousAction & tiles(cell.X, cell.Y).GetTerrain()

                monster.PlaceAt(cell, code)

                If gaugeRatio >= 1 / 2 Then
                    monster.ActionType = Integer.Parse(code.Substring(1, 1))
                Else
                    monster.ActionType = Integer.Parse(code.Substring(0, 1))
                End If

                monster._gauge = monster.GetMaxGauge() * gaugeRatio

                tiles(cell.X, cell.Y).AddOccupant(monster)

            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Only slots 5, 6 and 7 are stored; any other slot number is ignored.
    ''' </summary>
    Public Sub SetSlotValue(ByVal slot As Integer, ByVal value As Integer)
        Select Case slot
            Case 5
                _slot5Value = value
            Case 6
                _slot6Value = value
            Case 7
                _slot7Value = value
        End Select
    End Sub

    ''' <summary>
    ''' Any slot other than 5, 6 or 7 matches no Case, so the function returns 0, the Integer
    ''' default.
    ''' </summary>
    Public Function GetSlotValue(ByVal slot As Integer) As Integer
        Select Case slot
            Case 5
                Return _slot5Value
            Case 6
                Return _slot6Value
            Case 7
                Return _slot7Value
        End Select
    End Function

    Public Sub SetPosition(ByVal x As Integer, ByVal y As Integer)
        _position.X = x
        _position.Y = y
    End Sub

    ''' <summary>グリッドから元座標へ設定</summary>
    ''' <param name="point"></param>
    ''' <remarks></remarks>
    Public Sub SetPosition(ByVal point As Point)
        _position.X = point.X
        _position.Y = point.Y
    End Sub

    ''' <summary>
    ''' 元座標を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPosition() As Point
        Return _position
    End Function

    ''' <summary>
    ''' Anchor is the cell where PlaceUnit puts a unit.
    ''' </summary>
    Public Sub SetAnchor(ByVal x As Integer, ByVal y As Integer)
        Anchor.X = x

        Anchor.Y = y
    End Sub

    Public Sub SetAnchor(ByVal point As Point)
        Anchor.X = point.X

        Anchor.Y = point.Y
    End Sub

    ''' <summary>現在座標を返す</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAnchor() As Point
        Return Anchor
    End Function

    ''' <summary>
    ''' 座標の配列にデータ追加
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddMarker(ByVal x As Integer, ByVal y As Integer, ByVal kind As Integer)
        ' Grows Markers by one, copying it each time. Markers must already exist; Initialize
        ' with kind 2 sets it to an empty array.
        Dim count As Integer = Markers.Length

        ReDim Preserve Markers(count)

        Markers(count).CellX = x
        Markers(count).CellY = y
        Markers(count).Kind = kind
    End Sub

    ''' <summary>
    ''' A point is stored as CellX = X and CellY = Y, with Kind 1.
    ''' </summary>
    Public Sub AddMarker(ByVal point As Point)
        Dim count As Integer = Markers.Length

        ReDim Preserve Markers(count)

        Markers(count).CellX = point.X
        Markers(count).CellY = point.Y
        Markers(count).Kind = 1
    End Sub

    ''' <summary>
    ''' Returns the first match. With no match it returns CellX and CellY -1 and Kind
    ''' 0, so callers test CellX for -1.
    ''' </summary>
    Public Function FindMarker(ByVal x As Integer, ByVal y As Integer) As StatusCode
        Dim notFound As StatusCode

        For Each item As StatusCode In Markers
            If item.CellX = x AndAlso item.CellY = y Then
                Return item
            End If
        Next
        '見つからない場合は初期化した値を入れる
        notFound.CellX = -1
        notFound.CellY = -1
        notFound.Kind = 0

        Return notFound
    End Function

    ''' <summary>
    ''' 生命力を設定
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub SetMaxHp(ByVal value As Integer)
        '生命力の総数
        _maxHp = value

        ' Setting the maximum also refills current HP. IsHpConsistent measures every later change
        ' from this starting point.
        _hp = _maxHp
    End Sub

    ''' <summary>
    ''' ドレインなどで回復した場合
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub RestoreHp(ByVal value As Integer)
        ' Counts in _hpRestored, the restored term of the IsHpConsistent equation; ApplyHeal
        ' counts in _hpHealed instead.
        _hp += value
        _hpRestored += value
    End Sub

    ''' <summary>
    ''' Adds to HP and to _hpHealed. ResolveAttacks uses it for skills 11 and 12, keeping those
    ''' gains apart from drains, which RestoreHp counts.
    ''' </summary>
    Public Sub ApplyHeal(ByVal value As Integer)
        _hp += value

        _hpHealed += value

    End Sub

    Public Function IsHpConsistent() As Boolean
        ' Holds when every change went through the HP methods: _hp = _hpRestored + _hpHealed -
        ' _hpSpent + _maxHp. Max 100 with 30 spent, 10 healed and 5 restored gives 85.
        If _hp = _hpRestored + _hpHealed - _hpSpent + _maxHp Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' With HP 85, restored 5, healed 10, spent 30 and max 100, the string starts
    ''' "G:85:5+10-30+100". It goes on with AP gained, AP lost, the gauge over its maximum, and the
    ''' experience passed in.
    ''' </summary>
    Public Function DescribeStatus(ByVal experience As Integer) As String
        Return "G:" + _hp.ToString + ":" + _hpRestored.ToString + "+" + _hpHealed.ToString + "-" + _hpSpent.ToString + "+" + _maxHp.ToString + ",AS:" + _apGained.ToString + ",DP:" + _apLost.ToString + ",Lf:" + _gauge.ToString + "/" + _gaugeMax.ToString + ",Exp:" + experience.ToString

    End Function

    ''' <summary>
    ''' 生命力減少
    ''' </summary>
    ''' <param name="value">減少量</param>
    ''' <remarks></remarks>
    Public Function TryConsumeHp(ByVal value As Integer) As Boolean
        ' All or nothing: a cost above current HP changes nothing and returns False, while a cost
        ' equal to HP leaves 0 and returns True.
        If _hp < value Then
            Return False
        End If
        _hp -= value
        _hpSpent += value

        Return True

    End Function

    Public Function GetHp() As Integer
        Return _hp
    End Function

    ''' <summary>
    ''' Sets AP outright, without recording the change in _apGained or _apLost.
    ''' </summary>
    Public Sub SetAp(ByVal value As Integer)
        _ap = value
    End Sub

    ''' <summary>
    ''' コマンドMPの加算
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub GainAp(ByVal value As Integer)
        ' Counted in _apGained. ResolveAttacks and ResolveSingleHit add twice the experience and
        ' twice the drain.
        _ap += value
        _apGained += value
    End Sub

    ''' <summary>
    ''' コマンドMPの現在値
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAp() As Integer
        Return _ap
    End Function

    Public Function GetApGained() As Integer
        Return _apGained
    End Function

    Public Function GetApLost() As Integer
        Return _apLost
    End Function

    Public Function GetHpRestored() As Integer
        Return _hpRestored
    End Function

    ''' <summary>
    ''' Sets the maximum and refills the current gauge to it.
    ''' </summary>
    Public Sub SetGauge(ByVal value As Integer)
        _gaugeMax = value
        _gauge = _gaugeMax
    End Sub

    ''' <summary>
    ''' 武器MPの減算
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns>武器MPが0になる場合はTrue</returns>
    ''' <remarks></remarks>
    Public Function AdvanceGauge(ByVal value As Integer) As Boolean
        ' Lowers the gauge by value and takes AP in proportion: floor(AP / (2000 − gauge) × √value
        ' × 50), at least 1 and at most the AP left. With AP 1000, a gauge of 1000 after the
        ' subtraction and value 4, the cost is 1000 / 1000 × 2 × 50 = 100.
        _gauge -= value

        Dim amount As Integer = Convert.ToInt32(Math.Floor(((_ap / (2000 - _gauge)) * Math.Sqrt(value) * 50)))
        If amount <= 0 Then
            amount = 1
        End If
        ' Caps the cost at the AP left, which leaves _ap at 0 or above. With _ap at 0, the cost
        ' becomes 0.
        If _ap < amount Then
            amount = _ap
        End If

        _apLost += amount
        _ap -= amount

        ' The gauge is clamped at 0, and True is returned once it is empty.
        If _gauge <= 0 Then
            _gauge = 0
            Return True
        End If
        Return False
    End Function

    Public Function GetGauge() As Integer
        Return _gauge
    End Function

    ''' <summary>
    ''' 武器MPの最大量
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetGaugeMax() As Integer
        Return _gaugeMax
    End Function

    Public Function TickCounter() As Boolean
        _counter -= 1

        ' Returns True on every 10th call. Initialize's reset branch starts the counter at
        ' CounterReset too.
        If _counter <= 0 Then
            _counter = CounterReset
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Calling SetPhase(0) after SetSelectedIndex wipes the selection. Other phase values leave the
    ''' selection, sub-index, sub-phase and class-up flag as they are.
    ''' </summary>
    Public Sub SetPhase(ByVal phase As Integer)

        _phase = phase

        If phase = 0 Then
            _selectedIndex = -1

            _subIndex = 0

            _subPhase = 0

            'フラグを消す
            _classUpOpen = False
        End If

    End Sub

    Public Function GetPhase() As Integer
        Return _phase
    End Function

    Public Sub SetSelectedIndex(ByVal index As Integer)
        _selectedIndex = index
    End Sub

    Public Function GetSelectedIndex() As Integer
        Return _selectedIndex
    End Function

    Public Sub SetSubPhase(ByVal value As Integer)
        _subPhase = value

    End Sub

    Public Function GetSubPhase() As Integer
        Return _subPhase
    End Function

    Public Sub SetSubIndex(ByVal value As Integer)
        _subIndex = value

    End Sub

    Public Function GetSubIndex() As Integer
        Return _subIndex
    End Function

    Public Sub SetClassUpOpen(ByVal value As Boolean)
        _classUpOpen = value
    End Sub

    Public Function IsClassUpOpen() As Boolean
        Return _classUpOpen
    End Function

    Public Function IsMouseOverMap() As Boolean
        Return _mouseOverMap
    End Function

    Public Sub SetMouseOverMap(ByVal value As Boolean)
        _mouseOverMap = value
    End Sub

    ''' <summary>
    ''' Stores the press point and value that DrawWidget passes to IsPressed.
    ''' </summary>
    Public Sub SetTarget(ByVal position As Point, ByVal value As Integer)

        _targetPosition = position

        _targetValue = value

    End Sub

    Public Function GetHoverCell() As Point
        Return _hoverCell
    End Function

    ''' <summary>The map cell under the mouse, which the battle's hover preview draws.</summary>
    Public Sub SetHoverCell(ByVal cell As Point)
        _hoverCell = cell
    End Sub

    Public Function GetTargetPosition() As Point
        Return _targetPosition
    End Function

    Public Function GetTargetValue() As Integer
        Return _targetValue
    End Function

    ''' <summary>
    ''' The arrays are returned and stored by reference, so changes made through them are shared
    ''' with the caller.
    ''' </summary>
    Public Function GetRowsA() As Integer()
        Return _rowsA
    End Function

    Public Function GetRowsB() As Integer()
        Return _rowsB
    End Function

    Public Sub SetRowsA(ByVal rows As Integer())
        _rowsA = rows
    End Sub

    Public Sub SetRowsB(ByVal rows As Integer())
        _rowsB = rows
    End Sub

    ''' <summary>
    ''' Places a copy of template at Anchor. The commander value for the slot in _subPhase (5–7;
    ''' other values set none) is passed first, then CopyFrom runs, the location is set to the
    ''' anchor, the destination tile is locked, the state is refreshed and the stat bonus effect is
    ''' shown.
    ''' </summary>
    Public Sub PlaceUnit(ByRef tiles As Tile2(,), ByRef unit As Unit, ByVal template As Unit, ByRef state As BattleState)

        Select Case _subPhase
            Case 5
                unit.SetCommanderIndex(_slot5Value)
            Case 6
                unit.SetCommanderIndex(_slot6Value)
            Case 7
                unit.SetCommanderIndex(_slot7Value)
        End Select

        unit.CopyFrom(template)

        unit.SetLocation(Anchor, 3)

        ' TryLock marks the tile as held by this unit. TryTargetCell tests that lock, and
        ' CollectTargets finds the unit through it.
        tiles(unit.GetPosX(), unit.GetPosY()).TryLock(unit)

        unit.UpdateState(state, tiles)

        ShowStatBonus(unit)

    End Sub

    ''' <summary>
    ''' Same as PlaceUnit, but with an explicit cell and slot number, and no stat bonus effect.
    ''' </summary>
    Public Sub PlaceUnitAt(ByRef tiles As Tile2(,), ByVal position As Point, ByRef unit As Unit, ByVal template As Unit, ByRef state As BattleState, ByVal slot As Integer)

        Select Case slot
            Case 5
                unit.SetCommanderIndex(_slot5Value)
            Case 6
                unit.SetCommanderIndex(_slot6Value)
            Case 7
                unit.SetCommanderIndex(_slot7Value)
        End Select

        unit.CopyFrom(template)

        unit.SetLocation(position, 3)

        tiles(unit.GetPosX(), unit.GetPosY()).TryLock(unit)

        unit.UpdateState(state, tiles)

    End Sub

    ''' <summary>
    ''' Sends a placed unit to cell (x, y). The cell must be open to it as the drag preview
    ''' shows: revealed, or terrain 6 left by this unit, and not locked. The new cell is locked,
    ''' the old one released and the walk started. A unit still walking, or a cell that cannot
    ''' take it (its own cell too), gives False.
    ''' </summary>
    Public Function TryTargetCell(ByRef unit As Unit, ByRef state As BattleState, ByRef tiles As Tile2(,), ByVal x As Integer, ByVal y As Integer) As Boolean

        If unit.IsMoving() Then
            Return False
        End If

        If Not (tiles(x, y).Placeable OrElse (tiles(x, y).GetTerrain() = 6 AndAlso tiles(x, y).GetSourceId() = unit.GetSlotId())) Then
            Return False
        End If

        ' A unit that is not walking holds the lock of its own cell only, so a locked cell is
        ' either taken by another unit or the one it stands on.
        If tiles(x, y).IsLocked() Then
            Return False
        End If

        ' The old cell is released before the new one is locked. The lock test above has already
        ' shown that the new cell is free, and StartMove receives the tiles after both changes.
        tiles(unit.GetPosX(), unit.GetPosY()).Unlock()
        tiles(x, y).TryLock(unit)
        unit.StartMove(New Point(x, y), tiles)

        Return True

    End Function

    Public Sub ClassUpUnit(ByRef tiles As Tile2(,), ByRef unit As Unit, ByVal newClass As Unit, ByRef state As BattleState)

        ' The experience is read before ChangeClass so the amount added below is the one from
        ' before the class change.
        Dim experience As Integer = unit.GetExperience()

        'クラスチェンジ
        unit.ChangeClass(newClass)

        ShowClassUp(unit)

        ' Unlike the attack code, the state is refreshed before the level-up display here, and it
        ' is refreshed whether or not a level was gained.
        If unit.AddExperience(experience) Then
            unit.UpdateState(state, tiles)

            ShowLevelUpUnit(unit)
        Else
            unit.UpdateState(state, tiles)
        End If

        '見つかればいらないが見つからない場合は登録
        If Array.IndexOf(GlobalData.ActiveSession.UsedUnitNumbers, unit.GetIndex()) = -1 Then

            ' UsedUnitNumbers holds each id once and stays sorted, because an id is appended only
            ' when absent and the whole array is then re-sorted.
            ReDim Preserve GlobalData.ActiveSession.UsedUnitNumbers(GlobalData.ActiveSession.UsedUnitNumbers.Length)
            GlobalData.ActiveSession.UsedUnitNumbers(GlobalData.ActiveSession.UsedUnitNumbers.Length - 1) = unit.GetIndex()
            Array.Sort(GlobalData.ActiveSession.UsedUnitNumbers)

        End If
    End Sub

    Public Sub AssignCommander(ByRef state As BattleState, ByRef slot As Integer)
        state.SetSquadSlot(slot)
        ' Only slots 5–7 are stored by SetSlotValue. _rowsA must have an
        ' entry at _subIndex.
        SetSlotValue(slot, _rowsA(_subIndex))
    End Sub

    ''' <summary>
    ''' Writes into an existing element, so BuildWidgets must already have sized the array.
    ''' </summary>
    Public Sub SetWidgetRect(ByVal index As Integer, ByVal bounds As Rectangle, ByVal style As Integer)

        _widgets(index).SetBounds(bounds)

        _widgets(index).SetStyle(style)

    End Sub

    ''' <summary>
    ''' 指定アイテムの判定位置を返す
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWidgetRect(ByVal index As Integer) As Rectangle
        ' 35 is the widget count of layout 2 (indices 0–34). Outside that range an empty rectangle
        ' is returned.
        If index < 0 OrElse index >= 35 Then
            Return Rectangle.Empty
        End If

        Return _widgets(index).GetBounds()
    End Function

    ''' <summary>
    ''' No range check is made; index must lie inside the current layout's array.
    ''' </summary>
    Public Function TestWidgetHit(ByVal index As Integer, ByVal point As Point) As Boolean

        Return _widgets(index).HitTest(point)

    End Function

    ''' <summary>
    ''' Scans the square of side 2 × range + 1 around center, clipped to the map, and collects the
    ''' source id of every locked tile whose unit is not moving. Range 1 at (0, 0) checks four
    ''' cells. A range of 0 or less returns an empty list. The ids index units directly.
    ''' </summary>
    Public Function CollectTargets(ByVal tiles As Tile2(,), ByVal units As Unit(), ByVal center As Point, ByVal range As Integer, ByVal weakestOnly As Boolean) As ArrayList
        Dim id, best, bestHealth As Integer
        Dim result As New ArrayList

        If range > 0 Then
            For ty As Integer = center.Y - range To center.Y + range
                If ty >= 0 AndAlso ty < tiles.GetLength(1) Then
                    For tx As Integer = center.X - range To center.X + range
                        If tx >= 0 AndAlso tx < tiles.GetLength(0) AndAlso tiles(tx, ty).IsLocked() Then
                            id = tiles(tx, ty).GetSourceId()

                            If units(id).IsMoving() = False Then
                                result.Add(id)
                            End If
                        End If
                    Next tx
                End If
            Next ty

        End If
        ' weakestOnly keeps one unit: the one with the lowest health above 0 among those
        ' without buff 0. On a tie the first one found stays, and if none qualifies the list
        ' comes back empty.
        If weakestOnly AndAlso result.Count > 0 Then
            best = -1
            bestHealth = -1
            For Each candidate As Integer In result
                If units(candidate).GetHealth() > 0 AndAlso units(candidate).HasBuff(0) = False Then
                    If bestHealth = -1 OrElse bestHealth > units(candidate).GetHealth() Then
                        bestHealth = units(candidate).GetHealth()
                        best = candidate
                    End If
                End If
            Next candidate

            result.Clear()
            If best > -1 Then

                result.Add(best)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' タイル上の全てのキャラを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CollectUnitsInRange(ByVal tiles As Tile2(,), ByVal center As Point, ByVal range As Integer) As ArrayList

        Dim ax, ay As Integer

        Dim result As New ArrayList

        ' Same square scan as CollectTargets, but it adds every occupant of every occupied tile
        ' with no filter. A range of 0 or less returns an empty list, so even the centre tile is
        ' not checked.
        If range > 0 Then
            For ay = center.Y - range To center.Y + range
                If ay >= 0 AndAlso ay < tiles.GetLength(1) Then
                    For ax = center.X - range To center.X + range
                        If ax >= 0 AndAlso ax < tiles.GetLength(0) AndAlso tiles(ax, ay).IsOccupied() Then
                            For Each occupant As Object In tiles(ax, ay).GetOccupants()
                                result.Add(occupant)
                            Next occupant
                        End If
                    Next ax
                End If
            Next ay

        End If
        Return result
    End Function

    ''' <summary>
    ''' レベルアップ表示
    ''' </summary>
    ''' <param name="state"></param>
    ''' <remarks></remarks>
    Public Sub ShowCommanderLevelUp(ByVal state As BattleState)

        ' The commander's level-up appears at (84, 50) in the queue given by the state's squad
        ' slot.
        Dim py As New Point(84, 50)

        ' The queue number is state.GetSquadSlot(), which must be one of the queues Initialize set
        ' up, because QueueEffect indexes the queue arrays with it.
        QueueEffect(102, 0, 10, py, New Point(0, 0), state.GetSquadSlot())
        QueueTextEffect(90, "レベルアップ！", 10, py, New Point(0, -200), state.GetSquadSlot())

    End Sub

    ''' <summary>
    ''' レベルアップ表示
    ''' </summary>
    ''' <param name="unit"></param>
    ''' <remarks></remarks>
    Public Sub ShowLevelUpUnit(ByVal unit As Unit)

        Dim lk As Point

        ' A level-up shows in up to three places: on the map at the unit (queue 2), over its panel
        ' button with the small text 900, and in queue 3 for the selected unit.
        QueueEffect(102, 0, 10, unit.GetScreenLocation(), New Point(0, 0), 2)
        QueueTextEffect(90, "レベルアップ！", 10, unit.GetScreenLocation(), New Point(0, -200), 2)

        ' X = (GetSlotId() mod 5) × 37 + 26 is the centre of the member's button in layout 2
        ' (10 + 37 × column + 16), so range 0 gives 26 and range 4 gives 174.
        lk = New Point((unit.GetSlotId() Mod 5) * 37 + 26, 110)

        ' The queue number comes from GetSquadSlot(), so it must be one of the queues Initialize
        ' set up.
        QueueEffect(102, 0, 10, lk, New Point(0, 0), unit.GetSquadSlot())
        QueueTextEffect(900, "レベルアップ！", 10, lk, New Point(0, -200), unit.GetSquadSlot())

        ' The queue-3 copy appears only when this unit is the one selected in phase 2 and the
        ' class-up panel is closed.
        If _selectedIndex = unit.GetSlotId() AndAlso _phase = 2 AndAlso Not _classUpOpen Then
            lk = New Point(70, 100)

            QueueEffect(102, 0, 10, lk, New Point(0, 0), 3)
            QueueTextEffect(90, "レベルアップ！", 10, lk, New Point(0, -200), 3)
        End If

    End Sub

    ''' <summary>
    ''' Damage numbers appear in up to three places: a large red label on the map (92, queue 2), a
    ''' small red one over the member's panel button (921, in the queue from GetSquadSlot), and, for
    ''' the selected unit in phase 2, another large one in queue 3.
    ''' </summary>
    Public Sub ShowDamage(ByVal unit As Unit, ByVal amount As Integer)
        QueueTextEffect(92, "－" + StrConv(amount.ToString(), VbStrConv.Wide, 0), 10, unit.GetScreenLocation(), New Point(0, -200), 2)

        Dim lk As New Point((unit.GetSlotId() Mod 5) * 37 + 26, 110)

        QueueTextEffect(921, "－" + StrConv(amount.ToString(), VbStrConv.Wide, 0), 10, lk, New Point(0, -200), unit.GetSquadSlot())

        If _selectedIndex = unit.GetSlotId() AndAlso _phase = 2 AndAlso Not _classUpOpen Then
            lk = New Point(70, 100)

            QueueTextEffect(92, "－" + StrConv(amount.ToString(), VbStrConv.Wide, 0), 10, lk, New Point(0, -200), 3)
        End If
    End Sub

    ''' <summary>
    ''' Heal effect 116 runs for 15 frames, matching its loaded table. The numbers use the
    ''' light-blue text kinds 93 and 931.
    ''' </summary>
    Public Sub ShowHeal(ByVal unit As Unit, ByVal amount As Integer)
        QueueEffect(116, 0, 15, unit.GetScreenLocation(), New Point(0, 0), 2)

        QueueTextEffect(93, "＋" + StrConv(amount.ToString(), VbStrConv.Wide, 0), 10, unit.GetScreenLocation(), New Point(0, -200), 2)

        Dim lk As New Point((unit.GetSlotId() Mod 5) * 37 + 26, 110)

        QueueTextEffect(931, "＋" + StrConv(amount.ToString(), VbStrConv.Wide, 0), 10, lk, New Point(0, -200), unit.GetSquadSlot())

        If _selectedIndex = unit.GetSlotId() AndAlso _phase = 2 AndAlso Not _classUpOpen Then
            lk = New Point(70, 100)

            QueueTextEffect(93, "＋" + StrConv(amount.ToString(), VbStrConv.Wide, 0), 10, lk, New Point(0, -200), 3)
        End If
    End Sub

    ''' <summary>
    ''' Effect 100 appears on the map, over the panel button, and, for the selected unit in phase 2,
    ''' at (39, 120) in queue 3. Unlike the level-up and damage displays, this copy does not check
    ''' the class-up flag.
    ''' </summary>
    Public Sub ShowStatBonus(ByVal unit As Unit)
        QueueEffect(100, 0, 10, unit.GetScreenLocation(), New Point(0, 0), 2)

        Dim lk As New Point((unit.GetSlotId() Mod 5) * 37 + 26, 110)

        QueueEffect(100, 0, 10, lk, New Point(0, 0), unit.GetSquadSlot())

        If _selectedIndex = unit.GetSlotId() AndAlso _phase = 2 Then
            lk = New Point(39, 120)

            QueueEffect(100, 0, 10, lk, New Point(0, 0), 3)
        End If
    End Sub

    ''' <summary>
    ''' クラスアップ時
    ''' </summary>
    ''' <param name="unit"></param>
    ''' <remarks></remarks>
    Public Sub ShowClassUp(ByVal unit As Unit)

        QueueEffect(101, 0, 8, unit.GetScreenLocation(), New Point(0, 0), 2)

        QueueTextEffect(90, "クラスアップ！", 10, unit.GetScreenLocation(), New Point(0, -200), 2)

        Dim lk As New Point((unit.GetSlotId() Mod 5) * 37 + 26, 110)

        QueueEffect(101, 0, 8, lk, New Point(0, 0), unit.GetSquadSlot())
        QueueTextEffect(900, "クラスアップ！", 10, lk, New Point(0, -200), unit.GetSquadSlot())

        ' The queue-3 sprite goes to (39, 120) as in ShowStatBonus, and the text goes to (70, 100)
        ' as in ShowLevelUpUnit.
        If _selectedIndex = unit.GetSlotId() AndAlso _phase = 2 Then
            lk = New Point(39, 120)

            QueueEffect(101, 0, 8, lk, New Point(0, 0), 3)

            lk = New Point(70, 100)

            QueueTextEffect(90, "クラスアップ！", 10, lk, New Point(0, -200), 3)
        End If
    End Sub

    ''' <summary>
    ''' エフェクト追加
    ''' </summary>
    ''' <param name="effectId">エフェクト番号</param>
    ''' <param name="frame"></param>
    ''' <param name="duration"></param>
    ''' <param name="origin"></param>
    ''' <param name="velocity"></param>
    ''' <param name="queue"></param>
    ''' <remarks></remarks>
    Public Sub QueueEffect(ByVal effectId As Integer, ByVal frame As Integer, ByVal duration As Integer, ByVal origin As Point, ByVal velocity As Point, ByVal queue As Integer)

        ' QueueEffect plays sounds only for queue 2, and only while _soundEnabled is True. The
        ' name is SE_ plus the id padded to three digits, so 20 gives SE_020 and 103 gives SE_103.
        ' A name already in PlayedSounds is not played again.
        If queue = 2 AndAlso _soundEnabled Then
            Dim soundName As String = "SE_" + effectId.ToString.PadLeft(3, "0"c)

            If PlayedSounds.IndexOf(soundName) = -1 Then
                PlayedSounds.Add(soundName)

                AudioPlayer.PlayEffect(soundName)
            End If
        End If

        ' Searches the queue's block from its start up to and including _queueEnd for the first
        ' free slot within the limit. Taking the slot at _queueEnd extends the live range by one.
        ' When every slot up to the limit is busy, the effect is dropped: for queue 5 with
        ' _queueEnd 215, the only new candidate, 215, exceeds the limit of 214.
        For slot As Integer = _queueStart(queue) To _queueEnd(queue)

            If slot <= _queueLimit(queue) AndAlso _effectSlots(slot).IsValid() = False Then

                _effectSlots(slot).Start(effectId, frame, duration, origin, velocity)

                If slot = _queueEnd(queue) Then
                    _queueEnd(queue) += 1
                End If

                Exit For
            End If

        Next

    End Sub

    ''' <summary>
    ''' Same slot search as QueueEffect, but it stores text instead of a frame number and never
    ''' plays a sound.
    ''' </summary>
    Public Sub QueueTextEffect(ByVal effectId As Integer, ByVal text As String, ByVal duration As Integer, ByVal origin As Point, ByVal velocity As Point, ByVal queue As Integer)

        For slot As Integer = _queueStart(queue) To _queueEnd(queue)

            If slot <= _queueLimit(queue) AndAlso _effectSlots(slot).IsValid() = False Then

                _effectSlots(slot).Start(effectId, text, duration, origin, velocity)

                If slot = _queueEnd(queue) Then
                    _queueEnd(queue) += 1
                End If

                Exit For
            End If

        Next

    End Sub

    ''' <summary>
    ''' エフェクトの表示
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DrawUnitEffects(ByRef g As Graphics, ByVal queue As Integer)

        Dim alpha As Integer
        Dim textFont As Font
        Dim screenPoint As Point
        Dim mapPoint As Point
        Dim target As Unit
        Dim monster As Unit2
        Dim top As Integer

        ' Only the live range of the given queue is drawn, in slot order, so later slots paint
        ' over earlier ones.
        For slot As Integer = _queueStart(queue) To _queueEnd(queue) - 1

            If _effectSlots(slot).IsValid() Then

                Select Case _effectSlots(slot).GetIndex()

                    Case 10
                        ' The sprite index is GetCount() - GetFrame(). Each QueueEffect call
                        ' passes the frame count loaded for its table, for example 103 with 12
                        ' for Effect103Frames, which keeps the index inside the table.
                        ' Sprites are centred on the position using frame 0's size.
                        TextEffects.DrawTexture(g, GlobalData.Effect10Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect10Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect10Frames(0).Height \ 2))

                    Case 11
                        TextEffects.DrawTexture(g, GlobalData.Effect11Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect11Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect11Frames(0).Height \ 2))

                    Case 12
                        TextEffects.DrawTexture(g, GlobalData.Effect12Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect12Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect12Frames(0).Height \ 2))

                    Case 39
                        TextEffects.DrawTexture(g, GlobalData.Effect39Frames(_effectSlots(slot).GetCategory()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect39Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect39Frames(0).Height \ 2))

                    Case 19
                        TextEffects.DrawTexture(g, GlobalData.Effect19Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect19Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect19Frames(0).Height \ 2))

                    Case 20
                        TextEffects.DrawTexture(g, GlobalData.Effect20Frames(_effectSlots(slot).GetCategory()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect20Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect20Frames(0).Height \ 2))

                    Case 21
                        TextEffects.DrawTexture(g, GlobalData.Effect21Frames(_effectSlots(slot).GetCategory()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect21Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect21Frames(0).Height \ 2))

                    Case 30
                        TextEffects.DrawTexture(g, GlobalData.Effect30Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect30Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect30Frames(0).Height \ 2))

                    Case 31
                        TextEffects.DrawTexture(g, GlobalData.Effect31Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect31Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect31Frames(0).Height \ 2))

                    Case 32
                        TextEffects.DrawTexture(g, GlobalData.Effect32Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect32Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect32Frames(0).Height \ 2))

                    Case 33
                        TextEffects.DrawTexture(g, GlobalData.Effect33Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect33Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect33Frames(0).Height \ 2))

                    Case 34
                        TextEffects.DrawTexture(g, GlobalData.Effect34Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect34Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect34Frames(0).Height \ 2))

                    Case 35
                        TextEffects.DrawTexture(g, GlobalData.Effect35Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect35Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect35Frames(0).Height \ 2))

                    Case 116
                        TextEffects.DrawTexture(g, GlobalData.Effect116Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect116Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect116Frames(0).Height \ 2 - 5))

                    Case 90
                        ' Text fade: alpha is full while the frame equals the count, and otherwise
                        ' 255 \ count × frame, forced up to 255 above 127. For a count of 10,
                        ' frames 10 to 6 give 255, and frames 5 down to 0 give 125, 100, 75, 50,
                        ' 25 and 0.
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        ' The text ids choose colour and size. 90 is white, 91 green, 92 red and
                        ' 93 light blue at 12 points; the 910/920/930 forms use 8.5 points, and
                        ' 900/911/921/931 use 5. X is pulled left by (length + 1) × 7, 5 or 3
                        ' pixels to match, so a four-character 12-point label at X 100 starts at
                        ' 65.
                        textFont = New Font("ＭＳ ゴシック", 12, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, Color.White), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 7 - 7, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 900
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 5, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, Color.White), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 3 - 3, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 91
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 12, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, 120, 255, 120), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 7 - 7, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 910
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 8.5F, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, 120, 255, 120), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 5 - 5, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 911
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 5, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, 120, 255, 120), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 3 - 3, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 92
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 12, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, 255, 120, 120), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 7 - 7, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 920
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 8.5F, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, 255, 120, 120), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 5 - 5, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 921
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 5, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, 255, 120, 120), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 3 - 3, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 93
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 12, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, GameSettings.LightBlueColor), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 7 - 7, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 930
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 8.5F, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, GameSettings.LightBlueColor), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 5 - 5, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 931
                        If _effectSlots(slot).GetCount() = _effectSlots(slot).GetFrame() Then
                            alpha = 255
                        Else
                            alpha = (255 \ _effectSlots(slot).GetCount()) * _effectSlots(slot).GetFrame()
                        End If

                        If alpha > 127 Then
                            alpha = 255
                        ElseIf alpha < 0 Then
                            alpha = 0
                        End If

                        textFont = New Font("ＭＳ ゴシック", 5, FontStyle.Bold)

                        TextEffects.DrawTwoToneOutlinedText(g, _effectSlots(slot).GetText(), _
                                textFont, _
                                Color.FromArgb(alpha, GameSettings.LightBlueColor), Color.FromArgb(alpha, Color.Black), _
                                _effectSlots(slot).GetPosition().X - _effectSlots(slot).GetText().Length * 3 - 3, _effectSlots(slot).GetPosition().Y)
                        textFont.Dispose()

                    Case 122
                        TextEffects.DrawTexture(g, GlobalData.Effect122Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect122Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect122Frames(0).Height \ 2))

                    ' Effects 100, 101 and 123 are anchored near their bottom edge, 40 pixels
                    ' below the position, instead of being centred. Effect 102 is shifted 14 right
                    ' and 10 up, and 116 and 119 are lifted 5.
                    Case 100
                        TextEffects.DrawTexture(g, GlobalData.Effect100Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect100Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect100Frames(0).Height + 40))

                    Case 101
                        TextEffects.DrawTexture(g, GlobalData.Effect101Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect101Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect101Frames(0).Height + 40))

                    Case 102
                        TextEffects.DrawTexture(g, GlobalData.Effect102Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect102Frames(0).Width \ 2 + 14, _effectSlots(slot).GetPosition().Y - GlobalData.Effect102Frames(0).Height \ 2 - 10))

                    Case 120
                        'フラッシュ
                        TextEffects.DrawTexture(g, GlobalData.Effect120Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect120Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect120Frames(0).Height \ 2))

                    Case 110
                        TextEffects.DrawTexture(g, GlobalData.Effect110Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect110Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect110Frames(0).Height \ 2))

                    Case 114
                        TextEffects.DrawTexture(g, GlobalData.Effect114Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect114Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect114Frames(0).Height \ 2))

                    Case 125
                        TextEffects.DrawTexture(g, GlobalData.Effect125Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect125Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect125Frames(0).Height \ 2))

                    Case 106
                        TextEffects.DrawTexture(g, GlobalData.Effect106Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect106Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect106Frames(0).Height \ 2))

                    Case 103
                        TextEffects.DrawTexture(g, GlobalData.Effect103Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect103Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect103Frames(0).Height \ 2))

                    Case 104
                        TextEffects.DrawTexture(g, GlobalData.Effect104Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect104Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect104Frames(0).Height \ 2))

                    Case 105
                        TextEffects.DrawTexture(g, GlobalData.Effect105Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect105Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect105Frames(0).Height \ 2))

                    Case 109
                        TextEffects.DrawTexture(g, GlobalData.Effect109Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect109Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect109Frames(0).Height \ 2))

                    Case 107
                        TextEffects.DrawTexture(g, GlobalData.Effect107Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect107Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect107Frames(0).Height \ 2))

                    Case 115
                        TextEffects.DrawTexture(g, GlobalData.Effect115Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect115Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect115Frames(0).Height \ 2))

                    Case 111
                        TextEffects.DrawTexture(g, GlobalData.Effect111Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect111Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect111Frames(0).Height \ 2))

                    Case 112
                        TextEffects.DrawTexture(g, GlobalData.Effect112Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect112Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect112Frames(0).Height \ 2))

                    Case 113
                        TextEffects.DrawTexture(g, GlobalData.Effect113Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect113Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect113Frames(0).Height \ 2))

                    Case 121
                        TextEffects.DrawTexture(g, GlobalData.Effect121Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect121Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect121Frames(0).Height \ 2))

                    Case 117
                        TextEffects.DrawTexture(g, GlobalData.Effect117Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect117Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect117Frames(0).Height \ 2))

                    Case 119
                        TextEffects.DrawTexture(g, GlobalData.Effect119Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect119Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect119Frames(0).Height \ 2 - 5))

                    Case 123
                        TextEffects.DrawTexture(g, GlobalData.Effect123Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect123Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect123Frames(0).Height + 40))

                    Case 124
                        TextEffects.DrawTexture(g, GlobalData.Effect124Frames(_effectSlots(slot).GetCount() - _effectSlots(slot).GetFrame()), New Point(_effectSlots(slot).GetPosition().X - GlobalData.Effect124Frames(0).Width \ 2, _effectSlots(slot).GetPosition().Y - GlobalData.Effect124Frames(0).Height \ 2))

                        '3点リーダー
                    Case 990
                        ' The cached text is drawn with its top-left corner at the stored
                        ' position, without centring.
                        TextEffects.DrawCached(g, _effectSlots(slot).GetText(), New Point(_effectSlots(slot).GetPosition().X, _effectSlots(slot).GetPosition().Y))

                    Case 991
                        ' For 991 the position's X is an index into Characters. The label
                        ' follows the character while it is not finished. Otherwise it is
                        ' placed from the grid position, GetMoveDirX(), GetMoveDirY() and GetMoveDistance().
                        If Characters(_effectSlots(slot).GetPosition().X).IsDeployed() Then
                            If Characters(_effectSlots(slot).GetPosition().X).IsMoving() = False Then

                                ' A standing character's text sits 6 pixels right of and 81 up
                                ' from its screen location. A moving one is placed from grid × 32
                                ' plus the move offset, 22 right and 65 up.
                                screenPoint = Characters(_effectSlots(slot).GetPosition().X).GetScreenLocation()

                                TextEffects.DrawCached(g, _effectSlots(slot).GetText(), New Point(screenPoint.X + 22 - 16, screenPoint.Y - 57 - 24))

                            Else

                                target = Characters(_effectSlots(slot).GetPosition().X)

                                mapPoint.X = CInt(target.GetPosX() * 32 + target.GetMoveDirX() * target.GetMoveDistance())
                                mapPoint.Y = CInt(target.GetPosY() * 32 + target.GetMoveDirY() * target.GetMoveDistance())

                                TextEffects.DrawCached(g, _effectSlots(slot).GetText(), New Point(mapPoint.X + 22, mapPoint.Y - 57 - 8))

                            End If
                        End If

                    Case 992

                        ' For 992 the position's X indexes Monsters, and its Y must equal the
                        ' monster's GetWaveNo(); otherwise nothing is drawn.
                        monster = Monsters(_effectSlots(slot).GetPosition().X)

                        If monster.IsAlive() Then
                            If monster.GetWaveNo() = _effectSlots(slot).GetPosition().Y Then

                                screenPoint = monster.GetAimPoint()

                                ' The text is raised by a 57-pixel offset plus half the monster's
                                ' footprint height and clamped at Y −12 so it stays near the top
                                ' edge. An aim Y of 40 with a footprint height of 64 gives 40 − 57
                                ' − 32 = −49, which is clamped to −12.
                                top = screenPoint.Y - 57 - System.Convert.ToInt32(monster.Footprint.Height / 2)

                                If top < -12 Then
                                    top = -12
                                End If

                                TextEffects.DrawCached(g, _effectSlots(slot).GetText(), New Point(monster.GetAimPoint().X + 22 - 16, top))
                            End If

                        End If

                End Select

            End If
        Next

    End Sub

    ''' <summary>
    ''' ターン開始時での戦闘時エフェクトの更新と削除処理
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CompactQueues()

        ' Steps every live effect by one frame and trims free slots from the top of each queue's
        ' live range. Kind 2 processes queues 2, 5, 6, 7, 4 and 3; the blocks do not overlap, so
        ' the order makes no difference. Other kinds process queue 2 only.
        Dim queues() As Integer
        Dim slot As Integer

        If _kind = 2 Then
            Dim battleQueues(5) As Integer

            battleQueues(0) = 2
            battleQueues(1) = 5
            battleQueues(2) = 6
            battleQueues(3) = 7
            battleQueues(4) = 4
            battleQueues(5) = 3

            queues = battleQueues
        Else
            Dim defaultQueues(0) As Int32
            defaultQueues(0) = 2
            queues = defaultQueues
        End If

        For Each queue As Integer In queues

            ' The For bound is evaluated once on entry and the walk goes upward, so only the
            ' top slot can be trimmed per call. A run of three free slots at the top takes
            ' three calls to remove. StepFrame steps each live effect by one frame; one whose
            ' last frame has passed is unused from then on, and trimmed too if it is the top slot.
            For slot = _queueStart(queue) To _queueEnd(queue) - 1
                If _effectSlots(slot).IsValid() Then
                    If _effectSlots(slot).StepFrame() = False Then
                        If slot = _queueEnd(queue) - 1 Then
                            _queueEnd(queue) -= 1
                        End If
                    End If
                Else
                    If slot = _queueEnd(queue) - 1 Then
                        _queueEnd(queue) -= 1
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' タイルの状態の更新
    ''' </summary>
    ''' <remarks>毎フレーム行われる</remarks>
    Public Sub AdvanceFrame()
        ' Each call also advances the global tick and sweeps the stale TextEffects cache, so one call
        ' is one frame for them too.
        GlobalData.FrameTicks += 1
        TextEffects.DropStaleCache()
        'パレット番号
        _frameCounter += 1
        ' Counts 0 to 255. Since wave multiplies it by 4 modulo 256, the pulse repeats every 64
        ' frames within that cycle.
        If _frameCounter > 255 Then
            _frameCounter = 0
        End If

        Dim value As Integer
        Dim wave As Integer = (_frameCounter * 4) Mod 256

        ' Triangle wave: a wave below 128 gives 48 + wave (rising), and 128 or more gives 176 −
        ' (wave − 128) (falling). A counter of 10 gives wave 40 and value 88; a counter of 40
        ' gives wave 160 and value 144.
        value = wave Mod 128
        If wave >= 128 Then
            value = 176 - value
        Else
            value = 48 + value
        End If

        _animationValue = value

    End Sub

    ''' <summary>
    ''' 音を鳴らす場合は常にこれ
    ''' </summary>
    ''' <param name="level"></param>
    ''' <remarks></remarks>
    Public Sub PlayHitSound(ByVal level As Integer)

        ' Level 0 stops the shake at once and plays nothing.
        If level = 0 Then
            ShakeStrength = 0
            Return
        End If

        ' A stronger hit raises an ongoing shake, but a weaker one does not lower it: strength 3
        ' stays 3 for level 2 and becomes 5 for level 5. Without an ongoing shake (0 or below),
        ' the level is taken as given.
        If IsShaking() Then

            If ShakeStrength < level Then

                ShakeStrength = level

            End If

        Else

            ShakeStrength = level

        End If

        ' The hit sound SE_999 goes through PlayedSounds, so it is skipped once its name is in the
        ' list.
        Dim soundName As String = "SE_" + 999.ToString()

        If PlayedSounds.IndexOf(soundName) = -1 Then
            PlayedSounds.Add(soundName)

            AudioPlayer.PlayEffect(soundName)
        End If

    End Sub

    Public Function IsShaking() As Boolean
        If ShakeStrength > 0 Then
            Return True
        Else
            Return False

        End If
    End Function

    Public Function TickShake() As Boolean
        ' Returns True only on the step that reaches 0, then parks the value at -1. Further
        ' calls keep lowering it, and IsShaking stays False for any value of 0 or less.
        ShakeStrength -= 1

        If ShakeStrength = 0 Then

            ShakeStrength = -1

            Return True

        End If
        Return False
    End Function

    Public Function GetShakeOffset() As Point
        ' Random.Next excludes its upper bound, so strength 3 gives offsets from −3 to 2 on each
        ' axis, and strength 0 gives (0, 0).
        Return New Point(Random.Next(-ShakeStrength, ShakeStrength), Random.Next(-ShakeStrength, ShakeStrength))
    End Function

#End Region

End Structure
