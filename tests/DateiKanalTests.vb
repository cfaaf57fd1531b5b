Public Class DateiKanalTests

    <Fact>
    Public Sub Ein_Ordner_kommt_in_Stuecken_vollstaendig_an()
        Dim quelle = Path.Combine(Fenster.Ordner, "Quelle", "Mappe")
        Dim ziel = Path.Combine(Fenster.Ordner, "Ziel")
        For Each ordner In {Path.GetDirectoryName(quelle), ziel}
            If Directory.Exists(ordner) Then Directory.Delete(ordner, True)
        Next
        Directory.CreateDirectory(Path.Combine(quelle, "Unter"))
        Dim gross = Enumerable.Range(0, 150000).Select(Function(i) CByte(i Mod 251)).ToArray
        File.WriteAllBytes(Path.Combine(quelle, "Unter", "gross.bin"), gross)
        File.WriteAllText(Path.Combine(quelle, "leer.txt"), "")
        Assert.Equal(150000L, PribeNix.Datei_Kanal.GesamtGroesse({quelle}))

        Using strom As New MemoryStream
            PribeNix.Datei_Kanal.DatenverzeichnisSenden(New BinaryWriter(strom), quelle)
            strom.Position = 0
            Dim leser As New BinaryReader(strom), summe = 0L, stuecke = 0
            While strom.Position < strom.Length
                Assert.Equal(1, leser.ReadByte)
                summe += PribeNix.Datei_Kanal.StueckSpeichern(leser, ziel)
                stuecke += 1
            End While
            Assert.Equal(150000L, summe)
            Assert.Equal(4, stuecke)
        End Using
        Assert.Equal(gross, File.ReadAllBytes(Path.Combine(ziel, "Mappe", "Unter", "gross.bin")))
        Assert.True(File.Exists(Path.Combine(ziel, "Mappe", "leer.txt")))
    End Sub

End Class
