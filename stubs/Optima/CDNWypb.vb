' Stand-in for Optima's CDNWypb COM library (payouts): payouts, their elements and payroll lists
' read from and written to the cdn tables through the session. Taxes and currency corrections are
' not rebuilt: PrzeliczWartosc only sums the elements, Przelicz and the Korekta* calls do nothing.
Namespace CDNWypb
    Public Class Okres
        Public Property Period As Date()    ' {from, to}
    End Class

    Public Class Miesiac
        Public Property MonthYear As Date
    End Class

    Public Class ListaPlac
        Public Property ID As Integer
        Public Property MiesiacDeklaracji As Miesiac
        Public Property Oddelegowani As Integer
    End Class

    <ProgId("CDNWyplaty.ListyPlac")> Public Class ListyPlac
        Friend S As AdoSession

        Public Function Item(filtr As String) As ListaPlac
            Dim r = S.Wiersz("SELECT LPL_LplId, LPL_RokDek, LPL_MiesiacDek, LPL_Oddelegowani FROM cdn.ListyPlac", filtr)
            Return New ListaPlac With {.ID = CInt(r(0)), .Oddelegowani = CInt(r(3)),
                .MiesiacDeklaracji = New Miesiac With {.MonthYear = New Date(CInt(r(1)), CInt(r(2)), 1)}}
        End Function
    End Class

    <ProgId("CDNWyplaty.Wyplaty")> Public Class Wyplaty
        Friend S As AdoSession

        Public Function Item(filtr As String) As WyplataClass
            Dim r = S.Wiersz("SELECT WPL_WplId, WPL_PraId, WPL_LplId, WPL_DataOd, WPL_DataDo, WPL_Wartosc FROM cdn.Wyplaty", filtr)
            Dim w As New WyplataClass With {.S = S, .ID = CInt(r(0)), .PraId = CInt(r(1)), .LplId = CInt(r(2)), .Wartosc = CDec(r(5)), .W0 = CDec(r(5))}
            If r(3) IsNot Nothing Then w.Okres.Period = {CDate(r(3)), CDate(r(4))}
            S.Wczytane.Add(w)
            Return w
        End Function
    End Class

    Public Class Wyplata
        Friend S As AdoSession, PraId, LplId As Integer, W0 As Decimal, El As WypElementy
        Private _lp As ListaPlac, _pr As CDNPrac.Pracownik
        Public Property ID As Integer
        Public ReadOnly Property Okres As New Okres
        Public Property Wartosc As Decimal
        Public Property BylaAkcjaNaElementach As Integer

        Public ReadOnly Property Elementy As WypElementy
            Get
                If El Is Nothing Then
                    El = New WypElementy With {.W = Me}
                    For Each r In S.Wiersze("SELECT WPE_WpeId, WPE_TwpId, WPE_Nazwa, WPE_Wartosc, WPE_OkresOd, WPE_OkresDo FROM cdn.WypElementy WHERE WPE_WplId = @p0 ORDER BY WPE_WpeId", ID)
                        Dim e As New WypElementClass With {.Wyplata = Me, .WpeId = CInt(r(0)), .T0 = CInt(r(1)), .Wartosc = CDec(r(3)), .W0 = CDec(r(3))}
                        e.Podstawowy.Typ = New CDNPlcfg.TypSkladnika With {.ID = CInt(r(1)), .Nazwa = CStr(r(2))}
                        If r(4) IsNot Nothing Then e.Podstawowy.Okres.Period = {CDate(r(4)), CDate(r(5))}
                        El.L.Add(e)
                    Next
                End If
                Return El
            End Get
        End Property

        Public ReadOnly Property ListaPlac As ListaPlac
            Get
                If _lp Is Nothing Then _lp = (New ListyPlac With {.S = S}).Item("LPL_LplId = " & LplId)
                Return _lp
            End Get
        End Property

        Public ReadOnly Property Pracownik As CDNPrac.Pracownik
            Get
                If _pr Is Nothing Then _pr = (New CDNPrac.Pracownicy With {.S = S}).Item("PRA_PraId = " & PraId)
                Return _pr
            End Get
        End Property

        ' The net value becomes the sum of the elements.
        Public Sub PrzeliczWartosc()
            Wartosc = Elementy.L.Sum(Function(e) e.Wartosc)
        End Sub

        Public Sub KorektaWaluta()
        End Sub

        Public Sub KorektaWalutaUmowaDiety(pOkres As Okres)
        End Sub
    End Class

    Public Class WyplataClass : Inherits Wyplata : End Class

    Public Class WypElementy
        Implements IEnumerable
        Friend W As Wyplata, L As New List(Of WypElementClass)

        Public Function AddNew() As WypElementClass
            Dim e As New WypElementClass With {.Wyplata = W}
            L.Add(e)
            Return e
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

    Public Class WypElementClass
        Friend WpeId, T0 As Integer, W0 As Decimal    ' WpeId 0: added, not saved yet
        Public ReadOnly Property Podstawowy As WypSkladnik = New WypSkladnikClass
        Public Property Wyplata As Wyplata
        Public Property Wartosc As Decimal
    End Class

    Public Class WypSkladnik
        Public ReadOnly Property Okres As New Okres
        Public Property Typ As CDNPlcfg.TypSkladnika
    End Class

    Public Class WypSkladnikClass : Inherits WypSkladnik : End Class

    Public Class PoliczPodatki
        Public Property Pracownik As CDNPrac.Pracownik
        Public Property MiesiacDeklaracji As Date
        Public Property ListaPlac As ListaPlac

        Public Sub Przelicz()
        End Sub
    End Class

    <ProgId("CDNWyplaty.PoliczPodatki")> Public Class PoliczPodatkiClass : Inherits PoliczPodatki : End Class
End Namespace
