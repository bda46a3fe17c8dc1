''' <summary>
''' Plays back scripted events one statement at a time against a clock the caller supplies. AddLine
''' stores raw lines, LoadLine splits one of them on commas into statements, and TryGetNextEvent is
''' then polled with each time value. Each poll applies any W and D settings statements, stops at
''' the next event statement and leaves its details in the public fields for the caller to read.
''' EndPlayback returns the player to idle after the last statement or after a bad index. Because
''' this is a structure, calls must be made on the stored variable: a copy advances only itself,
''' though it shares the same _lines list.
''' </summary>
Friend Structure EventScript
    Private _nextStepTime As Long
    Private _stepWait As Integer
    Public _delayTime As Integer
    Public _effectQueue As Integer
    Public _unitId As Integer
    Public _amount As Integer
    Public _text As String
    Public _eventType As String
    Private _lineIndex As Integer
    Private _statementIndex As Integer
    Private _busyUntil As Long
    Private _lastCommand As String
    Private _lines As ArrayList
    Public _statements() As String

    ''' <summary>
    ''' Returns True only when an event statement was accepted on this call. It returns False when
    ''' nothing is due, when a repeated command is still running, or when the script has ended. _nextStepTime =
    ''' 0 means the next step is due now. Otherwise the step fires only when the time passed in
    ''' equals _nextStepTime exactly, so the caller must pass every time value without skipping.
    ''' </summary>
    Public Function TryGetNextEvent(ByVal 現在の時間 As Long, ByRef 現在の設定 As GameSettings2) As Boolean
        ' _statements is Nothing before LoadLine and after EndPlayback, so an idle player returns
        ' False here.
        If _statements IsNot Nothing AndAlso _statements.Length > 0 Then
            '次に表示する段階になった
            If _nextStepTime = 0 OrElse _nextStepTime = 現在の時間 Then
                'うつわを初期化
                _unitId = -1
                _effectQueue = -1
                _amount = 0
                _text = ""
                _eventType = ""

                ' Each pass looks at one statement. W, D and any statement that does not match or
                ' parse fall through to the increment below, and the loop tries the next one. An
                ' accepted event leaves through Exit Do with _statementIndex still on it.
                Do
                    '1行ずつ解析してコマンドの受け入れ
                    If _statementIndex < _statements.Length Then
                        '文字を区切る
                        Dim 文字() As String = Split(_statements(_statementIndex), ":")
                        If 文字(0).CompareTo("W") = 0 Then
                            If Integer.TryParse(文字(1), _stepWait) Then
                                ' W sets the wait between events at three time units per written
                                ' unit, so "W:10" gives 30; a non-numeric value gives 60.
                                _stepWait *= 3
                            Else
                                _stepWait = 60
                            End If
                        ElseIf 文字(0).CompareTo("D") = 0 Then
                            If Integer.TryParse(文字(1), _delayTime) Then
                                ' D sets the base busy time used by the repeat check: "D:20" gives
                                ' 60, and a non-numeric value gives 90.
                                _delayTime *= 3
                            Else
                                _delayTime = 90
                            End If
                        ElseIf 文字.Length = 4 Then
                            If 文字(0).CompareTo("Com") = 0 Then
                                'コマンドが同じならかぶり早い時間だけを処理
                                If _lastCommand.CompareTo(文字(0) & 文字(1)) = 0 AndAlso 現在の時間 < _busyUntil Then
                                    ' A repeat of the same command while still busy does not
                                    ' advance _statementIndex. The step is rescheduled to exactly
                                    ' _busyUntil, when the same statement is tried again.
                                    _nextStepTime = _busyUntil
                                    Return False
                                Else
                                    _eventType = "Com"
                                    If Integer.TryParse(文字(1), _unitId) Then
                                        Dim l As Integer = 0
                                        ' The unit must be one of TeamComrades(0) to (2), and its
                                        ' position picks queue 5, 6 or 7. If unit 12 is
                                        ' TeamComrades(1), the queue is 6. A unit not found there
                                        ' skips the statement.
                                        While l <= 2
                                            If _unitId = 現在の設定.TeamComrades(l) Then
                                                If l = 0 Then
                                                    _effectQueue = 5
                                                ElseIf l = 1 Then
                                                    _effectQueue = 6
                                                ElseIf l = 2 Then
                                                    _effectQueue = 7
                                                End If
                                                If Integer.TryParse(文字(2), _amount) = False Then
                                                    _amount = 0
                                                End If
                                                _text = 文字(3)
                                                _lastCommand = 文字(0) & 文字(1)
                                                ' The busy time is the delay plus three quarters of
                                                ' it for each "+" in the text. With _delayTime 60
                                                ' and text "a+b+c", Split gives 3 parts, so 60 +
                                                ' CInt(2 x 60 x 0.75) = 150, and at time 100
                                                ' _busyUntil is 250. CInt rounds halves to even.
                                                _busyUntil = 現在の時間 + _delayTime + CInt((Split(文字(3), "+").Length - 1) * _delayTime * 0.75)
                                                Exit Do
                                            End If
                                            l += 1
                                        End While
                                    End If
                                End If
                            ElseIf 文字(0).CompareTo("Message") = 0 Then
                                'コマンドが同じならかぶり早い時間だけを処理
                                If _lastCommand.CompareTo(文字(0) & 文字(1) & 文字(2)) = 0 AndAlso 現在の時間 < _busyUntil Then
                                    _nextStepTime = _busyUntil
                                    Return False
                                Else
                                    _eventType = "Message"
                                    If Integer.TryParse(文字(1), _unitId) AndAlso Integer.TryParse(文字(2), _amount) Then
                                        _text = 文字(3)
                                        ' The Message key includes the amount, so the same unit
                                        ' with a different amount is not treated as a repeat.
                                        _lastCommand = 文字(0) & 文字(1) & 文字(2)
                                        _busyUntil = 現在の時間 + _delayTime + CInt((Split(文字(3), "+").Length - 1) * _delayTime * 0.75)
                                        Exit Do
                                    End If
                                End If
                            End If
                        ElseIf 文字.Length = 3 Then
                            If 文字(0).CompareTo("Unit") = 0 Then
                                'コマンドが同じならかぶり早い時間だけを処理
                                If _lastCommand.CompareTo(文字(0) & 文字(1)) = 0 AndAlso 現在の時間 < _busyUntil Then
                                    _nextStepTime = _busyUntil
                                    Return False
                                Else
                                    _eventType = "Unit"
                                    If Integer.TryParse(文字(1), _unitId) Then
                                        _text = 文字(2)
                                        _lastCommand = 文字(0) & 文字(1)
                                        ' Unit and Enemy carry their text in the third field, so
                                        ' the busy time counts the "+" signs in 文字(2).
                                        _busyUntil = 現在の時間 + _delayTime + CInt((Split(文字(2), "+").Length - 1) * _delayTime * 0.75)
                                        Exit Do
                                    End If
                                End If
                            ElseIf 文字(0).CompareTo("Enemy") = 0 Then
                                'コマンドが同じならかぶり早い時間だけを処理
                                If _lastCommand.CompareTo(文字(0) & 文字(1)) = 0 AndAlso 現在の時間 < _busyUntil Then
                                    _nextStepTime = _busyUntil
                                    Return False
                                Else
                                    _eventType = "Enemy"

                                    If Integer.TryParse(文字(1), _unitId) Then
                                        _text = 文字(2)
                                        _lastCommand = 文字(0) & 文字(1)
                                        _busyUntil = 現在の時間 + _delayTime + CInt((Split(文字(2), "+").Length - 1) * _delayTime * 0.75)
                                        Exit Do
                                    End If
                                End If
                            End If
                        ElseIf 文字.Length = 2 Then
                            ' Two-field events carry their single number in _unitId; a non-numeric
                            ' number skips the statement.
                            If 文字(0).CompareTo("Quake") = 0 Then
                                _eventType = "Quake"
                                If Integer.TryParse(文字(1), _unitId) Then
                                    Exit Do
                                End If

                            ElseIf 文字(0).CompareTo("EnemyReborn") = 0 Then
                                _eventType = "EnemyReborn"
                                If Integer.TryParse(文字(1), _unitId) Then
                                    Exit Do
                                End If
                            ElseIf 文字(0).CompareTo("EnemyRebornAll") = 0 Then
                                _eventType = "EnemyRebornAll"
                                If Integer.TryParse(文字(1), _unitId) Then
                                    Exit Do
                                End If
                            ElseIf 文字(0).CompareTo("EnemyKillAll") = 0 Then
                                _eventType = "EnemyKillAll"
                                If Integer.TryParse(文字(1), _unitId) Then
                                    Exit Do
                                End If
                            ElseIf 文字(0).CompareTo("WaveEnd") = 0 Then
                                _eventType = "WaveEnd"
                                If Integer.TryParse(文字(1), _unitId) Then
                                    Exit Do
                                End If
                            ElseIf 文字(0).CompareTo("H") = 0 Then
                                _eventType = "H"
                                If Integer.TryParse(文字(1), _unitId) Then
                                    Exit Do
                                End If
                            End If
                        Else
                            ' This branch takes one field, or five or more. Only these exact
                            ' markers are accepted, with no number, and anything else is skipped.
                            If 文字(0).CompareTo("↑TeamBUnit") = 0 Then
                                _eventType = "↑TeamBUnit"
                                Exit Do
                            ElseIf 文字(0).CompareTo("↓Base") = 0 Then
                                _eventType = "↓Base"
                                Exit Do
                            ElseIf 文字(0).CompareTo("↓Guild") = 0 Then
                                _eventType = "↓Guild"
                                Exit Do
                            ElseIf 文字(0).CompareTo("↓EnemyRoad") = 0 Then
                                _eventType = "↓EnemyRoad"
                                Exit Do
                            End If
                        End If
                        ' Reached only when the statement was not accepted as an event.
                        _statementIndex += 1
                    Else
                        ' The loop ran past the last statement without accepting an event.
                        Me.EndPlayback()
                        Return False
                    End If
                Loop
                ' Steps past the accepted event so that the next due call starts after it.
                _statementIndex += 1
                ' EndPlayback leaves the output fields alone, so the caller still reads this last
                ' event after True, and the next call returns False.
                If _statementIndex >= _statements.Length Then
                    '最後の元素を実行した
                    Me.EndPlayback()
                Else
                    ' Because a step fires only on an exact match, at time 100 with a wait of 30
                    ' the next event comes only when 130 is passed in.
                    _nextStepTime = 現在の時間 + _stepWait
                End If
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the player to idle. Clearing _statements makes TryGetNextEvent return False until
    ''' LoadLine is called. The stored lines in _lines are kept.
    ''' </summary>
    Private Sub EndPlayback()
        ' Creating the list here lets AddLine append right after EndPlayback runs on a fresh
        ' structure.
        If Me._lines Is Nothing Then
            Me._lines = New ArrayList
        End If
        Me._nextStepTime = 0
        ' A value of -1 in both indexes marks that no line is loaded.
        Me._lineIndex = -1
        Me._statementIndex = -1
        ' TryGetNextEvent calls CompareTo on _lastCommand, so it must not be Nothing. Empty means
        ' the next Com, Message, Unit or Enemy event is not treated as a repeat.
        Me._lastCommand = ""
        Me._busyUntil = 0
        Me._statements = Nothing
    End Sub
    ''' <summary>
    ''' Lines are stored in order and later chosen by index in LoadLine. The first line also sets the
    ''' player to idle, so the repeat check starts from an empty command.
    ''' </summary>
    Public Sub AddLine(ByVal 追加 As String)
        If Me._lines Is Nothing Then
            Me.EndPlayback()
        End If
        Me._lines.Add(追加)
    End Sub
    '既存の行動から行動描画内容を構築する
    Public Sub LoadLine(ByVal インデックス As Integer)
        ' An index outside 0 to Count - 1, or a missing list, stops playback instead of loading a
        ' line.
        If Me._lines IsNot Nothing AndAlso インデックス < Me._lines.Count AndAlso インデックス >= 0 Then
            Me._statements = Split(DirectCast(_lines(インデックス), String), ",")
            Me._lineIndex = インデックス
            ' _nextStepTime, _lastCommand and _busyUntil are not reset here. After EndPlayback
            ' they are 0 and empty, so the first statement is due on the next call.
            Me._statementIndex = 0
            ' Wait 30 and delay 60 are restored on every load, so W and D from an earlier line do
            ' not carry over.
            Me._stepWait = 30
            Me._delayTime = 60
        Else
            Me.EndPlayback()
        End If
    End Sub

End Structure
