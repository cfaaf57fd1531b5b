Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Reflection

Public Class AufzeichnungTests

    <Fact>
    Public Sub Eine_Sitzung_wird_als_mp4_aufgezeichnet_und_gleich_nach_dem_Start_im_Listenmenue_abgespielt_und_per_Klick_angehalten()
        Dim ordner = Path.Combine(Fenster.Ordner, "Aufzeichnungen")
        If Directory.Exists(ordner) Then Directory.Delete(ordner, True)
        File.WriteAllText(Path.Combine(Fenster.Ordner, "PribeNix.json"), $"{{""AufzeichnungOrdner"": ""{ordner}""}}")
        Using kunde As New Kunde("")
            Using fenster As New Fenster
                Dim form = fenster.Form
                fenster.Verbinden()
                Assert.True(fenster.Bild())
                Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.Text.EndsWith(" | Aufzeichnung läuft"))))
                Dim groesse = fenster.Auf(Function() form.Anzeige.Image.Size)
                Threading.Thread.Sleep(3000)
                form.Invoke(New MethodInvoker(Sub() form.BtnTrennen.PerformClick()))
                Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.Liste.Visible)))

                Dim video = Directory.GetFiles(ordner, "54321 *.mp4").Single
                Using probe = Process.Start(New ProcessStartInfo("ffprobe", $"-v error -select_streams v:0 -show_entries stream=width,height:format=duration -of csv=p=0 ""{video}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    Dim zeilen = probe.StandardOutput.ReadToEnd.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Assert.Equal($"{groesse.Width And Not 1},{groesse.Height And Not 1}", zeilen(0))
                    Assert.InRange(Double.Parse(zeilen(1), Globalization.CultureInfo.InvariantCulture), 3.0, 6.0)
                End Using
            End Using

            ' Ein frisch gestartetes Fenster: die Wiedergabe blendet ein und läuft
            Using fenster As New Fenster
                Dim form = fenster.Form
                Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.Liste.Items.Cast(Of String()).Any(Function(k) k(4) = "54 321"))))
                form.Invoke(New MethodInvoker(Sub()
                                                  form.Liste.SelectedIndex = 0
                                                  GetType(ToolStripDropDown).GetMethod("OnOpening", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.ListenMenue, {New CancelEventArgs})
                                                  form.MnuAufzeichnungen.DropDownItems(0).PerformClick()
                                              End Sub))
                Assert.True(fenster.Bild())
                Dim erstes = fenster.Auf(Function() form.Anzeige.Image)
                Assert.True(Fenster.Warten(Function() fenster.Auf(Function() form.Anzeige.Image IsNot erstes)))
                Assert.True(Fenster.Warten(Function() CInt(fenster.Feld("Blende")) = 0), "Die Wiedergabe bleibt verschleiert.")
                form.Invoke(New MethodInvoker(Sub() SitzungTests.Ausloesen(form.Anzeige, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))))
                Assert.True(fenster.Auf(Function() form.Liste.Visible AndAlso Not form.Flaeche.Visible))
            End Using
        End Using
    End Sub

End Class
