''' <summary>
''' What one tracker runs with. MainForm sets the install path and the start rating; the rest keep
''' these defaults.
''' </summary>
Public Class TrackerConfig
    Public Property WotInstallPath As String
    Public Property StartPoints As Integer
    Public Property StartRank As String
    Public Property StartDivision As String
    ''' <summary>
    ''' Seconds between two polls of the replay folder.
    ''' </summary>
    Public Property PollInterval As Double = 3
    Public Property MaxRetries As Integer = 3
    Public Property HistorySize As Integer = 5
    ''' <summary>
    ''' Relative template and output paths resolve against the application folder.
    ''' </summary>
    Public Property Template As String = "onslaught-template.html"
    Public Property Output As String = "onslaught-widget.html"
End Class
