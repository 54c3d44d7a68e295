' The licence check. No licence service can be reached from this build and no key is made, so
' the check refuses and the program runs as the demo.
Public Module Module_JK_Licencja

    Public _Licencja_WersjaNr As String = ""

    Public ReadOnly Property _Czy_Wersja_Demo As Boolean
        Get
            Return True
        End Get
    End Property

End Module
