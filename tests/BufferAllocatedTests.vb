''' <summary>
''' Traces a queue of four bytes. After two are read, writing two more moves byte 3 to the front.
''' Writing three more then grows the array to eight, and the order stays the same throughout.
''' </summary>
Public Class BufferAllocatedTests

    <Fact>
    Public Sub KeepsTheOrderWhenItMovesAndGrowsPastItsAllocation()
        Dim oBuffer As New BufferAllocated(4)
        oBuffer.Write(New Byte() {1, 2, 3})
        Assert.Equal(New Byte() {1, 2}, oBuffer.Read(2))
        oBuffer.Write(New Byte() {4, 5})
        oBuffer.Write(New Byte() {6, 7, 8, 9}, 3)
        oBuffer.Write(9)
        Assert.Equal(7, oBuffer.Len)
        Assert.Equal(New Byte() {3, 4, 5, 6, 7, 8, 9}, oBuffer.Peek(10))
        Assert.Equal(New Byte() {3, 4, 5, 6, 7, 8, 9}, oBuffer.Read())
        Assert.Empty(oBuffer.Read(1))
    End Sub

End Class
