''' <summary>
''' Shows the end of an enrolment: either a completion notice or a code the user must enter
''' elsewhere. The constructor picks the mode from whether the response string is empty, and
''' layoutcontrols places the label and the code below the top margin.
''' </summary>
Public Class ResponseView

    Dim app As SoftTokenTray = SoftTokenTray.GetInstance

    '-----------------------------------------------------------------------------
    Public Sub New(response As String)

        InitializeComponent()

        ' An empty response hides the code label, so only the completion text is shown; any
        ' non-empty response is displayed as the code to enter.
        If response.Length = 0 Then                 'This is an app enrolment
            rvlabel.Text = "Enrolment completed"
            rvcode.Visible = False
        Else
            rvlabel.Text = "Enter this code in step 4"
            rvcode.Visible = True
            rvcode.Text = response
        End If

    End Sub
    '-----------------------------------------------------------------------------
    Sub layoutcontrols()
        Log("RV: layout: begin")
        Height = 300
        app.PositionFullWidth(rvlabel, Me, SoftTokenTray.TB, 40)
        ' The code sits 50 pixels below the label's top, in a 100-pixel area that leaves room for
        ' a long response.
        app.PositionFullWidth(rvcode, Me, SoftTokenTray.TB + 50, 100)
        Log("RV: layout: end")
    End Sub
    '-----------------------------------------------------------------------------
End Class
