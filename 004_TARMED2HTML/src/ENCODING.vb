' Produces an HTML listing of the TARMED services coded for one patient, session and date, and
' writes an encode flag for that coding back to two databases. Shared module fields hold the
' context (pid, sid, cid, per, lng, the two connection strings) and the patient data that the Load
' routines fill in. LoadQTD must set qtd before LoadCodierung, because every service lookup passes
' qtd on. LoadCodierung then fills a BTree2 table of cele entries, sums cmins and calls LoadUVG.
' TARMED2HTML fills the template placeholders from these fields and writes one row per table
' entry, in the table's sort order.
Option Strict Off
Option Explicit On

Imports BTree2

Module ENCODING

    ''' <summary>
    ''' A sex of 0 means unknown: TARMED2HTML shows "?" for it, and the value is passed into each
    ''' service lookup.
    ''' </summary>
    Public sex As Short = 0
    Public dob As String = ""
    Public ahv As String = ""
    Public kvg As Long = 0
    Public uvg As String = ""
    Public ebb As Boolean = False
    Public bill As String = ""
    Public country As String = ""

    Public htmlpath As String
    Public template As String
    ''' <summary>
    ''' LoadCodierung overwrites this from each coded row, so the header label and the choice
    ''' between insurer and uvg follow the last row read.
    ''' </summary>
    Public tarber As Integer = 1
    ''' <summary>
    ''' sqlcst serves the coding, QTD and service queries. sqlcsm serves the status, text, insurer
    ''' and billing lookups and the treatment-time update.
    ''' </summary>
    Public sqlcst As String
    Public sqlcsm As String
    Public lng As Char
    ''' <summary>
    ''' When set, a group member of typ 2, 12 or 22 ends that group's expansion in LoadCodierung,
    ''' and row counts show "-".
    ''' </summary>
    Public pog As Boolean
    Public pid As Long = 0
    Public sid As Long = 0
    Public cid As Long = 0
    Public apid As String = ""
    ''' <summary>
    ''' This date text is compared directly with Datum, and with Started formatted as yyyy-mm-dd
    ''' (style 120).
    ''' </summary>
    Public per As String
    Public fmhqtd As String = ""
    Public qtd As String = ""
    ''' <summary>
    ''' tmins is the booked time and cmins the minutes summed by LoadCodierung; their difference
    ''' fills %DIF.
    ''' </summary>
    Public tmins As Integer
    Public cmins As Integer

    Public Sub LoadUVG()
        Dim ad As New ADO2NET.ADO2NET
        ' The first column of the first row becomes uvg; with no row, uvg stays empty.
        Dim sql As String = "SELECT Status From dbo.uf_Status4Incident(" & cid & ") AS uf_Status4Incident_1"
        uvg = ""
        ad.Open(sqlcsm, sql)
        If ad.Read Then
            uvg = ad.GetValueI(0)
        End If
        ad.Close()
    End Sub

    Public Sub LoadEBB()
        Dim ad As New ADO2NET.ADO2NET
        Dim sql As String = "SELECT Status From dbo.uf_Status4EBB(" & pid & ",' " & SqlText(Common.Various.ND10(per)) & "') As uf_Status4EBB_1"
        Dim status As String = ""
        ad.Open(sqlcsm, sql)
        If ad.Read Then
            status = ad.GetValueI(0)
        End If
        ad.Close()
        ebb = False
        ' An empty status leaves ebb False.
        If status.Length = 0 Then Exit Sub
        ' Padding ensures LSTR gets four characters; after lower-casing and trimming the end, a
        ' short word such as "fin" compares without the pad.
        Do While status.Length < 4
            status = status & " "
        Loop
        status = Common.Various.LSTR(status, 4).ToString.ToLower.TrimEnd
        ' Only these four end words clear the flag; any other non-empty status sets it.
        If status = "end" OrElse status = "fin" OrElse status = "ende" OrElse status = "fine" Then
            ebb = False
        Else
            ebb = True
        End If
    End Sub

    ''' <summary>
    ''' A tid of 0 yields an empty string without apid. Otherwise the result is the insurer name,
    ''' then "&lt;br&gt;" only when apid is non-empty, then apid. A missing insurer row yields apid
    ''' alone.
    ''' </summary>
    Private Function GetInsurer(tid As Long) As String
        If tid = 0 Then Return ""
        Dim ad As New ADO2NET.ADO2NET
        ad.Open(sqlcsm, "Select ISNULL(Insurer,'') AS VER FROM dbo.T_Insurer WHERE TID=" & tid)
        If ad.Read Then
            GetInsurer = ad.GetValueI(0).ToString.Trim
            If apid.Length > 0 Then GetInsurer &= "<br>"
        Else
            GetInsurer = ""
        End If
        GetInsurer &= apid
        ad.Close()
    End Function

    Public Sub LoadBill()
        Dim ad As New ADO2NET.ADO2NET
        ' vbNewLine is passed as the line separator, and the newlines in the second column then
        ' become <br> for the HTML.
        ad.Open(sqlcsm, "SELECT uf_BillingAddress_1.* FROM [dbo].[uf_BillingAddress](" & pid & ",'" & SqlText(country) & "','" & vbNewLine & "') AS uf_BillingAddress_1")
        If ad.Read Then
            bill = ad.GetValueI(1)
        Else
            bill = ""
        End If
        bill = bill.Replace(vbNewLine, "<br>")
        ad.Close()
    End Sub

    Public Sub SetEncode(encode As Byte)
        ' Started is converted to yyyy-mm-dd text so it can match per; Datum is compared with per
        ' directly.
        Dim sqlm As String = "UPDATE [T_TreatmentTime] SET [Encode]=" & encode & " WHERE [PID]=" & pid & " AND [SID]=" & sid & " AND CONVERT(varchar(10),[Started],120)='" & SqlText(per) & "'"
        Dim sqlt As String = "UPDATE [T_CODIERUNG] SET [Encode]=" & encode & " WHERE [PID]=" & pid & " AND [SID]=" & sid & " AND [Datum]='" & SqlText(per) & "'"
        Encode2DB(sqlm, sqlt)
    End Sub

    ''' <summary>
    ''' Runs sqlm on sqlcsm and sqlt on sqlcst, each in its own transaction. Both commit only after
    ''' both statements succeed. A failure in the second also rolls back the first, and each failure
    ''' logs the statement that failed.
    ''' </summary>
    Private Sub Encode2DB(sqlm As String, sqlt As String)
        Dim scn As SqlClient.SqlConnection
        Dim str As SqlClient.SqlTransaction
        Dim scd As New SqlClient.SqlCommand
        Try
            scn = New SqlClient.SqlConnection
            scn.ConnectionString = sqlcsm
            scn.Open()
            str = scn.BeginTransaction()
            scd.CommandType = CommandType.Text
            scd.Connection = scn
            scd.Transaction = str
            scd.CommandText = sqlm
            scd.ExecuteNonQuery()
        Catch ex As Exception
            ' Where the connection failed to open, no transaction was begun.
            str?.Rollback()
            scn.Close()
            scn = Nothing
            Line2Protocol("Rollback performed for: " & sqlm)
            Exit Sub
        End Try
        ' The first transaction stays open while the second statement runs, so it can still be
        ' rolled back.
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As SqlClient.SqlConnection
        Dim trn As SqlClient.SqlTransaction
        Try
            cnn = New SqlClient.SqlConnection
            cnn.ConnectionString = sqlcst
            cnn.Open()
            trn = cnn.BeginTransaction()
            cmd.CommandType = CommandType.Text
            cmd.Connection = cnn
            cmd.Transaction = trn
            cmd.CommandText = sqlt
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' trn is Nothing when the second connection fails to open, so only a transaction that
            ' was begun is rolled back.
            trn?.Rollback()
            str.Rollback()
            scn.Close()
            cnn.Close()
            scn = Nothing
            cnn = Nothing
            Line2Protocol("Rollback performed for: " & sqlt)
            Exit Sub
        End Try
        str.Commit()
        trn.Commit()
        scn.Close()
        cnn.Close()
        scn = Nothing
        cnn = Nothing
    End Sub

    ''' <summary>
    ''' The "?" is replaced by the language character to pick the column; for example, lng "D"
    ''' selects TextD.
    ''' </summary>
    Private sql4text As String = "SELECT Text? From dbo.uf_Text() AS uf_Text_1 WHERE ID='"
    ''' <summary>
    ''' Falls back to the id itself when no text row exists, so a missing translation shows its key.
    ''' </summary>
    Public Function GetText(id As String) As String
        Dim ad As New ADO2NET.ADO2NET
        ad.Open(sqlcsm, sql4text.Replace("?", lng) & SqlText(id) & "'")
        If ad.Read Then
            GetText = ad.GetValueI(0)
        Else
            GetText = id
        End If
        ad.Close()
    End Function

    Public Sub LoadQTD()
        Dim ad As New ADO2NET.ADO2NET
        ad.Open(sqlcst, "SELECT [QTD] FROM [T_QTD] WHERE [SID]=" & sid)
        If ad.Read Then
            fmhqtd = ad.GetValueN("QTD")
        Else
            fmhqtd = ""
        End If
        ' ",9999" is always appended, so qtd is ",9999" even when sid has no QTD row.
        qtd = fmhqtd & ",9999"
        ad.Close()
    End Sub

    ''' <summary>
    ''' Adds one cele per coded row, plus one per group member, and recomputes cmins from zero.
    ''' </summary>
    Public Sub LoadCodierung(ByRef ctab As BTree2.Table)
        Dim ad As New ADO2NET.ADO2NET
        Dim grp() As String
        Dim itm() As String
        Dim ele As cele
        Dim dele As cele
        Dim gruppe As String
        Dim sql As String
        cmins = 0
        sql = "SELECT [LNR], ISNULL([Menge],0) AS Menge, [EBB], [Bereich], ISNULL([Gruppe],'') AS GRP FROM [T_CODIERUNG] WHERE [PID]=" & pid & " AND [SID]=" & sid & " AND Datum='" & SqlText(per) & "'"
        ad.Open(sqlcst, sql)
        Do While ad.Read
            ele = New cele
            ele.mlnr = ad.GetValueN("LNR")
            ele.ebb = ad.GetValueN("EBB")
            ' tarber is set before GetLeistung so the lookup uses this row's area.
            tarber = ad.GetValueN("Bereich")
            ele.fakt = ad.GetValueN("Menge")
            ' GetLeistung may overwrite the ebb just read from the row.
            GetLeistung(ele.mlnr, ele)
            gruppe = ad.GetValueN("GRP").ToString.Trim
            ' Entries are split by ";" and each has the form "sub number,fakt[,typ]". For example,
            ' "A,10;B,5,2" gives member A with fakt 10 and member B with fakt 5 and typ 2.
            If gruppe.Length Then
                ele.grp = "+"
                grp = gruppe.Split(";"c)
                For Each g In grp
                    dele = New cele
                    dele.mlnr = ele.mlnr
                    dele.ebb = ele.ebb
                    itm = g.Split(","c)
                    dele.slnr = itm(0)
                    dele.fakt = itm(1)
                    GetLeistung(dele.slnr, dele)
                    ' The third field overrides the typ from the lookup, while sort keeps the
                    ' lookup's value.
                    If itm.Length > 2 Then dele.typ = itm(2)
                    Select Case dele.typ
                        Case 2, 12, 22
                            ' With pog, this member and every later member of the group are not
                            ' added. Without pog, the parent becomes typ 1, 11 or 21; for example,
                            ' a member of typ 12 makes the parent 11.
                            If pog Then Exit For
                            ele.typ = dele.typ - 1
                        Case Else
                            ' Only entries with a positive fakt and positive service minutes add
                            ' into cmins.
                            If dele.fakt > 0 AndAlso CInt(dele.lmin) > 0 Then cmins += dele.fakt
                    End Select
                    ctab.Add(dele)
                Next g
            End If
            If ele.fakt > 0 AndAlso CInt(ele.lmin) > 0 Then cmins += ele.fakt
            ctab.Add(ele)
        Loop
        ad.Close()
        LoadUVG()
    End Sub

    ''' <summary>
    ''' Fills lmin, typ, ebb and bez for the current tarber, per, sex, qtd and lng. sort takes typ
    ''' for 1, 2, 11, 12, 21 and 22 and 99 otherwise. With no row, ce keeps its current values.
    ''' </summary>
    Private Sub GetLeistung(lnr As String, ByRef ce As cele)
        Dim ad As New ADO2NET.ADO2NET
        Dim sql As String
        sql = "SELECT [LMIN], [TYP], [EBB], [BEZ] FROM [dbo].[uf_LEISTUNG1](" & tarber & ",'" & SqlText(lnr) & "','" & SqlText(per) & "','" & sex & "','" & SqlText(qtd) & "','" & SqlText(lng) & "') AS uf_LEISTUNG1"
        ad.Open(sqlcst, sql)
        If ad.Read Then
            With ce
                .lmin = ad.GetValueN("LMIN")
                .typ = ad.GetValueN("TYP")
                .ebb = ad.GetValueN("EBB")
                .bez = ad.GetValueN("BEZ")
                Select Case .typ
                    Case 1, 2, 11, 12, 21, 22
                        .sort = .typ
                    Case Else
                        .sort = 99
                End Select
            End With
        End If
        ad.Close()
    End Sub

    Private Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' One table entry: a main service with an empty slnr, or a group member whose main number is
    ''' in mlnr.
    ''' </summary>
    Public Class cele
        Inherits BTree2.Data

        Public mlnr As String
        Public slnr As String = ""
        Public grp As String = ""
        Public sort As Byte
        Public fakt As Integer = 0
        Public ebb As Boolean
        Public lmin As Integer
        Public typ As Byte
        Public bez As String = ""

        ''' <summary>
        ''' Orders by mlnr ignoring case, then by sort via CompareByte, then by slnr ignoring case,
        ''' so all entries of one main number sit together.
        ''' </summary>
        Public Overrides Function Compare(ByRef d As BTree2.Data) As Short
            Dim sk As Short = 0
            sk = UCase(Me.mlnr).CompareTo(UCase(CType(d, cele).mlnr))
            If sk = 0 Then
                sk = Global.Compare.Class1.CompareByte(Me.sort, CType(d, cele).sort)
                If sk = 0 Then
                    Return UCase(Me.slnr).CompareTo(UCase(CType(d, cele).slnr))
                End If
            End If
            Return sk
        End Function

    End Class

    ''' <summary>
    ''' Returns the path of the written file. An existing file at that path is deleted first, and
    ''' errors from the delete are ignored.
    ''' </summary>
    Public Function TARMED2HTML(ByRef tab As BTree2.Table, patient As String, doctor As String, cls As String) As String

        Dim file As String = " " & Common.Various.CD10(Now) & " " & Common.Various.LZ(2, Now.Hour) & Common.Various.LZ(2, Now.Minute) & Common.Various.LZ(2, Now.Second)
        file = file.Replace("-", "")
        Dim outh As String
        Dim rowh As String
        Dim ft As String
        Dim diff As String

        Template4HTML(outh, rowh, ft)

        Dim pathf As String = htmlpath & patient & " " & per & ".html"

        Try
            Kill(pathf)
        Catch ex As Exception

        End Try
        Dim sw As New IO.StreamWriter(pathf, False, latin9)

        If ahv.Length = 0 Then
            outh = outh.Replace("%AHV", "?")
        Else
            outh = outh.Replace("%AHV", ahv)
        End If
        ' "%AHV" must be replaced before the bare "AHV" label, otherwise the label replacement
        ' would break the placeholder.
        outh = outh.Replace("AHV", GetText("10.tSSN"))
        outh = outh.Replace("%KVG|UVG", GetText("O.TARBER." & tarber))
        ' Tariff area 1 shows the insurer for kvg; other areas show uvg.
        If tarber = 1 Then
            outh = outh.Replace("%VER", GetInsurer(kvg))
        Else
            outh = outh.Replace("%VER", uvg)
        End If
        outh = outh.Replace("%ADR", bill)
        If sex = 0 Then
            outh = outh.Replace("%SEX", "?")
        Else
            outh = outh.Replace("%SEX", GetText("O.Sex." & sex))
        End If
        outh = outh.Replace("%FILE", patient)
        outh = outh.Replace("%SDAT", Common.Various.DTL(Now, 16))
        outh = outh.Replace("%VER", uvg)
        ' The EBB suffix and the removal of "^" affect only %PAT, because %FILE already received
        ' the unchanged name.
        If ebb Then
            patient &= " (" & GetText("43.EBB") & ")"
            patient = patient.Replace("^", "")
        End If
        outh = outh.Replace("%PAT", patient)
        outh = outh.Replace("%DAT", Common.Various.ND10(per))
        outh = outh.Replace("%CLS", Mins2Str(tmins) & cls)
        outh = outh.Replace("%SUM", Mins2Str(cmins))
        ' With cmins 45 and tmins 30, the result is "+15'"; with cmins 20 it is "-10'", since a
        ' negative number carries its own sign.
        Dim xdif As Integer = cmins - tmins
        If xdif > 0 Then
            diff = "+" & Mins2Str(xdif)
        Else
            diff = Mins2Str(xdif)
        End If

        outh = outh.Replace("%DIF", diff)
        outh = outh.Replace("%DOC", doctor)
        sw.Write(outh)

        Dim rc As New BTree2.Cursor
        Dim rws As String
        tab.Open(True, rc)
        Do While Not rc.EOF
            Dim ce As cele
            tab.Read(rc, ce)
            rws = rowh
            ' A main entry with a group shows "+" and the absolute lmin in %GRP; for example, lmin
            ' -15 gives "+15". A member shows its main number there instead.
            If ce.slnr.Length = 0 Then
                rws = rws.Replace("%TAR", ce.mlnr)
                If ce.grp = "+" Then
                    rws = rws.Replace("%GRP", Text4GRP(ce.lmin))
                Else
                    rws = rws.Replace("%GRP", ce.grp)
                End If
            Else
                rws = rws.Replace("%TAR", ce.slnr)
                rws = rws.Replace("%GRP", ce.mlnr)
            End If

            Dim minr, anzr As String

            Value4HTML(ce.typ, ce.fakt, ce.lmin, pog, minr, anzr)

            ' Delta types show the delta sign instead of minutes. Otherwise, a group parent with a
            ' positive fakt counts 1, and timed entries get the minute mark.
            Select Case ce.typ
                Case 2, 12, 22
                    minr = "&#8710;" 'Delta code
                Case Else
                    If ce.fakt > 0 Then
                        If ce.grp = "+" Then anzr = 1
                        If ce.lmin > 0 Then minr &= "'"
                    End If
            End Select
            rws = rws.Replace("%MIN", minr)
            rws = rws.Replace("%ANZ", anzr)
            rws = rws.Replace("%TXT", ce.bez)
            WR2(rws, sw)
        Loop
        ' The footer closes the document after the last row.
        sw.Write(ft)
        sw.Flush()
        sw.Close()
        Return pathf
    End Function

    Private Function Text4GRP(min As Integer) As String
        If min < 0 Then min = min * -1
        Return "+" & min.ToString
    End Function

    ''' <summary>
    ''' min is fakt as text, and anz is fakt divided by the absolute lmin. A negative fakt gives
    ''' empty minutes and "x". The "/" division yields a Double that rounds half to even on
    ''' conversion: fakt 25 with lmin 10 gives 2, and fakt 35 gives 4.
    ''' </summary>
    Private Sub Value4HTML(typ As Integer, fakt As Integer, lmin As Integer, pog As Boolean, ByRef min As String, ByRef anz As String)
        min = "" : anz = ""
        If fakt < 0 Then anz = "x" : Exit Sub
        min = fakt.ToString
        If pog Then
            anz = "-"
        Else
            Dim xlmin As Integer = lmin
            If xlmin < 0 Then xlmin = xlmin * -1
            ' A service without minutes counts its quantity as it is.
            If xlmin = 0 Then xlmin = 1
            Dim xmin As Integer = (fakt / xlmin)
            anz = xmin.ToString
        End If
    End Sub

    ''' <summary>
    ''' Appends the apostrophe minute mark, so -10 becomes "-10'".
    ''' </summary>
    Private Function Mins2Str(mins As Integer) As String
        If mins = 0 Then
            Mins2Str = "0'"
        Else
            Mins2Str = mins & "'"
        End If
    End Function

    ''' <summary>
    ''' The header is the first item Line2ItemAL yields for "%BEGIN". The second item is split again
    ''' at "%END" into row and footer. On any error, ABEND gets the message and the ByRef outputs
    ''' keep the values passed in.
    ''' </summary>
    Private Sub Template4HTML(ByRef header As String, ByRef row As String, ByRef footer As String)
        Dim tr As IO.StreamReader
        Dim tmp As String
        Dim parts As ArrayList
        Try
            tr = New IO.StreamReader(template, latin9)
            tmp = tr.ReadToEnd
            tr.Close()
            parts = New ArrayList
            Common.Various.Line2ItemAL(parts, tmp, "%BEGIN")
            header = parts.Item(0)
            tmp = parts.Item(1)
            parts = New ArrayList
            Common.Various.Line2ItemAL(parts, tmp, "%END")
            row = parts.Item(0)
            footer = parts.Item(1)
        Catch ex As Exception
            ABEND(ex.Message, "")
            Exit Sub
        End Try
    End Sub

    Private Sub WR2(r2 As String, ByRef sw As IO.StreamWriter)
        sw.Write(r2)
    End Sub

    ''' <summary>
    ''' Maps a negative fakt to "x", zero to an empty string and anything else to its number, like
    ''' the count markers in Value4HTML.
    ''' </summary>
    Private Function F2S(fakt As Integer) As String
        If fakt < 0 Then
            Return "x"
        ElseIf fakt = 0 Then
            Return ""
        Else
            Return fakt
        End If
    End Function

End Module
