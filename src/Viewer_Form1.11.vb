Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports Mono.Nat

Partial Public Class Viewer_Form1

    ' Qualität in Prozent neben dem Regler
    Private Sub Viewer_Skalieren(sender As Object, e As EventArgs)
        LblProzent.Text = $"{Regler.Value * AnzahlPorts} %"
    End Sub

    ' Leistungskurven bei neuer Größe neu zeichnen
    Private Sub VerlaufScrollen(sender As Object, e As EventArgs)
        Verlauf.Invalidate()
    End Sub

    ' Die Sitzung läuft auf einem Thread des Pools
    Private Sub Hauptthread(zustand As Object)
        Empfangen()
    End Sub

    Private Sub Ergebnis(bildschirme As Rectangle())
        Throw New NotImplementedException("Sitzung: issue #4")
    End Sub

    Private Sub Teil(breite As Integer, hoehe As Integer, stueck As Integer, kacheln As List(Of (Breite As Integer, Hoehe As Integer, Fleisch As Byte())))
        Throw New NotImplementedException("Sitzung: issue #4")
    End Sub

    Private Sub Maus(sichtbar As Boolean, ort As Point, token As Long, bild As Byte())
        Throw New NotImplementedException("Sitzung: issue #4")
    End Sub

    Private Sub Status(titel As String, werte As Double())
        Throw New NotImplementedException("Sitzung: issue #4")
    End Sub

    Private Sub Klappe(fehler As Exception, meldung As String, ungueltig As Boolean, gehen As Boolean)
        Throw New NotImplementedException("Sitzung: issue #4")
    End Sub

    Private Sub Mausbewegung(sender As Object, e As MouseEventArgs)
        Throw New NotImplementedException("Sitzung: issue #4")
    End Sub

    Private Sub MausDruck(sender As Object, e As MouseEventArgs)
        Throw New NotImplementedException("Sitzung: issue #4")
    End Sub

    Private Sub MausAblassen(sender As Object, e As MouseEventArgs)
        Throw New NotImplementedException("Sitzung: issue #4")
    End Sub

    Private Sub Zustellen(sender As Object, e As DragEventArgs)
        Throw New NotImplementedException("Dateikanal: issue #5")
    End Sub

    Private Sub Fallenlassen(sender As Object, e As DragEventArgs)
        Throw New NotImplementedException("Dateikanal: issue #5")
    End Sub

    Private Sub AufzeichnungAbspielen(sender As Object, e As EventArgs)
        Throw New NotImplementedException("Aufzeichnung: issue #6")
    End Sub

    Private Sub Nachspielen_Anhalten(sender As Object, e As MouseEventArgs)
        Throw New NotImplementedException("Aufzeichnung: issue #6")
    End Sub

    Private Function VermittlungZuMir(ticket As String, relays As String) As (TcpClient, TcpClient)
        Throw New NotImplementedException("Vermittlung: issue #7")
    End Function

    ' Gefundener Router: der, auf den der Portweiterleitungstest unter seiner Adresse wartet, sonst der eigene
    Private Sub UPnP_auto(sender As Object, e As DeviceEventArgs)
        Dim adresse = e.Device.DeviceEndpoint.Address
        If VorRouter.ContainsKey(adresse) Then VorRouter(adresse) = e.Device Else Router = e.Device
    End Sub

    ' Eine Kachel ist ein Client, wenn sie alle Felder bis zum gefragten hat und eine ID (der Platzhalter hat keine)
    Private Function CHSteckdose(eintrag As String(), feld As Integer) As Boolean
        Return eintrag.Length > feld AndAlso eintrag(4) <> ""
    End Function

    ' Die geladene neue Version trägt eine gültige Authenticode-Signatur von torlevia.at Software OG
    Private Function neu_korrekt_signiert() As Boolean
        Try
            Dim signierer As New X509Certificate2(X509Certificate.CreateFromSignedFile(Application.ExecutablePath & ".neu"))
            Return signierer.GetNameInfo(X509NameType.SimpleName, False) = "torlevia.at Software OG" AndAlso signierer.Verify()
        Catch
            Return False
        End Try
    End Function

End Class
