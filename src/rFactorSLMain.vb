' Polls a racing game's scoring XML feed in a loop and copies it into a MySQL database. It also
' writes a grid info XML file for each session, keeps a run log and, on request, imports track
' waypoint data from AIW text files. Form load reads the XML config into Config, builds the
' connection string and may start the loader. Each background-worker run calls Worker once, and
' RunWorkerCompleted starts the next run until StopLoader is set. Within a cycle the feed is
' parsed into the shared Session dictionary, then the grid file and LapCache are refreshed from
' it, and only then are sessioninfos, slots, laps and hotlaps written, because those SQL steps
' read Session, LapsTable and LapCache as the earlier steps left them.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Globalization
Imports System.Xml
Imports MySql.Data.MySqlClient

''' <summary>
''' All fields below are instance state shared by the UI event handlers and Worker, which runs on
''' the background worker's thread and reaches controls only through the Invoke helpers at the end
''' of the class.
''' </summary>
Public Class rFactorSLMain

    ' APP-SpecsOK (v2.120)

#Region "Declarations - Constants"
    ' /###/ Consts (APP-Specific)
    Public Const APP_NAME As String = "rFactor Session Loader VB for Windows"
    ''' <summary>
    ''' Shown in the caption and log with " beta" appended, and written into
    ''' sessioninfos.LoaderVersion behind the literal prefix in SqlSessionUpdate.
    ''' </summary>
    Public Const APP_VERSION As String = "2.120"
    Public Const APP_DB_VERSION As String = "2.004"
    ''' <summary>
    ''' File names are joined to CurrentPath with DSC, so they resolve against the directory that
    ''' was current when the form loaded.
    ''' </summary>
    Public Const APP_CONFIG_FILE As String = "rFactorSL.cfg"
    Public Const APP_LOG_FILE As String = "rFactorSL.log"
    ''' <summary>
    ''' Folder names are passed to UtilCreateFolder as relative paths, which resolve against the
    ''' working directory, while file writes prefix CurrentPath; both land in the same place because
    ''' CurrentPath is read from the current directory at load.
    ''' </summary>
    Public Const APP_GRID_FOLDER As String = "GridInfo"
    Public Const APP_LOG_FOLDER As String = "Logs"
    Public Const APP_TRACK_FOLDER As String = "TrackData"
#End Region 'Declarations - Constants ****************************************************

#Region "Declarations - Variables"

    ' /###/ Flags/ modes
    Public FirstLoad As Boolean = True
    ''' <summary>
    ''' Set by the stop button and read only in RunWorkerCompleted, so a cycle that is already
    ''' running always finishes before the loop ends.
    ''' </summary>
    Public StopLoader As Boolean = False

    ' /###/ Config settings
    Public DSC As Char = "/"
    ''' <summary>
    ''' Milliseconds that Worker sleeps at the end of each cycle. XmlLoadConfig raises any
    ''' configured value below 123 to 123, and labels show it divided by 1000 as seconds.
    ''' </summary>
    Public CycleTimeout As Integer = 123
    ''' <summary>
    ''' Decimal separator of the culture at load. CStr2Dbl and CDbl2Str swap it with "." so that
    ''' feed text and SQL text both use a dot whatever the culture.
    ''' </summary>
    Public CDS As String = ","
    Public CurrentPath As String = ""
    Public HistoryLogFile As String = ""
    ''' <summary>
    ''' UtilSetSessionName resets this to xlaps on every call and switches it to racelaps only for
    ''' race sessions, so it follows whichever session was named most recently; SqlLapsGetLapNo and
    ''' Worker's lap insert both depend on it.
    ''' </summary>
    Public LapsTable As String = "xlaps"
    ''' <summary>
    ''' Built once in the Load handler from Config, password included; every SqlConnOpen uses it, so
    ''' a changed config file only takes effect after a restart.
    ''' </summary>
    Public SqlConnString As String = ""
    ''' <summary>
    ''' XmlLoadConfig adds every key that other code reads, with an empty default, so lookups never
    ''' fail for a missing key even when the config file is absent.
    ''' </summary>
    Public Config As New Dictionary(Of String, String)
    ''' <summary>
    ''' Rebuilt each cycle by XmlGetSessionInfos; XmlWriteGridInfo then sets CurLaps and the Top
    ''' values, and SqlSessionUpdate binds every entry as a query parameter.
    ''' </summary>
    Public Session As New Dictionary(Of String, String)
    ''' <summary>
    ''' Key is the driver name text followed directly by the lap time text, e.g. "Bob" and "91.234"
    ''' give "Bob91.234". The hotlap writers look up the best lap here to get that lap's own sector
    ''' times. Only a detected session change clears it.
    ''' </summary>
    Public LapCache As New Dictionary(Of String, XLap)

#End Region 'Declarations - Variables *****************************************************

#Region "Events - Form Routines"
    ''' <summary>
    ''' Runs once on the UI thread. DSC and CurrentPath must be set before the first UtilDeleteFile
    ''' or WriteLogFile call, because the log path is built from them. XmlLoadConfig must run before
    ''' the captions and the connection string, which index Config.
    ''' </summary>
    Private Sub rFactorSLMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        ' /###/ Main Setup/Start (on form load)

        Dim OSVersionText As String
        Dim ParamArr() As String
        Dim ParamIdx As Integer
        Dim ParamVal As String

        ' version info
        OSVersionText = Environment.OSVersion.ToString

        ' some set up magic on launch ...
        DSC = Path.DirectorySeparatorChar  ' setting DSC
        ' The working directory at launch becomes the home path for the log, config and grid
        ' files.
        CurrentPath = My.Computer.FileSystem.CurrentDirectory  ' setting current (home) path
        ' Taken from the UI thread's culture at load; all later string and double conversions use
        ' this one value.
        CDS = UtilGetDecimalSeparator() ' setting the decimal separator

        ' Prepare files / dirs
        ' remove last logfile from previous run (starts with blank file)
        UtilDeleteFile(CurrentPath & DSC & APP_LOG_FILE)

        ' create folder structure
        UtilCreateFolder(APP_GRID_FOLDER)
        ' Each folder is created only if it is missing, so restarts keep earlier grid files and
        ' track data.
        UtilCreateFolder(APP_LOG_FOLDER)
        UtilCreateFolder(APP_TRACK_FOLDER)

        ' create log file header
        WriteLogFile("i", "{Main} Loader Name: " & APP_NAME)
        ' Deleting the log above means every launch starts a fresh log beginning with these header
        ' lines.
        WriteLogFile("i", "{Main} Loader Version: " & APP_VERSION & " beta")
        WriteLogFile("i", "{Main} OS Version: " & OSVersionText)
        WriteLogFile("i", "{Main} Loading configuration from (" & CurrentPath & DSC & APP_CONFIG_FILE & ") ...")

        ' get config data - XML
        XmlLoadConfig()
        ' Logged after the config lines so the log shows the separators that will be used for
        ' parsing.
        WriteLogFile("i", "{Main} System Config: Directory Separator Character = " & _
            "'" & DSC & "'")
        WriteLogFile("i", "{Main} System Config: Culture Decimal Separator = " & _
            "'" & CDS & "'")


        ' change form caption/labels
        Me.Text = Me.Text & " (" & APP_VERSION & " beta) " & Config("EventName")
        Me.labelEventName.Text = "Event: " & Config("EventName")
        ' Format gives "1.500" or "1,500" depending on the culture; the Replace turns a comma into
        ' a dot, so a CycleTimeout of 1500 always shows as ": 1.500 Sec.".
        labelCycleTimeoutValue.Text = ": " & Replace(Format(CycleTimeout / 1000, "0.000"), ",", ".") & " Sec."

        ' set the form objects
        textboxScoringSource.Text = Config("xmlURL")
        textboxSQLHost.Text = Config("sqlHost")
        textboxSQLPort.Text = Config("sqlPort")
        textboxSQLDatabase.Text = Config("dbName")
        textboxSQLUser.Text = Config("dbWriter")
        textboxSSLMode.Text = Config("sslMode")

        Dim OptString As String = ""
        ' Only the exact text "1" counts as on; SqlHotlapsGetStatus applies the same test when it
        ' skips AI-controlled slots.
        If Config("LogAI") = "1" Then
            OptString = "HotlapsAI=YES"
        End If
        ' The LoadSQL part is fixed text; only the AI option varies.
        labelOptions.Text = "Options: LoadSQL=YES " & OptString

        ' preparing SqlConnString
        SqlConnString = "Server=" & Config("sqlHost") & ";Port=" & Config("sqlPort") & _
            ";Username=" & Config("dbWriter") & ";Password=" & Config("dbWriterPass") & _
            ";Database=" & Config("dbName") & ";SslMode=" & Config("sslMode")

        ' check for commandline arguments
        ParamArr = Environment.GetCommandLineArgs
        ' Index 0 is the program path. Each argument equal to -autorun, in any letter case, calls
        ' UtilStartLoader, so the first cycle starts before the form is first shown.
        For ParamIdx = 0 To UBound(ParamArr)
            ParamVal = ParamArr(ParamIdx).ToLower
            If ParamVal = "-autorun" Then
                UtilStartLoader()
            End If
        Next ParamIdx

    End Sub


    ' Worker routine
    Private Sub Worker()

        ' One polling cycle. It loads the feed, writes session, slot, lap and hotlap data, updates
        ' the labels and then sleeps CycleTimeout. Every exception is caught at the bottom, so the
        ' worker always completes and RunWorkerCompleted schedules the next cycle; an exception
        ' skips the sleep, so the next cycle then starts at once.
        Dim XmlDoc As New XmlDocument
        Dim TimeStart As DateTime = Now()
        Dim TimeStop As DateTime
        Dim TimeDiff As TimeSpan
        ' Reset for each slot; marks a slot whose driver name already appeared earlier in the same
        ' feed.
        Dim DoubleSeizure As Boolean = False
        ' Place value given to the first duplicate driver of this cycle; each further duplicate
        ' gets the next number (201, 202, ...), so duplicates sort after real places.
        Dim DoubleSeizurePlace As Integer = 201
        Dim SqlConn As New MySqlConnection
        Dim XmlLapNo As Integer
        Dim SqlHotlapStatus As String
        Dim SqlSlotsAll As New Dictionary(Of String, String)
        ' Becomes True when a slot unknown to the database is inserted outside a race session; it
        ' triggers the per-driver lap cleanup after the slot loop.
        Dim NewRaceFlag As Boolean = False
        ' Distinct slot ids in this feed; used after the loop to delete stored slots that have
        ' disappeared.
        Dim SlotIDs As New List(Of String)
        ' Distinct original driver names in feed order; a name found here again marks the double
        ' seizure case.
        Dim Drivers As New List(Of String)
        Dim SlotData As New Dictionary(Of String, String)
        Dim CurrentFileAccess As Boolean

        Dim XmlNodes As XmlNodeList
        Dim XmlNode As XmlNode
        Dim ServerState As String
        Dim XmlStartTime As String
        Dim SessionName As String
        Dim SqlStartTime As String
        Dim SlotID As String
        Dim DriverName As String

        ' Goes through Invoke because this runs on the worker thread.
        Me.UtilLabelWriteText(labelCycleStartValue, ": " & TimeStart.ToString("dd.MM.yyyy HH:mm:ss.fff"))
        Try

            ' (current) scoring file access
            CurrentFileAccess = True
            Try
                ' With no resolver, Load fetches no external resources such as DTDs referenced by
                ' the feed.
                XmlDoc.XmlResolver = Nothing
                ' Load accepts a file path or a URL. A failure is logged as a warning and the
                ' cycle goes straight to the timing labels and the sleep.
                XmlDoc.Load(Config("xmlURL"))
                ' Logged once per start; RunWorkerCompleted sets FirstLoad back to True when the
                ' loader stops.
                If FirstLoad Then
                    FirstLoad = False
                    WriteLogFile("i", "{Worker} Current Scoring was laoded for the first time from (" & _
                        Config("xmlURL") & ").")
                End If
            Catch ex As Exception
                CurrentFileAccess = False
                WriteLogFile("w", "{Worker} " & ex.Message & _
                    " - Loading Current Scoring from (" & Config("xmlURL") & ").")
            End Try

            If CurrentFileAccess = True Then

                ' get ServerState and SessionStart date
                ServerState = XmlDoc.SelectSingleNode("rFactorScoring/SessionInfo/ServerState").InnerXml
                XmlStartTime = XmlDoc.SelectSingleNode("rFactorScoring/SessionInfo/SessionStart").InnerXml

                ' Empty, "-1" and "0" mean there is no session start. Such cycles take the Else
                ' branch and write only ServerState and SessionStart.
                If XmlStartTime <> "" And XmlStartTime <> "-1" And XmlStartTime <> "0" Then

                    ' get sessioninfos and save to array
                    XmlGetSessionInfos(XmlDoc)
                    XmlWriteGridInfo(XmlDoc)

                    ' set SessionID name
                    SessionName = UtilSetSessionName(Session("GameID"), Session("SessionID"))
                    Me.UtilLabelWriteText(Me.labelGameVersionValue, ": " & Session("GameVersion"))
                    Me.UtilLabelWriteText(Me.labelPluginVersionValue, ": " & Session("PluginVersion"))
                    Me.UtilLabelWriteText(Me.labelTrackNameValue, ": " & Session("TrackName"))
                    Me.UtilLabelWriteText(Me.labelSessionInfoValue, ": " & SessionName & _
                        " (" & UtilSetSessionState(Session("SessionState")) & ")")
                    ' Shows the remaining session time and the lap count; see UtilSetSessionStatus
                    ' for the formula.
                    Me.UtilLabelWriteText(Me.labelSessionStatusValue, ": " & _
                        UtilSetSessionStatus( _
                            Session("SessionTime"), _
                            Session("SessionEnd"), _
                            Session("CurLaps"), _
                            Session("MaxLaps") _
                    ))

                    ' preparing/setting - history log
                    HistoryLogFile = APP_LOG_FOLDER & DSC & XmlStartTime & "-" & _
                        Replace(SessionName, " ", "-") & ".log"

                    ' sqlWriter
                    ' "xml status data -> sql database"
                    ' ---------------------------------
                    SqlConn = SqlConnOpen()
                    ' SqlConnOpen returns a connection object even when opening failed, so
                    ' checking the state is the only way to know whether SQL work can proceed.
                    If SqlConn.State = ConnectionState.Open Then  ' Sql Connection OK
                        Me.UtilLabelWriteText(labelSQLState, "SQL Connection State: " & SqlConn.State.ToString)

                        ' Must be read before SqlSessionUpdate, which overwrites SessionStart with
                        ' the feed's value. In the other order the stored and feed start times
                        ' would always be equal, and the session-change block below would never
                        ' run.
                        SqlStartTime = SqlSessionGetStartTime(SqlConn)
                        ' Writes every Session value, including CurLaps and the Top values that
                        ' XmlWriteGridInfo set this cycle.
                        SqlSessionUpdate(SqlConn)

                        ' new session?
                        If CStr2Int(Session("SessionState")) < 5 And SqlStartTime IsNot Nothing And SqlStartTime <> XmlStartTime Then
                            ' This block runs when the feed is before the green flag and the
                            ' stored start time differs. State below 5 includes -1, which CStr2Int
                            ' returns for unparseable text. Nothing from SqlSessionGetStartTime
                            ' means no row or a failed read and is excluded. A stored "-1" or a
                            ' NULL column (read as empty text) does count as a change.
                            UtilMonitorAdd(Now & ": " & XmlStartTime & " - " & SessionName)

                            ' debug info
                            WriteLogFile("i", "{Worker} Session change detected.")
                            WriteLogFile("i", "{Worker} SQL Start Time: " & SqlStartTime)
                            WriteLogFile("i", "{Worker} XML Start Time: " & XmlStartTime)
                            WriteLogFile("i", "{Worker} XML Game Phase: " & Session("SessionState"))

                            ' clear mysql tables `slots`, `racelaps` and `xlaps`
                            SqlClearTable(SqlConn, "slots")
                            ' The three clears and the hotlap reset run before slots are read
                            ' back, so this cycle rebuilds the slots table from the feed alone.
                            WriteLogFile("i", "{Worker} Clearing table `slots` due to session change.")
                            SqlClearTable(SqlConn, "racelaps")
                            WriteLogFile("i", "{Worker} Clearing table `racelaps` due to session change.")
                            SqlClearTable(SqlConn, "xlaps")
                            WriteLogFile("i", "{Worker} Clearing table `xlaps` due to session change.")

                            ' reset all driver's hotlap counts
                            SqlHotlapsReset(SqlConn, "RESETALL")
                            ' Cleared together with the tables, so that sector times cached in the
                            ' previous session cannot match a lap time in the new one.
                            LapCache.Clear()

                        End If ' NewSession may be true

                        ' get mysql slot ids and driver names
                        SqlSlotsAll = SqlSlotsGetSlotIDs(SqlConn)

                        ' processing slots/racelaps and hotlaps
                        XmlNodes = XmlDoc.SelectNodes("rFactorScoring/Slots/Slot")
                        ' SqlSlotsAll was read after any clearing above; after a session change it
                        ' is empty and every feed slot is inserted. It maps stored SlotID text to
                        ' the stored driver name.
                        For Each XmlNode In XmlNodes

                            'init
                            DoubleSeizure = False
                            ' The same dictionary is reused for each slot, so it must be cleared
                            ' before the Add calls, which throw on an existing key.
                            SlotData.Clear()
                            ' InnerXml returns markup, not decoded text, so a name like "A & B" is
                            ' kept as "A &amp; B" in the tables and in cache keys.
                            SlotData.Add("SlotID", XmlNode.SelectSingleNode("SlotID").InnerXml)
                            SlotData.Add("Place", XmlNode.SelectSingleNode("Place").InnerXml)
                            SlotData.Add("DriverName", XmlNode.SelectSingleNode("DriverName").InnerXml)
                            SlotData.Add("VehicleClass", XmlNode.SelectSingleNode("VehicleClass").InnerXml)
                            SlotData.Add("VehicleName", XmlNode.SelectSingleNode("VehicleName").InnerXml)
                            SlotData.Add("Control", XmlNode.SelectSingleNode("Control").InnerXml)
                            SlotData.Add("Laps", XmlNode.SelectSingleNode("Laps").InnerXml)
                            SlotData.Add("LapStart", XmlNode.SelectSingleNode("LapStart").InnerXml)
                            SlotData.Add("LapDist", XmlNode.SelectSingleNode("LapDist").InnerXml)
                            SlotData.Add("Sector", XmlNode.SelectSingleNode("Sector").InnerXml)
                            SlotData.Add("CurS1", XmlNode.SelectSingleNode("CurS1").InnerXml)
                            ' The feed's CurS2, LastS2/LastS3 and BestS2/BestS3 values are
                            ' cumulative. UtilCalcSectorTime subtracts the earlier mark, e.g.
                            ' LastS1 30.2 and cumulative LastS2 62.5 give "32.3"; any missing or
                            ' non-positive input gives "-1.000".
                            SlotData.Add("CurS2", UtilCalcSectorTime(XmlNode.SelectSingleNode("CurS2").InnerXml, XmlNode.SelectSingleNode("CurS1").InnerXml))
                            SlotData.Add("LastS1", XmlNode.SelectSingleNode("LastS1").InnerXml)
                            SlotData.Add("LastS2", UtilCalcSectorTime(XmlNode.SelectSingleNode("LastS2").InnerXml, XmlNode.SelectSingleNode("LastS1").InnerXml))
                            ' Sector 3 is the cumulative S3 mark minus the cumulative S2 mark,
                            ' both read raw from the feed, not the derived S2 above.
                            SlotData.Add("LastS3", UtilCalcSectorTime(XmlNode.SelectSingleNode("LastS3").InnerXml, XmlNode.SelectSingleNode("LastS2").InnerXml))
                            SlotData.Add("LastLap", XmlNode.SelectSingleNode("LastLap").InnerXml)
                            SlotData.Add("BestS1", XmlNode.SelectSingleNode("BestS1").InnerXml)
                            SlotData.Add("BestS2", UtilCalcSectorTime(XmlNode.SelectSingleNode("BestS2").InnerXml, XmlNode.SelectSingleNode("BestS1").InnerXml))
                            SlotData.Add("BestS3", UtilCalcSectorTime(XmlNode.SelectSingleNode("BestS3").InnerXml, XmlNode.SelectSingleNode("BestS2").InnerXml))
                            SlotData.Add("BestLap", XmlNode.SelectSingleNode("BestLap").InnerXml)
                            SlotData.Add("GapTime", XmlNode.SelectSingleNode("GapTime").InnerXml)
                            SlotData.Add("GapLaps", XmlNode.SelectSingleNode("GapLaps").InnerXml)
                            SlotData.Add("IntTime", XmlNode.SelectSingleNode("IntTime").InnerXml)
                            SlotData.Add("IntLaps", XmlNode.SelectSingleNode("IntLaps").InnerXml)
                            SlotData.Add("InPits", XmlNode.SelectSingleNode("InPits").InnerXml)
                            SlotData.Add("InBox", XmlNode.SelectSingleNode("InBox").InnerXml)
                            SlotData.Add("Pitstops", XmlNode.SelectSingleNode("Pitstops").InnerXml)
                            SlotData.Add("Penalties", XmlNode.SelectSingleNode("Penalties").InnerXml)
                            SlotData.Add("FinishStatus", XmlNode.SelectSingleNode("FinishStatus").InnerXml)
                            SlotData.Add("VehicleSpeed", XmlNode.SelectSingleNode("VehicleSpeed").InnerXml)
                            SlotData.Add("PosX", XmlNode.SelectSingleNode("PosX").InnerXml)
                            SlotData.Add("PosY", XmlNode.SelectSingleNode("PosY").InnerXml)

                            ' get list of available slot-ids in xml data
                            If Not SlotIDs.Contains(SlotData("SlotID")) Then
                                ' A SlotID is listed once even if it repeats in the feed.
                                SlotIDs.Add(SlotData("SlotID"))
                            End If

                            ' double driver seizure recognition & handling!!!
                            ' check xml driver against driver names list
                            If Not Drivers.Contains(SlotData("DriverName")) Then
                                ' Only the first occurrence of a name is stored; the renamed
                                ' duplicate below is never added, so the later driver cleanup
                                ' never sees it.
                                Drivers.Add(SlotData("DriverName"))
                            Else

                                ' ******** double driver seizure here ********

                                DoubleSeizure = True

                                ' correct "DriverName" to "DriverName (PlaceNo)"
                                SlotData("DriverName") = SlotData("DriverName") & " (" & SlotData("Place") & ")"

                                ' set | override driver specific slot data
                                SlotData("VehicleName") = "+++ Double Seizure - Data will be ignored +++"
                                ' Example: a second slot named "Bob" at Place 7 becomes "Bob (7)",
                                ' with Place 201, Laps 0 and FinishStatus "3". Its slot row is
                                ' still written below, but the lap and hotlap steps skip it.
                                SlotData("Laps") = "0"
                                SlotData("Place") = DoubleSeizurePlace.ToString
                                SlotData("FinishStatus") = "3"
                                ' Advances once per duplicate within this cycle only; the next
                                ' cycle starts again from 201.
                                DoubleSeizurePlace = DoubleSeizurePlace + 1

                            End If ' double driver seizure check

                            ' sqlSlots - update existing slot or insert new slot
                            ' ---------------------------------------------------
                            If SqlSlotsAll.ContainsKey(SlotData("SlotID")) Then
                                ' Whether a slot exists is judged by SlotID alone; the update also
                                ' overwrites the stored driver name, so a slot taken over by
                                ' another driver keeps its row.
                                SqlSlotsUpdate(SqlConn, SlotData)
                            Else
                                ' SqlSlotsInsert binds every SlotData entry by name, so the keys
                                ' added above must match its placeholders.
                                SqlSlotsInsert(SqlConn, SlotData)

                                ' slot drivernames get changed
                                If Not SessionName.Contains("Race") Then
                                    ' Slots first seen in a session whose name contains "Race"
                                    ' never set the flag, so their drivers' xlaps rows and hotlap
                                    ' counts are kept.
                                    NewRaceFlag = True
                                End If
                            End If

                            ' double seizure recognition handling
                            If DoubleSeizure Then
                                ' laps of a double seizure are ignored
                            Else

                                ' sqlRacelaps / sqlXLaps
                                XmlLapNo = CStr2Int(SlotData("Laps"))
                                ' LastS2 here is the derived single-sector time, so it is positive
                                ' only when both cumulative marks are positive and the S2 mark
                                ' lies beyond S1. CStr2Dbl throws on non-numeric text, which ends
                                ' the cycle.
                                If CStr2Dbl(SlotData("LastS1")) > 0 And CStr2Dbl(SlotData("LastS2")) > 0 And CStr2Dbl(SlotData("LastLap")) > 0 Then
                                    ' Stored max LapNo comes per slot from racelaps or per driver
                                    ' name from xlaps, following LapsTable. Example: stored 5,
                                    ' feed Laps 6 inserts one row for lap 6; if the next cycle
                                    ' still shows 6, nothing is inserted. No rows give 0; a failed
                                    ' read gives -1, so any count of zero or more is then
                                    ' inserted.
                                    If XmlLapNo > SqlLapsGetLapNo(SqlConn, SlotData("SlotID"), SlotData("DriverName")) Then
                                        ' table is racelaps in race sessions...
                                        ' ...otherwise xlaps
                                        SqlLapsInsert(SqlConn, LapsTable, SlotData)
                                    End If
                                End If


                                ' sqlHotlaps
                                ' ----------------
                                If CStr2Dbl(SlotData("LastS1")) > 0 And CStr2Dbl(SlotData("LastS2")) > 0 And CStr2Dbl(SlotData("LastLap")) > 0 Then
                                    ' Possible results are INSERT, UPDATE, UPCOUNT, NOTHING and
                                    ' ERROR; the last two match no Case and write nothing.
                                    SqlHotlapStatus = SqlHotlapsGetStatus(SqlConn, SlotData)
                                    Select Case SqlHotlapStatus
                                        Case "INSERT"
                                            SqlHotlapsInsert(SqlConn, SlotData)
                                        Case "UPDATE"
                                            SqlHotlapsUpdate(SqlConn, SlotData)
                                        Case "UPCOUNT"
                                            SqlHotlapsUpcount(SqlConn, SlotData)
                                    End Select
                                End If

                            End If

                        Next
                        ' end of slots/racelaps/hotlaps processing


                        ' new drivers in slots - clear laps and reset hotlap counts of drivers not in former slots
                        If NewRaceFlag Then
                            If Drivers.Count > 0 Then
                                ' Drivers holds only original names from this feed, in the order
                                ' they were first seen.
                                For Each DriverName In Drivers
                                    ' Compares with the names stored in slots at the start of this
                                    ' cycle, before this cycle's inserts and updates. Drivers
                                    ' already in a slot keep their xlaps rows and hotlap counts;
                                    ' new ones start with none and with LapNo 0.
                                    If Not SqlSlotsAll.ContainsValue(DriverName) Then
                                        SqlClearXLaps(SqlConn, DriverName)
                                        SqlHotlapsReset(SqlConn, DriverName)
                                    End If
                                Next DriverName
                            End If
                        End If


                        ' clean-up former slots (that are no longer in xml data)
                        If SlotIDs.Count > 0 Then
                            ' Removes each stored slot whose id is absent from this feed; the ids
                            ' come from SqlSlotsAll, which was read before this cycle's inserts.
                            For Each SlotID In SqlSlotsAll.Keys
                                If Not SlotIDs.Contains(SlotID) Then
                                    SqlSlotsDelete(SqlConn, SlotID)
                                End If
                            Next SlotID
                        Else
                            ' With no slots in the feed, SqlSlotsDelete takes its range branch for
                            ' "105" and removes every slot row whose SlotID is below 105.
                            SqlSlotsDelete(SqlConn, "105")
                        End If ' delete unused slots


                        ' Closing also disposes the connection, so a fresh one is opened in every
                        ' cycle.
                        SqlConnClose(SqlConn)


                    Else ' no Sql Connection open
                        ' Shows the failed state, e.g. Closed, and skips all SQL work for this
                        ' cycle.
                        Me.UtilLabelWriteText(labelSQLState, "SQL Connection State: " & SqlConn.State.ToString)
                    End If 'Sql Connection check


                Else
                    ' no valid session start - update server state only

                    ' sqlWriter Sql Connection
                    SqlConn = SqlConnOpen()
                    ' In this branch only the server state and the invalid start time are written;
                    ' Session, slots and laps are left as they were.
                    If SqlConn.State = ConnectionState.Open Then

                        ' sessionInfoUpdate
                        SqlSessionUpdateStatus(SqlConn, ServerState, XmlStartTime)

                        'sqlWriter Sql Connection
                        SqlConnClose(SqlConn)

                    End If ' end write SessionInfos/running
                End If ' XmlStartTime Check

            End If ' CurrentFileAccess

            ' Reached on both paths and after a failed feed load, but not after an exception.
            TimeStop = Now()
            Me.UtilLabelWriteText(labelCycleStopValue, ": " & TimeStop.ToString("dd.MM.yyyy HH:mm:ss.fff"))
            TimeDiff = TimeStop.Subtract(TimeStart)
            ' Duration counts from TimeStart at the top of Worker to here, so it excludes the
            ' sleep. The total adds CycleTimeout in seconds, e.g. 0.250 + 1.000 shows "1.250". The
            ' Replace shows a dot in every culture.
            Me.UtilLabelWriteText(labelCycleDurationValue, ": " & Replace(Format(TimeDiff.TotalSeconds, "0.000"), ",", ".") & " Sec.")
            Me.UtilLabelWriteText(labelCycleTotalValue, ": " & Replace(Format(TimeDiff.TotalSeconds + (CycleTimeout / 1000), "0.000"), ",", ".") & " Sec.")

            ' Delay
            ' -----
            Thread.Sleep(CycleTimeout)

        Catch ex As Exception
            ' Catching here keeps the BackgroundWorker from reporting an error; RunWorkerCompleted
            ' still restarts the loop.
            WriteLogFile("e", "{Worker} Uncaught exception (uups - shit happens): " & ex.Message)
        Finally
            ' cleanup some stuff here
            SqlConn.Dispose()

            'remove loader-only dictionaries
            SqlSlotsAll = Nothing
            Drivers = Nothing
            SlotIDs = Nothing
            XmlDoc = Nothing
            XmlNodes = Nothing
            SlotData = Nothing

            ' force garbage collector to free memory asap
            GC.Collect()
        End Try ' end true worker
    End Sub


    ''' <summary>
    ''' Fills Config with an empty default for each key and then overwrites the values from the
    ''' config file. Config.Add throws on a key that already exists, so this may run only once per
    ''' process, as the Load handler does. A missing element throws at its InnerXml access: keys
    ''' read before it keep their file values, later keys stay empty, and the result is -1. A
    ''' missing file leaves all defaults and returns 0.
    ''' </summary>
    Private Function XmlLoadConfig() As Integer

        ' /###/ var decls
        Dim XmlDoc As New XmlDocument   ' the config xml file document
        Dim NodePath As String = ""     ' section with xml config stuff

        ' /###/ setting default
        Config.Add("EventName", "")
        Config.Add("CycleTimeout", "")
        Config.Add("Chill", "")
        Config.Add("xmlURL", "")
        Config.Add("sqlHost", "")
        Config.Add("sqlPort", "")
        Config.Add("dbName", "")
        Config.Add("dbWriter", "")
        Config.Add("dbWriterPass", "")
        Config.Add("sslMode", "")
        Config.Add("connPrefix", "")
        Config.Add("connAddress", "")
        Config.Add("connPort", "")
        Config.Add("LogAI", "")

        ' Keys are read in document order, and CycleTimeout is set from Config only when its
        ' element is reached; otherwise the field keeps its default of 123.
        Try

            'load the config file
            If File.Exists(CurrentPath & DSC & APP_CONFIG_FILE) Then
                XmlDoc.Load(CurrentPath & DSC & APP_CONFIG_FILE)

                NodePath = "rFactorSL/Common/EventName"
                Config("EventName") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("EventName"))

                ' cycle
                NodePath = "rFactorSL/Common/CycleTimeout"
                Config("CycleTimeout") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                ' CStr2Int gives -1 for empty or non-numeric text, so a bad value also ends up at
                ' the minimum: "50" becomes 123, "abc" becomes 123, "2000" stays 2000. Config is
                ' rewritten only when the value is raised.
                CycleTimeout = CStr2Int(Config("CycleTimeout"))
                If CycleTimeout < 123 Then  ' 123 = minimum
                    CycleTimeout = 123
                    Config("CycleTimeout") = CycleTimeout.ToString
                End If
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & CycleTimeout)

                NodePath = "rFactorSL/Common/Chill"
                Config("Chill") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("Chill"))

                ' sources and destinations
                NodePath = "rFactorSL/CurrentScoringSource/xmlURL"
                Config("xmlURL") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("xmlURL"))

                ' database settings
                NodePath = "rFactorSL/MySQL/sqlHost"
                Config("sqlHost") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("sqlHost"))
                NodePath = "rFactorSL/MySQL/sqlPort"
                Config("sqlPort") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("sqlPort"))
                NodePath = "rFactorSL/MySQL/dbName"
                Config("dbName") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("dbName"))
                NodePath = "rFactorSL/MySQL/dbWriter"
                Config("dbWriter") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("dbWriter"))
                NodePath = "rFactorSL/MySQL/dbWriterPass"
                Config("dbWriterPass") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                ' The password goes into Config and the connection string, but only asterisks
                ' reach the log.
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = **************")
                NodePath = "rFactorSL/MySQL/sslMode"
                Config("sslMode") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("sslMode"))

                ' dedicated server settings
                NodePath = "rFactorSL/DedicatedServer/connPrefix"
                Config("connPrefix") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("connPrefix"))
                NodePath = "rFactorSL/DedicatedServer/connAddress"
                Config("connAddress") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("connAddress"))
                NodePath = "rFactorSL/DedicatedServer/connPort"
                Config("connPort") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("connPort"))

                ' hotlaps settings
                NodePath = "rFactorSL/Hotlaps/LogAI"
                Config("LogAI") = XmlDoc.SelectSingleNode(NodePath).InnerXml
                WriteLogFile("i", "{XmlLoadConfig} User Config: " & NodePath & " = " & Config("LogAI"))

            Else
                WriteLogFile("w", "{XmlLoadConfig} Configuration file not found: (" & _
                    CurrentPath & DSC & APP_CONFIG_FILE & ")")
            End If 'config file exists check

            ' destroy XML object
            XmlDoc = Nothing
            ' Returns 0 also when the file was missing; only an exception gives -1.
            Return 0

        Catch ex As Exception
            ' destroy XML object
            XmlDoc = Nothing
            WriteLogFile("e", "{XmlLoadConfig} Uncaught exception (uups - shit happens): " & ex.Message)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Rebuilds Session from scratch on each call: Clear, then defaults, so every key that
    ''' SqlSessionUpdate binds exists even when the feed has no SessionInfo element. CurLaps, TopS1,
    ''' TopS2 and TopLap are not read here; they keep their defaults unless XmlWriteGridInfo sets
    ''' them. With several SessionInfo nodes the last one wins. A missing child element throws; keys
    ''' after it keep their defaults and the result is -1.
    ''' </summary>
    Private Function XmlGetSessionInfos(ByRef XmlDoc As XmlDocument) As Integer

        Dim XmlNodes As XmlNodeList
        Dim XmlNode As XmlNode

        Try
            ' session defaults
            ' ----------------
            Session.Clear()
            Session.Add("GameID", "0")
            Session.Add("GameVersion", "")
            Session.Add("PluginVersion", "")
            Session.Add("ServerStart", "0")
            Session.Add("ServerState", "0")
            Session.Add("SessionStart", "0")
            Session.Add("SessionID", "0")
            Session.Add("SessionState", "0")
            Session.Add("TrackName", "")
            Session.Add("TrackLength", "0.0")
            Session.Add("SessionTime", "0.0")
            Session.Add("SessionEnd", "0.0")
            Session.Add("CurLaps", "0")
            Session.Add("MaxLaps", "0")
            Session.Add("NumVehicles", "0")
            Session.Add("InGameStart", "0")
            Session.Add("YellowFlagState", "0")
            Session.Add("SectorFlags", "0::0::0")
            Session.Add("InRealtime", "0")
            Session.Add("StartLight", "0")
            Session.Add("NumRedLights", "0")
            Session.Add("PlayerName", "")
            Session.Add("PlrFileName", "")
            Session.Add("DarkCloud", "0.0")
            Session.Add("Raining", "0.0")
            Session.Add("AmbientTemp", "0.0")
            Session.Add("TrackTemp", "0.0")
            Session.Add("Wind", "0.0::0.0::0.0")
            Session.Add("OnPathWetness", "0.0")
            Session.Add("OffPathWetness", "0.0")
            Session.Add("TopS1", "0.0")
            Session.Add("TopS2", "0.0")
            Session.Add("TopLap", "0.0")

            XmlNodes = XmlDoc.SelectNodes("rFactorScoring/SessionInfo")
            For Each XmlNode In XmlNodes
                If XmlNodes.Count > 0 Then
                    ' rFactorID in the feed becomes GameID, which UtilSetSessionName uses to pick
                    ' the session name table.
                    Session("GameID") = XmlNode.SelectSingleNode("rFactorID").InnerXml
                    Session("GameVersion") = XmlNode.SelectSingleNode("rFactorVersion").InnerXml
                    Session("PluginVersion") = XmlNode.SelectSingleNode("PluginVersion").InnerXml
                    Session("ServerStart") = XmlNode.SelectSingleNode("ServerStart").InnerXml
                    Session("ServerState") = XmlNode.SelectSingleNode("ServerState").InnerXml
                    Session("SessionStart") = XmlNode.SelectSingleNode("SessionStart").InnerXml
                    Session("SessionID") = XmlNode.SelectSingleNode("SessionID").InnerXml
                    Session("SessionState") = XmlNode.SelectSingleNode("SessionState").InnerXml
                    Session("SessionTime") = XmlNode.SelectSingleNode("SessionTime").InnerXml
                    Session("SessionEnd") = XmlNode.SelectSingleNode("SessionEnd").InnerXml
                    Session("MaxLaps") = XmlNode.SelectSingleNode("MaxLaps").InnerXml
                    Session("TrackName") = XmlNode.SelectSingleNode("TrackName").InnerXml
                    Session("TrackLength") = XmlNode.SelectSingleNode("TrackLength").InnerXml
                    Session("NumVehicles") = XmlNode.SelectSingleNode("NumVehicles").InnerXml
                    Session("InGameStart") = XmlNode.SelectSingleNode("InGameStart").InnerXml
                    Session("YellowFlagState") = XmlNode.SelectSingleNode("YellowFlagState").InnerXml
                    Session("SectorFlags") = XmlNode.SelectSingleNode("SectorFlags").InnerXml
                    Session("InRealtime") = XmlNode.SelectSingleNode("InRealtime").InnerXml
                    Session("StartLight") = XmlNode.SelectSingleNode("StartLight").InnerXml
                    Session("NumRedLights") = XmlNode.SelectSingleNode("NumRedLights").InnerXml
                    Session("PlayerName") = XmlNode.SelectSingleNode("PlayerName").InnerXml
                    Session("PlrFileName") = XmlNode.SelectSingleNode("PlrFileName").InnerXml
                    Session("DarkCloud") = XmlNode.SelectSingleNode("DarkCloud").InnerXml
                    Session("Raining") = XmlNode.SelectSingleNode("Raining").InnerXml
                    Session("AmbientTemp") = XmlNode.SelectSingleNode("AmbientTemp").InnerXml
                    Session("TrackTemp") = XmlNode.SelectSingleNode("TrackTemp").InnerXml
                    Session("Wind") = XmlNode.SelectSingleNode("Wind").InnerXml
                    Session("OnPathWetness") = XmlNode.SelectSingleNode("OnPathWetness").InnerXml
                    Session("OffPathWetness") = XmlNode.SelectSingleNode("OffPathWetness").InnerXml
                End If
            Next

            Return 0

        Catch ex As Exception
            WriteLogFile("e", "{XmlGetSessionInfos} Uncaught exception (uups - shit happens): " & ex.Message)
            Return -1
        Finally

            XmlNodes = Nothing  ' free input memory

        End Try

    End Function


    ''' <summary>
    ''' Acts only when SessionState parses to 5 or more (labelled Green Flag and later by
    ''' UtilSetSessionState). In one pass over the slots it writes the grid file, sets Session
    ''' CurLaps to the highest Laps, sets the Top values from the fastest positive BestLap, and
    ''' caches each slot's last lap in LapCache. Returns True also when it skips everything; False
    ''' only on an exception.
    ''' </summary>
    Private Function XmlWriteGridInfo(ByRef XmlDoc As XmlDocument) As Boolean

        ' flush output data
        Dim XmlNodes As XmlNodeList
        Dim XmlNode As XmlNode
        Dim Laps As Integer = 0
        ' Starts above any real lap time, so the first positive BestLap always replaces it.
        Dim CurBestLap As Double = Integer.MaxValue
        Dim XmlFile As String = ""
        Dim XmlOut As String = ""
        Dim EncOut As Encoding
        Dim SessionName As String = ""
        Dim LapItem As XLap

        Try

            ' CStr2Int gives -1 for text it cannot parse, so such a state also skips the grid file
            ' and the cache.
            If CStr2Int(Session("SessionState")) >= 5 Then

                SessionName = UtilSetSessionName(Session("GameID"), Session("SessionID"))
                ' Example: SessionStart "5400" and "Practice 1" give "5400-Practice-1.xml". The
                ' same name is rewritten on every cycle of the session.
                XmlFile = Session("SessionStart") & "-" & SessionName.Replace(" ", "-") & ".xml"

                ' Driver Info (interim version)
                XmlOut = XmlOut & "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & _
                    "<rFactorGridInfo>" & vbCrLf & _
                    "<rFactorID>" & Session("GameID") & "</rFactorID>" & vbCrLf & _
                    "<LastUpdate>" & UtilNow(Now()) & "</LastUpdate>" & vbCrLf & _
                    "<ServerStart>" & Session("ServerStart") & "</ServerStart>" & vbCrLf & _
                    "<SessionStart>" & Session("SessionStart") & "</SessionStart>" & vbCrLf & _
                    "<SessionName>" & SessionName & "</SessionName>" & vbCrLf & _
                    "<SessionState>" & UtilSetSessionState(Session("SessionState")) & "</SessionState>" & vbCrLf & _
                    "<SessionTime>" & Session("SessionTime") & "</SessionTime>" & vbCrLf & _
                    "<SessionEnd>" & Session("SessionEnd") & "</SessionEnd>" & vbCrLf & _
                    "<MaxLaps>" & Session("MaxLaps") & "</MaxLaps>" & vbCrLf & _
                    "<NumVehicles>" & Session("NumVehicles") & "</NumVehicles>" & vbCrLf & _
                    "<Drivers>" & vbCrLf

                ' The feed's InnerXml values are pasted into the markup unchanged; because
                ' InnerXml keeps escapes such as "&amp;", names with special characters stay
                ' well-formed here.
                XmlNodes = XmlDoc.SelectNodes("rFactorScoring/Slots/Slot")
                If XmlNodes.Count > 0 Then
                    For Each XmlNode In XmlNodes

                        ' current lap count (highest laps of all slots)
                        If CStr2Int(XmlNode.SelectSingleNode("Laps").InnerXml) > Laps Then
                            ' CurLaps keeps the feed's own text for the highest count; if every
                            ' slot has 0 laps, it stays at the default "0".
                            Laps = CStr2Int(XmlNode.SelectSingleNode("Laps").InnerXml)
                            Session("CurLaps") = XmlNode.SelectSingleNode("Laps").InnerXml
                        End If

                        ' top laps calc (sessioninfo)
                        If CStr2Dbl(XmlNode.SelectSingleNode("BestLap").InnerXml) > 0 And _
                            CStr2Dbl(XmlNode.SelectSingleNode("BestLap").InnerXml) < CurBestLap Then

                            ' Example: slot BestLap values 92.1, -1 and 90.4 give a CurBestLap of
                            ' 90.4, and the Top values come from that slot; non-positive times
                            ' never qualify.
                            CurBestLap = CStr2Dbl(XmlNode.SelectSingleNode("BestLap").InnerXml)
                            Session("TopS1") = XmlNode.SelectSingleNode("BestS1").InnerXml
                            Session("TopS2") = UtilCalcSectorTime(XmlNode.SelectSingleNode("BestS2").InnerXml, XmlNode.SelectSingleNode("BestS1").InnerXml)
                            Session("TopLap") = XmlNode.SelectSingleNode("BestLap").InnerXml
                        End If

                        ' Built for every slot, duplicates included, from its last completed lap;
                        ' sectors 2 and 3 are derived from the cumulative marks as in Worker.
                        LapItem = New XLap()
                        LapItem.KeyName = XmlNode.SelectSingleNode("DriverName").InnerXml
                        LapItem.LapNo = XmlNode.SelectSingleNode("Laps").InnerXml
                        LapItem.S1 = XmlNode.SelectSingleNode("LastS1").InnerXml
                        LapItem.S2 = UtilCalcSectorTime(XmlNode.SelectSingleNode("LastS2").InnerXml, XmlNode.SelectSingleNode("LastS1").InnerXml)
                        LapItem.S3 = UtilCalcSectorTime(XmlNode.SelectSingleNode("LastS3").InnerXml, XmlNode.SelectSingleNode("LastS2").InnerXml)
                        LapItem.LapTime = XmlNode.SelectSingleNode("LastLap").InnerXml

                        ' driver data
                        XmlOut = XmlOut & "<Driver>" & vbCrLf & _
                            " <Place>" & XmlNode.SelectSingleNode("Place").InnerXml & "</Place>" & vbCrLf & _
                            " <DriverName>" & XmlNode.SelectSingleNode("DriverName").InnerXml & "</DriverName>" & vbCrLf & _
                            " <VehicleClass>" & XmlNode.SelectSingleNode("VehicleClass").InnerXml & "</VehicleClass>" & vbCrLf & _
                            " <VehicleName>" & XmlNode.SelectSingleNode("VehicleName").InnerXml & "</VehicleName>" & vbCrLf & _
                            " <Laps>" & XmlNode.SelectSingleNode("Laps").InnerXml & "</Laps>" & vbCrLf & _
                            " <GapLaps>" & XmlNode.SelectSingleNode("GapLaps").InnerXml & "</GapLaps>" & vbCrLf & _
                            " <IntLaps>" & XmlNode.SelectSingleNode("IntLaps").InnerXml & "</IntLaps>" & vbCrLf & _
                            " <LapDist>" & XmlNode.SelectSingleNode("LapDist").InnerXml & "</LapDist>" & vbCrLf & _
                            " <InPits>" & XmlNode.SelectSingleNode("InPits").InnerXml & "</InPits>" & vbCrLf & _
                            " <FinishStatus>" & XmlNode.SelectSingleNode("FinishStatus").InnerXml & "</FinishStatus>" & vbCrLf & _
                            "</Driver>" & vbCrLf

                        ' cache new laptime
                        If CStr2Dbl(LapItem.S1) > 0 And CStr2Dbl(LapItem.S2) > 0 And CStr2Dbl(LapItem.LapTime) > 0 Then
                            ' Key is the driver name text followed by the LastLap text. An
                            ' existing key is replaced, so the newest sector split for that name
                            ' and time wins. The hotlap writers look up name plus BestLap, so a
                            ' best lap is found whenever it was once seen as a last lap during
                            ' this session.
                            If Not LapCache.ContainsKey(LapItem.KeyName & LapItem.LapTime) Then
                                LapCache.Add(LapItem.KeyName & LapItem.LapTime, LapItem)
                            Else
                                LapCache(LapItem.KeyName & LapItem.LapTime) = LapItem
                            End If
                        End If

                    Next
                End If

                ' close grid info data
                XmlOut = XmlOut & "</Drivers>" & vbCrLf & "</rFactorGridInfo>" & vbCrLf

                ' xml write
                EncOut = New UTF8Encoding(False)  ' without BOM
                ' Append is False, so each write replaces the file. UTF8Encoding(False) writes no
                ' byte order mark, matching the encoding named in the header.
                My.Computer.FileSystem.WriteAllText(CurrentPath & DSC & _
                    APP_GRID_FOLDER & DSC & XmlFile, XmlOut, False, EncOut)

            End If
            ' Also reached when the state check skipped everything.
            Return True

        Catch ex As Exception
            WriteLogFile("e", "{XmlWriteGridInfo} " & ex.Message)
            Return False
        Finally
            'free memory
            EncOut = Nothing
            XmlNodes = Nothing
            XmlOut = Nothing
        End Try
    End Function


    ' Utility Functions
    ' -----------------
    Public Function UtilLoadTrackData(ByVal fileTrackData As String) As String

        ' Imports one AIW waypoint file from the TrackData folder. A read pass collects complete
        ' waypoints and the extreme X/Z values; an insert pass replaces the track's trackdata rows
        ' and creates or updates its trackconfig row. Progress goes straight to the
        ' rFactorSLTrackData form's label, refreshed after each change. True or False is returned
        ' through the String return type.
        Dim sFileInfo As FileInfo
        Dim sTrackName As String
        Dim sWayPoints As List(Of String)
        Dim mConn As MySqlConnection = Nothing
        Dim TrackPosXMin As Double
        Dim TrackPosXMax As Double
        Dim TrackPosYMin As Double
        Dim TrackPosYMax As Double
        Dim TrackPosXMinY As Double
        Dim TrackPosYMinX As Double
        Dim wpMax As String
        Dim wpPosX As String
        Dim wpPosY As String
        Dim wpBranch As String
        Dim sLine As String

        ' read/analyze aiw data
        Dim lineContent As String
        Dim wpPlace As Integer
        Dim wpVals() As String
        Dim wpLine As String

        ' monitor wp #
        Dim wpMonitor As Integer

        Try

            ' init some stuff
            sFileInfo = My.Computer.FileSystem.GetFileInfo(APP_TRACK_FOLDER & DSC & fileTrackData)
            ' Replace removes every occurrence of the extension text, e.g. "Track.AIW" becomes
            ' "Track"; the result is the TrackName for all rows.
            sTrackName = fileTrackData.Replace(sFileInfo.Extension, "")
            sWayPoints = New List(Of String)
            ' Filled from the number_waypoints line; it is used only in the final progress
            ' message.
            wpMax = ""
            ' Minima start at Integer.MaxValue and maxima at its negative. A file with no complete
            ' waypoint stores these start values.
            TrackPosXMin = Integer.MaxValue
            TrackPosXMax = -Integer.MaxValue
            TrackPosYMin = Integer.MaxValue
            TrackPosYMax = -Integer.MaxValue
            TrackPosXMinY = 0
            TrackPosYMinX = 0

            rFactorSLTrackData.labelProgessInfo.Text = "Progress Info: Analyzing AIW data ..."
            rFactorSLTrackData.labelProgessInfo.Refresh()

            ' read & analyse it!
            Using sReader As New StreamReader(APP_TRACK_FOLDER & DSC & fileTrackData, System.Text.Encoding.ASCII)
                lineContent = ""
                wpPosX = ""
                wpPosY = ""
                wpBranch = ""
                ' Lines are read one at a time; the loop ends when ReadLine returns Nothing at end
                ' of file.
                lineContent = sReader.ReadLine
                While Not lineContent Is Nothing
                    Try
                        ' Lower-casing makes every key match below case-insensitive.
                        lineContent = lineContent.ToLower
                    Catch ex As Exception
                    End Try
                    ' Everything after the key is kept as text, so trailing characters also appear
                    ' in the final message.
                    If lineContent.Contains("number_waypoints=") Then
                        wpMax = lineContent.Replace("number_waypoints=", "")
                    End If

                    ' pos=(225.82,2.70,-108.40)     // waypoint coordinates (center of track)
                    ' score=(47.23,200.00)          // used for drawing distances of waypoints (length/laptimes)
                    ' branchid=(0)                  // used to tell which waypoint to be used at a furcation (juncture)

                    If lineContent.Contains("wp_pos=") Then

                        wpPosX = ""
                        wpLine = Trim(lineContent)
                        ' InStr is 1-based, so Substring(0, wpPlace - 1) keeps exactly the text
                        ' before "//". Example: "wp_pos=(1.5,0.2,-3.0) // x" becomes
                        ' "1.5,0.2,-3.0" after the Replace calls.
                        wpPlace = InStr(wpLine, "//")
                        If wpPlace > 0 Then
                            wpLine = Trim(wpLine.Substring(0, wpPlace - 1))
                        End If

                        wpLine = wpLine.Replace("wp_pos=(", "")
                        wpLine = wpLine.Replace(")", "")
                        wpVals = Split(wpLine, ",")
                        ' Keeps the first and third coordinates and drops the second:
                        ' "1.5,0.2,-3.0" gives "1.5::-3.0". A line with fewer than three values
                        ' throws, and the import ends with False.
                        wpPosX = wpVals(0) & "::" & wpVals(2)

                    End If 'on_waypoint

                    If lineContent.Contains("wp_score=") Then

                        wpPosY = ""
                        wpLine = Trim(lineContent)
                        wpPlace = InStr(wpLine, "//")
                        If wpPlace > 0 Then
                            wpLine = Trim(wpLine.Substring(0, wpPlace - 1))
                        End If

                        wpLine = wpLine.Replace("wp_score=(", "")
                        wpLine = wpLine.Replace(")", "")
                        wpVals = Split(wpLine, ",")
                        ' Both score values are kept in order, e.g. "47.23,200.00" gives
                        ' "47.23::200.00"; a single value throws.
                        wpPosY = wpVals(0) & "::" & wpVals(1)

                    End If 'on_waypoint_score

                    If lineContent.Contains("wp_branchid=") Then

                        wpBranch = ""
                        wpLine = Trim(lineContent)
                        wpPlace = InStr(wpLine, "//")
                        If wpPlace > 0 Then
                            wpLine = Trim(wpLine.Substring(0, wpPlace - 1))
                        End If

                        wpLine = wpLine.Replace("wp_branchid=(", "")
                        wpLine = wpLine.Replace(")", "")
                        ' The branch text inside the parentheses is kept as is and later converted
                        ' with CInt.
                        wpBranch = wpLine

                    End If 'on_waypoint_branchid

                    ' A waypoint counts as complete once all three parts were seen, in any order;
                    ' the three variables are then emptied for the next waypoint.
                    If wpPosX <> "" And wpPosY <> "" And wpBranch <> "" Then

                        ' The record has five "::" fields: kept X, kept Z, first score value,
                        ' second score value, branch id.
                        sWayPoints.Add(wpPosX & "::" & wpPosY & "::" & wpBranch)

                        ' track boundaries (minimum and maximum positions)
                        wpVals = Split(wpPosX, "::")
                        ' Each minimum or maximum is updated independently. For the smallest X the
                        ' Z of that same point is also stored, and for the smallest Z its X.
                        If CStr2Dbl(wpVals(0)) < TrackPosXMin Then
                            TrackPosXMin = CStr2Dbl(wpVals(0))
                            TrackPosXMinY = CStr2Dbl(wpVals(1))
                        End If
                        If CStr2Dbl(wpVals(0)) > TrackPosXMax Then
                            TrackPosXMax = CStr2Dbl(wpVals(0))
                        End If
                        If CStr2Dbl(wpVals(1)) < TrackPosYMin Then
                            TrackPosYMin = CStr2Dbl(wpVals(1))
                            TrackPosYMinX = CStr2Dbl(wpVals(0))
                        End If
                        If CStr2Dbl(wpVals(1)) > TrackPosYMax Then
                            TrackPosYMax = CStr2Dbl(wpVals(1))
                        End If

                        wpPosX = ""
                        wpPosY = ""
                        wpBranch = ""
                    End If
                    lineContent = sReader.ReadLine
                End While
            End Using


            ' data insert
            ' -----------
            rFactorSLTrackData.labelProgessInfo.Text = "Progress Info: Loading track data ..."
            rFactorSLTrackData.labelProgessInfo.Refresh()

            ' Counts waypoints as they are inserted; it is reduced by one for the final message.
            wpMonitor = 1
            mConn = SqlConnOpen()
            ' If the connection fails, nothing is written and the final message reports 0
            ' processed.
            If mConn.State = ConnectionState.Open Then
                ' cleanup old data
                SqlTrackDataDelete(mConn, sTrackName)
                For Each sLine In sWayPoints
                    rFactorSLTrackData.labelProgessInfo.Text = "Progress Info: Loading waypoint #" & _
                        wpMonitor & " ..."
                    rFactorSLTrackData.labelProgessInfo.Refresh()
                    wpVals = Split(sLine, "::")
                    ' Fields map by index: LapDist from the second score value, Sector from CInt
                    ' of the first score value, PosX and PosY from the kept X and Z, and BranchID
                    ' from CInt of the branch text.
                    SqlTrackDataInsert(mConn, sTrackName, CStr2Dbl(wpVals(3)), CInt(wpVals(2)), CStr2Dbl(wpVals(0)), CStr2Dbl(wpVals(1)), CInt(wpVals(4)))
                    wpMonitor = wpMonitor + 1
                Next
                ' update/create trackconfig entry
                If Not SqlTrackConfigGetByUnique(mConn, sTrackName) Then
                    SqlTrackConfigInsert(mConn, sTrackName, TrackPosXMin, TrackPosXMax, TrackPosYMin, TrackPosYMax, TrackPosXMinY, TrackPosYMinX)
                Else
                    SqlTrackConfigUpdate(mConn, sTrackName, TrackPosXMin, TrackPosXMax, TrackPosYMin, TrackPosYMax, TrackPosXMinY, TrackPosYMinX)
                End If
                ' close sqlconnection
                If mConn.State <> ConnectionState.Closed Then
                    SqlConnClose(mConn)
                End If
            End If

            rFactorSLTrackData.labelProgessInfo.Text = "Progress Info: Done - Processed " & _
                (wpMonitor - 1) & " of " & wpMax & " waypoints."
            rFactorSLTrackData.labelProgessInfo.Refresh()

            Return True

        Catch ex As Exception
            WriteLogFile("e", "{UtilLoadTrackData} " & ex.Message)
            If mConn IsNot Nothing Then SqlConnClose(mConn)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Shows the time remaining (SessionEnd minus SessionTime) as hh:mm:ss, plus a lap count.
    ''' Example: 3725.4 seconds gives 3725.4 Mod 3600 = 125.4, divided by 60 and floored is 2, and
    ''' 125.4 Mod 60 floored is 5, so "01:02:05". Zero or negative time shows "00:00:00". Empty or
    ''' non-numeric times make CStr2Dbl throw, giving "ERROR".
    ''' </summary>
    Private Function UtilSetSessionStatus(ByVal SessionTime As String, ByVal SessionEnd As String, ByVal CompletedLaps As String, ByVal MaxLaps As String) As String

        Dim ClockTotal As String = "00:00:00"
        Dim LapCountText As String = ""
        Dim TotalSeconds As Double
        Dim TotalHours As String
        Dim TotalMinutes As String
        Dim TotalSecs As String

        Try
            TotalSeconds = CStr2Dbl(SessionEnd) - CStr2Dbl(SessionTime)

            ' LapCount
            If CStr2Int(MaxLaps) < Integer.MaxValue Then  ' 2147483647
                LapCountText = " (" & CompletedLaps & "/" & MaxLaps & " Laps)"
            End If

            If TotalSeconds > 0 Then
                TotalHours = Math.Floor(TotalSeconds / 3600).ToString("00")
                TotalMinutes = Math.Floor((TotalSeconds Mod 3600) / 60).ToString("00")
                TotalSecs = Math.Floor(TotalSeconds Mod 60).ToString("00")
                ClockTotal = TotalHours & ":" & TotalMinutes & ":" & TotalSecs
            End If

            UtilSetSessionStatus = ClockTotal & LapCountText
            Return UtilSetSessionStatus

        Catch ex As Exception
            WriteLogFile("e", "{UtilSetSessionStatus} " & ex.Message)
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Produces the LastUpdate stamp of the grid file, with milliseconds.
    ''' </summary>
    Private Function UtilNow(ByVal dateNow As DateTime) As String
        Try
            Return Format(dateNow, "yyyy-MM-dd HH:mm:ss.fff")
        Catch ex As Exception
            WriteLogFile("e", "{UtilNow} " & ex.Message)
            Return dateNow.ToString
        End Try
    End Function
#End Region 'Events - Form Routines ******************************************************

#Region "Events - Form Controls"

    ' start button clicked
    Private Sub buttonStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles buttonStart.Click
        ' Avoids a second RunWorkerAsync while a cycle is running, which BackgroundWorker rejects
        ' with an exception.
        If Not bgWorkerMain.IsBusy Then
            UtilStartLoader()
        End If
    End Sub

    ' stop button clicked
    Private Sub buttonStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles buttonStop.Click
        Dim button As MessageBoxButtons = MessageBoxButtons.YesNo
        Dim dresult As DialogResult
        ' The Start button is disabled only while the loader runs, so the question is asked only
        ' then.
        If Not buttonStart.Enabled Then
            dresult = MessageBox.Show("Do you really want to stop the rFactor Session Loader?", _
                Me.Text, button, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If dresult = DialogResult.Yes Then
                UtilMonitorAdd("Stopping rFactor Session Loader. Please wait ...")
                ' Nothing is aborted: the current cycle, including its sleep, finishes, and
                ' RunWorkerCompleted then stops the loop.
                StopLoader = True
                ' Set right away, although the cycle still running may rewrite the label before it
                ' ends.
                Me.labelSQLState.Text = "SQL Connection State: Closed"
            End If
        End If
    End Sub

    ' exit button clicked (use Alt+F4 for emergency close)
    Private Sub buttonExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles buttonExit.Click
        ' exit application immediately, despite upcoming threads
        End
    End Sub

#End Region 'Events - Form Controls *****************************************************


#Region "Common Subs and Functions"


    ''' <summary>
    ''' Always returns a connection object, so callers must check for ConnectionState.Open. On
    ''' failure, a connection not left Closed has its pool cleared and is closed and disposed
    ''' through SqlConnClose; the returned object then reports Closed.
    ''' </summary>
    Private Function SqlConnOpen() As MySqlConnection

        Dim mSqlCon As New MySqlConnection

        Try
            mSqlCon.ConnectionString = SqlConnString
            mSqlCon.Open()
            Return mSqlCon

        Catch ex As Exception
            WriteLogFile("e", "{SqlConnOpen} " & ex.Message)
            If mSqlCon.State <> ConnectionState.Closed Then
                MySqlConnection.ClearPool(mSqlCon)
                WriteLogFile("e", "{SqlConnOpen} Trying to close connection correctly due to error on Open() connection procedure.")
                SqlConnClose(mSqlCon)
            End If
            Return mSqlCon
        End Try

    End Function

    ''' <summary>
    ''' Closes only when not already closed, then disposes in both the success and the error path,
    ''' so the object cannot be reopened afterwards.
    ''' </summary>
    Private Function SqlConnClose(ByRef SqlConn As MySqlConnection) As Boolean
        Try
            If SqlConn.State <> ConnectionState.Closed Then
                SqlConn.Close()
            End If
            SqlConn.Dispose()
            Return True

        Catch ex As Exception
            WriteLogFile("e", "{SqlConnClose} " & ex.Message)
            SqlConn.Dispose()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the whole Session dictionary into row ID 1 of sessioninfos. Each Session entry is
    ''' bound as "@" plus its key, so every placeholder except the three connection ones must match
    ''' a key added by XmlGetSessionInfos. If row 1 is missing, nothing changes and True is still
    ''' returned.
    ''' </summary>
    Private Function SqlSessionUpdate(ByRef SqlConn As MySqlConnection) As Boolean

        Dim SqlCmd As MySqlCommand
        Dim qResult As Object
        Dim Query As String = ""

        Try
            Query = "UPDATE `sessioninfos` SET " & _
                "`LoaderVersion` = 'rFactorSL " & APP_VERSION & "'," & _
                "`GameID` = @GameID," & _
                "`GameVersion` = @GameVersion," & _
                "`PluginVersion` = @PluginVersion," & _
                "`ServerStart` = @ServerStart," & _
                "`ServerState` = @ServerState," & _
                "`SessionStart` = @SessionStart," & _
                "`SessionID` = @SessionID," & _
                "`SessionState` = @SessionState," & _
                "`SessionTime` = @SessionTime," & _
                "`SessionEnd` = @SessionEnd," & _
                "`CurLaps` = @CurLaps," & _
                "`MaxLaps` = @MaxLaps," & _
                "`TrackName` = @TrackName," & _
                "`TrackLength` = @TrackLength," & _
                "`NumVehicles` = @NumVehicles," & _
                "`InGameStart` = @InGameStart," & _
                "`YellowFlagState` = @YellowFlagState," & _
                "`SectorFlags` = @SectorFlags," & _
                "`InRealtime` = @InRealtime," & _
                "`StartLight` = @StartLight," & _
                "`NumRedLights` = @NumRedLights," & _
                "`PlayerName` = @PlayerName," & _
                "`PlrFileName` = @PlrFileName," & _
                "`DarkCloud` = @DarkCloud," & _
                "`Raining` = @Raining," & _
                "`AmbientTemp` = @AmbientTemp," & _
                "`TrackTemp` = @TrackTemp," & _
                "`Wind` = @Wind," & _
                "`OnPathWetness` = @OnPathWetness," & _
                "`OffPathWetness` = @OffPathWetness, " & _
                "`CurLaps` = @CurLaps, " & _
                "`TopS1` = @TopS1, " & _
                "`TopS2` = @TopS2, " & _
                "`TopLap` = @TopLap, " & _
                "`ConnPrefix` = @connPrefix, " & _
                "`ConnAddress` = @connAddress, " & _
                "`ConnPort` = @connPort" & _
            " WHERE `ID` = '1'"


            SqlCmd = New MySqlCommand(Query, SqlConn)
            ' Binding by dictionary key means a new column needs both a Session key and a matching
            ' placeholder.
            For Each Item As KeyValuePair(Of String, String) In Session
                SqlCmd.Parameters.AddWithValue("@" & Item.Key, Item.Value)
            Next
            ' The connection settings come from Config, not from the feed.
            SqlCmd.Parameters.AddWithValue("@connPrefix", Config("connPrefix"))
            SqlCmd.Parameters.AddWithValue("@connAddress", Config("connAddress"))
            SqlCmd.Parameters.AddWithValue("@connPort", Config("connPort"))
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True

        Catch ex As Exception
            WriteLogFile("e", "{SqlSessionUpdate} Msg : " & ex.Message & _
                " Query: (" & Query & ")")
            Return False
        Finally
            ' flush data
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Used when the feed has no valid session start; it updates only these two columns of row 1,
    ''' and the rest of the stored session stays as the last valid cycle left it.
    ''' </summary>
    Private Function SqlSessionUpdateStatus(ByRef SqlConn As MySqlConnection, ByVal ServerState As String, ByVal SessionStart As String) As Boolean
        Dim SqlCmd As MySqlCommand
        Dim qResult As Object
        Dim Query As String = "UPDATE `sessioninfos` SET `ServerState` = @ServerState" & _
            ", `SessionStart` = @SessionStart WHERE `ID` = '1'"

        Try

            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlCmd.Parameters.AddWithValue("@ServerState", ServerState)
            SqlCmd.Parameters.AddWithValue("@SessionStart", SessionStart)
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True

        Catch ex As Exception
            WriteLogFile("e", "{SqlSessionUpdateStatus} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        Finally

            ' flush data
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing

        End Try

    End Function


    ' get last lap number for a slot (racelaps) or a driver (xlaps)
    Private Function SqlLapsGetLapNo(ByRef SqlConn As MySqlConnection, ByVal SlotID As String, _
    ByVal DriverName As String) As Integer

        ' racelaps is keyed by SlotID and xlaps by DriverName, chosen from LapsTable; both
        ' parameters are always bound. MAX over no rows returns NULL, which arrives as DBNull;
        ' IsNumeric rejects it, so the result stays 0.
        Dim SqlCmd As New MySqlCommand
        Dim Query As String = "SELECT MAX(`LapNo`) AS `LapNo` FROM `racelaps` WHERE `SlotID` = @SlotID LIMIT 1"
        Dim qLapNo As Integer
        Dim qResult As Object
        If LapsTable = "xlaps" Then
            Query = "SELECT MAX(`LapNo`) AS `LapNo` FROM `xlaps` WHERE `DriverName` = @DriverName LIMIT 1"
        End If

        qLapNo = 0
        Try
            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlCmd.Parameters.AddWithValue("@SlotID", SlotID)
            SqlCmd.Parameters.AddWithValue("@DriverName", DriverName)
            qResult = SqlCmd.ExecuteScalar()
            If qResult IsNot Nothing And IsNumeric(qResult) Then
                qLapNo = CInt(qResult)
            End If
            SqlCmd.Dispose()
            Return qLapNo

        Catch ex As Exception
            WriteLogFile("e", "{SqlLapsGetLapNo} " & ex.Message & " - Query: (" & Query & ")")
            ' -1 on error is below every valid lap count, so Worker's "greater than" test then
            ' passes.
            Return -1
        Finally
            'free memory + variables
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Inserts one slots row from SlotData. Placeholders are filled by key name, so the VehicleName
    ''' key lands in the Vehicle column, and every key Worker adds must have a matching placeholder.
    ''' </summary>
    Private Function SqlSlotsInsert(ByRef SqlConn As MySqlConnection, ByVal SlotData As Dictionary(Of String, String)) As Boolean

        Dim SqlCmd As MySqlCommand
        Dim Query As String = ""
        Dim qResult As Object

        Try
            Query = "INSERT INTO `slots` SET" & _
                " `SlotID` = @SlotID," & _
                "`Place` = @Place," & _
                "`DriverName` = @DriverName," & _
                "`VehicleClass` = @VehicleClass," & _
                "`Vehicle` = @VehicleName," & _
                "`Control` = @Control," & _
                "`Laps` = @Laps," & _
                "`Sector` = @Sector," & _
                "`LapStart` = @LapStart," & _
                "`LapDist` = @LapDist," & _
                "`CurS1` = @CurS1," & _
                "`CurS2` = @CurS2," & _
                "`LastS1` = @LastS1," & _
                "`LastS2` = @LastS2," & _
                "`LastS3` = @LastS3," & _
                "`LastLap` = @LastLap," & _
                "`BestS1` = @BestS1," & _
                "`BestS2` = @BestS2," & _
                "`BestS3` = @BestS3," & _
                "`BestLap` = @BestLap," & _
                "`GapTime` = @GapTime," & _
                "`GapLaps` = @GapLaps," & _
                "`IntTime` = @IntTime," & _
                "`IntLaps` = @IntLaps," & _
                "`InPits` = @InPits," & _
                "`InBox` = @InBox," & _
                "`Pitstops` = @Pitstops," & _
                "`Penalties` = @Penalties," & _
                "`FinishStatus` = @FinishStatus," & _
                "`VehicleSpeed` = @VehicleSpeed," & _
                "`PosX` = @PosX," & _
                "`PosY` = @PosY"


            SqlCmd = New MySqlCommand(Query, SqlConn)
            For Each Item As KeyValuePair(Of String, String) In SlotData
                SqlCmd.Parameters.AddWithValue("@" & Item.Key, Item.Value)
            Next
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlSlotsInsert} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        Finally

            ' flush data
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
            ' SlotData is passed ByVal, so setting it to Nothing clears only the local reference;
            ' the caller's dictionary is untouched.
            SlotData = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Appends one completed lap to the table named by TableName, which Worker takes from
    ''' LapsTable. LapNo is the feed's Laps count, the sectors are LastS1 plus the derived LastS2
    ''' and LastS3, and LastUpdate is the server's NOW(). Every SlotData entry is bound, though only
    ''' some placeholders use them.
    ''' </summary>
    Private Function SqlLapsInsert(ByRef SqlConn As MySqlConnection, ByVal TableName As String, _
    ByVal SlotData As Dictionary(Of String, String)) As Boolean

        Dim SqlCmd As MySqlCommand
        Dim Query As String = ""
        Dim qResult As Object

        Try
            Query = "INSERT INTO `" & TableName & "` SET" & _
                " `SlotID` = @SlotID," & _
                " `DriverName` = @DriverName," & _
                " `VehicleClass` = @VehicleClass," & _
                " `Vehicle` = @VehicleName," & _
                " `LapNo` = @Laps," & _
                " `Sec1` = @LastS1," & _
                " `Sec2` = @LastS2," & _
                " `Sec3` = @LastS3," & _
                " `LapTime` = @LastLap," & _
                " `InPits` = @InPits," & _
                " `LastUpdate` = NOW()"

            SqlCmd = New MySqlCommand(Query, SqlConn)
            For Each Item As KeyValuePair(Of String, String) In SlotData
                SqlCmd.Parameters.AddWithValue("@" & Item.Key, Item.Value)
            Next
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlLapsInsert} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        Finally

            'free memory
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
            SlotData = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Rewrites every column of the row with the same SlotID, including DriverName; if no row
    ''' matches, nothing is changed and True is still returned.
    ''' </summary>
    Private Function SqlSlotsUpdate(ByRef SqlConn As MySqlConnection, ByVal SlotData As Dictionary(Of String, String)) As Boolean

        Dim SqlCmd As MySqlCommand
        Dim Query As String = ""
        Dim qResult As Object

        Try
            Query = "UPDATE `slots` SET" & _
                " `Place` = @Place," & _
                "`DriverName` = @DriverName," & _
                "`VehicleClass` = @VehicleClass," & _
                "`Vehicle` = @VehicleName," & _
                "`Control` = @Control," & _
                "`Laps` = @Laps," & _
                "`Sector` = @Sector," & _
                "`LapStart` = @LapStart," & _
                "`LapDist` = @LapDist," & _
                "`CurS1` = @CurS1," & _
                "`CurS2` = @CurS2," & _
                "`LastS1` = @LastS1," & _
                "`LastS2` = @LastS2," & _
                "`LastS3` = @LastS3," & _
                "`LastLap` = @LastLap," & _
                "`BestS1` = @BestS1," & _
                "`BestS2` = @BestS2," & _
                "`BestS3` = @BestS3," & _
                "`BestLap` = @BestLap," & _
                "`GapTime` = @GapTime," & _
                "`GapLaps` = @GapLaps," & _
                "`IntTime` = @IntTime," & _
                "`IntLaps` = @IntLaps," & _
                "`InPits` = @InPits," & _
                "`InBox` = @InBox," & _
                "`Pitstops` = @Pitstops," & _
                "`Penalties` = @Penalties," & _
                "`FinishStatus` = @FinishStatus," & _
                "`VehicleSpeed` = @VehicleSpeed," & _
                "`PosX` = @PosX," & _
                "`PosY` = @PosY" & _
                " WHERE `SlotID` = @SlotID"

            SqlCmd = New MySqlCommand(Query, SqlConn)
            For Each Item As KeyValuePair(Of String, String) In SlotData
                SqlCmd.Parameters.AddWithValue("@" & Item.Key, Item.Value)
            Next
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlSlotsUpdate} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        Finally

            ' flush data
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
            SlotData = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Two modes chosen by the numeric value: below 105 deletes that one id; 105 or more deletes
    ''' every row with a smaller id. Example: "12" deletes slot 12, "105" deletes all ids below 105.
    ''' CDbl runs before the Try, so a non-numeric id throws to the caller.
    ''' </summary>
    Private Function SqlSlotsDelete(ByRef SqlConn As MySqlConnection, ByVal SlotID As String) As Boolean

        Dim SqlCmd As MySqlCommand
        Dim qResult As Object
        Dim Query As String = "DELETE FROM `slots` WHERE `SlotID` < @SlotID"
        If CDbl(SlotID) < 105 Then
            Query = "DELETE FROM `slots` WHERE `SlotID` = @SlotID"
        End If

        Try

            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlCmd.Parameters.AddWithValue("@SlotID", SlotID)
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True

        Catch ex As Exception
            WriteLogFile("e", "{SqlSlotsDelete} " & ex.Message & " - Query: (" & Query & ")")
            Return False
        Finally

            'free memory
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing

        End Try

    End Function


    ' get slot ids and driver names from table slots
    Private Function SqlSlotsGetSlotIDs(ByRef SqlConn As MySqlConnection) As Dictionary(Of String, String)

        Dim SqlCmd As MySqlCommand
        ' Returns a map of SlotID text to DriverName that Worker uses both for the insert/update
        ' choice and for the new-driver check.
        Dim Query As String = "SELECT `SlotID`, `DriverName` FROM `slots`"
        Dim SqlRes As MySqlDataReader
        Dim DriverName As String
        Dim SlotID As String
        Dim SlotsData As New Dictionary(Of String, String)

        Try
            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlRes = SqlCmd.ExecuteReader
            If SqlRes.HasRows Then
                While SqlRes.Read()
                    ' Read as an integer and converted to text, e.g. a stored 7 becomes "7", which
                    ' must equal the feed's SlotID text for the slot to count as existing.
                    SlotID = SqlRes.GetInt32("SlotID").ToString
                    DriverName = SqlRes.GetString("DriverName")
                    ' If SlotID repeats in the table, only the first row's driver is kept.
                    If Not SlotsData.ContainsKey(SlotID) Then
                        SlotsData.Add(SlotID, DriverName)
                    End If
                End While
            End If
            SqlRes.Close()
            SqlCmd.Dispose()

            Return SlotsData

        Catch ex As Exception
            WriteLogFile("e", "{SqlSlotsGetSlotIDs} " & ex.Message & " - Query: (" & Query & ")")
            ' On any error an empty map is returned, so Worker treats every feed slot as new, and
            ' the stale-slot cleanup finds no ids to delete.
            SlotsData.Clear()
            Return SlotsData
        Finally
            ' free memory
            ' ------------
            SqlCmd = Nothing
            Query = Nothing
            SqlRes = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Decides the hotlap write for one slot from its stored hotlaps row (keyed by track, driver
    ''' and vehicle class). The checks run in order and a later one overrides: no row gives INSERT;
    ''' a higher lap count gives UPCOUNT; a BestLap below the stored time gives UPDATE. Example:
    ''' stored LapNo 3 and 90.5, feed Laps 4 and BestLap 90.1 give UPDATE.
    ''' </summary>
    Private Function SqlHotlapsGetStatus(ByRef SqlConn As MySqlConnection, ByVal SlotData As Dictionary(Of String, String)) As String
        Dim retStatus As String = "NOTHING"

        ' skip AI controlled slots, if not in log AI mode !
        If SlotData("Control") = "1" And Config("LogAI") <> "1" Then
            Return retStatus
        End If

        Dim SqlCmd As MySqlCommand
        Dim SqlRes As MySqlDataReader
        Dim Query As String = ""
        Dim LapNo As Integer = 0
        Dim LapTime As Double = 0

        Try
            Query = "SELECT `LapNo`, `LapTime` FROM `hotlaps` WHERE `TrackName` = @TrackName" & _
                " AND `DriverName` = @DriverName" & _
                " AND `VehicleClass` = @VehicleClass LIMIT 1"

            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlCmd.Parameters.AddWithValue("@TrackName", Session("TrackName"))
            SqlCmd.Parameters.AddWithValue("@DriverName", SlotData("DriverName"))
            SqlCmd.Parameters.AddWithValue("@VehicleClass", SlotData("VehicleClass"))
            SqlRes = SqlCmd.ExecuteReader
            If SqlRes.HasRows Then
                ' Reads every returned row; LIMIT 1 means at most one is read.
                While SqlRes.Read()
                    LapNo = SqlRes.GetInt32("LapNo")
                    LapTime = SqlRes.GetDouble("LapTime")
                End While

                ' a new lap is completed - count it
                If CStr2Int(SlotData("Laps")) > LapNo And CStr2Dbl(SlotData("LastLap")) > 0 Then
                    retStatus = "UPCOUNT"
                End If

                ' update required when best lap time get's better
                If CStr2Dbl(SlotData("BestLap")) < LapTime Then
                    retStatus = "UPDATE"
                End If

            Else
                retStatus = "INSERT"
            End If
            SqlRes.Close()
            SqlCmd.Dispose()

            Return retStatus

        Catch ex As Exception
            WriteLogFile("e", "{SqlHotlapsGetStatus} " & ex.Message & " - Query: (" & Query & ")")
            Return "ERROR"
        Finally

            ' flush memory
            ' -------------
            SqlCmd = Nothing
            Query = Nothing
            SqlRes = Nothing
            SlotData = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Creates the first hotlaps row for this track, driver and class, with TimedLaps 1 and the
    ''' slot's best lap.
    ''' </summary>
    Private Function SqlHotlapsInsert(ByRef SqlConn As MySqlConnection, ByVal SlotData As Dictionary(Of String, String)) As Boolean
        Dim SqlCmd As MySqlCommand
        Dim Query As String = ""
        Dim qResult As Object

        Try

            Dim DriverName As String = SlotData("DriverName")
            Dim SectorS1 As String = SlotData("BestS1")
            Dim SectorS2 As String = SlotData("BestS2")
            Dim SectorS3 As String = SlotData("BestS3")
            Dim LapTime As String = SlotData("BestLap")

            ' use cached sector times of the best lap, if available
            If LapCache.ContainsKey(DriverName & LapTime) Then
                Dim CachedLap As XLap = LapCache(DriverName & LapTime)
                SectorS1 = CachedLap.S1
                SectorS2 = CachedLap.S2
                SectorS3 = CachedLap.S3
            End If

            Query = "INSERT INTO `hotlaps` SET" & _
                " `TrackName` = @TrackName," & _
                " `DriverName` = @DriverName," & _
                " `VehicleClass` = @VehicleClass," & _
                " `Vehicle` = @VehicleName," & _
                " `LapNo` = @Laps," & _
                " `TimedLaps` = '1'," & _
                " `SessionID` = @SessionID," & _
                " `Sec1` = @Sec1," & _
                " `Sec2` = @Sec2," & _
                " `Sec3` = @Sec3," & _
                " `LapTime` = @LapTime," & _
                " `LastUpdate` = NOW()"


            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlCmd.Parameters.AddWithValue("@TrackName", Session("TrackName"))
            SqlCmd.Parameters.AddWithValue("@DriverName", SlotData("DriverName"))
            SqlCmd.Parameters.AddWithValue("@VehicleClass", SlotData("VehicleClass"))
            SqlCmd.Parameters.AddWithValue("@VehicleName", SlotData("VehicleName"))
            SqlCmd.Parameters.AddWithValue("@Laps", SlotData("Laps"))
            SqlCmd.Parameters.AddWithValue("@SessionID", Session("SessionID"))
            SqlCmd.Parameters.AddWithValue("@Sec1", SectorS1)
            SqlCmd.Parameters.AddWithValue("@Sec2", SectorS2)
            SqlCmd.Parameters.AddWithValue("@Sec3", SectorS3)
            SqlCmd.Parameters.AddWithValue("@LapTime", LapTime)
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True

        Catch ex As Exception
            WriteLogFile("e", "{SqlHotlapsInsert} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False

        Finally

            ' flush memory
            ' -------------
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
            SlotData = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces the stored best lap and its sectors for this track, driver and class, and also
    ''' increments TimedLaps and sets LapNo, so the lap that set the new best is counted too.
    ''' </summary>
    Private Function SqlHotlapsUpdate(ByRef SqlConn As MySqlConnection, ByVal SlotData As Dictionary(Of String, String)) As Boolean
        Dim SqlCmd As MySqlCommand
        Dim Query As String = ""
        Dim qResult As Object

        Try

            Dim DriverName As String = SlotData("DriverName")
            Dim SectorS1 As String = SlotData("BestS1")
            Dim SectorS2 As String = SlotData("BestS2")
            Dim SectorS3 As String = SlotData("BestS3")
            Dim LapTime As String = SlotData("BestLap")

            ' use cached sector times of the best lap, if available
            If LapCache.ContainsKey(DriverName & LapTime) Then
                Dim CachedLap As XLap = LapCache(DriverName & LapTime)
                SectorS1 = CachedLap.S1
                SectorS2 = CachedLap.S2
                SectorS3 = CachedLap.S3
            End If

            Query = "UPDATE `hotlaps` SET" & _
                " `Vehicle` = @VehicleName," & _
                " `LapNo` = @Laps," & _
                " `TimedLaps` = (`TimedLaps` + 1)," & _
                " `SessionID` = @SessionID," & _
                " `Sec1` = @Sec1," & _
                " `Sec2` = @Sec2," & _
                " `Sec3` = @Sec3," & _
                " `LapTime` = @LapTime," & _
                " `LastUpdate` = NOW() WHERE `TrackName` = @TrackName" & _
                " AND `DriverName` = @DriverName" & _
                " AND `VehicleClass` = @VehicleClass"

            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlCmd.Parameters.AddWithValue("@VehicleName", SlotData("VehicleName"))
            SqlCmd.Parameters.AddWithValue("@Laps", SlotData("Laps"))
            SqlCmd.Parameters.AddWithValue("@SessionID", Session("SessionID"))
            SqlCmd.Parameters.AddWithValue("@Sec1", SectorS1)
            SqlCmd.Parameters.AddWithValue("@Sec2", SectorS2)
            SqlCmd.Parameters.AddWithValue("@Sec3", SectorS3)
            SqlCmd.Parameters.AddWithValue("@LapTime", LapTime)
            SqlCmd.Parameters.AddWithValue("@TrackName", Session("TrackName"))
            SqlCmd.Parameters.AddWithValue("@DriverName", SlotData("DriverName"))
            SqlCmd.Parameters.AddWithValue("@VehicleClass", SlotData("VehicleClass"))
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True

        Catch ex As Exception
            WriteLogFile("e", "{SqlHotlapsUpdate} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        Finally

            ' flush memory
            ' -------------
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
            SlotData = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Records another completed lap without touching the stored best time or sectors.
    ''' </summary>
    Private Function SqlHotlapsUpcount(ByRef SqlConn As MySqlConnection, ByVal SlotData As Dictionary(Of String, String)) As Boolean

        Dim SqlCmd As MySqlCommand
        Dim Query As String = ""
        Dim qResult As Object

        Try
            Query = "UPDATE `hotlaps` SET" & _
                " `LapNo` = @Laps," & _
                " `TimedLaps` = (`TimedLaps` + 1)" & _
                " WHERE `TrackName` = @TrackName" & _
                " AND `DriverName` = @DriverName" & _
                " AND `VehicleClass` = @VehicleClass"

            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlCmd.Parameters.AddWithValue("@Laps", SlotData("Laps"))
            SqlCmd.Parameters.AddWithValue("@TrackName", Session("TrackName"))
            SqlCmd.Parameters.AddWithValue("@DriverName", SlotData("DriverName"))
            SqlCmd.Parameters.AddWithValue("@VehicleClass", SlotData("VehicleClass"))
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlHotlapsUpcount} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        Finally

            ' flush memory
            ' -------------
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
            SlotData = Nothing

        End Try
    End Function


    ' Reset a driver's (or all drivers') hotlaps count (LapNo) to 0!
    Private Function SqlHotlapsReset(ByRef SqlConn As MySqlConnection, ByVal DriverName As String) As Boolean

        Dim SqlCmd As MySqlCommand
        Dim Query As String = ""
        Dim qResult As Object

        Try
            ' The text RESETALL switches to resetting every nonzero row; any other value matches
            ' one driver name exactly. With LapNo at 0, the next completed lap (Laps above 0) is
            ' counted again as UPCOUNT or UPDATE.
            Query = "UPDATE `hotlaps` SET `LapNo` = '0' WHERE `DriverName` = @DriverName"
            If DriverName = "RESETALL" Then
                Query = "UPDATE `hotlaps` SET `LapNo` = '0' WHERE `LapNo` != '0'"
            End If

            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlCmd.Parameters.AddWithValue("@DriverName", DriverName)
            qResult = SqlCmd.ExecuteNonQuery()
            SqlCmd.Dispose()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlHotlapsReset} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        Finally

            ' flush memory
            ' -------------
            SqlCmd = Nothing
            Query = Nothing
            qResult = Nothing
        End Try

    End Function

    ' get database version from sql infos
    Private Function SqlGetDatabaseVersion(ByRef SqlConn As MySqlConnection) As String
        ' Returns "0" when row 1 is missing or the query fails; a NULL column gives empty text.
        Dim sqlQuery As String = "SELECT `DatabaseVersion` FROM `sessioninfos` WHERE `ID` = '1' LIMIT 1"
        Dim sqlCmd As MySqlCommand
        Dim sqlRes As Object
        Dim RetVal As String = "0"

        Try
            sqlCmd = New MySqlCommand(sqlQuery, SqlConn)
            sqlRes = sqlCmd.ExecuteScalar()
            If sqlRes IsNot Nothing Then
                RetVal = sqlRes.ToString
            End If
            sqlRes = Nothing
            sqlQuery = Nothing
            sqlCmd.Dispose()
            Return RetVal

        Catch ex As Exception
            WriteLogFile("e", "{SqlGetDatabaseVersion} " & ex.Message & _
                " - Query: (" & sqlQuery & ")")
            'free memory
            sqlRes = Nothing
            sqlQuery = Nothing
            sqlCmd = Nothing
            Return RetVal
        End Try

    End Function


    ' get session start time from sql infos
    Private Function SqlSessionGetStartTime(ByRef SqlConn As MySqlConnection) As String

        ' Returns Nothing when the row is missing or the read fails. A NULL column reads as DBNull,
        ' whose text is empty.
        Dim SqlCmd As MySqlCommand
        Dim Query As String = "SELECT `SessionStart` FROM `sessioninfos` WHERE `ID` = '1' LIMIT 1"
        Dim SqlRes As Object
        Dim RetVal As String = Nothing

        Try

            SqlCmd = New MySqlCommand(Query, SqlConn)
            SqlRes = SqlCmd.ExecuteScalar()
            If SqlRes IsNot Nothing Then
                RetVal = SqlRes.ToString
            End If
            SqlCmd.Dispose()
            Return RetVal

        Catch ex As Exception
            WriteLogFile("e", "{SqlSessionGetStartTime} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return RetVal
        Finally

            'free memory
            SqlCmd = Nothing
            Query = Nothing
            SqlRes = Nothing

        End Try

    End Function

    Private Function SqlWriteScoring() As Integer

        ' writing, reading, calculating ...
        Try
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function


    ' Clear table (make perfect for sqlInsert)
    Private Function SqlClearTable(ByRef SqlConn As MySqlConnection, ByVal TableName As String) As Boolean
        ' Deletes every row whose ID is not '0'. TableName is spliced into the statement, so only
        ' fixed names are passed (Worker passes slots, racelaps and xlaps).
        Dim Query As String = "DELETE FROM `" & TableName & "` WHERE `ID` != '0'"
        Dim SqlCmd As MySqlCommand
        Dim qResult As Object

        Try
            SqlCmd = New MySqlCommand(Query, SqlConn)
            qResult = SqlCmd.ExecuteNonQuery()
            qResult = Nothing
            Query = Nothing
            SqlCmd.Dispose()

            Return True

        Catch ex As Exception
            WriteLogFile("e", "{SqlClearTable} " & ex.Message & _
                " - Query: (" & Query & ")")
            qResult = Nothing
            Query = Nothing
            SqlCmd = Nothing
            Return False
        End Try

    End Function


    ' Clear table xlaps (only) for a driver
    Private Function SqlClearXLaps(ByRef SqlConn As MySqlConnection, ByVal DriverName As String) As Boolean
        ' EscapeString escapes quotes and other special characters in the name before it is placed
        ' inside the quoted literal.
        Dim Query As String = "DELETE FROM `xlaps` WHERE `DriverName` = '" & _
            MySqlHelper.EscapeString(DriverName) & "'"
        Dim SqlCmd As MySqlCommand
        Dim qResult As Object

        Try
            SqlCmd = New MySqlCommand(Query, SqlConn)
            qResult = SqlCmd.ExecuteNonQuery()
            qResult = Nothing
            Query = Nothing
            SqlCmd.Dispose()

            Return True

        Catch ex As Exception
            WriteLogFile("e", "{SqlClearXLaps} " & ex.Message & _
                " - Query: (" & Query & ")")
            qResult = Nothing
            Query = Nothing
            SqlCmd = Nothing
            Return False
        End Try

    End Function


    ''' <summary>
    ''' True only when at least one row with this name exists; no row and a failed query both give
    ''' False.
    ''' </summary>
    Private Function SqlTrackConfigGetByUnique(ByRef SqlConn As MySqlConnection, ByVal TrackName As String) As Boolean
        Dim SelQuery As MySqlCommand
        Dim SelResult As MySqlDataReader
        Dim Query As String
        Query = "SELECT `TrackName` FROM `trackconfig` WHERE `TrackName` = '" & MySqlHelper.EscapeString(TrackName) & "'"

        SelQuery = New MySqlCommand(Query, SqlConn)
        Try

            SelResult = SelQuery.ExecuteReader
            If SelResult.HasRows Then
                SelResult.Close()
                Return True
            Else
                SelResult.Close()
                Return False
            End If
        Catch ex As Exception
            WriteLogFile("e", "{SqlTrackConfigGetByUnique} " & ex.Message & _
                " - Query: (" & Query & ")")
        End Try
        Return False
    End Function

    Private Function SqlTrackConfigInsert(ByRef SqlConn As MySqlConnection, _
    ByVal TrackName As String, ByVal TrackPosXMin As Double, ByVal TrackPosXMax As Double, _
    ByVal TrackPosYMin As Double, ByVal TrackPosYMax As Double, _
    ByVal TrackPosXMinY As Double, ByVal TrackPosYMinX As Double) As Boolean

        Dim SelResult As MySqlDataReader
        Dim SqlCmd As MySqlCommand
        Dim Query As String

        ' MapScale, MapRotation and MapMirrorX get fixed starting values. Coordinates go through
        ' CDbl2Str, so the decimal point is "." in every culture. The statement runs through
        ' ExecuteReader, and the reader is closed at once so the connection can run the next
        ' command.
        Query = "INSERT INTO `trackconfig` (`TrackName`,`MapScale`,`MapRotation`,`MapMirrorX`,`TrackPosXMin`,`TrackPosXMax`,`TrackPosYMin`,`TrackPosYMax`,`TrackPosXMinY`,`TrackPosYMinX`) " & _
            "VALUES ('" & MySqlHelper.EscapeString(TrackName) & "','1.0','0','-1','" & CDbl2Str(TrackPosXMin) & "','" & _
            CDbl2Str(TrackPosXMax) & "','" & CDbl2Str(TrackPosYMin) & "','" & _
            CDbl2Str(TrackPosYMax) & "','" & CDbl2Str(TrackPosXMinY) & "','" & _
            CDbl2Str(TrackPosYMinX) & "')"

        SqlCmd = New MySqlCommand(Query, SqlConn)
        Try
            SelResult = SqlCmd.ExecuteReader
            SelResult.Close()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlTrackConfigInsert} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        End Try


    End Function

    Private Function SqlTrackConfigUpdate(ByRef SqlConn As MySqlConnection, _
    ByVal TrackName As String, ByVal TrackPosXMin As Double, ByVal TrackPosXMax As Double, _
    ByVal TrackPosYMin As Double, ByVal TrackPosYMax As Double, _
    ByVal TrackPosXMinY As Double, ByVal TrackPosYMinX As Double) As Boolean

        Dim SelResult As MySqlDataReader
        Dim SqlCmd As MySqlCommand
        Dim Query As String

        ' Changes only the bounds columns, so map settings stored earlier for this track are kept.
        Query = "UPDATE `trackconfig` SET " & _
            "`TrackPosXMin` = '" & CDbl2Str(TrackPosXMin) & "', " & _
            "`TrackPosXMax` = '" & CDbl2Str(TrackPosXMax) & "', " & _
            "`TrackPosYMin` = '" & CDbl2Str(TrackPosYMin) & "', " & _
            "`TrackPosYMax` = '" & CDbl2Str(TrackPosYMax) & "', " & _
            "`TrackPosXMinY` = '" & CDbl2Str(TrackPosXMinY) & "', " & _
            "`TrackPosYMinX` = '" & CDbl2Str(TrackPosYMinX) & "' " & _
            "WHERE `TrackName` = '" & MySqlHelper.EscapeString(TrackName) & "'"

        SqlCmd = New MySqlCommand(Query, SqlConn)
        Try
            SelResult = SqlCmd.ExecuteReader
            SelResult.Close()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlTrackConfigUpdate} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        End Try

    End Function

    Private Function SqlTrackDataInsert(ByRef SqlConn As MySqlConnection, ByVal TrackName As String, _
    ByVal LapDist As Double, ByVal Sector As Integer, ByVal PosX As Double, ByVal PosY As Double, _
    ByVal BranchID As Integer) As Boolean

        Dim SelResult As MySqlDataReader
        Dim SqlCmd As MySqlCommand
        Dim Query As String

        ' Sector and BranchID are integers and are concatenated directly; doubles pass through
        ' CDbl2Str to keep "." as the decimal point.
        Query = "INSERT INTO `trackdata` (`TrackName`,`LapDist`,`Sector`,`PosX`,`PosY`,`BranchID`) " & _
            "VALUES ('" & MySqlHelper.EscapeString(TrackName) & "','" & CDbl2Str(LapDist) & "','" & _
            Sector & "','" & CDbl2Str(PosX) & "','" & CDbl2Str(PosY) & "','" & _
            BranchID & "')"

        SqlCmd = New MySqlCommand(Query, SqlConn)
        Try
            SelResult = SqlCmd.ExecuteReader
            SelResult.Close()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlTrackDataInsert} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        End Try


    End Function

    Private Function SqlTrackDataDelete(ByRef SqlConn As MySqlConnection, ByVal TrackName As String) As Boolean

        Dim SelResult As MySqlDataReader
        Dim SqlCmd As MySqlCommand
        Dim Query As String

        ' Removes all waypoints of one track, called before the new set is inserted.
        Query = "DELETE FROM `trackdata` WHERE `TrackName` = '" & MySqlHelper.EscapeString(TrackName) & "'"

        SqlCmd = New MySqlCommand(Query, SqlConn)
        Try
            SelResult = SqlCmd.ExecuteReader
            SelResult.Close()
            Return True
        Catch ex As Exception
            WriteLogFile("e", "{SqlTrackDataDelete} " & ex.Message & _
                " - Query: (" & Query & ")")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends one line of the form "timestamp (offset) | TYPE | text" to the log file. The type
    ''' letters e, i, s and w map to labels padded to seven characters so the columns line up; any
    ''' other letter gives UNKNOWN. Failures return -1 without any report, since a logging error
    ''' cannot itself be logged. Both threads call this.
    ''' </summary>
    Private Function WriteLogFile(ByVal MsgType As String, ByVal MsgText As String) As Integer
        ' append line to log file - no BOM
        Dim EncOut As Encoding
        Try
            Dim nowDate As System.DateTime = DateTime.Now
            Dim newTime As String = nowDate.ToString("yyyy-MM-dd HH:mm:ss.fff (K)")
            Select Case MsgType
                Case "e" : MsgType = "ERROR  "
                Case "i" : MsgType = "INFO   "
                Case "s" : MsgType = "SUCCESS"
                Case "w" : MsgType = "WARNING"
                Case Else : MsgType = "UNKNOWN"
            End Select

            ' save to logfile
            EncOut = New UTF8Encoding(False) ' the UTF8Encoding(False) creates no BOM
            My.Computer.FileSystem.WriteAllText(CurrentPath & DSC & APP_LOG_FILE, _
                newTime & " | " & MsgType & " | " & MsgText & vbCrLf, True, EncOut)
            Return 0
        Catch ex As Exception
            Return -1
        Finally
            EncOut = Nothing
        End Try
    End Function

    Private Function UtilFormatStartTime(ByVal StartTime As String) As String
        Dim StampSplit() As String
        Try
            ' Splits on "-" and rebuilds with a space and colons: "a-b-c-d-e-f" gives "a-b-c
            ' d:e:f". Parts beyond six are dropped; fewer than six throw, and the input is then
            ' returned unchanged.
            StampSplit = Split(StartTime, "-", , CompareMethod.Text)
            Return StampSplit(0) & "-" & StampSplit(1) & "-" & StampSplit(2) & " " & StampSplit(3) & ":" & StampSplit(4) & ":" & StampSplit(5)
        Catch ex As Exception
            WriteLogFile("e", "{UtilFormatStartTime} " & ex.Message & _
                " - Start Time: (" & StartTime & ")")
            Return StartTime
        End Try
    End Function


    ' calculates sector times (difference of two cumulated sector times)
    Private Function UtilCalcSectorTime(ByVal SectorHigh As String, ByVal SectorLow As String) As String

        Dim sTime As String = "-1.000"

        Try

            Dim dHigh As Double = CStr2Dbl(SectorHigh)
            Dim dLow As Double = CStr2Dbl(SectorLow)

            ' Both marks must be positive; otherwise the result is "-1.000". Example: "62.5" and
            ' "30.2" give "32.3". Non-numeric text throws inside CStr2Dbl and gives "-2.000".
            If dHigh > 0 And dLow > 0 Then
                sTime = CDbl2Str(dHigh - dLow)
            End If
            Return sTime

        Catch ex As Exception
            WriteLogFile("e", "{UtilCalcSectorTime} " & ex.Message & _
                " - Sector High / Sector Low: (" & SectorHigh & " / " & SectorLow & ")")
            Return "-2.000"
        End Try

    End Function

    Private Function UtilDeleteFile(ByVal FilePath As String) As Integer
        Try

            ' A missing file is not an error; only a failed delete, e.g. a locked file, logs and
            ' returns -1.
            If System.IO.File.Exists(FilePath) Then
                System.IO.File.Delete(FilePath)
            End If
            Return 0

        Catch ex As Exception
            WriteLogFile("e", "{UtilDeleteFile} " & ex.Message & " - File: (" & FilePath & ")")
            Return -1
        End Try
    End Function


    ' Create application specific data folder
    Private Function UtilCreateFolder(ByVal FolderPath As String) As Integer
        Try
            ' A relative path resolves against the current working directory.
            If Not System.IO.Directory.Exists(FolderPath) Then
                System.IO.Directory.CreateDirectory(FolderPath)
            End If
            Return 0
        Catch ex As Exception
            WriteLogFile("e", "{UtilCreateFolder} " & ex.Message & " - Folder: (" & FolderPath & ")")
            Return -1
        End Try
    End Function

    ' Check for DB files in Program + location
    Private Function UtilCheckRequiredFiles() As Boolean
        ' Looks for the library by a relative name in the working directory and requires its
        ' FileVersion text to equal the exact string below; either failure shows a warning box and
        ' returns False, so UtilStartLoader starts nothing.
        UtilCheckRequiredFiles = True

        If Not My.Computer.FileSystem.FileExists("MySql.Data.dll") Then
            UtilCheckRequiredFiles = False
            MessageBox.Show("Required file `MySql.Data.dll` is missing.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            Dim dllInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo("MySql.Data.dll")
            If dllInfo.FileVersion <> "8.0.31.0" Then
                UtilCheckRequiredFiles = False
                MessageBox.Show("Required file `MySql.Data.dll` has a wrong file version number.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Function

    Private Function UtilSetSessionName(ByVal GameID As String, ByVal SessionID As String) As String

        ' Maps GameID and SessionID to a display name and, as a side effect, sets LapsTable:
        ' always xlaps first, racelaps only for race sessions. Example: GameID "2" and SessionID
        ' "10" give "Race 1" and racelaps; an unknown GameID gives "Unknown (id)" and xlaps.
        ' Worker's "Race" text check depends on these names.
        UtilSetSessionName = "Unknown (" & SessionID & ")"
        LapsTable = "xlaps"
        If GameID = "1" Then
            Select Case SessionID
                Case "0" : UtilSetSessionName = "Test Day"
                Case "1" : UtilSetSessionName = "Practice 1"
                Case "2" : UtilSetSessionName = "Practice 2"
                Case "3" : UtilSetSessionName = "Practice 3"
                Case "4" : UtilSetSessionName = "Practice 4"
                Case "5" : UtilSetSessionName = "Qualifying"
                Case "6" : UtilSetSessionName = "Warmup"
                Case "7" : UtilSetSessionName = "Race" : LapsTable = "racelaps"
            End Select
        End If
        If GameID = "2" Then
            Select Case SessionID
                Case "0" : UtilSetSessionName = "Test Day"
                Case "1" : UtilSetSessionName = "Practice 1"
                Case "2" : UtilSetSessionName = "Practice 2"
                Case "3" : UtilSetSessionName = "Practice 3"
                Case "4" : UtilSetSessionName = "Practice 4"
                Case "5" : UtilSetSessionName = "Qualifying 1"
                Case "6" : UtilSetSessionName = "Qualifying 2"
                Case "7" : UtilSetSessionName = "Qualifying 3"
                Case "8" : UtilSetSessionName = "Qualifying 4"
                Case "9" : UtilSetSessionName = "Warmup"
                Case "10" : UtilSetSessionName = "Race 1" : LapsTable = "racelaps"
                Case "11" : UtilSetSessionName = "Race 2" : LapsTable = "racelaps"
                Case "12" : UtilSetSessionName = "Race 3" : LapsTable = "racelaps"
                Case "13" : UtilSetSessionName = "Race 4" : LapsTable = "racelaps"
            End Select

        End If

    End Function

    Private Function UtilSetSessionState(ByVal SessionStateID As String) As String

        ' Any value outside 0 to 8, including unparseable text, is shown as "Unknown (value)".
        UtilSetSessionState = "Unknown (" & SessionStateID & ")"
        Select Case SessionStateID
            Case "0" : UtilSetSessionState = "Before Session"
            Case "1" : UtilSetSessionState = "Recon Lap"
            Case "2" : UtilSetSessionState = "Grid walk-through"
            Case "3" : UtilSetSessionState = "Formation Lap"
            Case "4" : UtilSetSessionState = "Countdown..."
            Case "5" : UtilSetSessionState = "Green Flag"
            Case "6" : UtilSetSessionState = "Full Course Yellow"
            Case "7" : UtilSetSessionState = "Session Stopped"
            Case "8" : UtilSetSessionState = "Finished"
        End Select

    End Function


    Private Function UtilGetDecimalSeparator() As String
        ' Uses the culture of the calling thread, which is the UI thread when the Load handler
        ' calls this.
        Dim Culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Return Culture.NumberFormat.NumberDecimalSeparator
    End Function

    Private Sub UtilStartLoader()

        ' Checked on every start, so a missing or mismatched library blocks each attempt.
        If Not UtilCheckRequiredFiles() Then Exit Sub
        UtilMonitorAdd("Starting rFactor Session Loader.")
        StopLoader = False
        ' Precondition: the worker must be idle, since RunWorkerAsync throws when it is busy;
        ' buttonStart_Click checks IsBusy first.
        bgWorkerMain.RunWorkerAsync()
        ' Start and Exit stay disabled until RunWorkerCompleted sees StopLoader and enables them
        ' again.
        buttonStart.Enabled = False
        buttonExit.Enabled = False

    End Sub

    ' Log File open
    Private Sub UtilShowLog()
        Dim psi As ProcessStartInfo
        Try
            psi = New ProcessStartInfo()
            ' The log is always the one under CurrentPath, not a history log.
            psi.FileName = CurrentPath & DSC & APP_LOG_FILE
            ' Mono's shell execute does not hand a document to the desktop's opener, so it is named.
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                psi.Arguments = """" & psi.FileName & """"
                psi.FileName = "xdg-open"
            End If
            ' A failure to launch a viewer is only logged.
            System.Diagnostics.Process.Start(psi)
        Catch ex As Exception
            WriteLogFile("e", "{ShowLog} " & ex.Message)
            psi = Nothing
        End Try
    End Sub

    ' Convert String to Double (SQL-save)
    Private Function CStr2Dbl(ByVal stringValue As String) As Double
        ' Feed and SQL text use "."; this swaps it for the culture's separator and lets CDbl parse
        ' in the current culture. Example with a "," culture: "62.5" becomes "62,5" and then 62.5.
        ' There is no Try here, so empty or non-numeric text throws to the caller.
        Return CDbl(Replace(stringValue, ".", CDS))
    End Function

    ' Convert Numeric String to Integer
    Private Function CStr2Int(ByVal Number As String) As Integer
        Try
            ' Convert.ToInt32 returns 0 for Nothing; text such as "" or "12.5" throws, which is
            ' logged and turned into -1, a value several callers rely on.
            Return Convert.ToInt32(Number)
        Catch ex As Exception
            WriteLogFile("e", "{CStr2Int} " & ex.Message & _
                " - Number: (" & Number & ")")
            Return -1
        End Try
    End Function

    ' Convert Double to String (SQL-save)
    Private Function CDbl2Str(ByVal doubleValue As Double) As String
        ' CStr formats in the current culture, so the separator is swapped back: 32,3 becomes
        ' "32.3". Because CDbl2Str uses CDS, it relies on the same culture as CStr2Dbl.
        Return Replace(CStr(doubleValue), CDS, ".")
    End Function
#End Region 'Common Subs and Functions ***************************************************

#Region "Form Thread Related Subs and Functions" '*****************************************

    ' *** Form Thread Related Subs and Functions
    ' ------------------------------------------
#Region "Events - Background Worker Main"

    ''' <summary>
    ''' Runs on a worker thread; Worker itself catches its own exceptions, so the completed event
    ''' never carries an error.
    ''' </summary>
    Private Sub bgWorkerMain_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgWorkerMain.DoWork
        Worker()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after each cycle. Restarting here is what makes the loader a loop;
    ''' only StopLoader breaks it.
    ''' </summary>
    Private Sub bgWorkerMain_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorkerMain.RunWorkerCompleted
        If Not StopLoader Then
            bgWorkerMain.RunWorkerAsync()
        Else
            UtilMonitorAdd("... rFactor Session Loader has been stopped.")
            ' Resetting FirstLoad makes the next start log the first feed load again.
            FirstLoad = True
            buttonStart.Enabled = True
            buttonExit.Enabled = True
        End If
    End Sub

#End Region 'Events - Background Worker Main *********************************************

#Region "Label Control - Thread-Save Write"


    Delegate Sub DelegateLabelWrite(ByVal Target As Label, ByVal StringValue As String)
    ''' <summary>
    ''' Runs on the UI thread through Invoke; Refresh repaints at once so changes show during long
    ''' cycles.
    ''' </summary>
    Sub ThreadLabelWrite(ByVal Target As Label, ByVal StringValue As String)
        Target.Text = StringValue
        Target.Refresh()
    End Sub

    Private Sub UtilLabelWriteText(ByRef controlName As Label, ByVal StringValue As String)
        ' Invoke waits until the UI thread has set the text, so Worker's label updates appear in
        ' call order; on the UI thread itself it runs directly.
        Me.Invoke(New DelegateLabelWrite(AddressOf ThreadLabelWrite), New Object() {controlName, StringValue})
    End Sub

#End Region ' Label Control - Thread-Save Write

#Region "List Box Control - Thread-Save Write"

    Delegate Sub DelegateListBoxWrite(ByVal Target As ListBox, ByVal StringValue As String)
    Sub ThreadListBoxAdd(ByVal Target As ListBox, ByVal StringValue As String)
        Target.Items.Add(StringValue)
        ' Selecting the newest item scrolls the list so the latest message stays visible.
        Target.SelectedIndex = Target.Items.Count - 1
        Target.Refresh()
    End Sub

    Private Sub UtilMonitorAdd(ByVal StringValue As String)
        ' Called from both threads; the monitor list always gets items through the same delegate.
        Me.Invoke(New DelegateListBoxWrite(AddressOf ThreadListBoxAdd), New Object() {listboxMonitor, StringValue})
    End Sub

#End Region ' List Box Control - Thread-Save Write

#End Region 'Form Thread Related Functions **********************************************

    Private Sub toolstripToolsManageTrackData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles toolstripToolsManageTrackData.Click
        ' Opens the track data form modally; the loader's background cycles are not stopped by
        ' this.
        rFactorSLTrackData.ShowDialog()
    End Sub

    Private Sub toolstripToolsShowLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles toolstripToolsShowLog.Click
        ' Opens the current run's log file through UtilShowLog.
        UtilShowLog()
    End Sub

End Class
