Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' What the test classes share: reflection on the forms' Private members, temp data folders with
''' encrypted .sgf files, and a timer that answers modal boxes while they are open (under Xvfb).
''' </summary>
Friend Module TestSupport

    Friend Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Friend Function Field(Of T)(ByVal target As Object, ByVal name As String) As T
        Return CType(target.GetType().GetField(name, Hidden).GetValue(target), T)
    End Function

    Friend Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, Hidden).SetValue(target, value)
    End Sub

    ''' <summary>Calls the non-public method whose parameters take args (so overloads are told apart).</summary>
    Friend Function Invoke(ByVal target As Object, ByVal method As String, ByVal ParamArray args() As Object) As Object
        Dim types() As Type = Array.ConvertAll(args, Function(a) If(a Is Nothing, GetType(Object), a.GetType()))
        Return target.GetType().GetMethod(method, Hidden, Nothing, types, Nothing).Invoke(target, args)
    End Function

    Friend Function ControllerOf(ByVal form As BattleForm) As BattleState2
        Return Field(Of BattleState2)(form, "_controller")
    End Function

    ''' <summary>Calls the battle canvas's handler as the canvas raises it.</summary>
    Friend Sub Raise(ByVal form As BattleForm, ByVal handler As String, ByVal e As EventArgs)
        Invoke(form, handler, form.PB_Canvas, e)
    End Sub

    Friend Sub Click(ByVal form As BattleForm, ByVal x As Integer, ByVal y As Integer)
        Raise(form, "OnBoardMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    ''' <summary>
    ''' Runs the form's Private timer handler, as its timer does, every 2 ms until done or the
    ''' seconds have passed.
    ''' </summary>
    Friend Sub RunTimer(ByVal form As Form, ByVal handler As String, ByVal timer As Timer, ByVal done As Func(Of Boolean), ByVal seconds As Integer)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until done() OrElse watch.Elapsed.TotalSeconds > seconds
            Invoke(form, handler, timer, EventArgs.Empty)
            Threading.Thread.Sleep(2)
        Loop
    End Sub

    ''' <summary>A BattleForm never constructed, holding only the fields a test sets.</summary>
    Friend Function BareBattleForm() As BattleForm
        Dim form As BattleForm = CType(FormatterServices.GetUninitializedObject(GetType(BattleForm)), BattleForm)
        ' Never constructed, so there is nothing for the form's finalizer to dispose.
        GC.SuppressFinalize(form)
        Return form
    End Function

    ''' <summary>Marks the effect sheet as loaded, so BattleState2.Initialize(2) does not read images/Effect.sgi.</summary>
    Friend Sub SkipEffectSheet()
        If GlobalData.Effect10Frames Is Nothing Then GlobalData.Effect10Frames = New TextEffects.CachedTexture(0) {}
    End Sub

    ''' <summary>No unit used yet by any of the three squads.</summary>
    Friend Sub ClearUnitUse()
        GlobalData.ActiveSession.UnitFidelity = New Integer()() {New Integer(24) {}, New Integer(24) {}, New Integer(24) {}}
        GlobalData.ActiveSession.UsedUnitNumbers = New Integer() {}
    End Sub

    ''' <summary>A new temp folder, made the game's DataFolder.</summary>
    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "BattleTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        GameSettings.DataFolder = folder
        Return folder
    End Function

    ''' <summary>
    ''' A new data folder with empty stage 101, commander and unit files, which is all BattleForm's
    ''' constructor checks; the commander, unit and ranking paths point into it.
    ''' </summary>
    Friend Function UseEmptyBattleFiles() As String
        Dim folder As String = NewFolder()
        GameSettings.CommanderFilePath = Path.Combine(folder, "Commander.sgf")
        GameSettings.UnitFilePath = Path.Combine(folder, "Unit.sgf")
        GameSettings.RankingFilePath = Path.Combine(folder, "Ranking.sgf")
        For Each name As String In New String() {"Stage101.sgf", "Commander.sgf", "Unit.sgf"}
            File.WriteAllText(Path.Combine(folder, name), "")
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Writes section/key/value triples encrypted through RecordCache into a new folder. With copy,
    ''' the file is copied to another new folder so it is read from disk; without, it stays in
    ''' RecordCache's memory (a file read of a stage file would be checked against FileList.sgfx).
    ''' </summary>
    Friend Function WriteSgf(ByVal name As String, ByVal copy As Boolean, ByVal ParamArray sectionKeyValues() As String) As String
        Dim file As String = Path.Combine(NewFolder(), name)
        For i As Integer = 0 To sectionKeyValues.Length - 1 Step 3
            RecordCache.SetValue(sectionKeyValues(i), sectionKeyValues(i + 1), sectionKeyValues(i + 2), file, False)
        Next
        RecordCache.SaveEncryptedIni(file)
        Return If(copy, CopyToNewFolder(file), file)
    End Function

    ''' <summary>The file copied to a new folder, so it is read from disk and not from RecordCache's memory.</summary>
    Friend Function CopyToNewFolder(ByVal file As String) As String
        Dim fresh As String = Path.Combine(NewFolder(), Path.GetFileName(file))
        IO.File.Copy(file, fresh)
        Return fresh
    End Function

    ''' <summary>
    ''' A started timer that every 50 ms hands the open forms to answer until it takes one (returns
    ''' True). Mono's MessageBox is a Form listed in Application.OpenForms.
    ''' </summary>
    Friend Function AnswerBoxes(ByVal answer As Func(Of Form, Boolean)) As Timer
        Dim answerer As New Timer
        answerer.Interval = 50
        AddHandler answerer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms
                    If answer(f) Then Exit For
                Next
            End Sub
        answerer.Start()
        Return answerer
    End Function

    ''' <summary>
    ''' The site stand-in (stubs/ranking) started on a free loopback port and made the default proxy,
    ''' as Battle.exe.config makes it the game's (GameStateTest puts the proxy back).
    ''' </summary>
    Friend Function StartSite(ByVal store As String) As RankingStub.RankingServer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim site As New RankingStub.RankingServer(port, store)
        site.Start()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy(Net.IPAddress.Loopback.ToString(), port)
        Return site
    End Function

    ''' <summary>AnswerBoxes that answers each message box OK and adds its title to boxes.</summary>
    Friend Function OkMessageBoxes(ByVal boxes As List(Of String)) As Timer
        Return AnswerBoxes(Function(f)
                               If Not IsMessageBox(f) Then Return False
                               boxes.Add(f.Text)
                               f.DialogResult = DialogResult.OK
                               Return True
                           End Function)
    End Function

    Friend Function IsMessageBox(ByVal f As Form) As Boolean
        Return f.GetType().Name = "MessageBoxForm"
    End Function

End Module

''' <summary>
''' A test class that changes the game's module state: the session, the file paths, the music
''' list and the web proxy are saved before each test and put back after it.
''' </summary>
Public MustInherit Class GameStateTest
    Implements IDisposable

    Private ReadOnly savedSession As GameSettings2 = GlobalData.ActiveSession
    Private ReadOnly savedPaths() As String = {GameSettings.DataFolder, GameSettings.SettingFilePath, GameSettings.WorldMapPath, GameSettings.CommanderFilePath, GameSettings.UnitFilePath, GameSettings.RankingFilePath}
    Private ReadOnly savedTracks() As Integer = AudioPlayer.BgmTracks
    Private ReadOnly savedProxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        GlobalData.ActiveSession = savedSession
        GameSettings.DataFolder = savedPaths(0)
        GameSettings.SettingFilePath = savedPaths(1)
        GameSettings.WorldMapPath = savedPaths(2)
        GameSettings.CommanderFilePath = savedPaths(3)
        GameSettings.UnitFilePath = savedPaths(4)
        GameSettings.RankingFilePath = savedPaths(5)
        AudioPlayer.BgmTracks = savedTracks
        Net.WebRequest.DefaultWebProxy = savedProxy
    End Sub

End Class
