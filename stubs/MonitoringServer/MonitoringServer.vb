' Stand-in for the monitoring server that SynchroCIP reports to, which is outside code.
' It listens on the address given as first argument (default http://localhost:8099/),
' prints each message it receives on one line (time, serveur, programme, type, texte)
' and answers 200.
Module MonitoringServer

    Sub Main(args As String())
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(If(args.Length > 0, args(0), "http://localhost:8099/"))
        Listener.Start()
        Console.WriteLine("Monitoring (stand-in) à l'écoute sur " & Listener.Prefixes.First())

        Do
            Dim Context = Listener.GetContext()
            Dim Fields = HttpUtility.ParseQueryString(New StreamReader(Context.Request.InputStream).ReadToEnd())

            Console.WriteLine(String.Join(" | ", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), Fields("serveur"), Fields("programme"), Fields("type"), Fields("texte").Replace(vbCrLf, " ")))
            Context.Response.StatusCode = 200
            Context.Response.Close()
        Loop
    End Sub

End Module
