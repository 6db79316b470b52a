''' <summary>
''' Stand-in for the licence verification library that LicenseCheck calls. It knows no key and no
''' algorithm and refuses every licence.
''' </summary>
Public Class Password
    Public Shared Function PWD4Test(ByRef info As String, ByRef thumb As String) As Boolean
        Return False
    End Function
End Class
