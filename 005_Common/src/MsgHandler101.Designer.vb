Partial Class MsgHandler101
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Critical As System.Windows.Forms.PictureBox
    Friend WithEvents Exclamation As System.Windows.Forms.PictureBox
    Friend WithEvents Information As System.Windows.Forms.PictureBox
    Friend WithEvents Question As System.Windows.Forms.PictureBox
    Friend WithEvents Message As System.Windows.Forms.TextBox
    Friend WithEvents Button4 As System.Windows.Forms.Button

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MsgHandler101))
        Me.Message = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.Critical = New System.Windows.Forms.PictureBox
        Me.Exclamation = New System.Windows.Forms.PictureBox
        Me.Information = New System.Windows.Forms.PictureBox
        Me.Question = New System.Windows.Forms.PictureBox
        Me.Button4 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Message
        '
        Me.Message.BackColor = System.Drawing.SystemColors.Info
        Me.Message.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Message.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.Message.Location = New System.Drawing.Point(48, 0)
        Me.Message.MaxLength = 4000
        Me.Message.Multiline = True
        Me.Message.Name = "Message"
        Me.Message.ReadOnly = True
        Me.Message.Size = New System.Drawing.Size(368, 254)
        Me.Message.TabIndex = 4
        Me.Message.Tag = ""
        Me.Message.Text = ""
        '
        'Button1
        '
        Me.Button1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.BackColor = System.Drawing.Color.LightBlue
        Me.Button1.Location = New System.Drawing.Point(48, 224)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(80, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Visible = False
        '
        'Button2
        '
        Me.Button2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button2.BackColor = System.Drawing.Color.LightBlue
        Me.Button2.Location = New System.Drawing.Point(136, 224)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(80, 23)
        Me.Button2.TabIndex = 1
        Me.Button2.Visible = False
        '
        'Button3
        '
        Me.Button3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button3.BackColor = System.Drawing.Color.LightBlue
        Me.Button3.Location = New System.Drawing.Point(224, 224)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(80, 23)
        Me.Button3.TabIndex = 2
        Me.Button3.Visible = False
        '
        'Critical
        '
        Me.Critical.Dock = System.Windows.Forms.DockStyle.Left
        Me.Critical.Enabled = False
        Me.Critical.Image = CType(resources.GetObject("Critical.Image"), System.Drawing.Image)
        Me.Critical.Location = New System.Drawing.Point(0, 0)
        Me.Critical.Name = "Critical"
        Me.Critical.Size = New System.Drawing.Size(34, 34)
        Me.Critical.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.Critical.TabIndex = 4
        Me.Critical.TabStop = False
        Me.Critical.Visible = False
        '
        'Exclamation
        '
        Me.Exclamation.Dock = System.Windows.Forms.DockStyle.Left
        Me.Exclamation.Enabled = False
        Me.Exclamation.Image = CType(resources.GetObject("Exclamation.Image"), System.Drawing.Image)
        Me.Exclamation.Location = New System.Drawing.Point(34, 0)
        Me.Exclamation.Name = "Exclamation"
        Me.Exclamation.Size = New System.Drawing.Size(34, 35)
        Me.Exclamation.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.Exclamation.TabIndex = 5
        Me.Exclamation.TabStop = False
        Me.Exclamation.Visible = False
        '
        'Information
        '
        Me.Information.Dock = System.Windows.Forms.DockStyle.Left
        Me.Information.Enabled = False
        Me.Information.Image = CType(resources.GetObject("Information.Image"), System.Drawing.Image)
        Me.Information.Location = New System.Drawing.Point(68, 0)
        Me.Information.Name = "Information"
        Me.Information.Size = New System.Drawing.Size(35, 36)
        Me.Information.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.Information.TabIndex = 6
        Me.Information.TabStop = False
        Me.Information.Visible = False
        '
        'Question
        '
        Me.Question.Dock = System.Windows.Forms.DockStyle.Left
        Me.Question.Enabled = False
        Me.Question.Image = CType(resources.GetObject("Question.Image"), System.Drawing.Image)
        Me.Question.Location = New System.Drawing.Point(103, 0)
        Me.Question.Name = "Question"
        Me.Question.Size = New System.Drawing.Size(36, 36)
        Me.Question.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.Question.TabIndex = 7
        Me.Question.TabStop = False
        Me.Question.Visible = False
        '
        'Button4
        '
        Me.Button4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button4.BackColor = System.Drawing.Color.LightBlue
        Me.Button4.Location = New System.Drawing.Point(312, 224)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(80, 23)
        Me.Button4.TabIndex = 3
        Me.Button4.Visible = False
        '
        'MsgHandler101
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Info
        Me.ClientSize = New System.Drawing.Size(400, 254)
        Me.ControlBox = False
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Question)
        Me.Controls.Add(Me.Information)
        Me.Controls.Add(Me.Exclamation)
        Me.Controls.Add(Me.Critical)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Message)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MsgHandler101"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MsgHandler101"
        Me.ResumeLayout(False)

    End Sub

End Class
