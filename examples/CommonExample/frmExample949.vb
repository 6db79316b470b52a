''' <summary>
''' A calling program of Common: texts from the practice database through CText, the form translated by
''' UserLanguage, a Phone combo, help on F1 through FormHelp and a message through MsgHandler101.
''' Its texts are in CommonExample.sql.
''' </summary>
Public Class frmExample949
    Inherits Form

    Private utext As CText.CText
    Private frmhdl As FormHandler
    Private msghdl As MsgHandler101
    Private tip As New ToolTip
    Private phone As New Phone With {.Location = New Point(12, 36), .Width = 300, .Name = "phone"}
    Private WithEvents btnSave As New Button With {.Location = New Point(12, 72), .Width = 120, .Name = "btnSave", .Text = "Save"}
    Private lblPhone As New Label With {.Location = New Point(12, 12), .AutoSize = True, .Name = "lblPhone", .Text = "Phone"}
    ''' <summary>
    ''' Numbers separated by semicolons, with one entry empty; Phone.Load fills the combo from it,
    ''' and Unload writes the entries back into this variable.
    ''' </summary>
    Private numbers As Object = "044 123 45 67;;079 765 43 21"

    Public Shared Sub Main()
        Application.Run(New frmExample949)
    End Sub

    Public Sub New()
        ' Same default port as the tests, overridable through SQLSERVER_PORT.
        Dim port As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330")
        Dim cs As String = "Data Source=127.0.0.1," & port & ";Initial Catalog=medfasop;User ID=sa;Password=sa"
        utext = New CText.CText(cs)
        frmhdl = New FormHandler(utext, IO.Path.Combine(IO.Path.GetTempPath(), "CommonExample.pos"))
        msghdl = New MsgHandler101(frmhdl, "", utext)
        Name = "frmExample949" : Text = "Example" : Tag = DateAndTime.Timer
        ClientSize = New Size(330, 110)
        Controls.AddRange({lblPhone, phone, btnSave})
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Runs in OnLoad, after the constructor has named and added the controls that UserLanguage
        ' translates.
        UserLanguage(Me, tip)
        phone.Load(utext, numbers)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.F1 Then frmhdl.fhlp.Help(Me)
        MyBase.OnKeyDown(e)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        phone.Unload(numbers)
        ' Message 9490 from the texts, with the numbers as Phone returned them as its parameter.
        msghdl.Show101(9490, "", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, CStr(numbers))
    End Sub
End Class
