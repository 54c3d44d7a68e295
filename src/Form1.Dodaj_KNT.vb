' Resolves the counterparty for one imported transaction header row and returns it as a
' CDNHeal.Kontrahent. The result is either the undefined fallback counterparty or a record in the
' CDN contractor collection. The tax number (or, optionally, the code column) is normalised, split
' into a country prefix and digits, and optionally validated. The outcome decides whether a new
' record is keyed by tax number, by code, or whether the record with ID 1 is kept. Name, address
' and export status come from fixed row columns, then the record is saved in its own session and
' re-read by acronym.
Imports System
Imports CDNBase
Imports CDNHeal
Imports CDNRVAT
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_Form_Notatnik
Imports JK_Bibliotekax_4.JK_NIP
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci


Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

#Region "TWORZENIE PODMIOTU"

    ''' <summary>
    ''' The row is read by position: 11 code, 13 name, 14 city, 15 postal code, 16 street, 17 tax
    ''' number, 59 country name, 60 country ISO code.
    ''' </summary>
    Public Function Dodaj_KNT(pom_tab_TraNag_row) As CDNHeal.Kontrahent

        Dim pom_Podmioty As New CDNHeal.Kontrahent

        If RadioButton_Nieokreslony.Checked Then
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!")
            pom_Podmioty = Uzyj_KNT_Nieokreslony(pom_Podmioty, pom_tab_TraNag_row)
        Else
            ' Spaces and dashes are removed and letters upper-cased, so "pl 123-45" becomes
            ' "PL12345"; with the code-as-acronym option an empty tax number is taken from the
            ' code column instead.
            Dim pNip As String = (pom_tab_TraNag_row(17) & "").ToString.Replace(" ", "").Replace("-", "").Trim.ToUpper
            If pNip.Trim = "" And _Uzyj_Kodu_Jako_Akronimu Then pNip = (pom_tab_TraNag_row(11) & "").ToString.Replace(" ", "").Replace("-", "").Trim.ToUpper

            Dim pKraj As String = JK_NIP_oddaj_Kraj(pNip)
            ' The detected country code is removed from the number and kept apart; when none is
            ' detected, the country column is used without changing the number.
            If pKraj.Trim <> "" Then pNip = pNip.Replace(pKraj, "")
            If pKraj.Trim = "" And Not (pom_tab_TraNag_row(60) & "").ToString.Trim = "" Then pKraj = (pom_tab_TraNag_row(60) & "").ToString.Trim.ToUpper

            ' Any number containing APILO is treated as having no tax number.
            If InStr(pNip.ToUpper, "APILO") > 0 Then
                pNip = ""
            End If


            'Otwarcie nowej sesji
            sesja_KNT = JK_OPT_Login.CreateSession

            Try

                'Dodanie kontrahenta.
                sesja_KNT = JK_OPT_Login.CreateSession

                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")

                ' Starts from the contractor with ID 1, which supplies the NumerNIP object used
                ' for validation and is returned unchanged when nothing new is added.
                pom_Podmioty = Podmioty.Item(" Knt_KntID = 1 ")


                If sprawdzanie_NIP Then
                    ' A result of 0 clears the number, which sends the flow into the code-based
                    ' branch below.
                    If pom_Podmioty.NumerNIP.SprawdzNIP(pKraj, pNip) = 0 Then
                        'Nip specjalny nie przechodzi walidacji NIP w Optima.
                        Form_Status_Dodaj_Opis("#PBłędny NIP: " & pNip & " !|Akronimem kontrahenta będzie: " & IIf(_Uzyj_Kodu_Jako_Akronimu, IIf((pom_tab_TraNag_row(11) & "").ToString.Trim <> "", (pom_tab_TraNag_row(11) & "").ToString.Trim, "!NIEOKREŚLONY!"), "!NIEOKREŚLONY!"))
                        pNip = ""
                    End If
                End If


                If pNip <> "" Then


                    pom_Podmioty = Podmioty.addNew

                    ' The prefix is kept for foreign numbers only: country "DE" and number "123"
                    ' give "DE123", while "PL" and "123" give "123".
                    pom_Podmioty.Akronim = IIf(pKraj <> "PL", pKraj, "") & pNip

                    pom_Podmioty.NumerNIP.NIPKraj = IIf(pKraj <> "PL", pKraj, "")
                    pom_Podmioty.NumerNIP.NipE = pNip

                    pom_Podmioty.KrajISO = (pom_tab_TraNag_row(60) & "").ToString.Trim.ToUpper

                    'Pole finalny określa czy będzie generowany kod kontrahenta
                    '0 - Akronim i NIP będą różne. Akronim generowany jest automatycznie,
                    '1 - Akronim i NIP takie same
                    pom_Podmioty.Finalny = 0

                Else

                    If (pom_tab_TraNag_row(11) & "").ToString.Trim <> "" Then

                        ' Without the option no record is added, so the acronym and tax fields are
                        ' written onto the ID 1 record loaded above.
                        If _Uzyj_Kodu_Jako_Akronimu Then
                            pom_Podmioty = Podmioty.addNew
                        End If

                        pom_Podmioty.Akronim = IIf(_Uzyj_Kodu_Jako_Akronimu, IIf((pom_tab_TraNag_row(11) & "").ToString.Trim <> "", (pom_tab_TraNag_row(11) & "").ToString.Trim, "!NIEOKREŚLONY!"), "!NIEOKREŚLONY!")

                        pom_Podmioty.NumerNIP.NIPKraj = IIf(pKraj <> "PL", pKraj, "")
                        pom_Podmioty.NumerNIP.NipE = pNip
                    Else
                        oo()
                    End If

                    pom_Podmioty.KrajISO = (pom_tab_TraNag_row(60) & "").ToString.Trim.ToUpper

                    'Pole finalny określa czy będzie generowany kod kontrahenta
                    '0 - Akronim i NIP będą różne. Akronim generowany jest automatycznie,
                    '1 - Akronim i NIP takie same
                    pom_Podmioty.Finalny = 1

                End If


                Dim pom_nip As String = pom_Podmioty.NumerNIP.NIPKraj
                ' Example: ISO "DE", a tax number and NIPKraj "DE" give 3; ISO "PL" gives 0. A
                ' foreign ISO with both values empty matches no branch and leaves Export as it
                ' was.
                If pom_Podmioty.KrajISO.Trim.ToUpper <> "POLSKA" And pom_Podmioty.KrajISO.Trim.ToUpper <> "PL" And pom_Podmioty.Nip.Trim <> "" And pom_nip <> "" Then
                    pom_Podmioty.Export = 3
                ElseIf pom_Podmioty.KrajISO.Trim.ToUpper <> "POLSKA" And pom_Podmioty.KrajISO.Trim.ToUpper <> "PL" And pom_Podmioty.Nip.Trim <> "" And pom_nip = "" Then
                    pom_Podmioty.Export = 6
                ElseIf pom_Podmioty.KrajISO.Trim.ToUpper <> "POLSKA" And pom_Podmioty.KrajISO.Trim.ToUpper <> "PL" And pom_Podmioty.Nip.Trim = "" And pom_nip <> "" Then
                    pom_Podmioty.Export = 10
                ElseIf pom_Podmioty.KrajISO.Trim.ToUpper = "POLSKA" Or pom_Podmioty.KrajISO.Trim.ToUpper = "PL" Or pom_Podmioty.KrajISO.Trim = "" Then
                    pom_Podmioty.Export = 0
                End If




                ' The name is cut into 50-character pieces, so a 120-character name fills Nazwa1
                ' with characters 1–50, Nazwa2 with 51–100 and Nazwa3 with 101–120.
                pom_Podmioty.Nazwa1 = Mid((pom_tab_TraNag_row(13) & "").ToString, 1, 50)
                pom_Podmioty.Nazwa2 = Mid((pom_tab_TraNag_row(13) & "").ToString, 51, 50)
                pom_Podmioty.Nazwa3 = Mid((pom_tab_TraNag_row(13) & "").ToString, 101, 50)

                pom_Podmioty.Adres.Ulica = (pom_tab_TraNag_row(16) & "").ToString

                pom_Podmioty.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(15) & "").ToString

                pom_Podmioty.Adres.Miasto = (pom_tab_TraNag_row(14) & "").ToString

                pom_Podmioty.Adres.Kraj = (pom_tab_TraNag_row(59) & "").ToString.Trim.ToUpper

                ' This block and the one below exclude each other, since one needs a non-empty tax
                ' number and the other an empty one, so the session is saved at most once.
                If pNip <> "" Then
                    sesja_KNT.Save()

                    JK_Redukuj_Pamiec()

                    Form_Status_Dodaj_Opis("#ZDodano kontrahenta: " & (pom_tab_TraNag_row(13) & "").ToString & " , NIP: " & IIf((pom_tab_TraNag_row(60) & "").ToString.Trim.ToUpper <> "PL", pKraj, "") & pNip)

                    'Pobranie nowo utworzonego kontrahenta
                    pom_Podmioty = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & pom_Podmioty.Akronim.Replace("'", "''") & "'")

                End If


                If _Uzyj_Kodu_Jako_Akronimu And (pom_tab_TraNag_row(11) & "").ToString.Trim <> "" And pNip.Trim = "" Then

                    sesja_KNT.Save()

                    JK_Redukuj_Pamiec()

                    Form_Status_Dodaj_Opis("#ZDodano kontrahenta: " & (pom_tab_TraNag_row(13) & "").ToString & " , Kod: " & pom_Podmioty.Akronim)

                    'Pobranie nowo utworzonego kontrahenta
                    pom_Podmioty = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & pom_Podmioty.Akronim.Replace("'", "''") & "'")

                End If

            Catch ex As Exception
                ' Any failure while building or saving falls back to the undefined counterparty
                ' instead of propagating.
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row(13) & "").ToString & " , NIP: " & pNip & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                pom_Podmioty = Uzyj_KNT_Nieokreslony(pom_Podmioty, pom_tab_TraNag_row)
            End Try


        End If

        Return pom_Podmioty

    End Function

#End Region

End Class
