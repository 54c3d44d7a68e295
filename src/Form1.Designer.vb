Partial Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Friend WithEvents RadioButton_Nieokreslony As RadioButton
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents DGV As DataGridView
    Friend WithEvents GroupBox1 As GroupBox
End Class
