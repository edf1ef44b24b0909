''' <summary>
''' A grid filled by one SQL query: each column is a select expression with its alias, from
''' DataSource_Select_From, filtered by DataSource_Where, run on Module_JK_Tabele's connection.
''' </summary>
Public Class JKDGV_Class
    ''' <summary>
    ''' Chooses how typed input is parsed in DGV_CellParsing; every column is still created as a
    ''' text box column, so NumericUpDown shows no spinner.
    ''' </summary>
    Public Enum DGV_Typ_Kolumny_Enum
        ColumnText
        NumericUpDown
    End Enum

    ''' <summary>
    ''' Lista's order is the order of the SELECT expressions and of the grid columns that the first
    ''' refresh adds.
    ''' </summary>
    Public Class Kolumny_Class
        Public Lista As New List(Of Kolumna_Class)

        Public Class Kolumna_Class
            Public Property DGV_CellAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft
            Public Property DGV_ColumnHeaderText As String = ""
            Public Property DGV_Display_Format As String = ""
            Public Property DGV_DomyslnieWidoczna As Boolean = True
            Public Property DGV_Zablokuj_Pokazanie_Kolumny As Boolean = False
            Public Property DGV_TylkoDoOdczytu As Boolean = True
            Public Property DGV_ToolTipText As String = ""
            Public Property DGV_WrapMode As Boolean = False
            Public Property DGV_Typ_Kolumny As DGV_Typ_Kolumny_Enum = DGV_Typ_Kolumny_Enum.ColumnText
            ''' <summary>
            ''' With these defaults a NumericUpDown column takes whole numbers from 0 to 100: typing
            ''' 150 stores 100, and -5 stores 0.
            ''' </summary>
            Public Property _NumericUpDown_DecimalPlaces As Integer = 0
            Public Property _NumericUpDown_Minimum As Decimal = 0
            Public Property _NumericUpDown_Maximum As Decimal = 100
            ''' <summary>
            ''' Put in parentheses before AS, so an expression with operators or a subquery stays
            ''' one select item.
            ''' </summary>
            Public Property SQL_DataColumn_Select As String = ""
            ''' <summary>
            ''' The key for everything else: the grid column's Name and DataPropertyName, and the
            ''' lookup in Zmien_Parametry_Kolumny, Pokaz_Kolumne and DGV_CellParsing.
            ''' </summary>
            Public Property SQL_DataColumn_Alias As String = ""
        End Class

        Public Sub AddNew(ByVal pKolumna As Kolumna_Class)
            Lista.Add(pKolumna)
        End Sub

        ''' <summary>
        ''' Changes the parameters of the column with that alias, in effect from the next refresh;
        ''' an argument left Nothing keeps the parameter as it is.
        ''' </summary>
        Public Sub Zmien_Parametry_Kolumny(ByVal pDGV As DataGridView, ByVal pAlias As String, _
                                           Optional ByVal DGV_ColumnHeaderText As Object = Nothing, Optional ByVal DGV_CellAlignment As Object = Nothing, _
                                           Optional ByVal DGV_Display_Format As Object = Nothing, Optional ByVal DGV_ToolTipText As Object = Nothing, _
                                           Optional ByVal SQL_DataColumn_Select As Object = Nothing, Optional ByVal DGV_DomyslnieWidoczna As Object = Nothing, _
                                           Optional ByVal DGV_TylkoDoOdczytu As Object = Nothing, Optional ByVal DGV_Zablokuj_Pokazanie_Kolumny As Boolean = False, _
                                           Optional ByVal _NumericUpDown_Minimum As Object = Nothing, Optional ByVal _NumericUpDown_Maximum As Object = Nothing)
            ' Changes every definition with that alias, so duplicates stay in step.
            For Each k As Kolumna_Class In Lista.Where(Function(p) p.SQL_DataColumn_Alias = pAlias)
                If DGV_ColumnHeaderText IsNot Nothing Then k.DGV_ColumnHeaderText = DGV_ColumnHeaderText
                If DGV_CellAlignment IsNot Nothing Then k.DGV_CellAlignment = DGV_CellAlignment
                If DGV_Display_Format IsNot Nothing Then k.DGV_Display_Format = DGV_Display_Format
                If DGV_ToolTipText IsNot Nothing Then k.DGV_ToolTipText = DGV_ToolTipText
                If SQL_DataColumn_Select IsNot Nothing Then k.SQL_DataColumn_Select = SQL_DataColumn_Select
                ' Odswiez_DGV reads this only when it first creates the column, so a change after
                ' that does not show or hide it.
                If DGV_DomyslnieWidoczna IsNot Nothing Then k.DGV_DomyslnieWidoczna = DGV_DomyslnieWidoczna
                If DGV_TylkoDoOdczytu IsNot Nothing Then k.DGV_TylkoDoOdczytu = DGV_TylkoDoOdczytu
                ' A plain Boolean, so it is always overwritten: a call that leaves it out clears
                ' an earlier block.
                k.DGV_Zablokuj_Pokazanie_Kolumny = DGV_Zablokuj_Pokazanie_Kolumny
                If _NumericUpDown_Minimum IsNot Nothing Then k._NumericUpDown_Minimum = _NumericUpDown_Minimum
                If _NumericUpDown_Maximum IsNot Nothing Then k._NumericUpDown_Maximum = _NumericUpDown_Maximum
            Next
        End Sub
    End Class

    Private WithEvents DGV As DataGridView
    Private Kolumny As Kolumny_Class
    Private CheckBox_EditOnGrid As CheckBox
    Private CheckBox_NoweFiltrowanie As CheckBox
    Private AutoScroll As Boolean
    Private WithEvents Menu_Tylko_Odczyt As New ToolStripMenuItem("Tylko odczyt danych") With {.CheckOnClick = True}
    ''' <summary>
    ''' One BindingSource kept across refreshes, so Usun_Filtry_DGV acts on whatever is bound now.
    ''' </summary>
    Private Zrodlo As New BindingSource
    Public DataSource_Type As Integer
    ''' <summary>
    ''' Read again on each refresh, so a caller can change the source or filter and then call
    ''' Odswiez_DGV.
    ''' </summary>
    Public DataSource_Select_From As String
    Public DataSource_Where As String

    ''' <summary>
    ''' Builds no rows; the grid stays empty until the first Odswiez_DGV, which the button also runs
    ''' with its defaults.
    ''' </summary>
    Sub New(ByVal pDGV As DataGridView, ByVal pKolumny As Kolumny_Class, ByVal CheckBox_EditOnGrid As CheckBox, ByVal CheckBox_NoweFiltrowanie As CheckBox, _
            ByVal Button_Odswiez As Button, ByVal AutoScroll As Boolean, ByVal DataSource_Type As Integer, ByVal DataSource_Select_From As String, ByVal DataSource_Where As String)
        DGV = pDGV
        Kolumny = pKolumny
        Me.CheckBox_EditOnGrid = CheckBox_EditOnGrid
        Me.CheckBox_NoweFiltrowanie = CheckBox_NoweFiltrowanie
        Me.AutoScroll = AutoScroll
        Me.DataSource_Type = DataSource_Type
        Me.DataSource_Select_From = DataSource_Select_From
        Me.DataSource_Where = DataSource_Where
        AddHandler Button_Odswiez.Click, Sub() Odswiez_DGV()
        ' Read-only is the inverse of the edit check box, and the grid takes the same state.
        Menu_Tylko_Odczyt.Checked = Not CheckBox_EditOnGrid.Checked
        DGV.ReadOnly = Menu_Tylko_Odczyt.Checked
        DGV.ContextMenuStrip = New ContextMenuStrip
        DGV.ContextMenuStrip.Items.Add(Menu_Tylko_Odczyt)
        ' Only the columns built from Kolumny.Lista appear, whatever the query returns.
        DGV.AutoGenerateColumns = False
        ' Rows at least as tall as their text, which is not drawn in a row too low for it.
        DGV.RowTemplate.Height = Math.Max(DGV.RowTemplate.Height, DGV.Font.Height + 6)
    End Sub

    ''' <summary>
    ''' Runs the grid's query (DataSource_Type 0, the SQL source) and binds its rows, each column
    ''' with the parameters of its Kolumna_Class. pZachowaj_Pozycje keeps the scroll position,
    ''' pWiersz names a row index to select, pPokaz_Blad shows an SQL error.
    ''' </summary>
    Public Sub Odswiez_DGV(Optional ByVal pZachowaj_Pozycje As Boolean = False, Optional ByVal pWiersz As Object = Nothing, Optional ByVal pPokaz_Blad As Boolean = True)
        ' Taken before rebinding, because binding new data moves the grid back to the top.
        Dim pPozycja As Integer = DGV.FirstDisplayedScrollingRowIndex
        For Each k As Kolumny_Class.Kolumna_Class In Kolumny.Lista
            ' Columns that exist already are reused, so a column the user has shown or hidden
            ' keeps that state across refreshes.
            Dim pKolumna As DataGridViewColumn = DGV.Columns(k.SQL_DataColumn_Alias)
            If pKolumna Is Nothing Then
                pKolumna = New DataGridViewTextBoxColumn With {.Name = k.SQL_DataColumn_Alias, .DataPropertyName = k.SQL_DataColumn_Alias, .Visible = k.DGV_DomyslnieWidoczna, .CellTemplate = New Komorka}
                DGV.Columns.Add(pKolumna)
            End If
            pKolumna.HeaderText = k.DGV_ColumnHeaderText
            pKolumna.ToolTipText = k.DGV_ToolTipText
            pKolumna.ReadOnly = k.DGV_TylkoDoOdczytu
            pKolumna.DefaultCellStyle.Alignment = k.DGV_CellAlignment
            pKolumna.DefaultCellStyle.Format = k.DGV_Display_Format
            pKolumna.DefaultCellStyle.WrapMode = IIf(k.DGV_WrapMode, DataGridViewTriState.True, DataGridViewTriState.False)
        Next
        ' A column with select "Kwota*2" and alias K2 becomes "(Kwota*2) AS K2". An SQL error
        ' gives an empty table, so the grid keeps its columns but shows no rows; a timeout of 0
        ' keeps the command's own timeout.
        Zrodlo.DataSource = Module_JK_Tabele.Tabela_Select(String.Join(", ", Kolumny.Lista.Select(Function(k) "(" & k.SQL_DataColumn_Select & ") AS " & k.SQL_DataColumn_Alias)), _
                                                            DataSource_Select_From, DataSource_Where, "", pPokaz_Blad, 0)
        DGV.DataSource = Zrodlo
        ' The range is checked because the new result may have fewer rows than before.
        If pZachowaj_Pozycje AndAlso pPozycja >= 0 AndAlso pPozycja < DGV.Rows.Count Then DGV.FirstDisplayedScrollingRowIndex = pPozycja
        ' A row index past the last row is ignored.
        If pWiersz IsNot Nothing AndAlso pWiersz < DGV.Rows.Count Then DGV.Rows(pWiersz).Selected = True
    End Sub

    ''' <summary>Clears any filter on the grid's rows.</summary>
    Public Sub Usun_Filtry_DGV()
        Zrodlo.RemoveFilter()
    End Sub

    ''' <summary>Shows a hidden column, unless its DGV_Zablokuj_Pokazanie_Kolumny blocks it.</summary>
    Public Sub Pokaz_Kolumne(ByVal pAlias As String)
        ' Expects a prior refresh, since the grid column is created there. A column with no
        ' definition, or with a blocked one, stays hidden.
        If Kolumny.Lista.Any(Function(k) k.SQL_DataColumn_Alias = pAlias AndAlso Not k.DGV_Zablokuj_Pokazanie_Kolumny) AndAlso Not DGV.Columns(pAlias).Visible Then DGV.Columns(pAlias).Visible = True
    End Sub

    ''' <summary>
    ''' Only the menu item disappears; the current read-only state remains.
    ''' </summary>
    Public Sub Ukryj_Menu_Tylko_Odczyt_Danych()
        Menu_Tylko_Odczyt.Visible = False
    End Sub

    ''' <summary>
    ''' Keeps the check box and the grid in step. A column whose DGV_TylkoDoOdczytu is True stays
    ''' read-only even when the grid is editable.
    ''' </summary>
    Private Sub Menu_Tylko_Odczyt_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_Tylko_Odczyt.CheckedChanged
        CheckBox_EditOnGrid.Checked = Not Menu_Tylko_Odczyt.Checked
        DGV.ReadOnly = Menu_Tylko_Odczyt.Checked
    End Sub

    ''' <summary>
    ''' A text cell that is Displayed while its row and column are: Mono's own cells never say so,
    ''' and the programs colour only the cells on screen.
    ''' </summary>
    Private Class Komorka
        Inherits DataGridViewTextBoxCell
        Public Overrides ReadOnly Property Displayed As Boolean
            Get
                ' RowIndex -1 is a shared or template cell, which is never on screen.
                Return RowIndex >= 0 AndAlso DataGridView IsNot Nothing AndAlso OwningRow.Displayed AndAlso OwningColumn.Displayed
            End Get
        End Property
    End Class

    ''' <summary>A NumericUpDown column takes what is typed as a number rounded to its decimal places, within its range.</summary>
    Private Sub DGV_CellParsing(ByVal sender As Object, ByVal e As DataGridViewCellParsingEventArgs) Handles DGV.CellParsing
        ' The definition is found through the column's Name, which is the alias.
        Dim k As Kolumny_Class.Kolumna_Class = Kolumny.Lista.FirstOrDefault(Function(p) p.SQL_DataColumn_Alias = DGV.Columns(e.ColumnIndex).Name)
        Dim pLiczba As Decimal
        ' Other columns, and text that is not a number in the current culture, go through the
        ' grid's usual parsing.
        If k Is Nothing OrElse k.DGV_Typ_Kolumny <> DGV_Typ_Kolumny_Enum.NumericUpDown OrElse Not Decimal.TryParse(CStr(e.Value), pLiczba) Then Exit Sub
        ' Clamped to the range first, then rounded half to even: with 2 decimal places 3.14159
        ' becomes 3.14, and with 0 decimal places 2.5 becomes 2.
        e.Value = Math.Round(Math.Min(Math.Max(pLiczba, k._NumericUpDown_Minimum), k._NumericUpDown_Maximum), k._NumericUpDown_DecimalPlaces)
        ' Tells the grid to store e.Value as it is, without converting it again.
        e.ParsingApplied = True
    End Sub
End Class
