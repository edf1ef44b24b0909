' Stand-in for System.Data.OleDb with the ACE provider, which do not run outside Windows: the
' three classes the program uses, with only the members it calls. It reads Excel workbooks through
' the ExcelDataReader package: "SELECT [TOP n] * FROM [sheet$]" on the workbook named by Data
' Source, the first row as column names (HDR=Yes) and every value as text (IMEX=1).
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Friend Plik As String

        Sub New(ByVal pConnectionString As String)
            Plik = Regex.Match(pConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
        End Sub

        Public Sub Open()
            If Not IO.File.Exists(Plik) Then Throw New IO.FileNotFoundException("Nie znaleziono pliku '" & Plik & "'.", Plik)
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Friend Tekst As String
        Friend Polaczenie As OleDbConnection

        Sub New(ByVal pTekst As String, ByVal pPolaczenie As OleDbConnection)
            Tekst = pTekst
            Polaczenie = pPolaczenie
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Private Polecenie As OleDbCommand

        Sub New(ByVal pPolecenie As OleDbCommand)
            Polecenie = pPolecenie
        End Sub

        ''' <summary>Fills the table with the sheet's rows and returns how many were added.</summary>
        Public Function Fill(ByVal pTabela As DataTable) As Integer
            Dim pArkusz As String = Regex.Match(Polecenie.Tekst, "\[([^\]]*)\$\]").Groups(1).Value
            Dim pTop As Match = Regex.Match(Polecenie.Tekst, "\bTOP\s+(\d+)", RegexOptions.IgnoreCase)
            Dim pLimit As Integer = IIf(pTop.Success, CInt(pTop.Groups(1).Value), Integer.MaxValue)
            Using pStrumien As IO.Stream = IO.File.OpenRead(Polecenie.Polaczenie.Plik), pCzytnik As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(pStrumien)
                Do
                    If pCzytnik.Name = pArkusz Then
                        If Not pCzytnik.Read() Then Return 0
                        For i As Integer = 0 To pCzytnik.FieldCount - 1
                            Dim pNaglowek As String = Convert.ToString(pCzytnik.GetValue(i))
                            pTabela.Columns.Add(IIf(pNaglowek = "", "F" & (i + 1), pNaglowek), GetType(String))
                        Next
                        Do While pTabela.Rows.Count < pLimit AndAlso pCzytnik.Read()
                            Dim pWiersz As DataRow = pTabela.NewRow
                            For i As Integer = 0 To pCzytnik.FieldCount - 1
                                If pCzytnik.GetValue(i) IsNot Nothing Then pWiersz(i) = Convert.ToString(pCzytnik.GetValue(i))
                            Next
                            pTabela.Rows.Add(pWiersz)
                        Loop
                        Return pTabela.Rows.Count
                    End If
                Loop While pCzytnik.NextResult()
            End Using
            Throw New ArgumentException("W pliku '" & Polecenie.Polaczenie.Plik & "' nie ma arkusza '" & pArkusz & "'.")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
