' Drives Form1 as the start builds it, on a registry with nothing stored, and answers its modal
' dialogs (file, folder, message, Form2) from a Windows Forms timer, the way a user fills them in
' and accepts them.
Public Class Form1Testy
    Implements IDisposable

    ''' <summary>
    ''' Written in braces so that Tns &amp; Nazwa converts to an XName in that namespace; Pola
    ''' depends on it, and an exported element outside this namespace would not be found.
    ''' </summary>
    Private Const Tns As String = "{http://jpk.mf.gov.pl/wzor/2017/11/13/1113/}"
    ' In the home folder, which the folder dialog lists as "Personal".
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "jpk_" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' Every CSV date is built from the current month, so the rows fall inside the period the DEMO
    ''' window sets, from the 1st to the 10th of this month.
    ''' </summary>
    Private ReadOnly Miesiac As String = Format(Today, "yyyy-MM")
    ''' <summary>
    ''' First in, first out: each answer goes to the next new modal dialog, so answers must be
    ''' queued in the order the dialogs appear and before the click that opens them, since that
    ''' click blocks until its dialog closes.
    ''' </summary>
    Private ReadOnly Odpowiedzi As New Queue(Of Action(Of Form))
    ''' <summary>
    ''' Keeps a dialog that is still visible on the next tick from being answered or recorded twice.
    ''' </summary>
    Private ReadOnly Odpowiedziane As New List(Of Form)
    ' The text of every dialog that showed, in order.
    Private ReadOnly Komunikaty As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, inside the message loop of the open modal
    ''' dialog, so it can answer while PerformClick is still blocked.
    ''' </summary>
    Private Zegar As Timer
    Private Okno As Form1

    Public Sub New()
        ' Passing False means a missing key raises no error; with nothing stored, Rejestr_Odczytaj
        ' falls back to the registered defaults.
        Registry.CurrentUser.DeleteSubKeyTree("Software\JKTaxify2JPKVAT", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer goes first, so that no tick reaches a window that is already disposed; the
        ' folder is then removed together with any exported files.
        If Zegar IsNot Nothing Then Zegar.Dispose()
        If Okno IsNot Nothing Then Okno.Dispose()
        Directory.Delete(Folder, True)
    End Sub

    ' Each new dialog gets the next queued answer; one that none awaits is closed, so that no test hangs.
    Private Sub Zegar_Tick(sender As Object, e As EventArgs)
        ' Form1 is shown modeless, so only the dialogs it opens pass the Modal test.
        Dim Dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.Modal AndAlso F.Visible AndAlso Not Odpowiedziane.Contains(F))
        If Dialog Is Nothing Then Exit Sub
        Odpowiedziane.Add(Dialog)
        ' A message box keeps its text in this private field; file dialogs, folder dialogs and
        ' Form2 lack it, so their window title is recorded instead.
        Dim Pole = Dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Komunikaty.Add(If(Pole Is Nothing, Dialog.Text, CStr(Pole.GetValue(Dialog))))
        ' Either way the dialog is already in Komunikaty, so a test can count dialogs it never
        ' answered.
        If Odpowiedzi.Count = 0 Then Dialog.Close() Else Odpowiedzi.Dequeue()(Dialog)
    End Sub

    ''' <summary>
    ''' Depth first, in control order, it returns the first match or Nothing; Warunek is only called
    ''' on controls of type T, and the cast goes through Object because Control does not convert
    ''' directly to a type parameter.
    ''' </summary>
    Private Shared Function Znajdz(Of T As Control)(Rodzic As Control, Warunek As Func(Of T, Boolean)) As T
        For Each Kontrolka As Control In Rodzic.Controls
            If TypeOf Kontrolka Is T AndAlso Warunek(CType(CObj(Kontrolka), T)) Then Return CType(CObj(Kontrolka), T)
            Dim Wynik = Znajdz(Kontrolka, Warunek)
            If Wynik IsNot Nothing Then Return Wynik
        Next
        Return Nothing
    End Function

    Private Shared Sub Kliknij(Dialog As Form, Tekst As String)
        ' With no button of that text, PerformClick is called on Nothing and the test fails there,
        ' so the texts must match the language of the dialog.
        Znajdz(Of Button)(Dialog, Function(B) B.Text = Tekst).PerformClick()
    End Sub

    Private Function Kontrolka(Of T As Control)(Nazwa As String) As T
        ' Find with True searches every descendant; index 0 throws when no control has that name.
        Return CType(CObj(Okno.Controls.Find(Nazwa, True)(0)), T)
    End Function

    ' Starts Form1 as the start does and accepts the DEMO notice.
    Private Sub Uruchom()
        ' One timer per test instance, reused when Uruchom is called again.
        If Zegar Is Nothing Then
            Zegar = New Timer With {.Interval = 50}
            AddHandler Zegar.Tick, AddressOf Zegar_Tick
            Zegar.Start()
        End If
        ' A second call closes the earlier window, the way a restart would, so that a test can
        ' check what survives in the registry.
        If Okno IsNot Nothing Then Okno.Close()
        ' Queued before the window is created, because the DEMO notice opens while Form1 starts.
        Odpowiedzi.Enqueue(Sub(D) Kliknij(D, "OK"))
        Okno = New Form1
        Okno.Show()
    End Sub

    Private Function Plik_CSV(Naglowek As String, ParamArray Wiersze As String()) As String
        ' Each call overwrites the same kurs.csv; the exported file is named after it, as
        ' Eksportuj checks.
        Dim Plik = Path.Combine(Folder, "kurs.csv")
        File.WriteAllText(Plik, Naglowek & vbCrLf & String.Join(vbCrLf, Wiersze) & vbCrLf, Text.Encoding.UTF8)
        Return Plik
    End Function

    ' Types the file's path into the open dialog and opens it.
    Private Sub Wczytaj(Plik As String)
        Odpowiedzi.Enqueue(Sub(D)
                               ' The file-name box is the ComboBox that starts with the "*.csv"
                               ' text; the path is typed in its place.
                               Znajdz(Of ComboBox)(D, Function(C) C.Text = "*.csv").Text = Plik
                               Kliknij(D, "Open")
                           End Sub)
        Okno.Button_Wczytaj.PerformClick()
    End Sub

    ' Chooses the test's folder in the folder dialog.
    Private Sub Wybierz_Folder()
        Odpowiedzi.Enqueue(Sub(D)
                               Dim Drzewo = Znajdz(Of TreeView)(D, Function(T) True)
                               ' SetSelectedPath is private, so it is invoked through reflection
                               ' to select the test folder in the tree.
                               Drzewo.GetType().GetMethod("SetSelectedPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Drzewo, {Folder})
                               Kliknij(D, "OK")
                           End Sub)
    End Sub

    ' Exports into the test's folder, accepts the closing message and reads the file.
    Private Function Eksportuj() As XDocument
        ' Folder first, then the closing message, which is the order the export opens them.
        Wybierz_Folder()
        Odpowiedzi.Enqueue(Sub(D) Kliknij(D, "OK"))
        Okno.Button_Zapisz.PerformClick()
        ' Folder is new for each test instance, so exactly one XML file is expected.
        Dim Plik = Assert.Single(Directory.GetFiles(Folder, "*.xml"))
        Assert.Matches("^Plik kurs eksport dnia \d{4}-\d\d-\d\d \d\d-\d\d-\d\d\.xml$", Path.GetFileName(Plik))
        Assert.Contains("Dokumenty zapisano w " & Folder, Komunikaty.Last())
        Assert.False(Okno.Button_Zapisz.Enabled)
        Return XDocument.Load(Plik)
    End Function

    Private Shared Function Pola(Xml As XDocument, Nazwa As String) As String()
        Return Xml.Descendants(Tns & Nazwa).Select(Function(E) E.Value).ToArray()
    End Function

    Private Const Maj As String = "Numer faktury,Data,Nabywca,NIP nabywcy,Adres odbiorcy,Wprowadź adres odbioru,Cena przejazdu (bez VAT),VAT,Cena przejazdu,Nazwa spółki,NIP spółki do celów VAT"

    ' Rates 23, 8, 0 and 12 %, three date forms, a row without NIP and with no recipient address,
    ' a buyer and a company with "&", a row after the 10th and one with a net of "0,00".
    Private Function Plik_Maj() As String
        ' F/5 falls on the 15th, outside the 1 to 10 period, and F/6 has a net of 0,00;
        ' Eksport_pomija_pozycje_bez_NIP relies on F/3 having no NIP.
        Return Plik_CSV(Maj,
            "F/1," & Miesiac & "-02,Alfa & Beta,123-456-32-18,""ul. Długa 1, Warszawa"",ul. Krótka 2,""100,00"",""23,00"",""123,00"",Przewozy & Syn Sp. z o.o.,PL 525-000-00-00",
            "F/2," & Miesiac & "-03 14:22:00,Gamma,PL 526-000-12-46,ul. Leśna 4,,""21,31"",""1,70"",""23,01"",Przewozy & Syn Sp. z o.o.,PL 525-000-00-00",
            "F/3,03." & Format(Today, "MM.yyyy") & ",Jan Kowalski,,,ul. Polna 3,""50,00"",""0,00"",""50,00"",Przewozy & Syn Sp. z o.o.,PL 525-000-00-00",
            "F/4," & Miesiac & "-05,Delta,111-222-33-44,ul. Wąska 5,,""10,00"",""1,20"",""11,20"",Przewozy & Syn Sp. z o.o.,PL 525-000-00-00",
            "F/5," & Miesiac & "-15,Epsilon,555-666-77-88,ul. Szeroka 6,,""40,00"",""9,20"",""49,20"",Przewozy & Syn Sp. z o.o.,PL 525-000-00-00",
            "F/6," & Miesiac & "-06,Zeta,666-777-88-99,ul. Krucza 8,,""0,00"",""0,00"",""0,00"",Przewozy & Syn Sp. z o.o.,PL 525-000-00-00")
    End Function

    <Fact>
    Public Sub Start_pokazuje_okno_DEMO()
        Uruchom()
        Assert.EndsWith("[DEMO ver.1.0.0.0]", Okno.Text)
        Assert.Contains("Wersja DEMO", Assert.Single(Komunikaty))
        Assert.Equal(New Date(Today.Year, Today.Month, 1), Kontrolka(Of DateTimePicker)("DateTimePicker1").Value.Date)
        Assert.Equal(New Date(Today.Year, Today.Month, 10), Kontrolka(Of DateTimePicker)("DateTimePicker2").Value.Date)
        Assert.True(Okno.SS_Gorny.Visible)
        Assert.True(Okno.SS_Dolny.Visible)
        Assert.Equal("od maja 2024", Okno.format_pliku)
    End Sub

    <Fact>
    Public Sub Wczytaj_pokazuje_wiersze_w_siatce()
        Uruchom()
        Wczytaj(Plik_Maj())
        Dim Siatka = Kontrolka(Of DataGridView)("DGV_Dok")
        ' All six rows are loaded; the period and the zero net are only applied on export.
        Assert.Equal(6, Siatka.Rows.Count)
        Dim Wiersz = Siatka.Rows(0).Cells
        Assert.Equal({"F/1", Miesiac & "-02", "123-456-32-18", "Alfa & Beta", "100,00", "23,00", "123,00"},
                     {"DGV_Dok_NumerPelny", "DGV_Dok_DataDok", "DGV_Dok_NIP", "DGV_Dok_Kontrahent", "DGV_Dok_Netto", "DGV_Dok_VAT", "DGV_Dok_Brutto"}.Select(Function(K) CStr(Wiersz(K).Value)))
        Assert.Equal("ul. Długa 1, Warszawa", Siatka.Rows(0).Cells("DGV_Dok_KontrahentAdres").Value)
        Assert.Equal(DBNull.Value, Siatka.Rows(2).Cells("DGV_Dok_NIP").Value)
        Assert.True(Okno.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Wczytaj_bez_pliku_zglasza_blad_w_statusie_i_logu()
        Uruchom()
        ' Cancelling the file dialog leads to an error; Komunikaty then holds the DEMO notice and
        ' the file dialog, so no error dialog is expected.
        Odpowiedzi.Enqueue(Sub(D) Kliknij(D, "Cancel"))
        Okno.Button_Wczytaj.PerformClick()
        Assert.NotEqual("", Okno.TSL_Status.Text)
        Assert.EndsWith(Okno.TSL_Status.Text, File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JK_Bledy.log")).Last())
        Assert.Equal(2, Komunikaty.Count)
        Assert.Empty(Kontrolka(Of DataGridView)("DGV_Dok").Rows)
        Assert.False(Okno.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Eksport_zapisuje_wiersze_z_okresu()
        Uruchom()
        Wczytaj(Plik_Maj())
        Dim Xml = Eksportuj()
        Assert.Equal({Miesiac & "-01", Miesiac & "-10"}, {Pola(Xml, "DataOd")(0), Pola(Xml, "DataDo")(0)})
        ' The company NIP keeps only its digits, while in 451 a buyer's PL prefix stays and the
        ' dashes go, and an empty NIP becomes "brak".
        Assert.Equal({"5250000000", "Przewozy & Syn Sp. z o.o."}, {Pola(Xml, "NIP")(0), Pola(Xml, "PelnaNazwa")(0)})
        Assert.Equal({"1", "2", "3", "4"}, Pola(Xml, "LpSprzedazy"))
        Assert.Equal({"1234563218", "PL5260001246", "brak", "1112223344"}, Pola(Xml, "NrKontrahenta"))
        ' "&" turns into a space in the buyer's name but stays in the company name.
        Assert.Equal("Alfa   Beta", Pola(Xml, "NazwaKontrahenta")(0))
        ' F/3 has no recipient address, so its pickup address is used instead.
        Assert.Equal({"ul. Długa 1, Warszawa", "ul. Leśna 4", "ul. Polna 3", "ul. Wąska 5"}, Pola(Xml, "AdresKontrahenta"))
        Assert.Equal(Miesiac & "-03", Pola(Xml, "DataSprzedazy")(2))
        ' Amounts use a dot and drop trailing zeros: F/1 gives K_19 and K_20, F/2 gives K_17 and
        ' K_18, F/3 gives K_13, and F/4 at 12 % gives no K_ field, so five in all.
        Assert.Equal({"100", "23", "21.31", "1.7", "50"}, {"K_19", "K_20", "K_17", "K_18", "K_13"}.SelectMany(Function(K) Pola(Xml, K)))
        Assert.Equal(5, Xml.Descendants().Count(Function(E) E.Name.LocalName.StartsWith("K_")))
        ' 23 + 1,70 + 0 + 1,20 = 25,90, written as 25.9.
        Assert.Equal({"4", "25.9"}, {Pola(Xml, "LiczbaWierszySprzedazy")(0), Pola(Xml, "PodatekNalezny")(0)})
    End Sub

    <Fact>
    Public Sub Eksport_przerwany_blednym_wierszem_zwalnia_plik_i_okno()
        Uruchom()
        ' A gross of "sto" is not a number, so the export stops at this row.
        Wczytaj(Plik_CSV(Maj, "F/1," & Miesiac & "-02,Alfa,123-456-32-18,ul. Długa 1,,""100,00"",""23,00"",""sto"",Przewozy,PL 525-000-00-00"))
        Wybierz_Folder()
        ' No answer is queued for a closing message, and 469 checks that no closing message
        ' appeared.
        Okno.Button_Zapisz.PerformClick()
        Assert.True(Okno.Enabled)
        Assert.True(Okno.Button_Zapisz.Enabled)
        Assert.NotEqual("", Okno.TSL_Status.Text)
        Assert.DoesNotContain(Komunikaty, Function(K) K.Contains("Zakończono"))
        ' Opening the partly written file with FileShare.None only succeeds once the export has
        ' released it.
        File.Open(Assert.Single(Directory.GetFiles(Folder, "*.xml")), FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub Eksport_pomija_pozycje_bez_NIP()
        Uruchom()
        Wczytaj(Plik_Maj())
        ' F/3 is dropped and the remaining rows are numbered 1 to 3.
        Kontrolka(Of CheckBox)("CheckBox_PomijajParagony").Checked = True
        Dim Xml = Eksportuj()
        Assert.Equal({"1234563218", "PL5260001246", "1112223344"}, Pola(Xml, "NrKontrahenta"))
        Assert.Equal({"1", "2", "3"}, Pola(Xml, "LpSprzedazy"))
        Assert.Equal("3", Pola(Xml, "LiczbaWierszySprzedazy")(0))
    End Sub

    <Fact>
    Public Sub Daty_w_DEMO_od_1_do_10_dnia_miesiaca()
        Uruchom()
        Dim Od = Kontrolka(Of DateTimePicker)("DateTimePicker1"), Do_ = Kontrolka(Of DateTimePicker)("DateTimePicker2")
        ' The 15th of next month: setting Od to it should give the 1st (15 − 14) and the 10th (15
        ' − 5) of that month.
        Dim Nastepny = New Date(Today.Year, Today.Month, 15).AddMonths(1)
        Od.Value = Nastepny
        Assert.Equal({Nastepny.AddDays(-14), Nastepny.AddDays(-5)}, {Od.Value.Date, Do_.Value.Date})
        ' A Do two months earlier should still leave both dates in the month that Od set.
        Do_.Value = Nastepny.AddMonths(-2)
        Assert.Equal({Nastepny.AddDays(-14), Nastepny.AddDays(-5)}, {Od.Value.Date, Do_.Value.Date})
    End Sub

    <Fact>
    Public Sub Konfiguracja_zmienia_format_pliku()
        Uruchom()
        Dim Konfiguracja = Okno._Form_Opcje.Items.Cast(Of ToolStripItem).First(Function(I) I.Text = "Konfiguracja")
        Dim Wybory As ComboBox() = Nothing
        ' Anuluj must leave the format unchanged, and Zapisz must apply it at once, without a
        ' restart.
        For Each Przycisk In {"Anuluj", "Zapisz"}
            Odpowiedzi.Enqueue(Sub(D)
                                   ' Wybory holds the drop-downs of the last Form2 that opened;
                                   ' the last one is the file format.
                                   Wybory = D.Controls.Find("TLP_Parametry", True)(0).Controls.OfType(Of ComboBox).ToArray()
                                   Wybory.Last().SelectedItem = "do kwietnia 2024"
                                   Kliknij(D, Przycisk)
                               End Sub)
            Konfiguracja.PerformClick()
            Assert.Equal(If(Przycisk = "Anuluj", "od maja 2024", "do kwietnia 2024"), Okno.format_pliku)
        Next
        Assert.Equal({"Nie", "tak", "do kwietnia 2024"}, Wybory.Select(Function(C) C.Text))
        Assert.Equal({"do kwietnia 2024", "od maja 2024"}, Wybory.Last().Items.Cast(Of String))
        ' After the restart the chosen format is read back from the registry.
        Uruchom()
        Assert.Equal("do kwietnia 2024", Okno.format_pliku)

        Wczytaj(Plik_CSV("Numer faktury,Data,Odbiorca,NIP odbiorcy,Adres odbiorcy,Adres odbioru,Cena netto,VAT,Cena brutto,Nazwa Firmy (Kierowca)",
                         "K/1," & Miesiac & "-04,Omega,999-888-77-66,,ul. Ogrodowa 7,""30,00"",""2,40"",""32,40"",Jan Nowak"))
        Dim Siatka = Kontrolka(Of DataGridView)("DGV_Dok")
        Assert.Equal({"K/1", "Omega", "999-888-77-66", "30,00"}, {"DGV_Dok_NumerPelny", "DGV_Dok_Kontrahent", "DGV_Dok_NIP", "DGV_Dok_Netto"}.Select(Function(K) CStr(Siatka.Rows(0).Cells(K).Value)))
        Dim Xml = Eksportuj()
        ' This layout has no company NIP column, so NIP is empty and PelnaNazwa comes from the
        ' driver column.
        Assert.Equal({"", "Jan Nowak"}, {Pola(Xml, "NIP")(0), Pola(Xml, "PelnaNazwa")(0)})
        Assert.Equal({"9998887766", "Omega", "ul. Ogrodowa 7", "30", "2.4"}, {"NrKontrahenta", "NazwaKontrahenta", "AdresKontrahenta", "K_17", "K_18"}.Select(Function(K) Pola(Xml, K)(0)))
    End Sub
End Class
