''' <summary>弹幕事件参数，包含路径和数量。</summary>
Public NotInheritable Class 播放器弹幕事件参数
    Inherits EventArgs

    ''' <summary>
    ''' Path and count are set once here and exposed only through read-only properties, so event
    ''' handlers cannot alter them.
    ''' </summary>
    Friend Sub New(路径值 As String, 数量值 As Integer)
        _路径 = 路径值
        _数量 = 数量值
    End Sub

    Private ReadOnly _路径 As String
    Private ReadOnly _数量 As Integer

    ''' <summary>弹幕文件路径。</summary>
    Public ReadOnly Property 路径 As String
        Get
            Return _路径
        End Get
    End Property

    ''' <summary>弹幕数量。</summary>
    Public ReadOnly Property 数量 As Integer
        Get
            Return _数量
        End Get
    End Property

End Class
