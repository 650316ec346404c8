' Windows Forms window that collects a World of Tanks install folder and a starting rank, division
' and point count, then starts and stops an OnslaughtTracker built from those values. Starting
' builds a TrackerConfig from the controls, checks the folder, replaces any running tracker and
' subscribes to its three events. Stopping unsubscribes, stores the tracker's last rating in
' My.Settings and disposes it. Tracker events are marshalled onto the UI thread with BeginInvoke
' before they touch the log or status label. The form also shows where the widget HTML file sits
' next to the executable and can copy it as a path or as a file URL.
Imports System.IO

Public Class MainForm

    Private currentConfig As TrackerConfig
    Private tracker As OnslaughtTracker
    Private _widgetFullPath As String
    ''' <summary>
    ''' Lock object used only by AppendLog, so log entries are appended one at a time.
    ''' </summary>
    Private ReadOnly syncRoot As New Object

    Public Sub New()
        ' Required by the designer
        InitializeComponent()

        ' Set default selections
        cmbStartRank.SelectedIndex = 0      ' Iron
        ' These defaults hold unless MainForm_Load finds a saved rank or division that matches a
        ' list item.
        cmbStartDivision.SelectedIndex = 1  ' D
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Load into controls
        txtWotPath.Text = My.Settings.WotInstallPath
        numStartPoints.Value = My.Settings.StartPoints

        ' Try apply last-known start rank
        Dim lastRank As String = My.Settings.StartRank
        If Not String.IsNullOrEmpty(lastRank) Then
            ' A saved value that is not in the list is ignored, so the constructor's default
            ' selection stays.
            If cmbStartRank.Items.Contains(lastRank) Then
                cmbStartRank.SelectedItem = lastRank
            End If
        End If

        ' Try apply last-known division into the start-division ComboBox
        Dim lastDiv As String = My.Settings.StartDivision
        If Not String.IsNullOrEmpty(lastDiv) Then
            If cmbStartDivision.Items.Contains(lastDiv) Then
                cmbStartDivision.SelectedItem = lastDiv
            End If
        End If
        Dim widgetPath As String = Path.Combine(AppContext.BaseDirectory, "onslaught-widget.html")
        ' A rooted result is used as is; otherwise it is resolved against Application.StartupPath.
        If Path.IsPathRooted(widgetPath) = False Then
            Me._widgetFullPath = Path.Combine(Application.StartupPath, widgetPath)
        Else
            Me._widgetFullPath = widgetPath
        End If

        ' Display the widget file path for the user
        Me.txtWidgetPath.Text = Me._widgetFullPath

        ' Visually indicate whether the file exists
        UpdatePathVisualState()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only the install path is written here; rank, division and points are written by
        ' SaveLastRating. The OnFormClosing override runs StopTracker before MyBase.OnFormClosing
        ' raises this event.
        My.Settings.WotInstallPath = txtWotPath.Text
    End Sub

    Private Sub SaveLastRating(LastRating As OnslaughtRating)
        If LastRating IsNot Nothing Then
            My.Settings.StartPoints = LastRating.Points
            My.Settings.StartDivision = LastRating.DivisionName
            My.Settings.StartRank = LastRating.RankName
        End If
        ' Save runs even when no rating is available, so values already written to My.Settings,
        ' such as the install path from UpdateConfigFromControls, are still stored.
        My.Settings.Save()
    End Sub

    Private Sub btnCopyFsPath_Click(sender As Object, e As EventArgs) Handles btnCopyFsPath.Click
        Try
            Clipboard.SetText(Me._widgetFullPath)
            MessageBox.Show("Path copied to clipboard.", "Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Could not copy path to clipboard: " & ex.Message, "Clipboard Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnCopyFileUrl_Click(sender As Object, e As EventArgs) Handles btnCopyFileUrl.Click
        Try
            Dim u As New Uri(Me._widgetFullPath)
            Clipboard.SetText(u.AbsoluteUri)
            MessageBox.Show("URL copied to clipboard.", "Copied", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Could not build/copy file URL: " & ex.Message, "Clipboard Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub UpdatePathVisualState()
        ' Called only from MainForm_Load, so the colour and Tag show whether the file existed at
        ' startup.
        If File.Exists(Me._widgetFullPath) Then
            ' Normal style
            Me.txtWidgetPath.BackColor = SystemColors.Window
            Me.txtWidgetPath.ForeColor = SystemColors.WindowText
            Me.txtWidgetPath.Tag = "exists"
        Else
            ' Light red background for missing file
            Me.txtWidgetPath.BackColor = Color.MistyRose
            Me.txtWidgetPath.ForeColor = SystemColors.WindowText
            Me.txtWidgetPath.Tag = "missing"
        End If
    End Sub

    Private Sub btnBrowseWot_Click(sender As Object, e As EventArgs) Handles btnBrowseWot.Click
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Select World of Tanks installation directory"
            dlg.SelectedPath = txtWotPath.Text
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtWotPath.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Try
            ' This also writes the install path to My.Settings, even when the directory check
            ' below then fails.
            Dim cfg = UpdateConfigFromControls()

            ' Validate install directory
            If Not Directory.Exists(cfg.WotInstallPath) Then
                Throw New DirectoryNotFoundException($"World of Tanks directory does not exist: {cfg.WotInstallPath}")
            End If

            ' Stop existing tracker if any
            StopTracker()

            ' Create and start fresh tracker with config
            tracker = New OnslaughtTracker(cfg)
            ' Handlers are attached before Start so that messages raised while starting reach the
            ' form.
            AddHandler tracker.LogMessage, AddressOf OnTrackerLog
            AddHandler tracker.StatusChanged, AddressOf OnTrackerStatus
            AddHandler tracker.TrackerError, AddressOf OnTrackerError

            tracker.Start()
            currentConfig = cfg
            AppendLog("Tracker started.")
            SetRunningState(True)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Unable to start tracker", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        StopTracker()
    End Sub

    Private Sub StopTracker()
        ' With no tracker, only the controls and status label are reset to idle, so this is
        ' harmless to call repeatedly, as btnStart_Click and OnFormClosing both do.
        If tracker IsNot Nothing Then
            RemoveHandler tracker.LogMessage, AddressOf OnTrackerLog
            RemoveHandler tracker.StatusChanged, AddressOf OnTrackerStatus
            RemoveHandler tracker.TrackerError, AddressOf OnTrackerError
            ' The rating is read before Dispose, and the handlers have already been removed, so
            ' the form gets no further events from this tracker.
            Dim lastRating As OnslaughtRating = tracker.GetLastRating()
            SaveLastRating(lastRating)
            tracker.Dispose()
            tracker = Nothing
            AppendLog("Tracker stopped.")
        End If
        SetRunningState(False)
        UpdateStatus("Idle")
    End Sub

    Private Sub SetRunningState(isRunning As Boolean)
        btnStart.Enabled = Not isRunning
        btnStop.Enabled = isRunning
        txtWotPath.Enabled = Not isRunning
        btnBrowseWot.Enabled = Not isRunning
        numStartPoints.Enabled = Not isRunning
        cmbStartRank.Enabled = Not isRunning
        cmbStartDivision.Enabled = Not isRunning
    End Sub

    Private Sub LoadConfigToControls(cfg As TrackerConfig)
        txtWotPath.Text = cfg.WotInstallPath
        ' The value is clamped to the control's range because NumericUpDown throws when Value is
        ' set outside Minimum..Maximum; e.g. 5000 with a maximum of 3000 gives 3000.
        numStartPoints.Value = Math.Max(numStartPoints.Minimum, Math.Min(numStartPoints.Maximum, CDec(cfg.StartPoints)))

        ' A blank or whitespace-only rank falls back to Iron.
        cmbStartRank.SelectedItem = If(String.IsNullOrWhiteSpace(cfg.StartRank), "Iron", cfg.StartRank)

        ' Unlike the rank, an unknown division falls back to the first list item.
        If Not cmbStartDivision.Items.Contains(cfg.StartDivision) Then
            cmbStartDivision.SelectedIndex = 0
        Else
            cmbStartDivision.SelectedItem = cfg.StartDivision
        End If
    End Sub

    Private Function UpdateConfigFromControls() As TrackerConfig
        Dim cfg As New TrackerConfig()
        cfg.WotInstallPath = txtWotPath.Text.Trim()
        ' CInt rounds half to even, so a value of 2.5 would give 2.
        cfg.StartPoints = CInt(numStartPoints.Value)
        ' TryCast yields Nothing when nothing is selected, so the rank falls back to Iron and the
        ' division falls back to an empty string.
        cfg.StartRank = If(TryCast(cmbStartRank.SelectedItem, String), "Iron")
        cfg.StartDivision = If(TryCast(cmbStartDivision.SelectedItem, String), String.Empty)

        ' Persist UI-derived values back to My.Settings immediately
        My.Settings.WotInstallPath = cfg.WotInstallPath

        Return cfg
    End Function

    Private Sub OnTrackerLog(message As String)
        ' Tracker events may be raised on another thread, and the controls may only be changed on
        ' the thread that created them.
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf AppendLog), message)
        Else
            AppendLog(message)
        End If
    End Sub

    Private Sub OnTrackerStatus(status As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf UpdateStatus), status)
        Else
            UpdateStatus(status)
        End If
    End Sub

    Private Sub OnTrackerError(message As String)
        If InvokeRequired Then
            ' Errors go to the same log with an ERROR: prefix; no dialog is shown.
            BeginInvoke(New Action(Of String)(AddressOf AppendLog), "ERROR: " & message)
        Else
            AppendLog("ERROR: " & message)
        End If
    End Sub

    Private Sub AppendLog(message As String)
        If message Is Nothing Then Return
        SyncLock syncRoot
            ' The message Tracker started. becomes [yyyy-MM-dd HH:mm:ss] Tracker started., with
            ' the current local time in place of the pattern.
            Dim entry = $"[{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}] {message}"
            ' A newline is added only between entries, so the log never begins with a blank line.
            If txtLog.TextLength > 0 Then txtLog.AppendText(Environment.NewLine)
            txtLog.AppendText(entry)
            ' The caret is moved to the end so that ScrollToCaret keeps the newest entry in view.
            txtLog.SelectionStart = txtLog.TextLength
            txtLog.ScrollToCaret()
        End SyncLock
    End Sub

    Private Sub UpdateStatus(status As String)
        lblStatus.Text = "Status: " & status
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The tracker is stopped and its rating saved before the base call raises FormClosing.
        StopTracker()
        MyBase.OnFormClosing(e)
    End Sub

End Class
