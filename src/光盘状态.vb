Imports System.Text.Json.Serialization

''' <summary>光盘导航状态，由引擎以 JSON 报告。</summary>
Public NotInheritable Class 光盘状态

    ''' <summary>是否打开了光盘。</summary>
    <JsonPropertyName("open")>
    Public Property 已打开 As Boolean

    ''' <summary>当前标题序号（从 0 开始，没有时为 -1）。</summary>
    <JsonPropertyName("title")>
    Public Property 当前标题 As Integer

    ''' <summary>标题数。</summary>
    <JsonPropertyName("titleCount")>
    Public Property 标题数 As Integer

    ''' <summary>菜单是否显示。</summary>
    <JsonPropertyName("menu")>
    Public Property 菜单显示 As Boolean

    ''' <summary>选中的菜单按钮（没有时为 -1）。</summary>
    <JsonPropertyName("button")>
    Public Property 选中按钮 As Integer
End Class
