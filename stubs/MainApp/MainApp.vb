'替身：本升级程序所服务的主程序（不在本项目中）。升级完成后作为 RunExe 被启动，只打印一行表示已启动。
Module MainApp
    Sub Main()
        Console.WriteLine("MainApp started")
    End Sub
End Module
