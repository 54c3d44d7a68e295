Imports System.Configuration

' The company database on SQL Server: the connection the program opens at start and the table
' helpers it calls. SQL text the callers hand in is run as given; values of the helpers' own SQL
' go as parameters.
Public Module Module_JK_Tabele

    Public Connection_Baza As New SqlConnection
    Public _Serwer As String = ""
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    Public _Serwer_Integrated_Security As Boolean = False
    Public _Serwer_SQL_CommandTimeout As Integer = 30

    ''' <summary>
    ''' Opens the company database named in the program's settings. The form's Tag tells the
    ''' caller whether it worked; when it did not, the user is told why.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal _Form As Form, ByVal _Pokaz_Blad As Boolean, ByVal _Moduly As String, ByVal _Otworz As Boolean)
        Dim ustawienia = ConfigurationManager.AppSettings
        Dim baza As String = ustawienia("SQL_Baza") & ""
        Try
            _Serwer = ustawienia("SQL_Serwer") & ""
            _Serwer_User = ustawienia("SQL_User") & ""
            _Serwer_Haslo = ustawienia("SQL_Haslo") & ""
            _Serwer_Integrated_Security = (ustawienia("SQL_Integrated_Security") & "").Trim.ToUpper = "TRUE"
            _Serwer_SQL_CommandTimeout = CInt(If(ustawienia("SQL_CommandTimeout"), "30"))
            Dim polaczenie As New SqlConnectionStringBuilder With {.DataSource = _Serwer, .InitialCatalog = baza, .ConnectTimeout = _Serwer_SQL_CommandTimeout}
            If _Serwer_Integrated_Security Then
                polaczenie.IntegratedSecurity = True
            Else
                polaczenie.UserID = _Serwer_User
                polaczenie.Password = _Serwer_Haslo
            End If
            Connection_Baza = New SqlConnection(polaczenie.ConnectionString)
            If _Otworz Then Connection_Baza.Open()
            _Form.Tag = True
        Catch ex As Exception
            _Form.Tag = False
            Module_LOG.LOG_Zapisz_do_LOGu("Błąd połączenia z bazą " & baza & " na serwerze " & _Serwer & ": " & ex.Message, "", "Ścieżka do plików LOG")
            If _Pokaz_Blad Then JK_Funkcje_Graficzne.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Czerwone, JK_Funkcje_Graficzne._Ikona.ostrzeżenie_C, "Błąd połączenia", "Nie można połączyć się z bazą " & baza & " na serwerze " & _Serwer & ".||" & ex.Message)
        End Try
    End Sub

    Private Function Polecenie(ByVal _SQL As String, ByVal _Timeout As Integer, ByVal ParamArray _Parametry() As Object) As SqlCommand
        If Connection_Baza.State <> ConnectionState.Open Then Connection_Baza.Open()
        Dim cmd As New SqlCommand(_SQL, Connection_Baza) With {.CommandTimeout = If(_Timeout > 0, _Timeout, _Serwer_SQL_CommandTimeout)}
        For i As Integer = 0 To _Parametry.Length - 1 Step 2
            cmd.Parameters.AddWithValue(_Parametry(i), _Parametry(i + 1))
        Next
        Return cmd
    End Function

    Private Sub Zglos_Blad(ByVal _Gdzie As String, ByVal ex As Exception, ByVal _Pokaz_Blad As Boolean)
        Module_LOG.LOG_Zapisz_do_LOGu("Błąd! (" & _Gdzie & ") => " & ex.Message, "", "Ścieżka do plików LOG")
        If _Pokaz_Blad Then Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd! (" & _Gdzie & ") => " & ex.Message)
    End Sub

    ''' <summary>
    ''' Reads the columns of a table, with an optional WHERE and ORDER BY text and, above 0, at
    ''' most _Top rows. An error gives an empty table.
    ''' </summary>
    Public Function Tabela_Select(ByVal _Kolumny As String, ByVal _Tabela As String, ByVal _Warunek As String, ByVal _Sortowanie As String, Optional ByVal _Pokaz_Blad As Boolean = True, Optional ByVal _Top As Integer = 0) As DataTable
        Dim wynik As New DataTable
        Try
            Dim sql As String = "SELECT " & If(_Top > 0, "TOP " & _Top & " ", "") & _Kolumny & " FROM " & _Tabela &
                If(_Warunek.Trim <> "", " WHERE " & _Warunek, "") & If(_Sortowanie.Trim <> "", " ORDER BY " & _Sortowanie, "")
            Using adapter As New SqlDataAdapter(Polecenie(sql, 0))
                adapter.Fill(wynik)
            End Using
        Catch ex As Exception
            Zglos_Blad("Tabela_Select " & _Tabela, ex, _Pokaz_Blad)
        End Try
        Return wynik
    End Function

    ''' <summary>
    ''' Runs a command; the number of rows it changed, or -1 on an error.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie(ByVal _SQL As String, Optional ByVal _Pokaz_Blad As Boolean = True, Optional ByVal _Timeout As Integer = 0) As Integer
        Try
            Return Polecenie(_SQL, _Timeout).ExecuteNonQuery()
        Catch ex As Exception
            Zglos_Blad("Tabela_WykonajPolecenie", ex, _Pokaz_Blad)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Whether a table "schema.name" (or "name" in dbo) exists in the company database.
    ''' </summary>
    Public Function Tabele_Czy_Jest_Obiekt(ByVal _Obiekt As String, Optional ByVal _Pokaz_Blad As Boolean = True) As Boolean
        Dim czesci() As String = _Obiekt.Replace("[", "").Replace("]", "").Split("."c)
        Try
            Return Polecenie("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = @schemat AND TABLE_NAME = @tabela", 0,
                             "@schemat", If(czesci.Length > 1, czesci(0), "dbo"), "@tabela", czesci.Last).ExecuteScalar() > 0
        Catch ex As Exception
            Zglos_Blad("Tabele_Czy_Jest_Obiekt " & _Obiekt, ex, _Pokaz_Blad)
            Return False
        End Try
    End Function

    Private Function Nazwa_SQL(ByVal _Nazwa As String) As String
        Return "[" & _Nazwa.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Creates the table with an identity key column when it is missing: 1 created, 0 there
    ''' already, -1 on an error.
    ''' </summary>
    Public Function Tabela_Dodaj_Jak_Nie_Ma(ByVal _Schemat As String, ByVal _Baza As String, ByVal _Tabela As String, ByVal _Kolumna_ID As String) As Integer
        Try
            If Polecenie("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_CATALOG = @baza AND TABLE_SCHEMA = @schemat AND TABLE_NAME = @tabela", 0,
                         "@baza", _Baza, "@schemat", _Schemat, "@tabela", _Tabela).ExecuteScalar() > 0 Then Return 0
            Polecenie("CREATE TABLE " & Nazwa_SQL(_Schemat) & "." & Nazwa_SQL(_Tabela) & " (" & Nazwa_SQL(_Kolumna_ID) & " [int] IDENTITY(1,1) NOT NULL)", 0).ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            Zglos_Blad("Tabela_Dodaj_Jak_Nie_Ma " & _Tabela, ex, True)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds a missing column of the given type, nullable or not, with a default value given as SQL
    ''' text: 1 added, 0 there already, -1 on an error.
    ''' </summary>
    Public Function Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma(ByVal _Schemat As String, ByVal _Baza As String, ByVal _Tabela As String, ByVal _Kolumna As String, ByVal _Typ As String, ByVal _Null As Boolean, ByVal _Domyslna As String) As Integer
        Try
            If Polecenie("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_CATALOG = @baza AND TABLE_SCHEMA = @schemat AND TABLE_NAME = @tabela AND COLUMN_NAME = @kolumna", 0,
                         "@baza", _Baza, "@schemat", _Schemat, "@tabela", _Tabela, "@kolumna", _Kolumna).ExecuteScalar() > 0 Then Return 0
            Polecenie("ALTER TABLE " & Nazwa_SQL(_Schemat) & "." & Nazwa_SQL(_Tabela) & " ADD " & Nazwa_SQL(_Kolumna) & " " & _Typ &
                      If(_Null, " NULL", " NOT NULL") & If(_Domyslna <> "", " DEFAULT (" & _Domyslna & ")", ""), 0).ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            Zglos_Blad("Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma " & _Tabela & "." & _Kolumna, ex, True)
            Return -1
        End Try
    End Function

End Module
