' Stand-in for Optima's CDNBase COM library: Login opens a SqlClient connection to the company
' database (server from OPTIMA_SERWER, default localhost); a session makes the stand-in objects by
' ProgId and its Save writes back the payouts and elements it loaded. Sign-in is not rebuilt.
Namespace CDNBase
    Public Interface ILogin
        Function CreateSession() As AdoSession
    End Interface

    Public Class ApplicationClass
        Private _cn As SqlConnection

        ' pFirma is the company database; operator, password and modules are taken as given.
        Public Function Login(pOperator As String, pHaslo As String, pFirma As String, pModuly As String) As ILogin
            _cn = New SqlConnection("Data Source=" & If(Environment.GetEnvironmentVariable("OPTIMA_SERWER"), "localhost") &
                                    ";Initial Catalog=" & pFirma & ";User ID=CDN;Password=CDN")
            _cn.Open()
            Return New Logowanie With {.Cn = _cn}
        End Function

        Public Sub Logout()
            If _cn IsNot Nothing Then _cn.Close()
        End Sub
    End Class

    Friend Class Logowanie
        Implements ILogin
        Friend Cn As SqlConnection

        Public Function CreateSession() As AdoSession Implements ILogin.CreateSession
            Return New AdoSessionClass With {.Cn = Cn}
        End Function
    End Class

    Public Class AdoSession
        Friend Cn As SqlConnection, Wczytane As New List(Of CDNWypb.Wyplata)

        ' Makes the class whose ProgId attribute matches and hands it this session (field S).
        Public Function CreateObject(pProgId As String) As Object
            For Each t In GetType(AdoSession).Assembly.GetTypes()
                Dim a = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
                If a IsNot Nothing AndAlso String.Equals(a.Value, pProgId, StringComparison.OrdinalIgnoreCase) Then
                    Dim o = Activator.CreateInstance(t)
                    t.GetField("S", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.SetValue(o, Me)
                    Return o
                End If
            Next
            Throw New ArgumentException("Nieznany ProgId: " & pProgId)
        End Function

        ' Writes changed payout values, changed elements and elements added in this session.
        Public Sub Save()
            For Each w In Wczytane
                If w.Wartosc <> w.W0 Then Wykonaj("UPDATE cdn.Wyplaty SET WPL_Wartosc = @p0 WHERE WPL_WplId = @p1", w.Wartosc, w.ID) : w.W0 = w.Wartosc
                If w.El Is Nothing Then Continue For
                For Each e In w.El.L
                    Dim t = e.Podstawowy.Typ, p = e.Podstawowy.Okres.Period
                    If e.WpeId = 0 Then
                        e.WpeId = CInt(Wykonaj("INSERT INTO cdn.WypElementy (WPE_WplId, WPE_PraId, WPE_TwpId, WPE_Nazwa, WPE_Wartosc, WPE_OkresOd, WPE_OkresDo) " &
                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6); SELECT SCOPE_IDENTITY()", w.ID, w.PraId, t.ID, t.Nazwa, e.Wartosc,
                            If(p Is Nothing, Nothing, CObj(p(0))), If(p Is Nothing, Nothing, CObj(p(1)))))
                    ElseIf e.Wartosc <> e.W0 OrElse t.ID <> e.T0 Then
                        Wykonaj("UPDATE cdn.WypElementy SET WPE_Wartosc = @p0, WPE_TwpId = @p1 WHERE WPE_WpeId = @p2", e.Wartosc, t.ID, e.WpeId)
                    End If
                    e.W0 = e.Wartosc : e.T0 = t.ID
                Next
            Next
        End Sub

        ' Rows of a query with parameters @p0, @p1...; DBNull comes back as Nothing.
        Friend Function Wiersze(sql As String, ParamArray p() As Object) As List(Of Object())
            Dim l As New List(Of Object())
            Using c = Polecenie(sql, p), r = c.ExecuteReader()
                While r.Read()
                    Dim v(r.FieldCount - 1) As Object
                    r.GetValues(v)
                    l.Add(v.Select(Function(x) If(x Is DBNull.Value, Nothing, x)).ToArray())
                End While
            End Using
            Return l
        End Function

        ' First row matching the filter (an SQL condition used as given); none is an error.
        Friend Function Wiersz(sql As String, filtr As String, ParamArray p() As Object) As Object()
            Dim l = Wiersze(sql & " WHERE " & filtr, p)
            If l.Count = 0 Then Throw New Exception("Nie znaleziono obiektu: " & filtr)
            Return l(0)
        End Function

        Friend Function Wykonaj(sql As String, ParamArray p() As Object) As Object
            Using c = Polecenie(sql, p)
                Return c.ExecuteScalar()
            End Using
        End Function

        Private Function Polecenie(sql As String, p() As Object) As SqlCommand
            Dim c As New SqlCommand(sql, Cn)
            For i = 0 To p.Length - 1
                c.Parameters.AddWithValue("@p" & i, If(p(i), DBNull.Value))
            Next
            Return c
        End Function
    End Class

    Public Class AdoSessionClass : Inherits AdoSession : End Class
End Namespace
