Public Class File
    Public Shared Function IsPath(path As String) As Boolean
        Return IO.Directory.Exists(path)
    End Function

    ''' <summary>
    ''' The path less its last levels parts, ending with one separator: CutPath(1, "a\b\c") = "a\b" and a separator.
    ''' </summary>
    Public Shared Function CutPath(levels As Integer, path As String) As String
        path = path.TrimEnd("\"c, "/"c)
        For i As Integer = 1 To levels
            path = path.Substring(0, Math.Max(path.LastIndexOfAny({"\"c, "/"c}), 0))
        Next
        Return path & IO.Path.DirectorySeparatorChar
    End Function
End Class
