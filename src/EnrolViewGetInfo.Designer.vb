<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EnrolViewGetInfo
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
        Me.evgiPinLabel = New System.Windows.Forms.Label()
        Me.evgiPin = New System.Windows.Forms.TextBox()
        Me.evgiQuestions1 = New System.Windows.Forms.ComboBox()
        Me.evgiQuestions2 = New System.Windows.Forms.ComboBox()
        Me.evgiAnswer1 = New System.Windows.Forms.TextBox()
        Me.evgiAnswer2 = New System.Windows.Forms.TextBox()
        Me.evgiQuestionsLabel = New System.Windows.Forms.Label()
        Me.evgi_message = New System.Windows.Forms.Label()
        Me.evgiAnswer3 = New System.Windows.Forms.TextBox()
        Me.evgiQuestions3 = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'evgiPinLabel
        '
        Me.evgiPinLabel.AutoSize = True
        Me.evgiPinLabel.Location = New System.Drawing.Point(9, 9)
        Me.evgiPinLabel.Name = "evgiPinLabel"
        Me.evgiPinLabel.Size = New System.Drawing.Size(25, 13)
        Me.evgiPinLabel.TabIndex = 0
        Me.evgiPinLabel.Text = "PIN"
        '
        'evgiPin
        '
        Me.evgiPin.Location = New System.Drawing.Point(12, 25)
        Me.evgiPin.Name = "evgiPin"
        Me.evgiPin.Size = New System.Drawing.Size(203, 20)
        Me.evgiPin.TabIndex = 1
        '
        'evgiQuestions1
        '
        Me.evgiQuestions1.FormattingEnabled = True
        Me.evgiQuestions1.Location = New System.Drawing.Point(12, 63)
        Me.evgiQuestions1.Name = "evgiQuestions1"
        Me.evgiQuestions1.Size = New System.Drawing.Size(121, 21)
        Me.evgiQuestions1.TabIndex = 3
        '
        'evgiQuestions2
        '
        Me.evgiQuestions2.FormattingEnabled = True
        Me.evgiQuestions2.Location = New System.Drawing.Point(12, 116)
        Me.evgiQuestions2.Name = "evgiQuestions2"
        Me.evgiQuestions2.Size = New System.Drawing.Size(121, 21)
        Me.evgiQuestions2.TabIndex = 5
        '
        'evgiAnswer1
        '
        Me.evgiAnswer1.Location = New System.Drawing.Point(12, 90)
        Me.evgiAnswer1.Name = "evgiAnswer1"
        Me.evgiAnswer1.Size = New System.Drawing.Size(203, 20)
        Me.evgiAnswer1.TabIndex = 4
        '
        'evgiAnswer2
        '
        Me.evgiAnswer2.Location = New System.Drawing.Point(12, 143)
        Me.evgiAnswer2.Name = "evgiAnswer2"
        Me.evgiAnswer2.Size = New System.Drawing.Size(203, 20)
        Me.evgiAnswer2.TabIndex = 6
        '
        'evgiQuestionsLabel
        '
        Me.evgiQuestionsLabel.AutoSize = True
        Me.evgiQuestionsLabel.Location = New System.Drawing.Point(234, 47)
        Me.evgiQuestionsLabel.Name = "evgiQuestionsLabel"
        Me.evgiQuestionsLabel.Size = New System.Drawing.Size(24, 13)
        Me.evgiQuestionsLabel.TabIndex = 2
        Me.evgiQuestionsLabel.Text = "text"
        '
        'evgi_message
        '
        Me.evgi_message.AutoSize = True
        Me.evgi_message.ForeColor = System.Drawing.Color.Red
        Me.evgi_message.Location = New System.Drawing.Point(27, 220)
        Me.evgi_message.Name = "evgi_message"
        Me.evgi_message.Size = New System.Drawing.Size(50, 13)
        Me.evgi_message.TabIndex = 7
        Me.evgi_message.Text = "Message"
        '
        'evgiAnswer3
        '
        Me.evgiAnswer3.Location = New System.Drawing.Point(12, 195)
        Me.evgiAnswer3.Name = "evgiAnswer3"
        Me.evgiAnswer3.Size = New System.Drawing.Size(203, 20)
        Me.evgiAnswer3.TabIndex = 9
        '
        'evgiQuestions3
        '
        Me.evgiQuestions3.FormattingEnabled = True
        Me.evgiQuestions3.Location = New System.Drawing.Point(12, 168)
        Me.evgiQuestions3.Name = "evgiQuestions3"
        Me.evgiQuestions3.Size = New System.Drawing.Size(121, 21)
        Me.evgiQuestions3.TabIndex = 8
        '
        'EnrolViewGetInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 263)
        Me.Controls.Add(Me.evgiAnswer3)
        Me.Controls.Add(Me.evgiQuestions3)
        Me.Controls.Add(Me.evgi_message)
        Me.Controls.Add(Me.evgiQuestionsLabel)
        Me.Controls.Add(Me.evgiAnswer2)
        Me.Controls.Add(Me.evgiAnswer1)
        Me.Controls.Add(Me.evgiQuestions2)
        Me.Controls.Add(Me.evgiQuestions1)
        Me.Controls.Add(Me.evgiPin)
        Me.Controls.Add(Me.evgiPinLabel)
        Me.Name = "EnrolViewGetInfo"
        Me.Text = "EnrolGetInfo"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents evgiPinLabel As System.Windows.Forms.Label
    Friend WithEvents evgiPin As System.Windows.Forms.TextBox
    Friend WithEvents evgiQuestions1 As System.Windows.Forms.ComboBox
    Friend WithEvents evgiQuestions2 As System.Windows.Forms.ComboBox
    Friend WithEvents evgiAnswer1 As System.Windows.Forms.TextBox
    Friend WithEvents evgiAnswer2 As System.Windows.Forms.TextBox
    Friend WithEvents evgiQuestionsLabel As System.Windows.Forms.Label
    Friend WithEvents evgi_message As System.Windows.Forms.Label
    Friend WithEvents evgiAnswer3 As System.Windows.Forms.TextBox
    Friend WithEvents evgiQuestions3 As System.Windows.Forms.ComboBox
    Public WithEvents evgiCancel As CButtonLib.CButton
    Public WithEvents evgiSubmit As CButtonLib.CButton
End Class
