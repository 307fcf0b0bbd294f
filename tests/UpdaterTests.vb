Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' Runs the updater's own Main from "/", the stand-in for drive C: that stubs/setup.sh makes,
' against the Google Drive stand-in. Tests that touch "/" run one at a time: all stand in this class.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh random folder per test instance; Dispose deletes it with everything in it, so
    ''' per-test files such as the served package go here.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The folder GoogleDrive.exe serves: a request for id X gets the file named X in this folder.
    ''' </summary>
    Private ReadOnly drive As String = Path.Combine(work, "drive")
    Private driveServer As Process
    ''' <summary>
    ''' Notes as "caption|text", filled by RunUpdater's timer and returned by it; xUnit builds a new
    ''' instance per test, so each test starts with an empty list.
    ''' </summary>
    Private ReadOnly boxes As New List(Of String)
    ''' <summary>
    ''' Tests assert whether this file exists after a run; Dispose deletes it so it does not carry
    ''' over into the next test.
    ''' </summary>
    Private ReadOnly download As String = Path.Combine(Application.StartupPath, "CMS_CENTERAL_tmp.rar")

    Public Sub New()
        ' Dispose recursively deletes every /CMS_CENTERAL* folder, so an existing install must
        ' stop the test here rather than be wiped.
        Assert.False(Directory.Exists("/CMS_CENTERAL"), "a real /CMS_CENTERAL is in the way")
        Directory.CreateDirectory(drive)
        ' Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        ' the server process can take that port.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        driveServer = Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GoogleDrive.exe"), port & " " & drive)
        ' Written on the shared Default settings, so Main, invoked later in this process, requests
        ' this URL with the id appended.
        Global.CmsInstaller2.My.MySettings.Default("DownloadUrl") = "http://127.0.0.1:" & port & "/uc?export=download&id="
        ' Waits up to 50 × 100 ms = 5 s for the server to accept connections; if it never does,
        ' the loop ends quietly and the run fails later with a download error.
        For tries As Integer = 1 To 50
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        ' The current directory is process-wide, so Main, run later on the ui thread, also starts
        ' from "/".
        Environment.CurrentDirectory = "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server loops forever, so it has to be killed.
        driveServer.Kill()
        Directory.Delete(work, True)
        File.Delete(download)
        ' Also removes backups such as /CMS_CENTERAL_bk_<digits>.
        For Each folder As String In Directory.GetDirectories("/", "CMS_CENTERAL*")
            Directory.Delete(folder, True)
        Next
    End Sub

    ' Mono's WinForms delivers the download's events to the thread of the first window only, so every run
    ' of the updater takes turns on this one thread, as the exe's single thread would run it.
    Private Shared ReadOnly uiWork As New BlockingCollection(Of Action)()

    ''' <summary>
    ''' A background thread, so it never keeps the test process alive; GetConsumingEnumerable blocks
    ''' while the queue is empty and runs jobs in the order they were added.
    ''' </summary>
    Shared Sub New()
        Dim ui As New Thread(
            Sub()
                For Each job As Action In uiWork.GetConsumingEnumerable()
                    job()
                Next
            End Sub)
        ui.IsBackground = True
        ui.Start()
    End Sub

    ' Runs Main as the exe does; closes each message box, noting "caption|text", and closes
    ' the window once closeWhen holds for it. Returns the notes once Main has returned.
    Private Function RunUpdater(ByVal closeWhen As Func(Of Form1, Boolean)) As List(Of String)
        Dim ended As New ManualResetEventSlim()
        uiWork.Add(
            Sub()
                ' A WinForms timer ticks only while messages are pumped on this thread, so it
                ' fires only while Main is running its windows here.
                Dim timer As New System.Windows.Forms.Timer() With {.Interval = 100, .Enabled = True}
                AddHandler timer.Tick,
                    Sub()
                        ' ToArray takes a snapshot, because closing a form changes OpenForms
                        ' during the loop.
                        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                            If TypeOf form IsNot Form1 Then
                                ' The caption is the form's Text and the message comes from its
                                ' private msgbox_text field, giving notes such as "Success|Update
                                ' completed successfully.".
                                boxes.Add(form.Text & "|" & CStr(form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)))
                                form.Close()
                            ElseIf closeWhen(CType(form, Form1)) Then
                                form.Close()
                            End If
                        Next
                    End Sub
                ' Blocks this thread until Main returns; its empty argument array matches a start
                ' with no arguments.
                GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
                timer.Dispose()
                ended.Set()
            End Sub)
        ' After 60 s the test fails, but the job stays on the ui thread and later runs queue
        ' behind it.
        Assert.True(ended.Wait(60000), "the updater did not end")
        Return boxes
    End Function

    Private Sub ServeUpdate()
        Dim package As String = Path.Combine(work, "package")
        Directory.CreateDirectory(Path.Combine(package, "CMS_CENTERAL"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CMS_SYSTEM.exe"), Path.Combine(package, "CMS_CENTERAL", "CMS_SYSTEM.exe"))
        File.WriteAllText(Path.Combine(package, "CMS_CENTERAL", "readme.txt"), "new")
        ' Stored under the id the updater requests; it is a ZIP with no extension, holding
        ' CMS_CENTERAL/CMS_SYSTEM.exe and a readme.txt reading "new".
        ZipFile.CreateFromDirectory(package, Path.Combine(drive, "YOUR_DRIVE_FILE_ID"))
    End Sub

    <Fact>
    Public Sub MissingUpdateLeavesTheErrorOpen()
        Dim label As String = Nothing
        RunUpdater(
            Function(form)
                label = form.Controls("Label1").Text
                ' Closing the window once an error shows is what lets Main return; otherwise
                ' RunUpdater waits out its 60 s.
                Return label.StartsWith("Error: ")
            End Function)
        Assert.Equal("Error: The remote server returned an error: (404) Not Found.", label)
        Assert.Empty(boxes)
        Assert.False(Directory.Exists("/CMS_CENTERAL"))
    End Sub

    <Fact>
    Public Sub UpdateReplacesTheInstallAndStartsIt()
        Directory.CreateDirectory("/CMS_CENTERAL")
        File.WriteAllText("/CMS_CENTERAL/old.txt", "old")
        Dim running As String = Path.Combine(work, "CMS_SYSTEM")
        ' A copy of sleep named CMS_SYSTEM gives a running process of that name; the assertion
        ' that it has exited shows the run ended it.
        File.Copy("/bin/sleep", running)
        Dim oldApp As Process = Process.Start(running, "60")
        ServeUpdate()

        ' closeWhen never holds, so Main has to end by itself after the success box.
        Assert.Equal({"Success|Update completed successfully."}, RunUpdater(Function(form) False))

        Assert.True(oldApp.HasExited)
        Dim backup As String = Assert.Single(Directory.GetDirectories("/", "CMS_CENTERAL_bk_*"))
        Assert.Matches("^/CMS_CENTERAL_bk_\d{8}_\d{6}$", backup)
        Assert.True(File.Exists(Path.Combine(backup, "old.txt")))
        Assert.Equal("new", File.ReadAllText("/CMS_CENTERAL/readme.txt"))
        Assert.False(File.Exists(download))
        ' Polls up to 100 × 100 ms = 10 s, because the new app runs in its own process after Main
        ' has returned.
        For tries As Integer = 1 To 100
            If File.Exists("/CMS_CENTERAL/started") Then Exit For
            Thread.Sleep(100)
        Next
        Assert.True(File.Exists("/CMS_CENTERAL/started"), "the new CMS_SYSTEM.exe was not started")
    End Sub

    ' A failed install is reported as a failure, not as success, and keeps a download that was not extracted.
    <Theory>
    <InlineData("WinRAR missing", "Extraction error: WinRAR not found!")>
    <InlineData("WinRAR cannot start", "Extraction error: ")>
    <InlineData("no archive", "Extraction error: WinRAR exited with code 1")>
    <InlineData("no CMS_SYSTEM.exe", "CMS_SYSTEM.exe not found after extraction.")>
    Public Sub FailedInstallIsReportedAsFailure(ByVal fault As String, ByVal reported As String)
        ' Missing: the link at WinRAR's path goes. Cannot start: the script behind it, which Mono runs, becomes an empty file.
        Dim winrar As String = If(fault = "WinRAR missing", "/C:\Program Files\WinRAR\WinRAR.exe", "/Program Files/WinRAR/WinRAR.exe")
        Dim update As String = Path.Combine(drive, "YOUR_DRIVE_FILE_ID")
        ServeUpdate()
        ' Set aside here and put back in the Finally block, so later tests find WinRAR again.
        If fault.StartsWith("WinRAR") Then File.Move(winrar, winrar & ".away")
        If fault = "WinRAR cannot start" Then File.WriteAllText(winrar, "")
        ' The served file becomes HTML rather than an archive, so extraction fails with exit code
        ' 1.
        If fault = "no archive" Then File.WriteAllText(update, "<html>error page</html>")
        If fault = "no CMS_SYSTEM.exe" Then
            ' The archive still extracts, but without CMS_SYSTEM.exe.
            Using archive As ZipArchive = ZipFile.Open(update, ZipArchiveMode.Update)
                archive.GetEntry("CMS_CENTERAL/CMS_SYSTEM.exe").Delete()
            End Using
        End If
        Try
            ' Exactly one box with an empty caption; StartsWith because the "cannot start" message
            ' continues with text not checked here.
            Assert.StartsWith("|Update failed: " & reported, Assert.Single(RunUpdater(Function(form) boxes.Count > 0)))
            ' The download stays whenever extraction failed, and is gone once extraction
            ' succeeded.
            Assert.Equal(fault <> "no CMS_SYSTEM.exe", File.Exists(download))
        Finally
            If fault.StartsWith("WinRAR") Then
                File.Delete(winrar)
                File.Move(winrar & ".away", winrar)
            End If
        End Try
    End Sub
End Class
