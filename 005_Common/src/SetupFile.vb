Imports BTree1
Imports Common.Various

''' <summary>
''' Holds the parameter=value lines of a text file in tParam. Init must run first; ChangeFile
''' rewrites the whole file from the table.
''' </summary>
Public Class SetupFile

    ''' <summary>
    ''' Compare upper-cases both names, so Find matches parameters case-insensitively. Apply writes
    ''' one line to the shared fileNr during tParam.Apply.
    ''' </summary>
    Private Class cParamEle : Inherits Data
        Public parameter As String
        Public value As String

        Public Overrides Function Compare(ByRef d As Data) As Int16
            Return CShort(String.Compare(UCase(parameter), UCase(CType(d, cParamEle).parameter)))
        End Function
        Public Overrides Sub Apply(Optional ByRef handle As Object = Nothing)
            PrintLine(fileNr, parameter & "=" & value)
        End Sub
    End Class

    Public fullpath As String
    Private tParam As New Table

    ''' <summary>
    ''' Shared by all instances. Apply depends on it naming the file that ChangeFile has just
    ''' opened.
    ''' </summary>
    Private Shared fileNr As Int32

    Public Sub Init(file As String)
        Dim line As String
        Dim pos As Int32
        Dim param As cParamEle

        fullpath = file

        Try
            fileNr = FreeFile()
            FileOpen(fileNr, file, OpenMode.Input)

            While Not EOF(fileNr)
                line = Trim(LineInput(fileNr))
                ' Splits at the first "=", so "Path = C:\a=b" gives Path and C:\a=b. Lines without
                ' "=" are not kept, and a later ChangeFile does not write them back.
                pos = InStr(line, "=")
                If pos Then
                    param = New cParamEle
                    param.parameter = Trim(LSTR(line, pos - 1))
                    param.value = Trim(RSTR(line, Len(line) - pos))
                    tParam.Add(param)
                End If
            End While

            FileClose(fileNr)

        Catch ex As Exception
            ' Any failure, including a missing file, ends in ABEND.
            Common.Various.ABEND("FatalError(SetupFile.New) File=" & file)
        End Try
    End Sub

    Public Sub ChangeFile(param As String, value As String)
        Dim p As New cParamEle
        Dim q As cParamEle

        ' The name is upper-cased, so a changed or added parameter is written back in capitals.
        p.parameter = UCase(Trim(param))
        q = CType(tParam.Find(p, "="), cParamEle)
        If q Is Nothing Then
            q = New cParamEle
            q.parameter = p.parameter
            q.value = Trim(value)
            tParam.Add(q)
        Else
            q = New cParamEle
            q.parameter = p.parameter
            q.value = Trim(value)
            tParam.Replace(q)
        End If
        ' Output mode truncates the file, which is then rebuilt line by line from every table
        ' entry.
        FileOpen(fileNr, fullpath, OpenMode.Output)
        tParam.Apply()
        FileClose(fileNr)
    End Sub

    ''' <summary>
    ''' Lookup ignores case. A missing parameter gives False and an empty value.
    ''' </summary>
    Public Function GetValue(param As String, ByRef value As String) As Boolean
        Dim setup As New cParamEle

        setup.parameter = Trim(param)
        setup = CType(tParam.Find(setup, "="), cParamEle)
        If setup Is Nothing Then
            value = ""
            Return False
        Else
            value = setup.value
            Return True
        End If
    End Function

    ''' <summary>
    ''' Repeats an input box until the value is accepted or the user gives up. An empty input,
    ''' including Cancel, or an unchanged value leaves without writing. A rejected value shows
    ''' Check's message with Retry/Cancel. The parameter must already exist, or ABEND is called.
    ''' </summary>
    Public Sub ChangeValue(param As String)
        Dim setup As New cParamEle
        Dim input As String
        Dim message As String

        setup.parameter = Trim(param)
        Dim o As cParamEle = CType(tParam.Find(setup, "="), cParamEle)
        If o Is Nothing Then ABEND("FatalError(SetupFile.Change) Parameter=" & param)

        Do
            input = InputBox("Value", setup.parameter, o.value)
            If input = "" Then Exit Do
            If (String.Compare(input, o.value) = 0) Then Exit Do
            If Check(param, input, message) Then
                ChangeFile(setup.parameter, input)
                Exit Sub
            End If
            If MsgBox(message, MsgBoxStyle.RetryCancel Or MsgBoxStyle.MsgBoxSetForeground, param) = MsgBoxResult.Cancel Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' The base accepts any value. Overrides can reject a value and set message for the retry box.
    ''' </summary>
    Public Overridable Function Check(param As String, value As String, ByRef message As String) As Boolean
        Return True
    End Function
End Class
