<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Start = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PID = New System.Windows.Forms.TextBox()
        Me.BPDF = New System.Windows.Forms.Button()
        CType(Me.Start, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Start
        '
        Me.Start.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.Start.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Start.Image = CType(resources.GetObject("Start.Image"), System.Drawing.Image)
        Me.Start.Location = New System.Drawing.Point(250, 61)
        Me.Start.Name = "Start"
        Me.Start.Size = New System.Drawing.Size(19, 18)
        Me.Start.TabIndex = 14
        Me.Start.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(25, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "PID"
        '
        'PID
        '
        Me.PID.Location = New System.Drawing.Point(41, 60)
        Me.PID.MaxLength = 50
        Me.PID.Name = "PID"
        Me.PID.Size = New System.Drawing.Size(203, 20)
        Me.PID.TabIndex = 12
        Me.PID.WordWrap = False
        '
        'BPDF
        '
        Me.BPDF.Image = CType(resources.GetObject("BPDF.Image"), System.Drawing.Image)
        Me.BPDF.Location = New System.Drawing.Point(242, 12)
        Me.BPDF.Name = "BPDF"
        Me.BPDF.Size = New System.Drawing.Size(30, 30)
        Me.BPDF.TabIndex = 11
        Me.BPDF.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 115)
        Me.Controls.Add(Me.Start)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PID)
        Me.Controls.Add(Me.BPDF)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "Form1"
        Me.Text = "Patient2XML"
        CType(Me.Start, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Start As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PID As System.Windows.Forms.TextBox
    Friend WithEvents BPDF As System.Windows.Forms.Button

End Class
