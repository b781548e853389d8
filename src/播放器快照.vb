''' <summary>播放器状态快照。</summary>
Public NotInheritable Class 播放器快照

    ''' <summary>
    ''' Values are copied once, so the snapshot does not change afterwards.
    ''' </summary>
    Friend Sub New(值 As 原生播放器快照)
        状态 = CType(值.状态, 播放状态)
        当前视频流 = 值.当前视频流
        播放位置 = TimeSpan.FromTicks(值.播放位置100纳秒)
    End Sub

    ''' <summary>播放状态。</summary>
    Public ReadOnly Property 状态 As 播放状态

    ''' <summary>当前视频流索引；没有视频流时为 -1。</summary>
    Public ReadOnly Property 当前视频流 As Integer

    ''' <summary>播放位置。</summary>
    Public ReadOnly Property 播放位置 As TimeSpan

End Class

''' <summary>SDR 输出帧中一个像素的原始通道值（0 到 1）。</summary>
Public NotInheritable Class 视频输出原始像素

    Friend Sub New(值 As 原生视频像素探针)
        Alpha = 值.Alpha
        红 = 值.红
        绿 = 值.绿
        蓝 = 值.蓝
    End Sub

    Public ReadOnly Property Alpha As Single
    Public ReadOnly Property 红 As Single
    Public ReadOnly Property 绿 As Single
    Public ReadOnly Property 蓝 As Single

End Class
