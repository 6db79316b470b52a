''' <summary>
''' A ComboBox that raises no SelectedIndexChanged while Locked, so that items can be selected in
''' code (as SetDropDownWidth does to measure them) without the handlers running.
''' </summary>
Public Class ECB
    Inherits System.Windows.Forms.ComboBox

    Public Locked As Boolean

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        If Not Locked Then MyBase.OnSelectedIndexChanged(e)
    End Sub
End Class
