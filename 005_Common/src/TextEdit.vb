Imports System.Text
Imports System.Windows.Forms
Imports Common.Various

Public Class TextEdit

    ''' <summary>
    ''' Set by the constructor to the user temp directory plus progname.userid, and shared by every
    ''' instance.
    ''' </summary>
    Private Shared temp As String

    Public Sub New(usertemp As String, progname As String, userid As String)
        temp = File.CutPath(0, usertemp) & progname & "." & userid
    End Sub

    ''' <summary>
    ''' First deletes earlier edit files of this base, ignoring errors. It then names a new file
    ''' from the seconds since midnight, e.g. ….ED.3600.5.R200.txt, with the decimal separator
    ''' following the current culture.
    ''' </summary>
    Public Shared Function GetTemp(read As Boolean, size As Int16) As String
        Try
            Kill(temp & ".ED.*.txt")
        Catch ex As Exception
        End Try

        Return temp & ".ED." & DateAndTime.Timer & If(read, ".R" & size, ".W" & size) & ".txt"
    End Function

    ''' <summary>
    ''' Writes dbtext to a UTF-8 file, runs the editor and waits, then reads the file back only if
    ''' its timestamp changed. It returns True only in that case, so read mode always returns False.
    ''' frm1.Tag counts running edits and is decremented in Finally.
    ''' </summary>
    Public Function Run(ByRef frm1 As Form, ByRef msghdl As MsgHandler101, Editor As String, ByRef dbtext As Object, read As Boolean, size As Int16, Optional temp As String = "") As Boolean
        Dim utf8n As System.Text.Encoding = System.Text.Encoding.UTF8
        Dim attr As Object
        Dim pos As Int32
        Dim args As String = ""
        Dim lensf As Int32
        Dim SW As System.IO.StreamWriter

        Run = False

        Try
            frm1.Tag += 1
            If temp = "" Then temp = GetTemp(read, size)

            SW = New System.IO.StreamWriter(temp, False, utf8n)
            SW.Write(NZ(dbtext, ""))
            SW.Close()
            If read Then SetAttr(temp, FileAttribute.ReadOnly)

            ' Text after ".EXE" becomes leading arguments. For example, "C:\ed.exe -n" gives
            ' editor C:\ed.exe and args "-n ".
            pos = UCase(Editor).IndexOf(".EXE")
            If pos > 0 Then
                pos += 4
                args = LTrim(RSTR(Editor, Len(Editor) - pos)) & " "
                Editor = RTrim(LSTR(Editor, pos))
            End If

            ' This timestamp from before the first edit is what every later pass compares against.
            attr = FileDateTime(temp)

            Do
                ' Quoted, a path with spaces reaches the editor as one argument.
                With Diagnostics.Process.Start(Editor, args & """" & temp & """")
                    .WaitForExit()
                End With

                If read Then SetAttr(temp, FileAttribute.Normal)

                If read Or attr = FileDateTime(temp) Then
                    Kill(temp)
                    Return False
                End If

                lensf = FileLen(temp)                           'sysproperty cd.max.description

                ' The limit counts file bytes, including the UTF-8 byte-order mark. Yes reopens
                ' the editor; No accepts the text even though it is too long.
                If lensf <= size Then Exit Do
                If msghdl.Show101(1166, "Text um &1 Byte zu lang. Wollen Sie den Text überarbeiten?", MsgBoxStyle.YesNo, lensf - size) = MsgBoxResult.No Then Exit Do
                lensf = size
            Loop
            Using SR As New IO.StreamReader(temp, utf8n)
                dbtext = SR.ReadToEnd
            End Using

            Return True

        Catch ex As Exception
            ' Any failure shows message 1140 and returns False.
            msghdl.Show101(1140, "Fehler bei Textverarbeitung", MsgBoxStyle.Information)

            Return False
        Finally
            frm1.Tag -= 1
        End Try

    End Function

End Class
