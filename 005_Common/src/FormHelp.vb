' Shows help for a form, either as a page or named destination of a PDF opened in a web browser,
' or as a Help102 window with plain text. SetReader must run before Help, because it stores the
' main form and PDF path in shared fields and picks the browser, whose name decides how chapters
' are addressed. New fills the shared chapter table c4h, which GetPage and GetChapter search. Help
' reads the form's setup entry, GetParam4PDF classifies the help value, and PDF2Reader starts the
' browser.
Imports System.Windows.Forms
Imports System.Diagnostics

Public Class FormHelp
	Private Class chapter
		Inherits BTree1.Data
		Public Overrides Function Compare(ByRef d As BTree1.Data) As Short
			' Chapter ids match regardless of case.
			Return String.Compare(UCase(id), UCase(CType(d, FormHelp.chapter).id))
		End Function
		Public id As String, Text As String, Page As Integer
	End Class
	Private Shared main As Form, dbdoc As String = ""
	Private Shared utext As CText.CText, frmhdl As FormHandler
	Private Shared c4h As BTree1.Table
	Private Shared reader As String = ""
	''' <summary>
	''' ChrW(1) means the separator is not chosen yet. The first chapter parsed fixes it to "." or
	''' vbNullChar.
	''' </summary>
	Private Shared pt4chapt As Char = ChrW(1)

	Public Sub New(ByRef utext As CText.CText, ByRef frmhdl As FormHandler)
		FormHelp.utext = utext
		FormHelp.frmhdl = frmhdl
		c4h = New BTree1.Table
		Dim ptxt As String = CText.CText.GetText("§"), Col() As String
		If ptxt.Length = 0 Then Exit Sub
		' Entries are separated by ChrW(1), each as "id text<TAB>page". An entry without exactly
		' two columns, or whose page is not numeric, is skipped.
		For Each ptxt In ptxt.Split(ChrW(1))
			Col = ptxt.Split(vbTab)
			Try
				If Col.Length <> 2 Then Continue For
				Dim c As New chapter
				c.Page = CInt(Col(1))
				For i = 0 To Col(0).Length
					If Col(0).Substring(i, 1) = " " Then
						' LSTR and RSTR split Col(0) at its first space into id and Text, so id &
						' Text gives back the full chapter title.
						c.id = LSTR(Col(0), i)
						c.Text = RSTR(Col(0), Col(0).Length - i)
						' If the first id is "1.2", pt4chapt becomes ".", so a later bare "3" is
						' looked up as "3.".
						If pt4chapt = ChrW(1) Then
							If c.id.IndexOf(".") < 0 Then
								pt4chapt = vbNullChar
							Else
								pt4chapt = "."
							End If
						End If
						c4h.Add(c)
						Exit For
					End If
				Next
			Catch ex As Exception
			End Try
		Next
	End Sub
	Public Sub Help(ByRef frm As Form)
		Dim helpID As Integer, fset As String
		Dim helptxt As String, txt As String = "", typ As String = "", hlp As String = ""
		Dim hlptyp As Char

		helpID = GetFormID(frm.Name)
		fset = CText.CText.GetText(helpID)
		If fset <> "" Then
			' txt receives the form's title text and hlp its help value.
			FormSetup.SplitValue(GetFormID(frm.Name), fset, txt, typ, hlp)
		End If

		' Closes any help window already open for this form before a new one is shown.
		frmhdl.CloseToName(frm, "Help102")
		hlp = Trim(hlp)
		hlp = GetParam4PDF(hlp, hlptyp)		' transformation into the PDF internal global page

		' An empty help value leaves hlptyp as vbNullChar, so no case matches and nothing is
		' shown.
		Select Case hlptyp
			Case "#"c
				helptxt = """file:///" & dbdoc & "#page=" & hlp & """"
				PDF2Reader(frm, helptxt, hlp, txt)
			Case "§"c
				helptxt = """file:///" & dbdoc & "#nameddest=" & hlp & """"
				PDF2Reader(frm, helptxt, hlp, txt)
			Case "!"c
				Dim hlpwin As New Help102(frm, " " & GetFormID(frm.Name) & " " & txt, hlp, frmhdl)
		End Select
	End Sub
	Public Sub PDF2Reader(ByRef frm As Form, ByRef param As String, ByRef hlp As String, ByRef txt As String)
		Try
			Dim wst As FormWindowState = main.WindowState, pdf As Process
			' The main window is minimized first. It is restored only when wfe is set and the
			' reader ran longer than a second.
			main.WindowState = FormWindowState.Minimized
			pdf = Process.Start(reader, param)
			' Nothing, or an already ended process, means a running browser took the request, so
			' there is nothing to wait for.
			If IsNothing(pdf) Then Exit Sub
			If pdf.HasExited Then Exit Sub
			If frmhdl.wfe Then
				pdf.WaitForExit()
				If DateDiff(DateInterval.Second, pdf.StartTime, pdf.ExitTime) > 1 Then
					main.WindowState = wst
					frm.BringToFront()
				End If
			End If
		Catch ex As Exception
			' hlp is ByRef, so the caller's variable receives this diagnostic text.
			hlp = "READER=" & reader & " PARAMETER=" & param
			MsgBox(hlp & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "Common/FormHelp/PDF2Reader")
		End Try
	End Sub
	Public Sub SetReader(ByRef main As Form, ByVal userfile As String, ByRef dbdoc As String)
		FormHelp.main = main
		FormHelp.dbdoc = dbdoc
		' List order is the preference; the first browser whose executable starts is kept, and
		' that probe process is killed at once. A browser that runs already takes the probe over:
		' Start then gives Nothing or a process that has ended, and the browser is kept all the same.
		Dim browser As String = "brave;chrome;msedge", rdr() As String = Split(browser, ";"), probe As Process
		For Each browser In rdr
			Try
				probe = Process.Start(browser & ".exe")
			Catch ex As Exception
				Continue For
			End Try
			reader = browser
			Try
				probe.Kill()
			Catch ex As Exception
			End Try
			Exit Sub
		Next
		' Reached only when starting every browser in the list threw an exception.
		ABEND("PDF browser missing (chrome, msedge, brave)")

	End Sub
	Private Function GetParam4PDF(ByVal par As String, ByRef type As Char) As String
		Dim x As String, c As String
		x = par.Trim
		type = vbNullChar
		' Numeric values are page numbers. A value starting with "§" names a chapter. Any other
		' text is shown in a Help102 window.
		If x.Length = 0 Then Return x
		If IsNumeric(x) Then
			type = "#"c		' # for page #
		Else
			c = x.Substring(0, 1)
			If c = "§" Then
				' chrome and brave take the full chapter title as a named destination. msedge gets
				' the chapter's page number. An unknown reader falls back to page 0.
				Select Case reader
					Case "chrome", "brave"
						x = GetChapter(x)
						type = "§"c	' § for chapter
					Case "msedge"
						x = GetPage(x)
						type = "#"c		' # for page #
					Case Else
						type = "#"c		' # for page #
						x = "0"
				End Select
			Else
				type = "!"c	 ' no PDF nor window
			End If
		End If
		Return x
	End Function
	Private Function GetPage(ByVal s As String) As Integer
		Dim c As New chapter, k As chapter
		Try
			' "§ 4.1" becomes "4.1". A value without a dot gets pt4chapt appended. A missing
			' chapter or any error gives page 0.
			s = RSTR(s, s.Length - 1).Trim
			If s.IndexOf(".") < 0 Then s &= pt4chapt
			c.id = s
			k = c4h.Find(c, "=")
			If Not IsNothing(k) Then Return k.Page
		Catch ex As Exception
		End Try
		Return 0
	End Function
	Private Function GetChapter(ByVal s As String) As String
		Dim c As New chapter, k As chapter
		Try
			s = RSTR(s, s.Length - 1).Trim
			If s.IndexOf(".") < 0 Then s &= pt4chapt
			c.id = s
			k = c4h.Find(c, "=")
			' Returns the full title, id and Text joined, or "0" when the chapter is not found.
			If Not IsNothing(k) Then Return k.id & k.Text
		Catch ex As Exception
		End Try
		Return "0"
	End Function
End Class
