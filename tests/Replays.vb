Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Xunit

' The tests share the widget file in the test folder and My.Settings, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes replays in the format of the stand-in game in stubs/, and waits on what the tracker does.
''' </summary>
Friend Module Replays
    Friend ReadOnly WidgetPath As String = Path.Combine(AppContext.BaseDirectory, "onslaught-widget.html")

    ''' <summary>
    ''' Iron to Gold with five divisions of 200 points each, Champion [4000,9999], Legend from 10000.
    ''' </summary>
    Friend Function RanksConfig() As JObject
        Dim divisions As New JArray()
        For i = 0 To 19
            divisions.Add(New JObject From {{"id", i + 1}, {"rank", i \ 5 + 1}, {"index", i Mod 5}, {"range", New JArray(i * 200, i * 200 + 199)}})
        Next
        divisions.Add(New JObject From {{"id", 21}, {"rank", 5}, {"index", 0}, {"range", New JArray(4000, 9999)}})
        divisions.Add(New JObject From {{"id", 22}, {"rank", 6}, {"index", 0}, {"range", New JArray(10000, Integer.MaxValue)}})
        Return New JObject From {{"divisions", divisions}}
    End Function

    Friend Function Engine(Optional map As String = "Mines", Optional gameplayId As String = "comp7", Optional vehicle As String = "germany-G56_E-100") As JObject
        Return New JObject From {
            {"gameplayID", gameplayId}, {"playerVehicle", vehicle}, {"mapDisplayName", map},
            {"serverSettings", New JObject From {{"comp7_ranks_config", RanksConfig()}}}
        }
    End Function

    Friend Function Results(rating As Integer, delta As Integer) As JArray
        Dim avatar As New JObject From {{"comp7Rating", rating}, {"comp7RatingDelta", delta}, {"comp7QualActive", False}, {"comp7Rank", New JArray(4, 3)}}
        Return New JArray(New JObject From {{"personal", New JObject From {{"avatar", avatar}}}, {"common", New JObject()}})
    End Function

    Friend Function NewGameFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "replays"))
        Return folder
    End Function

    ''' <summary>
    ''' A replay named two minutes ahead, so a tracker started within the next minute picks it, even
    ''' across the turn of a minute.
    ''' </summary>
    Friend Function Write(folder As String, name As String, ParamArray blocks As JToken()) As String
        Dim file = Path.Combine(folder, "replays", DateTime.Now.AddMinutes(2).ToString("yyyyMMdd_HHmm") & "_Onslaught_" & name & ".wotreplay")
        Using writer As New BinaryWriter(IO.File.Create(file))
            writer.Write(New Byte() {&H12, &H32, &H34, &H11})
            writer.Write(blocks.Length)
            For Each block In blocks
                Dim data = Encoding.UTF8.GetBytes(block.ToString())
                writer.Write(data.Length)
                writer.Write(data)
            Next
        End Using
        Return file
    End Function

    Friend Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(20)
        While Not condition()
            If DateTime.Now > deadline Then Return False
            Threading.Thread.Sleep(50)
        End While
        Return True
    End Function
End Module
