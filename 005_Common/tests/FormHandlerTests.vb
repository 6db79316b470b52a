Public Class FormHandlerTests
	''' <summary>A child window as a calling program makes one.</summary>
	Class Kid
		Inherits Form
		Sub New(fh As FormHandler, ex As Form, name As String, tag As Double)
			Me.Name = name : Me.Tag = tag
			fh.Add(Me, ex)
			AddHandler FormClosed, Sub() fh.Remove(Me, ex)
			Show()
		End Sub
	End Class

	<Fact>
	Sub RegistersFindsAndClosesChildren()
		Dim fh As New FormHandler(Nothing, Path.GetTempFileName()), p As New Form With {.Tag = 1.0}
		Dim a As New Kid(fh, p, "A", 2), b As New Kid(fh, p, "B", 3), c As New Kid(fh, p, "A", 4), g As New Kid(fh, a, "G", 5), e As New Kid(fh, p, "E", 6)
		Assert.False(a.ShowInTaskbar)
		Assert.Same(b, fh.FindWithName("B"))
		Assert.Same(a, fh.FindToName(p, "A"))
		Assert.Null(fh.FindToName(a, "A"))
		fh.VisibleAll(False)
		Assert.False(b.Visible Or g.Visible)
		fh.VisibleAll(True)
		Assert.True(b.Visible And g.Visible)
		' A linked button closes its window, turns Standard (Remove), then asks for a new one.
		Dim btn As New Button With {.Tag = b}
		fh.LinkButton(btn, p)
		Assert.Equal(FlatStyle.Flat, btn.FlatStyle)
		Assert.False(fh.SwitchButton(btn))
		Assert.True(b.IsDisposed And btn.FlatStyle = FlatStyle.Standard)
		Assert.True(fh.SwitchButton(btn) And Not btn.Enabled)
		' Both A close, the first with its own child.
		fh.CloseToName(p, "A")
		Assert.True(a.IsDisposed And c.IsDisposed And g.IsDisposed And Not e.IsDisposed)
		fh.CloseExFrm(p)
		Assert.True(e.IsDisposed)
		Assert.Null(fh.FindWithName("E"))
	End Sub
End Class
