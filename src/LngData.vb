''' <summary>
''' 语言文件数据 / Lng Data
''' </summary>
Public Class LngData

    ''' <summary>
    ''' 所有行（按顺序） / Rows in order
    ''' </summary>
    Public Property LData As New List(Of LngLine)

    ''' <summary>
    ''' 添加行 / Add Row
    ''' </summary>
    ''' <param name="ID">行号 / Row number</param>
    ''' <param name="Num">原偏移 / Original offset</param>
    ''' <param name="Len">原文长度 / Source length</param>
    ''' <param name="Str0">参考译文 / Reference</param>
    ''' <param name="Str1">原文 / Source</param>
    ''' <param name="Str2">其它原文 / Other source</param>
    ''' <param name="Str3">译文 / Translation</param>
    Public Sub AddRow(ByVal ID As Integer, ByVal Num As Integer, ByVal Len As Integer, ByVal Str0 As String, ByVal Str1 As String, ByVal Str2 As String, ByVal Str3 As String)
        LData.Add(New LngLine(ID, Num, Len, Str0, Str1, Str2, Str3))
    End Sub

End Class

''' <summary>
''' 语言文件行 / Lng Line
''' </summary>
Public Class LngLine

    ''' <summary>
    ''' 原文长度 / Source length
    ''' </summary>
    Private SrcLen As Integer

    ''' <summary>
    ''' 新建行，StrX 为 Str3 的快照 / New row, StrX is the snapshot of Str3
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal Num As Integer, ByVal Len As Integer, ByVal Str0 As String, ByVal Str1 As String, ByVal Str2 As String, ByVal Str3 As String)
        Me.ID = ID
        Me.Num = Num
        SrcLen = Len
        Me.Str0 = Str0
        Me.Str1 = Str1
        Me.Str2 = Str2
        Me.Str3 = Str3
        StrX = Str3
    End Sub

    ''' <summary>
    ''' 行号 / Row number
    ''' </summary>
    Public Property ID As Integer

    ''' <summary>
    ''' 原偏移 / Original offset
    ''' </summary>
    Public Property Num As Integer

    ''' <summary>
    ''' 节偏移 / Offset as shown
    ''' </summary>
    Public ReadOnly Property Adr As String
        Get
            Return Hex(Num).PadLeft(8, "0")
        End Get
    End Property

    ''' <summary>
    ''' 偏差：译文长度减原文长度 / Deviation: translation length less source length
    ''' </summary>
    Public ReadOnly Property Len As Integer
        Get
            If Str3 Is Nothing Then Return -SrcLen
            Return Str3.Length - SrcLen
        End Get
    End Property

    ''' <summary>
    ''' 参考译文 / Reference
    ''' </summary>
    Public Property Str0 As String

    ''' <summary>
    ''' 原文 / Source
    ''' </summary>
    Public Property Str1 As String

    ''' <summary>
    ''' 其它原文 / Other source
    ''' </summary>
    Public Property Str2 As String

    ''' <summary>
    ''' 译文 / Translation
    ''' </summary>
    Public Property Str3 As String

    ''' <summary>
    ''' 上次打开或保存时的译文 / Translation as of the last open or save
    ''' </summary>
    Public Property StrX As String

    ''' <summary>
    ''' 是否导入 / Is imported
    ''' </summary>
    Public Property IsNew As Boolean

    ''' <summary>
    ''' 新偏移字节 / New offset bytes
    ''' </summary>
    Public Property Ad As Byte()

End Class
