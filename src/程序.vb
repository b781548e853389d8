''' <summary>程序入口：打开命令行给出的媒体文件。</summary>
Public Module 程序
    <STAThread>
    Public Sub Main(参数 As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Passes the first command-line argument to the player form, or Nothing when there is
        ' none.
        Application.Run(New Form播放器(参数.FirstOrDefault()))
    End Sub
End Module
