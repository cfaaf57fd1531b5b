Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO

Partial Public Class Viewer_Form1

    Private Async Sub BtnLoeschen_Click(sender As Object, e As EventArgs) Handles BtnLoeschen.Click, MnuLoeschen.Click
        If Liste.Visible AndAlso Liste.SelectedItem IsNot Nothing Then
            Dim zeile As String() = Liste.SelectedItem
            ' The server, the file names and the password key all use the ID without spaces.
            Dim id As String = zeile(4).Replace(" ", "")
            If MessageBox.Show($"ID {zeile(4)} ({zeile(1)}) wirklich löschen?" &
                vbNewLine & vbNewLine & "Auch die Sitzungsaufzeichnungen und das Vorschaubild dieses Clients auf diesem PC werden gelöscht.",
                "FenviLor", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                Try
                    ' The server call runs first: if it throws, the catch skips every local
                    ' deletion and the row stays in the list.
                    If Einstellungen.ViewerSchluessel <> "" Then Await Server(New Dictionary(Of String, String) From {
                        {"aktion", "loeschen"}, {"id", id}
                    })
                    If IO.Directory.Exists(Einstellungen.AufzeichnungOrdner) Then
                        ' Matches only recordings whose name starts with the ID followed by a
                        ' space.
                        For Each datei As String In IO.Directory.GetFiles(Einstellungen.AufzeichnungOrdner, id & " *.mp4")
                            IO.File.Delete(datei)
                        Next
                    End If
                    IO.File.Delete(IO.Path.Combine(VorschauOrdner, id & ".jpg"))
                    Liste.Items.Remove(zeile)
                    ' Compared with the displayed ID, spaces included.
                    If TxtSuche.Text = zeile(4) Then TxtSuche.Clear()
                    Einstellungen.Passwoerter.Remove(id)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "FenviLor")
                End Try
            End If
        End If
    End Sub

End Class
