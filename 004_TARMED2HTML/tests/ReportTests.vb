''' <summary>
''' TARMED2HTML run as its user runs it: Main with a setup file and NAME=VALUE arguments, against
''' rows of key range 8000-8099 in both databases on day 2024-03-05.
''' </summary>
Public Class ReportTests
    ''' <summary>
    ''' CSM points at the practice database. CST is the same server with only the catalog name
    ''' swapped, giving the tariff database.
    ''' </summary>
    Shared ReadOnly CSM As String = "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330") & ";Initial Catalog=medfasop;User ID=sa;Password=sa"
    Shared ReadOnly CST As String = CSM.Replace("medfasop", "tarmed")
    ''' <summary>
    ''' HTMLPATH is set to Dir, so the report, the setup file and the protocol all end up in this
    ''' one folder.
    ''' </summary>
    Shared ReadOnly Dir As String = IO.Path.GetTempPath() & "t2h/"

    Shared Function Sql(cs As String, q As String, Optional v As Object = Nothing) As Object
        Using cn As New SqlConnection(cs)
            cn.Open()
            Dim c As New SqlCommand(q, cn)
            If v IsNot Nothing Then c.Parameters.AddWithValue("@v", v)
            Return c.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' The expected labels are read from T_Text instead of being fixed strings.
    ''' </summary>
    Shared Function T(id As String) As String
        Return Sql(CSM, "SELECT TextG FROM T_Text WHERE ID=@v", id)
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the rows keyed 8000-8099 in both databases are
    ''' reset before every test.
    ''' </summary>
    Sub New()
        IO.Directory.CreateDirectory(Dir)
        IO.File.WriteAllText(Dir & "setup.txt", "SQLCSM=" & CSM & vbLf & "SQLCST=" & CST & vbLf & "HTMLPATH=" & Dir & vbLf & "TEMPLATE=" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Template.html"))
        Dim k = " BETWEEN 8000 AND 8099;"
        ' ON CONFLICT DO NOTHING leaves texts that already exist alone. Patient 8000 has a street
        ' and country DE, patient 8001 has no street. The EBB statuses are 'laufend' for 8000 and
        ' 'Ende' for 8001.
        Sql(CSM, "DELETE FROM T_Patient WHERE PID" & k & "DELETE FROM T_TreatmentTime WHERE PID" & k & "DELETE FROM T_Insurer WHERE TID" & k &
            "DELETE FROM T_Incident WHERE CID" & k & "DELETE FROM T_EBB WHERE PID" & k &
            "INSERT INTO T_Text (ID, TextG) VALUES ('10.tSSN','AHV-Nr.'),('O.TARBER.1','KVG'),('O.TARBER.2','UVG'),('O.Sex.2','weiblich'),('43.EBB','EBB') ON CONFLICT DO NOTHING;" &
            "INSERT INTO T_Patient (PID, Name, FirstName, Street, Zip, City, Country) VALUES (8000,'Muster','Anna','Weg 1','8000','Zürich','DE'),(8001,'Beispiel','Ben','','3000','Bern','CH');" &
            "INSERT INTO T_TreatmentTime VALUES (8000,8000,'2024-03-05 09:00',40,0); INSERT INTO T_Insurer VALUES (8000,'Test-Kasse');" &
            "INSERT INTO T_Incident VALUES (8001,'UVG-Fall 4711'); INSERT INTO T_EBB VALUES (8000,'2024-01-01','laufend'),(8001,'2024-01-01','Ende')")
        ' Patient 8000's coding rows include a group entry carrying sub-entries, a negative
        ' quantity and a service with LMIN 0. Patient 8001 has a single uncoded row under TARBER
        ' 2.
        Sql(CST, "DELETE FROM T_CODIERUNG WHERE PID" & k & "DELETE FROM T_QTD WHERE SID" & k & "DELETE FROM T_LEISTUNG WHERE LNR LIKE '80.00%';" &
            "INSERT INTO T_QTD VALUES (8000,'12'); INSERT INTO T_LEISTUNG (TARBER, LNR, LMIN, TYP, EBB, BEZG) VALUES (1,'80.0010',5,1,true,'Konsultation'),(1,'80.0020',10,1,true,'Gruppe')," &
            "(1,'80.0021',10,1,true,'Teil'),(1,'80.0022',5,1,true,'Delta'),(1,'80.0030',5,1,true,'Storno'),(2,'80.0040',10,1,true,'Unfall'),(1,'80.0050',0,1,true,'Pauschale');" &
            "INSERT INTO T_CODIERUNG VALUES (8000,8000,'2024-03-05','80.0010',10,true,1,NULL,0),(8000,8000,'2024-03-05','80.0020',15,true,1,'80.0021,20;80.0022,5,12',0)," &
            "(8000,8000,'2024-03-05','80.0030',-5,true,1,NULL,0),(8000,8000,'2024-03-05','80.0050',3,true,1,NULL,0),(8001,8001,'2024-03-05','80.0040',10,false,2,NULL,0)")
    End Sub

    ' Runs Main and reads the report at the path it prints.
    Shared Function Run(ParamArray a As String()) As String
        ' Main prints only the report's path, so stdout is captured, then restored, and the path
        ' is read from it.
        Dim con = Console.Out, out As New IO.StringWriter
        Console.SetOut(out)
        ' Main applies NAME=VALUE arguments in order, and each one sets its field again. A
        ' caller's pog=True therefore overrides the pog=False given here.
        Program.Main({Dir & "setup.txt", "per=2024-03-05", "lng=G", "pog=False"}.Concat(a).ToArray())
        Console.SetOut(con)
        ' The report is read in Latin-9, the encoding Program writes it in. Line feeds are removed
        ' so that several table rows can be matched as one string.
        Return IO.File.ReadAllText(out.ToString.Trim, Text.Encoding.GetEncoding(28605)).Replace(vbLf, "")
    End Function

    ''' <summary>
    ''' Builds the table row the report prints for one entry, with the five cells in this order:
    ''' tariff number, group, minutes, count, text.
    ''' </summary>
    Shared Function Row(tar As String, grp As String, min As String, anz As String, txt As String) As String
        Return "<tr><td>" & String.Join("</td><td>", tar, grp, min, anz, txt) & "</td></tr>"
    End Function

    Shared Function RunA(ParamArray a As String()) As String
        ' Sets up patient 8000's day: KVG insurer, AHV number, 40 treatment minutes and the names
        ' printed in the report.
        Return Run({"pid=8000", "sid=8000", "cid=8000", "sex=2", "ahv=756.1234.5678.97", "kvg=8000", "apid=A-77", "country=CH", "tmins=40", "patient=Muster Anna", "doctor=Dr. Test", "cls=K"}.Concat(a).ToArray())
    End Function

    <Fact>
    Public Sub ReportOfADayWithGroupDeltaNegativeQuantityInsurerAddressAndEbb()
        Dim html = RunA()
        Assert.True(IO.File.Exists(Dir & "Muster Anna 2024-03-05.html"))
        ' Minutes are compared with tmins: 45 against 40 shows "+5". The counts of 2 match 10
        ' minutes at LMIN 5 and 20 minutes at LMIN 10.
        For Each s In {"<td>" & T("10.tSSN") & "</td><td>756.1234.5678.97</td><td>" & T("O.TARBER.1") & "</td><td>Test-Kasse<br>A-77</td>",
                       ">Muster Anna<br>Weg 1<br>8000 Zürich<br>DE<", "<td>" & T("O.Sex.2") & "<", "Muster Anna (" & T("43.EBB") & ")</h2>",
                       ">05.03.2024<", ">40'K<", ">45' (+5')<", ">Dr. Test<",
                       Row("80.0010", "", "10'", "2", "Konsultation") & Row("80.0020", "+10", "15'", "1", "Gruppe") & Row("80.0021", "80.0020", "20'", "2", "Teil") &
                       Row("80.0022", "80.0020", "&#8710;", "1", "Delta") & Row("80.0030", "", "", "x", "Storno") & Row("80.0050", "", "3", "3", "Pauschale") & "</table>"}
            Assert.Contains(s, html, StringComparison.Ordinal)
        Next
        ' pog: the delta entry ends the group, and counts show "-".
        Assert.Contains(Row("80.0010", "", "10'", "-", "Konsultation") & Row("80.0020", "+10", "15'", "1", "Gruppe") & Row("80.0021", "80.0020", "20'", "-", "Teil") &
                        Row("80.0030", "", "", "x", "Storno") & Row("80.0050", "", "3", "-", "Pauschale") & "</table>", RunA("pog=True"))
    End Sub

    <Fact>
    Public Sub AnotherTarberShowsUvgStatusAndEndStatusesMeanNoEbb()
        ' With any of these statuses for patient 8001, the heading must not carry the EBB suffix.
        For Each st In {"END", "fin", "Ende", "Fine"}
            Sql(CSM, "UPDATE T_EBB SET Status=@v WHERE PID=8001", st)
            Dim html = Run("pid=8001", "sid=8001", "cid=8001", "country=CH", "tmins=25", "patient=Beispiel Ben")
            Assert.Contains("<td>" & T("O.TARBER.2") & "</td><td>UVG-Fall 4711</td>", html)
            Assert.Contains("<h2>TARMED-Codierung Beispiel Ben</h2>", html)
            Assert.Contains(">Beispiel Ben<br>3000 Bern<", html)
            ' The 10 coded minutes against tmins=25 give 10 - 25 = -15.
            Assert.Contains(">10' (-15')<", html)
        Next
    End Sub

    <Fact>
    Public Sub SetEncodeMarksBothDatabasesOrNeither()
        ' MIN*10+MAX returns 11 only when every matching row has Encode 1. For example, rows
        ' holding 1 and 2 would give 12.
        Dim enc = "SELECT MIN(Encode) * 10 + MAX(Encode) FROM "
        ' Deleting the protocol first makes the later StartsWith check see only this test's lines.
        IO.File.Delete(Dir & "TARMED2HTML.protocol.txt")
        RunA("encode=1")
        Assert.Equal(11, CInt(Sql(CSM, enc & "T_TreatmentTime WHERE PID=8000")))
        Assert.Equal(11, CInt(Sql(CST, enc & "T_CODIERUNG WHERE PID=8000")))
        ' The tariff update fails (no T_CODIERUNG in the practice database): the first is rolled back.
        ENCODING.sqlcst = CSM
        SetEncode(2)
        ' Encode is still 1 everywhere, so the practice update to 2 was undone.
        Assert.Equal(11, CInt(Sql(CSM, enc & "T_TreatmentTime WHERE PID=8000")))
        Assert.StartsWith("Rollback performed for: UPDATE [T_CODIERUNG] SET [Encode]=2 WHERE [PID]=8000", IO.File.ReadAllText(Dir & "TARMED2HTML.protocol.txt"))
        ' Either connection fails to open: the first update is rolled back, or never made.
        ENCODING.sqlcst = "Data Source=127.0.0.1,1;User ID=sa;Password=sa;Connect Timeout=1"
        ' Port 1 with a one-second timeout makes the tariff connection fail to open quickly.
        SetEncode(3)
        ' Now the practice connection cannot open either, so SetEncode(4) fails before it changes
        ' anything.
        ENCODING.sqlcsm = ENCODING.sqlcst
        SetEncode(4)
        Assert.Equal(11, CInt(Sql(CSM, enc & "T_TreatmentTime WHERE PID=8000")))
        ' The tariff statement filters on Datum, while the practice statement compares the
        ' yyyy-mm-dd part of Started through CONVERT style 120.
        Assert.EndsWith("[Encode]=3 WHERE [PID]=8000 AND [SID]=8000 AND [Datum]='2024-03-05'" & vbNewLine & "Rollback performed for: UPDATE [T_TreatmentTime] SET [Encode]=4 WHERE [PID]=8000 AND [SID]=8000 AND CONVERT(varchar(10),[Started],120)='2024-03-05'" & vbNewLine, IO.File.ReadAllText(Dir & "TARMED2HTML.protocol.txt"))
    End Sub
End Class
