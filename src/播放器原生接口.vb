Imports System.Runtime.InteropServices

''' <summary>
''' 3FP 原生播放引擎的入口点。All entry points use Cdecl and return a 原生播放器结果.
''' </summary>
Friend NotInheritable Class 播放器原生接口

    ''' <summary>
    ''' Every entry point below binds to this one library name, so the runtime's native library
    ''' search resolves all of them to the same module.
    ''' </summary>
    Private Const 库名 As String = "DALTAVO3FP"

    ''' <summary>
    ''' Only shared declarations live here, so the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The configuration goes by reference, as a pointer to the struct. The marshaller wraps the
    ''' returned pointer in a new 播放器原生句柄, and the session treats Nothing or an invalid handle (zero
    ''' or -1) as failure, freeing its callback GCHandle before it throws.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_Create(ByRef 配置 As 原生播放器配置) As 播放器原生句柄
    End Function

    ''' <summary>
    ''' Takes a raw IntPtr rather than 播放器原生句柄 because it is called from ReleaseHandle, which runs
    ''' while that SafeHandle is being released and passes its inner handle value.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Sub DALTAVO3FP_Destroy(句柄 As IntPtr)
    End Sub

    ''' <summary>
    ''' The path arrives as a pointer to UTF-8 bytes that the caller prepares, not as a marshalled
    ''' String, so the encoding does not depend on the marshaller's charset setting.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_Open(句柄 As 播放器原生句柄, 路径UTF8 As IntPtr) As 原生播放器结果
    End Function

    ''' <summary>
    ''' Passing 播放器原生句柄 rather than IntPtr makes the marshaller hold a reference on the handle for
    ''' the length of the call, so a concurrent Dispose cannot destroy the engine during it.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_Close(句柄 As 播放器原生句柄) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_Play(句柄 As 播放器原生句柄) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_Pause(句柄 As 播放器原生句柄) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_Stop(句柄 As 播放器原生句柄) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_DiscardAudioOutput(句柄 As 播放器原生句柄) As 原生播放器结果
    End Function

    ''' <summary>位置 is in 100 ns units (TimeSpan ticks).</summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_Seek(句柄 As 播放器原生句柄, 位置 As Long) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SeekKeyframe(句柄 As 播放器原生句柄, 位置 As Long) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SeekFrame(句柄 As 播放器原生句柄, 帧序号 As Long) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_StepFrame(句柄 As 播放器原生句柄, 方向 As Integer) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_StepKeyframe(句柄 As 播放器原生句柄, 方向 As Integer) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SelectVideoStream(句柄 As 播放器原生句柄, 索引 As Integer) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SelectAudioStream(句柄 As 播放器原生句柄, 索引 As Integer) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_LoadExternalAudio(句柄 As 播放器原生句柄, 路径UTF8 As IntPtr, 流索引 As Integer, 偏移 As Long) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_ClearExternalAudio(句柄 As 播放器原生句柄) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SetExternalAudioOffset(句柄 As 播放器原生句柄, 偏移 As Long) As 原生播放器结果
    End Function

    ''' <summary>
    ''' Switches such as 强制HDR输出 here, and 启用, 独占 and 静音 below, travel as UInteger rather than
    ''' Boolean, so the native side receives a plain 32-bit value.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SetColorMode(句柄 As 播放器原生句柄, 模式 As UInteger, SDR峰值尼特 As Single, HDR峰值尼特 As Single, SDR纸白尼特 As Single, 强制HDR输出 As UInteger) As 原生播放器结果
    End Function

    ''' <summary>
    ''' The form passes the picture control's raw window handle here before any media is opened.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SetOutputWindow(句柄 As 播放器原生句柄, 窗口句柄 As IntPtr) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SetInteractiveMove(句柄 As 播放器原生句柄, 启用 As UInteger) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_Set360View(句柄 As 播放器原生句柄, 启用 As UInteger, 水平角度 As Single, 垂直角度 As Single, 视场角 As Single) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SetAudioExclusiveMode(句柄 As 播放器原生句柄, 独占 As UInteger) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SetVolume(句柄 As 播放器原生句柄, 音量 As Single, 静音 As UInteger) As 原生播放器结果
    End Function

    ''' <summary>
    ''' The layer's 命令 field points to 命令数 records spaced 命令大小 bytes apart, or is IntPtr.Zero when
    ''' the session has no pinned buffer.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_SetTimedTextLayer(句柄 As 播放器原生句柄, ByRef 图层 As 原生定时文字图层) As 原生播放器结果
    End Function

    ''' <summary>
    ''' This call and the two status calls below all fill the same 原生定时文字状态 layout.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_GetTimedTextStatus(句柄 As 播放器原生句柄, ByRef 状态 As 原生定时文字状态) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_GetDanmakuStatus(句柄 As 播放器原生句柄, ByRef 状态 As 原生定时文字状态) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_GetLyricsStatus(句柄 As 播放器原生句柄, ByRef 状态 As 原生定时文字状态) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_GetSnapshot(句柄 As 播放器原生句柄, ByRef 快照 As 原生播放器快照) As 原生播放器结果
    End Function

    ''' <summary>
    ''' The probe carries X and Y in and the four channel values out in one struct, and 视频输出原始像素
    ''' copies only the channels.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_ReadVideoPixel(句柄 As 播放器原生句柄, ByRef 探针 As 原生视频像素探针) As 原生播放器结果
    End Function

    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_GetAudioPeakLevels(句柄 As 播放器原生句柄, ByRef 峰值 As 原生音频峰值) As 原生播放器结果
    End Function

    ''' <summary>
    ''' The text calls follow one protocol: 所需大小 receives the UTF-8 size with its terminator,
    ''' and a missing or small buffer answers 缓冲区不足.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_GetMediaInfo(句柄 As 播放器原生句柄, 输出 As IntPtr, 输出大小 As UInteger, ByRef 所需大小 As UInteger) As 原生播放器结果
    End Function

    ''' <summary>
    ''' Uses the same size protocol as GetMediaInfo and gives the text behind a non-zero 原生播放器结果.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_GetLastError(句柄 As 播放器原生句柄, 输出 As IntPtr, 输出大小 As UInteger, ByRef 所需大小 As UInteger) As 原生播放器结果
    End Function

    ''' <summary>
    ''' Also sized by that protocol. The JSON it returns maps onto 光盘状态 through that class's
    ''' JsonPropertyName names.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_GetDiscStatus(句柄 As 播放器原生句柄, 输出 As IntPtr, 输出大小 As UInteger, ByRef 所需大小 As UInteger) As 原生播放器结果
    End Function

    ''' <summary>
    ''' 命令 takes a 光盘命令 value as an Integer, and 参数 and Y are used as that enum describes.
    ''' </summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_DiscNavigate(句柄 As 播放器原生句柄, 命令 As Integer, 参数 As Integer, Y As Integer) As 原生播放器结果
    End Function

    ''' <summary>标记 1 copies the disc menu layer instead of the composed frame.</summary>
    <DllImport(库名, CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function DALTAVO3FP_CopySdrFrame(句柄 As 播放器原生句柄, 输出 As IntPtr, 输出大小 As UInteger, ByRef 宽度 As UInteger, ByRef 高度 As UInteger, 标记 As UInteger) As 原生播放器结果
    End Function

End Class

''' <summary>引擎实例的句柄；释放时销毁引擎。</summary>
Friend NotInheritable Class 播放器原生句柄
    Inherits Microsoft.Win32.SafeHandles.SafeHandleZeroOrMinusOneIsInvalid

    ''' <summary>
    ''' The interop marshaller creates the handle through this parameterless constructor when
    ''' DALTAVO3FP_Create returns. True makes the handle owned, so ReleaseHandle runs on dispose or
    ''' finalization.
    ''' </summary>
    Public Sub New()
        MyBase.New(True)
    End Sub

    ''' <summary>
    ''' SafeHandle calls this at most once, and only for a handle that is neither zero nor -1. It
    ''' reports success unconditionally because Destroy returns nothing to check.
    ''' </summary>
    Protected Overrides Function ReleaseHandle() As Boolean
        播放器原生接口.DALTAVO3FP_Destroy(handle)
        Return True
    End Function
End Class

''' <summary>
''' 原生调用的结果码；0 为成功，其他值为失败，原因由 DALTAVO3FP_GetLastError 说明。
''' </summary>
Friend Enum 原生播放器结果
    成功 = 0
    缓冲区不足 = 4
End Enum

''' <summary>引擎线程调用的事件回调；详情为 UTF-8 JSON。</summary>
<UnmanagedFunctionPointer(CallingConvention.Cdecl)>
Friend Delegate Sub 原生播放器回调(上下文 As IntPtr, 事件类型 As UInteger, 详情UTF8 As IntPtr)

''' <summary>
''' The value is sent unchanged as 原生定时文字图层.槽位 through CUInt, so these numbers must stay in step
''' with the engine's slots.
''' </summary>
Friend Enum 原生定时文字图层槽位
    字幕 = 0
    弹幕 = 1
    播放器信息 = 2
    歌词 = 3
End Enum

<StructLayout(LayoutKind.Sequential)>
Friend Structure 原生播放器配置
    Friend 大小 As UInteger
    Friend 版本 As UInteger
    ''' <summary>
    ''' Marshalled as an unmanaged function pointer, so the delegate object must stay reachable for
    ''' as long as the engine can call it.
    ''' </summary>
    Friend 回调 As 原生播放器回调
    ''' <summary>
    ''' A GCHandle turned into an IntPtr. It comes back as the callback's first argument and leads
    ''' to a 回调状态 that holds the session only through a WeakReference.
    ''' </summary>
    Friend 上下文 As IntPtr
End Structure

<StructLayout(LayoutKind.Sequential)>
Friend Structure 原生播放器快照
    Friend 大小 As UInteger
    Friend 版本 As UInteger
    Friend 状态 As UInteger
    Friend 当前视频流 As Integer
    Friend 播放位置100纳秒 As Long
End Structure

<StructLayout(LayoutKind.Sequential)>
Friend Structure 原生视频像素探针
    Friend 大小 As UInteger
    Friend 版本 As UInteger
    Friend X As UInteger
    Friend Y As UInteger
    Friend Alpha As Single
    Friend 红 As Single
    Friend 绿 As Single
    Friend 蓝 As Single
End Structure

<StructLayout(LayoutKind.Sequential)>
Friend Structure 原生音频峰值
    Friend 大小 As UInteger
    Friend 版本 As UInteger
    Friend 声道数 As UInteger
    Friend 峰值1 As Single
    Friend 峰值2 As Single
    Friend 峰值3 As Single
    Friend 峰值4 As Single
    Friend 峰值5 As Single
    Friend 峰值6 As Single
    Friend 峰值7 As Single
    Friend 峰值8 As Single
    Friend 输入声道数 As UInteger
    ''' <summary>
    ''' ByValArray lays out 8 Singles inline. It also makes the struct non-blittable, so the struct
    ''' is copied in and out rather than pinned.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
    Friend 输入峰值() As Single
End Structure

''' <summary>
''' One entry of the pinned command array. Only blittable fields, so the array can be pinned;
''' text and font are UTF-8 pointers, pixels a pointer into the pinned bitmap.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Friend Structure 原生定时文字命令
    Friend 大小 As UInteger
    Friend 版本 As UInteger
    ''' <summary>
    ''' This and 字体UTF8 stay IntPtr.Zero for bitmap commands, because the session fills the text and
    ''' font pointers only when 是位图 is false.
    ''' </summary>
    Friend 文本UTF8 As IntPtr
    Friend 字体UTF8 As IntPtr
    Friend 字号 As Single
    Friend 样式 As UInteger
    Friend 前景色ARGB As UInteger
    Friend 描边色ARGB As UInteger
    Friend 描边宽度 As Single
    Friend 阴影色ARGB As UInteger
    Friend 阴影X偏移 As Single
    Friend 阴影Y偏移 As Single
    Friend X As Single
    Friend Y As Single
    Friend 宽度 As Single
    Friend 高度 As Single
    Friend 水平对齐 As Integer
    Friend 垂直对齐 As Integer
    ''' <summary>
    ''' Set to 1 for a bitmap and left at the default 0 for text. Using a UInteger flag rather than
    ''' Boolean keeps the struct blittable.
    ''' </summary>
    Friend 是位图 As UInteger
    Friend 位图宽度 As Integer
    Friend 位图高度 As Integer
    Friend 位图行跨度 As Integer
    Friend 内容标识 As ULong
    ''' <summary>
    ''' Valid only during the SetTimedTextLayer call, because the session frees its pin in the
    ''' Finally right afterwards.
    ''' </summary>
    Friend 位图像素BGRA As IntPtr
End Structure

''' <summary>One layer hand-over; the lyrics slot also carries the 歌词呈现设置 fields.</summary>
<StructLayout(LayoutKind.Sequential)>
Friend Structure 原生定时文字图层
    Friend 大小 As UInteger
    Friend 版本 As UInteger
    Friend 槽位 As UInteger
    Friend 命令大小 As UInteger
    ''' <summary>
    ''' The renderer's counter starts at 1 and advances only when the submit delegate returns True,
    ''' so a retried frame reuses the same number.
    ''' </summary>
    Friend 序号 As ULong
    Friend 目标帧率 As Single
    Friend 画布宽度 As Integer
    Friend 画布高度 As Integer
    Friend 命令数 As UInteger
    Friend 命令 As IntPtr
    ''' <summary>
    ''' The blur and percentage fields come from 歌词呈现设置. The renderer's defaults are radius 20, 5
    ''' passes, downsample 4, and a 40% cover beside 60% lyrics.
    ''' </summary>
    Friend 模糊半径 As Single
    Friend 模糊次数 As Integer
    Friend 下采样倍率 As Integer
    Friend 遮罩颜色ARGB As UInteger
    Friend 封面区域宽度百分比 As Single
    Friend 歌词区域宽度百分比 As Single
    Friend 封面左内边距百分比 As Single
    Friend 封面右内边距百分比 As Single
    Friend 封面垂直内边距百分比 As Single
End Structure

<StructLayout(LayoutKind.Sequential)>
Friend Structure 原生定时文字状态
    Friend 大小 As UInteger
    Friend 版本 As UInteger
    Friend 已提交序号 As ULong
    Friend 已绘制序号 As ULong
    Friend 命令数 As UInteger
    Friend 画布宽度 As UInteger
    Friend 画布高度 As UInteger
    Friend 图层呈现帧数 As UInteger
    Friend 可见像素数 As ULong
    Friend 精灵缓存命中次数 As ULong
    Friend 精灵缓存未命中次数 As ULong
    Friend 后备缓冲获取次数 As ULong
    Friend 合成像素着色器调用次数 As ULong
End Structure
