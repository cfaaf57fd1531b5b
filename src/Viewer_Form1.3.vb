' Fills and drives the owner-drawn client tile list of the viewer window. ListeFuellen merges the
' server's client array in Clients with locally seen entries in Lokale, then filters by the search
' text or the display filter. It sorts the tiles and writes them into Liste, redrawing only
' changed tiles when the order is unchanged. Liste_Resize sets column widths, and the mouse
' handlers track the hovered tile and hit-test the three tile icons laid out by KachelSymbole.
' Every list item is a nine-element String array whose index 4 holds the formatted id, and an
' empty id marks the placeholder row.
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Net.Sockets
Imports System.Drawing.Imaging

Partial Public Class Viewer_Form1
    Inherits Form
    Implements IMessageFilter

    Private Sub ListeFuellen(sender As Object, e As EventArgs) Handles TxtSuche.TextChanged
        ' Remembers the selected tile's formatted id so the selection can be restored after a full
        ' rebuild.
        Dim auswahl = If(Liste.SelectedItem Is Nothing, "", CType(Liste.SelectedItem, String())(4))
        Dim eingabe = TxtSuche.Text.Trim
        Dim clientsListe = If(Clients.ValueKind = JsonValueKind.Array, Clients.EnumerateArray.ToList, New List(Of JsonElement))
        Dim onlineIds = clientsListe.Select(Function(zeile) zeile.GetProperty("id").GetInt32.ToString).ToHashSet
        ' Locally seen clients are added only when the server list lacks their id, so each id
        ' appears once.
        clientsListe.AddRange(Lokale.Where(Function(l) Not onlineIds.Contains(l.Key)).Select(Function(l) l.Value.Item1))
        ClientAnzahl = clientsListe.Count
        Dim eintraege As New List(Of (String(), Boolean, Date, Boolean, Integer))
        For Each zeile In clientsListe
            Dim id = zeile.GetProperty("id").GetInt32
            Dim lokal As (JsonElement, Date)
            Dim live As Boolean
            ' An entry in Lokale takes precedence for the online, connected and unattended states,
            ' while alias, name, user and last contact always come from the merged row.
            live = Lokale.TryGetValue(id.ToString, lokal)
            Dim daten = If(live, lokal.Item1, zeile)
            Dim online = daten.GetProperty("online").GetInt32 = 1
            Dim favorit = Einstellungen.Favoriten.Contains(id.ToString)
            Dim kontaktWert As JsonElement
            Dim kontakt = If(zeile.TryGetProperty("kontakt", kontaktWert),
                             DateTime.Parse(kontaktWert.GetString, Globalization.CultureInfo.InvariantCulture), DateTime.MinValue)
            Dim eintrag = {zeile.GetProperty("alias").GetString,
                          zeile.GetProperty("name").GetString & " | " & zeile.GetProperty("systeminfo").GetString,
                          zeile.GetProperty("benutzer").GetString,
                          zeile.GetProperty("name").GetString,
                          id.ToString(If(id < 100000, "00 000", "000 000 000")),
                          If(Not Neustart OrElse id.ToString <> ZielId, If(online,
                                If(daten.GetProperty("verbunden").GetInt32 = 1, "verbunden", "bereit"), "offline"),
                             "Neustart"),
                          daten.GetProperty("unbeaufsichtigt").GetInt32.ToString(),
                          If(online, "", " · zuletzt " & kontakt.ToString("dd.MM.yyyy HH:mm")),
                          If(live, "1", "0")}
            If eingabe <> "" Then
                ' The id match ignores spaces in the input, so "01 234" and "01234" both find id
                ' 1234. Text matching on alias, name|systeminfo, user and name is case-sensitive.
                If Not (id.ToString.Contains(eingabe.Replace(" ", "")) OrElse eintrag.Take(4).Any(Function(wort) wort.Contains(eingabe))) Then Continue For
            Else
                ' AndAlso binds tighter than OrElse. Filter 4 shows only live entries, 3 only
                ' favourites, and 2 favourites or known ids. Any other value shows all. A search
                ' bypasses the filter.
                If Einstellungen.Filter = 4 AndAlso Not live OrElse
                   Einstellungen.Filter = 3 AndAlso Not favorit OrElse
                   Einstellungen.Filter = 2 AndAlso Not favorit AndAlso Not Bekannt.Contains(id.ToString) Then Continue For
            End If
            eintraege.Add((eintrag, online, kontakt, favorit, id))
        Next
        ' Favourites come first, sorted by id. Non-favourite online clients follow, sorted by id.
        ' Offline clients come last, newest contact first.
        Dim sortierte As List(Of String()) = eintraege.Where(Function(k) k.Item4).OrderBy(Function(k) k.Item5).Concat(
                eintraege.Where(Function(k) Not k.Item4 AndAlso k.Item2).OrderBy(Function(k) k.Item5)).Concat(
                eintraege.Where(Function(k) Not k.Item4 AndAlso Not k.Item2).OrderByDescending(Function(k) k.Item3)).
            Select(Function(k) k.Item1).ToList
        ' The placeholder row has an empty id and "0" flags. MouseDown ignores it and
        ' SelectedIndexChanged clears any selection of it.
        If sortierte.Count = 0 Then sortierte.Add(
            {If(ClientAnzahl = 0, "Kein Sender gefunden", "Kein Client in dieser Ansicht"),
             If(ClientAnzahl > 0,
                If(ClientAnzahl = 1, "1 Client ist", $"{ClientAnzahl} Clients sind") &
                " durch die Suche oder den Anzeigefilter ausgeblendet. Den Anzeigefilter ändert ein Rechtsklick in " &
                "die Liste.",
                "Am Kunden-PC FenviLor Quicksupport starten, seine ID ins Feld ID eingeben, dann Verbinden. Clients " &
                "im lokalen Netz erscheinen hier von selbst."),
             "", "", "", "", "0", "", "0"})
        ' When the id order is unchanged, only tiles whose content differs are replaced, and only
        ' their rectangles are invalidated, which avoids clearing and repainting the whole list.
        If sortierte.Select(Function(k) k(4)).
            SequenceEqual(Liste.Items.Cast(Of String())().Select(Function(k) k(4))) Then
            For i = 0 To sortierte.Count - 1
                If sortierte(i).SequenceEqual(DirectCast(Liste.Items(i), String())) Then Continue For
                Liste.Items(i) = sortierte(i)
                With Liste.GetItemRectangle(i)
                    InvalidateRect(Liste.Handle, {.Left, .Top, .Right, .Bottom}, False)
                End With
            Next
        Else
            Liste.BeginUpdate()
            Liste.Items.Clear()
            Liste.Items.AddRange(sortierte.ToArray)
            ' FindIndex yields -1 when the previously selected id has vanished, which leaves
            ' nothing selected.
            Liste.SelectedIndex = sortierte.FindIndex(Function(k) k(4) = auswahl)
            Liste_Resize(Nothing, EventArgs.Empty)
            Liste.EndUpdate()
        End If
    End Sub

    Private Sub Liste_Resize(sender As Object, e As EventArgs) Handles MyBase.Load, Liste.Resize
        Dim breite = Math.Max(400, Liste.ClientSize.Width)
        ' Despite its name, zeilen is the number of columns needed: item count divided by the
        ' tiles that fit in one column. The Max(1, …) guards against a list shorter than one item.
        Dim zeilen = CInt(Math.Ceiling(Liste.Items.Count / Math.Max(1, Liste.ClientSize.Height \ Liste.ItemHeight)))
        ' Columns are capped so none is narrower than 400 pixels. For example, width 1000, three
        ' tiles per column and 7 items give zeilen 3, clamped to 2, so ColumnWidth is 500. breite
        ' is at least 400, so the clamp's upper bound is at least 1.
        Liste.ColumnWidth = breite \ Math.Clamp(zeilen, 1, breite \ 400)
    End Sub

    ''' <summary>
    ''' MouseLeave also lands here. The cursor is then outside every tile, so the hover mark is
    ''' cleared.
    ''' </summary>
    Private Sub Liste_MouseMove(sender As Object, e As EventArgs) Handles Liste.MouseMove, Liste.MouseLeave
        Dim kachel = Liste.IndexFromPoint(Liste.PointToClient(System.Windows.Forms.Cursor.Position))
        If kachel = MausKachel Then Exit Sub
        For Each alt In {MausKachel, kachel}
            If alt < 0 OrElse alt >= Liste.Items.Count Then Continue For
            With Liste.GetItemRectangle(alt)
                InvalidateRect(Liste.Handle, {.Left, .Top, .Right, .Bottom}, False)
            End With
        Next
        MausKachel = kachel
        ' The hovered tile's id, without spaces, is recorded in EiligIds.
        If kachel >= 0 Then EiligIds.Add(CType(Liste.Items(kachel), String())(4).Replace(" ", ""))
    End Sub

    Private Sub Liste_MouseDown(sender As Object, e As MouseEventArgs) Handles Liste.MouseDown
        Dim kachel = Liste.IndexFromPoint(e.Location)
        ' A right click on empty space sets the index to -1 and so clears the selection.
        If kachel >= 0 OrElse e.Button = MouseButtons.Right Then Liste.SelectedIndex = kachel
        If e.Button <> MouseButtons.Left OrElse kachel < 0 OrElse
           CType(Liste.Items(kachel), String())(4) = "" Then Exit Sub
        Dim symbole = KachelSymbole(Liste.GetItemRectangle(kachel))
        If symbole.Item1.Contains(e.Location) Then
            Dim id = CType(Liste.Items(kachel), String())(4).Replace(" ", "")
            ' Remove returns False when the id was not a favourite, so one click toggles it. The
            ' settings file is rewritten immediately.
            If Not Einstellungen.Favoriten.Remove(id) Then Einstellungen.Favoriten.Add(id)
            IO.File.WriteAllText(Datei, JsonSerializer.Serialize(Einstellungen, New JsonSerializerOptions With {.WriteIndented = True}))
            ' SymbolGeklickt flags that the click hit an icon rather than the tile itself.
            SymbolGeklickt = True
            ListeFuellen(Nothing, EventArgs.Empty)
        ElseIf symbole.Item3.Contains(e.Location) Then
            SymbolGeklickt = True
            BtnLoeschen_Click(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub Liste_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Liste.SelectedIndexChanged
        ' Keeps the placeholder row unselectable.
        If Liste.SelectedItem IsNot Nothing AndAlso CType(Liste.SelectedItem, String())(4) = "" Then
            Liste.SelectedIndex = -1
        End If
    End Sub

    Private Function KachelSymbole(rahmen As Rectangle) As (Rectangle, Rectangle, Rectangle)
        Dim innen = Rectangle.Inflate(rahmen, -6, -6)
        ' Centres the 20-pixel icons vertically on a line of IdSchrift, 13 pixels below the inner
        ' top edge.
        Dim oben = innen.Y + 13 + (IdSchrift.Height - 20) \ 2
        ' Lays out the icons right to left, 13 pixels from the inner right edge with 4-pixel gaps.
        ' An inner right edge of 400 puts them at x 319, 343 and 367, returned as favourite,
        ' middle and delete.
        Dim loeschen As New Rectangle(innen.Right - 13 - 20, oben, 20, 20)
        Dim mitte As New Rectangle(loeschen.Left - 4 - 20, oben, 20, 20)
        Return (New Rectangle(mitte.Left - 4 - 20, oben, 20, 20), mitte, loeschen)
    End Function

End Class
