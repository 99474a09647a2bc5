' Loads a sales CSV into a DataTable, shows it in a grid and writes the qualifying rows as a
' JPK_VAT XML sales register. The string format_pliku is read from the registry at load and
' selects one of two CSV header layouts. Both the grid binding in Button_Wczytaj_Click and the
' column names in Zapisz_PLIK switch on it, so a layout change must be made in both Select Case
' blocks. Data flows from Wczytaj_PLIK into _DataTable, which the grid binds and Zapisz_PLIK then
' reads, so a file must be loaded before export. The two date pickers set the export period, and
' in the demo licence they are pinned to days 1 to 10 of a month.
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.JK_Funkcje_Plikow
Imports System.IO
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_CRC32_Module


Public Class Form1
    ''' <summary>
    ''' One progress window serves both the load and the export paths; each path shows it and hides
    ''' it again when it finishes or fails.
    ''' </summary>
    Dim JK_Progres As New JK_Bibliotekax_4.JK_Progress
    Public GenerujDokumenty_BLAD As Boolean = False
    ''' <summary>
    ''' Stays True until Form1_Load finishes, so the date-picker handlers ignore value changes made
    ''' while the form is being set up.
    ''' </summary>
    Public _load As Boolean = True
    Private _Dokumenty As New DataTable
    ''' <summary>
    ''' Replaced with a fresh table on each file load; the grid binds to it, and Zapisz_PLIK reads
    ''' its rows and header names.
    ''' </summary>
    Public _DataTable As New DataTable
    ''' <summary>
    ''' The loaded CSV's name without folder or extension; it becomes part of the exported XML file
    ''' name.
    ''' </summary>
    Private pierwotna_nazwa_Pliku As String
    ''' <summary>
    ''' Default layout only; Form1_Load overwrites it from the registry, and the code acts only on
    ''' the two exact strings in its Select Case blocks.
    ''' </summary>
    Public format_pliku As String = "od maja 2024"


    Sub New()
        InitializeComponent()


        ' Registers three extra settings, each with a default and its allowed values; the third
        ' uses the name "Format pliku", which Form1_Load later reads from the registry.
        MyApp_Par_Dodatkowe.AddNew("Czy wiersz jest otaczany cudzysłowiem <Tak/Nie>", "Nie", "", {"tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Czy kodowanie to UTF-8 <Tak/Nie>", "Tak", "", {"tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Format pliku", "od maja 2024", "", {"do kwietnia 2024", "od maja 2024"})

        JK_Dodaj_Handler_MouseEnter_Leave(Me)

        '---> Ustawienia wspólne dla komunikatów
        _Wspolpraca_Z_Optima = False
        _Wspolpraca_Z_Subiekt = False
        _Czy_Jest_SQL = False
        _Sprawdzac_Wersje = False
        _Bledy_Do_Komunikatu = False
        _Bledy_Do_Logu = True
        _Bledy_Do_Statusu = True
        Ustal_Connection(Me, "KB;KP", True)

        ' When Tag is False after the setup calls above, End stops the whole application before
        ' the form is shown.
        If Me.Tag = False Then
            End
        End If
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim Czy_Demo As Object = _Czy_Wersja_Demo

        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & CStr(12345), True, ""), True, ""), False)
        Me.Text = "Taxify 2 JPK VAT [" & _Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"

        If _Czy_Wersja_Demo = True Then
            JK_Komunikat(_Tlo._Ostrzezenie, _Ikona.Ikona_Informacja16, , "||Wersja DEMO eksportuje dokumenty od pierwszego dnia miesiąca do dziesiątego (01 do 10)!")
        End If

        DGV_Dok.Columns("DGV_Dok_wyslij").Visible = False
        DGV_Dok.Columns("DGV_Dok_Eksport").Visible = False

        If _Czy_Wersja_Demo = True Then
            ' In demo mode the period is forced to days 1 through 10 of the start picker's month;
            ' the end date is derived from the start picker only after that picker has been set.
            DateTimePicker1.Value = Format(DateTimePicker1.Value, "yyyy-MM-01")
            DateTimePicker2.Value = Format(DateTimePicker1.Value, "yyyy-MM-10")
        End If

        ' The stored layout string is trimmed and replaces the field default; it decides both the
        ' grid mapping and the export column names.
        format_pliku = Rejestr_Odczytaj("Format pliku", False).ToString.Trim

        ' From here on, changes to the date pickers run their handlers.
        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub
    ''' <summary>
    ''' Opens Form2 as a modal dialog owned by this form.
    ''' </summary>
    Sub Konfiguracja_Call()
        Dim K As New Form2
        K.ShowDialog(Me)
    End Sub

    Private Sub Button_Wczytaj_Click(sender As System.Object, e As System.EventArgs) Handles Button_Wczytaj.Click

        ' The file is read first, so _DataTable has already been replaced before the grid is
        ' rebound below.
        Wczytaj_PLIK()

        ' With automatic columns off, only the designer columns appear, and each is bound through
        ' the DataPropertyName set below to a CSV header name.
        DGV_Dok.AutoGenerateColumns = False

        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
        Application.DoEvents()
        ' The grid is hidden and Fill sizing on the contractor column is switched off while the
        ' bindings change; both are restored after the new data source is set.
        DGV_Dok.Visible = False
        Application.DoEvents()

        DGV_Dok.Columns("DGV_Dok_Kontrahent").AutoSizeMode = DataGridViewAutoSizeColumnMode.None


        ' Maps grid columns to the header names of the chosen layout. The two layouts differ in
        ' the NIP, contractor, net and gross headers. A layout string that matches neither case
        ' leaves the previous mappings in place.
        Select Case format_pliku
            Case "do kwietnia 2024"
                oo()

                DGV_Dok.Columns("DGV_Dok_NumerPelny").DataPropertyName = "Numer faktury"
                DGV_Dok.Columns("DGV_Dok_DataDok").DataPropertyName = "Data"
                DGV_Dok.Columns("DGV_Dok_NIP").DataPropertyName = "NIP odbiorcy"
                DGV_Dok.Columns("DGV_Dok_Kontrahent").DataPropertyName = "Odbiorca"
                DGV_Dok.Columns("DGV_Dok_Netto").DataPropertyName = "Cena netto"
                DGV_Dok.Columns("DGV_Dok_VAT").DataPropertyName = "VAT"
                DGV_Dok.Columns("DGV_Dok_Brutto").DataPropertyName = "Cena brutto"
                DGV_Dok.Columns("DGV_Dok_KontrahentAdres").DataPropertyName = "Adres odbiorcy"
            Case "od maja 2024"
                oo()
                DGV_Dok.Columns("DGV_Dok_NumerPelny").DataPropertyName = "Numer faktury"
                DGV_Dok.Columns("DGV_Dok_DataDok").DataPropertyName = "Data"
                DGV_Dok.Columns("DGV_Dok_NIP").DataPropertyName = "NIP nabywcy"
                DGV_Dok.Columns("DGV_Dok_Kontrahent").DataPropertyName = "Nabywca"
                DGV_Dok.Columns("DGV_Dok_Netto").DataPropertyName = "Cena przejazdu (bez VAT)"
                DGV_Dok.Columns("DGV_Dok_VAT").DataPropertyName = "VAT"
                DGV_Dok.Columns("DGV_Dok_Brutto").DataPropertyName = "Cena przejazdu"
                DGV_Dok.Columns("DGV_Dok_KontrahentAdres").DataPropertyName = "Adres odbiorcy"
        End Select

        DGV_Dok.DataSource = _DataTable
        Application.DoEvents()
        DGV_Dok.Refresh()
        DGV_Dok.Visible = True
        Application.DoEvents()
        DGV_Dok.Columns("DGV_Dok_Kontrahent").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        JK_Progres_Ukryj(JK_Progres)
    End Sub
    Private Sub Wczytaj_PLIK()
        Button_Zapisz.Text = "Rozpocznij import"

        _DataTable = New DataTable
        ' Export stays disabled unless the read below succeeds with rows; if the read throws,
        ' _DataTable remains the empty table created above.
        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik CSV|*.csv"
        OpenFileDialog1.FileName = "*.csv"
        OpenFileDialog1.ShowDialog()

        Me.Refresh()

        Try
            _DataTable = JK_Plik_CSV_to_DataTable(OpenFileDialog1.FileName, _Encoding_Enum.UTF8, True, ",", True)
            pierwotna_nazwa_Pliku = Path.GetFileNameWithoutExtension(OpenFileDialog1.FileName)
            oo()
            ' Export is enabled only after the CSV parsed without an exception into at least one
            ' row, as the export reads the first row.
            Button_Zapisz.Enabled = _DataTable.Rows.Count > 0

            My.Application.DoEvents()

        Catch ex As Exception
            JK_Progres_Ukryj(JK_Progres)
            JK_Komunikat(_Tlo._Ostrzezenie, _Ikona.Ikona_Blad16, "Błąd", ex.Message)
        End Try

        JK_Progres_Ukryj(JK_Progres)
    End Sub
    Private Sub DGV_Dok_CellClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_Dok.CellClick

    End Sub

    Private Sub Button_Zapisz_Click(sender As System.Object, e As System.EventArgs) Handles Button_Zapisz.Click
        Zapisz_PLIK()
    End Sub
    Private Sub Wczytaj_Dane()

    End Sub
    ''' <summary>
    ''' Keeps the period valid. In demo mode, any change snaps the period to days 1 to 10 of the
    ''' start month, and an end date before the start is moved up to it. Setting a Value here raises
    ''' ValueChanged again, but the second pass finds the dates already consistent and changes
    ''' nothing.
    ''' </summary>
    Private Sub DateTimePicker1_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker1.ValueChanged
        If _load = True Then Exit Sub

        If _Czy_Wersja_Demo = True Then
            DateTimePicker1.Value = Format(DateTimePicker1.Value, "yyyy-MM-01")
            DateTimePicker2.Value = Format(DateTimePicker1.Value, "yyyy-MM-10")
        End If
        If DateTimePicker1.Value > DateTimePicker2.Value Then
            DateTimePicker2.Value = DateTimePicker1.Value
        End If
    End Sub
    ''' <summary>
    ''' Applies the same rules as DateTimePicker1_ValueChanged, so either picker can be edited and
    ''' the pair stays ordered.
    ''' </summary>
    Private Sub DateTimePicker2_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker2.ValueChanged
        If _load = True Then Exit Sub

        If _Czy_Wersja_Demo = True Then
            DateTimePicker1.Value = Format(DateTimePicker1.Value, "yyyy-MM-01")
            DateTimePicker2.Value = Format(DateTimePicker1.Value, "yyyy-MM-10")
        End If
        If DateTimePicker1.Value > DateTimePicker2.Value Then
            DateTimePicker2.Value = DateTimePicker1.Value
        End If
    End Sub
    ''' <summary>
    ''' Writes the header and company data, then one sales line for each row that passes the
    ''' filters, then the control totals. The column names are chosen per layout first, so the loop
    ''' reads each row through these variables rather than through fixed headers.
    ''' </summary>
    Private Sub Zapisz_PLIK()

        Dim NIP_Firmy As String = ""
        Dim Nazwa_Firmy As String = ""
        Dim Nazwa_Dokument As String = ""
        Dim Nazwa_Data As String = ""
        Dim Nazwa_Odbiorca As String = ""
        Dim Nazwa_AdresOdbioru As String = ""
        Dim Nazwa_AdresOdbiorcy As String = ""
        Dim Nazwa_NIPOdbiorcy As String = ""
        Dim Nazwa_Netto As String = ""
        Dim Nazwa_Vat As String = ""
        Dim Nazwa_Brutto As String = ""

        ' Each case fills in the header names of its layout; the pickup-address header differs
        ' between the two and is used only as a fallback for the buyer address.
        Select Case format_pliku
            Case "do kwietnia 2024"
                NIP_Firmy = Licencja_NIP
                ' The company name comes from the first row; in the older layout the NIP comes from
                ' the licence instead.
                Nazwa_Firmy = _DataTable.Rows(0)("Nazwa Firmy (Kierowca)") & ""

                Nazwa_Dokument = "Numer faktury"
                Nazwa_Data = "Data"
                Nazwa_AdresOdbioru = "Adres odbioru"
                Nazwa_Odbiorca = "Odbiorca"
                Nazwa_AdresOdbiorcy = "Adres odbiorcy"
                Nazwa_NIPOdbiorcy = "NIP odbiorcy"
                Nazwa_Netto = "Cena netto"
                Nazwa_Vat = "VAT"
                Nazwa_Brutto = "Cena brutto"
            Case "od maja 2024"
                NIP_Firmy = _DataTable.Rows(0)("NIP spółki do celów VAT") & ""
                Nazwa_Firmy = _DataTable.Rows(0)("Nazwa spółki") & ""

                Nazwa_Dokument = "Numer faktury"
                Nazwa_Data = "Data"
                Nazwa_AdresOdbioru = "Wprowadź adres odbioru"
                Nazwa_Odbiorca = "Nabywca"
                Nazwa_AdresOdbiorcy = "Adres odbiorcy"
                Nazwa_NIPOdbiorcy = "NIP nabywcy"
                Nazwa_Netto = "Cena przejazdu (bez VAT)"
                Nazwa_Vat = "VAT"
                Nazwa_Brutto = "Cena przejazdu"
        End Select

        ' The period bounds are kept as yyyy-MM-dd strings because the row filter compares them as
        ' text, which orders correctly for this fixed-width, year-first format.
        Dim Data_Od = Format(DateTimePicker1.Value, "yyyy-MM-dd")
        Dim Data_Do = Format(DateTimePicker2.Value, "yyyy-MM-dd")

        Dim NazwaProgramu As String = My.Application.Info.AssemblyName & "_v" & My.Application.Info.Version.ToString

        ' Select with no filter returns every row, so the loop alone decides what is exported.
        Dim Zaznaczone_Wiersze = _DataTable.Select

        Dim sfd As New FolderBrowserDialog

        Dim Result As DialogResult = sfd.ShowDialog()

        If Result = Windows.Forms.DialogResult.OK Then


            ' The form is disabled because the loop calls DoEvents; otherwise clicks could start a
            ' second export or a reload while the file is open.
            Me.Enabled = False


            JK_Progres.Label.Text = "Eksport dokumentów..."
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("UTF-8")

            Dim plik_eksport_XML As IO.TextWriter = Nothing
            Try
                ' The name combines the chosen folder, the CSV name and a timestamp whose time
                ' part uses hyphens, since Windows file names cannot contain colons; False makes
                ' the writer overwrite rather than append.
                plik_eksport_XML = New IO.StreamWriter(JK_LastChar(sfd.SelectedPath, "\") & "Plik " & pierwotna_nazwa_Pliku & " eksport dnia " & Format(Now, "yyy-MM-dd HH-mm-ss") & ".xml", False, encoding)
                plik_eksport_XML.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
                plik_eksport_XML.WriteLine("<tns:JPK xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:tns=""http://jpk.mf.gov.pl/wzor/2017/11/13/1113/"" xmlns:etd=""http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2016/01/25/eD/DefinicjeTypy/"">")
                plik_eksport_XML.WriteLine("<tns:Naglowek>")
                plik_eksport_XML.WriteLine("<tns:KodFormularza wersjaSchemy=""1-1"" kodSystemowy=""JPK_VAT (3)"">JPK_VAT</tns:KodFormularza>")
                plik_eksport_XML.WriteLine("<tns:WariantFormularza>3</tns:WariantFormularza>")
                plik_eksport_XML.WriteLine("<tns:CelZlozenia>0</tns:CelZlozenia>")
                plik_eksport_XML.WriteLine("<tns:DataWytworzeniaJPK>" & Format(Now, "yyyy-MM-ddTHH:mm:ss") & "</tns:DataWytworzeniaJPK>")
                plik_eksport_XML.WriteLine("<tns:DataOd>" & Data_Od & "</tns:DataOd>")
                plik_eksport_XML.WriteLine("<tns:DataDo>" & Data_Do & "</tns:DataDo>")
                plik_eksport_XML.WriteLine("<tns:NazwaSystemu>Comarch ERP Optima (" & NazwaProgramu & ")</tns:NazwaSystemu>")
                plik_eksport_XML.WriteLine("</tns:Naglowek>")

                plik_eksport_XML.WriteLine("<tns:Podmiot1>")
                ' Spaces and hyphens are removed from the company NIP; if its first two characters
                ' are not numeric, as with a two-letter country prefix, they are dropped and only
                ' the rest is written.
                plik_eksport_XML.WriteLine("<tns:NIP>" & IIf(IsNumeric(Mid(NIP_Firmy.Replace(" ", "").Replace("-", ""), 1, 2)) = False, Mid(NIP_Firmy.Replace(" ", "").Replace("-", ""), 3, 50), NIP_Firmy.Replace(" ", "").Replace("-", "")) & "</tns:NIP>")
                plik_eksport_XML.WriteLine("<tns:PelnaNazwa>" & Security.SecurityElement.Escape(Nazwa_Firmy.Trim) & "</tns:PelnaNazwa>")
                plik_eksport_XML.WriteLine("</tns:Podmiot1>")


                ' LP numbers the exported rows from 1 and becomes the row count in the control
                ' section; Podatek_Nalezny sums the rounded VAT of those same rows.
                Dim LP As Integer = 0
                Dim Podatek_Nalezny As Double = 0

                For Each row As DataRow In Zaznaczone_Wiersze
                    Dim Pomijamy_Paragony As Boolean = False

                    ' With the skip-receipts box ticked, a row whose buyer NIP is empty after
                    ' removing spaces and hyphens is left out.
                    If CheckBox_PomijajParagony.Checked = True And row(Nazwa_NIPOdbiorcy).ToString.Replace(" ", "").Replace("-", "").Trim = "" Then
                        Pomijamy_Paragony = True
                    End If

                    If Pomijamy_Paragony = False Then

                        If Not (IsDBNull(row(Nazwa_Netto)) And IsDBNull(row(Nazwa_Vat))) Then
                            ' Because AndAlso binds more loosely than And, CDbl runs only once the
                            ' net text is known to be non-empty. Dots become commas before CDbl,
                            ' so the values are read with a comma decimal separator, and the
                            ' amounts written below swap back to dots.
                            If row(Nazwa_Netto).ToString.Trim <> "" AndAlso CDbl(row(Nazwa_Netto).ToString.Replace(".", ",")) > 0 And row(Nazwa_Vat).ToString.Trim <> "" Then

                                ' The row date is passed through JK_Data_Parse and reduced to a
                                ' yyyy-MM-dd string for the text comparison below.
                                Dim Data = Format(JK_Data_Parse(row(Nazwa_Data), ""), "yyyy-MM-dd")

                                ' Digits are not format specifiers, so the upper bound is the end
                                ' date followed by literal nines. A row dated on the last day is a
                                ' prefix of that bound and compares lower, so the whole end day is
                                ' included, while the next day compares higher.
                                If Data >= Data_Od And Data <= Format(CDate(Data_Do), "yyyy-MM-dd 99:99:99") Then

                                    JK_Progres.Label.Text = "Eksport dokumentu: " & row(Nazwa_Dokument)
                                    Application.DoEvents()

                                    ' LP increases only for rows actually written, so LpSprzedazy
                                    ' runs without gaps.
                                    LP = LP + 1

                                    plik_eksport_XML.WriteLine("<tns:SprzedazWiersz>")
                                    plik_eksport_XML.WriteLine("<tns:LpSprzedazy>" & LP & "</tns:LpSprzedazy>")
                                    ' A buyer without a NIP is written as "brak".
                                    plik_eksport_XML.WriteLine("<tns:NrKontrahenta>" & IIf(row(Nazwa_NIPOdbiorcy).ToString.Replace(" ", "").Replace("-", "").Trim = "", "brak", row(Nazwa_NIPOdbiorcy).ToString.Replace(" ", "").Replace("-", "").Trim) & "</tns:NrKontrahenta>")
                                    ' An "&" is replaced with a space; the text is then escaped for
                                    ' XML.
                                    plik_eksport_XML.WriteLine("<tns:NazwaKontrahenta>" & Security.SecurityElement.Escape(row(Nazwa_Odbiorca).ToString.Trim.Replace("&", " ")) & "</tns:NazwaKontrahenta>")
                                    ' When the buyer address is empty, the pickup-address column
                                    ' is used instead; in both cases "&" becomes a space before
                                    ' escaping.
                                    plik_eksport_XML.WriteLine("<tns:AdresKontrahenta>" & Security.SecurityElement.Escape(IIf(row(Nazwa_AdresOdbiorcy).ToString.Trim = "", row(Nazwa_AdresOdbioru).ToString.Trim.Replace("&", " "), row(Nazwa_AdresOdbiorcy).ToString.Trim.Replace("&", " "))) & "</tns:AdresKontrahenta>")
                                    plik_eksport_XML.WriteLine("<tns:DowodSprzedazy>" & Security.SecurityElement.Escape(row(Nazwa_Dokument).ToString) & "</tns:DowodSprzedazy>")
                                    plik_eksport_XML.WriteLine("<tns:DataWystawienia>" & Data & "</tns:DataWystawienia>")
                                    plik_eksport_XML.WriteLine("<tns:DataSprzedazy>" & Data & "</tns:DataSprzedazy>")

                                    ' The rate comes from gross over net, rounded to two places,
                                    ' minus 1, times 100, and CInt rounds away floating-point
                                    ' error. For example, 123 over 100 gives 1.23, which yields 23
                                    ' and fields K_19/K_20; 108 over 100 yields 8 and K_17/K_18;
                                    ' equal amounts yield 0 and only net in K_13. A ratio matching
                                    ' no case writes no amounts, yet the row is still counted and
                                    ' its VAT still totalled.
                                    Select Case CInt((Math.Round(CDbl(row(Nazwa_Brutto).ToString.Replace(".", ",")) / CDbl(row(Nazwa_Netto).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero) - 1) * 100)
                                        Case 0
                                            plik_eksport_XML.WriteLine("<tns:K_13>" & Math.Round(CDbl(row(Nazwa_Netto).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "</tns:K_13>")
                                        Case 5
                                            plik_eksport_XML.WriteLine("<tns:K_15>" & Math.Round(CDbl(row(Nazwa_Netto).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "</tns:K_15>")
                                            plik_eksport_XML.WriteLine("<tns:K_16>" & Math.Round(CDbl(row(Nazwa_Vat).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "</tns:K_16>")
                                        Case 7, 8
                                            plik_eksport_XML.WriteLine("<tns:K_17>" & Math.Round(CDbl(row(Nazwa_Netto).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "</tns:K_17>")
                                            plik_eksport_XML.WriteLine("<tns:K_18>" & Math.Round(CDbl(row(Nazwa_Vat).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "</tns:K_18>")
                                        Case 22, 23
                                            plik_eksport_XML.WriteLine("<tns:K_19>" & Math.Round(CDbl(row(Nazwa_Netto).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "</tns:K_19>")
                                            plik_eksport_XML.WriteLine("<tns:K_20>" & Math.Round(CDbl(row(Nazwa_Vat).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "</tns:K_20>")
                                    End Select

                                    ' VAT is rounded per row before summing, and the sum is
                                    ' rounded again when written, so the total matches the sum of
                                    ' the rounded row values.
                                    Podatek_Nalezny = Podatek_Nalezny + Math.Round(CDbl(row(Nazwa_Vat).ToString.Replace(".", ",")), 2, MidpointRounding.AwayFromZero)

                                    plik_eksport_XML.WriteLine("</tns:SprzedazWiersz>")
                                    plik_eksport_XML.Flush()

                                End If
                            End If
                        End If
                    End If
                Next

                ' The control section is written only when at least one row was exported;
                ' otherwise the file holds just the header and company data.
                If LP > 0 Then
                    plik_eksport_XML.WriteLine("<tns:SprzedazCtrl>")
                    plik_eksport_XML.WriteLine("<tns:LiczbaWierszySprzedazy>" & LP & "</tns:LiczbaWierszySprzedazy>")
                    plik_eksport_XML.WriteLine("<tns:PodatekNalezny>" & Math.Round(Podatek_Nalezny, 2, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "</tns:PodatekNalezny>")
                    plik_eksport_XML.WriteLine("</tns:SprzedazCtrl>")
                End If

                plik_eksport_XML.WriteLine("</tns:JPK>")
                plik_eksport_XML.Flush()
                plik_eksport_XML.Close()

                JK_Progres_Ukryj(JK_Progres)
                ' A finished export disables the button, so another export needs a new file load.
                Button_Zapisz.Enabled = False
                Me.Enabled = True

                JK_Komunikat(_Tlo._Informacyjny, _Ikona.Ikona_Informacja16, , "||Zakończono eksport dokumentów.||Dokumenty zapisano w " & JK_LastChar(sfd.SelectedPath, "\"))
            Catch ex As Exception
                ' A folder that cannot be written or a row that does not convert ends the export:
                ' the file is closed, the form enabled again and the error reported.
                If plik_eksport_XML IsNot Nothing Then plik_eksport_XML.Close()
                JK_Progres_Ukryj(JK_Progres)
                Me.Enabled = True
                JK_Komunikat(_Tlo._Ostrzezenie, _Ikona.Ikona_Blad16, "Błąd", ex.Message)
            End Try
        End If
    End Sub

    Private Sub DGV_Dok_CellContentClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_Dok.CellContentClick

    End Sub

End Class
