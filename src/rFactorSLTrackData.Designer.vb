<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class rFactorSLTrackData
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
        Me.comboboxAIWFiles = New System.Windows.Forms.ComboBox
        Me.labelTrackDataFiles = New System.Windows.Forms.Label
        Me.buttonClose = New System.Windows.Forms.Button
        Me.buttonLoad = New System.Windows.Forms.Button
        Me.labelProgessInfo = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'comboboxAIWFiles
        '
        Me.comboboxAIWFiles.FormattingEnabled = True
        Me.comboboxAIWFiles.Location = New System.Drawing.Point(12, 29)
        Me.comboboxAIWFiles.Name = "comboboxAIWFiles"
        Me.comboboxAIWFiles.Size = New System.Drawing.Size(370, 21)
        Me.comboboxAIWFiles.TabIndex = 0
        '
        'labelTrackDataFiles
        '
        Me.labelTrackDataFiles.AutoSize = True
        Me.labelTrackDataFiles.Location = New System.Drawing.Point(9, 13)
        Me.labelTrackDataFiles.Name = "labelTrackDataFiles"
        Me.labelTrackDataFiles.Size = New System.Drawing.Size(124, 13)
        Me.labelTrackDataFiles.TabIndex = 2
        Me.labelTrackDataFiles.Text = "rFactor Track Data Files:"
        '
        'buttonClose
        '
        Me.buttonClose.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.buttonClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.buttonClose.Location = New System.Drawing.Point(200, 80)
        Me.buttonClose.Name = "buttonClose"
        Me.buttonClose.Size = New System.Drawing.Size(67, 23)
        Me.buttonClose.TabIndex = 2
        Me.buttonClose.Text = "Close"
        '
        'buttonLoad
        '
        Me.buttonLoad.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.buttonLoad.Location = New System.Drawing.Point(127, 80)
        Me.buttonLoad.Name = "buttonLoad"
        Me.buttonLoad.Size = New System.Drawing.Size(67, 23)
        Me.buttonLoad.TabIndex = 1
        Me.buttonLoad.Text = "Load"
        '
        'labelProgessInfo
        '
        Me.labelProgessInfo.AutoSize = True
        Me.labelProgessInfo.Location = New System.Drawing.Point(9, 56)
        Me.labelProgessInfo.Name = "labelProgessInfo"
        Me.labelProgessInfo.Size = New System.Drawing.Size(84, 13)
        Me.labelProgessInfo.TabIndex = 4
        Me.labelProgessInfo.Text = "Progress Info: ..."
        '
        'rFactorSLTrackData
        '
        Me.AcceptButton = Me.buttonLoad
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.buttonClose
        Me.ClientSize = New System.Drawing.Size(394, 115)
        Me.Controls.Add(Me.labelProgessInfo)
        Me.Controls.Add(Me.buttonClose)
        Me.Controls.Add(Me.buttonLoad)
        Me.Controls.Add(Me.labelTrackDataFiles)
        Me.Controls.Add(Me.comboboxAIWFiles)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "rFactorSLTrackData"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "rFactor Session Loader"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents comboboxAIWFiles As System.Windows.Forms.ComboBox
    Friend WithEvents labelTrackDataFiles As System.Windows.Forms.Label
    Friend WithEvents buttonClose As System.Windows.Forms.Button
    Friend WithEvents buttonLoad As System.Windows.Forms.Button
    Friend WithEvents labelProgessInfo As System.Windows.Forms.Label
End Class
