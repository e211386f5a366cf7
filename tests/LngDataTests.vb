''' <summary>
''' 行模型测试 / Row model tests
''' </summary>
Public Class LngDataTests

    ''' <summary>
    ''' AddRow：偏移列、快照、偏差随译文变化 / AddRow: offset column, snapshot, deviation follows edits
    ''' </summary>
    <Fact>
    Public Sub AddRowKeepsOffsetSnapshotAndDeviation()
        Dim LL As New LngData()
        LL.AddRow(1, 300, 5, Nothing, "Hello", Nothing, "Hi")
        Dim L As LngLine = LL.LData(0)
        Assert.Equal(300, L.Num)
        Assert.Equal("0000012C", L.Adr)
        Assert.Equal("Hi", L.StrX)
        Assert.False(L.IsNew)
        Assert.Equal(-3, L.Len)
        L.Str3 = "Hello!!"
        Assert.Equal(2, L.Len)
        Assert.Equal("Hi", L.StrX)
        L.Str3 = Nothing
        Assert.Equal(-5, L.Len)
    End Sub

End Class
