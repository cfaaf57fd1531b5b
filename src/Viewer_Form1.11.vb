Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports Mono.Nat

Partial Public Class Viewer_Form1

    ' Qualität in Prozent neben dem Regler
    Private Sub Viewer_Skalieren(sender As Object, e As EventArgs)
        LblProzent.Text = $"{Regler.Value * AnzahlPorts} %"
    End Sub

    ' Leistungskurven bei neuer Größe neu zeichnen
    Private Sub VerlaufScrollen(sender As Object, e As EventArgs)
        Verlauf.Invalidate()
    End Sub

    ' Die Sitzung läuft auf einem Thread des Pools
    Private Sub Hauptthread(zustand As Object)
        Empfangen()
    End Sub

    ' Die Sitzung steht: Bild statt Liste, Knöpfe frei, erste Einstellungen an den Sender, Tastaturhaken
    Private Sub Ergebnis(bildschirme As Rectangle())
        SchirmBereiche = bildschirme
        ' Das erste Rechteck umfasst alle Bildschirme, dann folgt eines je Bildschirm
        SchirmLeiste.Visible = bildschirme.Length > 2
        Neustart = False
        Liste.Visible = False
        Flaeche.Visible = True
        LblMeldung.Visible = False
        FortschrittZeigen(0, "")
        BtnVollbild.Enabled = True
        BtnNeustart.Enabled = True
        Cursor = Cursors.Default
        Anordnen(Nothing, EventArgs.Empty)
        HakenGriff = SetWindowsHookEx(13, Haken, GetModuleHandle(Nothing), 0)
    End Sub

    ' Die empfangenen Kacheln zeilenweise ins angezeigte Bild zeichnen; leere Kacheln sind unverändert
    Private Sub Teil(breite As Integer, hoehe As Integer, stueck As Integer, kacheln As List(Of (Breite As Integer, Hoehe As Integer, Fleisch As Byte())))
        If Anzeige.Image Is Nothing OrElse Anzeige.Image.Size <> New Size(breite, hoehe) Then Anzeige.Image?.Dispose() : Anzeige.Image = New Bitmap(breite, hoehe)
        Dim spalten = Math.Max(1, (breite + stueck - 1) \ stueck)
        Using zeichner = Graphics.FromImage(Anzeige.Image)
            For i = 0 To kacheln.Count - 1
                If kacheln(i).Fleisch.Length = 0 Then Continue For
                Using daten As New IO.MemoryStream(kacheln(i).Fleisch), bild = Image.FromStream(daten)
                    zeichner.DrawImage(bild, (i Mod spalten) * stueck, (i \ spalten) * stueck, kacheln(i).Breite, kacheln(i).Hoehe)
                End Using
            Next
        End Using
        ' Das erste Bild nach dem Wechsel des Bildschirms blendet wieder ein, erst wenn der Schleier ganz steht
        If Blende = 255 AndAlso Not BlendeTakt.Enabled Then Ausblenden = False : BlendeTakt.Start()
        Anzeige.Invalidate()
        BilderAngezeigt += 1
        AufzeichnungSchreiben()
        MeldungSenden(Nothing, EventArgs.Empty)
    End Sub

    Private AufzeichnungBild As Byte()
    Private Nachspielen As Vortice.MediaFoundation.IMFSourceReader

    ' Jede Sitzung wird aufgezeichnet, wenn ein Ordner eingestellt ist: das gezeigte Bild in festem Takt, in der Größe des ersten
    Private Sub AufzeichnungSchreiben()
        If Einstellungen.AufzeichnungOrdner = "" Then Return
        If Aufzeichnung Is Nothing Then
            IO.Directory.CreateDirectory(Einstellungen.AufzeichnungOrdner)
            ' H.264 in 4:2:0 braucht gerade Maße
            AufzeichnungRate = 10 : AufzeichnungBreite = Anzeige.Image.Width And Not 1 : AufzeichnungHoehe = Anzeige.Image.Height And Not 1
            Vortice.MediaFoundation.MediaFactory.MFStartup()
            Aufzeichnung = Vortice.MediaFoundation.MediaFactory.MFCreateSinkWriterFromURL(IO.Path.Combine(Einstellungen.AufzeichnungOrdner, $"{ZielId} {Now:yyyy-MM-dd HH.mm.ss}.mp4"), Nothing, Nothing)
            Aufzeichnung.AddStream(AufzeichnungBreite, AufzeichnungHoehe, AufzeichnungRate)
            Aufzeichnung.BeginWriting()
            AufzeichnungUhr.Restart()
            AufzeichnungNaechstes = 0
        End If
        AufzeichnungGeaendert = True
        ' Fehlende Takte wiederholen das letzte Bild, so stimmt die Länge
        While AufzeichnungUhr.ElapsedMilliseconds >= AufzeichnungNaechstes
            If AufzeichnungGeaendert Then
                Using bild As New Bitmap(AufzeichnungBreite, AufzeichnungHoehe, Imaging.PixelFormat.Format32bppRgb), zeichner = Graphics.FromImage(bild)
                    zeichner.DrawImage(Anzeige.Image, 0, 0, AufzeichnungBreite, AufzeichnungHoehe)
                    Dim daten = bild.LockBits(New Rectangle(Point.Empty, bild.Size), Imaging.ImageLockMode.ReadOnly, bild.PixelFormat)
                    ReDim AufzeichnungBild(AufzeichnungBreite * AufzeichnungHoehe * 4 - 1)
                    Runtime.InteropServices.Marshal.Copy(daten.Scan0, AufzeichnungBild, 0, AufzeichnungBild.Length)
                    bild.UnlockBits(daten)
                End Using
                AufzeichnungGeaendert = False
            End If
            Aufzeichnung.WriteSample(0, AufzeichnungBild)
            AufzeichnungNaechstes += 1000 \ AufzeichnungRate
        End While
    End Sub

    ' Form und Ort des entfernten Mauszeigers, die Form je Token nur einmal geladen
    Private Sub Maus(sichtbar As Boolean, ort As Point, token As Long, bild As Byte())
        If sichtbar AndAlso Not ZeigerFormen.ContainsKey(token) AndAlso bild.Length > 0 Then ZeigerFormen(token) = Image.FromStream(New IO.MemoryStream(bild))
        ZeigerBild = If(sichtbar, ZeigerFormen.GetValueOrDefault(token), Nothing)
        ZeigerOrt = ort
        Anzeige.Invalidate()
    End Sub

    Private Sub Status(titel As String, werte As Double())
        Text = titel
        Messwerte.Add(werte)
        Verlauf.Invalidate()
    End Sub

    ' Sitzung beenden, letztes Bild als Vorschau der Kachel, Grund zeigen oder neu verbinden
    Private Sub Klappe(fehler As Exception, meldung As String, ungueltig As Boolean, gehen As Boolean)
        If HakenGriff <> IntPtr.Zero Then UnhookWindowsHookEx(HakenGriff) : HakenGriff = IntPtr.Zero
        Schreiber = Nothing
        Verbindung?.Close() : Verbindung = Nothing
        ' Der Dateikanal schließt die Verbindung am Ende selbst noch einmal, daher bleibt das Feld gesetzt
        DateiVerbindung?.Close()
        AufzeichnungBeenden(Nothing, EventArgs.Empty)
        If Lasche.Visible Then VollbildUmschalten(Nothing, EventArgs.Empty)
        If Anzeige.Image IsNot Nothing Then
            Anzeige.Image.Save(IO.Path.Combine(VorschauOrdner, ZielId & ".jpg"), Imaging.ImageFormat.Jpeg)
            Vorschau.Remove(ZielId)
            Bekannt.Add(ZielId)
            Anzeige.Image = Nothing
        End If
        ZeigerBild = Nothing
        Flaeche.Visible = False
        SchirmLeiste.Visible = False
        Liste.Visible = True
        BtnVollbild.Enabled = False
        BtnNeustart.Enabled = False
        BtnVerbinden.Enabled = True
        Cursor = Cursors.Default
        LblMeldung.Visible = False
        FortschrittZeigen(0, "")
        If ungueltig Then
            Dim passwort = InputBox($"{ZielName} ist unbeaufsichtigt und verlangt ein Passwort:", "FenviLor")
            If passwort <> "" Then Einstellungen.Passwoerter(ZielId) = passwort : Verbinden(False)
        ElseIf Neustart Then
            Verbinden(True)
        ElseIf Getrennt Then
        ElseIf gehen Then
            MessageBox.Show($"{ZielName} ist nicht mehr erreichbar.", "FenviLor")
        ElseIf fehler IsNot Nothing Then
            MessageBox.Show(fehler.Message, "FenviLor")
        ElseIf meldung <> "" Then
            MessageBox.Show(ZielName & meldung, "FenviLor")
        End If
    End Sub

    ' Mausereignisse der Anzeige mit den Flags von Windows' mouse_event
    Private Sub Mausbewegung(sender As Object, e As MouseEventArgs)
        MausSenden(0, e)
    End Sub

    Private Sub MausDruck(sender As Object, e As MouseEventArgs)
        MausSenden(If(e.Button = MouseButtons.Right, &H8, If(e.Button = MouseButtons.Middle, &H20, &H2)), e)
    End Sub

    Private Sub MausAblassen(sender As Object, e As MouseEventArgs)
        MausSenden(If(e.Button = MouseButtons.Right, &H10, If(e.Button = MouseButtons.Middle, &H40, &H4)), e)
    End Sub

    ' Dateien auf dem Bild des Senders ablegen
    Private Sub Zustellen(sender As Object, e As DragEventArgs)
        e.Effect = If(Schreiber IsNot Nothing AndAlso e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    ' Die Stelle wird wie die Mausposition auf 0..65535 normiert
    Private Sub Fallenlassen(sender As Object, e As DragEventArgs)
        Dim Stelle = Anzeige.PointToClient(New Point(e.X, e.Y))
        Hochladen(e.Data.GetData(DataFormats.FileDrop), True, Math.Clamp(Stelle.X * &HFFFF \ Math.Max(1, Anzeige.Width - 1), 0, &HFFFF), Math.Clamp(Stelle.Y * &HFFFF \ Math.Max(1, Anzeige.Height - 1), 0, &HFFFF))
    End Sub

    ' Eine Aufzeichnung im Bildbereich des Fensters abspielen; ein Klick darauf hält sie an
    Private Async Sub AufzeichnungAbspielen(sender As Object, e As EventArgs)
        If Schreiber IsNot Nothing OrElse Nachspielen IsNot Nothing Then Return
        Vortice.MediaFoundation.MediaFactory.MFStartup()
        Dim leser = Vortice.MediaFoundation.MediaFactory.MFCreateSourceReaderFromURL(IO.Path.Combine(Einstellungen.AufzeichnungOrdner, CType(sender, ToolStripItem).Text & ".mp4"), Nothing)
        Nachspielen = leser
        Dim bereich As New Rectangle(0, 0, leser.Breite, leser.Hoehe)
        SchirmBereiche = {bereich, bereich, bereich}
        Liste.Visible = False
        Flaeche.Visible = True
        Anordnen(Nothing, EventArgs.Empty)
        Do
            Dim probe = Await Task.Run(Function() leser.ReadSample())
            If probe Is Nothing OrElse Nachspielen IsNot leser Then Exit Do
            Dim bild As New Bitmap(leser.Breite, leser.Hoehe, Imaging.PixelFormat.Format32bppRgb)
            Dim daten = bild.LockBits(bereich, Imaging.ImageLockMode.WriteOnly, bild.PixelFormat)
            Runtime.InteropServices.Marshal.Copy(probe, 0, daten.Scan0, probe.Length)
            bild.UnlockBits(daten)
            Anzeige.Image?.Dispose()
            Anzeige.Image = bild
            If Blende = 255 AndAlso Not BlendeTakt.Enabled Then Ausblenden = False : BlendeTakt.Start()
            Await Task.Delay(CInt(1000 / leser.Rate))
        Loop
    End Sub

    Private Sub Nachspielen_Anhalten(sender As Object, e As MouseEventArgs)
        ' In einer Sitzung ist ein Klick Eingabe für den Sender, keine Wiedergabe
        If Schreiber IsNot Nothing OrElse Nachspielen Is Nothing Then Return
        Nachspielen.Dispose()
        Nachspielen = Nothing
        Vortice.MediaFoundation.MediaFactory.MFShutdown()
        Anzeige.Image = Nothing
        Flaeche.Visible = False
        Liste.Visible = True
    End Sub

    ' Über ein Relay: Haupt-, dann Dateikanal zum ersten erreichbaren der Liste ("Host:Port", durch Kommas getrennt),
    ' jeder Kanal meldet sich mit dem Ticket und seiner Nummer an
    Private Function VermittlungZuMir(ticket As String, relays As String) As (TcpClient, TcpClient)
        Dim Fehler As Exception = Nothing
        For Each Relay In relays.Split({","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            Try
                Dim Trenner = Relay.LastIndexOf(":"c)
                Dim Kanaele = {0, 1}.Select(Function(nummer)
                                                Dim Kanal As New TcpClient(Relay.Substring(0, Trenner), CInt(Relay.Substring(Trenner + 1)))
                                                Dim Anmeldung = System.Text.Encoding.ASCII.GetBytes($"{ticket}|{nummer}{vbLf}")
                                                Kanal.GetStream.Write(Anmeldung, 0, Anmeldung.Length)
                                                Return Kanal
                                            End Function).ToArray
                Return (Kanaele(0), Kanaele(1))
            Catch ex As Exception
                Fehler = ex
            End Try
        Next
        Throw New IO.IOException($"Kein Relay erreichbar ({relays}): {Fehler?.Message}")
    End Function

    ' Gefundener Router: der, auf den der Portweiterleitungstest unter seiner Adresse wartet, sonst der eigene
    Private Sub UPnP_auto(sender As Object, e As DeviceEventArgs)
        Dim adresse = e.Device.DeviceEndpoint.Address
        If VorRouter.ContainsKey(adresse) Then VorRouter(adresse) = e.Device Else Router = e.Device
    End Sub

    ' Eine Kachel ist ein Client, wenn sie alle Felder bis zum gefragten hat und eine ID (der Platzhalter hat keine)
    Private Function CHSteckdose(eintrag As String(), feld As Integer) As Boolean
        Return eintrag.Length > feld AndAlso eintrag(4) <> ""
    End Function

    ' Die geladene neue Version trägt eine gültige Authenticode-Signatur von torlevia.at Software OG
    Private Function neu_korrekt_signiert() As Boolean
        Try
            Dim signierer As New X509Certificate2(X509Certificate.CreateFromSignedFile(Application.ExecutablePath & ".neu"))
            Return signierer.GetNameInfo(X509NameType.SimpleName, False) = "torlevia.at Software OG" AndAlso signierer.Verify()
        Catch
            Return False
        End Try
    End Function

End Class
