Imports System.Diagnostics

Public Class VermittlungTests

    <Fact>
    Public Sub Mit_Schluessel_fragt_die_Liste_den_Vermittlungsserver_und_zeigt_seine_Ablehnung()
        Dim vermittlung = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Vermittlung/bin/Debug/net48/Vermittlung.exe")
        Using server = Process.Start(New ProcessStartInfo("mono", $"""{vermittlung}"" 18080") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                Assert.StartsWith("Vermittlung auf", server.StandardOutput.ReadLine())
                File.WriteAllText(Path.Combine(Fenster.Ordner, "PribeNix.json"), "{""ViewerSchluessel"": ""ABC-123"", ""ServerUrl"": ""http://127.0.0.1:18080""}")
                Using fenster As New Fenster
                    Assert.Equal("aktion=liste id= installation=", server.StandardOutput.ReadLine())
                    Dim titel = ""
                    For i = 1 To 50
                        titel = fenster.Auf(Function() fenster.Form.Text)
                        If titel.Contains("Vermittlungsserver") Then Exit For
                        Threading.Thread.Sleep(100)
                    Next
                    Assert.Equal("FenviLor Viewer - Vermittlungsserver: Der Viewer-Schlüssel ist ungültig.", titel)
                End Using
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

End Class
