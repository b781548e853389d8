Imports System.Text.RegularExpressions

''' <summary>一首歌的 LRC 歌词，条目按开始时间排序。</summary>
Public NotInheritable Class LRC歌词资料

    Private Shared ReadOnly 时间标签 As New Regex("^(\d+):(\d{1,2})(?:\.(\d{1,3}))?$", RegexOptions.CultureInvariant)

    Public Sub New(条目值 As IEnumerable(Of LRC歌词条目))
        条目 = 条目值.OrderBy(Function(项) 项.开始时间).ToList()
    End Sub

    ''' <summary>按开始时间排序的歌词条目。</summary>
    Public ReadOnly Property 条目 As IReadOnlyList(Of LRC歌词条目)

    ''' <summary>
    ''' The index of the last entry whose 开始时间 is at or before 位置; -1 before the first entry.
    ''' </summary>
    Public Function 查找当前条目(位置 As TimeSpan) As Integer
        Dim 低 = 0
        Dim 高 = 条目.Count - 1
        Dim 结果 = -1
        Do While 低 <= 高
            Dim 中 = 低 + (高 - 低) \ 2
            If 条目(中).开始时间 <= 位置 Then
                结果 = 中 : 低 = 中 + 1
            Else
                高 = 中 - 1
            End If
        Loop
        Return 结果
    End Function

    ''' <summary>
    ''' Reads LRC text: each line starts with one or more [mm:ss.xx] stamps followed by its text.
    ''' Lines that share a stamp become one entry, in file order. Lines without a stamp, such as
    ''' [ar:…] tags, are skipped.
    ''' </summary>
    Public Shared Function 解析(文本 As String) As LRC歌词资料
        Dim 分组 As New Dictionary(Of TimeSpan, List(Of String))()
        For Each 行 In 文本.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            Dim 位置 = 0
            Dim 时间 As New List(Of TimeSpan)()
            行 = 行.TrimStart(ChrW(&HFEFF), " "c, vbTab(0))
            Do While 位置 < 行.Length AndAlso 行(位置) = "["c
                Dim 结束 = 行.IndexOf("]"c, 位置)
                If 结束 < 0 Then Exit Do
                Dim 匹配 = 时间标签.Match(行.Substring(位置 + 1, 结束 - 位置 - 1))
                If Not 匹配.Success Then Exit Do
                Dim 毫秒 = If(匹配.Groups(3).Success, CInt(匹配.Groups(3).Value.PadRight(3, "0"c)), 0)
                时间.Add(New TimeSpan(0, 0, CInt(匹配.Groups(1).Value), CInt(匹配.Groups(2).Value), 毫秒))
                位置 = 结束 + 1
            Loop
            Dim 歌词 = 行.Substring(位置).Trim()
            For Each 开始 In 时间
                Dim 组 As List(Of String) = Nothing
                If Not 分组.TryGetValue(开始, 组) Then
                    组 = New List(Of String)()
                    分组.Add(开始, 组)
                End If
                组.Add(歌词)
            Next
        Next
        Return New LRC歌词资料(分组.Select(Function(项) New LRC歌词条目(项.Key, 项.Value)))
    End Function
End Class

''' <summary>一个时间标签下的歌词：同一时间的各行。</summary>
Public NotInheritable Class LRC歌词条目

    Public Sub New(开始时间值 As TimeSpan, 文本值 As IReadOnlyList(Of String))
        开始时间 = 开始时间值
        文本 = 文本值
    End Sub

    Public ReadOnly Property 开始时间 As TimeSpan
    Public ReadOnly Property 文本 As IReadOnlyList(Of String)
End Class
