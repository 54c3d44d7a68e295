' Stand-in for the ERP's COM API (namespace CDNRVAT), written from its callers in src/.
Namespace CDNRVAT

    Public Enum EStawkaFlaga
        estfZW = 1
        estfPodatekOpodatkowany = 2
        estfNPO = 4
    End Enum

    Public Class RejestryVat
        Private ReadOnly Sesja As CDNBase.AdoSession

        Friend Sub New(s As CDNBase.AdoSession)
            Sesja = s
        End Sub

        ''' <summary>A new VAT record, written by the session's Save.</summary>
        Public Function AddNew() As VAT
            Dim v As New VAT(Sesja)
            Sesja.ZapisyVat.Add(v)
            Return v
        End Function
    End Class

    Public Class VAT
        Private ReadOnly Sesja As CDNBase.AdoSession
        Private ReadOnly Kody As New List(Of String)
        Private WalutaSymbol As String = "PLN"

        Friend Sub New(s As CDNBase.AdoSession)
            Sesja = s
        End Sub

        Public Property PodmiotTyp As Integer = 1
        Public Property PodID As Integer
        Public Property Podmiot As CDNHeal.Kontrahent
        Public Property NipE As String = ""
        Public Property JPK_FA As Integer
        Public Property Dokument As String = ""
        ''' <summary>1 purchase, 2 sales.</summary>
        Public Property Typ As Integer
        Public Property Rejestr As String = ""
        Public Property NrKSeF As String = ""
        ' Dates left unset (Date.MinValue) are saved as NULL.
        Public Property KSeFDataPrzyjecia As Date
        Public Property DataZap As Date
        Public Property DataWys As Date
        Public Property DataOpe As Date
        Public Property Termin As Date
        Public Property FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public Property Waluta As CDNHeal.Waluta
        Public Property WalutaDoVAT As CDNHeal.Waluta
        Public Property Korekta As Integer
        Public Property KorektaDo As String = ""
        Public ReadOnly Property Elementy As New VATElementy

        ''' <summary>
        ''' There is no exchange-rate table here: this only takes the currency symbol for the
        ''' record (WalutaDoVAT, else Waluta). Amounts are not recalculated.
        ''' </summary>
        Public Sub PrzeliczPoZmianieWaluty(pole As String)
            Dim w = If(WalutaDoVAT, Waluta)
            If w IsNot Nothing AndAlso w.Symbol <> "" Then WalutaSymbol = w.Symbol
        End Sub

        Public Sub DodajKodJPKV7Bezwarunkowo(kod As String)
            kod = (kod & "").Trim
            If kod <> "" AndAlso Not Kody.Contains(kod) Then Kody.Add(kod)
        End Sub

        ''' <summary>
        ''' "" when no saved record has the same document number and contractor (PodID); else
        ''' those records as "number (ID n)", joined with ", ". The mode is not used.
        ''' </summary>
        Public Function SprawdzDuplikatVATEx(tryb As Integer) As String
            Dim t = CDNBase.Db.Table(Sesja.Polaczenie, "SELECT VaN_VaNID, VaN_Dokument FROM cdn.VatNag WHERE VaN_Dokument = @p0 AND VaN_PodID = @p1 ORDER BY VaN_VaNID", Dokument, PodIDZapisu())
            Dim wynik As New List(Of String)
            For Each r As DataRow In t.Rows
                wynik.Add(CDNBase.Db.Text(r, "VaN_Dokument") & " (ID " & CDNBase.Db.Number(r, "VaN_VaNID") & ")")
            Next
            Return String.Join(", ", wynik)
        End Function

        Private Function PodIDZapisu() As Integer
            Return If(PodID = 0 AndAlso Podmiot IsNot Nothing, Podmiot.ID, PodID)
        End Function

        ''' <summary>Writes the record and its positions; the contractor's data is copied from Podmiot.</summary>
        Friend Sub Zapisz(cn As SqlConnection)
            Dim k = If(Podmiot, New CDNHeal.Kontrahent)
            Dim id = CDNBase.Db.Insert(cn, "cdn.VatNag", "VaN_Typ, VaN_Rejestr, VaN_Dokument, VaN_PodID, VaN_PodmiotTyp, VaN_KntAkronim, VaN_KntNazwa1, VaN_KntNazwa2, VaN_KntNazwa3, VaN_KntNipKraj, VaN_KntNipE, " &
                "VaN_KntUlica, VaN_KntKodPocztowy, VaN_KntMiasto, VaN_KntKraj, VaN_DataZap, VaN_DataWys, VaN_DataOpe, VaN_Termin, VaN_FPlId, VaN_Waluta, VaN_Korekta, VaN_KorektaDo, VaN_NrKSeF, VaN_KSeFDataPrzyjecia, VaN_JPK_FA, VaN_KodyJPK",
                Typ, Rejestr, Dokument, PodIDZapisu(), PodmiotTyp, k.Akronim, k.Nazwa1, k.Nazwa2, k.Nazwa3, k.NumerNIP.NIPKraj, If(String.IsNullOrEmpty(NipE), k.NipE, NipE),
                k.Adres.Ulica, k.Adres.KodPocztowyZKreska, k.Adres.Miasto, k.Adres.Kraj, DataZap.Date, DataWys.Date, DataOpe.Date, Termin.Date, FormaPlatnosci?.ID,
                WalutaSymbol, Korekta, KorektaDo, NrKSeF, KSeFDataPrzyjecia.Date, JPK_FA, String.Join(" ", Kody))
            For Each e In Elementy.Lista
                CDNBase.Db.Insert(cn, "cdn.VatTab", "VaT_VaNID, VaT_Stawka, VaT_Flaga, VaT_Odliczenia, VaT_Netto, VaT_VAT",
                                  id, CDec(e.Stawka), e.Flaga, e.Odliczenia, CDec(e.Netto), CDec(e.VAT))
            Next
        End Sub
    End Class

    Public Class VATElementy
        Friend ReadOnly Lista As New List(Of VATElement)

        Public Function AddNew() As VATElement
            Dim e As New VATElement
            Lista.Add(e)
            Return e
        End Function
    End Class

    Public Class VATElement
        Public Property Stawka As Double
        ''' <summary>EStawkaFlaga value.</summary>
        Public Property Flaga As Integer
        Public Property Odliczenia As Integer
        Public Property Netto As Double
        Public Property VAT As Double
    End Class

End Namespace
