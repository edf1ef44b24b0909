Public Module Module_JK_Funkcje
    ''' <summary>A mark the callers put after a step; it does nothing.</summary>
    Public Sub oo()
    End Sub
End Module

Public Module JK_Reduktor_Pamieci
    ''' <summary>Frees what the program no longer uses, between long steps.</summary>
    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
End Module

''' <summary>A small window listing the steps of a table update while it runs.</summary>
Public Module JK_Form_Aktualizacja_Tabel_Module
    Public JK_Form_Aktualizacja_Tabel_Form As Form

    Public Sub JK_Form_Aktualizacja_Tabel_AddInfo(ByVal pTekst As String, ByVal pWyczysc As Boolean)
        If JK_Form_Aktualizacja_Tabel_Form Is Nothing OrElse JK_Form_Aktualizacja_Tabel_Form.IsDisposed Then
            JK_Form_Aktualizacja_Tabel_Form = New Form With {.Text = "Aktualizacja tabel", .Size = New Size(420, 160), .StartPosition = FormStartPosition.CenterScreen}
            JK_Form_Aktualizacja_Tabel_Form.Controls.Add(New ListBox With {.Dock = DockStyle.Fill})
        End If
        Dim pLista As ListBox = JK_Form_Aktualizacja_Tabel_Form.Controls(0)
        If pWyczysc Then pLista.Items.Clear()
        pLista.Items.Add(pTekst)
        JK_Form_Aktualizacja_Tabel_Form.Show()
        JK_Form_Aktualizacja_Tabel_Form.Refresh()
    End Sub
End Module
