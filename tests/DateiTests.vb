Imports System.Reflection

Public Class DateiTests

    <Fact>
    Public Sub Auf_das_Bild_gezogene_Dateien_kommen_mit_der_Stelle_beim_Sender_an()
        SitzungTests.Frisch()
        Dim datei = Path.Combine(Fenster.Ordner, "Bericht.txt")
        File.WriteAllText(datei, "Inhalt")
        Using kunde As New Kunde(""), fenster As New Fenster
            fenster.Verbinden()
            Assert.True(fenster.Bild())
            Dim anzeige = fenster.Form.Anzeige
            fenster.Form.Invoke(New MethodInvoker(Sub()
                                                      Dim ecke = anzeige.PointToScreen(Point.Empty)
                                                      SitzungTests.Ausloesen(anzeige, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {datei}), 0, ecke.X, ecke.Y, DragDropEffects.Copy, DragDropEffects.Copy))
                                                  End Sub))
            Assert.True(kunde.Hat("Dateikanal: Bericht.txt, 6 Bytes, abgelegt bei 0,0 auf Schirm 1"))
            Assert.True(kunde.Hat("Dateikanal: gespeichert in"))
        End Using
    End Sub

    <Fact>
    Public Sub Auf_Anfrage_kommt_der_Text_der_Zwischenablage_des_Kunden_in_die_eigene()
        SitzungTests.Frisch()
        Using kunde As New Kunde("--zwischenablage ""Text vom Kunden"""), fenster As New Fenster
            fenster.Verbinden()
            Assert.True(fenster.Bild())
            ' Beginnt hinter dem Tastaturhaken (TasteLokal), der hier keine Ereignisse bekommt
            fenster.Form.Invoke(New MethodInvoker(Sub()
                                                      Clipboard.Clear()
                                                      GetType(PribeNix.Viewer_Form1).GetMethod("Hochladen", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fenster.Form, {Array.Empty(Of String), True, 0, 0})
                                                  End Sub))
            Assert.True(kunde.Hat("Dateikanal: Anfrage der Zwischenablage"))
            Assert.True(Fenster.Warten(Function() fenster.Auf(Function() Clipboard.GetText = "Text vom Kunden")))
        End Using
    End Sub

    <Fact>
    Public Sub Eine_unaufgefordert_gesendete_Datei_landet_im_Empfangsordner_der_Titel_meldet_sie_und_Trennen_mitten_im_Hochladen_beendet_die_Sitzung()
        SitzungTests.Frisch()
        Dim datei = Path.Combine(Fenster.Ordner, $"Geschenk {Now.Ticks}.txt")
        File.WriteAllText(datei, "vom Kunden")
        Using kunde As New Kunde($"--datei ""{datei}"""), fenster As New Fenster
            fenster.Verbinden()
            Assert.True(Fenster.Warten(Function() fenster.Auf(Function() fenster.Form.Text.Contains(" | Kunde > Support: ") AndAlso fenster.Form.Text.EndsWith(" MB empfangen"))))
            Dim empfang = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "FenviLor Empfang")
            Assert.Equal("vom Kunden", File.ReadAllText(Directory.GetFiles(empfang, Path.GetFileName(datei), SearchOption.AllDirectories).Single))
            ' Der Kunde hängt mitten in einer Übertragung: Trennen beendet die Sitzung, die offene Zusage scheitert
            kunde.Anhalten()
            Dim anzeige = fenster.Form.Anzeige
            fenster.Form.Invoke(New MethodInvoker(Sub()
                                                      SitzungTests.Ausloesen(anzeige, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {datei}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
                                                      fenster.Form.BtnTrennen.PerformClick()
                                                  End Sub))
            Assert.True(Fenster.Warten(Function() fenster.Auf(Function() fenster.Form.Liste.Visible AndAlso fenster.Form.BtnVerbinden.Enabled)))
            Assert.True(Fenster.Warten(Function() CType(fenster.Feld("Zusagen"), Collections.ICollection).Count = 0))
        End Using
    End Sub

End Class
