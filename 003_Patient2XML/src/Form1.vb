''' <summary>
''' Windows form whose Start button exports the patient whose number is typed into PID, and whose
''' BPDF button opens the help file stored beside the executable.
''' </summary>
Public Class Form1

    Private Sub Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Start.Click
        patient2xml.Run(Me, PID.Text)
    End Sub

    Private Sub BPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BPDF.Click
        Common.Various.Help(System.Windows.Forms.Application.StartupPath & "\" & System.Windows.Forms.Application.ProductName)
    End Sub
End Class
