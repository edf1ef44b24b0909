''' <summary>
''' Logging in to Optima through its COM libraries (CDNBase), logging out, and the list of company
''' databases for the company combo.
''' </summary>
Public Module JK_Module_Optima
    Public JK_OPT_Login As CDNBase.ILogin
    Private JK_OPT_Aplikacja As CDNBase.ApplicationClass

    ''' <summary>A company combo item: shows and holds the database name.</summary>
    Public Class JK_Pozycja_Listy
        Public Property value As String
        Public Overrides Function ToString() As String
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Logs in to the company chosen in the combo, else to the connected database, as the operator
    ''' of the settings; False, with a message, when it cannot. The further arguments are accepted as
    ''' the callers pass them.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(ByVal pModuly As String, ByVal pTSCB As ToolStripComboBox, ByVal pAplikacja As CDNBase.ApplicationClass, ByRef pLogin As CDNBase.ILogin, _
                                         ByVal pPokaz_Okno As Boolean, ByVal pKlucz As Object, ByVal pCichy As Boolean) As Boolean
        Dim pFirma As String = IIf(pTSCB.SelectedItem Is Nothing, Module_JK_Tabele.Connection_Baza.Database, pTSCB.SelectedItem.value)
        Try
            pLogin = pAplikacja.Login(CStr(JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("", "_Optima_Operator", "ADMIN")), _
                                      CStr(JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("", "_Optima_Haslo", "")), pFirma, pModuly)
            JK_OPT_Aplikacja = pAplikacja
            Return True
        Catch ex As Exception
            JK_Funkcje_Graficzne.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Red, JK_Funkcje_Graficzne._Ikona.Error1, "Logowanie do Optimy", "Nie można zalogować do firmy " & pFirma & "||" & ex.Message)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie(ByVal pForm As Object, ByVal pPokaz_Blad As Boolean)
        If JK_OPT_Aplikacja IsNot Nothing Then JK_OPT_Aplikacja.Logout()
        JK_OPT_Aplikacja = Nothing
        JK_OPT_Login = Nothing
    End Sub

    ''' <summary>Fills the form's company combo with the company databases on the server, the connected one selected.</summary>
    Public Sub JK_OPT_Wielofirmowosc(ByVal pForm As Form_Pusta, ByVal pPokaz_Blad As Boolean)
        pForm.TSCB_Wielofirmowosc.Items.Clear()
        For Each pBaza As DataRow In Module_JK_Tabele.Tabela_Select("name", "sys.databases", "database_id > 4", "name", pPokaz_Blad, 0).Rows
            pForm.TSCB_Wielofirmowosc.Items.Add(New JK_Pozycja_Listy With {.value = pBaza("name")})
            If pBaza("name") = Module_JK_Tabele.Connection_Baza.Database Then pForm.TSCB_Wielofirmowosc.SelectedIndex = pForm.TSCB_Wielofirmowosc.Items.Count - 1
        Next
    End Sub
End Module
