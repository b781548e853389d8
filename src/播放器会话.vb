' Wraps a native player handle in a managed session. Public methods turn their arguments into
' native calls through 取得句柄, which throws once the session is disposed, and 检查结果, which turns any
' non-success result into a 播放器异常 carrying the native last-error text when one can be read. Text
' results come back through a two-call helper: the first call gets the size, the second fills the
' buffer. Snapshots, peaks, pixels and status are read by filling structs that carry a precomputed
' size and a version number. Native events reach the session through one shared static callback
' and a weak reference. They are raised again either on the captured SynchronizationContext or by
' a single thread-pool drainer at a time, and 打开Async builds a task from the open-complete and
' error events.
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json

''' <summary>
''' 托管播放器会话。
''' </summary>
Partial Public NotInheritable Class 播放器会话
    Implements IDisposable

    ''' <summary>
    ''' Callback context target; the weak reference lets the session be collected while native code
    ''' still holds the context, and 接收原生事件 then drops the event.
    ''' </summary>
    Private NotInheritable Class 回调状态
        Public Property 目标 As WeakReference(Of 播放器会话)
    End Class

    ''' <summary>
    ''' Shape shared by the native text getters, so 读取原生文本 can run the same size-then-fill protocol
    ''' for each of them.
    ''' </summary>
    Private Delegate Function 文本调用(原生句柄 As 播放器原生句柄, 输出 As IntPtr, 输出大小 As UInteger, ByRef 所需大小 As UInteger) As 原生播放器结果
    Private Delegate Function 路径调用(原生句柄 As 播放器原生句柄, 路径UTF8 As IntPtr) As 原生播放器结果
    ''' <summary>
    ''' One delegate instance serves every session and is held in a shared field; the session is
    ''' found from the context pointer, not from the delegate.
    ''' </summary>
    Private Shared ReadOnly 共享原生回调 As New 原生播放器回调(AddressOf 接收原生事件)

    Private ReadOnly 句柄 As 播放器原生句柄
    ''' <summary>
    ''' When not Nothing, each event is posted here individually; otherwise events go through 待处理事件
    ''' and the thread pool.
    ''' </summary>
    Private ReadOnly 同步上下文 As Threading.SynchronizationContext
    ''' <summary>
    ''' Linked into every 打开Async, so cancelling this source cancels every pending open task.
    ''' </summary>
    Private ReadOnly 释放取消源 As New Threading.CancellationTokenSource()
    Private ReadOnly 待处理事件 As New Concurrent.ConcurrentQueue(Of 播放器事件参数)()
    ''' <summary>
    ''' At most this many distinct strings stay cached for the session; later distinct strings are
    ''' recorded in 定时文字临时指针 instead.
    ''' </summary>
    Private Const 定时文字UTF8缓存上限 As Integer = 2048
    Private ReadOnly 定时文字提交锁 As New Object()
    Private ReadOnly 定时文字UTF8缓存 As New Dictionary(Of String, IntPtr)(StringComparer.Ordinal)
    Private ReadOnly 定时文字临时指针 As New List(Of IntPtr)()
    Private ReadOnly 定时文字位图固定句柄 As New List(Of GCHandle)()
    ''' <summary>
    ''' Pinned through 定时文字原生缓冲句柄 so its address stays fixed; it is replaced, not grown in place, by
    ''' 确保定时文字原生容量.
    ''' </summary>
    Private 定时文字原生缓冲() As 原生定时文字命令
    Private 定时文字原生缓冲句柄 As GCHandle
    ''' <summary>
    ''' These sizes fill the 大小 header of each struct passed to native code.
    ''' </summary>
    Private Shared ReadOnly 原生播放器配置大小 As UInteger = CUInt(Marshal.SizeOf(GetType(原生播放器配置)))
    Private Shared ReadOnly 原生定时文字命令大小 As UInteger = CUInt(Marshal.SizeOf(GetType(原生定时文字命令)))
    Private Shared ReadOnly 原生定时文字图层大小 As UInteger = CUInt(Marshal.SizeOf(GetType(原生定时文字图层)))
    Private Shared ReadOnly 原生定时文字状态大小 As UInteger = CUInt(Marshal.SizeOf(GetType(原生定时文字状态)))
    Private Shared ReadOnly 原生播放器快照大小 As UInteger = CUInt(Marshal.SizeOf(GetType(原生播放器快照)))
    Private Shared ReadOnly 原生视频像素探针大小 As UInteger = CUInt(Marshal.SizeOf(GetType(原生视频像素探针)))
    Private Shared ReadOnly 原生音频峰值大小 As UInteger = CUInt(Marshal.SizeOf(GetType(原生音频峰值)))
    ''' <summary>
    ''' 0 while live, nonzero once disposed; always read with Volatile.Read so callback and pool
    ''' threads see the change.
    ''' </summary>
    Private 已释放 As Integer
    ''' <summary>
    ''' 1 while a thread-pool drain is scheduled or running; claimed with CompareExchange so only
    ''' one drainer exists at a time.
    ''' </summary>
    Private 事件排程中 As Integer

#Region "公开事件"

    Public Event 播放器事件 As EventHandler(Of 播放器事件参数)
    Public Event 状态变化 As EventHandler(Of 播放器事件参数)
    Public Event 打开完成 As EventHandler(Of 播放器事件参数)
    Public Event 操作完成 As EventHandler(Of 播放器事件参数)
    Public Event 播放结束 As EventHandler(Of 播放器事件参数)
    Public Event 错误 As EventHandler(Of 播放器事件参数)
    Public Event 色彩模式变化 As EventHandler(Of 播放器事件参数)
    Public Event 设备变化 As EventHandler(Of 播放器事件参数)

#End Region

#Region "公开方法"

    Public Sub 打开(本地路径 As String)
        调用路径(AddressOf 播放器原生接口.DALTAVO3FP_Open, 本地路径)
    End Sub

    ''' <summary>
    ''' Synchronous failures of 打开 are rethrown to the caller rather than stored in the task; only
    ''' the events and cancellation complete the returned task.
    ''' </summary>
    Public Function 打开Async(本地路径 As String, Optional 取消标记 As Threading.CancellationToken = Nothing) As Threading.Tasks.Task
        If 取消标记.IsCancellationRequested Then
            Return Threading.Tasks.Task.FromCanceled(取消标记)
        End If

        ' Continuations run asynchronously, so awaiting code never runs inside the event raise
        ' that completes the task.
        Dim 完成来源 As New Threading.Tasks.TaskCompletionSource(Threading.Tasks.TaskCreationOptions.RunContinuationsAsynchronously)
        Dim 关联取消源 = Threading.CancellationTokenSource.CreateLinkedTokenSource(取消标记, 释放取消源.Token)
        Dim 打开完成事件 As EventHandler(Of 播放器事件参数) = Nothing
        Dim 错误事件 As EventHandler(Of 播放器事件参数) = Nothing
        Dim 取消登记 As Threading.CancellationTokenRegistration
        ' Whichever path first swaps this from 0 to 1 (open complete, error, cancellation or
        ' synchronous failure) completes the task and runs the cleanup; the others become no-ops.
        Dim 已完成 As Integer = 0
        Dim 清理打开事件 As Action = Sub()
                                     RemoveHandler 打开完成, 打开完成事件
                                     RemoveHandler 错误, 错误事件
                                     取消登记.Unregister()
                                     关联取消源.Dispose()
                                 End Sub

        打开完成事件 = Sub(sender As Object, e As 播放器事件参数)
                           If Threading.Interlocked.Exchange(已完成, 1) = 0 Then
                               完成来源.TrySetResult()
                               清理打开事件.Invoke()
                           End If
                       End Sub

        错误事件 = Sub(sender As Object, e As 播放器事件参数)
                       ' The error event carries no result code, so -1 is used and the message
                       ' comes from the event's JSON.
                       If Threading.Interlocked.Exchange(已完成, 1) = 0 Then
                           完成来源.TrySetException(New 播放器异常(-1, 读取事件消息(e.详情JSON)))
                           清理打开事件.Invoke()
                       End If
                   End Sub

        AddHandler 打开完成, 打开完成事件
        AddHandler 错误, 错误事件
        取消登记 = 关联取消源.Token.Register(Sub()
                                                ' Reports the caller's token if it was the one
                                                ' cancelled, otherwise the linked token, which
                                                ' points at disposal; the media is closed only while
                                                ' the session is still live, and close failures are
                                                ' ignored.
                                                If Threading.Interlocked.Exchange(已完成, 1) = 0 Then
                                                    完成来源.TrySetCanceled(If(取消标记.IsCancellationRequested, 取消标记, 关联取消源.Token))
                                                    If Threading.Volatile.Read(已释放) = 0 Then
                                                        Try
                                                            播放器原生接口.DALTAVO3FP_Close(取得句柄())
                                                        Catch
                                                        End Try
                                                    End If
                                                    清理打开事件.Invoke()
                                                End If
                                            End Sub)

        ' Register runs the callback at once if a token is already cancelled, such as after
        ' disposal, so the task may already be done here and opening is skipped.
        If Threading.Volatile.Read(已完成) <> 0 Then
            Return 完成来源.Task
        End If

        Try
            打开(本地路径)
        Catch
            If Threading.Interlocked.Exchange(已完成, 1) = 0 Then
                清理打开事件.Invoke()
            End If
            Throw
        End Try

        Return 完成来源.Task
    End Function

    Public Sub 播放()
        检查结果(播放器原生接口.DALTAVO3FP_Play(取得句柄()))
    End Sub

    Public Sub 暂停()
        检查结果(播放器原生接口.DALTAVO3FP_Pause(取得句柄()))
    End Sub

    Public Sub 丢弃音频输出()
        检查结果(播放器原生接口.DALTAVO3FP_DiscardAudioOutput(取得句柄()))
    End Sub

    Public Sub 停止()
        检查结果(播放器原生接口.DALTAVO3FP_Stop(取得句柄()))
    End Sub

    Public Sub 关闭媒体()
        检查结果(播放器原生接口.DALTAVO3FP_Close(取得句柄()))
    End Sub

    ''' <summary>
    ''' TimeSpan ticks are passed straight through, so one second arrives as 10,000,000.
    ''' </summary>
    Public Sub 跳转(位置 As TimeSpan)
        If 位置 < TimeSpan.Zero Then
            Throw New ArgumentOutOfRangeException(NameOf(位置))
        End If
        检查结果(播放器原生接口.DALTAVO3FP_Seek(取得句柄(), 位置.Ticks))
    End Sub

    Public Sub 跳转到关键帧(位置 As TimeSpan)
        If 位置 < TimeSpan.Zero Then
            Throw New ArgumentOutOfRangeException(NameOf(位置))
        End If
        检查结果(播放器原生接口.DALTAVO3FP_SeekKeyframe(取得句柄(), 位置.Ticks))
    End Sub

    Public Sub 跳转到帧(帧序号 As Long)
        If 帧序号 < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(帧序号))
        End If
        检查结果(播放器原生接口.DALTAVO3FP_SeekFrame(取得句柄(), 帧序号))
    End Sub

    ''' <summary>
    ''' The step sign picks direction: -1 goes back one frame, 1 goes forward; the keyframe pair
    ''' below uses the same convention.
    ''' </summary>
    Public Sub 上一帧()
        检查结果(播放器原生接口.DALTAVO3FP_StepFrame(取得句柄(), -1))
    End Sub

    Public Sub 下一帧()
        检查结果(播放器原生接口.DALTAVO3FP_StepFrame(取得句柄(), 1))
    End Sub

    Public Sub 上一关键帧()
        检查结果(播放器原生接口.DALTAVO3FP_StepKeyframe(取得句柄(), -1))
    End Sub

    Public Sub 下一关键帧()
        检查结果(播放器原生接口.DALTAVO3FP_StepKeyframe(取得句柄(), 1))
    End Sub

    Public Sub 选择视频流(索引 As Integer)
        检查结果(播放器原生接口.DALTAVO3FP_SelectVideoStream(取得句柄(), 索引))
    End Sub

    Public Sub 选择音频流(索引 As Integer)
        检查结果(播放器原生接口.DALTAVO3FP_SelectAudioStream(取得句柄(), 索引))
    End Sub

    ''' <summary>
    ''' With the defaults, stream index -1 and an offset of TimeSpan.Zero (0 ticks) are sent; the
    ''' lambda captures both so 调用路径 can supply handle and pointer.
    ''' </summary>
    Public Sub 加载外部音轨(本地路径 As String, Optional 流索引 As Integer = -1, Optional 偏移 As TimeSpan = Nothing)
        调用路径(Function(h, p) 播放器原生接口.DALTAVO3FP_LoadExternalAudio(h, p, 流索引, 偏移.Ticks), 本地路径)
    End Sub

    Public Sub 清除外部音轨()
        检查结果(播放器原生接口.DALTAVO3FP_ClearExternalAudio(取得句柄()))
    End Sub

    Public Sub 设置外部音轨偏移(偏移 As TimeSpan)
        检查结果(播放器原生接口.DALTAVO3FP_SetExternalAudioOffset(取得句柄(), 偏移.Ticks))
    End Sub

    ''' <summary>
    ''' Booleans are sent as 1 or 0, and the mode as its underlying value.
    ''' </summary>
    Public Sub 设置色彩模式(
             模式 As 色彩输出模式,
             SDR峰值尼特 As Single,
             HDR峰值尼特 As Single,
             SDR纸白尼特 As Single,
             Optional 强制HDR输出 As Boolean = False)
        检查结果(播放器原生接口.DALTAVO3FP_SetColorMode(取得句柄(), CType(模式, UInteger), SDR峰值尼特, HDR峰值尼特, SDR纸白尼特, CType(If(强制HDR输出, 1, 0), UInteger)))
    End Sub

    Public Sub 设置输出窗口(窗口句柄 As IntPtr)
        检查结果(播放器原生接口.DALTAVO3FP_SetOutputWindow(取得句柄(), 窗口句柄))
    End Sub

    Public Sub 设置窗口移动状态(启用 As Boolean)
        检查结果(播放器原生接口.DALTAVO3FP_SetInteractiveMove(取得句柄(), CType(If(启用, 1, 0), UInteger)))
    End Sub

    Public Sub 设置360视角(启用 As Boolean, 水平角度 As Single, 垂直角度 As Single, Optional 视场角 As Single = 90)
        ' All three values must be finite and the field of view above zero; any failure is
        ' reported under the 视场角 name.
        If Not Single.IsFinite(水平角度) OrElse Not Single.IsFinite(垂直角度) OrElse Not Single.IsFinite(视场角) OrElse 视场角 <= 0.0! Then
            Throw New ArgumentOutOfRangeException(NameOf(视场角))
        End If
        检查结果(播放器原生接口.DALTAVO3FP_Set360View(取得句柄(), CType(If(启用, 1, 0), UInteger), 水平角度, 垂直角度, 视场角))
    End Sub

    Public Sub 设置WASAPI独占模式(独占 As Boolean)
        检查结果(播放器原生接口.DALTAVO3FP_SetAudioExclusiveMode(取得句柄(), CType(If(独占, 1, 0), UInteger)))
    End Sub

    Public Sub 设置音量(音量 As Single, Optional 静音 As Boolean = False)
        ' Accepted range is 0 through 1 inclusive; NaN and infinities are rejected because
        ' Single.IsFinite is false for them.
        If Not Single.IsFinite(音量) OrElse 音量 < 0.0! OrElse 音量 > 1.0! Then
            Throw New ArgumentOutOfRangeException(NameOf(音量))
        End If
        检查结果(播放器原生接口.DALTAVO3FP_SetVolume(取得句柄(), 音量, CType(If(静音, 1, 0), UInteger)))
    End Sub

    ''' <summary>
    ''' Subtitle, danmaku, player-info and lyrics setters differ only in the slot passed; only the
    ''' lyrics setter supplies presentation settings.
    ''' </summary>
    Public Sub 设置定时文字图层(
             画布大小 As Size,
             命令 As IReadOnlyList(Of 定时文字命令),
             序号 As ULong,
             目标帧率 As Single)
        设置定时文字图层核心(画布大小, 命令, 序号, 目标帧率, 原生定时文字图层槽位.字幕, Nothing)
    End Sub

    Public Sub 设置弹幕图层(
             画布大小 As Size,
             命令 As IReadOnlyList(Of 定时文字命令),
             序号 As ULong,
             目标帧率 As Single)
        设置定时文字图层核心(画布大小, 命令, 序号, 目标帧率, 原生定时文字图层槽位.弹幕, Nothing)
    End Sub

    Public Sub 设置播放器信息图层(
             画布大小 As Size,
             命令 As IReadOnlyList(Of 定时文字命令),
             序号 As ULong,
             目标帧率 As Single)
        设置定时文字图层核心(画布大小, 命令, 序号, 目标帧率, 原生定时文字图层槽位.播放器信息, Nothing)
    End Sub

    Public Sub 设置歌词图层(
             画布大小 As Size,
             命令 As IReadOnlyList(Of 定时文字命令),
             序号 As ULong,
             目标帧率 As Single,
             呈现设置 As 歌词呈现设置)
        ' Allowed ranges: blur radius 1–96, blur passes 0–5, downsampling 1–16, both area widths
        ' above zero, and each cover padding from 0 up to but not including 50. A radius of 0.5 or
        ' a padding of 50 is rejected.
        If Not Single.IsFinite(呈现设置.模糊半径) OrElse
           呈现设置.模糊半径 < 1.0! OrElse
           呈现设置.模糊半径 > 96.0! OrElse
           呈现设置.模糊次数 < 0 OrElse
           呈现设置.模糊次数 > 5 OrElse
           呈现设置.下采样倍率 < 1 OrElse
           呈现设置.下采样倍率 > 16 OrElse
           Not Single.IsFinite(呈现设置.封面区域宽度百分比) OrElse
           Not Single.IsFinite(呈现设置.歌词区域宽度百分比) OrElse
           呈现设置.封面区域宽度百分比 <= 0.0! OrElse
           呈现设置.歌词区域宽度百分比 <= 0.0! OrElse
           Not Single.IsFinite(呈现设置.封面左内边距百分比) OrElse
           Not Single.IsFinite(呈现设置.封面右内边距百分比) OrElse
           Not Single.IsFinite(呈现设置.封面垂直内边距百分比) OrElse
           呈现设置.封面左内边距百分比 < 0.0! OrElse
           呈现设置.封面左内边距百分比 >= 50.0! OrElse
           呈现设置.封面右内边距百分比 < 0.0! OrElse
           呈现设置.封面右内边距百分比 >= 50.0! OrElse
           呈现设置.封面垂直内边距百分比 < 0.0! OrElse
           呈现设置.封面垂直内边距百分比 >= 50.0! Then
            Throw New ArgumentOutOfRangeException(NameOf(呈现设置))
        End If
        设置定时文字图层核心(画布大小, 命令, 序号, 目标帧率, 原生定时文字图层槽位.歌词, 呈现设置)
    End Sub

    ''' <summary>
    ''' Growth starts from the larger of 16 and the current length and doubles; from length 0,
    ''' needing 40 gives 16, 32, then 64. ReDim drops old contents, so callers must refill the
    ''' buffer after growth.
    ''' </summary>
    Private Sub 确保定时文字原生容量(所需 As Integer)
        If 所需 <= 定时文字原生缓冲.Length Then Exit Sub
        Dim 新容量 As Integer = Math.Max(16, 定时文字原生缓冲.Length)
        Do While 新容量 < 所需
            新容量 *= 2
        Loop
        ' The old pin is released before the array is replaced, and the new array is pinned at
        ' once so its address stays valid for native code.
        If 定时文字原生缓冲句柄.IsAllocated Then 定时文字原生缓冲句柄.Free()
        ReDim 定时文字原生缓冲(新容量 - 1)
        定时文字原生缓冲句柄 = GCHandle.Alloc(定时文字原生缓冲, GCHandleType.Pinned)
    End Sub

    ''' <summary>
    ''' The lookup uses ordinal keys. Cached pointers are reused for repeated strings, while past
    ''' the limit each call allocates a fresh UTF-8 copy.
    ''' </summary>
    Private Function 取得定时文字UTF8指针(值 As String) As IntPtr
        Dim 指针 As IntPtr
        If 定时文字UTF8缓存.TryGetValue(值, 指针) Then Return 指针
        指针 = Marshal.StringToCoTaskMemUTF8(值)
        If 定时文字UTF8缓存.Count < 定时文字UTF8缓存上限 Then
            定时文字UTF8缓存.Add(值, 指针)
        Else
            定时文字临时指针.Add(指针)
        End If
        Return 指针
    End Function

    Public ReadOnly Property 当前定时文字状态 As 定时文字状态
        Get
            ' Size and version are set before the call; 检查结果 throws on failure, so a status object
            ' is built only from a successful read.
            Dim 原生状态 As New 原生定时文字状态()
            原生状态.大小 = 原生定时文字状态大小
            原生状态.版本 = 1UI
            检查结果(播放器原生接口.DALTAVO3FP_GetTimedTextStatus(取得句柄(), 原生状态))
            Return New 定时文字状态(原生状态)
        End Get
    End Property

    Public ReadOnly Property 当前弹幕状态 As 定时文字状态
        Get
            Dim 原生状态 As New 原生定时文字状态()
            原生状态.大小 = 原生定时文字状态大小
            原生状态.版本 = 1UI
            检查结果(播放器原生接口.DALTAVO3FP_GetDanmakuStatus(取得句柄(), 原生状态))
            Return New 定时文字状态(原生状态)
        End Get
    End Property

    Public ReadOnly Property 当前歌词状态 As 定时文字状态
        Get
            Dim 原生状态 As New 原生定时文字状态()
            原生状态.大小 = 原生定时文字状态大小
            原生状态.版本 = 1UI
            检查结果(播放器原生接口.DALTAVO3FP_GetLyricsStatus(取得句柄(), 原生状态))
            Return New 定时文字状态(原生状态)
        End Get
    End Property

    Public ReadOnly Property 当前快照 As 播放器快照
        Get
            ' The snapshot struct is sent with version 8, unlike the version 1 used by the status
            ' structs above.
            Dim 原生快照 As New 原生播放器快照()
            原生快照.大小 = 原生播放器快照大小
            原生快照.版本 = 8UI
            检查结果(播放器原生接口.DALTAVO3FP_GetSnapshot(取得句柄(), 原生快照))
            Return New 播放器快照(原生快照)
        End Get
    End Property

    ''' <summary>读取当前 SDR 输出帧中指定坐标的原始像素。</summary>
    Public Function 读取视频输出原始像素(X As Integer, Y As Integer) As 视频输出原始像素
        ' Negatives are rejected here because the CUInt conversion below would otherwise overflow.
        If X < 0 Then Throw New ArgumentOutOfRangeException(NameOf(X))
        If Y < 0 Then Throw New ArgumentOutOfRangeException(NameOf(Y))

        Dim 原生探针 As New 原生视频像素探针()
        原生探针.大小 = 原生视频像素探针大小
        原生探针.版本 = 1UI
        原生探针.X = CUInt(X)
        原生探针.Y = CUInt(Y)
        检查结果(播放器原生接口.DALTAVO3FP_ReadVideoPixel(取得句柄(), 原生探针))
        Return New 视频输出原始像素(原生探针)
    End Function

    ''' <summary>读取当前 SDR 输出帧中指定坐标的最终显示图像像素。</summary>
    Public Function 读取视频输出像素(X As Integer, Y As Integer) As Color
        ' Raw channels are expected as floats; each is clamped to 0–1 and scaled to a byte.
        Dim 原始 = 读取视频输出原始像素(X, Y)
        Return Color.FromArgb(通道到字节(原始.Alpha), 通道到字节(原始.红), 通道到字节(原始.绿), 通道到字节(原始.蓝))
    End Function

    Private Shared Function 通道到字节(值 As Single) As Integer
        ' CInt rounds to even, so 0.5 gives 127.5 and then 128; values above 1 give 255 and below
        ' 0 give 0.
        Return CInt(Math.Clamp(值, 0.0!, 1.0!) * 255.0!)
    End Function

    ''' <summary>读取当前输出音频块的每声道峰值。</summary>
    Public Function 读取音频峰值() As Single()
        Dim 原生峰值 As New 原生音频峰值()
        原生峰值.大小 = 原生音频峰值大小
        原生峰值.版本 = 2UI
        ' The input array is sized to eight entries before the call, matching the eight-channel
        ' cap applied to the results.
        ReDim 原生峰值.输入峰值(7)
        检查结果(播放器原生接口.DALTAVO3FP_GetAudioPeakLevels(取得句柄(), 原生峰值))
        ' Output peaks live in eight separate fields, so the count is capped at 8 and copied field
        ' by field; with 6 channels, elements 0–5 come from 峰值1 through 峰值6.
        Dim 声道数 = Math.Min(CInt(原生峰值.声道数), 8)
        If 声道数 = 0 Then Return Array.Empty(Of Single)()
        Dim 结果值(声道数 - 1) As Single
        结果值(0) = 原生峰值.峰值1
        If 声道数 > 1 Then 结果值(1) = 原生峰值.峰值2
        If 声道数 > 2 Then 结果值(2) = 原生峰值.峰值3
        If 声道数 > 3 Then 结果值(3) = 原生峰值.峰值4
        If 声道数 > 4 Then 结果值(4) = 原生峰值.峰值5
        If 声道数 > 5 Then 结果值(5) = 原生峰值.峰值6
        If 声道数 > 6 Then 结果值(6) = 原生峰值.峰值7
        If 声道数 > 7 Then 结果值(7) = 原生峰值.峰值8
        Return 结果值
    End Function

    ''' <summary>读取播放器接收到的输入音频块每声道峰值。</summary>
    Public Function 读取输入音频峰值() As Single()
        Dim 原生峰值 As New 原生音频峰值()
        原生峰值.大小 = 原生音频峰值大小
        原生峰值.版本 = 2UI
        ReDim 原生峰值.输入峰值(7)
        检查结果(播放器原生接口.DALTAVO3FP_GetAudioPeakLevels(取得句柄(), 原生峰值))
        ' Uses the same native call as 读取音频峰值 but the input channel count and the input array,
        ' taking only the first N entries.
        Dim 声道数 = Math.Min(CInt(原生峰值.输入声道数), 8)
        If 声道数 = 0 Then Return Array.Empty(Of Single)()
        Return 原生峰值.输入峰值.Take(声道数).ToArray()
    End Function

    Public ReadOnly Property 当前媒体信息 As 媒体信息
        Get
            Dim 信息JSON = 读取原生文本(AddressOf 播放器原生接口.DALTAVO3FP_GetMediaInfo)
            ' Empty or blank text yields Nothing rather than a deserialization error.
            If String.IsNullOrWhiteSpace(信息JSON) Then Return Nothing
            Return JsonSerializer.Deserialize(Of 媒体信息)(信息JSON)
        End Get
    End Property

    Public ReadOnly Property 最后错误消息 As String
        Get
            Return 读取原生文本(AddressOf 播放器原生接口.DALTAVO3FP_GetLastError)
        End Get
    End Property

    Public ReadOnly Property 当前光盘状态 As 光盘状态
        Get
            ' No blank check here, so empty text from native code makes JsonSerializer throw.
            Dim 状态JSON = 读取原生文本(AddressOf 播放器原生接口.DALTAVO3FP_GetDiscStatus)
            Return JsonSerializer.Deserialize(Of 光盘状态)(状态JSON)
        End Get
    End Property

    Public Sub 光盘导航(命令 As 光盘命令, Optional 参数 As Integer = 0, Optional Y As Integer = 0)
        检查结果(播放器原生接口.DALTAVO3FP_DiscNavigate(取得句柄(), CInt(命令), 参数, Y))
    End Sub

    Public Function 读取SDR合成帧(Optional 仅光盘层 As Boolean = False) As Bitmap
        Const 原生帧最大像素数 As ULong = 16777216UL
        Dim 标记 As UInteger = CType(If(仅光盘层, 1, 0), UInteger)
        Dim 宽度 As UInteger
        Dim 高度 As UInteger
        ' The first call passes no buffer only to learn the frame size; 缓冲区不足 is the expected
        ' result, other failures throw, and success passes through.
        Dim 结果 = 播放器原生接口.DALTAVO3FP_CopySdrFrame(取得句柄(), IntPtr.Zero, 0UI, 宽度, 高度, 标记)
        If 结果 <> 原生播放器结果.缓冲区不足 Then 检查结果(结果)
        ' The cap is 16,777,216 pixels, e.g. 4096 by 4096, which keeps the byte count at 4 per
        ' pixel within Int32 range.
        If 宽度 = 0UI OrElse 高度 = 0UI OrElse CType(宽度, ULong) * 高度 > 原生帧最大像素数 Then
            Throw New InvalidOperationException("帧尺寸无效。")
        End If
        ' The product is computed in Decimal so width times height times 4 cannot overflow before
        ' the range-checked conversion.
        Dim 帧像素(Convert.ToInt32(CType(宽度, Decimal) * 高度 * 4D) - 1) As Byte
        Dim 帧像素句柄 = GCHandle.Alloc(帧像素, GCHandleType.Pinned)
        Try
            检查结果(播放器原生接口.DALTAVO3FP_CopySdrFrame(
                取得句柄(),
                帧像素句柄.AddrOfPinnedObject(),
                CUInt(帧像素.Length),
                宽度,
                高度,
                标记))
            ' The wrapper bitmap only views the pinned buffer with a stride of width×4; the clone
            ' is what gets returned, and the wrapper is disposed before the buffer is unpinned in
            ' Finally.
            Using 帧跨度位图 As New Bitmap(CInt(宽度), CInt(高度), CInt(宽度 * 4UL), PixelFormat.Format32bppPArgb, 帧像素句柄.AddrOfPinnedObject())
                Return 帧跨度位图.Clone(New Rectangle(0, 0, CInt(宽度), CInt(高度)), PixelFormat.Format32bppPArgb)
            End Using
        Finally
            帧像素句柄.Free()
        End Try
    End Function

#End Region

#Region "模块方法"

    ''' <summary>
    ''' Blank paths are rejected before any allocation; the UTF-8 copy is freed even when 检查结果
    ''' throws.
    ''' </summary>
    Private Sub 调用路径(调用 As 路径调用, 值 As String)
        ArgumentException.ThrowIfNullOrWhiteSpace(值, NameOf(值))
        Dim 路径 = Marshal.StringToCoTaskMemUTF8(值)
        Try
            检查结果(调用(取得句柄(), 路径))
        Finally
            Marshal.FreeCoTaskMem(路径)
        End Try
    End Sub

    ''' <summary>
    ''' Two-call protocol: the first call returns the needed size, including the terminator. A
    ''' size of 1 or less therefore means empty text. Without 检查失败 a failed call yields empty
    ''' text instead of going to 检查结果, which reads the last error through this method.
    ''' </summary>
    Private Function 读取原生文本(调用 As 文本调用, Optional 检查失败 As Boolean = True) As String
        Dim 所需大小 As UInteger
        Dim 结果 = 调用(取得句柄(), IntPtr.Zero, 0UI, 所需大小)
        If 结果 <> 原生播放器结果.缓冲区不足 AndAlso 结果 <> 原生播放器结果.成功 Then
            If Not 检查失败 Then Return String.Empty
            检查结果(结果)
        End If
        ' With the terminator counted, a size of 0 or 1 needs no second call.
        If 所需大小 <= 1UI Then Return String.Empty

        Dim 缓冲区 = Marshal.AllocHGlobal(CInt(所需大小))
        Try
            结果 = 调用(取得句柄(), 缓冲区, 所需大小, 所需大小)
            ' The second call reuses 所需大小 as both capacity and output size.
            If Not 检查失败 AndAlso 结果 <> 原生播放器结果.成功 Then Return String.Empty
            检查结果(结果)
            Return Marshal.PtrToStringUTF8(缓冲区)
        Finally
            Marshal.FreeHGlobal(缓冲区)
        End Try
    End Function

    Private Function 取得句柄() As 播放器原生句柄
        ' Every native call obtains the handle here, so any use after disposal throws
        ' ObjectDisposedException.
        ObjectDisposedException.ThrowIf(Threading.Volatile.Read(已释放) <> 0, Me)
        Return 句柄
    End Function

    Private Sub 检查结果(结果 As 原生播放器结果)
        If 结果 <> 原生播放器结果.成功 Then
            ' The fallback message holds only the numeric result, for example a code of 5 without
            ' native text gives "3FP 操作失败（5）。".
            Dim 消息 = $"3FP 操作失败（{CInt(结果)}）。"
            Try
                ' Failures while reading the native text are swallowed, so the original result
                ' code is always the one thrown.
                Dim 错误消息 = 读取原生文本(AddressOf 播放器原生接口.DALTAVO3FP_GetLastError, False)
                If Not String.IsNullOrWhiteSpace(错误消息) Then
                    消息 = 错误消息
                End If
            Catch
            End Try
            Throw New 播放器异常(CInt(结果), 消息)
        End If
    End Sub

    ''' <summary>
    ''' Runs on whatever thread native code calls from; every exception is caught so none crosses
    ''' back into native code.
    ''' </summary>
    Private Shared Sub 接收原生事件(上下文 As IntPtr, 事件类型 As UInteger, 详情UTF8 As IntPtr)
        Try
            ' The context is a GCHandle whose target is the 回调状态 holding the weak session
            ' reference.
            Dim 上下文句柄 = GCHandle.FromIntPtr(上下文)
            Dim 状态 = TryCast(上下文句柄.Target, 回调状态)
            Dim 会话 As 播放器会话 = Nothing
            If 状态?.目标 IsNot Nothing AndAlso 状态.目标.TryGetTarget(会话) Then
                会话.投递事件(New 播放器事件参数(CType(事件类型, 播放器事件类型), Marshal.PtrToStringUTF8(详情UTF8)))
            End If
        Catch
        End Try
    End Sub

    Private Sub 投递事件(参数 As 播放器事件参数)
        ' Events arriving after disposal are dropped, and queued ones recheck the flag before they
        ' are raised.
        If Threading.Volatile.Read(已释放) <> 0 Then Exit Sub

        If 同步上下文 IsNot Nothing Then
            同步上下文.Post(Sub(state As Object)
                                If Threading.Volatile.Read(已释放) <> 0 Then Exit Sub
                                引发事件(参数)
                            End Sub, Nothing)
            Exit Sub
        End If

        待处理事件.Enqueue(参数)
        ' If a drain is already scheduled, the queued event will be picked up by it, so no second
        ' work item is queued.
        If Threading.Interlocked.CompareExchange(事件排程中, 1, 0) <> 0 Then
            Exit Sub
        End If

        Threading.ThreadPool.QueueUserWorkItem(
            Sub(state As Object)
                排空事件()
            End Sub)
    End Sub

    Private Sub 排空事件()
        Do
            Dim 参数 As 播放器事件参数 = Nothing
            ' Subscriber exceptions are swallowed so one faulty handler cannot stop later events;
            ' disposal stops dequeuing and leaves the rest unraised.
            Do While Threading.Volatile.Read(已释放) = 0 AndAlso
                     待处理事件.TryDequeue(参数)
                Try
                    引发事件(参数)
                Catch
                End Try
            Loop

            ' After clearing the flag, the queue is checked again and the flag reclaimed, so an
            ' event enqueued just before the reset is not stranded; if another producer claimed it
            ' first, this drain exits.
            Threading.Interlocked.Exchange(事件排程中, 0)
        Loop While Not 待处理事件.IsEmpty AndAlso
                   Threading.Interlocked.CompareExchange(事件排程中, 1, 0) = 0
    End Sub

    Private Sub 引发事件(参数 As 播放器事件参数)
        ' The general event fires for every event type; the matching specific event follows, and
        ' types without a case raise only the general one.
        RaiseEvent 播放器事件(Me, 参数)

        Select Case 参数.类型
            Case 播放器事件类型.状态变化
                RaiseEvent 状态变化(Me, 参数)
            Case 播放器事件类型.打开完成
                RaiseEvent 打开完成(Me, 参数)
            Case 播放器事件类型.操作完成
                RaiseEvent 操作完成(Me, 参数)
            Case 播放器事件类型.播放结束
                RaiseEvent 播放结束(Me, 参数)
            Case 播放器事件类型.错误
                RaiseEvent 错误(Me, 参数)
            Case 播放器事件类型.色彩模式变化
                RaiseEvent 色彩模式变化(Me, 参数)
            Case 播放器事件类型.设备变化
                RaiseEvent 设备变化(Me, 参数)
        End Select
    End Sub

    ''' <summary>
    ''' Parse errors, a missing property or a non-string value all fall back to the fixed message; a
    ''' JSON null message returns Nothing.
    ''' </summary>
    Private Shared Function 读取事件消息(JSON As String) As String
        Try
            Using 文档 = JsonDocument.Parse(JSON)
                Dim 消息元素 As JsonElement
                If 文档.RootElement.TryGetProperty("message", 消息元素) Then
                    Return 消息元素.GetString()
                End If
            End Using
        Catch
        End Try
        Return "打开媒体失败。"
    End Function

#End Region

End Class
