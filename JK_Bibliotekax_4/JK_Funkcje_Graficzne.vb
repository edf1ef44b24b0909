''' <summary>The program's message window and its status window.</summary>
Public Module JK_Funkcje_Graficzne
    Public Enum _Tlo
        Blue
        Red
    End Enum

    Public Enum _Ikona
        czerwone_ostrzezenie
        Error1
    End Enum

    ''' <summary>
    ''' Shows the text in a window of the given background and icon, a '|' breaking the line, and
    ''' returns what the user answered. The further arguments are accepted as the callers pass them;
    ''' this window has the one OK button.
    ''' </summary>
    Public Function JK_Komunikat(ByVal pTlo As _Tlo, ByVal pIkona As _Ikona, ByVal pTytul As String, ByVal pTekst As String, _
                                 Optional ByVal pPrzycisk1 As String = "", Optional ByVal pObraz1 As Object = Nothing, _
                                 Optional ByVal pPrzycisk2 As String = "", Optional ByVal pObraz2 As Object = Nothing, _
                                 Optional ByVal pModalne As Boolean = True, Optional ByVal pSzerokosc As Integer = -1, _
                                 Optional ByVal pDomyslny_Wynik As DialogResult = DialogResult.OK, Optional ByVal pWysokosc As Integer = -1, _
                                 Optional ByVal pPrzycisk3 As String = "", Optional ByVal pObraz3 As Object = Nothing, _
                                 Optional ByVal pWlasciciel As Object = Nothing) As DialogResult
        Dim pOkno As New Form With {.Name = "JK_Komunikat", .Text = IIf(pTytul = "", Application.ProductName, pTytul).ToString, _
                                    .BackColor = IIf(pTlo = _Tlo.Red, Color.LightCoral, Color.LightSkyBlue), .FormBorderStyle = FormBorderStyle.FixedDialog, _
                                    .StartPosition = FormStartPosition.CenterScreen, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(0, 0, 12, 12), .MinimizeBox = False, .MaximizeBox = False}
        pOkno.Controls.Add(New PictureBox With {.Image = IIf(pIkona = _Ikona.Error1, SystemIcons.Error, SystemIcons.Warning).ToBitmap, .Location = New Point(12, 12), .Size = New Size(32, 32)})
        Dim pEtykieta As New Label With {.Text = pTekst.Replace("|", vbCrLf), .AutoSize = True, .MaximumSize = New Size(560, 0), .Location = New Point(56, 12)}
        pOkno.Controls.Add(pEtykieta)
        Dim pOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(56, pEtykieta.Bottom + 12)}
        pOkno.Controls.Add(pOK)
        pOkno.AcceptButton = pOK
        Using pOkno
            Return pOkno.ShowDialog()
        End Using
    End Function

    Private Form_Status As Form

    ''' <summary>Clears the status window's list.</summary>
    Public Sub Form_Status_Kasuj_Poprzedne_Statusy()
        If Form_Status IsNot Nothing AndAlso Not Form_Status.IsDisposed Then CType(Form_Status.Controls(0), ListView).Items.Clear()
    End Sub

    ''' <summary>
    ''' Adds a line to the status window, opening it when needed. A leading #P, #C, #S, #N or #Z is a
    ''' colour (orange, red, grey, blue, green) and is not shown. The further arguments are accepted
    ''' as the callers pass them.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal pOpis As String, ByVal pWyczysc As Boolean, ByVal pPlik As String, ByVal pNa_Wierzchu As Boolean, ByVal pModalne As Boolean)
        If Form_Status Is Nothing OrElse Form_Status.IsDisposed Then
            Form_Status = New Form With {.Name = "Form_Status", .Text = "Statusy", .Size = New Size(640, 300), .StartPosition = FormStartPosition.CenterScreen}
            Form_Status.Controls.Add(New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .HeaderStyle = ColumnHeaderStyle.None, .FullRowSelect = True})
            CType(Form_Status.Controls(0), ListView).Columns.Add("", 600)
        End If
        Dim pKolor As Color = Color.Black
        Dim pKolory As New Dictionary(Of String, Color) From {{"#P", Color.Orange}, {"#C", Color.Red}, {"#S", Color.Gray}, {"#N", Color.Blue}, {"#Z", Color.Green}}
        If pOpis.Length >= 2 AndAlso pKolory.ContainsKey(pOpis.Substring(0, 2)) Then
            pKolor = pKolory(pOpis.Substring(0, 2))
            pOpis = pOpis.Substring(2)
        End If
        Dim pLista As ListView = Form_Status.Controls(0)
        pLista.Items.Add(New ListViewItem(pOpis.Replace(vbCrLf, " ")) With {.ForeColor = pKolor}).EnsureVisible()
        Form_Status.Show()
        Form_Status.Refresh()
    End Sub
End Module
