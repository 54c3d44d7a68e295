' Turns parsed EPP document records into Dokument_VAT_Class objects and stores the collected set
' in the SQL table dbo.JK_Obsluga_EPP_Nag, one row per document. The two plik_ routines each take
' one split header and its rate-line text, fill the caller's document and append it to the shared
' _Dokumenty_EPP collection, which must already be created when they run.
' JK_Obsluga_EPP_Tabele_Przygotuj_Nag empties the table and makes sure it has every column the
' later INSERT names, so it has to have run before Zapisz_Dane_Do_Tabel. Zapisz_Dane_Do_Tabel
' clears the table again, builds one INSERT per collected document and sends them as one batch,
' while keeping Form1's grid, progress bar and status label in step.
Imports JK_Bibliotekax_4

Module JK_Obsluga_EPP
    Public Typ_Pliku As String = ""
    Public Wersja_Pliku As String = ""
    Public Cel_Komunikacji As JK_Struktury.Plik_EPP_Class.INFO_Class.Cel_komunikacji_Enum ' Typ komunikacji
    ''' <summary>
    ''' Shared collection that both plik_ routines append to and Zapisz_Dane_Do_Tabel reads; it is
    ''' not created in this module, and the save method reads it outside any Try, so it must be set
    ''' before either is called.
    ''' </summary>
    Public _Dokumenty_EPP As JK_Struktury.Dokumenty_VAT_Class
    ''' <summary>
    ''' Module-level, so its count carries over between calls to Zapisz_Dane_Do_Tabel and is never
    ''' reset at the start of a run. Starting from 0, it climbs to 51 over 51 documents, and the
    ''' 52nd document sees a value above 50, runs DoEvents and resets it; the first pump in a later
    ''' run can therefore come sooner.
    ''' </summary>
    Public Licznik_Application_DoEvents As Integer = 0

    ''' <summary>
    ''' Empties dbo.JK_Obsluga_EPP_Nag if it exists, then creates it and its 21 columns where
    ''' missing. The column names must match the INSERT column list in Zapisz_Dane_Do_Tabel;
    ''' dropping or renaming one here makes every insert there fail.
    ''' </summary>
    Public Sub JK_Obsluga_EPP_Tabele_Przygotuj_Nag()
        Dim Baza As String = ""

        ' The database name is cut out of the shared connection string. With "Data
        ' Source=S;Initial Catalog=Firma;User ID=u", Mid starts at "Initial Catalog=Firma;User
        ' ID=u", the Replace leaves "Firma;User ID=u", and the Split below keeps "Firma". If the
        ' key is absent, InStr returns 0 and Mid raises an error, because its start must be at
        ' least 1.
        Baza = Mid(JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.ConnectionString, InStr(JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.ConnectionString, "Initial Catalog=")).Replace("Initial Catalog=", "")
        Baza = Baza.Split(";")(0)

        ' The rows are deleted before the table and columns are checked, so old rows are gone even
        ' when a later step stops the routine.
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabele_Czy_Jest_Obiekt("dbo.JK_Obsluga_EPP_Nag", False) Then JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie("delete from dbo.JK_Obsluga_EPP_Nag", False, 0)

        ' A result of -1 from any step ends the routine at once, so the columns after the failing
        ' step are neither added nor changed.
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "ID") = -1 Then Exit Sub

        ' Each call passes the same schema, database and table, the column name, its SQL type and
        ' the same two trailing arguments; the order follows the INSERT column list.
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Numer_KSeF", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Data_Repozytorium", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Knt_Kod", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Knt_Nazwa", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Knt_NIP", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Knt_Adres", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Knt_Eksport", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Rejestr", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "nrDokumentu", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Korekta", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        ' Data_Wplywu is filled from the document's DataZapisu in Zapisz_Dane_Do_Tabel.
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Data_Wplywu", "[date]", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Data_Wystawienia", "[date]", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Data_Operacji", "[date]", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Fpl", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Termin", "[date]", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Waluta", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        ' Netto, VAT and Brutto are decimal(18,4), and the INSERT writes them as unquoted numbers
        ' with a dot as the decimal separator.
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Netto", "[decimal](18,4)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "VAT", "[decimal](18,4)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Brutto", "[decimal](18,4)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "JPK_V7", "[nvarchar](max)", True, "''") = -1 Then Exit Sub
        If JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", Baza, "JK_Obsluga_EPP_Nag", "Liczba_pozycji", "[int]", True, "''") = -1 Then Exit Sub
    End Sub
    ''' <summary>
    ''' Returns "OK" once the batch has run, "Błąd!" when any step outside the per-document handler
    ''' throws, and "Brak danych." when Dokumenty_VAT is Nothing or has no elements; in that last
    ''' case nothing touches the table.
    ''' </summary>
    Public Function Zapisz_Dane_Do_Tabel() As String
        Dim Wynik As String = "Brak danych."
        Dim Polaczenie As String = ""

        Dim Baza As String = ""

        ' Same extraction as in JK_Obsluga_EPP_Tabele_Przygotuj_Nag: the text after "Initial
        ' Catalog=" up to the next semicolon.
        Baza = Mid(JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.ConnectionString, InStr(JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.ConnectionString, "Initial Catalog=")).Replace("Initial Catalog=", "")
        Baza = Baza.Split(";")(0)


        ' A new connection string is built from the shared server settings rather than reusing the
        ' shared connection's. With server "SRV", database "Firma", integrated security on and a
        ' timeout of 30 it reads "Data Source=SRV;Initial Catalog=Firma;Integrated
        ' Security=True;Connection Timeout=30"; otherwise the user id and password settings take
        ' the place of Integrated Security.
        Polaczenie = $"Data Source={JK_Bibliotekax_4.Module_JK_Tabele._Serwer};Initial Catalog={Baza};" &
            $"{IIf(JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Integrated_Security, "Integrated Security=True", $"user id={JK_Bibliotekax_4.Module_JK_Tabele._Serwer_User};password={JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Haslo}")}" &
            $";Connection Timeout={JK_Bibliotekax_4.Module_JK_Tabele._Serwer_SQL_CommandTimeout}"

        ' The grid stays hidden while the rows are built and is shown again when the method ends.
        Form1.DGV.Visible = False
        ' DoEvents lets the form process the hide before the long work starts.
        My.Application.DoEvents()

        If IsNothing(_Dokumenty_EPP.Dokumenty_VAT) = False Then
            If _Dokumenty_EPP.Dokumenty_VAT.Length > 0 Then
                Try
                    Form1.TS_ProgressBar.Visible = True
                    Form1.TSL_Status.Text = "Wczytywanie danych..."
                    My.Application.DoEvents()

                    ' WM_SETREDRAW with wParam 0 stops the grid from painting during the load,
                    ' and the call further down with -1 turns painting back on.
                    Form_Pusta.SendMessage(Form1.DGV.Handle, Form_Pusta.WM_SETREDRAW, 0, 0) ' Zablokuj rysowanie listingu
                    My.Application.DoEvents()

                    ' Every earlier row is removed through the shared connection before the new
                    ' rows are built. The inserts run later on a separate connection, so if that
                    ' batch fails the table stays empty.
                    Tabela_WykonajPolecenie("delete from dbo.JK_Obsluga_EPP_Nag", False, 0)
                    My.Application.DoEvents()


                    Dim Licznik_Comand As Integer = 0
                    ' Used only for the status text, e.g. "Wczytuję zapis nagłówka 3 z 120".
                    Dim Licznik_Comand_Max As Integer = _Dokumenty_EPP.Dokumenty_VAT.Length 'Total
                    ' Collects one INSERT statement per document, each on its own line, so all of
                    ' them can go to the server in a single command.
                    Dim Zapytanie As New Text.StringBuilder

                    For Each row As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class In _Dokumenty_EPP.Dokumenty_VAT
                        ' A document whose values throw, for instance when Podmiot.Kod or Pozycje
                        ' is Nothing, is logged and skipped while the loop goes on. The whole
                        ' statement text is built before AppendLine, so no part of a failed row
                        ' reaches the batch.
                        Try
                            Licznik_Comand += 1
                            Form1.TSL_Status.Text = $"Wczytuję zapis nagłówka {Licznik_Comand} z {Licznik_Comand_Max}"

                            ' Joins the document's JPK codes with spaces: codes "GTU_01" and "TP"
                            ' give "GTU_01 TP " and, after Trim, "GTU_01 TP". When JPK_Kody is
                            ' Nothing the column gets an empty string.
                            Dim JPK As String = ""
                            If IsNothing(row.JPK_Kody) = False Then
                                For Each item In row.JPK_Kody
                                    JPK += item.Kod + " "
                                Next
                                JPK = JPK.Trim
                            End If


                            ' Text values are wrapped in single quotes with embedded quotes
                            ' doubled, dates are written as yyyy-MM-dd, and Nothing text becomes
                            ' "". Numbers have commas turned into dots, so 1234,5 becomes 1234.5.
                            ' Brutto is computed as Netto plus VAT, not read from the document, so
                            ' 100 and 23 give 123. Knt_Adres joins Kraj, KodPocztowy, Miasto and
                            ' Ulica with spaces and trims the ends, e.g. "PL 00-950 Miasto Ulica
                            ' 1". Liczba_pozycji is the number of rate lines.
                            Zapytanie.AppendLine("INSERT INTO dbo.JK_Obsluga_EPP_Nag " &
                                $"(Numer_KSeF, Data_Repozytorium, Knt_Kod, Knt_Nazwa, Knt_NIP, Knt_Adres, Knt_Eksport, Rejestr, nrDokumentu, Korekta, Data_Wplywu, Data_Wystawienia, Data_Operacji, Fpl, Termin, Waluta, Netto, VAT, Brutto, JPK_V7, Liczba_pozycji) " &
                                $" VALUES( " &
                                $"'{If(row.Numer_KSeF, "").Replace("'", "''")}'" &
                                $",'{Format(row.Data_Repozytorium, "yyyy-MM-dd")}'" &
                                $",'{row.Podmiot.Kod.Replace("'", "''")}'" &
                                $",'{row.Podmiot.Nazwa.Replace("'", "''")}'" &
                                $",'{If(row.Podmiot.Nip_Pelny(), "").Replace("'", "''")}'" &
                                $",'{(If(row.Podmiot.Adres.Kraj, "").Replace("'", "''") & " " & If(row.Podmiot.Adres.KodPocztowy, "").Replace("'", "''") & " " & row.Podmiot.Adres.Miasto.Replace("'", "''") & " " & row.Podmiot.Adres.Ulica.Replace("'", "''")).Trim}'" &
                                $",'{JK_Bibliotekax_4.JK_ENUM.JK_Enum_GetName(row.RodzajTransakcji)}'" &
                                $",'{If(row.Rejestr, "").Replace("'", "''")}'" &
                                $",'{If(row.NrDokumentu, "").Replace("'", "''")}'" &
                                $",'{If(row.KorektaDo, "").Replace("'", "''")}'" &
                                $",'{Format(row.DataZapisu, "yyyy-MM-dd")}'" &
                                $",'{Format(row.DataWystawienia, "yyyy-MM-dd")}'" &
                                $",'{Format(row.DataOperacji, "yyyy-MM-dd")}'" &
                                $",'{If(row.FormaPlatnosci, "").Replace("'", "''")}'" &
                                $",'{Format(row.Termin, "yyyy-MM-dd")}'" &
                                $",'{If(row.Waluta, "").Replace("'", "''")}'" &
                                $"," & row.Razem_Netto.ToString.Replace(",", ".") &
                                $"," & row.Razem_Vat.ToString.Replace(",", ".") &
                                $"," & (row.Razem_Netto + row.Razem_Vat).ToString.Replace(",", ".") &
                                $",'{JPK.Replace("'", "''")}'" &
                                $"," & row.Pozycje.Length.ToString.Replace(",", ".") &
                                $" )")
                        Catch ex As Exception
                            ' The failure goes both to the log file and to the status window,
                            ' tagged with the method name.
                            JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd! (Zapisz_Dane_Do_Tabel) => " & ex.Message, "", "Ścieżka do plików LOG")
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd! (Zapisz_Dane_Do_Tabel) => " & ex.Message, False, "", False, False)
                        End Try

                        ' Pumps the message queue only every 52nd document, so the UI stays
                        ' responsive without a DoEvents on each row.
                        If Licznik_Application_DoEvents > 50 Then
                            My.Application.DoEvents()
                            Licznik_Application_DoEvents = 0
                        Else
                            Licznik_Application_DoEvents += 1
                        End If


                    Next

                    ' All collected INSERT statements go to the server in one command on a
                    ' separate connection. That connection uses the same server and database as
                    ' the shared connection; it and the command take their timeout from the
                    ' command timeout setting. If this step fails, the outer handler returns "Błąd!".
                    Using sqlcn As New SqlClient.SqlConnection(Polaczenie)
                        sqlcn.Open()
                        ' The command text holds every INSERT at once. The value returned by
                        ' ExecuteScalar is not used.
                        Dim sqlcmd As New SqlClient.SqlCommand(Zapytanie.ToString, sqlcn)
                        sqlcmd.CommandTimeout = JK_Bibliotekax_4.Module_JK_Tabele._Serwer_SQL_CommandTimeout
                        sqlcmd.ExecuteScalar()
                    End Using

                    ' Success path: the grid is shown again and painting turned back on before the
                    ' status label is cleared.
                    Form1.DGV.Visible = True
                    Form_Pusta.SendMessage(Form1.DGV.Handle, Form_Pusta.WM_SETREDRAW, -1, 0) ' Odblokuj rysowanie listingu
                    Form1.TSL_Status.Text = ""
                    My.Application.DoEvents()

                    ' "OK" is set only after the batch has run without an exception.
                    Wynik = "OK"
                Catch ex As Exception
                    ' An error anywhere in the load or the batch ends here. The grid and redraw
                    ' are restored and the progress bar hidden before returning, because the early
                    ' Return skips the shared cleanup at the end of the method.
                    JK_Bibliotekax_4.Module_LOG.LOG_Zapisz_do_LOGu("Błąd! (Zapisz_Dane_Do_Tabel) => " & ex.Message, "", "Ścieżka do plików LOG")
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd! (Zapisz_Dane_Do_Tabel) => " & ex.Message, False, "", False, False)
                    Wynik = "Błąd!"
                    Form1.DGV.Visible = True
                    Form_Pusta.SendMessage(Form1.DGV.Handle, Form_Pusta.WM_SETREDRAW, -1, 0) ' Odblokuj rysowanie listingu
                    Form1.TS_ProgressBar.Visible = False
                    Return Wynik
                End Try
            End If
        End If


        ' Shared cleanup for the "OK" and "Brak danych." results.
        My.Application.DoEvents()
        ' The progress bar is hidden and the grid shown here even when there were no documents to
        ' save.
        Form1.TS_ProgressBar.Visible = False
        Form1.DGV.Visible = True

        Return Wynik
    End Function

    ''' <summary>
    ''' Maps one document in the SGT 1.11 layout. Header fields are read by fixed index. The second
    ''' element of _Dokument_i_Pozycje holds the VAT-rate lines, one per CRLF line, with
    ''' comma-separated and quote-aware fields. Any error in the header drops the whole document,
    ''' because the catch at the end skips AddNew and hands the error on to the caller, which
    ''' reports it. An error in one rate line drops only that line, and is reported here.
    ''' </summary>
    Public Sub plik_SGT_1_11_biuro_rachunkowe(ByRef _Plik_EPP As JK_Struktury.Plik_EPP_Class, ByRef __Naglowek() As String, ByRef _Dokument As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class, ByRef _Dokument_i_Pozycje() As String)
        Try
            ' --- Nagłówek rachunku
            If __Naglowek(0) = "FR" Or __Naglowek(0) = "FS" Or __Naglowek(0) = "RS" Or __Naglowek(0) = "KFS" Or __Naglowek(0) = "KRS" Or __Naglowek(0) = "PA" Then
                _Dokument.Rejestr = "Sprzedaż"
                _Dokument.TypRejestru = 2
            Else  'Przypadek FZ, FW
                _Dokument.Rejestr = "Zakup"
                _Dokument.TypRejestru = 1
            End If
            _Dokument.NrDokumentu = __Naglowek(0) & " " & __Naglowek(3)
            _Dokument.Identyfikator_Obcy_Dokumentu = __Naglowek(4)
            ' This assignment decides the stored number: purchases take field 4 and sales field 6.
            ' Field 0 "FZ" with field 4 "123/A" gives "FZ 123/A"; field 0 "FS" with field 6 "45/K"
            ' gives "FS 45/K".
            _Dokument.NrDokumentu = __Naglowek(0) & " " & IIf(_Dokument.Rejestr = "Zakup", __Naglowek(4), __Naglowek(6))
            _Dokument.KorektaDo = __Naglowek(7)
            ' Any non-blank text in field 7 marks the document as a correction; blanks and spaces
            ' mean NIE.
            _Dokument.Korekta = IIf(_Dokument.KorektaDo.Trim <> "", JK_Bibliotekax_4.JK_Struktury._Tak_Nie.TAK, JK_Bibliotekax_4.JK_Struktury._Tak_Nie.NIE)
            _Dokument.Podmiot.Kod = __Naglowek(11)
            _Dokument.Podmiot.Nazwa_rozbij_na_123(__Naglowek(13))
            _Dokument.Podmiot.Adres.Miasto = __Naglowek(14)
            _Dokument.Podmiot.Adres.KodPocztowy = __Naglowek(15)
            _Dokument.Podmiot.Adres.Ulica = __Naglowek(16)
            _Dokument.Podmiot.NIP_rozbij_na_NIP_i_kraj(__Naglowek(17))
            _Dokument.Kategoria_Opis = __Naglowek(18) 'EPP operacja=zakup,sprzedaz

            _Dokument.DataWystawienia = _Plik_EPP.DataSGT_to_Date(__Naglowek(21))
            _Dokument.DataOperacji = _Plik_EPP.DataSGT_to_Date(__Naglowek(22))
            ' DataZapisu, from field 23, is what the save step writes to the Data_Wplywu column.
            _Dokument.DataZapisu = _Plik_EPP.DataSGT_to_Date(__Naglowek(23))
            ' Netto only when field 25 is exactly "1"; a blank field or any other value gives
            ' Brutto.
            _Dokument.Typ_NB = IIf(__Naglowek(25) = "1", JK_Bibliotekax_4.JK_Struktury.Dokument_Typ_NB_Enum.Netto, JK_Bibliotekax_4.JK_Struktury.Dokument_Typ_NB_Enum.Brutto)
            _Dokument.FormaPlatnosci = __Naglowek(33)
            _Dokument.Termin = _Plik_EPP.DataSGT_to_Date(__Naglowek(34))
            _Dokument.Waluta = __Naglowek(46)
            ' A dot in the exchange rate is turned into a comma, so "4.2258" is stored as
            ' "4,2258".
            _Dokument.KursLicznik = __Naglowek(47).Replace(".", ",") 'np. 4,2258 EUR
            ' --- Rezydentstwo i transakcja ---
            Select Case __Naglowek(54)
                Case 0
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Inne
                Case 1
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
                Case 2
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.WewnatrzWspolnotowaDostawaTowarow
                Case 3
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.WewnatrzWspolnotowaNabycieTowarow
                Case 4
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
                Case 6
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Eksport
                Case 7
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
                Case 8
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Eksport
                Case 10
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.WewnatrzWspolnotowaDostawaTowarow
                Case 11
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
                Case 12
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Usługa_telekomunikacyjna
                Case 13
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
                Case 14
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Eksport
                Case 21
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Eksport
                Case 22
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Tajemna_dostawa
                Case 23
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Tajemna_dostawa
                Case Else
                    _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Inne
            End Select

            ' Payment form fallback: if field 33 is blank, field 55 is used; if that is blank too,
            ' field 57. With field 33 "", field 55 "przelew" and field 57 "gotówka" the result is
            ' "przelew". And does not short-circuit, so fields 55 and 57 are read even when field
            ' 33 is filled.
            If _Dokument.FormaPlatnosci.Trim = "" And __Naglowek(55).Trim <> "" Then _Dokument.FormaPlatnosci = __Naglowek(55).Trim 'Zaplata
            If _Dokument.FormaPlatnosci.Trim = "" And __Naglowek(57).Trim <> "" Then _Dokument.FormaPlatnosci = __Naglowek(57).Trim 'Zaplata

            ' Field 59 is the highest index read, so a header with fewer than 60 fields throws and
            ' the document is dropped.
            _Dokument.Podmiot.Adres.Kraj = __Naglowek(59)

            ' Needs at least two elements in _Dokument_i_Pozycje; empty lines are removed, so a
            ' blank line between rate lines adds nothing.
            Dim Linie_Pozycji() As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Split(_Dokument_i_Pozycje(1), vbCrLf, StringSplitOptions.RemoveEmptyEntries)

            For Each row In Linie_Pozycji
                Try
                    Dim Pola_Pozycji() As String = JK_Split_String_With_Quotes_Module.JK_Split_String_With_Quotes(row, ","c)

                    Dim Poz As New JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja

                    ' The text codes zw, ex, ue, npo and oo all give a 0 % rate. Any other value
                    ' is read as a number after dots become commas, so "23.00" gives 23; this
                    ' conversion relies on a culture that uses the comma as its decimal separator.
                    Select Case Pola_Pozycji(0)
                        Case "zw"
                            Poz.StawkaVAT = 0
                        Case "ex"
                            Poz.StawkaVAT = 0
                        Case "ue"
                            Poz.StawkaVAT = 0
                        Case "npo"
                            Poz.StawkaVAT = 0
                        Case "oo"
                            Poz.StawkaVAT = 0
                        Case Else
                            Poz.StawkaVAT = CDbl(Pola_Pozycji(0).Replace(".", ","))
                    End Select


                    ' Field 1 carries a rate flag. -1 maps to NieDotyczy and -4 to OSS. Every
                    ' other value, listed or not, maps to Zagrannica.
                    Select Case CDbl(Pola_Pozycji(1).Replace(".", ","))
                        Case -1
                            Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.NieDotyczy
                        Case -2
                            Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Zagrannica
                        Case -3
                            Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Zagrannica
                        Case -4
                            Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.OSS
                        Case -5
                            Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Zagrannica
                        Case Else
                            Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Zagrannica
                    End Select
                    ' ---
                    Poz.Netto = CDbl(Pola_Pozycji(2).Replace(".", ","))
                    Poz.VAT = CDbl(Pola_Pozycji(3).Replace(".", ","))
                    Poz.Brutto = CDbl(Pola_Pozycji(4).Replace(".", ","))

                    _Dokument.Pozycje_AddNew(Poz)
                Catch ex As Exception
                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                    ' The message carries the document number and the raw line, so the skipped
                    ' line can be found in the source file.
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd! Pominięto pozycję dokumentu " & _Dokument.NrDokumentu & ": " & row & " => " & ex.Message, False, "", False, False)
                End Try
            Next row


            JK_Bibliotekax_4.Module_JK_Funkcje.oo()
            ' The document is added only after all its rate lines have been tried, so a document
            ' whose lines were all skipped is still added, with no lines.
            _Dokumenty_EPP.AddNew(_Dokument)

            JK_Bibliotekax_4.Module_JK_Funkcje.oo()

        Catch ex As Exception
            JK_Bibliotekax_4.Module_JK_Funkcje.oo()
            ' Throw without an argument passes the original exception and its stack trace to the
            ' caller.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Maps one document in the 1.05.1 layout. The header is read the same way as in
    ''' plik_SGT_1_11_biuro_rachunkowe, except that the number always comes from field 6. The rate
    ''' lines use a different layout: the code is in field 15, the rate in field 0 and the amounts
    ''' in fields 16 to 18. There is no Try, so any bad header field or rate line throws straight to
    ''' the caller and the document is not added, although the lines read before the error stay in
    ''' _Dokument.
    ''' </summary>
    Public Sub plik_1_05_1_centrala(ByRef _Plik_EPP As JK_Struktury.Plik_EPP_Class, ByRef __Naglowek() As String, ByRef _Dokument As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class, ByRef _Dokument_i_Pozycje() As String)
        ' --- Nagłówek rachunku
        If __Naglowek(0) = "FR" Or __Naglowek(0) = "FS" Or __Naglowek(0) = "RS" Or __Naglowek(0) = "KFS" Or __Naglowek(0) = "KRS" Or __Naglowek(0) = "PA" Then
            ' Same register rule as in the SGT 1.11 layout: sales codes give Sprzedaż and 2,
            ' everything else Zakup and 1.
            _Dokument.Rejestr = "Sprzedaż"
            _Dokument.TypRejestru = 2
        Else  'Przypadek FZ, FW
            _Dokument.Rejestr = "Zakup"
            _Dokument.TypRejestru = 1
        End If
        ' Unlike the SGT 1.11 layout, the register does not matter here: field 0 "FZ" with field 6
        ' "45/K" gives "FZ 45/K".
        _Dokument.NrDokumentu = __Naglowek(0) & " " & __Naglowek(6)
        _Dokument.Identyfikator_Obcy_Dokumentu = __Naglowek(4)
        _Dokument.KorektaDo = __Naglowek(7)
        _Dokument.Korekta = IIf(_Dokument.KorektaDo.Trim <> "", JK_Bibliotekax_4.JK_Struktury._Tak_Nie.TAK, JK_Bibliotekax_4.JK_Struktury._Tak_Nie.NIE)

        _Dokument.Podmiot.Kod = __Naglowek(11)
        _Dokument.Podmiot.Nazwa_rozbij_na_123(__Naglowek(13))
        _Dokument.Podmiot.Adres.Miasto = __Naglowek(14)
        _Dokument.Podmiot.Adres.KodPocztowy = __Naglowek(15)
        _Dokument.Podmiot.Adres.Ulica = __Naglowek(16)
        _Dokument.Podmiot.NIP_rozbij_na_NIP_i_kraj(__Naglowek(17))
        _Dokument.Kategoria_Opis = __Naglowek(18) 'EPP operacja=zakup,sprzedaz

        _Dokument.DataWystawienia = _Plik_EPP.DataSGT_to_Date(__Naglowek(21))
        _Dokument.DataOperacji = _Plik_EPP.DataSGT_to_Date(__Naglowek(22))
        _Dokument.DataZapisu = _Plik_EPP.DataSGT_to_Date(__Naglowek(23))

        _Dokument.Typ_NB = IIf(__Naglowek(25) = "1", JK_Bibliotekax_4.JK_Struktury.Dokument_Typ_NB_Enum.Netto, JK_Bibliotekax_4.JK_Struktury.Dokument_Typ_NB_Enum.Brutto)
        _Dokument.FormaPlatnosci = __Naglowek(33)
        _Dokument.Termin = _Plik_EPP.DataSGT_to_Date(__Naglowek(34))
        _Dokument.Waluta = __Naglowek(46)
        _Dokument.KursLicznik = __Naglowek(47).Replace(".", ",") 'np. 4,2258 EUR
        ' --- Rezydentstwo i transakcja ---
        Select Case __Naglowek(54)
            Case 0
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Inne
            Case 1
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
            Case 2
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.WewnatrzWspolnotowaDostawaTowarow
            Case 3
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.WewnatrzWspolnotowaNabycieTowarow
            Case 4
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
            Case 6
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Eksport
            Case 7
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
            Case 8
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Eksport
            Case 10
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.WewnatrzWspolnotowaDostawaTowarow
            Case 11
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
            Case 12
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Usługa_telekomunikacyjna
            Case 13
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Nabycie
            Case 14
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Eksport
            Case 21
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Eksport
            Case 22
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Tajemna_dostawa
            Case 23
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Tajemna_dostawa
            Case Else
                _Dokument.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.Inne
        End Select
        ' --- Rezydentstwo i transakcja ---

        If _Dokument.FormaPlatnosci.Trim = "" And __Naglowek(55).Trim <> "" Then _Dokument.FormaPlatnosci = __Naglowek(55).Trim 'Zaplata
        If _Dokument.FormaPlatnosci.Trim = "" And __Naglowek(57).Trim <> "" Then _Dokument.FormaPlatnosci = __Naglowek(57).Trim 'Zaplata

        _Dokument.Podmiot.Adres.Kraj = __Naglowek(59)

        Dim Linie_Pozycji() As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_Split(_Dokument_i_Pozycje(1), vbCrLf, StringSplitOptions.RemoveEmptyEntries)

        For Each row In Linie_Pozycji
            Dim Pola_Pozycji() As String = JK_Split_String_With_Quotes_Module.JK_Split_String_With_Quotes(row, ","c)

            Dim Poz As New JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja

            ' Only zw and npo in field 15 force a 0 % rate; ex, ue, oo and any other value take
            ' the rate from field 0. Field 15 "zw" with field 0 "23" gives 0, and field 15 "ue"
            ' with field 0 "0" gives 0.
            Select Case Pola_Pozycji(15)
                Case "zw"
                    Poz.StawkaVAT = 0
                Case "ex"
                    Poz.StawkaVAT = CDbl(Pola_Pozycji(0).Replace(".", ","))
                Case "ue"
                    Poz.StawkaVAT = CDbl(Pola_Pozycji(0).Replace(".", ","))
                Case "npo"
                    Poz.StawkaVAT = 0
                Case "oo"
                    Poz.StawkaVAT = CDbl(Pola_Pozycji(0).Replace(".", ","))
                Case Else
                    Poz.StawkaVAT = CDbl(Pola_Pozycji(0).Replace(".", ","))
            End Select


            ' Val reads a text code such as "zw" as 0 instead of throwing.
            Select Case Val(Pola_Pozycji(15))
                Case -1
                    Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.NieDotyczy
                Case -2
                    Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Zagrannica '"zraniczne"
                Case -3
                    Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Zagrannica '"zraniczne"
                Case -4
                    Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.OSS '"OSS, IRU"
                Case -5
                    Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Zagrannica '"zraniczne"
                Case Else
                    Poz.StawkaVAT_Flaga = JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum.Zagrannica '"zraniczne"
            End Select
            ' The amounts come from fields 16, 17 and 18, so a rate line needs at least 19 fields.
            Poz.Netto = CDbl(Pola_Pozycji(16).Replace(".", ","))
            Poz.VAT = CDbl(Pola_Pozycji(17).Replace(".", ","))
            Poz.Brutto = CDbl(Pola_Pozycji(18).Replace(".", ","))

            _Dokument.Pozycje_AddNew(Poz)
        Next row

        JK_Bibliotekax_4.Module_JK_Funkcje.oo()
        ' This is reached only when every rate line converted without error.
        _Dokumenty_EPP.AddNew(_Dokument)

        JK_Bibliotekax_4.Module_JK_Funkcje.oo()
    End Sub
End Module
