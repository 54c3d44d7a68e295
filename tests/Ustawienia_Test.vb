''' <summary>
''' Changes an option through the settings dialog as a user would and checks that the next import
''' uses it, then resets the option in the registry so later tests import without the prefix.
''' </summary>
<Collection("Program")>
Public Class Ustawienia_Test

    Private Const Przedrostek As String = "Czy dodawać przedrostek do dokumentu <Tak/Nie>"

    ''' <summary>
    ''' The user turns the document-type prefix on in the settings dialog; the next import books the
    ''' documents with it.
    ''' </summary>
    <Fact>
    Public Sub Ustawienie_Zmienione_W_Oknie_Dziala_Przy_Imporcie()
        Wyczysc_Zapisy()
        Start()
        Try
            ' The returned check turns true only once the click handler returns, which the test
            ' waits for after closing the dialog.
            Dim koniec = Kliknij(CType(Okno.Controls.Find("_Form_Opcje", True).First, Button))
            Dim dialog = Czekaj_Na_Okno(Function(f) f.Text = "Ustawienia")
            Na_UI(Sub()
                      Dim pola = Kontrolki(dialog).ToList
                      Assert.Equal({"Mapowanie formy płatności EPP do formy płatności Optimy", "Użyj kodu kontrahenta jako akronimu w Optimie <Tak/Nie>", Przedrostek, "Czy przepisywać formę płatnoći z Kontrahenta", "Kasuj poprzednie statusy zawsze przed importem"},
                                   pola.OfType(Of Label).Skip(1).Select(Function(l) l.Text))
                      ' The drop-down is the control right after its label in Kontrolki order.
                      Dim lista = CType(pola(pola.FindIndex(Function(k) k.Text = Przedrostek) + 1), ComboBox)
                      Assert.Equal("Nie", lista.Text)
                      lista.Text = "Tak"
                      pola.OfType(Of Button).Single.PerformClick()
                  End Sub)
            Czekaj(koniec)
            Otworz_Plik("oddzial_1_05.epp")
            Importuj()
            ' With the prefix on, 1/2024 from oddzial_1_05.epp books as FS 1/2024.
            Assert.Equal({"FS 1/2024", "FS 2/2024", "FS 3/2024"}, Sql("SELECT VaN_Dokument FROM cdn.VatNag ORDER BY VaN_Dokument").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        Finally
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz(Przedrostek, "Nie")
        End Try
    End Sub

End Class
