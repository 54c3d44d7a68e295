<Collection("Program")>
Public Class Start_Test

    <Fact>
    Public Sub Okno_Otwiera_Sie_Polaczone_Z_Baza_Firmy()
        Dim okno = Start()
        Assert.Equal("Import VAT z EPP", okno.Text)
        Assert.Equal({"Firma Demo", "Firma Druga"}, Na_UI(Function() okno.TSCB_Wielofirmowosc.Items.Cast(Of String).ToArray))
        Assert.Equal("Firma Demo", Na_UI(Function() okno.TSCB_Wielofirmowosc.Text))
        Assert.True(okno.demo)
        Assert.False(Na_UI(Function() okno.Button_Zapisz.Enabled))
    End Sub

End Class
