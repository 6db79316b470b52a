''' <summary>
''' Shows a help window with a title and text, registers it with the given FormHandler against the
''' owning form, and displays it from the constructor. Its Tag holds the Timer value at creation. On
''' load it stays on top and takes its stored position from frmhdl.fpos, and it saves that position
''' again when closing.
''' </summary>
Public Class Help102
    Private exfrm As Form
    Private frmhdl As FormHandler

    Public Sub New(ByVal exfrm As Form, ByVal Title As String, ByVal HelpText As String, ByVal frmhdl As FormHandler)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.Tag = Microsoft.VisualBasic.DateAndTime.Timer

        Me.exfrm = exfrm
        Me.frmhdl = frmhdl
        frmhdl.Add(Me, exfrm)
        Me.Text = Title
        Me.txtBox.Text = HelpText
        Me.txtBox.SelectionLength = 0
        Me.Show()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Me.TopMost = True

        frmhdl.fpos.MovePosition(Me)
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        frmhdl.fpos.SavePosition(Me)

        MyBase.OnClosing(e)
    End Sub

End Class
