' Connects the viewer to a remote PC, and sends a new alias for a selected list entry to the
' mediation server. Verbinden binds a TCP listener, may ask a UPnP router for a port mapping, and
' then either builds a request payload for the local network or asks the server where to meet,
' asking again while the target is busy if waiting was requested. It then races the target's
' incoming call against a relay connection, and hands the winning socket to Hauptthread on the
' thread pool. Getrennt is checked throughout so that a disconnect can cancel any wait.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports Mono.Nat

Partial Public Class Viewer_Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>Baut die Verbindung zum PC auf: direkt (lokales Netz oder Portweiterleitung) oder über den Relay</summary>
    Private Async Sub Verbinden(warten As Boolean)
        BtnVerbinden.Enabled = False
        Cursor = Cursors.WaitCursor
        Getrennt = False
        FortschrittZeigen(0.05, "Bereite die Verbindung vor ...")

        ' The outer loop repeats the whole attempt after a failure, but only when warten is True;
        ' without it the first error ends the loop with a message box.
        Dim nocheinmal As Boolean
        Do
            nocheinmal = False
            Dim relay As Task(Of (TcpClient, TcpClient)) = Nothing
            Dim RelayCode As String = ""
            Try
                Lauscher = Nothing
                ' Ports ErsterPort through ErsterPort+AnzahlPorts-1 are tried in turn, so
                ' ErsterPort 5000 and AnzahlPorts 3 tries 5000, 5001 and 5002; a SocketException
                ' for a busy port moves on to the next one.
                For Port As Integer = Einstellungen.ErsterPort To Einstellungen.ErsterPort + AnzahlPorts - 1
                    Try
                        Lauscher = New TcpListener(IPAddress.Any, Port)
                        Lauscher.Start()
                        Exit For
                    Catch ex As SocketException
                        Lauscher = Nothing
                    End Try
                Next
                If Lauscher Is Nothing Then Throw New Exception("Alle Ports dieses PCs sind belegt.")
                ' While waiting, a target already treated as local stays local even if it is no
                ' longer in Lokale.
                ZielLokal = Lokale.ContainsKey(ZielId) OrElse (warten AndAlso ZielLokal)
                ' Without a ViewerSchluessel only targets in the local network may be reached.
                If Not ZielLokal AndAlso Einstellungen.ViewerSchluessel = "" Then Throw New Exception(FreeHinweis)
                Dim UnserePort As Integer = CType(Lauscher.LocalEndpoint, IPEndPoint).Port

                ' This default text is kept unless a case below replaces it, and it ends up in the
                ' timeout message.
                Einstellungen.Weiterleitung = "kein Router gefunden, der sie selbst einrichtet (UPnP): sie muss im Router von Hand eingerichtet sein"
                If ZielLokal Then
                    Einstellungen.Weiterleitung = "nicht nötig: der Client ist im lokalen Netz"
                ElseIf Einstellungen.EigeneAdresse <> "" Then
                    Einstellungen.Weiterleitung = "nicht verwendet, weil eine eigene Adresse eingetragen ist"
                ElseIf Router IsNot Nothing Then
                    Try
                        ' Asks for the same internal and external port and waits at most 3
                        ' seconds. On success the router's public port replaces UnserePort, so
                        ' that port is the one reported to the server; on failure the local port
                        ' is kept.
                        UnserePort = (Await Router.CreatePortMapAsync(New Mono.Nat.Mapping(Protocol.Tcp, UnserePort, UnserePort, 0, "FenviLor")).WaitAsync(TimeSpan.FromSeconds(3))).PublicPort
                        Einstellungen.Weiterleitung = $"vom Router {Router.DeviceEndpoint.Address} eingerichtet (Port {UnserePort})"
                    Catch ex As Exception
                        Einstellungen.Weiterleitung = $"vom Router {Router.DeviceEndpoint.Address} abgelehnt ({ex.Message}): sie muss im Router von Hand eingerichtet sein"
                    End Try
                End If
                Raster.Refresh()

                ' 16 random bytes become a 32-character hex session code with the hyphens removed.
                Dim Zufall(15) As Byte : System.Security.Cryptography.RandomNumberGenerator.Create.GetBytes(Zufall) : SitzungsCode = BitConverter.ToString(Zufall).Replace("-", "")
                If ZielLokal Then LanWunsch = JsonSerializer.SerializeToUtf8Bytes(New With {.port = UnserePort, .von = Einstellungen.SupporterName, .fingerabdruck = Zertifikat.GetCertHashString(HashAlgorithmName.SHA256), .code = SitzungsCode})
                FortschrittZeigen(0.15, If(ZielLokal, $"Rufe {ZielName} im lokalen Netz ...", "Sende die Anfrage an den Vermittlungsserver ..."))

                ' jetzt fragen, wo wir den PC treffen
                Dim Antwort As JsonElement
                ' Local targets skip the server entirely. A reply without "fehler" ends the loop;
                ' a reply with it either throws at once or, when waiting, retries after
                ' ListenAbstand seconds.
                While Not ZielLokal
                    Antwort = Await Server(New Dictionary(Of String, String) From {
                        {"aktion", "verbinden"},
                        {"id", ZielId},
                        {"von", Einstellungen.SupporterName},
                        {"port", UnserePort.ToString},
                        {"adresse", Einstellungen.EigeneAdresse},
                        {"fingerabdruck", Zertifikat.GetCertHashString(HashAlgorithmName.SHA256)},
                        {"code", SitzungsCode}
                    })
                    Dim Fehler As JsonElement
                    If Not Antwort.TryGetProperty("fehler", Fehler) Then Exit While
                    If Not warten Then Throw New Exception(Fehler.GetString)

                    ' dann warten und erneut fragen
                    If Getrennt Then Throw New System.OperationCanceledException
                    Text = $"FenviLor Viewer - warte, bis {ZielName} wieder bereit ist ..."
                    LblMeldung.Text = $"Verbindung zu {ZielName} wird aufgebaut ..."
                    LblMeldung.Visible = True
                    FortschrittZeigen(0.15, $"Warte, bis {ZielName} wieder bereit ist ...")
                    ' Math.Max keeps the delay at one second or more, so a ListenAbstand of 0
                    ' still waits 1000 ms.
                    Await Task.Delay(Math.Max(1, ListenAbstand) * 1000)
                End While
                Text = $"FenviLor Viewer - warte auf {ZielName} ..."

                ' warten, bis der PC anruft oder die Relay-Verbindung geöffnet ist
                Dim Treffer = Lauscher.AcceptTcpClientAsync()
                ' An empty ticket means no relay is tried. For local targets Antwort is never
                ' read.
                RelayCode = If(ZielLokal, "", Antwort.GetProperty("ticket").GetString)
                If RelayCode <> "" Then
                    Dim Ziel As String = Antwort.GetProperty("relays").GetString
                    ' The relay attempt runs on the thread pool at the same time as the pending
                    ' accept.
                    relay = Task.Run(Function() VermittlungZuMir(RelayCode, Ziel))
                End If
                ' Local targets get 2 seconds; remote ones use the wait time given by the server.
                Dim Wartezeit As Integer = If(ZielLokal, 2, Antwort.GetProperty("wartezeit").GetInt32)
                Dim Start As Date = Now
                ' The loop ends when the listener accepts or the relay succeeds. A faulted relay
                ' does not end it; its error only appears in the timeout message.
                While Not Treffer.IsCompleted AndAlso (relay Is Nothing OrElse Not relay.IsCompletedSuccessfully)
                    Dim vergangen As Double = (Now - Start).TotalSeconds
                    ' The deadline is AnnahmeFrist plus Wartezeit seconds after Start.
                    If vergangen > Einstellungen.AnnahmeFrist + Wartezeit Then Throw New Exception($"{ZielName} hat sich nicht verbunden. Entweder hat dort niemand geantwortet, oder dieser PC ist " &
                        If(ZielLokal, "im lokalen Netz nicht erreichbar (Windows-Firewall dieses PCs).", $"von außen nicht erreichbar (Portweiterleitung, Firewall).{vbCrLf}{vbCrLf}Portweiterleitung: {Einstellungen.Weiterleitung}.") &
                        If(relay IsNot Nothing AndAlso relay.IsFaulted, $"{vbCrLf}{vbCrLf}{relay.Exception.InnerException.Message}.", ""))
                    ' Progress moves from 0.2 to 0.7. With a Wartezeit of 10 and 5 seconds gone it
                    ' shows 0.45, and it stays at 0.7 once the wait time has passed.
                    FortschrittZeigen(0.2 + 0.5 * Math.Min(1, vergangen / Math.Max(1, Wartezeit)), $"Warte auf {ZielName} ...")
                    ' Waits on the accept or 100 ms, whichever comes first, so a finished relay is
                    ' noticed on the next check.
                    Await Task.WhenAny(Treffer, Task.Delay(100))
                    If Getrennt Then Throw New System.OperationCanceledException
                End While

                ' If both sides finished, the direct connection wins.
                UeberRelay = Not Treffer.IsCompleted
                If UeberRelay Then
                    Verbindung = relay.Result.Item1
                    ' The relay yields two connections; the second is kept as the file connection.
                    DateiVerbindung = relay.Result.Item2
                    ' Clearing relay keeps the Finally block from releasing a relay session that
                    ' is in use.
                    relay = Nothing
                Else
                    Verbindung = Await Treffer
                End If
                ThreadPool.QueueUserWorkItem(AddressOf Hauptthread)
                Exit Do
            Catch ex As Exception
                ' Stopping the listener frees its port for the next attempt.
                Lauscher?.Stop()
                LanWunsch = Nothing
                If Getrennt Then Exit Do
                If Not warten Then
                    MessageBox.Show(ex.Message, "FenviLor")
                    Exit Do
                End If
                nocheinmal = True
            Finally
                ' A relay that is still set was not used, so the server is told to release the
                ' session, named by the ticket's part before the first "|". The call is not
                ' awaited.
                If relay IsNot Nothing Then
                    Server(New Dictionary(Of String, String) From {{"aktion", "freigeben"}, {"sitzung", RelayCode.Split("|"c)(0)}})
                    relay.ContinueWith(Sub(t)
                                       End Sub)
                End If
            End Try
            If nocheinmal Then
                LblMeldung.Text = $"Verbindung zu {ZielName} wird aufgebaut ..."
                LblMeldung.Visible = True
                FortschrittZeigen(0.1, $"Warte auf {ZielName} ...")
                Await Task.Delay(Math.Max(1, ListenAbstand) * 1000)
                If Getrennt Then Exit Do
            End If
        Loop
        ' No connection means the attempt was cancelled or given up, so the controls are restored.
        If Verbindung Is Nothing Then
            Lauscher?.Stop()
            BtnVerbinden.Enabled = True
            Cursor = Cursors.Default
            Neustart = False
            LblMeldung.Visible = False
            FortschrittZeigen(0, "")
        End If
    End Sub

    Private Async Sub BtnAlias_Click(sender As Object, e As EventArgs) Handles BtnAlias.Click, MnuAlias.Click
        ' Works only on a visible list with a selected entry.
        If Not Liste.Visible OrElse Liste.SelectedItem Is Nothing Then Exit Sub
        If Einstellungen.ViewerSchluessel = "" Then
            MessageBox.Show("Aliase stehen am Vermittlungsserver und gibt es nur in FenviLor Pro und Enterprise.", "FenviLor")
            Exit Sub
        End If
        ' Each list item is a string array: index 4 holds the id, index 1 is shown in the prompt,
        ' and index 0 is the current alias, used as the default.
        Dim Eintrag = CType(Liste.SelectedItem, String())
        Dim Id As String = Eintrag(4)
        Dim [Alias] As String = InputBox($"Alias für {Id} ({Eintrag(1)}):" & vbCrLf & vbCrLf & "Zum Entfernen ein Leerzeichen eingeben.", "FenviLor", Eintrag(0))
        ' InputBox returns an empty string on cancel, which is why removal uses a single space;
        ' Trim turns it into an empty alias for the server.
        If [Alias] = "" Then Exit Sub
        Try
            ' Spaces are stripped from the id before it is sent.
            Await Server(New Dictionary(Of String, String) From {{"aktion", "alias"}, {"id", Id.Replace(" ", "")}, {"alias", [Alias].Trim}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, "FenviLor")
        End Try
    End Sub

End Class
