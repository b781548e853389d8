''' <summary>显示当前媒体的格式、时长、大小、比特率、各个流与章节。</summary>
Public Class Form媒体信息
    Inherits Form

    ''' <summary>
    ''' The report is built once in the constructor and never refreshed, so the box shows the media
    ''' as it was when the window opened.
    ''' </summary>
    Friend ReadOnly 信息文本 As New TextBox() With {
        .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}

    Public Sub New(信息 As 媒体信息)
        Text = "媒体信息"
        ClientSize = New Size(480, 360)
        信息文本.Text = 格式化(信息)
        Controls.Add(信息文本)
    End Sub

    ''' <summary>
    ''' Nothing yields a single message line instead of the fields.
    ''' </summary>
    Private Shared Function 格式化(信息 As 媒体信息) As String
        If 信息 Is Nothing Then Return "没有打开的媒体。"
        Dim 文本 As New System.Text.StringBuilder()
        文本.AppendLine($"格式：{信息.格式全名}（{信息.格式}）")
        文本.AppendLine($"时长：{信息.时长:hh\:mm\:ss\.fff}")
        文本.AppendLine($"大小：{信息.文件大小:N0} 字节")
        文本.AppendLine($"比特率：{信息.比特率 \ 1000:N0} kbps")
        For Each 流 In 信息.流
            文本.Append($"流 {流.索引}：{流.类型} {流.编码}")
            ' A stream with neither a width nor a sample rate shows only its index, type and
            ' codec.
            If 流.宽度 > 0 Then 文本.Append($"，{流.宽度}×{流.高度}，{流.平均帧率:0.###} fps，{流.帧数} 帧")
            If 流.采样率 > 0 Then 文本.Append($"，{流.采样率} Hz，{流.声道数} 声道，{流.位深度} 位")
            文本.AppendLine()
        Next
        For Each 章节 In 信息.章节
            文本.AppendLine($"章节 {TimeSpan.FromTicks(章节.开始时间100纳秒):hh\:mm\:ss}：{章节.标题}")
        Next
        Return 文本.ToString()
    End Function
End Class
