''' <summary>
''' Tests Patient2XML end to end. Some tests start the program, or this test assembly, as a separate
''' mono process and read its stdout or work its windows through xdotool. Others create Form1
''' in-process and drive it with Child.Click, whose Shown list collects dialog captions and message
''' texts. Each test instance gets its own Tmp folder, created when the instance is built and
''' deleted recursively in Dispose, so setup files and Extract folders never mix between tests. The
''' export test needs SQL Server on SQLSERVER_PORT (default 14330), and it rewrites the rows keyed
''' 7000-7099 in ten tables.
''' </summary>
Public Class Patient2XMLTests
    Implements IDisposable
    Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ReadOnly Tmp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "p2x" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Tmp, True)
    End Sub

    ''' <summary>
    ''' The process starts without the shell so its stdout can be redirected. A given path goes in
    ''' front of PATH with ":", so a script placed in that folder shadows any program of the same
    ''' name.
    ''' </summary>
    Private Shared Function Start(file As String, args As String, Optional path As String = Nothing) As Process
        Dim i As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        If path IsNot Nothing Then i.EnvironmentVariables("PATH") = path & ":" & i.EnvironmentVariables("PATH")
        Return Process.Start(i)
    End Function

    <Fact>
    Public Sub StartRefusesWithoutLicence()
        Using p = Start("mono", Path.Combine(Bin, "Patient2XML.exe"))
            ' Waits up to 20 seconds for a window titled exactly LicenseCheck, and takes its
            ' window id from the first line xdotool prints.
            Dim box = Start("timeout", "20 xdotool search --sync --name ^LicenseCheck$").StandardOutput.ReadLine()
            ' ctrl+c in the message box copies its text to the clipboard, and the sleep gives the
            ' copy time to land before the clipboard is read.
            Start("xdotool", "key --window " & box & " ctrl+c").WaitForExit()
            Threading.Thread.Sleep(500)
            Assert.Contains("no license available", Clipboard.GetText())
            ' No Patient2XML window may exist while the licence box is open, because Startup runs
            ' the check before Form1 opens.
            Assert.Null(Start("xdotool", "search --name ^Patient2XML$").StandardOutput.ReadLine())
            Start("xdotool", "key --window " & box & " Return").WaitForExit()
            ' Confirming the box must end the process within ten seconds.
            Assert.True(p.WaitForExit(10000))
        End Using
    End Sub

    <Fact>
    Public Sub RefusesNonNumericPidAndCancelledPick()
        Using f As New Form1
            f.Show()
            ' The spaces and the letter make the PID non-numeric. Click gets no picks here, so the
            ' later file dialog receives an empty name and is cancelled.
            f.PID.Text = " 70a1 "
            Click(f.Start)
            Assert.Equal({"PID not numeric"}, Shown)
            f.PID.Text = "7001"
            Click(f.Start)
            ' A numeric PID gets as far as the Open dialog, whose caption is noted. Cancelling it
            ' produces the not-selected message.
            Assert.Equal({"Open", "MEDFASOP.Data.txt not selected"}, Shown)
        End Using
    End Sub

    <Fact>
    Public Sub ExportsThePatientsRowsTwice()
        Dim cs = "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330") & ";Initial Catalog=medfasop;User ID=sa;Password=sa"
        Dim tabs = {"T_Patient", "T_Family", "T_CaseHistoryText", "T_Vaccination", "T_PatientAddition", "T_TreatmentTime", "T_Consultation", "T_Medicament", "T_ConsultationText", "T_ConsultationLink"}
        Using cn As New SqlClient.SqlConnection(cs)
            cn.Open()
            For i = 0 To 9
                ' The first six tables are keyed by PID and the last four by CID. Index 6
                ' (T_Consultation) also needs a PID, so its insert gives both columns.
                Dim k = If(i < 6, "PID", "CID")
                Call New SqlClient.SqlCommand("DELETE FROM " & tabs(i) & " WHERE " & k & " BETWEEN 7000 AND 7099; INSERT INTO " & tabs(i) & " (" & k &
                    If(i = 6, ", PID) VALUES (7001, 7001), (7002, 7002)", ") VALUES (7001), (7002)"), cn).ExecuteNonQuery()
            Next
        End Using
        Dim udl = Path.Combine(Tmp, "x.udl")
        ' The udl file is written as UTF-16: an [oledb] header, a comment line, then the
        ' initstring line.
        File.WriteAllText(udl, "[oledb]" & vbCrLf & "; Everything after this line is an OLE DB initstring" & vbCrLf & "Provider=SQLOLEDB.1;Persist Security Info=True;" & cs, Text.Encoding.Unicode)
        Dim stp = Path.Combine(Tmp, "MEDFASOP.Data.txt")
        ' The setup file picked in the dialog gives the SQL connection, the udl file and Tmp as
        ' the target folder.
        File.WriteAllText(stp, "SQLCONN=" & cs & vbLf & "UDLCONN=" & udl & vbLf & "DBTEMP=" & Tmp)
        Using f As New Form1
            f.Show()
            f.PID.Text = "7001"
            ' A second apart, into the same target: each run a folder of its own.
            For i = 1 To 2
                Threading.Thread.Sleep(1000)
                Click(f.Start, stp)
                ' Max by name is taken as this run's folder. The count check below shows that
                ' exactly one new Extract folder appears per run.
                Dim ex = Directory.GetDirectories(Tmp, "Extract-*").Max()
                Assert.Equal(i, Directory.GetDirectories(Tmp, "Extract-*").Length)
                ' The message gives the target with a backslash before and after the folder name.
                Assert.Equal({"Open", "Target=" & Tmp & "\" & Path.GetFileName(ex) & "\"}, Shown)
                ' The check expects exactly one XML file per table, named after the table, and
                ' compares the sorted name lists.
                Assert.Equal(tabs.Select(Function(t) t & ".xml").OrderBy(Function(n) n), Directory.GetFiles(ex).Select(Function(n) Path.GetFileName(n)).OrderBy(Function(n) n))
                For Each x In Directory.GetFiles(ex)
                    ' Single requires exactly one row per file. Its cid (or, failing that, pid)
                    ' must be 7001, so patient 7002's rows were left out.
                    Dim r = XDocument.Load(x).Descendants("{#RowsetSchema}row").Single()
                    Assert.Equal("7001", If(r.Attribute("cid"), r.Attribute("pid")).Value)
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MissingTargetFolderEndsTheProgram()
        Dim stp = Path.Combine(Tmp, "MEDFASOP.Data.txt")
        File.WriteAllText(stp, "DBTEMP=" & Tmp & "/missing")
        ' Runs Child.Main in its own process because a missing target ends the process. If
        ' "returned" is absent from the output, Main never came back.
        Using p = Start("mono", Path.Combine(Bin, "Patient2XML.Tests.exe") & " dbtemp " & stp)
            Dim out = p.StandardOutput.ReadToEnd()
            Assert.Contains("Target=" & Tmp & "/missing not found", out)
            Assert.DoesNotContain("returned", out)
        End Using
    End Sub

    <Fact>
    Public Sub HelpOpensThePdf()
        ' A fake xdg-open in Tmp writes its first argument to Tmp/opened. Start puts Tmp first on
        ' the child's PATH so this script is found.
        File.WriteAllText(Path.Combine(Tmp, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > " & Tmp & "/opened" & vbLf)
        Start("chmod", "+x " & Tmp & "/xdg-open").WaitForExit()
        Using p = Start("mono", Path.Combine(Bin, "Patient2XML.Tests.exe") & " help", Tmp)
            Assert.Contains("returned", p.StandardOutput.ReadToEnd())
        End Using
        ' Backslashes are turned into slashes so the recorded path can be compared with
        ' Path.Combine's result on this platform.
        Dim pdf = File.ReadAllText(Path.Combine(Tmp, "opened")).Trim().Replace("\", "/")
        Assert.Equal(Path.Combine(Bin, "Patient2XML.pdf"), pdf)
        Assert.True(File.Exists(pdf))
    End Sub

    <Fact>
    Public Sub ProjTabNestsElementsUnderFiles()
        Dim pt As New ProjTab("p")
        pt.NewFile("a.vb", "")
        pt.BeginElement("Main", "Sub", "Sub Main()")
        pt.Add2Element("x")
        pt.BeginElement("Inner", "If", "If")
        pt.EndElement()
        pt.NewFile("b.vb", "")
        pt.BeginElement("S", "Sub", "Sub S()")
        ' Once EndElement has closed Inner, NewFile starts b.vb, and S lands under b instead of
        ' inside Main.
        Dim a As Object = pt.tFile.First(), b As Object = pt.tFile.Fore(), main As Object = a.tElement.First()
        ' Add2Element appends its text to the open element's name in brackets, which turns "Main"
        ' into "Main [x]". Inner is nested under Main.
        Assert.Equal(New String() {"a.vb", "Main [x]", "Inner", "b.vb", "S"}, {a.name, main.name, main.tElement.First().name, b.name, b.tElement.First().name})
        Assert.Null(a.tElement.Fore())
    End Sub
End Class
