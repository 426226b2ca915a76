<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EnrolViewGetProxyCredentials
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
        Me.evgpc_message = New System.Windows.Forms.Label()
        Me.evgpc_username = New System.Windows.Forms.TextBox()
        Me.evgpc_password = New System.Windows.Forms.TextBox()
        Me.evgpc_username_label = New System.Windows.Forms.Label()
        Me.evgpc_password_label = New System.Windows.Forms.Label()
        Me.evgpc_label = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'evgpc_message
        '
        Me.evgpc_message.AutoSize = True
        Me.evgpc_message.Location = New System.Drawing.Point(19, 9)
        Me.evgpc_message.Name = "evgpc_message"
        Me.evgpc_message.Size = New System.Drawing.Size(39, 13)
        Me.evgpc_message.TabIndex = 0
        Me.evgpc_message.Text = "Label1"
        '
        'evgpc_username
        '
        Me.evgpc_username.Location = New System.Drawing.Point(145, 109)
        Me.evgpc_username.Name = "evgpc_username"
        Me.evgpc_username.Size = New System.Drawing.Size(135, 20)
        Me.evgpc_username.TabIndex = 1
        '
        'evgpc_password
        '
        Me.evgpc_password.Location = New System.Drawing.Point(111, 163)
        Me.evgpc_password.Name = "evgpc_password"
        Me.evgpc_password.Size = New System.Drawing.Size(156, 20)
        Me.evgpc_password.TabIndex = 2
        Me.evgpc_password.UseSystemPasswordChar = True
        '
        'evgpc_username_label
        '
        Me.evgpc_username_label.AutoSize = True
        Me.evgpc_username_label.Location = New System.Drawing.Point(19, 103)
        Me.evgpc_username_label.Name = "evgpc_username_label"
        Me.evgpc_username_label.Size = New System.Drawing.Size(39, 13)
        Me.evgpc_username_label.TabIndex = 3
        Me.evgpc_username_label.Text = "Label1"
        '
        'evgpc_password_label
        '
        Me.evgpc_password_label.AutoSize = True
        Me.evgpc_password_label.Location = New System.Drawing.Point(17, 156)
        Me.evgpc_password_label.Name = "evgpc_password_label"
        Me.evgpc_password_label.Size = New System.Drawing.Size(39, 13)
        Me.evgpc_password_label.TabIndex = 4
        Me.evgpc_password_label.Text = "Label2"
        '
        'evgpc_label
        '
        Me.evgpc_label.AutoSize = True
        Me.evgpc_label.Location = New System.Drawing.Point(19, 51)
        Me.evgpc_label.Name = "evgpc_label"
        Me.evgpc_label.Size = New System.Drawing.Size(39, 13)
        Me.evgpc_label.TabIndex = 5
        Me.evgpc_label.Text = "Label1"
        '
        'EnrolViewGetProxyCredentials
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.Controls.Add(Me.evgpc_label)
        Me.Controls.Add(Me.evgpc_password_label)
        Me.Controls.Add(Me.evgpc_username_label)
        Me.Controls.Add(Me.evgpc_password)
        Me.Controls.Add(Me.evgpc_username)
        Me.Controls.Add(Me.evgpc_message)
        Me.Name = "EnrolViewGetProxyCredentials"
        Me.Text = "EnrolViewGetProxyCredentials"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents evgpc_message As System.Windows.Forms.Label
    Friend WithEvents evgpc_username As System.Windows.Forms.TextBox
    Friend WithEvents evgpc_password As System.Windows.Forms.TextBox
    Friend WithEvents evgpc_username_label As System.Windows.Forms.Label
    Friend WithEvents evgpc_password_label As System.Windows.Forms.Label
    Friend WithEvents evgpc_label As System.Windows.Forms.Label
End Class
