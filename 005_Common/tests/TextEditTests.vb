''' <summary>
''' Runs TextEdit with small shell scripts as the editor, each writing to the file passed as $1, and
''' checks the text handed back.
''' </summary>
Public Class TextEditTests
	<Fact>
	Sub EditorChangesTheText()
		Dim te As New TextEdit(Directory.CreateDirectory(Path.GetTempPath() & "Common Forms").FullName, "CommonForms", "u1")
		Dim f As New Form With {.Tag = 0}, txt As Object = "hello"
		Script("cfedit", "sleep 1; printf ' world' >> ""$1""")
		Assert.True(te.Run(f, Nothing, "cfedit", txt, False, 100))
		Assert.Equal("hello world|0", txt & "|" & f.Tag)
		' Unchanged or read-only: False, the text kept.
		Script("cfedit", "true")
		Assert.False(te.Run(f, Nothing, "cfedit", txt, False, 100))
		Script("cfedit", "sleep 1; printf x > ""$1""")
		Assert.False(te.Run(f, Nothing, "cfedit", txt, True, 100))
		Assert.Equal("hello world", txt)
		' Too long: Show101 asks, and Yes edits again.
		Dim ut As CText.CText = Texts()
		Dim m As New MsgHandler101(New FormHandler(ut, Path.GetTempFileName()), "", ut)
		IO.File.Delete(Path.GetTempPath() & "CommonForms/1")
		' The first run leaves a marker file and writes six characters, over the limit of 5; after
		' Yes, the second run finds the marker and writes hi.
		Script("cfedit", "sleep 1; [ -f $BIN/1 ] && printf hi > ""$1"" || { touch $BIN/1; printf 123456 > ""$1""; }")
		Drive(Of MsgHandler101)(Sub(d) Click(d, "Button1"))
		Assert.True(te.Run(f, m, "cfedit", txt, False, 5))
		Assert.Equal("hi", txt)
		m.Close()
	End Sub
End Class
