''' <summary>
''' Primer: jedna forma sa svim kontrolama biblioteke. Broj sekundi kao argument zatvara formu
''' posle tog vremena.
''' </summary>
Public Class Primer
    Inherits Form

    ''' <summary>
    ''' Fields declared WithEvents are the ones whose events the Handles clauses below wire up; the
    ''' rest are plain fields that the constructor builds and the handlers read or write.
    ''' </summary>
    Private WithEvents Grid As New DataGridEx()
    Private WithEvents Ikone As New DataGridIconColumnStyle()
    Private WithEvents Alati As New ToolBarEx()
    Private WithEvents Outlook As New OutlookBar()
    Private WithEvents Povrsina As New EditorSurface()
    Private WithEvents DugmeLevo As New ToolbarButtonEx()
    Private WithEvents DugmeZakljucaj As New ToolbarButtonEx()
    Private WithEvents DugmeDalje As New Button()
    Private Broj As New TextBoxEx()
    Private Status As New StatusBarEx()
    Private Poruka As New StatusBarPanel()
    Private Carobnjak As New Wizard()

    Public Sub New()
        Text = "Logistic.Controls"
        ClientSize = New Size(1100, 700)

        ' traka sa alatima: obicno dugme, dugme koje ostaje pritisnuto, separator
        DugmeLevo.Text = "Levo"
        DugmeZakljucaj.Text = "Zaklj."
        ' DugmeZakljucaj_Click copies this button's Pushed state into Broj.Blokirano, so the
        ' toggle style is what lets the lock stay on between clicks.
        DugmeZakljucaj.Style = ButtonStyle.Toggle
        Dim separator As New ToolbarButtonEx()
        separator.Style = ButtonStyle.Separator
        ' The separator goes between the two buttons, so Alati ends up with three entries in this
        ' order; only the two real buttons have click handlers.
        For Each dugme As ToolbarButtonEx In {DugmeLevo, separator, DugmeZakljucaj}
            dugme.ForeColor2 = Color.Navy
            Alati.Buttons.Add(dugme)
        Next
        Alati.Height = 40
        Alati.BackColor2 = Color.LightSteelBlue

        ' statusna traka: poruka i CAP / NUM / INS
        Status.ShowPanels = True
        ' Spring lets the message panel take whatever width the three fixed 50 px key panels leave
        ' over.
        Poruka.AutoSize = StatusBarPanelAutoSize.Spring
        Status.Panels.Add(Poruka)
        For Each tip As TipDugmeta In {TipDugmeta.CAPSLOCK, TipDugmeta.NUMLOCK, TipDugmeta.INSERT}
            Dim p As New StatusBarPanelEx()
            p.TipPolja = tip
            p.Width = 50
            Status.Panels.Add(p)
        Next

        ' outlook traka sa tri grupe
        Outlook.Dock = DockStyle.Left
        Outlook.Width = 180
        ' Selected is set by comparing with the first name, so renaming Deklaracije means changing
        ' that comparison too.
        For Each naziv As String In {"Deklaracije", "Nalozi", "Podesavanja"}
            Dim stavke As New OutlookbarItems()
            stavke.Controls.Add(New Label() With {.Text = "Grupa " & naziv, .Location = New Point(8, 8), .AutoSize = True})
            Dim dugme As New OutlookbarButton()
            dugme.ButtonText = naziv
            Outlook.Controls.Add(dugme)
            dugme.OutlookbarItems = stavke
            ' dodela grupe bira dugme; na pocetku je izabrana samo prva grupa
            dugme.Selected = (naziv = "Deklaracije")
            dugme.SmallImage = SystemIcons.Information.ToBitmap()
        Next
        Dim razdvajac As New SplitterEx()
        razdvajac.Dock = DockStyle.Left

        Dim telo As New Panel()
        telo.Dock = DockStyle.Fill
        telo.AutoScroll = True

        ' DataGrid nad tabelom sa tri posebne kolone
        Dim tabela As New DataTable("Stavke")
        tabela.Columns.Add("Naziv", GetType(String))
        tabela.Columns.Add("Status", GetType(Integer))
        tabela.Columns.Add("Iznos", GetType(Decimal))
        tabela.Rows.Add("Kafa", 1, 1250.5D)
        tabela.Rows.Add("Secer", 2, 0D)
        tabela.Rows.Add("Brasno", 1, 87.25D)
        Dim stil As New DataGridTableStyle()
        ' MappingName must equal the DataTable name so the grid uses this style; the column
        ' MappingNames must likewise equal the column names.
        stil.MappingName = "Stavke"
        ' Pod Mono-om FontHeight kolone vraca -1, pa DataGridNoControlColumn crta tekst u pojasu
        ' visine reda manje PreferredRowHeight + 1; sa 0 pojas je ceo red i iznosi se vide.
        stil.PreferredRowHeight = 0
        Dim naziv2 As New DataGridTextBoxExColumn()
        naziv2.MappingName = "Naziv"
        naziv2.HeaderText = "Naziv"
        naziv2.Width = 120
        Ikone.MappingName = "Status"
        Ikone.HeaderText = "St."
        ' FixedWidth sets Width to 30 at once, and the column's WidthChanged handler puts it back
        ' to 30 after any resize; iznos has no FixedWidth and stays resizable.
        Ikone.FixedWidth = 30
        Dim iznos As New DataGridNoControlColumn()
        iznos.MappingName = "Iznos"
        iznos.HeaderText = "Iznos"
        ' With comma grouping and a dot decimal, 1250.5 is drawn as 1,250.50; with SakriNule the 0
        ' of Secer formats to 0.00, compares equal to zero and is drawn empty.
        iznos.Format = "#,##0.00"
        iznos.SakriNule = True
        iznos.Alignment = HorizontalAlignment.Right
        iznos.Width = 100
        stil.GridColumnStyles.AddRange(New DataGridColumnStyle() {naziv2, Ikone, iznos})
        Grid.TableStyles.Add(stil)
        Grid.DataSource = tabela
        Grid.SetBounds(10, 10, 330, 140)

        ' DataGridView sa brojcanom kolonom
        Dim dgv As New DataGridViewExt()
        Dim kolicina As New DataGridViewNumericTextBoxColumn()
        kolicina.HeaderText = "Kolicina"
        dgv.Columns.Add(kolicina)
        dgv.Rows.Add(New Object() {12})
        dgv.Rows.Add(New Object() {3.5})
        dgv.SetBounds(350, 10, 250, 140)

        ' Broj is the box whose Blokirano the toggle handler sets; drugi keeps default settings.
        Broj.NumberOnly = True
        Broj.BrojDecimala = 2
        Broj.BojaBlokirano = Color.Gainsboro
        Broj.Text = "1234.5"
        Broj.SetBounds(10, 160, 120, 20)
        Dim drugi As New TextBoxEx()
        drugi.SetBounds(140, 160, 120, 20)

        Dim linija As New Line()
        linija.Horizontalna = True
        linija.Sirina = 2
        linija.ForeColor = Color.DarkBlue
        linija.SetBounds(10, 190, 590, 2)
        Dim lenjir As New HorizontalRuler()
        lenjir.SetBounds(10, 200, 590, 20)

        ' povrsina za raspored polja za stampu
        Povrsina.SetBounds(10, 225, 590, 170)
        Povrsina.BackColor = Color.White
        Dim polja() As PrintField = {New PrintField(), New PrintField(), New PrintField()}
        For i As Integer = 0 To 2
            polja(i).Text = "Polje " & (i + 1)
            ' Fields step 60 px right and 45 px down: i = 0 at (20, 20), 1 at (80, 65), 2 at (140,
            ' 110), each 120 px wide, so neighbours overlap horizontally.
            polja(i).SetBounds(20 + i * 60, 20 + i * 45, 120, 25)
            Povrsina.Controls.Add(polja(i))
        Next

        Dim jci As New clsPanelJCI()
        jci.SetBounds(610, 10, 140, 180)
        jci.BorderStyle = BorderStyle.FixedSingle
        Dim bis As New clsPanelBIS()
        bis.SetBounds(760, 10, 140, 180)
        bis.BorderStyle = BorderStyle.FixedSingle

        ' carobnjak sa dve strane
        For Each natpis As String In {"Strana 1: podaci", "Strana 2: kraj"}
            Dim strana As New WizardPage()
            strana.BackColor = Color.Honeydew
            strana.Controls.Add(New Label() With {.Text = natpis, .Location = New Point(8, 8), .AutoSize = True})
            Carobnjak.Pages.Add(strana)
        Next
        ' Set only after both pages are added: the setter shows SelectedPage at once, and an index
        ' out of range shows no page.
        Carobnjak.SelectedIndex = 0
        Carobnjak.SetBounds(610, 225, 290, 130)
        DugmeDalje.Text = "Dalje"
        DugmeDalje.SetBounds(610, 360, 80, 25)

        telo.Controls.AddRange(New Control() {Grid, dgv, Broj, drugi, linija, lenjir, Povrsina, jci, bis, Carobnjak, DugmeDalje})
        ' WinForms docks the last added control first, so this order lets Outlook claim the left
        ' edge before the splitter, and telo, added first, fills what remains.
        Controls.AddRange(New Control() {telo, razdvajac, Outlook, Alati, Status})

        Dim sekundi As Integer
        ' Element 0 of GetCommandLineArgs is the program path, so element 1 is the first real
        ' argument; a non-number skips the timer and the form stays open.
        If Environment.GetCommandLineArgs().Length > 1 AndAlso Integer.TryParse(Environment.GetCommandLineArgs()(1), sekundi) Then
            Dim tajmer As New Timer()
            ' 5 seconds gives 5000 ms; 0 or a negative count is rejected by the Interval setter
            ' with an exception.
            tajmer.Interval = sekundi * 1000
            ' Closing this main form ends Application.Run in Main.
            AddHandler tajmer.Tick, Sub() Close()
            tajmer.Start()
        End If
    End Sub

    Private Sub Primer_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Shown fires once, after the form is first displayed, when the three PrintFields are
        ' already on Povrsina.
        Povrsina.SelectAll()
        Poruka.Text = "Izabrano polja: " & Povrsina.SelectedFields.Count
    End Sub

    Private Sub Ikone_SetCellFormat(sender As Object, e As DataGridIconColumnStyle.DataGridIconCellEventArgs) Handles Ikone.SetCellFormat
        ' Status 1 gets the Information icon and every other value the Warning icon, so Kafa and
        ' Brasno show Information and Secer Warning; this is called for each painted cell.
        e.Ikona = If(CInt(e.CurrentCellValue) = 1, SystemIcons.Information, SystemIcons.Warning)
    End Sub

    Private Sub Grid_ItemActivated(sender As Object, e As ItemActivatedEventArgs) Handles Grid.ItemActivated
        ' DataGridEx raises this only for double clicks inside a cell, with the row and column
        ' from its HitTest.
        Poruka.Text = "Red " & e.RowIndex & ", kolona " & e.ColumnIndex
    End Sub

    Private Sub Outlook_ItemSelected(sender As Object, e As OutlookBarItemSelectedEventArgs) Handles Outlook.ItemSelected
        Poruka.Text = "Grupa " & e.Item.ButtonText
    End Sub

    Private Sub DugmeLevo_Click(sender As Object, e As EventArgs) Handles DugmeLevo.Click
        Povrsina.UravnajLevo()
    End Sub

    Private Sub DugmeZakljucaj_Click(sender As Object, e As EventArgs) Handles DugmeZakljucaj.Click
        Broj.Blokirano = DugmeZakljucaj.Pushed
    End Sub

    Private Sub DugmeDalje_Click(sender As Object, e As EventArgs) Handles DugmeDalje.Click
        ' Mod wraps the index: with two pages 0 becomes 1 and 1 becomes 0.
        Carobnjak.SelectedIndex = (Carobnjak.SelectedIndex + 1) Mod Carobnjak.Pages.Count
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Application.Run(New Primer())
    End Sub
End Class
