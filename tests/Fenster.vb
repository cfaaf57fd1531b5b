Imports System.Threading

' Startet das Hauptfenster wie Sub Main auf einem eigenen Thread mit eigener Nachrichtenschleife
Public Class Fenster
    Implements IDisposable

    ' ApplicationData der Tests: ein eigener Ordner statt dem des Benutzers
    Public Shared ReadOnly Ordner As String = EigenerOrdner()
    Public Form As PribeNix.Viewer_Form1
    Private ReadOnly Faden As Thread

    Public Sub New()
        Dim bereit As New ManualResetEventSlim
        Faden = New Thread(Sub()
                               Form = New PribeNix.Viewer_Form1
                               AddHandler Form.Shown, Sub() bereit.Set()
                               Application.Run(Form)
                           End Sub)
        Faden.SetApartmentState(ApartmentState.STA)
        Faden.Start()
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
        If Not Form.IsDisposed Then Form.Invoke(Sub() Form.Close())
        Faden.Join(30000)
    End Sub
End Class
