' A dialog for loading rFactor track data. On load it refuses to open while the main form's
' background worker is busy; otherwise it lists the .aiw files found directly in the TrackData
' folder. The Load button passes the chosen file name to the main form's loader and reports the
' Boolean result in a message box. XLap holds a lap's number, sector and lap times as strings, and
' nothing in this file uses it.
Imports System.Collections.ObjectModel

Public Structure XLap
    Dim KeyName As String
    Dim LapNo As String
    Dim S1 As String
    Dim S2 As String
    Dim S3 As String
    Dim LapTime As String
End Structure

Public Class rFactorSLTrackData

    Private Sub rFactorSLTrackData_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "rFactor Session Loader (" & rFactorSLMain.APP_VERSION & " beta) - Manage Track Data"
        ' While the worker runs, the form closes with Cancel before the combo box is ever filled.
        If (rFactorSLMain.bgWorkerMain.IsBusy) = True Then
            MessageBox.Show("Please stop the rFactor Session Loader before managing track data!", "Manage Track Data ...", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Exit Sub
        End If
        UtilPopulateCombobox()
    End Sub

    Private Sub UtilPopulateCombobox()
        comboboxAIWFiles.Items.Clear()
        ' The placeholder sits at index 0 and is selected at the end, so with no TrackData folder
        ' or no .aiw files the list holds only this entry.
        comboboxAIWFiles.Items.Add("Please select rFactor track data file ...")
        If My.Computer.FileSystem.DirectoryExists("TrackData") = True Then
            Dim aiws As ReadOnlyCollection(Of String)
            aiws = My.Computer.FileSystem.GetFiles("TrackData", FileIO.SearchOption.SearchTopLevelOnly)
            For Each strFiles As String In aiws
                Dim trackDataFile As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(strFiles)
                ' Lower-casing the extension means ".AIW" files are listed too.
                If trackDataFile.Extension.ToLower = ".aiw" Then
                    comboboxAIWFiles.Items.Add(trackDataFile.Name)
                End If
            Next
        End If

        comboboxAIWFiles.SelectedIndex = 0
    End Sub

    Private Sub buttonLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonLoad.Click
        ' If the placeholder or a since-deleted file is selected, the click returns without any
        ' message.
        If My.Computer.FileSystem.FileExists("TrackData" & rFactorSLMain.DSC & comboboxAIWFiles.Text) = False Then
            Exit Sub
        End If
        ' Only the bare file name is passed, so the loader is left to resolve it against the
        ' TrackData folder.
        If (rFactorSLMain.UtilLoadTrackData(comboboxAIWFiles.Text)) Then
            MessageBox.Show("Track data file successfully loaded.", "Manage Track Data ...", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Error loading track data file. Please check log file for more infos.", "Manage Track Data ...", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub buttonClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonClose.Click
        Me.DialogResult = DialogResult.None
        Me.Close()
    End Sub


    Private Sub comboboxAIWFiles_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comboboxAIWFiles.SelectedIndexChanged
        ' Choosing another file resets the progress label to its empty prefix.
        labelProgessInfo.Text = "Progress Info: "
    End Sub
End Class
