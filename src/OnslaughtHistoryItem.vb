''' <summary>
''' One recorded battle: Points is the rating after it, and RankId and DivisionIndex the rank and
''' division held before it.
''' </summary>
Public Class OnslaughtHistoryItem
    Public Property Tank As String
    Public Property Map As String
    Public Property Points As Integer
    Public Property Delta As Integer
    Public Property RankId As Integer
    Public Property DivisionIndex As Integer
End Class
