Option Compare Text
Imports System.Xml
Imports System.IO

Public Class FrmUpdate
#Region "声明变量/窗体移动/窗体绘制"
    ''' <summary>
    ''' Dragging state: MouseDown sets the flag, MouseUp or MouseLeave clears it, and MouseMove only
    ''' repositions the form while it is true.
    ''' </summary>
    Dim blnDragging As Boolean = False '变量定义把他值赋为假  
    Dim OriginalLocation As Point
    Dim MoveToPoint As Point
    ''' <summary>
    ''' Draws a dark gray border around a fixed 405 by 286 area, so the outline only traces the
    ''' form's edge when the client area has that size.
    ''' </summary>
    Private Sub FrmUpdate_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim G As Graphics = e.Graphics
        Dim pen As New Pen(Color.DarkGray, 0.5) '重新申明pen，不然不会出现边线  
        G.DrawLine(pen, 0, 0, 0, 286)
        G.DrawLine(pen, 0, 0, 405, 0)
        G.DrawLine(pen, 0, 286, 405, 286)
        G.DrawLine(pen, 405, 0, 405, 286)
        pen.Dispose()
    End Sub

    Private Sub FrmUpdate_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        blnDragging = True '判定鼠标左键正处于按下状态  
        ' Stores where the cursor grabbed the form, in client coordinates, for example (30, 10)
        ' when pressed 30 pixels from the left edge.
        OriginalLocation = New Point(e.X, e.Y) '获取窗体未移动前所处的位置  
    End Sub

    Private Sub FrmUpdate_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If blnDragging Then
            ' Worked example: with a grab point of (30, 10) and the current client point mapping
            ' to screen (530, 310), the form moves to (500, 300), so the grabbed spot stays under
            ' the cursor.
            MoveToPoint = New Point(e.X, e.Y) '鼠标坐标  
            '窗体适时移动后所处的位置=当前鼠标所处的位置-当前窗体中鼠标所处的位置.  
            Me.Location = Me.PointToScreen(MoveToPoint) - OriginalLocation
        End If
    End Sub

    Private Sub FrmUpdate_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        blnDragging = False
    End Sub

    Private Sub FrmUpdate_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        blnDragging = False
    End Sub

#End Region
    ''' <summary>
    ''' Base folder with a trailing backslash; copy targets and the program to launch are resolved
    ''' under it and checked with IsInFolder.
    ''' </summary>
    Private AppPath As String = My.Application.Info.DirectoryPath & "\"
    'Xml文档定义
    Private UpDateXml As New XmlDocument '声明XML文档
    Private UpdateFileCount As Integer '升级文件数
    ''' <summary>
    ''' Class-level counter used by the For loops in DoWork and UpdateComplete, which omit As; the
    ''' loop in Load declares its own local i instead.
    ''' </summary>
    Private i As Integer '计数
    ''' <summary>
    ''' Running total of bytes received for update files across every DownUpdateFile call made with
    ''' ShowProgress set; it is the numerator of the progress percentage.
    ''' </summary>
    Private ProgressValue As Double = 0.0#

#Region "窗体事件"
    Private Sub FrmUpdate_Load(sender As Object, e As EventArgs) Handles Me.Load '下载升级文件
        ' The update only proceeds when the command line equals the expected string; Option
        ' Compare Text makes this and the other string comparisons here case-insensitive.
        If (Command() <> "Easyintimer Update") Then
            MsgBox("请从Easyintimer（轻松记）中通过‘检查更新’进行升级！", vbExclamation)
            Application.Exit()
            Exit Sub
        End If
        TempPath = Environment.GetEnvironmentVariable("Temp").ToString() & "\"
        ' The config file is fetched with ShowProgress False, so its bytes never count toward
        ' ProgressValue.
        If Url <> "" Then  '判断更新的地址是否赋值
            DownUpdateFile(Updatepath, False)
        End If

        ' Reached when the download failed or Url is empty; the message is shown and the form
        ' stays open with nothing started.
        If FileTrue(TempPath & Updatepath) = False Then
            MessageBox.Show("对不起,更新的配置文件未找到!")
            Exit Sub
        End If

        Try
            UpDateXml.Load(TempPath & Updatepath)
            ' If a node is missing, Item(0) yields Nothing, and the resulting exception is shown
            ' by the Catch below.
            Dim NewVerStr As String = UpDateXml.SelectNodes("/Xml/Ver").Item(0).InnerText
            Dim UpdateTxt As String = UpDateXml.SelectNodes("/Xml/Txt").Item(0).InnerText
            UpdateFileCount = UpDateXml.SelectNodes("/Xml/Files/Itme").Count  '升级文件计数
            If UpdateFileCount > 0 Then
                ' Each <Itme> Name gets the remote update-folder prefix; the summed length of
                ' these files is the denominator of the progress percentage.
                ReDim Preserve UpdateFileStr(UpdateFileCount - 1)
                For i As Integer = 0 To UpdateFileCount - 1
                    UpdateFileStr(i) = "EasyintimerUpdate/" & UpDateXml.SelectNodes("/Xml/Files/Itme")(i).Attributes("Name").Value
                Next
                UpdateFileLenth = UpdateFileLength(UpdateFileStr)
            End If

            If NewVerStr <> "" Then
                BackgroundWorker1.WorkerSupportsCancellation = True '设置可以取消
                ' RunThread returns as soon as the worker has started, so this line runs while the
                ' downloads continue.
                RunThread()
                Prg.Value = 10
            Else
                MessageBox.Show("对不起,未能获取最新版本信息!")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region

#Region "运行线程"
    Public Sub RunThread()
        ' With an empty file list the whole application exits instead of starting the worker.
        If UpDateXml.SelectNodes("/Xml/Files/Itme").Count <= 0 Then
            MessageBox.Show("没有获取更新文件列表，程序退出!")
            Application.Exit()
            Exit Sub
        End If
        Try
            BackgroundWorker1.CancelAsync()
            ' RunWorkerAsync throws if the worker is still busy; the Catch then only requests
            ' cancellation.
            BackgroundWorker1.RunWorkerAsync()
        Catch ex As Exception
            BackgroundWorker1.CancelAsync()
        End Try
    End Sub

#End Region

#Region "窗体事件"
    ''' <summary>
    ''' Runs on a worker thread, so cursor and completion changes go through Me.Invoke; Invoke
    ''' blocks, so UpdateComplete finishes before the remaining lines run.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Me.Invoke(New System.EventHandler(AddressOf UpdateStart), Me, EventArgs.Empty)
        For i = 0 To UpDateXml.SelectNodes("/Xml/Files/Itme").Count - 1
            DownUpdateFile("EasyintimerUpdate/" & UpDateXml.SelectNodes("/Xml/Files/Itme")(i).Attributes("Name").Value, True, UpdateFileLenth)
        Next
        Me.Invoke(New System.EventHandler(AddressOf UpdateComplete), Me, EventArgs.Empty)
        System.GC.Collect()
        Process.GetCurrentProcess().MinWorkingSet = New IntPtr(5)
    End Sub

#End Region

#Region "复制升级"
    Public Sub UpdateComplete(sender As Object, e As EventArgs)

        Cursor = Cursors.Default
        Dim AppFileStr As String = ""
        Try
            For i = 0 To UpDateXml.SelectNodes("/Xml/Files/Itme").Count - 1
                AppFileStr = AppPath & UpDateXml.SelectNodes("/Xml/Files/Itme").Item(i).Attributes("Name").Value
                ' Entries whose Name resolves outside AppPath, such as "..\x.dll", are skipped and
                ' never copied.
                If Not IsInFolder(AppPath, AppFileStr) Then Continue For
                CopyFile(TempPath & "EasyintimerUpdate\" & UpDateXml.SelectNodes("/Xml/Files/Itme")(i).Attributes("Name").Value, AppFileStr)
            Next
            Startexe()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Startexe()
        Try
            ' RunExe from the config is launched only if it resolves inside AppPath; the temp
            ' folder is then removed and the application exits.
            Dim RunExeStr As String = AppPath & UpDateXml.SelectNodes("/Xml/RunExe").Item(0).InnerText
            If IsInFolder(AppPath, RunExeStr) Then
                Process.Start(RunExeStr)
            End If
            If Directory.Exists(TempPath & "EasyintimerUpdate") Then
                Directory.Delete(TempPath & "EasyintimerUpdate", True)

            End If
            Application.Exit()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub CopyFile(sourcePath As String, objPath As String) '出错时由 UpdateComplete 提示并停止升级
        ' Executables are downloaded under a .ms extension, so the source name is mapped the same
        ' way while the destination keeps .exe; for example "App.exe" copies from "...\App.ms" to
        ' AppPath\App.exe. A missing source is skipped silently.
        If Microsoft.VisualBasic.Right(UCase(sourcePath), 4) = ".EXE" Then sourcePath = Replace(sourcePath, ".exe", ".ms", Compare:=CompareMethod.Text)
        If FileTrue(sourcePath) = False Then Exit Sub
        System.IO.File.Copy(sourcePath, objPath, True)
    End Sub
#End Region

    Public Sub UpdateStart(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor
    End Sub

    Public Sub ProgressBarRef(sender As Object, e As EventArgs) '刷新进度条，sender 为百分比
        ' sender carries the integer percentage; a value outside the bar's Minimum to Maximum
        ' range makes the assignment throw.
        Prg.Value = sender
    End Sub

    Private Function IsInFolder(baseFolder As String, filePath As String) As Boolean
        Try
            ' The base path is normalized to end in exactly one separator, so "C:\App" cannot
            ' match "C:\AppOld\x"; GetFullPath resolves ".." first, and an invalid path returns
            ' False.
            Dim baseFull As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return Path.GetFullPath(filePath).StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub FrmUpdate_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If Directory.Exists(TempPath & "EasyintimerUpdate") Then
            Directory.Delete(TempPath & "EasyintimerUpdate", True)
        End If
    End Sub

    Private Sub BtnUpdate_Click(sender As Object, e As EventArgs) Handles BtnUpdate.Click
        Application.Exit()
    End Sub

    Private Sub FrmUpdate_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    End Sub


#Region "更新升级"

    ''' <summary>
    ''' Normalizes slashes, maps .exe to .ms, checks that the local target stays under TempPath,
    ''' downloads Url &amp; FileStr completely into memory and writes it under TempPath; a
    ''' WebException shows a message and exits the application.
    ''' </summary>
    Public Sub DownUpdateFile(FileStr As String, ShowProgress As Boolean, Optional UpdateFileLenth As Long = 0) '更新升级
        Dim TotalLenth As Long = 0
        Dim Res As System.Net.WebResponse = Nothing
        Try
            FileStr = FileStr.Replace("\", "/")
            If Microsoft.VisualBasic.Right(UCase(FileStr), 4) = ".EXE" Then FileStr = Replace(FileStr, ".exe", ".ms", Compare:=CompareMethod.Text)

            If Not IsInFolder(TempPath, TempPath & FileStr.Replace("/", "\")) Then
                MsgBox("获取升级文件信息出错！", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            Dim Req As System.Net.WebRequest = System.Net.WebRequest.Create(Url & FileStr)
            Res = Req.GetResponse()
            Dim ResStream As Stream

            TotalLenth = Res.ContentLength
            ' A response without a Content-Length header reports -1 and is rejected here.
            If TotalLenth <= 0 Then
                MsgBox("获取升级文件信息出错！", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            If ShowProgress Then '显示进度条

                Me.Invoke(New EventHandler(AddressOf ProgressBarRef), 0, EventArgs.Empty)
            End If


            ResStream = Res.GetResponseStream()
            Dim Buffer As Byte() = New Byte(TotalLenth - 1) {}  '字节数组定义
            Dim Shengyuzijie As Integer = Buffer.Length '尚未读到的字节数
            Dim Kaishiweizhi As Integer = 0 '读流开始的位置

            ' TotalLenth never changes inside the loop; it ends when Read returns 0, which also
            ' happens once Shengyuzijie reaches 0 and zero bytes are requested.
            While (TotalLenth > 0)
                Application.DoEvents()
                Dim n As Integer = ResStream.Read(Buffer, Kaishiweizhi, Shengyuzijie)
                If n = 0 Then Exit While
                Kaishiweizhi = Kaishiweizhi + n
                Shengyuzijie = Shengyuzijie - n
                If ShowProgress Then '只计升级文件的字节，不计升级配置文件
                    ProgressValue += n
                    ' Example: with UpdateFileLenth 200000 and 50000 bytes received so far, the
                    ' bar is set to 25.
                    Me.Invoke(New EventHandler(AddressOf ProgressBarRef), CInt(ProgressValue / UpdateFileLenth * 100), EventArgs.Empty)
                End If
            End While
            ' A short body is turned into a WebException, so the Catch below reports it and exits.
            If Shengyuzijie > 0 Then Throw New System.Net.WebException() '连接中断，未收到全部字节
            FileStr = FileStr.Replace("/", "\")

            CreateDirtory(TempPath & FileStr)

            ' FileMode.Create overwrites any earlier copy of the file.
            Using fsdest As FileStream = New FileStream(TempPath & FileStr, FileMode.Create, FileAccess.Write)
                fsdest.Write(Buffer, 0, Buffer.Length)
            End Using

            ResStream.Close()
        Catch ex As System.Net.WebException
            MsgBox("无法下载更新配置文件，还请确认网络是否连接！" & FileStr, vbExclamation)
            Application.Exit()
        Finally
            ' Runs on every exit path, including the early Exit Sub returns, so the response is
            ' always closed.
            If Res IsNot Nothing Then Res.Close()
        End Try


    End Sub
#End Region


End Class
