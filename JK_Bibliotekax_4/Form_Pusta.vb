' The base form of the maker's programs: the company choice in the top strip, the status and
' progress in the bottom strip, and the button that opens the settings dialog.
Public Class Form_Pusta
    Inherits Form

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top}
    Public SS_Dolny As New StatusStrip With {.Dock = DockStyle.Bottom}
    Public TSCB_Wielofirmowosc As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 250}
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Public TS_ProgressBar As New ToolStripProgressBar With {.Visible = False, .Style = ProgressBarStyle.Marquee}
    Public WithEvents _Form_Opcje As New Button With {.Name = "_Form_Opcje", .Text = "Ustawienia", .Size = New Size(80, 24)}

    ''' <summary>
    ''' The settings a program registers for the settings dialog.
    ''' </summary>
    Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class
    Public _Wspolpraca_Z_Optima As Boolean = False
    Public _Sprawdzac_Wersje As Boolean = False

    Public Const WM_SETREDRAW As Integer = &HB

    Public Sub New()
        SS_Gorny.Items.Add(New ToolStripStatusLabel("Firma:"))
        SS_Gorny.Items.Add(TSCB_Wielofirmowosc)
        SS_Dolny.Items.Add(TSL_Status)
        SS_Dolny.Items.Add(TS_ProgressBar)
        Controls.Add(_Form_Opcje)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The derived form's designer adds its controls in front; the settings button stays usable.
        _Form_Opcje.BringToFront()
    End Sub

    Private Sub _Form_Opcje_Click(sender As Object, e As EventArgs) Handles _Form_Opcje.Click
        Using okno As New Form_Opcje(MyApp_Par_Dodatkowe)
            okno.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Only WM_SETREDRAW is handled, in managed code: wParam 0 stops the control's layout and
    ''' painting, any other value lets it lay out and paint again.
    ''' </summary>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim kontrolka As Control = Control.FromHandle(hWnd)
        If wMsg <> WM_SETREDRAW OrElse IsNothing(kontrolka) Then Return 0
        If wParam = 0 Then
            kontrolka.SuspendLayout()
        Else
            kontrolka.ResumeLayout()
            kontrolka.Refresh()
        End If
        Return 0
    End Function

End Class

''' <summary>
''' The settings dialog: one row for each registered setting, grouped, a ComboBox of the given
''' values or a TextBox; OK saves them to the registry under their names.
''' </summary>
Public Class Form_Opcje
    Inherits Form

    Private ReadOnly Pola As New Dictionary(Of String, Control)

    Public Sub New(ByVal _Parametry As JK_Struktury.MyApp_Par_Dodatkowe_Class)
        Text = "Ustawienia"
        Size = New Size(720, 120 + 30 * _Parametry.Lista.Count)
        StartPosition = FormStartPosition.CenterScreen
        Dim tabela As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2}
        tabela.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60))
        tabela.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        Dim wiersz As Integer = 0
        For Each grupa In _Parametry.Lista.GroupBy(Function(p) p.Grupa)
            Dim naglowek As New Label With {.Text = grupa.Key, .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)}
            tabela.Controls.Add(naglowek, 0, wiersz)
            tabela.SetColumnSpan(naglowek, 2)
            wiersz += 1
            For Each parametr In grupa
                Dim pole As Control
                If parametr.Typ = JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox Then
                    Dim lista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                    lista.Items.AddRange(parametr.Wartosci)
                    pole = lista
                Else
                    pole = New TextBox
                End If
                pole.Text = JK_Rejestry.Rejestr_Odczytaj(parametr.Nazwa)
                pole.Dock = DockStyle.Fill
                Pola(parametr.Nazwa) = pole
                tabela.Controls.Add(New Label With {.Text = parametr.Nazwa, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, wiersz)
                tabela.Controls.Add(pole, 1, wiersz)
                wiersz += 1
            Next
        Next
        Dim zapisz As New Button With {.Name = "Button_Zapisz", .Text = "Zapisz", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        AddHandler zapisz.Click, Sub() Zapisz_Ustawienia()
        Controls.Add(tabela)
        Controls.Add(zapisz)
        AcceptButton = zapisz
    End Sub

    Private Sub Zapisz_Ustawienia()
        For Each pole In Pola
            JK_Rejestry.Rejestr_Zapisz(pole.Key, pole.Value.Text)
        Next
    End Sub

End Class
