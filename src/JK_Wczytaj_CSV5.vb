' Imports a semicolon-separated invoice CSV chosen by the user into the shared _Dokumenty
' collection and shows the result in the JKDGV grid. Wczytaj_CSV5 rewrites the file with uniform
' CRLF line endings into tmp_plik.csv, writes a schema.ini naming its 45 columns as text, and
' reads it through the ACE OLE DB text driver into a DataTable. Rows are sorted by invoice number
' and grouped so that each run of equal numbers becomes one Dokument_VAT_Class: the first row
' supplies header and buyer data, and every row adds one position and may add JPK codes. The
' form's Button_Zapisz is re-enabled only when the whole pass succeeds.
Imports System.IO
Imports System.Windows.Forms
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Struktury

Public Module JK_Wczytaj_CSV5
    ''' <summary>
    ''' Grid wrapper that Wczytaj_CSV5 clears of filters and refreshes with the imported documents;
    ''' it must hold an instance by the end of the import.
    ''' </summary>
    Public JKDGV As JKDGV_Class
    ''' <summary> Główna klasa przechowująca tablice z danymi </summary>
    Public _Dokumenty As New Dokumenty_VAT_Class


    ''' <summary>
    ''' _form is late-bound, so it must expose Button_Zapisz and Refresh; the button stays disabled
    ''' after a cancelled or failed import.
    ''' </summary>
    Sub Wczytaj_CSV5(_form As Object)

        Dim dt As New DataTable

        _form.Button_Zapisz.Enabled = False
        _form.Button_Zapisz.text = "Rozpocznij import"

        Dim ofd As New OpenFileDialog
        ofd.Filter = "Plik CSV|*.csv"
        ofd.FileName = "*.csv"
        ofd.ShowDialog()
        _form.Refresh()

        ' The previous import is discarded before the dialog result is known, so cancelling also
        ' leaves the collection empty.
        _Dokumenty.Dokumenty_VAT = Nothing


        ' The dialog's result is not read; an unchanged "*.csv" file name is taken as a cancel.
        If ofd.FileName <> "*.csv" Then


            JK_Progres_Pokaz_Center_Form(_form, JK_Progres)

            Try

                'Odczyt plików, usunięcie znaków końca linii, bo wyskakują problemy niestety pomimo ustawienia formatowania tekstu
                Dim reader As New StreamReader(ofd.FileName)
                Dim fileContent As String = reader.ReadToEnd()
                reader.Close()
                ' Turning every CRLF into LF and then every LF into CRLF gives uniform endings: a
                ' file with bare LF lines ends up with CRLF everywhere, and existing CRLFs are not
                ' doubled.
                fileContent = fileContent.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)

                ' The copy goes into the source file's folder, overwriting any earlier
                ' tmp_plik.csv, and is written with StreamWriter's default UTF-8 encoding.
                Dim writer As New StreamWriter(ofd.FileName.Replace(ofd.SafeFileName, "") & "tmp_plik.csv", False)
                writer.Write(fileContent)
                writer.Flush()
                writer.Close()

                ' schema.ini must sit in the same folder as the text file, and its section name
                ' must equal the table name used in the SQL; FileMode.Create replaces any
                ' schema.ini already there.
                Using sw As New IO.FileStream(ofd.FileName.Replace(ofd.SafeFileName, "") & "schema.ini", IO.FileMode.Create, IO.FileAccess.Write)
                    Using writer2 As StreamWriter = New StreamWriter(sw)

                        writer2.WriteLine("[tmp_plik.csv]")
                        writer2.WriteLine("ColNameHeader=True")
                        ' With no text delimiter, quotes are read as ordinary characters, so a
                        ' semicolon inside a field always starts a new column.
                        writer2.WriteLine("TextDelimiter=none")

                        writer2.WriteLine("Format=Delimited(;)")
                        writer2.WriteLine("DecimalSymbol=.")
                        writer2.WriteLine("DateTimeFormat=yyyy-MMM-dd")

                        'to odpowiada formatowaniu pliku, bo jeśli do tej częsci coś zostanie dodane to i w kwerendzie trzeba by uzupełnić
                        Dim _LK() As String = ("nr_faktury;rodzaj_faktury;data_wystawienia;data_wykonania_uslugi;miejscowosc;nabywca_nazwa;nabywca_nip;nabywca_pesel;nabywca_kod_pocztowy;nabywca_adres_ulica_nr;nabywca_miejscowosc;nabywca_panstwo;odbiorca_nazwa;odbiorca_kod_pocztowy;odbiorca_adres_ulica_nr;odbiorca_miejscowosc;odbiorca_panstwo;nazwa_pozycji;pozycja_kwota_netto;pozycja_stawka_vat;pozycja_kwota_vat;pozycja_kwota_brutto;pozycja_ilosc;j.m.;waluta;gtu;forma_platnosci;data_platnosci;data_splaty;status;sw;ee;tp;tt_wnt;tt_d;mr_t;mr_uz;I_42;I_63;b_spv;b_spv_dostawa;b_mpv_prowizja;nr_paragonu;uwagi;pkwiu").Split(";")
                        For i = 1 To _LK.Length
                            ' Every column is declared as Text, so numbers and dates reach the
                            ' DataTable as strings; for example, i = 1 writes "Col1=nr_faktury
                            ' Text Width 100". The row lookups below use these names.
                            writer2.WriteLine("Col" & i & "=" & _LK(i - 1) & " Text Width 100")
                        Next

                        writer2.Close()
                        writer2.Dispose()

                    End Using
                    sw.Close()
                    sw.Dispose()
                End Using

                ' Data Source is the folder, not the file; the driver treats each file in it as a
                ' table.
                Dim CS As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ofd.FileName.Replace(ofd.SafeFileName, "") & ";Extended Properties=""Text;HDR=Yes;IMEX=1;CharacterSet=65001"""


                ' In the demo version TOP 10 takes the first ten rows of the file before sorting,
                ' so an invoice whose rows go past the tenth keeps only its first positions.
                Dim sql As String = "SELECT " & IIf(_Czy_Wersja_Demo = True, " TOP  10 ", "") & " * FROM [" & "tmp_plik.csv" & "]   "

                Dim dbconx As New System.Data.OleDb.OleDbConnection(CS)
                dbconx.Open()
                Dim dbcmd As New System.Data.OleDb.OleDbCommand(sql, dbconx)
                Dim dbdar As New System.Data.OleDb.OleDbDataAdapter(dbcmd)
                dbdar.Fill(dt)
                dbdar.Dispose()
                dbcmd.Dispose()
                dbconx.Close()
                dbconx.Dispose()
                ' A failed delete does not abort the import; the temporary files are simply left
                ' behind.
                Try
                    File.Delete(ofd.FileName.Replace(ofd.SafeFileName, "") & "schema.ini")
                    File.Delete(ofd.FileName.Replace(ofd.SafeFileName, "") & "tmp_plik.csv")
                Catch ex As Exception
                    oo()
                End Try

                'sortowanie wierszy
                dt = dt.Select("1=1", "nr_faktury ASC").CopyToDataTable

                ' This placeholder receives positions only from rows whose number is blank; those
                ' match the empty NrPoprzedniego, never open a document, and are dropped when the
                ' first real number replaces the placeholder.
                Dim _NowyDokument As New Dokument_VAT_Class
                Dim NrPoprzedniego As String = ""

                For i = 0 To dt.Rows.Count - 1
                    Dim dr As DataRow = dt.Rows(i)



                    ' Numbers are compared trimmed and upper-cased, so "fv/1 " and "FV/1" fall
                    ' into one document.
                    If NrPoprzedniego.Trim.ToUpper <> dr("nr_faktury").ToString.Trim.ToUpper Then
                        If NrPoprzedniego.Trim <> "" Then
                            ' The finished previous document is stored only when a different
                            ' number appears; the last one is stored after the loop.
                            _Dokumenty.AddNew(_NowyDokument)
                        End If

                        _NowyDokument = New Dokument_VAT_Class

                        _NowyDokument.NrDokumentu = dr("nr_faktury") & ""
                        ' Only "FVAT" (any case, trimmed) gives a sales document; every other
                        ' value, including an empty cell, gives a purchase document.
                        _NowyDokument.TypRejestru = IIf((dr("rodzaj_faktury") & "").ToString.Trim.ToUpper = "FVAT", Dokument_VAT_Class._TypRejestru.Sprzedażowy, Dokument_VAT_Class._TypRejestru.Zakupowy)

                        _NowyDokument.Rejestr = IIf(_NowyDokument.TypRejestru = Dokument_VAT_Class._TypRejestru.Sprzedażowy, "Sprzedaż", "Zakup")



                        ' Concatenating with "" turns a DBNull cell into an empty string; empty
                        ' dates leave the document's own values untouched.
                        If (dr("data_wystawienia") & "").ToString.Trim <> "" Then _NowyDokument.DataWystawienia = dr("data_wystawienia") & ""
                        If (dr("data_wykonania_uslugi") & "").ToString.Trim <> "" Then _NowyDokument.DataOperacji = dr("data_wykonania_uslugi") & ""

                        _NowyDokument.Podmiot.Nazwa_rozbij_na_123(dr("nabywca_nazwa") & "")
                        _NowyDokument.Podmiot.NIP_rozbij_na_NIP_i_kraj(dr("nabywca_nip") & "")

                        _NowyDokument.Podmiot.PESEL = dr("nabywca_pesel") & ""
                        ' A non-empty PESEL marks the buyer as a private person; otherwise the
                        ' document is for a company.
                        _NowyDokument.Typ_NB = IIf(_NowyDokument.Podmiot.PESEL.Trim <> "", Dokument_Typ_NB_Enum.Osoba_Fizyczna, Dokument_Typ_NB_Enum.Firma)

                        _NowyDokument.Podmiot.Adres.KodPocztowy = dr("nabywca_kod_pocztowy") & ""
                        _NowyDokument.Podmiot.Adres.Ulica = dr("nabywca_adres_ulica_nr") & ""
                        _NowyDokument.Podmiot.Adres.Miasto = dr("nabywca_miejscowosc") & ""
                        _NowyDokument.Podmiot.Adres.Kraj = dr("nabywca_panstwo") & ""


                        _NowyDokument.Waluta = dr("waluta") & ""
                        _NowyDokument.FormaPlatnosci = dr("forma_platnosci") & ""
                        If (dr("data_platnosci") & "").ToString.Trim <> "" Then _NowyDokument.Termin = dr("data_platnosci") & ""

                        NrPoprzedniego = dr("nr_faktury").ToString.Trim.ToUpper

                    End If

                    ' Codes are checked on every row of the group, and the -1 lookup keeps each
                    ' distinct code at most once per document.
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod(dr("gtu") & "") = -1 Then _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = dr("gtu") & ""})

                    ' A flag counts only when the trimmed cell is exactly "T"; if any row of the
                    ' invoice sets it, the whole document carries the code.
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("sw") = -1 Then
                        If (dr("sw") & "").ToString.Trim = "T" Then

                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "sw"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("ee") = -1 Then
                        If (dr("ee") & "").ToString.Trim = "T" Then

                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "ee"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("tp") = -1 Then
                        If (dr("tp") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "tp"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("tt_wnt") = -1 Then
                        If (dr("tt_wnt") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "tt_wnt"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("tt_d") = -1 Then
                        If (dr("tt_d") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "tt_d"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("mr_t") = -1 Then
                        If (dr("mr_t") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "mr_t"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("mr_uz") = -1 Then
                        If (dr("mr_uz") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "mr_uz"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("I_42") = -1 Then
                        If (dr("I_42") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "I_42"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("I_63") = -1 Then
                        If (dr("I_63") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "I_63"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("b_spv") = -1 Then
                        If (dr("b_spv") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "b_spv"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("b_spv_dostawa") = -1 Then
                        If (dr("b_spv_dostawa") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "b_spv_dostawa"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("b_mpv_prowizja") = -1 Then
                        If (dr("b_mpv_prowizja") & "").ToString.Trim = "T" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "b_mpv_prowizja"})
                        End If
                    End If
                    If _NowyDokument.JPK_Kod_Odszukaj_By_Kod("fp") = -1 Then
                        ' A receipt number in any row of the invoice adds the "fp" code.
                        If (dr("nr_paragonu") & "").ToString.Trim <> "" Then
                            _NowyDokument.JPK_Kody_AddNew(New JPK_Kod_Class With {.Kod = "fp"})
                        End If

                    End If

                    ' Each CSV row becomes exactly one position; gross amount and quantity are not
                    ' read here.
                    Dim _Pozycja As New Dokument_VAT_Class.Pozycja
                    _Pozycja.Kategoria_Opis = dr("nazwa_pozycji")

                    ' The CSV uses "." as the decimal point. The conversion follows the current
                    ' culture, so the point becomes that culture's decimal separator.
                    _Pozycja.Netto = dr("pozycja_kwota_netto").ToString.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
                    ' The rate goes through CDbl under the current culture: "0.08" becomes "0,08"
                    ' in a comma culture and parses to 0.08.
                    _Pozycja.StawkaVAT = CDbl(dr("pozycja_stawka_vat").ToString.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator))
                    ' Every position is marked with the positive rate flag whatever its rate
                    ' value.
                    _Pozycja.StawkaVAT_Flaga = StawkaVAT_Flaga_Enum.Dodatni
                    _Pozycja.VAT = dr("pozycja_kwota_vat").ToString.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)

                    _NowyDokument.Pozycje_AddNew(_Pozycja)


                Next

                ' Stores the final group, which the loop never reaches because no later number
                ' follows it.
                If NrPoprzedniego.Trim <> "" Then
                    _Dokumenty.AddNew(_NowyDokument)
                End If


                JKDGV.Usun_Filtry_DGV()
                JKDGV.Odswiez_DGV(True, _Dokumenty.Dokumenty_VAT)


                ' Shrinking and restoring the width raises the grid's resize handling so it lays
                ' itself out again for the new data.
                JKDGV.Width -= 2 : JKDGV.Width += 2

                _form.Button_Zapisz.Enabled = True
                ' The button label shows how many documents were built, e.g. three distinct
                ' invoice numbers give 3.
                _form.Button_Zapisz.text = "Rozpocznij import, liczba dokumentów: " & _Dokumenty.Dokumenty_VAT.Length

            Catch ex As Exception

                JK_Progres_Ukryj(JK_Progres)
                ' Any failure, including driver, conversion or empty-file errors, is reported with
                ' its message, and the button stays disabled.
                JK_Komunikat(_Tlo.Komunikat_Błąd, _Ikona.Ikona_Error, "Błąd", ex.Message)
            End Try
            JK_Progres_Ukryj(JK_Progres)
        End If


    End Sub
    ''' <summary>
    ''' Shared progress indicator, centred on the form while the file is read and hidden when the
    ''' import ends or fails.
    ''' </summary>
    Public JK_Progres As New JK_Progress

    Public Licznik_Application_DoEvents As Integer = 0

End Module
