Imports Newtonsoft.Json.Linq

''' <summary>
''' The parsed blocks of one replay: block 0 and one entry for each later block.
''' </summary>
Public Class ReplayInfo
    Public Property EngineData As JToken
    Public Property ExtraData As List(Of JObject)
End Class
