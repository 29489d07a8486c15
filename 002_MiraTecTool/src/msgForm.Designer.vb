<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class msgForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents Text2 As System.Windows.Forms.Label
    Friend WithEvents txtProg As System.Windows.Forms.Label
    Friend WithEvents pbProg As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Text2 = New System.Windows.Forms.Label()
        Me.pbProg = New System.Windows.Forms.ProgressBar()
        Me.txtProg = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Text2
        '
        Me.Text2.Location = New System.Drawing.Point(12, 12)
        Me.Text2.Name = "Text2"
        Me.Text2.Size = New System.Drawing.Size(300, 20)
        Me.Text2.TabIndex = 0
        '
        'pbProg
        '
        Me.pbProg.Location = New System.Drawing.Point(12, 36)
        Me.pbProg.Name = "pbProg"
        Me.pbProg.Size = New System.Drawing.Size(300, 20)
        Me.pbProg.TabIndex = 1
        '
        'txtProg
        '
        Me.txtProg.Location = New System.Drawing.Point(12, 62)
        Me.txtProg.Name = "txtProg"
        Me.txtProg.Size = New System.Drawing.Size(300, 18)
        Me.txtProg.TabIndex = 2
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(237, 84)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        '
        'msgForm
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(324, 116)
        Me.ControlBox = False
        Me.Controls.Add(Me.Text2)
        Me.Controls.Add(Me.pbProg)
        Me.Controls.Add(Me.txtProg)
        Me.Controls.Add(Me.cmdCancel)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "msgForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Progress"
        Me.ResumeLayout(False)

    End Sub

End Class
