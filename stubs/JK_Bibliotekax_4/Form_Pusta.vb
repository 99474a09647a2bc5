' Stand-in for Form_Pusta of the author's library JK_Bibliotekax_4, which is not to be had: the base
' form with the options menu in the top strip and the status bar in the bottom strip.
Public Class Form_Pusta
    Inherits Form

    ' Both strips start hidden; the form that inherits this one shows them.
    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSL_Status As New ToolStripStatusLabel
    Public _Form_Opcje As New ContextMenuStrip
    Public TSDDB_Opcje As New ToolStripDropDownButton("Opcje")

    Public Sub New()
        ' "Konfiguracja" calls the form's own Konfiguracja_Call by name.
        _Form_Opcje.Items.Add("Konfiguracja", Nothing, Sub() CallByName(Me, "Konfiguracja_Call", CallType.Method))
        TSDDB_Opcje.DropDown = _Form_Opcje
        SS_Gorny.Items.Add(TSDDB_Opcje)
        SS_Dolny.Items.Add(TSL_Status)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub
End Class
