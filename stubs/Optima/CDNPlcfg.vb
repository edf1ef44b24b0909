' Stand-in for Optima's CDNPlcfg COM library: payout component types read from cdn.TypWyplata.
Namespace CDNPlcfg
    <ProgId("CDNPlCfg.TypySkladnikow")> Public Class TypySkladnikow
        Friend S As AdoSession

        Public Function Item(filtr As String) As TypSkladnika
            Dim r = S.Wiersz("SELECT TWP_TwpId, TWP_NazwaPelna FROM cdn.TypWyplata", filtr)
            Return New TypSkladnika With {.ID = CInt(r(0)), .Nazwa = CStr(r(1))}
        End Function
    End Class

    Public Class TypSkladnika
        Friend Nazwa As String    ' TWP_NazwaPelna, the name new elements get
        Public Property ID As Integer
    End Class
End Namespace
