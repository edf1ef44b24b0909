' Stand-in for Optima's CDNPrac COM library: employees read from cdn.PracKod and cdn.Pracidx.
Namespace CDNPrac
    <ProgId("CDN.Pracownicy")> Public Class Pracownicy
        Friend S As AdoSession

        Public Function Item(filtr As String) As Pracownik
            Dim r = S.Wiersz("SELECT PRA_PraId, PRA_Kod, PRI_Nazwisko, PRI_Imie1 FROM cdn.PracKod LEFT JOIN cdn.Pracidx ON PRI_PraId = PRA_PraId", filtr)
            Return New Pracownik With {.ID = CInt(r(0)), .Kod = CStr(r(1)), .NazwiskoImie = r(2) & " " & r(3), .ImieNazwisko = r(3) & " " & r(2),
                .Atrybuty = New OP_KALB2Lib.Atrybuty With {.S = S, .PraId = CInt(r(0))}}
        End Function
    End Class

    Public Class Pracownik
        Public Property ID As Integer
        Public Property Kod As String
        Public Property NazwiskoImie As String
        Public Property ImieNazwisko As String
        Public Property Atrybuty As OP_KALB2Lib.Atrybuty
    End Class
End Namespace
