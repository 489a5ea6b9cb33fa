Imports CallaLix

Public Class OdDebugTests

    <Fact>
    Public Sub HexChunksToBytes_JoinsChunksAndDecodesUtf16()
        Dim chunks As New List(Of String) From {"5400", "4F00"}
        Dim bytes = OE_OD_Debug.HexChunksToBytes(chunks)
        Assert.Equal(New Byte() {&H54, 0, &H4F, 0}, bytes)
        Assert.Equal("TO", Text.Encoding.Unicode.GetString(bytes))
    End Sub

End Class
