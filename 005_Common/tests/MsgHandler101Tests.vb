Public Class MsgHandler101Tests
	''' <summary>Presses button n after checking caption, message, icon and buttons.</summary>
	Shared Sub Answer(shown As String, n As Integer)
		Drive(Of MsgHandler101)(Sub(f)
			Assert.Equal(shown, f.Text & "|" & f.Controls("Message").Text.Trim & "|" & String.Join(",", f.Controls.OfType(Of Control).
				Where(Function(c) c.Visible And c.Name <> "Message").OrderBy(Function(c) c.Left).Select(Function(c) If(c.Text = "", c.Name, c.Text))))
			If n = 2 Then f.Location = New Drawing.Point(50, 60)
			Click(f, "Button" & n)
		End Sub)
	End Sub

	<Fact>
	Sub Show101AsksAndAnswers()
		Dim ut As CText.CText = Texts()
		Dim fh As New FormHandler(ut, Path.GetTempFileName())
		Dim m As New MsgHandler101(fh, "", ut)
		Answer(" 9400|File a in b|Question,Yes,No", 2)
		Assert.Equal(MsgBoxResult.No, m.Show101(9400, "", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "a", "b"))
		Assert.Equal(0, m.Controls("Button2").TabIndex)
		m.Close()
		' A new dialog opens where the last closed; Help opens Help102, the dialog stays.
		m = New MsgHandler101(fh, "", ut)
		Drive(Of MsgHandler101)(Sub(f)
			Assert.Equal(New Drawing.Point(50, 60), f.Location)
			Click(f, "Button2")
			Assert.Equal("Help 9401", Application.OpenForms.OfType(Of Help102).Single.Controls(0).Text)
			Answer(" 9401|Hm|Information,OK,Help", 1)
		End Sub)
		Assert.Equal(MsgBoxResult.Ok, m.Show101(9401, "", MsgBoxStyle.OkOnly))
		' Style|shown|button|result, on the same dialog.
		For Each c In {"530|Critical,Abort,Retry,Ignore|3|Ignore", "51|Exclamation,Yes,No,Cancel|3|Cancel", "65|Information,OK,Cancel|1|Ok", "5|Information,Retry,Cancel|1|Retry"}
			Dim p() As String = c.Split("|"c)
			Answer(" 9400|File &1 in &2|" & p(1), p(2))
			Assert.Equal(p(3), m.Show101(9400, "", CType(p(0), MsgBoxStyle)).ToString)
		Next
		Assert.Equal(0, m.Controls("Button3").TabIndex)
		m.Close()
		' A form shown before the message is enabled again once it is answered.
		Dim caller As New Form
		caller.Show()
		Answer(" 9401|Hm|Information,OK,Help", 1)
		Call New MsgHandler101(fh, "", ut).Show101(9401, "", MsgBoxStyle.OkOnly)
		Assert.True(caller.Enabled)
		caller.Close()
	End Sub
End Class
