''' <summary>The library's shared state: the program's own settings and whether errors are logged.</summary>
Public Module JK_Module1
    Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class
    Public _Bledy_Do_Logu As Boolean = False
End Module

Public Module JK_Struktury
    ''' <summary>
    ''' The settings a program registers for the options (Form_Pusta._Form_Opcje), by group. Each is
    ''' stored in the registry under its label, with its default where there is no value yet.
    ''' </summary>
    Public Class MyApp_Par_Dodatkowe_Class
        Public Lista As New List(Of Par_Dodatkowy)

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                cttxt
                ctcbx
            End Enum
            Public Nazwa As String
            Public Domyslna As String
            Public Grupa As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Elementy As String()
        End Class

        ''' <summary>Registers a setting; one registered again under the same label replaces it.</summary>
        Public Sub AddNew(ByVal pNazwa As String, ByVal pDomyslna As String, ByVal pGrupa As String, _
                          Optional ByVal pTyp As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.cttxt, _
                          Optional ByVal pElementy As String() = Nothing)
            Lista.RemoveAll(Function(p) p.Nazwa = pNazwa)
            Lista.Add(New Par_Dodatkowy With {.Nazwa = pNazwa, .Domyslna = pDomyslna, .Grupa = pGrupa, .Typ = pTyp, .Elementy = pElementy})
            JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("", pNazwa, pDomyslna)
        End Sub
    End Class
End Module
