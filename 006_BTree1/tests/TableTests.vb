Imports Xunit

Public Class TableTests
    ''' <summary>
    ''' A test element ordered by key; text marks which instance Table kept, and applied collects
    ''' keys as Apply runs.
    ''' </summary>
    Private Class Ele
        Inherits Data
        Public key As Integer, text As String, applied As List(Of Integer)
        Public Overrides Function Compare(ByRef d As Data) As Short
            ' Math.Sign keeps the difference within -1 to 1 for CShort.
            Return CShort(Math.Sign(key - CType(d, Ele).key))
        End Function
        Public Overrides Sub Apply(Optional ByRef handle As Object = Nothing)
            applied.Add(key)
        End Sub
    End Class

    Private Shared Function E(key As Integer, Optional text As String = "") As Ele
        Return New Ele With {.key = key, .text = text}
    End Function

    Private Shared Function Filled(ParamArray keys As Integer()) As Table
        Dim t As New Table
        For Each k In keys
            ' Add takes Data ByRef, so the Ele goes in through a Data variable.
            Dim d As Data = E(k, "first")
            t.Add(d)
        Next
        Return t
    End Function

    <Fact>
    Public Sub AddKeepsOrderAndEqualKeysOnce()
        Dim t = Filled(5, 1, 3)
        Dim d As Data = E(3, "second")
        t.Add(d)
        ' The stored element with key 3 came back through d, so the second one was not added.
        Assert.Equal("first", CType(d, Ele).text)
        Dim seen As New List(Of Integer)
        Dim x As Ele = t.First()
        Do Until x Is Nothing
            seen.Add(x.key)
            x = t.Fore()
        Loop
        Assert.Equal({1, 3, 5}, seen)
        ' Fore at the end stays there and keeps returning Nothing.
        Assert.Null(t.Fore())
    End Sub

    <Fact>
    Public Sub FindByRelationSetsThePosition()
        Dim t = Filled(10, 20, 30)
        Assert.Null(t.Find(E(15), "="))
        Assert.Equal(20, CType(t.Find(E(20), "="), Ele).key)
        ' Fore goes on from the position Find left, here 20.
        Assert.Equal(30, CType(t.Fore(), Ele).key)
        Assert.Equal(20, CType(t.Find(E(15), ">="), Ele).key)
        Assert.Equal(30, CType(t.Find(E(20), ">"), Ele).key)
        Assert.Null(t.Find(E(30), ">"))
        Assert.Null(t.Fore())
    End Sub

    <Fact>
    Public Sub ReplaceApplyAndDispose()
        Dim t = Filled(2, 1)
        Dim d As Data = E(2, "new")
        t.Replace(d)
        Assert.Equal("new", CType(t.Find(E(2), "="), Ele).text)
        Dim order As New List(Of Integer)
        Dim x As Ele = t.First()
        Do Until x Is Nothing
            ' Every element shares one list, so the list records the order of Apply's calls.
            x.applied = order
            x = t.Fore()
        Loop
        t.Apply()
        Assert.Equal({1, 2}, order)
        t.Dispose()
        Assert.Null(t.First())
        d = E(7)
        ' Dispose only empties the table; it can be filled again.
        t.Add(d)
        Assert.Equal(7, CType(t.First(), Ele).key)
    End Sub
End Class
