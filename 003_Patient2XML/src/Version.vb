' Module state: the version and user fields stay unset until CheckLicense fills them.
Imports LicenseCheck.LicenseCheck
Imports System.Windows.Forms

Module Version
    Public SOFTWAREVERSION As String
    Public USERID As String
    Public Program As String = Application.ProductName

    Sub CheckLicense()
        SOFTWAREVERSION = New LicenseCheck.LicenseCheck().CheckServer(1, "")
        USERID = GetUserName()
    End Sub
End Module
