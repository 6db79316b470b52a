''' <summary>
''' Tests SetupFile on a temporary ini file written by Load. It checks reading trimmed,
''' case-insensitive keys and rewriting the file through ChangeFile. It also checks ChangeValue's
''' dialog loop, which is driven from a timer because the input box and the refusal message are
''' modal.
''' </summary>
Public Class SetupFileTests
    Private Class Setup : Inherits SetupFile
        Public Overrides Function Check(param As String, value As String, ByRef message As String) As Boolean
            message = "bad value"
            Return value <> "bad"
        End Function
    End Class

    Private Function Load(s As SetupFile) As String
        Dim f = Path.Combine(Path.GetTempPath(), "CommonTests.ini")
        ' A padded pair, a second key, and a line without "=", which is no key.
        IO.File.WriteAllLines(f, {" Name = Value ", "Path=C:\old", "no pair"})
        s.Init(f)
        Return f
    End Function

    <Fact>
    Public Sub ReadAndChangeFile()
        Dim s As New SetupFile, v As String = "-"
        Dim f = Load(s)
        Assert.True(s.GetValue("NAME", v))
        Assert.Equal("Value", v)
        Assert.False(s.GetValue("no pair", v))
        Assert.Equal("", v)
        ' ChangeFile stores the key uppercased and the value trimmed; the rewritten file drops the
        ' line without "=" and keeps Name as it was written.
        s.ChangeFile("path", " D:\new ")
        s.ChangeFile("New", "1")
        Assert.Equal({"Name=Value", "NEW=1", "PATH=D:\new"}, IO.File.ReadAllLines(f))
        s = New SetupFile
        s.Init(f)
        Assert.True(s.GetValue("path", v))
        Assert.Equal("D:\new", v)
    End Sub

    ' Answers the InputBox with "bad" (Check refuses it), Retry on the message, then "good".
    <Fact>
    Public Sub ChangeValue()
        Dim s As New Setup
        Dim f = Load(s)
        Dim answers As New Queue(Of String)({"bad", "good"}), boxes = 0
        ' A Forms timer ticks on the UI thread, so it runs inside the modal dialogs' message loop.
        Dim t As New System.Windows.Forms.Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each w As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                   ' A form without a text box is taken for the refusal message
                                   ' and answered Retry, which brings the input box back.
                                   Dim tb = w.Controls.OfType(Of TextBox).FirstOrDefault()
                                   If tb Is Nothing Then
                                       boxes += 1
                                       w.DialogResult = DialogResult.Retry
                                   Else
                                       tb.Text = answers.Dequeue()
                                       w.DialogResult = DialogResult.OK
                                   End If
                               Next
                           End Sub
        t.Start()
        s.ChangeValue("path")
        t.Stop()
        Assert.Equal(1, boxes)
        Assert.Empty(answers)
        Assert.Equal({"Name=Value", "PATH=good"}, IO.File.ReadAllLines(f))
    End Sub
End Class
