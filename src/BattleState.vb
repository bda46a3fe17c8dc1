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
        Dim product As Double = 1.0
        For Each value As Double In ratingFactors
            product *= value
        Next
        product *= baseRatings(index)
        If product <= 0.6 Then
            Dim rating As Integer = Convert.ToInt32(Math.Floor((0.7 - product) / 0.1))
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
