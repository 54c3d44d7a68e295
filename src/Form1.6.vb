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

        ' Old statuses are cleared only when the registry value is TAK, compared trimmed and
        ' case-insensitively.
        If Rejestr_Odczytaj("Kasuj poprzednie statusy zawsze przed importem", False).ToString.Trim.ToUpper = "TAK" Then Form_Status_Kasuj_Poprzedne_Statusy()

        ' If login fails, nothing is imported and the save button stays enabled.
        If JK_CDN_Logowanie_OPT("KB;KP", TSCB_Wielofirmowosc, New CDNBase.Application, JK_OPT_Login) Then

            Form_Status_Opis_Ukryj_Liste()

            ' The newer path is used only for these three file types with versions 1.11 or 1.12
            ' and Cel_Komunikacji 0. Everything else goes through Dodaj_Vat.
            If (Typ_Pliku = "Subiekt GT" Or Typ_Pliku = "Nexo" Or Typ_Pliku = "Intum InConnector") And (Wersja_Pliku = "1.11" Or Wersja_Pliku = "1.12") And Cel_Komunikacji = 0 Then

                Dodaj_Vat_New()

            Else

                Dodaj_Vat()

            End If

            ' Disabled after a run, so the same import can't be started again from this button.
            Button_Zapisz.Enabled = False

        End If

    End Sub

    Sub Dodaj_Vat_New()

        Dim licznik As Integer = 0

        ' With no documents, no sessions are opened and the logout below is skipped. Only the
        ' status bar is reset.
        If _Dokumenty_EPP.Dokumenty_VAT.Length > 0 Then

            Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & _Dokumenty_EPP.Dokumenty_VAT.Length)

            If demo = True Then

                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.")

            End If

            For Each Dokument As JK_Struktury.Dokument_VAT_Class In _Dokumenty_EPP.Dokumenty_VAT

                ' This outer Try keeps one faulty document from stopping the loop. The failure is
                ' logged and the next document follows.
                Try

                    licznik = licznik + 1

                    Dim ElemLiczba As Integer

                    Form_Status_Dodaj_Opis("#SGeneruję zapisy vat (" & licznik & " z " & _Dokumenty_EPP.Dokumenty_VAT.Length & ") dokument: " & Dokument.NrDokumentu & " dla kontrahenta: " & Dokument.Podmiot.Nazwa1)

                    TSL_Status.Text = "(" & licznik & " z " & _Dokumenty_EPP.Dokumenty_VAT.Length & ") " & Dokument.NrDokumentu & vbNewLine & Dokument.Podmiot.Nazwa1

                    My.Application.DoEvents()

                    Try

                        ' A new session is created for every document, so each Save commits just
                        ' the current document's record.
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession

                        'Kontrahent

                        Dim Knt As CDNHeal.Kontrahent

                        Try

                            ' With no NIP there is nothing to search by, so the partner goes
                            ' straight to Dodaj_KNT_New.
                            If Dokument.Podmiot.Nip_Pelny().Trim <> "" Then

                                ' Partners are matched by NIP. The country prefix is added to the
                                ' filter only when it is set and is not PL, so Polish partners
                                ' match on the bare number. Single quotes are doubled to keep the
                                ' filter valid.
                                Knt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(IIf(Dokument.Podmiot.Nip_Kraj.Trim.ToUpper <> "PL" And Dokument.Podmiot.Nip_Kraj.Trim <> "", "Knt_NipKraj = '" & Replace(Dokument.Podmiot.Nip_Kraj, "'", "''") & "' and ", "") & " Knt_Nip='" & Replace(Dokument.Podmiot.Nip, "'", "''") & "' ")

                            Else

                                Form_Status_Dodaj_Opis_Debug("#P (Odszukanie kontrahenta - pusty NIP)")

                                Knt = Dodaj_KNT_New(Dokument.Podmiot)

                            End If

                        Catch ex As Exception

                            Form_Status_Dodaj_Opis_Debug("#PBłąd! (Odszukanie kontrahenta) => " & ex.Message)

                            Knt = Dodaj_KNT_New(Dokument.Podmiot)

                        End Try

                        'VAT

                        Dim Vat As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                        Vat.PodmiotTyp = Knt.PodmiotTyp
                        Vat.PodID = Knt.ID
                        Vat.Podmiot = Knt

                        Vat.NipE = Knt.NipE

                        Vat.JPK_FA = 1

                        Vat.Dokument = Dokument.NrDokumentu

                        Vat.Typ = Dokument.TypRejestru

                        Vat.Rejestr = Dokument.Rejestr

                        Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & Vat.Rejestr)

                        oo()

                        ' KSeF fields are optional. They are written only when the source document
                        ' carries them.
                        If IsNothing(Dokument.Data_Repozytorium) = False Then

                            Vat.KSeFDataPrzyjecia = Dokument.Data_Repozytorium.Value

                        End If

                        If IsNothing(Dokument.Numer_KSeF) = False Then

                            Vat.NrKSeF = Dokument.Numer_KSeF

                        End If

                        Try

                            ' 0001-01-01 is the default of an unset date. In that case the record
                            ' date falls back to the operation date.
                            If IsDate(Dokument.DataZapisu) AndAlso Format(Dokument.DataZapisu, "yyyy-MM-dd") <> "0001-01-01" Then

                                Vat.DataZap = Format(Dokument.DataZapisu, "yyyy-MM-dd")

                            Else

                                Vat.DataZap = Dokument.DataOperacji

                            End If

                            Vat.DataWys = Dokument.DataWystawienia

                            Vat.DataOpe = Dokument.DataOperacji

                        Catch ex As Exception

                            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd! => ", ex)

                        End Try

                        ' The payment method is set here only when the user is not being asked for
                        ' it. A missing or unknown mapping leaves zm empty, which becomes przelew.
                        If czy_pytac_FPL = False Then

                            Dim zm As String = ""

                            Try

                                If mapowanie_FPL.ContainsKey(Dokument.FormaPlatnosci.Trim.ToUpper) = True Then

                                    mapowanie_FPL.TryGetValue(Dokument.FormaPlatnosci.Trim.ToUpper, zm)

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

                            If zm = "" Then

                                Form_Status_Dodaj_Opis("#PBrak mapowania formy płatności (" & Dokument.FormaPlatnosci & ") użyję: przelew!")

                                zm = "przelew"

                            End If

                            Vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Replace(zm, "'", "''") & "'")

                        End If

                        If Dokument.Waluta.Trim.ToUpper <> "PLN" Then

                            Dim waluta1 As CDNHeal.Waluta 'ustawienie waluty jest konieczne ze wzgledu na sterowanie kursem

                            waluta1 = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & Replace(Dokument.Waluta.Trim.ToUpper, "'", "''") & "'")

                            Vat.Waluta = waluta1

                            Vat.WalutaDoVAT = waluta1

                            ' Called after both currency fields are assigned, so the recalculation
                            ' sees the new currency.
                            Vat.PrzeliczPoZmianieWaluty("Waluta")

                            oo()

                        End If

                        ' The due date is left unset when the source date is the 0001-01-01
                        ' default.
                        If IsDate(Dokument.Termin) AndAlso Format(Dokument.Termin, "yyyy-MM-dd") <> "0001-01-01" Then

                            Vat.Termin = Format(Dokument.Termin, "yyyy-MM-dd")

                        End If

                        ' The correction link is written only for documents flagged as
                        ' corrections.
                        If Dokument.Korekta = _Tak_Nie.Tak Then

                            Vat.Korekta = 1

                            Vat.KorektaDo = Dokument.KorektaDo

                        End If

                        ' JPK codes are optional. A document without them gets no codes.
                        If IsNothing(Dokument.JPK_Kody) = False Then

                            For Each JPK_Kod As JPK_Kod_Class In Dokument.JPK_Kody

                                Vat.DodajKodJPKV7Bezwarunkowo(JPK_Kod.Kod)

                            Next

                        End If

                        ' Reset per document, because it numbers positions within the current
                        ' document only.
                        ElemLiczba = 0

                        For Each Pozycja As Dokument_VAT_Class.Pozycja In Dokument.Pozycje

                            ElemLiczba = ElemLiczba + 1

                            Dim Elem As CDNRVAT.VATElement = Vat.Elementy.AddNew()

                            Elem.Stawka = Pozycja.StawkaVAT

                            Elem.Flaga = Pozycja.StawkaVAT_Flaga

                            Elem.Odliczenia = 1

                            'Kwoty

                            Elem.Netto = Pozycja.Netto

                            Elem.VAT = Pozycja.VAT

                            Form_Status_Dodaj_Opis("     Dodaję pozycję (" & ElemLiczba & " z " & Dokument.Pozycje.Length & ") Netto: " & Format(Elem.Netto, "# ### ##0.00") & "  VAT: " & Format(Elem.VAT, "# ### ##0.00"))

                            TSL_Status.Text = "(" & licznik & " z " & _Dokumenty_EPP.Dokumenty_VAT.Length & ") dokument: " & Dokument.NrDokumentu & " dla kontrahenta: " & Dokument.Podmiot.Nazwa1 & vbNewLine & "(Pozycja dokumentu " & ElemLiczba & " z " & Dokument.Pozycje.Length & ") Netto: " & Format(Elem.Netto, "# ### ##0.00") & "  VAT: " & Format(Elem.VAT, "# ### ##0.00")

                        Next

                        ' An empty string means no duplicate was found. Only then is the session
                        ' saved. Otherwise the record is dropped and only reported.
                        Dim Dup As String = Vat.SprawdzDuplikatVATEx(0)

                        If Dup = "" Then

                            JK_OPT_Sesja.Save()

                            JK_Redukuj_Pamiec()

                        Else

                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & Dup)

                        End If

                    Catch ex As Exception

                        If IsNothing(ex.InnerException) = False Then

                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message & vbNewLine & Dokument.NrDokumentu)

                        Else

                            Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & Dokument.NrDokumentu)

                        End If

                    End Try

                    ' Runs after the Try, so a document that failed still counts: the demo stops
                    ' after ten attempts, not ten saved records. Exit For still reaches the logout
                    ' below.
                    If licznik >= 10 And demo = True Then

                        Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!")

                        Exit For

                    End If

                Catch ex As Exception

                    Form_Status_Dodaj_Opis("#CBłąd! => " & Dokument.NrDokumentu)

                End Try

            Next

            ' Logs out once after all documents, including after an early demo stop.
            Wylogowanie(Nothing, False)

            My.Application.DoEvents()

        End If

        TSL_Status.Visible = True

        TSL_Status.Text = ""

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Button_Wczytaj = New System.Windows.Forms.Button()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton_Nieokreslony = New System.Windows.Forms.RadioButton()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        '_Form_Opcje
        '
        Me._Form_Opcje.Location = New System.Drawing.Point(176, 232)
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "*.xls"
        Me.OpenFileDialog1.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        '
        'Button_Wczytaj
        '
        Me.Button_Wczytaj.BackgroundImage = CType(resources.GetObject("Button_Wczytaj.BackgroundImage"), System.Drawing.Image)
        Me.Button_Wczytaj.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Wczytaj.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Wczytaj.Image = CType(resources.GetObject("Button_Wczytaj.Image"), System.Drawing.Image)
        Me.Button_Wczytaj.Location = New System.Drawing.Point(12, 54)
        Me.Button_Wczytaj.Name = "Button_Wczytaj"
        Me.Button_Wczytaj.Size = New System.Drawing.Size(398, 58)
        Me.Button_Wczytaj.TabIndex = 79
        Me.Button_Wczytaj.Text = "Otwórz plik EPP"
        Me.Button_Wczytaj.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Wczytaj.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Wczytaj.UseVisualStyleBackColor = True
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.BackgroundImage = CType(resources.GetObject("Button_Zapisz.BackgroundImage"), System.Drawing.Image)
        Me.Button_Zapisz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Zapisz.Image = CType(resources.GetObject("Button_Zapisz.Image"), System.Drawing.Image)
        Me.Button_Zapisz.Location = New System.Drawing.Point(12, 218)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(398, 58)
        Me.Button_Zapisz.TabIndex = 78
        Me.Button_Zapisz.Text = "Rozpocznij import"
        Me.Button_Zapisz.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Zapisz.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton1.Checked = True
        Me.RadioButton1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RadioButton1.Location = New System.Drawing.Point(37, 163)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(196, 17)
        Me.RadioButton1.TabIndex = 86
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Zakładaj brakujących kontrahentów"
        Me.RadioButton1.UseVisualStyleBackColor = False
        '
        'RadioButton_Nieokreslony
        '
        Me.RadioButton_Nieokreslony.AutoSize = True
        Me.RadioButton_Nieokreslony.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton_Nieokreslony.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RadioButton_Nieokreslony.Location = New System.Drawing.Point(37, 186)
        Me.RadioButton_Nieokreslony.Name = "RadioButton_Nieokreslony"
        Me.RadioButton_Nieokreslony.Size = New System.Drawing.Size(343, 17)
        Me.RadioButton_Nieokreslony.TabIndex = 87
        Me.RadioButton_Nieokreslony.Text = "Dla brakujących kontrahentów użyj kontrahenta !NIEOKREŚLONY!"
        Me.RadioButton_Nieokreslony.UseVisualStyleBackColor = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox1.Location = New System.Drawing.Point(37, 131)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(182, 17)
        Me.CheckBox1.TabIndex = 88
        Me.CheckBox1.Text = "Odszukuj kontrahentów po NIP-ie"
        Me.CheckBox1.UseVisualStyleBackColor = False
        '
        'DGV
        '
        Me.DGV.AllowUserToAddRows = False
        Me.DGV.AllowUserToDeleteRows = False
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV.Location = New System.Drawing.Point(3, 16)
        Me.DGV.Name = "DGV"
        Me.DGV.ReadOnly = True
        Me.DGV.RowHeadersVisible = False
        Me.DGV.RowTemplate.Height = 16
        Me.DGV.Size = New System.Drawing.Size(834, 540)
        Me.DGV.TabIndex = 123
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.DGV)
        Me.GroupBox1.Location = New System.Drawing.Point(443, 38)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(840, 559)
        Me.GroupBox1.TabIndex = 124
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Wczytane dokumenty"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1295, 640)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.RadioButton_Nieokreslony)
        Me.Controls.Add(Me.Button_Wczytaj)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Import VAT z EPP"
        Me.Controls.SetChildIndex(Me.Button_Zapisz, 0)
        Me.Controls.SetChildIndex(Me.RadioButton1, 0)
        Me.Controls.SetChildIndex(Me.Button_Wczytaj, 0)
        Me.Controls.SetChildIndex(Me.RadioButton_Nieokreslony, 0)
        Me.Controls.SetChildIndex(Me.CheckBox1, 0)
        Me.Controls.SetChildIndex(Me.GroupBox1, 0)
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Public WithEvents Button_Wczytaj As Button
    Public WithEvents Button_Zapisz As Button

End Class
