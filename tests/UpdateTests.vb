'通过编译好的 Update.exe 测试各项工作：程序文件夹与 Temp 各在一个临时目录里，升级网站是本机 127.0.0.1 上的 HttpListener。
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The GUID gives each test instance its own folder tree, which Dispose deletes whole.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "UpdateTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly AppDir As String = Path.Combine(Root, "app")
    Private ReadOnly TempDir As String = Path.Combine(Root, "temp")
    ''' <summary>
    ''' While this is empty, Run starts no listener, so every request to the site fails to connect.
    ''' </summary>
    Private ReadOnly Site As New Dictionary(Of String, Byte()) '网址路径 → 内容；为空时网站不开
    ''' <summary>
    ''' The stated length is larger than the bytes actually sent. Serve then aborts the connection,
    ''' which gives a download cut short.
    ''' </summary>
    Private ReadOnly Stated As New Dictionary(Of String, Long) '网址路径 → 报出的长度，多于所发的字节
    ''' <summary>
    ''' Filled by the server thread under SyncLock; the tests read it only after Run has returned.
    ''' </summary>
    Private ReadOnly Requests As New List(Of String)
    ''' <summary>
    ''' True when the process ended on its own before Run gave up and killed it.
    ''' </summary>
    Private Exited As Boolean
    Private AfterMessages As String '消息框之后：Cancel 或 Close

    Public Sub New()
        Directory.CreateDirectory(AppDir)
        Directory.CreateDirectory(TempDir)
        ' Only the executable is copied. Its config is rewritten on every Run with a fresh port.
        File.Copy(Path.Combine(Here, "Update.exe"), Path.Combine(AppDir, "Update.exe"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Sub ServeList(Ver As String, RunExe As String, ParamArray Names() As String)
        ' For example, ServeList("2.1","MainApp.exe","Help.txt") produces
        ' <Xml><Ver>2.1</Ver><Txt>test</Txt><Files><Itme
        ' Name="Help.txt"/></Files><RunExe>MainApp.exe</RunExe></Xml>. Names go in unescaped, and
        ' the element name is written as it stands.
        Site("/Update.xml") = Text.Encoding.UTF8.GetBytes("<Xml><Ver>" & Ver & "</Ver><Txt>test</Txt><Files>" &
            String.Concat(Names.Select(Function(Name) "<Itme Name=""" & Name & """/>")) & "</Files><RunExe>" & RunExe & "</RunExe></Xml>")
    End Sub

    '以 Args 为命令行运行 Update.exe；WaitFor 出现在输出里就结束它，否则等它自己退出。返回它的输出
    Private Function Run(Args As String, Optional WaitFor As String = Nothing) As String
        ' Binding to port 0 lets the system pick a free loopback port. It is released at once so
        ' that the HttpListener can claim the same port.
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Dim Url As String = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        Probe.Stop()
        ' Host looks for the config as the exe path plus ".config", so the file must sit next to
        ' the copy in AppDir.
        File.WriteAllText(Path.Combine(AppDir, "Update.exe.config"), "<configuration><appSettings><add key=""Url"" value=""" & Url &
            """/><add key=""Updatepath"" value=""Update.xml""/></appSettings></configuration>")
        Dim Listener As Net.HttpListener = Nothing
        If Site.Count > 0 Then
            Listener = New Net.HttpListener
            Listener.Prefixes.Add(Url)
            Listener.Start()
            Dim Server As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
            Server.Start(Listener)
        End If

        ' The test assembly itself runs under mono, with the program folder as working directory;
        ' Args follow the quoted path.
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(Here, "Update.Tests.exe") & """ " & Args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDir}
        ' Makes Mono ignore letter case and accept backslashes in paths.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Sends Update.exe's downloads into TempDir, where the tests look for them.
        Info.EnvironmentVariables("Temp") = TempDir
        Info.EnvironmentVariables("UPDATE_EXE") = Path.Combine(AppDir, "Update.exe")
        Info.EnvironmentVariables("UPDATE_THEN") = AfterMessages
        Dim Lines As New Concurrent.ConcurrentQueue(Of String)
        Using Updater As Process = Process.Start(Info)
            ' Lines arrive on another thread, hence the concurrent queue. At end of stream e.Data
            ' is Nothing; it is queued too and joins as an empty line.
            AddHandler Updater.OutputDataReceived, Sub(sender, e) Lines.Enqueue(e.Data)
            Updater.BeginOutputReadLine()
            Dim Deadline As Date = Now.AddSeconds(60)
            ' Polls every 200 ms. It stops when the process exits, after 60 seconds, or when
            ' WaitFor shows up as a whole output line (the queue compares whole strings).
            Do Until Updater.WaitForExit(200) OrElse Now > Deadline OrElse (WaitFor IsNot Nothing AndAlso Lines.Contains(WaitFor))
            Loop
            Exited = Updater.HasExited
            If Not Exited Then
                Try
                    ' The process may exit between the check and Kill; the filter swallows the
                    ' exception only in that case.
                    Updater.Kill()
                Catch ex As Exception When Updater.HasExited '在此期间已自行退出
                End Try
            End If
            ' Waiting with no timeout also drains the redirected output, so Lines is complete
            ' before it is joined.
            Updater.WaitForExit()
        End Using
        ' Closing the listener makes GetContext throw, which ends the Serve thread.
        Listener?.Close()
        Return String.Join(vbLf, Lines)
    End Function

    Private Sub Serve(State As Object)
        Dim Server As Net.HttpListener = State
        Try
            Do
                Dim Context As Net.HttpListenerContext = Server.GetContext()
                Dim Name As String = Context.Request.Url.AbsolutePath
                SyncLock Requests
                    Requests.Add(Name)
                End SyncLock
                If Site.ContainsKey(Name) Then
                    ' A HEAD request gets only this length; a Stated entry replaces the real
                    ' length.
                    Context.Response.ContentLength64 = If(Stated.ContainsKey(Name), Stated(Name), Site(Name).Length)
                    If Context.Request.HttpMethod <> "HEAD" Then Context.Response.OutputStream.Write(Site(Name), 0, Site(Name).Length)
                Else
                    Context.Response.StatusCode = 404
                End If
                ' The one-second pause happens before the abort, so the client sees a body shorter
                ' than announced.
                If Stated.ContainsKey(Name) Then '停一秒再断开，断开时窗体已画完
                    Threading.Thread.Sleep(1000)
                    Context.Response.Abort()
                Else
                    Context.Response.Close()
                End If
            Loop
        Catch ex As Exception '网站已关
        End Try
    End Sub

    <Fact>
    Public Sub GuardWarnsAndAsksTheSiteForNothing()
        ServeList("2.1", "MainApp.exe", "Help.txt")
        ' With no arguments a warning appears, the process exits, and no request reaches the site.
        Assert.Contains("请从Easyintimer（轻松记）中通过‘检查更新’进行升级！", Run(""))
        Assert.True(Exited)
        Assert.Empty(Requests)
    End Sub

    <Fact>
    Public Sub UpdateInstallsTheListedFilesStartsRunExeAndExits()
        Dim MainApp As Byte() = File.ReadAllBytes(Path.Combine(Here, "MainApp.exe"))
        ServeList("2.1", "MainApp.exe", "Help.txt", "MainApp.exe")
        Site("/EasyintimerUpdate/Help.txt") = Text.Encoding.UTF8.GetBytes("help 2.1")
        ' The executable is served under ".ms", matching the name the updater requests for ".exe"
        ' files.
        Site("/EasyintimerUpdate/MainApp.ms") = MainApp
        Dim Output As String = Run("Easyintimer Update")
        Assert.True(Exited)
        Assert.Contains("/Update.xml", Requests)
        Assert.Equal("help 2.1", File.ReadAllText(Path.Combine(AppDir, "Help.txt")))
        Assert.Equal(MainApp, File.ReadAllBytes(Path.Combine(AppDir, "MainApp.exe")))
        Assert.Contains("MainApp started", Output)
        ' After installation the download folder in Temp is removed.
        Assert.False(Directory.Exists(Path.Combine(TempDir, "EasyintimerUpdate")))
    End Sub

    <Fact>
    Public Sub NamesLeadingOutOfTempOrTheProgramFolderAreNeitherWrittenNorCopied()
        ' From the download folder, "../InTemp.txt" points into Temp itself and
        ' "../../Outside.txt" into Root. The dot segments collapse in the URL, so the site serves
        ' them at /InTemp.txt and /Outside.txt.
        ServeList("2.1", "MainApp.exe", "../InTemp.txt", "../../Outside.txt", "MainApp.exe")
        Site("/InTemp.txt") = Text.Encoding.UTF8.GetBytes("in Temp, out of the program's folder")
        Site("/Outside.txt") = Text.Encoding.UTF8.GetBytes("out of Temp")
        Site("/EasyintimerUpdate/MainApp.ms") = File.ReadAllBytes(Path.Combine(Here, "MainApp.exe"))
        Assert.Contains("获取升级文件信息出错！", Run("Easyintimer Update"))
        Assert.True(Exited)
        Assert.True(File.Exists(Path.Combine(TempDir, "InTemp.txt")))
        Assert.False(File.Exists(Path.Combine(Root, "InTemp.txt")))
        Assert.False(File.Exists(Path.Combine(Root, "Outside.txt")))
    End Sub

    <Fact>
    Public Sub CancelExitsAndClosingTheWindowDeletesTheDownloadFolder()
        ' The window stays open after the message, so each round ends through AfterMessages.
        ServeList("", "MainApp.exe", "Help.txt") '空的 Ver：提示后窗体留着
        For Each Action As String In {"Cancel", "Close"}
            ' The folder is recreated before each round so that each action has a folder to
            ' delete.
            Directory.CreateDirectory(Path.Combine(TempDir, "EasyintimerUpdate"))
            AfterMessages = Action
            Run("Easyintimer Update")
            Assert.True(Exited)
        Next
        ' Checked once after the loop, so it reflects the Close round.
        Assert.False(Directory.Exists(Path.Combine(TempDir, "EasyintimerUpdate")))
    End Sub

    <Fact>
    Public Sub DraggingTheBorderlessWindowMovesIt()
        Using Form As New Update.FrmUpdate
            ' The mouse goes down at (10,10) and moves to (30,40). The window should therefore
            ' shift by (20,30), which equals the screen point of (30,40) minus (10,10).
            Dim Dragged As Drawing.Point = Form.PointToScreen(New Drawing.Point(30, 40)) - New Drawing.Size(10, 10) '按下于 (10,10)，拖到 (30,40)
            ' The OnMouse* handlers are protected, so they are invoked by reflection on Control.
            Dim Mouse = Sub(Name As String, X As Integer, Y As Integer) GetType(Control).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(Form, {New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)})
            Mouse("OnMouseDown", 10, 10)
            Mouse("OnMouseMove", 30, 40)
            Assert.Equal(Dragged, Form.Location)
            Mouse("OnMouseUp", 30, 40)
            ' After the button is released, further moves must not drag the window.
            Mouse("OnMouseMove", 60, 60)
            Assert.Equal(Dragged, Form.Location)
        End Using
    End Sub

    <Fact>
    Public Sub SiteDownOrBadListGivesItsMessageAndInstallsNothing()
        ' Passing the message as WaitFor makes Run kill the process as soon as that line is
        ' printed.
        Dim Shows = Sub(Message As String) Assert.Contains(Message, Run("Easyintimer Update", Message))
        ' The site is still empty here, so no listener runs and the list download fails.
        Shows("无法下载更新配置文件，还请确认网络是否连接！Update.xml")
        ServeList("", "MainApp.exe", "Help.txt")
        Site("/EasyintimerUpdate/Help.txt") = Text.Encoding.UTF8.GetBytes("help 2.1")
        Shows("对不起,未能获取最新版本信息!")
        ServeList("2.1", "MainApp.exe", "Help.txt")
        ' Only 8 bytes are sent against a stated 100, so the download breaks off and no partial
        ' file may remain.
        Stated("/EasyintimerUpdate/Help.txt") = 100 '连接在全部字节到达前断开
        Shows("无法下载更新配置文件，还请确认网络是否连接！EasyintimerUpdate/Help.txt")
        Assert.False(File.Exists(Path.Combine(TempDir, "EasyintimerUpdate", "Help.txt")))
        ServeList("2.1", "MainApp.exe")
        ' A list with no file entries ends the program with its own message, and nothing is
        ' installed.
        Shows("没有获取更新文件列表，程序退出!")
        Assert.False(File.Exists(Path.Combine(AppDir, "Help.txt")))
    End Sub
End Class
