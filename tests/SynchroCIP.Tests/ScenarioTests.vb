''' <summary>What one run of Main does, on the scenario's files and rows.</summary>
Public Class ScenarioTests
    Implements IClassFixture(Of Scenario)

    ''' <summary>
    ''' Tests share this one run, so any test that writes to the database must leave what the others
    ''' read unchanged.
    ''' </summary>
    Private ReadOnly Run As Scenario

    Public Sub New(Run As Scenario)
        Me.Run = Run
    End Sub

    <Fact>
    Public Sub StartLogsTheExportFileDate()
        Assert.Contains("[Info] [General] Démarrage SynchroCIP", Run.Log)
        Assert.Contains("[Info] [General] Date fichier produit : " & Run.FileDate, Run.Log)
    End Sub

    <Fact>
    Public Sub SchemaUpgradeAddsColumnsAndConfigRows()
        For Each Column In {"x_sachet_poudre", "x_chrono", "x_update", "x_last_user"}
            Assert.True(Run.Rows.Columns.Contains(Column), Column)
        Next
        For Each Column In {"x_stup", "x_risque", "x_t2a"}
            Assert.True(SQL_Select("SELECT * FROM f_ref").Columns.Contains(Column), Column)
        Next
        Assert.Equal("Serveur_1", Run.Config("k_eco_monitoring_serveur"))
    End Sub

    <Fact>
    Public Sub SecondSchemaUpgradeChangesNothing()
        ' Sums the schema's column count and the f_config row count. A second DbUpdateDDL must
        ' leave both as they were, so each upgrade step has to skip what already exists.
        Dim Count = "SELECT (SELECT COUNT(*) FROM information_schema.columns WHERE TABLE_SCHEMA = DATABASE()) + (SELECT COUNT(*) FROM f_config) AS n"
        Dim Before = SQL_Select(Count).Rows(0)("n")
        DbUpdateDDL()
        Assert.Equal(Before, SQL_Select(Count).Rows(0)("n"))
    End Sub

    <Fact>
    Public Sub FileAndRunDatesAreStored()
        Assert.Equal(Run.FileDate, Run.Config("k_synchrocip_fichier_date"))
        ' The run date must fall within the five minutes before the check.
        Assert.InRange(Date.Parse(Run.Config("k_synchrocip_date")), Date.Now.AddMinutes(-5), Date.Now)
    End Sub

    <Fact>
    Public Sub MonitoringGetsDbVersionThenStatus()
        ' Exactly two messages: the database version (I), then a report (E). The report starts
        ' with the file date, a CRLF and the first error line.
        Assert.Equal({"I", "E"}, Run.Messages.Select(Function(m) m("type")))
        Assert.Equal(SQL_Select("SELECT VERSION()").Rows(0)(0), Run.Messages(0)("texte"))
        Assert.StartsWith(Run.FileDate & vbCrLf & "CIP: 3400930000044 UCD: 9900004 -> Trouvé 9123456", Run.Messages(1)("texte"))
        Assert.All(Run.Messages, Sub(m) Assert.Equal("Serveur_1", m("serveur")))
    End Sub

    <Fact>
    Public Sub MissingScanFolderDeletesUnlessKeptByColumns8And9()
        ' 22 has no scan folder and is deleted. 33 and 34 also lack one but survive, kept by a 1
        ' in column 8 or in column 9; their blister goes from the seeded 1 to the file's 10.
        Assert.Null(Run.Row("3400930000022"))
        Assert.Contains("Suppression ligne pour dossier manquant CIP:3400930000022 Version:1", Run.Log)
        Assert.Equal(10, Run.Row("3400930000033")("x_qt_blister"))
        Assert.Equal(10, Run.Row("3400930000034")("x_qt_blister"))
    End Sub

    <Fact>
    Public Sub UcdOutOfStepIsDeletedAsErrorWhenKnownElseWarning()
        ' Both rows take the file's UCD. 9900004 and 9123456 are characters 6 to 12 of the
        ' 13-character UCDs. 44 is reported under ERROR because the file's UCD is linked to REF1,
        ' with stock 5+7=12. 55 is reported before that section, and PK 4 and 5 follow the seeding
        ' order.
        Assert.Equal("3400899000044", Run.Row("3400930000044")("x_ucd"))
        Assert.Equal("9000055", Run.Row("3400930000055")("x_ucd"))
        Dim Errors = Run.Log.Substring(Run.Log.IndexOf("======== ERROR"))
        Assert.Contains("CIP: 3400930000044 UCD: 9900004 -> Trouvé 9123456 (3400891234567) PK: 4 [REF1]<Doliprane 500>(qté: 12)", Errors)
        Assert.Contains("CIP: 3400930000055 UCD: 9000055 -> Trouvé 9999999 (9999999) PK: 5", Run.Log.Substring(0, Run.Log.IndexOf("======== ERROR")))
        ' A stored 13-character UCD whose seven digits match the file's is kept.
        Assert.Contains("3400990000771", Run.Rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("x_ucd"))))
    End Sub

    <Fact>
    Public Sub LinesUpdateOrInsertRows()
        ' 66 takes the file's 20, 200 and 3 in place of the seeded 1s.
        Dim Updated = Run.Row("3400930000066")
        Assert.Equal({20, 200, 3}, {Updated("x_qt_blister"), Updated("x_qt_boite"), Updated("x_qt_pass")})
        Assert.Equal("SYNCHROCIP", Updated("x_last_user"))
        Assert.Equal("SYNCHROCIP", Run.Row("3400930000011")("x_last_user"))
        ' 11 had no stored row, so it is inserted and listed with its index and pass quantity.
        Assert.Contains("Ligne(s) de CIP ajouté(s)" & vbCrLf & "CIP: 3400930000011 UCD: 9000001 Index: 1 Qté Pass: 2", Run.Log)
    End Sub

    <Fact>
    Public Sub QuickVacuumCleansRows()
        ' The empty index becomes "0" and the short-CIP row goes. Of the three f_ref_ucd rows,
        ' only REF1's, with both values set, remains.
        Assert.Equal("0", Run.Row("3400930000099")("x_index_dossier"))
        Assert.Null(Run.Row("3400934"))
        Assert.Equal(1, Run.RefUcd.Rows.Count)
    End Sub

    <Fact>
    Public Sub VersionZeroInsertsAndRewritesIndexZeroRows()
        ' 88 keeps its row, with its UCD rewritten from export0. 100 is inserted with index "0"
        ' and quantities 1, 2 and 3 from the export0 columns.
        Assert.Equal("9000088", Run.Row("3400930000088")("x_ucd"))
        Dim Added = Run.Row("3400930000100")
        Assert.Equal({"9000100", "0", 1, 2, 3}, {Added("x_ucd"), Added("x_index_dossier"), Added("x_qt_blister"), Added("x_qt_boite"), Added("x_qt_pass")})
    End Sub

    <Fact>
    Public Sub ReportHasSectionsAndSqlTraces()
        ' SQL traces land in the single log RunMain reads. (0001) marks the one deleted row, and
        ' (-)(-) marks the count -1.
        Assert.Contains("[Info] [CPTRENDU] ======== WARNING", Run.Log)
        Assert.Contains("[Warning] [CPTRENDU] Ligne(s) UCD CIP supprimée(s)", Run.Log)
        Assert.Contains("(0001) DELETE FROM f_ucd_cip WHERE x_cip='3400930000022' AND x_index_dossier='1'", Run.Log)
        Assert.Contains("(-)(-) Produit 9000001 / 3400930000011", Run.Log)
    End Sub

    <Fact>
    Public Sub RunEndsLogged()
        ' The end line must be the very last line of the log.
        Assert.EndsWith("[Info] [General] Fin de traitement SynchroCIP" & vbCrLf, Run.Log)
    End Sub

End Class
