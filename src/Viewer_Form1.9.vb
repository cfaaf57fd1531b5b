' Tests whether this PC can be reached from the Internet on the viewer's port, and explains the
' likely cause when it cannot. The handler binds a local listener, optionally asks the UPnP Router
' for a port mapping, and learns the public address from the configured value or from the Server
' reply. It then connects to that public address from inside and checks whether its own listener
' receives the connection. On failure it pings past the local router and queries the next hop by
' SSDP to work out which device holds the public address. It reports the outcome in a TaskDialog
' with a drawn status icon.
Imports Mono.Nat
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

Partial Public Class Viewer_Form1
    Inherits System.Windows.Forms.Form
    Implements System.Windows.Forms.IMessageFilter

    Private Async Sub MnuPortTest_Click(sender As Object, e As EventArgs) Handles MnuPortTest.Click
        ' A disabled connect button means a connection or an earlier test is still running, so
        ' this also blocks re-entry while the handler awaits.
        If BtnVerbinden.Enabled = False Then Exit Sub
        If Einstellungen.ViewerSchluessel = "" Then
            MessageBox.Show(FreeHinweis, "FenviLor")
            Exit Sub
        End If
        ' The button and cursor are restored after the outer Try, which catches every Exception,
        ' so they are reset on every path.
        BtnVerbinden.Enabled = False
        Cursor = Cursors.WaitCursor
        Dim meldung As String = "Der Test konnte nicht durchgeführt werden"
        ' Stays Nothing if an exception ends the test before the probe, which later keeps the
        ' plain warning icon.
        Dim ok? As Boolean = Nothing
        Dim eindringen As String
        Dim ersterPort As Integer
        Dim auflauscher As TcpListener = Nothing
        Try
            ' Tries each port in turn and keeps the first that binds, e.g. ErsterPort 5000 and
            ' AnzahlPorts 10 try 5000 to 5009.
            For port As Integer = Einstellungen.ErsterPort To Einstellungen.ErsterPort + AnzahlPorts - 1
                Try
                    auflauscher = New TcpListener(IPAddress.Any, port)
                    auflauscher.Start()
                    Exit For
                Catch ex As SocketException
                    ' Reset so that a listener still Nothing after the loop means no port in the
                    ' range could be bound.
                    auflauscher = Nothing
                End Try
            Next
            If auflauscher Is Nothing Then Throw New Exception("Alle Ports dieses PCs sind belegt.")
            ersterPort = DirectCast(auflauscher.LocalEndpoint, IPEndPoint).Port

            ' Default text, overwritten below when an own address is set or the router answers.
            Einstellungen.Weiterleitung = "kein Router gefunden, der sie selbst einrichtet (UPnP): sie muss im Router von Hand eingerichtet sein"
            If Einstellungen.EigeneAdresse <> "" Then
                Einstellungen.Weiterleitung = "nicht verwendet, weil eine eigene Adresse eingetragen ist"
            ElseIf Router IsNot Nothing Then
                Try
                    ' Requests public port equal to private port with lifetime 0, giving the
                    ' router three seconds to answer.
                    Dim zuordnung As Mapping = Await Router.CreatePortMapAsync(New Mapping(Protocol.Tcp, ersterPort, ersterPort, 0, "FenviLor")).WaitAsync(TimeSpan.FromSeconds(3))
                    ' The router may grant a different public port, and the outward probe must
                    ' target that one.
                    ersterPort = zuordnung.PublicPort
                    Einstellungen.Weiterleitung = $"vom Router {Router.DeviceEndpoint.Address} eingerichtet (Port {ersterPort})"
                Catch ex As Exception
                    Einstellungen.Weiterleitung = $"vom Router {Router.DeviceEndpoint.Address} abgelehnt ({ex.Message}): sie muss im Router von Hand eingerichtet sein"
                End Try
            End If

            Raster.Refresh()
            Dim eigene As String = Einstellungen.EigeneAdresse
            If eigene = "" Then
                ' Without a configured address, the Server's "liste" reply supplies the public
                ' address; a "fehler" property aborts the test with that message.
                Dim daten As JsonElement = Await Server(New Dictionary(Of String, String) From {{"aktion", "liste"}})
                Dim fehler As JsonElement
                If daten.TryGetProperty("fehler", fehler) Then
                    Throw New Exception(fehler.GetString)
                End If
                Dim adr As JsonElement = daten.GetProperty("adresse")
                eigene = adr.GetString
            End If

            ' Accepting starts before the outward connect so the incoming half of the loop is not
            ' missed.
            Dim hereinProbe As Task(Of TcpClient) = auflauscher.AcceptTcpClientAsync
            Using hinaus As New TcpClient
                Try
                    ' Connect errors are ignored because the verdict depends only on whether the
                    ' listener received a connection.
                    Await hinaus.ConnectAsync(eigene, ersterPort).WaitAsync(TimeSpan.FromSeconds(3))
                Catch ex As Exception
                End Try
                ' Waits at most one more second for the accept before the outward client is
                ' disposed.
                Await Task.WhenAny(hereinProbe, Task.Delay(1000))
            End Using
            ok = hereinProbe.IsCompletedSuccessfully

            If ok Then
                ' Only the accepted socket is closed here; the listener itself is stopped after
                ' the outer Try.
                hereinProbe.Result.Close()
                meldung = "OK"
                eindringen = $"Dieser PC ist unter {eigene}, Port {ersterPort} erreichbar. Router und Windows-Firewall lassen die Verbindung durch."
            Else
                Dim lauf As String = "Mögliche Ursachen: Die Portweiterleitung im Router fehlt, vor dem Router sitzt ein zweiter Router oder der Internetanbieter vergibt keine eigene öffentliche Adresse, oder die Windows-Firewall blockiert den Viewer."
                ' Zweite, genauere Probe: welches Gerät steht am Internetanschluss,
                ' der Router selbst oder einer davor?
                Dim pruefRouter As INatDevice = Nothing
                ' The diagnosis runs only when the public address came from the Server, not from
                ' the settings.
                If Einstellungen.EigeneAdresse = "" Then
                    Try
                        Dim nachbar As IPAddress
                        Using neugier As New Ping
                            ' With TTL 2 the reply comes from the second hop, the device just
                            ' beyond the local router; Address is that sender.
                            nachbar = (Await neugier.SendPingAsync(IPAddress.Parse("1.1.1.1"), 2000, New Byte(31) {}, New PingOptions(2, True))).Address
                        End Using
                        Dim teile As Byte() = nachbar.GetAddressBytes
                        ' True when the hop's address matches one of the listed prefixes, such as
                        ' 192.168.x.x or 172.16 to 172.31, so it is a local device rather than the
                        ' provider.
                        Dim nachbarNah As Boolean = teile(0) = AnzahlPorts OrElse (teile(0) = 172 AndAlso teile(1) >= 16 AndAlso teile(1) <= 31) OrElse (teile(0) = 192 AndAlso teile(1) = 168)
                        If nachbarNah Then
                            ' TryAdd keeps one entry per hop address, so a device found on an
                            ' earlier test is reused and SSDP is only sent while the entry is
                            ' still Nothing.
                            VorRouter.TryAdd(nachbar, Nothing)
                            If VorRouter(nachbar) Is Nothing Then
                                Using nase As New UdpClient
                                    nase.Connect(nachbar, 1900)
                                    ' SSDP search for an Internet gateway, sent unicast to the hop
                                    ' on port 1900 instead of to the multicast group named in
                                    ' HOST.
                                    Dim dienst As Byte() = Encoding.ASCII.GetBytes(String.Format("M-SEARCH * HTTP/1.1{0}HOST: 239.255.255.250:1900{1}MAN: ""ssdp:discover""{2}MX: 1{3}ST: urn:schemas-upnp-org:device:InternetGatewayDevice:1{4}{5}", vbCrLf, vbCrLf, vbCrLf, vbCrLf, vbCrLf, vbCrLf))
                                    Await nase.SendAsync(dienst, dienst.Length)
                                    Dim antwort As Task(Of UdpReceiveResult) = nase.ReceiveAsync
                                    Await Task.WhenAny(antwort, Task.Delay(3000))
                                    If antwort.IsCompletedSuccessfully Then
                                        ' Hands the reply to Mono.Nat together with the local
                                        ' address the UDP socket used.
                                        NatUtility.ParseMessage(NatProtocol.Upnp, DirectCast(nase.Client.LocalEndPoint, IPEndPoint).Address, antwort.Result.Buffer, antwort.Result.RemoteEndPoint)
                                        Dim abbruch As Date = Now.AddSeconds(3)
                                        ' Polls every 100 ms, for at most three seconds, for the
                                        ' VorRouter entry for this hop to be filled in.
                                        Do While VorRouter(nachbar) Is Nothing AndAlso Now <= abbruch
                                            Await Task.Delay(100)
                                        Loop
                                    End If
                                End Using
                            End If
                        End If
                        ' Prefers the gateway found beyond the local router and otherwise falls
                        ' back to the known Router.
                        pruefRouter = If(nachbarNah AndAlso VorRouter(nachbar) IsNot Nothing, VorRouter(nachbar), Router)
                        If pruefRouter IsNot Nothing Then
                            Dim aussen As IPAddress = Await pruefRouter.GetExternalIPAsync.WaitAsync(TimeSpan.FromSeconds(3))
                            Dim aussenTeile As Byte() = aussen.GetAddressBytes
                            ' The router holding the public address itself means no further
                            ' translation stage, so the mapping or the firewall is the problem.
                            If aussen.ToString = eigene Then
                                lauf = $"Der Router {pruefRouter.DeviceEndpoint.Address} hat die öffentliche Adresse {eigene} selbst. Mögliche Ursachen: Die Portweiterleitung fehlt (bei zwei Routern hintereinander muss sie in beiden eingerichtet sein), oder die Windows-Firewall blockiert den Viewer."
                            ElseIf aussenTeile(0) = 100 AndAlso aussenTeile(1) >= 64 AndAlso aussenTeile(1) <= 127 Then
                                lauf = $"Ursache: Der Internetanbieter vergibt diesem Anschluss keine eigene öffentliche Adresse (IPv4). Der Router {pruefRouter.DeviceEndpoint.Address} hat am Internetanschluss die Adresse {aussen}, die nur im Netz des Anbieters gilt. Eine Portweiterleitung ist damit nicht möglich: beim Anbieter eine öffentliche IP-Adresse verlangen."
                            Else
                                lauf = $"Ursache: Der Router {pruefRouter.DeviceEndpoint.Address} hat am Internetanschluss die Adresse {aussen}. Im Internet erscheint dieser Anschluss aber unter {eigene}: dazwischen setzt noch jemand die Adresse um, ein weiterer Router oder der Internetanbieter. Bitte im äußersten Router nachsehen, welche Adresse er am Internetanschluss hat. Ist es {eigene}, fehlt nur die Weiterleitung in diesem Router. Ist es eine andere, gehört {eigene} dem Anbieter und wird mit anderen Kunden geteilt: eine Portweiterleitung ist dann nicht möglich, beim Anbieter eine eigene öffentliche IP-Adresse verlangen."
                            End If
                        ElseIf nachbarNah Then
                            lauf = $"Die nächste Station nach dem Router hat die Adresse {nachbar}: ein zweiter Router oder schon das Netz des Internetanbieters. Sie nennt ihre Adresse am Internetanschluss nicht (UPnP dort ausgeschaltet oder nicht vorhanden). Ist es ein zweiter Router, bitte dort nachsehen, welche Adresse er am Internetanschluss hat. Ist es {eigene}, muss die Weiterleitung auch dort eingerichtet sein. Ist es eine andere, gehört {eigene} dem Anbieter und wird mit anderen Kunden geteilt: eine Portweiterleitung ist dann nicht möglich, beim Anbieter eine eigene öffentliche IP-Adresse verlangen."
                        End If
                    Catch ex2 As FormatException
                        ' A FormatException from this block is reported as the router naming no
                        ' external address.
                        lauf = $"Ursache: Der Router {pruefRouter.DeviceEndpoint.Address} hat am Internetanschluss keine öffentliche Adresse (er nennt keine). Davor sitzt ein weiterer Router, oder der Internetanbieter vergibt diesem Anschluss keine eigene öffentliche Adresse. Im äußersten Router muss am Internetanschluss {eigene} stehen. Steht dort eine andere, beim Anbieter eine öffentliche IP-Adresse verlangen."
                    Catch ex As Exception
                    End Try
                End If
                meldung = "Nicht OK"
                eindringen = $"Dieser PC hat sich unter {eigene}, Port {ersterPort} selbst nicht erreicht.{vbCrLf}{vbCrLf}{lauf}"
            End If
            ' The forwarding status is appended to every result text, whether the probe succeeded
            ' or failed.
            eindringen &= $"{vbCrLf}{vbCrLf}Portweiterleitung: {Einstellungen.Weiterleitung}."

        Catch ex As Exception
            ' Any failure before the verdict replaces the text with its message, and the heading
            ' keeps the default.
            eindringen = ex.Message
        End Try

        ' Stopping the listener also ends an accept still pending from the probe.
        If auflauscher IsNot Nothing Then auflauscher.Stop()
        BtnVerbinden.Enabled = True
        Cursor = Cursors.Default

        Dim symbol As TaskDialogIcon = TaskDialogIcon.Warning
        If ok.HasValue Then
            ' Scales the 32-pixel icon to the form's DPI, e.g. at 144 DPI it is 48 pixels with a
            ' 24-pixel glyph.
            Dim groesse As Integer = 32 * DeviceDpi \ 96
            Dim bild As New Bitmap(groesse, groesse)
            Using zeichnung As Graphics = Graphics.FromImage(bild)
                Using schrift As New Font("Segoe MDL2 Assets", groesse \ 2, GraphicsUnit.Pixel)
                    Using farbe As New SolidBrush(If(ok.Value, Color.FromArgb(40, 160, 70), Color.FromArgb(205, 40, 45)))
                        zeichnung.SmoothingMode = SmoothingMode.AntiAlias
                        zeichnung.TextRenderingHint = TextRenderingHint.AntiAlias
                        zeichnung.FillEllipse(farbe, 1, 1, groesse - 2, groesse - 2)
                        ' White glyph centred on the filled circle with MitteText, shifted down
                        ' one pixel; ok selects both the glyph and the green or red colour.
                        zeichnung.DrawString(ChrW(If(ok.Value, &HE73E, &HE711)), schrift, Brushes.White, New RectangleF(0, 1, groesse, groesse), MitteText)
                    End Using
                End Using
            End Using
            symbol = New TaskDialogIcon(bild)
        End If
        ' Centred over the form; the icon is the drawn bitmap only when the probe ran.
        TaskDialog.ShowDialog(Me, New TaskDialogPage With {
            .Caption = "FenviLor - Portweiterleitung testen",
            .Heading = meldung,
            .Text = eindringen,
            .Icon = symbol
        }, TaskDialogStartupLocation.CenterOwner)
    End Sub

End Class
