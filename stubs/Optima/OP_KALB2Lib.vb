' Stand-in for Optima's OP_KALB2Lib COM library: one employee's attributes read from cdn.OAtrybuty.
Namespace OP_KALB2Lib
    Public Class Atrybuty
        Friend S As AdoSession, PraId As Integer

        Public ReadOnly Property Count As Integer
            Get
                Return CInt(S.Wykonaj("SELECT COUNT(*) FROM cdn.OAtrybuty WHERE OAT_PraId = @p0", PraId))
            End Get
        End Property

        Public Function Item(filtr As String) As Atrybut
            Return New Atrybut With {.WartoscDzien = CStr(S.Wiersz("SELECT OAT_Wartosc FROM cdn.OAtrybuty", "OAT_PraId = @p0 AND (" & filtr & ")", PraId)(0))}
        End Function
    End Class

    Public Class Atrybut
        Public Property WartoscDzien As String
    End Class
End Namespace
