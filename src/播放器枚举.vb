''' <summary>定时文字在区域内的对齐方式。</summary>
Public Enum 定时文字对齐
    靠前 = 0
    居中 = 1
    靠后 = 2
End Enum

''' <summary>定时文字样式标志。</summary>
<Flags>
Public Enum 定时文字样式
    无 = 0
    ''' <summary>
    ''' A bit flag sent through CUInt in each command's 样式 field. The lyrics renderer always passes
    ''' 无.
    ''' </summary>
    HDR高亮 = 1
End Enum

''' <summary>引擎回调报告的事件类型；数值与原生引擎一致。</summary>
Public Enum 播放器事件类型
    状态变化 = 0
    打开完成 = 1
    操作完成 = 2
    播放结束 = 3
    错误 = 4
    色彩模式变化 = 5
    设备变化 = 6
End Enum

''' <summary>引擎报告的播放状态。</summary>
Public Enum 播放状态
    无媒体 = 0
    已停止 = 1
    正在播放 = 2
    已暂停 = 3
End Enum

''' <summary>视频输出的色彩模式。</summary>
Public Enum 色彩输出模式
    自动 = 0
    ''' <summary>
    ''' Because 自动 is 0, an uninitialized value of this type selects 自动 rather than SDR or HDR.
    ''' </summary>
    SDR = 1
    HDR = 2
End Enum

''' <summary>
''' 光盘导航命令。标题：参数为标题序号；指向：参数与 Y 为画面上的一点。
''' </summary>
Public Enum 光盘命令
    菜单 = 0
    上 = 1
    下 = 2
    确认 = 3
    标题 = 4
    指向 = 5
End Enum
