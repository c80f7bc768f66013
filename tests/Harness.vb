Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices
Imports MySql.Data.MySqlClient

''' <summary>
''' Runs the program's forms as the program does: from a folder of their own that holds
''' rFactorSL.cfg, the scoring feed and MySql.Data.dll, on a UI thread whose default instances are
''' the windows under test, against the local database named in rFactorSL.cfg.
''' </summary>
Public Module Harness

    Public ReadOnly OutputFolder As String = Path.GetDirectoryName(GetType(Harness).Assembly.Location)
    Public Const ConnString As String = "Server=localhost;Port=3306;Username=rfactorsl;Password=rfactorsl;Database=rfactorsl;SslMode=None"
    Public ProgramFolder As String

    ''' <summary>
    ''' Makes a new program folder, lets prepare change it, then shows the main form's default
    ''' instance on the tests' UI thread and hands it to body. A running loader is stopped and the
    ''' windows are disposed before it returns.
    ''' </summary>
    Public Sub RunProgram(ByVal body As Action(Of rFactorSLMain), Optional ByVal prepare As Action = Nothing)
        NewProgramFolder()
        If prepare IsNot Nothing Then prepare()
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            UiWork.Add(
                Sub()
                    Try
                        Dim form As rFactorSLMain = Global.rFactorSL.My.MyProject.Forms.rFactorSLMain
                        form.Show()
                        Try
                            body(form)
                        Finally
                            If form.bgWorkerMain.IsBusy Then StopLoader(form)
                            Global.rFactorSL.My.MyProject.Forms.rFactorSLTrackData = Nothing
                            Global.rFactorSL.My.MyProject.Forms.rFactorSLMain = Nothing
                        End Try
                    Catch ex As Exception
                        failure = ex
                    End Try
                    done.Set()
                End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>
    ''' One UI thread serves all tests, as the program has one: under Mono, forms on a later thread
    ''' no longer got the worker's calls once an earlier UI thread had ended.
    ''' </summary>
    Private ReadOnly UiWork As BlockingCollection(Of Action) = StartUiThread()

    Private Function StartUiThread() As BlockingCollection(Of Action)
        Dim work As New BlockingCollection(Of Action)
        Dim ui As New Thread(
            Sub()
                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                For Each item As Action In work.GetConsumingEnumerable()
                    item()
                Next
            End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Return work
    End Function

    ''' <summary>
    ''' A new folder holding the program with its DLLs, the shipped cfg and the stub feed, made the
    ''' current directory; the database gets a fresh schema.
    ''' </summary>
    Public Sub NewProgramFolder()
        ProgramFolder = Path.Combine(Path.GetTempPath(), "rFactorSL-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ProgramFolder)
        For Each name As String In Directory.GetFiles(OutputFolder, "*.dll").Concat({"rFactorSL.exe", "rFactorSL.exe.config"})
            File.Copy(Path.Combine(OutputFolder, name), Path.Combine(ProgramFolder, Path.GetFileName(name)))
        Next
        File.Copy(Path.Combine(OutputFolder, "rFactorSL.cfg"), ConfigFile)
        File.Copy(Path.Combine(OutputFolder, "stubs", "rFactorScoring.xml"), FeedFile)
        Environment.CurrentDirectory = ProgramFolder
        Execute("DROP TABLE IF EXISTS sessioninfos, slots, racelaps, xlaps, hotlaps, trackconfig, trackdata;" &
            File.ReadAllText(Path.Combine(OutputFolder, "rFactorSL.sql")))
    End Sub

    Public ReadOnly Property ConfigFile As String
        Get
            Return Path.Combine(ProgramFolder, "rFactorSL.cfg")
        End Get
    End Property

    Public ReadOnly Property FeedFile As String
        Get
            Return Path.Combine(ProgramFolder, "rFactorScoring.xml")
        End Get
    End Property

    Public Function LogText() As String
        Return File.ReadAllText(Path.Combine(ProgramFolder, "rFactorSL.log"))
    End Function

    ''' <summary>
    ''' Pumps the UI thread's messages until done holds; fails after 20 seconds.
    ''' </summary>
    Public Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim deadline As DateTime = Now.AddSeconds(20)
        While Not done()
            If Now > deadline Then Throw New TimeoutException("condition not met in time")
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Clicks Start when it is enabled, then waits until the loader has finished one more cycle.
    ''' The worker then sleeps CycleTimeout, so the feed may be rewritten before the next cycle.
    ''' </summary>
    Public Sub Cycle(ByVal form As rFactorSLMain)
        Dim before As String = form.labelCycleStopValue.Text
        If form.buttonStart.Enabled Then
            ' A refused start shows a message box: answered, it leaves the wait below to fail.
            Using box As New MessageBoxAnswer("OK")
                form.buttonStart.PerformClick()
            End Using
        End If
        WaitFor(Function() form.labelCycleStopValue.Text <> before)
    End Sub

    ''' <summary>
    ''' Clicks Stop, answers its question with Yes and waits until Start is enabled again.
    ''' </summary>
    Public Sub StopLoader(ByVal form As rFactorSLMain)
        Using box As New MessageBoxAnswer("Yes")
            form.buttonStop.PerformClick()
        End Using
        WaitFor(Function() form.buttonStart.Enabled)
    End Sub

    ''' <summary>
    ''' While it lives, clicks the named button of each message box that opens on this thread and
    ''' keeps the boxes' captions.
    ''' </summary>
    Public Class MessageBoxAnswer
        Implements IDisposable
        Public ReadOnly Captions As New List(Of String)
        Private ReadOnly Answer As String
        Private WithEvents Ticker As New System.Windows.Forms.Timer() With {.Interval = 50, .Enabled = True}

        Public Sub New(ByVal answer As String)
            Me.Answer = answer
        End Sub

        Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
            For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                If box.GetType().Name = "MessageBoxForm" And box.Visible Then
                    Captions.Add(box.Text)
                    box.Controls.OfType(Of Button).First(Function(b) b.Text = Answer).PerformClick()
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Ticker.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Starts rFactorSL.exe under Mono from the program folder, as the README's start command does.
    ''' </summary>
    Public Function StartProgram(ByVal arguments As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", "rFactorSL.exe " & arguments) With {
            .WorkingDirectory = ProgramFolder, .UseShellExecute = False})
    End Function

    ''' <summary>
    ''' Runs a bash command line and returns what it printed.
    ''' </summary>
    Public Function Run(ByVal command As String) As String
        Using shell As Process = Process.Start(New ProcessStartInfo("bash", "-c """ & command & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = shell.StandardOutput.ReadToEnd()
            shell.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    Public Function Feed() As XmlDocument
        Dim doc As New XmlDocument()
        doc.Load(FeedFile)
        Return doc
    End Function

    ''' <summary>
    ''' Sets each "path=value" under rFactorScoring (Slot[n] picks a slot) and saves the feed.
    ''' </summary>
    Public Sub SetFeed(ByVal ParamArray changes As String())
        Dim doc As XmlDocument = Feed()
        For Each change As String In changes
            Dim parts As String() = change.Split("="c)
            doc.SelectSingleNode("rFactorScoring/" & parts(0)).InnerText = parts(1)
        Next
        doc.Save(FeedFile)
    End Sub

    Public Sub Execute(ByVal sql As String)
        Using conn As New MySqlConnection(ConnString)
            conn.Open()
            Using cmd As New MySqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Each row of the query as its values joined with "|".
    ''' </summary>
    Public Function Rows(ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using conn As New MySqlConnection(ConnString)
            conn.Open()
            Using cmd As New MySqlCommand(sql, conn), reader As MySqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    result.Add(String.Join("|", values.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return result
    End Function

End Module
