' Models a probed media file for JSON deserialization. System.Text.Json maps camelCase keys onto
' these properties. Times are in 100-nanosecond units, and chapter and stream details sit in lists
' on the top-level object. 时长 derives a TimeSpan from the raw duration and is never serialized.
Imports System.Text.Json.Serialization

Public NotInheritable Class 媒体信息

    <JsonPropertyName("format")>
    Public Property 格式 As String = String.Empty

    <JsonPropertyName("formatLongName")>
    Public Property 格式全名 As String = String.Empty

    <JsonPropertyName("formatCodecId")>
    Public Property 格式编码ID As String = String.Empty

    <JsonPropertyName("compatibleBrands")>
    Public Property 兼容品牌 As String = String.Empty

    <JsonPropertyName("duration100ns")>
    Public Property 时长100纳秒 As Long

    <JsonPropertyName("startTime100ns")>
    Public Property 开始时间100纳秒 As Long

    <JsonPropertyName("bitRate")>
    Public Property 比特率 As Long

    <JsonPropertyName("fileSize")>
    Public Property 文件大小 As Long

    <JsonPropertyName("probeScore")>
    Public Property 探测可信度 As Integer

    <JsonPropertyName("staticImage")>
    Public Property 是静态图片 As Boolean

    <JsonPropertyName("metadata")>
    <JsonObjectCreationHandling(JsonObjectCreationHandling.Populate)>
    Public Property 元数据 As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    <JsonPropertyName("chapters")>
    Public Property 章节 As New List(Of 媒体章节信息)

    <JsonPropertyName("streams")>
    Public Property 流 As New List(Of 媒体流信息)

    <JsonIgnore>
    Public ReadOnly Property 时长 As TimeSpan
        Get
            ' A TimeSpan tick is 100 ns, so the raw value converts directly; for example,
            ' 10,000,000 becomes one second.
            Return TimeSpan.FromTicks(时长100纳秒)
        End Get
    End Property
End Class

Public NotInheritable Class 媒体章节信息

    <JsonPropertyName("startTime100ns")>
    Public Property 开始时间100纳秒 As Long

    <JsonPropertyName("title")>
    Public Property 标题 As String = String.Empty
End Class
