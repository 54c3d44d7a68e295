''' <summary>
''' Fills a DataGridView from a table of the company database with the listed columns, their
''' aliases, headers, visibility, wrapping and alignment.
''' </summary>
Public Class JKDGV_Class

    ''' <summary>
    ''' The columns the grid is filled with; AddNew only appends, so repeated entries and Index
    ''' values are kept as given.
    ''' </summary>
    Public Class Kolumny_Class

        Public Class Kolumna_Class
            ''' <summary>
            ''' Sort key for both the SELECT list and the grid columns; entries with equal Index
            ''' keep the order they were added in, because OrderBy is stable.
            ''' </summary>
            Public Index As Integer
            Public DGV_DomyslnieWidoczna As Boolean = True
            Public DGV_WrapMode As Boolean
            ''' <summary>
            ''' Goes into the SELECT list as written; a non-empty alias turns it into "expression AS
            ''' alias".
            ''' </summary>
            Public SQL_DataColumn_Select As String = ""
            Public SQL_DataColumn_Alias As String = ""
            Public DGV_ColumnHeaderText As String = ""
            Public DGV_CellAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft
        End Class

        Public Lista As New List(Of Kolumna_Class)

        Public Sub AddNew(ByVal _Kolumna As Kolumna_Class)
            Lista.Add(_Kolumna)
        End Sub

    End Class

    Public DGV As DataGridView
    Public Kolumny As Kolumny_Class
    Public Tabela As String
    Public Warunek As String
    Public Sortowanie As String

    ''' <summary>
    ''' Keeps the grid, the column list and the table, condition and sort texts, which Odswiez_DGV
    ''' reads again on each refresh.
    ''' </summary>
    Public Sub New(ByVal _DGV As DataGridView, ByVal _Kolumny As Kolumny_Class, ByVal _CheckBox_EditOnGrid As CheckBox, ByVal _TextBox_Szukaj As Object, ByVal _ComboBox_Szukaj As Object, ByVal _Label_Ilosc As Object, ByVal _CheckBox_AutoSzukanie As CheckBox, ByVal _Button_Odswiez As Button, ByVal _Odswiez_Od_Razu As Boolean,
                   ByVal _Menu As Object, ByVal _Button_Dodaj As Object, ByVal _Button_Edytuj As Object, ByVal _Button_Usun As Object, ByVal _Button_Eksport As Object, ByVal _Button_Drukuj As Object, ByVal _Form_Edycji As Object,
                   ByVal _Tabela As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Distinct As Boolean, ByVal _Top As Integer, ByVal _Zdarzenie_Przed As Object, ByVal _Zdarzenie_Po As Object)
        DGV = _DGV
        Kolumny = _Kolumny
        Tabela = _Tabela
        Warunek = _Warunek
        Sortowanie = _Sortowanie
    End Sub

    ''' <summary>
    ''' Reads the table again into the grid. Columns come in the order of their Index, and in the
    ''' order they were added where the Index repeats.
    ''' </summary>
    Public Sub Odswiez_DGV(Optional ByVal _Zachowaj_Pozycje As Boolean = True, Optional ByVal _Wiersz As Object = Nothing, Optional ByVal _Pokaz_Blad As Boolean = False)
        Dim lista = Kolumny.Lista.OrderBy(Function(k) k.Index).ToList
        ' Builds the SELECT list from the sorted columns. For example, Index 0 "Kod" with no alias
        ' and Index 1 "Nazwa" with alias "N" give "Kod, Nazwa AS N". Tabela_Select returns an
        ' empty table on an error, so the grid is then left empty.
        Dim dane As DataTable = Module_JK_Tabele.Tabela_Select(String.Join(", ", lista.Select(Function(k) k.SQL_DataColumn_Select & If(k.SQL_DataColumn_Alias <> "", " AS " & k.SQL_DataColumn_Alias, ""))), Tabela, Warunek, Sortowanie, _Pokaz_Blad)
        DGV.DataSource = dane
        ' Grid columns follow the SELECT order of the DataTable, so they are matched to the sorted
        ' list by position; Math.Min stops at the shorter of the two, for example when a failed
        ' select left no columns.
        For i As Integer = 0 To Math.Min(lista.Count, DGV.Columns.Count) - 1
            With DGV.Columns(i)
                .HeaderText = lista(i).DGV_ColumnHeaderText
                .Visible = lista(i).DGV_DomyslnieWidoczna
                .DefaultCellStyle.WrapMode = If(lista(i).DGV_WrapMode, DataGridViewTriState.True, DataGridViewTriState.False)
                .DefaultCellStyle.Alignment = lista(i).DGV_CellAlignment
            End With
        Next
        ' Rows take the height their (wrapped) text needs.
        DGV.AutoResizeRows()
    End Sub

    Public Sub Usun_Filtry_DGV()
        ' Clears only the row filter of a DataTable source; any other data source is left as it
        ' is.
        If TypeOf DGV.DataSource Is DataTable Then CType(DGV.DataSource, DataTable).DefaultView.RowFilter = ""
    End Sub

    ''' <summary>
    ''' Reads and sets the grid's own width.
    ''' </summary>
    Public Property Width As Integer
        Get
            Return DGV.Width
        End Get
        Set(value As Integer)
            DGV.Width = value
        End Set
    End Property

End Class
