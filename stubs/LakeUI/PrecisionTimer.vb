''' <summary>
''' Stand-in for LakeUI.PrecisionTimer (LakeUI is served by no registry): a small working
''' replacement with only the members the player calls. Tick is raised on one dedicated
''' background thread every Interval milliseconds; a tick that falls due while the previous one
''' still runs is dropped; Stop halts ticks and Dispose ends the thread.
''' </summary>
Public NotInheritable Class PrecisionTimer
    Implements IDisposable

    Public Enum DispatchModeEnum
        DedicatedWorker
    End Enum

    Public Enum OverrunPolicyEnum
        Drop
    End Enum

    Private ReadOnly 锁 As New Object()
    Private 工作线程 As Threading.Thread
    Private 运行中 As Boolean
    Private 已释放 As Boolean

    Public Property DispatchMode As DispatchModeEnum = DispatchModeEnum.DedicatedWorker
    Public Property OverrunPolicy As OverrunPolicyEnum = OverrunPolicyEnum.Drop
    Public Property Interval As Integer = 16

    Public Event Tick As EventHandler

    Public Sub Start()
        SyncLock 锁
            If 已释放 Then Throw New ObjectDisposedException(NameOf(PrecisionTimer))
            运行中 = True
            If 工作线程 Is Nothing Then
                工作线程 = New Threading.Thread(AddressOf 工作循环) With {.IsBackground = True, .Name = "PrecisionTimer"}
                工作线程.Start()
            End If
            Threading.Monitor.PulseAll(锁)
        End SyncLock
    End Sub

    Public Sub [Stop]()
        SyncLock 锁
            运行中 = False
            Threading.Monitor.PulseAll(锁)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim 线程 As Threading.Thread
        SyncLock 锁
            If 已释放 Then Return
            已释放 = True
            运行中 = False
            线程 = 工作线程
            Threading.Monitor.PulseAll(锁)
        End SyncLock
        If 线程 IsNot Nothing AndAlso 线程 IsNot Threading.Thread.CurrentThread Then 线程.Join()
    End Sub

    Private Sub 工作循环()
        Dim 时钟 = Diagnostics.Stopwatch.StartNew()
        Dim 下次到期 As Double = 0
        Do
            SyncLock 锁
                Do
                    If 已释放 Then Return
                    If Not 运行中 Then
                        Threading.Monitor.Wait(锁)
                        下次到期 = 时钟.Elapsed.TotalMilliseconds + Math.Max(1, Interval)
                        Continue Do
                    End If
                    Dim 剩余 = 下次到期 - 时钟.Elapsed.TotalMilliseconds
                    If 剩余 <= 0 Then Exit Do
                    Threading.Monitor.Wait(锁, TimeSpan.FromMilliseconds(剩余))
                Loop
            End SyncLock
            RaiseEvent Tick(Me, EventArgs.Empty)
            ' Drop: ticks that fell due while this one ran are skipped, not raised late.
            Dim 周期 = Math.Max(1, Interval)
            下次到期 += 周期
            Dim 现在 = 时钟.Elapsed.TotalMilliseconds
            If 下次到期 <= 现在 Then 下次到期 += Math.Ceiling((现在 - 下次到期) / 周期 + 0.000001) * 周期
        Loop
    End Sub
End Class
