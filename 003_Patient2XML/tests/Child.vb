''' <summary>
''' Drives Form1 as its user would. As a child process (for paths that end the process or need the
''' program's own name) it runs one path: "help", or "dbtemp" with the setup file to pick.
''' </summary>
Public Module Child
    Public Shown As New List(Of String)

    Sub Main(a As String())
        Using f As New Form1
            If a(0) = "help" Then Click(f.BPDF)
            If a(0) = "dbtemp" Then f.PID.Text = "7001" : Click(f.Start, a(1))
        End Using
        Console.WriteLine("returned")
    End Sub

    ''' <summary>
    ''' Clicks c; the file dialog that opens gets the next pick (none cancels), each message box
    ''' is noted in Shown and on stdout, then closed.
    ''' </summary>
    Public Sub Click(c As Control, ParamArray picks As String())
        Dim q As New Queue(Of String)(picks)
        Shown.Clear()
        Using t As New Timer With {.Interval = 200, .Enabled = True}
            AddHandler t.Tick, Sub()
                                   If Application.OpenForms.Count = 0 Then Return
                                   Dim f = Application.OpenForms(Application.OpenForms.Count - 1)
                                   Dim m = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                   If m IsNot Nothing Then
                                       Shown.Add(m.GetValue(f)) : Console.WriteLine(Shown.Last) : f.Close()
                                   ElseIf f.Modal Then
                                       Shown.Add(f.Text)
                                       f.ActiveControl.Text = If(q.Count > 0, q.Dequeue(), "")
                                       If f.ActiveControl.Text = "" Then f.CancelButton.PerformClick() Else f.AcceptButton.PerformClick()
                                   End If
                               End Sub
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
        End Using
    End Sub
End Module
