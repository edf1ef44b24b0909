Imports JK_Import_KiP3
Imports JK_Bibliotekax_4

''' <summary>One test for each job of Form1, through the library and the stand-ins as the program joins them.</summary>
Public Class Form1Testy
    ''' <summary>
    ''' Registry key holding the semicolon-separated add-on names; the same text is the Tag of the
    ''' matching field in the options window, so one constant finds the field and restores the
    ''' setting.
    ''' </summary>
    Private Const Lista_Dodatkow As String = "Lista dodatków do wyświetlenia rozdzielona średnikiem"

    ''' <summary>
    ''' Starting Form1 against CDN_Firma must leave the table, the update marker, the default
    ''' settings, both lists and the grid in place before the user acts.
    ''' </summary>
    <Fact>
    Public Sub Start_tworzy_JK_KiP3_zapisuje_ustawienia_i_pokazuje_wyplaty_pierwszej_listy()
        Using f = Otworz()
            ' JK_KiP3 in CDN_Firma must exist with six columns; the lower-case name match ignores
            ' how the table name is cased.
            Assert.Equal(6, CInt(Sql("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE LOWER(TABLE_NAME) = 'jk_kip3'")))
            ' The update marker key carries both the database name and the assembly version, so
            ' each database and each build get their own "Tak" once the table is created.
            Assert.Equal("Tak", JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("Aktualizacje tabel", "Aktualizacja tabeli JK_KiP3 [CDN_Firma] " & GetType(Form1).Assembly.GetName.Version.ToString, ""))
            Assert.Equal("Akronim", JK_Rejestry.Rejestr_Odczytaj("W pliku pole Pracownik zawiera", False))
            ' The tolerance is kept in groszy; 5 means a pay may differ from its target by up to
            ' 0.05.
            Assert.Equal("5", JK_Rejestry.Rejestr_Odczytaj("Dopuszczalna odchyłka Do wypłaty od Celu wypłaty (w groszach)", False))
            ' The payroll lists appear as "number [date]", newest first.
            Assert.Equal({"EL/2026/11 [2026-11-30]", "EL/2026/10 [2026-10-31]"}, Kontrolka(Of ComboBox)(f, "ComboBox_ListyPlac").Items.Cast(Of DataRowView).Select(Function(r) r("NumerPelny")))
            Assert.Equal({"[DEL] Delegacja", "[PREM] Premia uznaniowa"}, Kontrolka(Of ComboBox)(f, "ComboBox_Dodatek").Items.Cast(Of DataRowView).Select(Function(r) r("Dodatek")))
            ' OrderBy makes the check ignore the grid's sort order; only the set of three
            ' employees counts.
            Assert.Equal({"A001", "A002", "A003"}, Kontrolka(Of DataGridView)(f, "DGV").Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("PRI_Kod").Value).OrderBy(Function(k) k))
            ' The start-up reminder is read from the message log that the helper timer fills; its
            ' "LightSkyBlue" prefix is the window's back colour.
            Assert.Contains(Komunikaty, Function(k) k.StartsWith("LightSkyBlue") AndAlso k.Contains("Pamietaj!!!"))
        End Using
    End Sub

    <Fact>
    Public Sub Opcje_zmienione_czyta_nastepny_Form1()
        ' Try/Finally puts the add-on list back even if an assert fails, because the setting lives
        ' in the registry and would leak into later tests.
        Try
            Using f = Otworz()
                f.SS_Gorny.Items.OfType(Of ToolStripButton).First(Function(b) b.Text = "Opcje").PerformClick()
                ' Only controls with a Tag are setting fields; there are seven, two of them combo
                ' boxes.
                Dim pPola = Wszystkie(f._Form_Opcje).Where(Function(c) c.Tag IsNot Nothing).ToList
                Assert.Equal(7, pPola.Count)
                Assert.Equal(2, pPola.OfType(Of ComboBox).Count)
                ' Narrowing the list to one name must show up only in a newly opened Form1, which
                ' reads the setting at start.
                pPola.First(Function(c) c.Tag = Lista_Dodatkow).Text = "Premia uznaniowa"
                Wszystkie(f._Form_Opcje).OfType(Of Button).First(Function(b) b.Text = "Zapisz").PerformClick()
            End Using
            Using f = Otworz()
                Assert.Equal(1, Kontrolka(Of ComboBox)(f, "ComboBox_Dodatek").Items.Count)
                Assert.Equal("[PREM] Premia uznaniowa", Kontrolka(Of ComboBox)(f, "ComboBox_Dodatek").Text)
            End Using
        Finally
            ' The restored list names four add-ons, yet the first test expects just two, so names
            ' with no matching add-on are not shown.
            JK_Rejestry.Rejestr_ZapiszPath("", Lista_Dodatkow, "Premia uznaniowa;Delegacja;Dyżur;Premia_za_dyspozycyjność", False)
        End Try
    End Sub

    <Fact>
    Public Sub Odswiez_wczytuje_listy_na_nowo_i_zostawia_wybrane()
        Using f = Otworz()
            ' Index 1 picks the older list (EL/2026/10) and the second add-on before the new list
            ' is added.
            Kontrolka(Of ComboBox)(f, "ComboBox_ListyPlac").SelectedIndex = 1
            Kontrolka(Of ComboBox)(f, "ComboBox_Dodatek").SelectedIndex = 1
            Try
                ' Inserting the newest list puts it first in the combo box, so index 1 would now
                ' point at EL/2026/11; still seeing EL/2026/10 proves the selection is kept by
                ' value, not by position.
                Sql("INSERT INTO CDN.ListyPlac VALUES (9, 'EL/2026/12', '2026-12-31', 0, 2026, 12, 0)")
                f.Button_OdswiezLP.PerformClick()
                Assert.Equal(3, Kontrolka(Of ComboBox)(f, "ComboBox_ListyPlac").Items.Count)
                Assert.Equal("EL/2026/10 [2026-10-31]", Kontrolka(Of ComboBox)(f, "ComboBox_ListyPlac").Text)
                Assert.Equal("[PREM] Premia uznaniowa", Kontrolka(Of ComboBox)(f, "ComboBox_Dodatek").Text)
                ' On the older list only A001 has a pay, so the grid shows that one row.
                Assert.Equal({"A001"}, Kontrolka(Of DataGridView)(f, "DGV").Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("PRI_Kod").Value))
            Finally
                ' The inserted list is removed even on failure, since other tests count exactly
                ' two lists.
                Sql("DELETE FROM CDN.ListyPlac WHERE LPL_LplId = 9")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Wybor_listy_i_dodatku_wczytuje_wyplaty_i_kolumny_dodatku()
        Using f = Otworz()
            ' Index 1 is "[PREM] Premia uznaniowa"; on the first list A001's pay carries 500 of
            ' that add-on.
            Kontrolka(Of ComboBox)(f, "ComboBox_Dodatek").SelectedIndex = 1
            Assert.Equal(500D, CDec(Wiersz(f, "A001").Cells("WPE_Wartosc").Value))
            Assert.Equal("Premia uznaniowa", Wiersz(f, "A001").Cells("WPE_Nazwa").Value)
            ' After switching to the older list, the grid holds A001's pay 4 with no add-on
            ' element, shown as "Brak dodatku".
            Kontrolka(Of ComboBox)(f, "ComboBox_ListyPlac").SelectedIndex = 1
            Assert.Equal(1, Kontrolka(Of DataGridView)(f, "DGV").Rows.Count)
            Assert.Equal(4, CInt(Wiersz(f, "A001").Cells("WPL_WplId").Value))
            Assert.Equal("Brak dodatku", Wiersz(f, "A001").Cells("WPE_Nazwa").Value)
        End Using
    End Sub

    <Fact>
    Public Sub Wczytaj_plik_zapisuje_kwoty_w_JK_KiP3_i_pokazuje_je()
        Using f = Otworz()
            ' The helper timer types this path into the file dialog when the button opens it.
            Plik = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dodatki.xlsx")
            f.Button_WczytajPlik.PerformClick()
            Assert.Equal(4500.5D, CDec(Wiersz(f, "A001").Cells("JK_KiP3_Kwota").Value))
            Assert.Equal(3200D, CDec(Wiersz(f, "A002").Cells("JK_KiP3_Kwota").Value))
            ' An employee with no row in the workbook gets a text in place of a name.
            Assert.Equal("Brak pracownika w pliku lub NIE wczytany plik!", Wiersz(f, "A003").Cells("JK_KiP3_Pracownik").Value)
            Assert.True(f.Button_Zapisz.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Reading targets from employee attributes fills the same amounts as the workbook; A003 has
    ''' none and gets 0, and the button counts two documents.
    ''' </summary>
    <Fact>
    Public Sub Wczytaj_z_atrybutu_zapisuje_cele_z_atrybutow()
        Using f = Otworz()
            f.Button_WczytajAtrybut.PerformClick()
            Assert.Equal(4500.5D, CDec(Wiersz(f, "A001").Cells("JK_KiP3_Kwota").Value))
            Assert.Equal(3200D, CDec(Wiersz(f, "A002").Cells("JK_KiP3_Kwota").Value))
            Assert.Equal(0D, CDec(Wiersz(f, "A003").Cells("JK_KiP3_Kwota").Value))
            Assert.Equal("Rozpocznij import, liczba dokumentów: 2", f.Button_Zapisz.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Przeliczanie_podnosi_dodatek_az_netto_osiagnie_cel()
        ' A target of 3410,75 (decimal comma) for employee 2 makes the add-on on a pay without one
        ' be created rather than only raised.
        Sql("UPDATE CDN.OAtrybuty SET OAT_Wartosc = '3410,75' WHERE OAT_PraId = 2")
        Try
            Using f = Otworz()
                Kontrolka(Of ComboBox)(f, "ComboBox_Dodatek").SelectedIndex = 1
                f.Button_WczytajAtrybut.PerformClick()
                ' In demo mode Zapisz must change no pay and no element, so the sums of both
                ' tables are compared before and after.
                Dim pPrzed As String = Sql("SELECT SUM(WPL_Wartosc) FROM CDN.Wyplaty") & "/" & Sql("SELECT SUM(WPE_Wartosc) FROM CDN.WypElementy")
                f.Button_Zapisz.PerformClick()
                Assert.Equal(pPrzed, Sql("SELECT SUM(WPL_Wartosc) FROM CDN.Wyplaty") & "/" & Sql("SELECT SUM(WPE_Wartosc) FROM CDN.WypElementy"))

                ' With demo mode off the same click writes the pays.
                Module_JK_Licencja._Czy_Wersja_Demo = False
                f.Button_Zapisz.PerformClick()
                Assert.Equal(4500.5D, CDec(Sql("SELECT WPL_Wartosc FROM CDN.Wyplaty WHERE WPL_WplId = 1")))
                ' Pay 1 goes from 4000 to 4500.5, so its element of type 52 rises from 500 by
                ' 500.5 to 1000.5.
                Assert.Equal(1000.5D, CDec(Sql("SELECT WPE_Wartosc FROM CDN.WypElementy WHERE WPE_WplId = 1 AND WPE_TwpId = 52")))
                Assert.Equal(3410.75D, CDec(Sql("SELECT WPL_Wartosc FROM CDN.Wyplaty WHERE WPL_WplId = 2")))
                ' Pay 2 had no such element; one is created at 3410.75 − 3200 = 210.75.
                Assert.Equal(210.75D, CDec(Sql("SELECT WPE_Wartosc FROM CDN.WypElementy WHERE WPE_WplId = 2 AND WPE_TwpId = 52")))
                ' Pay 3 keeps 3900 because its target is 0, and a gray status line records the
                ' skip.
                Assert.Equal(3900D, CDec(Sql("SELECT WPL_Wartosc FROM CDN.Wyplaty WHERE WPL_WplId = 3")))
                Assert.Equal(4500.5D, CDec(Wiersz(f, "A001").Cells("WPL_Wartosc").Value))
                Dim pStatusy = CType(Application.OpenForms("Form_Status").Controls(0), ListView).Items.Cast(Of ListViewItem)
                Assert.Contains(pStatusy, Function(s) s.ForeColor = Color.Orange AndAlso s.Text = "Dodaję dodatek: [PREM] Premia uznaniowa.")
                Assert.Contains(pStatusy, Function(s) s.ForeColor = Color.Gray AndAlso s.Text = "Pomijam wypłatę (Wiśniewski Piotr) ponieważ cel wypłaty jest równy 0.")
            End Using
        Finally
            ' Demo mode is switched back on and every row changed above is reset to its starting
            ' value, so the other tests see the same data.
            Module_JK_Licencja._Czy_Wersja_Demo = True
            Sql("UPDATE CDN.OAtrybuty SET OAT_Wartosc = '3200' WHERE OAT_PraId = 2; UPDATE CDN.Wyplaty SET WPL_Wartosc = 4000 WHERE WPL_WplId = 1; UPDATE CDN.Wyplaty SET WPL_Wartosc = 3200 WHERE WPL_WplId = 2; " &
                "UPDATE CDN.WypElementy SET WPE_Wartosc = 500 WHERE WPE_WplId = 1 AND WPE_TwpId = 52; DELETE FROM CDN.WypElementy WHERE WPE_WplId = 2 AND WPE_TwpId = 52")
        End Try
    End Sub

    <Fact>
    Public Sub Wybor_firmy_laczy_z_jej_baza_tworzy_JK_KiP3_i_wczytuje_jej_listy()
        ' The extra list goes into the second company's database, so after the switch three lists
        ' appear there.
        Sql("INSERT INTO CDN.ListyPlac VALUES (9, 'EL/2026/12', '2026-12-31', 0, 2026, 12, 0)", "CDN_Filia")
        Try
            Using f = Otworz()
                ' The licence version is set to 2 before the company is switched, and the Finally
                ' block sets it back to 1.
                Module_JK_Licencja._Licencja_WersjaNr = 2
                ' Choosing the item switches the shared connection, creates JK_KiP3 in that
                ' database and reloads its lists, newest first.
                f.TSCB_Wielofirmowosc.SelectedItem = f.TSCB_Wielofirmowosc.Items.Cast(Of JK_Module_Optima.JK_Pozycja_Listy).First(Function(p) p.value = "CDN_Filia")
                Assert.Equal("CDN_Filia", Module_JK_Tabele.Connection_Baza.Database)
                Assert.Equal(6, CInt(Sql("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE LOWER(TABLE_NAME) = 'jk_kip3'", "CDN_Filia")))
                Assert.Equal("EL/2026/12 [2026-12-31]", Kontrolka(Of ComboBox)(f, "ComboBox_ListyPlac").Text)
                Assert.Equal(3, Kontrolka(Of ComboBox)(f, "ComboBox_ListyPlac").Items.Count)
            End Using
        Finally
            Module_JK_Licencja._Licencja_WersjaNr = 1
            ' Dropping the table and setting the marker for CDN_Filia back to "Nie" makes the next
            ' run create the table again.
            Sql("DELETE FROM CDN.ListyPlac WHERE LPL_LplId = 9; DROP TABLE IF EXISTS dbo.JK_KiP3", "CDN_Filia")
            JK_Rejestry.Rejestr_ZapiszPath("Aktualizacje tabel", "Aktualizacja tabeli JK_KiP3 [CDN_Filia] " & GetType(Form1).Assembly.GetName.Version.ToString, "Nie", False)
        End Try
    End Sub
End Class
