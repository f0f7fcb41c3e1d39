<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared steps of the tests: a new database from src/schema.sql, the program's settings pointed at
''' a folder of the test, runs of Main in this process or of the built program.
''' </summary>
Module TestData

    Public ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)

    Private Function FindRoot(Dir As String) As String
        Return If(File.Exists(Path.Combine(Dir, "src", "schema.sql")), Dir, FindRoot(Path.GetDirectoryName(Dir.TrimEnd("/"c))))
    End Function

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "synchrocip-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    Public Sub SetSetting(Name As String, Value As Object)
        Global.SynchroCIP.My.MySettings.Default(Name) = Value
    End Sub

    ''' <summary>Connects through Connexion and recreates the five tables of src/schema.sql.</summary>
    Public Sub NewDatabase()
        Connexion()
        SQL_Exec("DROP TABLE IF EXISTS f_ucd_cip, f_ref, f_ref_ucd, f_stock, f_config")
        SQL_Exec(File.ReadAllText(Path.Combine(Root, "src", "schema.sql")))
    End Sub

    Public Sub Insert(Table As String, Columns As String, ParamArray Values() As Object)
        SQL_ExecParams($"INSERT INTO {Table} ({Columns}) VALUES ({String.Join(",", Values.Select(Function(v, i) "@p" & i))})", Values)
    End Sub

    Public Sub InsertUcdCip(Ucd As String, Cip As String, Index As String)
        Insert("f_ucd_cip", "x_ucd, x_cip, x_qt_blister, x_qt_boite, x_qt_pass, x_index_dossier", Ucd, Cip, 1, 1, 1, Index)
    End Sub

    ''' <summary>Runs Main on Dir/export/export.csv, with CheminBac Dir/bac/scan and the log in Dir.</summary>
    Public Function RunMain(Dir As String, Optional VersionZero As Boolean = True) As String
        SetSetting("CheminExport", Path.Combine(Dir, "export", "export.csv"))
        SetSetting("CheminBac", Path.Combine(Dir, "bac", "scan"))
        SetSetting("CheminLog", Dir)
        SetSetting("VersionZero", VersionZero)
        Principal.Main()
        Connexion()
        Return File.ReadAllText(Directory.GetFiles(Dir, "*.log").Single())
    End Function

    ''' <summary>Listens on a free loopback port set as UrlMonitoring and keeps each form received.</summary>
    Public Function ListenMonitoring(Messages As List(Of NameValueCollection)) As HttpListener
        Dim Free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Dim Url = $"http://localhost:{CType(Free.LocalEndpoint, IPEndPoint).Port}/"
        Free.Stop()

        Dim Listener As New HttpListener
        Listener.Prefixes.Add(Url)
        Listener.Start()
        SetSetting("UrlMonitoring", Url)
        Task.Run(Sub()
                     Do While Listener.IsListening
                         Dim Context = Listener.GetContext()
                         Messages.Add(Web.HttpUtility.ParseQueryString(New StreamReader(Context.Request.InputStream).ReadToEnd()))
                         Context.Response.Close()
                     Loop
                 End Sub)
        Return Listener
    End Function

    ''' <summary>Runs a copy of the built program, its exe.config changed by the (name, value) pairs.</summary>
    Public Function RunProgram(ParamArray Settings() As String) As String
        Dim Dir = NewFolder()
        For Each f In Directory.GetFiles(Path.Combine(Root, "src", "bin", "Debug", "net48"))
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        Dim Config = XDocument.Load(Path.Combine(Dir, "SynchroCIP.exe.config"))
        For i = 0 To Settings.Length - 1 Step 2
            Dim Name = Settings(i)
            Config...<setting>.Single(Function(s) s.@name = Name).<value>.Single().Value = Settings(i + 1)
        Next
        Config.Save(Path.Combine(Dir, "SynchroCIP.exe.config"))

        Dim Run = Process.Start(New ProcessStartInfo("mono", "SynchroCIP.exe") With {.WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Output = Run.StandardOutput.ReadToEnd()
        Run.WaitForExit()
        Return Output
    End Function

End Module
