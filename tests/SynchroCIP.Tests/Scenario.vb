''' <summary>
''' One run of Main on export files, scan folders and rows made for it; what it left is kept for the
''' tests of ScenarioTests.
''' </summary>
Public Class Scenario

    ''' <summary>
    ''' Each Scenario gets its own temp folder. xUnit builds one Scenario per ScenarioTests class,
    ''' and every test reads this single run.
    ''' </summary>
    Public ReadOnly Dir As String = NewFolder()
    Public ReadOnly FileDate As String
    Public ReadOnly Log As String
    Public ReadOnly Messages As New List(Of NameValueCollection)
    Public ReadOnly Rows As DataTable
    Public ReadOnly RefUcd As DataTable
    Public ReadOnly Config As Dictionary(Of String, String)

    Public Sub New()
        ' CIPs 22, 33 and 34 get no folder under export or bac, which the scan-folder tests rely
        ' on. bac/scan is the folder given as CheminBac.
        For Each Folder In {"export/3400930000011/1", "export/3400930000044/1", "export/3400930000077/1", "bac/3400930000055/1", "bac/3400930000066/1", "bac/scan"}
            Directory.CreateDirectory(Path.Combine(Dir, Folder))
        Next
        File.WriteAllLines(Path.Combine(Dir, "export", "export.csv"), {
            "UCD;CIP;blister;box;index;pass;;stq;opt",
            "9000001;3400930000011;10;100;1;2",
            "9000002;3400930000022;10;100;1;2",
            "9000003;3400930000033;10;100;2;2;;1;0",
            "9000004;3400930000034;10;100;2;2;;0;1",
            "3400899000044;3400930000044;10;100;1;2",
            "9000055;3400930000055;10;100;1;2",
            "9000066;3400930000066;20;200;1;3",
            "9000077;3400930000077;10;100;1;2"})
        ' Has no header. Both lines have index 0, and 88 already has a stored row under another
        ' UCD.
        File.WriteAllLines(Path.Combine(Dir, "export", "export0.csv"), {"9000088;3400930000088;1;2;3;0", "9000100;3400930000100;1;2;3;0"})
        FileDate = File.GetLastWriteTime(Path.Combine(Dir, "export", "export.csv")).ToString("yyyy-MM-dd HH:mm:ss")

        ' Each seeded row sets up one case: 44 and 77 hold 13-character UCDs, 55 holds a UCD the
        ' file contradicts, 99 has an empty index and 3400934 a short CIP. The f_ref_ucd rows with
        ' an empty ref or UCD should go, and REF1's two stock rows add up to the 12 in the report.
        NewDatabase()
        InsertUcdCip("9000002", "3400930000022", "1")
        InsertUcdCip("9000003", "3400930000033", "2")
        InsertUcdCip("9000004", "3400930000034", "2")
        InsertUcdCip("3400891234567", "3400930000044", "1")
        InsertUcdCip("9999999", "3400930000055", "1")
        InsertUcdCip("9000066", "3400930000066", "1")
        InsertUcdCip("3400990000771", "3400930000077", "1")
        InsertUcdCip("9111188", "3400930000088", "0")
        InsertUcdCip("9000099", "3400930000099", "")
        InsertUcdCip("9000098", "3400934", "0")
        Insert("f_ref", "x_ref, x_desig", "REF1", "Doliprane 500")
        Insert("f_ref_ucd", "x_ref, x_ucd", "REF1", "3400899000044")
        Insert("f_ref_ucd", "x_ref, x_ucd", "", "9000001")
        Insert("f_ref_ucd", "x_ref, x_ucd", "REF2", "")
        Insert("f_stock", "x_ref, x_qte", "REF1", 5)
        Insert("f_stock", "x_ref, x_qte", "REF1", 7)

        ' Disposing the listener after the run stops it, so only this run's messages are kept.
        Using ListenMonitoring(Messages)
            Log = RunMain(Dir)
        End Using
        Rows = SQL_Select("SELECT * FROM f_ucd_cip ORDER BY x_cip, x_pk")
        RefUcd = SQL_Select("SELECT * FROM f_ref_ucd")
        ' ToDictionary throws on a repeated x_prop, so f_config must hold each property once.
        Config = SQL_Select("SELECT x_prop, x_val FROM f_config").Rows.Cast(Of DataRow)().ToDictionary(Function(r) CStr(r("x_prop")), Function(r) CStr(r("x_val")))
    End Sub

    Public Function Row(Cip As String) As DataRow
        ' Gives Nothing for a CIP with no row, which the deletion tests check, and throws if the
        ' CIP has two rows.
        Return Rows.Rows.Cast(Of DataRow)().SingleOrDefault(Function(r) r("x_cip") = Cip)
    End Function

End Class
