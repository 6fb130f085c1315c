' Stand-in for the window parts of the maker's JK_Bibliotekax_4 library, which is not to be had
' here: the grid, the "please wait" window, the message box and the licence state that the CSV
' load uses, written from its calls.
Public Enum _Tlo
    Komunikat_Błąd
End Enum

Public Enum _Ikona
    Ikona_Error = MessageBoxIcon.Error
End Enum

Public Module JK_Funkcje

    ''' <summary> The licence state. No licence is held here, so demo mode stays on. </summary>
    Public ReadOnly _Czy_Wersja_Demo As Boolean = True

    ''' <summary> Shows the "please wait" window centred over the form. </summary>
    Sub JK_Progres_Pokaz_Center_Form(_Form As Form, _Progres As JK_Progress)
        _Progres.Location = New Point(_Form.Left + (_Form.Width - _Progres.Width) \ 2, _Form.Top + (_Form.Height - _Progres.Height) \ 2)
        _Progres.Show()
        _Progres.Refresh()
    End Sub

    Sub JK_Progres_Ukryj(_Progres As JK_Progress)
        _Progres.Hide()
    End Sub

    ''' <summary> A message box with the title, the text and the icon that _Ikona names. </summary>
    Sub JK_Komunikat(_Tlo As _Tlo, _Ikona As _Ikona, _Tytul As String, _Tekst As String)
        MessageBox.Show(_Tekst, _Tytul, MessageBoxButtons.OK, CType(_Ikona, MessageBoxIcon))
    End Sub

    ''' <summary> Called where a failure is let pass; does nothing. </summary>
    Sub oo()
    End Sub

End Module

Public Class JK_Progress
    Inherits Form

    Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        Size = New Size(220, 60)
        Controls.Add(New Label With {.Text = "Proszę czekać...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    End Sub

End Class

Public Class JKDGV_Class
    Inherits DataGridView

    Sub New()
        AllowUserToAddRows = False
        [ReadOnly] = True
    End Sub

    ''' <summary> Shows one row per document; _Nowe_Kolumny sets the columns anew. </summary>
    Sub Odswiez_DGV(_Nowe_Kolumny As Boolean, _Dokumenty() As Dokument_VAT_Class)
        If _Nowe_Kolumny Then
            Columns.Clear()
            For Each k In {"Numer", "Rejestr", "Data wystawienia", "Data operacji", "Termin", "Nabywca", "NIP", "Waluta", "Forma płatności"}
                Columns.Add(k, k)
            Next
        End If
        Rows.Clear()
        For Each d In If(_Dokumenty, {})
            Rows.Add(d.NrDokumentu, d.Rejestr, d.DataWystawienia, d.DataOperacji, d.Termin, d.Podmiot.Nazwa1, d.Podmiot.NIP, d.Waluta, d.FormaPlatnosci)
        Next
    End Sub

    ''' <summary> Shows the rows that a filter hid. </summary>
    Sub Usun_Filtry_DGV()
        For Each r As DataGridViewRow In Rows
            r.Visible = True
        Next
    End Sub

End Class
