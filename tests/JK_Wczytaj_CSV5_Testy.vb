''' <summary>
''' Tests of the CSV load, driven through the main window as Sub Main creates it. The module's
''' state is shared, so they stay in one class, which xunit runs one test at a time.
''' </summary>
Public Class JK_Wczytaj_CSV5_Testy
    Implements IDisposable

    ''' <summary>
    ''' The header row of every test file; Wiersz finds each column's slot by its position in this
    ''' list, so the 45 names must match the 45 slots of p.
    ''' </summary>
    Const Naglowek = "nr_faktury;rodzaj_faktury;data_wystawienia;data_wykonania_uslugi;miejscowosc;nabywca_nazwa;nabywca_nip;nabywca_pesel;nabywca_kod_pocztowy;nabywca_adres_ulica_nr;nabywca_miejscowosc;nabywca_panstwo;odbiorca_nazwa;odbiorca_kod_pocztowy;odbiorca_adres_ulica_nr;odbiorca_miejscowosc;odbiorca_panstwo;nazwa_pozycji;pozycja_kwota_netto;pozycja_stawka_vat;pozycja_kwota_vat;pozycja_kwota_brutto;pozycja_ilosc;j.m.;waluta;gtu;forma_platnosci;data_platnosci;data_splaty;status;sw;ee;tp;tt_wnt;tt_d;mr_t;mr_uz;I_42;I_63;b_spv;b_spv_dostawa;b_mpv_prowizja;nr_paragonu;uwagi;pkwiu"
    ''' <summary>
    ''' A fresh folder under the temp path for each test instance; Dispose deletes it with its
    ''' contents.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
    Private ReadOnly Okno As New JK_Okno_Glowne
    ''' <summary>
    ''' Set by the timer in Wczytaj when a window titled "Błąd" appears, and never reset within an
    ''' instance.
    ''' </summary>
    Private Blad As Boolean

    ''' <summary> One CSV line with the named columns set; the item and its amounts are given unless named. </summary>
    Private Function Wiersz(ParamArray pola() As String) As String
        ' Slots left unset are Nothing, which String.Join writes as an empty field.
        Dim p(44) As String
        ' Defaults go first, so a later named column overwrites them; "pozycja_stawka_vat="
        ' empties the rate. A name missing from the header gives index -1 and throws.
        For Each pole In {"nazwa_pozycji=Towar", "pozycja_kwota_netto=1.00", "pozycja_stawka_vat=23", "pozycja_kwota_vat=0.23"}.Concat(pola)
            p(Array.IndexOf(Naglowek.Split(";"c), pole.Split("="c)(0))) = pole.Split("="c)(1)
        Next
        Return String.Join(";", p)
    End Function

    ''' <summary>
    ''' Collects every descendant recursively, each child's own descendants before the child itself.
    ''' </summary>
    Private Function Kontrolki(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(k) Kontrolki(k).Concat({k}))
    End Function

    ''' <summary>
    ''' Writes the lines under the header and clicks the load button; the open dialog is then
    ''' answered with that file, or cancelled where no line is given. A "Błąd" message is noted
    ''' and closed.
    ''' </summary>
    Private Sub Wczytaj(ParamArray wiersze() As String)
        Directory.CreateDirectory(Folder)
        Dim plik = Path.Combine(Folder, "faktury.csv")
        ' Lines end with LF only, and the file ends with one.
        File.WriteAllText(plik, String.Join(vbLf, {Naglowek}.Concat(wiersze)) & vbLf)
        ' A WinForms timer ticks on the UI thread, so it can act only while a message loop pumps,
        ' such as the modal open dialog's.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form).ToList
                                   If f.Text = "Open" Then
                                       ' Finds the file-name box by its "*.csv" text; First throws
                                       ' if the dialog has none.
                                       If wiersze.Length > 0 Then Kontrolki(f).OfType(Of ComboBox).First(Function(c) c.Text = "*.csv").Text = plik
                                       Kontrolki(f).OfType(Of Button).First(Function(b) b.Text = If(wiersze.Length > 0, "Open", "Cancel")).PerformClick()
                                   ElseIf f.Text = "Błąd" Then
                                       Blad = True
                                       f.Close()
                                   End If
                               Next
                           End Sub
        Okno.Show()
        t.Start()
        ' PerformClick runs the load synchronously, so the timer is disposed only after the dialog
        ' and any message have closed.
        Okno.Button_Wczytaj.PerformClick()
        t.Dispose()
    End Sub

    Private Function Kody(d As Dokument_VAT_Class) As String
        ' Ordinal order puts upper case before lower case, so "GTU_12" comes before "tp" and the
        ' expected strings are fixed.
        Return String.Join(" ", d.JPK_Kody.Select(Function(k) k.Kod).OrderBy(Function(k) k, StringComparer.Ordinal))
    End Function

    <Fact>
    Sub Wczytanie_grupuje_wiersze_w_faktury()
        ' Rows "FV/1", "fv/1 " and "FV/1" are expected to form one invoice with three items: 12.50
        ' + 1.00 + 1.00 gives 14.5. Currency and type stay those of its first row.
        Wczytaj(Wiersz("nr_faktury=FV/1", "rodzaj_faktury=FVAT", "data_wystawienia=2024-01-15", "waluta=PLN", "nabywca_nip=PL1234567890", "gtu=GTU_12", "pozycja_kwota_netto=12.50"),
                Wiersz("nr_faktury=FV/2", "rodzaj_faktury=FVAT", "nabywca_pesel=80010112345", "gtu=GTU_06", "sw=T", "nr_paragonu=P/7"),
                Wiersz("nr_faktury=fv/1 ", "rodzaj_faktury=KOR", "waluta=EUR", "gtu=GTU_12", "tp=T"),
                Wiersz("nr_faktury=KOR/1", "rodzaj_faktury=KOR", "gtu=GTU_01"),
                Wiersz("nr_faktury=FV/1", "waluta=EUR", "gtu=GTU_12", "tp=T"))

        Dim d = _Dokumenty.Dokumenty_VAT
        Assert.False(Blad)
        Assert.Equal({"FV/1", "FV/2", "KOR/1"}, d.Select(Function(x) x.NrDokumentu))
        Assert.Equal({"Sprzedaż", "Sprzedaż", "Zakup"}, d.Select(Function(x) x.Rejestr))
        Assert.Equal({3, 1, 1}, d.Select(Function(x) x.Pozycje.Count))
        Assert.Equal(14.5D, d(0).Pozycje.Sum(Function(p) p.Netto))
        Assert.Equal("PLN", d(0).Waluta)
        Assert.Equal(New Date(2024, 1, 15), d(0).DataWystawienia)
        Assert.Equal(Dokument_Typ_NB_Enum.Firma, d(0).Typ_NB)
        Assert.Equal(Dokument_Typ_NB_Enum.Osoba_Fizyczna, d(1).Typ_NB)
        Assert.Equal("GTU_12 tp", Kody(d(0)))
        Assert.Equal("GTU_06 fp sw", Kody(d(1)))
        Assert.Equal(3, JKDGV.Rows.Count)
        Assert.True(Okno.Button_Zapisz.Enabled)
        Assert.Equal("Rozpocznij import, liczba dokumentów: 3", Okno.Button_Zapisz.Text)
        ' The load must leave no file other than the CSV in its folder.
        Assert.Equal({"faktury.csv"}, Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Sub Pusta_stawka_VAT_pokazuje_blad()
        ' An empty VAT rate on one row is expected to raise the error message and keep the import
        ' button disabled.
        Wczytaj(Wiersz("nr_faktury=FV/1"), Wiersz("nr_faktury=FV/2", "pozycja_stawka_vat="))

        Assert.True(Blad)
        Assert.False(Okno.Button_Zapisz.Enabled)
        Assert.Equal("Rozpocznij import", Okno.Button_Zapisz.Text)
    End Sub

    <Fact>
    Sub Anulowanie_czysci_wyniki()
        Wczytaj(Wiersz("nr_faktury=FV/1"))
        ' Without lines the dialog is cancelled, and the results of the earlier load must be
        ' cleared.
        Wczytaj()

        Assert.Null(_Dokumenty.Dokumenty_VAT)
        Assert.False(Okno.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Sub Wersja_demo_czyta_10_pierwszych_wierszy()
        ' Eleven rows: in demo mode only the first ten are read, so the eleventh, A/0, must be
        ' missing.
        Wczytaj(Enumerable.Range(1, 10).Select(Function(i) Wiersz("nr_faktury=FV/" & i)).Concat({Wiersz("nr_faktury=A/0")}).ToArray)

        Assert.Equal(10, _Dokumenty.Dokumenty_VAT.Length)
        Assert.DoesNotContain(_Dokumenty.Dokumenty_VAT, Function(d) d.NrDokumentu = "A/0")
    End Sub

    <Fact>
    Sub Wiersze_bez_numeru_sa_pomijane()
        ' The row with an empty number adds no item to FV/1.
        Wczytaj(Wiersz("nr_faktury=FV/1"), Wiersz("nr_faktury="))

        Assert.Equal(1, _Dokumenty.Dokumenty_VAT.Single.Pozycje.Count)
    End Sub

    <Fact>
    Sub Kwoty_z_kropka_niezaleznie_od_kultury()
        Dim kultura = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is switched for the load and restored in Finally so that later tests on this
        ' thread keep their own culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Wczytaj(Wiersz("nr_faktury=FV/1", "pozycja_kwota_netto=100.50", "pozycja_stawka_vat=8.5", "pozycja_kwota_vat=8.54"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = kultura
        End Try

        Dim p = _Dokumenty.Dokumenty_VAT.Single.Pozycje.Single
        Assert.Equal({100.5D, 8.5D, 8.54D}, {p.Netto, p.StawkaVAT, p.VAT})
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test, closing its window and deleting its folder.
        Okno.Close()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

End Class
