<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class rFactorSLMain
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(rFactorSLMain))
        Me.labelEventName = New System.Windows.Forms.Label()
        Me.listboxMonitor = New System.Windows.Forms.ListBox()
        Me.labelSQLHost = New System.Windows.Forms.Label()
        Me.labelSQLUser = New System.Windows.Forms.Label()
        Me.labelOptions = New System.Windows.Forms.Label()
        Me.textboxSQLUser = New System.Windows.Forms.TextBox()
        Me.textboxSQLHost = New System.Windows.Forms.TextBox()
        Me.buttonStart = New System.Windows.Forms.Button()
        Me.buttonStop = New System.Windows.Forms.Button()
        Me.labelCurrentScoringSource = New System.Windows.Forms.Label()
        Me.textboxScoringSource = New System.Windows.Forms.TextBox()
        Me.buttonExit = New System.Windows.Forms.Button()
        Me.labelCycleStarted = New System.Windows.Forms.Label()
        Me.labelCycleStopped = New System.Windows.Forms.Label()
        Me.labelCycleTimeout = New System.Windows.Forms.Label()
        Me.labelCycleDuration = New System.Windows.Forms.Label()
        Me.labelCycleStartValue = New System.Windows.Forms.Label()
        Me.labelCycleStopValue = New System.Windows.Forms.Label()
        Me.labelCycleDurationValue = New System.Windows.Forms.Label()
        Me.labelCycleTimeoutValue = New System.Windows.Forms.Label()
        Me.textboxSQLDatabase = New System.Windows.Forms.TextBox()
        Me.labelSQLDatabase = New System.Windows.Forms.Label()
        Me.textboxSQLPort = New System.Windows.Forms.TextBox()
        Me.labelSQLPort = New System.Windows.Forms.Label()
        Me.labelSessionInfo = New System.Windows.Forms.Label()
        Me.labelSessionInfoValue = New System.Windows.Forms.Label()
        Me.bgWorkerMain = New System.ComponentModel.BackgroundWorker()
        Me.labelCycleTotal = New System.Windows.Forms.Label()
        Me.labelSessionStatus = New System.Windows.Forms.Label()
        Me.labelSessionStatusValue = New System.Windows.Forms.Label()
        Me.labelTrackName = New System.Windows.Forms.Label()
        Me.labelTrackNameValue = New System.Windows.Forms.Label()
        Me.labelGameVersion = New System.Windows.Forms.Label()
        Me.labelGameVersionValue = New System.Windows.Forms.Label()
        Me.labelPluginVersion = New System.Windows.Forms.Label()
        Me.labelPluginVersionValue = New System.Windows.Forms.Label()
        Me.labelSSLMode = New System.Windows.Forms.Label()
        Me.textboxSSLMode = New System.Windows.Forms.TextBox()
        Me.labelSQLState = New System.Windows.Forms.Label()
        Me.menustripTools = New System.Windows.Forms.MenuStrip()
        Me.toolstripTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolstripToolsManageTrackData = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolstripToolsShowLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.labelCycleTotalValue = New System.Windows.Forms.Label()
        Me.menustripTools.SuspendLayout()
        Me.SuspendLayout()
        '
        'labelEventName
        '
        Me.labelEventName.AutoSize = True
        Me.labelEventName.Location = New System.Drawing.Point(13, 29)
        Me.labelEventName.Name = "labelEventName"
        Me.labelEventName.Size = New System.Drawing.Size(41, 13)
        Me.labelEventName.TabIndex = 7
        Me.labelEventName.Text = "Event: "
        '
        'listboxMonitor
        '
        Me.listboxMonitor.FormattingEnabled = True
        Me.listboxMonitor.Location = New System.Drawing.Point(16, 54)
        Me.listboxMonitor.Name = "listboxMonitor"
        Me.listboxMonitor.Size = New System.Drawing.Size(309, 160)
        Me.listboxMonitor.TabIndex = 6
        '
        'labelSQLHost
        '
        Me.labelSQLHost.AutoSize = True
        Me.labelSQLHost.Location = New System.Drawing.Point(331, 57)
        Me.labelSQLHost.Name = "labelSQLHost"
        Me.labelSQLHost.Size = New System.Drawing.Size(53, 13)
        Me.labelSQLHost.TabIndex = 12
        Me.labelSQLHost.Text = "SQL Host"
        Me.labelSQLHost.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labelSQLUser
        '
        Me.labelSQLUser.AutoSize = True
        Me.labelSQLUser.Location = New System.Drawing.Point(331, 141)
        Me.labelSQLUser.Name = "labelSQLUser"
        Me.labelSQLUser.Size = New System.Drawing.Size(47, 13)
        Me.labelSQLUser.TabIndex = 13
        Me.labelSQLUser.Text = "DB User"
        Me.labelSQLUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labelOptions
        '
        Me.labelOptions.AutoSize = True
        Me.labelOptions.Location = New System.Drawing.Point(331, 169)
        Me.labelOptions.Name = "labelOptions"
        Me.labelOptions.Size = New System.Drawing.Size(46, 13)
        Me.labelOptions.TabIndex = 14
        Me.labelOptions.Text = "Options:"
        Me.labelOptions.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'textboxSQLUser
        '
        Me.textboxSQLUser.Enabled = False
        Me.textboxSQLUser.Location = New System.Drawing.Point(390, 138)
        Me.textboxSQLUser.Name = "textboxSQLUser"
        Me.textboxSQLUser.Size = New System.Drawing.Size(179, 20)
        Me.textboxSQLUser.TabIndex = 10
        '
        'textboxSQLHost
        '
        Me.textboxSQLHost.Enabled = False
        Me.textboxSQLHost.Location = New System.Drawing.Point(390, 54)
        Me.textboxSQLHost.Name = "textboxSQLHost"
        Me.textboxSQLHost.Size = New System.Drawing.Size(179, 20)
        Me.textboxSQLHost.TabIndex = 9
        '
        'buttonStart
        '
        Me.buttonStart.Location = New System.Drawing.Point(334, 192)
        Me.buttonStart.Name = "buttonStart"
        Me.buttonStart.Size = New System.Drawing.Size(75, 23)
        Me.buttonStart.TabIndex = 4
        Me.buttonStart.Text = "Start"
        Me.buttonStart.UseVisualStyleBackColor = True
        '
        'buttonStop
        '
        Me.buttonStop.Location = New System.Drawing.Point(414, 192)
        Me.buttonStop.Name = "buttonStop"
        Me.buttonStop.Size = New System.Drawing.Size(75, 23)
        Me.buttonStop.TabIndex = 5
        Me.buttonStop.Text = "Stop"
        Me.buttonStop.UseVisualStyleBackColor = True
        '
        'labelCurrentScoringSource
        '
        Me.labelCurrentScoringSource.AutoSize = True
        Me.labelCurrentScoringSource.Location = New System.Drawing.Point(13, 232)
        Me.labelCurrentScoringSource.Name = "labelCurrentScoringSource"
        Me.labelCurrentScoringSource.Size = New System.Drawing.Size(80, 13)
        Me.labelCurrentScoringSource.TabIndex = 15
        Me.labelCurrentScoringSource.Text = "Scoring Source"
        '
        'textboxScoringSource
        '
        Me.textboxScoringSource.Enabled = False
        Me.textboxScoringSource.Location = New System.Drawing.Point(99, 229)
        Me.textboxScoringSource.Name = "textboxScoringSource"
        Me.textboxScoringSource.Size = New System.Drawing.Size(470, 20)
        Me.textboxScoringSource.TabIndex = 16
        '
        'buttonExit
        '
        Me.buttonExit.Location = New System.Drawing.Point(494, 192)
        Me.buttonExit.Name = "buttonExit"
        Me.buttonExit.Size = New System.Drawing.Size(75, 23)
        Me.buttonExit.TabIndex = 17
        Me.buttonExit.Text = "Exit"
        Me.buttonExit.UseVisualStyleBackColor = True
        '
        'labelCycleStarted
        '
        Me.labelCycleStarted.AutoSize = True
        Me.labelCycleStarted.Location = New System.Drawing.Point(13, 259)
        Me.labelCycleStarted.Name = "labelCycleStarted"
        Me.labelCycleStarted.Size = New System.Drawing.Size(70, 13)
        Me.labelCycleStarted.TabIndex = 18
        Me.labelCycleStarted.Text = "Cycle Started"
        '
        'labelCycleStopped
        '
        Me.labelCycleStopped.AutoSize = True
        Me.labelCycleStopped.Location = New System.Drawing.Point(13, 279)
        Me.labelCycleStopped.Name = "labelCycleStopped"
        Me.labelCycleStopped.Size = New System.Drawing.Size(76, 13)
        Me.labelCycleStopped.TabIndex = 19
        Me.labelCycleStopped.Text = "Cycle Stopped"
        '
        'labelCycleTimeout
        '
        Me.labelCycleTimeout.AutoSize = True
        Me.labelCycleTimeout.Location = New System.Drawing.Point(13, 319)
        Me.labelCycleTimeout.Name = "labelCycleTimeout"
        Me.labelCycleTimeout.Size = New System.Drawing.Size(74, 13)
        Me.labelCycleTimeout.TabIndex = 20
        Me.labelCycleTimeout.Text = "Cycle Timeout"
        '
        'labelCycleDuration
        '
        Me.labelCycleDuration.AutoSize = True
        Me.labelCycleDuration.Location = New System.Drawing.Point(13, 299)
        Me.labelCycleDuration.Name = "labelCycleDuration"
        Me.labelCycleDuration.Size = New System.Drawing.Size(76, 13)
        Me.labelCycleDuration.TabIndex = 21
        Me.labelCycleDuration.Text = "Cycle Duration"
        '
        'labelCycleStartValue
        '
        Me.labelCycleStartValue.AutoSize = True
        Me.labelCycleStartValue.Location = New System.Drawing.Point(95, 259)
        Me.labelCycleStartValue.Name = "labelCycleStartValue"
        Me.labelCycleStartValue.Size = New System.Drawing.Size(19, 13)
        Me.labelCycleStartValue.TabIndex = 22
        Me.labelCycleStartValue.Text = ": 0"
        '
        'labelCycleStopValue
        '
        Me.labelCycleStopValue.AutoSize = True
        Me.labelCycleStopValue.Location = New System.Drawing.Point(95, 279)
        Me.labelCycleStopValue.Name = "labelCycleStopValue"
        Me.labelCycleStopValue.Size = New System.Drawing.Size(19, 13)
        Me.labelCycleStopValue.TabIndex = 23
        Me.labelCycleStopValue.Text = ": 0"
        '
        'labelCycleDurationValue
        '
        Me.labelCycleDurationValue.AutoSize = True
        Me.labelCycleDurationValue.Location = New System.Drawing.Point(95, 299)
        Me.labelCycleDurationValue.Name = "labelCycleDurationValue"
        Me.labelCycleDurationValue.Size = New System.Drawing.Size(44, 13)
        Me.labelCycleDurationValue.TabIndex = 24
        Me.labelCycleDurationValue.Text = ": 0 Sec."
        '
        'labelCycleTimeoutValue
        '
        Me.labelCycleTimeoutValue.AutoSize = True
        Me.labelCycleTimeoutValue.Location = New System.Drawing.Point(95, 319)
        Me.labelCycleTimeoutValue.Name = "labelCycleTimeoutValue"
        Me.labelCycleTimeoutValue.Size = New System.Drawing.Size(44, 13)
        Me.labelCycleTimeoutValue.TabIndex = 25
        Me.labelCycleTimeoutValue.Text = ": 0 Sec."
        '
        'textboxSQLDatabase
        '
        Me.textboxSQLDatabase.Enabled = False
        Me.textboxSQLDatabase.Location = New System.Drawing.Point(390, 110)
        Me.textboxSQLDatabase.Name = "textboxSQLDatabase"
        Me.textboxSQLDatabase.Size = New System.Drawing.Size(179, 20)
        Me.textboxSQLDatabase.TabIndex = 27
        '
        'labelSQLDatabase
        '
        Me.labelSQLDatabase.AutoSize = True
        Me.labelSQLDatabase.Location = New System.Drawing.Point(331, 113)
        Me.labelSQLDatabase.Name = "labelSQLDatabase"
        Me.labelSQLDatabase.Size = New System.Drawing.Size(53, 13)
        Me.labelSQLDatabase.TabIndex = 28
        Me.labelSQLDatabase.Text = "DB Name"
        Me.labelSQLDatabase.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'textboxSQLPort
        '
        Me.textboxSQLPort.Enabled = False
        Me.textboxSQLPort.Location = New System.Drawing.Point(390, 82)
        Me.textboxSQLPort.Name = "textboxSQLPort"
        Me.textboxSQLPort.Size = New System.Drawing.Size(44, 20)
        Me.textboxSQLPort.TabIndex = 30
        '
        'labelSQLPort
        '
        Me.labelSQLPort.AutoSize = True
        Me.labelSQLPort.Location = New System.Drawing.Point(331, 85)
        Me.labelSQLPort.Name = "labelSQLPort"
        Me.labelSQLPort.Size = New System.Drawing.Size(50, 13)
        Me.labelSQLPort.TabIndex = 31
        Me.labelSQLPort.Text = "SQL Port"
        Me.labelSQLPort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labelSessionInfo
        '
        Me.labelSessionInfo.AutoSize = True
        Me.labelSessionInfo.Location = New System.Drawing.Point(260, 319)
        Me.labelSessionInfo.Name = "labelSessionInfo"
        Me.labelSessionInfo.Size = New System.Drawing.Size(65, 13)
        Me.labelSessionInfo.TabIndex = 32
        Me.labelSessionInfo.Text = "Session Info"
        '
        'labelSessionInfoValue
        '
        Me.labelSessionInfoValue.AutoSize = True
        Me.labelSessionInfoValue.Location = New System.Drawing.Point(340, 319)
        Me.labelSessionInfoValue.Name = "labelSessionInfoValue"
        Me.labelSessionInfoValue.Size = New System.Drawing.Size(10, 13)
        Me.labelSessionInfoValue.TabIndex = 35
        Me.labelSessionInfoValue.Text = ":"
        '
        'bgWorkerMain
        '
        Me.bgWorkerMain.WorkerReportsProgress = True
        Me.bgWorkerMain.WorkerSupportsCancellation = True
        '
        'labelCycleTotal
        '
        Me.labelCycleTotal.AutoSize = True
        Me.labelCycleTotal.Location = New System.Drawing.Point(13, 339)
        Me.labelCycleTotal.Name = "labelCycleTotal"
        Me.labelCycleTotal.Size = New System.Drawing.Size(60, 13)
        Me.labelCycleTotal.TabIndex = 37
        Me.labelCycleTotal.Text = "Cycle Total"
        '
        'labelSessionStatus
        '
        Me.labelSessionStatus.AutoSize = True
        Me.labelSessionStatus.Location = New System.Drawing.Point(260, 339)
        Me.labelSessionStatus.Name = "labelSessionStatus"
        Me.labelSessionStatus.Size = New System.Drawing.Size(77, 13)
        Me.labelSessionStatus.TabIndex = 38
        Me.labelSessionStatus.Text = "Session Status"
        '
        'labelSessionStatusValue
        '
        Me.labelSessionStatusValue.AutoSize = True
        Me.labelSessionStatusValue.Location = New System.Drawing.Point(340, 339)
        Me.labelSessionStatusValue.Name = "labelSessionStatusValue"
        Me.labelSessionStatusValue.Size = New System.Drawing.Size(10, 13)
        Me.labelSessionStatusValue.TabIndex = 39
        Me.labelSessionStatusValue.Text = ":"
        '
        'labelTrackName
        '
        Me.labelTrackName.AutoSize = True
        Me.labelTrackName.Location = New System.Drawing.Point(260, 299)
        Me.labelTrackName.Name = "labelTrackName"
        Me.labelTrackName.Size = New System.Drawing.Size(66, 13)
        Me.labelTrackName.TabIndex = 41
        Me.labelTrackName.Text = "Track Name"
        '
        'labelTrackNameValue
        '
        Me.labelTrackNameValue.AutoSize = True
        Me.labelTrackNameValue.Location = New System.Drawing.Point(340, 299)
        Me.labelTrackNameValue.Name = "labelTrackNameValue"
        Me.labelTrackNameValue.Size = New System.Drawing.Size(10, 13)
        Me.labelTrackNameValue.TabIndex = 42
        Me.labelTrackNameValue.Text = ":"
        '
        'labelGameVersion
        '
        Me.labelGameVersion.AutoSize = True
        Me.labelGameVersion.Location = New System.Drawing.Point(260, 259)
        Me.labelGameVersion.Name = "labelGameVersion"
        Me.labelGameVersion.Size = New System.Drawing.Size(73, 13)
        Me.labelGameVersion.TabIndex = 43
        Me.labelGameVersion.Text = "Game Version"
        '
        'labelGameVersionValue
        '
        Me.labelGameVersionValue.AutoSize = True
        Me.labelGameVersionValue.Location = New System.Drawing.Point(340, 259)
        Me.labelGameVersionValue.Name = "labelGameVersionValue"
        Me.labelGameVersionValue.Size = New System.Drawing.Size(10, 13)
        Me.labelGameVersionValue.TabIndex = 44
        Me.labelGameVersionValue.Text = ":"
        '
        'labelPluginVersion
        '
        Me.labelPluginVersion.AutoSize = True
        Me.labelPluginVersion.Location = New System.Drawing.Point(260, 279)
        Me.labelPluginVersion.Name = "labelPluginVersion"
        Me.labelPluginVersion.Size = New System.Drawing.Size(74, 13)
        Me.labelPluginVersion.TabIndex = 45
        Me.labelPluginVersion.Text = "Plugin Version"
        '
        'labelPluginVersionValue
        '
        Me.labelPluginVersionValue.AutoSize = True
        Me.labelPluginVersionValue.Location = New System.Drawing.Point(340, 279)
        Me.labelPluginVersionValue.Name = "labelPluginVersionValue"
        Me.labelPluginVersionValue.Size = New System.Drawing.Size(10, 13)
        Me.labelPluginVersionValue.TabIndex = 46
        Me.labelPluginVersionValue.Text = ":"
        '
        'labelSSLMode
        '
        Me.labelSSLMode.AutoSize = True
        Me.labelSSLMode.Location = New System.Drawing.Point(440, 85)
        Me.labelSSLMode.Name = "labelSSLMode"
        Me.labelSSLMode.Size = New System.Drawing.Size(57, 13)
        Me.labelSSLMode.TabIndex = 47
        Me.labelSSLMode.Text = "SSL Mode"
        Me.labelSSLMode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'textboxSSLMode
        '
        Me.textboxSSLMode.Enabled = False
        Me.textboxSSLMode.Location = New System.Drawing.Point(503, 82)
        Me.textboxSSLMode.Name = "textboxSSLMode"
        Me.textboxSSLMode.Size = New System.Drawing.Size(66, 20)
        Me.textboxSSLMode.TabIndex = 48
        '
        'labelSQLState
        '
        Me.labelSQLState.AutoSize = True
        Me.labelSQLState.Location = New System.Drawing.Point(331, 29)
        Me.labelSQLState.Name = "labelSQLState"
        Me.labelSQLState.Size = New System.Drawing.Size(151, 13)
        Me.labelSQLState.TabIndex = 49
        Me.labelSQLState.Text = "SQL Connection State: Closed"
        Me.labelSQLState.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'menustripTools
        '
        Me.menustripTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolstripTools})
        Me.menustripTools.Location = New System.Drawing.Point(0, 0)
        Me.menustripTools.Name = "menustripTools"
        Me.menustripTools.Size = New System.Drawing.Size(592, 24)
        Me.menustripTools.Stretch = False
        Me.menustripTools.TabIndex = 52
        Me.menustripTools.TabStop = True
        Me.menustripTools.Text = "Menu Main"
        '
        'toolstripTools
        '
        Me.toolstripTools.BackColor = System.Drawing.SystemColors.Control
        Me.toolstripTools.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.toolstripTools.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolstripTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolstripToolsManageTrackData, Me.toolstripToolsShowLog})
        Me.toolstripTools.Name = "toolstripTools"
        Me.toolstripTools.Size = New System.Drawing.Size(44, 20)
        Me.toolstripTools.Text = "Tools"
        '
        'toolstripToolsManageTrackData
        '
        Me.toolstripToolsManageTrackData.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.toolstripToolsManageTrackData.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolstripToolsManageTrackData.Name = "toolstripToolsManageTrackData"
        Me.toolstripToolsManageTrackData.Size = New System.Drawing.Size(182, 22)
        Me.toolstripToolsManageTrackData.Text = "Manage Track Data ..."
        '
        'toolstripToolsShowLog
        '
        Me.toolstripToolsShowLog.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.toolstripToolsShowLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolstripToolsShowLog.Name = "toolstripToolsShowLog"
        Me.toolstripToolsShowLog.Size = New System.Drawing.Size(182, 22)
        Me.toolstripToolsShowLog.Text = "Show Log ..."
        '
        'labelCycleTotalValue
        '
        Me.labelCycleTotalValue.AutoSize = True
        Me.labelCycleTotalValue.Location = New System.Drawing.Point(95, 339)
        Me.labelCycleTotalValue.Name = "labelCycleTotalValue"
        Me.labelCycleTotalValue.Size = New System.Drawing.Size(44, 13)
        Me.labelCycleTotalValue.TabIndex = 53
        Me.labelCycleTotalValue.Text = ": 0 Sec."
        '
        'rFactorSLMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(592, 373)
        Me.ControlBox = False
        Me.Controls.Add(Me.labelCycleTotalValue)
        Me.Controls.Add(Me.labelSQLState)
        Me.Controls.Add(Me.textboxSSLMode)
        Me.Controls.Add(Me.labelSSLMode)
        Me.Controls.Add(Me.labelPluginVersionValue)
        Me.Controls.Add(Me.labelPluginVersion)
        Me.Controls.Add(Me.labelGameVersionValue)
        Me.Controls.Add(Me.labelGameVersion)
        Me.Controls.Add(Me.labelTrackNameValue)
        Me.Controls.Add(Me.labelTrackName)
        Me.Controls.Add(Me.labelSessionStatusValue)
        Me.Controls.Add(Me.labelSessionStatus)
        Me.Controls.Add(Me.labelCycleTotal)
        Me.Controls.Add(Me.labelSessionInfoValue)
        Me.Controls.Add(Me.labelSessionInfo)
        Me.Controls.Add(Me.textboxSQLPort)
        Me.Controls.Add(Me.labelSQLPort)
        Me.Controls.Add(Me.textboxSQLDatabase)
        Me.Controls.Add(Me.labelSQLDatabase)
        Me.Controls.Add(Me.labelCycleTimeoutValue)
        Me.Controls.Add(Me.labelCycleDurationValue)
        Me.Controls.Add(Me.labelCycleStopValue)
        Me.Controls.Add(Me.labelCycleStartValue)
        Me.Controls.Add(Me.labelCycleDuration)
        Me.Controls.Add(Me.labelCycleTimeout)
        Me.Controls.Add(Me.labelCycleStopped)
        Me.Controls.Add(Me.labelCycleStarted)
        Me.Controls.Add(Me.buttonExit)
        Me.Controls.Add(Me.textboxScoringSource)
        Me.Controls.Add(Me.labelCurrentScoringSource)
        Me.Controls.Add(Me.buttonStop)
        Me.Controls.Add(Me.buttonStart)
        Me.Controls.Add(Me.textboxSQLHost)
        Me.Controls.Add(Me.textboxSQLUser)
        Me.Controls.Add(Me.labelOptions)
        Me.Controls.Add(Me.labelSQLUser)
        Me.Controls.Add(Me.labelSQLHost)
        Me.Controls.Add(Me.listboxMonitor)
        Me.Controls.Add(Me.labelEventName)
        Me.Controls.Add(Me.menustripTools)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.menustripTools
        Me.MaximumSize = New System.Drawing.Size(600, 400)
        Me.MinimumSize = New System.Drawing.Size(600, 400)
        Me.Name = "rFactorSLMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "rFactor Session Loader"
        Me.menustripTools.ResumeLayout(False)
        Me.menustripTools.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents labelEventName As System.Windows.Forms.Label
    Friend WithEvents listboxMonitor As System.Windows.Forms.ListBox
    Friend WithEvents labelSQLHost As System.Windows.Forms.Label
    Friend WithEvents labelSQLUser As System.Windows.Forms.Label
    Friend WithEvents labelOptions As System.Windows.Forms.Label
    Friend WithEvents textboxSQLUser As System.Windows.Forms.TextBox
    Friend WithEvents textboxSQLHost As System.Windows.Forms.TextBox
    Friend WithEvents buttonStart As System.Windows.Forms.Button
    Friend WithEvents buttonStop As System.Windows.Forms.Button
    Friend WithEvents labelCurrentScoringSource As System.Windows.Forms.Label
    Friend WithEvents textboxScoringSource As System.Windows.Forms.TextBox
    Friend WithEvents buttonExit As System.Windows.Forms.Button
    Friend WithEvents labelCycleStarted As System.Windows.Forms.Label
    Friend WithEvents labelCycleStopped As System.Windows.Forms.Label
    Friend WithEvents labelCycleTimeout As System.Windows.Forms.Label
    Friend WithEvents labelCycleDuration As System.Windows.Forms.Label
    Friend WithEvents labelCycleStartValue As System.Windows.Forms.Label
    Friend WithEvents labelCycleStopValue As System.Windows.Forms.Label
    Friend WithEvents labelCycleDurationValue As System.Windows.Forms.Label
    Friend WithEvents labelCycleTimeoutValue As System.Windows.Forms.Label
    Friend WithEvents textboxSQLDatabase As System.Windows.Forms.TextBox
    Friend WithEvents labelSQLDatabase As System.Windows.Forms.Label
    Friend WithEvents textboxSQLPort As System.Windows.Forms.TextBox
    Friend WithEvents labelSQLPort As System.Windows.Forms.Label
    Friend WithEvents labelSessionInfo As System.Windows.Forms.Label
    Friend WithEvents labelSessionInfoValue As System.Windows.Forms.Label
    Friend WithEvents bgWorkerMain As System.ComponentModel.BackgroundWorker
    Friend WithEvents labelCycleTotal As System.Windows.Forms.Label
    Friend WithEvents labelSessionStatus As System.Windows.Forms.Label
    Friend WithEvents labelSessionStatusValue As System.Windows.Forms.Label
    Friend WithEvents labelTrackName As System.Windows.Forms.Label
    Friend WithEvents labelTrackNameValue As System.Windows.Forms.Label
    Friend WithEvents labelGameVersion As System.Windows.Forms.Label
    Friend WithEvents labelGameVersionValue As System.Windows.Forms.Label
    Friend WithEvents labelPluginVersion As System.Windows.Forms.Label
    Friend WithEvents labelPluginVersionValue As System.Windows.Forms.Label
    Friend WithEvents labelSSLMode As System.Windows.Forms.Label
    Friend WithEvents textboxSSLMode As System.Windows.Forms.TextBox
    Friend WithEvents labelSQLState As System.Windows.Forms.Label
    Friend WithEvents menustripTools As System.Windows.Forms.MenuStrip
    Friend WithEvents toolstripTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolstripToolsManageTrackData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolstripToolsShowLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents labelCycleTotalValue As System.Windows.Forms.Label

End Class
