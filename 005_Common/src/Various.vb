''' <summary>
''' Shared helpers for string trimming and padding, null substitution, field splitting, date and
''' number conversion, and locating and opening language-specific PDF documents. The date path is
''' the most involved one. IsDateTime pulls fields out of the input with ItemS and assigns them by a
''' letter pattern. It then fills gaps through YearMonthDays when asked, and rebuilds the text with
''' DateValue, TimeValue, LSTR and RSTR. GetUserPDF picks a language variant of a document, and
''' GetTAB reads the .tab file that sits beside the returned path; when the required file is
''' missing, GetUserPDF ends the process through ABEND. The only shared state is the NEWLINE field.
''' </summary>
Public Class Various

    ''' <summary>
    ''' ABEND uses this to put the error description on its own line below the message.
    ''' </summary>
    Public Shared NEWLINE As String = Environment.NewLine

    Public Shared Function NZ(test As Object, substitute As Object) As Object
        ' test-variable auf Nothing oder DBNull prüfen
        ' falls test Nothing oder DBNull ist, substitute ausgeben
        If test Is Nothing Then
            Return substitute
        Else
            ' DBNull.Value is treated like Nothing, so NZ(DBNull.Value, 0) gives 0, while NZ("",
            ' 0) keeps the empty string.
            If IsDBNull(test) Then
                Return substitute
            Else
                Return test
            End If
        End If
    End Function

    ' eine Zeichenkette wird von LINKS auf LENGTH gekürzt
    Public Shared Function LSTR(str As String, length As Integer) As String

        ' wenn eine Stringlänge kleiner als 1 angefordert wird, bleibt ein Leerstring übrig
        If length < 1 Then
            Return ""
        Else
            ' Left returns the whole string when length exceeds it, and Nothing becomes "", so
            ' LSTR("abcdef", 3) is "abc" and LSTR("ab", 5) is "ab".
            Return Left(NZ(str, ""), length)
        End If

    End Function

    ' eine Zeichenkette wird von rechts auf LENGTH gekürzt
    Public Shared Function RSTR(str As String, length As Integer) As String

        ' wenn eine Stringlänge kleiner als 1 angefordert wird, bleibt ein Leerstring übrig
        If length < 1 Then
            Return ""
        Else
            ' Mirrors LSTR from the right end: RSTR("abcdef", 3) is "def".
            Return Right(NZ(str, ""), length)
        End If

    End Function

    ' ABEND beendet das Programm ohne Rücksicht auf irgendwelche noch offenen Prozesse/Transaktionen etc
    ' bevor ABEND aufgeruden wird, müssen im aufrufenden Programm normale Abschlüsse erfolgt sein
    Public Shared Sub ABEND(ByVal msg As String)
        If Not msg = "" Then
            ' Err.Description is the text of the last Visual Basic runtime error and may be empty;
            ' an empty msg skips the box and goes straight to the kill.
            MsgBox(msg & NEWLINE & Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
        End If
        ' Kill stops the process outside the normal shutdown path, so no Finally block and no code
        ' after this call ever runs.
        Process.GetCurrentProcess.Kill()
    End Sub

    Public Shared Function DT19(dt As Object) As String
        ' Each part is padded to two digits except the year, so day 5, month 3 and 7:08:09 give
        ' "05.03." followed by the year and " 07:08:09"; dt must convert to Date or CType throws.
        DT19 = LZ(2, Day(CType(dt, Date))) & "." & LZ(2, Month(CType(dt, Date))) & "." & CStr(Year(CType(dt, Date))) & " " & LZ(2, Hour(CType(dt, Date))) & ":" & LZ(2, Minute(CType(dt, Date))) & ":" & LZ(2, Second(CType(dt, Date)))
    End Function

    Public Shared Function DTL(dt As String, l As Short) As String
        ' Applied to a DT19 string, l = 10 keeps only the dd.MM.yyyy part.
        DTL = LSTR(dt, l)
    End Function

    Public Shared Function LZ(fill As Byte, nr As Integer) As String
        ' Die Zahl nr auf fill Stellen auffüllen
        Dim str As String
        str = CStr(nr)
        ' Pads only while the text is shorter than fill, so LZ(2, 7) is "07" and LZ(2, 123) stays
        ' "123".
        Do While Len(str) < fill
            str = "0" & str
        Loop
        Return str
    End Function

    ''' <summary>
    ''' Items are appended to itemAL without clearing it first; line and separator are ByRef but are
    ''' left unchanged.
    ''' </summary>
    Public Shared Sub Line2ItemAL(ByRef itemAL As ArrayList, ByRef line As String, ByRef separator As String)
        ' eine Textzeile wird in einen ArrayList zerlegt, so wie der SQLServer dies beim Export/Import macht
        Dim item As String
        Dim i As Integer
        Dim spos As Integer = 1
        Dim splen As Integer = Len(separator)
        Do
            ' Compare 0 is binary, so the separator matches case-sensitively. With ";", the line
            ' "a; b;;c;" yields "a", "b", "", "c", "": adjacent separators and a trailing
            ' separator each give an empty item. An empty line yields one empty item.
            i = InStr(spos, line, separator, 0)
            If i = 0 Then
                item = Mid(line, spos, Len(line) + 1 - spos)
            Else
                item = Mid(line, spos, i - spos)
            End If
            itemAL.Add(Trim(item))
            spos = i + splen
        Loop Until i = 0
    End Sub

    Public Shared Function GetFormID(ByRef name As String) As Integer
        Dim j As Integer
        Dim id As String = ""
        Dim ch As Char

        ' Digits are collected from the end backwards and the scan stops at the first non-digit,
        ' so only the trailing run counts: "frm2Order12" gives 12.
        For j = Len(name) To 1 Step -1
            ch = CChar(Mid(name, j, 1))
            Select Case ch
                Case "0"c To "9"c
                    id = ch & id
                Case Else
                    Exit For
            End Select
        Next
        ' The leading "0" makes a name with no trailing digits, or an empty name, give 0; more
        ' digits than an Integer holds make CInt throw OverflowException.
        id = "0" & id
        GetFormID = CInt(id)
    End Function

    ''' <summary>
    ''' Returns through output the item-th field of input, where fields are split at any single
    ''' character of token; adjacent separators make empty fields and trailing blanks are ignored.
    ''' </summary>
    Public Shared Function ItemS(ByRef output As String, ByRef input As String, token As String, ByRef item As Integer) As Boolean
        ' Token ist eine Zeichenfolge, aus der th Separator ausgewählt werden sollen
        ' Die Funktion geben TRUE zurück, wenn item den Wert des Zählers erreicht hat
        Dim line_len As Integer
        Dim TOKEN_FOUND As Boolean = True
        Dim j As Integer
        Dim c_item As Integer

        output = ""
        line_len = Len(RTrim(input))
        c_item = 1
        For j = 1 To line_len
            ' A separator closes the current field: if it is the wanted one, the function returns
            ' at once with output intact; otherwise output is reset and the counter moves on.
            If InStr(1, token, Mid(input, j, 1), 0) Then
                Select Case c_item = item
                    Case True
                        If TOKEN_FOUND Then
                            Return True
                        Else
                            Continue For
                        End If
                    Case Else
                        output = ""
                        c_item = c_item + 1
                End Select
            Else
                output = output & Mid(input, j, 1)
            End If
        Next
        ' Reached when no separator follows the last field, which is True only if that field is
        ' the wanted one. On False, output still holds the last field. With ".: " on "7.3 9", item
        ' 2 returns "3" at the space, item 3 returns "9" here, item 4 returns False with "9", and
        ' an item below 1 never matches.
        Return c_item = item
    End Function

    ''' <summary>
    ''' dateType names each input field by a letter (D, M, Y, H, M, S, in any case). completeType 1
    ''' fills missing parts with the earliest value, 2 with the latest, and any other value fills
    ''' nothing. The function returns False with output "" on empty input, on more fields than
    ''' letters or than six, or on any conversion error.
    ''' </summary>
    Public Shared Function IsDateTime(input As String, ByRef output As String, ByRef dateType As String, ByRef completeType As Byte) As Boolean
        Dim dt, item(6) As String
        Dim date_time(2, 3) As String ' dime für den zukünftigen automatischen aufruf zumindest von date time 3(2)3
        ' die eine erste Dimension gibt an, ob die folgende Dimension Datum(1) oder Zeit(2) repräsentiert
        ' die zweite Dimension enthält das Jahr (1,3), den Monat (1,2), den Tag(1,1) und die Stunde(2,1), Minute (2,2) und Sekunde (2,3)
        Dim i, ii As Integer
        Dim str As String

        input = Trim(input)
        If input = "" Then
            Return False
        End If

        Try
            output = ""
            i = 1
            ' ItemS is True for indexes 1 up to the field count, so each field lands in item(i)
            ' until the first index past the end; fields not present stay Nothing and compare
            ' equal to "".
            Do While ItemS(dt, input, ".: ", i)
                If i > Len(dateType) Then ' nicht mehr Einträge feststellen als eingegeben bzw. gewünscht
                    Exit Function
                End If
                If i > UBound(item) Then ' nicht mehr Einträge feststellen als möglich
                    Exit Function
                End If
                item(i) = dt
                i = i + 1
            Loop
            If i - 1 > Len(dateType) Then
                Exit Function
            End If
            For ii = 1 To Len(dateType)
                Select Case UCase(Mid(dateType, ii, 1))
                    Case "D"
                        date_time(1, 1) = item(ii)
                    Case "M"
                        ' An M met after the hour is set fills the minutes; otherwise only the
                        ' first M fills the month, and any further M is dropped.
                        If date_time(2, 1) <> "" Then
                            date_time(2, 2) = item(ii)
                        ElseIf date_time(1, 2) = "" Then
                            date_time(1, 2) = item(ii)
                        End If
                    Case "Y"
                        date_time(1, 3) = item(ii)
                    Case "H"
                        date_time(2, 1) = item(ii)
                    Case "S"
                        date_time(2, 3) = item(ii)
                End Select
            Next

            ' behandlung zweistellige Jahreszahl
            ii = 1
            ' Shifts fields so that the last date field given becomes the year: with "DMY" and
            ' input "3.24", the day empties, the month becomes 3 and the year 24. There are at
            ' most two shifts, so a time-only input leaves the year empty.
            Do While date_time(1, 3) = "" And ii < 3
                date_time(1, 3) = date_time(1, 2)
                date_time(1, 2) = date_time(1, 1)
                date_time(1, 1) = ""
                ii = ii + 1
            Loop
            If date_time(1, 3) <> "" Then
                ' DateValue parses under the current culture, so a two-digit year is expanded by
                ' that culture's calendar and a four-digit year passes through unchanged.
                date_time(1, 3) = CStr(Year(DateValue("01.01." & date_time(1, 3))))
            End If

            ' Ergänzung Datum bzw Zeit (unvollständige Datumseingabe
            Select Case completeType
                Case 1 ' bis Monat bzw. bis Stunden
                    For ii = 1 To Len(dateType)
                        Select Case UCase(Mid(dateType, ii, 1))
                            Case "D"
                                If date_time(1, 1) = "" Then
                                    date_time(1, 1) = "01"
                                End If
                            Case "H"
                                If date_time(2, 1) = "" Then
                                    date_time(2, 1) = "00"
                                End If
                            Case "M"
                                ' Month and minute are supplied only when the larger unit (year or
                                ' hour) is present, so a missing year still yields no date part.
                                If date_time(1, 3) <> "" AndAlso date_time(1, 2) = "" Then
                                    date_time(1, 2) = "01"
                                End If
                                If date_time(2, 1) <> "" AndAlso date_time(2, 2) = "" Then
                                    date_time(2, 2) = "00"
                                End If
                            Case "S"
                                If date_time(2, 3) = "" Then
                                    date_time(2, 3) = "00"
                                End If
                        End Select
                    Next
                Case 2 ' bis Ende Monat bzw. bis 23:59:59
                    For ii = 1 To Len(dateType)
                        Select Case UCase(Mid(dateType, ii, 1))
                            Case "D"
                                If date_time(1, 1) = "" Then
                                    ' The "?" marker is replaced after this loop by the real last
                                    ' day, once month and year are known.
                                    date_time(1, 1) = "?"
                                End If
                            Case "H"
                                If date_time(2, 1) = "" Then
                                    date_time(2, 1) = "23"
                                    date_time(2, 2) = "59"
                                    date_time(2, 3) = "59"
                                End If
                            Case "M"
                                If date_time(1, 3) <> "" AndAlso date_time(1, 2) = "" Then
                                    date_time(1, 2) = "12"
                                End If
                                If date_time(2, 1) <> "" AndAlso date_time(2, 2) = "" Then
                                    date_time(2, 2) = "59"
                                    date_time(2, 3) = "59"
                                End If
                            Case "S"
                                If date_time(2, 3) = "" Then
                                    date_time(2, 3) = "59"
                                End If
                        End Select
                    Next
                    If date_time(1, 1) = "?" Then
                        Dim ymd As YearMonthDays
                        ymd = New YearMonthDays()
                        ' Month 2 of a leap year gives 29; an empty month makes CByte throw, and
                        ' the Catch turns that into False.
                        date_time(1, 1) = CStr(ymd.GetMonthDays(CByte(date_time(1, 2)), CInt(date_time(1, 3))))
                    End If
            End Select

            ' nun werden alle Teilzeiten kompakt angeordnet
            dt = ""
            ' Impossible combinations, such as day 31 in a 30-day month, throw in DateValue and
            ' make the function return False.
            If date_time(1, 3) <> "" Then
                ' nun muss nur mehr Datum und Zeit zusammengeführt werden
                dt = date_time(1, 3) ' JAHR
                If date_time(1, 1) <> "" Then
                    dt = CStr(DateValue(date_time(1, 1) & "." & date_time(1, 2) & "." & dt)) ' hier braucht es DateValue
                Else
                    If date_time(1, 2) <> "" Then
                        ' Only month and year are wanted, so the first of the month is parsed and
                        ' the last seven characters are kept, which is "MM.yyyy" when the short
                        ' date is shaped dd.MM.yyyy.
                        dt = RSTR(CStr(DateValue("01." & date_time(1, 2) & "." & dt)), 7) ' hier braucht es DateValue
                    End If
                End If
            End If
            If date_time(2, 3) <> "" Then
                str = CStr(TimeValue(date_time(2, 1) & ":" & date_time(2, 2) & ":" & date_time(2, 3))) ' hier braucht es TimeValue
            Else
                If date_time(2, 2) <> "" Then
                    ' The 5- and 2-character slices keep "HH:mm" and "HH" from a time string
                    ' shaped HH:mm:ss.
                    str = LSTR(CStr(TimeValue(date_time(2, 1) & ":" & date_time(2, 2) & ":00")), 5) ' hier braucht es TimeValue
                Else
                    If date_time(2, 1) <> "" Then
                        str = LSTR(CStr(TimeValue(date_time(2, 1) & ":00:00")), 2) ' hier braucht es TimeValue
                    End If
                End If
            End If
            ' With no time part, str stays Nothing and Trim drops the lone space; with no year,
            ' only the time remains.
            output = Trim(dt & " " & str)

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Shared Function Text2Long(text As String, abs As Boolean) As Long
        ' IsNumeric and CLng follow the current culture. Fractions round to even, so "2.5" gives
        ' 2. A numeric value outside the Long range makes CLng throw. With abs, "-12" gives 12.
        If Not IsNumeric(text) Then
            Return 0
        Else
            Text2Long = CLng(text)
            If abs Then
                Text2Long = Math.Abs(Text2Long)
            End If
        End If
    End Function

    Public Shared Function Concat(separator As String, ByVal ParamArray text As String()) As String
        Dim i As Integer
        For i = LBound(text) To UBound(text)
            ' Nothing and empty items are skipped, so Concat("-", "a", "", Nothing, "b") gives
            ' "a-b".
            If NZ(text(i), "") <> "" Then
                ' Concat starts as Nothing, so a separator is added only after something has been
                ' kept; if every item is empty, the result stays Nothing rather than "".
                If Concat IsNot Nothing Then
                    Concat = Concat & separator
                End If
                Concat = Concat & text(i)
            End If
        Next
    End Function

    Public Shared Sub Substitute(ByRef str As String, comp As String, subst As String)
        ' Every occurrence is replaced in the caller's variable; a Nothing str throws
        ' NullReferenceException and an empty comp throws ArgumentException.
        str = str.Replace(comp, subst)
    End Sub

    Public Shared Function SQLDT(dt As String) As String
        ' Parts are unpadded and month-first: day 5, month 3 and 7:08:09 give "3/5/" followed by
        ' the year and " 7:8:9". dt is parsed under the current culture, and a non-date string
        ' throws.
        SQLDT = CStr(DatePart(DateInterval.Month, CType(dt, Date))) & "/" & CStr(DatePart(DateInterval.Day, CType(dt, Date))) & "/" & CStr(DatePart(DateInterval.Year, CType(dt, Date))) & " " & CStr(DatePart(DateInterval.Hour, CType(dt, Date))) & ":" & CStr(DatePart(DateInterval.Minute, CType(dt, Date))) & ":" & CStr(DatePart(DateInterval.Second, CType(dt, Date)))
    End Function

    Public Shared Function CurrentDT(sqlcs As String) As Object
        Dim ado As New ADO2NET.ADO2NET()
        ' The timestamp comes from the view over connection sqlcs, not the local clock; Open,
        ' Read, GetValueI and Close run in that order.
        ado.Open(sqlcs, "SELECT [DateTime] FROM [dbo].[v_CurrentDT]")
        ado.Read()
        CurrentDT = ado.GetValueI(0)
        ado.Close()
    End Function

    Public Shared Function GetUserPDF(dbdoc As String, dblang As Char, userlang As Char) As String
        Dim userLanguages As String
        Dim pdf As String
        Dim languages As String()

        ' Dir returns only the bare file name, or "" if none matches; the database-language copy
        ' is required, and without it ABEND ends the process.
        pdf = Dir(dbdoc & "." & CStr(dblang) & ".pdf", FileAttribute.Normal)
        If pdf = "" Then
            ABEND("PDF according to DBDOC= not available")
        End If

        ' Candidates are tried in the order userlang, e, f, g, i. The first that exists wins, and
        ' its full path is rebuilt from dbdoc because Dir gives back only the name. If none
        ' exists, the result is "".
        userLanguages = userlang & ",e,f,g,i"
        languages = userLanguages.Split(","c)
        For Each lang As String In languages
            pdf = Dir(dbdoc & "." & lang & ".pdf", FileAttribute.Normal)
            If pdf <> "" Then
                pdf = dbdoc & "." & lang & ".pdf"
                Exit For
            End If
        Next
        Return pdf
    End Function

    Public Shared Function GetTAB(pdf As String) As String
        Try
            ' Swaps the last three characters of the path, so "doc.e.pdf" becomes "doc.e.tab", and
            ' reads its first line as UTF-8. A missing file or a path shorter than three
            ' characters gives ""; an empty file gives Nothing.
            Using sRead As New System.IO.StreamReader(pdf.Substring(0, pdf.Length - 3) & "tab", System.Text.Encoding.UTF8)
                GetTAB = sRead.ReadLine()
            End Using
        Catch ex As Exception
            GetTAB = ""
        End Try
    End Function

    ''' <summary>
    ''' The date that text "yyyy-MM-dd" holds, as "dd.MM.yyyy".
    ''' </summary>
    Public Shared Function ND10(text As String) As String
        ' Positions are fixed (characters 9–10 day, 6–7 month, 1–4 year) and nothing is parsed or
        ' validated, so other layouts are rearranged character by character.
        Return Mid(text, 9, 2) & "." & Mid(text, 6, 2) & "." & LSTR(text, 4)
    End Function

    Public Shared Function CD10(dt As Date) As String
        ' Produces the yyyy-MM-dd layout that ND10 reads back.
        Return Format(dt, "yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Opens the help document file &amp; ".pdf" with the system's viewer.
    ''' </summary>
    Public Shared Sub Help(file As String)
        Try
            Process.Start(file & ".pdf")
        Catch ex As ComponentModel.Win32Exception
            ' Mono no longer hands a document to the desktop's opener itself.
            Process.Start("xdg-open", """" & file.Replace("\"c, IO.Path.DirectorySeparatorChar) & ".pdf""")
        End Try
    End Sub

End Class
