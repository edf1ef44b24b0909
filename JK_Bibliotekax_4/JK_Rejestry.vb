Imports Microsoft.Win32

''' <summary>
''' The program's settings in the registry under the current user, in a key of its own named after
''' the program; a path names a subkey of it.
''' </summary>
Public Module JK_Rejestry
    Private Function Klucz(ByVal pPath As String) As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\JK\" & Application.ProductName & IIf(pPath = "", "", "\" & pPath).ToString)
    End Function

    ''' <summary>The value stored under pNazwa, or "" when there is none or it cannot be read.</summary>
    Public Function Rejestr_Odczytaj(ByVal pNazwa As String, ByVal pPokaz_Blad As Boolean) As Object
        Try
            Using pKlucz As RegistryKey = Klucz("")
                Return pKlucz.GetValue(pNazwa, "")
            End Using
        Catch ex As Exception
            If pPokaz_Blad Then JK_Funkcje_Graficzne.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Red, JK_Funkcje_Graficzne._Ikona.Error1, "Błąd rejestru", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>The value under pPath, written with pDomyslna first where there is none.</summary>
    Public Function Rejestr_OdczytajPath_DopiszJakNieMa(ByVal pPath As String, ByVal pNazwa As String, ByVal pDomyslna As Object) As Object
        Using pKlucz As RegistryKey = Klucz(pPath)
            If pKlucz.GetValue(pNazwa) Is Nothing Then pKlucz.SetValue(pNazwa, pDomyslna)
            Return pKlucz.GetValue(pNazwa)
        End Using
    End Function

    Public Sub Rejestr_ZapiszPath(ByVal pPath As String, ByVal pNazwa As String, ByVal pWartosc As Object, ByVal pPokaz_Blad As Boolean)
        Try
            Using pKlucz As RegistryKey = Klucz(pPath)
                pKlucz.SetValue(pNazwa, pWartosc)
            End Using
        Catch ex As Exception
            If pPokaz_Blad Then JK_Funkcje_Graficzne.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Red, JK_Funkcje_Graficzne._Ikona.Error1, "Błąd rejestru", ex.Message)
        End Try
    End Sub
End Module
