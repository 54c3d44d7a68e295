Public Module JK_Module1

    ''' <summary>
    ''' Reports an exception caught by the program: in the status log and in the log file.
    ''' </summary>
    Public Sub _Bledy_Obsluga_Komunikatow_Catch(ByVal _Tekst As String, ByVal ex As Exception, Optional ByVal _Tlo As JK_Funkcje_Graficzne._Tlo = JK_Funkcje_Graficzne._Tlo.Czerwone, Optional ByVal _Ikona As JK_Funkcje_Graficzne._Ikona = JK_Funkcje_Graficzne._Ikona.ostrzeżenie_C)
        Module_Form_Status.Form_Status_Dodaj_Opis(_Tekst & " " & ex.Message)
        Module_LOG.LOG_Zapisz_do_LOGu(_Tekst & " " & ex.ToString, "", "Ścieżka do plików LOG")
    End Sub

End Module
