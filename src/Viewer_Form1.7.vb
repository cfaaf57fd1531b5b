' Checks at form load for a newer program version, and sends form requests to the configured
' server that return JSON. Update_Load reads the offered version from a text file, compares it
' with 4.Versionsnummer and, if the user agrees, downloads and checks the new executable, swaps it
' in and restarts. Server adds the viewer key and installation ID to every request and retries
' once.
Imports System.Net.Http
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports BoDiskData.pferd
Imports BoDiskData.pony
Imports BoDiskObject.olm
Imports BoDiskObject.pfau
Imports Mono.Nat
Imports Vortice.MediaFoundation


Partial Public Class Viewer_Form1

    Private Async Sub Update_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim datei = System.Windows.Forms.Application.ExecutablePath
        ' Removes timestamped backups left by an earlier update. A backup still locked is skipped
        ' and retried on the next start.
        For Each altdatei In System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(datei), System.IO.Path.GetFileName(datei) & ".*.alt")
            Try
                System.IO.File.Delete(altdatei)
            Catch
            End Try
        Next
        Dim neue_version As Version = Nothing
        Try
            ' The version sits on the second non-empty line, because empty entries are dropped.
            ' For example, "x\r\n\r\n4.13" gives 4.13.
            neue_version = New Version((Await Http.GetStringAsync("https://www.torlevia.at/download/fenvilorversion.txt")).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(1).Trim)
        Catch ex As Exception
            ' Any network or parse failure quietly skips the update check.
            Exit Sub
        End Try
        If neue_version > New Version(4, Versionsnummer) AndAlso MessageBox.Show($"Es gibt eine neue Version des FenviLor Viewers: {neue_version} (installiert ist {4}.{Versionsnummer})." & vbCrLf & vbCrLf & "Das Update wird dringend empfohlen. Jetzt aktualisieren? Der Viewer startet danach neu.", "FenviLor", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
            Enabled = False
            Cursor = Cursors.WaitCursor
            Dim neu = datei & ".neu"
            Try
                Using h As New HttpClient
                    h.Timeout = TimeSpan.FromMinutes(10)
                    Dim dd = neu
                    IO.File.WriteAllBytes(dd, Await h.GetByteArrayAsync("https://www.torlevia.at/download/PribeNix.exe"))
                End Using
                ' The download must pass the signature check before the running file is touched.
                If Not Await Task.Run(AddressOf neu_korrekt_signiert) Then Throw New Exception("Die geladene Datei ist nicht gültig von torlevia.at Software OG signiert.")
                Dim alte_version = $"{datei}.{Now:yyyyMMddHHmmss}.alt"
                ' The current executable is renamed rather than deleted, so it can be put back if
                ' the swap fails.
                IO.File.Move(datei, alte_version)
                Try
                    IO.File.Move(neu, datei)
                Catch
                    IO.File.Move(alte_version, datei)
                    Throw
                End Try
                IO.File.SetAttributes(alte_version, IO.FileAttributes.Hidden)
            Catch ex As Exception
                Try
                    IO.File.Delete(neu)
                Catch
                End Try
                Enabled = True
                Cursor = Cursors.Default
                MessageBox.Show($"Das Update ist nicht gelungen: {ex.Message}{vbCrLf}{vbCrLf}Die neue Version gibt es auch unter {UpdateOrdner}{UpdateDatei}", "FenviLor")
                Exit Sub
            End Try
            ' Runs the normal closing logic before the new process starts and this one exits.
            Form1_FormClosing(Nothing, Nothing)
            System.Diagnostics.Process.Start(datei)
            Environment.Exit(0)
        End If
    End Sub

    Private Async Function Server(felder As Dictionary(Of String, String)) As Task(Of JsonElement)
        ' Writes into the caller's dictionary, so these keys overwrite any same-named entries
        ' there.
        felder("viewerschluessel") = Einstellungen.ViewerSchluessel
        felder("installation") = Installation
        Dim i = 0
    wieder:
        i += 1
        Try
            Return JsonDocument.Parse(Await (Await Http.PostAsync(Einstellungen.ServerUrl & "/fenvilor/fenvilor.php", New FormUrlEncodedContent(felder))).Content.ReadAsStringAsync).RootElement
        Catch ex As Exception When i = 1
            GoTo wieder
        End Try
    End Function

End Class
