' Tests of the client list. Ansagen sends a JSON packet over UDP to the viewer's local port, as a
' client in the network would. Kacheln reads the rows of the list on the UI thread through
' Fenster.Auf. Erscheinen keeps announcing the given ids until each of them shows up in the list.
' The tests build on these helpers to check the filter menu, the star that saves a favourite in
' PribeNix.json, and deleting an ID together with its recordings, preview image and password.
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

Public Class ListeTests

    Private Shared Sub Ansagen(id As Integer)
        Using udp As New UdpClient
            ' The doubled braces and quotes produce one JSON object per packet, with the id
            ' inserted as a number and fixed values for the other fields.
            Dim daten = Encoding.UTF8.GetBytes($"{{""id"": {id}, ""alias"": """", ""name"": ""KUNDE-PC"", ""benutzer"": ""anna"", ""systeminfo"": ""Linux"", ""unbeaufsichtigt"": 0, ""verbunden"": 0, ""online"": 1}}")
            udp.Send(daten, daten.Length, "127.0.0.1", 44999)
        End Using
    End Sub

    Private Shared Function Kacheln(fenster As Fenster) As String()
        ' Each list item is a String array, and columns 0 and 4 are joined into one string per
        ' row, so the same comparison covers both a client row and the placeholder row of an empty
        ' view.
        Return fenster.Auf(Function() fenster.Form.Liste.Items.Cast(Of String()).Select(Function(k) k(0) & k(4)).ToArray)
    End Function

    ' Die Clients melden sich, bis alle ihre Kacheln in der Liste stehen (höchstens neun Sekunden)
    Private Shared Sub Erscheinen(fenster As Fenster, ParamArray ids As Integer())
        ' There are 30 rounds of 300 ms each, which gives the nine seconds in the comment above;
        ' if the ids never appear, the loop simply ends and the caller's assertion fails.
        For i = 1 To 30
            ' Every round sends the announcements again, so a packet that arrives before the list
            ' is listening does not decide the test.
            Array.ForEach(ids, AddressOf Ansagen)
            Threading.Thread.Sleep(300)
            ' The custom format "00 000" puts a literal space into the number, so 12345 becomes
            ' "12 345"; Contains on the array needs a row that matches exactly.
            If ids.All(Function(id) Kacheln(fenster).Contains(id.ToString("00 000"))) Then Exit For
        Next
    End Sub

    <Fact>
    Public Sub Ein_Sender_im_Netz_erscheint_als_Kachel_und_die_Filter_des_Menues_wirken()
        ' Deleting the settings file means no favourites are left over from an earlier test, so
        ' the favourites-only view must come out empty.
        File.Delete(Path.Combine(Fenster.Ordner, "PribeNix.json"))
        Using fenster As New Fenster
            Erscheinen(fenster, 12345)
            Assert.Equal({"12 345"}, Kacheln(fenster))
            ' The menu entry is looked up by its visible text on the UI thread; First throws if no
            ' entry has that text.
            Dim Filter = Function(text As String) fenster.Auf(Function() fenster.Form.ListenMenue.Items.OfType(Of ToolStripMenuItem).First(Function(p) p.Text = text))
            ' PerformClick runs through Invoke so that the filter changes the list on the thread
            ' that owns it.
            fenster.Form.Invoke(New MethodInvoker(Sub() Filter("Nur Favoriten").PerformClick()))
            Assert.Equal({"Kein Client in dieser Ansicht"}, Kacheln(fenster))
            fenster.Form.Invoke(New MethodInvoker(Sub() Filter("Alle anzeigen").PerformClick()))
            Assert.Equal({"12 345"}, Kacheln(fenster))
        End Using
    End Sub

    <Fact>
    Public Sub Der_Stern_einer_Kachel_macht_sie_zum_gespeicherten_Favoriten_der_vorne_steht_und_ein_zweiter_Klick_nimmt_es_zurueck()
        Dim datei = Path.Combine(Fenster.Ordner, "PribeNix.json")
        File.Delete(datei)
        Using fenster As New Fenster
            Dim form = fenster.Form
            Erscheinen(fenster, 12345, 23456)
            Assert.Equal({"12 345", "23 456"}, Kacheln(fenster))
            Dim stern = Sub(kachel As Integer) form.Invoke(New MethodInvoker(Sub()
                                                                                  ' The private KachelSymbole method is called by
                                                                                  ' reflection with the tile's rectangle and returns
                                                                                  ' three rectangles; Item1 is the one clicked as the
                                                                                  ' star.
                                                                                  Dim symbole = GetType(PribeNix.Viewer_Form1).GetMethod("KachelSymbole", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {form.Liste.GetItemRectangle(kachel)})
                                                                                  ' Adding 10,10 to the top-left corner places the
                                                                                  ' click inside the first symbol rather than on its
                                                                                  ' edge.
                                                                                  Dim mitte = CType(symbole, (Rectangle, Rectangle, Rectangle)).Item1.Location + New Size(10, 10)
                                                                                  SitzungTests.Ausloesen(form.Liste, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, mitte.X, mitte.Y, 0))
                                                                              End Sub))
            Dim favoriten = Function() JsonDocument.Parse(File.ReadAllText(datei)).RootElement.GetProperty("Favoriten").EnumerateArray.Select(Function(f) f.GetString).ToArray
            ' Starring the second tile, 23456, moves it to the front and writes it as the only
            ' favourite.
            stern(1)
            Assert.Equal({"23 456", "12 345"}, Kacheln(fenster))
            Assert.Equal({"23456"}, favoriten())
            ' After the reorder, index 0 holds 23456, so this second click removes the same
            ' favourite again.
            stern(0)
            Assert.Equal({"12 345", "23 456"}, Kacheln(fenster))
            Assert.Empty(favoriten())
        End Using
    End Sub

    <Fact>
    Public Sub ID_loeschen_nimmt_Aufzeichnungen_Vorschau_und_Passwort_des_Clients_und_seine_Kachel()
        Dim ordner = Path.Combine(Fenster.Ordner, "Loeschen")
        If Directory.Exists(ordner) Then Directory.Delete(ordner, True)
        Directory.CreateDirectory(ordner)
        ' The second file's name starts with 123456, which shares the prefix 12345; it must
        ' survive, which shows that deletion matches the whole id.
        Dim aufnahme = Path.Combine(ordner, "12345 2026-01-01 10.00.00.mp4"), fremde = Path.Combine(ordner, "123456 2026-01-01 10.00.00.mp4")
        File.WriteAllText(aufnahme, "") : File.WriteAllText(fremde, "")
        Dim vorschau = Path.Combine(Fenster.Ordner, "PribeNix", "12345.jpg")
        Directory.CreateDirectory(Path.GetDirectoryName(vorschau))
        Using bild As New Bitmap(8, 8) : bild.Save(vorschau, Imaging.ImageFormat.Jpeg) : End Using
        ' The settings point the recording folder at the test folder and store a password for
        ' 12345.
        File.WriteAllText(Path.Combine(Fenster.Ordner, "PribeNix.json"), $"{{""AufzeichnungOrdner"": ""{ordner}"", ""Passwoerter"": {{""12345"": ""geheim""}}}}")
        Using fenster As New Fenster
            Dim form = fenster.Form
            Erscheinen(fenster, 12345)
            ' Die Rückfrage wird beantwortet, während der Klick noch läuft; die Liste wird gleich danach gelesen,
            ' bevor die nächste Runde der lokalen Liste den noch sendenden Client wieder einträgt
            Dim frage = Threading.Tasks.Task.Run(Function() fenster.Antworten("Yes"))
            ' Selecting the row and clicking happen in one UI-thread call, and the ids are read
            ' from column 4 before control returns.
            Dim danach = fenster.Auf(Function()
                                         form.Liste.SelectedIndex = 0
                                         form.BtnLoeschen.PerformClick()
                                         Return form.Liste.Items.Cast(Of String()).Select(Function(k) k(4)).ToArray
                                     End Function)
            ' frage.Result blocks until the confirmation has been answered and returns its text.
            Assert.StartsWith("ID 12 345 (KUNDE-PC | Linux) wirklich löschen?", frage.Result)
            Assert.False(danach.Contains("12 345"))
            Assert.False(File.Exists(aufnahme))
            Assert.True(File.Exists(fremde))
            Assert.False(File.Exists(vorschau))
            ' Feld reads the form's private settings object, whose password table must no longer
            ' hold the key.
            Assert.False(DirectCast(fenster.Feld("Einstellungen"), PribeNix.Viewer_Einstellungen).Passwoerter.ContainsKey("12345"))
        End Using
    End Sub

End Class
