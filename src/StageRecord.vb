''' ワールドマップのステージ一つ
Structure StageRecord
    Friend Number As Integer
    Friend Title As String		'ステージ名
    ''' <summary>
    ''' Array fields stay Nothing until assigned, so check before indexing.
    ''' </summary>
    Friend Comments() As String		'説明文 (Comment1～4)
    Friend RankingLines() As String	'ローカルランキングの行
    Friend UnlockKeys() As String	'クリアで開放するステージ (StageUnLock)

End Structure
