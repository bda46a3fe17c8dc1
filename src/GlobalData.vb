Module GlobalData
    Public MapCellRecords(,,) As TextEffects.CachedTexture
    Public MapLayerRecords(,,) As TextEffects.CachedTexture
    Public StageRecords() As TextEffects.CachedTexture
    Public TileRecords(,) As TextEffects.CachedTexture
    Public TileOverlayRecords(,) As TextEffects.CachedTexture
    Public UnitRecords() As TextEffects.CachedTexture
    Public CommanderRecord As TextEffects.CachedTexture
    Public EnemyRecords() As TextEffects.CachedTexture
    Public AllyRecords() As TextEffects.CachedTexture
    Public WeaponRecords() As TextEffects.CachedTexture
    Public MagicRecords() As TextEffects.CachedTexture
    Public ItemRecords() As TextEffects.CachedTexture
    Public SkillRecords() As TextEffects.CachedTexture
    Public TerrainRecords() As TextEffects.CachedTexture
    Public EventRecords() As TextEffects.CachedTexture
    Public DialogRecords() As TextEffects.CachedTexture
    Public ScenarioRecords() As TextEffects.CachedTexture
    Public ReinforcementRecords() As TextEffects.CachedTexture
    Public ObjectiveRecords() As TextEffects.CachedTexture
    Public TriggerRecords() As TextEffects.CachedTexture
    Public RewardRecords() As TextEffects.CachedTexture
    Public ShopRecords() As TextEffects.CachedTexture
    Public StatusRecords() As TextEffects.CachedTexture
    Public EffectRecords() As TextEffects.CachedTexture
    Public AnimationRecords() As TextEffects.CachedTexture
    Public SoundRecords() As TextEffects.CachedTexture
    Public ImageRecords() As TextEffects.CachedTexture
    Public RankingRecords() As TextEffects.CachedTexture
    Public SaveRecords() As TextEffects.CachedTexture
    Public OptionRecords() As TextEffects.CachedTexture
    Public TeamRecords() As TextEffects.CachedTexture
    Public FormationRecords() As TextEffects.CachedTexture
    Public SupplyRecords() As TextEffects.CachedTexture
    Public ResearchRecords() As TextEffects.CachedTexture
    Public LevelRecords() As TextEffects.CachedTexture
    Public ClassRecords() As TextEffects.CachedTexture
    Public RaceRecords() As TextEffects.CachedTexture
    Public GrowthRecords() As TextEffects.CachedTexture
    Public DropRecords() As TextEffects.CachedTexture
    Public MessageRecords() As TextEffects.CachedTexture
    Public HintRecords() As TextEffects.CachedTexture
    Public CreditRecords() As TextEffects.CachedTexture
    Public BranchRecords() As TextEffects.CachedTexture
    Public RouteRecords() As TextEffects.CachedTexture
    Public WindowRecords() As TextEffects.CachedTexture
    Public CursorRecords() As TextEffects.CachedTexture

    Public ActiveBattle As WindowLayout
    Public ActiveSession As GameSettings2
    Public StartTicks As Long = 0
    Public IsLoaded As Boolean = False


    Public IsFullscreen As Boolean = False

    ''' <summary>ゲームのサイト(ネット接続で開くページ)</summary>
    Private Const SiteUrl As String = "http://www.game-site.example/Game01.html"
    ''' <summary>最後の CheckSiteReachable() の結果。CanSubmitRanking が返す。</summary>
    Private IsSiteReachable As Boolean = False

    ''' <summary>
    ''' Requests the game's site through the default proxy of the program's .config. True only when
    ''' the site answers with a success status; no answer, an error status or a timeout gives False.
    ''' The result is kept for CanSubmitRanking.
    ''' </summary>
    Public Function CheckSiteReachable() As Boolean
        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse = Nothing
        Try
            request = CType(System.Net.WebRequest.Create(SiteUrl), System.Net.HttpWebRequest)
            request.Timeout = 5000
            response = CType(request.GetResponse(), System.Net.HttpWebResponse)
            IsSiteReachable = (response.StatusCode = System.Net.HttpStatusCode.OK)
        Catch ex As Exception
            IsSiteReachable = False
        Finally
            If response IsNot Nothing Then response.Close()
        End Try
        Return IsSiteReachable
    End Function

    ''' <summary>
    ''' Whether the online ranking may be offered: the result of the last site check, without a
    ''' new request.
    ''' </summary>
    Public Function CanSubmitRanking() As Boolean
        Return IsSiteReachable
    End Function

    ''' <summary>
    ''' An interval text such as "2.5" as hundredths, 250. The text is read with the
    ''' invariant culture, so the decimal point is "." whatever the system's culture.
    ''' </summary>
    Public Function ParseHundredths(ByVal text As String) As Integer
        Dim value As Double = Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
        Return CInt(Math.Round(value * 100))
    End Function

    ''' <summary>
    ''' Writes value with one digit string per place, base digits.Length: with the 36 digits 0-9,
    ''' A-Z, 10 gives "A" and 36 gives "10".
    ''' </summary>
    Public Function FormatDigits(ByVal value As Integer, ByVal digits() As String) As String
        Dim text As String = ""
        Do
            text = digits(value Mod digits.Length) & text
            value \= digits.Length
        Loop While value > 0
        Return text
    End Function

    ''' <summary>
    ''' A stat rounded into the Integer range, so an overflowing value shows as Integer.MaxValue
    ''' (or MinValue) instead of throwing.
    ''' </summary>
    Public Function LimitStat(ByVal value As Double) As Integer
        If value >= Integer.MaxValue Then
            Return Integer.MaxValue
        ElseIf value <= Integer.MinValue Then
            Return Integer.MinValue
        End If
        Return CInt(value)
    End Function
End Module
