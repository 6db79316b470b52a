Public Class PhoneTests
	<Fact>
	Sub LoadEditUnload()
		Dim ut As CText.CText = Texts()
		Dim f As New Form, p As New Phone, q As New Phone, r As New Phone, v As Object = "111;;333;444"
		f.Controls.AddRange({p, q, r})
		f.Show()
		p.Load(ut, v)
		Assert.Equal("Home 111|Office |Mobile 333", String.Join("|", p.Items.Cast(Of String)))
		p.SelectedIndex = 1
		Assert.Equal("Office ", p.Text)
		p.SelectedIndex = -1
		' Typed: after the kind, into the entry last selected.
		p.Text = "Office 222"
		GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(p, {New KeyEventArgs(Keys.D2)})
		p.Unload(v)
		Assert.Equal("111;222;333", v)
		' Loaded again: none of the last numbers stays.
		p.Load(ut, "9")
		p.Unload(v)
		Assert.Equal("9", v)
		' ";;" less trailing empties is "", equal to NULL: kept.
		v = DBNull.Value
		q.Load(ut, v)
		q.Unload(v)
		Assert.Equal(DBNull.Value, v)
		' Read-only: nothing selected, a pick only opens the list.
		r.Load(ut, "1;2", True)
		Assert.Equal(-1, r.SelectedIndex)
		r.SelectedIndex = 0
		Assert.True(r.DroppedDown)
		f.Close()
	End Sub
End Class
