''' <summary>
''' Tools > Manage Track Data: the dialog and the .aiw import behind its Load button.
''' </summary>
<Collection("program")>
Public Class TrackDataTests

    ''' <summary>
    ''' Waypoints are ordered by LapDist, so the first row is the first waypoint of the file.
    ''' </summary>
    Private Const Waypoints As String = "SELECT LapDist, Sector, PosX, PosY, BranchID FROM trackdata WHERE TrackName = 'Mills_Short' ORDER BY LapDist"
    Private Const Bounds As String = "SELECT TrackName, MapScale, MapRotation, MapMirrorX, TrackPosXMin, TrackPosXMax, TrackPosYMin, TrackPosYMax, TrackPosXMinY, TrackPosYMinX FROM trackconfig"

    ''' <summary>
    ''' Clicks Load, answers the message box it shows and returns the box's caption.
    ''' </summary>
    Private Shared Function ClickLoad(ByVal dialog As rFactorSLTrackData) As String
        ' Single requires Load to show exactly one message box, and throws on none or several.
        Using box As New MessageBoxAnswer("OK")
            dialog.buttonLoad.PerformClick()
            Return box.Captions.Single()
        End Using
    End Function

    <Fact>
    Public Sub LoadImportsTheChosenFileAndReplacesItsRowsOnTheNextImport()
        RunProgram(
            Sub(form)
                Dim aiw As String = Path.Combine(ProgramFolder, "TrackData", "Mills_Short.aiw")
                File.Copy(Path.Combine(OutputFolder, "stubs", "Mills_Short.aiw"), aiw)
                ' A non-.aiw file in TrackData must not appear in the list.
                File.WriteAllText(Path.Combine(ProgramFolder, "TrackData", "notes.txt"), "")
                Dim dialog As rFactorSLTrackData = Global.rFactorSL.My.MyProject.Forms.rFactorSLTrackData
                dialog.Show()
                ' Item 0 is the placeholder prompt, so the file is picked with index 1.
                Assert.Equal({"Please select rFactor track data file ...", "Mills_Short.aiw"}, dialog.comboboxAIWFiles.Items.Cast(Of String))
                dialog.comboboxAIWFiles.SelectedIndex = 1
                Assert.Equal("Manage Track Data ...", ClickLoad(dialog))
                Assert.Equal("Progress Info: Done - Processed 6 of 6 waypoints.", dialog.labelProgessInfo.Text)
                ' PosX and PosY are the first and third wp_pos values; the move below changes both
                ' in the first row.
                Assert.Equal({"0|0|225.82|-108.4|0", "412.6|0|310.15|-40.25|0", "815.35|1|280.4|95.7|0",
                              "1230.9|1|120|160.8|0", "1702.45|2|-35.65|70.1|1", "2190.05|2|40.3|-95.55|0"}, Rows(Waypoints))
                ' The X bounds are -35.65 to 310.15 and the Y bounds -108.4 to 160.8.
                ' TrackPosXMinY 70.1 is the Y of the lowest-X point, and TrackPosYMinX 225.82 is
                ' the X of the lowest-Y point.
                Assert.Equal({"Mills_Short|1|0|-1|-35.65|310.15|-108.4|160.8|70.1|225.82"}, Rows(Bounds))
                ' The same file with its first waypoint moved: its rows are replaced and its bounds
                ' updated, while the map settings stay.
                File.WriteAllText(aiw, File.ReadAllText(aiw).Replace("wp_pos=(225.82,2.70,-108.40)", "wp_pos=(-50.00,2.70,-120.00)"))
                ' A changed MapScale must survive the next import.
                Execute("UPDATE trackconfig SET MapScale = 2.5")
                ClickLoad(dialog)
                Assert.Equal(6, Rows(Waypoints).Count)
                Assert.Equal("0|0|-50|-120|0", Rows(Waypoints)(0))
                ' The moved point (-50, -120) is now lowest in both X and Y, so it sets both
                ' paired fields as well.
                Assert.Equal({"Mills_Short|2.5|0|-1|-50|310.15|-120|160.8|-120|-50"}, Rows(Bounds))
                dialog.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub ABrokenWaypointLineFailsTheImportAndIsLogged()
        RunProgram(
            Sub(form)
                ' The wp_pos line has only two values.
                File.WriteAllText(Path.Combine(ProgramFolder, "TrackData", "Broken.aiw"),
                    "number_waypoints=1" & vbCrLf & "wp_pos=(1.0,2.0)" & vbCrLf & "wp_score=(0,1.0)" & vbCrLf & "wp_branchid=(0)" & vbCrLf)
                ' Calls the import directly, without the dialog, and expects it to return False.
                Assert.False(CBool(form.UtilLoadTrackData("Broken.aiw")))
            End Sub)
        ' No rows remain in either table after the failed import.
        Assert.Empty(Rows("SELECT * FROM trackdata"))
        Assert.Empty(Rows("SELECT * FROM trackconfig"))
        Assert.Contains("| ERROR   | {UtilLoadTrackData} ", LogText())
    End Sub

    <Fact>
    Public Sub ManageTrackDataIsRefusedWhileTheLoaderRuns()
        RunProgram(
            Sub(form)
                Cycle(form)
                Using box As New MessageBoxAnswer("OK")
                    ' While the loader runs, the menu only shows the message box.
                    form.toolstripToolsManageTrackData.PerformClick()
                    Assert.Equal({"Manage Track Data ..."}, box.Captions)
                End Using
                ' The dialog's file list stays empty because it was never filled.
                Assert.Empty(Global.rFactorSL.My.MyProject.Forms.rFactorSLTrackData.comboboxAIWFiles.Items)
            End Sub)
    End Sub

End Class
