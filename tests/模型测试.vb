Imports System.Text.Json

Public Class 模型测试
    <Fact>
    Public Sub 文字命令_内容标识由文本与字体决定()
        Dim 区域 As New RectangleF(1, 2, 3, 4)
        ' The content identity depends only on text and font: the next line changes size, region,
        ' colours and alignment and still gets the same value.
        Dim 甲 = 定时文字命令.创建文字("你好", "Sans", 12, 区域, 1, 2, 1, 定时文字对齐.居中, 定时文字对齐.靠后)
        Assert.NotEqual(0UL, 甲.内容标识)
        Assert.Equal(甲.内容标识, 定时文字命令.创建文字("你好", "Sans", 30, 区域, 5, 6, 2, 定时文字对齐.靠前, 定时文字对齐.靠前).内容标识)
        Assert.NotEqual(甲.内容标识, 定时文字命令.创建文字("你好", "Serif", 12, 区域, 1, 2, 1, 定时文字对齐.居中, 定时文字对齐.靠后).内容标识)
        ' "ab"+"c" and "a"+"bc" must differ, so the boundary between text and font counts, not
        ' just their concatenation.
        Assert.NotEqual(定时文字命令.创建文字("ab", "c", 12, 区域, 1, 2, 1, 0, 0).内容标识, 定时文字命令.创建文字("a", "bc", 12, 区域, 1, 2, 1, 0, 0).内容标识)
        ' An explicit identity overrides the computed one.
        Assert.Equal(7UL, 定时文字命令.创建文字("你好", "Sans", 12, 区域, 1, 2, 1, 0, 0, 内容标识:=7UL).内容标识)
        ' Nothing for text and font falls back to "" and "Segoe UI".
        Dim 空 = 定时文字命令.创建文字(Nothing, Nothing, 12, 区域, 1, 2, 1, 0, 0)
        Assert.Equal(("", "Segoe UI"), (空.文本, 空.字体))
    End Sub

    <Fact>
    Public Sub 位图命令_清除文字字段且复用为文字时清除位图()
        ' 2×2 pixels at 4 bytes each, so 16 bytes; the row stride of 8 passed below is 2 × 4.
        Dim 像素(4 * 2 * 2 - 1) As Byte
        Dim 命令 = 定时文字命令.创建位图(像素, 2, 2, 8, New RectangleF(0, 0, 2, 2), HDR高亮:=True)
        Assert.True(命令.是位图)
        ' A bitmap command carries no text identity, font or foreground colour.
        Assert.Equal((0UL, 定时文字样式.HDR高亮, "", 0UI), (命令.内容标识, 命令.样式, 命令.字体, 命令.前景色ARGB))
        Assert.ThrowsAny(Of Global.System.ArgumentNullException)(Sub() 定时文字命令.创建位图(Nothing, 1, 1, 4, RectangleF.Empty))
        命令.设置文字("字", "Sans", 10, New RectangleF(0, 0, 5, 5), 1, 2, 0, 0, 0, 0)
        Assert.False(命令.是位图)
        Assert.Null(命令.位图像素BGRA)
        Assert.Equal((0, 0, 0), (命令.位图宽度, 命令.位图高度, 命令.位图行跨度))
    End Sub

    <Fact>
    Public Sub 媒体信息JSON_读取流与章节()
        ' 900000000 × 100 ns is 90 s, and the chapter start of 600000000 is 60 s.
        Dim JSON = "{""format"":""matroska"",""duration100ns"":900000000,""fileSize"":12345,""metadata"":{""Title"":""样片""}," &
            """chapters"":[{""startTime100ns"":600000000,""title"":""第二章""}]," &
            """streams"":[{""index"":0,""type"":""video"",""codec"":""h264"",""width"":1920,""height"":1080," &
            """averageFrameRateNumerator"":30000,""averageFrameRateDenominator"":1001,""attachedPicture"":true}," &
            "{""index"":1,""type"":""audio"",""sampleRate"":48000,""channels"":2,""nominalFrameRateNumerator"":5,""metadata"":{""BPS"":""128000""}}]}"
        Dim 信息 = JsonSerializer.Deserialize(Of 媒体信息)(JSON)
        Assert.Equal(TimeSpan.FromSeconds(90), 信息.时长)
        ' Keys are written "Title" and "BPS" but read in lower case, so metadata lookup ignores
        ' case.
        Assert.Equal(("样片", "128000"), (信息.元数据("title"), 信息.流(1).元数据("bps")))
        Assert.Equal(("第二章", 600000000L), (信息.章节.Single().标题, 信息.章节.Single().开始时间100纳秒))
        Assert.Equal({"video", "audio"}, 信息.流.Select(Function(流) 流.类型).ToArray())
        ' 30000/1001 is about 29.97, compared to 2 decimal places.
        Assert.Equal(29.97, 信息.流(0).平均帧率, 2)
        Assert.True(信息.流(0).是封面图)
        ' A nominal numerator with no denominator yields 0.0 rather than a division result.
        Assert.Equal((48000, 2, 0.0), (信息.流(1).采样率, 信息.流(1).声道数, 信息.流(1).标称帧率))
        ' The derived average frame rate is computed, not serialized.
        Assert.DoesNotContain("平均帧率", JsonSerializer.Serialize(信息.流(0)))
    End Sub
End Class
