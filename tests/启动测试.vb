''' <summary>
''' Drives the player's main form end to end on media written to a fresh temporary directory, which
''' each test instance owns and `Dispose` deletes recursively. `播放` shows the form and pumps window
''' messages until the session reports playing. It then runs the test's check and closes the form in
''' `Finally`, so a failed assertion still closes it. The tests check lyric-layer commits, the media
''' information window, and the state value read back from `SetThreadExecutionState(0)` before,
''' during and after video playback.
''' </summary>
Public Class 启动测试
    Implements IDisposable

    ''' <summary>
    ''' Called with 0 here only to read back the current state value, which the tests compare
    ''' against two fixed flag values.
    ''' </summary>
    Private Declare Function SetThreadExecutionState Lib "libkernel32.so" (执行状态 As UInteger) As UInteger
    Private ReadOnly 目录 As String = 新目录()

    Public Sub New()
        ' As in Sub Main: the main form's thread starts without a synchronization context.
        SynchronizationContext.SetSynchronizationContext(Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(目录, True)
    End Sub

    ''' <summary>Shows the main form on the media until it plays, runs 检查, then closes it.</summary>
    Private Sub 播放(媒体 As String, 检查 As Action(Of Form播放器))
        Dim 窗体 As New Form播放器(媒体)
        Try
            窗体.Show()
            等到(Function() 窗体.会话 IsNot Nothing AndAlso 窗体.会话.当前快照.状态 = 播放状态.正在播放, 界面:=True)
            检查(窗体)
        Finally
            窗体.Close()
        End Try
    End Sub

    <Fact>
    Public Sub 歌词_随行变化提交到会话的歌词图层()
        Dim 媒体 = 写WAV(Path.Combine(目录, "歌.wav"), 2, 1000)
        ' The sidecar lyrics share the media's name with an `.lrc` extension. The second line
        ' starts at 0.8 s, so by 1.2 s of playback a later commit must have happened.
        File.WriteAllText(Path.ChangeExtension(媒体, ".lrc"), "[ti:歌]" & vbLf & "[00:00.00]第一行" & vbLf & "[00:00.80]第二行")
        Dim 会话 As 播放器会话 = Nothing
        播放(媒体, Sub(窗体)
                     会话 = 窗体.会话
                     等到(Function() 会话.当前歌词状态.已绘制序号 > 0UL, 界面:=True)
                     Dim 状态 = 会话.当前歌词状态
                     ' Two lyric lines give two commands, and the canvas must match the display
                     ' control's client size.
                     Assert.Equal((2, 窗体.画面.ClientSize), (状态.命令数, 状态.画布大小))
                     等到(Function() 会话.当前快照.播放位置 > TimeSpan.FromSeconds(1.2), 界面:=True)
                     Assert.True(会话.当前歌词状态.已提交序号 > 状态.已提交序号)
                 End Sub)
        ' Closing the form disposes its session, so reading the snapshot afterwards has to throw.
        Assert.ThrowsAny(Of ObjectDisposedException)(Function() 会话.当前快照)
    End Sub

    <Fact>
    Public Sub 显示器唤醒_视频播放时保持并在结束时清除()
        播放(写PPM(Path.Combine(目录, "v.ppm"), 50),
            Sub(窗体)
                ' With this video-only media the form creates no lyric renderer.
                Assert.Null(窗体.歌词呈现器)
                等到(Function() SetThreadExecutionState(0) = &H80000002UI, 界面:=True)
                等到(Function() 窗体.会话.当前快照.状态 = 播放状态.已停止, 界面:=True)
                等到(Function() SetThreadExecutionState(0) = &H80000000UI, 界面:=True)
            End Sub)
    End Sub

    <Fact>
    Public Sub 显示器唤醒请求_只在播放视频时请求且释放时撤销()
        ' A video stream index of -1 stands for "no video", which the assertion below shows leaves
        ' the state at its base value.
        Dim 快照 = Function(状态 As 播放状态, 视频流 As Integer) New 播放器快照(New 原生播放器快照() With {.状态 = CUInt(状态), .当前视频流 = 视频流})
        Using 请求 As New 显示器唤醒请求()
            请求.更新(快照(播放状态.正在播放, -1))
            Assert.Equal(&H80000000UI, SetThreadExecutionState(0))
            请求.更新(快照(播放状态.正在播放, 0))
            Assert.Equal(&H80000002UI, SetThreadExecutionState(0))
            请求.更新(Nothing)
            Assert.Equal(&H80000000UI, SetThreadExecutionState(0))
            请求.更新(快照(播放状态.正在播放, 1))
        End Using
        ' Disposing withdraws the request even though the last update asked for one.
        Assert.Equal(&H80000000UI, SetThreadExecutionState(0))
    End Sub

    <Fact>
    Public Sub 媒体信息窗口_居中于主窗口并显示数字()
        Dim 媒体 = 写PPM(Path.Combine(目录, "v.ppm"), 25)
        播放(媒体,
            Sub(窗体)
                窗体.画面.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(项) 项.Text = "媒体信息").PerformClick()
                Dim 窗口 = 窗体.OwnedForms.OfType(Of Form媒体信息)().Single()
                Assert.Equal(居中于(窗口, 窗体.Bounds), 窗口.Location)
                Dim 文本 = 窗口.信息文本.Text
                Assert.Contains("Portable Pixmap (P6)（ppm）", 文本)
                ' 25 frames at 25 fps give exactly one second.
                Assert.Contains("00:00:01.000", 文本)
                Assert.Contains($"{New FileInfo(媒体).Length:N0} 字节", 文本)
                ' 32×18 is the default frame size from `写PPM`.
                Assert.Contains("流 0：video ppm，32×18，25 fps，25 帧", 文本)
            End Sub)
    End Sub
End Class
