' Stand-in for Windows Explorer, which this machine lacks: the viewer starts explorer.exe with a
' folder ("Ordner Sitzungsaufzeichnungen öffnen"). It prints the folder and the files in it.
Module Explorer

    Sub Main(argumente As String())
        Console.WriteLine(argumente(0))
        For Each datei In Directory.GetFiles(argumente(0))
            Console.WriteLine("  " & Path.GetFileName(datei))
        Next
    End Sub

End Module
