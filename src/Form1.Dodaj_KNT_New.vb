' Builds an Optima contractor (CDNHeal.Kontrahent) from a Podmiot structure, either by adding a
' new record or by reusing the shared record whose code is !NIEOKREŚLONY!. Dodaj_KNT_New picks the
' path from the radio button, the NIP check and the Podmiot code. It then fills the names, address
' and Export field, saves through sesja_KNT and re-reads the saved record by ID through
' JK_OPT_Sesja. Any exception on that path goes to Uzyj_KNT_Nieokreslony_New, which, like
' Uzyj_KNT_Nieokreslony, opens a new session into sesja_KNT and changes the fallback record only
' in memory.
Imports System.Data.SqlClient
Imports System.Reflection.Emit
Imports CDNBase
Imports CDNHeal
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_NIP
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


    ''' <summary>
    ''' Holds the CDN.Kontrahenci collection of the session used by Dodaj_KNT_New; calling addNew on
    ''' it creates each new record.
    ''' </summary>
    Private Podmioty As Object


    ''' <summary>
    ''' Returns one of three contractors: a newly saved one re-read by ID, the record with ID 1
    ''' carrying Podmiot's data when nothing was added, or the filled !NIEOKREŚLONY! record when
    ''' that option is selected or an error occurs.
    ''' </summary>
    Function Dodaj_KNT_New(ByVal Podmiot As JK_Bibliotekax_4.JK_Struktury.Podmiot) As CDNHeal.Kontrahent

        Dim rKontrahent_KNT As CDNHeal.Kontrahent = New CDNHeal.Kontrahent

        If RadioButton_Nieokreslony.Checked Then
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!")
            rKontrahent_KNT = Uzyj_KNT_Nieokreslony_New(rKontrahent_KNT, Podmiot)
        Else

            ' Utworzenie sesji optima.
            sesja_KNT = JK_OPT_Login.CreateSession

            'sprawdzenie czy udała się utworzyć sesja optima.
            Try
                sesja_KNT = JK_OPT_Login.CreateSession

                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
                ' Record ID 1 is the starting value, so the field assignments below have an object
                ' to write into even when no new record is added.
                rKontrahent_KNT = Podmioty.Item(" Knt_KntID = 1 ")

                Dim Mozna_Dodawac_Zwykly_Podmiot As Boolean = True

                ' A SprawdzNIP result of 0 marks the NIP as invalid, and the entity is then not
                ' added as a regular contractor; the code-based branch below handles it.
                If sprawdzanie_NIP Then
                    If rKontrahent_KNT.NumerNIP.SprawdzNIP(Podmiot.Nip_Kraj, Podmiot.Nip) = 0 Then
                        Form_Status_Dodaj_Opis("#PBłędny NIP: " & Podmiot.Nip_Pelny & " !|" & "Akronimem kontrahenta będzie: " & IIf(_Uzyj_Kodu_Jako_Akronimu = True, IIf(Podmiot.Kod.Trim <> "", Podmiot.Kod.Trim, "!NIEOKREŚLONY!"), "!NIEOKREŚLONY!"))
                        Mozna_Dodawac_Zwykly_Podmiot = False
                    End If
                End If

                ' A regular record needs a valid or unchecked NIP and a non-empty full NIP. Its
                ' akronim is the NIP with a prefix only for non-PL countries: Nip_Kraj "DE" with
                ' Nip "123" gives "DE123", while "PL" gives "123".
                If Mozna_Dodawac_Zwykly_Podmiot = True And Podmiot.Nip_Pelny.Trim <> "" Then
                    rKontrahent_KNT = Podmioty.addNew

                    rKontrahent_KNT.Akronim = IIf(Podmiot.Nip_Kraj <> "PL", Podmiot.Nip_Kraj, "") & Podmiot.Nip
                    rKontrahent_KNT.NumerNIP.NIPKraj = IIf(Podmiot.Nip_Kraj <> "PL", Podmiot.Nip_Kraj, "")
                    rKontrahent_KNT.NumerNIP.NipE = Podmiot.Nip

                    rKontrahent_KNT.KrajISO = JK_Oddaj_Kraj_UE_ISO(Podmiot.Adres.Kraj)
                    rKontrahent_KNT.Finalny = 0

                Else
                    ' A new record is created on this branch only when the code is non-empty and
                    ' _Uzyj_Kodu_Jako_Akronimu is set. Otherwise the fields are written onto the
                    ' ID 1 record.
                    If Podmiot.Kod.Trim <> "" Then
                        If _Uzyj_Kodu_Jako_Akronimu Then
                            rKontrahent_KNT = Podmioty.addNew
                        End If

                        ' The outer test already requires a non-empty code, so the akronim is the
                        ' trimmed code when the flag is set and !NIEOKREŚLONY! otherwise.
                        rKontrahent_KNT.Akronim = IIf(_Uzyj_Kodu_Jako_Akronimu = True, IIf(Podmiot.Kod.Trim <> "", Podmiot.Kod.Trim, "!NIEOKREŚLONY!"), "!NIEOKREŚLONY!")
                        rKontrahent_KNT.NumerNIP.NIPKraj = IIf(Podmiot.Nip_Kraj <> "PL", Podmiot.Nip_Kraj, "")
                        rKontrahent_KNT.NumerNIP.NipE = Podmiot.Nip
                    Else
                        oo()
                    End If

                    rKontrahent_KNT.KrajISO = JK_Oddaj_Kraj_UE_ISO(Podmiot.Adres.Kraj)
                    ' Finalny is 1 on this branch and 0 on the NIP branch.
                    rKontrahent_KNT.Finalny = 1
                End If

                Dim Podmiot_NIP_Kraj As String = rKontrahent_KNT.NumerNIP.NIPKraj

                ' Export depends on three facts: a country other than Polska or PL, a non-empty
                ' Nip, and a non-empty NIP country prefix. For KrajISO "DE" and Nip "123", prefix
                ' "DE" gives 3 and an empty prefix gives 6. An empty Nip with prefix "DE" gives
                ' 10. A foreign country with an empty Nip and an empty prefix matches no branch,
                ' so Export is left unchanged.
                If rKontrahent_KNT.KrajISO.Trim.ToUpper <> "POLSKA" And rKontrahent_KNT.KrajISO.Trim.ToUpper <> "PL" And rKontrahent_KNT.Nip.Trim <> "" And Podmiot_NIP_Kraj <> "" Then
                    rKontrahent_KNT.Export = 3
                ElseIf rKontrahent_KNT.KrajISO.Trim.ToUpper <> "POLSKA" And rKontrahent_KNT.KrajISO.Trim.ToUpper <> "PL" And rKontrahent_KNT.Nip.Trim <> "" And Podmiot_NIP_Kraj = "" Then
                    rKontrahent_KNT.Export = 6
                ElseIf rKontrahent_KNT.KrajISO.Trim.ToUpper <> "POLSKA" And rKontrahent_KNT.KrajISO.Trim.ToUpper <> "PL" And rKontrahent_KNT.Nip.Trim = "" And Podmiot_NIP_Kraj <> "" Then
                    rKontrahent_KNT.Export = 10
                ElseIf rKontrahent_KNT.KrajISO.Trim.ToUpper = "POLSKA" Or rKontrahent_KNT.KrajISO.Trim.ToUpper = "PL" Or rKontrahent_KNT.KrajISO.Trim = "" Then
                    rKontrahent_KNT.Export = 0
                End If

                rKontrahent_KNT.Nazwa1 = Podmiot.Nazwa1
                rKontrahent_KNT.Nazwa2 = Podmiot.Nazwa2
                rKontrahent_KNT.Nazwa3 = Podmiot.Nazwa3

                rKontrahent_KNT.Adres.Ulica = Podmiot.Adres.Ulica
                rKontrahent_KNT.Adres.KodPocztowyZKreska = Podmiot.Adres.KodPocztowy
                rKontrahent_KNT.Adres.Miasto = Podmiot.Adres.Miasto
                rKontrahent_KNT.Adres.Kraj = Podmiot.Adres.Kraj

                ' After saving, the record is re-read by its ID through JK_OPT_Sesja, and that
                ' object is returned. Only a record added above is saved: the record with ID 1,
                ' kept when nothing was added, only carries this entity's data in memory.
                If Podmiot.Nip_Pelny <> "" And (Mozna_Dodawac_Zwykly_Podmiot Or (_Uzyj_Kodu_Jako_Akronimu And Podmiot.Kod.Trim <> "")) Then
                    sesja_KNT.Save()
                    JK_Redukuj_Pamiec()
                    Form_Status_Dodaj_Opis("#ZDodano kontrahenta: " & Podmiot.Kod & " , NIP: " & IIf(Podmiot.Nip_Kraj <> "PL", Podmiot.Nip_Kraj, "") & Podmiot.Nip)
                    rKontrahent_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_KntID = " & rKontrahent_KNT.ID & " ")

                End If

                ' Saves and re-reads code-only entities whose Nip is empty. When the block above
                ' has also run, the save and the re-read happen a second time.
                If _Uzyj_Kodu_Jako_Akronimu And Podmiot.Kod.Trim <> "" And Podmiot.Nip.Trim = "" Then
                    sesja_KNT.Save()
                    JK_Redukuj_Pamiec()
                    Form_Status_Dodaj_Opis("#ZDodano kontrahenta: " & Podmiot.Nazwa1 & " , Kod: " & rKontrahent_KNT.Akronim)
                    rKontrahent_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_KntID = " & rKontrahent_KNT.ID & " ")

                End If

                oo()
            Catch ex As Exception
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & Podmiot.Nazwa1 & " , NIP: " & Podmiot.Nip_Pelny & "|" & "Użyję kontrahenta: !NIEOKREŚLONY!")
                rKontrahent_KNT = Uzyj_KNT_Nieokreslony_New(rKontrahent_KNT, Podmiot)
            End Try
        End If


        Return rKontrahent_KNT

    End Function

    ''' <summary>
    ''' Reads the row by position: 17 is the NIP with spaces and dashes removed, 13 the name, 16 the
    ''' street, 15 the postal code and 14 the city. The name is split into 50-character parts, so a
    ''' 120-character name puts characters 1–50 in Nazwa1, 51–100 in Nazwa2 and 101–120 in Nazwa3.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, ByVal pom_tab_TraNag_row As Object) As CDNHeal.Kontrahent

        ' Utworzenie sesji optima.
        sesja_KNT = JK_OPT_Login.CreateSession

        ' The passed-in rKontrahent_KNT is replaced by this lookup on Knt_Kod. Nothing here saves
        ' the changes, so they stay on the in-memory object the caller receives.
        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")

        rKontrahent_KNT.NipE = pom_tab_TraNag_row(17).ToString.Replace(" ", "").Replace("-", "").Trim
        rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(13) & "").ToString, 1, 50)
        rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(13) & "").ToString, 51, 50)
        rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(13) & "").ToString, 101, 50)
        rKontrahent_KNT.Adres.Ulica = If((pom_tab_TraNag_row(16) & "").ToString, "")
        rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(15) & "").ToString
        rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row(14) & "").ToString

        Return rKontrahent_KNT
    End Function

    ''' <summary>
    ''' Works like Uzyj_KNT_Nieokreslony but takes its fields from Podmiot. NipE receives Nip_Pelny
    ''' rather than Nip, and the country field is not set.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony_New(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, ByVal Podmiot As JK_Bibliotekax_4.JK_Struktury.Podmiot) As CDNHeal.Kontrahent

        ' Utworzenie sesji optima.
        sesja_KNT = JK_OPT_Login.CreateSession

        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")

        rKontrahent_KNT.NipE = Podmiot.Nip_Pelny
        rKontrahent_KNT.Nazwa1 = Podmiot.Nazwa1
        rKontrahent_KNT.Nazwa2 = Podmiot.Nazwa2
        rKontrahent_KNT.Nazwa3 = Podmiot.Nazwa3

        rKontrahent_KNT.Adres.Ulica = Podmiot.Adres.Ulica
        rKontrahent_KNT.Adres.KodPocztowyZKreska = Podmiot.Adres.KodPocztowy
        rKontrahent_KNT.Adres.Miasto = Podmiot.Adres.Miasto

        Return rKontrahent_KNT
    End Function


End Class
