' Stand-in for the ERP's COM API (namespace CDNHeal), written from its callers in src/.
Namespace CDNHeal

    Public Class Kontrahenci
        Private ReadOnly Sesja As CDNBase.AdoSession

        Friend Sub New(s As CDNBase.AdoSession)
            Sesja = s
        End Sub

        ''' <summary>The first contractor matching the program's WHERE text; throws when none does.</summary>
        Public Function Item(filter As String) As Kontrahent
            Dim r = CDNBase.Db.FirstRow(Sesja.Polaczenie, "SELECT TOP 1 * FROM cdn.Kontrahenci WHERE " & filter & " ORDER BY Knt_KntID")
            If r Is Nothing Then Throw New Exception("Nie znaleziono kontrahenta: " & filter)
            Dim t = Function(c As String) CDNBase.Db.Text(r, c)
            Dim k As New Kontrahent With {
                .ID = CDNBase.Db.Number(r, "Knt_KntID"), .PodmiotTyp = CDNBase.Db.Number(r, "Knt_PodmiotTyp"),
                .Akronim = t("Knt_Kod"), .KrajISO = t("Knt_KrajISO"),
                .Finalny = CDNBase.Db.Number(r, "Knt_Finalny"), .Export = CDNBase.Db.Number(r, "Knt_Export"),
                .Nazwa1 = t("Knt_Nazwa1"), .Nazwa2 = t("Knt_Nazwa2"), .Nazwa3 = t("Knt_Nazwa3")}
            k.NumerNIP.NIPKraj = t("Knt_NipKraj")
            k.NumerNIP.NipE = If(t("Knt_NipE") <> "", t("Knt_NipE"), t("Knt_Nip"))
            k.Adres.Ulica = t("Knt_Ulica")
            k.Adres.KodPocztowyZKreska = t("Knt_KodPocztowy")
            k.Adres.Miasto = t("Knt_Miasto")
            k.Adres.Kraj = t("Knt_Kraj")
            Sesja.Podmioty.Add(k)
            Return k
        End Function

        ''' <summary>A new contractor, written by the session's Save.</summary>
        Public Function AddNew() As Kontrahent
            Dim k As New Kontrahent
            Sesja.Podmioty.Add(k)
            Return k
        End Function
    End Class

    Public Class Kontrahent
        Public Property PodmiotTyp As Integer = 1
        Public Property ID As Integer
        Public Property Akronim As String = ""
        Public ReadOnly Property NumerNIP As New NIP
        Public Property KrajISO As String = ""
        Public Property Finalny As Integer
        Public Property Export As Integer
        Public Property Nazwa1 As String = ""
        Public Property Nazwa2 As String = ""
        Public Property Nazwa3 As String = ""
        Public ReadOnly Property Adres As New AdresPocztowy

        ''' <summary>The number without country prefix; same storage as NipE and NumerNIP.NipE.</summary>
        Public Property Nip As String
            Get
                Return NumerNIP.NipE
            End Get
            Set(value As String)
                NumerNIP.NipE = value
            End Set
        End Property

        Public Property NipE As String
            Get
                Return NumerNIP.NipE
            End Get
            Set(value As String)
                NumerNIP.NipE = value
            End Set
        End Property
    End Class

    Public Class NIP
        Private _kraj As String = "", _nip As String = ""

        ''' <summary>Country prefix, "" for Polish numbers.</summary>
        Public Property NIPKraj As String
            Get
                Return _kraj
            End Get
            Set(value As String)
                _kraj = If(value, "")
            End Set
        End Property

        Public Property NipE As String
            Get
                Return _nip
            End Get
            Set(value As String)
                _nip = If(value, "")
            End Set
        End Property

        ''' <summary>1 when valid, 0 when not. Polish: 10 digits with the checksum; others: letters/digits.</summary>
        Public Function SprawdzNIP(kraj As String, nip As String) As Integer
            kraj = (kraj & "").Trim.ToUpper
            nip = (nip & "").Replace(" ", "").Replace("-", "")
            If kraj = "" OrElse kraj = "PL" Then
                If Not nip Like "##########" Then Return 0
                Dim wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}, suma = 0
                For i = 0 To 8
                    suma += wagi(i) * (AscW(nip(i)) - 48)
                Next
                Return If(suma Mod 11 = AscW(nip(9)) - 48, 1, 0)
            End If
            If nip = "" Then Return 0
            For Each ch In nip
                If Not Char.IsLetterOrDigit(ch) Then Return 0
            Next
            Return 1
        End Function
    End Class

    Public Class AdresPocztowy
        Public Property Ulica As String = ""
        Public Property KodPocztowyZKreska As String = ""
        Public Property Miasto As String = ""
        Public Property Kraj As String = ""
    End Class

    Public Class FormyPlatnosci
        Private ReadOnly Sesja As CDNBase.AdoSession

        Friend Sub New(s As CDNBase.AdoSession)
            Sesja = s
        End Sub

        Public Function Item(filter As String) As FormaPlatnosci
            Dim r = CDNBase.Db.FirstRow(Sesja.Polaczenie, "SELECT TOP 1 * FROM cdn.FormyPlatnosci WHERE " & filter & " ORDER BY FPl_FPlId")
            If r Is Nothing Then Throw New Exception("Nie znaleziono formy płatności: " & filter)
            Return New FormaPlatnosci With {.ID = CDNBase.Db.Number(r, "FPl_FPlId"), .Nazwa = CDNBase.Db.Text(r, "FPl_Nazwa")}
        End Function
    End Class

    Public Class FormaPlatnosci
        Public Property ID As Integer
        Public Property Nazwa As String = ""
    End Class

    Public Class Waluty
        Private ReadOnly Sesja As CDNBase.AdoSession

        Friend Sub New(s As CDNBase.AdoSession)
            Sesja = s
        End Sub

        Public Function Item(filter As String) As Waluta
            Dim r = CDNBase.Db.FirstRow(Sesja.Polaczenie, "SELECT TOP 1 * FROM cdn.WalNazwy WHERE " & filter & " ORDER BY WNa_WNaID")
            If r Is Nothing Then Throw New Exception("Nie znaleziono waluty: " & filter)
            Return New Waluta With {.ID = CDNBase.Db.Number(r, "WNa_WNaID"), .Symbol = CDNBase.Db.Text(r, "WNa_Symbol")}
        End Function
    End Class

    Public Class Waluta
        Public Property ID As Integer
        Public Property Symbol As String = ""
    End Class

End Namespace
