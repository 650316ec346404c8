Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The window needs a display: the README's test command runs under xvfb-run.
''' </summary>
Public Class MainFormTests
    ''' <summary>
    ''' The shared default settings object: each test writes the saved values into it before a form
    ''' opens, and the Stop and Close tests read back what the form stored there.
    ''' </summary>
    Private ReadOnly Settings As Global.OnslaughtTracker.My.MySettings = Global.OnslaughtTracker.My.MySettings.Default

    ''' <summary>
    ''' With nothing saved for rank and division, the second case expects the lists to fall back to
    ''' Iron and D. Deleting the widget file first is what turns its path box MistyRose.
    ''' </summary>
    <Theory>
    <InlineData("Gold", "B", 3650, "Gold", "B")>
    <InlineData("", "", 0, "Iron", "D")>
    Public Sub TheWindowOpensWithTheSavedValuesAndAMissingWidgetInRed(savedRank As String, savedDivision As String, points As Integer, rank As String, division As String)
        Settings.WotInstallPath = "/games/wot"
        Settings.StartPoints = points
        Settings.StartRank = savedRank
        Settings.StartDivision = savedDivision
        File.Delete(WidgetPath)
        Using form As New MainForm()
            form.Show()
            Assert.Equal("/games/wot", form.txtWotPath.Text)
            Assert.Equal(points, form.numStartPoints.Value)
            Assert.Equal(rank, form.cmbStartRank.SelectedItem)
            Assert.Equal(division, form.cmbStartDivision.SelectedItem)
            Assert.Equal(WidgetPath, form.txtWidgetPath.Text)
            Assert.Equal(Color.MistyRose, form.txtWidgetPath.BackColor)
        End Using
    End Sub

    Private Function StartWithOneBattle(folder As String) As MainForm
        Settings.WotInstallPath = String.Empty
        Settings.StartPoints = 0
        ' Points are rating plus delta, so this battle ends on 3990 + 30 = 4020. That lies in
        ' Champion's range of 4000 to 9999 at index 0, which the Stop and Close tests read back as
        ' Champion E.
        Write(folder, "E-100_Mines", Engine(), Results(3990, 30))
        Dim form As New MainForm()
        form.Show()
        form.txtWotPath.Text = folder
        form.btnStart.PerformClick()
        Assert.False(form.txtWotPath.Enabled)
        Assert.True(WaitFor(Function()
                                ' The test thread owns the form, so each check pumps its pending
                                ' messages before reading the log text; the wait gives up after 20
                                ' seconds.
                                Application.DoEvents()
                                Return form.txtLog.Text.Contains("New battle recorded: E-100 on Mines (+30)")
                            End Function))
        Assert.Contains("] Tracker started.", form.txtLog.Text)
        Return form
    End Function

    <Fact>
    Public Sub StopSavesTheRatingAsTheNextStartValues()
        Using form = StartWithOneBattle(NewGameFolder())
            form.btnStop.PerformClick()
            Assert.True(form.txtWotPath.Enabled)
            Assert.Equal(4020, Settings.StartPoints)
            Assert.Equal("Champion", Settings.StartRank)
            Assert.Equal("E", Settings.StartDivision)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingStopsTheTrackerAndKeepsThePath()
        Dim folder = NewGameFolder()
        ' There is no Using block here because closing the form must itself stop the tracker and
        ' save both the rating and the typed folder.
        Dim form = StartWithOneBattle(folder)
        form.Close()
        Assert.Equal(4020, Settings.StartPoints)
        Assert.Equal(folder, Settings.WotInstallPath)
    End Sub
End Class
