' Stand-in for the author's library JK_Bibliotekax_4, which is not to be had: the general, file and
' graphic helpers that the program calls.
Public Module Module_JK_Funkcje
    Private Const Klucz_Wbudowany As String = "JK_Bibliotekax_4"

    ''' <summary>
    ''' Encodes the text with TripleDES, its key the MD5 of Klucz (a built-in one when empty), as
    ''' Base64. Only encoding is served.
    ''' </summary>
    Public Function JK_Kr(Tekst As String, Szyfruj As Boolean, Klucz As String) As String
        If Not Szyfruj Then Throw New NotSupportedException("JK_Kr: tylko szyfrowanie.")
        Using Md5 As New Security.Cryptography.MD5CryptoServiceProvider, Des As New Security.Cryptography.TripleDESCryptoServiceProvider
            Des.Key = Md5.ComputeHash(Text.Encoding.UTF8.GetBytes(If(Klucz = "", Klucz_Wbudowany, Klucz)))
            Des.Mode = Security.Cryptography.CipherMode.ECB
            Dim Dane = Text.Encoding.UTF8.GetBytes(Tekst)
            Return Convert.ToBase64String(Des.CreateEncryptor().TransformFinalBlock(Dane, 0, Dane.Length))
        End Using
    End Function

    ''' <summary>The text ending in Znak.</summary>
    Public Function JK_LastChar(Tekst As String, Znak As String) As String
        Return If(Tekst.EndsWith(Znak), Tekst, Tekst & Znak)
    End Function

    ''' <summary>A date from a CSV cell, in the current culture when Format is empty.</summary>
    Public Function JK_Data_Parse(Wartosc As Object, Format As String) As Date
        If Format = "" Then Return Date.Parse(Wartosc.ToString, Globalization.CultureInfo.CurrentCulture)
        Return Date.ParseExact(Wartosc.ToString, Format, Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>Lets the window process pending messages.</summary>
    Public Sub oo()
        Application.DoEvents()
    End Sub
End Module

Public Module JK_Funkcje_Plikow
    Public Enum _Encoding_Enum
        UTF8 = 65001
    End Enum

    ''' <summary>
    ''' Reads a delimited file into a table of String columns, named by the header row (else F01,
    ''' F02, ...). An empty field stays DBNull; a missing file throws.
    ''' </summary>
    Public Function JK_Plik_CSV_to_DataTable(Plik As String, Kodowanie As _Encoding_Enum, Naglowek As Boolean, Separator As String, Cudzyslowy As Boolean) As DataTable
        Dim Tabela As New DataTable
        Using Parser As New FileIO.TextFieldParser(Plik, Text.Encoding.GetEncoding(Kodowanie))
            Parser.SetDelimiters(Separator)
            Parser.HasFieldsEnclosedInQuotes = Cudzyslowy
            Do Until Parser.EndOfData
                Dim Pola = Parser.ReadFields()
                If Tabela.Columns.Count = 0 Then
                    For i = 0 To Pola.Length - 1
                        Tabela.Columns.Add(If(Naglowek, Pola(i), "F" & Format(i + 1, "00")), GetType(String))
                    Next
                    If Naglowek Then Continue Do
                End If
                Tabela.Rows.Add(Pola.Select(Function(Pole) If(Pole = "", DBNull.Value, CObj(Pole))).ToArray())
            Loop
        End Using
        Return Tabela
    End Function
End Module

Public Module JK_Funkcje_Graficzne
    ''' <summary>
    ''' A button under the mouse turns flat, so that its FlatAppearance.BorderColor shows; it turns
    ''' back when the mouse leaves.
    ''' </summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(Rodzic As Control)
        For Each Kontrolka As Control In Rodzic.Controls
            If TypeOf Kontrolka Is Button Then
                AddHandler Kontrolka.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                AddHandler Kontrolka.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(Kontrolka)
        Next
    End Sub
End Module
