' Tests of a remote session between the viewer window (Fenster) and an external Sender process
' (Kunde) started with test-specific arguments. Frisch resets the settings and the preview image
' before each test. Ausloesen raises protected Control events by reflection. Each test first calls
' Verbinden and then polls window state with Warten and Auf, or reads the sender's output lines
' with Kunde.Hat.
Imports System.Reflection

Public Class SitzungTests

    ''' <summary>
    ''' The preview is named after id 54321, which Kunde always passes to the sender.
    ''' </summary>
    Private Shared ReadOnly Vorschau As String = Path.Combine(Fenster.Ordner, "PribeNix", "54321.jpg")

    Friend Shared Sub Frisch()
        ' An empty JSON object starts each test with no stored passwords, favourites or key.
        File.WriteAllText(Path.Combine(Fenster.Ordner, "PribeNix.json"), "{}")
        File.Delete(Vorschau)
    End Sub

    Friend Shared Sub Ausloesen(steuer As Control, ereignis As String, argumente As EventArgs)
        ' The On... methods are protected members of Control, so they are found with NonPublic on
        ' the base type; callers run this inside Invoke on the UI thread.
        GetType(Control).GetMethod(ereignis, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(steuer, {argumente})
    End Sub

    <Fact>
    Public Sub Nach_der_Zustimmung_kommen_Bild_und_Zeiger_Eingaben_erreichen_den_Sender_und_Trennen_bringt_die_Liste_mit_Vorschau()
        Frisch()
        Using kunde As New Kunde("--annahme 2"), fenster As New Fenster
            Dim form = fenster.Form
            fenster.Verbinden()
            ' The wait lasts until the notice mentions the quoted "Annehmen", meaning the viewer
            ' is waiting for the customer's consent.
            Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.LblMeldung.Visible AndAlso form.LblMeldung.Text.Contains("""Annehmen"""))))
            Assert.True(fenster.Bild())
            Assert.False(fenster.Auf(Function() form.Liste.Visible))
            Assert.True(Fenster.Warten(Function() fenster.Feld("ZeigerBild") IsNot Nothing))
            Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.Text.StartsWith("FenviLor Viewer - KUNDE-PC | ") AndAlso form.Text.Contains(" Bilder/s | "))))
            ' At least two measurements must have been collected before the size checks below.
            Assert.True(Fenster.Warten(Function() CType(fenster.Feld("Messwerte"), Collections.ICollection).Count >= 2))
            form.Invoke(New MethodInvoker(Sub() form.Size = New Size(700, 500)))
            ' At a window width of 700 the display is scaled down to fit.
            Assert.True(fenster.Auf(Function() form.Anzeige.Width < 700))
            form.Invoke(New MethodInvoker(Sub() form.OptOriginal.PerformClick()))
            ' Original size shows the sender's screen at its full 1024 by 768.
            Assert.Equal(New Size(1024, 768), fenster.Auf(Function() form.Anzeige.Size))

            form.Invoke(New MethodInvoker(Sub()
                                              ' A right-button press at 0,0 must reach the sender
                                              ' as flags &H8 at 0,0.
                                              Ausloesen(form.Anzeige, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
                                              ' Message &H100 with key 65 goes straight into the
                                              ' message filter; the expected "Scan 30" line shows
                                              ' that bits 16 to 23 of the lParam carry the scan
                                              ' code (&H1E).
                                              form.PreFilterMessage(Message.Create(form.Handle, &H100, New IntPtr(65), New IntPtr(&H1E0001)))
                                              ' A slider value of 8 is sent as quality 80 and
                                              ' shown as "80 %", so the percentage is the value
                                              ' times ten.
                                              form.Regler.Value = 8
                                          End Sub))
            Assert.True(kunde.Hat("Maus: flags &H8 bei 0,0"))
            Assert.True(kunde.Hat("Taste: 65 (A) Scan 30 gedrückt"))
            Assert.True(kunde.Hat("Einstellungen: Qualität 80"))
            Assert.Equal("80 %", fenster.Auf(Function() form.LblProzent.Text))

            form.Invoke(New MethodInvoker(Sub() form.BtnTrennen.PerformClick()))
            ' After disconnecting, the list replaces the remote view, and a preview image of the
            ' client has been saved.
            Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.Liste.Visible AndAlso Not form.Flaeche.Visible)))
            Assert.True(File.Exists(Vorschau))
        End Using
    End Sub

    <Fact>
    Public Sub Eine_Ablehnung_des_Kunden_wird_gemeldet()
        Frisch()
        Using kunde As New Kunde("--annahme nein"), fenster As New Fenster
            fenster.Verbinden()
            ' Antworten clicks OK on the dialog and returns its text.
            Assert.Equal("KUNDE-PC hat die Verbindung abgelehnt.", fenster.Antworten("OK"))
            Assert.True(fenster.Auf(Function() fenster.Form.Liste.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub Ein_falsches_Passwort_fragt_nach_und_der_Anruf_mit_dem_gespeicherten_gelingt()
        Frisch()
        Using kunde As New Kunde("--passwort geheim"), fenster As New Fenster
            fenster.Verbinden()
            ' The first dialog reports the wrong password, and the second is answered with the
            ' correct one.
            fenster.Antworten("OK", "geheim")
            Assert.True(fenster.Bild())
            ' The accepted password is saved under the client's id.
            Assert.Equal("geheim", DirectCast(fenster.Feld("Einstellungen"), PribeNix.Viewer_Einstellungen).Passwoerter("54321"))
        End Using
    End Sub

    <Fact>
    Public Sub Nach_dem_Neustart_verbindet_sich_der_Viewer_von_selbst_wieder()
        Frisch()
        Using kunde As New Kunde(""), fenster As New Fenster
            fenster.Verbinden()
            Assert.True(fenster.Bild())
            ' BeginInvoke is used because the click opens a modal confirmation, and Invoke would
            ' block until that dialog closes.
            fenster.Form.BeginInvoke(New MethodInvoker(Sub() fenster.Form.BtnNeustart.PerformClick()))
            fenster.Antworten("Yes")
            Assert.True(kunde.Hat("Starte neu"))
            ' Two "Anruf von" lines mean the first call and the automatic reconnection after the
            ' restart.
            Assert.True(Fenster.Warten(Function() kunde.Zeilen.Where(Function(z) z.StartsWith("Anruf von")).Count = 2))
            Assert.True(fenster.Bild())
        End Using
    End Sub

    <Fact>
    Public Sub Abbrechen_beendet_das_Warten_auf_die_Zustimmung_ohne_Meldung()
        Frisch()
        Using kunde As New Kunde("--annahme 30"), fenster As New Fenster
            Dim form = fenster.Form
            fenster.Verbinden()
            ' Disconnect must already be enabled while the notice shows and consent is still
            ' pending.
            Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.LblMeldung.Visible AndAlso form.BtnTrennen.Enabled)))
            form.Invoke(New MethodInvoker(Sub() form.BtnTrennen.PerformClick()))
            Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.Liste.Visible AndAlso Not form.LblMeldung.Visible AndAlso form.BtnVerbinden.Enabled)))
            ' The pause gives a late dialog time to open; only the main form may be open
            ' afterwards.
            Threading.Thread.Sleep(500)
            Assert.Equal(1, fenster.Auf(Function() Application.OpenForms.Count))
        End Using
    End Sub

    <Fact>
    Public Sub Zwei_Bildschirme_lassen_sich_einzeln_und_im_Vollbild_zeigen()
        Frisch()
        Using kunde As New Kunde("--schirme 2"), fenster As New Fenster
            Dim form = fenster.Form
            fenster.Verbinden()
            Assert.True(fenster.Bild())
            Assert.True(fenster.Auf(Function() form.SchirmLeiste.Visible))
            form.Invoke(New MethodInvoker(Sub() form.OptSchirm2.PerformClick()))
            Assert.True(kunde.Hat("Schirm 2"))
            form.Invoke(New MethodInvoker(Sub() form.BtnVollbild.PerformClick()))
            ' In full screen the screen bar is moved into the tab panel, and the normal toolbar is
            ' hidden.
            Assert.True(fenster.Auf(Function() form.Lasche.Visible AndAlso Not form.Leiste.Visible AndAlso form.SchirmLeiste.Parent Is form.Lasche))
            form.Invoke(New MethodInvoker(Sub() form.BtnVollbildEnde.PerformClick()))
            Assert.True(fenster.Auf(Function() form.Leiste.Visible AndAlso Not form.Lasche.Visible AndAlso form.SchirmLeiste.Parent Is form.Leiste))
        End Using
    End Sub

End Class
