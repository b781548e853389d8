''' <summary>
''' Centers a form over a host rectangle, then clamps the top-left point into the working area of
''' that rectangle's screen.
''' </summary>
Friend Module Form媒体信息定位扩展
    Friend Function 居中于(窗体 As Form, 宿主边界 As Rectangle) As Point
        Dim 位置 As New Point(
            宿主边界.Left + (宿主边界.Width - 窗体.Width) \ 2,
            宿主边界.Top + (宿主边界.Height - 窗体.Height) \ 2)
        Dim 工作区 = Screen.FromRectangle(宿主边界).WorkingArea
        位置.X = Math.Clamp(位置.X, 工作区.Left, Math.Max(工作区.Left, 工作区.Right - 窗体.Width))
        位置.Y = Math.Clamp(位置.Y, 工作区.Top, Math.Max(工作区.Top, 工作区.Bottom - 窗体.Height))
        Return 位置
    End Function
End Module
