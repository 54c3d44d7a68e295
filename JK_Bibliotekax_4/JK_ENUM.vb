''' <summary>
''' Gives an enum value's member name; Enum.GetName picks one where values repeat.
''' </summary>
Public Module JK_ENUM

    Public Function JK_Enum_GetName(ByVal _Wartosc As [Enum]) As String
        Return [Enum].GetName(_Wartosc.GetType, _Wartosc)
    End Function

End Module
