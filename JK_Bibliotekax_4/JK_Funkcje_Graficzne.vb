' Messages, the progress window and the colours of the program's controls.
Public Module JK_Funkcje_Graficzne

    Public Enum _Tlo
        Blue = 1
        Czerwone = 2
    End Enum

    Public Enum _Ikona
        Ostrzezenie = 1
        ostrzeżenie_C = 2
    End Enum

    Public Enum _Button_Ikona
        Information = 1
    End Enum

    ''' <summary>
    ''' Shows a modal message; "|" in the text breaks a line. A red background for _Tlo.Czerwone,
    ''' blue otherwise.
    ''' </summary>
    Public Function JK_Komunikat(ByVal _Tlo As _Tlo, ByVal _Ikona As _Ikona, ByVal _Tytul As String, ByVal _Tekst As String, Optional ByVal _Tekst_Dodatkowy As String = "", Optional ByVal _Przycisk_Ikona As _Button_Ikona = _Button_Ikona.Information, Optional ByVal _Przycisk_Tekst As String = "", Optional ByVal _Czas_Zamkniecia As Integer = 0, Optional ByVal _Modalny As Boolean = True, Optional ByVal _Szerokosc As Integer = -1, Optional ByVal _Domyslny_Wynik As DialogResult = DialogResult.OK, Optional ByVal _Wysokosc As Integer = -1, Optional ByVal _Przycisk2_Tekst As String = "", Optional ByVal _Przycisk2 As Integer = 0, Optional ByVal _Wlasciciel As Form = Nothing) As DialogResult
        ' The Using block disposes the window once ShowDialog returns; the background is MistyRose
        ' only for Czerwone and AliceBlue for any other value.
        Using okno As New Form With {.Text = _Tytul, .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(460, 240), .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .BackColor = If(_Tlo = JK_Funkcje_Graficzne._Tlo.Czerwone, Color.MistyRose, Color.AliceBlue)}
            ' ShowDialog returns this button's DialogResult, so a click or Enter (it is the
            ' AcceptButton) gives _Domyslny_Wynik; an empty _Przycisk_Tekst shows "OK".
            Dim ok As New Button With {.Text = If(_Przycisk_Tekst = "", "OK", _Przycisk_Tekst), .DialogResult = _Domyslny_Wynik, .Dock = DockStyle.Bottom, .Height = 30}
            ' The extra text goes on a new line, and Trim drops that break when the extra text is
            ' empty. For example, "A|B" shows A and B on two lines. The label is added before the
            ' button, so it fills the space the bottom-docked button leaves.
            okno.Controls.Add(New Label With {.Name = "Label_Tekst", .Text = (_Tekst & vbNewLine & _Tekst_Dodatkowy).Replace("|", vbNewLine).Trim, .Dock = DockStyle.Fill, .Padding = New Padding(10)})
            okno.Controls.Add(ok)
            okno.AcceptButton = ok
            Return okno.ShowDialog(_Wlasciciel)
        End Using
    End Function

    ''' <summary>
    ''' Buttons of the form change colour while the mouse is over them.
    ''' </summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal _Form As Control)
        ' Recurses through the whole control tree, so buttons inside panels also get the handlers;
        ' calling it twice on the same form adds each handler twice.
        For Each kontrolka As Control In _Form.Controls
            If TypeOf kontrolka Is Button Then
                AddHandler kontrolka.MouseEnter, Sub(s, e) CType(s, Control).BackColor = Color.LightSkyBlue
                ' On leave the system colour comes back through the visual-style background, so no
                ' old colour has to be stored.
                AddHandler kontrolka.MouseLeave, Sub(s, e) CType(s, Button).UseVisualStyleBackColor = True
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(kontrolka)
        Next
    End Sub

    Public Sub JK_Progres_Pokaz_Center_Form(ByVal _Form As Form, ByVal _Progres As JK_Progress)
        ' Manual placement makes the Location set next take effect and centres the window on the
        ' form. For example, a form at Left 100 with Width 800 and a window 260 wide gives Left
        ' 100 + (800 - 260) \ 2 = 370.
        _Progres.StartPosition = FormStartPosition.Manual
        _Progres.Location = New Point(_Form.Left + (_Form.Width - _Progres.Width) \ 2, _Form.Top + (_Form.Height - _Progres.Height) \ 2)
        ' Shown modeless with the form as its owner; Refresh paints it at once, before control
        ' goes back to the caller.
        _Progres.Show(_Form)
        _Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal _Progres As JK_Progress)
        ' Only hides the window, so the same instance can be shown again.
        _Progres.Hide()
    End Sub

End Module

''' <summary>
''' A small window that says the program is working.
''' </summary>
Public Class JK_Progress
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        Size = New Size(260, 60)
        Controls.Add(New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Dock = DockStyle.Bottom})
        Controls.Add(New Label With {.Text = "Proszę czekać...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    End Sub

End Class
