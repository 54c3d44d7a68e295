Imports System.IO

Public Module Module_LOG

    ''' <summary>
    ''' Adds a dated line to the log file (by default LOG_yyyy-MM-dd.txt) in the folder named by the
    ''' setting _Ustawienie_Folderu, or in LOG beside the program when that setting is empty.
    ''' </summary>
    Public Sub LOG_Zapisz_do_LOGu(ByVal _Tekst As String, ByVal _Plik As String, ByVal _Ustawienie_Folderu As String)
        Try
            Dim folder As String = JK_Rejestry.Rejestr_Odczytaj(_Ustawienie_Folderu).Trim
            If folder = "" Then folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LOG")
            If _Plik.Trim = "" Then _Plik = "LOG_" & Format(Now, "yyyy-MM-dd") & ".txt"
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, _Plik), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & _Tekst & Environment.NewLine)
        Catch ex As Exception
            ' A log that can't be written must not stop the work it reports on.
        End Try
    End Sub

End Module
