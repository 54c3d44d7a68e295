Public Module JK_Wielofirmowosc_Module

    ''' <summary>
    ''' Fills the top strip's company list with the ERP's companies and chooses the one whose
    ''' database the program is connected to.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(ByVal _Form As Form_Pusta, ByVal _Pokaz As Boolean)
        Dim firmy As DataTable = Module_JK_Tabele.Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "cdn.Bazy", "", "Baz_Nazwa")
        _Form.TSCB_Wielofirmowosc.Items.Clear()
        For Each firma As DataRow In firmy.Rows
            _Form.TSCB_Wielofirmowosc.Items.Add(firma("Baz_Nazwa").ToString)
            If String.Equals(firma("Baz_NazwaBazy").ToString, Module_JK_Tabele.Connection_Baza.Database, StringComparison.OrdinalIgnoreCase) Then _Form.TSCB_Wielofirmowosc.SelectedIndex = _Form.TSCB_Wielofirmowosc.Items.Count - 1
        Next
        _Form.TSCB_Wielofirmowosc.Visible = _Pokaz
    End Sub

End Module
