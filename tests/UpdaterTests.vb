Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Forms
Imports RoaUpWindowsApplication1
Imports Xunit

' Starts the update server stand-in on a copy of its folder and points the updater at it,
' with the same settings as the start command.
Public Class StandIns
    Implements IDisposable

    Public ReadOnly Www As String = Path.Combine(Sources(), "..", "stubs", "UpdateServer", "www")
    Public ReadOnly List As String = File.ReadAllText(Path.Combine(Www, "webtool", "mobRoaAutoWink2_Alert.html"))
    ''' <summary>
    ''' A new temporary folder for each fixture instance, so that Serve can overwrite the served
    ''' list without touching the files beside the sources.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "RoaUpdate.Tests." & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process

    Public Sub New()
        FileIO.FileSystem.CopyDirectory(Www, Root)
        ' Binding to port 0 lets the system choose a free port; the probe is stopped so that
        ' UpdateServer.exe can take the same port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Server = Process.Start(New ProcessStartInfo(Path.Combine(GetAppPath(), "UpdateServer.exe"), port & " """ & Root & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The server prints its first line only after its listener has started, so waiting for
        ' that line ensures no test asks for a page before the port is listening.
        Server.StandardOutput.ReadLine()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
    End Sub

    ''' <summary>
    ''' CallerFilePath makes the compiler fill in the path of this source file, and Sources returns
    ''' that file's folder.
    ''' </summary>
    Private Shared Function Sources(<CallerFilePath> Optional ByVal file As String = "") As String
        Return Path.GetDirectoryName(file)
    End Function

    ''' <summary>
    ''' The server runs until it is killed, so it is stopped before its folder is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Directory.Delete(Root, True)
    End Sub
End Class

' Each test runs modCommon.Main as the program starts, and works Form1 the way a person clicks it.
' All runs share one UI thread: Mono's WinForms posts Application.Exit's quit message to the first one.
' An exception on that thread fails the test that waits on it.
Public Class UpdaterTests
    Implements IClassFixture(Of StandIns)

    ''' <summary>
    ''' Program starts wait here and are run one after another on the single UI thread, so a run
    ''' begins only after the previous Main has returned.
    ''' </summary>
    Private Shared ReadOnly Runs As New Concurrent.BlockingCollection(Of Action)
    ''' <summary>
    ''' This is not ReadOnly because each test's constructor replaces it, so an exception left from
    ''' an earlier test cannot fail a later one.
    ''' </summary>
    Private Shared Errors As New Concurrent.ConcurrentQueue(Of Exception)
    ''' <summary>
    ''' Shared fields are set up in the order they are declared, so Runs and Errors must come before
    ''' this line, because the thread it starts reads both of them.
    ''' </summary>
    Private Shared ReadOnly UiThread As Thread = StartUiThread()
    Private ReadOnly StandIns As StandIns
    ''' <summary>
    ''' The tests look in this folder for downloaded files and for the tool's log, and the fixture
    ''' starts UpdateServer.exe from it.
    ''' </summary>
    Private ReadOnly Folder As String = GetAppPath()
    ''' <summary>
    ''' This event is set on the UI thread once Main has returned, and Start resets it before each
    ''' run.
    ''' </summary>
    Private ReadOnly Ended As New ManualResetEventSlim

    Public Sub New(ByVal standIns As StandIns)
        Me.StandIns = standIns
        Errors = New Concurrent.ConcurrentQueue(Of Exception)
        ' RoaAutoWink.exe, .dat and .log are removed first, so the updater finds no local tool and
        ' asks its warning question, and any log found later was written during this test.
        For Each file In Directory.GetFiles(Folder, "RoaAutoWink.*")
            IO.File.Delete(file)
        Next
        ' The fixture, and with it the served folder, is shared by every test in the class, so the
        ' default list is written back before each test.
        Serve(standIns.List)
    End Sub

    <Fact>
    Public Sub Start_ShowsForm1_AndCloseEndsTheProgram()
        Start()
        Dim form = Shown()
        Assert.Equal("RoaUpdate", OnUi(form, Function() form.Text))
        Assert.Equal("0%", OnUi(form, Function() form.lblゲージ.Text))
        Assert.Equal("", OnUi(form, Function() form.lbl作業メッセージ.Text))
        Assert.Equal(form.ProgressBar1.Minimum, OnUi(form, Function() form.ProgressBar1.Value))
        Assert.Equal("アップデート", OnUi(form, Function() form.cmd実行停止.Text))
        Close(form)
        Assert.True(form.IsDisposed)
        ' WaitOne(0) succeeds only if no other thread holds the mutex, so this shows the ended
        ' program let go of it.
        Using mutex As New Mutex(False, "RoaAutoWink")
            Assert.True(mutex.WaitOne(0), "the mutex was not released")
            mutex.ReleaseMutex()
        End Using
    End Sub

    <Fact>
    Public Sub Start_WhileTheMutexIsHeld_RefusesOrWaitsWithAnArgument()
        ' The test thread owns the mutex, so the program cannot take it. ReleaseMutex below has to
        ' be called from this same thread.
        Using held As New Mutex(True, "RoaAutoWink")
            Start()
            Assert.Equal("多重起動はできません。", Answer(NextBox(), True))
            Assert.True(WaitFor(Function() Ended.IsSet))
            Assert.Null(gfrm)

            ' With the argument "RoaAutoWink" the program shows no box. After a second it has
            ' still shown no form, and Form1 appears only once the mutex is released.
            Start("RoaAutoWink")
            Thread.Sleep(1000)
            Assert.Null(gfrm)
            held.ReleaseMutex()
            Close(Shown())
        End Using
    End Sub

    <Fact>
    Public Sub Update_DownloadsBothFiles_AndLaunchStartsTheTool()
        Start()
        Dim form = Shown()
        Click(form.cmd実行停止)
        ' RoaAutoWink.exe was deleted in the constructor, so the run stops to warn about it. Yes
        ' lets the run go on.
        Dim box = NextBox()
        Assert.Equal("キャンセル", OnUi(form, Function() form.cmd実行停止.Text))
        Assert.StartsWith("アップデートファイル：RoaAutoWink.exeが見つかりませんでした。", Answer(box, True))
        Finished(form)
        Assert.Equal("100% ", OnUi(form, Function() form.lblゲージ.Text))
        Assert.True(OnUi(form, Function() form.cmdソフトを立ち上げる.Visible))
        ' Both files must match the ones served from winktest byte for byte.
        For Each name In {"RoaAutoWink.exe", "RoaAutoWink.dat"}
            Assert.Equal(IO.File.ReadAllBytes(Path.Combine(StandIns.Root, "winktest", name)), IO.File.ReadAllBytes(Path.Combine(Folder, name)))
        Next

        ' The list may come with CRLF line ends and a line break after its last line.
        IO.File.Delete(Path.Combine(Folder, "RoaAutoWink.dat"))
        Serve(StandIns.List.Replace(vbLf, vbCrLf) & vbCrLf)
        ' RoaAutoWink.exe exists after the first run, so this second run asks nothing, and no box
        ' is answered before Finished.
        Click(form.cmd実行停止)
        Finished(form)
        Assert.True(IO.File.Exists(Path.Combine(Folder, "RoaAutoWink.dat")))

        Click(form.cmdソフトを立ち上げる)
        Assert.True(WaitFor(Function() Ended.IsSet), "the updater did not close")
        Assert.True(WaitFor(Function() IO.File.Exists(Path.Combine(Folder, "RoaAutoWink.log"))), "the tool was not started")
    End Sub

    <Fact>
    Public Sub Update_StopsOnANameOutsideTheFolder_AndOnNoToTheWarning()
        Start()
        Dim form = Shown()
        ' The list has lines of the form "update2 | name | description<BR>". Here the name leads
        ' out of the folder and must stop the run before anything is written.
        Serve("update2 | ..\x.txt | outside<BR>" & vbLf)
        Click(form.cmd実行停止)
        Finished(form)
        Assert.Equal("エラー終了しました。" & vbCrLf & "アップデートファイル名が不正です：..\x.txt", OnUi(form, Function() form.lbl作業メッセージ.Text))
        Assert.False(IO.File.Exists(Path.Combine(Folder, "..", "x.txt")))

        Serve(StandIns.List)
        Click(form.cmd実行停止)
        ' Answering No to the missing-exe warning ends the run with an error, before
        ' RoaAutoWink.dat is fetched.
        Answer(NextBox(), False)
        Finished(form)
        Assert.Equal("エラー終了しました。" & vbCrLf & "アップデートファイル：RoaAutoWink.exeが見つかりませんでした。", OnUi(form, Function() form.lbl作業メッセージ.Text))
        Assert.False(IO.File.Exists(Path.Combine(Folder, "RoaAutoWink.dat")))
        Close(form)
    End Sub

    <Fact>
    Public Sub Cancel_StopsTheRunAtItsNextStep()
        Start()
        Dim form = Shown()
        Click(form.cmd実行停止)
        ' While a run is going the same button reads キャンセル, so the second click cancels.
        Click(form.cmd実行停止)
        Assert.True(WaitFor(Function() OnUi(form, Function() form.lbl作業メッセージ.Text).StartsWith("キャンセルボタンが押されました。")))
        Assert.Equal("実行", OnUi(form, Function() form.cmd実行停止.Text))
        Assert.False(IO.File.Exists(Path.Combine(Folder, "RoaAutoWink.dat")))
        Close(form)
    End Sub

    <Fact>
    Public Sub Launch_WithoutTheTool_SaysSoAndStays()
        ' This list holds only the data file, so RoaAutoWink.exe is never downloaded and launching
        ' has nothing to start.
        Serve("update2 | RoaAutoWink.dat | RoaAutoWink data<BR>" & vbLf)
        Start()
        Dim form = Shown()
        Click(form.cmd実行停止)
        Finished(form)
        Dim launch = Click(form.cmdソフトを立ち上げる)
        Assert.Equal("RoaAutoWink.exe が見つかりません。開くのに失敗しました。", Answer(NextBox(), True))
        ' The handler returns only after its box is closed, so a completed click shows that the
        ' box was dismissed and the form was kept.
        Assert.True(WaitFor(Function() launch.IsCompleted), "the message box did not return")
        Assert.True(OnUi(form, Function() form.Visible))
        Close(form)
    End Sub

    ''' <summary>
    ''' The server reads the file again on each request, so the updater's next fetch gets this text.
    ''' </summary>
    Private Sub Serve(ByVal list As String)
        IO.File.WriteAllText(Path.Combine(StandIns.Root, "webtool", "mobRoaAutoWink2_Alert.html"), list)
    End Sub

    ''' <summary>
    ''' WinForms needs an STA thread. Being a background thread, it does not keep the test process
    ''' alive after the last test. ThreadException collects exceptions that escape handlers during a
    ''' run's message loop.
    ''' </summary>
    Private Shared Function StartUiThread() As Thread
        Dim ui As New Thread(Sub()
                                 AddHandler Application.ThreadException, Sub(sender, e) Errors.Enqueue(e.Exception)
                                 For Each run In Runs.GetConsumingEnumerable()
                                     run()
                                 Next
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Return ui
    End Function

    Private Sub Start(ParamArray args() As String)
        ' gfrm is cleared so that Shown waits for this run's form and not the previous run's.
        gfrm = Nothing
        Ended.Reset()
        Runs.Add(Sub()
                     Main(args)
                     Ended.Set()
                 End Sub)
    End Sub

    Private Shared Function Shown() As Form1
        ' Any label text other than "＿" is taken as the sign that the form's load code has run.
        Assert.True(WaitFor(Function() gfrm IsNot Nothing AndAlso gfrm.Visible AndAlso gfrm.lbl作業メッセージ.Text <> "＿"), "Form1 was not shown and loaded")
        Return gfrm
    End Function

    ' Presses a button as a click does: the handler runs on the form's own thread, and what it throws
    ' is an exception on that thread. The result tells when the handler has returned.
    Private Shared Function Click(ByVal button As Button) As IAsyncResult
        ' BeginInvoke does not block the test thread, because a handler may open a modal box that
        ' the test must still answer. What the handler throws is queued for WaitFor.
        Return button.BeginInvoke(New MethodInvoker(Sub()
                                                        Try
                                                            button.PerformClick()
                                                        Catch ex As Exception
                                                            Errors.Enqueue(ex)
                                                        End Try
                                                    End Sub))
    End Function

    Private Sub Close(ByVal form As Form1)
        Click(form.cmd閉じる)
        Assert.True(WaitFor(Function() Ended.IsSet), "the program did not end")
    End Sub

    Private Shared Sub Finished(ByVal form As Form1)
        Assert.True(WaitFor(Function() OnUi(form, Function() form.cmd実行停止.Text) = "実行"), "the run did not end")
    End Sub

    Private Shared Function OnUi(Of T)(ByVal form As Form, ByVal value As Func(Of T)) As T
        ' Invoke runs the read on the form's thread and returns the result as Object, which is
        ' cast back to T.
        Return CType(form.Invoke(value), T)
    End Function

    Private Shared Function NextBox() As Form
        Dim box As Form = Nothing
        Assert.True(WaitFor(Function()
                                ' Mono's message box form is found by its type name. Requiring it
                                ' to be visible and to have an AcceptButton waits until it is
                                ' ready to be clicked.
                                box = Application.OpenForms.OfType(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.AcceptButton IsNot Nothing)
                                Return box IsNot Nothing
                            End Function), "no message box")
        Return box
    End Function

    ' Answers a message box with its first button (Yes, OK) or with No, and returns its text.
    Private Shared Function Answer(ByVal box As Form, ByVal first As Boolean) As String
        ' The text is read from a private field of Mono's box by reflection, before the click
        ' closes the box.
        Dim text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        Click(CType(If(first, box.AcceptButton, box.CancelButton), Button))
        Return text
    End Function

    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        ' The wait polls every 50 milliseconds for up to 30 seconds. The check on Errors at each
        ' poll fails the test as soon as the UI thread has thrown, instead of letting it time out.
        ' False is returned so the caller's Assert.True can report its own message.
        Dim limit = Date.Now.AddSeconds(30)
        Do Until condition()
            Assert.Empty(Errors)
            If Date.Now > limit Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function
End Class
