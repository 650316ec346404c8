<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblWotPath = New System.Windows.Forms.Label()
        Me.txtWotPath = New System.Windows.Forms.TextBox()
        Me.btnBrowseWot = New System.Windows.Forms.Button()
        Me.lblStartPoints = New System.Windows.Forms.Label()
        Me.numStartPoints = New System.Windows.Forms.NumericUpDown()
        Me.lblStartRank = New System.Windows.Forms.Label()
        Me.cmbStartRank = New System.Windows.Forms.ComboBox()
        Me.lblStartDivision = New System.Windows.Forms.Label()
        Me.cmbStartDivision = New System.Windows.Forms.ComboBox()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnCopyFileUrl = New System.Windows.Forms.Button()
        Me.btnCopyFsPath = New System.Windows.Forms.Button()
        Me.txtWidgetPath = New System.Windows.Forms.TextBox()
        Me.labelWidgetPath = New System.Windows.Forms.Label()
        CType(Me.numStartPoints, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblWotPath
        '
        Me.lblWotPath.AutoSize = True
        Me.lblWotPath.Location = New System.Drawing.Point(13, 9)
        Me.lblWotPath.Name = "lblWotPath"
        Me.lblWotPath.Size = New System.Drawing.Size(77, 13)
        Me.lblWotPath.TabIndex = 31
        Me.lblWotPath.Text = "Шлях до WOT"
        '
        'txtWotPath
        '
        Me.txtWotPath.Location = New System.Drawing.Point(13, 25)
        Me.txtWotPath.Name = "txtWotPath"
        Me.txtWotPath.Size = New System.Drawing.Size(309, 20)
        Me.txtWotPath.TabIndex = 4
        '
        'btnBrowseWot
        '
        Me.btnBrowseWot.Location = New System.Drawing.Point(328, 25)
        Me.btnBrowseWot.Name = "btnBrowseWot"
        Me.btnBrowseWot.Size = New System.Drawing.Size(64, 20)
        Me.btnBrowseWot.TabIndex = 5
        Me.btnBrowseWot.Text = "Browse"
        Me.btnBrowseWot.UseVisualStyleBackColor = True
        '
        'lblStartPoints
        '
        Me.lblStartPoints.AutoSize = True
        Me.lblStartPoints.Location = New System.Drawing.Point(10, 63)
        Me.lblStartPoints.Name = "lblStartPoints"
        Me.lblStartPoints.Size = New System.Drawing.Size(83, 13)
        Me.lblStartPoints.TabIndex = 28
        Me.lblStartPoints.Text = "Початкові очки"
        '
        'numStartPoints
        '
        Me.numStartPoints.Location = New System.Drawing.Point(13, 78)
        Me.numStartPoints.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numStartPoints.Name = "numStartPoints"
        Me.numStartPoints.Size = New System.Drawing.Size(103, 20)
        Me.numStartPoints.TabIndex = 10
        '
        'lblStartRank
        '
        Me.lblStartRank.AutoSize = True
        Me.lblStartRank.Location = New System.Drawing.Point(129, 63)
        Me.lblStartRank.Name = "lblStartRank"
        Me.lblStartRank.Size = New System.Drawing.Size(86, 13)
        Me.lblStartRank.TabIndex = 27
        Me.lblStartRank.Text = "Стартовий ранг"
        '
        'cmbStartRank
        '
        Me.cmbStartRank.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStartRank.FormattingEnabled = True
        Me.cmbStartRank.Items.AddRange(New Object() {"Iron", "Bronze", "Silver", "Gold", "Champion", "Legend"})
        Me.cmbStartRank.Location = New System.Drawing.Point(131, 78)
        Me.cmbStartRank.Name = "cmbStartRank"
        Me.cmbStartRank.Size = New System.Drawing.Size(104, 21)
        Me.cmbStartRank.TabIndex = 11
        '
        'lblStartDivision
        '
        Me.lblStartDivision.AutoSize = True
        Me.lblStartDivision.Location = New System.Drawing.Point(247, 63)
        Me.lblStartDivision.Name = "lblStartDivision"
        Me.lblStartDivision.Size = New System.Drawing.Size(103, 13)
        Me.lblStartDivision.TabIndex = 26
        Me.lblStartDivision.Text = "Стартовий дивізіон"
        '
        'cmbStartDivision
        '
        Me.cmbStartDivision.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStartDivision.FormattingEnabled = True
        Me.cmbStartDivision.Items.AddRange(New Object() {"E", "D", "C", "B", "A"})
        Me.cmbStartDivision.Location = New System.Drawing.Point(249, 78)
        Me.cmbStartDivision.Name = "cmbStartDivision"
        Me.cmbStartDivision.Size = New System.Drawing.Size(101, 21)
        Me.cmbStartDivision.TabIndex = 12
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(443, 22)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(77, 23)
        Me.btnStart.TabIndex = 17
        Me.btnStart.Text = "Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Enabled = False
        Me.btnStop.Location = New System.Drawing.Point(443, 53)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(77, 23)
        Me.btnStop.TabIndex = 18
        Me.btnStop.Text = "Stop"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(13, 178)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(507, 296)
        Me.txtLog.TabIndex = 19
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(13, 162)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(60, 13)
        Me.lblStatus.TabIndex = 21
        Me.lblStatus.Text = "Status: Idle"
        '
        'btnCopyFileUrl
        '
        Me.btnCopyFileUrl.Location = New System.Drawing.Point(414, 130)
        Me.btnCopyFileUrl.Name = "btnCopyFileUrl"
        Me.btnCopyFileUrl.Size = New System.Drawing.Size(106, 23)
        Me.btnCopyFileUrl.TabIndex = 32
        Me.btnCopyFileUrl.Text = "Копіювати URL"
        Me.btnCopyFileUrl.UseVisualStyleBackColor = True
        '
        'btnCopyFsPath
        '
        Me.btnCopyFsPath.Location = New System.Drawing.Point(328, 130)
        Me.btnCopyFsPath.Name = "btnCopyFsPath"
        Me.btnCopyFsPath.Size = New System.Drawing.Size(80, 23)
        Me.btnCopyFsPath.TabIndex = 33
        Me.btnCopyFsPath.Text = "Копіювати"
        Me.btnCopyFsPath.UseVisualStyleBackColor = True
        '
        'txtWidgetPath
        '
        Me.txtWidgetPath.Location = New System.Drawing.Point(13, 130)
        Me.txtWidgetPath.Name = "txtWidgetPath"
        Me.txtWidgetPath.Size = New System.Drawing.Size(309, 20)
        Me.txtWidgetPath.TabIndex = 34
        '
        'labelWidgetPath
        '
        Me.labelWidgetPath.AutoSize = True
        Me.labelWidgetPath.Location = New System.Drawing.Point(10, 114)
        Me.labelWidgetPath.Name = "labelWidgetPath"
        Me.labelWidgetPath.Size = New System.Drawing.Size(90, 13)
        Me.labelWidgetPath.TabIndex = 35
        Me.labelWidgetPath.Text = "Шлях до віджета"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(535, 486)
        Me.Controls.Add(Me.labelWidgetPath)
        Me.Controls.Add(Me.txtWidgetPath)
        Me.Controls.Add(Me.btnCopyFsPath)
        Me.Controls.Add(Me.btnCopyFileUrl)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.cmbStartDivision)
        Me.Controls.Add(Me.lblStartDivision)
        Me.Controls.Add(Me.cmbStartRank)
        Me.Controls.Add(Me.lblStartRank)
        Me.Controls.Add(Me.numStartPoints)
        Me.Controls.Add(Me.lblStartPoints)
        Me.Controls.Add(Me.btnBrowseWot)
        Me.Controls.Add(Me.txtWotPath)
        Me.Controls.Add(Me.lblWotPath)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Onslaught Tracker"
        CType(Me.numStartPoints, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblWotPath As Label
    Friend WithEvents txtWotPath As TextBox
    Friend WithEvents btnBrowseWot As Button
    Friend WithEvents lblStartPoints As Label
    Friend WithEvents numStartPoints As NumericUpDown
    Friend WithEvents lblStartRank As Label
    Friend WithEvents cmbStartRank As ComboBox
    Friend WithEvents lblStartDivision As Label
    Friend WithEvents cmbStartDivision As ComboBox
    Friend WithEvents btnStart As Button
    Friend WithEvents btnStop As Button
    Friend WithEvents txtLog As TextBox
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnCopyFileUrl As Button
    Friend WithEvents btnCopyFsPath As Button
    Friend WithEvents txtWidgetPath As TextBox
    Friend WithEvents labelWidgetPath As Label
End Class
