''' <summary>
''' Tests Common's string, number, date and file helpers with fixed inputs. Dates sets the de-CH
''' culture and restores it afterwards, and CurrentDTFromDatabase compares the database clock with
''' the local one.
''' </summary>
Public Class VariousTests
    <Fact>
    Public Sub Strings()
        Assert.Equal("ab", LSTR("abc", 2))
        Assert.Equal("abc", LSTR("abc", 5))
        Assert.Equal("", LSTR("abc", 0))
        Assert.Equal("", LSTR(Nothing, 2))
        Assert.Equal("bc", RSTR("abc", 2))
        Assert.Equal("", RSTR("abc", -1))
        Assert.Equal("07", LZ(2, 7))
        Assert.Equal("123", LZ(2, 123))
        ' GetFormID reads the trailing digits of a form name, and gives 0 when there are none.
        Assert.Equal(12, GetFormID("frmOrder12"))
        Assert.Equal(0, GetFormID("frm"))
        Dim al As New ArrayList From {"x"}
        ' Items are appended after x and trimmed; empty ones are kept, including the one after the
        ' final separator.
        Line2ItemAL(al, "a ;;b;", ";")
        Assert.Equal({"x", "a", "", "b", ""}, al.ToArray())
        Dim o As String
        ' Any of dot, colon and space separates; items count from 1, and trailing spaces add none.
        Assert.True(ItemS(o, "12.05 10  ", ".: ", 2))
        Assert.Equal("05", o)
        Assert.True(ItemS(o, "12.05 10", ".: ", 3))
        Assert.Equal("10", o)
        Assert.False(ItemS(o, "12.05 10", ".: ", 4))
        Assert.Equal(0L, Text2Long("x", False))
        Assert.Equal(4L, Text2Long("3.5", False))
        Assert.Equal(2L, Text2Long("-2.5", True))
        ' Empty and Nothing parts are skipped, and with none left the result is Nothing.
        Assert.Equal("a, b", Concat(", ", "a", "", Nothing, "b"))
        Assert.Null(Concat(", ", "", Nothing))
        Dim s = "a-b-a"
        Substitute(s, "a", "xy")
        Assert.Equal("xy-b-xy", s)
        Assert.Equal(1, NZ(DBNull.Value, 1))
        Assert.Equal(1, NZ(Nothing, 1))
        Assert.Equal(2, NZ(2, 1))
    End Sub

    Private Function IsDT(input As String, type As String, complete As Byte) As String
        Dim o As String = "-"
        ' The dash in o tells a failure that cleared o, shown as plain False, from one that left o
        ' alone.
        Return If(IsDateTime(input, o, type, complete), o, "False" & o)
    End Function

    ' IsDateTime, DT19 and SQLDT write and read dates in the current culture; their comments assume dd.MM.yyyy (de-CH).
    <Fact>
    Public Sub Dates()
        Dim c = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-CH")
        Try
            Assert.Equal("09.02.2024 08:05:03", DT19(New Date(2024, 2, 9, 8, 5, 3)))
            Assert.Equal("2/9/2024 8:5:3", SQLDT("09.02.2024 08:05:03"))
            ' With complete 1 a missing day becomes the first; 2 takes the month's last day, leap
            ' years included; 0 keeps only the input's parts.
            Assert.Equal("01.05.2024", IsDT("5.2024", "DMY", 1))
            Assert.Equal("29.02.2024", IsDT("2.2024", "DMY", 2))
            Assert.Equal("28.02.2023", IsDT("2.2023", "DMY", 2))
            Assert.Equal("02.2024", IsDT("2.2024", "DMY", 0))
            ' The missing minutes likewise become 00 with 1, and 59:59 with 2.
            Assert.Equal("01.02.2024 10:00", IsDT("1.2.2024 10", "DMYHM", 1))
            Assert.Equal("01.02.2024 10:59:59", IsDT("1.2.2024 10", "DMYHM", 2))
            Assert.Equal("01.02.2024", IsDT("1.2.24", "DMY", 0))
            Assert.Equal("14:30", IsDT("14:30", "HM", 1))
            Assert.Equal("False", IsDT("1.2.2024 10", "DMY", 1))
            Assert.Equal("False", IsDT("32.1.2024", "DMY", 1))
        Finally
            Thread.CurrentThread.CurrentCulture = c
        End Try
    End Sub

    <Fact>
    Public Sub UserPdfAndTab()
        Dim d = Path.Combine(Path.GetTempPath(), "CommonTestsPdf")
        If Directory.Exists(d) Then Directory.Delete(d, True)
        Directory.CreateDirectory(d)
        Dim doc = Path.Combine(d, "doc")
        For Each l In {"g", "f"}
            IO.File.WriteAllText(doc & "." & l & ".pdf", "")
        Next
        IO.File.WriteAllText(doc & ".f.tab", "first" & vbLf & "second")
        ' There is no doc.i.pdf, and the result is the f file, not the g one.
        Assert.Equal(doc & ".f.pdf", GetUserPDF(doc, "g"c, "i"c))
        Assert.Equal(doc & ".g.pdf", GetUserPDF(doc, "g"c, "g"c))
        ' GetTAB reads the first line of the .tab file next to the pdf, and gives empty when there
        ' is none.
        Assert.Equal("first", GetTAB(doc & ".f.pdf"))
        Assert.Equal("", GetTAB(doc & ".g.pdf"))
    End Sub

    <Fact>
    Public Sub CurrentDTFromDatabase()
        Assert.InRange(CDate(CurrentDT(SQLTests.CS)), Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub
End Class
