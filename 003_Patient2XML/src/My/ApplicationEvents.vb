Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The licence check runs before Form1 opens; without a valid licence it ends the process.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Version.CheckLicense()
        End Sub
    End Class
End Namespace
