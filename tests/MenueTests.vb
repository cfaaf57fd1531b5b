' Tests of menu entries that hand work to outside programs. Skript writes a shell script with the
' program's name into the Programme folder, and the script appends its own call to name.txt. The
' tests then put that folder first in PATH, or make it the current directory, so the viewer starts
' the script instead of a real program. Each test reads the text file to see what was passed and
' checks that the window is still visible afterwards.
Imports System.Diagnostics

Public Class MenueTests

    Private Shared ReadOnly Programme As String = Path.Combine(Fenster.Ordner, "Programme")

    ' Ein Shell-Skript als Programm dieses Namens, das seinen Aufruf in eine Datei schreibt
    Private Shared Function Skript(name As String, zeile As String) As String
        Directory.CreateDirectory(Programme)
        Dim ausgabe = Path.Combine(Programme, name & ".txt")
        ' The old output is removed so that counting lines only sees calls from this test.
        File.Delete(ausgabe)
        ' The script uses LF line ends for /bin/sh, and >> appends, so each call adds one line.
        File.WriteAllText(Path.Combine(Programme, name), $"#!/bin/sh{vbLf}{zeile} >> ""{ausgabe}""{vbLf}")
        ' Without the execute bit the shell could not start the script as a program.
        Process.Start("chmod", $"+x ""{Path.Combine(Programme, name)}""").WaitForExit()
        Return ausgabe
    End Function

    <Fact>
    Public Sub Die_Hilfe_gibt_Homepage_und_Lizenzhinweise_an_xdg_open_und_das_Programm_laeuft_weiter()
        Dim aufrufe = Skript("xdg-open", "echo ""$@""")
        Dim suchpfad = Environment.GetEnvironmentVariable("PATH")
        ' Putting the folder at the front of the search path means this script is found before any
        ' installed xdg-open.
        Environment.SetEnvironmentVariable("PATH", Programme & ":" & suchpfad)
        Try
            Using fenster As New Fenster
                Dim form = fenster.Form
                form.Invoke(New MethodInvoker(Sub() form.MnuHomepage.PerformClick()))
                Assert.True(Fenster.Warten(Function() File.Exists(aufrufe)))
                form.Invoke(New MethodInvoker(Sub() form.MnuLizenzen.PerformClick()))
                ' Two clicks must give two lines: the first is the homepage from the menu's Tag,
                ' the second is a file path.
                Assert.True(Fenster.Warten(Function() File.ReadAllLines(aufrufe).Length = 2))
                Dim zeilen = File.ReadAllLines(aufrufe)
                Assert.Equal(CStr(form.MnuHomepage.Tag), zeilen(0))
                Dim quelle = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/Drittanbieter-Lizenzen.txt")
                ' The second argument is a file whose content must equal the bundled licence text.
                Assert.Equal(File.ReadAllText(quelle), File.ReadAllText(zeilen(1)))
                Assert.True(fenster.Auf(Function() form.Visible))
            End Using
        Finally
            ' PATH is process-wide, so it is restored even when an assertion fails, or later tests
            ' would keep running the script.
            Environment.SetEnvironmentVariable("PATH", suchpfad)
        End Try
    End Sub

    <Fact>
    Public Sub Der_Ordner_der_Aufzeichnungen_geht_an_den_Explorer()
        Dim ordner = Path.Combine(Fenster.Ordner, "Aufnahmen")
        Directory.CreateDirectory(ordner)
        File.WriteAllText(Path.Combine(ordner, "54321 Probe.mp4"), "")
        File.WriteAllText(Path.Combine(Fenster.Ordner, "PribeNix.json"), $"{{""AufzeichnungOrdner"": ""{ordner}""}}")
        ' Wie unter dem Start des README liegt explorer.exe im aktuellen Ordner: hier ein Skript, das den Stand-in aufruft
        Dim ausgabe = Skript("explorer.exe", $"mono ""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "explorer.exe")}"" ""$@""")
        Dim bisher = Environment.CurrentDirectory
        ' The viewer looks for explorer.exe in the current directory, so that directory is
        ' switched to the script folder and restored afterwards.
        Environment.CurrentDirectory = Programme
        Try
            Using fenster As New Fenster
                fenster.Form.Invoke(New MethodInvoker(Sub() fenster.Form.MnuOrdner.PerformClick()))
                ' The wait lasts until the output names the recording, which shows that the called
                ' program listed the folder's contents.
                Assert.True(Fenster.Warten(Function() File.Exists(ausgabe) AndAlso File.ReadAllText(ausgabe).Contains("54321 Probe.mp4")))
                ' The first line holds the arguments passed to explorer.exe, which must be exactly
                ' the recording folder.
                Assert.Equal(ordner, File.ReadAllLines(ausgabe)(0))
                Assert.True(fenster.Auf(Function() fenster.Form.Visible))
            End Using
        Finally
            Environment.CurrentDirectory = bisher
        End Try
    End Sub

End Class
