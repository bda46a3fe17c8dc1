Module GlobalData
    Public UnitSprites(,,) As TextEffects.CachedTexture
    Public UnitPortraits(,,) As TextEffects.CachedTexture
    Public UnitIcons() As TextEffects.CachedTexture
    Public CommanderFaces(,) As TextEffects.CachedTexture
    Public CommanderBodies(,) As TextEffects.CachedTexture
    Public CommanderIcons() As TextEffects.CachedTexture
    Public MapBackground As TextEffects.CachedTexture
    Public EnemyRecords() As TextEffects.CachedTexture
    Public Effect10Frames() As TextEffects.CachedTexture
    Public Effect11Frames() As TextEffects.CachedTexture
    Public Effect12Frames() As TextEffects.CachedTexture
    Public Effect39Frames() As TextEffects.CachedTexture
    Public Effect20Frames() As TextEffects.CachedTexture
    Public Effect21Frames() As TextEffects.CachedTexture
    Public Effect30Frames() As TextEffects.CachedTexture
    Public Effect31Frames() As TextEffects.CachedTexture
    Public Effect32Frames() As TextEffects.CachedTexture
    Public Effect33Frames() As TextEffects.CachedTexture
    Public Effect34Frames() As TextEffects.CachedTexture
    Public Effect35Frames() As TextEffects.CachedTexture
    Public Effect19Frames() As TextEffects.CachedTexture
    Public Effect100Frames() As TextEffects.CachedTexture
    Public Effect101Frames() As TextEffects.CachedTexture
    Public Effect102Frames() As TextEffects.CachedTexture
    Public Effect103Frames() As TextEffects.CachedTexture
    Public Effect104Frames() As TextEffects.CachedTexture
    Public Effect105Frames() As TextEffects.CachedTexture
    Public Effect106Frames() As TextEffects.CachedTexture
    Public Effect107Frames() As TextEffects.CachedTexture
    Public Effect110Frames() As TextEffects.CachedTexture
    Public Effect109Frames() As TextEffects.CachedTexture
    Public Effect120Frames() As TextEffects.CachedTexture
    Public Effect125Frames() As TextEffects.CachedTexture
    Public Effect111Frames() As TextEffects.CachedTexture
    Public Effect112Frames() As TextEffects.CachedTexture
    Public Effect113Frames() As TextEffects.CachedTexture
    Public Effect114Frames() As TextEffects.CachedTexture
    Public Effect115Frames() As TextEffects.CachedTexture
    Public Effect116Frames() As TextEffects.CachedTexture
    Public Effect117Frames() As TextEffects.CachedTexture
    Public HintRecords() As TextEffects.CachedTexture
    Public Effect119Frames() As TextEffects.CachedTexture
    Public Effect121Frames() As TextEffects.CachedTexture
    Public Effect122Frames() As TextEffects.CachedTexture
    Public Effect123Frames() As TextEffects.CachedTexture
    Public Effect124Frames() As TextEffects.CachedTexture

    Public WindowedLayout As WindowLayout
    Public ActiveSession As GameSettings2
    Public FrameTicks As Long = 0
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
