Imports System.IO
Imports System.Runtime.InteropServices

' Dateien und Zwischenablage über den zweiten Kanal einer Sitzung
Public Module Datei_Kanal

    <DllImport("user32.dll")>
    Public Function GetForegroundWindow() As IntPtr
    End Function

    ' Bytes aller Dateien, Ordner mit allen Unterordnern gezählt
    Public Function GesamtGroesse(pfade As String()) As Long
        Return pfade.Sum(Function(pfad) If(Directory.Exists(pfad), New DirectoryInfo(pfad).EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(datei) datei.Length), New FileInfo(pfad).Length))
    End Function

    ' Eine Datei oder alle Dateien eines Ordners, in Stücken bis 64 KiB: 1, Name unter dem Zielordner, Stelle, Anzahl, Bytes
    Public Sub DatenverzeichnisSenden(schreiber As BinaryWriter, pfad As String)
        Dim Basis = Path.GetDirectoryName(Path.GetFullPath(pfad).TrimEnd(Path.DirectorySeparatorChar))
        Dim Block(65535) As Byte
        For Each Datei In If(Directory.Exists(pfad), Directory.GetFiles(pfad, "*", SearchOption.AllDirectories), {pfad})
            Dim Name = Path.GetFullPath(Datei).Substring(Basis.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "/"c)
            Using Quelle = File.OpenRead(Datei)
                Do
                    Dim Stelle = Quelle.Position, Anzahl = Quelle.Read(Block, 0, Block.Length)
                    schreiber.Write(CByte(1))
                    schreiber.Write(Name)
                    schreiber.Write(Stelle)
                    schreiber.Write(Anzahl)
                    schreiber.Write(Block, 0, Anzahl)
                Loop While Quelle.Position < Quelle.Length
            End Using
        Next
        schreiber.Flush()
    End Sub

    ' Was eine Sitzung empfängt, landet unter Dokumente\FenviLor Empfang\<Datum Uhrzeit>
    Public Function NeuerDateiOrdner() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "FenviLor Empfang", Now.ToString("yyyy-MM-dd HH.mm.ss"))
    End Function

    ' Ein Stück einer Datei (Nachricht 1) an seine Stelle unter dem Ordner schreiben
    Public Function StueckSpeichern(leser As BinaryReader, ordner As String) As Long
        Dim Ziel = Path.GetFullPath(Path.Combine(ordner, leser.ReadString()))
        Dim Stelle = leser.ReadInt64(), Anzahl = leser.ReadInt32()
        Directory.CreateDirectory(Path.GetDirectoryName(Ziel))
        Using Datei As New FileStream(Ziel, FileMode.OpenOrCreate)
            Datei.Position = Stelle
            Datei.Write(leser.ReadBytes(Anzahl), 0, Anzahl)
        End Using
        Return Anzahl
    End Function

End Module
