' Stand-in for the broker (Vermittlungsserver) that the viewer posts to at
' ServerUrl & "/fenvilor/fenvilor.php": it listens on 127.0.0.1 (port by option, default 8080),
' prints each request's action and refuses every viewer key with a JSON "fehler" reply.
Imports System.IO
Imports System.Net
Imports System.Text

Module Vermittlung
    Sub Main(argumente As String())
        Dim port = If(argumente.Length > 0, CInt(argumente(0)), 8080)
        Dim horcher As New HttpListener
        horcher.Prefixes.Add($"http://127.0.0.1:{port}/fenvilor/")
        horcher.Start()
        Console.WriteLine($"Vermittlung auf http://127.0.0.1:{port}/fenvilor/fenvilor.php")
        Do
            Dim anfrage = horcher.GetContext()
            Dim felder = Web.HttpUtility.ParseQueryString(New StreamReader(anfrage.Request.InputStream).ReadToEnd)
            Console.WriteLine($"aktion={felder("aktion")} id={felder("id")} installation={felder("installation")}")
            Dim antwort = Encoding.UTF8.GetBytes("{""fehler"": ""Der Viewer-Schlüssel ist ungültig.""}")
            anfrage.Response.ContentType = "application/json"
            anfrage.Response.OutputStream.Write(antwort, 0, antwort.Length)
            anfrage.Response.Close()
        Loop
    End Sub
End Module
