''' <summary>
''' The program's connection to the company database on SQL Server and the table helpers that run
''' on it. Errors are shown or not as the caller says, and logged while JK_Module1._Bledy_Do_Logu is
''' True.
''' </summary>
Public Module Module_JK_Tabele
    Public Connection_Baza As SqlConnection
    Public Tabela_WykonajPolecenie_Baza_Command As SqlCommand

    Public _Serwer As String = ""
    Public _Baza As String = ""
    Public _Serwer_Integrated_Security As Boolean = False
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    ''' <summary>The last error of the helpers; Tabeal_Komunikaty sets or clears it.</summary>
    Public Tabela_Ostatni_Komunikat As String = ""

    ''' <summary>
    ''' Opens the connection from the registry settings (written with their defaults, which point at
    ''' this machine, where missing) and sets pForm.Tag to True, or to False when it cannot. pModuly
    ''' names the program's Optima modules, which the connection does not need.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal pForm As Form, ByVal pPokaz_Blad As Boolean, ByVal pModuly As String, ByVal pOtworz As Boolean)
        _Serwer = CStr(JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("", "_Serwer", "localhost"))
        _Baza = CStr(JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("", "_Baza", "CDN_Firma"))
        _Serwer_Integrated_Security = CStr(JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("", "_Serwer_Integrated_Security", "False")).Trim.ToUpper = "TRUE"
        _Serwer_User = CStr(JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("", "_Serwer_User", "sa"))
        _Serwer_Haslo = CStr(JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("", "_Serwer_Haslo", ""))

        Connection_Baza = New SqlConnection("Data Source=" & _Serwer & ";Initial Catalog=" & _Baza & ";" & _
                                            IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString)
        Tabela_WykonajPolecenie_Baza_Command = New SqlCommand With {.Connection = Connection_Baza, .CommandTimeout = 15, .CommandType = CommandType.Text}
        Try
            If pOtworz Then Connection_Baza.Open()
            pForm.Tag = True
        Catch ex As Exception
            pForm.Tag = False
            Blad(ex, "Połączenie z serwerem " & _Serwer & ", baza " & _Baza, pPokaz_Blad)
        End Try
    End Sub

    Private Function Polecenie(ByVal pSql As String, ByVal pTimeout As Integer, ByVal ParamArray pParametry() As Object) As SqlCommand
        Dim pCmd As SqlCommand = Tabela_WykonajPolecenie_Baza_Command
        pCmd.CommandText = pSql
        pCmd.Parameters.Clear()
        For i As Integer = 0 To pParametry.Length - 1 Step 2
            pCmd.Parameters.AddWithValue(pParametry(i), pParametry(i + 1))
        Next
        If pTimeout > 0 Then pCmd.CommandTimeout = pTimeout
        Return pCmd
    End Function

    Private Sub Blad(ByVal ex As Exception, ByVal pSql As String, ByVal pPokaz_Blad As Boolean)
        Tabela_Ostatni_Komunikat = ex.Message
        If JK_Module1._Bledy_Do_Logu Then
            Try
                IO.File.AppendAllText(IO.Path.Combine(Application.StartupPath, "JK_Bledy.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.Message & vbCrLf & pSql & vbCrLf)
            Catch : End Try
        End If
        If pPokaz_Blad Then JK_Funkcje_Graficzne.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Red, JK_Funkcje_Graficzne._Ikona.Error1, "Błąd", ex.Message & "||" & pSql)
    End Sub

    ''' <summary>SELECT columns FROM source [WHERE (where)] [ORDER BY order]; an empty table on error.</summary>
    Public Function Tabela_Select(ByVal pKolumny As String, ByVal pFrom As String, ByVal pWhere As String, ByVal pOrder As String, ByVal pPokaz_Blad As Boolean, ByVal pTimeout As Integer) As DataTable
        Dim pSql As String = "SELECT " & pKolumny & " FROM " & pFrom & IIf(pWhere.Trim <> "", " WHERE (" & pWhere & ")", "") & IIf(pOrder.Trim <> "", " ORDER BY " & pOrder, "")
        Dim pTabela As New DataTable
        Try
            Using pAdapter As New SqlDataAdapter(Polecenie(pSql, pTimeout))
                pAdapter.Fill(pTabela)
            End Using
        Catch ex As Exception
            Blad(ex, pSql, pPokaz_Blad)
            Return New DataTable
        End Try
        Return pTabela
    End Function

    ''' <summary>Runs a statement; the number of rows it touched, or -1 on error.</summary>
    Public Function Tabela_WykonajPolecenie(ByVal pSql As String, Optional ByVal pPokaz_Blad As Boolean = True, Optional ByVal pTimeout As Integer = 0) As Integer
        Try
            Return Polecenie(pSql, pTimeout).ExecuteNonQuery
        Catch ex As Exception
            Blad(ex, pSql, pPokaz_Blad)
            Return -1
        End Try
    End Function

    ''' <summary>Inserts one row and returns its pKolumna_Zwrotna, found by the new identity in pKolumna_ID; -1 on error.</summary>
    Public Function Tabela_Insert(ByVal pTabela As String, ByVal pKolumny As String, ByVal pWartosci As String, ByVal pKolumna_ID As String, ByVal pKolumna_Zwrotna As String, ByVal pPokaz_Blad As Boolean, ByVal pTimeout As Integer) As Object
        Dim pSql As String = "INSERT INTO " & pTabela & " (" & pKolumny & ") VALUES (" & pWartosci & "); " & _
                             "SELECT " & pKolumna_Zwrotna & " FROM " & pTabela & " WHERE " & pKolumna_ID & " = SCOPE_IDENTITY()"
        Try
            Return Polecenie(pSql, pTimeout).ExecuteScalar
        Catch ex As Exception
            Blad(ex, pSql, pPokaz_Blad)
            Return -1
        End Try
    End Function

    Private Function Ile(ByVal pSql As String, ByVal ParamArray pParametry() As Object) As Integer
        Return CInt(Polecenie(pSql, 0, pParametry).ExecuteScalar)
    End Function

    ''' <summary>Creates the table with an identity key when missing: 1 created, 0 there already, -1 on error.</summary>
    Public Function Tabela_Dodaj_Jak_Nie_Ma(ByVal pSchemat As String, ByVal pBaza As String, ByVal pTabela As String, ByVal pKolumna_ID As String) As Integer
        Dim pSql As String = "CREATE TABLE [" & pSchemat & "].[" & pTabela & "] ([" & pKolumna_ID & "] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY)"
        Try
            If Ile("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE LOWER(TABLE_CATALOG) = LOWER(@Baza) AND LOWER(TABLE_SCHEMA) = LOWER(@Schemat) AND LOWER(TABLE_NAME) = LOWER(@Tabela)", _
                   "@Baza", pBaza, "@Schemat", pSchemat, "@Tabela", pTabela) > 0 Then Return 0
            Polecenie(pSql, 0).ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            Blad(ex, pSql, True)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds the column when missing, or brings an existing one to the type: 1 added, 0 altered, -1 on
    ''' error. pDomyslna is the default's SQL expression, used when the column is added.
    ''' </summary>
    Public Function Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma(ByVal pSchemat As String, ByVal pBaza As String, ByVal pTabela As String, ByVal pKolumna As String, ByVal pTyp As String, ByVal pNull As Boolean, ByVal pDomyslna As String) As Integer
        Dim pSql As String = "ALTER TABLE [" & pSchemat & "].[" & pTabela & "] "
        Try
            If Ile("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE LOWER(TABLE_CATALOG) = LOWER(@Baza) AND LOWER(TABLE_SCHEMA) = LOWER(@Schemat) AND LOWER(TABLE_NAME) = LOWER(@Tabela) AND LOWER(COLUMN_NAME) = LOWER(@Kolumna)", _
                   "@Baza", pBaza, "@Schemat", pSchemat, "@Tabela", pTabela, "@Kolumna", pKolumna) = 0 Then
                pSql &= "ADD [" & pKolumna & "] " & pTyp & IIf(pNull, " NULL", " NOT NULL").ToString & IIf(pDomyslna <> "", " DEFAULT (" & pDomyslna & ")", "").ToString
                Polecenie(pSql, 0).ExecuteNonQuery()
                Return 1
            End If
            pSql &= "ALTER COLUMN [" & pKolumna & "] " & pTyp & IIf(pNull, " NULL", " NOT NULL").ToString
            Polecenie(pSql, 0).ExecuteNonQuery()
            Return 0
        Catch ex As Exception
            Blad(ex, pSql, True)
            Return -1
        End Try
    End Function

    ''' <summary>The state of the connection: server, database and whether it is open.</summary>
    Public Function Tabeal_STAT() As String
        Return Connection_Baza.DataSource & " / " & Connection_Baza.Database & ": " & Connection_Baza.State.ToString
    End Function

    ''' <summary>Sets the helpers' last message; an empty text clears it.</summary>
    Public Sub Tabeal_Komunikaty(ByVal pTekst As String)
        Tabela_Ostatni_Komunikat = pTekst
    End Sub
End Module
