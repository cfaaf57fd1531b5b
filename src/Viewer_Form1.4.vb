' Draws the custom parts of the viewer window and handles its toolbar, list menu, connect,
' disconnect and restart actions. Each list item is a String array, and Liste_DrawItem paints it
' as a tile into an off-screen buffer, caching preview images in Vorschau by the space-free ID.
' The remote picture in Anzeige is laid out by Anordnen from SchirmBereiche, and the cursor is
' drawn scaled on top through ZeigerFeld. Choosing another screen starts BlendeTakt, which fades a
' veil in and calls Anordnen only once the picture is fully covered. LeisteAnpassen and
' TrennenAnpassen share the Beschriftungen captions so that the toolbar falls back to icon-only
' buttons when it is too narrow.
Imports System.Drawing.Drawing2D

Partial Public Class Viewer_Form1
    Inherits Form

    ' Kachel der Ergebnisliste zeichnen
    Private Sub Liste_DrawItem(sender As Object, e As DrawItemEventArgs) Handles Liste.DrawItem
        ' Owner-drawn lists can raise DrawItem with index -1, for example when the list is empty,
        ' and there is no item to read then.
        If e.Index < 0 Then Return
        ' Fields used below: 4 is the ID (spaces removed to form the cache key), 5 the status
        ' text, 6 and 8 are "1" flags, and 0, 1, 2, 3 and 7 supply the text lines.
        Dim kachel As String() = CType(Liste.Items(e.Index), String())
        Dim markiert As Boolean = (e.State And DrawItemState.Selected) <> 0
        Dim offline As Boolean = kachel(5) = "offline"
        Dim bereit As Boolean = kachel(5) = "bereit"
        Dim vonMaus As Boolean = e.Index = MausKachel
        Dim hintergrund As Color = If(markiert, Color.FromArgb(208, 240, 243),
                                      If(vonMaus, Color.FromArgb(236, 249, 250), Color.White))
        Dim schatten As Color = If(offline, Color.FromArgb(138, 148, 152),
                                   Color.FromArgb(27, Versionsnummer, 46))
        Dim kennung As Color = If(offline, schatten, Color.FromArgb(79, 94, 97))
        Dim symbol As Color = If(offline, schatten, TuerkisSchrift)
        ' All text rows below are stacked in steps of this height, under one IdSchrift-high title
        ' row.
        Dim zeilenhoehe As Integer = Liste.Font.Height
        Dim flaggen As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis
        Dim puffer As BufferedGraphicsContext = BufferedGraphicsManager.Current
        ' Drawing goes to a buffer the size of the tile and reaches the screen only at Render, so
        ' the tile does not flicker while its layers are painted over each other.
        Using zusammenstellung As BufferedGraphics = puffer.Allocate(e.Graphics, e.Bounds)
            Dim feld As Graphics = zusammenstellung.Graphics
            ' Resetting the transform lets the tile be drawn in its own coordinates from 0,0,
            ' which is why rand starts at Point.Empty.
            feld.ResetTransform()
            Dim rand As New Rectangle(Point.Empty, e.Bounds.Size)
            feld.SmoothingMode = SmoothingMode.AntiAlias
            feld.InterpolationMode = InterpolationMode.HighQualityBicubic

            ' Platzhalter für einen gerade eintreffenden neuen Teilnehmer
            If kachel(4) = "" Then
                Dim innen As Rectangle = Rectangle.Inflate(rand, -6, -6)
                ' The square preview area is the inner height less 13 pixels on each side, so a
                ' 100 pixel high inner box gives a 74 by 74 square.
                Dim vorschauFeld As New Rectangle(innen.X + 13, innen.Y + 13, innen.Height - 26, innen.Height - 26)
                Dim textLinks As Integer = vorschauFeld.Right + 14
                Using grundstueck As New SolidBrush(Liste.BackColor), strich As New Pen(Tuerkis, 2.0F) With {.DashStyle = DashStyle.Dot},
                      farbe As New SolidBrush(Tuerkis), nadel As New Font("Segoe MDL2 Assets", vorschauFeld.Height * 3 \ 4, GraphicsUnit.Pixel)
                    feld.FillRectangle(grundstueck, rand)
                    feld.FillRoundedRectangle(Brushes.White, innen, New Size(12, 12))
                    feld.DrawRoundedRectangle(strich, innen, New Size(12, 12))
                    feld.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                    feld.DrawString(ChrW(&HE946), nadel, farbe, vorschauFeld, MitteText)
                End Using
                ' A placeholder shows field 0 as its title and up to three word-wrapped lines of
                ' field 1 beneath it.
                TextRenderer.DrawText(feld, kachel(0), IdSchrift, New Rectangle(textLinks, innen.Y + 13, innen.Right - 13 - textLinks, IdSchrift.Height), schatten, flaggen)
                TextRenderer.DrawText(feld, kachel(1), Liste.Font, New Rectangle(textLinks, innen.Y + 13 + IdSchrift.Height, innen.Right - 13 - textLinks, 3 * zeilenhoehe), kennung, TextFormatFlags.Top Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
                ' The placeholder is finished here, so the full tile layout below is skipped.
                zusammenstellung.Render()
                Return
            End If

            Dim innen2 As Rectangle = Rectangle.Inflate(rand, -6, -6)
            Dim bildFeld As New Rectangle(innen2.X + 13, innen2.Y + 13, innen2.Height - 26, innen2.Height - 26)
            Dim schlüssel As String = kachel(4).Replace(" ", "")
            Dim vorschauDatei As String = IO.Path.Combine(VorschauOrdner, schlüssel & ".jpg")
            ' Vorschaubild nur beim ersten Antippen von der Platte lesen, künftig aus dem Speicher holen
            If Not Vorschau.ContainsKey(schlüssel) Then
                Vorschau(schlüssel) = If(IO.File.Exists(vorschauDatei),
                                         Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(vorschauDatei))),
                                         PicKeinBild.Image)
            End If
            Using wand As New SolidBrush(Liste.BackColor)
                ' The gradient background is used only for a tile in state "bereit" that is not
                ' selected; every other tile gets the plain colour chosen above.
                Dim untergrund As Brush = If(Not bereit OrElse markiert, CType(New SolidBrush(hintergrund), Brush),
                                          New Drawing2D.LinearGradientBrush(Rectangle.Inflate(innen2, 1, 1), Color.FromArgb(196, 238, 241), Color.White, LinearGradientMode.Horizontal))
                Using grundstueck As Brush = untergrund,
                      strich As New Pen(If(vonMaus, If(bereit, schatten, TuerkisSchrift), If(bereit, Tuerkis, Color.FromArgb(213, 222, 224))), If(bereit OrElse vonMaus, 2, 1)),
                      ausbleiben As New SolidBrush(Color.FromArgb(If(offline, 165, 0), hintergrund)),
                      schleier As New Drawing2D.GraphicsPath
                    feld.FillRectangle(wand, rand)
                    feld.FillRoundedRectangle(grundstueck, innen2, New Size(12, 12))
                    feld.DrawRoundedRectangle(strich, innen2, New Size(12, 12))
                    feld.DrawImage(Vorschau(schlüssel), bildFeld)
                    feld.FillRectangle(ausbleiben, bildFeld)
                    ' Ecken des Vorschaubilds abrunden
                    schleier.AddRectangle(Rectangle.Inflate(bildFeld, 1, 1))
                    ' With the default alternate fill mode, the path fills only what lies between
                    ' the rectangle and the rounded shape. Painting that with the tile brush cuts
                    ' away the image's corners, whose radius is a quarter of the image width.
                    schleier.AddRoundedRectangle(bildFeld, New Size(bildFeld.Width \ 4, bildFeld.Width \ 4))
                    feld.FillPath(grundstueck, schleier)
                End Using
            End Using

            Dim text2 As Integer = bildFeld.Right + 14
            Dim rechterRand As Integer = innen2.Right - 13
            Dim oben As Integer = innen2.Y + 13
            Dim symbole As (Mitte As Rectangle, Rechts As Rectangle, Links As Rectangle) = KachelSymbole(rand)
            ' The status badge is as wide as its text in the bold font plus 8 pixels, and it sits
            ' 8 pixels left of the middle symbol.
            Dim breiteOrt As Integer = TextRenderer.MeasureText(kachel(5), FettSchrift).Width + 8
            ' The badge is centred on the ID row: with an IdSchrift height of 24 and a row height
            ' of 15 it starts (24 - 15 - 2) \ 2 = 3 pixels below the top.
            Dim ort As New Rectangle(symbole.Mitte.Left - 8 - breiteOrt, oben + (IdSchrift.Height - zeilenhoehe - 2) \ 2, breiteOrt, zeilenhoehe + 2)
            Dim farbeOrt As Color = If(bereit, Tuerkis, If(kachel(5) = "verbunden", Color.FromArgb(30, 123, 60), If(offline, hintergrund, Color.FromArgb(251, 227, 181))))
            Using grundstueck As New SolidBrush(farbeOrt), strich As New Pen(schatten)
                feld.FillRoundedRectangle(grundstueck, ort, New Size(zeilenhoehe \ 2, zeilenhoehe \ 2))
                ' An offline badge is filled with the tile colour, so only this outline makes it
                ' visible.
                If offline Then feld.DrawRoundedRectangle(strich, ort, New Size(zeilenhoehe \ 2, zeilenhoehe \ 2))
            End Using
            TextRenderer.DrawText(feld, kachel(5), FettSchrift, ort, If(offline, schatten, If(kachel(5) = "Neustart", Color.FromArgb(92, 59, 0), Color.White)), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
            ' The ID text ends 8 pixels before the badge, and longer IDs are cut with an ellipsis.
            TextRenderer.DrawText(feld, kachel(4), IdSchrift, New Rectangle(text2, oben, ort.Left - 8 - text2, IdSchrift.Height), schatten, flaggen)
            ' Membership of the key in Einstellungen.Favoriten chooses both the colour and which
            ' of two glyphs is drawn.
            Using grundstueck As New SolidBrush(If(Einstellungen.Favoriten.Contains(schlüssel), Color.FromArgb(240, HorchDauer, 0), Color.FromArgb(200, 208, 210)))
                feld.DrawString(ChrW(If(Einstellungen.Favoriten.Contains(schlüssel), 59189, 59188)), SymbolSchrift, grundstueck, symbole.Mitte, MitteText)
            End Using
            ' Field 8 set to "1" both draws this symbol and adds the local network note to the
            ' user line further down.
            If kachel(8) = "1" Then
                Using grundstueck As New SolidBrush(symbol)
                    feld.DrawString(ChrW(&HE839), SymbolSchrift, grundstueck, symbole.Rechts, MitteText)
                End Using
            End If
            ' The left symbol is drawn only on the tile under the mouse.
            If vonMaus Then
                Using grundstueck As New SolidBrush(Color.FromArgb(205, 70, 70))
                    feld.DrawString(ChrW(&HE74D), SymbolSchrift, grundstueck, symbole.Links, MitteText)
                End Using
            End If
            oben += IdSchrift.Height
            ' Without a name in field 0, field 3 becomes the title.
            TextRenderer.DrawText(feld, If(kachel(0) <> "", kachel(0), kachel(3)), FettSchrift, New Rectangle(text2, oben, rechterRand - text2, zeilenhoehe), schatten, flaggen)
            ' In that case field 1 is shown without its first field-3-length-plus-three
            ' characters, so field 1 must be at least that long or Substring throws.
            TextRenderer.DrawText(feld, If(kachel(0) <> "", kachel(1), kachel(1).Substring(kachel(3).Length + 3)), Liste.Font, New Rectangle(text2, oben + zeilenhoehe, rechterRand - text2, zeilenhoehe), kennung, flaggen)
            ' The width reserved on the right of the last row is the measured caption plus 14
            ' pixels for the drawn mark in front of it; it is zero when field 6 is not "1".
            Dim breiteUnbeaufsichtigt As Integer = If(kachel(6) = "1", TextRenderer.MeasureText("Unbeaufsichtigt", FettSchrift).Width + 14, 0)
            TextRenderer.DrawText(feld, "Windows-Benutzer: " & kachel(2) & kachel(7) & If(kachel(8) = "1", " · lokales Netz", ""), Liste.Font, New Rectangle(text2, oben + 2 * zeilenhoehe, rechterRand - text2 - breiteUnbeaufsichtigt, zeilenhoehe), kennung, flaggen)
            If breiteUnbeaufsichtigt > 0 Then
                Using strich As New Pen(symbol, 1.6F), grundstueck As New SolidBrush(symbol)
                    feld.DrawArc(strich, rechterRand - breiteUnbeaufsichtigt + 3, oben + 2 * zeilenhoehe + 2, 6, 8, HorchDauer, HorchDauer)
                    feld.FillRectangle(grundstueck, rechterRand - breiteUnbeaufsichtigt + 1, oben + 2 * zeilenhoehe + 7, AnzahlPorts, zeilenhoehe - AnzahlPorts)
                End Using
                TextRenderer.DrawText(feld, "Unbeaufsichtigt", FettSchrift, New Rectangle(rechterRand - breiteUnbeaufsichtigt + 14, oben + 2 * zeilenhoehe, breiteUnbeaufsichtigt - 14, zeilenhoehe), symbol, flaggen Or TextFormatFlags.Right)
            End If
            zusammenstellung.Render()
        End Using
    End Sub

    ' Eingabefeld in der Leiste zeichnen
    Private Sub PnlSuche_Paint(sender As Object, e As PaintEventArgs) Handles PnlSuche.Paint
        ' Width and height less one keep the outline's right and bottom edges inside the panel.
        Dim rand As New Rectangle(0, 0, PnlSuche.Width - 1, PnlSuche.Height - 1)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using strich As New Pen(Color.FromArgb(200, 204, 206))
            e.Graphics.FillRoundedRectangle(Brushes.White, rand, New Size(8, 8))
            e.Graphics.DrawRoundedRectangle(strich, rand, New Size(8, 8))
        End Using
    End Sub

    ' Leiste mit weichem Farbverlauf hinterlegen, eine Linie nach unten abgrenzen
    Private Sub Leiste_Paint(sender As Object, e As PaintEventArgs) Handles Leiste.Paint
        ' The brush rectangle reaches one pixel past each side so that its edge colours do not
        ' show at the borders of the toolbar.
        Using pinsel As New LinearGradientBrush(New Rectangle(-1, 0, Leiste.Width + 2, Leiste.Height), VerlaufLinks, Color.White, LinearGradientMode.Horizontal),
              strich As New Pen(Tuerkis)
            e.Graphics.FillRectangle(pinsel, Leiste.ClientRectangle)
            e.Graphics.DrawLine(strich, 0, Leiste.Height - 1, Leiste.Width, Leiste.Height - 1)
        End Using
    End Sub

    ' Suchtext verwerfen
    Private Sub BtnSucheLeer_Click(sender As Object, e As EventArgs) Handles BtnSucheLeer.Click
        TxtSuche.Clear()
        TxtSuche.Focus()
    End Sub

    ' Auswählen der Verbindung, wählbar über Kachel, Menü oder Schaltfläche
    Private Sub BtnVerbinden_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnVerbinden.Click, Liste.DoubleClick, MnuVerbinden.Click
        ' Ein Klick auf ein Symbol innerhalb der Kachel verbindet nicht
        If sender Is Liste AndAlso SymbolGeklickt Then SymbolGeklickt = False : Return
        ' The flag is cleared on every other path too, so a stale value cannot swallow a later
        ' double click.
        SymbolGeklickt = False
        ' Nur verbinden, wenn die Schaltfläche freigegeben ist
        If Not BtnVerbinden.Enabled Then Return
        ' A selected tile takes precedence over typed text; with neither, nothing happens.
        If Liste.SelectedItem IsNot Nothing Then
            Dim daten As String() = CType(Liste.SelectedItem, String())
            ZielId = daten(4).Replace(" ", "")
            ZielName = If(daten(0) <> "", daten(0), daten(3))
        ElseIf TxtSuche.Text.Trim <> "" Then
            ' Typed text is used as the target ID with all spaces removed, matching how tile IDs
            ' are keyed.
            ZielId = TxtSuche.Text.Replace(" ", "")
            ZielName = "ID " & TxtSuche.Text.Trim
        Else
            Return
        End If
        Verbinden(False)
    End Sub


    ''' <summary>
    ''' anteil is a fraction of the bar width, so 0.5 on a 300 pixel box fills 150 pixels. An empty
    ''' message hides the box, which through TrennenAnpassen also updates the disconnect button.
    ''' </summary>
    Private Sub FortschrittZeigen(anteil As Double, meldung As String)
        Fortschritt = anteil
        FortschrittText = meldung
        PicFortschritt.Visible = meldung <> ""
        PicFortschritt.Invalidate()
    End Sub

    ' Verbindungsfortschritt zeichnen: Balken nach Anteil, Text darüber
    Private Sub PicFortschritt_Paint(sender As Object, e As PaintEventArgs) Handles PicFortschritt.Paint
        Using pinsel As New SolidBrush(VerlaufLinks), strich As New Pen(Tuerkis)
            e.Graphics.FillRectangle(pinsel, 0, 0, CInt(PicFortschritt.Width * Fortschritt), PicFortschritt.Height)
            e.Graphics.DrawLine(strich, 0, 0, PicFortschritt.Width, 0)
        End Using
        TextRenderer.DrawText(e.Graphics, FortschrittText, Liste.Font, PicFortschritt.ClientRectangle, Color.FromArgb(27, Versionsnummer, 46), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
    End Sub

    Private Sub BtnTrennen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnTrennen.Click
        ' Both flags are set before the listener and the connection are shut down, so they are
        ' already in place when the shutdown takes effect. The null-conditional calls make the
        ' click harmless when neither exists.
        Getrennt = True
        Neustart = False
        Lauscher?.Stop()
        Verbindung?.Close()
    End Sub

    Private Sub TrennenAnpassen(ByVal sender As Object, ByVal e As EventArgs) Handles Flaeche.VisibleChanged, PicFortschritt.VisibleChanged
        ' The button is usable while a connection is being set up or while the remote picture is
        ' shown.
        BtnTrennen.Enabled = PicFortschritt.Visible OrElse Flaeche.Visible
        ' Während des Verbindungsaufbaus bricht die Schaltfläche den Aufbau ab
        Beschriftungen(BtnTrennen) = If(PicFortschritt.Visible, "Abbrechen", "Trennen")
        Tipp.SetToolTip(BtnTrennen, Beschriftungen(BtnTrennen))
        ' Beschriftungskürzung an neue Schaltflächenbreite anpassen
        LeisteAnpassen(Nothing, EventArgs.Empty)
    End Sub

    ' Aufklappen der Listen-Kontextmenüs
    Private Sub ListenMenue_Opening(sender As Object, e As EventArgs) Handles ListenMenue.Opening
        For index As Integer = 0 To FilterPunkte.Length - 1
            ' A menu item's position in FilterPunkte is the stored filter number less one.
            FilterPunkte(index).Checked = Einstellungen.Filter = index + 1
        Next
        ' Vorhandene Aufzeichnungen des gewählten Kunden auflisten
        MnuAufzeichnungen.DropDownItems.Clear()
        If Liste.SelectedItem IsNot Nothing AndAlso IO.Directory.Exists(Einstellungen.AufzeichnungOrdner) Then
            ' Only files named with the selected tile's space-free ID, a space and an .mp4
            ' extension are listed, sorted by path in descending order. Each entry carries the
            ' file name without extension and is handled by AufzeichnungAbspielen.
            For Each pfad As String In IO.Directory.GetFiles(Einstellungen.AufzeichnungOrdner,
                    CType(Liste.SelectedItem, String())(4).Replace(" ", "") & " *.mp4").OrderByDescending(Function(x) x)
                MnuAufzeichnungen.DropDownItems.Add(IO.Path.GetFileNameWithoutExtension(pfad), Nothing, AddressOf AufzeichnungAbspielen)
            Next
        End If
        ' Without matching recordings the submenu is greyed out instead of opening empty.
        MnuAufzeichnungen.Enabled = MnuAufzeichnungen.DropDownItems.Count > 0
    End Sub

    Private Sub MnuOrdner_Click(sender As Object, e As EventArgs) Handles MnuOrdner.Click
        ' Creating the folder first lets Explorer open it even before any recording exists; an
        ' existing folder is left as it is.
        IO.Directory.CreateDirectory(Einstellungen.AufzeichnungOrdner)
        Diagnostics.Process.Start("explorer.exe", $"""{Einstellungen.AufzeichnungOrdner}""")
    End Sub

    Private Sub LeistenMenue_Click(sender As Object, e As EventArgs) Handles MnuHandbuch.Click, MnuHomepage.Click, MnuLizenzen.Click
        ' The Tag of the manual and homepage items holds the file or address to open.
        Dim ziel As String = CStr(DirectCast(sender, ToolStripMenuItem).Tag)
        If sender Is MnuLizenzen Then
            ' Die Lizenztexte liegen als eingebettete Ressource vor und werden zum Öffnen in eine temporäre Datei kopiert.
            ziel = IO.Path.Combine(IO.Path.GetTempPath(), "FenviLor Drittanbieter-Lizenzen.txt")
            ' File.Create truncates the temporary copy, so each click writes the licence text
            ' afresh.
            Using quelle As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Drittanbieter-Lizenzen.txt"), datei As IO.FileStream = IO.File.Create(ziel)
                quelle.CopyTo(datei)
            End Using
        End If

        ' UseShellExecute is needed under .NET for a file or URL to open with its associated
        ' program. Mono on Linux starts no opener that way: there xdg-open gets the file or URL.
        Diagnostics.Process.Start(If(Type.GetType("Mono.Runtime") Is Nothing, New ProcessStartInfo(ziel) With {.UseShellExecute = True}, New ProcessStartInfo("xdg-open", $"""{ziel}""")))
    End Sub

    ' Schaltfläche zum Wählen eines anderen Anzeigeschirms angeklickt: Bild gleitend ausblenden
    Private Sub SchirmGewaehlt(sender As Object, e As EventArgs) Handles OptSchirm1.CheckedChanged, OptSchirm2.CheckedChanged, OptSchirmAlle.CheckedChanged
        ' A fade-out is started; the actual switch happens in BlendeTakt_Tick once the picture is
        ' fully covered.
        Ausblenden = True
        BlendeTakt.Start()
    End Sub

    ' Schleier abwechselnd ein- oder ausblenden
    Private Sub BlendeTakt_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles BlendeTakt.Tick
        ' Steps of 51 take the veil from clear to opaque, or back, in five ticks (255 / 51 = 5),
        ' and the clamp keeps Blende within 0 to 255.
        Blende = Math.Clamp(Blende + If(Ausblenden, 51, -51), 0, 255)
        Anzeige.Invalidate()
        If Blende = 0 OrElse Blende = 255 Then BlendeTakt.Stop()
        ' Sobald der Schirm unsichtbar ist, auf den neu gewählten umschalten
        If Blende = 255 Then Anordnen(Nothing, EventArgs.Empty)
    End Sub

    ' Mauszeiger und Schleier zeichnen
    Private Sub Anzeige_Paint(sender As Object, e As PaintEventArgs) Handles Anzeige.Paint
        If ZeigerBild IsNot Nothing Then
            e.Graphics.DrawImage(ZeigerBild, ZeigerFeld())
        End If
        ' The veil uses the colour of Flaeche at alpha Blende, so at 255 the picture blends
        ' completely into the surrounding area.
        If Blende <> 0 Then
            Using schleier As New SolidBrush(Color.FromArgb(Blende, Flaeche.BackColor))
                e.Graphics.FillRectangle(schleier, Anzeige.ClientRectangle)
            End Using
        End If
    End Sub

    ' Lage und Größe des Mauszeigers auf die Anzeige umrechnen
    Private Function ZeigerFeld() As Rectangle
        ' Coordinates in the remote screen's pixels are scaled to the displayed size, and the
        ' extra pixel keeps integer division from shrinking the cursor. Example: remote width
        ' 1920, display width 960, cursor at X 400 and 32 pixels wide gives X 200 and width 17.
        ' OriginalBreite and OriginalHoehe must already have been set by Anordnen.
        Return New Rectangle(ZeigerOrt.X * Anzeige.Width \ OriginalBreite,
                             ZeigerOrt.Y * Anzeige.Height \ OriginalHoehe,
                             ZeigerBild.Width * Anzeige.Width \ OriginalBreite + 1,
                             ZeigerBild.Height * Anzeige.Height \ OriginalHoehe + 1)
    End Function

    ' Das Bild passend zur Fenstergröße vergrößern oder verkleinern.
    Private Sub Anordnen(sender As Object, e As EventArgs) Handles OptAngepasst.CheckedChanged, Flaeche.Resize
        ' Index 1 and 2 pick a single screen and 0 stands for all screens, matching the layout of
        ' SchirmBereiche.
        Bildschirm = If(OptSchirm1.Checked, 1, If(OptSchirm2.Checked, 2, 0))
        Dim inhalt As Size = Flaeche.ClientSize
        ' Without screen data or with a collapsed surface there is nothing to lay out, and the
        ' later divisions would be invalid.
        If SchirmBereiche Is Nothing OrElse inhalt.Width <= 0 OrElse inhalt.Height <= 0 Then Return
        OriginalBreite = SchirmBereiche(Bildschirm).Width
        OriginalHoehe = SchirmBereiche(Bildschirm).Height
        Dim faktor As Double = 1
        ' The factor is capped at 1, so the picture is only ever shrunk to fit and never enlarged.
        ' Example: 1920 by 1080 in a 960 by 720 surface gives min(0.5, 0.667) = 0.5, hence 960 by
        ' 540.
        If OptAngepasst.Checked Then faktor = Math.Min(1, Math.Min(inhalt.Width / OriginalBreite, inhalt.Height / OriginalHoehe))
        Dim breite As Integer = CInt(OriginalBreite * faktor)
        Dim hoehe As Integer = CInt(OriginalHoehe * faktor)
        ' Centring is added to the scroll position so that a scrolled surface still places the
        ' picture correctly; in the example above the top offset is (720 - 540) \ 2 = 90.
        Anzeige.SetBounds(Math.Max(0, (inhalt.Width - breite) \ 2) + Flaeche.AutoScrollPosition.X,
                          Math.Max(0, (inhalt.Height - hoehe) \ 2) + Flaeche.AutoScrollPosition.Y, breite, hoehe)
        ' The layout is finished before MeldungSenden is called.
        MeldungSenden(Nothing, EventArgs.Empty)
    End Sub

    Private Sub OptOriginal_Click(sender As Object, e As EventArgs) Handles OptOriginal.Click
        ' The window is resized only when the picture is shown and the window is neither maximized
        ' nor minimized.
        If Flaeche.Visible AndAlso WindowState = FormWindowState.Normal Then
            Dim arbeitsfeld As Rectangle = Screen.FromControl(Me).WorkingArea
            ' Fenstergröße so wählen, dass das Bild in Originalgröße hineinpasst
            Dim breite As Integer = Width + OriginalBreite - Flaeche.Width
            Dim höhe As Integer = Height + OriginalHoehe - Flaeche.Height
            If breite <= arbeitsfeld.Width AndAlso höhe <= arbeitsfeld.Height Then
                ' Fenster im Arbeitsbereich zentrieren
                Anzeige.Location = Flaeche.AutoScrollPosition
                SetBounds(arbeitsfeld.Left + (arbeitsfeld.Width - breite) \ 2, arbeitsfeld.Top + (arbeitsfeld.Height - höhe) \ 2, breite, höhe)
            End If
        End If
    End Sub

    Private Sub VollbildUmschalten(ByVal sender As Object, ByVal e As EventArgs) Handles BtnVollbild.Click, BtnVollbildEnde.Click
        If Not Flaeche.Visible Then Return
        ' Full screen is recognised by the visible tab, because Lasche is shown only in that mode.
        Dim einschalten As Boolean = Not Lasche.Visible
        ' Beim Einschalten eines Vollbilds den vorherigen Fensterzustand merken, um später dorthin zurückzukehren
        If einschalten Then
            FensterVorVollbild = WindowState
            ' Aufgeklappte Bereiche einklappen
            ChkEinstellungen.Checked = False
            ChkVerlauf.Checked = False
            ' The screen selector moves onto the tab, so it stays reachable while the toolbar is
            ' hidden.
            Lasche.Controls.Add(SchirmLeiste)
        Else
            Leiste.Controls.Add(SchirmLeiste)
            ' Putting it back right after OptAngepasst restores its place in the toolbar's layout
            ' order.
            Leiste.Controls.SetChildIndex(SchirmLeiste, Leiste.Controls.GetChildIndex(OptAngepasst) + 1)
        End If
        Leiste.Visible = Not einschalten
        ' Erst den Fensterzustand zurücksetzen und den Rahmen umstellen, dann den neuen Zustand herstellen
        Padding = New Padding(0, If(einschalten, 0, Leiste.Height), 0, 0)
        Lasche.Visible = einschalten
        WindowState = FormWindowState.Normal
        FormBorderStyle = If(einschalten, FormBorderStyle.None, FormBorderStyle.Sizable)
        WindowState = If(einschalten, FormWindowState.Maximized, FensterVorVollbild)
        ' The tab sits centred on the bottom edge of the window's client area.
        Lasche.Location = New Point((ClientSize.Width - Lasche.Width) \ 2, ClientSize.Height - Lasche.Height)
        ' Lasche vor die Anzeige holen
        Lasche.BringToFront()
    End Sub

    Private Sub LeisteAnpassen(ByVal sender As Object, ByVal e As EventArgs) Handles Leiste.Resize, SchirmLeiste.VisibleChanged, BtnHorchen.VisibleChanged
        ' Erst mit ausgeschriebener Beschriftung, dann ohne Beschriftung passen versuchen
        For Each abkuerzen As Boolean In New Boolean() {False, True}
            For Each schaltfläche As KeyValuePair(Of ButtonBase, String) In Beschriftungen
                schaltfläche.Key.Text = If(abkuerzen, "", schaltfläche.Value)
            Next
            LblQualitaet.Visible = Not abkuerzen
            If Leiste.PreferredSize.Width <= Leiste.ClientSize.Width Then Exit For
        Next
        ' Hintergrundfarbe des Reglers an den Farbverlauf der Leiste an seiner Stelle anpassen
        Dim anteil As Double = Math.Min(1, (Regler.Left + Regler.Width / 2) / Math.Max(1, Leiste.Width))
        ' Each channel is blended from VerlaufLinks towards white, like the toolbar gradient: a
        ' red of 200 at fraction 0.5 becomes 200 + 55 × 0.5 = 227.5, which CInt rounds to 228.
        Regler.BackColor = Color.FromArgb(CInt(VerlaufLinks.R + (255 - VerlaufLinks.R) * anteil),
                                          CInt(VerlaufLinks.G + (255 - VerlaufLinks.G) * anteil),
                                          CInt(VerlaufLinks.B + (255 - VerlaufLinks.B) * anteil))
        ' Passing True repaints the child controls as well, so they show the new captions and
        ' colours.
        Leiste.Invalidate(True)
    End Sub

    Private Sub BtnNeustart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnNeustart.Click
        ' Eine Verbindung muss bestehen, vor dem Neustart muss nachgefragt werden
        If Schreiber IsNot Nothing _
                AndAlso MessageBox.Show($"Windows auf {ZielName} jetzt neu starten?" & vbNewLine & vbNewLine &
                "Offene Programme werden dort ohne Rückfrage geschlossen, nicht Gespeichertes geht verloren." & vbNewLine &
                "Der Viewer verbindet sich wieder, sobald der Kunden-PC angemeldet ist.",
                "FenviLor", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes _
                AndAlso Schreiber IsNot Nothing Then
            ' The flag is set before the command byte is written and Abschicken is called.
            Neustart = True
            ' Neustart-Befehl senden
            Schreiber.Write(CByte(3))
            Abschicken()
        End If
    End Sub

    ' Vor dem Schließen die offene Aufzeichnung fest abspeichern
    Private Sub AufzeichnungBeenden(sender As Object, e As EventArgs) Handles Me.FormClosed
        If Aufzeichnung IsNot Nothing Then
            Try
                Aufzeichnung.Finalize()
            Catch ex As Exception
                MessageBox.Show("Die Aufzeichnung konnte nicht abgeschlossen werden: " & ex.Message, "FenviLor")
            End Try
            ' Dispose and the Media Foundation shutdown run even when finalizing failed and the
            ' error was shown. The shutdown is called only if a recording was open.
            Aufzeichnung.Dispose()
            Aufzeichnung = Nothing
            Vortice.MediaFoundation.MediaFactory.MFShutdown()
        End If
    End Sub

    Private Sub LblGriff_MouseMove(sender As Object, e As MouseEventArgs) Handles LblGriff.MouseMove
        If e.Button = MouseButtons.Left Then
            ' While the left button is held, the tab follows the cursor with the grip's centre
            ' under it, clamped so that it stays within the window's width.
            Lasche.Left = Math.Clamp(PointToClient(Cursor.Position).X - LblGriff.Left - LblGriff.Width \ 2, 0, ClientSize.Width - Lasche.Width)
        End If
    End Sub

End Class
