Partial Public Class Table
    Public Sub Delete(key As Data)
        Dim i As Integer = IndexOf(key)
        If i >= 0 Then items.RemoveAt(i)
    End Sub

    ''' <summary>
    ''' Puts c at the first element; Read then goes through the table in ascending order.
    ''' </summary>
    Public Sub Open(flag As Boolean, ByRef c As Cursor)
        c = New Cursor With {.items = items, .index = 0}
    End Sub

    Public Sub Read(c As Cursor, ByRef d As Data)
        d = items(c.index)
        c.index += 1
    End Sub
End Class

Public Class Cursor
    Friend items As List(Of Data)
    Friend index As Integer

    Public ReadOnly Property EOF As Boolean
        Get
            Return items Is Nothing OrElse index >= items.Count
        End Get
    End Property
End Class
