''' <summary>
''' 单个媒体流的完整信息。
''' 通过 JSON 反序列化得到。
''' </summary>
Public NotInheritable Class 媒体流信息

    ' ---- 顶层标识 ----

    ''' <summary>流索引（在文件中的位置，从0开始）</summary>
    <Text.Json.Serialization.JsonPropertyName("index")>
    Public Property 索引 As Integer
    ''' <summary>流ID（容器层面的唯一标识，如 MPEG-TS 的 PID）</summary>
    <Text.Json.Serialization.JsonPropertyName("streamId")>
    Public Property 流ID As Integer
    ''' <summary>流类型：video / audio / subtitle / data / attachment / unknown</summary>
    <Text.Json.Serialization.JsonPropertyName("type")>
    Public Property 类型 As String = String.Empty
    ''' <summary>编码名称简写（如 h264、flac、ac3）</summary>
    <Text.Json.Serialization.JsonPropertyName("codec")>
    Public Property 编码 As String = String.Empty
    ''' <summary>编码全名</summary>
    <Text.Json.Serialization.JsonPropertyName("codecLongName")>
    Public Property 编码全名 As String = String.Empty
    ''' <summary>编码标签（FourCC，如 avc1、hev1）</summary>
    <Text.Json.Serialization.JsonPropertyName("codecTag")>
    Public Property 编码标签 As String = String.Empty
    ''' <summary>时间基准分子（和分母一起表示时间单位）</summary>
    <Text.Json.Serialization.JsonPropertyName("timeBaseNumerator")>
    Public Property 时间基分子 As Integer
    ''' <summary>时间基准分母（和分子一起表示时间单位）</summary>
    <Text.Json.Serialization.JsonPropertyName("timeBaseDenominator")>
    Public Property 时间基分母 As Integer

    ' ---- 码流与元数据 ----

    ''' <summary>码率（单位 bit/s，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("bitRate")>
    Public Property 比特率 As Long
    ''' <summary>流大小（单位 字节，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("streamSize")>
    Public Property 流大小 As Long
    ''' <summary>是否为无损编码（如 FLAC、WavPack、ALS、TTA）</summary>
    <Text.Json.Serialization.JsonPropertyName("lossless")>
    Public Property 无损 As Boolean
    ''' <summary>流起始时间（单位 100纳秒，0 表示从0开始）</summary>
    <Text.Json.Serialization.JsonPropertyName("startTime100ns")>
    Public Property 开始时间100纳秒 As Long
    ''' <summary>流时长（单位 100纳秒，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("duration100ns")>
    Public Property 时长100纳秒 As Long
    ''' <summary>流总帧数（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("frames")>
    Public Property 帧数 As Long
    ''' <summary>编码附加数据 Extradata 的大小（单位 字节，0 表示无）</summary>
    <Text.Json.Serialization.JsonPropertyName("extradataSize")>
    Public Property 编码附加数据字节数 As Integer
    ''' <summary>是否标记为默认流</summary>
    <Text.Json.Serialization.JsonPropertyName("default")>
    Public Property 是默认流 As Boolean
    ''' <summary>是否标记为强制流（如字幕中的强制显示）</summary>
    <Text.Json.Serialization.JsonPropertyName("forced")>
    Public Property 是强制流 As Boolean
    ''' <summary>流特性标志字符串（空白分隔的旧式 disposition 标志位）</summary>
    <Text.Json.Serialization.JsonPropertyName("disposition")>
    Public Property 特性 As String = String.Empty
    ''' <summary>流级元数据字典（如 title、BPS、NUMBER_OF_FRAMES 等）</summary>
    <Text.Json.Serialization.JsonPropertyName("metadata")>
    <Text.Json.Serialization.JsonObjectCreationHandling(Text.Json.Serialization.JsonObjectCreationHandling.Populate)>
    Public Property 元数据 As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' ---- 视频专属 ----

    ''' <summary>编码配置档次（如 Main、High、High10）</summary>
    <Text.Json.Serialization.JsonPropertyName("profile")>
    Public Property 配置档次 As String = String.Empty
    ''' <summary>视频宽度（像素）</summary>
    <Text.Json.Serialization.JsonPropertyName("width")>
    Public Property 宽度 As Integer
    ''' <summary>视频高度（像素）</summary>
    <Text.Json.Serialization.JsonPropertyName("height")>
    Public Property 高度 As Integer
    ''' <summary>平均帧率分子</summary>
    <Text.Json.Serialization.JsonPropertyName("averageFrameRateNumerator")>
    Public Property 平均帧率分子 As Integer
    ''' <summary>平均帧率分母</summary>
    <Text.Json.Serialization.JsonPropertyName("averageFrameRateDenominator")>
    Public Property 平均帧率分母 As Integer
    ''' <summary>平均帧率浮点值</summary>
    <Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property 平均帧率 As Double
        Get
            ' Integer / Integer divides as Double (30000 / 1001 gives about 29.97). A denominator of
            ' zero or below marks an unknown rate and gives 0 instead of Infinity or NaN.
            Return If(平均帧率分母 > 0, 平均帧率分子 / 平均帧率分母, 0)
        End Get
    End Property
    ''' <summary>标称帧率分子（容器声明的理论帧率）</summary>
    <Text.Json.Serialization.JsonPropertyName("nominalFrameRateNumerator")>
    Public Property 标称帧率分子 As Integer
    ''' <summary>标称帧率分母</summary>
    <Text.Json.Serialization.JsonPropertyName("nominalFrameRateDenominator")>
    Public Property 标称帧率分母 As Integer
    ''' <summary>标称帧率浮点值</summary>
    <Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property 标称帧率 As Double
        Get
            ' The same rule as 平均帧率.
            Return If(标称帧率分母 > 0, 标称帧率分子 / 标称帧率分母, 0)
        End Get
    End Property
    ''' <summary>帧率模式：cfr(固定) / vfr(可变) / unknown</summary>
    <Text.Json.Serialization.JsonPropertyName("frameRateMode")>
    Public Property 帧率模式 As String = String.Empty
    ''' <summary>像素宽高比（SAR）分子</summary>
    <Text.Json.Serialization.JsonPropertyName("sampleAspectNumerator")>
    Public Property 采样宽高比分子 As Integer
    ''' <summary>像素宽高比（SAR）分母</summary>
    <Text.Json.Serialization.JsonPropertyName("sampleAspectDenominator")>
    Public Property 采样宽高比分母 As Integer
    ''' <summary>显示宽高比（DAR）分子</summary>
    <Text.Json.Serialization.JsonPropertyName("displayAspectNumerator")>
    Public Property 显示宽高比分子 As Integer
    ''' <summary>显示宽高比（DAR）分母</summary>
    <Text.Json.Serialization.JsonPropertyName("displayAspectDenominator")>
    Public Property 显示宽高比分母 As Integer
    ''' <summary>是否为 HDR 视频</summary>
    <Text.Json.Serialization.JsonPropertyName("hdr")>
    Public Property 是HDR As Boolean
    ''' <summary>是否为内嵌封面图/附加图片（特殊视频流）</summary>
    <Text.Json.Serialization.JsonPropertyName("attachedPicture")>
    Public Property 是封面图 As Boolean
    ''' <summary>投影类型（非空表示全景视频）</summary>
    <Text.Json.Serialization.JsonPropertyName("projection")>
    Public Property 投影 As String = String.Empty
    ''' <summary>像素格式（如 yuv420p、yuv420p10le）</summary>
    <Text.Json.Serialization.JsonPropertyName("pixelFormat")>
    Public Property 像素格式 As String = String.Empty
    ''' <summary>色彩模型：yuv / rgb / gray / cmyk / unknown</summary>
    <Text.Json.Serialization.JsonPropertyName("colorModel")>
    Public Property 色彩模型 As String = String.Empty
    ''' <summary>色度子采样描述（如 4:2:0、4:2:2、4:4:4、4:0:0）</summary>
    <Text.Json.Serialization.JsonPropertyName("chromaSubsampling")>
    Public Property 色度抽样 As String = String.Empty
    ''' <summary>位深度（bit/分量，如 8、10、12）</summary>
    <Text.Json.Serialization.JsonPropertyName("bitDepth")>
    Public Property 位深度 As Integer
    ''' <summary>解码器输出像素格式</summary>
    <Text.Json.Serialization.JsonPropertyName("decoderPixelFormat")>
    Public Property 解码输出像素格式 As String = String.Empty
    ''' <summary>解码器表面像素格式</summary>
    <Text.Json.Serialization.JsonPropertyName("decoderSurfaceFormat")>
    Public Property 解码表面像素格式 As String = String.Empty
    ''' <summary>解码输出位深度（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("decoderBitDepth")>
    Public Property 解码输出位深度 As Integer
    ''' <summary>硬件加速类型</summary>
    <Text.Json.Serialization.JsonPropertyName("hardwareAcceleration")>
    Public Property 硬件加速 As String = String.Empty
    ''' <summary>色彩范围（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("colorRange")>
    Public Property 色彩范围 As Integer
    ''' <summary>色彩空间（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("colorSpace")>
    Public Property 色彩空间 As Integer
    ''' <summary>色彩原色（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("colorPrimaries")>
    Public Property 色彩原色 As Integer
    ''' <summary>色彩传递特性（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("colorTransfer")>
    Public Property 色彩传递 As Integer
    ''' <summary>色度采样位置（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("chromaLocation")>
    Public Property 色度位置 As Integer
    ''' <summary>场序（隔行播出时的顺序，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("fieldOrder")>
    Public Property 场序 As Integer
    ''' <summary>编码级别（level，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("level")>
    Public Property 编码级别 As Integer
    ''' <summary>HDR 格式描述</summary>
    <Text.Json.Serialization.JsonPropertyName("hdrFormat")>
    Public Property HDR格式 As String = String.Empty
    ''' <summary>HDR 兼容规格</summary>
    <Text.Json.Serialization.JsonPropertyName("hdrCompatibility")>
    Public Property HDR兼容规格 As String = String.Empty
    ''' <summary>HDR 处理路径说明</summary>
    <Text.Json.Serialization.JsonPropertyName("hdrProcessingPath")>
    Public Property HDR处理说明 As String = String.Empty
    ''' <summary>杜比视界配置档次号（0 表示不是杜比视界码流）</summary>
    <Text.Json.Serialization.JsonPropertyName("dolbyVisionProfile")>
    Public Property 杜比视界配置档次 As Integer
    ''' <summary>杜比视界级别（0 表示未知或不适用）</summary>
    <Text.Json.Serialization.JsonPropertyName("dolbyVisionLevel")>
    Public Property 杜比视界级别 As Integer
    ''' <summary>是否检测到杜比视界 RPU 元数据</summary>
    <Text.Json.Serialization.JsonPropertyName("dolbyVisionRpu")>
    Public Property 有杜比视界RPU As Boolean
    ''' <summary>杜比视界增强层描述</summary>
    <Text.Json.Serialization.JsonPropertyName("dolbyVisionEnhancementLayer")>
    Public Property 杜比视界增强层 As String = String.Empty
    ''' <summary>是否为 HDR 回退的情况</summary>
    <Text.Json.Serialization.JsonPropertyName("hdrFallback")>
    Public Property HDR回退 As Boolean
    ''' <summary>是否带有动态 HDR 元数据</summary>
    <Text.Json.Serialization.JsonPropertyName("dynamicHdrMetadata")>
    Public Property 动态HDR元数据 As Boolean
    ''' <summary>外部色彩扩展是否可用</summary>
    <Text.Json.Serialization.JsonPropertyName("externalColorExtensionAvailable")>
    Public Property 外部RPU扩展可用 As Boolean
    ''' <summary>外部色彩扩展是否已启用</summary>
    <Text.Json.Serialization.JsonPropertyName("externalColorExtensionActive")>
    Public Property 外部RPU扩展已启用 As Boolean
    ''' <summary>母版显示器色域（空表示无此数据）</summary>
    <Text.Json.Serialization.JsonPropertyName("masteringPrimaries")>
    Public Property 主显示器色域 As String = String.Empty
    ''' <summary>母版显示器最小亮度（单位 nit，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("masteringMinLuminance")>
    Public Property 主显示器最小亮度 As Double
    ''' <summary>母版显示器最大亮度（单位 nit，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("masteringMaxLuminance")>
    Public Property 主显示器最大亮度 As Double
    ''' <summary>最大内容光照级别（MaxCLL，单位 nit，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("maxCLL")>
    Public Property 最大内容光照 As Integer
    ''' <summary>最大帧平均光照级别（MaxFALL，单位 nit，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("maxFALL")>
    Public Property 最大帧平均光照 As Integer
    ''' <summary>编码配置盒内容（空表示无）</summary>
    <Text.Json.Serialization.JsonPropertyName("codecConfigurationBox")>
    Public Property 编码配置盒 As String = String.Empty

    ' ---- 音频专属 ----

    ''' <summary>采样率（Hz，0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("sampleRate")>
    Public Property 采样率 As Integer
    ''' <summary>声道数</summary>
    <Text.Json.Serialization.JsonPropertyName("channels")>
    Public Property 声道数 As Integer
    ''' <summary>声道布局描述（如 5.1、7.1.2、stereo、mono）</summary>
    <Text.Json.Serialization.JsonPropertyName("channelLayout")>
    Public Property 声道布局 As String = String.Empty
    ''' <summary>采样格式</summary>
    <Text.Json.Serialization.JsonPropertyName("sampleFormat")>
    Public Property 采样格式 As String = String.Empty
    ''' <summary>每采样点的编码位数（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("bitsPerCodedSample")>
    Public Property 编码采样位数 As Integer
    ''' <summary>每采样点的原始位数</summary>
    <Text.Json.Serialization.JsonPropertyName("rawSampleBits")>
    Public Property 原始采样位数 As Integer
    ''' <summary>压缩模式：lossless / lossy / unknown</summary>
    <Text.Json.Serialization.JsonPropertyName("compressionMode")>
    Public Property 压缩模式 As String = String.Empty
    ''' <summary>未压缩内容 MD5</summary>
    <Text.Json.Serialization.JsonPropertyName("md5")>
    Public Property 未压缩内容MD5 As String = String.Empty
    ''' <summary>每帧采样数（0 表示未知）</summary>
    <Text.Json.Serialization.JsonPropertyName("frameSize")>
    Public Property 每帧采样数 As Integer
    ''' <summary>起始填充采样数</summary>
    <Text.Json.Serialization.JsonPropertyName("initialPadding")>
    Public Property 起始填充采样数 As Integer
    ''' <summary>末尾填充采样数</summary>
    <Text.Json.Serialization.JsonPropertyName("trailingPadding")>
    Public Property 末尾填充采样数 As Integer
    ''' <summary>跳转预卷采样数（跳转时需要丢弃的采样数，如 Opus）</summary>
    <Text.Json.Serialization.JsonPropertyName("seekPreroll")>
    Public Property 跳转预卷采样数 As Integer
    ''' <summary>解码器输出采样率</summary>
    <Text.Json.Serialization.JsonPropertyName("outputSampleRate")>
    Public Property 输出采样率 As Integer
    ''' <summary>解码器输出声道数</summary>
    <Text.Json.Serialization.JsonPropertyName("outputChannels")>
    Public Property 输出声道数 As Integer
    ''' <summary>解码器输出采样位数</summary>
    <Text.Json.Serialization.JsonPropertyName("outputBitsPerSample")>
    Public Property 输出采样位数 As Integer
    ''' <summary>解码器输出的有效采样位数</summary>
    <Text.Json.Serialization.JsonPropertyName("outputValidBitsPerSample")>
    Public Property 输出有效采样位数 As Integer
    ''' <summary>解码输出是否为浮点格式</summary>
    <Text.Json.Serialization.JsonPropertyName("outputFloat")>
    Public Property 输出浮点 As Boolean

    ' ---- 通用属性 ----

    ''' <summary>语言字符串（如 ISO 639 代码 eng、jpn）</summary>
    <Text.Json.Serialization.JsonPropertyName("language")>
    Public Property 语言 As String = String.Empty
    ''' <summary>标题</summary>
    <Text.Json.Serialization.JsonPropertyName("title")>
    Public Property 标题 As String = String.Empty

End Class
