' The data structures the program fills from an EPP file and reads back when it books the
' documents: the file's INFO, the VAT documents with their positions, contractor and JPK codes,
' and the additional settings a program registers for its settings dialog.
Public Module JK_Struktury

    Public Enum _Tak_Nie
        NIE = 0
        TAK = 1
    End Enum

    Public Enum Dokument_Typ_NB_Enum
        Netto = 0
        Brutto = 1
    End Enum

    Public Enum RodzajTransakcji_Enum
        Inne = 0
        Nabycie = 1
        WewnatrzWspolnotowaDostawaTowarow = 2
        WewnatrzWspolnotowaNabycieTowarow = 3
        Eksport = 4
        Usługa_telekomunikacyjna = 5
        Tajemna_dostawa = 6
    End Enum

    ''' <summary>
    ''' Values go straight into the ERP's VATElement.Flaga: 2 a taxed rate, 4 a rate that does not
    ''' apply (NPO).
    ''' </summary>
    Public Enum StawkaVAT_Flaga_Enum
        Zagrannica = 2
        OSS = 2
        NieDotyczy = 4
    End Enum

    Public Class MyApp_Par_Dodatkowe_Class

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                TextBox = 0
                ComboBox = 1
            End Enum

            Public Nazwa As String = ""
            Public Wartosc_Domyslna As String = ""
            Public Grupa As String = ""
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow = MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TextBox
            Public Wartosci() As String = {}
        End Class

        Public Lista As New List(Of Par_Dodatkowy)

        ''' <summary>
        ''' Registers a setting for the settings dialog. A setting not yet in the registry gets its
        ''' default there, so the first Rejestr_Odczytaj reads the default.
        ''' </summary>
        Public Sub AddNew(ByVal _Nazwa As String, ByVal _Wartosc_Domyslna As String, ByVal _Grupa As String, Optional ByVal _Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TextBox, Optional ByVal _Wartosci() As String = Nothing)
            Lista.Add(New Par_Dodatkowy With {.Nazwa = _Nazwa, .Wartosc_Domyslna = _Wartosc_Domyslna, .Grupa = _Grupa, .Typ = _Typ, .Wartosci = If(_Wartosci, New String() {})})
            If IsNothing(JK_Rejestry.Rejestr_Klucz.GetValue(_Nazwa)) Then JK_Rejestry.Rejestr_Zapisz(_Nazwa, _Wartosc_Domyslna)
        End Sub

    End Class

    Public Class Plik_EPP_Class

        Public Class INFO_Class
            Public Enum Cel_komunikacji_Enum
                Biuro_rachunkowe = 0
                Oddzial = 1
                Centrala = 2
            End Enum

            Public Wersja As String = ""
            Public Cel_komunikacji As Cel_komunikacji_Enum
            Public Strona_kodowa As Integer
            Public Informacja_o_programie As String = ""
            Public Kod_identyfikacyjny_nadawcy As String = ""
            Public Nazwa_skrocona_nadawcy As String = ""
            Public Nazwa_dluga_nadawcy As String = ""
            Public Miasto_nadawcy As String = ""
            Public Kod_pocztowy_nadawcy As String = ""
            Public Adres As String = ""
            Public NIP As String = ""
            Public Kod_magazynu As String = ""
            Public Nazwa_magazynu As String = ""
            Public Opis_magazynu As String = ""
            Public Analityka_magazynu As String = ""
            Public Dane_z_okresu As Boolean
            Public Poczatek_okresu As Date
            Public Koniec_okresu As Date
            Public Kto_wykonal_komunikacje As String = ""
            Public Kiedy_zostala_wykonana_komunikacja As Date
            Public Panstwo As String = ""
            Public Prefiks_panstwa_UE As String = ""
            Public NIP_unijny_nadawcy As String = ""
            Public Czy_nadawca_jest_unijny As Boolean
        End Class

        Public INFO As New INFO_Class

        ''' <summary>
        ''' An EPP date is yyyyMMddHHmmss; an empty or short text gives 0001-01-01.
        ''' </summary>
        Public Function DataSGT_to_Date(ByVal _Data As String) As Date
            _Data = (_Data & "").Trim
            If _Data.Length < 8 Then Return Date.MinValue
            Return New Date(CInt(_Data.Substring(0, 4)), CInt(_Data.Substring(4, 2)), CInt(_Data.Substring(6, 2)))
        End Function

    End Class

    Public Class Adres_Class
        Public Kraj As String = ""
        Public KodPocztowy As String = ""
        Public Miasto As String = ""
        Public Ulica As String = ""
    End Class

    Public Class Podmiot
        Public Kod As String = ""
        Public Nazwa As String = ""
        Public Nazwa1 As String = ""
        Public Nazwa2 As String = ""
        Public Nazwa3 As String = ""
        Public Nip As String = ""
        Public Nip_Kraj As String = ""
        Public Adres As New Adres_Class

        ''' <summary>
        ''' Keeps the whole name and splits it into the ERP's three 50-character name fields.
        ''' </summary>
        Public Sub Nazwa_rozbij_na_123(ByVal _Nazwa As String)
            Nazwa = _Nazwa & ""
            Nazwa1 = Mid(Nazwa, 1, 50)
            Nazwa2 = Mid(Nazwa, 51, 50)
            Nazwa3 = Mid(Nazwa, 101, 50)
        End Sub

        ''' <summary>
        ''' Spaces and dashes go out and an EU country prefix is split off: "DE 123-456-789" gives
        ''' Nip_Kraj "DE" and Nip "123456789".
        ''' </summary>
        Public Sub NIP_rozbij_na_NIP_i_kraj(ByVal _Nip As String)
            Nip = (_Nip & "").Replace(" ", "").Replace("-", "").Trim.ToUpper
            Nip_Kraj = JK_NIP.JK_NIP_oddaj_Kraj(Nip)
            If Nip_Kraj <> "" Then Nip = Nip.Substring(Nip_Kraj.Length)
        End Sub

        Public Function Nip_Pelny() As String
            Return Nip_Kraj & Nip
        End Function
    End Class

    Public Class JPK_Kod_Class
        Public Kod As String = ""
    End Class

    Public Class Dokument_VAT_Class

        Public Class Pozycja
            Public StawkaVAT As Double
            Public StawkaVAT_Flaga As StawkaVAT_Flaga_Enum
            Public Netto As Double
            Public VAT As Double
            Public Brutto As Double
        End Class

        Public Rejestr As String = ""
        Public TypRejestru As Integer
        Public NrDokumentu As String = ""
        Public Identyfikator_Obcy_Dokumentu As String = ""
        Public KorektaDo As String = ""
        Public Korekta As _Tak_Nie = _Tak_Nie.NIE
        Public Podmiot As New Podmiot
        Public Kategoria_Opis As String = ""
        Public DataWystawienia As Date
        Public DataOperacji As Date
        Public DataZapisu As Date
        Public Typ_NB As Dokument_Typ_NB_Enum
        Public FormaPlatnosci As String = ""
        Public Termin As Date
        Public Waluta As String = ""
        Public KursLicznik As String = ""
        Public RodzajTransakcji As RodzajTransakcji_Enum
        Public Numer_KSeF As String = ""
        Public Data_Repozytorium As Date?
        Public Pozycje() As Pozycja = {}
        Public JPK_Kody() As JPK_Kod_Class = {}

        Public Sub Pozycje_AddNew(ByVal _Pozycja As Pozycja)
            ReDim Preserve Pozycje(Pozycje.Length)
            Pozycje(Pozycje.Length - 1) = _Pozycja
        End Sub

        Public Sub JPK_Kody_AddNew(ByVal _Kod As JPK_Kod_Class)
            ReDim Preserve JPK_Kody(JPK_Kody.Length)
            JPK_Kody(JPK_Kody.Length - 1) = _Kod
        End Sub

        Public ReadOnly Property Razem_Netto As Double
            Get
                Return Pozycje.Sum(Function(p) p.Netto)
            End Get
        End Property

        Public ReadOnly Property Razem_Vat As Double
            Get
                Return Pozycje.Sum(Function(p) p.VAT)
            End Get
        End Property

    End Class

    Public Class Dokumenty_VAT_Class

        Public Dokumenty_VAT() As Dokument_VAT_Class = {}

        Public Sub AddNew(ByVal _Dokument As Dokument_VAT_Class)
            ReDim Preserve Dokumenty_VAT(Dokumenty_VAT.Length)
            Dokumenty_VAT(Dokumenty_VAT.Length - 1) = _Dokument
        End Sub

        ''' <summary>
        ''' The index of the document with this full number, or -1 when none has it.
        ''' </summary>
        Public Function Oddaj_DokumentID_By_NrPelny(ByVal _NrPelny As String) As Integer
            Return Array.FindIndex(Dokumenty_VAT, Function(d) d.NrDokumentu = _NrPelny)
        End Function

    End Class

End Module
