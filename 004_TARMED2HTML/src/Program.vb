''' <summary>
''' The start: TARMED2HTML setupfile [NAME=VALUE ...]. The setup file gives SQLCSM (practice
''' database), SQLCST (tariff database), HTMLPATH and TEMPLATE; NAME=VALUE sets the ENCODING
''' variable of that name, or names patient, doctor and cls for the report; encode=N marks the day.
''' </summary>
Module Program

    ' ISO-8859-15 (Latin-9): Template4HTML reads the template in it, and the report and protocol are written in it.
    Public latin9 As Text.Encoding = Text.Encoding.GetEncoding(28605)

    Sub Main(args As String())
        Dim setup As New Common.SetupFile
        Dim v As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"patient", ""}, {"doctor", ""}, {"cls", ""}, {"encode", ""}}
        setup.Init(args(0))
        setup.GetValue("SQLCSM", sqlcsm)
        setup.GetValue("SQLCST", sqlcst)
        setup.GetValue("HTMLPATH", htmlpath)
        setup.GetValue("TEMPLATE", template)
        For Each a In args.Skip(1)
            Dim nv As String() = a.Split({"="c}, 2)
            Dim f = GetType(ENCODING).GetField(nv(0), Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
            If f Is Nothing Then v(nv(0)) = nv(1) Else f.SetValue(Nothing, CTypeDynamic(nv(1), f.FieldType))
        Next
        LoadQTD()
        LoadEBB()
        LoadBill()
        Dim tab As New BTree2.Table
        LoadCodierung(tab)
        Console.WriteLine(ENCODING.TARMED2HTML(tab, v("patient"), v("doctor"), v("cls")))
        If v("encode").Length Then SetEncode(v("encode"))
    End Sub

    Public Sub Line2Protocol(line As String)
        IO.File.AppendAllText(htmlpath & "TARMED2HTML.protocol.txt", line & vbNewLine, latin9)
    End Sub

    Public Sub ABEND(message As String, second As String)
        Common.Various.ABEND(Common.Various.Concat(Common.Various.NEWLINE, message, second))
    End Sub

End Module
