' Lets a user set a target net payout for each employee on a chosen Optima payroll list, then
' raises one chosen allowance element until each payout reaches its target. Targets come either
' from an Excel sheet or from an employee attribute. They are staged in the JK_KiP3 table, stamped
' with a per-load GUID and the Windows user name. Form1_Load reads settings, fills the two combo
' boxes and builds a grid query that left-joins the staged targets to payroll rows. Combo changes
' rebuild the WHERE clause and the allowance subqueries, and Button_Zapisz_Click walks the grid
' rows, opening one Optima session per employee. The _load and odswiezanie flags keep selection
' handlers idle while the form is built or the combos are rebound.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.module_jk_progres
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports CDNBase
Imports CDNWypb


Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta


    ''' <summary>
    ''' Shadows the base form's member of the same name; made visible around the recalculation and
    ''' hidden again after the file import.
    ''' </summary>
    Public Shadows JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Column definitions shared with JKDGV; Wczytaj_Wyplaty later rewrites the select text of two
    ''' of them when the allowance choice changes.
    ''' </summary>
    Dim pKolumny As New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class
    ''' <summary>
    ''' Created only at the end of Form1_Load, so it is Nothing before then; wczytaj_listy_plac
    ''' checks for that before refreshing.
    ''' </summary>
    Public JKDGV As JK_Bibliotekax_4.JKDGV_Class
    ''' <summary>
    ''' True until Form1_Load finishes; combo handlers, Wczytaj_Wyplaty and the company handler
    ''' return early while it is set, because the grid and its WHERE clause are not built yet.
    ''' </summary>
    Private _load As Boolean = True

    ''' <summary>
    ''' WHERE text for CDN.ListyPlac taken from settings and passed unchanged to Tabela_Select, so
    ''' it must be valid SQL.
    ''' </summary>
    Private Filtr_SQL_ListPlac As String = ""
    ''' <summary>
    ''' Holds the semicolon list from settings until Form1_Load turns it into a quoted SQL IN list.
    ''' </summary>
    Private Lista_Dodatkow As String = ""
    ''' <summary>
    ''' Name of the CDN.TypWyplata column the allowance list is matched against: TWP_NazwaPelna or
    ''' TWP_Skrot.
    ''' </summary>
    Private Szukaj_Dodatkow_Po As String = ""
    ''' <summary>
    ''' Which employee field the imported Pracownik text holds; it chooses both the JK_KiP3 join in
    ''' Form1_Load and the key built in Button_WczytajAtrybut_Click, with anything other than the
    ''' two name orders falling back to the employee code.
    ''' </summary>
    Private OdszukajPracownikaPo As String = ""
    Private ArkuszDodatkow As String = ""
    ''' <summary>
    ''' Tolerance in grosze; every comparison divides it by 100, so the default 5 becomes 0.05 in
    ''' currency.
    ''' </summary>
    Private DopuszczalnaOdchylka As Integer = 0
    ''' <summary>
    ''' Set once per form load; stamped on every staged row this load inserts and used by the
    ''' deletes and the grid filter.
    ''' </summary>
    Private AppGuidKey As String = ""
    ''' <summary>
    ''' Grid WHERE clause, first built in Form1_Load and rebuilt from scratch by ustaw_Where.
    ''' </summary>
    Private pWhere As String = ""

    ''' <summary>
    ''' Registers settings with their defaults, prepares the database connection and ensures the
    ''' staging table before the form loads; failure at either step ends the process.
    ''' </summary>
    Sub New()
        MyBase.New()

        InitializeComponent()

        ' The label text doubles as the key read back by Rejestr_Odczytaj in Form1_Load, so
        ' renaming it here needs the same change there.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Lista dodatków do wyświetlenia rozdzielona średnikiem", "Premia uznaniowa;Delegacja;Dyżur;Premia_za_dyspozycyjność", _
                             "Ustawienia KiP")

        ' Combo-type setting; Form1_Load maps 'Nazwy' to TWP_NazwaPelna and any other choice to
        ' TWP_Skrot.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Szukaj w liście dodatków wg:", "Nazwy", "Ustawienia KiP", _
                            JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ctcbx, _
                            New String() {"Nazwy", "Skrótu"})

        ' Default filter hides closed lists: LPL_Zamknieta = 1 is excluded, while NULL counts as
        ' open.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Filtr SQL (where) ograniczający wyświetlanie list płac (tabela ListyPlac)", " LPL_Zamknieta <> 1 or LPL_Zamknieta is null ", _
                            "Ustawienia KiP")

        ' The choices must match the Case labels in Form1_Load and Button_WczytajAtrybut_Click
        ' exactly; 'Akronim' is handled by their Case Else.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("W pliku pole Pracownik zawiera", "Akronim", _
                        "Ustawienia KiP", _
                            JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ctcbx, _
                            New String() {"Akronim", "Nazwisko i imię", "Imię i nazwisko"})

        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa arkusza do importu", "Dodatki", _
                           "Ustawienia KiP")
        ' Names the employee attribute that Button_WczytajAtrybut_Click reads as the target.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Nazwa atrybutu z oczekiwaną wypłatą netto", "Oczekiwana wypłata netto", _
                      "Ustawienia KiP")

        ' Stored as text; Form1_Load converts it to Integer, so a non-numeric value throws there.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Dopuszczalna odchyłka Do wypłaty od Celu wypłaty (w groszach)", "5", _
                       "Ustawienia KiP")

        JK_Module1._Bledy_Do_Logu = True
        ' Attached here instead of through Handles; the handler switches the shared connection to
        ' the selected company database.
        AddHandler TSCB_Wielofirmowosc.SelectedIndexChanged, AddressOf TSCB_Wielofirmowosc_SelectedIndexChanged

        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)

        ' End stops the whole application, not only this form, when Tag is False after connection
        ' setup.
        If Me.Tag = False Then
            End
        End If


        ' The grid query joins JK_KiP3, so the process also ends when the table cannot be ensured.
        If Sprawdz_Tabele_KiP3() = False Then
            End
        End If

    End Sub
    ''' <summary>
    ''' Ensures dbo.JK_KiP3 and its columns once per database and application version, purges staged
    ''' rows older than three days and closes the update window. Returns True on success; any step
    ''' returning -1 leaves through Exit Function, which yields the default False.
    ''' </summary>
    Function Sprawdz_Tabele_KiP3() As Boolean
        Dim pDB As String = ""
        ' Keeps the connection string from 'Initial Catalog=' onward: 'Data Source=S;Initial
        ' Catalog=FIRMA;User Id=u' gives 'Initial Catalog=FIRMA;User Id=u'; removing the prefix
        ' and keeping the text before the first semicolon then leaves 'FIRMA'.
        pDB = Mid(Module_JK_Tabele.Connection_Baza.ConnectionString, InStr(Module_JK_Tabele.Connection_Baza.ConnectionString, "Initial Catalog=", CompareMethod.Binary))
        pDB = pDB.Replace("Initial Catalog=", "")
        pDB = pDB.Split(";")(0)

        ' Registry flag keyed by database name and application version, created as 'Nie' when
        ' missing; the schema work runs only while it reads NIE, so a new version or another
        ' database repeats it once.
        If CStr(JK_Bibliotekax_4.JK_Rejestry.Rejestr_OdczytajPath_DopiszJakNieMa("Aktualizacje tabel", "Aktualizacja tabeli JK_KiP3 [" & pDB & "] " & My.Application.Info.Version.ToString, "Nie")).Trim.ToUpper = "NIE" Then
            JK_Form_Aktualizacja_Tabel_Module.JK_Form_Aktualizacja_Tabel_AddInfo("Aktualizacja tabeli JK_KiP3...", False)

            ' Each call adds the table or column only if missing; -1 means failure and returns
            ' before the flag is set, so the next start retries.
            If Tabela_Dodaj_Jak_Nie_Ma("dbo", pDB, "JK_KiP3", "JK_KiP3_ID") = -1 Then
                Exit Function
            End If

            ' Lets the update window repaint between schema steps.
            Application.DoEvents()

            If -1 = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pDB, "JK_KiP3", "JK_KiP3_Pracownik", "[nvarchar](250)", False, "''") Then
                Exit Function
            End If
            Application.DoEvents()

            If -1 = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pDB, "JK_KiP3", "JK_KiP3_Kwota", "[decimal](18,2)", False, "''") Then
                Exit Function
            End If
            Application.DoEvents()

            If -1 = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pDB, "JK_KiP3", "JK_KiP3_Guid", "[nvarchar](250)", False, "''") Then
                Exit Function
            End If
            Application.DoEvents()

            If -1 = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pDB, "JK_KiP3", "JK_KiP3_Stanowisko", "[nvarchar](250)", False, "''") Then
                Exit Function
            End If
            Application.DoEvents()

            ' The insert-time default is what the three-day purge below compares against.
            If -1 = Tabela_Kolumna_Zmien_Dodaj_Jak_Nie_Ma("dbo", pDB, "JK_KiP3", "JK_KiP3_TS", "[datetime]", False, "getdate()") Then
                Exit Function
            End If
            Application.DoEvents()

            JK_Form_Aktualizacja_Tabel_Module.JK_Form_Aktualizacja_Tabel_AddInfo("Zakończono aktualizację tabeli JK_KiP3.", False)

            ' Marks the update as done, so later calls from Form1_Load or a company switch go
            ' straight to the purge.
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_ZapiszPath("Aktualizacje tabel", "Aktualizacja tabeli JK_KiP3 [" & pDB & "] " & My.Application.Info.Version.ToString, "Tak", False)
        End If

        ' Runs on every call: getdate() - 3 is three days earlier, so staged rows of any owner
        ' older than that are removed.
        Tabela_WykonajPolecenie("delete from dbo.JK_KiP3 where JK_KiP3_TS < getdate() - 3", False, 0)


        ' The update window may not exist when the flag was already set, hence the Nothing check.
        If IsNothing(JK_Form_Aktualizacja_Tabel_Module.JK_Form_Aktualizacja_Tabel_Form) = False Then JK_Form_Aktualizacja_Tabel_Module.JK_Form_Aktualizacja_Tabel_Form.Close()

        Return True

    End Function
    ''' <summary>
    ''' Reads settings, builds the allowance IN list, fills the combos, defines the grid columns and
    ''' joins, clears this user's earlier staged rows and creates the grid. _load is cleared only at
    ''' the end, so selection events raised while binding the combos do nothing.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        _Czy_Wersja_Demo = _Czy_Wersja_Demo

        JK_OPT_Wielofirmowosc(Me, True)

        Application.DoEvents()
        ' A fresh key per load; rows stamped by an earlier load no longer match it.
        AppGuidKey = Guid.NewGuid.ToString
        OdszukajPracownikaPo = CStr(JK_Rejestry.Rejestr_Odczytaj("W pliku pole Pracownik zawiera", False)).Trim
        ArkuszDodatkow = CStr(JK_Rejestry.Rejestr_Odczytaj("Nazwa arkusza do importu", False)).Trim
        ' Implicit String-to-Integer conversion; the value stays in grosze here.
        DopuszczalnaOdchylka = CStr(JK_Rejestry.Rejestr_Odczytaj("Dopuszczalna odchyłka Do wypłaty od Celu wypłaty (w groszach)", False)).Trim
        Filtr_SQL_ListPlac = CStr(JK_Rejestry.Rejestr_Odczytaj("Filtr SQL (where) ograniczający wyświetlanie list płac (tabela ListyPlac)", False)).Trim
        Lista_Dodatkow = CStr(JK_Rejestry.Rejestr_Odczytaj("Lista dodatków do wyświetlenia rozdzielona średnikiem", False)).Trim
        ' Case-insensitive test: only 'Nazwy' selects the full-name column, and every other value
        ' selects the short code.
        Szukaj_Dodatkow_Po = IIf(CStr(JK_Rejestry.Rejestr_Odczytaj("Szukaj w liście dodatków wg:", False)).Trim.ToUpper = "Nazwy".ToUpper, "TWP_NazwaPelna", "TWP_Skrot")

        Dim pSql As String = ""

        ' Quotes each item and adds a comma after it: 'Premia uznaniowa;Delegacja' becomes 'Premia
        ' uznaniowa','Delegacja',
        For Each pItem As String In Lista_Dodatkow.Split(";")
            pSql &= "'" & pItem & "',"
        Next
        ' A closing filler item absorbs the trailing comma, so the IN list stays valid even when
        ' the setting is empty.
        pSql &= "'xxxxxxxxxxxxxxxxxx'"

        Lista_Dodatkow = pSql


        ' Second call after the constructor's; with the flag now set it only purges old rows, and
        ' on False the form stays without a grid.
        If Me.Sprawdz_Tabele_KiP3 = False Then
            Exit Sub
        End If

        ' Fills both combos while JKDGV is still Nothing, so their first selections are what the
        ' WHERE clause and subqueries below use.
        wczytaj_listy_plac()
        '--Konfigurujemy kolumny DGV


        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                        .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, .DGV_ColumnHeaderText = "Nazwisko i imię", .DGV_Display_Format = "", _
                        .DGV_DomyslnieWidoczna = False, _
                        .DGV_TylkoDoOdczytu = True, _
                        .DGV_ToolTipText = "", _
                        .DGV_WrapMode = True, .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                        .SQL_DataColumn_Select = "select (CDN.Pracidx.PRI_Nazwisko + ' ' +  CDN.Pracidx.PRI_Imie1 )", _
                        .SQL_DataColumn_Alias = "Nazwisko"})

        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, .DGV_ColumnHeaderText = "Lista płac", .DGV_Display_Format = "", _
                            .DGV_DomyslnieWidoczna = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "LPL_NumerPelny", _
                            .SQL_DataColumn_Alias = "LPL_NumerPelny"})

        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "Akronim", _
                            .DGV_DomyslnieWidoczna = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "PRI_Kod", _
                            .SQL_DataColumn_Alias = "PRI_Kod"})


        ' The current payout, compared with the target in the recalculation and in the row
        ' colouring.
        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight, _
                            .DGV_ColumnHeaderText = "Do wypłaty", _
                            .DGV_DomyslnieWidoczna = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Display_Format = "# ### ##0.00", _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "WPL_Wartosc", _
                            .SQL_DataColumn_Alias = "WPL_Wartosc"})

        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight, _
                            .DGV_ColumnHeaderText = "Brutto", _
                            .DGV_DomyslnieWidoczna = False, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Display_Format = "# ### ##0.00", _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "WPL_Brutto", _
                            .SQL_DataColumn_Alias = "WPL_Brutto"})


        ' Sums the element values of one allowance type for each employee and payout; the type id
        ' written here is replaced by the selected allowance once the grid exists.
        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight, _
                            .DGV_ColumnHeaderText = "Wartość dodatku", _
                            .DGV_DomyslnieWidoczna = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Display_Format = "# ### ##0.00", _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "ISNULL ((SELECT SUM(WPE_Wartosc) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = 52)), 0)", _
                            .SQL_DataColumn_Alias = "WPE_Wartosc"})


        ' First matching element name, or 'Brak dodatku' when the payout has none; DGV_RowPrePaint
        ' looks for that exact text.
        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                           .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                           .DGV_ColumnHeaderText = "Dodatek", _
                           .DGV_DomyslnieWidoczna = True, _
                           .DGV_TylkoDoOdczytu = True, _
                           .DGV_ToolTipText = "", _
                           .DGV_WrapMode = True, _
                           .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                           .SQL_DataColumn_Select = "ISNULL ((SELECT TOP (1) WPE_Nazwa FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = 52)), 'Brak dodatku')", _
                           .SQL_DataColumn_Alias = "WPE_Nazwa"})


        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                             .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                             .DGV_ColumnHeaderText = "PRI_Typ", _
                             .DGV_DomyslnieWidoczna = False, _
                             .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                             .DGV_TylkoDoOdczytu = True, _
                             .DGV_ToolTipText = "", _
                             .DGV_WrapMode = True, _
                             .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                             .SQL_DataColumn_Select = "PRI_Typ", _
                             .SQL_DataColumn_Alias = "PRI_Typ"})


        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "WPL_LplId", _
                            .DGV_DomyslnieWidoczna = False, _
                            .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "WPL_LplId", _
                            .SQL_DataColumn_Alias = "WPL_LplId"})


        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "Archiwalna", _
                            .DGV_DomyslnieWidoczna = False, _
                            .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "WPL_Archiwalna", _
                            .SQL_DataColumn_Alias = "WPL_Archiwalna"})


        ' Hidden helper column; Button_Zapisz_Click reads WPL_PraId by name to find the employee
        ' in Optima.
        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "WPL_PraId", _
                            .DGV_DomyslnieWidoczna = False, _
                            .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "WPL_PraId", _
                            .SQL_DataColumn_Alias = "WPL_PraId"})


        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "PRA_PraId", _
                            .DGV_DomyslnieWidoczna = False, _
                            .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "PRA_PraId", _
                            .SQL_DataColumn_Alias = "PRA_PraId"})

        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "WPL_WplId", _
                            .DGV_DomyslnieWidoczna = False, _
                            .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "WPL_WplId", _
                            .SQL_DataColumn_Alias = "WPL_WplId"})

        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "Lista zamknięta", _
                            .DGV_DomyslnieWidoczna = False, _
                            .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "WPL_Zamknieta", _
                            .SQL_DataColumn_Alias = "WPL_Zamknieta"})

        ' The only editable column: the target payout, 0 when no staged row matched.
        ' Button_Zapisz_Click reads its cell value as the goal, and the NumericUpDown limits it to
        ' ±999999 with two decimals.
        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleRight, _
                            .DGV_ColumnHeaderText = "Oczekiwana kwota do wypłaty", _
                            .DGV_DomyslnieWidoczna = True, _
                            .DGV_TylkoDoOdczytu = False, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Display_Format = "# ### ##0.00", _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.NumericUpDown, _
                            ._NumericUpDown_DecimalPlaces = 2, _
                            ._NumericUpDown_Minimum = -999999, ._NumericUpDown_Maximum = 999999, _
                            .SQL_DataColumn_Select = "isnull(JK_KiP3_Kwota,0)", _
                            .SQL_DataColumn_Alias = "JK_KiP3_Kwota"})

        ' Payroll rows without a staged target get this placeholder, which DGV_RowPrePaint
        ' compares against to highlight them.
        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "Pracownik odczytany z pliku", _
                            .DGV_DomyslnieWidoczna = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "isnull(JK_KiP3_Pracownik,'Brak pracownika w pliku lub NIE wczytany plik!')", _
                            .SQL_DataColumn_Alias = "JK_KiP3_Pracownik"})

        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                            .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                            .DGV_ColumnHeaderText = "JK_KiP3_Guid", _
                            .DGV_DomyslnieWidoczna = False, _
                            .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                            .DGV_TylkoDoOdczytu = True, _
                            .DGV_ToolTipText = "", _
                            .DGV_WrapMode = True, _
                            .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                            .SQL_DataColumn_Select = "JK_KiP3_Guid", _
                            .SQL_DataColumn_Alias = "JK_KiP3_Guid"})

        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                           .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                           .DGV_ColumnHeaderText = "JK_KiP3_TS", _
                           .DGV_DomyslnieWidoczna = False, _
                           .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                           .DGV_TylkoDoOdczytu = True, _
                           .DGV_ToolTipText = "", _
                           .DGV_WrapMode = True, _
                           .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                           .SQL_DataColumn_Select = "JK_KiP3_TS", _
                           .SQL_DataColumn_Alias = "JK_KiP3_TS"})

        pKolumny.AddNew(New JK_Bibliotekax_4.JKDGV_Class.Kolumny_Class.Kolumna_Class() With { _
                           .DGV_CellAlignment = DataGridViewContentAlignment.MiddleLeft, _
                           .DGV_ColumnHeaderText = "JK_KiP3_Stanowisko", _
                           .DGV_DomyslnieWidoczna = False, _
                           .DGV_Zablokuj_Pokazanie_Kolumny = True, _
                           .DGV_TylkoDoOdczytu = True, _
                           .DGV_ToolTipText = "", _
                           .DGV_WrapMode = True, _
                           .DGV_Typ_Kolumny = JK_Bibliotekax_4.JKDGV_Class.DGV_Typ_Kolumny_Enum.ColumnText, _
                           .SQL_DataColumn_Select = "JK_KiP3_Stanowisko", _
                           .SQL_DataColumn_Alias = "JK_KiP3_Stanowisko"})

        ' Payouts joined to the employee records and their payroll list; the staged targets are a
        ' LEFT join, so employees without a target still appear with 0.
        Dim pSQL_from As String = ""

        pSQL_from = " CDN.Wyplaty  "
        pSQL_from &= " INNER JOIN CDN.PracKod ON CDN.Wyplaty.WPL_PraId = CDN.PracKod.PRA_PraId  "
        pSQL_from &= " INNER JOIN CDN.Pracidx ON CDN.PracKod.PRA_PraId = CDN.Pracidx.PRI_PraId  "
        pSQL_from &= " INNER JOIN CDN.ListyPlac ON CDN.Wyplaty.WPL_LplId = CDN.ListyPlac.LPL_LplId  "
        ' The join key must hold the same text as the imported Pracownik value: surname and first
        ' name or first name and surname joined by one space, or else the employee code.
        Select Case OdszukajPracownikaPo
            Case "Nazwisko i imię"
                pSQL_from &= " LEFT OUTER JOIN JK_KiP3 ON CDN.Pracidx.PRI_Nazwisko + ' ' + CDN.Pracidx.PRI_Imie1  = JK_KiP3.JK_KiP3_Pracownik"
            Case "Imię i nazwisko"
                pSQL_from &= " LEFT OUTER JOIN JK_KiP3 ON CDN.Pracidx.PRI_Imie1 + ' ' + CDN.Pracidx.PRI_Nazwisko  = JK_KiP3.JK_KiP3_Pracownik"
            Case Else
                pSQL_from &= " LEFT OUTER JOIN JK_KiP3 ON CDN.Pracidx.PRI_Kod = JK_KiP3.JK_KiP3_Pracownik"
        End Select


        ' Removes rows left by this Windows user or this load before anything is shown, so a new
        ' session starts with no targets of its own; other users' rows stay.
        Tabela_WykonajPolecenie("delete from dbo.JK_KiP3 where JK_KiP3_Guid = '" & AppGuidKey & "' or  JK_KiP3_Stanowisko = '" & My.User.Name.Replace("'", "''") & "' ")

        ' Uses -1 in place of a list id when nothing is selected, so the SQL stays well-formed.
        pWhere &= " (WPL_LplId = " & IIf(IsNothing(ComboBox_ListyPlac.SelectedValue), -1, ComboBox_ListyPlac.SelectedValue) & ") "
        pWhere &= " AND (WPL_Archiwalna = 0) "
        ' Only open, non-archived payouts of employees with PRI_Typ below 10 are listed.
        pWhere &= " AND (WPL_Zamknieta = 0) "
        pWhere &= " AND (PRI_Typ < 10) "
        ' Keeps payroll rows whose joined staged row is absent, unstamped or stamped by this load;
        ' a row joined to another load's stamp drops out of the result.
        pWhere &= " AND ( JK_KiP3_Guid is null OR JK_KiP3_Guid='' or JK_KiP3_Guid = '" & AppGuidKey & "' ) "

        ' Same rule for the owner: only the current Windows user's rows, with any quote in the
        ' name doubled.
        pWhere &= " AND ( JK_KiP3_Stanowisko is null or JK_KiP3_Stanowisko = '' or JK_KiP3_Stanowisko = '" & My.User.Name.Replace("'", "''") & "') "


        ' The helper controls are created here rather than taken from the form, with grid editing
        ' off and automatic filtering on.
        JKDGV = New JK_Bibliotekax_4.JKDGV_Class(DGV, _
                                                         pKolumny, _
                                                         CheckBox_EditOnGrid:=New CheckBox With {.Name = "CheckBox_EditOnGrid", .Checked = False}, _
                                            CheckBox_NoweFiltrowanie:=New CheckBox With {.Name = "CheckBox_AutoSzukanie", .Checked = True}, _
                                            Button_Odswiez:=New Button With {.Name = "Button_Odswiez"}, _
                                            AutoScroll:=True, _
                                            DataSource_Type:=0, _
                                            DataSource_Select_From:=pSQL_from, _
                                                      DataSource_Where:=pWhere)


        JKDGV.Ukryj_Menu_Tylko_Odczyt_Danych()

        ' Replaces the placeholder type id in both allowance subqueries with the selected
        ' allowance before the first refresh; Wczytaj_Wyplaty repeats this on every combo change.
        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Wartosc", SQL_DataColumn_Select:="ISNULL ((SELECT SUM(WPE_Wartosc) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " & ComboBox_Dodatek.SelectedValue & ")), 0)")
        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Nazwa", SQL_DataColumn_Select:="ISNULL ((SELECT TOP (1) WPE_Nazwa FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " & ComboBox_Dodatek.SelectedValue & ")), 'Brak dodatku')")

        JKDGV.Odswiez_DGV()

        ' Shown on every start: the grid reads the payroll tables only when refreshed, so changes
        ' made meanwhile in Optima appear only after a refresh.
        JK_Komunikat(_Tlo.Blue, _Ikona.czerwone_ostrzezenie, "", "||Pamietaj!!!||aby po każdej zmienie wprowadzonej w bezpośrednio w wypłatach pracowników w Optimie|odświeżyć dane w aplikacji!!!")
        ' From here on, combo changes rebuild the filter and refresh the grid.
        _load = False
    End Sub

    ''' <summary>
    ''' Recalculation run: for each grid row whose non-zero target differs from the payout by more
    ''' than the tolerance, it opens an Optima session, finds or adds the chosen allowance on that
    ''' employee's payout and raises it until the net payout reaches the target. Per-row errors go
    ''' to the status list and the loop moves on; at the end it logs out and reloads the grid.
    ''' </summary>
    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
        ' Demo builds never change payroll data.
        If _Czy_Wersja_Demo Then
            Exit Sub
        End If

        ' Refreshes the grid before the loop reads its cells.
        JKDGV.Odswiez_DGV(True, Nothing, False)
        JK_Progres.Visible = True

        Form_Status_Kasuj_Poprzedne_Statusy()

        ' Logs into Optima; JK_OPT_Login then supplies a new session for each employee. On failure
        ' the run ends with the closing status message.
        If JK_CDN_Logowanie_OPT("KB;PK", TSCB_Wielofirmowosc, New ApplicationClass, JK_OPT_Login, False, Nothing, False) = False Then
            Form_Status_Dodaj_Opis("Zakonczono przeliczanie elementów.", False, "", False, False)
            Exit Sub
        End If

        Try
            ' These first objects are placeholders; each employee iteration replaces them with
            ' objects from its own session.
            Dim pSesja As AdoSession = New AdoSessionClass
            Dim pPoliczPodatki As PoliczPodatki = New PoliczPodatkiClass
            Dim pWyp As Wyplata = New WyplataClass
            Dim pWypElement As New WypElementClass
            Dim pWypSkl As WypSkladnik = New WypSkladnikClass


            Dim pPracownik As CDNPrac.Pracownik
            ' Pass counter handed to PrzeliczWartosciDodatku.
            Dim pPrzebieg As Integer = 1
            For Each oItem As DataGridViewRow In DGV.Rows

                ' Target payout from the editable column; 0 means no target was set.
                Dim pCel As Double = oItem.Cells("JK_KiP3_Kwota").Value

                If pCel <> 0 Then
                    ' Tolerance check in currency: with the default 5 grosze, a target of 3000.00
                    ' against a payout of 2999.97 differs by 0.03, which is not more than 0.05, so
                    ' the row is skipped.
                    If oItem.Cells("JK_KiP3_Kwota").Value <> oItem.Cells("WPL_Wartosc").Value And Math.Abs(oItem.Cells("JK_KiP3_Kwota").Value - oItem.Cells("WPL_Wartosc").Value) > DopuszczalnaOdchylka / 100 Then
                        JK_Redukuj_Pamiec()
                        Application.DoEvents()

                        ' A new session for each employee, so each employee's changes are saved
                        ' separately.
                        pSesja = JK_OPT_Login.CreateSession


                        ' Looks up the allowance type and payroll list by filter strings built
                        ' from the combo values.
                        Dim pTyp_Skladnika As CDNPlcfg.TypSkladnika = pSesja.CreateObject("CDNPlCfg.TypySkladnikow").Item("TWP_TwpId = " & ComboBox_Dodatek.SelectedValue)
                        Dim pLista_Plac As CDNWypb.ListaPlac = pSesja.CreateObject("CDNWyplaty.ListyPlac").item(" LPL_LplId = " & ComboBox_ListyPlac.SelectedValue)
                        Dim pWyplaty As CDNWypb.Wyplaty = pSesja.CreateObject("CDNWyplaty.Wyplaty")
                        Dim pPracownicy As CDNPrac.Pracownicy = pSesja.CreateObject("CDN.Pracownicy")
                        pPoliczPodatki = pSesja.CreateObject("CDNWyplaty.PoliczPodatki")

                        pWyp = New WyplataClass
                        pWypElement = New WypElementClass
                        pWypSkl = New WypSkladnikClass

                        Application.DoEvents()

                        Try
                            ' An error here falls to the outermost per-row Catch, which reports
                            ' the employee as absent from the payroll list.
                            pPracownik = pPracownicy.Item("PRA_PraId = '" & oItem.Cells("WPL_PraId").Value & "'")

                            Try

                                ' Payout of this employee on the selected list; errors from here
                                ' to the end of the employee's work are reported by the middle
                                ' Catch as a missing element, payout or a closed payout.
                                pWyp = pWyplaty.Item("WPL_LplId = " & pLista_Plac.ID & " and WPL_PraId = " & pPracownik.ID)

                                Try
                                    Dim pFind_Dodatek As Boolean = False

                                    ' Looks for an element whose basic component has the selected
                                    ' type; if several match, the last one is used.
                                    For Each pEl As WypElementClass In pWyp.Elementy
                                        If pEl.Podstawowy.Typ.ID = ComboBox_Dodatek.SelectedValue Then
                                            '--Jest już dodatek którego szukamy w wypłacie

                                            pWypElement = pEl
                                            pWypSkl = pWypElement.Podstawowy
                                            pWypSkl.Okres.Period = pWyp.Okres.Period
                                            pWypSkl.Typ = pTyp_Skladnika
                                            pPoliczPodatki.Pracownik = pPracownik
                                            pPoliczPodatki.MiesiacDeklaracji = pLista_Plac.MiesiacDeklaracji.MonthYear
                                            pPoliczPodatki.ListaPlac = pLista_Plac
                                            pFind_Dodatek = True
                                        End If
                                    Next

                                    ' With no such element, one is added with value 0, the payout
                                    ' and taxes are recalculated and the session saved, so the
                                    ' loop below always has an element to raise.
                                    If pFind_Dodatek = False Then


                                        Form_Status_Dodaj_Opis("#PDodaję dodatek: " & ComboBox_Dodatek.Text & ".", False, "", False, False)
                                        pWypElement = pWyp.Elementy.AddNew
                                        pWypElement.Wyplata = pWyp
                                        pWypSkl = pWypElement.Podstawowy
                                        pWypSkl.Okres.Period = pWyp.Okres.Period
                                        pWypSkl.Typ = pTyp_Skladnika
                                        pWypElement.Wartosc = 0
                                        pWyp.PrzeliczWartosc()
                                        pPoliczPodatki.Pracownik = pPracownik
                                        pPoliczPodatki.MiesiacDeklaracji = pLista_Plac.MiesiacDeklaracji.MonthYear
                                        pPoliczPodatki.ListaPlac = pLista_Plac
                                        pPoliczPodatki.Przelicz()
                                        pSesja.Save()

                                    End If
                                    ' Errors while finding or adding the element are reported
                                    ' and the employee is skipped, as no element could be changed.
                                    oo()

                                Catch ex As Exception
                                    Form_Status_Dodaj_Opis("#CBłąd! " & ex.Message, False, "", False, False)
                                    Continue For
                                End Try

                                ' Reset for every employee, so that employee's first pass in
                                ' PrzeliczWartosciDodatku starts from the gap alone.
                                pPrzebieg = 1

                                ' Difference taken from the grid values, not from the payout just
                                ' loaded from Optima.
                                Dim pDifBefore As Double = Math.Abs(oItem.Cells("JK_KiP3_Kwota").Value - oItem.Cells("WPL_Wartosc").Value)
                                ' Payout from Optima after any element was added; the branches
                                ' below compare this value, not the grid's, with the target.
                                Dim pWartoscWyplaty As Double = pWyp.Wartosc

                                ' The allowance is only ever raised, so a payout already above the
                                ' target is left unchanged.
                                If pWartoscWyplaty > pCel Then
                                    Form_Status_Dodaj_Opis("#SPomijam wypłatę (" & oItem.Cells("Nazwisko").Value & ") ponieważ cel wypłaty jest mniejszy niż wypłata.", False, "", False, False)
                                ElseIf pDifBefore < DopuszczalnaOdchylka / 100 And pDifBefore > DopuszczalnaOdchylka / 100 Then
                                    Form_Status_Dodaj_Opis("#NPomijam wypłatę (" & oItem.Cells("Nazwisko").Value & ") ponieważ wypłata mieści się w dozwolonej odchyłce (" & Format(DopuszczalnaOdchylka / 100, "##0.00") & ").", False, "", False, False)
                                ElseIf pWartoscWyplaty = pCel Then
                                    Form_Status_Dodaj_Opis("#ZPomijam wypłatę (" & oItem.Cells("Nazwisko").Value & ") ponieważ cel wypłaty = wypłata.", False, "", False, False)
                                Else
                                    Form_Status_Dodaj_Opis("Przeliczam element dla : [" & pPracownik.Kod & "] " & pPracownik.NazwiskoImie, False, "", False, False)


                                    ' Each pass adds the remaining difference to the element, then
                                    ' recalculates payout and taxes, and stops once the payout
                                    ' reaches or passes the target, so it can end slightly above.
                                    ' Example: target 3000, payout 2800, element 0; pass 1 sets
                                    ' 200; if taxes leave the payout at 2940, pass 2 sets 200 + 60
                                    ' = 260, and so on.
                                    Do Until pWyp.Wartosc >= pCel
                                        pWypElement.Wartosc = PrzeliczWartosciDodatku(pPrzebieg, pWyp.Wartosc, pCel, pWypElement.Wartosc)
                                        pPrzebieg += 1
                                        pWyp.PrzeliczWartosc()
                                        pPoliczPodatki.Przelicz()
                                    Loop

                                    ' Lists with Oddelegowani = 1 get extra currency and per-diem
                                    ' corrections and a final payout recalculation before saving.
                                    If pWyp.ListaPlac.Oddelegowani = 1 Then
                                        Form_Status_Dodaj_Opis("#NPrzeliczam podstawy składek i podatku za okres oddelegowania dla : [" & pPracownik.Kod & "] " & pPracownik.NazwiskoImie, False, "", False, False)
                                        pWyp.BylaAkcjaNaElementach = 0
                                        pWyp.KorektaWaluta()
                                        pWyp.KorektaWalutaUmowaDiety(pWyp.Okres)
                                        pWyp.PrzeliczWartosc()
                                        oo()
                                    End If
                                    ' Saved only in this branch; a skipped employee keeps just the
                                    ' element that may have been added above.
                                    pSesja.Save()
                                    JK_Redukuj_Pamiec()
                                    oo()
                                End If

                                Application.DoEvents()

                            Catch ex As Exception
                                Form_Status_Dodaj_Opis("#CPracownik " & pPracownik.Kod & " nie ma elementu (" & ComboBox_Dodatek.Text & ") wypłaty, naliczonej wypłaty lub wypłata jest zamknięta!" & vbCrLf & vbCrLf & "Blad! => " & ex.Message, False, "", False, False)

                            End Try

                        Catch ex As Exception
                            Form_Status_Dodaj_Opis("#CPracownika " & oItem.Cells("PRI_Kod").Value & " nie ma w liście płac!" & vbCrLf & vbCrLf & "Blad! => " & ex.Message, False, "", False, False)

                        End Try

                    Else
                        ' Reached when the difference is at most the tolerance, not only when the
                        ' amounts are equal.
                        Form_Status_Dodaj_Opis("#SPomijam wypłatę (" & oItem.Cells("Nazwisko").Value & ") ponieważ cel wypłaty jest równy wypłacie.", False, "", False, False)
                    End If
                Else
                    Form_Status_Dodaj_Opis("#SPomijam wypłatę (" & oItem.Cells("Nazwisko").Value & ") ponieważ cel wypłaty jest równy 0.", False, "", False, False)
                End If
            Next
        Catch ex1 As Exception
            ' Errors outside the per-row handlers, such as reading a grid cell, end the whole
            ' loop, but logout and the reload below still run.
            Form_Status_Dodaj_Opis("#CBlad! => " & ex1.Message, False, "", False, False)

        End Try

        ' Logs out and reloads the grid without filters, so the new payouts and allowance values
        ' show.
        Wylogowanie(Nothing, False)
        JKDGV.Usun_Filtry_DGV()
        JKDGV.Odswiez_DGV(True, Nothing, False)


        JK_Progres.Visible = False

        Form_Status_Dodaj_Opis("Zakonczono przeliczanie elementów.", False, "", False, False)

    End Sub
    ''' <summary>
    ''' Returns the element value for one pass. Pass 1 ignores _Dodatek and uses only the
    ''' difference, replacing any earlier value; later passes add the difference to the current
    ''' element. Example: element 100, payout 2800, target 3000: pass 1 gives 200, not 300; if the
    ''' payout then becomes 2950, pass 2 gives 200 + 50 = 250.
    ''' </summary>
    Private Function PrzeliczWartosciDodatku(ByVal _Przebieg As Integer, ByVal _Wyplata As Double, ByVal _Cel As Double, ByVal _Dodatek As Double) As Double
        Dim pDodatek As Double = 0

        If _Przebieg = 1 Then
            pDodatek = _Cel - _Wyplata
        Else
            pDodatek = _Dodatek + (_Cel - _Wyplata)

        End If
        PrzeliczWartosciDodatku = pDodatek
    End Function
    ''' <summary>
    ''' Binds the payroll-list and allowance combos from SQL, reports an empty one, refreshes the
    ''' grid when it exists and disables the run button until targets are staged.
    ''' </summary>
    Private Sub wczytaj_listy_plac()
        Dim pTabela As DataTable
        ' Lists matching the configured filter, newest document date first, shown as 'number
        ' [yyyy-MM-dd]' through SQL FORMAT.
        pTabela = Module_JK_Tabele.Tabela_Select("LPL_LplId, " & _
                                                                         " LPL_NumerPelny + ' [' + format(LPL_DataDok,'yyyy-MM-dd') + ']' as NumerPelny  ", _
                                                                         "CDN.ListyPlac", _
                                                                         Filtr_SQL_ListPlac, _
                                                                         "LPL_DataDok desc", False, 0)
        ' Set before DataSource, so SelectedValue yields LPL_LplId from the moment of binding.
        Me.ComboBox_ListyPlac.DisplayMember = "NumerPelny"
        Me.ComboBox_ListyPlac.ValueMember = "LPL_LplId"
        Me.ComboBox_ListyPlac.DataSource = pTabela

        If Me.ComboBox_ListyPlac.Items.Count > 0 Then Me.ComboBox_ListyPlac.SelectedIndex = 0


        ' Active allowance types whose full name or short code, per Szukaj_Dodatkow_Po, is in the
        ' configured IN list and whose short code is not empty, sorted by short code.
        pTabela = Module_JK_Tabele.Tabela_Select("TWP_TwpId, " & _
                                                                             " '[' + TWP_Skrot + '] ' + TWP_NazwaPelna as Dodatek", _
                                                                             "CDN.TypWyplata", _
                                                                             Szukaj_Dodatkow_Po & " in (" & Lista_Dodatkow & ") and not TWP_Skrot is null and TWP_Skrot <>'' and TWP_Nieaktywny = 0 ", "TWP_Skrot", False, 0)
        Me.ComboBox_Dodatek.DisplayMember = "Dodatek"
        Me.ComboBox_Dodatek.ValueMember = "TWP_TwpId"
        Me.ComboBox_Dodatek.DataSource = pTabela

        If Me.ComboBox_Dodatek.Items.Count > 0 Then Me.ComboBox_Dodatek.SelectedIndex = 0


        ' Both problems are gathered into one error dialog.
        Dim pKom As String = ""
        If ComboBox_ListyPlac.Items.Count = 0 Then pKom &= "|Brak list płac lub błąd konfiguracji filtra list płac!"
        If ComboBox_Dodatek.Items.Count = 0 Then pKom &= "|Brak dodatków lub błąd konfiguracji dodatków!"

        If pKom.Trim <> "" Then JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Red, JK_Funkcje_Graficzne._Ikona.Error1, "", "|" & pKom & "||Dalsza praca nie jest możliwa.", "", , "", , True, -1, DialogResult.OK, -1, "", , Nothing)


        ' JKDGV is still Nothing during Form1_Load, so this refresh happens only on later calls.
        If IsNothing(Me.JKDGV) = False AndAlso (Me.ComboBox_ListyPlac.Items.Count <> 0 Or Me.ComboBox_Dodatek.Items.Count <> 0) Then
            JKDGV.Odswiez_DGV(True, Nothing, False)
        End If


        ' The run stays disabled until a file or attribute import has staged targets.
        Me.Button_Zapisz.Text = "Rozpocznij przeliczanie"
        Me.Button_Zapisz.Enabled = False

    End Sub
    ''' <summary>
    ''' Rebuilds the WHERE clause and both allowance subqueries for the current selections; the
    ''' callers refresh the grid afterwards.
    ''' </summary>
    Private Sub Wczytaj_Wyplaty()
        If _load = True Then Exit Sub

        ustaw_Where()


        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Wartosc", Nothing, Nothing, Nothing, Nothing, "ISNULL ((SELECT SUM(WPE_Wartosc) AS Expr1 FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " & ComboBox_Dodatek.SelectedValue & ")), 0)", Nothing, Nothing, False, Nothing, Nothing)
        pKolumny.Zmien_Parametry_Kolumny(DGV, "WPE_Nazwa", Nothing, Nothing, Nothing, Nothing, "ISNULL ((SELECT TOP (1) WPE_Nazwa FROM CDN.WypElementy AS WypElementy_1 WHERE (WPE_PraId = PRA_PraId) AND (WPE_WplId = WPL_WplId) AND (WPE_TwpId = " & ComboBox_Dodatek.SelectedValue & ")), 'Brak dodatku')", Nothing, Nothing, False, Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' Set while Button_OdswiezLP_Click rebinds the combos, so their change handlers do not rebuild
    ''' the grid midway.
    ''' </summary>
    Dim odswiezanie As Boolean = False
    Private Sub Button_OdswiezLP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_OdswiezLP.Click

        odswiezanie = True
        ' Choices are saved by display text because rebinding selects the first item again.
        Dim pListaPlac As String = ComboBox_ListyPlac.Text
        Dim pDodatek As String = ComboBox_Dodatek.Text
        wczytaj_listy_plac()

        ' Restores the earlier choices by their text.
        ComboBox_ListyPlac.Text = pListaPlac
        ComboBox_Dodatek.Text = pDodatek
        JKDGV.Odswiez_DGV(True, Nothing, False)

        odswiezanie = False

    End Sub

    Private Sub DGV_Listy_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
    End Sub
    Private Sub ComboBox_ListyPlac_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox_ListyPlac.SelectedIndexChanged
        ' Both flags block the rebuild: during load the grid is missing, and during a manual
        ' refresh the combos are being rebound.
        If _load = True Or odswiezanie = True Then Exit Sub
        Wczytaj_Wyplaty()
        JKDGV.Odswiez_DGV(True, Nothing, False)

    End Sub

    Private Sub ComboBox_Dodatek_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox_Dodatek.SelectedIndexChanged
        If _load = True Or odswiezanie = True Then Exit Sub
        Wczytaj_Wyplaty()
        JKDGV.Odswiez_DGV(True, Nothing, False)

    End Sub

    ''' <summary>
    ''' Rebuilds the grid filter with the same conditions as Form1_Load from the current list
    ''' selection, this load's GUID and the user name, and hands it to JKDGV without refreshing.
    ''' </summary>
    Private Sub ustaw_Where()
        pWhere = ""

        pWhere &= " (WPL_LplId = " & IIf(IsNothing(ComboBox_ListyPlac.SelectedValue), -1, ComboBox_ListyPlac.SelectedValue) & ") "
        pWhere &= " AND (WPL_Archiwalna = 0) "
        pWhere &= " AND (WPL_Zamknieta = 0) "
        pWhere &= " AND (PRI_Typ < 10) "
        pWhere &= " AND ( JK_KiP3_Guid is null OR JK_KiP3_Guid='' or JK_KiP3_Guid = '" & AppGuidKey & "' ) "
        pWhere &= " AND ( JK_KiP3_Stanowisko is null or JK_KiP3_Stanowisko = '' or JK_KiP3_Stanowisko = '" & My.User.Name.Replace("'", "''") & "') "

        JKDGV.DataSource_Where = pWhere


    End Sub


    Private Sub DGV_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV.CellContentClick

    End Sub

    ''' <summary>
    ''' Colours a row before it is painted: green when a target is set and equals the payout, blue
    ''' when the difference is non-zero but below the tolerance; otherwise it marks individual
    ''' problem cells and reveals their columns when hidden.
    ''' </summary>
    Private Sub DGV_RowPrePaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPrePaintEventArgs) Handles DGV.RowPrePaint

        If e.RowIndex > -1 Then
            ' Absolute difference between target and payout in currency units.
            Dim pRoznica As Double = Math.Abs(DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Value - DGV.Rows(e.RowIndex).Cells("WPL_Wartosc").Value)


            If pRoznica = 0 And DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Value <> 0 Then
                For Each pCell As DataGridViewCell In DGV.Rows(e.RowIndex).Cells
                    ' Only cells currently on screen are restyled.
                    If pCell.Displayed = True Then
                        pCell.Style.BackColor = Color.LightGreen
                        pCell.Style.SelectionBackColor = Color.LightGreen
                        pCell.Style.ApplyStyle(pCell.Style)

                    End If
                Next
            ElseIf pRoznica <> 0 And pRoznica < DopuszczalnaOdchylka / 100 And DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Value <> 0 Then
                ' Example with tolerance 5: target 3000.00 against a payout of 2999.98 differs by
                ' 0.02, below 0.05, so the row turns blue.
                For Each pCell As DataGridViewCell In DGV.Rows(e.RowIndex).Cells
                    If pCell.Displayed = True Then
                        pCell.Style.BackColor = Color.LightBlue
                        pCell.Style.SelectionBackColor = Color.LightBlue
                        pCell.Style.ApplyStyle(pCell.Style)


                    End If
                Next
            Else

                ' Matches the placeholder from the JK_KiP3_Pracownik column select: the payout had
                ' no staged target.
                If (DGV.Rows(e.RowIndex).Cells("JK_KiP3_Pracownik").Value & "").Trim = "Brak pracownika w pliku lub NIE wczytany plik!" Then
                    If DGV.Rows(e.RowIndex).Cells("JK_KiP3_Pracownik").Displayed = False Then
                        JKDGV.Pokaz_Kolumne("JK_KiP3_Pracownik")
                    End If
                    DGV.Rows(e.RowIndex).Cells("JK_KiP3_Pracownik").Style.BackColor = Color.LightPink
                    DGV.Rows(e.RowIndex).Cells("JK_KiP3_Pracownik").Style.SelectionBackColor = Color.LightPink
                    DGV.Rows(e.RowIndex).Cells("JK_KiP3_Pracownik").Style.ApplyStyle(DGV.Rows(e.RowIndex).Cells("JK_KiP3_Pracownik").Style)

                End If

                ' Matches the fallback text of the allowance-name subquery: the payout has no
                ' element of the chosen type.
                If (DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Value & "").Trim = "Brak dodatku" Then
                    If DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Displayed = False Then
                        JKDGV.Pokaz_Kolumne("WPE_Nazwa")
                    End If
                    DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Style.BackColor = Color.LightPink
                    DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Style.SelectionBackColor = Color.LightPink
                    DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Style.ApplyStyle(DGV.Rows(e.RowIndex).Cells("WPE_Nazwa").Style)

                End If

                ' Red target cell when the target is below the payout or unset, both cases the
                ' recalculation skips.
                If DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Value < DGV.Rows(e.RowIndex).Cells("WPL_Wartosc").Value Or DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Value = 0 Then
                    If DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Displayed = False Then
                        JKDGV.Pokaz_Kolumne("JK_KiP3_Kwota")
                    End If
                    DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Style.BackColor = Color.Red
                    DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Style.SelectionBackColor = Color.Red
                    DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Style.ApplyStyle(DGV.Rows(e.RowIndex).Cells("JK_KiP3_Kwota").Style)
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' For licence versions above 1, switches the shared connection to the company database picked
    ''' in the selector, resets the shared command, re-checks the staging table and, after load,
    ''' rebinds the combos.
    ''' </summary>
    Private Sub TSCB_Wielofirmowosc_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _Licencja_WersjaNr > 1 Then
            ' Server and credentials come from module-level values; only the catalog changes, to
            ' the selected item's value.
            Dim pConnectionString As String = "Data Source=" + _Serwer + ";Initial Catalog=" + TSCB_Wielofirmowosc.SelectedItem.value + ";" + _
                                        IIf(_Serwer_Integrated_Security = True, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString


            ' A failure while closing the old connection is ignored so the switch can go on.
            Try
                Module_JK_Tabele.Connection_Baza.Close()
            Catch ex As Exception : End Try

            Module_JK_Tabele.Connection_Baza = New SqlClient.SqlConnection(pConnectionString)
            Module_JK_Tabele.Connection_Baza.Open()
            Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand
            Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.Connection = Module_JK_Tabele.Connection_Baza
            ' The shared command gets a 15-second timeout and plain-text command type.
            Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
            Tabeal_STAT()
            Tabeal_Komunikaty("")

            ' The new database needs its own staging table; failure ends the application.
            If Sprawdz_Tabele_KiP3() = False Then
                End
            End If

            ' During Form1_Load the combos are filled by the load itself.
            If _load = True Then
                Exit Sub
            End If

            wczytaj_listy_plac()

        End If
    End Sub
    ''' <summary>
    ''' Imports targets from an Excel sheet: clears this load's and this user's staged rows, reads
    ''' the configured sheet through the ACE OLE DB provider and stages one JK_KiP3 row per line
    ''' with both Pracownik and Kwota filled, then refreshes the grid and enables the run.
    ''' </summary>
    Private Sub Button_WczytajPlik_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_WczytajPlik.Click
        ' Clearing comes first, so even a cancelled dialog leaves no staged targets and the run
        ' disabled.
        Tabela_WykonajPolecenie("delete from dbo.JK_KiP3 where JK_KiP3_Guid = '" & AppGuidKey & "' or  JK_KiP3_Stanowisko = '" & My.User.Name.Replace("'", "''") & "' ", False, 0)
        Button_Zapisz.Enabled = False
        Button_Zapisz.Text = "Rozpocznij import"

        Dim dlgFile As New OpenFileDialog
        dlgFile.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        ' The file name starts as a wildcard; if it is still the wildcard after the dialog, no
        ' file was chosen.
        dlgFile.FileName = "*.xls"

        dlgFile.ShowDialog()
        Me.Refresh()

        Dim pOleDbConnection As OleDb.OleDbConnection = Nothing

        If dlgFile.FileName = "*.xls" Or dlgFile.FileName = "*.xlsx" Then
            Exit Sub
        End If


        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
        Try

            ' HDR=Yes takes column names from the sheet's first row, so the sheet needs Pracownik
            ' and Kwota headers; IMEX=1 reads mixed-type columns as text.
            Dim pConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;" &
            "Data Source=" & dlgFile.FileName & ";" &
            "Extended Properties=""Excel 12.0;HDR=Yes;IMEX=1"""
            pOleDbConnection = New OleDb.OleDbConnection(pConnectionString)
            pOleDbConnection.Open()

            Dim pdt As New DataTable
            ' Sheet name from settings with '$' appended, the form OLE DB uses for a worksheet;
            ' demo builds read only the first 10 rows.
            Dim pCommStr As String = "SELECT " & IIf(_Czy_Wersja_Demo = True, " TOP  10 ", "").ToString & " * FROM [" & CStr(JK_Rejestry.Rejestr_Odczytaj("Nazwa arkusza do importu", False)).ToString.Trim & "$]   "
            Dim pcmd As New OleDb.OleDbCommand(pCommStr, pOleDbConnection)

            Dim pdat As New OleDb.OleDbDataAdapter(pcmd)

            pdat.Fill(pdt)

            pdat.Dispose()
            pcmd.Dispose()

            pOleDbConnection.Close()
            pOleDbConnection.Dispose()

            Dim pKey As Integer = 0
            Dim pKeyROW As Integer = 0
            For i As Integer = 0 To pdt.Rows.Count - 1
                With pdt.Rows(i)
                    ' Rows with an empty employee or amount are skipped and not counted.
                    If (.Item("Pracownik") & "").Trim <> "" And (.Item("Kwota") & "").Trim <> "" Then
                        pKey += 1
                        pKeyROW += 1
                        ' The comma becomes a dot and Val parses it independently of culture, so
                        ' '1250,5' gives 1250.5, written as 1250.5 in the SQL; text Val cannot
                        ' read gives 0, and that row is still inserted.
                        Tabela_Insert("dbo.JK_KIP3", "JK_KiP3_Pracownik, JK_KiP3_Kwota, JK_KiP3_Guid, JK_KiP3_Stanowisko", "'" & (.Item("Pracownik") & "").Trim.Replace("'", "''") & "'," & Val(.Item("Kwota").ToString.Replace(",", ".")).ToString(Globalization.CultureInfo.InvariantCulture) & ",'" & AppGuidKey & "','" & My.User.Name.Replace("'", "''") & "' ", "JK_KiP3_ID", "JK_KiP3_ID", False, 0)
                        oo()

                    End If

                    ' After every 11 inserted rows the UI gets a chance to repaint.
                    If pKey > 10 Then
                        Application.DoEvents()
                        pKey = 0
                    End If

                End With
            Next


            ' The filter is rebuilt with the current list selection before the refresh picks up
            ' the rows just staged.
            ustaw_Where()
            JKDGV.Usun_Filtry_DGV()
            JKDGV.Odswiez_DGV(True, Nothing, False)

            Button_Zapisz.Enabled = True
            ' Shows how many rows were staged.
            Button_Zapisz.Text = "Rozpocznij import, liczba dokumentów: " & pKeyROW

        Catch ex As Exception

            ' A failed read also closes the workbook, so the file is not left locked.
            If pOleDbConnection IsNot Nothing Then pOleDbConnection.Dispose()
            ' Hides the progress bar before the error dialog.
            JK_Progres_Ukryj(JK_Progres)
            JK_Komunikat(_Tlo.Red, _Ikona.Error1, "Błąd", ex.Message, "", , "", , True, -1, DialogResult.OK, -1, "", , Nothing)

        End Try

        JK_Progres_Ukryj(JK_Progres)

    End Sub

    ''' <summary>
    ''' Alternative to the file import: reads, for each payout on the selected list, the employee
    ''' attribute named in settings as the target, builds the employee key according to
    ''' OdszukajPracownikaPo as the file import expects, and stages the non-zero values in JK_KiP3.
    ''' </summary>
    Private Sub Button_WczytajAtrybut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_WczytajAtrybut.Click

        JKDGV.Odswiez_DGV(True, Nothing, False)

        Form_Status_Kasuj_Poprzedne_Statusy()

        ' Requires an Optima login because the attributes are read through its objects.
        If JK_CDN_Logowanie_OPT("KB;PK", TSCB_Wielofirmowosc, New ApplicationClass, JK_OPT_Login, False, Nothing, False) = False Then
            Exit Sub
        End If

        Form_Status_Dodaj_Opis("Wczytywanie danych...", False, "", False, False)

        Tabela_WykonajPolecenie("delete from dbo.JK_KiP3 where JK_KiP3_Guid = '" & AppGuidKey & "' or  JK_KiP3_Stanowisko = '" & My.User.Name.Replace("'", "''") & "' ", False, 0)
        Button_Zapisz.Enabled = False
        Button_Zapisz.Text = "Rozpocznij import"

        Me.Refresh()

        Try

            Dim pKey As Integer = 0
            Dim pKeyROW As Integer = 0
            Dim pSesja As AdoSession = New AdoSessionClass
            Dim pPoliczPodatki As PoliczPodatki = New PoliczPodatkiClass
            Dim pWyp As New WyplataClass

            pSesja = JK_OPT_Login.CreateSession

            ' Payouts of the selected list read by SQL; each is then opened as an Optima object by
            ' its id.
            Dim pListaPracownikow As DataTable = Tabela_Select("WPL_WplId, WPL_PraId", _
                                                                           "CDN.Wyplaty", "(WPL_LplId = " & ComboBox_ListyPlac.SelectedValue & ")", "", False, 0)
            Dim pWyplaty As CDNWypb.Wyplaty = pSesja.CreateObject("CDNWyplaty.Wyplaty")


            ' One target per employee key; a key seen again keeps its first value.
            Dim pWartosciAtrybutow As New Dictionary(Of String, Double)
            Dim pWartoscAtrybutu As Double = 0
            Dim pAtr As OP_KALB2Lib.Atrybut
            Dim pKluczPracownika As String = ""
            Dim pNazwaAtrybutu As String = CStr(JK_Rejestry.Rejestr_Odczytaj("Nazwa atrybutu z oczekiwaną wypłatą netto", False)).Trim


            For Each pItem As DataRow In pListaPracownikow.Rows
                pWyp = pWyplaty.Item("WPL_WplID = " & pItem("WPL_WplId"))

                ' Employees with no attributes at all are skipped without a message; a missing
                ' named attribute is reported by the Catch.
                If pWyp.Pracownik.Atrybuty.Count > 0 Then
                    Try
                        ' The key is read first, so a missing attribute is reported for this employee.
                        Select Case OdszukajPracownikaPo
                            Case "Nazwisko i imię"
                                pKluczPracownika = pWyp.Pracownik.NazwiskoImie

                            Case "Imię i nazwisko"
                                pKluczPracownika = pWyp.Pracownik.ImieNazwisko

                            Case Else
                                pKluczPracownika = pWyp.Pracownik.Kod

                        End Select
                        pAtr = pWyp.Pracownik.Atrybuty.Item(" OAT_NazwaKlasy = '" & pNazwaAtrybutu & "' ")
                        ' Dots become commas before CDbl, which parses with the current culture;
                        ' under a comma-decimal culture '1250.50' reads as 1250.5.
                        pWartoscAtrybutu = CDbl(pAtr.WartoscDzien.Trim.Replace(".", ","))


                        If pWartosciAtrybutow.ContainsKey(pKluczPracownika) = False Then
                            pWartosciAtrybutow.Add(pKluczPracownika, pWartoscAtrybutu)
                        End If

                    Catch ex As Exception

                        oo()
                        Form_Status_Dodaj_Opis("#P    pracownik: " & pKluczPracownika & " nie ma atrybutu: " & pNazwaAtrybutu, False, "", False, False)

                    End Try


                End If

            Next


            '--Wpis do tabeli
            For Each pKeys As KeyValuePair(Of String, Double) In pWartosciAtrybutow
                ' Zero values are not staged, so those employees keep the placeholder text and a 0
                ' target.
                If pKeys.Value <> 0 Then
                    pKey += 1
                    pKeyROW += 1
                    ' Any decimal comma written by ToString is turned into a dot for the SQL
                    ' literal.
                    Tabela_Insert("dbo.JK_KIP3", "JK_KiP3_Pracownik, JK_KiP3_Kwota, JK_KiP3_Guid, JK_KiP3_Stanowisko", "'" & pKeys.Key.Trim.Replace("'", "''") & "'," & pKeys.Value.ToString.Replace(",", ".") & ",'" & AppGuidKey & "','" & My.User.Name.Replace("'", "''") & "' ", "JK_KiP3_ID", "JK_KiP3_ID", False, 0)

                End If

                If pKey > 10 Then
                    Application.DoEvents()
                    pKey = 0
                End If

            Next

            ustaw_Where()
            JKDGV.Usun_Filtry_DGV()
            JKDGV.Odswiez_DGV(True, Nothing, False)

            ' Shows how many rows were staged.
            Button_Zapisz.Enabled = True
            Button_Zapisz.Text = "Rozpocznij import, liczba dokumentów: " & pKeyROW


        Catch ex As Exception

            ' Any error stops the whole read; rows already inserted stay staged.
            JK_Komunikat(_Tlo.Red, _Ikona.Error1, "Błąd", ex.Message, "", , "", , True, -1, DialogResult.OK, -1, "", , Nothing)
        End Try

        Form_Status_Dodaj_Opis("Koniec wczytywania danych.", False, "", False, False)

    End Sub

    Private Sub ComboBox_Bazy_Wielofirmowosc_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
