Imports JK_Import_KiP3
Imports JK_Bibliotekax_4

''' <summary>The rules and error paths the jobs rest on.</summary>
Public Class Zasady
    ''' <summary>
    ''' One workbook loads eight documents; a workbook without the "Dodatki" sheet shows an error
    ''' and leaves nothing to import.
    ''' </summary>
    <Fact>
    Public Sub Import_pliku_pomija_puste_czyta_przecinki_w_demo_10_wierszy_a_brak_arkusza_zglasza()
        Using f = Otworz()
            Plik = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dodatki.xlsx")
            f.Button_WczytajPlik.PerformClick()
            Assert.Equal("Rozpocznij import, liczba dokumentów: 8", f.Button_Zapisz.Text)
            ' The stored amount keeps its fraction, so the workbook's decimal comma is read as a
            ' decimal separator.
            Assert.Equal(4500.5D, CDec(Sql("SELECT JK_KiP3_Kwota FROM dbo.JK_KiP3 WHERE JK_KiP3_Pracownik = 'A001'")))
            ' A003, an empty code, X011 and X012 must not be stored; by the test's name, empty
            ' rows are skipped and demo mode reads only ten rows.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dbo.JK_KiP3 WHERE JK_KiP3_Pracownik IN ('A003', '', 'X011', 'X012')")))

            Komunikaty.Clear()
            Plik = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Bez_arkusza.xlsx")
            f.Button_WczytajPlik.PerformClick()
            Assert.Contains(Komunikaty, Function(k) k.StartsWith("LightCoral") AndAlso k.Contains("Dodatki"))
            Assert.False(f.Button_Zapisz.Enabled)
            ' The failed load also clears the eight rows stored before, so JK_KiP3 is empty.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dbo.JK_KiP3")))
        End Using
    End Sub

    <Theory>
    <InlineData("Akronim")>
    <InlineData("Nazwisko i imię")>
    <InlineData("Imię i nazwisko")>
    Public Sub Klucz_pracownika_z_ustawien_laczy_cel_z_wyplata(ByVal pKlucz As String)
        ' The key type is saved in the registry before Form1 opens; the Finally block sets it back
        ' to "Akronim".
        JK_Rejestry.Rejestr_ZapiszPath("", "W pliku pole Pracownik zawiera", pKlucz, False)
        Try
            Using f = Otworz()
                f.Button_WczytajAtrybut.PerformClick()
                Assert.Equal(4500.5D, CDec(Wiersz(f, "A001").Cells("JK_KiP3_Kwota").Value))
                ' The expected text is taken from a separately ordered array at the key's
                ' position, e.g. "Akronim" is index 1 and gives "A001".
                Assert.Equal({"Kowalski Jan", "A001", "Jan Kowalski"}(Array.IndexOf({"Nazwisko i imię", "Akronim", "Imię i nazwisko"}, pKlucz)), Wiersz(f, "A001").Cells("JK_KiP3_Pracownik").Value)
            End Using
        Finally
            JK_Rejestry.Rejestr_ZapiszPath("", "W pliku pole Pracownik zawiera", "Akronim", False)
        End Try
    End Sub

    <Fact>
    Public Sub Pracownik_bez_atrybutu_jest_w_statusach()
        Using f = Otworz()
            f.Button_WczytajAtrybut.PerformClick()
            Dim pStatusy = CType(Application.OpenForms("Form_Status").Controls(0), ListView).Items.Cast(Of ListViewItem)
            ' Only A003 lacks the attribute, so only it gets an orange status line.
            Assert.Contains(pStatusy, Function(s) s.ForeColor = Color.Orange AndAlso s.Text.Contains("pracownik: A003 nie ma atrybutu"))
            Assert.DoesNotContain(pStatusy, Function(s) s.Text.Contains("A001 nie ma") OrElse s.Text.Contains("A002 nie ma"))
        End Using
    End Sub

    <Fact>
    Public Sub Start_usuwa_wiersze_JK_KiP3_starsze_niz_trzy_dni()
        ' The first start creates JK_KiP3, so the insert below has a table to write to.
        Using Otworz()
        End Using
        ' One row is 4 days old and one 2 days old; the second start must delete only the first;
        ' Guid 'x' keeps these rows apart from the others.
        Sql("INSERT INTO dbo.JK_KiP3 (JK_KiP3_Pracownik, JK_KiP3_Kwota, JK_KiP3_Guid, JK_KiP3_Stanowisko, JK_KiP3_TS) VALUES ('Stary', 1, 'x', 'y', getdate() - 4), ('Nowy', 1, 'x', 'y', getdate() - 2)")
        Using Otworz()
            Assert.Equal("Nowy", Sql("SELECT STRING_AGG(JK_KiP3_Pracownik, ',') FROM dbo.JK_KiP3 WHERE JK_KiP3_Guid = 'x'"))
        End Using
        Sql("DELETE FROM dbo.JK_KiP3 WHERE JK_KiP3_Guid = 'x'")
    End Sub

    <Fact>
    Public Sub Kolory_wierszy_wg_celu_i_wyplaty()
        Using f = Otworz()
            Try
                ' The targets are 4000 against A001's 4000, 3200.03 against A002's 3200 (3 groszy,
                ' inside the tolerance of 5) and 3000 against A003's 3900.
                Sql("INSERT INTO dbo.JK_KiP3 (JK_KiP3_Pracownik, JK_KiP3_Kwota, JK_KiP3_Guid, JK_KiP3_Stanowisko) VALUES ('A001', 4000, '', ''), ('A002', 3200.03, '', ''), ('A003', 3000, '', '')")
                f.JKDGV.Odswiez_DGV()
                Dim pDGV = Kontrolka(Of DataGridView)(f, "DGV")
                ' Refresh plus DoEvents lets the grid paint, since the colours are set while it
                ' paints.
                pDGV.Refresh()
                Application.DoEvents()
                Assert.Equal(Color.LightGreen, Wiersz(f, "A001").Cells("PRI_Kod").Style.BackColor)
                Assert.Equal(Color.LightBlue, Wiersz(f, "A002").Cells("PRI_Kod").Style.BackColor)
                Assert.Equal(Color.Red, Wiersz(f, "A003").Cells("JK_KiP3_Kwota").Style.BackColor)
                Assert.Equal(Color.LightPink, Wiersz(f, "A003").Cells("WPE_Nazwa").Style.BackColor)
                Assert.Equal(Color.Empty, Wiersz(f, "A003").Cells("JK_KiP3_Pracownik").Style.BackColor)
                ' With no target row left, A003's name cell turns LightPink instead of staying
                ' uncoloured.
                Sql("DELETE FROM dbo.JK_KiP3 WHERE JK_KiP3_Pracownik = 'A003'")
                f.JKDGV.Odswiez_DGV()
                pDGV.Refresh()
                Application.DoEvents()
                Assert.Equal(Color.LightPink, Wiersz(f, "A003").Cells("JK_KiP3_Pracownik").Style.BackColor)
            Finally
                Sql("DELETE FROM dbo.JK_KiP3 WHERE JK_KiP3_Guid = ''")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Przeliczenie_dodatku_pierwszy_przebieg_bierze_roznice_kolejne_ja_dodaja()
        Using f = Otworz()
            ' Pass 1 ignores the earlier value: 5000 − 4200 = 800.
            Assert.Equal(800.0, Wywolaj(f, "PrzeliczWartosciDodatku", 1, 4200.0, 5000.0, 123.0))
            ' Later passes add the gap to the earlier value: 800 + (5000 − 4650) = 1150.
            Assert.Equal(1150.0, Wywolaj(f, "PrzeliczWartosciDodatku", 2, 4650.0, 5000.0, 800.0))
        End Using
    End Sub

    <Fact>
    Public Sub Blad_SQL_w_pomocnikach_tabel()
        Using Otworz()
            Komunikaty.Clear()
            ' An unknown column type returns −1 and shows a LightCoral message naming that type.
            Assert.Equal(-1, Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", "CDN_Firma", "JK_KiP3", "JK_KiP3_Nowa", "[typ_ktorego_nie_ma]", True, ""))
            Assert.Contains(Komunikaty, Function(k) k.StartsWith("LightCoral") AndAlso k.Contains("typ_ktorego_nie_ma"))
            Komunikaty.Clear()
            ' Selecting from a missing table gives an empty table and, with these arguments, no
            ' message.
            Assert.Equal(0, Module_JK_Tabele.Tabela_Select("x", "tabela_ktorej_nie_ma", "", "", False, 0).Rows.Count)
            Assert.Empty(Komunikaty)
            ' A column that already exists returns 0.
            Assert.Equal(0, Module_JK_Tabele.Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", "CDN_Firma", "JK_KiP3", "JK_KiP3_Pracownik", "[nvarchar](250)", False, ""))
        End Using
    End Sub
End Class
