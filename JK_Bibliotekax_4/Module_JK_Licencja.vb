''' <summary>
''' The licence state. There is no licence key here, so the library reports the unlicensed state:
''' the demo version, licence version 1.
''' </summary>
Public Module Module_JK_Licencja
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_WersjaNr As Integer = 1
End Module
