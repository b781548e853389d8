''' <summary>
''' Holds the settings for a lyrics view: blur radius and pass count, a downsampling factor, an ARGB
''' mask color, and the cover and lyrics widths and paddings as percentages. The constructor copies
''' its arguments unchanged with no range checks. A default instance leaves every value at zero.
''' </summary>
Public Structure 歌词呈现设置
    Public Property 模糊半径 As Single
    Public Property 模糊次数 As Integer
    Public Property 下采样倍率 As Integer
    Public Property 遮罩颜色ARGB As UInt32
    Public Property 封面区域宽度百分比 As Single
    Public Property 歌词区域宽度百分比 As Single
    Public Property 封面左内边距百分比 As Single
    Public Property 封面右内边距百分比 As Single
    Public Property 封面垂直内边距百分比 As Single

    Public Sub New(模糊半径值 As Single,
                   模糊次数值 As Integer,
                   下采样倍率值 As Integer,
                   遮罩颜色ARGB值 As UInt32,
                   封面区域宽度百分比值 As Single,
                   歌词区域宽度百分比值 As Single,
                   封面左内边距百分比值 As Single,
                   封面右内边距百分比值 As Single,
                   封面垂直内边距百分比值 As Single)
        模糊半径 = 模糊半径值
        模糊次数 = 模糊次数值
        下采样倍率 = 下采样倍率值
        遮罩颜色ARGB = 遮罩颜色ARGB值
        封面区域宽度百分比 = 封面区域宽度百分比值
        歌词区域宽度百分比 = 歌词区域宽度百分比值
        封面左内边距百分比 = 封面左内边距百分比值
        封面右内边距百分比 = 封面右内边距百分比值
        封面垂直内边距百分比 = 封面垂直内边距百分比值
    End Sub
End Structure
