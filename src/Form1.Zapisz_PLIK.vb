' Saves parsed VAT documents into the Optima VAT register when the save button is clicked; the
' load button only calls Wczytaj_PLIK. Zapisz_PLIK may first clear old status entries, then logs
' in, then picks Dodaj_Vat_New for Subiekt GT, Nexo or Intum InConnector files of version 1.11 or
' 1.12 with Cel_Komunikacji 0, and Dodaj_Vat otherwise. Dodaj_Vat_New walks
' _Dokumenty_EPP.Dokumenty_VAT and opens a fresh session from JK_OPT_Login per document. In each
' session it finds or creates the contractor, fills a VAT record and its elements, and saves only
' when no duplicate is reported. Progress goes to the status form and TSL_Status.
Imports System.Data.OleDb
Imports JK_ImportVAT_EPP.JK_Obsluga_EPP
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Funkcje_Systemowe
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports JK_Bibliotekax_4.JK_Textbox
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Konwersje


Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click

        Wczytaj_PLIK()

    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click

        Zapisz_PLIK()

    End Sub

    Private Sub Zapisz_PLIK()

        ' The setting is trimmed and upper-cased, so only a value reading TAK clears previous
        ' statuses.
        If Rejestr_Odczytaj("Kasuj poprzednie statusy zawsze przed importem", False).ToString.Trim.ToUpper = "TAK" Then Form_Status_Kasuj_Poprzedne_Statusy()

        ' Import and disabling the button happen only after a successful login; a failed login
        ' leaves Zapisz enabled.
        If JK_CDN_Logowanie_OPT("KB;KP", TSCB_Wielofirmowosc, New CDNBase.Application, JK_OPT_Login) Then

            Form_Status_Opis_Ukryj_Liste()

            ' Example: Typ_Pliku "Nexo", Wersja_Pliku "1.12", Cel_Komunikacji 0 takes
            ' Dodaj_Vat_New, while Wersja_Pliku "1.10" falls to Dodaj_Vat.
            If (Typ_Pliku = "Subiekt GT" Or Typ_Pliku = "Nexo" Or Typ_Pliku = "Intum InConnector") And (Wersja_Pliku = "1.11" Or Wersja_Pliku = "1.12") And Cel_Komunikacji = 0 Then

                Dodaj_Vat_New()

            Else

                Dodaj_Vat()

            End If

            ' The button is disabled once either path returns, whatever happened to individual
            ' documents.
            Button_Zapisz.Enabled = False

        End If

    End Sub

    Sub Dodaj_Vat_New()

        Dim licznik As Integer = 0

        ' With an empty array nothing is written and Wylogowanie is not called; only the status
        ' label is reset below.
        If _Dokumenty_EPP.Dokumenty_VAT.Length > 0 Then

            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & _Dokumenty_EPP.Dokumenty_VAT.Length)

            If demo = True Then

                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")

            End If

            ' The outer Try keeps one document's unexpected failure from ending the loop.
            For Each Dokument As JK_Struktury.Dokument_VAT_Class In _Dokumenty_EPP.Dokumenty_VAT

                Try

                    ' licznik counts attempted documents, failed ones included, so the demo limit
                    ' below counts them too.
                    licznik = licznik + 1

                    Dim ElemLiczba As Integer

                    Form_Status_Dodaj_Opis("#SGeneruję zapisy vat (" & licznik & " z " & _Dokumenty_EPP.Dokumenty_VAT.Length & ") dokument: " & Dokument.NrDokumentu & " dla kontrahenta: " & Dokument.Podmiot.Nazwa1)

                    TSL_Status.Text = "(" & licznik & " z " & _Dokumenty_EPP.Dokumenty_VAT.Length & ") " & Dokument.NrDokumentu & vbNewLine & Dokument.Podmiot.Nazwa1

                    ' DoEvents lets the form repaint the progress text between documents.
                    My.Application.DoEvents()

                    Try

                        ' A new session per document means the Save below commits only that
                        ' document's objects.
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession

                        'Kontrahent

                        Dim Knt As CDNHeal.Kontrahent

                        Try

                            If Dokument.Podmiot.Nip_Pelny().Trim <> "" Then

                                ' The country filter is added only when Nip_Kraj is non-empty and
                                ' not PL, and quotes are doubled. Example: Nip_Kraj "DE", Nip
                                ' "123" gives "Knt_NipKraj = 'DE' and  Knt_Nip='123' ", while PL
                                ' gives " Knt_Nip='123' ".
                                Knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(IIf(Dokument.Podmiot.Nip_Kraj.Trim.ToUpper <> "PL" And Dokument.Podmiot.Nip_Kraj.Trim <> "", "Knt_NipKraj = '" & Replace(Dokument.Podmiot.Nip_Kraj, "'", "''") & "' and ", "") & " Knt_Nip='" & Replace(Dokument.Podmiot.Nip, "'", "''") & "' ")

                            Else

                                Form_Status_Dodaj_Opis_Debug("#P (Odszukanie kontrahenta - pusty NIP)")

                                Knt = Dodaj_KNT_New(Dokument.Podmiot)

                            End If

                        Catch ex As Exception

                            ' Any lookup error, including a contractor that cannot be found, falls
                            ' back to creating one from Dokument.Podmiot.
                            Form_Status_Dodaj_Opis_Debug("#PBłąd! (Odszukanie kontrahenta) => " & ex.Message)

                            Knt = Dodaj_KNT_New(Dokument.Podmiot)

                        End Try

                        'VAT

                        Dim Vat As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                        ' The VAT record takes its subject type, ID, object and NipE from the
                        ' contractor that was found or created.
                        Vat.PodmiotTyp = Knt.PodmiotTyp
                        Vat.PodID = Knt.ID
                        Vat.Podmiot = Knt

                        Vat.NipE = Knt.NipE

                        ' JPK_FA is set to 1 on every record written here.
                        Vat.JPK_FA = 1

                        Vat.Dokument = Dokument.NrDokumentu

                        Vat.Typ = Dokument.TypRejestru

                        Vat.Rejestr = Dokument.Rejestr

                        Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & Vat.Rejestr)

                        oo()

                        ' Data_Repozytorium is read through .Value, so the KSeF acceptance date is
                        ' set only when a value is present.
                        If IsNothing(Dokument.Data_Repozytorium) = False Then

                            Vat.KSeFDataPrzyjecia = Dokument.Data_Repozytorium.Value

                        End If

                        If IsNothing(Dokument.Numer_KSeF) = False Then

                            Vat.NrKSeF = Dokument.Numer_KSeF

                        End If

                        Try

                            ' 0001-01-01 is treated as an unset date. Example: DataZapisu left at
                            ' Date.MinValue formats to "0001-01-01", so DataZap takes
                            ' DataOperacji.
                            If IsDate(Dokument.DataZapisu) AndAlso Format(Dokument.DataZapisu, "yyyy-MM-dd") <> "0001-01-01" Then

                                Vat.DataZap = Format(Dokument.DataZapisu, "yyyy-MM-dd")

                            Else

                                Vat.DataZap = Dokument.DataOperacji

                            End If

                            Vat.DataWys = Dokument.DataWystawienia

                            Vat.DataOpe = Dokument.DataOperacji

                        Catch ex As Exception

                            ' A date error is logged but does not stop the record; the remaining
                            ' fields are still filled and saved.
                            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd! => ", ex)

                        End Try

                        ' The payment method is set here only when the user is not being asked for
                        ' it. A missing or unknown mapping leaves vat_FPL empty, which becomes
                        ' przelew.
                        If czy_pytac_FPL = False Then

                            Dim vat_FPL As String = ""

                            Try

                                ' The lookup key is trimmed and upper-cased, so " gotówka " only
                                ' matches a key stored as "GOTÓWKA".
                                If mapowanie_FPL.ContainsKey(Dokument.FormaPlatnosci.Trim.ToUpper) = True Then

                                    mapowanie_FPL.TryGetValue(Dokument.FormaPlatnosci.Trim.ToUpper, vat_FPL)

                                    oo()

                                End If

                            Catch ex As Exception

                                oo()

                                If IsNothing(ex.InnerException) = False Then

                                    Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (mapowanie_FPL) " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message & vbNewLine & Dokument.NrDokumentu)

                                Else

                                    Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (mapowanie_FPL) " & vbNewLine & ex.Message & vbNewLine & Dokument.NrDokumentu)

                                End If

                            End Try

                            If vat_FPL = "" Then

                                Form_Status_Dodaj_Opis("#PBrak mapowania formy płatności (" & Dokument.FormaPlatnosci & ") użyję: przelew!")

                                vat_FPL = "przelew"

                            End If

                            ' The payment form is looked up by name, with single quotes doubled.
                            Vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Replace(vat_FPL, "'", "''") & "'")

                        End If

                        ' The currency code is trimmed and upper-cased before comparing; any code
                        ' other than PLN sets both Waluta and WalutaDoVAT and then recalculates.
                        If Dokument.Waluta.Trim.ToUpper <> "PLN" Then

                            Dim waluta As CDNHeal.Waluta 'ustawienie waluty jest konieczne ze wzgledu na sterowanie kursem

                            waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & Replace(Dokument.Waluta.Trim.ToUpper, "'", "''") & "'")

                            Vat.Waluta = waluta

                            Vat.WalutaDoVAT = waluta

                            Vat.PrzeliczPoZmianieWaluty("Waluta")

                            oo()

                        End If

                        ' The same 0001-01-01 rule applies: an unset due date leaves Termin
                        ' untouched.
                        If IsDate(Dokument.Termin) AndAlso Format(Dokument.Termin, "yyyy-MM-dd") <> "0001-01-01" Then

                            Vat.Termin = Format(Dokument.Termin, "yyyy-MM-dd")

                        End If

                        ' Only documents marked Tak get the correction flag and the KorektaDo
                        ' reference.
                        If Dokument.Korekta = _Tak_Nie.Tak Then

                            Vat.Korekta = 1

                            Vat.KorektaDo = Dokument.KorektaDo

                        End If

                        ' A document with no JPK code list is skipped here; otherwise each code is
                        ' added without conditions.
                        If IsNothing(Dokument.JPK_Kody) = False Then

                            For Each JPK_Kod As JPK_Kod_Class In Dokument.JPK_Kody

                                Vat.DodajKodJPKV7Bezwarunkowo(JPK_Kod.Kod)

                            Next

                        End If

                        ' ElemLiczba restarts for each document and only drives the "n of m"
                        ' progress text.
                        ElemLiczba = 0

                        For Each Pozycja As Dokument_VAT_Class.Pozycja In Dokument.Pozycje

                            ElemLiczba = ElemLiczba + 1

                            Dim Elem As CDNRVAT.VATElement = Vat.Elementy.AddNew()

                            Elem.Stawka = Pozycja.StawkaVAT

                            Elem.Flaga = Pozycja.StawkaVAT_Flaga

                            ' Odliczenia is set to 1 on every element.
                            Elem.Odliczenia = 1

                            'Kwoty

                            Elem.Netto = Pozycja.Netto

                            Elem.VAT = Pozycja.VAT

                            Form_Status_Dodaj_Opis("     Dodaję pozycję (" & ElemLiczba & " z " & Dokument.Pozycje.Length & ") Netto: " & Format(Elem.Netto, "# ### ##0.00") & "  VAT: " & Format(Elem.VAT, "# ### ##0.00"))

                            TSL_Status.Text = "(" & licznik & " z " & _Dokumenty_EPP.Dokumenty_VAT.Length & ") dokument: " & Dokument.NrDokumentu & " dla kontrahenta: " & Dokument.Podmiot.Nazwa1 & vbNewLine & "(Pozycja dokumentu " & ElemLiczba & " z " & Dokument.Pozycje.Length & ") Netto: " & Format(Elem.Netto, "# ### ##0.00") & "  VAT: " & Format(Elem.VAT, "# ### ##0.00")

                        Next

                        ' An empty string means no duplicate was found. Any other value names the
                        ' clashing documents, and the session is left unsaved.
                        Dim Dup As String = Vat.SprawdzDuplikatVATEx(0)

                        If Dup = "" Then

                            JK_OPT_Sesja.Save()

                            ' Memory reduction runs only after a successful save.
                            JK_Redukuj_Pamiec()

                        Else

                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & Dup)

                        End If

                    Catch ex As Exception

                        ' The inner exception's message is added when there is one, followed by
                        ' the document number.
                        If IsNothing(ex.InnerException) = False Then

                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message & vbNewLine & Dokument.NrDokumentu)

                        Else

                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & Dokument.NrDokumentu)

                        End If

                    End Try

                    ' The demo check runs after the document is handled, so at most 10 documents
                    ' are attempted.
                    If licznik >= 10 And demo = True Then

                        Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!")

                        Exit For

                    End If

                Catch ex As Exception

                    Form_Status_Dodaj_Opis("#CBłąd! => " & Dokument.NrDokumentu)

                End Try

            Next

            ' Wylogowanie runs once after the loop, including after the demo Exit For.
            Wylogowanie(Nothing, False)

            My.Application.DoEvents()

        End If

        ' The status label is made visible and cleared whether or not any documents were
        ' processed.
        TSL_Status.Visible = True

        TSL_Status.Text = ""

    End Sub

End Class
