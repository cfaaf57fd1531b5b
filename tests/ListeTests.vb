Imports System.Net.Sockets
Imports System.Text

Public Class ListeTests

    Private Shared Sub Ansagen(id As Integer)
        Using udp As New UdpClient
            Dim daten = Encoding.UTF8.GetBytes($"{{""id"": {id}, ""alias"": """", ""name"": ""KUNDE-PC"", ""benutzer"": ""anna"", ""systeminfo"": ""Linux"", ""unbeaufsichtigt"": 0, ""verbunden"": 0, ""online"": 1}}")
            udp.Send(daten, daten.Length, "127.0.0.1", 44999)
        End Using
    End Sub

    Private Shared Function Kacheln(fenster As Fenster) As String()
        Return fenster.Auf(Function() fenster.Form.Liste.Items.Cast(Of String()).Select(Function(k) k(0) & k(4)).ToArray)
    End Function

    <Fact>
    Public Sub Ein_Sender_im_Netz_erscheint_als_Kachel_und_die_Filter_des_Menues_wirken()
        File.Delete(Path.Combine(Fenster.Ordner, "PribeNix.json"))
        Using fenster As New Fenster
            For i = 1 To 30
                Ansagen(12345)
                Threading.Thread.Sleep(300)
                If Kacheln(fenster).Contains("12 345") Then Exit For
            Next
            Assert.Equal({"12 345"}, Kacheln(fenster))
            Dim Filter = Function(text As String) fenster.Auf(Function() fenster.Form.ListenMenue.Items.OfType(Of ToolStripMenuItem).First(Function(p) p.Text = text))
            fenster.Form.Invoke(New MethodInvoker(Sub() Filter("Nur Favoriten").PerformClick()))
            Assert.Equal({"Kein Client in dieser Ansicht"}, Kacheln(fenster))
            fenster.Form.Invoke(New MethodInvoker(Sub() Filter("Alle anzeigen").PerformClick()))
            Assert.Equal({"12 345"}, Kacheln(fenster))
        End Using
    End Sub

End Class
