Imports System.IO

''' <summary>
''' 主窗口：画面控件填满窗口，会话在界面线程上创建，事件因此回到界面线程。
''' </summary>
Public Class Form播放器
    Inherits Form

    Private ReadOnly 媒体路径 As String
    Friend ReadOnly 画面 As New 播放器画面控件() With {.Dock = DockStyle.Fill}
    Friend ReadOnly 唤醒请求 As New 显示器唤醒请求()
    Friend 会话 As 播放器会话
    Friend 歌词呈现器 As 播放器歌词呈现器

    Public Sub New(Optional 媒体路径值 As String = Nothing)
        媒体路径 = 媒体路径值
        Text = "DALTAVO Player"
        ClientSize = New Size(960, 540)
        Dim 菜单 As New ContextMenuStrip()
        菜单.Items.Add("媒体信息", Nothing, AddressOf 显示媒体信息)
        画面.ContextMenuStrip = 菜单
        Controls.Add(画面)
    End Sub

    Protected Overrides Async Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        会话 = New 播放器会话()
        AddHandler 会话.状态变化, Sub(sender, 参数) 唤醒请求.更新(会话.当前快照)
        会话.设置输出窗口(画面.Handle)
        If String.IsNullOrEmpty(媒体路径) Then Return
        Try
            Await 会话.打开Async(媒体路径)
            加载歌词()
            会话.播放()
        Catch ex As 播放器异常
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As OperationCanceledException
            ' The window closed while the media was still opening.
        End Try
    End Sub

    ''' <summary>
    ''' A .lrc file with the media's name beside it is drawn on the picture through the lyrics layer.
    ''' </summary>
    Private Sub 加载歌词()
        Dim 歌词路径 = Path.ChangeExtension(媒体路径, ".lrc")
        If Not File.Exists(歌词路径) Then Return
        Dim 歌词 = LRC歌词资料.解析(File.ReadAllText(歌词路径))
        Dim 信息 = 会话.当前媒体信息
        Dim 有封面 = 信息 IsNot Nothing AndAlso 信息.流.Any(Function(流) 流.是封面图)
        Dim 当前会话 = 会话
        歌词呈现器 = New 播放器歌词呈现器(画面, Function() 当前会话.当前快照, Function() 歌词, Function() 有封面,
            Function(画布大小, 命令, 序号, 目标帧率, 呈现设置)
                当前会话.设置歌词图层(画布大小, 命令, 序号, 目标帧率, 呈现设置)
                Return True
            End Function)
    End Sub

    Friend Sub 显示媒体信息(sender As Object, e As EventArgs)
        Dim 窗口 As New Form媒体信息(会话?.当前媒体信息) With {.StartPosition = FormStartPosition.Manual}
        窗口.Location = 居中于(窗口, Bounds)
        窗口.Show(Me)
    End Sub

    ''' <summary>The lyrics renderer and the wake request go before the session they read.</summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        歌词呈现器?.Dispose()
        唤醒请求.Dispose()
        会话?.Dispose()
        MyBase.OnFormClosed(e)
    End Sub
End Class
