' Tests that settings flow between PribeNix.json and the viewer window. The first test writes a
' file, checks that the window takes over title, bounds, quality and view mode, changes the
' quality, and reads the file again after Dispose. The second test edits a value in the property
' grid and reads the file while the window is still open.
Imports System.Text.Json

Public Class StartTests

    Private Shared ReadOnly Datei As String = Path.Combine(Fenster.Ordner, "PribeNix.json")

    <Fact>
    Public Sub Start_nimmt_die_Einstellungen_und_schreibt_sie_beim_Schliessen_zurueck()
        Directory.CreateDirectory(Path.GetDirectoryName(Datei))
        ' A stored quality of 8 is expected to show as "80 %", and Angepasst false as the Original
        ' option.
        File.WriteAllText(Datei, "{""Qualitaet"": 8, ""Angepasst"": false, ""FensterX"": 40, ""FensterY"": 30, ""FensterBreite"": 900, ""FensterHoehe"": 600, ""Favoriten"": [""4711""]}")
        Using fenster As New Fenster
            Assert.Equal("FenviLor Viewer Free - nur Clients im lokalen Netz", fenster.Auf(Function() fenster.Form.Text))
            Assert.Equal(New Rectangle(40, 30, 900, 600), fenster.Auf(Function() fenster.Form.Bounds))
            Assert.Equal("80 %", fenster.Auf(Function() fenster.Form.LblProzent.Text))
            Assert.True(fenster.Auf(Function() fenster.Form.OptOriginal.Checked))
            ' The quality is changed just before Dispose, so the saved 3 proves the file is
            ' written back on close.
            fenster.Form.Invoke(New MethodInvoker(Sub() fenster.Form.Regler.Value = 3))
        End Using
        Using gespeichert = JsonDocument.Parse(File.ReadAllText(Datei))
            Dim wurzel = gespeichert.RootElement
            Assert.Equal(3, wurzel.GetProperty("Qualitaet").GetInt32)
            Assert.False(wurzel.GetProperty("Angepasst").GetBoolean)
            Assert.Equal(900, wurzel.GetProperty("FensterBreite").GetInt32)
            ' A favourite the window never touched is carried over unchanged.
            Assert.Equal("4711", wurzel.GetProperty("Favoriten")(0).GetString)
        End Using
    End Sub

    <Fact>
    Public Sub Ein_im_Einstellungsraster_geaenderter_Wert_steht_sofort_in_der_Datei()
        File.WriteAllText(Datei, "{}")
        Using fenster As New Fenster
            Dim form = fenster.Form
            form.Invoke(New MethodInvoker(Sub()
                                              ' Checking the box shows the settings grid.
                                              form.ChkEinstellungen.Checked = True
                                              Dim wurzel = form.Raster.SelectedGridItem
                                              ' The loop climbs from the selected item to the
                                              ' root, whose children are the categories.
                                              While wurzel.Parent IsNot Nothing : wurzel = wurzel.Parent : End While
                                              ' Entries are found one level below the categories,
                                              ' by their label; First throws if none is called
                                              ' Zeitlimit.
                                              Dim zeitlimit = wurzel.GridItems.Cast(Of GridItem).SelectMany(Function(gruppe) gruppe.GridItems.Cast(Of GridItem)).First(Function(eintrag) eintrag.Label = "Zeitlimit")
                                              ' Wie eine Eingabe im Raster: Monos GridEntry.SetValue meldet PropertyValueChanged
                                              zeitlimit.GetType.GetMethod("SetValue").Invoke(zeitlimit, {45, Nothing})
                                          End Sub))
            Assert.True(fenster.Auf(Function() form.Raster.Visible))
            ' The file is read while the window is still open, so the 45 must have been written
            ' when the value changed.
            Using gespeichert = JsonDocument.Parse(File.ReadAllText(Datei))
                Assert.Equal(45, gespeichert.RootElement.GetProperty("Zeitlimit").GetInt32)
            End Using
        End Using
    End Sub

End Class
