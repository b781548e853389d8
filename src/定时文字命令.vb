''' <summary>一条定时文字渲染指令。</summary>
Public NotInheritable Class 定时文字命令

    ''' <summary>
    ''' Outside callers must go through 创建文字 or 创建位图, and each of these sets every property for its
    ''' mode.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>文字内容。</summary>
    Public Property 文本 As String = String.Empty

    ''' <summary>字体名称。</summary>
    Public Property 字体 As String = "Segoe UI"

    ''' <summary>
    ''' Bitmap-mode data; 是位图 tells which of the two modes the remaining properties describe, and
    ''' text mode clears these fields.
    ''' </summary>
    Friend Property 是位图 As Boolean
    Friend Property 位图像素BGRA As Byte()
    Friend Property 位图宽度 As Integer
    Friend Property 位图高度 As Integer
    Friend Property 位图行跨度 As Integer

    ''' <summary>字号。</summary>
    Public Property 字号 As Single

    ''' <summary>样式标志。</summary>
    Public Property 样式 As 定时文字样式

    ''' <summary>前景色（32 位 ARGB）。</summary>
    Public Property 前景色ARGB As UInt32 = &HFFFFFFFFUI

    ''' <summary>描边色（32 位 ARGB）。</summary>
    Public Property 描边色ARGB As UInt32 = &HFF000000UI

    ''' <summary>描边宽度。</summary>
    Public Property 描边宽度 As Single

    ''' <summary>阴影色（32 位 ARGB）。</summary>
    Public Property 阴影色ARGB As UInt32

    ''' <summary>阴影水平偏移。</summary>
    Public Property 阴影X偏移 As Single

    ''' <summary>阴影垂直偏移。</summary>
    Public Property 阴影Y偏移 As Single

    ''' <summary>文字渲染区域左边界。</summary>
    Public Property X As Single

    ''' <summary>文字渲染区域上边界。</summary>
    Public Property Y As Single

    ''' <summary>文字渲染区域宽度。</summary>
    Public Property 宽度 As Single

    ''' <summary>文字渲染区域高度。</summary>
    Public Property 高度 As Single

    ''' <summary>水平对齐方式。</summary>
    Public Property 水平对齐 As 定时文字对齐

    ''' <summary>垂直对齐方式。</summary>
    Public Property 垂直对齐 As 定时文字对齐

    ''' <summary>内容标识。</summary>
    Public Property 内容标识 As UInt64

    ''' <summary>从参数创建文字指令。</summary>
    Public Shared Function 创建文字(文本 As String, 字体 As String, 字号 As Single,
                                  区域 As RectangleF, 前景色ARGB As UInt32, 描边色ARGB As UInt32,
                                  描边宽度 As Single, 水平对齐 As 定时文字对齐,
                                  垂直对齐 As 定时文字对齐,
                                  Optional 样式 As 定时文字样式 = 定时文字样式.无,
                                  Optional 内容标识 As UInt64 = 0UL,
                                  Optional 阴影色ARGB As UInt32 = 0UI,
                                  Optional 阴影X偏移 As Single = 0.0!,
                                  Optional 阴影Y偏移 As Single = 0.0!) As 定时文字命令
        Dim 命令 As New 定时文字命令()
        命令.设置文字(文本, 字体, 字号, 区域,
                       前景色ARGB, 描边色ARGB, 描边宽度, 水平对齐, 垂直对齐, 样式,
                       内容标识, 阴影色ARGB, 阴影X偏移, 阴影Y偏移)
        Return 命令
    End Function

    ''' <summary>
    ''' Puts the command into text mode. Bitmap fields are cleared first, so a command last filled
    ''' by 设置位图 keeps no pixels. Null text becomes empty and a null font falls back to Segoe UI. A
    ''' caller-supplied content id of 0 is replaced by a hash of the defaulted text and font.
    ''' </summary>
    Friend Sub 设置文字(文本值 As String, 字体值 As String, 字号值 As Single,
                       区域 As RectangleF,
                       前景色值 As UInt32, 描边色值 As UInt32, 描边宽度值 As Single,
                       水平对齐值 As 定时文字对齐, 垂直对齐值 As 定时文字对齐, 样式值 As 定时文字样式,
                       Optional 内容标识值 As UInt64 = 0UL,
                       Optional 阴影色值 As UInt32 = 0UI,
                       Optional 阴影X值 As Single = 0.0!,
                       Optional 阴影Y值 As Single = 0.0!)
        是位图 = False
        位图像素BGRA = Nothing
        位图宽度 = 0
        位图高度 = 0
        位图行跨度 = 0
        文本 = If(文本值, String.Empty)
        字体 = If(字体值, "Segoe UI")
        字号 = 字号值
        X = 区域.X
        Y = 区域.Y
        宽度 = 区域.Width
        高度 = 区域.Height
        前景色ARGB = 前景色值
        描边色ARGB = 描边色值
        描边宽度 = 描边宽度值
        阴影色ARGB = 阴影色值
        阴影X偏移 = 阴影X值
        阴影Y偏移 = 阴影Y值
        水平对齐 = 水平对齐值
        垂直对齐 = 垂直对齐值
        样式 = 样式值
        内容标识 = If(内容标识值 <> 0UL, 内容标识值, 计算文字内容标识(文本, 字体))
    End Sub

    ''' <summary>
    ''' Hashes text, then font, into a 64-bit id starting from a fixed nonzero seed, so the same
    ''' text and font always give the same id. A zero result is turned into 1, so a computed id is
    ''' never 0, the value that asks for computation.
    ''' </summary>
    Private Shared Function 计算文字内容标识(文本 As String, 字体 As String) As UInt64
        Dim 哈希 As UInt64 = &HCBF29CE484222325UL
        混合文字内容(哈希, 文本)
        混合文字内容(哈希, 字体)
        If 哈希 <> 0UL Then Return 哈希
        Return 1UL
    End Function

    ''' <summary>
    ''' Callers pass the already-defaulted text and font, so value is never Nothing here.
    ''' </summary>
    Private Shared Sub 混合文字内容(ByRef hash As UInt64, value As String)
        For Each 字符 As Char In value
            ' Each UTF-16 code unit is mixed in by a 7-bit left rotation and an XOR; for example,
            ' a hash of 1 mixed with 'A' (65) becomes 128 XOR 65 = 193.
            hash = System.Numerics.BitOperations.RotateLeft(hash, 7) Xor CULng(AscW(字符))
        Next
        ' A closing rotation and XOR with 0xFFFF ends each string, so the boundary between text
        ' and font also affects the result.
        hash = System.Numerics.BitOperations.RotateLeft(hash, 7) Xor &HFFFFUS
    End Sub

    Public Shared Function 创建位图(像素BGRA As Byte(), 位图宽度 As Integer, 位图高度 As Integer,
                                   行跨度 As Integer, 区域 As RectangleF,
                                   Optional 内容标识 As UInt64 = 0UL,
                                   Optional HDR高亮 As Boolean = False) As 定时文字命令
        ' Rejects a null array before any command is allocated.
        ArgumentNullException.ThrowIfNull(像素BGRA, NameOf(像素BGRA))
        Dim 命令 As New 定时文字命令()
        命令.设置位图(像素BGRA, 位图宽度, 位图高度, 行跨度, 区域, 内容标识, HDR高亮)
        Return 命令
    End Function

    ''' <summary>
    ''' Puts the command into bitmap mode. The caller's array is stored by reference, so later
    ''' writes to it show through. Width, height and stride are kept as given, without checks. Text
    ''' fields are zeroed and both alignments become 靠前. HDR高亮 is the only style a bitmap can carry.
    ''' Unlike text mode, the content id is stored as given, so 0 stays 0.
    ''' </summary>
    Friend Sub 设置位图(像素BGRA As Byte(), 位图宽度值 As Integer, 位图高度值 As Integer,
                       行跨度值 As Integer, 区域 As RectangleF, 内容标识值 As UInt64,
                       Optional HDR高亮值 As Boolean = False)
        ArgumentNullException.ThrowIfNull(像素BGRA, NameOf(像素BGRA))
        是位图 = True
        位图像素BGRA = 像素BGRA
        位图宽度 = 位图宽度值
        位图高度 = 位图高度值
        位图行跨度 = 行跨度值
        X = 区域.X
        Y = 区域.Y
        宽度 = 区域.Width
        高度 = 区域.Height
        文本 = String.Empty
        字体 = String.Empty
        字号 = 0.0!
        前景色ARGB = 0UI
        描边色ARGB = 0UI
        描边宽度 = 0.0!
        阴影色ARGB = 0UI
        阴影X偏移 = 0.0!
        阴影Y偏移 = 0.0!
        水平对齐 = 定时文字对齐.靠前
        垂直对齐 = 定时文字对齐.靠前
        样式 = If(HDR高亮值, 定时文字样式.HDR高亮, 定时文字样式.无)
        内容标识 = 内容标识值
    End Sub

End Class

''' <summary>播放器定时文字管线状态快照。</summary>
Public NotInheritable Class 定时文字状态

    ''' <summary>
    ''' Copies a native status value into read-only properties, so the object stays a fixed
    ''' snapshot. The command count and canvas width and height are narrowed to Integer with CInt,
    ''' and the other counters are copied unchanged.
    ''' </summary>
    Friend Sub New(值 As 原生定时文字状态)
        已提交序号 = 值.已提交序号
        已绘制序号 = 值.已绘制序号
        命令数 = CInt(值.命令数)
        画布大小 = New Size(CInt(值.画布宽度), CInt(值.画布高度))
        图层呈现帧数 = 值.图层呈现帧数
        可见像素数 = 值.可见像素数
        精灵缓存命中次数 = 值.精灵缓存命中次数
        精灵缓存未命中次数 = 值.精灵缓存未命中次数
        后备缓冲获取次数 = 值.后备缓冲获取次数
        合成像素着色器调用次数 = 值.合成像素着色器调用次数
    End Sub

    ''' <summary>已提交的文字序号。</summary>
    Public ReadOnly Property 已提交序号 As UInt64

    ''' <summary>已完成绘制的文字序号。</summary>
    Public ReadOnly Property 已绘制序号 As UInt64

    ''' <summary>最近一次提交的命令数量。</summary>
    Public ReadOnly Property 命令数 As Integer

    ''' <summary>最近一次提交时的画布大小。</summary>
    Public ReadOnly Property 画布大小 As Size

    ''' <summary>
    ''' Counters copied unchanged from the native snapshot; comparing sprite cache hits with misses
    ''' shows how well that cache is working.
    ''' </summary>
    Public ReadOnly Property 图层呈现帧数 As UInt32
    Public ReadOnly Property 可见像素数 As UInt64
    Public ReadOnly Property 精灵缓存命中次数 As UInt64
    Public ReadOnly Property 精灵缓存未命中次数 As UInt64
    Public ReadOnly Property 后备缓冲获取次数 As UInt64
    Public ReadOnly Property 合成像素着色器调用次数 As UInt64

End Class
