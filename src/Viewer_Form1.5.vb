' The viewer side of a remote session. Empfangen runs on a background thread: it checks the
' revision, sets up TLS, checks the session code and sends the password, waits for consent, opens
' the file channel, then reads deflate-compressed frames and pointer updates and hands them to the
' UI thread. UI events, the message filter and the keyboard hook send settings, mouse and keys
' through Schreiber, which stays Nothing until the handshake ends and is cleared when a flush
' fails. File and clipboard transfers go over DateiKanal, which is written under a lock and read
' by DateiEmpfang on the thread pool; the Zusagen and Erwartet queues pair each request with its
' replies in FIFO order.
Imports System.Net.Sockets, System.Security.Cryptography.X509Certificates, System.Security.Cryptography, System.Net.Security
Imports System.Runtime.InteropServices
Imports Mono.Nat
Imports System.IO, System.Threading.Tasks

Partial Public Class Viewer_Form1
    Inherits Form
    Implements IMessageFilter


    ''' <summary>
    ''' Scrolls the view while the pointer sits near an edge of Flaeche, and while dragging with the
    ''' pointer outside it (Anzeige has capture). It only runs while a session exists and this form
    ''' is active, and not while the pointer is over Lasche.
    ''' </summary>
    Private Sub RollTakt_Tick(sender As Object, e As EventArgs) Handles RollTakt.Tick
        If Schreiber Is Nothing OrElse Form.ActiveForm IsNot Me Then Exit Sub
        Dim Zeiger = Flaeche.PointToClient(Cursor.Position)
        Dim Rahmen = Flaeche.ClientRectangle
        If Not Rahmen.Contains(Zeiger) AndAlso Not Anzeige.Capture Then Exit Sub
        If Lasche.Visible AndAlso Lasche.Bounds.Contains(PointToClient(Cursor.Position)) Then Exit Sub

        ' RandZone is 30 px at 96 DPI and 45 px at 144 DPI. dx grows toward the right edge and
        ' goes negative toward the left. With a width of 800 and X = 790 it is 20, which scrolls
        ' by 10; with X = 5 it is -25, which scrolls by -12, since \ truncates toward zero. dy
        ' works the same way vertically.
        Dim RandZone = 30 * DeviceDpi \ 96, dx = Math.Clamp(Zeiger.X - (Rahmen.Width - RandZone), 0, RandZone) - Math.Clamp(RandZone - Zeiger.X, 0, RandZone),
            dy = Math.Clamp(Zeiger.Y - (Rahmen.Height - RandZone), 0, RandZone) - Math.Clamp(RandZone - Zeiger.Y, 0, RandZone) : If dx = 0 AndAlso dy = 0 Then Exit Sub
        Dim AltRolle = Flaeche.AutoScrollPosition
        ' AutoScrollPosition reads back as negative offsets but is set with positive ones, hence
        ' the sign flip.
        Flaeche.AutoScrollPosition = New Point(-AltRolle.X + dx \ 2, -AltRolle.Y + dy \ 2)
        ' At a scroll limit the position does not change, so no move is sent.
        If Flaeche.AutoScrollPosition = AltRolle Then Exit Sub
        Dim zZg = Anzeige.PointToClient(Cursor.Position)
        ' A move with no buttons (flags 0) keeps the remote pointer under the content that just
        ' slid beneath the cursor.
        MausSenden(0, New MouseEventArgs(Nothing, 0, zZg.X, zZg.Y, 0))
    End Sub

    ''' <summary>
    ''' Every sender writes into Schreiber and then calls this. If the flush fails, Schreiber is
    ''' cleared and the socket closed, so every later sender stops at its Schreiber Is Nothing
    ''' check.
    ''' </summary>
    Private Sub Abschicken()
        Try
            Schreiber.Flush()
        Catch ex As Exception
            Schreiber = Nothing
            Verbindung?.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Message type 0 carries the current quality and view settings. When minimized, the frames in
    ''' flight drop to 1 and the sender's pointer is turned off.
    ''' </summary>
    Private Sub MeldungSenden(sender As Object, e As EventArgs) Handles Regler.ValueChanged
        If Schreiber Is Nothing Then Exit Sub
        Dim schlafmuetz = Me.WindowState = FormWindowState.Minimized
        Schreiber.Write(CByte(0))
        ' Over the relay, a value of 1 gives 20 and 10 gives 90, by integer division: (10-1)*70\9
        ' = 70. In direct mode the value is multiplied by AnzahlPorts.
        Schreiber.Write(CByte(If(UeberRelay, 20 + (Regler.Value - 1) * 70 \ 9, Regler.Value * AnzahlPorts))) ' zwischen 20% und 90% der Uplink-Bandbreite beim Relay
        ' The reported size never exceeds the remote original, so a view larger than the source
        ' does not ask for upscaled frames.
        Schreiber.Write(Math.Min(Anzeige.Width, OriginalBreite))
        Schreiber.Write(Math.Min(Anzeige.Height, OriginalHoehe))
        Schreiber.Write(BilderAngezeigt)
        Schreiber.Write(Einstellungen.Kachel)
        Schreiber.Write(If(schlafmuetz, 1, Einstellungen.BilderUnterwegs))
        Schreiber.Write(Einstellungen.Zeitlimit * 1000)
        Schreiber.Write(Einstellungen.SenderZeiger AndAlso Not schlafmuetz)
        Schreiber.Write(Bildschirm)
        Abschicken()
    End Sub

    ''' <summary>
    ''' Message type 1: flag word, normalized X and Y, and wheel delta.
    ''' </summary>
    Private Sub MausSenden(flags As Integer, e As MouseEventArgs)
        If Schreiber Is Nothing Then Exit Sub
        Schreiber.Write(CByte(1))
        Schreiber.Write(flags)
        ' Mausposition auf 0..65535 normieren, Rest macht dann der Sender
        Schreiber.Write(Math.Clamp(e.X * &HFFFF \ Math.Max(1, Anzeige.Width - 1), 0, &HFFFF))
        Schreiber.Write(Math.Clamp(e.Y * &HFFFF \ Math.Max(1, Anzeige.Height - 1), 0, &HFFFF))
        Schreiber.Write(e.Delta)
        Abschicken()
    End Sub

    ''' <summary>
    ''' Returning True swallows the message locally after it has been forwarded. False lets it
    ''' through unchanged. While the grid or the search box has focus, nothing is forwarded.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Reine Textfelder außen vor lassen
        If Schreiber Is Nothing OrElse Raster.ContainsFocus OrElse TxtSuche.Focused Then Return False

        Select Case m.Msg
            Case &H100, &H101, &H104, &H105 ' Tastatur
                ' The low byte of WParam is the virtual key code.
                Dim VarText = m.WParam.ToInt64 And &HFF

                ' The left and right Windows keys are forwarded by TasteLokal while this window is
                ' in the foreground.
                If VarText = 91 OrElse VarText = 92 Then Return False

                Dim Ohr As Exception
                ' Ctrl+C is still forwarded, so the remote side copies. The local clipboard is
                ' emptied, and its new sequence number is recorded so TasteLokal can tell it has
                ' not changed since.
                If m.Msg = &H100 AndAlso ModifierKeys = Keys.Control AndAlso (VarText = 67) Then
                    Try : Clipboard.Clear() : Catch Ohr : End Try
                    SenderKopie = True
                    ZwischenablageStand = GetClipboardSequenceNumber()
                End If
                Select Case m.Msg
                    Case &H101 ' Einfügen freischalten, wenn losgelassen
                        If VarText = 86 Then VGeschluckt = False
                    Case &H100 ' Einfügen unterdrücken, wenn festgehalten oder die Zwischenablage gerade nicht fähig
                        ' Ctrl+V only uploads when the local clipboard changed since the last
                        ' recorded number. Files go through Hochladen and text as message type 10.
                        ' The keystroke is then swallowed until V is released, including
                        ' auto-repeats. An unchanged clipboard lets Ctrl+V pass to the remote side
                        ' as a normal key.
                        If ModifierKeys = Keys.Control AndAlso VarText = 86 Then
                            If GetClipboardSequenceNumber() <> ZwischenablageStand Then
                                If Clipboard.ContainsFileDropList OrElse Clipboard.ContainsText Then
                                    ZwischenablageStand = GetClipboardSequenceNumber()
                                    VGeschluckt = True
                                    ' Mono meldet auch bei reinem Text eine Dateiliste, die dann Nothing ist
                                    If Clipboard.GetFileDropList()?.Count > 0 Then
                                        Hochladen(Clipboard.GetFileDropList.Cast(Of String).ToArray, False, 0, 0)
                                    Else
                                        Dim Text = Clipboard.GetText()
                                        DateiNachricht(Sub()
                                                           DateiKanal.Write(CByte(10)) ' Text
                                                           DateiKanal.Write(Text)
                                                       End Sub)
                                    End If
                                End If
                            End If
                            If VGeschluckt Then Return True
                        End If
                End Select

                ' Bits 16 to 23 of LParam hold the scan code and bit 24 the extended-key flag.
                Dim Bits = m.LParam.ToInt64

                ' Message type 2 is key, scan code, then a flag byte: bit 0 means extended, bit 1
                ' means key up. Key-up messages (0x101, 0x105) are odd, so Msg And 1 gives that
                ' bit.
                Schreiber.Write(CByte(2))
                Schreiber.Write(CByte(VarText))
                Schreiber.Write(CByte((Bits >> 16) And &HFF))
                Schreiber.Write(CByte((Bits >> 24) And 1 Or (m.Msg And 1) << 1))
                Abschicken()

                Return True
            ' Wheel input is only taken while the pointer is over Flaeche. Elsewhere it scrolls
            ' locally.
            Case &H20A ' Mausrad
                If Not Flaeche.ClientRectangle.Contains(Flaeche.PointToClient(Cursor.Position)) Then Return False
                With Anzeige.PointToClient(Cursor.Position)
                    ' The wheel delta is the signed high word of WParam. On little-endian byte
                    ' order it starts at byte offset 2.
                    MausSenden(&H800, New MouseEventArgs(Nothing, 0, .X, .Y, BitConverter.ToInt16(BitConverter.GetBytes(m.WParam.ToInt64), 2)))
                End With
                Return True
            Case Else
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Sends a key-up for Shift, Ctrl and Alt (16, 17, 18), with scan code 0 and flag byte 2, so no
    ''' modifier stays held on the remote side after focus moves away.
    ''' </summary>
    Private Sub TastenLoslassen(sender As Object, e As EventArgs) Handles Me.Deactivate
        If Schreiber Is Nothing Then Exit Sub
        ' Modifier-Keys loslassen beim Deaktivieren
        For Each Modifier In {16, 17, 18}
            Schreiber.Write(CByte(2))
            Schreiber.Write(CByte(Modifier))
            Schreiber.Write(CByte(0))
            Schreiber.Write(CByte(2))
        Next
        Abschicken()
    End Sub

    ''' <summary>
    ''' Low-level keyboard hook callback. lParam points to a record holding the key code at offset
    ''' 0, the scan code at 4 and the flags at 8; in the flags, 32 means Alt is down and 1 means
    ''' extended. A return of 1 blocks the key, while CallNextHookEx passes it on.
    ''' </summary>
    Private Function TasteLokal(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        ' Globaler Haken auf Tasten, bevor Windows sie abfängt
        If code >= 0 AndAlso Datei_Kanal.GetForegroundWindow = Handle Then
            Dim Taste = Marshal.ReadInt32(lParam)
            Dim Alt = (Marshal.ReadInt32(lParam, 8) And 32) <> 0

            ' While this window is in the foreground, Win, Alt+Tab, Alt+Esc and Ctrl+Esc are sent
            ' to the remote side and kept from the local shell. They use the same type-2 layout as
            ' PreFilterMessage.
            If {91, 92}.Contains(Taste) OrElse (Taste = 9 AndAlso Alt) OrElse (Taste = 27 AndAlso (Alt OrElse GetAsyncKeyState(17) < 0)) Then
                If Schreiber IsNot Nothing AndAlso Not Raster.ContainsFocus AndAlso Not TxtSuche.Focused Then
                    Schreiber.Write(CByte(2))
                    Schreiber.Write(CByte(Taste))
                    Schreiber.Write(CByte(Marshal.ReadInt32(lParam, 4) And &HFF))
                    Schreiber.Write(CByte(Marshal.ReadInt32(lParam, 8) And 1 Or (wParam.ToInt32 And 1) << 1))
                    Abschicken()
                    Return 1
                End If
            End If
        ElseIf code >= 0 AndAlso Marshal.ReadInt32(lParam) = 86 Then
            If wParam.ToInt32 = &H101 Then VGeschluckt = False
            ' Ctrl+V in another application, while the clipboard still holds the state recorded at
            ' a remote copy, means the remote clipboard is wanted. The keystroke is blocked, and
            ' Hochladen with no paths and the drop flag set asks the remote side for it.
            ' VGeschluckt, which is shared with PreFilterMessage, keeps auto-repeats from sending
            ' more requests.
            If wParam.ToInt32 = &H100 AndAlso GetAsyncKeyState(17) < 0 AndAlso SenderKopie AndAlso Schreiber IsNot Nothing AndAlso GetClipboardSequenceNumber() = ZwischenablageStand Then ' Einfügen unterdrücken, wenn festgehalten oder die Zwischenablage gerade nicht fähig
                If Not VGeschluckt Then
                    VGeschluckt = True
                    Dim diesesFenster = Datei_Kanal.GetForegroundWindow()
                    BeginInvoke(Sub()
                                    Clipboard.Clear()
                                    Hochladen(Array.Empty(Of String), True, 0, 0)
                                    ' After 2 s the request is repeated, but only if the same
                                    ' window is still in front, no transfer is pending and no text
                                    ' has arrived.
                                    Task.Delay(2000).ContinueWith(Sub() BeginInvoke(Sub()
                                                                                        If diesesFenster = Datei_Kanal.GetForegroundWindow() AndAlso Uebertragung.IsCompleted AndAlso Not Clipboard.ContainsText() Then
                                                                                            Hochladen(Array.Empty(Of String), True, 0, 0)
                                                                                        End If
                                                                                    End Sub))
                                End Sub)
                End If
                Return 1
            End If
        End If
        Return CallNextHookEx(Nothing, code, wParam, lParam)
    End Function

    ''' <summary>
    ''' Reads up to anzahl bytes, in blocks of at most 64 KiB. A large declared count therefore only
    ''' costs memory as data actually arrives. It returns fewer bytes if the stream ends early, and
    ''' an empty array for 0; 150000 takes three reads or more.
    ''' </summary>
    Private Shared Function BytesLesen(leser As BinaryReader, anzahl As Integer) As Byte()
        If anzahl < 0 Then Throw New ArgumentOutOfRangeException(NameOf(anzahl))
        Dim Block(Math.Min(anzahl, 65536) - 1) As Byte
        Using Puffer As New MemoryStream(Block.Length)
            Dim Rest = anzahl
            While Rest > 0
                Dim Gelesen = leser.Read(Block, 0, Math.Min(Rest, Block.Length))
                If Gelesen = 0 Then Exit While
                Puffer.Write(Block, 0, Gelesen)
                Rest -= Gelesen
            End While
            Return Puffer.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Writes to DateiKanal come from the UI thread and from Uebertragung continuations, so each
    ''' message is written whole under one lock. A failure, including a SyncLock on a DateiKanal
    ''' that is still Nothing, shows in DateiStatus and returns False.
    ''' </summary>
    Private Function DateiNachricht(schreiben As Action) As Boolean
        Try
            SyncLock DateiKanal
                schreiben()
            End SyncLock
            Return True
        Catch ex As Exception
            DateiStatus = $"Dateikanal nicht verfügbar: {ex.Message}"
            Return False
        End Try
    End Function

    Private Sub Hochladen(pfade() As String, ablegen As Boolean, x As Integer, y As Integer)
        ' With two paths this gives "a.txt und 1 weitere". With none the text is empty, which is
        ' the case for a clipboard request.
        Dim DateiListe = $"{Path.GetFileName(pfade.FirstOrDefault)}{If(pfade.Length > 1, $" und {pfade.Length - 1} weitere", "")}"
        Dim Groesse = Datei_Kanal.GesamtGroesse(pfade)
        Dim Zusage = New TaskCompletionSource(Of Boolean)
        ' The promise is queued before the header goes out, so the next type-8 or type-9 reply,
        ' taken in FIFO order, resolves the oldest open request.
        Zusagen.Enqueue(Zusage)
        If Not DateiNachricht(Sub()
                                  DateiKanal.Write(CByte(4))
                                  DateiKanal.Write(pfade.Length)
                                  DateiKanal.Write(If(ablegen, 1, 0))
                                  DateiKanal.Write(x)
                                  DateiKanal.Write(y)
                                  DateiKanal.Write(Groesse)
                                  DateiKanal.Write(Bildschirm)
                                  ' The start time is whole seconds of the Stopwatch clock. 0 is
                                  ' sent if it does not fit into a UInteger.
                                  Dim StartSekunden = Stopwatch.GetTimestamp \ Stopwatch.Frequency
                                  DateiKanal.Write(If(StartSekunden < UInteger.MaxValue, CUInt(StartSekunden), 0))
                                  For Each Pfad In pfade
                                      DateiKanal.Write(Path.GetFileName(Pfad))
                                  Next
                                  ' The expected size and label are only queued if the whole
                                  ' header was written.
                                  Erwartet.Enqueue((Groesse, DateiListe))
                              End Sub) Then Zusage.TrySetResult(False)
        ' A cancel flag is only reset when no transfer is pending, so a cancel also reaches
        ' batches already chained behind a running one.
        If Uebertragung.IsCompleted Then DateiAbbruch = False
        ' Chaining onto Uebertragung sends batches one after another, and the data for each path
        ' is streamed outside the UI thread. The TrySetResult(False) at the end only counts if no
        ' reply has resolved the promise first.
        Uebertragung = Uebertragung.ContinueWith(Sub()
                                                     For Each Pfad In pfade
                                                         DateiNachricht(Sub() Datei_Kanal.DatenverzeichnisSenden(DateiKanal, Pfad))
                                                     Next
                                                     Zusage.TrySetResult(False)
                                                 End Sub)
    End Sub

    ''' <summary>
    ''' Runs on the thread pool for the life of the file channel. Each batch of received files goes
    ''' into a new numbered subfolder (0, 1, 2, ...) of NeuerDateiOrdner. The loop only ends through
    ''' an exception, such as the end of the stream.
    ''' </summary>
    Private Sub DateiEmpfang()
        Try
            Dim Dateifluss As New BinaryReader(DateiKanal.BaseStream)
            Dim Verzeichnis = Datei_Kanal.NeuerDateiOrdner
            Dim Belegung As Integer = 0
            Dim Neusortiert As Long
            Dim Leer As Boolean
            Dim DateiNamen As New List(Of String)
            Do
                Dim Pfad = Path.Combine(Verzeichnis, Belegung.ToString)
                Select Case Dateifluss.ReadByte
                    Case 1 ' Datei
                        ' Neusortiert adds up the bytes of the current batch, so 3145728 bytes
                        ' shows as 3.0 MB.
                        Neusortiert += Datei_Kanal.StueckSpeichern(Dateifluss, Pfad)
                        DateiStatus = $"Kunde > Support: {Neusortiert / (1024 * 1024):N1} MB empfangen"
                    Case 2 ' Verzeichnis
                        Neusortiert = 0
                        ' Leer marks a batch answering the clipboard request (the local clipboard was
                        ' emptied for it): it goes to the local clipboard, without names its one file as
                        ' text, else the named files as a drop list. Other batches stay in the folder.
                        Dim Ablage = DateiNamen.Select(Function(n) Path.Combine(Pfad, n)).ToArray
                        Invoke(Sub()
                                   If Not Leer Then
                                       ' A normal batch ends here, so its entry leaves Erwartet.
                                       Erwartet.Dequeue()
                                   ElseIf Ablage.Length = 0 Then
                                       Clipboard.SetText(File.ReadAllText(Directory.GetFiles(Pfad).First))
                                   Else
                                       Dim Ablageliste As New Specialized.StringCollection : Ablageliste.AddRange(Ablage) : Clipboard.SetFileDropList(Ablageliste)
                                   End If
                               End Sub)
                        Leer = False
                        Belegung += 1
                    ' Type 3, like unknown types, is ignored and reads no further bytes.
                    Case 3 ' Fertig
                    Case 4 ' Hinweis vom Kunden
                        Dim Hinweis = Dateifluss.ReadString()
                        Invoke(Sub() DateiStatus = Hinweis)
                    ' Nothing was sent for the request. The numbered folder is removed and
                    ' skipped, and Leer is reset to False.
                    Case 5 ' Nichts übertragen
                        Neusortiert = 0
                        If Not Leer Then Invoke(Sub() Erwartet.Dequeue())
                        Leer = Nothing
                        If Directory.Exists(Pfad) Then Directory.Delete(Pfad, True)
                        DateiStatus = $"Nichts vom Kunden übertragen (Zwischenablage leer oder abgebrochen)"
                        Belegung += 1
                    Case 6 ' Abbruch
                        DateiAbbruch = True

                    ' Header of a batch the remote side sends: label, total size, the Leer flag, 8
                    ' skipped bytes, then the count and names of the entries. A negative count
                    ' ends the channel.
                    Case 7 ' Kunde hat die Dateien geschickt
                        Dim DateiListe = Path.GetFileName(Dateifluss.ReadString())
                        Dim Gesamtmaß = Dateifluss.ReadInt64
                        Leer = Dateifluss.ReadBoolean
                        Dateifluss.ReadBytes(8)
                        Dim NamenAnzahl = Dateifluss.ReadInt32
                        If NamenAnzahl < 0 Then Throw New IOException("Ungültige Anzahl von Dateinamen.")
                        DateiNamen = New List(Of String)
                        For i = 1 To NamenAnzahl
                            DateiNamen.Add(Dateifluss.ReadString)
                        Next
                        Invoke(Sub()
                                   Erwartet.Enqueue((Gesamtmaß, DateiListe))
                               End Sub)

                    ' Types 8 and 9 resolve the oldest open Hochladen promise with True or False.
                    Case 8 ' Erfolg
                        Dim Zusage As TaskCompletionSource(Of Boolean) = Nothing
                        If Zusagen.TryDequeue(Zusage) Then Zusage.TrySetResult(True)

                    Case 9 ' Abbruch
                        Dim Zusage As TaskCompletionSource(Of Boolean) = Nothing
                        If Zusagen.TryDequeue(Zusage) Then Zusage.TrySetResult(False)
                    Case Else

                End Select
            Loop
        Catch ex As Exception
        End Try
        ' Once the channel ends, every open promise is failed, so no caller waits for a reply that
        ' cannot arrive.
        DateiVerbindung.Close()
        Dim Offen As TaskCompletionSource(Of Boolean) = Nothing
        While Zusagen.TryDequeue(Offen) : Offen.TrySetResult(False) : End While
    End Sub

    ''' <summary>
    ''' One connection attempt on a background thread. Every outcome ends in a single Klappe call
    ''' with the exception, the message, the invalid-password flag and whether the remote side left
    ''' on purpose.
    ''' </summary>
    Private Sub Empfangen()
        ' Ein neuer Verbindungsversuch
        Dim Fehler As Exception = Nothing
        Dim Meldung = ""
        Dim Ungueltig = False
        Dim Gehen = False

        Try
            Dim Wellenmuster As Stream

            BeginInvoke(Sub() FortschrittZeigen(0.75, $"{ZielName} ist da, baue die verschlüsselte Verbindung auf ..."))

            Verbindung.NoDelay = True
            Verbindung.ReceiveTimeout = Einstellungen.Zeitlimit * 1000
            Verbindung.SendTimeout = Einstellungen.Zeitlimit * 1000
            Wellenmuster = Verbindung.GetStream

            Dim Empfang = New BinaryReader(Wellenmuster)
            ' Before TLS, both sides send their revision (4) and version as raw 4-byte integers. A
            ' peer with a different revision stops the attempt with a message instead of an error.
            Wellenmuster.Write(BitConverter.GetBytes(CInt(&H4)), 0, 4)
            Wellenmuster.Write(BitConverter.GetBytes(CInt(Versionsnummer)), 0, 4)

            Dim Revision = Empfang.ReadInt32()
            Dim Veraenderung = Empfang.ReadInt32()
            If Revision <> &H4 Then
                Meldung = $" hat die Revision {Revision}.{Veraenderung}. Dieser Viewer hat die Revision {&H4}.{Versionsnummer} und braucht einen Sender der Revision {&H4}.x.{vbNewLine}{vbNewLine}" & If(Revision < 4,
                    "Ab der Revision 4.25 lädt sich der Sender die neue Version jetzt selbst, wenn am Kunden-PC ein Benutzer angemeldet ist: bitte in etwa einer Minute erneut verbinden. Ältere Sender und Sender am Anmeldebildschirm bitte von Hand aktualisieren.",
                    "Bitte diesen Viewer aktualisieren.")
                Exit Try
            End If

            ' From here on everything is encrypted. This side authenticates as server with
            ' Zertifikat, and reads go through a 64 KiB buffer.
            Dim Versuchen = New SslStream(Wellenmuster) : Versuchen.AuthenticateAsServer(Zertifikat) : Wellenmuster = Versuchen : Empfang = New BinaryReader(New BufferedStream(Wellenmuster, 65536))
            ' The peer has to show the 32-byte ASCII session code first. Then the stored password
            ' for ZielId is sent, or an empty string if there is none.
            Dim SitzungsCodeEmpfang = System.Text.Encoding.ASCII.GetString(Empfang.ReadBytes(32)) : If SitzungsCodeEmpfang <> SitzungsCode Then Throw New IOException("Die Gegenstelle hat sich nicht mit dem Code dieser Sitzung ausgewiesen.")
            Dim ViewerKopf = New BinaryWriter(Wellenmuster) : ViewerKopf.Write(Einstellungen.Passwoerter.GetValueOrDefault(ZielId, ""))

            ' -2 marks the password as rejected. -1 means the customer is asked first: the read
            ' waits up to AnnahmeFrist seconds, then the normal timeout is restored. 0 means
            ' refused.
            Dim Bildschirme = Empfang.ReadInt32
            If Bildschirme = -2 Then Ungueltig = True : Exit Try
            If Bildschirme = -1 Then
                BeginInvoke(Sub()
                                LblMeldung.Text = $"{ZielName} wird ""Annehmen"" und ""Ablehnen"" angezeigt."
                                LblMeldung.Visible = True
                                FortschrittZeigen(0.85, "Warte auf die Zustimmung des Kunden ...")
                            End Sub)
                Verbindung.ReceiveTimeout = Einstellungen.AnnahmeFrist * 1000
                Bildschirme = Empfang.ReadInt32
                Verbindung.ReceiveTimeout = Einstellungen.Zeitlimit * 1000
            End If
            If Bildschirme = 0 Then Meldung = " hat die Verbindung abgelehnt." : Exit Try
            BeginInvoke(Sub()
                            FortschrittZeigen(0.95, "Verbunden, warte auf das erste Bild ...")
                        End Sub)
            If Bildschirme < -1 Then Throw New IOException("Ungültige Anzahl von Bildschirmen.")
            Dim BildschirmListe As New List(Of Rectangle)
            ' The loop reads Bildschirme + 1 rectangles, so a value of 1 reads two.
            For i = 0 To Bildschirme
                BildschirmListe.Add(New Rectangle(Empfang.ReadInt32, Empfang.ReadInt32, Empfang.ReadInt32, Empfang.ReadInt32))
            Next
            Dim BildschirmGroesse = BildschirmListe.ToArray()

            ' In direct mode the file channel is accepted on Lauscher. Over the relay
            ' DateiVerbindung is already set. The listener is stopped in both cases.
            If Not UeberRelay Then DateiVerbindung = Lauscher.AcceptTcpClient()
            Lauscher.Stop()
            DateiVerbindung.ReceiveTimeout = Einstellungen.Zeitlimit * 1000
            Dim DateiFluss = New SslStream(DateiVerbindung.GetStream) : DateiFluss.AuthenticateAsServer(Zertifikat)
            Dim NachrichtenFluss = New BinaryReader(DateiFluss)
            Dim DateiSitzungsCode = System.Text.Encoding.ASCII.GetString(NachrichtenFluss.ReadBytes(32))
            If DateiSitzungsCode <> SitzungsCode Then Throw New IOException("Der Dateikanal hat sich nicht mit dem Code dieser Sitzung ausgewiesen.")
            ' The file channel can sit idle between transfers, so reads on it never time out.
            DateiVerbindung.ReceiveTimeout = 0 ' Dauerverbindung, keine Zeitlimits
            DateiKanal = New BinaryWriter(DateiFluss)
            Threading.ThreadPool.QueueUserWorkItem(Sub() DateiEmpfang())

            Bekannt.Add(ZielId)
            ' Schreiber is only set now, which lets input be sent. Ergebnis runs synchronously, so
            ' the UI is set up before the first frame arrives.
            Schreiber = New BinaryWriter(Wellenmuster)
            Invoke(Sub() Ergebnis(BildschirmGroesse))

            ' All later data from the sender is deflate-compressed on top of the same buffered TLS
            ' stream.
            Empfang = New BinaryReader(New Compression.DeflateStream(Empfang.BaseStream, Compression.CompressionMode.Decompress))
            Dim StoppUhr = Stopwatch.StartNew()
            Dim LetztesMess = 0.0
            Dim BilderZaehler = 0
            Dim FlussAccu = 0L
            Dim RTTaccu = 0.0
            Dim AngezeigtAccu = 0.0
            Do
                ' Ein Bild kommt in Form von 1 oder mehr Teilbildern an
                Dim BildBreite = Empfang.ReadInt32
                ' Width 0 means the connection was dropped, -1 that the remote side left, and -2 a
                ' pointer update. Any other value starts a frame.
                If BildBreite = 0 Then Getrennt = True : Exit Try
                If BildBreite = -1 Then Gehen = True : Exit Try
                If BildBreite = -2 Then
                    Dim Sichtbar = Empfang.ReadBoolean
                    Dim ZeigerRolle = Point.Empty, Uhr = 0L, EingefaerbtesPixel As Byte() = {}
                    If Sichtbar Then
                        ZeigerRolle = New Point(Empfang.ReadInt32, Empfang.ReadInt32) ' So nah ist der Zeiger der Ecke des Bildes
                        Uhr = Empfang.ReadInt64 ' Als Token, ohne Bedeutung für den Viewer außer "anders als letztes oder nicht"
                        EingefaerbtesPixel = BytesLesen(Empfang, Empfang.ReadInt32) ' Als Token
                    End If
                    Invoke(Sub() Maus(Sichtbar, ZeigerRolle, Uhr, EingefaerbtesPixel))
                Else
                    Dim BildHoehe = Empfang.ReadInt32
                    Dim Anzahl = Empfang.ReadInt32
                    ' The third field of each frame adds up into the reaction time shown in the
                    ' title.
                    AngezeigtAccu += Empfang.ReadInt32
                    Dim Stueck = Empfang.ReadInt32
                    Dim Kacheln = New List(Of (Breite As Integer, Hoehe As Integer, Fleisch As Byte()))

                    For i = 1 To Anzahl
                        Dim Breite = Empfang.ReadInt32
                        Dim Hoehe = Empfang.ReadInt32
                        ' Each tile is width, height, byte count and then bytes. The byte counts
                        ' add up to the throughput figure.
                        Dim Flaeche = Empfang.ReadInt32, Fleisch = BytesLesen(Empfang, Flaeche) : Kacheln.Add((Breite, Hoehe, Fleisch)) : FlussAccu += Flaeche
                    Next

                    ' Sleeping here while minimized slows reading, so the sender is held back.
                    If WindowState = FormWindowState.Minimized Then Threading.Thread.Sleep(1000)

                    Dim RTTanfang = StoppUhr.Elapsed.TotalMilliseconds
                    ' The time spent in the synchronous Invoke is the decode-and-draw time.
                    Invoke(Sub() Teil(BildBreite, BildHoehe, Stueck, Kacheln))
                    Dim RTTende = StoppUhr.Elapsed.TotalMilliseconds

                    BilderZaehler += 1
                    RTTaccu += RTTende - RTTanfang

                    ' About once per second the statistics are worked out. For example, 25 frames
                    ' and 512000 bytes in 1000 ms give 25.0 frames/s and 500 kB/s. The averages
                    ' divide by BilderZaehler, which is at least 1 here.
                    If RTTende - LetztesMess >= 1000 Then
                        Dim Werte = {BilderZaehler * 1000 / (RTTende - LetztesMess), FlussAccu / 1024 * 1000 / (RTTende - LetztesMess), AngezeigtAccu / BilderZaehler, RTTaccu / BilderZaehler}
                        Dim Titel = $"FenviLor Viewer - {ZielName}{If(UeberRelay, " über Relay", "")} | {BildBreite}x{BildHoehe} von {OriginalBreite}x{OriginalHoehe} | {Werte(0):N1} Bilder/s | {Werte(1):N0} kB/s | Reaktionszeit {Werte(2):N0} ms | Dekodieren+Zeichnen {Werte(3):N1} ms{If(Aufzeichnung Is Nothing, "", " | Aufzeichnung läuft")}{If(DateiStatus = "", "", " | " & DateiStatus)}"
                        BeginInvoke(Sub() Status(Titel, Werte))
                        LetztesMess = RTTende
                        BilderZaehler = 0
                        FlussAccu = 0
                        RTTaccu = 0
                        AngezeigtAccu = 0
                    End If
                End If
            Loop
        Catch ex As Exception
            ' Exit Try paths leave Fehler as Nothing, so Klappe tells a message or a flag apart
            ' from an error.
            Fehler = ex
        End Try
        ' After the form is gone, BeginInvoke would fail, so the result is dropped.
        If IsDisposed Then Exit Sub
        BeginInvoke(Sub() Klappe(Fehler, Meldung, Ungueltig, Gehen))
    End Sub
End Class
