''' <summary>
''' For the window tests: their rows, put in afresh before CText loads them; outside programs as scripts on PATH; modal
''' dialogs driven.
''' </summary>
Module FormsData
	ReadOnly CS As String = "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330") & ";Initial Catalog=medfasop;User ID=sa;Password=sa"
	ReadOnly Bin As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "CommonForms")).FullName & "/"

	Function Texts(Optional pdftab As String = "") As CText.CText
		Using cn As New SqlClient.SqlConnection(CS)
			cn.Open()
			Call New SqlClient.SqlCommand("DELETE FROM T_Text WHERE ID LIKE '941%' OR ID IN ('943','944','945');" &
				"DELETE FROM T_MsgHandler WHERE ID BETWEEN 9400 AND 9489; DELETE FROM T_Option WHERE ID='10.O.Phone';" &
				"INSERT INTO T_Text (ID, TextE) VALUES ('941','T'),('941.A','A1^tip'),('941.B','B1'),('941.C','C1'),('941.X','no'),('941.G','G1')," &
				"('941.I','no'),('941.D.C1','H1^htip'),('941.D.2','H2'),('941.C3','H3'),('941.L.1','L1'),('941.M','M1'),('941.N','N1')," &
				"('943','Help^!Some help'),('944','P^12'),('945','C^§3.2');" &
				"INSERT INTO T_Option (ID, Option, TextE) VALUES ('10.O.Phone',1,'Home'),('10.O.Phone',2,'Office'),('10.O.Phone',3,'Mobile');" &
				"INSERT INTO T_MsgHandler (ID, MsgE, HelpE) VALUES (9400,'File &1 in &2',NULL),(9401,'Hm','Help 9401')", cn).ExecuteNonQuery()
		End Using
		Return New CText.CText(CS, "E"c, "E"c, pdftab)
	End Function

	Sub New()
		Environment.SetEnvironmentVariable("PATH", Bin & ":" & Environment.GetEnvironmentVariable("PATH"))
	End Sub

	''' <summary>An outside program: a script of that name on PATH ($BIN: its folder); Nothing removes it.</summary>
	Sub Script(name As String, body As String)
		IO.File.Delete(Bin & name)
		If body Is Nothing Then Return
		IO.File.WriteAllText(Bin & name, "#!/bin/sh" & vbLf & body.Replace("$BIN", Bin) & vbLf)
		Shell("chmod +x " & Bin & name, AppWinStyle.Hide, True)
	End Sub

	''' <summary>Runs act on the first visible T, by a timer ticking in its modal loop.</summary>
	Sub Drive(Of T As Form)(act As Action(Of T))
		Dim tm As New Windows.Forms.Timer With {.Interval = 100}
		AddHandler tm.Tick, Sub()
								Dim f As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(x) x.Visible)
								If f IsNot Nothing Then tm.Stop() : act(f)
							End Sub
		tm.Start()
	End Sub

	Sub Click(f As Form, name As String)
		CType(f.Controls(name), Button).PerformClick()
	End Sub
End Module
