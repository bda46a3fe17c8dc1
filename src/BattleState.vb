''' <summary>
''' レベルアップポイント振り分け用データ
''' </summary>
Structure BattleState

    'レベル
    Private level As Integer
    'レベル表示名
    Private levelName As String

    '補正前の基本値 
    Private baseScores() As Double
    '補正データ
    Private scoreBonuses() As Double
    '補正前の基本値 (防御用)
    Private baseRatings() As Double
    '補正データ
    Private ratingFactors() As Double
    Private baseWeights() As Double
    Private weightBonuses() As Double
    Private baseCosts() As Double
    Private costBonuses() As Double
    Private bonusValues() As Integer
    Private nestedValues()() As Integer

    'データ振り分け種類
    '魔法レベル
    Private index As Integer

    '指揮力
    Private turnCount As Integer

    'スキル発動レベル(０～最大レベル) （最後のレベルの次）
    Private sequenceValues() As Integer
    Private reserved As Integer
    '作成レベル
    Private createLevel As Integer
    '倒した敵から得た経験値の累計 (撃破ボーナスの元)
    Private kills As Integer

    ''' <summary>
    ''' Fills the commander from its Commander.sgf section. id is the squad slot it starts in (0 =
    ''' none). atp, ati, exp and gold hold one rate per level and lvup is the deploy cost followed
    ''' by the experience each next level needs. skill lists "id:value" entries joined by ",", id
    ''' 0 to 19 and one value per level separated by "/" (the last value holds for higher levels):
    ''' "14:1/2,8:1" gives skill 14 level 1 at level 1 and 2 from level 2 on, and skill 8 level 1.
    ''' Entries that are not "id:value", such as the one an empty text gives, are skipped.
    ''' </summary>
    Public Sub Initialize(ByVal id As Integer, ByVal name As String, ByVal atp() As Double, ByVal ati() As Double, ByVal exp() As Double, ByVal gold() As Double, ByVal skill As String, ByVal lvup() As Integer)
        level = id
        levelName = name
        baseScores = atp
        baseRatings = ati
        baseWeights = exp
        baseCosts = gold
        sequenceValues = lvup
        index = 0
        turnCount = 0
        kills = 0

        ' One slot per skill id for the bonus arrays; rating factors multiply, so they start at 1.
        scoreBonuses = New Double(19) {}
        weightBonuses = New Double(19) {}
        costBonuses = New Double(19) {}
        ratingFactors = New Double(19) {}
        For i As Integer = 0 To ratingFactors.Length - 1
            ratingFactors(i) = 1.0
        Next
        bonusValues = New Integer() {}

        '各レベルのスキル
        nestedValues = New Integer(sequenceValues.Length - 1)() {}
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
        Return nestedValues(index)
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
        If sequenceValues.Length > (index + 1) Then
            Return (index + 1).ToString
        End If
        Return "MAX"
    End Function

    ''' <summary>
    ''' The interval multiplier: the rating factors times the level's ATI rate, the same product
    ''' GetRating starts from.
    ''' </summary>
    Public Function GetIntervalRate() As Double
        Dim product As Double = 1.0
        For Each value As Double In ratingFactors
            product *= value
        Next
        Return product * baseRatings(index)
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
        turnCount += amount
        Do While sequenceValues.Length > (index + 1) AndAlso turnCount >= sequenceValues(index + 1)
            turnCount -= sequenceValues(index + 1)
            index += 1
            levelUp = True
        Loop
        Return levelUp
    End Function

    ''' <summary>
    ''' Deployed in a squad slot (GetLevel 5 to 7).
    ''' </summary>
    Public Function IsActive() As Boolean
        Return level <> 0
    End Function

    ''' <summary>
    ''' Puts the commander in squad slot tag (5 to 7); GetLevel then returns it.
    ''' </summary>
    Public Sub ConsumeItem(ByVal tag As Integer)
        level = tag
    End Sub

    Public Function GetKills() As Integer
        Return kills
    End Function
    ' レベル取得
    Public Function GetLevel() As Integer
        Return level
    End Function
    'レベル表示名取得
    Public Function GetName() As String
        Return levelName
    End Function
    '補正後の基本値取得
    Public Function GetTotalScore() As Double
        '基本値格納
        Dim total As Double = baseScores(index)
        For Each value As Double In scoreBonuses
            total += value
        Next
        Return total
    End Function
    '補正データ追加
    Public Sub SetScoreBonus(ByVal slot As Integer, ByVal value As Double)
        scoreBonuses(slot) = value
    End Sub
    ' トレードオフ防御力取得
    Public Function GetRating() As Integer
        Dim product As Double = Math.Round(GetIntervalRate(), 9)
        If product <= 0.6 Then
            Dim rating As Integer = Convert.ToInt32(Math.Floor(Math.Round((0.7 - product) / 0.1, 9)))
            If rating > 0 Then
                Return rating
            End If
        End If
        Return 0
    End Function

    Public Function GetTotalWeight() As Double
        Dim total As Double = baseWeights(index)
        For Each value As Double In weightBonuses
            total += value
        Next
        Return total
    End Function

    Public Sub SetWeightBonus(ByVal slot As Integer, ByVal value As Double)
        weightBonuses(slot) = value
    End Sub

    Public Function GetTotalCost() As Double
        Dim total As Double = baseCosts(index)
        For Each value As Double In costBonuses
            total += value
        Next
        Return total
    End Function

    Public Sub SetCostBonus(ByVal slot As Integer, ByVal value As Double)
        costBonuses(slot) = value
    End Sub

    Public Function GetBonusTotal() As Integer
        Dim total As Integer = 10
        For Each value As Integer In bonusValues
            total += value
        Next
        Return total
    End Function

    Public Function GetIndex() As Integer
        Return index
    End Function

    Public Function GetTurnCount() As Integer
        Return turnCount
    End Function

    Public Function GetNextSequenceValue() As Integer
        If sequenceValues.Length > (index + 1) Then
            Return sequenceValues(index + 1)
        Else
            Return 0
        End If
    End Function

    ' スキル必要レベル取得
    Public Function GetSequenceValue(ByVal position As Integer) As Integer
        If sequenceValues.Length > position Then
            Return sequenceValues(position)
        Else
            Return 0
        End If
    End Function

End Structure
