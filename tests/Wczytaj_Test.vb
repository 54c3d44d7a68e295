''' <summary>
''' Checks what loading an EPP file shows before any import: the documents in the grid, their fields
''' and the count on the import button. This includes files with missing or damaged parts and a
''' cancelled dialog. Nothing here books documents, so the database is not cleared; the tests only
''' load files into the one shared window. Variant files are built from the samples with Czytaj_Plik
''' and Zapisz_Plik.
''' </summary>
<Collection("Program")>
Public Class Wczytaj_Test

    Private Function Siatka() As DataTable
        Return Na_UI(Function() CType(CType(Start().Controls.Find("DGV", True).First, DataGridView).DataSource, DataTable))
    End Function

    ''' <summary>
    ''' Button text plus " (wyłączony)" when disabled, so one Equal checks both.
    ''' </summary>
    Private Function Przycisk_Importu() As String
        Return Na_UI(Function() Okno.Button_Zapisz.Text & If(Okno.Button_Zapisz.Enabled, "", " (wyłączony)"))
    End Function

    <Fact>
    Public Sub Plik_1_11_Pokazuje_Dokumenty_W_Siatce()
        Start()
        Otworz_Plik("biuro_1_11.epp")
        Assert.Equal("Rozpocznij import, liczba faktur: 5", Przycisk_Importu())
        Assert.True(Na_UI(Function() Okno.Controls.Find("GroupBox1", True).First.Visible))
        Dim dokumenty = Siatka().Rows.Cast(Of DataRow).ToDictionary(Function(r) r("nrDokumentu").ToString)
        Assert.Equal({"FS 1/2024", "FS 2/2024", "FS 3/2024", "FS 4/2024", "KFS 1/2024"}, dokumenty.Keys.OrderBy(Function(k) k))
        Dim fs1 = dokumenty("FS 1/2024")
        Assert.Equal("HURTPOL|Hurtownia Hurtpol Sp. z o.o.|5261040828|Polska 00-590 Warszawa ul. Marszałkowska 10|Sprzedaż|Przelew|PLN|TP GTU_01|2",
                     String.Join("|", {"Knt_Kod", "Knt_Nazwa", "Knt_NIP", "Knt_Adres", "Rejestr", "Fpl", "Waluta", "JPK_V7", "Liczba_pozycji"}.Select(Function(k) fs1(k).ToString)))
        ' Netto 150 plus VAT 27 gives Brutto 177.
        Assert.Equal({150D, 27D, 177D}, {CDec(fs1("Netto")), CDec(fs1("VAT")), CDec(fs1("Brutto"))})
        Assert.Equal({#2024-01-31#, #2024-01-31#, #2024-02-14#}, {CDate(fs1("Data_Wystawienia")), CDate(fs1("Data_Operacji")), CDate(fs1("Termin"))})
        Assert.Equal("5261040828-20240131-0A1B2C3D4E-01 2024-02-01", fs1("Numer_KSeF") & " " & fs1("Data_Repozytorium"))
        Assert.Equal("DE123456789 EUR TT_WNT", dokumenty("FS 4/2024")("Knt_NIP") & " " & dokumenty("FS 4/2024")("Waluta") & " " & dokumenty("FS 4/2024")("JPK_V7"))
        Assert.Equal("FS 1/2024", dokumenty("KFS 1/2024")("Korekta"))
        Assert.Equal("", dokumenty("FS 2/2024")("Numer_KSeF") & dokumenty("FS 2/2024")("JPK_V7"))
    End Sub

    ''' <summary>
    ''' A file whose sections follow each other without a blank line counts the same.
    ''' </summary>
    <Fact>
    Public Sub Plik_1_05_Liczy_Kazdy_Dokument_Raz()
        Start()
        Otworz_Plik("oddzial_1_05.epp")
        Assert.Equal("Rozpocznij import, liczba faktur: 3", Przycisk_Importu())
        ' Removing the blank line before each [NAGLOWEK] must leave the count at three.
        Zapisz_Plik("bez_odstepow.epp", Czytaj_Plik("oddzial_1_05.epp").Replace(vbCrLf & vbCrLf & "[NAGLOWEK]", vbCrLf & "[NAGLOWEK]"))
        Otworz_Plik("bez_odstepow.epp")
        Assert.Equal("Rozpocznij import, liczba faktur: 3", Przycisk_Importu())
    End Sub

    ''' <summary>
    ''' A document or rate line that can't be read is left out and reported; the rest of the file,
    ''' with its JPK and KSeF sections, is still read when the contractor section is missing, the
    ''' JPK section comes last or names the left-out document.
    ''' </summary>
    <Fact>
    Public Sub Plik_1_11_Z_Brakami_Czyta_Reszte_I_Zglasza_Pominiete()
        Start()
        ' Split drops the markers, which Join puts back. Section 1 loses the last value of one
        ' rate line, section 3 gets a quoted date where a number stood, and section 7 gains a line
        ' naming FS 3/2024. Section 6 is left out and section 8 goes before 7.
        Dim czesci = Czytaj_Plik("biuro_1_11.epp").Split({"[NAGLOWEK]"}, StringSplitOptions.None)
        czesci(1) = czesci(1).Replace("8.0000,50.00", "8.0000,")
        czesci(3) = czesci(3).Replace("""Kraków"",20240131000000", """Kraków"",""2024-01-31""")
        czesci(7) = czesci(7).Replace("""FS 4/2024""", """FS 3/2024"",0,1" & vbCrLf & """FS 4/2024""")
        Zapisz_Plik("braki.epp", String.Join("[NAGLOWEK]", {czesci(0), czesci(1), czesci(2), czesci(3), czesci(4), czesci(5), czesci(8).TrimEnd & vbCrLf & vbCrLf, czesci(7).TrimEnd & vbCrLf}))
        Otworz_Plik("braki.epp")
        Assert.Equal("Rozpocznij import, liczba faktur: 4", Przycisk_Importu())
        Dim dokumenty = Siatka().Rows.Cast(Of DataRow).ToDictionary(Function(r) r("nrDokumentu").ToString)
        Assert.Equal({"FS 1/2024", "FS 2/2024", "FS 4/2024", "KFS 1/2024"}, dokumenty.Keys.OrderBy(Function(k) k))
        ' Of the full file's two rate lines and net 150 for FS 1/2024, only the broken line is
        ' dropped: one line and 100,0000 remain.
        Assert.Equal("1|100,0000|TP GTU_01|5261040828-20240131-0A1B2C3D4E-01", String.Join("|", {"Liczba_pozycji", "Netto", "JPK_V7", "Numer_KSeF"}.Select(Function(k) dokumenty("FS 1/2024")(k).ToString)))
        Assert.Equal("TT_WNT", dokumenty("FS 4/2024")("JPK_V7"))
        Dim status = Linie_Statusu()
        Assert.Contains(status, Function(l) l.StartsWith("Błąd! Pominięto dokument FS 3/2024 => "))
        ' The message quotes the rate line as it was read, with the emptied value.
        Assert.Contains(status, Function(l) l.StartsWith("Błąd! Pominięto pozycję dokumentu FS 1/2024: ""8"",8.0000,,4.00,54.00 => "))
    End Sub

    <Fact>
    Public Sub Plik_1_05_1_Centrali_Czyta_Stawki_Z_Dalszych_Kolumn()
        Start()
        Otworz_Plik("centrala_1_05_1.epp")
        Assert.Equal("Rozpocznij import, liczba faktur: 2", Przycisk_Importu())
        ' centrala_1_05_1.epp has two documents; FS 2/2024 sums three rate lines to 250.
        Assert.Equal({"FS 1/2024 100,0000 1 Sprzedaż", "FS 2/2024 250,0000 3 Sprzedaż"}, Siatka().Rows.Cast(Of DataRow).Select(Function(r) r("nrDokumentu") & " " & r("Netto") & " " & r("Liczba_pozycji") & " " & r("Rejestr")).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub Anulowany_Wybor_Pliku_Nic_Nie_Wczytuje()
        Start()
        Otworz_Plik("biuro_1_11.epp")
        ' Cancelling the dialog after a load leaves no file loaded: the button is disabled again
        ' and dbo.JK_Obsluga_EPP_Nag holds no rows.
        Otworz_Plik(Nothing)
        Assert.Equal("Rozpocznij import (wyłączony)", Przycisk_Importu())
        Assert.Equal(0, Sql("SELECT COUNT(*) FROM dbo.JK_Obsluga_EPP_Nag").Rows(0)(0))
    End Sub

End Class
