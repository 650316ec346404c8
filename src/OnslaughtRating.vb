''' <summary>
''' A rating as the widget shows it and MainForm stores it for the next start.
''' </summary>
Public Class OnslaughtRating
    Public Property RankName As String
    Public Property RankId As Integer
    Public Property Points As Integer
    Public Property DivisionName As String
    Public Property DivisionId As Integer

    Public Overrides Function ToString() As String
        Return $"{RankName} {DivisionName}, {Points} points"
    End Function
End Class
