''' <summary>
''' Tests FormSetup using the rows from FormsData.Texts. UserLanguage translates the captions,
''' tooltips, column headers and menus of a form named f941. SplitValue splits one text value into
''' text, tip and help. SetDropDownWidth sizes an ECB's list only while the combo is disabled.
''' </summary>
Public Class FormSetupTests
	<Fact>
	Sub UserLanguageTranslatesForm()
		Texts()
		Dim f As New Form With {.Name = "f941", .FormBorderStyle = FormBorderStyle.FixedToolWindow}, tip As New ToolTip
		Dim a As New Button With {.Name = "a"}, b As New Button With {.Text = "b"}, c As New Button With {.Name = "c", .Text = "x"}
		Dim g As New GroupBox With {.Name = "g", .Tag = "text=off"}, i As New Button With {.Name = "i", .Text = "i"}, p As New Panel
		Dim d As New DataGridView With {.Name = "d"}, l As New ListView With {.Name = "l"}
		g.Controls.Add(i) : p.Controls.Add(a)
		d.Columns.Add("c1", "") : d.Columns.Add("c2", "") : d.Columns.Add("c3", "")
		l.Columns.Add("x") : l.Columns.Add("y")
		f.Controls.AddRange({New DataGrid, b, c, g, p, d, l})
		f.Menu = New MainMenu({New MenuItem("m", {New MenuItem("n")})})
		FormSetup.UserLanguage(f, tip)
		' By name before caption, in a panel; a "TEXT=OFF" box, not its children; past a legacy grid.
		Assert.Equal("A1 tip B1 C1 G1 i", String.Join(" ", a.Text, tip.GetToolTip(a), b.Text, c.Text, g.Text, i.Text))
		' Headers by grid and column, grid and number, column; menus.
		Assert.Equal("H1 htip H2 H3 L1 y M1 N1", String.Join(" ", d.Columns(0).HeaderText, d.Columns(0).ToolTipText, d.Columns(1).HeaderText,
			d.Columns(2).HeaderText, l.Columns(0).Text, l.Columns(1).Text, f.Menu.MenuItems(0).Text, f.Menu.MenuItems(0).MenuItems(0).Text))
		' The form's caption comes from text 941 ('T'), preceded by a space.
		Assert.Equal(" T", f.Text)
	End Sub

	<Fact>
	Sub SplitValueRules()
		Dim t As String = "", tip As String = "", h As String = ""
		' Each case is input|text|tip|help. A part starting with § or ! is taken as the help.
		' Without a help the result is "0", and a fourth part wins over a third.
		For Each c In {"S^Tip^42|S|Tip|42", "S^§3.1^x|S||§3.1", "S^!a text|S||!a text", "S|S||0", "S^^42|S||0", "S^b^c^7|S|b|7"}
			FormSetup.SplitValue("1", c.Split("|"c)(0), t, tip, h)
			Assert.Equal(c.Substring(c.IndexOf("|") + 1), String.Join("|", t, tip, h))
		Next
	End Sub

	<Fact>
	Sub SetDropDownWidthFitsWidestItem()
		Dim f As New Form, cbo As New ECB, changed As Integer
		f.Controls.Add(cbo)
		f.Show()
		cbo.Items.AddRange({"a", "a longer item", "b"})
		cbo.SelectedIndex = 2
		AddHandler cbo.SelectedIndexChanged, Sub() changed += 1
		Dim e As New PaintEventArgs(cbo.CreateGraphics(), cbo.ClientRectangle)
		Dim w As Integer = CInt(e.Graphics.MeasureString("a longer item", cbo.Font).Width)
		FormSetup.SetDropDownWidth(cbo, e)
		' While the combo is enabled, its width is left unchanged.
		Assert.NotEqual(w, cbo.DropDownWidth)
		' Only a disabled combo; enabled again, selection and Locked kept, no change raised.
		For Each extra In {0, 21}
			cbo.Enabled = False
			FormSetup.SetDropDownWidth(cbo, e)
			Assert.Equal(w + extra, cbo.DropDownWidth)
			' Afterwards Enabled is restored, Locked is cleared and the selection is kept. changed
			' = 0 shows that ECB's Locked held back every SelectedIndexChanged while the items
			' were measured.
			Assert.True(cbo.Enabled And Not cbo.Locked And cbo.SelectedIndex = 2 And changed = 0)
			For n = 1 To cbo.MaxDropDownItems : cbo.Items.Add("x") : Next
		Next
		f.Close()
	End Sub
End Class
