' Stores each form's last desktop bounds in a random-access file of fixed-size sFormPos records,
' where the record number is the form's ID from GetFormID. Open must run before MovePosition or
' SavePosition, and KillFile empties the file and reopens it.
Imports System.Windows.Forms

Public Class FormPosition
	Private Structure sFormPos
		Public ID As Integer, Left As Integer, Top As Integer, Width As Integer, Height As Integer
	End Structure
	Private filename As String, formpos As sFormPos
	Private filenr As Integer

	Protected Overrides Sub Finalize()
		Try
			FileClose(filenr)
			SetAttr(filename, FileAttribute.Hidden)
		Catch ex As Exception
		End Try
		MyBase.Finalize()
	End Sub
	Public Sub Open(ByVal file As String)
		filename = file
		filenr = FreeFile()
		FileOpen(filenr, filename, OpenMode.Random, OpenAccess.ReadWrite, OpenShare.Shared, Len(formpos))
	End Sub

	Public Sub MovePosition(ByRef frm As Form)
		Dim ID As Integer = GetFormID(frm.Name)
		If ID <> 0 Then
			Try
				' Each record holds five Integers (20 bytes), so ID 7 needs a file of at least 140
				' bytes.
				If LOF(filenr) \ Len(formpos) < ID Then Exit Sub
				Seek(filenr, ID)
				FileGet(filenr, formpos, ID)
				' A record inside the file that was never written holds a different ID and is
				' ignored.
				If formpos.ID <> ID Then Exit Sub
				frm.SetDesktopBounds(formpos.Left, formpos.Top, formpos.Width, formpos.Height)
			Catch ex As Exception
			End Try
		End If
	End Sub
	Public Sub SavePosition(ByRef frm As Form)
		formpos.ID = GetFormID(frm.Name)
		' Bounds are saved only in Normal state, so minimized or maximized bounds are never
		' stored.
		If (formpos.ID <> 0) AndAlso (frm.WindowState = FormWindowState.Normal) Then
			Try
				formpos.Left = frm.DesktopBounds.Left
				formpos.Top = frm.DesktopBounds.Top
				formpos.Width = frm.DesktopBounds.Width
				formpos.Height = frm.DesktopBounds.Height
				FilePut(filenr, formpos, formpos.ID)
			Catch ex As Exception
			End Try
		End If
	End Sub
	Public Sub KillFile()
		FileClose(filenr)
		' Clears the Hidden attribute set in Finalize before the file is deleted.
		SetAttr(filename, FileAttribute.Normal)
		Kill(filename)
		Open(filename)
	End Sub
End Class
