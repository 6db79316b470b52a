' Tracks which form was opened from which, so that child forms can be found, closed or hidden
' through their parent. Each link is stored twice: in etTab, ordered by parent Tag then child Tag,
' and in teTab, ordered by child Tag then parent Tag together with the button that opened the
' child. Add and Remove keep both tables in step. A button's FlatStyle shows whether its child is
' open: LinkButton sets it to Flat, SwitchButton reads it, and Remove sets it back to Standard.
Imports System.Windows.Forms

Public Class FormHandler
	Private Class ByParent
		Inherits BTree2.Data
		Public Overloads Overrides Function Compare(ByRef d As BTree2.Data) As Short
			Dim rc As Short
			With CType(d, FormHandler.ByParent)
				' Tags are compared with < and >, so every registered form's Tag must hold a value
				' that can be ordered against the others.
				If e.Tag < .e.Tag Then
					rc = -1
				ElseIf e.Tag > .e.Tag Then
					rc = +1
				ElseIf t.Tag < .t.Tag Then
					rc = -1
				ElseIf t.Tag > .t.Tag Then
					rc = +1
				Else
					rc = 0
				End If
			End With
			Return rc
		End Function
		Public e As Form
		Public t As Form
	End Class
	Private Class ByChild
		Inherits BTree2.Data
		Public Overloads Overrides Function Compare(ByRef d As BTree2.Data) As Short
			Dim rc As Short
			With CType(d, FormHandler.ByChild)
				If t.Tag < .t.Tag Then
					rc = -1
				ElseIf t.Tag > .t.Tag Then
					rc = +1
				ElseIf e.Tag < .e.Tag Then
					rc = -1
				ElseIf e.Tag > .e.Tag Then
					rc = +1
				Else
					rc = 0
				End If
			End With
			Return rc
		End Function
		Public t As Form
		Public e As Form
		Public b As Button
	End Class
	Private etTab As New BTree2.Table
	Private teTab As New BTree2.Table
	Public fset As FormSetup
	Public fhlp As FormHelp
	Public fpos As New FormPosition
	''' <summary>
	''' When True, PDF2Reader in FormHelp waits for the reader process to end before it restores the
	''' main window.
	''' </summary>
	Public wfe As Boolean = False

	Public Sub New(ByRef utext As CText.CText, ByVal posfile As String)
		fset = New FormSetup(utext)
		' FormHelp receives this handler, so help windows are registered and closed through the
		' same tables.
		fhlp = New FormHelp(utext, Me)
		fpos.Open(posfile)
	End Sub

	Public Sub Add(ByVal frm As Form, ByVal exfrm As Form)
		Dim et As New ByParent
		Dim te As New ByChild
		' Registered forms are reached through their parent, not through the taskbar.
		frm.ShowInTaskbar = False
		et.e = exfrm
		et.t = frm
		etTab.Add(et)
		te.t = frm
		te.e = exfrm
		te.b = Nothing
		teTab.Add(te)
	End Sub
	Public Sub Remove(ByVal frm As Form, ByVal exfrm As Form)
		Dim et As New ByParent
		Dim entry As ByParent
		Dim te As New ByChild
		et.e = frm
		et.t = frm
		' Closes every child registered under frm. The key (frm, frm) makes Find start just past
		' frm's own key, so only children whose Tag sorts above frm's Tag fall in the range. The
		' loop stops at the first entry that belongs to another parent.
		Do
			entry = etTab.Find(et, ">")
			If (entry Is Nothing) OrElse (entry.e.Tag <> et.e.Tag) Then Exit Do
			entry.t.Close()
		Loop
		et.e = exfrm
		et.t = frm
		etTab.Delete(et)
		te.t = frm
		te.e = exfrm
		' The button is read from the teTab entry, because only that table records it. Setting it
		' back to Standard lets SwitchButton open the child again.
		Dim h As ByChild = teTab.Find(te, "=")
		If h IsNot Nothing Then
			If h.b IsNot Nothing Then
				h.b.FlatStyle = FlatStyle.Standard
			End If
			teTab.Delete(h)
		End If
	End Sub
	Public Function FindWithName(ByVal name As String) As Form
		Dim et As ByParent, tab As BTree2.Cursor
		etTab.Open(False, tab)
		Do Until tab.EOF
			etTab.Read(tab, et)
			' Linear scan over all links; the first child with this exact Name wins, whatever its
			' parent.
			If String.Compare(name, et.t.Name) = 0 Then
				Return et.t
			End If
		Loop
		Return Nothing
	End Function
	Public Function FindToName(ByRef exfrm As Form, ByVal toname As String) As Form
		Dim et As New ByParent
		et.e = exfrm
		et.t = exfrm
		' Fore steps to the next entry, and the first entry of another parent ends the search.
		Dim entry As ByParent = etTab.Find(et, ">")
		Do
			If (entry Is Nothing) OrElse (entry.e.Tag <> et.e.Tag) Then Exit Do
			If String.Compare(toname, entry.t.Name) = 0 Then Return entry.t
			entry = etTab.Fore
		Loop
		Return Nothing
	End Function
	Public Sub CloseToName(ByRef exfrm As Form, ByVal toname As String)
		Dim et As New ByParent
		et.e = exfrm
		et.t = exfrm
		Dim entry As ByParent = etTab.Find(et, ">")
		Do
			If (entry Is Nothing) OrElse (entry.e.Tag <> et.e.Tag) Then Exit Do
			If String.Compare(toname, entry.t.Name) = 0 Then
				entry.t.Close()
				' After a deletion the scan restarts from the parent's key instead of continuing
				' with Fore.
				etTab.Delete(entry)
				entry = etTab.Find(et, ">")
			Else
				entry = etTab.Fore
			End If
		Loop
	End Sub
	Public Sub CloseExFrm(ByRef exfrm As Form)
		Dim et As New ByParent
		et.e = exfrm
		et.t = exfrm
		Do
			Dim entry As ByParent = etTab.Find(et, ">")
			If (entry Is Nothing) OrElse (entry.e.Tag <> et.e.Tag) Then Exit Do
			entry.t.Close()
			etTab.Delete(entry)
		Loop
	End Sub
	Public Sub VisibleAll(ByVal flag As Boolean)
		Dim te As ByChild, tab As BTree2.Cursor
		teTab.Open(flag, tab)
		Do Until tab.EOF
			teTab.Read(tab, te)
			If flag Then
				te.t.Show()
			Else
				te.t.Hide()
			End If
		Loop
	End Sub
	Public Function SwitchButton(ByVal btn As Button) As Boolean
		' Standard means no linked child is open. The button is disabled and True tells the caller
		' to open the form. Flat means the form in btn.Tag is open, so it is closed instead.
		If btn.FlatStyle = FlatStyle.Standard Then
			btn.Enabled = False
			Return True
		Else
			CType(btn.Tag, Form).Close()
			Return False
		End If
	End Function
	Public Sub LinkButton(ByVal btn As Button, ByVal exfrm As Form)
		Dim te As New ByChild
		te.t = CType(btn.Tag, Form)
		te.e = exfrm
		' Only a child already added under exfrm gets the button; otherwise the button keeps its
		' state.
		Dim res As ByChild = teTab.Find(te, "=")
		If res IsNot Nothing Then
			res.b = btn
			btn.FlatStyle = FlatStyle.Flat
			btn.Enabled = True
		End If
	End Sub
End Class
