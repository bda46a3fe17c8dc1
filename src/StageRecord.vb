''' スレッド一覧
Structure StageRecord
    '＃ スレ一覧　Bug_部
    '＃ {名前 スレid タイトル 本文 日付(ミリ秒) 参照元resid レート イベントtype EventArg ストラテジー アクション一覧\
    Friend Number As Integer
    Friend Title As String		'#　スレッドタイトル
    ''' <summary>
    ''' Array fields stay Nothing until assigned, so check before indexing.
    ''' </summary>
    Friend Keys() As String		'* レス本文
    Friend Values() As String	'! レス日時
    Friend Sections() As String	'? 作者名

End Structure
