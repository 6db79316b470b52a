''' <summary>
''' Tests help lookup through FormHandler.fhlp. Browsers puts fake browser scripts on PATH, builds a
''' FormHandler over texts that carry a two-chapter page table, and calls SetReader. Opened then
''' asks for help on a form named "frm" plus an ID and returns what the script recorded. Paths that
''' end the process run Main in a separate mono process through Child, whose stdout shows whether
''' SetReader returned or a message box appeared.
''' </summary>
Public Class FormHelpTests
	''' <summary>"name.exe" answers SetReader's probe, "name" opens the PDF and notes how.</summary>
	Shared Function Browsers(ParamArray probe() As String) As FormHandler
		For Each b In {"brave", "chrome", "msedge"}
			Script(b & ".exe", If(probe.Contains(b), "exec sleep 9", Nothing))
			Script(b, "echo ""$(basename $0) $*"" > $BIN/opened")
		Next
		' The pdf table pairs chapter names with pages, separated by tab and ChrW(1), so chapter
		' 3.2 is on page 9.
		Browsers = New FormHandler(Texts("3.1 Intro" & vbTab & "7" & ChrW(1) & "3.2 Usage" & vbTab & "9"), Path.GetTempFileName()) With {.wfe = True}
		Browsers.fhlp.SetReader(New Form, "", "/d.pdf")
	End Function
	Shared Function Opened(fh As FormHandler, id As String) As String
		fh.fhlp.Help(New Form With {.Name = "frm" & id, .Tag = 1.0})
		Return IO.File.ReadAllText(Path.GetTempPath() & "CommonForms/opened").Trim
	End Function

	<Fact>
	Sub HelpOpensPdfOrText()
		Dim fh As FormHandler = Browsers("chrome")
		' Text 944 ('P^12') opens page 12. Text 945 ('C^§3.2') opens the chapter as a named
		' destination.
		Assert.Equal("chrome file:////d.pdf#page=12", Opened(fh, "944"))
		Assert.Equal("chrome file:////d.pdf#nameddest=3.2 Usage", Opened(fh, "945"))
		Dim f As New Form With {.Name = "frm943", .Tag = 1.0}
		fh.fhlp.Help(f)
		' Help is asked twice for the same form, yet Single finds exactly one Help102 window.
		fh.fhlp.Help(f)
		Dim h As Help102 = Application.OpenForms.OfType(Of Help102).Single
		Assert.Equal(" 943 Help|!Some help", h.Text & "|" & h.Controls(0).Text)
		fh.CloseExFrm(f)
	End Sub

	<Fact>
	Sub SetReaderTakesFirstBrowser()
		Assert.Equal("brave file:////d.pdf#page=12", Opened(Browsers("chrome", "brave"), "944"))
		' Edge alone is taken (tried first in a process of its own: Main) and gets the chapter's page.
		Script("brave.exe", Nothing) : Script("chrome.exe", Nothing) : Script("msedge.exe", "exec sleep 9")
		Assert.Equal("returned", Child())
		Assert.Equal("msedge file:////d.pdf#page=9", Opened(Browsers("msedge"), "945"))
		' With none, ABEND shows its message and ends the program.
		Script("msedge.exe", Nothing)
		Assert.Equal("MsgBox", Child())
	End Sub

	Shared Function Child() As String
		Dim psi As New ProcessStartInfo("mono", GetType(FormHelpTests).Assembly.Location) With {.UseShellExecute = False, .RedirectStandardOutput = True}
		Return Process.Start(psi).StandardOutput.ReadToEnd()
	End Function

	Shared Sub Main()
		' The driver is set up before SetReader so that its timer closes the ABEND box. "MsgBox"
		' on stdout shows the box appeared, and the Equal check shows "returned" was never
		' written.
		Drive(Of Form)(Sub(f)
						   Console.Write("MsgBox")
						   f.Close()
					   End Sub)
		Call New FormHandler(Nothing, Path.GetTempFileName()).fhlp.SetReader(New Form, "", "")
		Console.Write("returned")
	End Sub
End Class
