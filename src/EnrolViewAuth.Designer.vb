Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EnrolViewAuth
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
    Me.evmessage = New System.Windows.Forms.Label()
    Me.evuseridlabel = New System.Windows.Forms.Label()
    Me.evpasswordlabel = New System.Windows.Forms.Label()
    Me.evpasscodelabel = New System.Windows.Forms.Label()
    Me.evuserid = New System.Windows.Forms.TextBox()
    Me.evpassword = New System.Windows.Forms.TextBox()
    Me.evpasscode = New System.Windows.Forms.TextBox()
    Me.everror = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'evmessage
    '
    Me.evmessage.AutoSize = True
    Me.evmessage.Location = New System.Drawing.Point(12, 9)
    Me.evmessage.Name = "evmessage"
    Me.evmessage.Size = New System.Drawing.Size(59, 13)
    Me.evmessage.TabIndex = 0
    Me.evmessage.Text = "MESSAGE"
    '
    'evuseridlabel
    '
    Me.evuseridlabel.AutoSize = True
    Me.evuseridlabel.Location = New System.Drawing.Point(12, 85)
    Me.evuseridlabel.Name = "evuseridlabel"
    Me.evuseridlabel.Size = New System.Drawing.Size(55, 13)
    Me.evuseridlabel.TabIndex = 1
    Me.evuseridlabel.Text = "Username"
    '
    'evpasswordlabel
    '
    Me.evpasswordlabel.AutoSize = True
    Me.evpasswordlabel.Location = New System.Drawing.Point(12, 161)
    Me.evpasswordlabel.Name = "evpasswordlabel"
    Me.evpasswordlabel.Size = New System.Drawing.Size(53, 13)
    Me.evpasswordlabel.TabIndex = 2
    Me.evpasswordlabel.Text = "Password"
    '
    'evpasscodelabel
    '
    Me.evpasscodelabel.AutoSize = True
    Me.evpasscodelabel.Location = New System.Drawing.Point(12, 233)
    Me.evpasscodelabel.Name = "evpasscodelabel"
    Me.evpasscodelabel.Size = New System.Drawing.Size(39, 13)
    Me.evpasscodelabel.TabIndex = 3
    Me.evpasscodelabel.Text = "Label4"
    '
    'evuserid
    '
    Me.evuserid.Location = New System.Drawing.Point(12, 112)
    Me.evuserid.Name = "evuserid"
    Me.evuserid.Size = New System.Drawing.Size(100, 20)
    Me.evuserid.TabIndex = 5
    '
    'evpassword
    '
    Me.evpassword.Location = New System.Drawing.Point(12, 189)
    Me.evpassword.Name = "evpassword"
    Me.evpassword.Size = New System.Drawing.Size(100, 20)
    Me.evpassword.TabIndex = 6
    Me.evpassword.UseSystemPasswordChar = True
    '
    'evpasscode
    '
    Me.evpasscode.Location = New System.Drawing.Point(15, 264)
    Me.evpasscode.Name = "evpasscode"
    Me.evpasscode.Size = New System.Drawing.Size(100, 20)
    Me.evpasscode.TabIndex = 7
    Me.evpasscode.UseSystemPasswordChar = True
    '
    'everror
    '
    Me.everror.AutoSize = True
    Me.everror.Location = New System.Drawing.Point(31, 317)
    Me.everror.Name = "everror"
    Me.everror.Size = New System.Drawing.Size(46, 13)
    Me.everror.TabIndex = 8
    Me.everror.Text = "ERROR"
    '
    'EnrolViewAuth
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(335, 359)
    Me.Controls.Add(Me.everror)
    Me.Controls.Add(Me.evpasscode)
    Me.Controls.Add(Me.evpassword)
    Me.Controls.Add(Me.evuserid)
    Me.Controls.Add(Me.evpasscodelabel)
    Me.Controls.Add(Me.evpasswordlabel)
    Me.Controls.Add(Me.evuseridlabel)
    Me.Controls.Add(Me.evmessage)
    Me.Name = "EnrolViewAuth"
    Me.Text = "EnrolView"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents evmessage As Label
  Friend WithEvents evuseridlabel As Label
  Friend WithEvents evpasswordlabel As Label
  Friend WithEvents evpasscodelabel As Label
  Friend WithEvents evuserid As TextBox
  Friend WithEvents evpassword As TextBox
  Friend WithEvents evpasscode As TextBox
  Friend WithEvents everror As Label
End Class
