Option Strict On

Imports System.Runtime.InteropServices

Partial Public NotInheritable Class 播放器会话

    ''' <summary>The GCHandle to the 回调状态 that the engine gets as its callback context.</summary>
    Private ReadOnly 回调状态句柄 As GCHandle

    ''' <summary>
    ''' Creates the engine. Events are later raised on the SynchronizationContext current here,
    ''' or on the thread pool when there is none.
    ''' </summary>
    Public Sub New()
        同步上下文 = Threading.SynchronizationContext.Current
        定时文字原生缓冲 = Array.Empty(Of 原生定时文字命令)()
        回调状态句柄 = GCHandle.Alloc(New 回调状态() With {.目标 = New WeakReference(Of 播放器会话)(Me)})
        Dim 配置 As New 原生播放器配置() With {
            .大小 = 原生播放器配置大小,
            .版本 = 1UI,
            .回调 = 共享原生回调,
            .上下文 = GCHandle.ToIntPtr(回调状态句柄)
        }
        句柄 = 播放器原生接口.DALTAVO3FP_Create(配置)
        If 句柄 Is Nothing OrElse 句柄.IsInvalid Then
            回调状态句柄.Free()
            Throw New 播放器异常(-1, "无法创建 3FP 播放器。")
        End If
    End Sub

    ''' <summary>
    ''' Cancels a pending 打开Async, destroys the engine (which waits for its thread, so no callback
    ''' can still use the context) and only then frees the context and the pinned buffers.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Threading.Interlocked.Exchange(已释放, 1) <> 0 Then Return
        释放取消源.Cancel()
        句柄.Dispose()
        回调状态句柄.Free()
        SyncLock 定时文字提交锁
            If 定时文字原生缓冲句柄.IsAllocated Then 定时文字原生缓冲句柄.Free()
            For Each 指针 In 定时文字UTF8缓存.Values
                Marshal.FreeCoTaskMem(指针)
            Next
            定时文字UTF8缓存.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fills the pinned native buffer from the commands and hands the layer to the engine, which
    ''' copies what it needs during the call. Temporary strings and bitmap pins are released
    ''' afterwards, also when the call fails.
    ''' </summary>
    Private Sub 设置定时文字图层核心(
             画布大小 As Size,
             命令 As IReadOnlyList(Of 定时文字命令),
             序号 As ULong,
             目标帧率 As Single,
             槽位 As 原生定时文字图层槽位,
             呈现设置 As 歌词呈现设置)
        SyncLock 定时文字提交锁
            Dim 原生句柄 = 取得句柄()
            Try
                确保定时文字原生容量(命令.Count)
                For 索引 = 0 To 命令.Count - 1
                    Dim 项 = 命令(索引)
                    Dim 原生 As New 原生定时文字命令() With {
                        .大小 = 原生定时文字命令大小,
                        .版本 = 1UI,
                        .字号 = 项.字号,
                        .样式 = CUInt(项.样式),
                        .前景色ARGB = 项.前景色ARGB,
                        .描边色ARGB = 项.描边色ARGB,
                        .描边宽度 = 项.描边宽度,
                        .阴影色ARGB = 项.阴影色ARGB,
                        .阴影X偏移 = 项.阴影X偏移,
                        .阴影Y偏移 = 项.阴影Y偏移,
                        .X = 项.X,
                        .Y = 项.Y,
                        .宽度 = 项.宽度,
                        .高度 = 项.高度,
                        .水平对齐 = CInt(项.水平对齐),
                        .垂直对齐 = CInt(项.垂直对齐),
                        .内容标识 = 项.内容标识
                    }
                    If 项.是位图 Then
                        Dim 固定句柄 = GCHandle.Alloc(项.位图像素BGRA, GCHandleType.Pinned)
                        定时文字位图固定句柄.Add(固定句柄)
                        原生.是位图 = 1UI
                        原生.位图像素BGRA = 固定句柄.AddrOfPinnedObject()
                        原生.位图宽度 = 项.位图宽度
                        原生.位图高度 = 项.位图高度
                        原生.位图行跨度 = 项.位图行跨度
                    Else
                        原生.文本UTF8 = 取得定时文字UTF8指针(If(项.文本, String.Empty))
                        原生.字体UTF8 = 取得定时文字UTF8指针(If(项.字体, String.Empty))
                    End If
                    定时文字原生缓冲(索引) = 原生
                Next
                Dim 图层 As New 原生定时文字图层() With {
                    .大小 = 原生定时文字图层大小,
                    .版本 = 1UI,
                    .槽位 = CUInt(槽位),
                    .命令大小 = 原生定时文字命令大小,
                    .序号 = 序号,
                    .目标帧率 = 目标帧率,
                    .画布宽度 = 画布大小.Width,
                    .画布高度 = 画布大小.Height,
                    .命令数 = CUInt(命令.Count),
                    .命令 = If(定时文字原生缓冲句柄.IsAllocated, 定时文字原生缓冲句柄.AddrOfPinnedObject(), IntPtr.Zero),
                    .模糊半径 = 呈现设置.模糊半径,
                    .模糊次数 = 呈现设置.模糊次数,
                    .下采样倍率 = 呈现设置.下采样倍率,
                    .遮罩颜色ARGB = 呈现设置.遮罩颜色ARGB,
                    .封面区域宽度百分比 = 呈现设置.封面区域宽度百分比,
                    .歌词区域宽度百分比 = 呈现设置.歌词区域宽度百分比,
                    .封面左内边距百分比 = 呈现设置.封面左内边距百分比,
                    .封面右内边距百分比 = 呈现设置.封面右内边距百分比,
                    .封面垂直内边距百分比 = 呈现设置.封面垂直内边距百分比
                }
                检查结果(播放器原生接口.DALTAVO3FP_SetTimedTextLayer(原生句柄, 图层))
            Finally
                For Each 指针 In 定时文字临时指针
                    Marshal.FreeCoTaskMem(指针)
                Next
                定时文字临时指针.Clear()
                For Each 固定句柄 In 定时文字位图固定句柄
                    固定句柄.Free()
                Next
                定时文字位图固定句柄.Clear()
            End Try
        End SyncLock
    End Sub

End Class
