''' <summary>
''' Defines event arguments holding a kind and JSON detail text, an exception carrying a numeric
''' result code, and a disposable helper that keeps the display awake during playback. The helper
''' compares each snapshot passed to 更新 with its recorded state and calls the system only when they
''' differ; Dispose withdraws any held request.
''' </summary>
Public NotInheritable Class 播放器事件参数
    Inherits EventArgs

    Friend Sub New(类型值 As 播放器事件类型, 详情值 As String)
        _类型 = 类型值
        ' A null detail becomes an empty JSON object, so 详情JSON is never Nothing.
        _详情JSON = If(详情值, "{}")
    End Sub

    Public ReadOnly Property 类型 As 播放器事件类型
    Public ReadOnly Property 详情JSON As String
End Class

Public NotInheritable Class 播放器异常
    Inherits InvalidOperationException

    Friend Sub New(结果码值 As Integer, 消息 As String)
        MyBase.New(消息)
        _结果码 = 结果码值
    End Sub

    Public ReadOnly Property 结果码 As Integer
End Class

'''<summary>
''' 播放进行期间阻止显示器自动关闭/睡眠；可释放，用完即复位。
''' 仅本进程内持有有效执行态；进程退出时系统自动撤销，不会残留。
''' </summary>
Public NotInheritable Class 显示器唤醒请求
    Implements IDisposable

    Private Declare Function SetThreadExecutionState Lib "kernel32.dll" (ByVal 执行状态 As UInt32) As UInt32
    Private Const ES_DISPLAY_REQUIRED As UInt32 = &H2UI
    Private Const ES_CONTINUOUS As UInt32 = &H80000000UI

    Private 已请求 As Boolean
    Private 已释放 As Boolean

    Public Sub 更新(快照 As 播放器快照)
        If 已释放 Then Return
        ' Playback with a current video stream index of -1 counts as needing no display.
        Dim 需要唤醒 = 快照 IsNot Nothing AndAlso 快照.状态 = 播放状态.正在播放 AndAlso 快照.当前视频流 >= 0
        ' Equal states return early, so repeated snapshots make no system calls.
        If 需要唤醒 = 已请求 Then Return
        If 需要唤醒 Then
            ' A zero return means failure, so 已请求 stays False and the next 更新 tries again.
            If SetThreadExecutionState(ES_DISPLAY_REQUIRED Or ES_CONTINUOUS) <> 0UI Then
                已请求 = True
            End If
        Else
            ' Passing ES_CONTINUOUS alone clears the display requirement set earlier.
            SetThreadExecutionState(ES_CONTINUOUS)
            已请求 = False
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Later calls do nothing, and 更新 also stops once 已释放 is set.
        If 已释放 Then Return
        已释放 = True
        If 已请求 Then
            SetThreadExecutionState(ES_CONTINUOUS)
            已请求 = False
        End If
        GC.SuppressFinalize(Me)
    End Sub
End Class
