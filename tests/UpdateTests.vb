Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports 关联网页弹窗屏蔽工具

' The update window and the power module as the program and its callers reach them, under mono with a display.
' The runner sits beside the program, so Application.StartupPath is the program's folder.
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' The program's folder; set.ini, iniPath and every downloaded file are expected to land here.
    ''' </summary>
    Private ReadOnly dir As String = Application.StartupPath
    ''' <summary>
    ''' Maps a request path such as "/a.txt" to the body the server sends; a path not in it gets a
    ''' 404.
    ''' </summary>
    Private ReadOnly served As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Each request path in arrival order, added under a lock from the server thread.
    ''' </summary>
    Private ReadOnly asked As New List(Of String)
    Private ReadOnly cut As New List(Of String) ' paths whose body ends a byte short of its length
    ''' <summary>
    ''' Dispose closes it, which makes the worker's blocked GetContext throw and so ends the server
    ''' loop.
    ''' </summary>
    Private ReadOnly listener As New HttpListener

    ' Serves the files of served on 127.0.0.1 and gives its url
    Private Function Serve() As String
        ' Port 0 lets the system pick a free port; it is released at once so HttpListener can bind
        ' the same number.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim url = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim worker As New Thread(
            Sub()
                Try
                    While True
                        ' Blocks until a request arrives; the empty Catch below turns the
                        ' exception from closing the listener into a quiet thread exit.
                        Dim c = listener.GetContext()
                        SyncLock asked
                            asked.Add(c.Request.Url.AbsolutePath)
                        End SyncLock
                        Dim data As Byte() = Nothing
                        If served.TryGetValue(c.Request.Url.AbsolutePath, data) Then
                            ' A cut path announces one byte more than it writes: cut.txt holds 2
                            ' bytes but says 3, so the client sees the body end early.
                            c.Response.ContentLength64 = data.Length + If(cut.Contains(c.Request.Url.AbsolutePath), 1, 0)
                            ' Each response closes its connection, so no request waits on a reused
                            ' socket.
                            c.Response.KeepAlive = False
                            c.Response.OutputStream.Write(data, 0, data.Length)
                        Else
                            c.Response.StatusCode = 404
                        End If
                        c.Response.Close()
                    End While
                Catch
                End Try
            End Sub) With {.IsBackground = True}
        worker.Start()
        Return url
    End Function

    Private Sub Server(version As String, ParamArray files As String())
        Dim list = String.Concat(files.Select(Function(f) "<file>" & f & "</file>"))
        served("/copyright.xml") = Text.Encoding.UTF8.GetBytes("<UPDATE><copyright>" & version & "</copyright><filelist>" & list & "</filelist></UPDATE>")
    End Sub

    Private Sub Settings(ParamArray lines As String())
        ' Overwrites set.ini in the program folder, which Shown's Load then reads, so call it
        ' before Shown.
        File.WriteAllLines(Path.Combine(dir, "set.ini"), lines)
    End Sub

    ' The window as the program shows it: its Load reads set.ini
    Private Shared Function Shown() As systemupdate
        Dim form As New systemupdate
        form.Show()
        Return form
    End Function

    ' Clicks 检查更新, closing each message box it shows; gives their texts
    Private Shared Function Click(form As systemupdate) As List(Of String)
        Dim said As New List(Of String)
        ' Message boxes are modal, so the timer still ticks in their message loop and closes any
        ' form that is not the update window, first reading its private msgbox_text.
        Using closer As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler closer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) Not TypeOf f Is systemupdate).ToList()
                        said.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                        box.Close()
                    Next
                End Sub
            closer.Start()
            ' PerformClick returns only after the click handler and any boxes it raised are done,
            ' so said is complete before the timer is disposed.
            form.Button1.PerformClick()
        End Using
        Return said
    End Function

    ' Ends the program that an update starts again; false when none was started
    Private Shared Function KillRestarted() As Boolean
        ' Polls up to 50 times at 100 ms, about five seconds, for the restarted program to appear.
        For tries = 1 To 50
            For Each p In Process.GetProcesses()
                Try
                    ' Reads the Linux /proc command line; processes that exit or cannot be read
                    ' throw and are skipped.
                    If File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("关联网页弹窗屏蔽工具.exe") Then
                        p.Kill()
                        p.WaitForExit()
                        Return True
                    End If
                Catch
                End Try
            Next
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

    <Fact>
    Public Sub StartReadsSystemSettings()
        Settings("[SYSTEM]", "set1=on", "set9=9", "copyright=1.0")
        Using form = Shown()
            Assert.Equal("1.0", power.copyright)
            Assert.Equal("on", power.set1)
            Assert.Equal("9", power.set9)
        End Using
    End Sub

    <Fact>
    Public Sub IniValuesAreReadBackBySectionAndKey()
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        ' The test expects this backslash path to reach the same file that Path.Combine(folder,
        ' "t.ini") names.
        Dim ini = folder & "\t.ini"
        Try
            power.WriteINI("A", "k", "1", ini)
            power.WriteINI("A", "j", "2", ini)
            power.WriteINI("B", "k", "3", ini)
            ' Section and key are looked up without regard to case, and a missing key gives the
            ' default.
            Assert.Equal("1", power.GetINI("a", "K", "", ini))
            Assert.Equal("3", power.GetINI("B", "k", "", ini))
            Assert.Equal("none", power.GetINI("A", "m", "none", ini))
            power.WriteINI("A", "k", "new", ini)
            Assert.Equal("new", power.GetINI("A", "k", "", ini))
            ' Rewriting k keeps it in its place; sections and keys stay in the order first
            ' written.
            Assert.Equal({"[A]", "k=new", "j=2", "[B]", "k=3"}, File.ReadAllLines(Path.Combine(folder, "t.ini")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub NewerVersionDownloadsEveryListedFileAndRestarts()
        served("/a.txt") = {1, 2, 3}
        ' 5000 bytes whose values cycle 0 to 250, large enough to arrive in more than one read.
        served("/b.bin") = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Server("1.1", "a.txt", "b.bin")
        Settings("[SYSTEM]", "copyright=1.0", "[UPDATE]", "url=" & Serve())
        Using form = Shown()
            Dim said = Click(form)
            ' A finished update starts the program again; that new process is found and ended
            ' here.
            Assert.True(KillRestarted())
            Assert.Contains("更新完毕", said.Single())
            Assert.Equal(served("/a.txt"), File.ReadAllBytes(Path.Combine(dir, "a.txt")))
            Assert.Equal(served("/b.bin"), File.ReadAllBytes(Path.Combine(dir, "b.bin")))
            Assert.Equal("1.1", power.GetINI("SYSTEM", "copyright", "", power.iniPath))
            ' ProgressBar1 counts files, 2 here, and ProgressBar2 ends at the byte count of the
            ' last file, 5000.
            Assert.Equal(2, form.ProgressBar1.Value)
            Assert.Equal(5000, form.ProgressBar2.Value)
        End Using
    End Sub

    <Fact>
    Public Sub SameVersionNeedsNoUpdate()
        served("/a.txt") = {1}
        Server("1.0", "a.txt")
        Settings("[SYSTEM]", "copyright=1.0", "[UPDATE]", "url=" & Serve())
        Using form = Shown()
            Assert.Equal("不需要更新！", Click(form).Single())
            Assert.True(form.IsDisposed)
        End Using
        ' With equal versions only the version file is fetched.
        Assert.Equal({"/copyright.xml"}, asked)
    End Sub

    <Fact>
    Public Sub FailedUpdateTellsWhyAndWritesNothingOutside()
        ' An empty url fails before any request, with a message that mentions URI.
        Settings("[SYSTEM]", "copyright=1.0", "[UPDATE]", "url=")
        Using form = Shown()
            Assert.Contains("URI", Click(form).Single())
        End Using
        served("/escape.txt") = {1}
        ' A listed name with ../ points outside the program folder; the update is expected to
        ' refuse it by name and write nothing there.
        Server("1.1", "../escape.txt")
        Settings("[SYSTEM]", "copyright=1.0", "[UPDATE]", "url=" & Serve())
        Using form = Shown()
            Assert.Contains("escape.txt", Click(form).Single())
        End Using
        served("/cut.txt") = {1, 2}
        cut.Add("/cut.txt")
        ' set.ini and the running listener from the step above are reused, so the url still
        ' reaches this server.
        Server("1.1", "cut.txt")
        Using form = Shown()
            Assert.Contains("cut.txt", Click(form).Single())
        End Using
        Assert.False(File.Exists(Path.Combine(dir, "..", "escape.txt")))
        ' After all three failures the stored version is still the old one.
        Assert.Equal("1.0", power.GetINI("SYSTEM", "copyright", "", power.iniPath))
    End Sub

    <Fact>
    Public Sub DownFileWithoutBarFetchesByteForByte()
        served("/c.bin") = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 7)).ToArray()
        Dim target = Path.Combine(dir, "c.bin")
        ' Fetches without a progress bar; the file must match the served bytes exactly.
        power.DownFile(Serve() & "c.bin", target)
        Assert.Equal(served("/c.bin"), File.ReadAllBytes(target))
    End Sub
End Class
