''' <summary>
''' The base form of the maker's programs: a top strip with the company combo and the options, a
''' bottom status strip, the options themselves and a busy indicator.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False, .SizingGrip = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSCB_Wielofirmowosc As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .ToolTipText = "Firma"}
    Public _Form_Opcje As New Form_Opcje
    Public JK_Progres As New JK_Progress

    Sub New()
        Dim pOpcje As New ToolStripButton("Opcje")
        AddHandler pOpcje.Click, Sub() _Form_Opcje.Pokaz()
        SS_Gorny.Items.AddRange(New ToolStripItem() {TSCB_Wielofirmowosc, pOpcje})
        Controls.AddRange(New Control() {_Form_Opcje, SS_Gorny, SS_Dolny})
    End Sub
End Class

''' <summary>
''' The options: a text box, or a drop-down of its items, for each setting registered with
''' JK_Module1.MyApp_Par_Dodatkowe, by group. Saved to the registry, where the program reads them
''' on its next start.
''' </summary>
Public Class Form_Opcje
    Inherits Panel

    Sub New()
        Visible = False
        AutoScroll = True
        BorderStyle = BorderStyle.FixedSingle
        Size = New Size(690, 180)
    End Sub

    Public Sub Pokaz()
        Controls.Clear()
        Dim pZapisz As New Button With {.Text = "Zapisz", .Location = New Point(8, 6)}
        Dim pAnuluj As New Button With {.Text = "Anuluj", .Location = New Point(90, 6)}
        AddHandler pZapisz.Click, Sub() Zapisz()
        AddHandler pAnuluj.Click, Sub() Visible = False
        Controls.AddRange(New Control() {pZapisz, pAnuluj})
        Dim y As Integer = 38
        For Each pGrupa In JK_Module1.MyApp_Par_Dodatkowe.Lista.GroupBy(Function(p) p.Grupa)
            Controls.Add(New Label With {.Text = pGrupa.Key, .Font = New Font(Font, FontStyle.Bold), .Location = New Point(8, y), .AutoSize = True})
            y += 22
            For Each pPar In pGrupa
                Controls.Add(New Label With {.Text = pPar.Nazwa, .Location = New Point(8, y + 3), .Size = New Size(380, 20)})
                Dim pPole As Control = New TextBox
                If pPar.Typ = JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ctcbx Then
                    pPole = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                    CType(pPole, ComboBox).Items.AddRange(pPar.Elementy)
                End If
                pPole.Text = CStr(JK_Rejestry.Rejestr_Odczytaj(pPar.Nazwa, False))
                pPole.Tag = pPar.Nazwa
                pPole.Location = New Point(390, y)
                pPole.Width = 270
                Controls.Add(pPole)
                y += 26
            Next
        Next
        Visible = True
        BringToFront()
    End Sub

    Private Sub Zapisz()
        For Each pPole As Control In Controls
            If pPole.Tag IsNot Nothing Then JK_Rejestry.Rejestr_ZapiszPath("", pPole.Tag, pPole.Text, True)
        Next
        Visible = False
    End Sub
End Class
