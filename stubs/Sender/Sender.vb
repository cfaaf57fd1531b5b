' Stand-in for the customer's sender ("Quicksupport"), which this repository does not hold: it
' announces itself by UDP, takes the viewer's call and serves a screen it draws itself, showing
' what it receives. It prints one line for every message it receives.
' Start: Sender.exe <address> [--id N] [--name NAME] [--passwort PW] [--annahme ja|nein|SEKUNDEN]
'        [--schirme 1|2] [--zwischenablage TEXT] [--datei PFAD (unaufgefordert senden)] [--ende SEKUNDEN]
Imports System.Drawing.Imaging
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Module Sender

    Private Id As Integer = 12345, Name As String = "KUNDE-PC", Passwort As String = "", Annahme As String = "ja", Schirme As Integer = 1
    Private Const Breite As Integer = 1024, Hoehe As Integer = 768
    Private ReadOnly Ereignisse As New List(Of String)
    Private Zwischenablage As String = "", ZwischenablageDateien As String() = {}, Datei As String = "", Ende As Integer
    Private ReadOnly Empfangen As New List(Of String)
    Private ReadOnly Ordner As String = Path.Combine(Path.GetTempPath, "FenviLor-Sender")
    Private Verbunden As Boolean

    Sub Main(argumente As String())
        For i = 1 To argumente.Length - 2 Step 2
            Select Case argumente(i)
                Case "--id" : Id = CInt(argumente(i + 1))
                Case "--name" : Name = argumente(i + 1)
                Case "--passwort" : Passwort = argumente(i + 1)
                Case "--annahme" : Annahme = argumente(i + 1)
                Case "--schirme" : Schirme = CInt(argumente(i + 1))
                Case "--zwischenablage" : Zwischenablage = argumente(i + 1)
                Case "--datei" : Datei = Path.GetFullPath(argumente(i + 1))
                Case "--ende" : Ende = CInt(argumente(i + 1))
            End Select
        Next
        Directory.CreateDirectory(Ordner)
        Dim udp As New UdpClient(0) With {.EnableBroadcast = True}
        Dim ziel As New IPEndPoint(IPAddress.Parse(argumente(0)), 44999)
        Dim antwort = udp.ReceiveAsync()
        Do
            Dim ansage = JsonSerializer.SerializeToUtf8Bytes(New With {.id = Id, .alias = "", .name = Name, .benutzer = Environment.UserName,
                .systeminfo = "Sender-Stand-in", .unbeaufsichtigt = If(Passwort = "", 0, 1), .verbunden = If(Verbunden, 1, 0), .online = 1})
            udp.Send(ansage, ansage.Length, ziel)
            Try
                If Not antwort.Wait(1000) Then Continue Do
            Catch ' ohne Viewer meldet der Port "nicht erreichbar"
                Thread.Sleep(1000) : antwort = udp.ReceiveAsync() : Continue Do
            End Try
            Dim ergebnis = antwort.Result
            antwort = udp.ReceiveAsync()
            Try
                Dim wunsch = JsonDocument.Parse(ergebnis.Buffer).RootElement
                Console.WriteLine($"Anruf von {wunsch.GetProperty("von").GetString} an Port {wunsch.GetProperty("port").GetInt32}")
                Sitzung(New IPEndPoint(ergebnis.RemoteEndPoint.Address, wunsch.GetProperty("port").GetInt32),
                        wunsch.GetProperty("fingerabdruck").GetString, wunsch.GetProperty("code").GetString)
            Catch ex As Exception
                Console.WriteLine($"Sitzung beendet: {ex.Message}")
            End Try
            Verbunden = False
        Loop
    End Sub

    ' TLS zum Viewer, nur mit dem Zertifikat, dessen SHA-256 angekündigt wurde
    Private Function Verschluesseln(verbindung As TcpClient, fingerabdruck As String, code As String) As SslStream
        Dim tls As New SslStream(verbindung.GetStream, False, Function(s, zertifikat, kette, fehler)
                                                                   Using sha = SHA256.Create
                                                                       Return BitConverter.ToString(sha.ComputeHash(zertifikat.GetRawCertData)).Replace("-", "") = fingerabdruck
                                                                   End Using
                                                               End Function)
        tls.AuthenticateAsClient("FenviLor Viewer")
        tls.Write(Encoding.ASCII.GetBytes(code), 0, 32)
        Return tls
    End Function

    Private Sub Sitzung(viewer As IPEndPoint, fingerabdruck As String, code As String)
        Dim haupt As New TcpClient
        haupt.Connect(viewer)
        Dim roh As New BinaryReader(haupt.GetStream)
        Console.WriteLine($"Viewer: Revision {roh.ReadInt32}.{roh.ReadInt32}")
        haupt.GetStream.Write(BitConverter.GetBytes(4), 0, 4)
        haupt.GetStream.Write(BitConverter.GetBytes(43), 0, 4)
        Dim tls = Verschluesseln(haupt, fingerabdruck, code)
        Dim leser As New BinaryReader(tls), schreiber As New BinaryWriter(tls)
        Dim kennwort = leser.ReadString
        Console.WriteLine($"Passwort: {If(kennwort = "", "(keines)", "erhalten")}")
        If Passwort <> "" AndAlso kennwort <> Passwort Then schreiber.Write(-2) : haupt.Close() : Return
        If Passwort = "" Then
            schreiber.Write(-1)
            If Annahme = "nein" Then schreiber.Write(0) : haupt.Close() : Return
            If Annahme <> "ja" Then Thread.Sleep(CInt(Annahme) * 1000)
        End If
        schreiber.Write(Schirme)
        For Each bereich In {New Rectangle(0, 0, Breite * Schirme, Hoehe)}.Concat(Enumerable.Range(0, Schirme).Select(Function(s) New Rectangle(s * Breite, 0, Breite, Hoehe)))
            schreiber.Write(bereich.X) : schreiber.Write(bereich.Y) : schreiber.Write(bereich.Width) : schreiber.Write(bereich.Height)
        Next
        Dim datei As New TcpClient
        datei.Connect(viewer)
        Dim dateiKanal = Verschluesseln(datei, fingerabdruck, code)
        Verbunden = True
        Dim ausgabe As New Ausgang(tls)
        Dim einstellung As (Qualitaet As Byte, Breite As Integer, Hoehe As Integer, Angezeigt As Integer, Kachel As Integer, Unterwegs As Integer, Zeiger As Boolean, Schirm As Integer)
        Dim gesendet = 0, neustart = False, maus As Point, letzteEingabe = Stopwatch.StartNew, dauer = Stopwatch.StartNew
        Dim lesen As New Thread(Sub()
                                    Try
                                        Do
                                            Dim art = leser.ReadByte
                                            SyncLock Ereignisse
                                                Select Case art
                                                    Case 0
                                                        einstellung = (leser.ReadByte, leser.ReadInt32, leser.ReadInt32, leser.ReadInt32, leser.ReadInt32, leser.ReadInt32, False, 0)
                                                        leser.ReadInt32()
                                                        einstellung.Zeiger = leser.ReadBoolean : einstellung.Schirm = leser.ReadInt32
                                                        Console.WriteLine($"Einstellungen: Qualität {einstellung.Qualitaet}, {einstellung.Breite}x{einstellung.Hoehe}, angezeigt {einstellung.Angezeigt}, Kachel {einstellung.Kachel}, unterwegs {einstellung.Unterwegs}, Zeiger {einstellung.Zeiger}, Schirm {einstellung.Schirm}")
                                                    Case 1
                                                        Dim flags = leser.ReadInt32, x = leser.ReadInt32, y = leser.ReadInt32, rad = leser.ReadInt32
                                                        Dim bereich = If(einstellung.Schirm = 0, New Rectangle(0, 0, Breite * Schirme, Hoehe), New Rectangle((einstellung.Schirm - 1) * Breite, 0, Breite, Hoehe))
                                                        maus = New Point(bereich.X + x * (bereich.Width - 1) \ &HFFFF, y * (bereich.Height - 1) \ &HFFFF)
                                                        If flags <> 0 Then Melden($"Maus: flags &H{flags:X} bei {maus.X},{maus.Y} Rad {rad}")
                                                    Case 2
                                                        Dim taste = leser.ReadByte, scan = leser.ReadByte, flags = leser.ReadByte
                                                        Melden($"Taste: {taste} ({If(taste >= 32 AndAlso taste < 127, ChrW(taste), "?")}) Scan {scan} {If((flags And 2) <> 0, "los", "gedrückt")}{If((flags And 1) <> 0, " erweitert", "")}")
                                                    Case 3
                                                        Melden("Neustart")
                                                        neustart = True
                                                End Select
                                                letzteEingabe.Restart()
                                                Monitor.PulseAll(Ereignisse)
                                            End SyncLock
                                        Loop
                                    Catch ex As Exception
                                        SyncLock Ereignisse : haupt.Close() : Monitor.PulseAll(Ereignisse) : End SyncLock
                                    End Try
                                End Sub) With {.IsBackground = True}
        lesen.Start()
        Dim dateien As New Thread(Sub() DateikanalLesen(dateiKanal)) With {.IsBackground = True}
        dateien.Start()
        Dim vorher As New Dictionary(Of Integer, Byte()), letzterZeiger As Point = New Point(-1, -1)
        Dim vorherBild As (Size, Integer, Integer)
        Try
            Do While haupt.Connected
                SyncLock Ereignisse
                    Do While haupt.Connected AndAlso Not neustart AndAlso (einstellung.Breite = 0 OrElse gesendet - einstellung.Angezeigt >= Math.Max(1, einstellung.Unterwegs))
                        Monitor.Wait(Ereignisse, 1000)
                    Loop
                End SyncLock
                If neustart Then ausgabe.Int(-1) : ausgabe.Senden() : Exit Do
                If Ende > 0 AndAlso dauer.Elapsed.TotalSeconds >= Ende Then Melden("Kunde beendet die Sitzung") : ausgabe.Int(0) : ausgabe.Senden() : Exit Do
                If Not haupt.Connected Then Exit Do
                If einstellung.Zeiger AndAlso maus <> letzterZeiger Then
                    letzterZeiger = maus
                    Dim bereichX = If(einstellung.Schirm = 0, 0, (einstellung.Schirm - 1) * Breite)
                    ausgabe.Int(-2) : ausgabe.Bool(True) : ausgabe.Int(maus.X - bereichX) : ausgabe.Int(maus.Y) : ausgabe.Lang(1) : ausgabe.Bytes(Zeigerbild)
                    ausgabe.Senden()
                End If
                Dim bild = Bildschirm(einstellung.Schirm, einstellung.Breite, einstellung.Hoehe)
                ' Nach einem Wechsel von Größe oder Bildschirm zeichnet der Viewer neu: alle Kacheln senden
                If Not (bild.Size, einstellung.Schirm, einstellung.Kachel).Equals(vorherBild) Then vorher.Clear() : vorherBild = (bild.Size, einstellung.Schirm, einstellung.Kachel)
                Dim kachel = Math.Max(16, einstellung.Kachel)
                Dim teile As New List(Of (Feld As Rectangle, Daten As Byte()))
                Dim kodierer = ImageCodecInfo.GetImageEncoders.First(Function(k) k.MimeType = "image/jpeg")
                Dim parameter As New EncoderParameters(1) With {.Param = {New EncoderParameter(Imaging.Encoder.Quality, CLng(Math.Clamp(CInt(einstellung.Qualitaet), 10, 100)))}}
                For y = 0 To bild.Height - 1 Step kachel
                    For x = 0 To bild.Width - 1 Step kachel
                        Dim feld As New Rectangle(x, y, Math.Min(kachel, bild.Width - x), Math.Min(kachel, bild.Height - y))
                        Using stueck = bild.Clone(feld, bild.PixelFormat), puffer As New MemoryStream
                            stueck.Save(puffer, kodierer, parameter)
                            teile.Add((feld, puffer.ToArray))
                        End Using
                    Next
                Next
                ausgabe.Int(bild.Width) : ausgabe.Int(bild.Height) : ausgabe.Int(teile.Count) : ausgabe.Int(CInt(Math.Min(letzteEingabe.ElapsedMilliseconds, 1000))) : ausgabe.Int(kachel)
                For i = 0 To teile.Count - 1
                    Dim gleich = vorher.ContainsKey(i) AndAlso vorher(i).SequenceEqual(teile(i).Daten)
                    ausgabe.Int(teile(i).Feld.Width) : ausgabe.Int(teile(i).Feld.Height)
                    ausgabe.Bytes(If(gleich, {}, teile(i).Daten))
                    vorher(i) = teile(i).Daten
                Next
                ausgabe.Senden()
                bild.Dispose()
                gesendet += 1
                Thread.Sleep(100)
            Loop
        Finally
            haupt.Close() : datei.Close()
        End Try
        If neustart Then Console.WriteLine("Starte neu ...") : Thread.Sleep(5000)
    End Sub

    Private Sub Melden(zeile As String)
        Console.WriteLine(zeile)
        SyncLock Ereignisse
            Ereignisse.Add(zeile)
            If Ereignisse.Count > 8 Then Ereignisse.RemoveAt(0)
        End SyncLock
    End Sub

    ' Der eigene Bildschirm: Name, Uhrzeit, letzte Eingaben, Zwischenablage und empfangene Dateien
    Private Function Bildschirm(schirm As Integer, breiteZiel As Integer, hoeheZiel As Integer) As Bitmap
        Dim alles As New Bitmap(Breite * Schirme, Hoehe, PixelFormat.Format24bppRgb)
        Using g = Graphics.FromImage(alles), schrift As New Font(FontFamily.GenericSansSerif, 18)
            For s = 0 To Schirme - 1
                g.FillRectangle(If(s = 0, Brushes.SteelBlue, Brushes.DarkOliveGreen), s * Breite, 0, Breite, Hoehe)
                g.DrawString($"{Name} - Bildschirm {s + 1}", schrift, Brushes.White, s * Breite + 20, 20)
            Next
            g.DrawString(Now.ToString("HH:mm:ss"), schrift, Brushes.White, 20, 60)
            SyncLock Ereignisse
                g.DrawString(String.Join(vbLf, Ereignisse), schrift, Brushes.White, 20, 120)
            End SyncLock
            g.DrawString($"Zwischenablage: {Zwischenablage}{vbLf}Dateien: {String.Join(", ", Empfangen)}", schrift, Brushes.Yellow, 20, 560)
        End Using
        Dim bereich = If(schirm = 0, New Rectangle(0, 0, Breite * Schirme, Hoehe), New Rectangle((schirm - 1) * Breite, 0, Breite, Hoehe))
        Dim ziel As New Bitmap(Math.Max(1, Math.Min(breiteZiel, bereich.Width)), Math.Max(1, Math.Min(hoeheZiel, bereich.Height)), PixelFormat.Format24bppRgb)
        Using g = Graphics.FromImage(ziel)
            g.DrawImage(alles, New Rectangle(Point.Empty, ziel.Size), bereich, GraphicsUnit.Pixel)
        End Using
        alles.Dispose()
        Return ziel
    End Function

    Private Function Zeigerbild() As Byte()
        Using pfeil As New Bitmap(16, 24), g = Graphics.FromImage(pfeil), puffer As New MemoryStream
            g.FillPolygon(Brushes.White, {New Point(0, 0), New Point(0, 20), New Point(5, 15), New Point(14, 15)})
            g.DrawPolygon(Pens.Black, {New Point(0, 0), New Point(0, 20), New Point(5, 15), New Point(14, 15)})
            pfeil.Save(puffer, ImageFormat.Png)
            Return puffer.ToArray
        End Using
    End Function

    ' Dateikanal: Hochladen des Viewers (4, dann Stücke 1), eingefügter Text (10), Anfrage der Zwischenablage (4 ohne Namen);
    ' Antworten 8 (gespeichert) oder 9 (fehlgeschlagen), Sendungen an den Viewer als 7, Stücke 1, dann 2 (oder 5: nichts)
    Private Sub DateikanalLesen(kanal As SslStream)
        Dim leser As New BinaryReader(kanal), schreiber As New BinaryWriter(kanal)
        Dim ziel = "", erwartet = 0L, erhalten = 0L, offen = False, fehler = False, ablegen = 0, namen As String() = {}
        Try
            If Datei <> "" Then Melden($"Dateikanal: sende {Path.GetFileName(Datei)}") : Schicken(schreiber, {Datei}, False)
            Do
                Select Case leser.ReadByte
                    Case 4
                        Dim anzahl = leser.ReadInt32 : ablegen = leser.ReadInt32
                        Dim x = leser.ReadInt32, y = leser.ReadInt32 : erwartet = leser.ReadInt64
                        Dim schirm = leser.ReadInt32, laufzeit = leser.ReadUInt32
                        namen = Enumerable.Range(0, anzahl).Select(Function(i) leser.ReadString).ToArray
                        If anzahl = 0 Then
                            Melden("Dateikanal: Anfrage der Zwischenablage")
                            If ZwischenablageDateien.Length > 0 Then
                                Schicken(schreiber, ZwischenablageDateien, True)
                            ElseIf Zwischenablage <> "" Then
                                Dim text = Path.Combine(Ordner, "Zwischenablage.txt")
                                File.WriteAllText(text, Zwischenablage)
                                Schicken(schreiber, {text}, True, False)
                            Else
                                schreiber.Write(CByte(5))
                            End If
                        Else
                            Melden($"Dateikanal: {String.Join(", ", namen)}, {erwartet} Bytes{If(ablegen = 1, $", abgelegt bei {x},{y} auf Schirm {schirm}", ", eingefügt")}")
                            ziel = Path.Combine(Ordner, Now.Ticks.ToString) : erhalten = 0 : offen = True : fehler = False
                        End If
                    Case 1
                        Dim name = leser.ReadString, stelle = leser.ReadInt64, anzahl = leser.ReadInt32, daten = leser.ReadBytes(anzahl)
                        Console.WriteLine($"Dateikanal: Stück {name} ab {stelle}, {anzahl} Bytes")
                        Try
                            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(ziel, name)))
                            Using datei As New FileStream(Path.Combine(ziel, name), FileMode.OpenOrCreate)
                                datei.Position = stelle
                                datei.Write(daten, 0, anzahl)
                            End Using
                        Catch ex As Exception
                            Melden($"Dateikanal: {ex.Message}") : fehler = True
                        End Try
                        erhalten += anzahl
                        If offen AndAlso erhalten >= erwartet Then
                            offen = False
                            SyncLock Ereignisse : Empfangen.AddRange(namen) : End SyncLock
                            If ablegen = 0 Then ZwischenablageDateien = namen.Select(Function(n) Path.Combine(ziel, n)).ToArray : Zwischenablage = ""
                            Melden($"Dateikanal: {If(fehler, "fehlgeschlagen", "gespeichert in " & ziel)}")
                            schreiber.Write(CByte(If(fehler, 9, 8)))
                        End If
                    Case 10
                        Zwischenablage = leser.ReadString : ZwischenablageDateien = {}
                        Melden($"Dateikanal: Text eingefügt: {Zwischenablage}")
                        schreiber.Write(CByte(8))
                    Case Else
                        Melden("Dateikanal: unbekannte Nachricht")
                End Select
                schreiber.Flush()
            Loop
        Catch
        End Try
    End Sub

    ' Dateien an den Viewer: 7 (Liste, Größe, für die Zwischenablage, Stelle, Namen), je Datei ein Stück 1, dann 2
    Private Sub Schicken(schreiber As BinaryWriter, pfade As String(), ablage As Boolean, Optional mitNamen As Boolean = True)
        Dim dateien = pfade.SelectMany(Function(p) If(Directory.Exists(p), Directory.GetFiles(p, "*", SearchOption.AllDirectories), {p})).ToArray
        schreiber.Write(CByte(7)) : schreiber.Write(pfade(0)) : schreiber.Write(dateien.Sum(Function(d) New FileInfo(d).Length))
        schreiber.Write(ablage) : schreiber.Write(0) : schreiber.Write(0)
        schreiber.Write(If(mitNamen, pfade.Length, 0))
        If mitNamen Then Array.ForEach(pfade, Sub(p) schreiber.Write(Path.GetFileName(p)))
        For Each pfad In pfade
            For Each datei In If(Directory.Exists(pfad), Directory.GetFiles(pfad, "*", SearchOption.AllDirectories), {pfad})
                Dim daten = File.ReadAllBytes(datei)
                schreiber.Write(CByte(1)) : schreiber.Write(datei.Substring(Path.GetDirectoryName(pfad).Length + 1).Replace("\"c, "/"c))
                schreiber.Write(0L) : schreiber.Write(daten.Length) : schreiber.Write(daten)
            Next
        Next
        schreiber.Write(CByte(2))
    End Sub

    ' Alles auf dem Hauptkanal ist ein Deflate-Strom aus ungepackten Blöcken, jede Nachricht sofort gesendet
    Private Class Ausgang
        Private ReadOnly Ziel As Stream
        Private ReadOnly Puffer As New MemoryStream
        Private ReadOnly Schreiber As BinaryWriter
        Public Sub New(ziel As Stream)
            Me.Ziel = ziel : Schreiber = New BinaryWriter(Puffer)
        End Sub
        Public Sub Int(wert As Integer)
            Schreiber.Write(wert)
        End Sub
        Public Sub Lang(wert As Long)
            Schreiber.Write(wert)
        End Sub
        Public Sub Bool(wert As Boolean)
            Schreiber.Write(wert)
        End Sub
        Public Sub Bytes(wert As Byte())
            Schreiber.Write(wert.Length)
            Schreiber.Write(wert)
        End Sub
        Public Sub Senden()
            Dim daten = Puffer.ToArray : Puffer.SetLength(0)
            For start = 0 To daten.Length - 1 Step 65535
                Dim laenge = Math.Min(65535, daten.Length - start)
                Ziel.WriteByte(0)
                Ziel.Write(BitConverter.GetBytes(CUShort(laenge)), 0, 2)
                Ziel.Write(BitConverter.GetBytes(CUShort(laenge Xor &HFFFF)), 0, 2)
                Ziel.Write(daten, start, laenge)
            Next
            Ziel.Flush()
        End Sub
    End Class

End Module
