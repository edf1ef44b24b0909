''' <summary>A busy indicator that a form shows over itself while a long step runs.</summary>
Public Class JK_Progress
    Inherits UserControl

    Sub New()
        Size = New Size(220, 50)
        BorderStyle = BorderStyle.FixedSingle
        Visible = False
        Controls.Add(New Label With {.Text = "Proszę czekać...", .Location = New Point(8, 4), .AutoSize = True})
        Controls.Add(New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Location = New Point(8, 22), .Size = New Size(202, 18)})
    End Sub
End Class

Public Module module_jk_progres
    ''' <summary>Shows the indicator centred on the form.</summary>
    Public Sub JK_Progres_Pokaz_Center_Form(ByVal pForm As Form, ByVal pProgres As JK_Progress)
        If pProgres.Parent IsNot pForm Then pForm.Controls.Add(pProgres)
        pProgres.Location = New Point((pForm.ClientSize.Width - pProgres.Width) \ 2, (pForm.ClientSize.Height - pProgres.Height) \ 2)
        pProgres.Visible = True
        pProgres.BringToFront()
        pForm.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal pProgres As JK_Progress)
        pProgres.Visible = False
    End Sub
End Module
