' Loads an EPP text file chosen by the user and reads it in two passes. The first pass works on
' the whole text. It reads the INFO record and, for the program, version and purpose combinations
' it recognises, hands each VAT document section to plik_SGT_1_11_biuro_rachunkowe or
' plik_1_05_1_centrala. It then finds documents in _Dokumenty_EPP by full number and attaches
' JPK_V7 codes and KSeF numbers to them. After Zapisz_Dane_Do_Tabel and a grid refresh, the second
' pass writes a temporary copy holding the INFO part and only the sections listed in
' kody_naglowek, each header flattened to one line, and reads it back line by line into header/row
' pairs in local lists. Those lists are handed to the form fields only at the end, when the import
' button is enabled with a count; deleting the copy is attempted on every path once a file is
' chosen.
Imports JK_Bibliotekax_4

Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    ''' <summary>
    ''' Runs on the UI thread and keeps the form responsive itself through the shared
    ''' Licznik_Application_DoEvents counter. If the dialog is cancelled, the state reset before the
    ''' file check is all that happens: empty tbl_Faktury, tbl_KSEF and tbl_JPK_V7, a new
    ''' _Dokumenty_EPP, and a disabled button with the plain caption.
    ''' </summary>
    Private Sub Wczytaj_PLIK()

        JK_Obsluga_EPP_Tabele_Przygotuj_Nag()
        Button_Zapisz.Text = "Rozpocznij import"

        _DataTable = New DataTable
        ' The button stays disabled until the line-by-line pass completes, where it is enabled
        ' with a document count.
        Button_Zapisz.Enabled = False
        OpenFileDialog1.Filter = "Plik EPP|*.epp"
        ' The check below relies on this preset: a cancelled dialog leaves the name as "*.epp",
        ' and the whole load is skipped.
        OpenFileDialog1.FileName = "*.epp"
        OpenFileDialog1.ShowDialog()
        ' Repaints the form once the dialog has closed, before the long load starts.
        Me.Refresh()
        ' These form fields are emptied now, so a load that fails before the hand-over at the end
        ' leaves no lists from the previous file in them.
        tbl_Faktury = New ArrayList
        tbl_KSEF = New ArrayList
        tbl_JPK_V7 = New ArrayList
        ' Only sections whose first header field, with quotes removed, is in this list are copied
        ' to the temporary file for the line-by-line pass. DOKUMENTYKSEF and TOWARY sections are
        ' not in it.
        Dim kody_naglowek As New ArrayList From {"FS", "RS", "PA", "FZ", "KFS", "DOKUMENTYZNACZNIKIJPKVAT"}

        ' A fresh container for each load, so the JPK and KSeF lookups and the final count see
        ' only documents read from this file.
        _Dokumenty_EPP = New JK_Bibliotekax_4.JK_Struktury.Dokumenty_VAT_Class

        If OpenFileDialog1.FileName <> "*.epp" Then

            ' Shown only once a file is chosen; the error path and the end of the method both hide
            ' it.
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            ' Declared outside the Try so the outer Catch can close whichever file it is reading
            ' at the time, the source or the temporary copy.
            Dim fi As System.IO.StreamReader = Nothing
            Try
                ' The same encoding reads the source, writes the copy and reads the copy back, so
                ' the copy holds the same characters. The code page stated in the INFO record is
                ' stored but not used for reading.
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Windows-1250")
                fi = New System.IO.StreamReader(OpenFileDialog1.FileName, enc)
                ' These locals shadow the form fields of the same names; all collection goes into
                ' them, and they are copied to the fields only after the line-by-line pass
                ' completes.
                Dim tbl_Towary As New ArrayList
                Dim tbl_Faktury As New ArrayList
                Dim tbl_KSEF As New ArrayList
                Dim tbl_JPK_V7 As New ArrayList
                Dim tbl_Towary_poz As New ArrayList
                ' The whole file is held as one string for the first pass and for building the
                ' copy. The reader is closed at once and the variable is reused later for the
                ' copy.
                Dim linia_Plik As String = fi.ReadToEnd()
                fi.Close()
                Dim sw As System.IO.StreamWriter

                Try


                    Dim zawartosc_Pliku As String() 'tablcia danych z pliku
                    Dim plik_Epp_Class As New JK_Bibliotekax_4.JK_Struktury.Plik_EPP_Class
                    Dim wycinek As String = ""
                    Dim plik_Epp_INFO_Class As JK_Bibliotekax_4.JK_Struktury.Plik_EPP_Class.INFO_Class
                    plik_Epp_INFO_Class = New JK_Bibliotekax_4.JK_Struktury.Plik_EPP_Class.INFO_Class
                    ' The INFO record is the trimmed text between "[INFO]" and the first
                    ' "[NAGLOWEK]". It is split quote-aware, so commas inside quoted values do not
                    ' create extra fields.
                    wycinek = Mid(linia_Plik, InStr(linia_Plik, "[INFO]") + Len("[INFO]"))
                    wycinek = Mid(wycinek, 1, InStr(wycinek, "[NAGLOWEK]") - 1).Trim
                    Dim pola_INFO As String()
                    pola_INFO = JK_Split_String_With_Quotes(wycinek, ",")
                    ' Fields are taken by position 0 to 23. A record with fewer than 24 fields
                    ' throws here; the first pass then ends in the Catch further down, while the
                    ' line-by-line pass still runs.
                    plik_Epp_INFO_Class.Wersja = pola_INFO.ElementAt(0)
                    plik_Epp_INFO_Class.Cel_komunikacji = pola_INFO.ElementAt(1)
                    ' Only 1250 is kept as the code page; any other numeric value is stored as
                    ' 852. The field is compared as a number, so "1250" gives 1250, while "852" or
                    ' "0" gives 852.
                    plik_Epp_INFO_Class.Strona_kodowa = IIf(pola_INFO.ElementAt(2) = 1250, 1250, 852)
                    plik_Epp_INFO_Class.Informacja_o_programie = pola_INFO.ElementAt(3)
                    plik_Epp_INFO_Class.Kod_identyfikacyjny_nadawcy = pola_INFO.ElementAt(4)
                    plik_Epp_INFO_Class.Nazwa_skrocona_nadawcy = pola_INFO.ElementAt(5)
                    plik_Epp_INFO_Class.Nazwa_dluga_nadawcy = pola_INFO.ElementAt(6)
                    plik_Epp_INFO_Class.Miasto_nadawcy = pola_INFO.ElementAt(7)
                    plik_Epp_INFO_Class.Kod_pocztowy_nadawcy = pola_INFO.ElementAt(8)
                    plik_Epp_INFO_Class.Adres = pola_INFO.ElementAt(9)
                    plik_Epp_INFO_Class.NIP = pola_INFO.ElementAt(10)
                    plik_Epp_INFO_Class.Kod_magazynu = pola_INFO.ElementAt(11)
                    plik_Epp_INFO_Class.Nazwa_magazynu = pola_INFO.ElementAt(12)
                    plik_Epp_INFO_Class.Opis_magazynu = pola_INFO.ElementAt(13)
                    plik_Epp_INFO_Class.Analityka_magazynu = pola_INFO.ElementAt(14)
                    ' This flag and the one below are True only for the exact text "1"; "0", "" or
                    ' " 1" give False.
                    plik_Epp_INFO_Class.Dane_z_okresu = (pola_INFO.ElementAt(15) = "1")
                    plik_Epp_INFO_Class.Poczatek_okresu = plik_Epp_Class.DataSGT_to_Date(pola_INFO.ElementAt(16))
                    plik_Epp_INFO_Class.Koniec_okresu = plik_Epp_Class.DataSGT_to_Date(pola_INFO.ElementAt(17))
                    plik_Epp_INFO_Class.Kto_wykonal_komunikacje = pola_INFO.ElementAt(18)
                    plik_Epp_INFO_Class.Kiedy_zostala_wykonana_komunikacja = plik_Epp_Class.DataSGT_to_Date(pola_INFO.ElementAt(19))
                    plik_Epp_INFO_Class.Panstwo = pola_INFO.ElementAt(20)
                    plik_Epp_INFO_Class.Prefiks_panstwa_UE = pola_INFO.ElementAt(21)
                    plik_Epp_INFO_Class.NIP_unijny_nadawcy = pola_INFO.ElementAt(22)
                    plik_Epp_INFO_Class.Czy_nadawca_jest_unijny = (pola_INFO.ElementAt(23) = "1")
                    plik_Epp_Class.INFO = plik_Epp_INFO_Class

                    ' Copied to form fields because the button caption at the end chooses its
                    ' count from these three values.
                    Typ_Pliku = plik_Epp_Class.INFO.Informacja_o_programie
                    Wersja_Pliku = plik_Epp_Class.INFO.Wersja
                    Cel_Komunikacji = plik_Epp_Class.INFO.Cel_komunikacji

                    oo()


                    ' And binds tighter than Or, so three cases pass. The first is one of two
                    ' named programs with version 1.11 and purpose 0. The second is one of two
                    ' named programs with version 1.12 and purpose 0. The third is any program
                    ' with version 1.05.1 and purpose 2. Every other file goes to the Else branch
                    ' and is not parsed into documents.
                    If ((plik_Epp_Class.INFO.Informacja_o_programie = "Subiekt GT") Or (plik_Epp_Class.INFO.Informacja_o_programie = "Nexo")) And plik_Epp_Class.INFO.Wersja = "1.11" And plik_Epp_Class.INFO.Cel_komunikacji = 0 Or
                        ((plik_Epp_Class.INFO.Informacja_o_programie = "Subiekt GT") Or (plik_Epp_Class.INFO.Informacja_o_programie = "Intum InConnector")) And plik_Epp_Class.INFO.Wersja = "1.12" And plik_Epp_Class.INFO.Cel_komunikacji = 0 Or
                        plik_Epp_Class.INFO.Wersja = "1.05.1" And plik_Epp_Class.INFO.Cel_komunikacji = 2 Then 'plik od biura rachunkowego
                        ' The slice starts one character before the first "[NAGLOWEK]", so after
                        ' the Trim that header remains as the first split point below; the INFO
                        ' record is left out.
                        wycinek = Mid(linia_Plik, InStr(linia_Plik, "[NAGLOWEK]") - 1).Trim()
                        ' Document parsing stops at the last contractor section header, so
                        ' everything from it onward is left out. A file without that exact header
                        ' and line break is parsed to its end.
                        If InStrRev(wycinek, "[NAGLOWEK]" & vbNewLine & """KONTRAHENCI""") > 0 Then wycinek = Mid(wycinek, 1, InStrRev(wycinek, "[NAGLOWEK]" & vbNewLine & """KONTRAHENCI""") - 1).Trim

                        ' Each element is one section: its header text, then "[ZAWARTOSC]" and its
                        ' rows.
                        zawartosc_Pliku = JK_Split(wycinek, "[NAGLOWEK]", StringSplitOptions.RemoveEmptyEntries)

                        For Each wiersz As String In zawartosc_Pliku
                            Dim naglowek_zawartosc_DATA_tabela As String() 'kontener z liniami naglowek+zawartosc
                            Dim _Dokument_VAT As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class
                            _Dokument_VAT = New JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class
                            Try
                                ' Element 0 is the header record and element 1, when present, is
                                ' the content. A section without content yields a single element,
                                ' which the Length check below reports as an empty document.
                                naglowek_zawartosc_DATA_tabela = JK_Split(wiersz.Trim, "[ZAWARTOSC]", StringSplitOptions.RemoveEmptyEntries)

                                Dim naglowek_tabela() As String
                                naglowek_tabela = JK_Split_String_With_Quotes(naglowek_zawartosc_DATA_tabela(0), ",")


                                ' The first header field selects the section type. The six codes
                                ' in the empty Cases below are passed over without any message.
                                Select Case naglowek_tabela(0)

                                    Case "FR", "FS", "RS", "KFS", "KRS", "PA", "FZ", "RZ", "KFZ", "KRZ"
                                        If naglowek_zawartosc_DATA_tabela.Length > 1 Then
                                            ' Any of the three program names with 1.11 or 1.12 and
                                            ' purpose 0 goes to plik_SGT_1_11_biuro_rachunkowe.
                                            ' Only files that passed the outer check arrive here,
                                            ' so purpose 2 files with version 1.05.1 fall to the
                                            ' next branch.
                                            If ((plik_Epp_Class.INFO.Informacja_o_programie = "Nexo") Or (plik_Epp_Class.INFO.Informacja_o_programie = "Subiekt GT") Or (plik_Epp_Class.INFO.Informacja_o_programie = "Intum InConnector")) And
                                                ((plik_Epp_Class.INFO.Wersja = "1.11") Or (plik_Epp_Class.INFO.Wersja = "1.12")) And
                                                    plik_Epp_Class.INFO.Cel_komunikacji = 0 Then
                                                ' Setting MinimumSize and MaximumSize to 0,0 removes
                                                ' the limits set by the other branches before the
                                                ' form is enlarged and GroupBox1 is shown. This runs
                                                ' again for every document in the file.
                                                Me.MinimumSize = New System.Drawing.Size(0, 0)
                                                Me.MaximumSize = New System.Drawing.Size(0, 0)
                                                GroupBox1.Visible = True
                                                Me.Size = New System.Drawing.Size(1301, 646)
                                                ' Both parsers receive the file record, the split
                                                ' header fields, the fresh document object and the
                                                ' header/content pair. The JPK and KSeF steps below
                                                ' find documents only in _Dokumenty_EPP.
                                                plik_SGT_1_11_biuro_rachunkowe(plik_Epp_Class, naglowek_tabela, _Dokument_VAT, naglowek_zawartosc_DATA_tabela)
                                            Else
                                                If plik_Epp_Class.INFO.Wersja = "1.05.1" And plik_Epp_Class.INFO.Cel_komunikacji = 2 Then
                                                    ' Giving Size, MinimumSize and MaximumSize the same
                                                    ' value fixes the form at 530 by 338, so it cannot
                                                    ' be resized while GroupBox1 is hidden.
                                                    Me.Size = New System.Drawing.Size(530, 338)
                                                    Me.MinimumSize = New System.Drawing.Size(530, 338)
                                                    Me.MaximumSize = New System.Drawing.Size(530, 338)
                                                    GroupBox1.Visible = False
                                                    plik_1_05_1_centrala(plik_Epp_Class, naglowek_tabela, _Dokument_VAT, naglowek_zawartosc_DATA_tabela)
                                                Else
                                                    Me.Size = New System.Drawing.Size(530, 338)
                                                    Me.MinimumSize = New System.Drawing.Size(530, 338)
                                                    Me.MaximumSize = New System.Drawing.Size(530, 338)
                                                    GroupBox1.Visible = False
                                                    oo()
                                                End If

                                            End If
                                        Else
                                            Form_Status_Dodaj_Opis("#S     pomijam pusty dokument ().", False, "", False, False)
                                        End If
                                    Case "KP"
                                    Case "KW"
                                    Case "BP"
                                    Case "BW"
                                    Case "PZ"
                                    Case "WZ"
                                    Case Else
                                        oo()

                                End Select
                                ' The UI is pumped once the shared counter passes 50. Starting
                                ' from 0, the counter climbs through 51 values, so DoEvents runs
                                ' on every 52nd section. The counter is a form field, so its count
                                ' carries over into the loops below.
                                If Licznik_Application_DoEvents > 50 Then
                                    My.Application.DoEvents()
                                    Licznik_Application_DoEvents = 0
                                Else
                                    Licznik_Application_DoEvents += 1
                                End If
                            Catch ex As Exception
                                oo()
                                ' A document either parser could not read is left out and reported.
                                Form_Status_Dodaj_Opis("#CBłąd! Pominięto dokument " & _Dokument_VAT.NrDokumentu & " => " & ex.Message, False, "", False, False)
                            End Try
                        Next

                        ' The JPK section is searched for in the full text, not in the slice
                        ' above. It must have CRLF line breaks and exactly one blank line between
                        ' the quoted name and "[ZAWARTOSC]"; any other spacing skips this step.
                        If InStr(linia_Plik, "[NAGLOWEK]" & vbNewLine & """DOKUMENTYZNACZNIKIJPKVAT""" & vbNewLine & vbNewLine & _
                            "[ZAWARTOSC]") > 0 Then
                            wycinek = Mid(linia_Plik, InStr(linia_Plik, "[NAGLOWEK]" & vbNewLine & """DOKUMENTYZNACZNIKIJPKVAT""" & vbNewLine & vbNewLine & _
                            "[ZAWARTOSC]") + Len("[NAGLOWEK]" & vbNewLine & """DOKUMENTYZNACZNIKIJPKVAT""" & vbNewLine & vbNewLine & "[ZAWARTOSC]"))
                            ' Like the KSeF section below, this one may be the last in the file, so
                            ' it is cut only when another header follows.
                            If InStr(wycinek, "[NAGLOWEK]") > 0 Then wycinek = Mid(wycinek, 1, InStr(wycinek, "[NAGLOWEK]") - 1).Trim 'znacznik dla oznaczeniowego JPK V7
                            Dim tablica_JPKV7 As String()


                            ' Each non-empty line holds one document's flags: field 0 is the full
                            ' document number, followed by 0/1 flag columns.
                            tablica_JPKV7 = JK_Split(wycinek, vbNewLine, StringSplitOptions.RemoveEmptyEntries)
                            For Each wiersz_JPKV7 As String In tablica_JPKV7
                                Dim Numer_PELNY_JPKV7 As String
                                Dim dane_JPKV7 As String()
                                dane_JPKV7 = JK_Split_String_With_Quotes(wiersz_JPKV7, ",")
                                Numer_PELNY_JPKV7 = dane_JPKV7(0)
                                ' Rows are matched to documents only by full number, and the
                                ' IsNothing check skips a row whose document was not read (-1).
                                Dim ID_Dokumentu As Integer = _Dokumenty_EPP.Oddaj_DokumentID_By_NrPelny(Numer_PELNY_JPKV7)

                                Dim Dokument_VAT As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class = If(ID_Dokumentu > -1, _Dokumenty_EPP.Dokumenty_VAT(ID_Dokumentu), Nothing)
                                If IsNothing(Dokument_VAT) = False Then
                                    ' Column i maps to a fixed code: 1 SW, 2 EE, 3 TP, the next
                                    ' procedure codes up to 14 IMP, and 15 to 27 as GTU_01 to
                                    ' GTU_13. For example, the row "FS 1",0,0,1 adds only TP.
                                    ' Columns beyond 27 are read but add nothing.
                                    For i As Integer = 1 To dane_JPKV7.Length - 1
                                        ' The text field is compared with the number 1, so "1"
                                        ' sets the code and "0" does not. Non-numeric text fails
                                        ' that conversion, and the exception leaves through the
                                        ' Catch further down, skipping the rest of the JPK and
                                        ' KSeF steps.
                                        If dane_JPKV7(i) = 1 Then
                                            If i = 1 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "SW"})
                                            ElseIf i = 2 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "EE"})
                                            ElseIf i = 3 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "TP"})
                                            ElseIf i = 4 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "TT_WNT"})
                                            ElseIf i = 5 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "TT_D"})
                                            ElseIf i = 6 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "MR_T"})
                                            ElseIf i = 7 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "MR_UZ"})
                                            ElseIf i = 8 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "I_42"})
                                            ElseIf i = 9 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "I_63"})
                                            ElseIf i = 10 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "B_SPV"})
                                            ElseIf i = 11 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "B_SPV_DOSTAWA"})
                                            ElseIf i = 12 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "B_MPV_PROWIZJA"})
                                            ElseIf i = 13 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "MPP"})
                                            ElseIf i = 14 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "IMP"})
                                            ElseIf i = 15 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_01"})
                                            ElseIf i = 16 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_02"})
                                            ElseIf i = 17 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_03"})
                                            ElseIf i = 18 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_04"})
                                            ElseIf i = 19 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_05"})
                                            ElseIf i = 20 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_06"})
                                            ElseIf i = 21 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_07"})
                                            ElseIf i = 22 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_08"})
                                            ElseIf i = 23 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_09"})
                                            ElseIf i = 24 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_10"})
                                            ElseIf i = 25 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_11"})
                                            ElseIf i = 26 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_12"})
                                            ElseIf i = 27 Then
                                                Dokument_VAT.JPK_Kody_AddNew(New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class With {.Kod = "GTU_13"})
                                            End If
                                        End If
                                    Next
                                    ' Stores the updated document back in its slot by ID.
                                    _Dokumenty_EPP.Dokumenty_VAT(ID_Dokumentu) = Dokument_VAT
                                End If

                                If Licznik_Application_DoEvents > 50 Then
                                    My.Application.DoEvents()
                                    Licznik_Application_DoEvents = 0
                                Else
                                    Licznik_Application_DoEvents += 1
                                End If
                            Next



                        End If


                        ' Found by the same exact-header search as the JPK section, also in the
                        ' full text.
                        If InStr(linia_Plik, "[NAGLOWEK]" & vbNewLine & """DOKUMENTYKSEF""" & vbNewLine & vbNewLine & _
    "[ZAWARTOSC]") > 0 Then
                            wycinek = Mid(linia_Plik, InStr(linia_Plik, "[NAGLOWEK]" & vbNewLine & """DOKUMENTYKSEF""" & vbNewLine & vbNewLine & _
                            "[ZAWARTOSC]") + Len("[NAGLOWEK]" & vbNewLine & """DOKUMENTYKSEF""" & vbNewLine & vbNewLine & "[ZAWARTOSC]"))
                            If InStr(wycinek, "[NAGLOWEK]") > 0 Then
                                wycinek = Mid(wycinek, 1, InStr(wycinek, "[NAGLOWEK]") - 1).Trim
                            End If
                            Dim tablica_KSEF As String()


                            tablica_KSEF = JK_Split(wycinek, vbNewLine, StringSplitOptions.RemoveEmptyEntries)
                            For Each wiersz_KSEF As String In tablica_KSEF
                                ' Field 0 is the full document number, field 1 the KSeF number,
                                ' and field 3 a date whose first eight characters are year, month
                                ' and day.
                                Dim dane_KSEF As String() = JK_Split_String_With_Quotes(wiersz_KSEF, ",")
                                Dim Numer_PELNY_KSEF As String = dane_KSEF(0)
                                Dim ID_Dokumentu As Integer = _Dokumenty_EPP.Oddaj_DokumentID_By_NrPelny(Numer_PELNY_KSEF)

                                Dim Dokument_VAT As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class = If(ID_Dokumentu > -1, _Dokumenty_EPP.Dokumenty_VAT(ID_Dokumentu), Nothing)
                                If IsNothing(Dokument_VAT) = False Then
                                    Dokument_VAT.Numer_KSeF = dane_KSEF(1)
                                    ' The date is rebuilt as year-month-day from characters 1-4,
                                    ' 5-6 and 7-8, so anything after the eighth character is
                                    ' dropped. A field too short or not a date makes CDate throw,
                                    ' which ends this pass in the Catch below.
                                    Dokument_VAT.Data_Repozytorium = CDate(Mid(dane_KSEF(3), 1, 4) & "-" & Mid(dane_KSEF(3), 5, 2) & "-" & Mid(dane_KSEF(3), 7, 2))
                                    _Dokumenty_EPP.Dokumenty_VAT(ID_Dokumentu) = Dokument_VAT
                                End If

                                If Licznik_Application_DoEvents > 50 Then
                                    My.Application.DoEvents()
                                    Licznik_Application_DoEvents = 0
                                Else
                                    Licznik_Application_DoEvents += 1
                                End If
                            Next


                        End If
                    Else
                        'plik nieznany
                        Size = New System.Drawing.Size(530, 338)
                        ' An unrecognised file gets the fixed small form and no documents, but its
                        ' sections are still copied and read by the line-by-line pass below.
                        MinimumSize = New System.Drawing.Size(530, 338)
                        MaximumSize = New System.Drawing.Size(530, 338)
                        GroupBox1.Visible = False
                        oo()
                    End If

                    oo()

                Catch ex As Exception
                    oo()
                End Try


                ' Runs whether or not the first pass succeeded, because the inner Catch absorbs
                ' its errors.
                Zapisz_Dane_Do_Tabel()

                JKDGV.Usun_Filtry_DGV()
                JKDGV.Odswiez_DGV(True, Nothing, False)
                ' Shrinking and then restoring the width by 2 pixels raises two resize passes on
                ' the grid without changing its final size.
                JKDGV.Width -= 2
                JKDGV.Width += 2
                oo()

                ' The copy goes to the temp folder under the source's file name plus "_tmp",
                ' overwriting any earlier copy, in the same encoding as the source.
                sw = New System.IO.StreamWriter(System.IO.Path.GetTempPath() & OpenFileDialog1.SafeFileName & "_tmp", False, enc)
                ' StringSplitOptions.None keeps element 0 as everything before the first
                ' "[NAGLOWEK]", which is written first as the INFO part.
                Dim podzial_nagl = linia_Plik.Split(New String() {"[NAGLOWEK]"}, StringSplitOptions.None)
                sw.WriteLine(podzial_nagl(0)) 'info
                sw.Flush()


                For licz = 1 To podzial_nagl.GetUpperBound(0)
                    Dim podzial_nagl_zaw = podzial_nagl(licz).Split(New String() {"[ZAWARTOSC]"}, StringSplitOptions.None)
                    Try
                        ' The section code is the first comma field of the header with all quotes
                        ' removed; for example, "FS",1,... gives FS.
                        If kody_naglowek.IndexOf(podzial_nagl_zaw(0).Replace("""", "").Split(",")(0).Trim) > -1 Then
                            ' The header is flattened to a single line because the reader below
                            ' takes exactly one line after "[NAGLOWEK]" as the header. The leading
                            ' vbNewLine puts a blank line before each "[NAGLOWEK]".
                            sw.WriteLine(vbNewLine & "[NAGLOWEK]" & vbNewLine & podzial_nagl_zaw(0).Replace(vbNewLine, " ").Replace(vbCr, "").Replace(vbLf, "")) 'naglowek
                            ' The leading vbNewLine leaves a blank line between the header and
                            ' "[ZAWARTOSC]". A section with no "[ZAWARTOSC]" part throws on
                            ' element 1 after its header has been written, and the empty Catch
                            ' moves on.
                            sw.WriteLine(vbNewLine & "[ZAWARTOSC]" & podzial_nagl_zaw(1)) 'zawartosc
                            sw.Flush()
                        End If
                    Catch ex As Exception
                    End Try
                Next
                sw.Flush()
                sw.Close()

                fi = New System.IO.StreamReader(System.IO.Path.GetTempPath() & OpenFileDialog1.SafeFileName & "_tmp", enc)

                Dim tablica_Typ_Pliku As String() 'tablica do staranego typu pliku
                'info
                linia_Plik = fi.ReadLine
                ' The first line of the copy is discarded and the second is taken as the INFO
                ' record.
                linia_Plik = fi.ReadLine
                tablica_Typ_Pliku = linia_Plik.ToString.Split(",")
                ' The INFO record is split on plain commas here, and typ_pliku_EPP gets fields 3,
                ' 0 and 1 in that order with quotes removed. A comma inside a quoted INFO value
                ' shifts these positions.
                typ_pliku_EPP = New String() {tablica_Typ_Pliku(3).Replace("""", ""), tablica_Typ_Pliku(0).Replace("""", ""), tablica_Typ_Pliku(1).Replace("""", "")}

                'nagloweki
                linia_Plik = fi.ReadLine
                ' Scans line by line, ignoring everything at this level except "[NAGLOWEK]" lines,
                ' until ReadLine returns Nothing at the end of the copy.
                Do
                    linia_Plik = fi.ReadLine
                    If IsNothing(linia_Plik) = True Then
                        Exit Do
                    ElseIf linia_Plik = "[NAGLOWEK]" Then
                        linia_Plik = fi.ReadLine
                        ' This raw comma split is kept only to test the first field for TOWARY
                        ' further down.
                        Dim dane_identyfikacialne_wiersza As String() = linia_Plik.ToString.Split(",")
                        linia_Plik = linia_Plik.ToString.Replace(","",""", """,""")
                        ' Commas next to a quote become "^", marking the boundaries of quoted
                        ' fields. Commas inside a quoted value then become spaces and all quotes
                        ' are dropped. For example, "FS",1,"A, B","X" becomes FS,1,A  B,X, with a
                        ' trailing comma from the join.
                        linia_Plik = linia_Plik.ToString.Replace(""",", """^").Replace(",""", "^""")
                        Dim linia_Plik_podzielona As String() = linia_Plik.ToString.Split("^")
                        linia_Plik = ""
                        For Each element2 As String In linia_Plik_podzielona
                            If InStr(element2, """", Microsoft.VisualBasic.CompareMethod.Binary) > 0 And _
                                InStr(element2, ",", Microsoft.VisualBasic.CompareMethod.Binary) > 0 Then
                                element2 = element2.Replace(",", " ")
                            End If
                            linia_Plik = linia_Plik & element2 & ","
                        Next
                        linia_Plik = linia_Plik.ToString.Replace("""", "")

                        Dim _Dodaj_JPK_V7 As Boolean = False
                        ' Headers naming the JPK section go to tbl_JPK_V7, and every other header,
                        ' whatever its code, goes to tbl_Faktury. Each entry is a two-element
                        ' array: the flattened header and a list for its rows.
                        If InStr(linia_Plik, "DOKUMENTYZNACZNIKIJPKVAT") > 0 Then
                            tbl_JPK_V7.Add(New Object() {linia_Plik, New ArrayList})
                            _Dodaj_JPK_V7 = True
                        Else
                            tbl_Faktury.Add(New Object() {linia_Plik, New ArrayList})
                        End If

                        ' This read consumes the blank line written before "[ZAWARTOSC]".
                        linia_Plik = fi.ReadLine
                        If IsNothing(linia_Plik) = True Then
                            Exit Do 'wyjscie z pentli po nagloweku
                        Else
                            Do
                                linia_Plik = fi.ReadLine
                                If IsNothing(linia_Plik) = True Then
                                    Exit Do 'jak podczas czytania to wyjscie zrobic
                                ElseIf linia_Plik = "[ZAWARTOSC]" Then
                                    ' Non-empty lines are gathered until the first blank line,
                                    ' which attaches the list to the newest entry and starts a new
                                    ' list. Rows cut off by the end of the file without a closing
                                    ' blank line stay in tbl_Towary_poz and are not attached.
                                    Do
                                        linia_Plik = fi.ReadLine
                                        If IsNothing(linia_Plik) = True Then
                                            Exit Do 'wyjscie z pentli po nagloweku
                                        ElseIf linia_Plik <> "" Then
                                            tbl_Towary_poz.Add(linia_Plik)
                                        Else
                                            If _Dodaj_JPK_V7 = True Then
                                                tbl_JPK_V7(tbl_JPK_V7.Count - 1)(1) = tbl_Towary_poz
                                            Else
                                                tbl_Faktury(tbl_Faktury.Count - 1)(1) = tbl_Towary_poz
                                            End If
                                            tbl_Towary_poz = New ArrayList
                                            Exit Do
                                        End If
                                    Loop
                                End If
                                ' A blank line, whether it ended the rows or came before any
                                ' "[ZAWARTOSC]", closes the section and returns control to the
                                ' header scan.
                                If linia_Plik = "" Then
                                    Exit Do
                                End If
                            Loop
                        End If

                        'KSEF 
                        Dim _Dodaj_KSEF As Boolean = False
                        If InStr(linia_Plik, "DOKUMENTYKSEF") > 0 Then
                            tbl_KSEF.Add(New Object() {linia_Plik, New ArrayList})
                            _Dodaj_KSEF = True
                        End If

                        ' Only a KSeF section reads on; for any other the outer loop looks for
                        ' the next header itself.
                        If _Dodaj_KSEF = True Then
                            linia_Plik = fi.ReadLine
                            If IsNothing(linia_Plik) = True Then
                                Exit Do 'wyjscie z pentli po nagloweku
                            Else
                                Do
                                    linia_Plik = fi.ReadLine
                                    If IsNothing(linia_Plik) = True Then
                                        Exit Do 'jak podczas czytania to wyjscie zrobic
                                    ElseIf linia_Plik = "[ZAWARTOSC]" Then
                                        Do
                                            linia_Plik = fi.ReadLine
                                            If IsNothing(linia_Plik) = True Then
                                                Exit Do 'wyjscie z pentli po nagloweku
                                            ElseIf linia_Plik <> "" Then
                                                tbl_Towary_poz.Add(linia_Plik)
                                            Else
                                                If _Dodaj_KSEF = True Then
                                                    tbl_KSEF(tbl_KSEF.Count - 1)(1) = tbl_Towary_poz
                                                Else
                                                    tbl_Faktury(tbl_Faktury.Count - 1)(1) = tbl_Towary_poz
                                                End If
                                                tbl_Towary_poz = New ArrayList
                                                Exit Do
                                            End If
                                        Loop
                                    End If
                                    If linia_Plik = "" Then
                                        Exit Do
                                    End If
                                Loop
                            End If
                        End If

                        ' The raw first header field has its quotes stripped before the
                        ' comparison. A TOWARY section then reads one more blank-line-terminated
                        ' block of rows into tbl_Towary.
                        If dane_identyfikacialne_wiersza(0).Replace("""", "") = "TOWARY" Then
                            tbl_Towary.Add(New Object() {linia_Plik, New ArrayList})
                            linia_Plik = fi.ReadLine
                            If IsNothing(linia_Plik) = True Then
                                Exit Do 'wyjscie z pentli po nagloweku
                            Else
                                Do
                                    linia_Plik = fi.ReadLine
                                    If IsNothing(linia_Plik) = True Then
                                        Exit Do 'jak podczas czytania to wyjscie zrobic
                                    ElseIf linia_Plik = "[ZAWARTOSC]" Then
                                        Do
                                            linia_Plik = fi.ReadLine
                                            If IsNothing(linia_Plik) = True Then
                                                Exit Do 'wyjscie z pentli po nagloweku
                                            ElseIf linia_Plik <> "" Then
                                                tbl_Towary_poz.Add(linia_Plik)
                                            Else
                                                tbl_Towary(tbl_Towary.Count - 1)(1) = tbl_Towary_poz
                                                tbl_Towary_poz = New ArrayList
                                                Exit Do
                                            End If
                                        Loop
                                    End If
                                    If linia_Plik = "" Then
                                        Exit Do
                                    End If
                                Loop
                            End If
                        End If
                    End If
                Loop

                ' The copy is closed before the deletion attempt below.
                fi.Close()

                ' The lists are handed to the form only now. A failure in the line-by-line pass
                ' therefore leaves tbl_Faktury, tbl_KSEF and tbl_JPK_V7 as they were emptied at
                ' the start.
                Me.tbl_Faktury = tbl_Faktury
                Me.tbl_KSEF = tbl_KSEF
                Me.tbl_JPK_V7 = tbl_JPK_V7
                Me.tbl_Towary = tbl_Towary
                ' For the three program names with 1.11 or 1.12 and purpose 0, the count is the
                ' number of documents parsed into _Dokumenty_EPP. For every other file it is the
                ' number of sections in tbl_Faktury, which holds every non-JPK header from the
                ' copy.
                If ((Typ_Pliku = "Subiekt GT") Or (Typ_Pliku = "Nexo") Or (Typ_Pliku = "Intum InConnector")) And
                    ((Wersja_Pliku = "1.11") Or (Wersja_Pliku = "1.12")) And
                        Cel_Komunikacji = 0 Then
                    Button_Zapisz.Text = "Rozpocznij import, liczba faktur: " & _Dokumenty_EPP.Dokumenty_VAT.Length
                Else
                    Button_Zapisz.Text = "Rozpocznij import, liczba faktur: " & tbl_Faktury.Count
                End If

                Button_Zapisz.Refresh()
                ' Enabled only on this path; after an error the button stays disabled as it was
                ' set at the start.
                Button_Zapisz.Enabled = True
                My.Application.DoEvents()

            Catch ex As Exception
                ' The reader may still hold the temporary copy, which is deleted below.
                If fi IsNot Nothing Then fi.Close()
                JK_Progres_Ukryj(JK_Progres)
                JK_Komunikat(1, 20, "Błąd", ex.Message, "", 1, "", 0, True, -1, DialogResult.OK, -1, "", 0, Nothing)
                ' After an error the button gets back its plain caption without a count.
                Button_Zapisz.Text = "Rozpocznij import"
            End Try

            Try
                ' Deletion is attempted on every path once a file was chosen, including after an
                ' error; a failure to delete is ignored.
                If System.IO.File.Exists(System.IO.Path.GetTempPath() & OpenFileDialog1.SafeFileName & "_tmp") = True Then
                    System.IO.File.Delete(System.IO.Path.GetTempPath() & OpenFileDialog1.SafeFileName & "_tmp")
                End If
            Catch ex As Exception

            End Try
            ' Hidden here because the path without errors never hides the progress display
            ' earlier.
            JK_Progres_Ukryj(JK_Progres)
        End If

    End Sub


End Class
