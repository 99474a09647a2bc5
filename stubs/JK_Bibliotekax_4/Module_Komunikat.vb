' Stand-in for the author's library JK_Bibliotekax_4, which is not to be had: the program's messages.
Public Module Module_Komunikat
    Public Enum _Tlo
        _Ostrzezenie
        _Informacyjny
    End Enum

    Public Enum _Ikona
        Ikona_Informacja16
        Ikona_Blad16
    End Enum

    ''' <summary>
    ''' "|" in the text is a line break. An error goes where the _Bledy_Do_* flags say: a dialog, a
    ''' line in the log file beside the program, the status bar of the open Form_Pusta. Any other
    ''' message is a dialog.
    ''' </summary>
    Public Sub JK_Komunikat(Tlo As _Tlo, Ikona As _Ikona, Optional Tytul As String = "", Optional Tekst As String = "")
        If Ikona = _Ikona.Ikona_Blad16 Then
            Dim Wiersz = Tekst.Replace("|", " ")
            If _Bledy_Do_Logu Then
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JK_Bledy.log"), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Wiersz & vbCrLf)
            End If
            If _Bledy_Do_Statusu Then
                For Each Forma In Application.OpenForms.OfType(Of Form_Pusta)()
                    Forma.TSL_Status.Text = Wiersz
                Next
            End If
            If Not _Bledy_Do_Komunikatu Then Exit Sub
        End If
        MessageBox.Show(Tekst.Replace("|", vbCrLf), Tytul, MessageBoxButtons.OK,
                        If(Ikona = _Ikona.Ikona_Blad16, MessageBoxIcon.Error, If(Tlo = _Tlo._Ostrzezenie, MessageBoxIcon.Warning, MessageBoxIcon.Information)))
    End Sub
End Module
