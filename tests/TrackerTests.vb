Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class TrackerTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so both lists start empty and collect only that
    ''' test's LogMessage and TrackerError events.
    ''' </summary>
    Private ReadOnly _log As New List(Of String)
    Private ReadOnly _errors As New List(Of String)

    Private Function NewTracker(folder As String, Optional startPoints As Integer = 0, Optional startRank As String = "Iron", Optional startDivision As String = "D", Optional pollInterval As Double = 3) As OnslaughtTracker
        ' All tests share the widget file, so it is removed before each tracker runs and a test
        ' sees only its own output.
        File.Delete(WidgetPath)
        Dim tracker As New OnslaughtTracker(New TrackerConfig() With {
            .WotInstallPath = folder, .StartPoints = startPoints, .StartRank = startRank, .StartDivision = startDivision, .PollInterval = pollInterval})
        AddHandler tracker.LogMessage, AddressOf _log.Add
        AddHandler tracker.TrackerError, AddressOf _errors.Add
        Return tracker
    End Function

    ''' <summary>
    ''' Starting from 3900 in Gold B, the battles end on 3990 + 30 = 4020 and then 4020 - 45 = 3975.
    ''' Since 3975 lies in 3800 to 3999, the fifth Gold division, the widget shows gold-a, with one
    ''' table row per battle.
    ''' </summary>
    <Fact>
    Public Sub TracksBattlesIntoTheWidget()
        Dim folder = NewGameFolder()
        Dim tracker = NewTracker(folder, 3900, "Gold", "B")
        Write(folder, "E-100_Mines", Engine(), Results(3990, 30))
        ' Each ProcessOnce call is one poll, finished before it returns, so the second replay is
        ' written only after the first is recorded.
        tracker.ProcessOnce()
        Write(folder, "E-100_Prokhorovka", Engine("Prokhorovka"), Results(4020, -45))
        tracker.ProcessOnce()

        Dim widget = File.ReadAllText(WidgetPath)
        Assert.Contains("<span class=""points"">3975</span>", widget)
        Assert.Contains("<span class=""rank"">gold-a</span>", widget)
        Assert.Contains("class=""widget boost""", widget)
        Assert.Contains("<span class=""session"">+75</span>", widget)
        Assert.Equal(2, Regex.Matches(widget, "<tr>").Count)
        Assert.Contains("Block count: 2", _log)
        Assert.Contains("New battle recorded: E-100 on Prokhorovka (-45)", _log)
        Assert.Contains("Setting new rating: Gold A, 3975 points", _log)
        Assert.Empty(_errors)
    End Sub

    <Fact>
    Public Sub SkipsAnotherModeAtOnceAndAReplayWithoutResultsAfterMaxRetries()
        Dim folder = NewGameFolder()
        Dim tracker = NewTracker(folder)
        Write(folder, "ctf", Engine(gameplayId:="ctf"), Results(1000, 20))
        Write(folder, "unfinished", Engine())
        For i = 1 To 6
            tracker.ProcessOnce()
        Next

        ' One read of the other mode and four of the unfinished battle; the sixth poll finds nothing.
        Assert.Equal(5, _log.Where(Function(line) line.StartsWith("Processing replay")).Count())
        Assert.Single(_log, Function(line) line.StartsWith("Skipping non-Onslaught replay"))
        Assert.Single(_log, Function(line) line.EndsWith("missing stats, will retry"))
        Assert.Single(_log, Function(line) line.StartsWith("Exceeded retries"))
        ' Neither replay yields a battle, so no widget file is ever written.
        Assert.False(File.Exists(WidgetPath))
    End Sub

    <Fact>
    Public Sub ABrokenReplayIsReportedEachPollAndNotRecorded()
        Dim folder = NewGameFolder()
        Dim tracker = NewTracker(folder, 1000)
        ' Write returns the replay's path, and overwriting it with plain text makes every poll
        ' fail. Each of the two polls raises TrackerError, and the rating stays at the start value
        ' of 1000.
        File.WriteAllText(Write(folder, "broken"), "not a replay")
        tracker.ProcessOnce()
        tracker.ProcessOnce()

        Assert.Equal(2, _errors.Count)
        Assert.StartsWith("Failed to process replay", _errors(0))
        Assert.Equal(1000, tracker.GetLastRating().Points)
        Assert.False(File.Exists(WidgetPath))
    End Sub

    ''' <summary>
    ''' Points are rating plus delta: 4020 is Champion, 10010 is Legend, and -110 is below every
    ''' range, so the widget keeps the start rank Silver C. The session shows the one battle's
    ''' delta.
    ''' </summary>
    <Theory>
    <InlineData(3990, 30, "Iron", "D", "champion", "boost")>
    <InlineData(10030, -20, "Iron", "D", "legend", "strive-legend")>
    <InlineData(-100, -10, "Silver", "C", "silver-c", "strive")>
    Public Sub TheWidgetShowsTheRankDivisionAndBoost(rating As Integer, delta As Integer, startRank As String, startDivision As String, rankText As String, boost As String)
        Dim folder = NewGameFolder()
        Dim tracker = NewTracker(folder, 0, startRank, startDivision)
        Write(folder, "battle", Engine(), Results(rating, delta))
        tracker.ProcessOnce()

        Dim widget = File.ReadAllText(WidgetPath)
        Assert.Contains($"<span class=""rank"">{rankText}</span>", widget)
        Assert.Contains($"class=""widget {boost}""", widget)
        ' The format +0;-0 puts a sign on both cases, so 30 renders as +30 and -20 as -20.
        Assert.Contains($"<span class=""session"">{delta:+0;-0}</span>", widget)
        Assert.Empty(_errors)
    End Sub

    <Fact>
    Public Sub StartPollsByItselfUntilStopped()
        Dim folder = NewGameFolder()
        Using tracker = NewTracker(folder, pollInterval:=0.1)
            Write(folder, "first", Engine(), Results(1000, 20))
            tracker.Start()
            Assert.True(WaitFor(Function() File.Exists(WidgetPath)))
            tracker.Stop()
            ' The pause lets a poll already under way finish before the widget is deleted. The
            ' second replay then has about ten poll intervals to appear, and must not.
            Threading.Thread.Sleep(300)
            File.Delete(WidgetPath)
            Write(folder, "second", Engine(), Results(1020, 20))
            Threading.Thread.Sleep(1000)
            Assert.False(File.Exists(WidgetPath))
        End Using
    End Sub

    ''' <summary>
    ''' These are range edges in the test config. 199 and 200 sit on either side of the first two
    ''' Iron divisions, ids 1 and 2 at indexes 0 and 1, named E and D. 3999 closes Gold at id 20,
    ''' index 4, and -1 lies below every range.
    ''' </summary>
    <Theory>
    <InlineData(199, "Iron", "E", 1)>
    <InlineData(200, "Iron", "D", 2)>
    <InlineData(3999, "Gold", "A", 20)>
    <InlineData(4000, "Champion", "E", 21)>
    <InlineData(Integer.MaxValue, "Legend", "E", 22)>
    <InlineData(-1, Nothing, Nothing, 0)>
    Public Sub Comp7ConfigFindsTheDivisionThatHoldsThePoints(points As Integer, rank As String, division As String, id As Integer)
        Dim rating = New Comp7Config(RanksConfig()).GetCurrentRating(New OnslaughtHistoryItem() With {.Points = points})
        Assert.Equal(rank Is Nothing, rating Is Nothing)
        Assert.Equal(rank, rating?.RankName)
        Assert.Equal(division, rating?.DivisionName)
        ' If maps a missing rating to 0, which no division id in the test config uses.
        Assert.Equal(id, If(rating?.DivisionId, 0))
        Assert.Equal(If(rank Is Nothing, 0, points), If(rating?.Points, 0))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TheReaderTakesBothShapesOfResults(nested As Boolean)
        Dim resultsBlock As JToken = Results(3600, 50)
        ' The results block arrives either as the list itself or wrapped in one more list, and
        ' both must give the same battle.
        If nested Then resultsBlock = New JArray() From {resultsBlock}
        Dim file = Write(NewGameFolder(), "shapes", Engine("Ruinberg", vehicle:="uk-GB91_Super_Conqueror"), resultsBlock)
        Dim reader As New OnslaughtReplayReader(file, Nothing)

        Dim item = reader.ExtractBattleStats()
        Assert.Equal("Super Conqueror", item.Tank)
        Assert.Equal("Ruinberg", item.Map)
        ' This is 3600 plus the delta of 50; rank 4 and division index 3 come from the comp7Rank
        ' pair that Results writes.
        Assert.Equal(3650, item.Points)
        Assert.Equal(50, item.Delta)
        Assert.Equal(4, item.RankId)
        Assert.Equal(3, item.DivisionIndex)
        Assert.NotNull(reader.Config)
    End Sub
End Class
