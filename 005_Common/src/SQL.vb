Imports Common.Various

''' <summary>
''' Builds INSERT and UPDATE statement text by string concatenation. CText.CText.GetSysTab decides
''' how each value is written: quote set means a quoted literal, xtype 104 means the value goes
''' through Bool2Byte, and anything else is inserted as it stands.
''' </summary>
Public Class SQL

    ''' <summary>
    ''' Written unquoted as the value of the newid column, so the statement calls this function
    ''' itself unless GetNEWIDS later hands it to Substitute together with a fetched ID.
    ''' </summary>
    Public Const NEWIDS As String = "dbo.uf_NEWIDS()"

    ''' <summary>
    ''' Builds one INSERT from the current values of a row. Columns holding DBNull are left out of
    ''' both lists, so only non-null columns appear. The column named newid gets the NEWIDS
    ''' expression, and every other column must be known to GetSysTab or ABEND is called.
    ''' </summary>
    Public Shared Function SQL4TableRowInsert(ByRef table As DataTable, ByVal row As Int32, ByRef utext As CText.CText, Optional newid As String = "") As String
        'liefert SQL-INSERT aus Row der DataTable (DB-Typen ohne conversion übertragen)

        Dim sysprop As CText.CText.sSysTab
        Dim dr As DataRow
        Dim dc As DataColumn
        Dim columns As String = ""
        Dim values As String = ""
        Dim quote As Boolean
        Dim bool As Boolean

        dr = table.Rows(row)
        ' Ending the edit commits proposed values, so the Current version read below includes
        ' them.
        dr.EndEdit()

        For Each dc In table.Columns
            If IsDBNull(dr.Item(dc, DataRowVersion.Current)) Then Continue For

            If dc.ColumnName = newid Then
                SQL4Insert(dc.ColumnName, NEWIDS, columns, values, False, False)
            Else
                If Not CText.CText.GetSysTab(table.TableName, dc.ColumnName, sysprop) Then ABEND("FatalError(SQL4TableRowInsert)")

                quote = sysprop.quote : bool = (sysprop.xtype = 104)
                ' The object value is passed to a String parameter, so it is converted implicitly
                ' before formatting.
                SQL4Insert(dc.ColumnName, dr.Item(dc, DataRowVersion.Current), columns, values, quote, bool)
            End If
        Next dc

        ' Example: columns "[A],[B]" and values "'x',1" give INSERT INTO [dbo].[T] ([A],[B])
        ' VALUES('x',1).
        SQL4TableRowInsert = "INSERT INTO [dbo].[" & table.TableName & "] (" & columns & ") VALUES(" & values & ")"
    End Function

    ''' <summary>
    ''' Appends one column and its formatted value to the ByRef lists. Callers repeat this per
    ''' column and then pass both lists to SQL4InsertFinish.
    ''' </summary>
    Public Shared Sub SQL4TableInsert(table As String, ByRef utext As CText.CText, column As String, value As String, ByRef columns As String, ByRef values As String)
        'liefert SQL-INSERT aus sysproperties, using CTEXT-Formatierungen
        'ist eine Liste von Instructions

        Dim sysprop As CText.CText.sSysTab

        If Not CText.CText.GetSysTab(table, column, sysprop) Then ABEND("FatalError(SQL4TableInsert)")

        Dim quote As Boolean = sysprop.quote
        Dim bool As Boolean = sysprop.xtype = 104

        SQL4Insert(column, value, columns, values, quote, bool)
    End Sub

    ''' <summary>
    ''' A comma goes before each pair except the first, since Len(columns) is zero only then. An
    ''' empty value wins over both flags and becomes NULL, so an empty text is never stored as ''.
    ''' Quote wins over bool. Example: "O'Neil" with quote set appends 'O''Neil'.
    ''' </summary>
    Private Shared Sub SQL4Insert(column As String, value As String, ByRef columns As String, ByRef values As String, Optional quote As Boolean = False, Optional bool As Boolean = False)
        'liefert SQL-INSERT-Teile

        If Len(columns) Then
            columns &= ","
            values &= ","
        End If

        columns &= "[" & column & "]"

        If Len(value) = 0 Then
            values &= "NULL"
        ElseIf quote Then
            values &= "'" & Quote39(value) & "'"
        ElseIf bool Then
            values &= Bool2Byte(value)
        Else
            values &= value
        End If
    End Sub

    Public Shared Function SQL4InsertFinish(table As String, ByRef columns As String, ByRef values As String) As String
        'Final statement

        Return "INSERT INTO [dbo].[" & table & "] (" & columns & ") VALUES(" & values & ")"
    End Function

    Public Shared Function SQL4UpdateFinish(table As String, ByRef sets As String, where As String) As String
        'Final statement

        Return "UPDATE [dbo].[" & table & "] SET " & sets & " WHERE " & where
    End Function

    ''' <summary>
    ''' TRUE and FALSE match in any case. Any other text goes to CByte, so "1" gives 1, while
    ''' non-numeric text or a number outside 0–255 throws.
    ''' </summary>
    Private Shared Function Bool2Byte(text As String) As Byte
        Select Case UCase(text)
            Case "TRUE" : Bool2Byte = 1
            Case "FALSE" : Bool2Byte = 0
            Case Else : Bool2Byte = CByte(text)
        End Select
    End Function

    ''' <summary>
    ''' Builds an UPDATE holding only the columns whose Current value differs from the Original. It
    ''' returns "" when nothing changed, and the statement ends after the SET list with no WHERE
    ''' clause.
    ''' </summary>
    Public Shared Function SQL4TableRowUpdate(ByRef table As DataTable, ByVal row As Int32, ByRef utext As CText.CText) As String
        'liefert SQL-UPDATE aus Row Datatable

        Dim sysprop As CText.CText.sSysTab
        Dim dr As DataRow
        Dim dc As DataColumn
        Dim value As String
        Dim sets As String = ""
        Dim quote As Boolean
        Dim bool As Boolean

        dr = table.Rows(row)
        dr.EndEdit()

        For Each dc In table.Columns
            Select Case dc.ColumnName
                ' Only these two spellings are skipped, so the timestamp column is never written
                ' even if changed.
                Case "ts", "TS" : Continue For
                Case Else
                    ' DbEqual also returns the current value as text. A column changed to DBNull
                    ' yields "", which SQL4Update writes as NULL.
                    If DbEqual(dr.Item(dc, DataRowVersion.Current), dr.Item(dc, DataRowVersion.Original), value) Then Continue For

                    If Not CText.CText.GetSysTab(table.TableName, dc.ColumnName, sysprop) Then ABEND("FatalError(SQL4TableRowUpdate)")

                    quote = sysprop.quote : bool = (sysprop.xtype = 104)
                    SQL4Update(dc.ColumnName, value, sets, quote, bool)
            End Select
        Next dc

        If sets = "" Then
            SQL4TableRowUpdate = ""
        Else
            SQL4TableRowUpdate = "UPDATE [dbo].[" & table.TableName & "] SET " & sets
        End If
    End Function

    ''' <summary>
    ''' Appends one [column]=value pair to the ByRef sets, for use later with SQL4UpdateFinish.
    ''' </summary>
    Public Shared Sub SQL4TableUpdate(table As String, ByRef utext As CText.CText, column As String, value As String, ByRef sets As String)
        'liefert SQL-UPDATE aus sysproperties, using CTEXT-Formatierungen

        Dim sysprop As CText.CText.sSysTab

        If Not CText.CText.GetSysTab(table, column, sysprop) Then ABEND("FatalError(SQL4TableUpdate)")

        Dim quote As Boolean = sysprop.quote
        Dim bool As Boolean = sysprop.xtype = 104

        SQL4Update(column, value, sets, quote, bool)
    End Sub

    ''' <summary>
    ''' value is "" when current is DBNull, otherwise CStr(current), even when the result is True.
    ''' The cases are: both DBNull gives True; only one DBNull gives False; otherwise the two
    ''' objects are compared with late-bound "=".
    ''' </summary>
    Public Shared Function DbEqual(current As Object, original As Object, Optional ByRef value As String = Nothing) As Boolean
        value = ""

        If IsDBNull(current) AndAlso IsDBNull(original) Then
            Return True
        ElseIf IsDBNull(current) Then
            Return False
        Else
            value = CStr(current)

            If IsDBNull(original) Then
                Return False
            ElseIf current = original Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Like DbEqual, but DBNull and an empty string also count as equal in either direction.
    ''' </summary>
    Public Shared Function EntryEqual(current As Object, original As Object, Optional ByRef value As String = Nothing) As Boolean
        If DbEqual(current, original, value) Then
            Return True
        ElseIf IsDBNull(current) AndAlso CStr(original) = "" Then
            Return True
        ElseIf CStr(current) = "" AndAlso IsDBNull(original) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function BoolEqual(current As Boolean, original As Boolean) As Boolean
        If current AndAlso original Then
            Return True
        ElseIf Not current AndAlso Not original Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same NULL, quote and bool precedence as SQL4Insert, producing comma-separated
    ''' [col]=value pairs.
    ''' </summary>
    Private Shared Sub SQL4Update(column As String, value As String, ByRef sets As String, Optional quote As Boolean = False, Optional bool As Boolean = False)
        'liefert SQL-UPDATE-Teile
        If Len(sets) Then sets &= ","

        sets &= "[" & column & "]="
        If Len(value) = 0 Then sets &= "NULL" Else If quote Then sets &= "'" & Quote39(value) & "'" Else If bool Then sets &= Bool2Byte(value) Else sets &= value
    End Sub

    ''' <summary>
    ''' Each blank-separated word adds a LIKE term. The first word must start the column value and
    ''' later words must start after a space. With key set, each word first goes through uf_TEXTKEY,
    ''' one query per word. Example: "ab cd" gives [c] IS NOT NULL AND [c] LIKE 'ab%' AND [c] LIKE
    ''' '% cd%'.
    ''' </summary>
    Public Shared Function MakeLike(ByRef sqlcs As String, column As String, sql As String, key As Boolean) As String
        'liefert WHERE-Klausel für LIKE-Abfrage
        Dim where As String
        Dim SQL2NET As New ADO2NET.ADO2NET
        Dim i As Int32
        Dim j As Int32
        Dim word As String
        Dim space As String = ""

        where = "[" & column & "] IS NOT NULL"

        'Like-Abfrage pro Blankseparated Wort
        'überzählige Blank's werden ignoriert
        i = 1
        While i <= Len(sql)
            ' j stops at the next blank. When no blank follows, j runs to the end and the rest of
            ' the text becomes the last word.
            For j = 1 To Len(sql)
                If CChar(Mid(sql, i + j - 1, 1)) = " " Then Exit For
            Next j

            ' The taken slice includes the blank, which Trim drops. Moving i by j then skips past
            ' it.
            word = Trim(Mid(sql, i, j))

            If key Then                     'convert text to key
                SQL2NET.Open(sqlcs, "SELECT [dbo].[uf_TEXTKEY]('" & Quote39(word) & "','') AS [TK]")
                SQL2NET.Read()
                word = SQL2NET.GetValueN("TK")
                SQL2NET.Close()
            End If

            ' Words left empty by repeated blanks or by the key conversion add no term.
            If word <> "" Then
                where &= " AND [" & column & "] LIKE '" & space & Quote39(word) & "%'"
                space = "% "
            End If

            i += j
        End While

        MakeLike = where
    End Function

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a '...' literal. Text without a quote
    ''' is returned as it is.
    ''' </summary>
    Public Shared Function Quote39(sql As String) As String
        'liefert Quote-escaped String

        If InStr(1, sql, "'") = 0 Then
            Quote39 = sql
        Else
            Quote39 = ""

            Dim i As Int32
            Dim c As Object

            For i = 1 To Len(sql)
                c = Mid(sql, i, 1)
                Quote39 &= c
                If c = "'"c Then Quote39 &= c
            Next i
        End If
    End Function

    ''' <summary>
    ''' Returns True when no row matching where has an UpdateTime that uf_CompareDT finds different
    ''' from updatetime. Otherwise it returns False and reports that row's UpdateUser. The date is
    ''' turned into text by implicit conversion, and Finally closes the reader even on error.
    ''' </summary>
    Public Shared Function CheckLastUpdate(ByRef sqlcs As String, table As String, where As String, ByRef updatetime As Date, ByRef updateuser As String) As Boolean
        'Abfrage, ob in der DB neuerer Satz

        Dim SQL2NET As New ADO2NET.ADO2NET

        Try
            SQL2NET.Open(sqlcs, "SELECT [UpdateUser] FROM [dbo].[" & table & "] WHERE " & where & " AND [dbo].[uf_CompareDT]([UpdateTime],CAST('" & updatetime & "' AS DATETIME))<>0")

            CheckLastUpdate = Not SQL2NET.Read

            If Not CheckLastUpdate Then
                updateuser = SQL2NET.GetValueN("UpdateUser")
            End If
        Finally
            SQL2NET.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one ID with a separate query, then passes the ByRef sql, the NEWIDS text and the ID
    ''' to Substitute. It returns the ID to the caller.
    ''' </summary>
    Public Shared Function GetNEWIDS(ByRef sql As String, ByRef sqlcs As String) As String
        'Bei NewIDs die ID holen und im Result einsetzen

        Dim SQL2NET As New ADO2NET.ADO2NET

        SQL2NET.Open(sqlcs, "SELECT [dbo].[uf_NEWIDS]() AS [ID]")
        SQL2NET.Read()
        GetNEWIDS = SQL2NET.GetValueN("ID")
        SQL2NET.Close()

        Substitute(sql, NEWIDS, GetNEWIDS)
    End Function
End Class
