' Stand-in for the author's library JK_Bibliotekax_4, which is not to be had: a small progress
' window with its Label, and the module that shows it over a form and hides it.
Public Class JK_Progress
    Inherits Form

    Public Label As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Text = "Proszę czekać..."}

    Public Sub New()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.StartPosition = FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.Size = New Size(320, 80)
        Controls.Add(Label)
    End Sub
End Class

Public Module module_jk_progres
    ''' <summary>Shows the progress window, not modal, centred over the form.</summary>
    Public Sub JK_Progres_Pokaz_Center_Form(Forma As Form, Progres As JK_Progress)
        Progres.Location = New Point(Forma.Left + (Forma.Width - Progres.Width) \ 2, Forma.Top + (Forma.Height - Progres.Height) \ 2)
        If Not Progres.Visible Then Progres.Show(Forma)
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(Progres As JK_Progress)
        Progres.Hide()
    End Sub
End Module
