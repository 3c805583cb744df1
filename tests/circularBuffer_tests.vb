Imports circularBuffer

Public Class circularBuffer_tests

    <Fact>
    Public Sub store_and_read_wraps_around()
        Dim b As New circularBuffer_single(4)
        For i = 1 To 6
            b.add(i)
        Next
        Assert.Equal(4, CInt(b.count))
        Assert.Equal(3.0F, b(0))
        Assert.Equal(6.0F, b(3))
    End Sub

End Class
