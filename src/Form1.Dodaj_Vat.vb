' Books invoice rows already loaded into tbl_Faktury as VAT register records through the CDN COM
' objects, one document at a time. It reads the shared column layout flags in typ_pliku_EPP, the
' payment-form dictionary mapowanie_FPL, the JPK code table tbl_JPK_V7 and the demo and lookup
' switches held on the form. A logged-in JK_OPT_Login must exist before Dodaj_Vat runs, because
' each document opens its own session from it. Wylogowanie is called once, after every row has
' been processed. Progress and errors go to the status window and to TSL_Status.
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32

Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.Module_Status
Imports JK_Bibliotekax_4.JK_Date_Time
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_XML
Imports JK_Bibliotekax_4.JK_Przegladarka
Imports JK_Bibliotekax_4.Module_JK_Funkcje

Imports System.Windows.Forms

Imports CDNHeal
Imports CDNBase
Imports CDNRVAT

Imports System.Linq
Imports JK_Bibliotekax_4.JK_Module_Optima

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' Works in a fixed order. It picks column positions for the file's source and version and
    ''' reads the prefix setting. Then, for each row, it finds or creates the partner and fills the
    ''' record header, payment form, currency, due date and correction link. After that it adds JPK
    ''' codes and one element per rate line. Last, it saves the record only if the duplicate check
    ''' returns an empty string. Failures are caught per document, so one bad row never stops the
    ''' rest.
    ''' </summary>
    Public Sub Dodaj_Vat()
        'Określenie mapowania plików
        Dim mapowanie_plikow As Integer()
        ' Holds the payment-form column to search when the one in mapowanie_plikow(5) gives no
        ' match in mapowanie_FPL. Element 0 is read as tabela_dodatkowe_wyszukiwane(0).
        Dim tabela_dodatkowe_wyszukiwane As Integer()
        ' Rate, net and VAT column positions inside a rate line, in that order. The loop over rate
        ' lines sets these again for every line before they are read.
        Dim tabela_dodatkowe_komorki As Integer()
        ' typ_pliku_EPP(0) is compared with source program names and typ_pliku_EPP(1) with format
        ' version strings. mapowanie_plikow is then indexed by role: 0 partner name, 1 partner
        ' check field, 2 document number, 3 operation date, 4 issue date, 5 payment form, 6 due
        ' date, 7 corrected document number.
        Select Case typ_pliku_EPP(0)
            ' For this source group, version 1.05.1 is the only version with its own layout. Any
            ' other version falls into Case Else below.
            Case "IAI-Shop.com", "IdoSell Shop"
                Select Case typ_pliku_EPP(1)
                    Case "1.05.1"
                        ' This version reads the partner field (1) from column 17, the same column
                        ' read as the NIP in the partner lookup. The other layouts use column 11.
                        mapowanie_plikow = {13, 17, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {33} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {15, 16, 17} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                    Case Else
                        ' An untested version does not stop the import. The warning is shown, and
                        ' then the common layout with column 11 and payment-form column 33 is
                        ' used.
                        JK_Komunikat(JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo.Blue, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona.Ostrzezenie, "Uwaga!", "|Plik pochodzi z IAI-Shop / IdoSell Shop  wersja " & typ_pliku_EPP(1) & " " & typ_pliku_EPP(0) & "||Wersja ta nie była testowana z aplikacją!|Podczas importu mogą wystąpić nieprawidłowości odczytu danych.||Aby dostosować aplikację do tej wersji pliku, prześlij przykładowy plik na adres aplikacje@producent.example", , JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.Information)
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {33} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {15, 16, 17} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                End Select

            ' In this group, versions 1.04, 1.05, 1.11 and 1.12 search for the payment form in
            ' column 57. The 1.05.x and 1.07 versions search column 33.
            Case "Subiekt GT", "Kancelaria Komornika - VAT", "Pakiet firmy InsERT", "Nexo", "PYXIS", "Intum InConnector"
                Select Case typ_pliku_EPP(1)
                    Case "1.05.4", "1.05.1", "1.07", "1.05.5"
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {33} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {1, 2, 3} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                    ' Same document columns as the line above; only the fallback payment-form
                    ' column moves to 57.
                    Case "1.04", "1.05"
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {57} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {15, 16, 17} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                    Case "1.11"
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {57} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {0, 2, 3} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                    Case "1.12"
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {57} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {0, 2, 3} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                    ' Unknown versions from this group warn and then use the same layout as the
                    ' 1.05.x versions.
                    Case Else
                        JK_Komunikat(JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo.Blue, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona.Ostrzezenie, "Uwaga!", "|Plik pochodzi z Subiekta GT wersja " & typ_pliku_EPP(1) & " " & typ_pliku_EPP(0) & "||Wersja ta nie była testowana z aplikacją!|Podczas importu mogą wystąpić nieprawidłowości odczytu danych.||Aby dostosować aplikację do tej wersji pliku, prześlij przykładowy plik na adres aplikacje@producent.example", , JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.Information)
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {33} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {1, 2, 3} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                End Select

            ' Any source not named above lands here. Its version list matches the group above
            ' except that 1.12 is absent, so a 1.12 file from an unlisted source shows the warning
            ' and uses column 33.
            Case Else
                Select Case typ_pliku_EPP(1)
                    Case "1.05.4", "1.05.1", "1.07", "1.05.5"
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {33} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {1, 2, 3} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                    Case "1.04", "1.05"
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {57} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {15, 16, 17} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                    Case "1.11"
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {57} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {0, 2, 3} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)

                    ' Same warning and default layout as the other Case Else branches, with a
                    ' message that does not name a source.
                    Case Else
                        JK_Komunikat(JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo.Blue, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona.Ostrzezenie, "Uwaga!", "|Plik w wersji " & typ_pliku_EPP(1) & " " & typ_pliku_EPP(0) & "||Wersja ta nie była testowana z aplikacją!|Podczas importu mogą wystąpić nieprawidłowości odczytu danych.||Aby dostosować aplikację do tej wersji pliku, prześlij przykładowy plik na adres aplikacje@producent.example", , JK_Bibliotekax_4.JK_Funkcje_Graficzne._Button_Ikona.Information)
                        mapowanie_plikow = {13, 11, 6, 22, 21, 33, 34, 7}
                        'Dodatkowe informacje
                        tabela_dodatkowe_wyszukiwane = {33} 'Termin - domyślnie
                        tabela_dodatkowe_komorki = {1, 2, 3} 'VAT bez pierwszej kolumny (Netto/VAT/Stawka)
                End Select
        End Select

        ' The prefix is added only when the stored setting, trimmed and upper-cased, equals TAK;
        ' any other stored value leaves vat.Dokument as the bare number.
        Dim dodawanie_pre As Boolean = Rejestr_Odczytaj("Czy dodawać przedrostek do dokumentu <Tak/Nie>", False).ToString.Trim.ToUpper() = "TAK"

        '##############################################################################
        '### generowanie zapisów VAT ##################################################
        '##############################################################################

        Dim c As Integer = 0
        ' With no documents, nothing is generated and the logout at the end is skipped; only the
        ' status label is reset.
        If tbl_Faktury.Count > 0 Then
            ' The count covers every loaded document, even in demo mode where only the first ten
            ' are attempted.
            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & tbl_Faktury.Count)
            If demo Then Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")

            ' Reused for each row. It holds the header fields of the current document after quotes
            ' are stripped and the line is split.
            Dim tbl_Dane_Faktura As String() = Nothing 'Numer, Waluta,
            ' Reused for each rate line of the current document, after splitting and quote
            ' removal.
            Dim tbl_Dane_Ozn As String() = Nothing 'Stawki

            ' Each item is indexed twice: linia(0) is the document's header line as text, and
            ' linia(1) is the collection of its rate lines.
            For Each linia In tbl_Faktury
                Try
                    ' Apostrophes and double quotes are stripped before splitting on commas. A
                    ' comma inside a quoted field was already turned into a space when the file was
                    ' read (Wczytaj_PLIK), so the indices stay in place.
                    tbl_Dane_Faktura = linia(0).ToString.Replace("'", "").Replace(Chr(34), "").Split(",")

                    ' The counter rises for every row that reaches this point, so failed documents
                    ' also count toward the progress figures and the demo limit.
                    c += 1

                    ' IIf evaluates both of its branches, so the row must have enough fields for
                    ' column 4, for every mapped column named here and for mapowanie_plikow(1),
                    ' even when the partner name is empty. Otherwise the index error reaches the
                    ' outer Catch, which logs only the row.
                    Form_Status_Dodaj_Opis("#SGeneruję zapisy vat (" & c & " z " & tbl_Faktury.Count & ") dokument: " & tbl_Dane_Faktura(0).Trim & " " &
                        IIf(tbl_Dane_Faktura(0).Trim = "FZ", tbl_Dane_Faktura(4).ToString.Trim, tbl_Dane_Faktura(mapowanie_plikow(2)).ToString.Trim) &
                               " dla kontrahenta: " & IIf(tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim = "", "!NIEOKREŚLONY!", tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim & vbNewLine & tbl_Dane_Faktura(mapowanie_plikow(1)).ToString.Trim))

                    ' Only the partner name is shown in the status strip; the longer log line
                    ' above also shows the document number.
                    TSL_Status.Text = "(" & c & " z " & tbl_Faktury.Count & ") " & IIf(tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim = "", "!NIEOKREŚLONY!", tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim) & vbNewLine

                    ' Lets the form repaint the new status text before the slower COM calls that
                    ' follow.
                    My.Application.DoEvents()

                    'pobranie sesji
                    Try
                        ' A fresh session is created for each document, and its Save commits only
                        ' that document. An exception anywhere below jumps to this Try's Catch,
                        ' skipping Save, so earlier documents stay booked while this one is dropped.
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession

                        ' Holds the number used to search partners after spaces, dashes and any
                        ' country prefix are removed. It stays empty when no usable number was
                        ' found.
                        Dim Kontrah_NIP As String = ""
                        Dim Kontrah_NIP_Prefix As String = ""
                        Dim Kontrahent As CDNHeal.Kontrahent

                        ' Any exception while searching, including a partner that cannot be found,
                        ' is caught below. The row is then used to create a partner, so a document
                        ' always gets a partner unless creating it fails too.
                        Try
                            ' Only the mapped check field decides whether a lookup is tried. If it
                            ' is empty after removing spaces and dashes, the code goes straight to
                            ' creating a partner.
                            If tbl_Dane_Faktura(mapowanie_plikow(1)).ToString.Replace(" ", "").Replace("-", "").Trim <> "" Then

                                ' Column 17 is read directly, not through the mapping, so it is
                                ' the first NIP source for every layout. Column 11 is used only
                                ' when column 17 is empty and codes are used as acronyms.
                                If (tbl_Dane_Faktura(17) & "").ToString.Replace(" ", "").Replace("-", "").Trim <> "" Then
                                    Kontrah_NIP = (tbl_Dane_Faktura(17) & "").ToString.Replace(" ", "").Replace("-", "").Trim
                                Else

                                    If _Uzyj_Kodu_Jako_Akronimu Then
                                        Kontrah_NIP = (tbl_Dane_Faktura(11) & "").ToString.Replace(" ", "").Replace("-", "").Trim
                                    Else
                                        ' Without the code option, an empty column 17 leaves no
                                        ' number, which leads to the Dodaj_KNT branch below.
                                        Kontrah_NIP = ""
                                    End If

                                End If
                                ' When the helper returns a non-empty prefix, Replace removes
                                ' every occurrence of it from the number. For example, prefix DE
                                ' turns DE123456789 into 123456789, which matches the bare number
                                ' stored in Knt_Nip.
                                Kontrah_NIP_Prefix = JK_Bibliotekax_4.JK_NIP.JK_NIP_oddaj_Kraj(Kontrah_NIP)
                                If Kontrah_NIP_Prefix.Trim <> "" Then Kontrah_NIP = Kontrah_NIP.Replace(Kontrah_NIP_Prefix, "")

                                If _Uzyj_Kodu_Jako_Akronimu Then
                                    Try
                                        ' This tries the partner code first. If Item throws, the
                                        ' code retries by NIP, and if that throws too, the catch
                                        ' of the lookup adds a new partner from the file row.
                                        Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod = '" & tbl_Dane_Faktura(11) & "' ")
                                    Catch nkne As Exception
                                        ' The filter adds a Knt_NipKraj condition only for a
                                        ' non-empty prefix other than PL. A DE prefix searches by
                                        ' country and number, while PL or no prefix searches by
                                        ' Knt_Nip alone.
                                        Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(IIf(Kontrah_NIP_Prefix.Trim.ToUpper <> "PL" And Kontrah_NIP_Prefix.Trim <> "", "Knt_NipKraj = '" & Kontrah_NIP_Prefix & "' and ", "") & " Knt_Nip='" & Kontrah_NIP & "' ")

                                    End Try
                                ElseIf Kontrah_NIP = "" Then
                                    ' With no NIP there is nothing to search by, as in Dodaj_Vat_New.
                                    Kontrahent = Dodaj_KNT(tbl_Dane_Faktura)
                                Else
                                    ' Same filter as the fallback in the code branch. A failure
                                    ' here also ends in the Catch below, which creates the
                                    ' partner.
                                    Kontrahent = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(IIf(Kontrah_NIP_Prefix.Trim.ToUpper <> "PL" And Kontrah_NIP_Prefix.Trim <> "", "Knt_NipKraj = '" & Kontrah_NIP_Prefix & "' and ", "") & " Knt_Nip='" & Kontrah_NIP & "' ")
                                End If

                                oo()


                            Else
                                'Brak NIP-u kontrahenta

                                Form_Status_Dodaj_Opis_Debug("#P (Odszukanie kontrahenta - pusty NIP)")

                                ' A row with no value in the check field never searches. The
                                ' partner is created straight from the row.
                                Kontrahent = Dodaj_KNT(tbl_Dane_Faktura)

                            End If

                        Catch ex As Exception
                            ' This is logged only to the debug channel, so a missing partner is
                            ' not reported as an error in the normal log.
                            Form_Status_Dodaj_Opis_Debug("#CBłąd! (Odszukanie kontrahenta) => " & ex.Message)

                            ' If creating the partner also throws, the exception leaves this block
                            ' and is caught by the session Catch, so the document is not saved.
                            Kontrahent = Dodaj_KNT(tbl_Dane_Faktura)
                        End Try

                        Dim vat As CDNRVAT.VAT
                        ' The new record belongs to this document's session, so nothing reaches
                        ' the database until the Save after the duplicate check.
                        vat = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                        ' Type, ID, object and NIP are all copied from the partner found or
                        ' created above.
                        vat.PodmiotTyp = Kontrahent.PodmiotTyp
                        vat.PodID = Kontrahent.ID
                        vat.Podmiot = Kontrahent
                        vat.NipE = Kontrahent.NipE
                        vat.JPK_FA = 1
                        ' FZ documents take their number from column 4; every other type uses
                        ' mapowanie_plikow(2). With the prefix on, type FS and number 15/A give FS
                        ' 15/A; with it off, just 15/A.
                        vat.Dokument = IIf(dodawanie_pre, tbl_Dane_Faktura(0).Trim & " ", "") & IIf(tbl_Dane_Faktura(0).Trim = "FZ", tbl_Dane_Faktura(4).ToString.Trim, tbl_Dane_Faktura(mapowanie_plikow(2)).ToString.Trim)
                        ' FZ is the only type booked as a purchase, with Typ 1 in the Zakup
                        ' register. Every other type gets Typ 2 in the Sprzedaż register.
                        vat.Typ = IIf(tbl_Dane_Faktura(0).Trim = "FZ", 1, 2)
                        vat.Rejestr = IIf(tbl_Dane_Faktura(0).Trim = "FZ", "Zakup", "Sprzedaż")
                        ' Logs the register name that the record holds after it was assigned.
                        Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & vat.Rejestr)

                        Try
                            If tbl_Dane_Faktura(mapowanie_plikow(4)).ToString.Trim <> "" Then
                                ' Dates in the file are eight digits, YYYYMMDD, and are rebuilt as
                                ' YYYY-MM-DD before CDate. When the issue-date column is filled,
                                ' it sets both the record date and the issue date. A malformed
                                ' value throws, is logged below, and the document is not saved.
                                vat.DataZap = CDate(Mid(tbl_Dane_Faktura(mapowanie_plikow(4)).ToString.Trim, 1, 4) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(4)).ToString.Trim, 5, 2) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(4)).ToString.Trim, 7, 2))
                                vat.DataWys = CDate(Mid(tbl_Dane_Faktura(mapowanie_plikow(4)).ToString.Trim, 1, 4) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(4)).ToString.Trim, 5, 2) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(4)).ToString.Trim, 7, 2))
                            Else
                                ' With no issue date, the record date falls back to the
                                ' operation-date column, and this code leaves DataWys unset.
                                vat.DataZap = CDate(Mid(tbl_Dane_Faktura(mapowanie_plikow(3)).ToString.Trim, 1, 4) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(3)).ToString.Trim, 5, 2) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(3)).ToString.Trim, 7, 2))

                            End If

                            ' The operation date is always required; an empty or short value makes
                            ' CDate throw and the document is dropped.
                            vat.DataOpe = CDate(Mid(tbl_Dane_Faktura(mapowanie_plikow(3)).ToString.Trim, 1, 4) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(3)).ToString.Trim, 5, 2) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(3)).ToString.Trim, 7, 2))

                        Catch ex2 As Exception
                            ' This logs the raw header line first; the rethrow below adds a second
                            ' log entry with the same message.
                            Form_Status_Dodaj_Opis("#CBłąd! => " & linia(0).ToString & vbNewLine & ex2.Message)
                            ' Rethrowing sends control to the session Catch, which skips the
                            ' duplicate check and Save for this document.
                            Throw
                        End Try

                        ' When czy_pytac_FPL is set, no payment form is assigned here, and the
                        ' record keeps whatever the new object has by default.
                        If czy_pytac_FPL = False Then
                            Dim vat_FPL As String = ""                  'Forma płatności
                            ' Both values are upper-cased before lookup, so the dictionary keys
                            ' need to be in upper case unless its comparer ignores case.
                            Dim oznaczenie_wartosci As String = tbl_Dane_Faktura(mapowanie_plikow(5)).ToString.Trim.ToUpper '33-Termin
                            ' With the 1.05.x layouts both columns are 33, so the same value is
                            ' checked twice.
                            Dim oznaczenie_wartosci_2 As String = tbl_Dane_Faktura(tabela_dodatkowe_wyszukiwane(0)).ToString.Trim.ToUpper '57-Termin

                            ' Lookup is skipped only when both columns are empty; vat_FPL then
                            ' stays empty and gets the default below.
                            If oznaczenie_wartosci <> "" Or oznaczenie_wartosci_2 <> "" Then
                                Try
                                    ' The first column wins. The second column is tried only when
                                    ' the first value is not a key, even if the first value is
                                    ' empty.
                                    If mapowanie_FPL.ContainsKey(oznaczenie_wartosci) Then
                                        mapowanie_FPL.TryGetValue(oznaczenie_wartosci, vat_FPL)
                                        oo()
                                    Else
                                        If mapowanie_FPL.ContainsKey(oznaczenie_wartosci_2) Then
                                            mapowanie_FPL.TryGetValue(oznaczenie_wartosci_2, vat_FPL)
                                            oo()
                                        End If
                                    End If

                                Catch ex As Exception
                                    oo()
                                    If Not IsNothing(ex.InnerException) Then
                                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (mapowanie_FPL) " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message & vbNewLine & linia(0).ToString)
                                    Else
                                        Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! (mapowanie_FPL) " & vbNewLine & ex.Message & vbNewLine & linia(0).ToString)
                                    End If

                                End Try
                            End If
                            ' For example, a value with no mapping ends as przelew, and the CDN
                            ' payment form with that name is used.
                            If vat_FPL = "" Then vat_FPL = "przelew"
                            ' Single quotes are doubled so a mapped name containing an apostrophe
                            ' stays one literal inside the filter.
                            vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & vat_FPL.Replace("'", "''") & "'")
                        End If

                        oo()

                        'Ustawienie waluty
                        If (tbl_Dane_Faktura(46) & "").Trim.ToUpper <> "PLN" And (tbl_Dane_Faktura(46) & "").Trim <> "0" Then
                            ' The same currency object is set as both the document currency and
                            ' the VAT currency.
                            Dim wal As CDNHeal.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & (tbl_Dane_Faktura(46) & "").Trim.ToUpper & "'")
                            vat.Waluta = wal
                            vat.WalutaDoVAT = wal

                            ' The recalculation is called only after both currency fields have
                            ' been set.
                            vat.PrzeliczPoZmianieWaluty("Waluta")

                            oo()
                        End If

                        ' The due date is optional. Appending an empty string keeps a Nothing
                        ' field from failing before the emptiness test.
                        If (tbl_Dane_Faktura(mapowanie_plikow(6)) & "").ToString.Trim <> "" Then
                            vat.Termin = CDate(Mid(tbl_Dane_Faktura(mapowanie_plikow(6)).ToString.Trim, 1, 4) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(6)).ToString.Trim, 5, 2) & "-" & Mid(tbl_Dane_Faktura(mapowanie_plikow(6)).ToString.Trim, 7, 2))
                        End If

                        ' A row counts as a correction when the corrected-number column is filled
                        ' and column 9 is not Faktura detaliczna. The VB And evaluates both sides,
                        ' so column 9 must exist.
                        If tbl_Dane_Faktura(mapowanie_plikow(7)).ToString.ToUpper.Trim <> "" And tbl_Dane_Faktura(9) <> "Faktura detaliczna" Then
                            vat.Korekta = 1
                            ' Stores the original document's number as text. The rate-line loop
                            ' below reads vat.Korekta to choose the difference logic.
                            vat.KorektaDo = tbl_Dane_Faktura(mapowanie_plikow(7)).ToString.Trim
                        End If

                        oo()

                        'dodanie kodów JPK V7 do zapisu VAT
                        '####################################################################################
                        '#### Numeracja zastosowana w "tbl_JPK_V7" : 0 - nr dokumentu faktury ; 1 - tablica kodów odpowiadająca kolejności z Optimy (wartość 1 oznacza dodanie kodu, 0 nie dodawać
                        For Each linia_JPK As Object In tbl_JPK_V7 'Numer, kody
                            For Each czlon In linia_JPK(1) 'Kody
                                ' Field 0 is the document number, and fields 1 to 27 are flags
                                ' matched to codes by position.
                                Dim kod_tablica_tmp As String() = czlon.ToString.Split(",")
                                ' The invoice number here is always built as type, a space, then
                                ' the number. Unlike vat.Dokument above, it does not depend on
                                ' the prefix setting, so tbl_JPK_V7 entries must carry the type
                                ' prefix.
                                If kod_tablica_tmp(0).Replace(Chr(34), "") = (tbl_Dane_Faktura(0).Trim & " " & IIf(tbl_Dane_Faktura(0).Trim = "FZ", tbl_Dane_Faktura(4).ToString.Trim, tbl_Dane_Faktura(mapowanie_plikow(2)).ToString.Trim)).Replace(Chr(34), "") Then 'jeżeli numer faktury się zgadza to jest wymagana aktualizacja
                                    ' The loop starts at 1, so Case 0 is never reached. Fields
                                    ' past position 27 match no Case and are ignored.
                                    For i_czlona = 1 To kod_tablica_tmp.Length - 1
                                        Select Case i_czlona
                                            Case 0 'Pomijamy przypisanie
                                            Case 1
                                                ' CDbl parses each flag, and only a value of exactly
                                                ' 1 adds the code. For example, the string "FS
                                                ' 15/A",1,0,1 adds SW and TP. A non-numeric flag
                                                ' throws and the document is not saved.
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("SW")
                                                End If
                                            Case 2
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("EE")
                                                End If
                                            Case 3
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("TP")
                                                End If
                                            Case 4
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("TT_WNT")
                                                End If
                                            Case 5
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("TT_D")
                                                End If
                                            Case 6
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("MR_T")
                                                End If
                                            Case 7
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("MR_UZ")
                                                End If
                                            Case 8
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("I_42")
                                                End If
                                            Case 9
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("I_63")
                                                End If
                                            Case 10
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("B_SPV")
                                                End If
                                            Case 11
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("B_SPV_DOSTAWA")
                                                End If
                                            Case 12
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("B_MPV_PROWIZJA")
                                                End If
                                            Case 13
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("MPP")
                                                End If
                                            Case 14
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("IMP")
                                                End If
                                            Case 15
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_01")
                                                End If
                                            Case 16
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_02")
                                                End If
                                            Case 17
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_03")
                                                End If
                                            Case 18
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_04")
                                                End If
                                            Case 19
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_05")
                                                End If
                                            Case 20
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_06")
                                                End If
                                            Case 21
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_07")
                                                End If
                                            Case 22
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_08")
                                                End If
                                            Case 23
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_09")
                                                End If
                                            Case 24
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_10")
                                                End If
                                            Case 25
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_11")
                                                End If
                                            Case 26
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_12")
                                                End If
                                            Case 27
                                                If CDbl(kod_tablica_tmp(i_czlona)) = 1 Then
                                                    vat.DodajKodJPKV7Bezwarunkowo("GTU_13")
                                                End If
                                        End Select
                                    Next i_czlona
                                    ' This leaves only the scan of this entry's strings. Later
                                    ' entries in tbl_JPK_V7 are still checked and can add more
                                    ' codes to the same document.
                                    Exit For
                                End If
                            Next
                        Next

                        'dodawanie pozycji
                        Dim c_elementy_VAT As Integer = 0
                        ' Each string in linia(1) becomes one or more elements of the record,
                        ' depending on the correction logic below.
                        For Each stawki As String In linia(1)
                            c_elementy_VAT += 1
                            ' Quotes are stripped from every field so that values such as
                            ' "23.0000" parse cleanly.
                            tbl_Dane_Ozn = stawki.ToString.Split(",")
                            For c_elementy = 0 To tbl_Dane_Ozn.Length - 1
                                tbl_Dane_Ozn(c_elementy) = tbl_Dane_Ozn(c_elementy).Replace(Chr(34), "")
                            Next

                            Dim el_vat As CDNRVAT.VATElement

                            'Sprzedaż
                            Dim dodatkowa_do_korekty_from As Integer() = {28, 29}

                            ' When typ_pliku_EPP(2) is 0, rate, net and VAT are read from columns
                            ' 1 to 3. Otherwise a line with more than six fields uses 15 to 17,
                            ' and a shorter line uses 1 to 3.
                            If typ_pliku_EPP(2) = "0" Then
                                tabela_dodatkowe_komorki = {1, 2, 3}
                                dodatkowa_do_korekty_from = {28, 29}
                            Else
                                'jest druga tabela z VATEM
                                If tbl_Dane_Ozn.Count > 6 Then
                                    tabela_dodatkowe_komorki = {15, 16, 17}
                                    dodatkowa_do_korekty_from = {28, 29}
                                Else
                                    tabela_dodatkowe_komorki = {1, 2, 3}
                                End If

                            End If

                            ' For corrections, a line with more than six fields becomes the
                            ' difference between its after and before values. A line with six or
                            ' fewer fields is booked at full value.
                            If vat.Korekta = 1 Then
                                'korekta
                                If tbl_Dane_Ozn.Count > 6 Then

                                    ' A line is skipped when both its net and VAT equal the before
                                    ' values. For example, net 100 against 80 and VAT 23 against
                                    ' 18.4 still adds an element. CDbl follows the current
                                    ' culture, so swapping the dot for a comma assumes comma
                                    ' decimals.
                                    If CDbl(tbl_Dane_Ozn(tabela_dodatkowe_komorki(1)).ToString.Replace(".", ",")) <> CDbl(tbl_Dane_Ozn(dodatkowa_do_korekty_from(0)).ToString.Replace(".", ",")) Or CDbl(tbl_Dane_Ozn(tabela_dodatkowe_komorki(2)).ToString.Replace(".", ",")) <> CDbl(tbl_Dane_Ozn(dodatkowa_do_korekty_from(1)).ToString.Replace(".", ",")) Then
                                        el_vat = vat.Elementy.AddNew()
                                        ' Rate text is upper-cased so zw and npo match the cases
                                        ' below.
                                        Dim stawka As String = tbl_Dane_Ozn(tabela_dodatkowe_komorki(0)).ToString.ToUpper
                                        Select Case stawka
                                            ' -3.0000 is treated the same as UE: a zero rate with
                                            ' the taxed flag.
                                            Case "UE", "-3.0000"
                                                el_vat.Stawka = 0
                                                el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfPodatekOpodatkowany
                                            Case "ZW"
                                                el_vat.Stawka = 0
                                                el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfZW
                                            Case "NPO"
                                                el_vat.Stawka = 0
                                                el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfNPO
                                            Case Else
                                                ' Any other rate is passed on as text with a comma
                                                ' decimal. For example, 23.0000 becomes 23,0000
                                                ' before it is assigned to the numeric Stawka.
                                                el_vat.Stawka = stawka.Replace(".", ",")
                                                el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfPodatekOpodatkowany
                                        End Select
                                        el_vat.Odliczenia = 1
                                        ' The booked amounts are the differences. In the example
                                        ' above, net is 100 minus 80, giving 20, and VAT is 23
                                        ' minus 18.4, giving 4.6.
                                        el_vat.Netto = CDbl(tbl_Dane_Ozn(tabela_dodatkowe_komorki(1)).ToString.Replace(".", ",")) - CDbl(tbl_Dane_Ozn(dodatkowa_do_korekty_from(0)).ToString.Replace(".", ","))
                                        el_vat.VAT = CDbl(tbl_Dane_Ozn(tabela_dodatkowe_komorki(2)).ToString.Replace(".", ",")) - CDbl(tbl_Dane_Ozn(dodatkowa_do_korekty_from(1)).ToString.Replace(".", ","))
                                        ' The element number counts every rate line, including
                                        ' skipped ones, so the numbers can jump when unchanged
                                        ' lines are left out.
                                        Form_Status_Dodaj_Opis("     Dodaję pozycję (" & c_elementy_VAT & " z " & linia(1).count & ") Netto: " & Format(el_vat.Netto, "# ### ##0.00") & "  VAT: " & Format(el_vat.VAT, "# ### ##0.00"))
                                        TSL_Status.Text = "(" & c & " z " & tbl_Faktury.Count & ") " & IIf(tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim = "", "!NIEOKREŚLONY!", tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim) & vbNewLine & "(Pozycja dokumentu " & c_elementy_VAT & " z " & linia(1).count & ") Netto: " & Format(el_vat.Netto, "# ### ##0.00") & "  VAT: " & Format(el_vat.VAT, "# ### ##0.00")
                                    End If
                                Else
                                    'bez drugiej tabeli
                                    el_vat = vat.Elementy.AddNew()
                                    ' Same rate handling as the difference branch above, but
                                    ' amounts are taken whole, because there are no before columns
                                    ' to subtract.
                                    Dim stawka As String = tbl_Dane_Ozn(tabela_dodatkowe_komorki(0)).ToString.ToUpper
                                    Select Case stawka
                                        Case "UE", "-3.0000"
                                            el_vat.Stawka = 0
                                            el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfPodatekOpodatkowany
                                        Case "ZW"
                                            el_vat.Stawka = 0
                                            el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfZW
                                        Case "NPO"
                                            el_vat.Stawka = 0
                                            el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfNPO
                                        Case Else
                                            el_vat.Stawka = stawka.Replace(".", ",")
                                            el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfPodatekOpodatkowany
                                    End Select
                                    el_vat.Odliczenia = 1
                                    el_vat.Netto = CDbl(tbl_Dane_Ozn(tabela_dodatkowe_komorki(1)).ToString.Replace(".", ","))
                                    el_vat.VAT = CDbl(tbl_Dane_Ozn(tabela_dodatkowe_komorki(2)).ToString.Replace(".", ","))
                                    Form_Status_Dodaj_Opis("     Dodaję pozycję (" & c_elementy_VAT & " z " & linia(1).count & ") Netto: " & Format(el_vat.Netto, "# ### ##0.00") & "  VAT: " & Format(el_vat.VAT, "# ### ##0.00"))
                                    TSL_Status.Text = "(" & c & " z " & tbl_Faktury.Count & ") " & IIf(tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim = "", "!NIEOKREŚLONY!", tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim) & vbNewLine & "(Pozycja dokumentu " & c_elementy_VAT & " z " & linia(1).count & ") Netto: " & Format(el_vat.Netto, "# ### ##0.00") & "  VAT: " & Format(el_vat.VAT, "# ### ##0.00")
                                End If

                            Else
                                'sprzedaż
                                el_vat = vat.Elementy.AddNew()
                                ' For non-corrections, each rate line gives exactly one element
                                ' with its amounts taken as they stand.
                                Dim stawka As String = tbl_Dane_Ozn(tabela_dodatkowe_komorki(0)).ToString.ToUpper
                                Select Case stawka
                                    Case "UE", "-3.0000"
                                        el_vat.Stawka = 0
                                        el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfPodatekOpodatkowany
                                    Case "ZW"
                                        el_vat.Stawka = 0
                                        el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfZW
                                    Case "NPO"
                                        el_vat.Stawka = 0
                                        el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfNPO
                                    Case Else
                                        el_vat.Stawka = stawka.Replace(".", ",")
                                        el_vat.Flaga = CDNRVAT.EStawkaFlaga.estfPodatekOpodatkowany
                                End Select
                                el_vat.Odliczenia = 1
                                ' Same culture-dependent parsing as above; a value CDbl cannot
                                ' read throws, and the whole document is left unsaved.
                                el_vat.Netto = CDbl(tbl_Dane_Ozn(tabela_dodatkowe_komorki(1)).ToString.Replace(".", ","))
                                el_vat.VAT = CDbl(tbl_Dane_Ozn(tabela_dodatkowe_komorki(2)).ToString.Replace(".", ","))
                                Form_Status_Dodaj_Opis("     Dodaję pozycję (" & c_elementy_VAT & " z " & linia(1).count & ") Netto: " & Format(el_vat.Netto, "# ### ##0.00") & "  VAT: " & Format(el_vat.VAT, "# ### ##0.00"))
                                TSL_Status.Text = "(" & c & " z " & tbl_Faktury.Count & ") " & IIf(tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim = "", "!NIEOKREŚLONY!", tbl_Dane_Faktura(mapowanie_plikow(0)).ToString.Trim) & vbNewLine & "(Pozycja dokumentu " & c_elementy_VAT & " z " & linia(1).count & ") Netto: " & Format(el_vat.Netto, "# ### ##0.00") & "  VAT: " & Format(el_vat.VAT, "# ### ##0.00")

                            End If
                        Next

                        'weryfikacja VAT
                        Dim ret As String = vat.SprawdzDuplikatVATEx(0)

                        If ret = "" Then
                            ' Commits only this document's session; the next row creates a new
                            ' one.
                            JK_OPT_Sesja.Save()

                            ' Runs only after a successful save, not after skipped or failed
                            ' documents.
                            JK_Redukuj_Pamiec()
                        Else
                            ' A duplicate is logged and the record is left unsaved. Later rows
                            ' continue as usual.
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & ret)
                        End If

                    Catch ex2 As Exception
                        ' The inner exception message is added when there is one, since COM errors
                        ' often carry the useful detail there.
                        If Not IsNothing(ex2.InnerException) Then
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex2.Message & vbNewLine & ex2.InnerException.Message & vbNewLine & linia(0).ToString)
                        Else
                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex2.Message & vbNewLine & linia(0).ToString)
                        End If

                    End Try
                    'koniec try sesji

                    If c >= 10 And demo Then
                        Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!")
                        Exit For
                    End If

                Catch ex As Exception
                    ' Errors outside the session block, such as a row with too few fields for the
                    ' status text, log only the raw line with no message, and the loop moves on.
                    Form_Status_Dodaj_Opis("#CBłąd! => " & linia(0).ToString)
                End Try
            Next
            ' Runs once after the loop, whether it ended normally or at the demo limit, so no
            ' session is used after this point.
            Wylogowanie(Nothing, False)
            My.Application.DoEvents()
        End If


        ' Runs whether or not there were documents, so the status strip always ends visible and
        ' empty.
        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub


End Class
