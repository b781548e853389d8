''' <summary>
''' Drives one 播放器会话 per test through small WAV and PPM files written into a per-instance directory,
''' checking media info, snapshots, events, seeking, streams, pixels, audio peaks, layer state, disc
''' navigation and disposal. The constructor clears the synchronization context before creating the
''' session, and records every event together with whether its handler ran on a thread-pool thread.
''' Dispose disposes the session first and then deletes the directory. Tests that need events held
''' back build a second session while a 记录上下文 is current, so callbacks wait in its queue until 执行全部
''' runs them.
''' </summary>
Public Class 会话测试
    Implements IDisposable

    Private ReadOnly 目录 As String = 新目录()
    Private ReadOnly 会话 As 播放器会话
    ''' <summary>
    ''' Item2 records whether the handler ran on a thread-pool thread, which the open test asserts
    ''' for every event.
    ''' </summary>
    Private ReadOnly 事件 As New Concurrent.ConcurrentQueue(Of (播放器事件参数, Boolean))()

    Public Sub New()
        ' The session posts events to the context that is current when it is built (see the event
        ' test below). With none, they are raised on thread-pool threads.
        SynchronizationContext.SetSynchronizationContext(Nothing)
        会话 = New 播放器会话()
        AddHandler 会话.播放器事件, Sub(s, e) 事件.Enqueue((e, Thread.CurrentThread.IsThreadPoolThread))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        会话.Dispose()
        Directory.Delete(目录, True)
    End Sub

    Private Function 文件(名称 As String) As String
        Return Path.Combine(目录, 名称)
    End Function

    Private Sub 打开(路径 As String)
        等完成(会话.打开Async(路径))
    End Sub

    ''' <summary>
    ''' Waits until at least one event of this type has arrived, then returns the latest such event,
    ''' not the first.
    ''' </summary>
    Private Function 等事件(类型 As 播放器事件类型) As 播放器事件参数
        等到(Function() 事件.Any(Function(项) 项.Item1.类型 = 类型))
        Return 事件.Last(Function(项) 项.Item1.类型 = 类型).Item1
    End Function

    Private Function 位置() As TimeSpan
        Return 会话.当前快照.播放位置
    End Function

    <Fact>
    Public Sub 打开Async_完成后报告媒体信息与快照()
        ' The peak tests show the samples are 16384 and 8192, which are 0.5 and 0.25 of the 16-bit
        ' full scale 32768.
        Dim 路径 = 写WAV(文件("a.wav"), 1, 16384, 8192)
        打开(路径)
        Dim 信息 = 会话.当前媒体信息
        Assert.Equal(("wav", TimeSpan.FromSeconds(1), New FileInfo(路径).Length), (信息.格式, 信息.时长, 信息.文件大小))
        ' For this one-second file, bits per second is the file size in bytes times 8.
        Assert.Equal(信息.文件大小 * 8, 信息.比特率)
        Dim 流 = 信息.流.Single()
        Assert.Equal(("audio", "pcm_s16le", 8000, 2, 16, 8000L), (流.类型, 流.编码, 流.采样率, 流.声道数, 流.位深度, 流.帧数))
        Dim 快照 = 会话.当前快照
        Assert.Equal((播放状态.已停止, -1, TimeSpan.Zero), (快照.状态, 快照.当前视频流, 快照.播放位置))
        等事件(播放器事件类型.打开完成)
        ' Exactly two events arrive, in this order: a state change, then the open completion.
        Assert.Equal({播放器事件类型.状态变化, 播放器事件类型.打开完成}, 事件.Select(Function(项) 项.Item1.类型).ToArray())
        Assert.All(事件, Sub(项) Assert.True(项.Item2))
        Assert.Contains("a.wav", 事件.Last().Item1.详情JSON)
    End Sub

    <Fact>
    Public Sub 打开Async_失败时为播放器异常()
        Dim 缺失 = 文件("缺失.wav")
        Dim 任务 = 会话.打开Async(缺失)
        ' Wait wraps the failure in an AggregateException, so the player exception is read from
        ' InnerException.
        Assert.Throws(Of AggregateException)(Sub() 任务.Wait(10000))
        Dim 异常 = Assert.IsType(Of 播放器异常)(任务.Exception.InnerException)
        Assert.Contains(缺失, 异常.Message)
        Assert.Equal(异常.Message, 会话.最后错误消息)
        File.WriteAllText(文件("b.txt"), "not media")
        任务 = 会话.打开Async(文件("b.txt"))
        Assert.Throws(Of AggregateException)(Sub() 任务.Wait(10000))
        Assert.Contains("不支持", 任务.Exception.InnerException.Message)
        Assert.Equal(播放状态.无媒体, 会话.当前快照.状态)
        ' ThrowsAny also accepts subclasses of ArgumentException; a whitespace-only path is
        ' rejected by the synchronous 打开.
        Assert.ThrowsAny(Of ArgumentException)(Sub() 会话.打开(" "))
    End Sub

    <Fact>
    Public Sub 打开Async_可由标记或释放取消()
        Dim 路径 = 写WAV(文件("a.wav"), 1, 100)
        ' With a token that is already cancelled, the returned task is canceled at once and no
        ' media is loaded.
        Assert.True(会话.打开Async(路径, New CancellationToken(True)).IsCanceled)
        Assert.Equal(播放状态.无媒体, 会话.当前快照.状态)
        ' Events wait in the recording context, so the open cannot complete before the cancel.
        Dim 上下文 As New 记录上下文()
        SynchronizationContext.SetSynchronizationContext(上下文)
        Dim 另一会话 As New 播放器会话()
        SynchronizationContext.SetSynchronizationContext(Nothing)
        Using 取消源 As New CancellationTokenSource()
            Dim 任务 = 另一会话.打开Async(路径, 取消源.Token)
            取消源.Cancel()
            Assert.True(任务.IsCanceled)
            Assert.Equal(播放状态.无媒体, 另一会话.当前快照.状态)
        End Using
        ' Disposing the session while an open is still pending cancels that open.
        Dim 待定 = 另一会话.打开Async(路径)
        另一会话.Dispose()
        Assert.True(待定.IsCanceled)
        上下文.执行全部()
    End Sub

    ''' <summary>
    ''' Queues posted callbacks instead of running them, so the test decides when they run.
    ''' </summary>
    Private NotInheritable Class 记录上下文
        Inherits SynchronizationContext
        Friend ReadOnly 待执行 As New Concurrent.ConcurrentQueue(Of Action)()
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            待执行.Enqueue(Sub() d(state))
        End Sub
        Friend Sub 执行全部()
            Dim 动作 As Action = Nothing
            ' Drains in FIFO order and also runs callbacks that are posted while draining.
            While 待执行.TryDequeue(动作) : 动作() : End While
        End Sub
    End Class

    <Fact>
    Public Sub 事件_有同步上下文时在其上引发()
        Dim 上下文 As New 记录上下文()
        SynchronizationContext.SetSynchronizationContext(上下文)
        Dim 已引发 As 播放器事件参数 = Nothing
        Using 另一会话 As New 播放器会话()
            SynchronizationContext.SetSynchronizationContext(Nothing)
            AddHandler 另一会话.设备变化, Sub(s, e) 已引发 = e
            另一会话.设置WASAPI独占模式(True)
            等到(Function() Not 上下文.待执行.IsEmpty)
            ' Gives a direct raise time to happen. The handler must still not have run, because
            ' the event exists only as a queued post.
            Thread.Sleep(50)
            Assert.Null(已引发)
            上下文.执行全部()
            Assert.Equal("{""exclusive"":true}", 已引发.详情JSON)
        End Using
    End Sub

    <Fact>
    Public Sub 传输_播放暂停停止关闭与播放结束()
        打开(写WAV(文件("a.wav"), 0.4, 100))
        会话.播放()
        等到(Function() 位置() > TimeSpan.FromMilliseconds(50))
        会话.暂停()
        Dim 暂停位置 = 位置()
        Thread.Sleep(60)
        Assert.Equal((播放状态.已暂停, 暂停位置), (会话.当前快照.状态, 位置()))
        会话.播放()
        ' The end event's detail contains 400 for this 0.4 s file.
        Assert.Contains("400", 等事件(播放器事件类型.播放结束).详情JSON)
        等到(Function() 会话.当前快照.状态 = 播放状态.已停止)
        ' At the end, the position rests at the full length; 停止 then resets it to zero.
        Assert.Equal(TimeSpan.FromSeconds(0.4), 位置())
        会话.停止()
        Assert.Equal(TimeSpan.Zero, 位置())
        会话.丢弃音频输出()
        会话.关闭媒体()
        Assert.Equal(播放状态.无媒体, 会话.当前快照.状态)
        Assert.Null(会话.当前媒体信息)
        Assert.Throws(Of 播放器异常)(Sub() 会话.播放())
    End Sub

    <Fact>
    Public Sub 跳转与步进_限制在媒体范围内()
        打开(写PPM(文件("v.ppm"), 30))
        会话.跳转(TimeSpan.FromSeconds(5))
        ' 30 frames at 0.04 s each make 1.2 s, and a seek past the end is clamped to that length.
        Assert.Equal(TimeSpan.FromSeconds(1.2), 位置())
        ' 12000000 ticks of 100 ns each is the 1.2 s position.
        Assert.Contains("12000000", 等事件(播放器事件类型.操作完成).详情JSON)
        会话.跳转到帧(12)
        ' Frame 12 × 0.04 s = 0.48 s.
        Assert.Equal(TimeSpan.FromSeconds(0.48), 位置())
        会话.跳转到关键帧(TimeSpan.FromSeconds(0.5))
        ' The nearest key frame at or before 0.5 s is at 0.4 s.
        Assert.Equal(TimeSpan.FromSeconds(0.4), 位置())
        会话.下一帧()
        会话.上一关键帧()
        ' 下一帧 moves to 0.44 s, then 上一关键帧 returns to the key frame at 0.4 s.
        Assert.Equal(TimeSpan.FromSeconds(0.4), 位置())
        会话.下一关键帧()
        会话.上一帧()
        ' 下一关键帧 reaches 0.8 s, then 上一帧 steps back one frame to 0.76 s.
        Assert.Equal(TimeSpan.FromSeconds(0.76), 位置())
        会话.跳转到帧(100)
        ' Frame 100 is clamped to the last frame, 29 × 0.04 = 1.16 s. That is the start of the
        ' last frame, unlike the time seek above, which clamped to 1.2 s.
        Assert.Equal(TimeSpan.FromSeconds(1.16), 位置())
        Assert.Throws(Of 播放器异常)(Sub() 会话.下一帧())
        Assert.Throws(Of 播放器异常)(Sub() 会话.下一关键帧())
        会话.跳转到帧(0)
        Assert.Throws(Of 播放器异常)(Sub() 会话.上一帧())
        ' Negative arguments give ArgumentOutOfRangeException, while steps past either end give
        ' 播放器异常.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.跳转(TimeSpan.FromTicks(-1)))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.跳转到关键帧(TimeSpan.FromTicks(-1)))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.跳转到帧(-1))
    End Sub

    <Fact>
    Public Sub 选择流_索引须是该类型的流()
        打开(写PPM(文件("v.ppm"), 2))
        会话.选择视频流(0)
        Assert.Equal(0, 会话.当前快照.当前视频流)
        Assert.Throws(Of 播放器异常)(Sub() 会话.选择音频流(0))
        ' A video-only file has no audio stream, so the peak array is empty.
        Assert.Empty(会话.读取音频峰值())
        打开(写WAV(文件("a.wav"), 1, 100))
        会话.选择音频流(0)
        Assert.Throws(Of 播放器异常)(Sub() 会话.选择视频流(0))
        Assert.Throws(Of 播放器异常)(Sub() 会话.下一帧())
        Assert.Throws(Of 播放器异常)(Sub() 会话.读取SDR合成帧())
    End Sub

    <Fact>
    Public Sub 像素与合成帧_来自当前帧()
        打开(写PPM(文件("v.ppm"), 5))
        会话.跳转到帧(3)
        Dim 原始 = 会话.读取视频输出原始像素(5, 7)
        ' Raw channel values are the 8-bit values divided by 255; alpha is 1.
        Assert.Equal((1.0F, 30 / 255.0F, 40 / 255.0F, 56 / 255.0F), (原始.Alpha, 原始.红, 原始.绿, 原始.蓝))
        Dim 期望 = Color.FromArgb(255, 30, 40, 56)
        Assert.Equal(期望, 会话.读取视频输出像素(5, 7))
        Using 帧 = 会话.读取SDR合成帧()
            ' The composite frame is 32×18 and holds the same pixel as the raw readout.
            Assert.Equal((New Size(32, 18), 期望), (帧.Size, 帧.GetPixel(5, 7)))
        End Using
        ' x = 32 is one past the 32-pixel width and gives a 播放器异常, while a negative coordinate is
        ' rejected as out of range.
        Assert.Throws(Of 播放器异常)(Sub() 会话.读取视频输出原始像素(32, 0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.读取视频输出原始像素(-1, 0))
    End Sub

    <Fact>
    Public Sub 音频峰值_随音量静音丢弃与外部音轨()
        打开(写WAV(文件("a.wav"), 1, 16384, 8192))
        Assert.Equal({0.5F, 0.25F}, 会话.读取输入音频峰值())
        会话.设置音量(0.5F)
        ' Volume 0.5 halves the output peaks, while the input peaks keep the file's values.
        Assert.Equal({0.25F, 0.125F}, 会话.读取音频峰值())
        会话.设置音量(1, True)
        ' With the second argument True, the output is silent even at volume 1.
        Assert.Equal({0.0F, 0.0F}, 会话.读取音频峰值())
        会话.设置音量(1)
        会话.丢弃音频输出()
        ' Discarding the output zeroes the output peaks, but the input peaks still read 0.5 and
        ' 0.25.
        Assert.Equal({0.0F, 0.0F}, 会话.读取音频峰值())
        Assert.Equal({0.5F, 0.25F}, 会话.读取输入音频峰值())
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.设置音量(1.5F))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.设置音量(Single.NaN))
        Dim 外部 = 写WAV(文件("b.wav"), 1, 4096)
        会话.加载外部音轨(外部)
        ' The one-channel external track at 4096 (4096 / 32768 = 0.125) replaces the main audio in
        ' the peaks.
        Assert.Equal({0.125F}, 会话.读取音频峰值())
        会话.设置外部音轨偏移(TimeSpan.FromSeconds(5))
        ' Shifted 5 s, the one-second external track is silent at the current position.
        Assert.Equal({0.0F}, 会话.读取输入音频峰值())
        会话.清除外部音轨()
        ' Clearing the external track brings back the two channels of the main audio.
        Assert.Equal(2, 会话.读取输入音频峰值().Length)
        Assert.Throws(Of 播放器异常)(Sub() 会话.加载外部音轨(外部, 1))
        ' With no external track loaded, neither a reload using a second argument of 1 nor an
        ' offset is accepted.
        Assert.Throws(Of 播放器异常)(Sub() 会话.设置外部音轨偏移(TimeSpan.Zero))
    End Sub

    <Fact>
    Public Sub 输出设置_色彩设备窗口移动与360视角()
        会话.设置色彩模式(色彩输出模式.HDR, 200, 1000, 100, True)
        ' HDR is reported as mode 2 in the event detail.
        Assert.Contains("""mode"":2", 等事件(播放器事件类型.色彩模式变化).详情JSON)
        Assert.Throws(Of 播放器异常)(Sub() 会话.设置色彩模式(色彩输出模式.SDR, 0, 1000, 100))
        会话.设置WASAPI独占模式(False)
        Assert.Equal("{""exclusive"":false}", 等事件(播放器事件类型.设备变化).详情JSON)
        会话.设置输出窗口(New IntPtr(42))
        会话.设置窗口移动状态(True)
        会话.设置360视角(True, 30, -10, 100)
        ' All-zero view arguments and a NaN are rejected as out of range.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.设置360视角(True, 0, 0, 0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.设置360视角(True, Single.NaN, 0))
    End Sub

    <Fact>
    Public Sub 定时文字图层_四个槽位与状态()
        Dim 文字 = 定时文字命令.创建文字("字幕", "Sans", 20, New RectangleF(10, 10, 20, 10), 1, 2, 1, 0, 0)
        Dim 位图 = 定时文字命令.创建位图(New Byte(20 * 20 * 4 - 1) {}, 20, 20, 80, New RectangleF(90, 40, 20, 20))
        会话.设置定时文字图层(New Size(100, 50), {文字, 位图}, 5, 30)
        会话.设置定时文字图层(New Size(100, 50), {文字, 位图}, 6, 30)
        等到(Function() 会话.当前定时文字状态.已绘制序号 = 6UL)
        Dim 状态 = 会话.当前定时文字状态
        ' 300 visible pixels = the 20×10 text box (200) + the 20×20 bitmap at (90,40) clipped by
        ' the 100×50 canvas to 10×10 (100).
        Assert.Equal((6UL, 2, New Size(100, 50), 300UL, 1UL, 3UL), (状态.已提交序号, 状态.命令数, 状态.画布大小, 状态.可见像素数, 状态.精灵缓存命中次数, 状态.精灵缓存未命中次数))
        ' Each layer keeps its own serial, so the danmaku layer is still at 0.
        Assert.Equal(0UL, 会话.当前弹幕状态.已提交序号)
        位图.设置文字("弹幕", "Sans", 20, New RectangleF(0, 0, 10, 10), 1, 2, 1, 0, 0, 0)
        会话.设置弹幕图层(New Size(100, 50), {位图}, 1, 30)
        ' The bitmap command, changed to text in a 10×10 box, covers 100 pixels.
        Assert.Equal((1UL, 100UL), (会话.当前弹幕状态.已提交序号, 会话.当前弹幕状态.可见像素数))
        会话.设置播放器信息图层(New Size(100, 50), Array.Empty(Of 定时文字命令)(), 1, 30)
        Dim 设置 As New 歌词呈现设置(20, 5, 4, 0, 40, 60, 20, 0, 7.5F)
        会话.设置歌词图层(New Size(100, 50), {文字}, 9, 60, 设置)
        Assert.Equal(9UL, 会话.当前歌词状态.已提交序号)
        设置.封面左内边距百分比 = 50
        ' A cover left padding of 50 percent, and a missing settings object, are both out of
        ' range.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.设置歌词图层(New Size(100, 50), {文字}, 10, 60, 设置))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 会话.设置歌词图层(New Size(100, 50), {文字}, 10, 60, Nothing))
    End Sub

    <Fact>
    Public Sub 光盘_菜单导航与菜单层()
        Dim 光盘 = Path.Combine(目录, "disc")
        Directory.CreateDirectory(光盘)
        写PPM(Path.Combine(光盘, "2.ppm"), 50)
        写WAV(Path.Combine(光盘, "1.wav"), 1, 100)
        File.WriteAllText(Path.Combine(光盘, "3.txt"), "")
        打开(光盘)
        Dim 状态 = 会话.当前光盘状态
        ' Two titles come from the PPM and WAV files; the empty text file is not counted.
        Assert.Equal((True, 0, 2, True, 0), (状态.已打开, 状态.当前标题, 状态.标题数, 状态.菜单显示, 状态.选中按钮))
        会话.光盘导航(光盘命令.下)
        Using 菜单层 = 会话.读取SDR合成帧(True)
            ' The menu layer is 640×360, transparent at (5,5) and opaque at (5,300).
            Assert.Equal((New Size(640, 360), 0, 255), (菜单层.Size, CInt(菜单层.GetPixel(5, 5).A), CInt(菜单层.GetPixel(5, 300).A)))
        End Using
        会话.光盘导航(光盘命令.指向, 10, 50)
        Assert.Equal(0, 会话.当前光盘状态.选中按钮)
        会话.光盘导航(光盘命令.确认)
        ' Title 0 plays with no video stream, so it is the WAV file.
        Assert.Equal((0, False, 播放状态.正在播放, -1), (会话.当前光盘状态.当前标题, 会话.当前光盘状态.菜单显示, 会话.当前快照.状态, 会话.当前快照.当前视频流))
        Assert.Throws(Of 播放器异常)(Sub() 会话.读取SDR合成帧(True))
        会话.光盘导航(光盘命令.标题, 1)
        Assert.Equal((1, 0), (会话.当前光盘状态.当前标题, 会话.当前快照.当前视频流))
        ' Titles are numbered from 0, so 2 is past the two titles.
        Assert.Throws(Of 播放器异常)(Sub() 会话.光盘导航(光盘命令.标题, 2))
        会话.光盘导航(光盘命令.菜单)
        Assert.True(会话.当前光盘状态.菜单显示)
        打开(写WAV(文件("a.wav"), 1, 100))
        ' Opening an ordinary file closes the disc, after which disc navigation throws.
        Assert.False(会话.当前光盘状态.已打开)
        Assert.Throws(Of 播放器异常)(Sub() 会话.光盘导航(光盘命令.菜单))
    End Sub

    <Fact>
    Public Sub 释放后_调用抛出ObjectDisposedException()
        会话.Dispose()
        会话.Dispose()
        ' A second Dispose does not throw. Global.System is spelled out because the root-namespace
        ' ObjectDisposedException would otherwise be found first, and ThrowsAny also accepts its
        ' subclass.
        Assert.ThrowsAny(Of Global.System.ObjectDisposedException)(Sub() 会话.播放())
        Assert.ThrowsAny(Of Global.System.ObjectDisposedException)(Function() 会话.当前快照)
        Assert.ThrowsAny(Of Global.System.ObjectDisposedException)(Sub() 会话.设置弹幕图层(New Size(1, 1), Array.Empty(Of 定时文字命令)(), 1, 30))
    End Sub
End Class
