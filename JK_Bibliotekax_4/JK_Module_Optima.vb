Imports System.Configuration

' The session with the ERP: the login into the chosen company and the objects the import uses.
Public Module JK_Module_Optima

    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.AdoSession

    Private ReadOnly Kraje_UE As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"AUSTRIA", "AT"}, {"BELGIA", "BE"}, {"BUŁGARIA", "BG"}, {"CHORWACJA", "HR"}, {"CYPR", "CY"}, {"CZECHY", "CZ"}, {"DANIA", "DK"},
        {"ESTONIA", "EE"}, {"FINLANDIA", "FI"}, {"FRANCJA", "FR"}, {"GRECJA", "EL"}, {"HISZPANIA", "ES"}, {"HOLANDIA", "NL"}, {"IRLANDIA", "IE"},
        {"LITWA", "LT"}, {"LUKSEMBURG", "LU"}, {"ŁOTWA", "LV"}, {"MALTA", "MT"}, {"NIEMCY", "DE"}, {"POLSKA", "PL"}, {"PORTUGALIA", "PT"},
        {"RUMUNIA", "RO"}, {"SŁOWACJA", "SK"}, {"SŁOWENIA", "SI"}, {"SZWECJA", "SE"}, {"WĘGRY", "HU"}, {"WŁOCHY", "IT"}}

    ''' <summary>
    ''' Logs the operator from the program's settings into the company chosen in the list. False,
    ''' with the reason in the status log, when it fails.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(ByVal _Moduly As String, ByVal _Firma As ToolStripComboBox, ByVal _Aplikacja As CDNBase.Application, ByRef _Login As CDNBase.Login) As Boolean
        Try
            If _Firma.Text.Trim = "" Then Throw New Exception("Nie wybrano firmy.")
            _Login = _Aplikacja.Login(ConfigurationManager.AppSettings("OPT_Operator") & "", ConfigurationManager.AppSettings("OPT_Haslo") & "", _Firma.Text)
            JK_OPT_Sesja = _Login.CreateSession
            Module_Form_Status.Form_Status_Dodaj_Opis("#ZZalogowano do firmy: " & _Firma.Text)
            Return True
        Catch ex As Exception
            Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd logowania do firmy: " & _Firma.Text & "|" & ex.Message)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie(ByVal _Form As Form, ByVal _Komunikat As Boolean)
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
    End Sub

    ''' <summary>
    ''' The ISO code of an EU country given by its Polish name or by its code; other text as it is.
    ''' </summary>
    Public Function JK_Oddaj_Kraj_UE_ISO(ByVal _Kraj As String) As String
        _Kraj = (_Kraj & "").Trim
        If Kraje_UE.ContainsKey(_Kraj) Then Return Kraje_UE(_Kraj)
        Return _Kraj.ToUpper
    End Function

End Module
