''' <summary>
''' The main window: "Wczytaj plik CSV" loads the invoices into the grid through Wczytaj_CSV5,
''' which then enables Button_Zapisz.
''' </summary>
Public Class JK_Okno_Glowne
    Inherits Form

    ' Public: the module reaches it late-bound.
    Public Button_Zapisz As New Button With {.Text = "Rozpocznij import", .Enabled = False, .Dock = DockStyle.Top}
    Public Button_Wczytaj As New Button With {.Text = "Wczytaj plik CSV", .Dock = DockStyle.Top}

    Sub New()
        Text = "Import faktur VAT z pliku CSV"
        Size = New Drawing.Size(900, 500)
        JKDGV = New JKDGV_Class With {.Dock = DockStyle.Fill}
        Controls.AddRange({JKDGV, Button_Zapisz, Button_Wczytaj})
        AddHandler Button_Wczytaj.Click, Sub() Wczytaj_CSV5(Me)
    End Sub

    Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New JK_Okno_Glowne)
    End Sub

End Class
