'测试宿主：在新的应用程序域里运行 UPDATE_EXE 所指的 Update.exe（用它自己的 .config），
'命令行原样交给它；弹出的消息框由后台线程打印出文字后关闭，以便测试读取；随后可点“取消”或关闭窗体。
Module Host
    ''' <summary>
    ''' Update.exe runs in a second AppDomain so that its ConfigurationManager reads
    ''' Update.exe.config instead of the host's configuration. ApplicationBase stays the host's
    ''' folder.
    ''' </summary>
    Sub Main()
        Dim Exe As String = Environment.GetEnvironmentVariable("UPDATE_EXE")
        Dim Setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = Exe & ".config"}
        Dim Domain As AppDomain = AppDomain.CreateDomain("Update", Nothing, Setup)
        ' DoCallBack starts the watcher inside the new domain, so it sees that domain's
        ' Application.OpenForms. ExecuteAssembly then blocks until Update.exe's entry point
        ' returns.
        Domain.DoCallBack(AddressOf WatchMessages)
        Domain.ExecuteAssembly(Exe)
    End Sub

    Private Sub WatchMessages()
        Dim Watcher As New Threading.Thread(
            Sub()
                ' Remembers the boxes already printed, so each message is written once even though
                ' polling keeps finding it until it closes.
                Dim Shown As New List(Of Form)
                Dim Action As String = Environment.GetEnvironmentVariable("UPDATE_THEN")
                Do
                    Threading.Thread.Sleep(100)
                    Try
                        Dim Forms As Form() = Application.OpenForms.Cast(Of Form).ToArray()
                        Dim Boxes As Form() = Forms.Where(Function(Box) Box.GetType().Name = "MessageBoxForm").ToArray()
                        For Each Box As Form In Boxes.Except(Shown)
                            Shown.Add(Box)
                            ' The box text is read by reflection from a non-public instance field.
                            Console.WriteLine(Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box))
                            ' Close is posted with BeginInvoke so that it runs on the form's UI
                            ' thread, not on this polling thread.
                            Box.BeginInvoke(New MethodInvoker(AddressOf Box.Close))
                        Next
                        '消息框都关掉以后，按 UPDATE_THEN 点“取消”（Cancel）或关闭窗体（Close）
                        Dim Main As Form = Forms.FirstOrDefault(Function(Frm) Frm.Name = "FrmUpdate")
                        ' The action runs only after at least one box has appeared and none is
                        ' open now. Because this check repeats every 100 ms, the action may be
                        ' posted again until the form is gone.
                        If Action <> "" AndAlso Shown.Count > 0 AndAlso Boxes.Length = 0 AndAlso Main IsNot Nothing Then
                            ' Any value other than "Close", such as "Cancel", presses BtnUpdate.
                            Main.BeginInvoke(If(Action = "Close", New MethodInvoker(AddressOf Main.Close), AddressOf CType(Main.Controls("BtnUpdate"), Button).PerformClick))
                        End If
                    Catch ex As InvalidOperationException '窗体集合在遍历时改变，下一轮再看
                    End Try
                Loop
            End Sub) With {.IsBackground = True}
        Watcher.Start()
    End Sub
End Module
