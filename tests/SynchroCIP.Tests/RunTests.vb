''' <summary>The paths of a run that end it or change its course, and the parts that a run rests on.</summary>
Public Class RunTests

    <Fact>
    Public Sub MissingExportFileEndsTheProgram()
        ' Runs the built program from a fresh copy whose CheminExport names a file that the copied
        ' folder lacks. The run must report "Fichier non trouvé" and stop before it logs the
        ' export file date.
        Dim Output = RunProgram("CheminExport", "missing.csv")
        Assert.Contains("Fichier non trouvé", Output)
        Assert.DoesNotContain("Date fichier produit", Output)
    End Sub

    <Fact>
    Public Sub FailedConnectionEndsTheProgram()
        ' The export path points at the program's own exe.config, a file that surely exists, so
        ' the run gets as far as the connection. The wrong MotDePasse must make it print the
        ' connection error with the server's "Access denied", and nothing about Monitoring, so the
        ' run ends before monitoring starts.
        Dim Output = RunProgram("CheminExport", "SynchroCIP.exe.config", "MotDePasse", "wrong")
        Assert.Contains("Erreur lors de la connection au serveur : ", Output)
        Assert.Contains("Access denied", Output)
        Assert.DoesNotContain("Monitoring", Output)
    End Sub

    <Fact>
    Public Sub VersionZeroMissingFileIsLoggedAndOffIsWarned()
        Dim Dir = NewFolder()
        ' Only CIP 3400930000011 gets a folder and a line, and no export0.csv is written, so the
        ' first run logs the missing export 0 as Info and still reaches its end line.
        Directory.CreateDirectory(Path.Combine(Dir, "export", "3400930000011", "1"))
        File.WriteAllLines(Path.Combine(Dir, "export", "export.csv"), {"UCD;CIP;blister;box;index;pass", "9000001;3400930000011;10;100;1;2"})
        NewDatabase()

        Dim Log = RunMain(Dir)
        Assert.Contains("[Info] [General] Fichier export 0 non trouvé dans le dossier", Log)
        Assert.EndsWith("Fin de traitement SynchroCIP" & vbCrLf, Log)

        Dim Messages As New List(Of NameValueCollection)
        ' Both runs write the same daily log file in Dir, so the Log of this second run still
        ' holds the first run's lines. The listener records what monitoring sends, and the last
        ' message must be of type V.
        Using ListenMonitoring(Messages)
            Log = RunMain(Dir, VersionZero:=False)
        End Using
        Assert.Contains("[Warning] [General] Version Zéro désactivée!", Log)
        Assert.Equal("V", Messages.Last()("type"))
    End Sub

    <Fact>
    Public Sub MonitoringNeedsItsServerName()
        NewDatabase()
        ' A bare database with no run of Main must make the constructor throw; ThrowsAny accepts
        ' any exception type raised there.
        Assert.ThrowsAny(Of Exception)(Function() New Monitoring())
    End Sub

    <Fact>
    Public Sub LoggerKeepsItsLevelAndMarksSqlCounts()
        Dim Dir = NewFolder()
        Dim Day = Date.Now.ToString("yyyyMMdd")
        ' TraceLevel orders Error < Warning < Info, so this Warning logger drops FileInfo and
        ' InfoSQL, which logs at Info. The main file holds one line, and the SQL file is never
        ' created.
        Dim Quiet As New Logger(Path.Combine(Dir, "main-{0}.log"), Path.Combine(Dir, "sql-{0}.log"), TraceLevel.Warning)
        Quiet.FileInfo("info", "T")
        Quiet.FileWarning("warning", "T")
        Quiet.InfoSQL("SELECT 1", 1)
        Assert.EndsWith(" [Warning] [T] warning", File.ReadAllLines(Path.Combine(Dir, $"main-{Day}.log")).Single())
        Assert.False(File.Exists(Path.Combine(Dir, $"sql-{Day}.log")))

        ' Substring(20) drops the "yyyy-MM-dd HH:mm:ss " stamp. The counts -1, -2 and 3 become
        ' "-)(-", "-##-" and "0003".
        Dim Full As New Logger(Path.Combine(Dir, "sql-{0}.log"), Path.Combine(Dir, "sql-{0}.log"), TraceLevel.Info)
        Full.InfoSQL("A", -1)
        Full.InfoSQL("B", -2)
        Full.InfoSQL("C", 3)
        Assert.Equal({"(-)(-) A", "(-##-) B", "(0003) C"}, File.ReadAllLines(Path.Combine(Dir, $"sql-{Day}.log")).Select(Function(l) l.Substring(20)))
    End Sub

End Class
