<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ManualView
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
        Me.mvseed = New System.Windows.Forms.TextBox()
        Me.mvdesc = New System.Windows.Forms.TextBox()
        Me.mvdesclabel = New System.Windows.Forms.Label()
        Me.mvseedlabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'mvseed
        '
        Me.mvseed.Location = New System.Drawing.Point(180, 262)
        Me.mvseed.Name = "mvseed"
        Me.mvseed.Size = New System.Drawing.Size(199, 20)
        Me.mvseed.TabIndex = 2
        '
        'mvdesc
        '
        Me.mvdesc.Location = New System.Drawing.Point(180, 132)
        Me.mvdesc.Name = "mvdesc"
        Me.mvdesc.Size = New System.Drawing.Size(209, 20)
        Me.mvdesc.TabIndex = 3
        '
        'mvdesclabel
        '
        Me.mvdesclabel.AutoSize = True
        Me.mvdesclabel.Location = New System.Drawing.Point(245, 56)
        Me.mvdesclabel.Name = "mvdesclabel"
        Me.mvdesclabel.Size = New System.Drawing.Size(39, 13)
        Me.mvdesclabel.TabIndex = 4
        Me.mvdesclabel.Text = "Label1"
        '
        'mvseedlabel
        '
        Me.mvseedlabel.AutoSize = True
        Me.mvseedlabel.Location = New System.Drawing.Point(245, 213)
        Me.mvseedlabel.Name = "mvseedlabel"
        Me.mvseedlabel.Size = New System.Drawing.Size(39, 13)
        Me.mvseedlabel.TabIndex = 5
        Me.mvseedlabel.Text = "Label2"
        '
        'ManualView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(614, 613)
        Me.Controls.Add(Me.mvseedlabel)
        Me.Controls.Add(Me.mvdesclabel)
        Me.Controls.Add(Me.mvdesc)
        Me.Controls.Add(Me.mvseed)
        Me.Name = "ManualView"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mvseed As TextBox
    Friend WithEvents mvdesc As TextBox
    Friend WithEvents mvdesclabel As Label
    Friend WithEvents mvseedlabel As Label
End Class
