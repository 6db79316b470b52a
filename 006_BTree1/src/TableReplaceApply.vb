Partial Public Class Table
    ''' <summary>
    ''' The stored element equal to d becomes d.
    ''' </summary>
    Public Sub Replace(ByRef d As Data)
        Dim i As Integer = IndexOf(d)
        If i >= 0 Then items(i) = d
    End Sub

    Public Sub Apply()
        For Each d As Data In items
            d.Apply()
        Next
    End Sub
End Class
