Imports System.IO
Imports System.Runtime.InteropServices

' Dateien und Zwischenablage über den zweiten Kanal einer Sitzung
Public Module Datei_Kanal

    <DllImport("user32.dll")>
    Public Function GetForegroundWindow() As IntPtr
    End Function

    Public Function GesamtGroesse(pfade As String()) As Long
        Throw New NotImplementedException("Dateikanal: issue #5")
    End Function

    Public Sub DatenverzeichnisSenden(schreiber As BinaryWriter, pfad As String)
        Throw New NotImplementedException("Dateikanal: issue #5")
    End Sub

    Public Function NeuerDateiOrdner() As String
        Throw New NotImplementedException("Dateikanal: issue #5")
    End Function

    Public Function StueckSpeichern(leser As BinaryReader, ordner As String) As Long
        Throw New NotImplementedException("Dateikanal: issue #5")
    End Function

End Module
