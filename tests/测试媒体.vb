<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Small WAV and PPM files the tests make, and waiting helpers.</summary>
Friend Module 测试媒体
    Friend Function 新目录() As String
        ' A GUID suffix keeps directories from separate test instances apart.
        Dim 目录 = Path.Combine(Path.GetTempPath(), "daltavo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(目录)
        Return 目录
    End Function

    ''' <summary>Square waves: channel c swings ±峰值(c), so its peak is 峰值(c) / 32768.</summary>
    Friend Function 写WAV(路径 As String, 秒 As Double, ParamArray 峰值 As Short()) As String
        Const 采样率 = 8000
        ' At 8000 samples per second, 2 seconds gives 16000 frames.
        Dim 帧数 = CInt(采样率 * 秒)
        Using 写 As New BinaryWriter(File.Create(路径))
            ' 16-bit samples give frames × channels × 2 data bytes; the RIFF size adds the 36
            ' header bytes after it.
            Dim 数据 = 帧数 * 峰值.Length * 2
            写.Write("RIFF".ToCharArray()) : 写.Write(36 + 数据) : 写.Write("WAVEfmt ".ToCharArray())
            写.Write(16) : 写.Write(1S) : 写.Write(CShort(峰值.Length)) : 写.Write(采样率)
            写.Write(采样率 * 峰值.Length * 2) : 写.Write(CShort(峰值.Length * 2)) : 写.Write(16S)
            写.Write("data".ToCharArray()) : 写.Write(数据)
            ' Flipping the sign every frame makes a square wave swinging between +peak and -peak.
            For 帧 = 0 To 帧数 - 1
                For Each 值 In 峰值
                    写.Write(If(帧 Mod 2 = 0, 值, CShort(-值)))
                Next
            Next
        End Using
        Return 路径
    End Function

    ''' <summary>Frame f's pixel (x, y) is (f * 10, x * 8, y * 8).</summary>
    Friend Function 写PPM(路径 As String, 帧数 As Integer, Optional 宽 As Integer = 32, Optional 高 As Integer = 18) As String
        Using 流 = File.Create(路径)
            For 帧 = 0 To 帧数 - 1
                ' Every frame repeats a full P6 header with its own comment line, and the frames
                ' are concatenated in one file.
                Dim 头 = Text.Encoding.ASCII.GetBytes($"P6{vbLf}# frame {帧}{vbLf}{宽} {高}{vbLf}255{vbLf}")
                流.Write(头, 0, 头.Length)
                ' Channel values wrap modulo 256, so a 32-pixel width reaches 248 on the last
                ' column.
                For y = 0 To 高 - 1
                    For x = 0 To 宽 - 1
                        流.WriteByte(CByte(帧 * 10 Mod 256)) : 流.WriteByte(CByte(x * 8 Mod 256)) : 流.WriteByte(CByte(y * 8 Mod 256))
                    Next
                Next
            Next
        End Using
        Return 路径
    End Function

    Friend Sub 等到(条件 As Func(Of Boolean), Optional 界面 As Boolean = False)
        ' Waits give up after 10 seconds with a `TimeoutException`.
        Dim 截止 = DateTime.UtcNow.AddSeconds(10)
        Do Until 条件()
            If DateTime.UtcNow > 截止 Then Throw New TimeoutException()
            ' When waiting on the form's own thread, messages must be pumped or the form never
            ' advances.
            If 界面 Then Application.DoEvents()
            Thread.Sleep(5)
        Loop
    End Sub

    Friend Sub 等完成(任务 As Tasks.Task)
        ' The task must finish within 10 seconds.
        Assert.True(任务.Wait(10000))
    End Sub
End Module
