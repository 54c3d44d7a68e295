Public Module JK_NIP

    Private ReadOnly Kraje_UE() As String = {"AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "EL", "ES", "FI", "FR", "HR", "HU", "IE", "IT", "LT", "LU", "LV", "MT", "NL", "PL", "PT", "RO", "SE", "SI", "SK", "XI"}

    ''' <summary>
    ''' The EU country prefix a tax number starts with, or "" when it has none.
    ''' </summary>
    Public Function JK_NIP_oddaj_Kraj(ByVal _Nip As String) As String
        Dim prefiks As String = Left((_Nip & "").Trim.ToUpper, 2)
        Return If(Kraje_UE.Contains(prefiks), prefiks, "")
    End Function

End Module
