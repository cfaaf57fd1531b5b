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

    Public Function Auf(Of T)(tun As Func(Of T)) As T
        Return CType(Form.Invoke(tun), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Invoke(New MethodInvoker(Sub() Form.Close()))
        ' Die Schleife der lokalen Liste endet binnen einer Sekunde und gibt ihren UDP-Port frei
        Thread.Sleep(1500)
    End Sub
End Class
