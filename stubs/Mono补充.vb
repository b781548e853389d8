''' <summary>
''' Stand-in for .NET members that Mono 6.8's class library lacks and the player calls, so those
''' calls stay as written. Types in the root namespace are found before the imported System
''' ones; the others are declared in the namespace the calls name.
''' </summary>
Friend NotInheritable Class ArgumentNullException
    Inherits Global.System.ArgumentNullException

    Friend Sub New(参数名 As String)
        MyBase.New(参数名)
    End Sub

    Friend Shared Sub ThrowIfNull(参数 As Object, Optional 参数名 As String = Nothing)
        If 参数 Is Nothing Then Throw New ArgumentNullException(参数名)
    End Sub
End Class

Friend NotInheritable Class ArgumentException
    Inherits Global.System.ArgumentException

    Friend Sub New(消息 As String, 参数名 As String)
        MyBase.New(消息, 参数名)
    End Sub

    Friend Shared Sub ThrowIfNullOrWhiteSpace(参数 As String, Optional 参数名 As String = Nothing)
        ArgumentNullException.ThrowIfNull(参数, 参数名)
        If String.IsNullOrWhiteSpace(参数) Then Throw New ArgumentException("The value cannot be an empty string or composed entirely of whitespace.", 参数名)
    End Sub
End Class

Friend NotInheritable Class ObjectDisposedException
    Inherits Global.System.ObjectDisposedException

    Friend Sub New(对象名 As String)
        MyBase.New(对象名)
    End Sub

    Friend Shared Sub ThrowIf(条件 As Boolean, 实例 As Object)
        If 条件 Then Throw New ObjectDisposedException(实例?.GetType().FullName)
    End Sub
End Class

Friend NotInheritable Class BitConverter
    Friend Shared Function SingleToInt32Bits(值 As Single) As Integer
        Return Global.System.BitConverter.SingleToInt32Bits(值)
    End Function

    Friend Shared Function Int32BitsToSingle(值 As Integer) As Single
        Return Global.System.BitConverter.Int32BitsToSingle(值)
    End Function

    Friend Shared Function SingleToUInt32Bits(值 As Single) As UInteger
        Return CUInt(Global.System.BitConverter.SingleToInt32Bits(值) And &HFFFFFFFFL)
    End Function
End Class

Namespace Global.System.Numerics
    Friend Module BitOperations
        Friend Function RotateLeft(值 As ULong, 位数 As Integer) As ULong
            位数 = 位数 And 63
            Return (值 << 位数) Or (值 >> ((64 - 位数) And 63))
        End Function
    End Module
End Namespace

Namespace Global.System.Threading.Tasks
    ''' <summary>
    ''' This stub has only the constructor that takes options and these four members, each passing
    ''' through to a TaskCompletionSource(Of Object) whose result is Nothing. The .NET class also
    ''' has a parameterless constructor and Set* members, which throw where the Try* forms return
    ''' False.
    ''' </summary>
    Friend NotInheritable Class TaskCompletionSource
        Private ReadOnly 来源 As TaskCompletionSource(Of Object)

        Friend Sub New(选项 As TaskCreationOptions)
            来源 = New TaskCompletionSource(Of Object)(选项)
        End Sub

        Friend ReadOnly Property Task As Task
            Get
                Return 来源.Task
            End Get
        End Property

        Friend Function TrySetResult() As Boolean
            Return 来源.TrySetResult(Nothing)
        End Function

        Friend Function TrySetException(异常 As Exception) As Boolean
            Return 来源.TrySetException(异常)
        End Function

        Friend Function TrySetCanceled(取消标记 As CancellationToken) As Boolean
            Return 来源.TrySetCanceled(取消标记)
        End Function
    End Class
End Namespace
