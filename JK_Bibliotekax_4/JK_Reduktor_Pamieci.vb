Public Module JK_Reduktor_Pamieci

    ''' <summary>
    ''' Frees what the ERP objects of a saved session left behind.
    ''' </summary>
    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Module
