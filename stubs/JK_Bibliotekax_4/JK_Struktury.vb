' Stand-in for the JK_Struktury part of the maker's JK_Bibliotekax_4 library, which is not to be
' had here: only the members that the CSV load uses, written from its calls.
Namespace JK_Struktury

    Public Enum Dokument_Typ_NB_Enum
        Osoba_Fizyczna
        Firma
    End Enum

    Public Enum StawkaVAT_Flaga_Enum
        Dodatni
    End Enum

    Public Class JPK_Kod_Class
        Public Kod As String = ""
    End Class

    Public Class Adres_Class
        Public KodPocztowy, Ulica, Miasto, Kraj As String
    End Class

    Public Class Podmiot_Class
        Public Nazwa1, Nazwa2, Nazwa3, NIP, NIP_Kraj, PESEL As String
        Public Adres As New Adres_Class

        ''' <summary> Splits a name into three parts of at most 50 characters. </summary>
        Sub Nazwa_rozbij_na_123(_Nazwa As String)
            Nazwa1 = Mid(_Nazwa, 1, 50)
            Nazwa2 = Mid(_Nazwa, 51, 50)
            Nazwa3 = Mid(_Nazwa, 101)
        End Sub

        ''' <summary> Takes a leading two-letter country code off the tax number. </summary>
        Sub NIP_rozbij_na_NIP_i_kraj(_NIP As String)
            _NIP = _NIP.Trim
            NIP_Kraj = ""
            If _NIP Like "[A-Za-z][A-Za-z]*" Then NIP_Kraj = Left(_NIP, 2).ToUpper : _NIP = Mid(_NIP, 3).Trim
            NIP = _NIP
        End Sub
    End Class

    Public Class Dokument_VAT_Class

        Public Enum _TypRejestru
            Sprzedażowy
            Zakupowy
        End Enum

        Public Class Pozycja
            Public Kategoria_Opis As String
            Public Netto, StawkaVAT, VAT As Decimal
            Public StawkaVAT_Flaga As StawkaVAT_Flaga_Enum
        End Class

        Public NrDokumentu, Rejestr, Waluta, FormaPlatnosci As String
        Public TypRejestru As _TypRejestru
        Public DataWystawienia, DataOperacji, Termin As Date
        Public Podmiot As New Podmiot_Class
        Public Typ_NB As Dokument_Typ_NB_Enum
        Public JPK_Kody As New List(Of JPK_Kod_Class)
        Public Pozycje As New List(Of Pozycja)

        Sub JPK_Kody_AddNew(_Kod As JPK_Kod_Class)
            JPK_Kody.Add(_Kod)
        End Sub

        ''' <summary> The index of the code in JPK_Kody, or -1. </summary>
        Function JPK_Kod_Odszukaj_By_Kod(_Kod As String) As Integer
            Return JPK_Kody.FindIndex(Function(k) k.Kod = _Kod)
        End Function

        Sub Pozycje_AddNew(_Pozycja As Pozycja)
            Pozycje.Add(_Pozycja)
        End Sub
    End Class

    Public Class Dokumenty_VAT_Class
        Public Dokumenty_VAT() As Dokument_VAT_Class

        Sub AddNew(_Dokument As Dokument_VAT_Class)
            Dokumenty_VAT = If(Dokumenty_VAT, {}).Concat({_Dokument}).ToArray
        End Sub
    End Class

End Namespace
