' The status log a user reads while the program works: a window listing the lines in order.
' A line may start with #C (error, red), #P (warning, orange), #Z (saved, green) or #S (step,
' blue); "|" breaks it into several lines of the same kind.
Public Module Module_Form_Status

    Public Class Linia
        Public Rodzaj As String = ""
        Public Tekst As String = ""

        Public Overrides Function ToString() As String
            Return Tekst
        End Function
    End Class

    Public Class Form_Status_Class
        Inherits Form

        Public WithEvents Lista As New ListBox With {.Dock = DockStyle.Fill, .DrawMode = DrawMode.OwnerDrawFixed, .IntegralHeight = False, .HorizontalScrollbar = True}

        Public Sub New()
            Text = "Status"
            Size = New Size(700, 400)
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(Lista)
        End Sub

        Private Sub Lista_DrawItem(sender As Object, e As DrawItemEventArgs) Handles Lista.DrawItem
            If e.Index < 0 Then Exit Sub
            e.DrawBackground()
            Dim linia As Linia = Lista.Items(e.Index)
            Dim kolor As Color = Color.Black
            Select Case linia.Rodzaj
                Case "#C" : kolor = Color.Red
                Case "#P" : kolor = Color.DarkOrange
                Case "#Z" : kolor = Color.Green
                Case "#S" : kolor = Color.Blue
            End Select
            TextRenderer.DrawText(e.Graphics, linia.Tekst, e.Font, e.Bounds, kolor, TextFormatFlags.Left)
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Closing only hides the log, so the next line shows it again with what came before.
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    Public Form_Status As Form_Status_Class

    Private Function Okno_Statusu() As Form_Status_Class
        If IsNothing(Form_Status) OrElse Form_Status.IsDisposed Then Form_Status = New Form_Status_Class
        Return Form_Status
    End Function

    Public Sub Form_Status_Dodaj_Opis(ByVal _Opis As String, Optional ByVal _Tylko_Debug As Boolean = False, Optional ByVal _Ikona As String = "", Optional ByVal _Ukryj_Liste As Boolean = False, Optional ByVal _Czekaj As Boolean = False)
        Dim rodzaj As String = ""
        _Opis = _Opis & ""
        If _Opis.Length >= 2 AndAlso {"#C", "#P", "#Z", "#S"}.Contains(_Opis.Substring(0, 2)) Then
            rodzaj = _Opis.Substring(0, 2)
            _Opis = _Opis.Substring(2)
        End If
        Dim okno As Form_Status_Class = Okno_Statusu()
        For Each tekst As String In _Opis.Split("|"c)
            okno.Lista.Items.Add(New Linia With {.Rodzaj = rodzaj, .Tekst = tekst})
        Next
        okno.Lista.TopIndex = Math.Max(0, okno.Lista.Items.Count - 1)
        If Not okno.Visible Then okno.Show()
        okno.Lista.Refresh()
    End Sub

    ''' <summary>
    ''' Detail lines for finding a fault go to the log file only.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis_Debug(ByVal _Opis As String)
        Module_LOG.LOG_Zapisz_do_LOGu(_Opis, "", "Ścieżka do plików LOG")
    End Sub

    Public Sub Form_Status_Kasuj_Poprzedne_Statusy()
        Okno_Statusu().Lista.Items.Clear()
    End Sub

    ''' <summary>
    ''' Hides the log window until the next line is added.
    ''' </summary>
    Public Sub Form_Status_Opis_Ukryj_Liste()
        Okno_Statusu().Hide()
    End Sub

End Module
