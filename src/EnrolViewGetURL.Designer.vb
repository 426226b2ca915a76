<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EnrolViewGetURL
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
        Me.evumessage = New System.Windows.Forms.Label()
        Me.evulabel = New System.Windows.Forms.Label()
        Me.evguUrl = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'evumessage
        '
        Me.evumessage.AutoSize = True
        Me.evumessage.Location = New System.Drawing.Point(44, 25)
        Me.evumessage.Name = "evumessage"
        Me.evumessage.Size = New System.Drawing.Size(39, 13)
        Me.evumessage.TabIndex = 0
        Me.evumessage.Text = "Label1"
        '
        'evulabel
        '
        Me.evulabel.AutoSize = True
        Me.evulabel.Location = New System.Drawing.Point(44, 75)
        Me.evulabel.Name = "evulabel"
        Me.evulabel.Size = New System.Drawing.Size(39, 13)
        Me.evulabel.TabIndex = 1
        Me.evulabel.Text = "Label2"
        '
        'evguUrl
        '
        Me.evguUrl.Location = New System.Drawing.Point(47, 166)
        Me.evguUrl.Name = "evguUrl"
        Me.evguUrl.Size = New System.Drawing.Size(166, 20)
        Me.evguUrl.TabIndex = 2
        '
        'EnrolViewGetURL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(312, 316)
        Me.Controls.Add(Me.evguUrl)
        Me.Controls.Add(Me.evulabel)
        Me.Controls.Add(Me.evumessage)
        Me.Name = "EnrolViewGetURL"
        Me.Text = "EnrolViewGetURL"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents evumessage As Label
    Friend WithEvents evulabel As Label
    Friend WithEvents evguUrl As TextBox
End Class
