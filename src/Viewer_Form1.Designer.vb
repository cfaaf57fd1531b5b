Partial Class Viewer_Form1
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Viewer_Form1))
        Leiste = New FlowLayoutPanel()
        LeistenMenue = New ContextMenuStrip(components)
        MnuHandbuch = New ToolStripMenuItem()
        MnuHomepage = New ToolStripMenuItem()
        MnuLizenzen = New ToolStripMenuItem()
        MnuPortTest = New ToolStripMenuItem()
        PnlSuche = New Panel()
        LblId = New Label()
        TxtSuche = New TextBox()
        BtnSucheLeer = New Button()
        BtnVerbinden = New Button()
        BtnAlias = New Button()
        BtnLoeschen = New Button()
        BtnTrennen = New Button()
        BtnHorchen = New Button()
        LblQualitaet = New Label()
        Regler = New TrackBar()
        LblProzent = New Label()
        OptOriginal = New RadioButton()
        OptAngepasst = New RadioButton()
        SchirmLeiste = New Panel()
        OptSchirm1 = New RadioButton()
        OptSchirm2 = New RadioButton()
        OptSchirmAlle = New RadioButton()
        BtnVollbild = New Button()
        BtnNeustart = New Button()
        ChkEinstellungen = New CheckBox()
        ChkVerlauf = New CheckBox()
        Tipp = New ToolTip(components)
        BlendeTakt = New Timer(components)
        ListenMenue = New ContextMenuStrip(components)
        MnuVerbinden = New ToolStripMenuItem()
        MnuAlias = New ToolStripMenuItem()
        MnuLoeschen = New ToolStripMenuItem()
        MnuTrenner = New ToolStripSeparator()
        MnuOrdner = New ToolStripMenuItem()
        MnuAufzeichnungen = New ToolStripMenuItem()
        Lasche = New FlowLayoutPanel()
        LblGriff = New Label()
        BtnVollbildEnde = New Button()
        Raster = New PropertyGrid()
        Verlauf = New PictureBox()
        LblMeldung = New Label()
        Flaeche = New Panel()
        Anzeige = New PictureBox()
        Liste = New ListBox()
        PicKeinBild = New PictureBox()
        PicFortschritt = New PictureBox()
        RollTakt = New Timer(components)
        Leiste.SuspendLayout()
        LeistenMenue.SuspendLayout()
        PnlSuche.SuspendLayout()
        CType(Regler, ComponentModel.ISupportInitialize).BeginInit()
        SchirmLeiste.SuspendLayout()
        ListenMenue.SuspendLayout()
        Lasche.SuspendLayout()
        CType(Verlauf, ComponentModel.ISupportInitialize).BeginInit()
        Flaeche.SuspendLayout()
        CType(Anzeige, ComponentModel.ISupportInitialize).BeginInit()
        CType(PicKeinBild, ComponentModel.ISupportInitialize).BeginInit()
        CType(PicFortschritt, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' Leiste
        ' 
        Leiste.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Leiste.BackColor = Color.White
        Leiste.ContextMenuStrip = LeistenMenue
        Leiste.Controls.Add(PnlSuche)
        Leiste.Controls.Add(BtnVerbinden)
        Leiste.Controls.Add(BtnAlias)
        Leiste.Controls.Add(BtnLoeschen)
        Leiste.Controls.Add(BtnTrennen)
        Leiste.Controls.Add(BtnHorchen)
        Leiste.Controls.Add(LblQualitaet)
        Leiste.Controls.Add(Regler)
        Leiste.Controls.Add(LblProzent)
        Leiste.Controls.Add(OptOriginal)
        Leiste.Controls.Add(OptAngepasst)
        Leiste.Controls.Add(SchirmLeiste)
        Leiste.Controls.Add(BtnVollbild)
        Leiste.Controls.Add(BtnNeustart)
        Leiste.Controls.Add(ChkEinstellungen)
        Leiste.Controls.Add(ChkVerlauf)
        Leiste.Location = New Point(0, 0)
        Leiste.Name = "Leiste"
        Leiste.Size = New Size(1603, 36)
        Leiste.TabIndex = 0
        Leiste.WrapContents = False
        ' 
        ' LeistenMenue
        ' 
        LeistenMenue.Items.AddRange(New ToolStripItem() {MnuHandbuch, MnuHomepage, MnuLizenzen, MnuPortTest})
        LeistenMenue.Name = "LeistenMenue"
        LeistenMenue.Size = New Size(222, 92)
        ' 
        ' MnuHandbuch
        ' 
        MnuHandbuch.Name = "MnuHandbuch"
        MnuHandbuch.Size = New Size(221, 22)
        MnuHandbuch.Tag = "https://www.product-site.example/manual.pdf"
        MnuHandbuch.Text = "Handbuch"
        ' 
        ' MnuHomepage
        ' 
        MnuHomepage.Name = "MnuHomepage"
        MnuHomepage.Size = New Size(221, 22)
        MnuHomepage.Tag = "https://www.product-site.example"
        MnuHomepage.Text = "FenviLor Homepage"
        ' 
        ' MnuLizenzen
        ' 
        MnuLizenzen.Name = "MnuLizenzen"
        MnuLizenzen.Size = New Size(221, 22)
        MnuLizenzen.Text = "Lizenzhinweise Drittanbieter"
        ' 
        ' MnuPortTest
        ' 
        MnuPortTest.Name = "MnuPortTest"
        MnuPortTest.Size = New Size(221, 22)
        MnuPortTest.Text = "Portweiterleitung testen"
        ' 
        ' PnlSuche
        ' 
        PnlSuche.BackColor = Color.Transparent
        PnlSuche.Controls.Add(LblId)
        PnlSuche.Controls.Add(TxtSuche)
        PnlSuche.Controls.Add(BtnSucheLeer)
        PnlSuche.Location = New Point(3, 3)
        PnlSuche.Name = "PnlSuche"
        PnlSuche.Size = New Size(160, 28)
        PnlSuche.TabIndex = 11
        ' 
        ' LblId
        ' 
        LblId.AutoSize = True
        LblId.BackColor = Color.White
        LblId.Font = New Font("Segoe UI", 9.75F, FontStyle.Bold)
        LblId.ForeColor = Color.FromArgb(CByte(0), CByte(152), CByte(162))
        LblId.Location = New Point(8, 5)
        LblId.Name = "LblId"
        LblId.Size = New Size(22, 17)
        LblId.TabIndex = 2
        LblId.Text = "ID"
        ' 
        ' TxtSuche
        ' 
        TxtSuche.BorderStyle = BorderStyle.None
        TxtSuche.Font = New Font("Segoe UI", 9.75F)
        TxtSuche.Location = New Point(30, 5)
        TxtSuche.Name = "TxtSuche"
        TxtSuche.Size = New Size(100, 18)
        TxtSuche.TabIndex = 0
        TxtSuche.TextAlign = HorizontalAlignment.Center
        ' 
        ' BtnSucheLeer
        ' 
        BtnSucheLeer.BackColor = Color.White
        BtnSucheLeer.FlatAppearance.BorderSize = 0
        BtnSucheLeer.FlatStyle = FlatStyle.Flat
        BtnSucheLeer.Font = New Font("Segoe UI", 9.75F)
        BtnSucheLeer.ForeColor = Color.Gray
        BtnSucheLeer.Location = New Point(133, 3)
        BtnSucheLeer.Name = "BtnSucheLeer"
        BtnSucheLeer.Size = New Size(23, 22)
        BtnSucheLeer.TabIndex = 1
        BtnSucheLeer.Text = "X"
        BtnSucheLeer.UseVisualStyleBackColor = False
        ' 
        ' BtnVerbinden
        ' 
        BtnVerbinden.AutoSize = True
        BtnVerbinden.Font = New Font("Segoe UI", 9.75F, FontStyle.Bold)
        BtnVerbinden.ForeColor = Color.FromArgb(CByte(0), CByte(152), CByte(162))
        BtnVerbinden.Location = New Point(169, 3)
        BtnVerbinden.Name = "BtnVerbinden"
        BtnVerbinden.Size = New Size(81, 27)
        BtnVerbinden.TabIndex = 5
        BtnVerbinden.Tag = "E71B"
        BtnVerbinden.Text = "Verbinden"
        BtnVerbinden.UseVisualStyleBackColor = True
        ' 
        ' BtnAlias
        ' 
        BtnAlias.AutoSize = True
        BtnAlias.AutoSizeMode = AutoSizeMode.GrowAndShrink
        BtnAlias.Font = New Font("Segoe UI", 9.75F)
        BtnAlias.Location = New Point(256, 3)
        BtnAlias.Name = "BtnAlias"
        BtnAlias.Size = New Size(45, 27)
        BtnAlias.TabIndex = 9
        BtnAlias.Tag = "E8AC"
        BtnAlias.Text = "Alias"
        BtnAlias.UseVisualStyleBackColor = True
        ' 
        ' BtnLoeschen
        ' 
        BtnLoeschen.AutoSize = True
        BtnLoeschen.AutoSizeMode = AutoSizeMode.GrowAndShrink
        BtnLoeschen.Font = New Font("Segoe UI", 9.75F)
        BtnLoeschen.Location = New Point(307, 3)
        BtnLoeschen.Name = "BtnLoeschen"
        BtnLoeschen.Size = New Size(78, 27)
        BtnLoeschen.TabIndex = 6
        BtnLoeschen.Tag = "E74D"
        BtnLoeschen.Text = "ID löschen"
        BtnLoeschen.UseVisualStyleBackColor = True
        ' 
        ' BtnTrennen
        ' 
        BtnTrennen.AutoSize = True
        BtnTrennen.AutoSizeMode = AutoSizeMode.GrowAndShrink
        BtnTrennen.Enabled = False
        BtnTrennen.Font = New Font("Segoe UI", 9.75F)
        BtnTrennen.Location = New Point(391, 3)
        BtnTrennen.Name = "BtnTrennen"
        BtnTrennen.Size = New Size(64, 27)
        BtnTrennen.TabIndex = 7
        BtnTrennen.Tag = "E711"
        BtnTrennen.Text = "Trennen"
        BtnTrennen.UseVisualStyleBackColor = True
        ' 
        ' BtnHorchen
        ' 
        BtnHorchen.AutoSize = True
        BtnHorchen.AutoSizeMode = AutoSizeMode.GrowAndShrink
        BtnHorchen.Font = New Font("Segoe UI", 9.75F)
        BtnHorchen.Location = New Point(461, 3)
        BtnHorchen.Name = "BtnHorchen"
        BtnHorchen.Size = New Size(91, 27)
        BtnHorchen.TabIndex = 16
        BtnHorchen.Tag = "E72C"
        BtnHorchen.Text = "Aktualisieren"
        BtnHorchen.UseVisualStyleBackColor = True
        BtnHorchen.Visible = False
        ' 
        ' LblQualitaet
        ' 
        LblQualitaet.AutoSize = True
        LblQualitaet.BackColor = Color.Transparent
        LblQualitaet.Font = New Font("Segoe UI", 9.75F)
        LblQualitaet.Location = New Point(571, 9)
        LblQualitaet.Margin = New Padding(16, 9, 0, 0)
        LblQualitaet.Name = "LblQualitaet"
        LblQualitaet.Size = New Size(53, 17)
        LblQualitaet.TabIndex = 0
        LblQualitaet.Text = "Qualität"
        ' 
        ' Regler
        ' 
        Regler.AutoSize = False
        Regler.LargeChange = 1
        Regler.Location = New Point(627, 3)
        Regler.Minimum = 1
        Regler.Name = "Regler"
        Regler.Size = New Size(112, 26)
        Regler.TabIndex = 1
        Regler.TickStyle = TickStyle.None
        Regler.Value = 5
        ' 
        ' LblProzent
        ' 
        LblProzent.BackColor = Color.Transparent
        LblProzent.Font = New Font("Segoe UI", 9.75F)
        LblProzent.Location = New Point(742, 9)
        LblProzent.Margin = New Padding(0, 9, 8, 0)
        LblProzent.Name = "LblProzent"
        LblProzent.Size = New Size(45, 23)
        LblProzent.TabIndex = 2
        LblProzent.Text = "50 %"
        ' 
        ' OptOriginal
        ' 
        OptOriginal.Appearance = Appearance.Button
        OptOriginal.AutoSize = True
        OptOriginal.Font = New Font("Segoe UI", 9.75F)
        OptOriginal.Location = New Point(798, 3)
        OptOriginal.Name = "OptOriginal"
        OptOriginal.Size = New Size(64, 27)
        OptOriginal.TabIndex = 3
        OptOriginal.Tag = "E71E"
        OptOriginal.Text = "Original"
        OptOriginal.UseVisualStyleBackColor = True
        ' 
        ' OptAngepasst
        ' 
        OptAngepasst.Appearance = Appearance.Button
        OptAngepasst.AutoSize = True
        OptAngepasst.Checked = True
        OptAngepasst.Font = New Font("Segoe UI", 9.75F)
        OptAngepasst.Location = New Point(868, 3)
        OptAngepasst.Name = "OptAngepasst"
        OptAngepasst.Size = New Size(79, 27)
        OptAngepasst.TabIndex = 4
        OptAngepasst.TabStop = True
        OptAngepasst.Tag = "E9A6"
        OptAngepasst.Text = "Angepasst"
        OptAngepasst.UseVisualStyleBackColor = True
        ' 
        ' SchirmLeiste
        ' 
        SchirmLeiste.BackColor = Color.Transparent
        SchirmLeiste.Controls.Add(OptSchirm1)
        SchirmLeiste.Controls.Add(OptSchirm2)
        SchirmLeiste.Controls.Add(OptSchirmAlle)
        SchirmLeiste.Location = New Point(963, 3)
        SchirmLeiste.Margin = New Padding(13, 3, 3, 3)
        SchirmLeiste.Name = "SchirmLeiste"
        SchirmLeiste.Size = New Size(116, 26)
        SchirmLeiste.TabIndex = 13
        SchirmLeiste.Visible = False
        ' 
        ' OptSchirm1
        ' 
        OptSchirm1.Appearance = Appearance.Button
        OptSchirm1.Checked = True
        OptSchirm1.Image = CType(resources.GetObject("OptSchirm1.Image"), Image)
        OptSchirm1.Location = New Point(0, 0)
        OptSchirm1.Name = "OptSchirm1"
        OptSchirm1.Size = New Size(30, 26)
        OptSchirm1.TabIndex = 0
        OptSchirm1.TabStop = True
        Tipp.SetToolTip(OptSchirm1, "Bildschirm 1")
        OptSchirm1.UseVisualStyleBackColor = True
        ' 
        ' OptSchirm2
        ' 
        OptSchirm2.Appearance = Appearance.Button
        OptSchirm2.Image = CType(resources.GetObject("OptSchirm2.Image"), Image)
        OptSchirm2.Location = New Point(32, 0)
        OptSchirm2.Name = "OptSchirm2"
        OptSchirm2.Size = New Size(30, 26)
        OptSchirm2.TabIndex = 1
        Tipp.SetToolTip(OptSchirm2, "Bildschirm 2")
        OptSchirm2.UseVisualStyleBackColor = True
        ' 
        ' OptSchirmAlle
        ' 
        OptSchirmAlle.Appearance = Appearance.Button
        OptSchirmAlle.Image = CType(resources.GetObject("OptSchirmAlle.Image"), Image)
        OptSchirmAlle.Location = New Point(64, 0)
        OptSchirmAlle.Name = "OptSchirmAlle"
        OptSchirmAlle.Size = New Size(52, 26)
        OptSchirmAlle.TabIndex = 2
        Tipp.SetToolTip(OptSchirmAlle, "Alle Bildschirme nebeneinander")
        OptSchirmAlle.UseVisualStyleBackColor = True
        ' 
        ' BtnVollbild
        ' 
        BtnVollbild.AutoSize = True
        BtnVollbild.AutoSizeMode = AutoSizeMode.GrowAndShrink
        BtnVollbild.Enabled = False
        BtnVollbild.Font = New Font("Segoe UI", 9.75F)
        BtnVollbild.Location = New Point(1085, 3)
        BtnVollbild.Name = "BtnVollbild"
        BtnVollbild.Size = New Size(61, 27)
        BtnVollbild.TabIndex = 14
        BtnVollbild.Tag = "E740"
        BtnVollbild.Text = "Vollbild"
        BtnVollbild.UseVisualStyleBackColor = True
        ' 
        ' BtnNeustart
        ' 
        BtnNeustart.AutoSize = True
        BtnNeustart.AutoSizeMode = AutoSizeMode.GrowAndShrink
        BtnNeustart.Enabled = False
        BtnNeustart.Font = New Font("Segoe UI", 9.75F)
        BtnNeustart.Location = New Point(1152, 3)
        BtnNeustart.Name = "BtnNeustart"
        BtnNeustart.Size = New Size(68, 27)
        BtnNeustart.TabIndex = 15
        BtnNeustart.Tag = "E7E8"
        BtnNeustart.Text = "Neustart"
        BtnNeustart.UseVisualStyleBackColor = True
        ' 
        ' ChkEinstellungen
        ' 
        ChkEinstellungen.Appearance = Appearance.Button
        ChkEinstellungen.AutoSize = True
        ChkEinstellungen.Font = New Font("Segoe UI", 9.75F)
        ChkEinstellungen.Location = New Point(1242, 3)
        ChkEinstellungen.Margin = New Padding(19, 3, 3, 3)
        ChkEinstellungen.Name = "ChkEinstellungen"
        ChkEinstellungen.Size = New Size(94, 27)
        ChkEinstellungen.TabIndex = 8
        ChkEinstellungen.Tag = "E713"
        ChkEinstellungen.Text = "Einstellungen"
        ChkEinstellungen.UseVisualStyleBackColor = True
        ' 
        ' ChkVerlauf
        ' 
        ChkVerlauf.Appearance = Appearance.Button
        ChkVerlauf.AutoSize = True
        ChkVerlauf.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ChkVerlauf.Location = New Point(1342, 3)
        ChkVerlauf.Name = "ChkVerlauf"
        ChkVerlauf.Size = New Size(66, 27)
        ChkVerlauf.TabIndex = AnzahlPorts
        ChkVerlauf.Tag = "E9D9"
        ChkVerlauf.Text = "Leistung"
        ChkVerlauf.UseVisualStyleBackColor = True
        ' 
        ' BlendeTakt
        ' 
        BlendeTakt.Interval = 15
        ' 
        ' ListenMenue
        ' 
        ListenMenue.Items.AddRange(New ToolStripItem() {MnuVerbinden, MnuAlias, MnuLoeschen, MnuTrenner, MnuOrdner, MnuAufzeichnungen})
        ListenMenue.Name = "ListenMenue"
        ListenMenue.Size = New Size(282, 120)
        ' 
        ' MnuVerbinden
        ' 
        MnuVerbinden.Name = "MnuVerbinden"
        MnuVerbinden.Size = New Size(281, 22)
        MnuVerbinden.Text = "Verbinden"
        ' 
        ' MnuAlias
        ' 
        MnuAlias.Name = "MnuAlias"
        MnuAlias.Size = New Size(281, 22)
        MnuAlias.Text = "Alias"
        ' 
        ' MnuLoeschen
        ' 
        MnuLoeschen.Name = "MnuLoeschen"
        MnuLoeschen.Size = New Size(281, 22)
        MnuLoeschen.Text = "ID löschen"
        ' 
        ' MnuTrenner
        ' 
        MnuTrenner.Name = "MnuTrenner"
        MnuTrenner.Size = New Size(278, 6)
        ' 
        ' MnuOrdner
        ' 
        MnuOrdner.Name = "MnuOrdner"
        MnuOrdner.Size = New Size(281, 22)
        MnuOrdner.Text = "Ordner Sitzungsaufzeichnungen öffnen"
        ' 
        ' MnuAufzeichnungen
        ' 
        MnuAufzeichnungen.Name = "MnuAufzeichnungen"
        MnuAufzeichnungen.Size = New Size(281, 22)
        MnuAufzeichnungen.Text = "Sitzungsaufzeichnungen"
        ' 
        ' Lasche
        ' 
        Lasche.Anchor = AnchorStyles.Bottom
        Lasche.AutoSize = True
        Lasche.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Lasche.BackColor = SystemColors.Control
        Lasche.BorderStyle = BorderStyle.FixedSingle
        Lasche.Controls.Add(LblGriff)
        Lasche.Controls.Add(BtnVollbildEnde)
        Lasche.Location = New Point(721, 721)
        Lasche.Name = "Lasche"
        Lasche.Size = New Size(154, 33)
        Lasche.TabIndex = 6
        Lasche.Visible = False
        Lasche.WrapContents = False
        ' 
        ' LblGriff
        ' 
        LblGriff.Cursor = Cursors.SizeWE
        LblGriff.Location = New Point(3, 3)
        LblGriff.Margin = New Padding(3)
        LblGriff.Name = "LblGriff"
        LblGriff.Size = New Size(30, 25)
        LblGriff.TabIndex = 0
        LblGriff.Text = "↔"
        LblGriff.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' BtnVollbildEnde
        ' 
        BtnVollbildEnde.Location = New Point(39, 3)
        BtnVollbildEnde.Name = "BtnVollbildEnde"
        BtnVollbildEnde.Size = New Size(110, 25)
        BtnVollbildEnde.TabIndex = 1
        BtnVollbildEnde.Text = "Vollbild beenden"
        BtnVollbildEnde.UseVisualStyleBackColor = True
        ' 
        ' Raster
        ' 
        Raster.BackColor = SystemColors.Control
        Raster.Dock = DockStyle.Right
        Raster.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Raster.Location = New Point(729, 76)
        Raster.Name = "Raster"
        Raster.PropertySort = PropertySort.Categorized
        Raster.Size = New Size(494, 652)
        Raster.TabIndex = 3
        Raster.ToolbarVisible = False
        Raster.Visible = False
        ' 
        ' Verlauf
        ' 
        Verlauf.BackColor = Color.FromArgb(CByte(30), CByte(30), CByte(30))
        Verlauf.Dock = DockStyle.Right
        Verlauf.Location = New Point(1223, 76)
        Verlauf.Name = "Verlauf"
        Verlauf.Size = New Size(380, 652)
        Verlauf.TabIndex = 4
        Verlauf.TabStop = False
        Verlauf.Visible = False
        ' 
        ' LblMeldung
        ' 
        LblMeldung.BackColor = Color.FromArgb(CByte(40), CByte(160), CByte(70))
        LblMeldung.Dock = DockStyle.Top
        LblMeldung.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        LblMeldung.ForeColor = Color.White
        LblMeldung.Location = New Point(0, 36)
        LblMeldung.Name = "LblMeldung"
        LblMeldung.Size = New Size(1603, 40)
        LblMeldung.TabIndex = 5
        LblMeldung.Text = "Meldung"
        LblMeldung.TextAlign = ContentAlignment.MiddleCenter
        LblMeldung.Visible = False
        ' 
        ' Flaeche
        ' 
        Flaeche.AutoScroll = True
        Flaeche.BackColor = Color.FromArgb(CByte(40), CByte(40), CByte(40))
        Flaeche.Controls.Add(Anzeige)
        Flaeche.Dock = DockStyle.Fill
        Flaeche.Location = New Point(0, 76)
        Flaeche.Name = "Flaeche"
        Flaeche.Size = New Size(729, 652)
        Flaeche.TabIndex = 1
        Flaeche.Visible = False
        ' 
        ' Anzeige
        ' 
        Anzeige.Location = New Point(0, 0)
        Anzeige.Name = "Anzeige"
        Anzeige.Size = New Size(100, 50)
        Anzeige.SizeMode = PictureBoxSizeMode.StretchImage
        Anzeige.TabIndex = 0
        Anzeige.TabStop = False
        ' 
        ' Liste
        ' 
        Liste.BackColor = Color.FromArgb(CByte(243), CByte(246), CByte(247))
        Liste.BorderStyle = BorderStyle.None
        Liste.ContextMenuStrip = ListenMenue
        Liste.Dock = DockStyle.Fill
        Liste.DrawMode = DrawMode.OwnerDrawFixed
        Liste.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Liste.IntegralHeight = False
        Liste.Location = New Point(0, 76)
        Liste.MultiColumn = True
        Liste.Name = "Liste"
        Liste.Size = New Size(729, 652)
        Liste.TabIndex = 2
        ' 
        ' PicKeinBild
        ' 
        PicKeinBild.BackColor = Color.Transparent
        PicKeinBild.Image = CType(resources.GetObject("PicKeinBild.Image"), Image)
        PicKeinBild.Location = New Point(8, 110)
        PicKeinBild.Name = "PicKeinBild"
        PicKeinBild.Size = New Size(64, 64)
        PicKeinBild.SizeMode = PictureBoxSizeMode.Zoom
        PicKeinBild.TabIndex = 7
        PicKeinBild.TabStop = False
        PicKeinBild.Visible = False
        ' 
        ' PicFortschritt
        ' 
        PicFortschritt.BackColor = Color.White
        PicFortschritt.Dock = DockStyle.Bottom
        PicFortschritt.Location = New Point(0, 728)
        PicFortschritt.Name = "PicFortschritt"
        PicFortschritt.Size = New Size(1603, 26)
        PicFortschritt.TabIndex = 8
        PicFortschritt.TabStop = False
        PicFortschritt.Visible = False
        ' 
        ' RollTakt
        ' 
        RollTakt.Enabled = True
        RollTakt.Interval = AnzahlPorts
        ' 
        ' Viewer_Form1
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1603, 754)
        Controls.Add(PicKeinBild)
        Controls.Add(Lasche)
        Controls.Add(Liste)
        Controls.Add(Flaeche)
        Controls.Add(Raster)
        Controls.Add(Verlauf)
        Controls.Add(PicFortschritt)
        Controls.Add(LblMeldung)
        Controls.Add(Leiste)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MinimumSize = New Size(800, 600)
        Name = "Viewer_Form1"
        Padding = New Padding(0, 36, 0, 0)
        Text = "FenviLor Viewer"
        Leiste.ResumeLayout(False)
        Leiste.PerformLayout()
        LeistenMenue.ResumeLayout(False)
        PnlSuche.ResumeLayout(False)
        PnlSuche.PerformLayout()
        CType(Regler, ComponentModel.ISupportInitialize).EndInit()
        SchirmLeiste.ResumeLayout(False)
        ListenMenue.ResumeLayout(False)
        Lasche.ResumeLayout(False)
        CType(Verlauf, ComponentModel.ISupportInitialize).EndInit()
        Flaeche.ResumeLayout(False)
        CType(Anzeige, ComponentModel.ISupportInitialize).EndInit()
        CType(PicKeinBild, ComponentModel.ISupportInitialize).EndInit()
        CType(PicFortschritt, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
