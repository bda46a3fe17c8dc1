''' <summary>
''' 指揮官のデータ: レベルごとのレート、スキル、レベル、経験値、部隊スロット
''' </summary>
Structure BattleState

    '部隊スロット (5～7、未配置は 0)
    Private squadSlot As Integer
    '指揮官名
    Private commanderName As String

    '補正前の基本値 
    Private atpRates() As Double
    '補正データ
    Private atpBonuses() As Double
    '補正前の基本値 (ATI)
    Private atiRates() As Double
    '補正データ
    Private atiFactors() As Double
    Private expRates() As Double
    Private expBonuses() As Double
    Private goldRates() As Double
    Private goldBonuses() As Double
    Private bonusValues() As Integer
    Private nestedValues()() As Integer

    'データ振り分け種類
    '現在のレベル (0 から)
    Private levelIndex As Integer

    '次のレベルまでの経験値
    Private experience As Integer

    '配置コスト、続いて各レベルに必要な経験値 (LVUP)
    Private levelCosts() As Integer
    Private reserved As Integer
    '作成レベル
    Private createLevel As Integer
    '倒した敵から得た経験値の累計 (撃破ボーナスの元)
    Private kills As Integer

    ''' <summary>
    ''' Fills the commander from its Commander.sgf section. slot is the squad slot it starts in (0 =
    ''' none). atp, ati, exp and gold hold one rate per level and lvup is the deploy cost followed
    ''' by the experience each next level needs. skill lists "id:value" entries joined by ",", id
    ''' 0 to 19 and one value per level separated by "/" (the last value holds for higher levels):
    ''' "14:1/2,8:1" gives skill 14 level 1 at level 1 and 2 from level 2 on, and skill 8 level 1.
    ''' Entries that are not "id:value", such as the one an empty text gives, are skipped.
    ''' </summary>
    Public Sub Initialize(ByVal slot As Integer, ByVal name As String, ByVal atp() As Double, ByVal ati() As Double, ByVal exp() As Double, ByVal gold() As Double, ByVal skill As String, ByVal lvup() As Integer)
        squadSlot = slot
        commanderName = name
        atpRates = atp
        atiRates = ati
        expRates = exp
        goldRates = gold
        levelCosts = lvup
        levelIndex = 0
        experience = 0
        kills = 0

        ' One slot per skill id for the bonus arrays; ATI factors multiply, so they start at 1.
        atpBonuses = New Double(19) {}
        expBonuses = New Double(19) {}
        goldBonuses = New Double(19) {}
        atiFactors = New Double(19) {}
        For i As Integer = 0 To atiFactors.Length - 1
            atiFactors(i) = 1.0
        Next
        bonusValues = New Integer() {}

        '各レベルのスキル
        nestedValues = New Integer(levelCosts.Length - 1)() {}
        For row As Integer = 0 To nestedValues.Length - 1
            nestedValues(row) = New Integer(19) {}
        Next
        Dim skillId As Integer
        Dim skillLevel As Integer
        For Each entry As String In Split(skill, ",")
            Dim parts() As String = Split(entry, ":")
            If parts.Length <> 2 Then
                Continue For
            End If
            skillId = Integer.Parse(parts(0))
            Dim values() As String = Split(parts(1), "/")
            For row As Integer = 0 To nestedValues.Length - 1
                If Integer.TryParse(values(Math.Min(row, values.Length - 1)), skillLevel) Then
                    nestedValues(row)(skillId) = skillLevel
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The 20 skill levels of the current level.
    ''' </summary>
    Public Function GetSkillLevels() As Integer()
        Return nestedValues(levelIndex)
    End Function

    ''' <summary>
    ''' Labels of the skills above 0 as "label(level)"; levels of 10 or more are written with digits
    ''' (base 36: 10 is "A").
    ''' </summary>
    Public Function GetSkillNames(ByVal labels() As String, ByVal digits() As String) As String()
        Return Unit.FormatSkillNames(labels, digits, GetSkillLevels())
    End Function

    ''' <summary>
    ''' Level number (1 for the first level), or "MAX" when there is no next level.
    ''' </summary>
    Public Function GetLevelText() As String
        If levelCosts.Length > (levelIndex + 1) Then
            Return (levelIndex + 1).ToString
        End If
        Return "MAX"
    End Function

    ''' <summary>
    ''' The interval multiplier: the ATI factors times the level's ATI rate, the same product
    ''' GetMoveRateBonus starts from.
    ''' </summary>
    Public Function GetIntervalRate() As Double
        Dim product As Double = 1.0
        For Each value As Double In atiFactors
            product *= value
        Next
        Return product * atiRates(levelIndex)
    End Function

    ''' <summary>
    ''' One defeated enemy: adds its experience, both to the running total GetKills returns (the
    ''' result screen's 撃破ボーナス is twice that total, the AP the kills gave) and to the level
    ''' count. Each time the experience reaches the next level's need it is spent and the level
    ''' rises; at the top it just adds up. True when at least one level was gained.
    ''' </summary>
    Public Function GainExperience(ByVal amount As Integer) As Boolean
        Dim levelUp As Boolean = False
        kills += amount
        experience += amount
        Do While levelCosts.Length > (levelIndex + 1) AndAlso experience >= levelCosts(levelIndex + 1)
            experience -= levelCosts(levelIndex + 1)
            levelIndex += 1
            levelUp = True
        Loop
        Return levelUp
    End Function

    ''' <summary>
    ''' Deployed in a squad slot (GetSquadSlot 5 to 7).
    ''' </summary>
    Public Function IsActive() As Boolean
        Return squadSlot <> 0
    End Function

    ''' <summary>
    ''' Puts the commander in the given squad slot (5 to 7); GetSquadSlot then returns it.
    ''' </summary>
    Public Sub SetSquadSlot(ByVal slot As Integer)
        squadSlot = slot
    End Sub

    Public Function GetKills() As Integer
        Return kills
    End Function
    ' 部隊スロット取得
    Public Function GetSquadSlot() As Integer
        Return squadSlot
    End Function
    '指揮官名取得
    Public Function GetName() As String
        Return commanderName
    End Function
    '補正後の基本値取得
    Public Function GetAtpRate() As Double
        '基本値格納
        Dim total As Double = atpRates(levelIndex)
        For Each value As Double In atpBonuses
            total += value
        Next
        Return total
    End Function
    '補正データ追加
    Public Sub SetAtpBonus(ByVal slot As Integer, ByVal value As Double)
        atpBonuses(slot) = value
    End Sub
    ' MoveUp (スキル13) の加算値取得
    Public Function GetMoveRateBonus() As Integer
        Dim product As Double = Math.Round(GetIntervalRate(), 9)
        If product <= 0.6 Then
            Dim rating As Integer = Convert.ToInt32(Math.Floor(Math.Round((0.7 - product) / 0.1, 9)))
            If rating > 0 Then
                Return rating
            End If
        End If
        Return 0
    End Function

    Public Function GetExpRate() As Double
        Dim total As Double = expRates(levelIndex)
        For Each value As Double In expBonuses
            total += value
        Next
        Return total
    End Function

    Public Sub SetExpBonus(ByVal slot As Integer, ByVal value As Double)
        expBonuses(slot) = value
    End Sub

    Public Function GetGoldRate() As Double
        Dim total As Double = goldRates(levelIndex)
        For Each value As Double In goldBonuses
            total += value
        Next
        Return total
    End Function

    Public Sub SetGoldBonus(ByVal slot As Integer, ByVal value As Double)
        goldBonuses(slot) = value
    End Sub

    Public Function GetBonusTotal() As Integer
        Dim total As Integer = 10
        For Each value As Integer In bonusValues
            total += value
        Next
        Return total
    End Function

    Public Function GetLevelIndex() As Integer
        Return levelIndex
    End Function

    Public Function GetExperience() As Integer
        Return experience
    End Function

    Public Function GetNextLevelCost() As Integer
        If levelCosts.Length > (levelIndex + 1) Then
            Return levelCosts(levelIndex + 1)
        Else
            Return 0
        End If
    End Function

    ' LVUP の値取得
    Public Function GetLevelCost(ByVal position As Integer) As Integer
        If levelCosts.Length > position Then
            Return levelCosts(position)
        Else
            Return 0
        End If
    End Function

End Structure
