''' <summary>
''' Covers LRC lyrics from parsing to submission. Parsing is followed by lookup of the current entry
''' by position, then layout of the lyric region and highlighted text commands. Last come the
''' renderer's background submissions, driven by a snapshot function and a commit callback. The
''' shared sample mixes CRLF and LF, a tag line, a line with two timestamps, a line sharing a time
''' with another, and a line with no timestamp.
''' </summary>
Public Class 歌词测试
    Private Shared ReadOnly 样例 As String =
        "[ar:歌手]" & vbCrLf & "[00:01.50]第一行" & vbLf & "[00:04.00][00:00.50]前奏" & vbLf &
        "[00:04.00]合唱" & vbLf & "没有时间的行" & vbLf & "[01:02.125]末行"

    <Fact>
    Public Sub 解析_分组排序并跳过标签()
        Dim 歌词 = LRC歌词资料.解析(样例)
        ' The tag and the untimed line are dropped, and the two 4.000 s lines merge. That leaves
        ' four entries sorted by time, with 01:02.125 becoming 62125 ms.
        Assert.Equal({500, 1500, 4000, 62125}, 歌词.条目.Select(Function(项) CInt(项.开始时间.TotalMilliseconds)).ToArray())
        ' Lines sharing a time keep their file order.
        Assert.Equal({"前奏", "合唱"}, 歌词.条目(2).文本.ToArray())
        Assert.Equal({"前奏"}, 歌词.条目(0).文本.ToArray())
    End Sub

    <Fact>
    Public Sub 查找当前条目_取最后一个不晚于位置的条目()
        Dim 歌词 = LRC歌词资料.解析(样例)
        ' 499 ms is before the first entry, so there is no current entry.
        Assert.Equal(-1, 歌词.查找当前条目(TimeSpan.FromMilliseconds(499)))
        Assert.Equal(0, 歌词.查找当前条目(TimeSpan.FromMilliseconds(500)))
        ' 3999 ms still falls within entry 1, which starts at 1500 ms.
        Assert.Equal(1, 歌词.查找当前条目(TimeSpan.FromMilliseconds(3999)))
        Assert.Equal(3, 歌词.查找当前条目(TimeSpan.FromHours(1)))
        Assert.Equal(-1, LRC歌词资料.解析("").查找当前条目(TimeSpan.Zero))
    End Sub

    <Fact>
    Public Sub 计算歌词区域_按封面留出左侧()
        ' With a cover, the region starts at x 430 and is 540 wide in a 1000-wide frame. Without
        ' one, it keeps 50-pixel side margins (900 wide). Both keep 60 at top and bottom, leaving
        ' 480.
        Assert.Equal(New RectangleF(430, 60, 540, 480), 播放器歌词呈现器.计算歌词区域(New Size(1000, 600), True))
        Assert.Equal(New RectangleF(50, 60, 900, 480), 播放器歌词呈现器.计算歌词区域(New Size(1000, 600), False))
        ' A zero-width frame yields an empty region.
        Assert.Equal(RectangleF.Empty, 播放器歌词呈现器.计算歌词区域(New Size(0, 600), True))
    End Sub

    <Fact>
    Public Sub 生成命令_当前行高亮并随DPI缩放()
        Using 画面 As New 播放器画面控件() With {.Size = New Size(1000, 600)},
              呈现器 As New 播放器歌词呈现器(画面, Function() Nothing, Function() Nothing, Function() False, Function(a, b, c, d, e) True)
            Dim 歌词 = LRC歌词资料.解析(样例)
            ' At 2 s the current entry is index 1 (1500 ms); every entry's lines become commands
            ' in order, so five in total.
            Dim 命令 = 呈现器.生成命令(New Size(1000, 600), TimeSpan.FromSeconds(2), 歌词, True).ToList()
            Assert.Equal({"前奏", "第一行", "前奏", "合唱", "末行"}, 命令.Select(Function(项) 项.文本).ToArray())
            Assert.All(命令, Sub(项) Assert.Equal(430.0F, 项.X))
            Dim 当前 = 命令(1)
            Assert.Equal(&HFFFFFFFFUI, 当前.前景色ARGB)
            Assert.Equal(22.0F, 当前.字号)
            Assert.True(命令.Where(Function(项) 项 IsNot 当前).All(Function(项) 项.前景色ARGB < &HFF000000UI AndAlso 项.字号 = 18.0F))
            ' At 192 DPI the highlighted size doubles from 22 to 44.
            Dim 双倍 = 呈现器.生成命令(New Size(1000, 600), TimeSpan.FromSeconds(2), 歌词, True, 192.0F)
            Assert.Equal(44.0F, 双倍(1).字号)
            ' At 100 ms no entry has started, so nothing is highlighted.
            Assert.Empty(呈现器.生成命令(New Size(1000, 600), TimeSpan.FromMilliseconds(100), 歌词, True).Where(Function(项) 项.前景色ARGB = &HFFFFFFFFUI))
            ' A DPI of 0 is rejected.
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() 呈现器.生成命令(New Size(10, 10), TimeSpan.Zero, 歌词, False, 0))
            Assert.Empty(呈现器.生成命令(New Size(1000, 600), TimeSpan.Zero, LRC歌词资料.解析(""), True))
        End Using
    End Sub

    <Fact>
    Public Sub 计时器_按画面大小提交且内容不变时不重复()
        Dim 提交 As New Concurrent.ConcurrentQueue(Of (Size, Integer, ULong))()
        ' A state of 2 at 20000000 × 100 ns (2 s) gives the five commands counted below.
        Dim 快照 = New 播放器快照(New 原生播放器快照() With {.状态 = 2, .播放位置100纳秒 = 20000000})
        Using 画面 As New 播放器画面控件() With {.Size = New Size(800, 450)}
            Dim 呈现器 As New 播放器歌词呈现器(画面, Function() 快照, Function() LRC歌词资料.解析(样例), Function() False,
                Function(大小, 命令, 序号, 帧率, 设置)
                    提交.Enqueue((大小, 命令.Count, 序号))
                    Return True
                End Function)
            等到(Function() 提交.Count = 1)
            画面.Size = New Size(640, 360)
            等到(Function() 提交.Count = 2)
            ' This gives the timer time to submit again; the exact array below proves no duplicate
            ' submission while size and content stay the same.
            Thread.Sleep(100)
            呈现器.Dispose()
            Dim 结果 = 提交.ToArray()
            Assert.Equal({(New Size(800, 450), 5, 1UL), (New Size(640, 360), 5, 2UL)}, 结果)
        End Using
    End Sub
End Class
