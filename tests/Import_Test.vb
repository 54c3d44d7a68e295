''' <summary>
''' Runs the whole program through its window on sample EPP files and checks what it books in the
''' company database. Each test empties the VAT records and the contractors above ID 2, takes the
''' one shared window from Start, loads a file with Otworz_Plik and imports with Importuj, which
''' returns the status log. Zapisy_VAT and Opis turn the booked headers into strings for the
''' asserts. Options changed on the shared window are put back in Finally so later tests see the
''' defaults.
''' </summary>
<Collection("Program")>
Public Class Import_Test

    ''' <summary>
    ''' Keys every VAT header by document number, with its payment form name (LEFT JOIN, so a header
    ''' without one still appears), its rate-line count and its net sum; ToDictionary throws on a
    ''' repeated number, so a document booked twice fails the test.
    ''' </summary>
    Private Function Zapisy_VAT() As Dictionary(Of String, DataRow)
        Return Sql("SELECT VaN_Dokument, VaN_Rejestr, VaN_PodID, VaN_KntNazwa1, VaN_KntNazwa2, VaN_KntNipKraj, VaN_KntNipE, VaN_Waluta, VaN_Korekta, VaN_KorektaDo, VaN_NrKSeF, VaN_KSeFDataPrzyjecia, VaN_KodyJPK, VaN_DataWys, VaN_Termin, FPl_Nazwa," &
                   " (SELECT COUNT(*) FROM cdn.VatTab WHERE VaT_VaNID = VaN_VaNID) AS Pozycje, (SELECT SUM(VaT_Netto) FROM cdn.VatTab WHERE VaT_VaNID = VaN_VaNID) AS Netto" &
                   " FROM cdn.VatNag LEFT JOIN cdn.FormyPlatnosci ON FPl_FPlId = VaN_FPlId").Rows.Cast(Of DataRow).ToDictionary(Function(r) r("VaN_Dokument").ToString)
    End Function

    ''' <summary>
    ''' Joins the named columns with "|", dates as yyyy-MM-dd so no time shows and DBNull as empty
    ''' text; VaN_Rejestr and VaN_PodID of FS 1/2024 give "Sprzedaż|2".
    ''' </summary>
    Private Function Opis(ByVal zapis As DataRow, ParamArray kolumny() As String) As String
        Return String.Join("|", kolumny.Select(Function(k) If(TypeOf zapis(k) Is Date, Format(zapis(k), "yyyy-MM-dd"), zapis(k).ToString)))
    End Function

    ''' <summary>
    ''' One import books all five documents and adds two contractors; the same file imported again
    ''' must be refused as five duplicates and add nothing.
    ''' </summary>
    <Fact>
    Public Sub Plik_1_11_Ksieguje_Dokumenty_A_Powtorka_To_Duplikaty()
        Wyczysc_Zapisy()
        Start()
        Otworz_Plik("biuro_1_11.epp")
        Dim status = Importuj()

        Dim zapisy = Zapisy_VAT()
        Assert.Equal(5, zapisy.Count)
        Assert.Equal("Sprzedaż|2|Hurtownia Hurtpol Sp. z o.o.|2024-01-31|2024-02-14|przelew|5261040828-20240131-0A1B2C3D4E-01|2024-02-01|TP GTU_01|2|150",
                     Opis(zapisy("FS 1/2024"), "VaN_Rejestr", "VaN_PodID", "VaN_KntNazwa1", "VaN_DataWys", "VaN_Termin", "FPl_Nazwa", "VaN_NrKSeF", "VaN_KSeFDataPrzyjecia", "VaN_KodyJPK", "Pozycje", "Netto"))
        ' IDs 1 and 2 survive Wyczysc_Zapisy, so every contractor above 2 came from this import.
        Dim nowi = Sql("SELECT Knt_KntID, Knt_Kod, Knt_NipKraj, Knt_Nip, Knt_Nazwa1 FROM cdn.Kontrahenci WHERE Knt_KntID > 2").Rows.Cast(Of DataRow).ToDictionary(Function(r) r("Knt_Kod").ToString)
        Assert.Equal({"7770000005", "DE123456789"}, nowi.Keys.OrderBy(Function(k) k))
        ' The new contractor's ID is read back because the database assigns it.
        Assert.Equal(nowi("7770000005")("Knt_KntID") & "|Sklep Nowak Jan Nowak|gotówka", Opis(zapisy("FS 2/2024"), "VaN_PodID", "VaN_KntNazwa1", "FPl_Nazwa"))
        ' The wrong NIP adds no contractor, so FS 3/2024 books under ID 1 with its long name split
        ' over two name columns.
        Assert.Equal("1|Firma Zły Numer Przedsiębiorstwo Produkcyjno-Handl|owe Sp. z o.o.", Opis(zapisy("FS 3/2024"), "VaN_PodID", "VaN_KntNazwa1", "VaN_KntNazwa2"))
        Assert.Equal(nowi("DE123456789")("Knt_KntID") & "|DE|123456789|EUR|TT_WNT", Opis(zapisy("FS 4/2024"), "VaN_PodID", "VaN_KntNipKraj", "VaN_KntNipE", "VaN_Waluta", "VaN_KodyJPK"))
        Assert.Equal("2|1|FS 1/2024|-10", Opis(zapisy("KFS 1/2024"), "VaN_PodID", "VaN_Korekta", "VaN_KorektaDo", "Netto"))
        Assert.Contains("Dodano kontrahenta: NOWAK , NIP: 7770000005", status)
        Assert.Contains("Błędny NIP: 1234567890 !", status)
        Assert.DoesNotContain(status, Function(l) l.StartsWith("Błąd generowania"))

        Otworz_Plik("biuro_1_11.epp")
        status = Importuj()
        Assert.Equal(5, status.Count(Function(l) l.StartsWith("Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): ")))
        Assert.Equal(5, Zapisy_VAT().Count)
        Assert.Equal(2, Sql("SELECT Knt_KntID FROM cdn.Kontrahenci WHERE Knt_KntID > 2").Rows.Count)
    End Sub

    ''' <summary>
    ''' With the unspecified-contractor option, each document whose contractor is missing books
    ''' under ID 1 with the buyer's name from the file and nothing is added, while documents of the
    ''' existing contractor keep ID 2.
    ''' </summary>
    <Fact>
    Public Sub Brakujacy_Kontrahenci_Ida_Na_Nieokreslonego_Z_Danymi_Nabywcy()
        Wyczysc_Zapisy()
        Start()
        Na_UI(Sub() CType(Okno.Controls.Find("RadioButton_Nieokreslony", True).First, RadioButton).Checked = True)
        Try
            Otworz_Plik("biuro_1_11.epp")
            Importuj()
        Finally
            Na_UI(Sub() CType(Okno.Controls.Find("RadioButton1", True).First, RadioButton).Checked = True)
        End Try
        Assert.Equal({"FS 1/2024 2 Hurtownia Hurtpol Sp. z o.o.", "FS 2/2024 1 Sklep Nowak Jan Nowak", "FS 3/2024 1 Firma Zły Numer Przedsiębiorstwo Produkcyjno-Handl", "FS 4/2024 1 Müller GmbH", "KFS 1/2024 2 Hurtownia Hurtpol Sp. z o.o."},
                     Zapisy_VAT().Values.Select(Function(z) z("VaN_Dokument") & " " & z("VaN_PodID") & " " & z("VaN_KntNazwa1")).OrderBy(Function(t) t))
        Assert.Equal(0, Sql("SELECT Knt_KntID FROM cdn.Kontrahenci WHERE Knt_KntID > 2").Rows.Count)
    End Sub

    ''' <summary>
    ''' With the contractor's code as acronym, a new contractor the ERP refuses to save (wrong NIP)
    ''' leaves its document on !NIEOKREŚLONY! with the buyer's data.
    ''' </summary>
    <Fact>
    Public Sub Odrzucony_Nowy_Kontrahent_Daje_Nieokreslonego()
        Wyczysc_Zapisy()
        Start()
        ' The flag is set on the form's field on the UI thread and cleared in Finally.
        Na_UI(Sub() Okno._Uzyj_Kodu_Jako_Akronimu = True)
        Try
            Otworz_Plik("biuro_1_11.epp")
            Assert.Contains("Błąd dodawania kontrahenta: Firma Zły Numer Przedsiębiorstwo Produkcyjno-Handl , NIP: 1234567890", Importuj())
        Finally
            Na_UI(Sub() Okno._Uzyj_Kodu_Jako_Akronimu = False)
        End Try
        Assert.Equal("1|Firma Zły Numer Przedsiębiorstwo Produkcyjno-Handl", Opis(Zapisy_VAT()("FS 3/2024"), "VaN_PodID", "VaN_KntNazwa1"))
    End Sub

    ''' <summary>
    ''' The import logs into the company chosen in the top strip; with none chosen it books nothing.
    ''' </summary>
    <Fact>
    Public Sub Import_Do_Firmy_Wybranej_W_Gornym_Pasku()
        Wyczysc_Zapisy()
        Wyczysc_Zapisy("CDN_Firma_Druga")
        Start()
        Otworz_Plik("oddzial_1_05.epp")
        Try
            ' With no company chosen the login fails and the import button stays enabled, so the
            ' user can choose one and import again.
            Na_UI(Sub() Okno.TSCB_Wielofirmowosc.SelectedIndex = -1)
            Assert.Contains("Błąd logowania do firmy: ", Importuj())
            Assert.True(Na_UI(Function() Okno.Button_Zapisz.Enabled))
            Na_UI(Sub() Okno.TSCB_Wielofirmowosc.Text = "Firma Druga")
            Importuj()
        Finally
            Na_UI(Sub() Okno.TSCB_Wielofirmowosc.Text = "Firma Demo")
        End Try
        ' Everything went to the second company: three documents there, none in the default one.
        Assert.Equal(0, Zapisy_VAT().Count)
        Assert.Equal(3, Sql("SELECT COUNT(*) FROM cdn.VatNag", "CDN_Firma_Druga").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Wersja_Demo_Ksieguje_Najwyzej_10_Dokumentow()
        Wyczysc_Zapisy()
        Start()
        Dim czesci = Czytaj_Plik("biuro_1_11.epp").Split({"[NAGLOWEK]"}, StringSplitOptions.None)
        ' Split drops the [NAGLOWEK] markers, so they are written back: the opening part, then
        ' twelve copies of section 2 renumbered 1/2024 to 12/2024, then section 6. The grid counts
        ' twelve, but the demo books ten.
        Zapisz_Plik("demo_12.epp", czesci(0) & String.Concat(Enumerable.Range(1, 12).Select(Function(n) "[NAGLOWEK]" & czesci(2).Replace("2/2024", n & "/2024"))) & "[NAGLOWEK]" & czesci(6))
        Otworz_Plik("demo_12.epp")
        Assert.Equal("Rozpocznij import, liczba faktur: 12", Na_UI(Function() Okno.Button_Zapisz.Text))
        Dim status = Importuj()
        Assert.Equal(10, Zapisy_VAT().Count)
        Assert.Contains("Wersja DEMO przenosi max 10 dokumentów!", status)
    End Sub

    ''' <summary>
    ''' Documents of oddzial_1_05.epp are booked under numbers without the FS prefix, which is off
    ''' by default.
    ''' </summary>
    <Fact>
    Public Sub Plik_1_05_Ksieguje_Starsza_Sciezka()
        Wyczysc_Zapisy()
        Start()
        Otworz_Plik("oddzial_1_05.epp")
        Importuj()
        Dim zapisy = Zapisy_VAT()
        Assert.Equal({"1/2024", "2/2024", "3/2024"}, zapisy.Keys.OrderBy(Function(k) k))
        Assert.Equal("Sprzedaż|2|2024-01-31|2024-02-14|TP|2|150", Opis(zapisy("1/2024"), "VaN_Rejestr", "VaN_PodID", "VaN_DataWys", "VaN_Termin", "VaN_KodyJPK", "Pozycje", "Netto"))
        Assert.Equal("Sklep Nowak Jan Nowak|7770000005|1|100", Opis(zapisy("2/2024"), "VaN_KntNazwa1", "VaN_KntNipE", "Pozycje", "Netto"))
        ' A buyer with a code and no NIP is not searched for by an empty NIP.
        Assert.Equal("1|Jan Kowalski|1|40", Opis(zapisy("3/2024"), "VaN_PodID", "VaN_KntNazwa1", "Pozycje", "Netto"))
    End Sub

End Class
