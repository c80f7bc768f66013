''' <summary>
''' Start, Tools > Show Log and Exit.
''' </summary>
<Collection("program")>
Public Class StartTests

    <Fact>
    Public Sub StartShowsTheConfigAndPreparesFoldersAndLog()
        RunProgram(
            Sub(form)
                Assert.True(form.Visible)
                ' The title and the event label carry the event name from the shipped cfg.
                Assert.Equal("rFactor Session Loader (2.120 beta) Local Event", form.Text)
                Assert.Equal("Event: Local Event", form.labelEventName.Text)
                Assert.Equal(": 1.000 Sec.", form.labelCycleTimeoutValue.Text)
                ' HotlapsAI is left out because the shipped cfg has LogAI 0.
                Assert.Equal("Options: LoadSQL=YES ", form.labelOptions.Text)
                Assert.Equal({"rFactorScoring.xml", "localhost", "3306", "rfactorsl", "rfactorsl", "None"},
                    {form.textboxScoringSource.Text, form.textboxSQLHost.Text, form.textboxSQLPort.Text,
                     form.textboxSQLDatabase.Text, form.textboxSQLUser.Text, form.textboxSSLMode.Text})
            End Sub)
        ' Start creates these folders in the program folder.
        For Each folder As String In {"GridInfo", "Logs", "TrackData"}
            Assert.True(Directory.Exists(Path.Combine(ProgramFolder, folder)), folder)
        Next
        Dim log As String = LogText()
        ' The log begins with a date.
        Assert.StartsWith("20", log)
        Assert.Contains("| INFO    | {Main} Loader Name: rFactor Session Loader VB for Windows", log)
        ' The password is written as asterisks, not in plain text.
        Assert.Contains("{XmlLoadConfig} User Config: rFactorSL/MySQL/dbWriterPass = **************", log)
    End Sub

    <Fact>
    Public Sub StartWithoutConfigLogsTheWarningAndOpensTheWindow()
        RunProgram(
            Sub(form)
                Assert.True(form.Visible)
                Assert.Equal("Event: ", form.labelEventName.Text)
                ' Without a cfg, the form shows no event name and a default cycle timeout of 0.123
                ' seconds.
                Assert.Equal(": 0.123 Sec.", form.labelCycleTimeoutValue.Text)
            End Sub, prepare:=Sub() File.Delete(ConfigFile))
        Assert.Contains("| WARNING | {XmlLoadConfig} Configuration file not found: (" &
            Path.Combine(ProgramFolder, "rFactorSL.cfg") & ")", LogText())
    End Sub

    <Fact>
    Public Sub ShowLogOpensTheLogWithTheDesktopsOpener()
        Dim bin As String = Path.Combine(Path.GetTempPath(), "rFactorSL-opener-" & Guid.NewGuid().ToString("N"))
        Dim opened As String = Path.Combine(bin, "opened")
        Directory.CreateDirectory(bin)
        ' The stub xdg-open writes its first argument, the path it was asked to open, to the file
        ' opened.
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "printf %s ""$1"" > """ & opened & """" & vbLf)
        Run("chmod +x " & Path.Combine(bin, "xdg-open"))
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' Putting the stub's folder first on PATH makes the program find it before any real
        ' opener; Finally restores PATH.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            RunProgram(
                Sub(form)
                    form.toolstripToolsShowLog.PerformClick()
                    ' The opener runs as a separate process, so the test waits until the file has
                    ' content.
                    WaitFor(Function() File.Exists(opened) AndAlso New FileInfo(opened).Length > 0)
                End Sub)
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
        Assert.Equal(Path.Combine(ProgramFolder, "rFactorSL.log"), File.ReadAllText(opened))
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        NewProgramFolder()
        Using program As Process = StartProgram("")
            Try
                ' Waits up to 20 seconds for a window whose title starts with the loader's name
                ' and takes the first match.
                Dim window As String = Run("timeout 20 xdotool search --sync --name '^rFactor Session Loader ' | head -1")
                Thread.Sleep(1000)
                ' The window is the form's client area scaled to the font: Exit stands at 494,192 (75x23)
                ' of the designer's 592x373.
                Dim size As String() = Run("xdotool getwindowgeometry " & window & " | sed -n 's/.*Geometry: //p'").Split("x"c)
                ' This aims at the middle of Exit (494+37, 192+11), scaled from the 592x373 design
                ' to the real size. For a 740x466 window, x = 531*740\592 = 663 and y =
                ' 203*466\373 = 253.
                Run(String.Format("xdotool mousemove --window {0} {1} {2} click 1",
                    window, (494 + 37) * CInt(size(0)) \ 592, (192 + 11) * CInt(size(1)) \ 373))
                Assert.True(program.WaitForExit(15000))
            Finally
                ' Killed only if Exit did not end it, so a failed click leaves no process running.
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

End Class
