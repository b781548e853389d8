''' <summary>
''' 引擎绘制视频的控件。歌词呈现器读取它的客户区大小与 DPI。
''' </summary>
Public Class 播放器画面控件
    Inherits Control

    Private _DeviceDpi As Integer = 96

    Public Sub New()
        ' The engine draws into the window, so WinForms paints nothing over it.
        SetStyle(ControlStyles.Opaque Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
        BackColor = Color.Black
    End Sub

    ''' <summary>
    ''' The DPI of the display the control is on, read when its window is created; 96 before that.
    ''' </summary>
    Public ReadOnly Property DeviceDpi As Integer
        Get
            Return _DeviceDpi
        End Get
    End Property

    ''' <summary>Raised when the control's window finds a DPI other than the one it had.</summary>
    Public Event DpiChangedAfterParent As EventHandler

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Dim 新DPI As Integer
        Using 图形 = CreateGraphics()
            新DPI = CInt(图形.DpiX)
        End Using
        If 新DPI <= 0 OrElse 新DPI = _DeviceDpi Then Return
        _DeviceDpi = 新DPI
        RaiseEvent DpiChangedAfterParent(Me, EventArgs.Empty)
    End Sub
End Class
