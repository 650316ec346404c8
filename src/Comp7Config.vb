Imports Newtonsoft.Json.Linq

''' <summary>
''' The replay's comp7_ranks_config: its "divisions" list gives the rank and division that hold a
''' rating.
''' </summary>
Public Class Comp7Config
    ' In the order of MainForm's rank and division lists: rank ids 1 to 6 and division index 0 to 4.
    Private Shared ReadOnly RankNames As String() = {"Iron", "Bronze", "Silver", "Gold", "Champion", "Legend"}
    Private Shared ReadOnly DivisionNames As String() = {"E", "D", "C", "B", "A"}
    Private ReadOnly _divisions As JArray

    Public Sub New(ranksConfig As JObject)
        _divisions = DirectCast(ranksConfig("divisions"), JArray)
    End Sub

    ''' <summary>
    ''' The first division whose range, both ends included, holds the battle's points; Nothing when
    ''' none does.
    ''' </summary>
    Public Function GetCurrentRating(item As OnslaughtHistoryItem) As OnslaughtRating
        For Each division As JToken In _divisions
            Dim range As JToken = division("range")
            If item.Points >= CType(range(0), Integer) AndAlso item.Points <= CType(range(1), Integer) Then
                Dim rankId As Integer = CType(division("rank"), Integer)
                Return New OnslaughtRating() With {
                    .RankName = RankNames(rankId - 1),
                    .RankId = rankId,
                    .Points = item.Points,
                    .DivisionName = DivisionNames(CType(division("index"), Integer)),
                    .DivisionId = CType(division("id"), Integer)
                }
            End If
        Next
        Return Nothing
    End Function
End Class
