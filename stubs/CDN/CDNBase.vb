' Stand-in for the ERP's COM API (namespace CDNBase), written from its callers in src/.
' Data lives in SQL Server; the server and the companies list come from the program's settings.
Namespace CDNBase

    Public Class Application
        ''' <summary>Finds the company in cdn.Bazy (database SQL_Baza) and checks that its database opens.</summary>
        Public Function Login(operatorName As String, password As String, company As String) As CDNBase.Login
            ' There is no sign-in service here, so the operator and password are not checked.
            Dim r As DataRow
            Try
                r = Db.FirstRow(Db.ConnectionString(ConfigurationManager.AppSettings("SQL_Baza")),
                                "SELECT TOP 1 Baz_NazwaBazy FROM cdn.Bazy WHERE Baz_Nazwa = @p0", company)
            Catch ex As Exception
                Throw New Exception("Nie można odczytać listy firm: " & ex.Message, ex)
            End Try
            If r Is Nothing Then Throw New Exception("Nie znaleziono firmy: " & company)
            Dim cs = Db.ConnectionString(Db.Text(r, "Baz_NazwaBazy"))
            Try
                Using cn As New SqlConnection(cs)
                    cn.Open()
                End Using
            Catch ex As Exception
                Throw New Exception("Nie można otworzyć bazy firmy " & company & ": " & ex.Message, ex)
            End Try
            Return New Login(cs)
        End Function
    End Class

    Public Class Login
        Private ReadOnly Polaczenie As String

        Friend Sub New(cs As String)
            Polaczenie = cs
        End Sub

        Public Function CreateSession() As AdoSession
            Return New AdoSession(Polaczenie)
        End Function
    End Class

    ''' <summary>One unit of work on a company database: Save writes what its collections added.</summary>
    Public Class AdoSession
        Friend ReadOnly Polaczenie As String
        Friend ReadOnly Podmioty As New List(Of CDNHeal.Kontrahent)   ' handed out: loaded (ID > 0) or added (ID = 0)
        Friend ReadOnly ZapisyVat As New List(Of CDNRVAT.VAT)

        Friend Sub New(cs As String)
            Polaczenie = cs
        End Sub

        Public Function CreateObject(progId As String) As Object
            Select Case progId
                Case "CDN.Kontrahenci" : Return New CDNHeal.Kontrahenci(Me)
                Case "CDN.RejestryVat" : Return New CDNRVAT.RejestryVat(Me)
                Case "CDN.FormyPlatnosci" : Return New CDNHeal.FormyPlatnosci(Me)
                Case "CDN.Waluty" : Return New CDNHeal.Waluty(Me)
                Case Else : Throw New Exception("Nieznany obiekt: " & progId)
            End Select
        End Function

        ''' <summary>
        ''' Writes new contractors and new VAT records. Changes to loaded contractors are not written.
        ''' With NIP checking on (cdn.Firma 1494 missing or "1"), a wrong NIP on any contractor this
        ''' session handed out stops the save before anything is written.
        ''' </summary>
        Public Sub Save()
            Dim ust = Db.FirstRow(Polaczenie, "SELECT Fir_Wartosc FROM cdn.Firma WHERE Fir_Numer = @p0", 1494)
            If ust Is Nothing OrElse Db.Text(ust, "Fir_Wartosc").Trim = "1" Then
                For Each k In Podmioty
                    Dim n = k.NumerNIP
                    If n.NipE.Trim <> "" AndAlso n.SprawdzNIP(n.NIPKraj, n.NipE) = 0 Then
                        Throw New Exception("Nieprawidłowy NIP: " & n.NIPKraj & n.NipE & " (" & k.Akronim & ")")
                    End If
                Next
            End If
            ' Written one statement after another (no transaction).
            Using cn As New SqlConnection(Polaczenie)
                cn.Open()
                For Each k In Podmioty
                    If k.ID = 0 Then
                        k.ID = Db.Insert(cn, "cdn.Kontrahenci", "Knt_PodmiotTyp, Knt_Kod, Knt_Nip, Knt_NipKraj, Knt_NipE, Knt_KrajISO, Knt_Finalny, Knt_Export, Knt_Nazwa1, Knt_Nazwa2, Knt_Nazwa3, Knt_Ulica, Knt_KodPocztowy, Knt_Miasto, Knt_Kraj",
                            k.PodmiotTyp, k.Akronim, k.NipE, k.NumerNIP.NIPKraj, k.NipE, k.KrajISO, k.Finalny, k.Export, k.Nazwa1, k.Nazwa2, k.Nazwa3,
                            k.Adres.Ulica, k.Adres.KodPocztowyZKreska, k.Adres.Miasto, k.Adres.Kraj)
                    End If
                Next
                For Each v In ZapisyVat
                    v.Zapisz(cn)
                Next
                ZapisyVat.Clear()
            End Using
        End Sub
    End Class

    ''' <summary>SQL helpers. Values always go in as parameters @p0, @p1, ...</summary>
    Friend Module Db
        Function ConnectionString(database As String) As String
            Dim s = ConfigurationManager.AppSettings
            Dim b As New SqlConnectionStringBuilder With {.DataSource = s("SQL_Serwer"), .InitialCatalog = database}
            If (s("SQL_Integrated_Security") & "").Trim.ToLower = "true" Then
                b.IntegratedSecurity = True
            Else
                b.UserID = s("SQL_User")
                b.Password = s("SQL_Haslo")
            End If
            Return b.ConnectionString
        End Function

        Function Command(cn As SqlConnection, sql As String, args() As Object) As SqlCommand
            Dim c As New SqlCommand(sql, cn)
            For i = 0 To args.Length - 1
                Dim v = args(i)
                If v Is Nothing OrElse (TypeOf v Is Date AndAlso CDate(v) = Date.MinValue) Then v = DBNull.Value
                c.Parameters.AddWithValue("@p" & i, v)
            Next
            Return c
        End Function

        Function Table(cs As String, sql As String, ParamArray args() As Object) As DataTable
            Dim t As New DataTable
            Using cn As New SqlConnection(cs)
                cn.Open()
                Using r = Command(cn, sql, args).ExecuteReader()
                    t.Load(r)
                End Using
            End Using
            Return t
        End Function

        ''' <summary>The first row of the result, or Nothing.</summary>
        Function FirstRow(cs As String, sql As String, ParamArray args() As Object) As DataRow
            Dim t = Table(cs, sql, args)
            Return If(t.Rows.Count > 0, t.Rows(0), Nothing)
        End Function

        ''' <summary>Inserts one row and returns its new ID (SCOPE_IDENTITY()).</summary>
        Function Insert(cn As SqlConnection, table As String, columns As String, ParamArray values() As Object) As Integer
            Dim names(values.Length - 1) As String
            For i = 0 To values.Length - 1
                names(i) = "@p" & i
            Next
            Dim sql = "INSERT INTO " & table & " (" & columns & ") VALUES (" & String.Join(", ", names) & "); SELECT SCOPE_IDENTITY()"
            Return Convert.ToInt32(Command(cn, sql, values).ExecuteScalar())
        End Function

        Function Text(r As DataRow, column As String) As String
            Return If(IsDBNull(r(column)), "", r(column).ToString())
        End Function

        Function Number(r As DataRow, column As String) As Integer
            Return If(IsDBNull(r(column)), 0, Convert.ToInt32(r(column)))
        End Function
    End Module

End Namespace
