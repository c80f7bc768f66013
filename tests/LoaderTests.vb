''' <summary>
''' The session loader: Start (button or -autorun), the cycles of Worker on the feed, and Stop.
''' </summary>
<Collection("program")>
Public Class LoaderTests

    ''' <summary>
    ''' The session start the tests expect from the stub feed; it becomes the sessioninfos value and
    ''' the prefix of each grid file name.
    ''' </summary>
    Private Const Start As String = "2026-12-16-10-30-00"

    ''' <summary>
    ''' Feed changes that give slot n (1-based) its laps and a last lap: S1, the cumulative S2 and
    ''' the lap time.
    ''' </summary>
    Private Shared Function LastLap(ByVal slot As Integer, ByVal laps As Integer, ByVal s1 As String, ByVal s2 As String, ByVal time As String) As String()
        ' The feed's S2 and S3 are cumulative, so LastS3 gets the full lap time; the loader
        ' derives S3 as LastS3 minus LastS2. For example, LastLap(1, 3, "30.25", "61.5", "95.123")
        ' is stored as 30.25, 31.25 and 33.623.
        Dim node As String = "Slots/Slot[" & slot & "]/"
        Return {node & "Laps=" & laps, node & "LastS1=" & s1, node & "LastS2=" & s2, node & "LastS3=" & time, node & "LastLap=" & time}
    End Function

    Private Shared Function BestLap(ByVal slot As Integer, ByVal s1 As String, ByVal s2 As String, ByVal time As String) As String()
        Dim node As String = "Slots/Slot[" & slot & "]/"
        Return {node & "BestS1=" & s1, node & "BestS2=" & s2, node & "BestS3=" & time, node & "BestLap=" & time}
    End Function

    ''' <summary>
    ''' Feed changes for drivers that have not completed a lap yet.
    ''' </summary>
    Private Shared Function NoLapsYet() As String()
        ' Covers slots 1 to 3, the stub feed's three drivers: six changes, with Laps 0 and LastLap
        ' -1.0000 for each.
        Return Enumerable.Range(1, 3).SelectMany(Function(n) {"Slots/Slot[" & n & "]/Laps=0", "Slots/Slot[" & n & "]/LastLap=-1.0000"}).ToArray()
    End Function

    ''' <summary>
    ''' Expects at least one monitor line; an empty list makes the index -1 and throws.
    ''' </summary>
    Private Shared Function LastMonitorLine(ByVal form As rFactorSLMain) As String
        Return form.listboxMonitor.Items(form.listboxMonitor.Items.Count - 1).ToString()
    End Function

    <Fact>
    Public Sub CyclesCopyTheFeedIntoTheDatabaseAndTheGridFile()
        RunProgram(
            Sub(form)
                ' The first Cycle clicks Start; the second only waits for one more cycle of the
                ' loader that is already running.
                Cycle(form)
                Cycle(form)
                Assert.Equal(": Qualifying 1 (Green Flag)", form.labelSessionInfoValue.Text)
                Assert.Equal(": 00:19:47", form.labelSessionStatusValue.Text)
                Assert.Equal(": Mills Short", form.labelTrackNameValue.Text)
                Assert.Equal("SQL Connection State: Open", form.labelSQLState.Text)
            End Sub)
        ' Only one row is expected. TopS2 31.1 and TopLap 94.876 match Anna Berg's BestS2 and
        ' hotlap below.
        Assert.Equal({"rFactorSL 2.120|2|" & Start & "|5|5|3|Mills Short|30.1|31.1|94.876|34297"},
            Rows("SELECT LoaderVersion, GameID, SessionStart, SessionID, SessionState, CurLaps, TrackName, TopS1, TopS2, TopLap, ConnPort FROM sessioninfos"))
        ' S2 and S3 are split from the feed's cumulative times.
        Assert.Equal({"0|1|Anna Berg|3|30.25|31.25|33.623|31.1|33.676",
                      "1|2|Ben Cole|2|31|32.25|34.25|32.25|34.25",
                      "2|3|Carl Dorn|2|31.5|32.5|34.75|32.5|34.75"},
            Rows("SELECT SlotID, Place, DriverName, Laps, LastS1, LastS2, LastS3, BestS2, BestS3 FROM slots ORDER BY SlotID"))
        ' The xlaps LapTime is the sum of the sectors: 30.25 + 31.25 + 33.623 = 95.123.
        Assert.Equal({"Anna Berg|3|30.25|31.25|33.623|95.123", "Ben Cole|2|31|32.25|34.25|97.5", "Carl Dorn|2|31.5|32.5|34.75|98.75"},
            Rows("SELECT DriverName, LapNo, Sec1, Sec2, Sec3, LapTime FROM xlaps ORDER BY SlotID"))
        ' A qualifying session writes no racelaps; RaceLapsGoToRacelaps covers race sessions.
        Assert.Empty(Rows("SELECT * FROM racelaps"))
        ' Carl Dorn is an AI car (Control 1), and the cfg's LogAI is 0.
        Assert.Equal({"Mills Short|Anna Berg|F3|94.876", "Mills Short|Ben Cole|F3|97.5"},
            Rows("SELECT TrackName, DriverName, VehicleClass, LapTime FROM hotlaps ORDER BY DriverName"))
        Dim grid As New XmlDocument()
        ' The file is named after the session start and the session name, with each space replaced
        ' by a hyphen.
        grid.Load(Path.Combine(ProgramFolder, "GridInfo", Start & "-Qualifying-1.xml"))
        Assert.Equal("Qualifying 1", grid.SelectSingleNode("rFactorGridInfo/SessionName").InnerText)
        Assert.Equal("Green Flag", grid.SelectSingleNode("rFactorGridInfo/SessionState").InnerText)
        Assert.Equal({"Anna Berg", "Ben Cole", "Carl Dorn"},
            grid.SelectNodes("rFactorGridInfo/Drivers/Driver/DriverName").Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Sub

    <Fact>
    Public Sub AutorunStartsTheLoaderWithTheProgram()
        ' The real executable runs in its own Mono process rather than on the tests' UI thread, so
        ' this test makes the folder itself.
        NewProgramFolder()
        Using program As Process = StartProgram("-autorun")
            Try
                WaitFor(Function() Rows("SELECT SessionStart FROM sessioninfos")(0) = Start)
            Finally
                ' Killed in Finally, because an autorun loader keeps running and would outlive the
                ' test.
                program.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsTheLoopAfterItsCycle()
        RunProgram(
            Sub(form)
                Cycle(form)
                ' While the loader runs, both Start and Exit are disabled.
                Assert.False(form.buttonStart.Enabled Or form.buttonExit.Enabled)
                StopLoader(form)
                Assert.True(form.buttonStart.Enabled And form.buttonExit.Enabled)
                Assert.Equal("... rFactor Session Loader has been stopped.", LastMonitorLine(form))
                Dim lastCycle As String = form.labelCycleStartValue.Text
                ' 1.5 seconds is longer than the cfg's 1.000 sec cycle timeout, so a cycle still
                ' running would have changed the start label.
                Dim until As DateTime = Now.AddSeconds(1.5)
                WaitFor(Function() Now > until)
                Assert.Equal(lastCycle, form.labelCycleStartValue.Text)
                Assert.False(form.bgWorkerMain.IsBusy)
            End Sub)
    End Sub

    <Fact>
    Public Sub SessionChangeBeforeTheGreenFlagClearsTheSession()
        RunProgram(
            Sub(form)
                Cycle(form)
                Cycle(form)
                ' A hand-made racelaps row shows whether a later cycle keeps the session's data or
                ' clears it.
                Execute("INSERT INTO racelaps (SlotID, DriverName, LapNo) VALUES (0, 'Anna Berg', 1)")
                ' The highest slot ID taken now lets the test see that clearing re-inserts slots
                ' with new IDs instead of updating them.
                Dim lastSlot As Integer = CInt(Rows("SELECT MAX(ID) FROM slots")(0))
                ' The same session before the green flag keeps its data.
                SetFeed("SessionInfo/SessionState=4")
                Cycle(form)
                Assert.Equal(1, Rows("SELECT * FROM racelaps").Count)
                Assert.Equal(3, Rows("SELECT * FROM xlaps").Count)
                ' A new session start before the green flag clears it.
                SetFeed(NoLapsYet().Concat({"SessionInfo/SessionStart=2026-12-16-11-00-00", "SessionInfo/SessionID=10"}).ToArray())
                Cycle(form)
                Assert.EndsWith(": 2026-12-16-11-00-00 - Race 1", LastMonitorLine(form))
                Assert.Empty(Rows("SELECT * FROM racelaps"))
                Assert.Empty(Rows("SELECT * FROM xlaps"))
                ' Hotlaps survive the clear, but their LapNo falls back to 0.
                Assert.Equal({"Anna Berg|0", "Ben Cole|0"}, Rows("SELECT DriverName, LapNo FROM hotlaps ORDER BY DriverName"))
                Assert.True(CInt(Rows("SELECT MIN(ID) FROM slots")(0)) > lastSlot)
                Assert.Equal(3, Rows("SELECT * FROM slots").Count)
                ' A start of -1 between sessions is stored, and the next session start still clears it.
                Execute("INSERT INTO racelaps (SlotID, DriverName, LapNo) VALUES (0, 'Anna Berg', 1)")
                ' With a start of -1 stored in between, the change to a real start must still be
                ' seen as a new session.
                SetFeed("SessionInfo/SessionStart=-1")
                Cycle(form)
                SetFeed("SessionInfo/SessionStart=2026-12-16-11-30-00")
                Cycle(form)
                Assert.Empty(Rows("SELECT * FROM racelaps"))
            End Sub)
        Assert.Contains("{Worker} Session change detected.", LogText())
    End Sub

    <Theory>
    <InlineData("-1")>
    <InlineData("0")>
    <InlineData("")>
    Public Sub NoRunningSessionWritesOnlyServerStateAndSessionStart(ByVal sessionStart As String)
        ' -1, 0 and an empty start all count as no running session.
        RunProgram(
            Sub(form)
                Cycle(form)
                Assert.Equal(":", form.labelSessionInfoValue.Text)
            End Sub, prepare:=Sub() SetFeed("SessionInfo/SessionStart=" & sessionStart, "SessionInfo/ServerState=0"))
        ' Only ServerState, SessionStart and DatabaseVersion are filled; LoaderVersion and GameID
        ' stay empty.
        Assert.Equal({"0|" & sessionStart & "|2.004||"}, Rows("SELECT ServerState, SessionStart, DatabaseVersion, LoaderVersion, GameID FROM sessioninfos"))
        Assert.Empty(Rows("SELECT * FROM slots"))
        ' No grid file is written without a running session.
        Assert.Empty(Directory.GetFiles(Path.Combine(ProgramFolder, "GridInfo")))
    End Sub

    <Fact>
    Public Sub DriverSeenTwiceIsRenamedAndGetsNoLaps()
        RunProgram(
            Sub(form)
                Cycle(form)
                Cycle(form)
            End Sub, prepare:=Sub() SetFeed("Slots/Slot[2]/DriverName=Anna Berg", "Slots/Slot[3]/DriverName=Anna Berg"))
        Const Seized As String = "0|3|+++ Double Seizure - Data will be ignored +++"
        ' The second and third slots with the same name get numbered names, Laps 0, FinishStatus 3
        ' and the marker text in Vehicle, so only slot 0 keeps its laps.
        Assert.Equal({"0|1|Anna Berg|3|0|Dallara F308 #7", "1|201|Anna Berg (2)|" & Seized, "2|202|Anna Berg (3)|" & Seized},
            Rows("SELECT SlotID, Place, DriverName, Laps, FinishStatus, Vehicle FROM slots ORDER BY SlotID"))
        Assert.Equal({"0|Anna Berg|3"}, Rows("SELECT SlotID, DriverName, LapNo FROM xlaps"))
        Assert.Equal({"Anna Berg|94.876"}, Rows("SELECT DriverName, LapTime FROM hotlaps"))
    End Sub

    <Fact>
    Public Sub SlotsGoneFromTheFeedAreDeleted()
        RunProgram(
            Sub(form)
                Cycle(form)
                Dim doc As XmlDocument = Feed()
                Dim slots As XmlNode = doc.SelectSingleNode("rFactorScoring/Slots")
                ' Removes the second slot, SlotID 1, so only 0 and 2 should remain.
                slots.RemoveChild(slots.ChildNodes(1))
                doc.Save(FeedFile)
                Cycle(form)
                Assert.Equal({"0", "2"}, Rows("SELECT SlotID FROM slots ORDER BY SlotID"))
                ' RemoveAll leaves an empty Slots element, and every slot row must then go.
                slots.RemoveAll()
                doc.Save(FeedFile)
                Cycle(form)
                Assert.Empty(Rows("SELECT * FROM slots"))
            End Sub)
    End Sub

    <Fact>
    Public Sub LapsAreWrittenOnceAndHotlapsInsertedCountedAndImproved()
        Const Hotlap As String = "SELECT LapNo, TimedLaps, LapTime, Sec1, Sec2, Sec3 FROM hotlaps"
        Const Laps As String = "SELECT LapNo, LapTime FROM xlaps ORDER BY LapNo"
        RunProgram(
            Sub(form)
                Cycle(form)
                Assert.Empty(Rows("SELECT * FROM hotlaps"))
                ' One lap of 96 with S1 30.5 and a cumulative 62 gives sectors 30.5, 31.5 and 34,
                ' and the hotlap row shows these.
                SetFeed(LastLap(1, 1, "30.5", "62", "96").Concat(BestLap(1, "30.5", "62", "96")).ToArray())
                Cycle(form)
                Assert.Equal({"1|1|96|30.5|31.5|34"}, Rows(Hotlap))
                ' A cycle over an unchanged feed must neither write the lap again nor count the
                ' hotlap twice.
                Cycle(form)
                Assert.Equal({"1|96"}, Rows(Laps))
                Assert.Equal({"1|1|96|30.5|31.5|34"}, Rows(Hotlap))
                ' A slower lap is counted.
                SetFeed(LastLap(1, 2, "31", "63", "97"))
                ' The slower lap of 97 raises LapNo and TimedLaps to 2, while the time and sectors
                ' stay those of 96.
                Cycle(form)
                Assert.Equal({"2|2|96|30.5|31.5|34"}, Rows(Hotlap))
                ' A better lap takes its splits from the cached last lap, not the feed's best sectors.
                SetFeed(LastLap(1, 3, "30.25", "61.5", "95.123").Concat(BestLap(1, "30", "61", "95.123")).ToArray())
                ' The feed's best sectors would give 30, 31 and 34.123; the stored 30.25, 31.25
                ' and 33.623 come from the last lap.
                Cycle(form)
                Assert.Equal({"3|3|95.123|30.25|31.25|33.623"}, Rows(Hotlap))
                Assert.Equal({"1|96", "2|97", "3|95.123"}, Rows(Laps))
                Assert.Equal({"3"}, Rows("SELECT Laps FROM slots WHERE SlotID = 0"))
            End Sub, prepare:=Sub() SetFeed(NoLapsYet()))
    End Sub

    <Fact>
    Public Sub AiHotlapsAreWrittenWhenLogAIIs1()
        RunProgram(
            Sub(form)
                ' With LogAI 1 the options label adds HotlapsAI=YES, which the default cfg does
                ' not show.
                Assert.Equal("Options: LoadSQL=YES HotlapsAI=YES", form.labelOptions.Text)
                Cycle(form)
                Cycle(form)
            End Sub, prepare:=Sub() File.WriteAllText(ConfigFile, File.ReadAllText(ConfigFile).Replace("<LogAI>0</LogAI>", "<LogAI>1</LogAI>")))
        ' Carl Dorn, the AI car, now gets a hotlap as well.
        Assert.Equal({"Anna Berg", "Ben Cole", "Carl Dorn"}, Rows("SELECT DriverName FROM hotlaps ORDER BY DriverName"))
    End Sub

    ''' <summary>
    ''' Both cases are race sessions: game ID 1 with SessionID 7, and game ID 2 with SessionID 10.
    ''' </summary>
    <Theory>
    <InlineData("1", "7", "Race")>
    <InlineData("2", "10", "Race 1")>
    Public Sub RaceLapsGoToRacelaps(ByVal gameID As String, ByVal sessionID As String, ByVal name As String)
        RunProgram(
            Sub(form)
                Cycle(form)
                Cycle(form)
                Assert.Equal(": " & name & " (Green Flag)", form.labelSessionInfoValue.Text)
                ' For a race, the status adds completed laps out of MaxLaps.
                Assert.Equal(": 00:19:47 (3/10 Laps)", form.labelSessionStatusValue.Text)
            End Sub, prepare:=Sub() SetFeed("SessionInfo/rFactorID=" & gameID, "SessionInfo/SessionID=" & sessionID, "SessionInfo/MaxLaps=10"))
        ' Each slot's last lap goes to racelaps instead of xlaps.
        Assert.Equal({"0|Anna Berg|3|95.123", "1|Ben Cole|2|97.5", "2|Carl Dorn|2|98.75"},
            Rows("SELECT SlotID, DriverName, LapNo, LapTime FROM racelaps ORDER BY SlotID"))
        Assert.Empty(Rows("SELECT * FROM xlaps"))
        Assert.True(File.Exists(Path.Combine(ProgramFolder, "GridInfo", Start & "-" & name.Replace(" ", "-") & ".xml")))
    End Sub

    <Fact>
    Public Sub DriverWhoRejoinsAPracticeLosesHisLapsAndHotlapCount()
        RunProgram(
            Sub(form)
                Cycle(form)
                Cycle(form)
                Dim doc As XmlDocument = Feed()
                Dim slots As XmlNode = doc.SelectSingleNode("rFactorScoring/Slots")
                ' Anna Berg leaves; her earlier laps stay in xlaps, as the next assert shows.
                Dim anna As XmlNode = slots.RemoveChild(slots.ChildNodes(0))
                doc.Save(FeedFile)
                Cycle(form)
                Assert.Equal(3, Rows("SELECT * FROM xlaps").Count)
                ' She comes back under the new SlotID 5 with no laps. After that cycle her xlaps
                ' rows are gone and her hotlap LapNo is 0, while Ben Cole keeps 2.
                anna.SelectSingleNode("SlotID").InnerText = "5"
                anna.SelectSingleNode("Laps").InnerText = "0"
                anna.SelectSingleNode("LastLap").InnerText = "-1.0000"
                slots.AppendChild(anna)
                doc.Save(FeedFile)
                Cycle(form)
            End Sub)
        Assert.Equal({"Ben Cole", "Carl Dorn"}, Rows("SELECT DriverName FROM xlaps ORDER BY DriverName"))
        Assert.Equal({"Anna Berg|0", "Ben Cole|2"}, Rows("SELECT DriverName, LapNo FROM hotlaps ORDER BY DriverName"))
    End Sub

End Class
