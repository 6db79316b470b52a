''' <summary>
''' Keeps per-instance month lengths at indexes 1 to 12, with index 0 holding the year length.
''' GetMonthDays recomputes February and the year length by the leap-year rule only when month 2 is
''' requested.
''' </summary>
Public Class YearMonthDays
    Dim MonthDays() As Short = {365, 31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31}

    Private Sub LoadDays(year As Integer)
        Dim ir, re As Integer
        ' A century year is leap only when divisible by 400; any other year is leap when divisible
        ' by 4.
        ir = year Mod 100
        If ir = 0 Then
            re = year Mod 400
            If re = 0 Then
                MonthDays(2) = 29
                MonthDays(0) = 366
            Else
                MonthDays(2) = 28
                MonthDays(0) = 365
            End If
            Exit Sub
        End If
        ir = year Mod 4
        If ir = 0 Then
            MonthDays(2) = 29
            MonthDays(0) = 366
            Exit Sub
        End If
        MonthDays(2) = 28
        MonthDays(0) = 365
    End Sub

    ''' <summary>
    ''' Month 0 returns the year length, which exceeds a Byte, so CByte throws; a month above 12
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GetMonthDays(month As Byte, year As Integer) As Byte
        If month = 2 Then
            LoadDays(year)
        End If
        Return CByte(MonthDays(month))
    End Function
End Class
