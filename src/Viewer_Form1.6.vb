Imports System.ComponentModel, System.Drawing.Text
Imports System.Net, System.Net.Sockets, System.Text.Json
#Disable Warning CA1416
Partial Public Class Viewer_Form1
    Inherits Form
    Implements IMessageFilter

#Region "Listeninhalte"

    ''' <summary>
    ''' Loads the saved settings and builds the UI, then stays in a loop until the form is disposed,
    ''' waking every 200 ms. On each pass it toggles UPnP discovery when the window is minimized or
    ''' restored, and polls the relay server when one is due. Because each Await resumes on the UI
    ''' thread, the loop can update controls directly.
    ''' </summary>
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' If the file is absent, Einstellungen keeps whatever value it already held.
        If IO.File.Exists(Datei) Then Einstellungen = JsonSerializer.Deserialize(Of Viewer_Einstellungen)(IO.File.ReadAllText(Datei))
        ' A Filter of 0 counts as unset. The menu entries below only ever store values 1 to 4.
        If Einstellungen.Filter = 0 Then Einstellungen.Filter = 1
        Raster.SelectedObject = Einstellungen
        ' The grid's description box is found by its type name and made two text lines taller.
        ' Setting the non-public UserSized flag through reflection is done so the new height is
        ' kept. If that property is not found, the ?. skips the call but the height still grows.
        Dim breitesteSpalte = Raster.Controls.Cast(Of Control)().FirstOrDefault(Function(ctrl) ctrl.GetType.Name = "DocCommentTextBox")
        If breitesteSpalte IsNot Nothing Then
            breitesteSpalte.GetType().GetProperty("UserSized", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)?.SetValue(breitesteSpalte, True)
            breitesteSpalte.Height += 2 * (breitesteSpalte.Font.Height + 2)
        End If
        ' Each tile holds one line in IdSchrift plus three lines in the list font, plus 38 px of
        ' spacing.
        Liste.ItemHeight = IdSchrift.Height + Liste.Font.Height * 3 + 38
        IO.Directory.CreateDirectory(VorschauOrdner)
        ' Every cached preview image name, without its extension, is recorded in Bekannt.
        For Each Bilddatei In IO.Directory.GetFiles(VorschauOrdner, "*.jpg") : Bekannt.Add(IO.Path.GetFileNameWithoutExtension(Bilddatei)) : Next
        ListenMenue.Items.Add(New ToolStripSeparator)
        ReDim FilterPunkte(3)
        For Each i In Enumerable.Range(0, 4)
            ' For Each gives each lambda its own i, so the entry at index i stores i + 1. For
            ' example, "Nur Favoriten" (i = 2) sets Filter 3 and then refills the list.
            FilterPunkte(i) = ListenMenue.Items.Add({"Alle anzeigen", "Nur bekannte und Favoriten", "Nur Favoriten", "Nur lokale Clients"}(i), Nothing, Sub(snd, ea)
                                                                                                                                                       Einstellungen.Filter = i + 1
                                                                                                                                                       ListeFuellen(snd, ea)
                                                                                                                                                   End Sub)
        Next
#Region "Einstellungen laden"
        Dim Fensterplatz As New Rectangle(Einstellungen.FensterX, Einstellungen.FensterY, Einstellungen.FensterBreite, Einstellungen.FensterHoehe)
        ' The saved bounds are applied only if they have a width and overlap the working area of
        ' some connected screen. This keeps the window from opening off-screen.
        If Fensterplatz.Width > 0 AndAlso Screen.AllScreens.Any(Function(bildschirm) bildschirm.WorkingArea.IntersectsWith(Fensterplatz)) Then Bounds = Fensterplatz
        If Einstellungen.FensterMaximiert Then WindowState = FormWindowState.Maximized
#End Region
        'Viewer anpassen ##########################################################################################
        AddHandler Regler.ValueChanged, AddressOf Viewer_Skalieren
        AddHandler Anzeige.MouseMove, AddressOf Mausbewegung
        AddHandler Anzeige.MouseDown, AddressOf MausDruck
        AddHandler Anzeige.MouseUp, AddressOf MausAblassen
        ' MouseDown has two handlers, MausDruck and Nachspielen_Anhalten.
        AddHandler Anzeige.MouseDown, AddressOf Nachspielen_Anhalten
        Application.AddMessageFilter(Me)
        AddHandler Verlauf.Resize, AddressOf VerlaufScrollen
        Anzeige.AllowDrop = True : AddHandler Anzeige.DragEnter, AddressOf Zustellen : AddHandler Anzeige.DragDrop, AddressOf Fallenlassen
        Regler.Value = Math.Clamp(Einstellungen.Qualitaet, Regler.Minimum, Regler.Maximum)
        OptOriginal.Checked = Not Einstellungen.Angepasst
        ' The icon size scales with DPI, for example 16 * 144 \ 96 = 24 px at 144 dpi.
        Dim BildGroesse As Integer = 16 * DeviceDpi \ 96
        Using Schrift As New Font("Segoe MDL2 Assets", BildGroesse - 2, GraphicsUnit.Pixel), Mitte As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            For Each Schaltknopf In Leiste.Controls.OfType(Of ButtonBase)().Where(Function(Knopf) Knopf.Tag IsNot Nothing)
                Dim Bild As New Bitmap(BildGroesse + 4, BildGroesse + 4)
                Using Zeichner = Graphics.FromImage(Bild), Brush As New SolidBrush(Schaltknopf.ForeColor)
                    Zeichner.TextRenderingHint = TextRenderingHint.AntiAlias
                    ' Each button's Tag holds a hexadecimal code point, which is drawn as a glyph
                    ' from the symbol font.
                    Zeichner.DrawString(ChrW(Convert.ToInt32(CStr(Schaltknopf.Tag), 16)), Schrift, Brush, New RectangleF(2, 4, BildGroesse, BildGroesse), Mitte)
                End Using
                Schaltknopf.Image = Bild : Schaltknopf.TextImageRelation = TextImageRelation.ImageBeforeText
                Schaltknopf.MinimumSize = New Size(0, PnlSuche.Height) : Schaltknopf.MaximumSize = New Size(0, PnlSuche.Height)
                ' The original text is stored for every tagged button except BtnVerbinden.
                If Schaltknopf IsNot BtnVerbinden Then Beschriftungen(Schaltknopf) = Schaltknopf.Text
                Tipp.SetToolTip(Schaltknopf, Schaltknopf.Text)
            Next
        End Using
        LeisteAnpassen(Nothing, EventArgs.Empty)
        AddHandler Mono.Nat.NatUtility.DeviceFound, AddressOf UPnP_auto
        Mono.Nat.NatUtility.StartDiscovery()
#Region "Liste anzeigen"
        Dim Minimiert As Boolean = False, Uebernächster As Date
        Do Until IsDisposed
            ' Minimiert remembers the last seen state, so discovery is stopped or started only
            ' when that state changes.
            If (WindowState = FormWindowState.Minimized) <> Minimiert Then
                Minimiert = Not Minimiert
                If Minimiert Then Mono.Nat.NatUtility.StopDiscovery() Else Mono.Nat.NatUtility.StartDiscovery()
            End If
            BtnHorchen.Visible = Liste.Visible AndAlso Now >= HorchenBis AndAlso Einstellungen.ViewerSchluessel <> ""
            ' With no viewer key, the title is rewritten only when it differs, which avoids
            ' resetting Text every 200 ms.
            If Einstellungen.ViewerSchluessel = "" Then
                Clients = Nothing : Dim tLAN = "FenviLor Viewer Free - nur Clients im lokalen Netz"
                If BtnVerbinden.Enabled AndAlso Text <> tLAN Then Text = tLAN
            ElseIf Liste.Visible AndAlso Now < HorchenBis AndAlso WindowState <> FormWindowState.Minimized AndAlso Now >= Uebernächster Then
                Try
                    ' The ID of the tile under the mouse (field 4, spaces removed) joins the
                    ' urgent IDs. These are sent comma-separated and cleared before the request,
                    ' so each ID is sent once.
                    If MausKachel >= 0 AndAlso MausKachel < Liste.Items.Count Then EiligIds.Add(DirectCast(Liste.Items(MausKachel), String())(4).Replace(" ", ""))
                    Dim Eilig = String.Join(",", EiligIds)
                    EiligIds.Clear()
                    Dim Daten = Await Server(New Dictionary(Of String, String) From {{"aktion", "liste"}, {"eilig", Eilig}})
                    ' A "fehler" property becomes an exception, whose message the Catch shows in
                    ' the title.
                    Dim weg As JsonElement : If Daten.TryGetProperty("fehler", weg) Then Throw New Exception(weg.GetString)
                    ListenAbstand = Daten.GetProperty("intervall").GetInt32
                    Dim SenderAbstand As JsonElement
                    ' For example, intervall_sender 5 and intervall 10 give "405710". A missing
                    ' sender interval gives "00".
                    Dim sEinstellungen As String = $"4{If(Daten.TryGetProperty("intervall_sender", SenderAbstand), SenderAbstand.GetInt32, 0):00}7{ListenAbstand:00}"
                    ' The grid is refreshed only when the value actually changed.
                    If Einstellungen.Servermodus <> sEinstellungen Then Einstellungen.Servermodus = sEinstellungen : Raster.Refresh()
                    Clients = Daten.GetProperty("clients")
                    ListeFuellen(Nothing, EventArgs.Empty)
                    ' The title counts the list entries for which CHSteckdose(entry, 8) is true.
                    If BtnVerbinden.Enabled Then Text = $"FenviLor Viewer - {Einstellungen.SupporterName} - {Liste.Items.Cast(Of String()).Count(Function(ei) CHSteckdose(ei, 8))} von {ClientAnzahl} Clients"
                Catch ex As Exception
                    If BtnVerbinden.Enabled Then Text = "FenviLor Viewer - Vermittlungsserver: " & ex.Message
                End Try
                ' This also runs after a failure, so errors are retried on the same schedule. An
                ' interval of 0 still waits 1 s.
                Uebernächster = Now.AddSeconds(Math.Max(1, ListenAbstand))
            End If
            Await Task.Delay(200)
        Loop
#End Region
    End Sub

    ''' <summary>
    ''' Receives client status datagrams on LanPort and keeps each valid one in Lokale, stamped with
    ''' its arrival time; entries older than 5 s are dropped. It also forwards a pending LanWunsch
    ''' to the matching client.
    ''' </summary>
    Private Async Sub Lokal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim lan As New UdpClient
        Try
            ' ReuseAddress must be set before Bind so the port can be bound even if another socket
            ' already uses it.
            lan.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            lan.Client.Bind(New IPEndPoint(IPAddress.Any, LanPort))
        Catch ex As SocketException
            ' If binding fails, local discovery is skipped entirely.
            Exit Sub
        End Try
        ' Only one receive is kept pending at a time. WhenAny with a 1 s delay wakes the loop
        ' regularly to expire entries and check IsDisposed, even when no traffic arrives.
        Dim Antwort = lan.ReceiveAsync
        Do Until IsDisposed
            Await Task.WhenAny(Antwort, Task.Delay(1000))
            If Antwort.IsCompleted Then
                Try
                    Dim Ergebnis = Antwort.Result, Antwortbytes() = Ergebnis.Buffer
                    Dim Daten = JsonDocument.Parse(Antwortbytes).RootElement
                    Dim ClientElement As JsonElement
                    ' A missing key or a value of the wrong kind throws here or below. The empty
                    ' Catch then discards the packet before it is stored.
                    Dim ClientId = Daten.GetProperty("id").GetInt32.ToString
                    For Each key In {"alias", "name", "benutzer", "systeminfo"}
                        ClientElement = Daten.GetProperty(key)
                        If ClientElement.ValueKind <> JsonValueKind.String Then Throw New FormatException
                    Next
                    For Each key In {"unbeaufsichtigt", "verbunden", "online"}
                        ClientElement = Daten.GetProperty(key)
                        ClientElement.GetInt32()
                    Next
                    ' A repeated ID overwrites the older entry and refreshes its timestamp.
                    Lokale(ClientId) = (Daten, Now)
                    If LanWunsch IsNot Nothing AndAlso ClientId = ZielId Then
                        ' The queued request is sent once, to the endpoint the matching datagram
                        ' came from, and then cleared.
                        Await lan.SendAsync(LanWunsch, LanWunsch.Length, Antwort.Result.RemoteEndPoint) : LanWunsch = Nothing
                    End If
                Catch ex As Exception
                End Try
                ' A new receive is started after every completed one, including packets that
                ' failed to parse.
                Antwort = lan.ReceiveAsync
            End If
            ' ToList takes a snapshot of the keys first, because removing from the dictionary
            ' while enumerating it would throw.
            For Each LokalId In (From Lokal In Lokale Where Lokal.Value.Item2 < Now.AddSeconds(-5) Select Lokal.Key).ToList : Lokale.Remove(LokalId) : Next
            If WindowState <> FormWindowState.Minimized Then ListeFuellen(Nothing, EventArgs.Empty)
        Loop
        lan.Close()
    End Sub

#End Region

End Class
#Enable Warning CA1416
