Imports System.Configuration

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test class joins this collection, so the program is closed when the tests end.
''' </summary>
<CollectionDefinition("Program")>
Public Class Program_Kolekcja
    Implements ICollectionFixture(Of Program_Koniec)
End Class

Public Class Program_Koniec
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program_Test.Okno IsNot Nothing Then Program_Test.Na_UI(Sub() Application.Exit())
    End Sub
End Class

''' <summary>
''' Runs the program as a user does: the real start (the exe's entry point) on its own UI thread,
''' once for all tests; the tests press its buttons and answer its dialogs, then read what the
''' ERP stand-in booked in the company database.
''' </summary>
Public Module Program_Test

    Public Okno As Form1

    Public ReadOnly Folder_Danych As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    Public Function Start() As Form1
        If Okno IsNot Nothing Then Return Okno
        ' A first start: the settings the program registers get their defaults, except the payment
        ' form, which the import tests take from the mapping, and the mapping, which holds an item a
        ' user typed without "^".
        Registry_Od_Nowa()
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Czy przepisywać formę płatnoći z Kontrahenta", "Nie")
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Mapowanie formy płatności EPP do formy płatności Optimy", "Zapłata gotówką^gotówka;karta;")
        Dim watek As New Thread(Sub() GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        watek.SetApartmentState(ApartmentState.STA)
        watek.IsBackground = True
        watek.Start()
        ' Form1_Load ends by clearing _load.
        Czekaj(Function() Application.OpenForms.OfType(Of Form1).Any(Function(f) Not f._load))
        Okno = Application.OpenForms.OfType(Of Form1).First
        Return Okno
    End Function

    Public Sub Registry_Od_Nowa()
        Using klucz = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Klucz()
            For Each nazwa In klucz.GetValueNames
                klucz.DeleteValue(nazwa)
            Next
        End Using
    End Sub

    Public Sub Czekaj(ByVal warunek As Func(Of Boolean), Optional ByVal sekundy As Integer = 60)
        Dim koniec = Date.Now.AddSeconds(sekundy)
        Do Until warunek()
            If Date.Now > koniec Then Throw New TimeoutException("Program did not get there in " & sekundy & " s.")
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Na_UI(ByVal akcja As Action)
        Okno.Invoke(akcja)
    End Sub

    Public Function Na_UI(Of T)(ByVal funkcja As Func(Of T)) As T
        Return CType(Okno.Invoke(funkcja), T)
    End Function

    ''' <summary>
    ''' Clicks a button as a user does; the result tells when its work has ended.
    ''' </summary>
    Public Function Kliknij(ByVal przycisk As Button) As Func(Of Boolean)
        Dim gotowe As Boolean = False
        Okno.BeginInvoke(Sub()
                             przycisk.PerformClick()
                             gotowe = True
                         End Sub)
        Return Function() gotowe
    End Function

    Public Function Czekaj_Na_Okno(ByVal warunek As Func(Of Form, Boolean)) As Form
        Dim okno As Form = Nothing
        Czekaj(Function()
                   okno = Na_UI(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso warunek(f)))
                   Return okno IsNot Nothing
               End Function)
        Return okno
    End Function

    Public Function Kontrolki(ByVal rodzic As Control) As IEnumerable(Of Control)
        Return rodzic.Controls.Cast(Of Control).SelectMany(Function(k) {k}.Concat(Kontrolki(k)))
    End Function

    ''' <summary>
    ''' "Otwórz plik EPP": the file chosen in the open dialog, or the dialog cancelled (Nothing).
    ''' </summary>
    Public Sub Otworz_Plik(ByVal plik As String)
        Dim koniec = Kliknij(Okno.Button_Wczytaj)
        Dim dialog = Czekaj_Na_Okno(Function(f) f.GetType.Name = "DialogForm")
        Na_UI(Sub()
                  Dim przyciski = Kontrolki(dialog).OfType(Of Button).ToList
                  If plik Is Nothing Then
                      przyciski.First(Function(b) b.Text.Contains("Cancel")).PerformClick()
                  Else
                      Kontrolki(dialog).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Path.Combine(Folder_Danych, plik)
                      przyciski.First(Function(b) b.Text.Contains("Open")).PerformClick()
                  End If
              End Sub)
        Czekaj(koniec)
    End Sub

    Public Function Importuj() As String()
        Czekaj(Kliknij(Okno.Button_Zapisz), 120)
        Return Linie_Statusu()
    End Function

    ''' <summary>
    ''' What the status log shows, line by line.
    ''' </summary>
    Public Function Linie_Statusu() As String()
        Return Na_UI(Function() JK_Bibliotekax_4.Module_Form_Status.Form_Status.Lista.Items.Cast(Of Object).Select(Function(l) l.ToString).ToArray)
    End Function

    ''' <summary>
    ''' The sample files are Windows-1250; a test reads one and writes its own variant beside them.
    ''' </summary>
    Public Function Czytaj_Plik(ByVal plik As String) As String
        Return File.ReadAllText(Path.Combine(Folder_Danych, plik), Text.Encoding.GetEncoding(1250))
    End Function

    Public Sub Zapisz_Plik(ByVal plik As String, ByVal tekst As String)
        File.WriteAllText(Path.Combine(Folder_Danych, plik), tekst, Text.Encoding.GetEncoding(1250))
    End Sub

    ''' <summary>
    ''' The test's own look into the company database.
    ''' </summary>
    Public Function Sql(ByVal zapytanie As String, Optional ByVal baza As String = Nothing) As DataTable
        Dim ustawienia = ConfigurationManager.AppSettings
        Dim wynik As New DataTable
        Using adapter As New SqlDataAdapter(zapytanie, $"Data Source={ustawienia("SQL_Serwer")};Initial Catalog={If(baza, ustawienia("SQL_Baza"))};User ID={ustawienia("SQL_User")};Password={ustawienia("SQL_Haslo")}")
            adapter.Fill(wynik)
        End Using
        Return wynik
    End Function

    Public Sub Wyczysc_Zapisy(Optional ByVal baza As String = Nothing)
        Sql("DELETE FROM cdn.VatTab" & vbNewLine & "DELETE FROM cdn.VatNag" & vbNewLine & "DELETE FROM cdn.Kontrahenci WHERE Knt_KntID > 2", baza)
    End Sub

End Module
