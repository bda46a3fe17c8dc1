''' <summary>
''' Gathers the game's fixed values in one module: file extensions and prefixes, INI section names,
''' numeric codes for states, teams, phases and directions, weapon entries, and encryption strings.
''' It also holds shared Public variables for folder and file paths, text encoding, colours and the
''' version label. Because it is a Module, every member is shared and reachable by bare name
''' anywhere in the project. The path variables are built from Application.StartupPath in
''' declaration order, and the setting, map, commander, unit, ranking and file-list paths each read
''' DataFolder, so DataFolder must stay declared above them. If it were moved below, Path.Combine
''' would receive Nothing and throw ArgumentNullException. These variables are mutable, so a change
''' made anywhere is seen by all readers.
''' </summary>
Module GameSettings
    ''' <summary>
    ''' The extension constants include their leading dot, so a file name is built as base plus
    ''' extension with no separator added. FileListPath further down ends in ".sgfx", which is not
    ''' this value.
    ''' </summary>
    Public Const DataFileExtension As String = ".sgf" '暗号化INIデータの拡張子
    Public Const IniFileExtension As String = ".ini"
    Public Const ImageFileExtension As String = ".sgi" '暗号化画像の拡張子
    Public Const SoundFileExtension As String = ".sgs" '効果音・BGMの拡張子
    Public Const SoundEffectPrefix As String = "SE_"
    Public Const MusicPrefix As String = "BGM_"
    Public Const DefaultFontName As String = "ＭＳ ゴシック"
    ''' <summary>
    ''' Fields are zero-padded, largest first, on a 24-hour clock, so every stamp is exactly 14
    ''' digits and ordinal string order matches chronological order.
    ''' </summary>
    Public Const TimestampFormat As String = "yyyyMMddHHmmss"
    '共通設定ファイルセクション名
    Public Const CommonSettingKey As String = "CommonSetting" '全体的な設定 セクション
    ''' <summary>
    ''' Section names are matched as literal text in the data files, so renaming a constant's value
    ''' breaks lookups in files already written.
    ''' </summary>
    Public Const ConfigSectionKey As String = "Config" '各種設定 セクション(.bat ファイル等)
    'ランキングファイルセクション名
    Public Const RankingSectionKey As String = "RankingName" 'ランキング名 セクション
    Public Const RankingCodeKey As String = "RankingKeyCode" 'キーコード セクション
    'ファイルリストセクション名
    Public Const UnlockedStagesKey As String = "UnLockStages"
    Public Const ClearedStagesKey As String = "ClearStages"
    Public Const TeamListKey As String = "TeamComList"
    Public Const FidelityListKey As String = "UnitFidelityList"
    Public Const UseUnitNoKey As String = "UseUnitNo"

    Public Const MaxFunds As Integer = 1000
    Public Const SecondsPerMinute As Integer = 60
    Public Const MaxRetries As Integer = 5

    Public Const EnemyTeamName As String = "Enemy"
    Public Const DefaultTurnLimit As Integer = 30

    ''' <summary>
    ''' State codes run 1 through 7 with no 0, so an Integer left at its default value matches none
    ''' of them.
    ''' </summary>
    Public Const StatePaused As Integer = 1
    Public Const StateBattle As Integer = 2
    Public Const StateVictory As Integer = 3
    Public Const StateDefeat As Integer = 4
    Public Const StateRetreat As Integer = 5
    Public Const StateEvent As Integer = 6
    Public Const StateExit As Integer = 7
    'TeamNo
    Public Const TeamPlayer As Integer = 0
    Public Const TeamAlly As Integer = 1
    Public Const TeamNeutral As Integer = 2
    Public Const TeamEnemyA As Integer = 3
    Public Const TeamEnemyB As Integer = 4
    Public Const TeamEnemyC As Integer = 5
    Public Const TeamEnemyD As Integer = 6

    Public Const PlayerLimitA As Integer = 20
    Public Const PlayerLimitB As Integer = 21
    '音楽音量
    Public Const ModeEasy As Integer = 1
    Public Const ModeNormal As Integer = 2
    Public Const ModeHard As Integer = 3
    '音楽セット積み上げ
    Public Const ClassSoldier As Integer = 11
    Public Const ClassMage As Integer = 12
    '勝利数適用
    Public Const MaxSlots As Integer = 5
    '操作モード
    Public Const SlotEmpty As Integer = 0
    Public Const SlotFirst As Integer = 1
    Public Const SlotSecond As Integer = 2
    Public Const SlotThird As Integer = 3
    Public Const SlotFourth As Integer = 4
    Public Const SlotLast As Integer = 9
    '種類デバッグモード
    Public Const PhaseStart As Integer = 0
    Public Const PhaseMove As Integer = 1
    Public Const PhaseAttack As Integer = 2
    Public Const PhaseCounter As Integer = 3
    Public Const PhaseEnd As Integer = 4
    Public Const PhaseWait As Integer = 5
    Public Const PhaseResult As Integer = 6
    Public Const PhaseCleanup As Integer = 7
    Public Const PhaseSave As Integer = 8
    'タイマー間隔
    Public Const ReserveLimit As Integer = 25
    '選択移動間隔
    Public Const RetryCount As Integer = 3
    ''' <summary>
    ''' The first four directions are 0–3, so (d + 1) Mod 4 cycles through them, for example DirWest
    ''' 3 → 0 DirNorth. DirUp, DirDown and DirDiagonal (4–6) fall outside that cycle.
    ''' </summary>
    Public Const DirNorth As Integer = 0
    Public Const DirEast As Integer = 1
    Public Const DirSouth As Integer = 2
    Public Const DirWest As Integer = 3
    Public Const DirUp As Integer = 4
    Public Const DirDown As Integer = 5
    Public Const DirDiagonal As Integer = 6
    '指揮官タイプ
    Public Const AlignLeft As Integer = 0
    Public Const AlignCenter As Integer = 1
    ''' <summary>
    ''' DefaultAlign has the same value as AlignCenter but is an independent literal, so editing one
    ''' does not change the other.
    ''' </summary>
    Public Const DefaultAlign As Integer = 1
    Public Const GridStep As Integer = 4
    Public Const LineWidth As Integer = 2
    ''' <summary>
    ''' CellSize, GridStep, LineWidth and BorderWidth are plain literals; none is computed from
    ''' another.
    ''' </summary>
    Public Const CellSize As Integer = 8
    Public Const BorderWidth As Integer = 1
    Public Const EmptyLabel As String = ""
    ''' <summary>
    ''' The level range is inclusive at both ends, 1 to 10, which gives ten levels.
    ''' </summary>
    Public Const MinLevel As Integer = 1
    Public Const MaxLevel As Integer = 10
    ''' <summary>
    ''' Each weapon has a Name, Level and Cost constant sharing a prefix. Every Level here lies
    ''' between MinLevel and MaxLevel, and all thirteen Cost values differ from one another. The
    ''' names use full-width digits, so an ordinal comparison with "剣1" written in half-width digits
    ''' does not match.
    ''' </summary>
    Public Const SwordOneName As String = "剣１"
    Public Const SwordOneLevel As Integer = 5
    Public Const SwordOneCost As Integer = 11
    Public Const SwordTwoName As String = "剣２"
    Public Const SwordTwoLevel As Integer = 7
    Public Const SwordTwoCost As Integer = 12
    Public Const SwordThreeName As String = "剣３"
    Public Const SwordThreeLevel As Integer = 7
    Public Const SwordThreeCost As Integer = 39
    Public Const MagicSwordName As String = "魔法剣"
    Public Const MagicSwordLevel As Integer = 8
    Public Const MagicSwordCost As Integer = 20
    Public Const BowName As String = "弓"
    Public Const BowLevel As Integer = 8
    Public Const BowCost As Integer = 21
    Public Const BulletName As String = "弾"
    Public Const BulletLevel As Integer = 8
    Public Const BulletCost As Integer = 30
    Public Const PurifyMagicName As String = "魔法(浄化)"
    Public Const PurifyMagicLevel As Integer = 5
    Public Const PurifyMagicCost As Integer = 31
    Public Const SlowMagicName As String = "魔法(鈍足)"
    Public Const SlowMagicLevel As Integer = 5
    Public Const SlowMagicCost As Integer = 32
    Public Const PoisonMagicName As String = "魔法(毒化)"
    Public Const PoisonMagicLevel As Integer = 5
    Public Const PoisonMagicCost As Integer = 33
    Public Const SealMagicName As String = "魔法(封魔)"
    Public Const SealMagicLevel As Integer = 5
    Public Const SealMagicCost As Integer = 34
    Public Const FireMagicName As String = "魔法(火)"
    Public Const FireMagicLevel As Integer = 7
    Public Const FireMagicCost As Integer = 35
    Public Const WindMagicName As String = "魔法(風)"
    Public Const WindMagicLevel As Integer = 7
    Public Const WindMagicCost As Integer = 19
    Public Const FistName As String = "拳"
    Public Const FistLevel As Integer = 9
    '指揮官スキルレベル表示用データ
    Public Const FistCost As Integer = 90
    Public Const FistCodeA As Integer = 900
    Public Const FistStepA As Integer = 10
    Public Const FistCodeB As Integer = 91
    Public Const FistCodeC As Integer = 910
    Public Const FistCodeD As Integer = 911
    Public Const FistStepB As Integer = 10
    Public Const FistCodeE As Integer = 92
    Public Const FistCodeF As Integer = 920
    Public Const FistCodeG As Integer = 921
    Public Const FistStepC As Integer = 10
    Public Const FistCodeH As Integer = 93
    Public Const FistCodeI As Integer = 930
    Public Const FistCodeJ As Integer = 931
    Public Const FistStepD As Integer = 10
    'コモン選択用データ選択項目最終行
    Public Const CodeA As Integer = 990
    Public Const CodeB As Integer = 991
    Public Const CodeC As Integer = 992
    'スキル発動条件無し
    Public Const LimitA As Integer = 100
    Public Const StepA As Integer = 10
    'スコアＵＰ
    Public Const LimitB As Integer = 101
    Public Const SizeA As Integer = 8
    'クリアＵＰ
    Public Const LimitC As Integer = 102
    Public Const StepB As Integer = 10
    '生命勇撃
    Public Const LimitD As Integer = 103
    Public Const SizeB As Integer = 12
    '魂共鳴
    Public Const LimitE As Integer = 104
    Public Const SizeC As Integer = 9
    '瞬刀一閃
    Public Const LimitF As Integer = 105
    Public Const SizeD As Integer = 7
    '突風撃
    Public Const LimitG As Integer = 106
    Public Const SizeE As Integer = 15
    '練気撃
    Public Const LimitH As Integer = 107
    Public Const SizeF As Integer = 8
    '陽炎(ｶｹﾛｳ)
    Public Const LimitI As Integer = 109
    Public Const StepC As Integer = 10
    '黒炎
    Public Const LimitJ As Integer = 110
    Public Const StepD As Integer = 10
    '雨粒の刃
    Public Const LimitK As Integer = 111
    Public Const SizeG As Integer = 8
    '目借り
    Public Const LimitL As Integer = 112
    Public Const SizeH As Integer = 8
    '慈愛
    Public Const LimitM As Integer = 113
    Public Const SizeI As Integer = 8
    '失意の慟
    Public Const LimitN As Integer = 114
    Public Const StepE As Integer = 10
    '砌獄
    Public Const LimitO As Integer = 115
    Public Const SizeJ As Integer = 8
    '劫火
    Public Const LimitP As Integer = 116
    Public Const SizeK As Integer = 15
    '走査
    Public Const LimitQ As Integer = 117
    Public Const SizeL As Integer = 15
    '鬼神の舞 
    Public Const LimitR As Integer = 119
    Public Const StepF As Integer = 10
    '五月雨
    Public Const LimitS As Integer = 120
    Public Const SizeM As Integer = 5
    '天罰
    Public Const LimitT As Integer = 121
    Public Const SizeN As Integer = 13
    '転法輪
    Public Const LimitU As Integer = 122
    Public Const SizeO As Integer = 9
    '慈母の愛(ｼﾎﾞ ｶﾅｼﾋﾞ)
    Public Const LimitV As Integer = 123
    Public Const StepG As Integer = 10
    '逆行の螺旋(ｷﾞｬｸﾞｳｶﾘｷﾞｬｸﾞｳｶﾘｼｪﾌｧｰ)
    Public Const LimitW As Integer = 124
    Public Const SizeP As Integer = 11
    '不死の蜂(ｲﾓﾘｶｹﾛｳ)
    Public Const LimitX As Integer = 125
    Public Const StepH As Integer = 10
    '金棒
    Public Const MaxCode As Integer = 999
    ''' <summary>
    ''' ChannelCountA equals the number of channel codes, so 0 To ChannelCountA - 1 covers exactly
    ''' ChannelA through ChannelC.
    ''' </summary>
    Public Const ChannelCountA As Integer = 3
    '魔法属性 -------------------------------------------------------
    Public Const ChannelA As Integer = 0
    Public Const ChannelB As Integer = 1
    Public Const ChannelC As Integer = 2
    '属性
    Public Const ChannelLimit As Integer = 20
    '種類
    Public Const KindA As Integer = 0
    Public Const KindB As Integer = 1
    Public Const KindC As Integer = 2
    Public Const KindD As Integer = 3
    Public Const KindE As Integer = 4
    Public Const KindF As Integer = 5
    Public Const KindG As Integer = 6
    Public Const KindH As Integer = 7
    Public Const KindI As Integer = 8
    Public Const KindJ As Integer = 9
    Public Const KindK As Integer = 10
    Public Const KindL As Integer = 11

    Public Const KindM As Integer = 12
    Public Const KindN As Integer = 13
    Public Const KindO As Integer = 14
    Public Const KindP As Integer = 15
    Public Const KindQ As Integer = 16

    Public Const KindR As Integer = 17
    Public Const KindS As Integer = 18
    Public Const KindT As Integer = 19

    ''' <summary>
    ''' CountA is 5, matching the five Option codes 0–4.
    ''' </summary>
    Public Const CountA As Integer = 5
    Public Const OptionA As Integer = 0
    Public Const OptionB As Integer = 1
    Public Const OptionC As Integer = 2
    Public Const OptionD As Integer = 3
    Public Const OptionE As Integer = 4
    Public Const LimitY As Integer = 20
    Public Const SizeQ As Integer = 11
    Public Const SizeR As Integer = 12
    Public Const StepI As Integer = 10
    'FileList構成
    Public Const FlagA As Integer = 0
    Public Const FlagB As Integer = 1
    Public Const FlagC As Integer = 2
    Public Const FlagD As Integer = 3
    Public Const FlagE As Integer = 4
    Public Const FlagF As Integer = 5
    Public Const FlagG As Integer = 6
    Public Const FlagH As Integer = 7
    Public Const FlagI As Integer = 8
    Public Const FlagJ As Integer = 9

    '指揮官選択モード
    Public Const CountB As Integer = 4
    Public Const GradeA As Integer = 0
    Public Const GradeB As Integer = 1
    Public Const GradeC As Integer = 2
    Public Const GradeD As Integer = 3
    '攻撃方向
    Public Const RankA As Integer = 0
    Public Const RankB As Integer = 1
    Public Const RankC As Integer = 2
    Public Const RankD As Integer = 3
    Public Const RankE As Integer = 4
    ''' <summary>
    ''' LimitZ is 35, which equals the number of Type codes below: TypeA 0 through TypeAi 34.
    ''' </summary>
    Public Const LimitZ As Integer = 35
    '操作モード
    Public Const TypeA As Integer = 0
    Public Const TypeB As Integer = 1
    Public Const TypeC As Integer = 2
    Public Const TypeD As Integer = 3
    Public Const TypeE As Integer = 4
    Public Const TypeF As Integer = 5
    Public Const TypeG As Integer = 6
    Public Const TypeH As Integer = 7
    Public Const TypeI As Integer = 8
    Public Const TypeJ As Integer = 9
    Public Const TypeK As Integer = 10
    Public Const TypeL As Integer = 11
    Public Const TypeM As Integer = 12
    Public Const TypeN As Integer = 13
    Public Const TypeO As Integer = 14
    Public Const TypeP As Integer = 15
    Public Const TypeQ As Integer = 16
    Public Const TypeR As Integer = 17
    Public Const TypeS As Integer = 18
    Public Const TypeT As Integer = 19
    Public Const TypeU As Integer = 20
    Public Const TypeV As Integer = 21
    Public Const TypeW As Integer = 22
    Public Const TypeX As Integer = 23
    Public Const TypeY As Integer = 24
    Public Const TypeZ As Integer = 25
    Public Const TypeAa As Integer = 26
    Public Const TypeAb As Integer = 27
    Public Const TypeAc As Integer = 28
    Public Const TypeAd As Integer = 29
    Public Const TypeAe As Integer = 30
    Public Const TypeAf As Integer = 31
    Public Const TypeAg As Integer = 32
    Public Const TypeAh As Integer = 33
    Public Const TypeAi As Integer = 34

    ''' <summary>
    ''' LimitX2 is 17, the number of Slot codes SlotA through SlotQ (0–16).
    ''' </summary>
    Public Const LimitX2 As Integer = 17
    Public Const SlotA As Integer = 0
    Public Const SlotB As Integer = 1
    Public Const SlotC As Integer = 2
    Public Const SlotD As Integer = 3
    Public Const SlotE As Integer = 4
    Public Const SlotF As Integer = 5
    Public Const SlotG As Integer = 6
    Public Const SlotH As Integer = 7
    Public Const SlotI As Integer = 8
    Public Const SlotJ As Integer = 9
    Public Const SlotK As Integer = 10
    Public Const SlotL As Integer = 11
    Public Const SlotM As Integer = 12
    Public Const SlotN As Integer = 13
    Public Const SlotO As Integer = 14
    Public Const SlotP As Integer = 15
    Public Const SlotQ As Integer = 16

    'マップ位置
    Public Const CountC As Integer = 5
    Public Const IndexA As Integer = 0
    Public Const IndexB As Integer = 1
    Public Const IndexC As Integer = 2
    Public Const IndexD As Integer = 3
    Public Const IndexE As Integer = 4
    'カーソル配置計算用
    Public Const LimitW2 As Integer = 39 '=50(char)-char
    Public Const LimitV2 As Integer = 46 '=50(char)-char/2
    Public Const LimitU2 As Integer = 49 '=50(char)-char/10
    'iniファイル暗号化キー
    Public Const EncodedKeyA As String = "YOUR_INI_FILE_KEY"
    Public Const EncodedKeyB As String = "YOUR_INI_LOADER_KEY"
    ' ２０１２ required_salt
    Public Const EncodedBlobA As String = "YOUR_SALT_A"
    Public Const EncodedBlobB As String = "YOUR_SALT_B"
    Public Const EncodedBlobC As String = "YOUR_SALT_C"
    ' ２００９～２０１１ required_salt
    Public Const EncodedBlobD As String = "YOUR_SALT_D"
    Public Const EncodedBlobE As String = "YOUR_SALT_E"
    Public Const EncodedBlobF As String = "YOUR_SALT_F"
    Public Const EncodedBlobG As String = "YOUR_SALT_G"
    Public Const EncodedBlobH As String = "YOUR_SALT_H"
    Public Const EncodedBlobI As String = "YOUR_SALT_F"
    Public Const EncodedBlobJ As String = "YOUR_SALT_G"

#Region "共通設定系"
    'ファイルパス
    ''' <summary>基本ディレクトリパス</summary>
    Public DataFolder As String = System.IO.Path.Combine(Application.StartupPath, "data")
    'ファイルパス
    ''' <summary>iniファイルディレクトリパス</summary>
    Public IniFolder As String = System.IO.Path.Combine(Application.StartupPath, "ini")
    'ファイルパス
    ''' <summary>設定ファイルパス</summary>
    Public SettingFilePath As String = System.IO.Path.Combine(DataFolder, "Setting.sgf")
    ''' <summary>ワールドマップパス</summary>
    Public WorldMapPath As String = System.IO.Path.Combine(DataFolder, "WorldMap")
    ''' <summary>指揮官設定ファイルパス</summary>
    Public CommanderFilePath As String = System.IO.Path.Combine(DataFolder, "Commander.sgf")
    ''' <summary>Unitファイルパス</summary>
    Public UnitFilePath As String = System.IO.Path.Combine(DataFolder, "Unit.sgf")
    ''' <summary>ランキングファイルパス</summary>
    Public RankingFilePath As String = System.IO.Path.Combine(DataFolder, "Ranking.sgf")
    ''' <summary>FileListファイルパス</summary>
    Public FileListPath As String = System.IO.Path.Combine(DataFolder, "FileList.sgfx")
    'ファイルパス
    ''' <summary>画像ディレクトリパス</summary>
    Public ImageFolder As String = System.IO.Path.Combine(Application.StartupPath, "images")
    'ファイルパス
    ''' <summary>音声ディレクトリパス</summary>
    Public SoundFolder As String = System.IO.Path.Combine(Application.StartupPath, "sound")
    ''' <summary>
    ''' The parameterless UTF8Encoding writes no byte-order mark and substitutes U+FFFD for invalid
    ''' bytes instead of throwing.
    ''' </summary>
    Public TextEncoding As System.Text.Encoding = New System.Text.UTF8Encoding
    ''' <summary>
    ''' With the four-argument FromArgb, the first value is alpha. 120/255 makes the shadow about
    ''' 47% opaque black, and the next line's 180 makes it about 71%.
    ''' </summary>
    Public ShadowColor As Color = Color.FromArgb(120, 0, 0, 0)
    Public DarkOverlayColor As Color = Color.FromArgb(180, 0, 0, 0)

    Public HighlightColor As Color = Color.White
    ''' <summary>
    ''' The three-argument FromArgb sets alpha to 255, so these colours are fully opaque.
    ''' </summary>
    Public PinkColor As Color = Color.FromArgb(255, 100, 255)
    Public PurpleColor As Color = Color.FromArgb(160, 30, 160)
    Public BlueColor As Color = Color.FromArgb(100, 100, 255)

    Public GreenColor As Color = Color.FromArgb(80, 255, 80)
    Public RedColor As Color = Color.FromArgb(255, 80, 80)
    Public DarkPurpleColor As Color = Color.FromArgb(120, 0, 120)

    Public CrimsonColor As Color = Color.FromArgb(255, 80, 88)
    Public LightRedColor As Color = Color.FromArgb(255, 120, 120)
    Public LightBlueColor As Color = Color.FromArgb(120, 120, 255)
    Public PaleBlueColor As Color = Color.FromArgb(180, 180, 255)
    Public LightYellowColor As Color = Color.FromArgb(255, 255, 120)
    Public LightGreenColor As Color = Color.FromArgb(120, 255, 120)

    ''' <summary>
    ''' OverlayAlpha is a plain Integer, not a Color. Color.FromArgb throws ArgumentException if it
    ''' is given an alpha outside 0–255.
    ''' </summary>
    Public OverlayAlpha As Integer = 100

    ''' <summary>
    ''' Giving alpha 255 explicitly here has the same result as the three-argument form above.
    ''' </summary>
    Public DarkGrayColor As Color = Color.FromArgb(255, 39, 39, 39)
    Public LightGrayColor As Color = Color.FromArgb(255, 200, 200, 200)
    Public PaleGrayColor As Color = Color.FromArgb(255, 220, 220, 220)
    Public VersionText As String = My.Application.Info.Version.ToString().Substring(0, 5)
#End Region

End Module
