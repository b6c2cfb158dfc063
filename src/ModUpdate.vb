'升级用的公共变量与函数
Module ModUpdate
    Public TempPath As String '临时文件夹
    ''' <summary>
    ''' Read once from appSettings when the module is first used. File names are appended to it as
    ''' they are, so any separator between the site and a name must come from the setting or from
    ''' the name.
    ''' </summary>
    Public Url As String = System.Configuration.ConfigurationManager.AppSettings("Url") '升级网址
    Public Updatepath As String = System.Configuration.ConfigurationManager.AppSettings("Updatepath") '升级配置文件名
    Public UpdateFileStr() As String '升级文件列表
    Public UpdateFileLenth As Long '升级文件总大小

    Public Function FileTrue(FilePath As String) As Boolean '判断文件是否存在
        Return System.IO.File.Exists(FilePath)
    End Function

    ''' <summary>
    ''' Sends one HEAD request per listed file and adds up the Content-Length values. Backslashes
    ''' become slashes and ".exe" is requested as ".ms" in any letter case, so "Bin\App.EXE" is
    ''' asked for as "Bin/App.ms". An error on any request leaves the loop with an exception.
    ''' </summary>
    Public Function UpdateFileLength(FileStr() As String) As Long '向网站询问升级文件总大小
        Dim TotalLenth As Long = 0
        For Each Name As String In FileStr
            Name = Name.Replace("\", "/")
            If Microsoft.VisualBasic.Right(UCase(Name), 4) = ".EXE" Then Name = Replace(Name, ".exe", ".ms", Compare:=CompareMethod.Text)
            Dim Req As System.Net.WebRequest = System.Net.WebRequest.Create(Url & Name)
            Req.Method = "HEAD"
            Using Res As System.Net.WebResponse = Req.GetResponse()
                TotalLenth += Res.ContentLength
            End Using
        Next
        Return TotalLenth
    End Function

    Public Sub CreateDirtory(FilePath As String) '创建文件所在的文件夹
        ' Creates every missing parent folder of the file; folders that already exist are left
        ' alone.
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FilePath))
    End Sub
End Module
