Imports JK_Import_KiP3

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' helpers: Form1 started as the program starts it, its modal windows answered as a user
''' would, and the company database read beside it through the SQL Server stand-in.
''' </summary>
Public Module Pomoc
    ''' <summary>The texts and colours of the message windows answered so far.</summary>
    Public Komunikaty As New List(Of String)
    ''' <summary>The workbook chosen when the file dialog opens.</summary>
    Public Plik As String = ""

    Public Function Otworz() As Form1
        Dim pZegar As New Timer With {.Interval = 100}
        AddHandler pZegar.Tick, AddressOf Odpowiedz
        pZegar.Start()
        Dim pForm As New Form1
        pForm.Show()
        Application.DoEvents()
        Return pForm
    End Function

    Private Sub Odpowiedz(ByVal sender As Object, ByVal e As EventArgs)
        For Each pOkno As Form In Application.OpenForms.Cast(Of Form).ToList
            If pOkno.Name = "JK_Komunikat" AndAlso pOkno.Visible Then
                Komunikaty.Add(pOkno.BackColor.Name & ": " & String.Join("", pOkno.Controls.OfType(Of Label).Select(Function(l) l.Text)))
                pOkno.DialogResult = DialogResult.OK
            ElseIf pOkno.GetType.Name = "DialogForm" AndAlso pOkno.Visible Then
                Wszystkie(pOkno).OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = Plik
                Wszystkie(pOkno).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
            End If
        Next
    End Sub

    Public Function Wszystkie(ByVal pRodzic As Control) As IEnumerable(Of Control)
        Return pRodzic.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Wszystkie(c)))
    End Function

    Public Function Kontrolka(Of T As Control)(ByVal pForm As Form, ByVal pNazwa As String) As T
        Return pForm.Controls.Find(pNazwa, True)(0)
    End Function

    ''' <summary>The grid's row of the employee with that akronim, as the user sees it.</summary>
    Public Function Wiersz(ByVal pForm As Form1, ByVal pAkronim As String) As DataGridViewRow
        Return Kontrolka(Of DataGridView)(pForm, "DGV").Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells("PRI_Kod").Value = pAkronim)
    End Function

    Public Function Sql(ByVal pSql As String, Optional ByVal pBaza As String = "CDN_Firma") As Object
        Using pPolaczenie As New SqlConnection("Data Source=localhost;Initial Catalog=" & pBaza & ";user id=sa;password=")
            pPolaczenie.Open()
            Return New SqlCommand(pSql, pPolaczenie).ExecuteScalar
        End Using
    End Function

    ''' <summary>Calls one of Form1's private members.</summary>
    Public Function Wywolaj(ByVal pForm As Form1, ByVal pNazwa As String, ByVal ParamArray pArgumenty() As Object) As Object
        Return GetType(Form1).GetMethod(pNazwa, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pForm, pArgumenty)
    End Function
End Module
