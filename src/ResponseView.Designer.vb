<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ResponseView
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
        Me.rvcode = New System.Windows.Forms.Label()
        Me.rvlabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'rvcode
        '
        Me.rvcode.AutoSize = True
        Me.rvcode.ForeColor = System.Drawing.Color.OrangeRed
        Me.rvcode.Location = New System.Drawing.Point(103, 145)
        Me.rvcode.Name = "rvcode"
        Me.rvcode.Size = New System.Drawing.Size(37, 13)
        Me.rvcode.TabIndex = 0
        Me.rvcode.Text = "CODE"
        '
        'rvlabel
        '
        Me.rvlabel.AutoSize = True
        Me.rvlabel.Location = New System.Drawing.Point(84, 54)
        Me.rvlabel.Name = "rvlabel"
        Me.rvlabel.Size = New System.Drawing.Size(40, 13)
        Me.rvlabel.TabIndex = 1
        Me.rvlabel.Text = "LABEL"
        '
        'ResponseView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(382, 386)
        Me.Controls.Add(Me.rvlabel)
        Me.Controls.Add(Me.rvcode)
        Me.Name = "ResponseView"
        Me.Text = "ResponseView"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rvcode As Label
    Friend WithEvents rvlabel As Label
End Class
