''' <summary>
''' Checks FormPosition against a temporary file. Bounds saved for form f941 are restored by
''' MovePosition onto a new form with the same ID. Other IDs, an empty ID, and 941 after KillFile
''' leave the new form where it was first shown.
''' </summary>
Public Class FormPositionTests
	<Fact>
	Sub SavesAndRestoresBoundsByFormID()
		Dim fp As New FormPosition, f As New Form With {.Name = "f941"}
		fp.Open(Path.GetTempFileName())
		f.Show()
		f.SetDesktopBounds(100, 120, 300, 200)
		fp.SavePosition(f)
		' 941 comes back; 940 (unwritten), 942 (past the end), ID 0, 941 after KillFile don't.
		For Each n In {"941", "940", "942", "", "-941"}
			If n = "-941" Then fp.KillFile()
			Dim g As New Form With {.Name = "f" & n.Trim("-"c), .StartPosition = FormStartPosition.Manual}
			g.Show()
			Dim b As Drawing.Rectangle = g.DesktopBounds
			fp.MovePosition(g)
			Assert.Equal(If(n = "941", f.DesktopBounds, b), g.DesktopBounds)
			g.Close()
		Next
		f.Close()
	End Sub
End Class
