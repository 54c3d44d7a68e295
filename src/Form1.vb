' Main window of an import tool. The constructor registers the import settings, each with a
' default value, then sets up a database connection, and ends the whole application if the form's
' Tag is False afterwards. The Load handler fixes the window size and prepares the header tables.
' It then builds the grid's column list and wraps it in a JKDGV_Class bound to
' "JK_Obsluga_EPP_Nag". Finally it reads the settings back by their exact names into fields used
' later: the contractor-code flag, the payment-form mapping, the NIP-check flag and the
' payment-form flag.
Option Strict Off
Option Explicit On
Imports JK_Bibliotekax_4
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Environment
Imports IOP.Sekcja
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Threading.Thread
Imports System.Security.Cryptography
Imports ADODB

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Private components As System.ComponentModel.IContainer
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton

    Public GenerujDokumenty_BLAD As Boolean = False
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    Public _DataTable As New DataTable


    ''' <summary>
    ''' Starts True and is replaced in Load by the licence module's demo flag.
    ''' </summary>
    Public demo As Boolean = True
    ''' <summary>
    ''' True while the form is still loading and set to False only at the end of Form1_Load, so
    ''' anything reading it during Load sees True.
    ''' </summary>
    Public _load As Boolean = True
    Private sesja_KNT As CDNBase.AdoSession
    ''' <summary>
    ''' Maps an upper-cased payment-form name to an upper-cased target name. It is filled once in
    ''' Form1_Load from the saved mapping setting.
    ''' </summary>
    Private mapowanie_FPL As New Dictionary(Of String, String)

    Private typ_pliku_EPP() As String
    ''' <summary>
    ''' Defaults to True and keeps that value when the company settings query in Load returns no
    ''' row.
    ''' </summary>
    Private sprawdzanie_NIP As Boolean = True
    Private tbl_Faktury As New ArrayList
    Private tbl_JPK_V7 As New ArrayList
    Private tbl_KSEF As New ArrayList
    Private tbl_Towary As New ArrayList
    ''' <summary>
    ''' True only when the matching setting reads "TAK" after trimming and upper-casing.
    ''' </summary>
    Public _Uzyj_Kodu_Jako_Akronimu As Boolean = False
    Public JKDGV As JKDGV_Class

    ''' <summary>
    ''' Set in Load from the "copy payment form from contractor" setting. It is True only for "TAK"
    ''' in any case, ignoring surrounding spaces.
    ''' </summary>
    Private czy_pytac_FPL As Boolean = True

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        MyApp_Par_Dodatkowe.AddNew("Mapowanie formy płatności EPP do formy płatności Optimy", "Zapłata gotówką^gotówka;", "Ustawienia importu")
        ' Each setting name registered here is read back in Form1_Load by the identical string. A
        ' rename must change both places, or the read no longer finds this entry.
        MyApp_Par_Dodatkowe.AddNew("Użyj kodu kontrahenta jako akronimu w Optimie <Tak/Nie>", "Nie", "Ustawienia importu", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Czy dodawać przedrostek do dokumentu <Tak/Nie>", "Nie", "Ustawienia importu", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Tak", "Nie"})
        ' The read in Form1_Load uses this exact spelling, so both strings must stay
        ' character-for-character equal.
        MyApp_Par_Dodatkowe.AddNew("Czy przepisywać formę płatnoći z Kontrahenta", "Tak", "Ustawienia importu", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Kasuj poprzednie statusy zawsze przed importem", "Tak", "Ustawienia importu", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, New String() {"Tak", "Nie"})

        ' Dodaje zdarzenia obsługujące zmianę koloru kontrolek, nie jest konieczne
        ' aby ta procedura byłą wywołana z procedury Form_Load
        JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)
        _Wspolpraca_Z_Optima = True ' aby sprawdzany był status uprawnień
        _Sprawdzac_Wersje = True ' zaby sprawdzna była wersja programu
        ' The connection setup runs inside the constructor, so a failed setup stops the program
        ' before Load ever runs.
        Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)
        ' Under Option Strict Off this is a late-bound comparison, and an unset Tag (Nothing) also
        ' compares equal to False. So End also runs if Tag was never assigned.
        If Me.Tag = False Then
            End
        End If

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SS_Gorny.Visible = True
        SS_Dolny.Visible = True
        demo = Module_JK_Licencja._Czy_Wersja_Demo
        Module_JK_Licencja._Licencja_WersjaNr = Module_JK_Licencja._Licencja_WersjaNr
        '-----------------------------------------------

        JK_Wielofirmowosc_Module.JK_OPT_Wielofirmowosc(Me, True)

        ' Lets pending window messages be processed before the form is resized.
        My.Application.DoEvents()
        ' Setting the same value as size, minimum and maximum makes the window non-resizable at
        ' 530x338.
        Me.Size = New Size(530, 338)
        Me.MinimumSize = New Size(530, 338)
        Me.MaximumSize = New Size(530, 338)

        GroupBox1.Visible = False
        ' Prepares the header tables before the grid below is created over the
        ' "JK_Obsluga_EPP_Nag" source.
        JK_Obsluga_EPP.JK_Obsluga_EPP_Tabele_Przygotuj_Nag()

        'JKDGV_Class --------------------------------------------------------------------
        Dim tbl As New JKDGV_Class.Kolumny_Class
        ' Each entry pairs a selected SQL column with a grid header; this ID column is hidden by
        ' default.
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 0, .DGV_DomyslnieWidoczna = False, .DGV_WrapMode = False, .SQL_DataColumn_Select = "ID", .DGV_ColumnHeaderText = "ID"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 0, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Numer_KSeF", .DGV_ColumnHeaderText = "Numer KSeF"})
        ' Only this column sets an explicit alias, equal to the column name itself.
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 0, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Data_Repozytorium", .SQL_DataColumn_Alias = "Data_Repozytorium", .DGV_ColumnHeaderText = "Data Repozytorium"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 2, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "Knt_Kod", .DGV_ColumnHeaderText = "Kod kontrahenta"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 3, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "Knt_Nazwa", .DGV_ColumnHeaderText = "Nazwa kontrahenta"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 4, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Knt_NIP", .DGV_ColumnHeaderText = "NIP kontrahenta"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 5, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "Knt_Adres", .DGV_ColumnHeaderText = "adres kontrahenta"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 6, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "Knt_Eksport", .DGV_ColumnHeaderText = "Rodzaj transakcji"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 7, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "Rejestr", .DGV_ColumnHeaderText = "Rejestr"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 8, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "nrDokumentu", .DGV_ColumnHeaderText = "nr dokumentu"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 9, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Korekta", .DGV_ColumnHeaderText = "korekta do"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 10, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Data_Wplywu", .DGV_ColumnHeaderText = "data wpływu"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 11, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Data_Wystawienia", .DGV_ColumnHeaderText = "data wystawienia"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 12, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Data_Operacji", .DGV_ColumnHeaderText = "data operacji"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 13, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "Fpl", .DGV_ColumnHeaderText = "Forma płatności"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 14, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Termin", .DGV_ColumnHeaderText = "Termin płatności"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 15, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "Waluta", .DGV_ColumnHeaderText = "Waluta"})
        ' The netto, VAT and brutto amount columns are right-aligned so their figures line up.
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 16, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Netto", .DGV_ColumnHeaderText = "Wartość netto", .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 16, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "VAT", .DGV_ColumnHeaderText = "Wartość VAT", .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 16, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = False, .SQL_DataColumn_Select = "Brutto", .DGV_ColumnHeaderText = "Wartość brutto", .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 16, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "JPK_V7", .DGV_ColumnHeaderText = "Kody JPK V7"})
        tbl.AddNew(New JKDGV_Class.Kolumny_Class.Kolumna_Class With {.Index = 16, .DGV_DomyslnieWidoczna = True, .DGV_WrapMode = True, .SQL_DataColumn_Select = "Liczba_pozycji", .DGV_ColumnHeaderText = "Liczba pozycji na dokumencie"})

        ' The edit-on-grid and auto-search checkboxes and the refresh button are created here
        ' rather than taken from the form. The grid therefore starts with editing off and
        ' auto-search on.
        Me.JKDGV = New JKDGV_Class(DGV, tbl, New CheckBox With {.Name = "CheckBox_EditOnGrid", .Checked = False}, Nothing, Nothing, Nothing, New CheckBox With {.Name = "CheckBox_AutoSzukanie", .Checked = True}, New Button With {.Name = "Button_Odswiez"}, True, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "JK_Obsluga_EPP_Nag", "", "", False, -1, Nothing, Nothing)

        '---------------------------------------------------------------------------------
        _Uzyj_Kodu_Jako_Akronimu = (JK_Rejestry.Rejestr_Odczytaj("Użyj kodu kontrahenta jako akronimu w Optimie <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")

        ' Each item has the form "EPP name^Optima name" and items are separated by ";". The
        ' trailing ";" leaves an empty item, which the check below skips, as it skips an item
        ' without "^". Example: the default "Zapłata gotówką^gotówka;" gives one key, "ZAPŁATA
        ' GOTÓWKĄ", mapped to "GOTÓWKA".
        Dim MapowaniePole() As String = JK_Rejestry.Rejestr_Odczytaj("Mapowanie formy płatności EPP do formy płatności Optimy", False).ToString.Trim.Split(";")
        For Each pole In MapowaniePole
            If pole.Trim <> "" And InStr(pole, "^") > 0 Then
                ' Only the first two parts are used, so in "A^B^C" the "C" is dropped.
                Dim para() As String = pole.ToString().Split("^")
                para(0) = para(0).ToUpper
                para(1) = para(1).ToUpper
                ' If a payment-form name appears twice, the first mapping wins. For example,
                ' "Przelew^przelew;Przelew^karta" keeps PRZELEW mapped to PRZELEW.
                If Not mapowanie_FPL.ContainsKey(para(0).ToUpper) Then mapowanie_FPL.Add(para(0).ToUpper, para(1).ToUpper)
            End If
        Next

        ' Reads a single company setting value from cdn.Firma for the given fir_numer.
        Dim tbl_VAT = Module_JK_Tabele.Tabela_Select("Fir_Wartosc", "cdn.Firma", "fir_numer=1494", "", False, 0)
        ' NIP checking stays on only when that value is "1"; any other value turns it off.
        If tbl_VAT.Rows.Count > 0 Then sprawdzanie_NIP = (tbl_VAT.Rows(0)("Fir_Wartosc") = "1")


        '-------------------------------------------
        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

        ' Any value other than "TAK", including an empty setting, gives False.
        czy_pytac_FPL = (JK_Rejestry.Rejestr_Odczytaj("Czy przepisywać formę płatnoći z Kontrahenta", False).ToString.ToUpper.Trim = "TAK")

    End Sub

End Class
