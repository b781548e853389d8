' Lays out a scrolling, vertically centred lyric column beside an optional cover area and submits
' it as a layer of timed text commands. A dedicated-worker timer ticks about every 16 ms. Each
' tick reads a playback snapshot, the lyrics and the cover flag from caller-supplied delegates,
' builds commands, and hashes them together with the layout settings. It submits only when that
' hash differs from the last accepted frame. Client size and DPI are copied into volatile fields
' from the control's events so the worker never reads the control, and a lock, an active-tick
' counter and a reset event let Dispose wait for a running tick before freeing cached fonts.
Imports LakeUI

Friend NotInheritable Class 播放器歌词呈现器
    Implements IDisposable
    Private Const 普通歌词字体 As String = "Microsoft YaHei UI"
    Private Const 当前歌词字体 As String = "Microsoft YaHei UI"
    Private Const 普通歌词字号DIP As Single = 18.0F
    Private Const 当前歌词字号DIP As Single = 22.0F
    Private Const 歌词行高DIP As Single = 22.0F
    Private Const 歌词组间距DIP As Single = 10.0F
    Private Const 普通歌词描边宽度DIP As Single = 1.0F
    Private Const 当前歌词描边宽度DIP As Single = 1.2F
    Private Const 歌词阴影X偏移DIP As Single = 1.0F
    Private Const 歌词阴影Y偏移DIP As Single = 1.0F
    ''' <summary>
    ''' Both transitions are later capped at half the gap to the next line, so a line shorter than
    ''' 600 ms never reaches full size for long.
    ''' </summary>
    Private Const 当前歌词切入过渡毫秒 As Single = 300.0F
    Private Const 当前歌词切出过渡毫秒 As Single = 300.0F
    ''' <summary>
    ''' The scroll toward the next group starts at 68% of the current line's interval and lasts the
    ''' remaining 32%, so it ends exactly when the next line starts.
    ''' </summary>
    Private Const 平滑滚动开始比例 As Single = 0.68F
    Private Const 平滑滚动持续比例 As Single = 0.32F
    ''' <summary>
    ''' Up to 7 groups before and after the centre group are wrapped and positioned, at most 15 per
    ''' frame.
    ''' </summary>
    Private Const 前后可见歌词组数 As Integer = 7
    Private Const 目标帧率 As Integer = 60
    ''' <summary>
    ''' Cover and lyric widths are shares of their sum, so 40 and 60 give the cover 40% of the
    ''' client width even if they did not add up to 100.
    ''' </summary>
    Private Const 封面区域宽度百分比 As Single = 40.0F
    Private Const 歌词区域宽度百分比 As Single = 60.0F
    Private Const 封面区域左内边距百分比 As Single = 20.0F
    Private Const 封面区域右内边距百分比 As Single = 0.0F
    Private Const 封面区域垂直内边距百分比 As Single = 7.5F
    Private Const 歌词区域水平内边距百分比 As Single = 5.0F
    Private Const 歌词区域垂直内边距百分比 As Single = 10.0F
    ''' <summary>
    ''' Taken off both sides only when wrapping, so text wraps at 97.5% of the lyric area while the
    ''' drawing rectangles still span the full area width.
    ''' </summary>
    Private Const 歌词换行水平安全边距百分比 As Single = 1.25F
    Private Const 封面毛玻璃半径 As Single = 20.0F
    Private Const 封面毛玻璃次数 As Integer = 5
    Private Const 封面毛玻璃下采样倍率 As Integer = 4
    ''' <summary>
    ''' When either cache reaches its limit it is emptied completely rather than trimmed.
    ''' </summary>
    Private Const 最大字体缓存数 As Integer = 256
    Private Const 最大换行缓存数 As Integer = 4096
    ''' <summary>
    ''' Alpha falls with distance from the centre group: 255 for the current line, then 200, 160 and
    ''' 120.
    ''' </summary>
    Private Shared ReadOnly 当前歌词颜色 As UInteger = RGB(255, 255, 255)
    Private Shared ReadOnly 相邻歌词颜色 As UInteger = ARGB(200, 255, 255, 255)
    Private Shared ReadOnly 次相邻歌词颜色 As UInteger = ARGB(160, 255, 255, 255)
    Private Shared ReadOnly 远端歌词颜色 As UInteger = ARGB(120, 255, 255, 255)
    Private Shared ReadOnly 歌词描边颜色 As UInteger = ARGB(120, 0, 0, 0)
    Private Shared ReadOnly 歌词阴影颜色 As UInteger = ARGB(120, 0, 0, 0)
    Private Shared ReadOnly 封面毛玻璃遮罩颜色 As UInteger = ARGB(120, 0, 0, 0)
    Private Shared ReadOnly 默认呈现设置 As New 歌词呈现设置(封面毛玻璃半径, 封面毛玻璃次数, 封面毛玻璃下采样倍率, 封面毛玻璃遮罩颜色, 封面区域宽度百分比, 歌词区域宽度百分比, 封面区域左内边距百分比, 封面区域右内边距百分比, 封面区域垂直内边距百分比)
    Private Shared ReadOnly 文本测量标志 As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine

    Private ReadOnly 画面控件 As 播放器画面控件
    Private ReadOnly 快照提供器 As Func(Of 播放器快照)
    Private ReadOnly 歌词提供器 As Func(Of LRC歌词资料)
    Private ReadOnly 封面状态提供器 As Func(Of Boolean)
    ''' <summary>
    ''' Returns whether the layer was accepted; on false, neither the sequence number nor the stored
    ''' signature changes, so the next tick tries again.
    ''' </summary>
    Private ReadOnly 提交图层 As Func(Of Size, IReadOnlyList(Of 定时文字命令), ULong, Single, 歌词呈现设置, Boolean)
    Private ReadOnly 呈现设置提供器 As Func(Of 歌词呈现设置)

    ''' <summary>
    ''' The same list instance is cleared and returned by every 生成命令 call, so a caller holding an
    ''' earlier result sees it overwritten by the next frame.
    ''' </summary>
    Private ReadOnly 图层命令 As New List(Of 定时文字命令)(32)
    ''' <summary>
    ''' Command objects are reused across frames; 命令对象使用数 is the index of the next free one and is
    ''' reset to 0 at the start of each build.
    ''' </summary>
    Private ReadOnly 命令对象池 As New List(Of 定时文字命令)(32)
    ''' <summary>
    ''' Font size is keyed by its raw float bits, so sizes differing in any bit are cached
    ''' separately.
    ''' </summary>
    Private ReadOnly 字体缓存 As New Dictionary(Of (String, Integer, FontStyle), Font)()
    Private ReadOnly 换行缓存 As New Dictionary(Of (String, String, Integer, FontStyle, Integer), String())()
    Private ReadOnly 刷新计时器 As PrecisionTimer
    Private ReadOnly 生命周期锁 As New Object()
    ''' <summary>
    ''' Signalled whenever no tick is running; Dispose blocks on it.
    ''' </summary>
    Private ReadOnly 刷新空闲 As New Threading.ManualResetEventSlim(initialState:=True)

    Private 缓存客户区宽度 As Integer
    Private 缓存客户区高度 As Integer
    ''' <summary>
    ''' DPI is stored as raw float bits and decoded with Int32BitsToSingle on the worker.
    ''' </summary>
    Private 缓存DPI位元 As Integer
    Private 命令对象使用数 As Integer
    Private 图层序号 As ULong
    Private 上次图层签名 As ULong
    ''' <summary>
    ''' Zero forces the next frame to be submitted even if its signature matches the last one.
    ''' </summary>
    Private 图层签名有效标志 As Integer
    Private 活动刷新数 As Integer
    Private 已释放标志 As Integer

    ''' <summary>
    ''' Geometry is captured before the handlers are attached and the timer starts, so the first
    ''' tick already has a size and DPI to work with.
    ''' </summary>
    Friend Sub New(画面控件值 As 播放器画面控件, 快照提供器值 As Func(Of 播放器快照), 歌词提供器值 As Func(Of LRC歌词资料), 封面状态提供器值 As Func(Of Boolean), 提交图层值 As Func(Of Size, IReadOnlyList(Of 定时文字命令), ULong, Single, 歌词呈现设置, Boolean), Optional 呈现设置提供器值 As Func(Of 歌词呈现设置) = Nothing)
        ArgumentNullException.ThrowIfNull(画面控件值, NameOf(画面控件值))
        ArgumentNullException.ThrowIfNull(快照提供器值, NameOf(快照提供器值))
        ArgumentNullException.ThrowIfNull(歌词提供器值, NameOf(歌词提供器值))
        ArgumentNullException.ThrowIfNull(封面状态提供器值, NameOf(封面状态提供器值))
        ArgumentNullException.ThrowIfNull(提交图层值, NameOf(提交图层值))
        画面控件 = 画面控件值
        快照提供器 = 快照提供器值
        歌词提供器 = 歌词提供器值
        封面状态提供器 = 封面状态提供器值
        提交图层 = 提交图层值
        呈现设置提供器 = If(呈现设置提供器值, Function() 默认呈现设置)
        刷新计时器 = New PrecisionTimer() With {
            .DispatchMode = PrecisionTimer.DispatchModeEnum.DedicatedWorker,
            .OverrunPolicy = PrecisionTimer.OverrunPolicyEnum.Drop,
            .Interval = 16
        }
        更新画面快照()
        AddHandler 画面控件.ClientSizeChanged, AddressOf 画面几何已变化
        AddHandler 画面控件.DpiChangedAfterParent, AddressOf 画面几何已变化
        AddHandler 刷新计时器.Tick, AddressOf 刷新计时器_Tick
        刷新计时器.Start()
    End Sub

    Private Sub 刷新计时器_Tick(sender As Object, e As EventArgs)
        SyncLock 生命周期锁
            ' The flag is checked and the counter raised under the same lock that Dispose uses to
            ' set the flag, so once Dispose leaves its lock no new tick can start.
            If Threading.Volatile.Read(已释放标志) <> 0 Then Return
            活动刷新数 += 1
            刷新空闲.Reset()
        End SyncLock
        Try
            Dim 快照 = 快照提供器()
            Dim 客户区大小 = New Size(Threading.Volatile.Read(缓存客户区宽度), Threading.Volatile.Read(缓存客户区高度))
            Dim DPI = BitConverter.Int32BitsToSingle(Threading.Volatile.Read(缓存DPI位元))
            ' Without a snapshot or with an empty client area the frame is skipped and nothing is
            ' submitted.
            If 快照 Is Nothing OrElse 客户区大小.Width <= 0 OrElse 客户区大小.Height <= 0 Then Return
            提交当前帧(客户区大小, 快照.播放位置, 歌词提供器(), 封面状态提供器(), DPI)
        Finally
            ' Lowering the counter under the lock keeps the idle event consistent if a new tick
            ' begins at the same moment.
            SyncLock 生命周期锁
                活动刷新数 -= 1
                If 活动刷新数 = 0 Then 刷新空闲.Set()
            End SyncLock
        End Try
    End Sub

    Private Sub 画面几何已变化(sender As Object, e As EventArgs)
        更新画面快照()
    End Sub

    Private Sub 更新画面快照()
        Threading.Volatile.Write(缓存客户区宽度, 画面控件.ClientSize.Width)
        Threading.Volatile.Write(缓存客户区高度, 画面控件.ClientSize.Height)
        Threading.Volatile.Write(缓存DPI位元, BitConverter.SingleToInt32Bits(画面控件.DeviceDpi))
    End Sub

    ''' <summary>
    ''' Returns an empty list after disposal, for missing or empty lyrics, for an empty client area,
    ''' or when the lyric area collapses to 1 px or less.
    ''' </summary>
    Friend Function 生成命令(客户区大小 As Size, 播放位置 As TimeSpan, 歌词 As LRC歌词资料, 有封面 As Boolean, Optional DPI As Single = 96.0F) As IReadOnlyList(Of 定时文字命令)
        图层命令.Clear()
        命令对象使用数 = 0
        If Threading.Volatile.Read(已释放标志) <> 0 OrElse 歌词 Is Nothing OrElse 歌词.条目.Count = 0 OrElse 客户区大小.Width <= 0 OrElse 客户区大小.Height <= 0 Then Return 图层命令
        ' DPI is validated only after the early-out checks, so a bad DPI with empty lyrics still
        ' returns an empty list.
        If Not Single.IsFinite(DPI) OrElse DPI <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(DPI))
        Dim 歌词区域 = 计算歌词区域(客户区大小, 有封面)
        If 歌词区域.Width <= 1.0F OrElse 歌词区域.Height <= 1.0F Then Return 图层命令
        ' At 144 DPI the scale is 1.5: text grows from 27 to 33 px, line height is 33 px and the
        ' gap 15 px.
        Dim 缩放 = DPI / 96.0F
        Dim 普通字号 = 普通歌词字号DIP * 缩放
        Dim 当前字号 = 当前歌词字号DIP * 缩放
        Dim 行高 = 歌词行高DIP * 缩放
        Dim 组间距 = 歌词组间距DIP * 缩放
        Dim 行跨度 = 行高 + 组间距
        ' For an 800 px lyric area the wrap width is 800 × 0.975 = 780 px.
        Dim 显示文本宽度 = Math.Max(1.0F, 歌词区域.Width * ((100.0F - 歌词换行水平安全边距百分比 * 2.0F) / 100.0F))
        ' A negative index means no line has started yet; the window still centres on group 0, but
        ' no group is highlighted.
        Dim 当前索引 = 歌词.查找当前条目(播放位置)
        Dim 中心组 = Math.Max(0, 当前索引)
        Dim 起始组 = Math.Max(0, 中心组 - 前后可见歌词组数)
        Dim 结束组 = Math.Min(歌词.条目.Count - 1, 中心组 + 前后可见歌词组数)
        Dim 可见组 As String()() = New String(结束组 - 起始组)() {}
        ' Every group is wrapped at the larger current size, so a line keeps its breaks and group
        ' height when it becomes current.
        For 组索引 = 起始组 To 结束组
            可见组(组索引 - 起始组) = 生成显示行(歌词.条目(组索引), 普通歌词字体, 当前字号, FontStyle.Regular, 显示文本宽度)
        Next
        ' With a 4000 ms interval and 3360 ms elapsed, the raw ratio is 0.84, the linear ratio
        ' (0.84 − 0.68) / 0.32 = 0.5, and the smoothstep result 0.5.
        Dim 滚动比例 = 0.0F
        If 当前索引 >= 0 AndAlso 当前索引 + 1 < 歌词.条目.Count Then
            Dim 当前间隔 = 歌词.条目(当前索引 + 1).开始时间 - 歌词.条目(当前索引).开始时间
            If 当前间隔 > TimeSpan.Zero Then
                Dim 原始滚动比例 = CSng((播放位置 - 歌词.条目(当前索引).开始时间).Ticks / 当前间隔.Ticks)
                Dim 匀速滚动比例 = Math.Clamp((原始滚动比例 - 平滑滚动开始比例) / 平滑滚动持续比例, 0.0F, 1.0F)
                滚动比例 = 匀速滚动比例 * 匀速滚动比例 * (3.0F - 2.0F * 匀速滚动比例)
            End If
        End If
        Dim 当前组高度 = 取得组高度(可见组(中心组 - 起始组), 行高, 组间距)
        Dim 滚动距离 = 0.0F
        ' The distance between adjacent group centres is half of each height plus one gap; for
        ' heights 22 and 54 with a 10 px gap, a full scroll moves 48 px.
        If 滚动比例 > 0.0F AndAlso 中心组 + 1 < 歌词.条目.Count Then
            Dim 目标组高度 = 取得组高度(可见组(中心组 + 1 - 起始组), 行高, 组间距)
            滚动距离 = ((当前组高度 + 目标组高度) * 0.5F + 组间距) * 滚动比例
        End If
        ' The current group is centred vertically in the lyric area and then shifted up by the
        ' scroll distance.
        Dim 当前组顶部 = 歌词区域.Top + 歌词区域.Height * 0.5F - 当前组高度 * 0.5F - 滚动距离
        Dim 组顶部 = New Single(结束组 - 起始组) {}
        组顶部(中心组 - 起始组) = 当前组顶部
        ' Groups are stacked outward from the centre in both directions, one gap apart.
        For 组索引 = 中心组 - 1 To 起始组 Step -1
            组顶部(组索引 - 起始组) = 组顶部(组索引 + 1 - 起始组) - 取得组高度(可见组(组索引 - 起始组), 行高, 组间距) - 组间距
        Next
        For 组索引 = 中心组 + 1 To 结束组
            组顶部(组索引 - 起始组) = 组顶部(组索引 - 1 - 起始组) + 取得组高度(可见组(组索引 - 1 - 起始组), 行高, 组间距) + 组间距
        Next
        For 组索引 = 起始组 To 结束组
            Dim 组行 = 可见组(组索引 - 起始组)
            Dim 组顶 = 组顶部(组索引 - 起始组)
            Dim 组高度 = 取得组高度(组行, 行高, 组间距)
            ' Groups entirely above or below the lyric area produce no commands.
            If 组顶 + 组高度 < 歌词区域.Top OrElse 组顶 > 歌词区域.Bottom Then Continue For
            Dim 当前组 = 当前索引 >= 0 AndAlso 组索引 = 当前索引
            Dim 距离 = Math.Abs(组索引 - 中心组)
            Dim 颜色 = If(当前组, 当前歌词颜色, If(距离 <= 1, 相邻歌词颜色, If(距离 <= 2, 次相邻歌词颜色, 远端歌词颜色)))
            ' Only the current group grows; all others stay at the normal size with weight 0.
            Dim 尺寸权重 = If(当前组, 计算当前歌词尺寸权重(歌词, 组索引, 播放位置), 0.0F)
            Dim 字号 = 普通字号 + (当前字号 - 普通字号) * 尺寸权重
            Dim 字体 = If(当前组, 当前歌词字体, 普通歌词字体)
            For 行索引 = 0 To 组行.Length - 1
                Dim 文本 = 组行(行索引)
                If String.IsNullOrEmpty(文本) Then Continue For
                Dim 命令 = 取得复用命令()
                命令.设置文字(文本, 字体, 字号, New RectangleF(歌词区域.Left, 组顶 + 行索引 * 行跨度, 歌词区域.Width, 行高), 颜色, 歌词描边颜色, (普通歌词描边宽度DIP + (当前歌词描边宽度DIP - 普通歌词描边宽度DIP) * 尺寸权重) * 缩放, 定时文字对齐.居中, 定时文字对齐.居中, 定时文字样式.无, 0UL, 歌词阴影颜色, 歌词阴影X偏移DIP * 缩放, 歌词阴影Y偏移DIP * 缩放)
                图层命令.Add(命令)
            Next
        Next
        Return 图层命令
    End Function


    ''' <summary>
    ''' The weight rises over the first 300 ms and falls over the last 300 ms before the next line,
    ''' each capped at half the gap between the two lines. With a 400 ms gap both ramps last 200 ms,
    ''' so 100 ms in gives smoothstep(0.5) = 0.5. The last line has no fall.
    ''' </summary>
    Private Shared Function 计算当前歌词尺寸权重(歌词 As LRC歌词资料, index As Integer, 播放位置 As TimeSpan) As Single
        Dim 当前行 As LRC歌词条目 = 歌词.条目(index)
        Dim 相对时间毫秒 As Single = CSng((播放位置 - 当前行.开始时间).TotalMilliseconds)
        If 相对时间毫秒 < 0.0F Then Return 0.0F
        Dim 切入过渡毫秒 As Single = Math.Max(1.0F, 当前歌词切入过渡毫秒)
        Dim 切出比例 As Single = 1.0F
        If index + 1 < 歌词.条目.Count Then
            Dim 当前行到下一行毫秒 As Single = CSng((歌词.条目(index + 1).开始时间 - 当前行.开始时间).TotalMilliseconds)
            If 当前行到下一行毫秒 > 0.0F Then
                切入过渡毫秒 = Math.Min(切入过渡毫秒, 当前行到下一行毫秒 * 0.5F)
                Dim 当前行自有切出过渡毫秒 As Single = Math.Min(Math.Max(1.0F, 当前歌词切出过渡毫秒), 当前行到下一行毫秒 * 0.5F)
                切出比例 = Math.Clamp((当前行到下一行毫秒 - 相对时间毫秒) / 当前行自有切出过渡毫秒, 0.0F, 1.0F)
            End If
        End If
        ' Taking the minimum of rise and fall lets the two ramps overlap without the weight
        ' jumping.
        Return 平滑步进(Math.Min(Math.Clamp(相对时间毫秒 / 切入过渡毫秒, 0.0F, 1.0F), 切出比例))
    End Function

    Private Shared Function 平滑步进(value As Single) As Single
        value = Math.Clamp(value, 0.0F, 1.0F)
        Return value * value * (3.0F - 2.0F * value)
    End Function

    ''' <summary>
    ''' A 1000×600 client with a cover gives a 400 px cover, 30 px side padding and 60 px top
    ''' padding, which yields a rectangle at (430, 60) sized 540×480.
    ''' </summary>
    Friend Shared Function 计算歌词区域(客户区大小 As Size, 有封面 As Boolean) As RectangleF
        If 客户区大小.Width <= 0 OrElse 客户区大小.Height <= 0 Then Return RectangleF.Empty
        Dim 封面宽度 As Integer = If(有封面, 计算封面区域宽度(客户区大小.Width), 0)
        Dim 歌词整体宽度 As Integer = 客户区大小.Width - 封面宽度
        ' Padding is capped at half of (width − 1), so the area keeps at least 1 px on each axis.
        Dim 水平内边距 As Single = Math.Min(CSng(Math.Round(歌词整体宽度 * 歌词区域水平内边距百分比 / 100.0F, MidpointRounding.AwayFromZero)), Math.Max(0.0F, (歌词整体宽度 - 1.0F) * 0.5F))
        Dim 垂直内边距 As Single = Math.Min(CSng(Math.Round(客户区大小.Height * 歌词区域垂直内边距百分比 / 100.0F, MidpointRounding.AwayFromZero)), Math.Max(0.0F, (客户区大小.Height - 1.0F) * 0.5F))
        Return New RectangleF(封面宽度 + 水平内边距, 垂直内边距, Math.Max(1.0F, 歌词整体宽度 - 水平内边距 * 2.0F), Math.Max(1.0F, 客户区大小.Height - 垂直内边距 * 2.0F))
    End Function

    Private Shared Function 计算封面区域宽度(总宽度 As Integer) As Integer
        ' The tiny floor avoids dividing by zero if both percentages were 0.
        Dim 宽度总和 As Single = Math.Max(0.0001F, 封面区域宽度百分比 + 歌词区域宽度百分比)
        Return Math.Clamp(CInt(Math.Round(总宽度 * 封面区域宽度百分比 / 宽度总和, MidpointRounding.AwayFromZero)), 0, 总宽度)
    End Function

    ''' <summary>
    ''' Each text entry of the item is wrapped on its own, and null text counts as empty. An
    ''' all-empty item yields one empty line, which keeps its height but is skipped when drawing.
    ''' </summary>
    Private Function 生成显示行(item As LRC歌词条目, 字体名称 As String, fontSize As Single, 字体样式 As FontStyle, maximumWidth As Single) As String()
        Dim result = New List(Of String)(Math.Max(1, item.文本.Count))
        For Each text As String In item.文本
            result.AddRange(自动换行(If(text, String.Empty), 字体名称, fontSize, 字体样式, maximumWidth))
        Next
        If result.Count = 0 Then result.Add(String.Empty)
        Return result.ToArray()
    End Function

    Private Function 自动换行(text As String, 字体名称 As String, fontSize As Single, 字体样式 As FontStyle, maximumWidth As Single) As String()
        If String.IsNullOrEmpty(text) Then Return {String.Empty}
        ' The width limit is floored to whole pixels and is part of the cache key, so fractional
        ' width changes within one pixel reuse cached breaks.
        Dim widthLimit = Math.Max(1, CInt(Math.Floor(maximumWidth)))
        Dim key = (text, 字体名称, BitConverter.SingleToInt32Bits(fontSize), 字体样式, widthLimit)
        Dim cached As String() = Nothing
        If 换行缓存.TryGetValue(key, cached) Then Return cached
        Dim 测量字体 = 取得测量字体(字体名称, fontSize, 字体样式)
        If 测量文本宽度(text, 测量字体) <= widthLimit Then
            cached = {text}
        Else
            cached = 按字素换行(text, 测量字体, widthLimit)
        End If
        If 换行缓存.Count >= 最大换行缓存数 Then 换行缓存.Clear()
        换行缓存(key) = cached
        Return cached
    End Function

    ''' <summary>
    ''' Fonts are created in pixel units because the size passed in is already DPI-scaled. Evicting
    ''' the cache disposes every cached font.
    ''' </summary>
    Private Function 取得测量字体(字体名称 As String, fontSize As Single, 字体样式 As FontStyle) As Font
        Dim key = (字体名称, BitConverter.SingleToInt32Bits(fontSize), 字体样式)
        Dim 测量字体 As Font = Nothing
        If 字体缓存.TryGetValue(key, 测量字体) Then Return 测量字体
        If 字体缓存.Count >= 最大字体缓存数 Then
            For Each 缓存字体 In 字体缓存.Values : 缓存字体.Dispose() : Next
            字体缓存.Clear()
        End If
        测量字体 = New Font(字体名称, fontSize, 字体样式, GraphicsUnit.Pixel)
        字体缓存.Add(key, 测量字体)
        Return 测量字体
    End Function

    ''' <summary>
    ''' A binary search over grapheme counts finds the longest prefix that fits. A break that does
    ''' not reach the end backs off to the last whitespace at or before it. Measuring whole
    ''' graphemes keeps surrogate pairs and combining marks together.
    ''' </summary>
    Private Shared Function 按字素换行(text As String, 字体 As Font, maximumWidth As Integer) As String()
        ' Each entry is the start index of one text element, so cuts never split a surrogate pair
        ' or a base character from its marks.
        Dim starts = Globalization.StringInfo.ParseCombiningCharacters(text)
        If starts.Length = 0 Then Return {String.Empty}
        Dim lines = New List(Of String)()
        Dim lineStart = 0
        Do While lineStart < starts.Length
            ' Leading whitespace at each line start is dropped.
            Do While lineStart < starts.Length AndAlso Char.IsWhiteSpace(text, starts(lineStart))
                lineStart += 1
            Loop
            If lineStart >= starts.Length Then Exit Do
            ' The search starts at one grapheme, so a single grapheme wider than the limit still
            ' goes on its own line.
            Dim lowEnd = lineStart + 1
            Dim highEnd = starts.Length
            Dim fitEnd = lowEnd
            Do While lowEnd <= highEnd
                Dim middleEnd = lowEnd + (highEnd - lowEnd) \ 2
                If 测量文本宽度(取得字素范围(text, starts, lineStart, middleEnd), 字体) <= maximumWidth Then
                    fitEnd = middleEnd : lowEnd = middleEnd + 1
                Else
                    highEnd = middleEnd - 1
                End If
            Loop
            Dim breakEnd = fitEnd
            If fitEnd < starts.Length Then
                ' If no whitespace is found, breakEnd stays at fitEnd and the line breaks
                ' mid-word.
                For cursor = fitEnd To lineStart + 1 Step -1
                    If Char.IsWhiteSpace(text, starts(cursor)) Then breakEnd = cursor : Exit For
                Next
            End If
            Dim line = 取得字素范围(text, starts, lineStart, breakEnd).TrimEnd()
            If line.Length > 0 Then lines.Add(line)
            ' Advancing by at least one grapheme guarantees the loop ends.
            lineStart = Math.Max(breakEnd, lineStart + 1)
        Loop
        If lines.Count = 0 Then lines.Add(String.Empty)
        Return lines.ToArray()
    End Function

    Private Shared Function 取得字素范围(text As String, starts() As Integer, startElement As Integer, endElement As Integer) As String
        Dim start = starts(startElement)
        ' An end index past the last element means the end of the string.
        Dim [end] = If(endElement < starts.Length, starts(endElement), text.Length)
        Return text.Substring(start, [end] - start)
    End Function

    ''' <summary>
    ''' Measurement uses single-line GDI text measurement without padding or prefix handling,
    ''' returning whole pixels.
    ''' </summary>
    Private Shared Function 测量文本宽度(text As String, 字体 As Font) As Integer
        Return TextRenderer.MeasureText(text, 字体, New Size(Integer.MaxValue, Integer.MaxValue), 文本测量标志).Width
    End Function

    ''' <summary>
    ''' Lines within a group are separated by the same gap as groups, so 3 lines at 22 px with a 10
    ''' px gap are 86 px high; zero lines count as one.
    ''' </summary>
    Private Shared Function 取得组高度(lines() As String, lineHeight As Single, groupGap As Single) As Single
        Dim lineCount = Math.Max(1, lines.Length)
        Return lineCount * lineHeight + Math.Max(0, lineCount - 1) * groupGap
    End Function

    ''' <summary>
    ''' Pool entries are handed out in order; the pool only grows, to the largest frame built so
    ''' far.
    ''' </summary>
    Private Function 取得复用命令() As 定时文字命令
        Dim 命令 As 定时文字命令
        If 命令对象使用数 < 命令对象池.Count Then
            命令 = 命令对象池(命令对象使用数)
        Else
            命令 = New 定时文字命令()
            命令对象池.Add(命令)
        End If
        命令对象使用数 += 1
        Return 命令
    End Function

    Private Sub 提交当前帧(客户区大小 As Size, 播放位置 As TimeSpan, 歌词 As LRC歌词资料, 有封面 As Boolean, DPI As Single)
        Try
            Dim commands = 生成命令(客户区大小, 播放位置, 歌词, 有封面, DPI)
            Dim settings = 呈现设置提供器()
            Dim signature = 计算图层签名(客户区大小, 有封面, commands, settings)
            ' An unchanged signature skips the upload entirely, so a static screen costs only
            ' layout and hashing each tick.
            If Threading.Volatile.Read(图层签名有效标志) <> 0 AndAlso signature = 上次图层签名 Then Return
            Dim 下一个序号 = 图层序号 + 1UL
            If Not 提交图层(客户区大小, commands, 下一个序号, 目标帧率, settings) Then Return
            图层序号 = 下一个序号
            上次图层签名 = signature
            Threading.Volatile.Write(图层签名有效标志, 1)
        Catch
            '图层上传不可用时等待下一帧重试，避免歌词扫描刷新崩溃主循环。
        End Try
    End Sub

    ''' <summary>
    ''' The next tick then submits its frame even if nothing drawn has changed.
    ''' </summary>
    Friend Sub 使图层失效()
        Threading.Volatile.Write(图层签名有效标志, 0)
    End Sub

    ''' <summary>
    ''' Starts from the 64-bit FNV offset basis but mixes by rotate-and-xor. It covers canvas size,
    ''' cover flag, every layout setting, and every command's geometry, colours, font size, stroke,
    ''' shadow and alignment.
    ''' </summary>
    Private Shared Function 计算图层签名(画布大小 As Size, 有封面 As Boolean, commands As IReadOnlyList(Of 定时文字命令), settings As 歌词呈现设置) As ULong
        Dim hash As ULong = 14695981039346656037UL
        混合签名(hash, CUInt(画布大小.Width)) : 混合签名(hash, CUInt(画布大小.Height)) : 混合签名(hash, If(有封面, 1UL, 0UL))
        混合签名(hash, CULng(commands.Count)) : 混合签名(hash, BitConverter.SingleToUInt32Bits(settings.模糊半径))
        混合签名(hash, CUInt(settings.模糊次数)) : 混合签名(hash, CUInt(settings.下采样倍率)) : 混合签名(hash, settings.遮罩颜色ARGB)
        混合签名(hash, BitConverter.SingleToUInt32Bits(settings.封面区域宽度百分比))
        混合签名(hash, BitConverter.SingleToUInt32Bits(settings.歌词区域宽度百分比))
        混合签名(hash, BitConverter.SingleToUInt32Bits(settings.封面左内边距百分比))
        混合签名(hash, BitConverter.SingleToUInt32Bits(settings.封面右内边距百分比))
        混合签名(hash, BitConverter.SingleToUInt32Bits(settings.封面垂直内边距百分比))
        For Each item In commands
            混合签名(hash, If(item.是位图, 1UL, 0UL)) : 混合签名(hash, item.内容标识) : 混合签名(hash, CUInt(Math.Max(0, item.位图宽度))) : 混合签名(hash, CUInt(Math.Max(0, item.位图高度))) : 混合签名(hash, CUInt(Math.Max(0, item.位图行跨度)))
            混合签名(hash, BitConverter.SingleToUInt32Bits(item.X)) : 混合签名(hash, BitConverter.SingleToUInt32Bits(item.Y))
            混合签名(hash, BitConverter.SingleToUInt32Bits(item.宽度)) : 混合签名(hash, BitConverter.SingleToUInt32Bits(item.高度))
            混合签名(hash, BitConverter.SingleToUInt32Bits(item.字号)) : 混合签名(hash, BitConverter.SingleToUInt32Bits(item.描边宽度))
            混合签名(hash, item.前景色ARGB) : 混合签名(hash, item.描边色ARGB) : 混合签名(hash, item.阴影色ARGB)
            混合签名(hash, BitConverter.SingleToUInt32Bits(item.阴影X偏移)) : 混合签名(hash, BitConverter.SingleToUInt32Bits(item.阴影Y偏移))
            混合签名(hash, CULng(item.水平对齐)) : 混合签名(hash, CULng(item.垂直对齐)) : 混合签名(hash, CULng(item.样式))
        Next
        Return hash
    End Function

    Private Shared Sub 混合签名(ByRef hash As ULong, value As ULong)
        ' Each value is xored into the hash after a 7-bit left rotation, so the order in which
        ' values are mixed changes the result.
        hash = Numerics.BitOperations.RotateLeft(hash, 7) Xor value
    End Sub
    Private Shared Function ARGB(alpha As Byte, red As Byte, green As Byte, blue As Byte) As UInteger
        ' Packs the channels as 0xAARRGGBB.
        Return (CUInt(alpha) << 24) Or (CUInt(red) << 16) Or (CUInt(green) << 8) Or blue
    End Function
    Private Shared Function RGB(red As Byte, green As Byte, blue As Byte) As UInteger
        Return ARGB(255, red, green, blue)
    End Function

    ''' <summary>
    ''' A second call returns early. Handlers are removed and the method waits for the idle event
    ''' before disposing fonts, so a tick still in progress never measures with a disposed font.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock 生命周期锁
            If 已释放标志 <> 0 Then Return
            已释放标志 = 1
        End SyncLock
        刷新计时器.Stop()
        RemoveHandler 刷新计时器.Tick, AddressOf 刷新计时器_Tick
        RemoveHandler 画面控件.ClientSizeChanged, AddressOf 画面几何已变化
        RemoveHandler 画面控件.DpiChangedAfterParent, AddressOf 画面几何已变化
        刷新空闲.Wait()
        For Each 缓存字体 In 字体缓存.Values : 缓存字体.Dispose() : Next
        字体缓存.Clear()
        换行缓存.Clear()
        刷新计时器.Dispose()
        刷新空闲.Dispose()
    End Sub

End Class
