' Each test runs the updater as a user does: the installed version saved as CryTools saves it, the
' stand-in update server from stubs/ behind the proxy, the form shown from My.Forms, real clicks, and
' the message boxes closed and recorded by a timer. All tests share one UI thread, as the program has
' one: Mono's WindowsFormsSynchronizationContext posts to the first thread that made a control.
' The program's folder is the test host's; each test leaves it as it found it.
Public Class UpdaterTests
    Implements IDisposable
    ''' <summary>
    ''' The test host's startup folder doubles as the updater's program folder, so everything the
    ''' updater writes lands under it and Dispose cleans it from here.
    ''' </summary>
    Private ReadOnly programFolder As String = Application.StartupPath
    Private ReadOnly updateServer As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update-server")
    ''' <summary>
    ''' This is where a downloaded release is saved; StartUpdater creates its folder, and the tests
    ''' that must not download assert it stays absent.
    ''' </summary>
    Private ReadOnly releaseZip As String = Path.Combine(programFolder, "CryTools", "LastestUpdate", "Release.zip")
    ''' <summary>
    ''' This file exists only after a release has been unpacked, so its presence is the sign that an
    ''' update succeeded.
    ''' </summary>
    Private ReadOnly unpacked As String = Path.Combine(programFolder, "CryTools", "Release", "version.txt")
    ''' <summary>
    ''' Holds the texts of the message boxes in the order CloseMessageBoxes found them; tests check
    ''' both their content and their count.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that started it, so it keeps firing inside a
    ''' message box's own modal loop and can close that box.
    ''' </summary>
    Private ReadOnly closer As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Shared by every test instance, so all test bodies run one after another on a single thread.
    ''' </summary>
    Private Shared ReadOnly uiQueue As New Concurrent.BlockingCollection(Of Action)

    ''' <summary>
    ''' Runs once per class, starting the one UI thread that every test posts to.
    ''' </summary>
    Shared Sub New()
        Dim ui As New Thread(Sub()
                                 ' GetConsumingEnumerable blocks while the queue is empty, so the
                                 ' thread lives for the whole run and runs the work in the order
                                 ' it was posted.
                                 For Each work As Action In uiQueue.GetConsumingEnumerable()
                                     work()
                                 Next
                             End Sub)
        ' Being a background thread, it doesn't keep the process alive once the tests end.
        ui.IsBackground = True
        ' Forms and message boxes need a single-threaded apartment, and the apartment must be set
        ' before Start.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
    End Sub

    ''' <summary>
    ''' Clearing at construction removes leftovers from an earlier run that ended early, so each
    ''' test starts with no files present.
    ''' </summary>
    Public Sub New()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The existence check is needed because Directory.Delete throws on a missing folder,
        ' whereas File.Delete does nothing for a missing file.
        If Directory.Exists(Path.Combine(programFolder, "CryTools")) Then Directory.Delete(Path.Combine(programFolder, "CryTools"), True)
        File.Delete(Path.Combine(programFolder, "CryTools-ReleaseNotes.txt"))
    End Sub

    <Fact>
    Public Sub StartDownloadsUpdateTxt()
        OnUiThread(Sub()
                       Dim enabledWhileDownloading As Boolean = True
                       ' Load fires during StartUpdater's Show, while update.txt is being fetched;
                       ' the variable starts True, so the assert also fails if the handler never
                       ' runs.
                       AddHandler Global.WindowsApplication1.My.Forms.mainForm.Load, Sub(sender, e) enabledWhileDownloading = DirectCast(sender, mainForm).btnstartupdate.Enabled
                       Dim form As mainForm = StartUpdater("1.6", updateServer)
                       Assert.False(enabledWhileDownloading)
                       Assert.Equal(File.ReadAllText(Path.Combine(updateServer, "CryToolsRelease", "update.txt")), File.ReadAllText(Path.Combine(programFolder, "CryTools", "update.txt")))
                       Assert.Equal("", form.Label4update.Text)
                       Assert.True(form.btnstartupdate.Enabled)
                   End Sub)
    End Sub

    <Fact>
    Public Sub MissingUpdateTxtLeavesStartUpdateOff()
        OnUiThread(Sub()
                       ' Any folder that lacks update.txt makes the server answer 404 to the first
                       ' request.
                       Dim form As mainForm = StartUpdater("1.6", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "serves-nothing"))
                       ' Assert.Single fails on zero boxes as well as on two or more, so exactly
                       ' one error box must appear.
                       Assert.StartsWith("An error occurred while downloading file.", Assert.Single(messages))
                       Assert.False(form.btnstartupdate.Enabled)
                   End Sub)
    End Sub

    ' "" is a first run: no version saved.
    <Theory, InlineData("1.2"), InlineData("")>
    Public Sub UpdateUnpacksReleaseAndEnds(ByVal savedVersion As String)
        OnUiThread(Sub()
                       Dim form As mainForm = StartUpdater(savedVersion, updateServer)
                       form.btnstartupdate.PerformClick()
                       ' WaitUntil pumps messages, which lets the download finish and the timer
                       ' close the restart box, after which the form disposes itself.
                       WaitUntil(Function() form.IsDisposed)
                       Assert.Equal({"Please Click OK and restart CryTools"}, messages)
                       Assert.True(form.IsDisposed)
                       Assert.True(File.Exists(unpacked))
                       Assert.True(File.Exists(Path.Combine(programFolder, "CryTools-ReleaseNotes.txt")))
                   End Sub)
    End Sub

    <Fact>
    Public Sub UpdateFromServerSendingNoLengthUnpacksRelease()
        OnUiThread(Sub()
                       Dim form As mainForm = StartUpdater("1.2", updateServer)
                       ' Port 0 lets the system pick a free port, and only one connection is
                       ' accepted; the answer is HTTP/1.0 with no Content-Length, so the body ends
                       ' when the socket closes.
                       Dim noLength As New TcpListener(IPAddress.Loopback, 0)
                       noLength.Start()
                       noLength.BeginAcceptTcpClient(Sub(accepted)
                                                         Using client As TcpClient = noLength.EndAcceptTcpClient(accepted)
                                                             Dim reader As New StreamReader(client.GetStream())
                                                             Do While reader.ReadLine() <> ""
                                                             Loop
                                                             Dim answer() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & vbCrLf).Concat(File.ReadAllBytes(Path.Combine(updateServer, "CryToolsRelease", "New", "Release.zip"))).ToArray()
                                                             client.GetStream().Write(answer, 0, answer.Length)
                                                         End Using
                                                     End Sub, Nothing)
                       ' The proxy is switched after StartUpdater, so update.txt came from the
                       ' regular server and only the release download reaches this listener.
                       WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(noLength.LocalEndpoint, IPEndPoint).Port)
                       form.btnstartupdate.PerformClick()
                       WaitUntil(Function() form.IsDisposed)
                       Assert.True(File.Exists(unpacked))
                   End Sub)
    End Sub

    <Fact>
    Public Sub RollbackUnpacksRelease()
        OnUiThread(Sub()
                       Dim form As mainForm = StartUpdater("1.9", updateServer)
                       form.btnstartupdate.PerformClick()
                       ' This is checked straight after the click, before any pumping, so the
                       ' label must be set within the click itself when the saved 1.9 is above the
                       ' served version.
                       Assert.Equal("Please wait, downloading rollback...", form.Label1update.Text)
                       WaitUntil(Function() form.IsDisposed)
                       Assert.True(File.Exists(unpacked))
                   End Sub)
    End Sub

    <Fact>
    Public Sub SameVersionNeedsNoUpdate()
        OnUiThread(Sub()
                       Dim form As mainForm = StartUpdater("1.6", updateServer)
                       form.btnstartupdate.PerformClick()
                       WaitUntil(Function() form.IsDisposed)
                       Assert.Equal({"No update required or available"}, messages)
                       Assert.True(form.IsDisposed)
                       ' With no version difference, nothing should have been downloaded.
                       Assert.False(File.Exists(releaseZip))
                   End Sub)
    End Sub

    <Fact>
    Public Sub MissingReleaseShowsErrorOnce()
        OnUiThread(Sub()
                       ' This folder has update.txt but no New\Release.zip, so the release request
                       ' gets a 404; the overwrite flag lets a rerun copy into the folder left
                       ' from before.
                       Dim served As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "no-release")
                       Directory.CreateDirectory(Path.Combine(served, "CryToolsRelease"))
                       File.Copy(Path.Combine(updateServer, "CryToolsRelease", "update.txt"), Path.Combine(served, "CryToolsRelease", "update.txt"), True)
                       Dim form As mainForm = StartUpdater("1.2", served)
                       form.btnstartupdate.PerformClick()
                       ' The form stays open on error, so the test waits on the worker rather than
                       ' on disposal.
                       WaitUntil(Function() Not form.BackgroundWorker1.IsBusy)
                       Assert.Single(messages)
                       Assert.StartsWith("An error occurred while downloading file.", messages(0))
                       Assert.False(File.Exists(unpacked))
                       Assert.True(form.btnstartupdate.Enabled)
                   End Sub)
    End Sub

    <Fact>
    Public Sub CorruptReleaseShowsError()
        OnUiThread(Sub()
                       Dim served As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "corrupt-release")
                       Directory.CreateDirectory(Path.Combine(served, "CryToolsRelease", "New"))
                       File.Copy(Path.Combine(updateServer, "CryToolsRelease", "update.txt"), Path.Combine(served, "CryToolsRelease", "update.txt"), True)
                       ' Plain text makes the download succeed but the unpack fail.
                       File.WriteAllText(Path.Combine(served, "CryToolsRelease", "New", "Release.zip"), "not a zip archive")
                       Dim form As mainForm = StartUpdater("1.2", served)
                       form.btnstartupdate.PerformClick()
                       WaitUntil(Function() Not form.BackgroundWorker1.IsBusy)
                       Assert.StartsWith("An error occurred while unpacking the update.", Assert.Single(messages))
                       Assert.False(File.Exists(unpacked))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CancelLeavesNoRelease()
        OnUiThread(Sub()
                       Dim form As mainForm = StartUpdater("1.2", updateServer)
                       ' Cancelling once progress text appears drops the connection mid-download;
                       ' the server swallows the resulting IOException and keeps serving.
                       AddHandler form.Label4update.TextChanged, Sub() If form.Label4update.Text.StartsWith("Downloaded") Then form.btnCancel.PerformClick()
                       form.btnstartupdate.PerformClick()
                       WaitUntil(Function() Not form.BackgroundWorker1.IsBusy)
                       Assert.False(File.Exists(releaseZip))
                       Assert.False(File.Exists(unpacked))
                       Assert.True(form.btnstartupdate.Enabled)
                   End Sub)
    End Sub

    ' Serves the folder on a free local port, records the installed version, lays out CryTools\LastestUpdate
    ' as CryTools does, and shows the form until it has downloaded update.txt.
    Private Function StartUpdater(ByVal version As String, ByVal served As String) As mainForm
        ' Each call starts a fresh listener and server thread that are never stopped; being
        ' background threads, they end with the process.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server As New Thread(Sub() Global.UpdateServer.UpdateServer.Serve(listener, served))
        server.IsBackground = True
        server.Start()
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        SaveSetting("CryTools", "ConfigPaths", "Version", version)
        ' The setting is saved first so that DeleteSetting has a key to remove, leaving no saved
        ' version at all.
        If version = "" Then DeleteSetting("CryTools", "ConfigPaths", "Version")
        Directory.CreateDirectory(Path.GetDirectoryName(releaseZip))
        closer.Interval = 50
        ' Each test instance calls StartUpdater once and has its own closer, so the handler isn't
        ' attached twice.
        AddHandler closer.Tick, AddressOf CloseMessageBoxes
        closer.Start()
        ' This is the default instance; OnUiThread clears it after each test so the next access
        ' builds a new form.
        Dim form As mainForm = Global.WindowsApplication1.My.Forms.mainForm
        form.Show()
        ' Loading the form starts the update.txt download, and the form is returned only once it
        ' has finished.
        WaitUntil(Function() Not form.BackgroundWorker1.IsBusy)
        Return form
    End Function

    ''' <summary>
    ''' Close is posted rather than run, so a box can still be open on the next 50 ms tick; this
    ''' list keeps its text from being recorded twice.
    ''' </summary>
    Private ReadOnly closing As New List(Of Form)

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        ' The loop works on a snapshot because closing forms changes Application.OpenForms.
        For Each box As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            If box.GetType().Name = "MessageBoxForm" AndAlso Not closing.Contains(box) Then
                closing.Add(box)
                ' The class name and the private msgbox_text field belong to the message box
                ' implementation in use; if either changes, boxes are never recognised or the
                ' reflection call fails.
                messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                ' Posting the close lets this tick return first; the box then closes from inside
                ' its own modal loop.
                box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
            End If
        Next
    End Sub

    Private Shared Sub WaitUntil(ByVal condition As Func(Of Boolean))
        Dim waited As Stopwatch = Stopwatch.StartNew()
        ' After 30 seconds it returns silently, leaving the following assertions to report the
        ' failure.
        Do Until condition() OrElse waited.Elapsed.TotalSeconds > 30
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    Private Sub OnUiThread(ByVal test As Action)
        Dim failure As Exception = Nothing
        Dim finished As New ManualResetEvent(False)
        ' Cleanup runs on the UI thread whether the test passed or threw.
        uiQueue.Add(Sub()
                        Try
                            test()
                        Catch ex As Exception
                            failure = ex
                        Finally
                            ' Disposing the timer here stops it even when the test failed before
                            ' finishing.
                            closer.Dispose()
                            Global.WindowsApplication1.My.Forms.mainForm = Nothing
                            ' Nothing signals that no update is pending, as in a new process, so
                            ' the next test starts clean.
                            Global.WindowsApplication1.Module1.done = Nothing ' as in a new process: no update pending
                            finished.Set()
                        End Try
                    End Sub)
        ' The caller blocks until the UI thread has finished this test.
        finished.WaitOne()
        ' Rethrowing through ExceptionDispatchInfo keeps the original stack trace in the test
        ' report.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub
End Class
