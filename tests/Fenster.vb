Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Startet das Hauptfenster wie Sub Main auf einem eigenen Thread mit eigener Nachrichtenschleife
Public Class Fenster
    Implements IDisposable

    ' ApplicationData der Tests: ein eigener Ordner statt dem des Benutzers
    Public Shared ReadOnly Ordner As String = EigenerOrdner()
    Public Form As PribeNix.Viewer_Form1

    ' Alle Fenster laufen auf einem Thread mit einer Nachrichtenschleife, wie unter Sub Main
    Private Shared ReadOnly Schleife As Control = SchleifeStarten()

    Private Shared Function SchleifeStarten() As Control
        Dim steuer As Control = Nothing, bereit As New ManualResetEventSlim
        Dim faden As New Thread(Sub()
                                    steuer = New Control
                                    steuer.CreateControl()
                                    bereit.Set()
                                    Application.Run()
                                End Sub) With {.IsBackground = True}
        faden.SetApartmentState(ApartmentState.STA)
        faden.Start()
        bereit.Wait()
        Return steuer
    End Function

    Public Sub New()
        Dim bereit As New ManualResetEventSlim
        Schleife.Invoke(New MethodInvoker(Sub()
                                              Form = New PribeNix.Viewer_Form1
                                              AddHandler Form.Shown, Sub() bereit.Set()
                                              Form.Show()
                                          End Sub))
        Assert.True(bereit.Wait(30000), "Das Fenster ist nicht erschienen.")
    End Sub

    Private Shared Function EigenerOrdner() As String
        Dim pfad = Path.Combine(Path.GetTempPath, "PribeNix.Tests")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", pfad)
        Return pfad
    End Function

    Public Shared Function Warten(bedingung As Func(Of Boolean)) As Boolean
        For i = 1 To 200
            If bedingung() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    ' Mit der Kachel des Kunden über Verbinden eine Sitzung aufbauen, bis sein erstes Bild steht
    Public Sub Verbinden()
        Assert.True(Warten(Function() Auf(Function() Form.Liste.Items.Cast(Of String()).Any(Function(k) k(4) = "54 321"))), "Keine Kachel des Senders.")
        Form.Invoke(New MethodInvoker(Sub()
                                          Form.Liste.SelectedIndex = 0
                                          Form.BtnVerbinden.PerformClick()
                                      End Sub))
    End Sub

    Public Function Bild() As Boolean
        Return Warten(Function() Auf(Function() Form.Flaeche.Visible AndAlso Form.Anzeige.Image IsNot Nothing))
    End Function

    ' Ein modales Fenster des Programms (Meldung oder Eingabe) beantworten; gibt den Text der Meldung zurück
    Public Function Antworten(knopf As String, Optional eingabe As String = "") As String
        Dim text As String = Nothing
        Assert.True(Warten(Function() Auf(Function()
                                              Dim dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot Form AndAlso f.Visible)
                                              If dialog Is Nothing Then Return False
                                              ' Monos Meldungsfenster zeichnet seinen Text selbst
                                              text = CStr(dialog.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(dialog))
                                              For Each zeile In dialog.Controls.OfType(Of TextBox) : zeile.Text = eingabe : Next
                                              dialog.Controls.OfType(Of Button).First(Function(b) b.Text = knopf).PerformClick()
                                              Return True
                                          End Function)), "Kein Dialog erschienen.")
        Return text
    End Function

    ' Private Mitglieder des Formulars, wo der Test hinter Windows' Tastaturhaken beginnt
    Public Function Feld(name As String) As Object
        Return Auf(Function() GetType(PribeNix.Viewer_Form1).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form))
    End Function

    Public Function Auf(Of T)(tun As Func(Of T)) As T
        Return CType(Form.Invoke(tun), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Invoke(New MethodInvoker(Sub() Form.Close()))
        ' Die Schleife der lokalen Liste endet binnen einer Sekunde und gibt ihren UDP-Port frei
        Thread.Sleep(1500)
    End Sub
End Class
