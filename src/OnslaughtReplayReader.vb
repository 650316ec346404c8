' Reads a World of Tanks replay file: it checks a fixed 4-byte signature, then reads an Int32
' block count followed by length-prefixed UTF-8 JSON blocks. The first block is kept whole as
' EngineData, and each later block is cut down to four known sections in ExtraData.
' IsOnslaughtGame, IsReplayStatsValid and ExtractBattleStats each call GetReplayData, so every
' call reopens and rereads the file and nothing is cached between them. ExtractBattleStats
' replaces the held Comp7Config with one built from the replay's server settings, and the Config
' property exposes it to callers. Progress and parse failures are reported only through the
' LogMessage event.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class OnslaughtReplayReader
    ''' <summary>
    ''' The first four bytes of every accepted file must equal these; GetReplayData compares them
    ''' with SequenceEqual and throws otherwise.
    ''' </summary>
    Private Shared ReadOnly ReplaySignature As Byte() = New Byte() {&H12, &H32, &H34, &H11}
    Private ReadOnly _replayPath As String
    Private _config As Comp7Config
    Private _replayData As ReplayInfo

    Public ReadOnly Property Config As Comp7Config
        Get
            Return _config
        End Get
    End Property

    ''' <summary>
    ''' Only the path is checked here (it must exist and end in .wotreplay, compared
    ''' case-insensitively); the contents are not read until GetReplayData runs.
    ''' </summary>
    Public Sub New(replayPath As String, config As Comp7Config)
        _replayPath = replayPath
        _config = config

        If Not File.Exists(_replayPath) Then
            Throw New FileNotFoundException("Replay file not found.", _replayPath)
        End If

        If Not _replayPath.EndsWith(".wotreplay", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Replay must have wotreplay extension", "replayPath")
        End If
    End Sub

    Public Function GetReplayData() As ReplayInfo
        Dim replayInfo As New ReplayInfo()
        ' Open file stream
        Using fileStream As New FileStream(_replayPath, FileMode.Open, FileAccess.Read)
            Dim reader As New BinaryReader(fileStream)

            Dim signature As Byte() = reader.ReadBytes(4) ' Avoid reading more than 4 bytes
            If Not signature.SequenceEqual(ReplaySignature) Then Throw New Exception($"File {_replayPath} is not a valid replay")

            ' Read block count
            Dim blockCount As Int32 = reader.ReadInt32()
            RaiseLog("Block count: " & blockCount)

            ' Read blocks
            Dim extraDataList As New List(Of JObject)()
            ' Each block is an Int32 length (little-endian, as BinaryReader reads it) followed by
            ' that many bytes. With a count of zero the loop does not run, so ExtraData is empty
            ' and EngineData is never set. A file that ends early makes ReadInt32 throw
            ' EndOfStreamException.
            For i As Integer = 0 To blockCount - 1
                ' Read block size
                Dim blockSize As Int32 = reader.ReadInt32()

                ' Read block data
                Dim blockData As Byte() = reader.ReadBytes(blockSize)

                ' Convert byte array to string using UTF-8 encoding
                Dim jsonString As String = Encoding.UTF8.GetString(blockData)

                RaiseLog("Reading block #" & i & " with size " & blockSize)
                ' Block 0 holds the engine and session data. It is parsed outside the Try, so
                ' malformed JSON here escapes GetReplayData as an exception.
                If i = 0 Then
                    replayInfo.EngineData = JToken.Parse(jsonString)
                Else
                    ' A later block that fails to parse is logged and replaced with Nothing
                    ' instead of stopping the read.
                    Try
                        Dim parsedToken As JToken = JToken.Parse(jsonString)
                        Dim filteredBlock As New JObject()
                        Dim dataObject As JObject = Nothing

                        ' Handle both array and direct object formats
                        Select Case parsedToken.Type
                            ' Three layouts are accepted and only the first element is used:
                            ' [[{...}, ...]] gives the inner first object, [{...}, ...] gives the
                            ' first object, and {...} is used directly. Any other shape leaves
                            ' dataObject as Nothing.
                            Case JTokenType.Array
                                Dim arr As JArray = DirectCast(parsedToken, JArray)
                                If arr.Count > 0 Then
                                    Dim firstElement As JToken = arr(0)
                                    If firstElement.Type = JTokenType.Array Then
                                        Dim nestedArr As JArray = DirectCast(firstElement, JArray)
                                        If nestedArr.Count > 0 AndAlso nestedArr(0).Type = JTokenType.Object Then
                                            dataObject = DirectCast(nestedArr(0), JObject)
                                        End If
                                    ElseIf firstElement.Type = JTokenType.Object Then
                                        dataObject = DirectCast(firstElement, JObject)
                                    End If
                                End If
                            Case JTokenType.Object
                                dataObject = DirectCast(parsedToken, JObject)
                        End Select

                        ' If no object was found, filteredBlock stays empty but is still added
                        ' below. As a result ExtraData always has exactly one entry per block
                        ' after block 0.
                        If dataObject IsNot Nothing Then
                            ' Keep only the relevant sections
                            Dim sectionsToFilter As String() = {"personal", "players", "vehicles", "common"}
                            ' Sections that are missing are left out rather than set to null.
                            ' Downstream code tests for each one with IsNot Nothing.
                            For Each section As String In sectionsToFilter
                                Dim sectionToken As JToken = dataObject(section)
                                If sectionToken IsNot Nothing Then
                                    filteredBlock(section) = sectionToken
                                End If
                            Next
                        End If

                        extraDataList.Add(filteredBlock)
                    Catch ex As Exception
                        ' If parsing fails, log the block and keep a placeholder
                        RaiseLog("Failed to parse extra data block #" & i & ": " & ex.Message)
                        RaiseLog("Raw JSON: " & jsonString)
                        ' The placeholder keeps positions aligned, so ExtraData(k) always
                        ' corresponds to block k+1.
                        extraDataList.Add(Nothing) ' Just add null instead of trying to process incompatible data
                    End Try
                End If
            Next

            ' Save extra data in replayInfo
            replayInfo.ExtraData = extraDataList

        End Using
        Return replayInfo
    End Function

    ''' <summary>
    ''' Rereads the file and returns True only when EngineData has a gameplayID equal to "comp7",
    ''' ignoring case.
    ''' </summary>
    Public Function IsOnslaughtGame() As Boolean
        Dim replayInfo As ReplayInfo = GetReplayData()
        ' Accessing data values from JSON
        If replayInfo.EngineData("gameplayID") IsNot Nothing Then
            Return String.Equals(replayInfo.EngineData.Value(Of String)("gameplayID"), "comp7", StringComparison.OrdinalIgnoreCase)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads the file twice, once here and once inside IsOnslaughtGame. The Count test includes
    ''' empty and Nothing entries, so it only shows that at least one block follows the engine
    ''' block.
    ''' </summary>
    Public Function IsReplayStatsValid() As Boolean
        Dim replayInfo As ReplayInfo = GetReplayData()

        ' Check if it's not an Onslaught game
        If Not IsOnslaughtGame() Then
            Return False
        End If

        ' Check if extra data contains any blocks
        If replayInfo.ExtraData.Count > 0 AndAlso replayInfo.ExtraData IsNot Nothing Then
            Return True
        End If

        ' If none of the above conditions are met, return False
        Return False
    End Function


    ''' <summary>
    ''' Builds one history entry from the first ExtraData block that has personal.avatar, and throws
    ''' InvalidOperationException if no block has one.
    ''' </summary>
    Public Function ExtractBattleStats() As OnslaughtHistoryItem
        Dim replayInfo As ReplayInfo = GetReplayData()

        ' Extract values from replay info
        Dim vehicleId As String = ""
        Dim mapDisplayName As String = "Unknown"

        If replayInfo.EngineData("playerVehicle") IsNot Nothing Then
            vehicleId = CType(replayInfo.EngineData("playerVehicle"), String)
        End If
        ' Extract tank cut name
        Dim tankCutName As String = ""
        ' The tank name is the text after the first underscore, with the remaining underscores
        ' turned into spaces. For example, "abc_T_34_85" becomes "T 34 85", and a value with no
        ' underscore is kept whole.
        Dim index As Integer = vehicleId.IndexOf("_"c)
        If index >= 0 Then
            tankCutName = vehicleId.Substring(index + 1)
        Else
            tankCutName = vehicleId
        End If
        tankCutName = tankCutName.Replace("_", " ")

        If replayInfo.EngineData("mapDisplayName") IsNot Nothing Then
            mapDisplayName = CType(replayInfo.EngineData("mapDisplayName"), String)
        End If

        ' Accessing server settings for the ranks configuration
        Dim comp7RanksConfig As JObject = DirectCast(DirectCast(replayInfo.EngineData("serverSettings"), JObject)("comp7_ranks_config"), JObject)
        RaiseLog(comp7RanksConfig.ToString())

        ' Update comp7 config data
        _config = New Comp7Config(comp7RanksConfig)

        ' Find avatar object via extra data
        If replayInfo.ExtraData.Count > 0 AndAlso replayInfo.ExtraData IsNot Nothing Then
            For Each item As JObject In replayInfo.ExtraData
                Dim personalObj As JObject = Nothing

                ' For Onslaught replays, extra data contains "personal" object directly
                If item IsNot Nothing AndAlso item("personal") IsNot Nothing Then
                    personalObj = DirectCast(item("personal"), JObject)
                End If

                If personalObj IsNot Nothing AndAlso personalObj("avatar") IsNot Nothing Then
                    Dim avatar As JObject = DirectCast(personalObj("avatar"), JObject)

                    ' Try to get the rating data
                    Dim comp7RatingDelta As Integer = CType(avatar("comp7RatingDelta"), Integer)
                    Dim comp7QualActive As Boolean = CType(avatar("comp7QualActive"), Boolean)
                    Dim comp7Rating As Integer = CType(avatar("comp7Rating"), Integer)

                    ' comp7Rank is read as a two-element array: index 0 is the rank id and index 1
                    ' is the division index.
                    Dim comp7Rank As JArray = DirectCast(avatar("comp7Rank"), JArray)
                    Dim comp7RankId As Integer = CType(comp7Rank(0), Integer)
                    Dim comp7DivisionIndex As Integer = CType(comp7Rank(1), Integer)

                    ' Points is the rating after the battle. For example, comp7Rating 1200 and
                    ' comp7RatingDelta -15 give Points 1185 and Delta -15.
                    Return New OnslaughtHistoryItem() With {
                        .Tank = tankCutName,
                        .Map = mapDisplayName,
                        .Points = comp7Rating + comp7RatingDelta,
                        .Delta = comp7RatingDelta,
                        .RankId = comp7RankId,
                        .DivisionIndex = comp7DivisionIndex
                    }
                End If
            Next
        End If

        ' If we couldn't find an avatar, throw an exception
        Throw New InvalidOperationException("Unable to extract battle stats from replay")
    End Function

    Public Event LogMessage(message As String)

    ''' <summary>
    ''' OnslaughtTracker subscribes its own RaiseLog to LogMessage, so messages from the reader
    ''' appear in the tracker's log.
    ''' </summary>
    Public Sub RaiseLog(message As String)
        RaiseEvent LogMessage(message)
    End Sub
End Class
