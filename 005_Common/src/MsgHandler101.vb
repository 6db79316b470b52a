' Shows a modal message box whose text is looked up by message number through CText, with &1, &2
' placeholders filled from the caller's parameters. Show101 splits a MsgBoxStyle value into a
' button set, an icon and a default button, labels up to four buttons and adds Help when the
' message record has help text. It then blocks in ShowDialog. Button_Click turns the clicked
' button's Tag into a MsgBoxResult kept in isClick, which Show101 returns once the dialog ends.
' Position is restored on load and saved on closing through frmhdl.
Imports CText

Public Class MsgHandler101
    Inherits System.Windows.Forms.Form

    Private frmhdl As FormHandler
    Private url As String
    Private utext As CText.CText

    ''' <summary>
    ''' Result of the last button click, kept on the form: if the dialog ends other than by a
    ''' button, Show101 returns the value left from before, or 0 if no button was ever clicked.
    ''' </summary>
    Private isClick As MsgBoxResult
    ''' <summary>
    ''' Message record of the current Show101 call; Button_Click passes its help text to Help102.
    ''' </summary>
    Private rmsg As CText.CText.sMsgHandler

    Private frm102 As Help102

    Public Sub New(frmhdl As FormHandler, url As String, ByRef utext As CText.CText)
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        Me.frmhdl = frmhdl
        Me.url = url
        Me.utext = utext
        Tag = DateAndTime.Timer
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Mono centres a CenterScreen form only after OnLoad: centred here, Manual keeps the place set next.
        CenterToScreen() : StartPosition = System.Windows.Forms.FormStartPosition.Manual
        frmhdl.fpos.MovePosition(Me)
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' The position is saved, then frmhdl is asked to close the form named Help102, before the
        ' base closing runs.
        frmhdl.fpos.SavePosition(Me)
        frmhdl.CloseToName(Me, "Help102")

        MyBase.OnClosing(e)
    End Sub

    Public Function Show101(ByVal msgID As Long, ByVal msgText As String, ByVal buttons As MsgBoxStyle, ByVal ParamArray params() As String) As MsgBoxResult
        Dim parm As Int32
        Dim p As Int32
        Dim search As String
        Dim button(11) As Integer
        Dim blabel(4) As String
        Dim i As Integer

        rmsg = CText.CText.GetMsgHandler(msgID)

        p = 0
        ' Parameter n replaces the first &n found after the previous match, so placeholders are
        ' filled only in ascending order. A missing &n sets p back to 0, and the next search
        ' starts from the beginning. For "File &1 missing" with "a.txt": p = 6, and the first 5
        ' characters and the last 15 - (6 + 2 - 1) = 8 are kept around the parameter, giving "File
        ' a.txt missing".
        For parm = LBound(params) To UBound(params)
            search = "&" & (parm + 1)
            p = InStr(p + 1, rmsg.msg, search)
            If p <> 0 Then rmsg.msg = LSTR(rmsg.msg, p - 1) & params(parm) & RSTR(rmsg.msg, (Len(rmsg.msg) - (p + Len(search) - 1)))
        Next

        Message.Text = NEWLINE & rmsg.msg
        ' A pending Err.Description is appended below the message; Show101 clears Err before
        ' returning, so it is not shown again with a later message.
        If Err.Description <> "" Then Message.Text = Message.Text & NEWLINE & Err.Description

        ' Break buttons into parts
        button(0) = buttons
        ' Peels values off from the largest down, the button sets last. Exclamation (48) must come
        ' before Question (32) and Critical (16), or it would split into the two. YesNo + Question
        ' + DefaultButton2 = 292 gives button(10), button(7) and button(4) equal to 1.
        button(11) = button(0) \ MsgBoxStyle.DefaultButton3
        button(0) = button(0) - button(11) * MsgBoxStyle.DefaultButton3
        button(10) = button(0) \ MsgBoxStyle.DefaultButton2
        button(0) = button(0) - button(10) * MsgBoxStyle.DefaultButton2
        button(9) = button(0) \ MsgBoxStyle.Information
        button(0) = button(0) - button(9) * MsgBoxStyle.Information
        button(8) = button(0) \ MsgBoxStyle.Exclamation
        button(0) = button(0) - button(8) * MsgBoxStyle.Exclamation
        button(7) = button(0) \ MsgBoxStyle.Question
        button(0) = button(0) - button(7) * MsgBoxStyle.Question
        button(6) = button(0) \ MsgBoxStyle.Critical
        button(0) = button(0) - button(6) * MsgBoxStyle.Critical
        button(5) = button(0) \ MsgBoxStyle.RetryCancel
        button(0) = button(0) - button(5) * MsgBoxStyle.RetryCancel
        button(4) = button(0) \ MsgBoxStyle.YesNo
        button(0) = button(0) - button(4) * MsgBoxStyle.YesNo
        button(3) = button(0) \ MsgBoxStyle.YesNoCancel
        button(0) = button(0) - button(3) * MsgBoxStyle.YesNoCancel
        button(2) = button(0) \ MsgBoxStyle.AbortRetryIgnore
        button(0) = button(0) - button(2) * MsgBoxStyle.AbortRetryIgnore
        button(1) = button(0) \ MsgBoxStyle.OkCancel
        button(0) = button(0) - button(1)
        If button(0) <> 0 Then
            ABEND("FatalError(MsgHandler.Show101): Check buttons=" & buttons & " Remain=" & button(0))
        End If

        ' With no button-set flag, OK stands alone. Only the first matching set applies.
        blabel(1) = "OK"
        If button(1) = 1 Then
            blabel(1) = "OK"
            blabel(2) = "Cancel"
        ElseIf button(2) = 1 Then
            blabel(1) = "Abort"
            blabel(2) = "Retry"
            blabel(3) = "Ignore"
        ElseIf button(3) = 1 Then
            blabel(1) = "Yes"
            blabel(2) = "No"
            blabel(3) = "Cancel"
        ElseIf button(4) = 1 Then
            blabel(1) = "Yes"
            blabel(2) = "No"
        ElseIf button(5) = 1 Then
            blabel(1) = "Retry"
            blabel(2) = "Cancel"
        End If

        ' All icons are hidden first, so only one stays visible when the form is shown again. With
        ' no icon flag, Information is shown.
        Critical.Visible = False : Question.Visible = False : Exclamation.Visible = False : Information.Visible = False
        If button(6) = 1 Then
            Critical.Visible = True
        ElseIf button(7) = 1 Then
            Question.Visible = True
        ElseIf button(8) = 1 Then
            Exclamation.Visible = True
        ElseIf button(9) = 1 Then
            Information.Visible = True
        Else
            Information.Visible = True
        End If

        ' Add help button if filled
        If rmsg.hashelp Then
            ' Help takes the first empty slot after the first: OK alone gives OK, Help;
            ' YesNoCancel gives Yes, No, Cancel, Help.
            For i = 2 To 4
                If blabel(i) = "" Then
                    blabel(i) = "Help"
                    Exit For
                End If
            Next i
        End If

        Button1.Visible = False
        Button2.Visible = False
        Button3.Visible = False
        Button4.Visible = False

        ' Labels are filled without gaps, so the loop stops at the first empty one and the
        ' remaining buttons stay hidden.
        For i = 1 To 4

            If blabel(i) = "" Then Exit For

            Select Case i
                Case 1
                    ' Tag keeps the label that Button_Click matches, whatever Text shows.
                    Button1.Tag = blabel(i)
                    Button1.Text = blabel(i)
                    Button1.Visible = True
                Case 2
                    Button2.Tag = blabel(i)
                    Button2.Text = blabel(i)
                    Button2.Visible = True
                Case 3
                    Button3.Tag = blabel(i)
                    Button3.Text = blabel(i)
                    Button3.Visible = True
                Case 4
                    Button4.Tag = blabel(i)
                    Button4.Text = blabel(i)
                    Button4.Visible = True
            End Select

        Next i

        ' The default button gets focus and TabIndex 0, with the others following round in order.
        ' If the requested button has no label, no button is focused here. For 292 (YesNo +
        ' Question + DefaultButton2), button(10) is 1, so No is the default.
        If button(10) = 1 Then
            If blabel(2) <> "" Then
                Button2.Focus()
                Button2.TabIndex = 0
                Button3.TabIndex = 1
                Button4.TabIndex = 2
                Button1.TabIndex = 3
            End If
        ElseIf button(11) = 1 Then
            If blabel(3) <> "" Then
                Button3.Focus()
                Button3.TabIndex = 0
                Button4.TabIndex = 1
                Button1.TabIndex = 2
                Button2.TabIndex = 3
            End If
        Else
            Button1.Focus()
        End If

        UserLanguage(Me, Nothing)
        ' The caption shows the message number and is also passed to Help102.
        Me.Text = " " & msgID
        ' Blocks until Button_Click ends the dialog. isClick then holds the result.
        Me.ShowDialog()

        ' The form is hidden, not disposed, so it can serve another Show101 call.
        Show101 = isClick
        Err.Clear()
        Me.Hide()
    End Function

    Private Function Concat(ByVal str1 As Object, ByVal str2 As Object, ByVal flag As Char) As String
        Dim s As String


        s = NZ(str1, "")
        If NZ(str2, "") <> "" Then s = s & flag & str2

        Return s
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Button_Click(sender, e)
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Button_Click(sender, e)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Button_Click(sender, e)
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Button_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The Tag is matched in upper case. An unknown Tag is passed to ABEND.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As EventArgs)
        Dim w As Control

        w = sender
        Select Case UCase(CStr(w.Tag))
            Case "OK"
                Me.isClick = MsgBoxResult.Ok
            Case "ABORT"
                Me.isClick = MsgBoxResult.Abort
            Case "RETRY"
                Me.isClick = MsgBoxResult.Retry
            Case "IGNORE"
                Me.isClick = MsgBoxResult.Ignore
            Case "YES"
                Me.isClick = MsgBoxResult.Yes
            Case "NO"
                Me.isClick = MsgBoxResult.No
            Case "CANCEL"
                Me.isClick = MsgBoxResult.Cancel
            Case "HELP"
                ' Help leaves the dialog open and isClick unchanged. Any earlier Help102 is closed
                ' through frmhdl, and a new one opens with this message's help text.
                frmhdl.CloseToName(Me, "Help102")
                frm102 = New Help102(Me, Me.Text, rmsg.help, Me.frmhdl)
                Exit Sub
            Case Else
                ABEND("MsgHandler101.Button_Click=" & w.Tag & " unknown")
        End Select

        ' Ends the dialog. Under Mono, only a DialogResult enables the other forms again, not Hide.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
