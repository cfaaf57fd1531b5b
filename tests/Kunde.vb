Imports System.Collections.Concurrent
Imports System.Diagnostics

' Der Sender-Stand-in als eigener Prozess; seine Ausgabe wird zeilenweise gesammelt
Public Class Kunde
    Implements IDisposable

    Private ReadOnly Prozess As Process
    Public ReadOnly Zeilen As New ConcurrentQueue(Of String)

    Public Sub New(argumente As String)
        Dim sender = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Sender/bin/Debug/net48/Sender.exe")
        Prozess = Process.Start(New ProcessStartInfo("mono", $"""{sender}"" 127.255.255.255 --id 54321 {argumente}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler Prozess.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Zeilen.Enqueue(e.Data)
        Prozess.BeginOutputReadLine()
    End Sub

    ' Wartet auf eine Zeile der Ausgabe, die den Text enthält
    Public Function Hat(text As String) As Boolean
        Return Fenster.Warten(Function() Zeilen.Any(Function(z) z.Contains(text)))
    End Function

    ' Der Kunden-PC hängt: der Prozess antwortet nicht mehr, seine Verbindungen bleiben offen
    Public Sub Anhalten()
        Process.Start("kill", $"-STOP {Prozess.Id}").WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Prozess.Kill()
    End Sub
End Class
