' Polls the game's replays folder on a timer and takes at most one unhandled replay per tick. Each
' replay is read with OnslaughtReplayReader, the battle is added to a history, and an HTML file is
' written from a placeholder template. TrackerState carries everything kept between ticks: the
' history, the names of replays already handled, retry bookkeeping, the last rating, the rank
' config taken from the first successful replay, and the baseline points. Start creates a
' Threading.Timer whose callback uses an Interlocked flag so ticks never overlap, and Stop or
' Dispose tears the timer down. Callers observe progress through the LogMessage, StatusChanged and
' TrackerError events.
Imports System.Globalization
Imports System.IO
Imports System.Text

Friend Class TrackerState
    Public ReadOnly Property Config As TrackerConfig
    Public ReadOnly Property History As List(Of OnslaughtHistoryItem)
    Public ReadOnly Property TrackedReplays As HashSet(Of String)
    Public Property RetryReplay As String
    Public Property RetriesMade As Integer
    Public Property TrackerStartTime As DateTime
    Public Property LastRating As OnslaughtRating
    Public Property Comp7Config As Comp7Config
    Public Property PredefinedPoints As Integer

    Public Sub New(cfg As TrackerConfig)
        Config = cfg

        ' INITIALIZE VARIABLES
        History = New List(Of OnslaughtHistoryItem)()
        ' The set is case-insensitive to match the OrdinalIgnoreCase comparisons GetNewReplayFile
        ' uses on file names.
        TrackedReplays = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Only replays whose file-name timestamp is later than this moment are picked up, so
        ' replays already in the folder at startup are ignored.
        TrackerStartTime = DateTime.Now
        ' Seeded from the config so that GetLastRating has a value before any replay is processed.
        LastRating = New OnslaughtRating() With {
            .RankName = cfg.StartRank,
            .RankId = 0,
            .Points = cfg.StartPoints,
            .DivisionName = cfg.StartDivision,
            .DivisionId = 0
        }
        ' This is the baseline for the session boost. If StartPoints is 0, ProcessOnce derives the
        ' baseline from the first battle it records.
        PredefinedPoints = cfg.StartPoints
    End Sub
End Class

Public Class OnslaughtTracker
    Implements IDisposable

    Private ReadOnly _state As TrackerState
    Private ReadOnly _timerLock As New Object()
    Private _timer As Threading.Timer
    ''' <summary>
    ''' 0 means idle and 1 means a tick is running; TimerCallback sets it with Interlocked.Exchange.
    ''' </summary>
    Private _isProcessing As Integer = 0

    Public Event LogMessage(message As String)
    Public Event StatusChanged(status As String)
    Public Event TrackerError(message As String)

    Public Sub New(cfg As TrackerConfig)
        If cfg Is Nothing Then
            Throw New ArgumentNullException(NameOf(cfg))
        End If
        _state = New TrackerState(cfg)
    End Sub

    Public Sub Start()
        RaiseStatus("Running")

        ' PollInterval is in seconds and is truncated to whole milliseconds with a floor of 1. For
        ' example, 2.5 gives 2500, and 0.0004 gives 0, which is raised to 1.
        Dim intervalMs As Integer = Math.Max(1, CInt(Fix(_state.Config.PollInterval * 1000.0)))
        SyncLock _timerLock
            If _timer IsNot Nothing Then
                _timer.Dispose()
            End If
            ' A due time of 0 makes the first tick fire at once. Calling Start again disposes and
            ' replaces the existing timer.
            _timer = New Threading.Timer(AddressOf TimerCallback, Nothing, 0, intervalMs)
        End SyncLock
    End Sub

    Public Sub [Stop]()
        SyncLock _timerLock
            If _timer IsNot Nothing Then
                _timer.Dispose()
                _timer = Nothing
            End If
        End SyncLock
        RaiseStatus("Idle")
    End Sub

    Private Sub TimerCallback(state As Object)
        ' Exchange stores 1 and returns the previous value. A previous 1 means a tick is still
        ' running, so this tick is dropped rather than queued.
        If Threading.Interlocked.Exchange(_isProcessing, 1) = 1 Then
            Return ' processing already in progress
        End If

        Try
            ProcessOnce()
        Catch ex As Exception
            RaiseError(ex.Message)
        Finally
            _isProcessing = 0
        End Try
    End Sub

    Public Function GetLastRating() As OnslaughtRating
        Return _state.LastRating ' Return the current or last rating
    End Function

    ''' <summary>
    ''' Handles at most one replay per call. The _isProcessing guard applies only when this runs
    ''' from the timer. Errors inside the Try are reported through TrackerError, and the replay
    ''' stays in place to be picked again.
    ''' </summary>
    Public Sub ProcessOnce()
        ' Detect new replay.
        Dim newReplay = GetNewReplayFile()
        If String.IsNullOrEmpty(newReplay) Then
            RaiseStatus("Waiting for replays")
            Return
        End If

        Dim replayPath As String = Path.Combine(_state.Config.WotInstallPath, "replays", newReplay)
        RaiseLog("Processing replay " & replayPath)

        Try
            Dim replayReader As New OnslaughtReplayReader(replayPath, _state.Comp7Config)
            AddHandler replayReader.LogMessage, AddressOf RaiseLog

            ' Check if this is an Onslaught game
            If Not replayReader.IsOnslaughtGame() Then
                RaiseLog("Skipping non-Onslaught replay: " & newReplay)
                _state.TrackedReplays.Add(newReplay)
                Return
            End If

            ' The first time a replay lacks stats, it is remembered with zero retries.
            ' GetNewReplayFile then returns it first on later ticks, and each further miss adds
            ' one retry. For example, with MaxRetries 3, the fourth consecutive miss makes
            ' RetriesMade 3, and the replay is marked handled and dropped.
            If Not replayReader.IsReplayStatsValid() Then
                ' No battle results data available yet.
                If String.Equals(_state.RetryReplay, newReplay, StringComparison.OrdinalIgnoreCase) Then
                    _state.RetriesMade += 1
                    If _state.RetriesMade >= _state.Config.MaxRetries Then
                        RaiseLog("Exceeded retries for " & newReplay & "; skipping")
                        _state.RetryReplay = Nothing
                        _state.RetriesMade = 0
                        _state.TrackedReplays.Add(newReplay)
                    End If
                    Return
                Else
                    _state.RetryReplay = newReplay
                    _state.RetriesMade = 0
                    RaiseLog("Replay " & newReplay & " missing stats, will retry")
                    Return
                End If
            End If

            ' A replay that now has stats clears the retry state, so another replay can use it.
            If _state.RetryReplay IsNot Nothing AndAlso String.Equals(_state.RetryReplay, newReplay, StringComparison.OrdinalIgnoreCase) Then
                _state.RetryReplay = Nothing
                _state.RetriesMade = 0
            End If
            ' If this throws, the replay is neither added to History nor marked handled, so a
            ' later tick can pick it again.
            Dim newRecord = replayReader.ExtractBattleStats()
            _state.History.Add(newRecord)
            _state.TrackedReplays.Add(newReplay)

            ' The rank config is captured once, from the first replay that is recorded
            ' successfully.
            If _state.Comp7Config Is Nothing Then
                RaiseLog("Adding Onslaught config data")
                ' Grab comp7_rank_config from the replay reader
                _state.Comp7Config = replayReader.Config
            End If

            RaiseLog(String.Format(CultureInfo.InvariantCulture,
                    "New battle recorded: {0} on {1} ({2}{3})",
                    newRecord.Tank, newRecord.Map, If(newRecord.Delta >= 0, "+", String.Empty), newRecord.Delta))

            ' Compute current rating
            Dim currentRating As OnslaughtRating = Nothing
            If _state.Comp7Config IsNot Nothing Then
                currentRating = _state.Comp7Config.GetCurrentRating(newRecord)
                RaiseLog("Setting new rating: " & currentRating?.ToString())
            End If
            ' Update last rating
            If currentRating Is Nothing Then
                RaiseLog("Setting default rating")
                ' This fallback is used when no rating could be computed. It keeps the previous
                ' rank and division names and takes the points and rank id from the new record.
                currentRating = New OnslaughtRating() With {
                    .RankName = _state.LastRating.RankName,
                    .RankId = newRecord.RankId,
                    .Points = newRecord.Points,
                    .DivisionName = _state.LastRating.DivisionName,
                    .DivisionId = _state.LastRating.DivisionId
                }
            End If
            _state.LastRating = currentRating

            ' Establish baseline points
            If _state.PredefinedPoints = 0 Then
                _state.PredefinedPoints = newRecord.Points - newRecord.Delta
            End If

            ' Calculate boost and history.
            Dim boost = newRecord.Points - _state.PredefinedPoints
            ' Keeps the last HistorySize entries in oldest-first order. For example, Count 12 and
            ' HistorySize 5 give Skip(7); if HistorySize is at least Count, nothing is skipped.
            Dim recentHistory = _state.History.Skip(Math.Max(0, _state.History.Count - _state.Config.HistorySize)).ToList()

            HtmlFileOutput(_state.Config.Template, currentRating, recentHistory, boost, _state.Config.Output)
            RaiseStatus("Updated at " & DateTime.Now.ToShortTimeString())
        Catch ex As Exception
            RaiseError(String.Format(CultureInfo.InvariantCulture, "Failed to process replay {0}: {1}", newReplay, ex.Message))
        End Try
    End Sub

    Private Function GetNewReplays() As IEnumerable(Of String)
        Dim replayDir = Path.Combine(_state.Config.WotInstallPath, "replays")
        If Not Directory.Exists(replayDir) Then
            RaiseLog("Replay directory does not exist: " & replayDir)
            Return Enumerable.Empty(Of String)()
        End If

        ' Returns bare file names in whatever order the file system enumerates them.
        Return Directory.EnumerateFiles(replayDir, "*.wotreplay").Select(Function(p) Path.GetFileName(p))
    End Function

    Private Function GetNewReplayFile() As String
        For Each replay In GetNewReplays()
            ' Process the retry replay first.
            If _state.RetryReplay IsNot Nothing AndAlso String.Equals(replay, _state.RetryReplay, StringComparison.OrdinalIgnoreCase) Then
                Return replay
            End If

            If _state.TrackedReplays.Contains(replay) Then Continue For

            ' skip replay_last_battle.wotreplay & temp
            If replay.IndexOf("replay_last_battle", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                replay.IndexOf("temp", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Continue For
            End If

            ' Only consider Onslaught replays newer than the tracker start
            If replay.IndexOf("Onslaught", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Try
                    Dim replayDatetime = ParseReplayDatetime(replay)
                    If replayDatetime > _state.TrackerStartTime Then
                        Return replay
                    End If
                Catch ex As Exception
                    ' Skip replay files that do not conform to the expected format.
                End Try
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function ParseReplayDatetime(filename As String) As DateTime
        Dim parts = filename.Split("_"c)
        If parts.Length < 2 Then Throw New FormatException("Filename does not contain enough parts for date and time.")
        ' The first two underscore-separated parts must be an 8-digit yyyyMMdd date and a 4-digit
        ' HHmm time; anything else throws FormatException.
        Return DateTime.ParseExact(String.Format(CultureInfo.InvariantCulture, "{0}_{1}", parts(0), parts(1)), "yyyyMMdd_HHmm", CultureInfo.InvariantCulture)
    End Function

    Private Sub HtmlFileOutput(templateFile As String, rating As OnslaughtRating, history As IEnumerable(Of OnslaughtHistoryItem), boost As Integer, output As String)
        Dim baseDir = AppContext.BaseDirectory
        ' Relative template and output paths are resolved against the application base directory,
        ' not the current directory.
        Dim templatePath = If(Path.IsPathRooted(templateFile), templateFile, Path.Combine(baseDir, templateFile))
        If Not File.Exists(templatePath) Then
            Throw New FileNotFoundException("Template file not found.", templatePath)
        End If

        Dim templateText = File.ReadAllText(templatePath, Encoding.UTF8)

        ' Update the template values.
        templateText = templateText.Replace(":points:", rating.Points.ToString(CultureInfo.InvariantCulture))
        Dim ranksWithDivisions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Iron", "Bronze", "Silver", "Gold"
        }
        ' Only these ranks fill in :division:. For all other ranks, "-:division:" is removed
        ' together with its hyphen, so "x-:division:" becomes "x".
        If ranksWithDivisions.Contains(rating.RankName) Then
            templateText = templateText.Replace(":division:", rating.DivisionName.ToLowerInvariant())
        Else
            templateText = templateText.Replace("-:division:", String.Empty)
        End If
        templateText = templateText.Replace(":rank:", rating.RankName.ToLowerInvariant())

        Dim boostType As String
        If boost < 0 Then
            ' Ratings above 9999 use the legend variants, and a boost of exactly 0 counts as a
            ' boost rather than a strive.
            boostType = If(rating.Points > 9999, "strive-legend", "strive")
        Else
            boostType = If(rating.Points > 9999, "boost-legend", "boost")
        End If
        templateText = templateText.Replace(":boost:", boostType)

        ' Zero gives empty text and positive values get a plus sign: 25 becomes "+25" and -10
        ' stays "-10".
        Dim sessionText As String = If(boost = 0, String.Empty, String.Format(CultureInfo.InvariantCulture, "{0}{1}", If(boost < 0, String.Empty, "+"), boost))
        templateText = templateText.Replace(":session:", sessionText)

        ' Build tank history block.
        Dim blockBuilder As New StringBuilder()
        ' One table row per battle, oldest first. A delta of 0 is styled positive and shown as
        ' "+0".
        For Each item In history
            Dim css = If(item.Delta >= 0, "positive", "negative")
            Dim prefix = If(item.Delta >= 0, "+", String.Empty)
            blockBuilder.AppendFormat(CultureInfo.InvariantCulture,
                "<tr><td class=""map"">{0}</td><td class=""{1}"">{2}{3}</td></tr>",
                item.Map, css, prefix, item.Delta)
        Next

        templateText = templateText.Replace(":OnslaughtHistory:", blockBuilder.ToString())

        ' Write output file.
        Dim outputFile = If(Path.IsPathRooted(output), output, Path.Combine(baseDir, output))
        Dim directoryName = Path.GetDirectoryName(outputFile)
        If Not String.IsNullOrEmpty(directoryName) AndAlso Not Directory.Exists(directoryName) Then
            Directory.CreateDirectory(directoryName)
        End If
        ' The whole output file is rewritten on every processed replay.
        File.WriteAllText(outputFile, templateText, Encoding.UTF8)
    End Sub

    Public Sub RaiseLog(message As String)
        RaiseEvent LogMessage(message)
    End Sub

    Private Sub RaiseStatus(status As String)
        RaiseEvent StatusChanged(status)
    End Sub

    Private Sub RaiseError(message As String)
        RaiseEvent TrackerError(message)
    End Sub

    ''' <summary>
    ''' Disposing only stops the timer, which also raises an "Idle" status.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class
