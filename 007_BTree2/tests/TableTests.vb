Imports Xunit

Public Class TableTests
    Private Class Ele
        Inherits Data
        Public key As Integer
        Public Overrides Function Compare(ByRef d As Data) As Short
            Return CShort(Math.Sign(key - CType(d, Ele).key))
        End Function
    End Class

    ''' <summary>
    ''' Walks the table with a cursor from Open until EOF, collecting keys in read order.
    ''' </summary>
    Private Shared Function Keys(t As Table) As List(Of Integer)
        Dim c As Cursor = Nothing, d As Data = Nothing, r As New List(Of Integer)
        t.Open(False, c)
        Do Until c.EOF
            t.Read(c, d)
            r.Add(CType(d, Ele).key)
        Loop
        Return r
    End Function

    <Fact>
    Public Sub CursorReadsAscendingAndDeleteRemovesTheEqualElement()
        Dim t As New Table
        Assert.Empty(Keys(t))
        ' The second 2 is an equal element and is not stored again.
        For Each k In {4, 2, 9, 2}
            Dim d As Data = New Ele With {.key = k}
            t.Add(d)
        Next
        Assert.Equal({2, 4, 9}, Keys(t))
        t.Delete(New Ele With {.key = 4})
        ' Deleting a key that isn't there does nothing.
        t.Delete(New Ele With {.key = 5})
        Assert.Equal({2, 9}, Keys(t))
        ' After the delete, Find with ">" gives the first key above 2, which is 9.
        Assert.Equal(9, CType(t.Find(New Ele With {.key = 2}, ">"), Ele).key)
    End Sub
End Class
