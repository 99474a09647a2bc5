Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Struktury

Public Class Form2

    ''' <summary>
    ''' One row for each parameter that Form1 registered: its name and a drop-down of its allowed
    ''' values, showing the stored one (the registered default when none is stored).
    ''' </summary>
    Private Sub Form2_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        For Each Parametr In MyApp_Par_Dodatkowe
            Dim Wybor As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill, .Tag = Parametr.Nazwa}
            Wybor.Items.AddRange(Parametr.Wartosci)
            Wybor.SelectedIndex = Wybor.FindStringExact(Rejestr_Odczytaj(Parametr.Nazwa, False).ToString.Trim)
            TLP_Parametry.Controls.Add(New Label With {.Text = Parametr.Nazwa, .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Top})
            TLP_Parametry.Controls.Add(Wybor)
        Next
    End Sub

    ''' <summary>
    ''' Stores each value and hands the file layout to Form1, so that it applies without a restart.
    ''' </summary>
    Private Sub Button_Zapisz_Click(sender As System.Object, e As System.EventArgs) Handles Button_Zapisz.Click
        For Each Wybor In TLP_Parametry.Controls.OfType(Of ComboBox)()
            Rejestr_Zapisz(Wybor.Tag, Wybor.Text, False)
        Next
        CType(Me.Owner, Form1).format_pliku = Rejestr_Odczytaj("Format pliku", False).ToString.Trim
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
