Public Module Module_JK_Funkcje

    ''' <summary>
    ''' Does nothing: a place to put a breakpoint.
    ''' </summary>
    Public Sub oo()
    End Sub

    Public Function JK_Split(ByVal _Tekst As String, ByVal _Separator As String, ByVal _Opcje As StringSplitOptions) As String()
        Return (_Tekst & "").Split(New String() {_Separator}, _Opcje)
    End Function

End Module
