''' <summary>
''' Checks GetMonthDays on February's leap rules, where centuries are excepted unless divisible by
''' 400, and on 30- and 31-day months.
''' </summary>
Public Class YearMonthDaysTests
    <Fact>
    Public Sub LeapRules()
        Dim y As New YearMonthDays
        For Each c In {(2023, 28), (2024, 29), (1900, 28), (2000, 29)}
            Assert.Equal(c.Item2, CInt(y.GetMonthDays(2, c.Item1)))
        Next
        Assert.Equal(30, CInt(y.GetMonthDays(4, 2024)))
        Assert.Equal(31, CInt(y.GetMonthDays(12, 1900)))
    End Sub
End Class
