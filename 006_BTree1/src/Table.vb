''' <summary>
''' Elements kept in Compare order, each key once, in a sorted list searched by halves. The same
''' file is compiled into BTree1 and BTree2, each with its own Data.
''' </summary>
Partial Public Class Table
    Private ReadOnly items As New List(Of Data)
    Private pos As Integer = -1

    ''' <summary>
    ''' The index of the first element not below key, or, with above set, of the first one above it.
    ''' </summary>
    Private Function Bound(key As Data, above As Boolean) As Integer
        Dim lo As Integer = 0, hi As Integer = items.Count
        Do While lo < hi
            Dim mid As Integer = (lo + hi) \ 2
            Dim c As Short = items(mid).Compare(key)
            If c < 0 OrElse (above AndAlso c = 0) Then lo = mid + 1 Else hi = mid
        Loop
        Return lo
    End Function

    Private Function IndexOf(key As Data) As Integer
        Dim i As Integer = Bound(key, False)
        If i < items.Count AndAlso items(i).Compare(key) = 0 Then Return i
        Return -1
    End Function

    ''' <summary>
    ''' Stores d; where an equal element is stored already, d is given that one instead.
    ''' </summary>
    Public Sub Add(ByRef d As Data)
        Dim i As Integer = Bound(d, False)
        If i < items.Count AndAlso items(i).Compare(d) = 0 Then
            d = items(i)
        Else
            items.Insert(i, d)
        End If
    End Sub

    ''' <summary>
    ''' The first element that is "=", "&gt;" or "&gt;=" key, or Nothing; Fore goes on from it.
    ''' </summary>
    Public Function Find(key As Data, op As String) As Data
        Select Case op
            Case "="
                pos = IndexOf(key)
                If pos < 0 Then pos = items.Count
            Case ">"
                pos = Bound(key, True)
            Case Else
                pos = Bound(key, False)
        End Select
        Return If(pos < items.Count, items(pos), Nothing)
    End Function

    Public Function First() As Data
        pos = 0
        Return If(items.Count > 0, items(0), Nothing)
    End Function

    Public Function Fore() As Data
        If pos < items.Count Then pos += 1
        Return If(pos < items.Count, items(pos), Nothing)
    End Function

    Public Sub Dispose()
        items.Clear()
        pos = -1
    End Sub
End Class
