' Tests of connections outside the local network and of the update check. The first test runs an
' HTTP server process on port 18080 that prints each request it receives as a line. It checks that
' the list asks that server and that the server's refusal appears in the title and in a dialog.
' The other tests cover connecting to a foreign ID with no key, and rejecting an unsigned update
' file.
Imports System.Diagnostics

Public Class VermittlungTests

    <Fact>
    Public Sub Mit_Schluessel_fragt_die_Liste_den_Vermittlungsserver_und_zeigt_seine_Ablehnung()
        Dim vermittlung = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Vermittlung/bin/Debug/net48/Vermittlung.exe")
        Using server = Process.Start(New ProcessStartInfo("mono", $"""{vermittlung}"" 18080") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                ' The server's first line shows that it is listening, so the viewer only starts
                ' after that.
                Assert.StartsWith("Vermittlung auf", server.StandardOutput.ReadLine())
                File.WriteAllText(Path.Combine(Fenster.Ordner, "PribeNix.json"), "{""ViewerSchluessel"": ""ABC-123"", ""ServerUrl"": ""http://127.0.0.1:18080""}")
                Using fenster As New Fenster
                    ' The list request is the first request the server receives once the window
                    ' opens, with empty id and installation.
                    Assert.Equal("aktion=liste id= installation=", server.StandardOutput.ReadLine())
                    Dim titel = ""
                    ' The title is polled up to 50 times at 100 ms, about five seconds.
                    For i = 1 To 50
                        titel = fenster.Auf(Function() fenster.Form.Text)
                        If titel.Contains("Vermittlungsserver") Then Exit For
                        Threading.Thread.Sleep(100)
                    Next
                    Assert.Equal("FenviLor Viewer - Vermittlungsserver: Der Viewer-Schlüssel ist ungültig.", titel)
                    ' BeginInvoke keeps the test thread free to answer the modal dialog the click
                    ' opens.
                    fenster.Form.BeginInvoke(New MethodInvoker(Sub()
                                                           fenster.Form.TxtSuche.Text = "98765"
                                                           fenster.Form.BtnVerbinden.PerformClick()
                                                       End Sub))
                    Assert.Equal("Der Viewer-Schlüssel ist ungültig.", fenster.Antworten("OK"))
                    ' Lines are read until the connect request for 98765 appears; a null line ends
                    ' the wait as well.
                    Assert.True(Fenster.Warten(Function()
                                                   Dim zeile = server.StandardOutput.ReadLine()
                                                   Return zeile Is Nothing OrElse zeile.StartsWith("aktion=verbinden id=98765")
                                               End Function))
                End Using
            Finally
                ' The server is killed in Finally so that it does not keep port 18080 for later
                ' tests.
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Ohne_Schluessel_zeigt_Verbinden_mit_fremder_ID_den_Hinweis_auf_Pro()
        ' Resetting the settings removes any viewer key, so only the local-network version is
        ' active.
        SitzungTests.Frisch()
        Using fenster As New Fenster
            fenster.Form.BeginInvoke(New MethodInvoker(Sub()
                                                           fenster.Form.TxtSuche.Text = "98765"
                                                           fenster.Form.BtnVerbinden.PerformClick()
                                                       End Sub))
            Assert.StartsWith("Verbindungen über das Internet gibt es nur in FenviLor Pro und Enterprise.", fenster.Antworten("OK"))
        End Using
    End Sub

    <Fact>
    Public Sub Ein_unsigniertes_Update_wird_abgelehnt()
        Dim neu = Application.ExecutablePath & ".neu"
        ' A four-byte file with the ".neu" suffix beside the executable acts as the pending
        ' update.
        File.WriteAllBytes(neu, {&H4D, &H5A, 0, 0})
        Try
            Using fenster As New Fenster
                ' The private check is called by reflection on the UI thread and must return
                ' False.
                Assert.False(CBool(fenster.Auf(Function() GetType(PribeNix.Viewer_Form1).GetMethod("neu_korrekt_signiert", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fenster.Form, Nothing))))
            End Using
        Finally
            ' The file is deleted even on failure, so later starts do not find a pending update.
            File.Delete(neu)
        End Try
    End Sub

End Class
