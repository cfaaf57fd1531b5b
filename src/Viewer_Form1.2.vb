' Partial form code that handles viewer UI events: it extends a listening deadline on user
' activity, toggles the settings grid and history panel, draws the history as four stacked charts,
' and saves the settings as indented JSON whenever a grid value changes and again on close. On
' close it also stores window geometry, disposes the certificate and, when this is the only
' running instance, removes the router's TCP port mappings.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports Mono.Nat

Partial Public Class Viewer_Form1
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    Private Sub HorchenStarten(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Move, Me.Resize, BtnHorchen.Click, TxtSuche.Click, TxtSuche.TextChanged, Liste.VisibleChanged, Liste.MouseMove
        ' Any move, resize, button click, search edit, list visibility change or list mouse move
        ' pushes the deadline three minutes ahead of now.
        HorchenBis = Now.AddSeconds(180) 'Neustart
    End Sub

    Private Sub ChkEinstellungen_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ChkEinstellungen.CheckedChanged, ChkVerlauf.CheckedChanged
        Raster.Visible = ChkEinstellungen.Checked
        Verlauf.Visible = ChkVerlauf.Checked
    End Sub

    Private Sub Verlauf_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Verlauf.Paint
        With Verlauf
            Dim Beschriftungen = {"Bilder/s", "kB/s", "Reaktionszeit ms", "Dekodieren+Zeichnen ms"}
            Dim Farben As Color() = {Tuerkis, Color.FromArgb(80, 150, 255), Color.FromArgb(255, 165, 60), Color.FromArgb(190, 130, 255)}
            Dim PanelHoehe As Integer = .Height \ Beschriftungen.Length
            Dim BeschriftungBreite As Integer = 46
            Dim MaxX As Integer = .Width - AnzahlPorts
            ' Keeps only as many recent samples as fit at about two pixels each; e.g. MaxX 446
            ' gives (446-46)\2 = 200, so the last 201 entries. Math.Max prevents a negative skip
            ' when fewer samples exist.
            Dim Anzeigen = Messwerte.Skip(Math.Max(0, Messwerte.Count - (MaxX - BeschriftungBreite) \ 2 - 1)).ToArray

            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            For w = 0 To Beschriftungen.Length - 1
                Dim Oben As Integer = w * PanelHoehe + Font.Height + 14
                Dim Unten As Integer = (w + 1) * PanelHoehe - AnzahlPorts
                ' Each Messwerte entry is indexed by panel number, so it must hold at least four
                ' values in label order.
                Dim Anzeigen2 As Double() = Anzeigen.Select(Function(mw) mw(w)).ToArray
                ' The floor of 1 keeps Log10 defined for empty or all-zero series.
                Dim Maximum As Double = If(Anzeigen2.Length > 0,
                                           Math.Max(1, Anzeigen2.Max),
                                           1)
                ' Picks a rounded grid step of at least a quarter of the maximum. For Maximum 37,
                ' 37/4 = 9.25 gives Basis 1, and the first factor reaching 9.25 is 10, so lines
                ' read 0, 10, 20, 30, 40. Factor 10 always qualifies, so First never fails, and
                ' 4*Abstand is never below the maximum.
                Dim Basis As Double = 10 ^ Math.Floor(Math.Log10(Maximum / 4))
                Dim Abstand As Double = Basis * ({1, 2, 2.5, 5, 10}.First(Function(v) v * Basis >= Maximum / 4))

                'Beschriftung
                TextRenderer.DrawText(e.Graphics, Beschriftungen(w), Font, New Point(8, w * PanelHoehe + 6), Color.FromArgb(200, 200, 200))
                TextRenderer.DrawText(e.Graphics, If(Anzeigen2.Length > 0, Anzeigen2.Last, 0).ToString("N1"), FettSchrift, New Rectangle(BeschriftungBreite, w * PanelHoehe + 5, MaxX - BeschriftungBreite, FettSchrift.Height), Farben(w), TextFormatFlags.Right)

                'Rasterlinien
                Using GrStift As New Pen(Color.FromArgb(58, 58, 58))
                    Using GrStift05 As New Pen(Color.FromArgb(95, 95, 95))
                        For x = 0 To 4
                            ' Five lines from the bottom (x = 0, drawn brighter) to the top at
                            ' equal spacing.
                            Dim ItemY = Unten - (x * (Unten - Oben)) \ 4
                            e.Graphics.DrawLine(If(x = 0, GrStift05, GrStift), BeschriftungBreite, ItemY, MaxX, ItemY)
                            TextRenderer.DrawText(e.Graphics, (x * Abstand).ToString("0.##"), Font, New Rectangle(0, ItemY - Font.Height \ 2, BeschriftungBreite - 6, Font.Height), Color.FromArgb(150, 150, 150), TextFormatFlags.Right)
                        Next
                    End Using
                End Using

                'Kurve
                If Anzeigen2.Length > 1 Then
                    ' X spreads the samples evenly from 0 to MaxX; Y maps 0 to the bottom line and
                    ' 4*Abstand to the top line.
                    Dim Punkte = Anzeigen2.Select(Function(value, i) New PointF With {
                    .X = i * MaxX / (Anzeigen2.Length - 1),
                    .Y = Unten - value * (Unten - Oben) / (4 * Abstand)
                }).ToArray

                    'Kurve malen
                    Using GrafikPfad As New Drawing2D.GraphicsPath()
                        Using GrafikStift2PX As New Pen(Farben(w), 2)
                            Using GrafikPinsel As New Drawing2D.LinearGradientBrush(New Rectangle(BeschriftungBreite, Oben - 4, AnzahlPorts, Unten - Oben + 5),
                                                                                    Color.FromArgb(140, Farben(w)),
                                                                                    Color.FromArgb(0, Farben(w)),
                                                                                    Drawing2D.LinearGradientMode.Vertical)
                                GrafikPfad.AddCurve(Punkte, 0.5)
                                ' Closes the shape down to the baseline so the fill covers the
                                ' area under the curve.
                                GrafikPfad.AddLine(Punkte.Last.X, Unten, Punkte(0).X, Unten)
                                ' Clipping keeps the fill and the curve out of the label column
                                ' and inside this panel.
                                e.Graphics.SetClip(New Rectangle(BeschriftungBreite, w * PanelHoehe, MaxX - BeschriftungBreite + 2, Unten - w * PanelHoehe + 1))
                                e.Graphics.FillPath(GrafikPinsel, GrafikPfad)
                                e.Graphics.DrawCurve(GrafikStift2PX, Punkte, 0.5)
                                e.Graphics.ResetClip()
                            End Using
                        End Using
                    End Using
                End If
            Next
        End With
    End Sub

    Private Sub Raster_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles Raster.PropertyValueChanged
        Dim Opt As New JsonSerializerOptions With {
            .WriteIndented = True
        }
        File.WriteAllText(Datei, JsonSerializer.Serialize(Einstellungen, Opt))
        MeldungSenden(Nothing, EventArgs.Empty)
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Einstellungen.Qualitaet = Regler.Value
        Einstellungen.Angepasst = OptAngepasst.Checked

        ' When minimized or maximized, RestoreBounds supplies the normal-size geometry so that is
        ' what gets saved.
        Dim Fenster = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
        Einstellungen.FensterX = Fenster.X
        Einstellungen.FensterY = Fenster.Y
        Einstellungen.FensterBreite = Fenster.Width
        Einstellungen.FensterHoehe = Fenster.Height
        Einstellungen.FensterMaximiert = WindowState = FormWindowState.Maximized

        Dim Opt As New JsonSerializerOptions With {
            .WriteIndented = True
        }
        File.WriteAllText(Datei, JsonSerializer.Serialize(Einstellungen, Opt))

        Zertifikat.Dispose()

        'Weiterleitungen im Router wieder schließen
        If Router IsNot Nothing AndAlso
            Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length = 1 Then
            Try
                ' Task.Run keeps the wait off the UI thread's context. It removes one TCP mapping
                ' per port from ErsterPort through ErsterPort+AnzahlPorts-1 and waits at most two
                ' seconds. Any exception is swallowed so closing continues.
                Task.Run(Function() Task.WhenAll(Enumerable.Range(Einstellungen.ErsterPort, AnzahlPorts).Select(Function(port) Router.DeletePortMapAsync(New Mapping(Protocol.Tcp, port, port))))).Wait(2000)
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
