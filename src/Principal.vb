' Synchronises the f_ucd_cip table of a MySQL database with a semicolon-separated product export.
' Main first checks the export file and the connection, then adds missing columns and config rows.
' It then reads the file line by line: it deletes rows whose image folder is gone, removes rows
' whose UCD disagrees with the file, and updates or inserts the matching row. After the loop it
' runs cleanup deletions, can load version-zero rows from export0.csv beside the export, and logs
' and sends a status summary. Every SQL helper uses the one connection gConn opened by Connexion,
' and Option Compare Text makes the string = and <> tests here case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text

Imports MySql.Data.MySqlClient

Module Principal

    ''' <summary>
    ''' The one connection shared by every SQL_ helper. Connexion closes and replaces it, and Main
    ''' closes it at the end of the run.
    ''' </summary>
    Public gConn As MySqlConnection
    ''' <summary>
    ''' Created at the start of Main. InfoSQL and every log call go through it, so nothing may log
    ''' before that.
    ''' </summary>
    Public MyLog As Logger
    ''' <summary>
    ''' Monit sends the end-of-run status and Report sends the database version at start. Both stay
    ''' Nothing if the Monitoring constructor throws.
    ''' </summary>
    Public Monit As Monitoring
    Public Report As Monitoring


    ''' <summary>
    ''' Opens gConn from the saved settings, closing any previous connection first so repeated calls
    ''' do not leave one open. Only a MySqlException from opening becomes a DbException carrying the
    ''' driver message, which Main catches to log and exit.
    ''' </summary>
    Public Sub Connexion()

        If gConn IsNot Nothing Then
            gConn.Close()
        End If


            ' ConvertZeroDateTime makes zero dates, such as the '0000-00-00 00:00:00' defaults
            ' created below, read back as DateTime.MinValue instead of failing.
            Dim ConnBuilder As New MySqlConnectionStringBuilder With {
                .Server = My.Settings.Serveur,
                .Port = My.Settings.Port,
                .Database = My.Settings.Base,
                .UserID = My.Settings.Utilisateur,
                .Password = My.Settings.MotDePasse,
                .CharacterSet = "utf8",
                .ConvertZeroDateTime = True,
                .AllowUserVariables = True,
                .PersistSecurityInfo = True,
                .SslMode = MySqlSslMode.Preferred,
                .AllowPublicKeyRetrieval = True
            }
            Try
                gConn = New MySqlConnection(ConnBuilder.ToString)
                gConn.Open()
            Catch ex As MySqlException
                Throw New DbException("Erreur lors de la connection au serveur : " & ex.Message)
            End Try


    End Sub

    ''' <summary>
    ''' Runs the whole synchronisation once, and the order matters. The file check and the
    ''' connection gate everything. DbUpdateDDL creates the columns and f_config rows that later
    ''' statements write. The cleanup turns empty folder indexes into '0' before VersionZero looks
    ''' rows up by index '0'.
    ''' </summary>
    Sub Main()

        Dim p_FileProduitsUCD As String = My.Settings.CheminExport
        Dim p_FolderOF As String = My.Settings.CheminBac
        Dim MyDataLine() As String
        Dim FileReaderProduitsUCD As StreamReader = Nothing
        Dim cReaderLine As StreamReader
        Dim dt As DataTable
        Dim dtPK As DataTable
        Dim dtSumRefStock As DataTable
        Dim AffectedLines As Int32 = 0
        Dim sQuery As String
        Dim sUCD7 As String
        Dim sUCD13 As String
        Dim sCip As String
        Dim Opt As Int32 = 0

        Dim WarningBuilder As New StringBuilder
        Dim ErrorBuilder As New StringBuilder
        Dim DeletedBuilder As New StringBuilder
        Dim AddedBuilder As New StringBuilder

        Dim MyLogFilePattern As String
        Dim CipSourceLastModified As String
        ' Monitoring status: V when nothing was reported, W after warnings, E after errors.
        Dim MonitType = "V"
        Dim MonitText = ""

        Dim UpperFolderFilesUCD As String
        Dim UpperFolderOF As String
        Dim MyScanFolderPath As String
        Dim MyScanFolderPathOF As String
        ' Set per line when field 7 or field 8 of the line is 1; it stops the missing-folder
        ' deletion for that line.
        Dim AlreadyAsked As Boolean

        ' Written into x_last_user on every row this run updates or inserts.
        Dim MySqlSynchroUser As String = "SYNCHROCIP"

        ' The log path is the log folder plus the assembly name, followed by -{0}.log; the pattern
        ' with its {0} placeholder is passed to Logger.
        MyLogFilePattern = My.Computer.FileSystem.CombinePath(My.Settings.CheminLog, My.Application.Info.AssemblyName) & "-{0}.log"
        MyLog = New Logger(MyLogFilePattern, "", TraceLevel.Info)
        MyLog.FileInfo("Démarrage SynchroCIP", "General")
        Console.WriteLine("Démarrage SynchroCIP")

        'Vérifie si fichier CIP accessible avant de continuer
        Try
            ' Opened only to prove the export file is readable. FileNotFoundException derives from
            ' IOException, so a missing file lands in the second Catch and End stops the process.
            FileReaderProduitsUCD = My.Computer.FileSystem.OpenTextFileReader(p_FileProduitsUCD)
            UpperFolderFilesUCD = Path.GetDirectoryName(p_FileProduitsUCD)
            UpperFolderOF = Path.GetDirectoryName(p_FolderOF)
            ' The yyyy-MM-dd HH:mm:ss text matches the datetime text kept in f_config.
            ' StoreLastFileDate stores it, and it is put in front of the monitoring message.
            CipSourceLastModified = File.GetLastWriteTime(p_FileProduitsUCD).ToString("yyyy-MM-dd HH:mm:ss")
            Console.WriteLine("Date fichier produit : " & CipSourceLastModified)
            MyLog.FileInfo("Date fichier produit : " & CipSourceLastModified, "General")
        Catch ex As DirectoryNotFoundException
            Console.WriteLine("Fichier non trouvé : " & ex.Message)
            MyLog.FileError("Fichier non trouvé : " & ex.Message, "General")
            MyLog.FileWarning("Sortie du programmes", "General")
            End
        Catch ex As IOException
            Console.WriteLine("Fichier non trouvé : " & ex.Message)
            MyLog.FileError("Fichier non trouvé : " & ex.Message, "General")
            MyLog.FileWarning("Sortie du programmes", "General")
            End
        End Try

        ' Reaching this line means the open succeeded, so the reader is not Nothing. It is closed
        ' because the file is read again through cReaderLine.
        FileReaderProduitsUCD.Close()

        'Lecture entetete de fichier
        cReaderLine = New StreamReader(p_FileProduitsUCD)
        cReaderLine.ReadLine() ' Discard first line


        'Vérifie connexion SQL avant de continuer
        Try
            ' Any DbException from Connexion ends the run before any table is touched.
            Connexion()
        Catch ex As DbException
            Console.WriteLine(ex.Message)
            MyLog.FileError(ex.Message, "Database")
            MyLog.FileWarning("Sortie du programmes", "General")
            End
        End Try


        'Mise a jour base de données si necessaire
        'Appel DDL (Data Definition Language (Langage de définition des données))
        DbUpdateDDL()


        'Mise à jour date fichier produit dans F_CONFIG
        Try
            ' Needs the k_synchrocip_fichier_date row that DbUpdateDDL ensures. A failure here
            ' only prints a message and the run goes on.
            StoreLastFileDate(CipSourceLastModified)
        Catch ex As Exception
            'Dans le cas d'une erreur on continue le traitement
            Console.WriteLine("Erreur update file date")
        End Try


        'Initialisation du monitoring
        Try
            ' If either constructor throws, the Catch leaves Monit or Report as Nothing. The final
            ' Send sits in its own Try, so a Nothing Monit does not stop the run.
            Monit = New Monitoring
            Report = New Monitoring

            Console.WriteLine("Monitoring détecté")

            If My.Settings.ProxyHTTP Then
                Console.WriteLine("Proxy activé")
            Else
                Console.WriteLine("Proxy inactif")
            End If

            Report.SendDbVersion()


        Catch ex As Exception
            'Dans le cas d'une erreur le compte en interne ne sera pas mis à jours
            Console.WriteLine("Erreur monitoring non definit")
        End Try


        ' Peek returns -1 at end of stream, so the loop handles each remaining data line once.
        While (cReaderLine.Peek >= 0)
            ' Both flags are reset for each line, so one product's values never carry over to the
            ' next.
            AlreadyAsked = False
            Opt = 0

            Dim Str As String = cReaderLine.ReadLine()

            InfoSQL(Str)
            MyDataLine = Str.Split(";")

            ' Fields 7 and 8 are read only on nine-field lines; other lines keep AlreadyAsked
            ' False and Opt 0. The fields used below are 0 UCD, 1 CIP, 2 blister quantity, 3 box
            ' quantity, 4 folder index and 5 pass quantity.
            If MyDataLine.Length = 9 Then
                Dim stq = CInt(MyDataLine(7))
                Opt = CInt(MyDataLine(8)) ' Delete Option

                ' Or evaluates both sides, and either flag at 1 exempts the line from the
                ' missing-folder deletion. Example: fields 7 and 8 of 0 and 1 give AlreadyAsked
                ' True.
                If stq = 1 Or Opt = 1 Then
                    AlreadyAsked = True
                End If
            End If


            'enseigne le tableau de chaines de caracteres avec les donnees
            sUCD7 = MyDataLine(0)
            sCip = MyDataLine(1)

            InfoSQL("Produit " & sUCD7 & " / " & sCip)

            ' Scan folder path: export folder, then CIP, then index. MyScanFolderPathOF uses the same
            ' subpath under the parent of CheminBac.
            MyScanFolderPath = Path.Combine(UpperFolderFilesUCD, MyDataLine(1), MyDataLine(4))
            MyScanFolderPathOF = Path.Combine(UpperFolderOF, MyDataLine(1), MyDataLine(4))


            'Vérifie si le dossier existe
            If Not (Directory.Exists(MyScanFolderPath) Or Directory.Exists(MyScanFolderPathOF) Or AlreadyAsked) Then
                'Si l'image du dossier n'existe pas alors delete l'ucd cip correspondante
                sQuery = String.Format("DELETE FROM f_ucd_cip WHERE x_cip='{0}' AND x_index_dossier='{1}'", MyDataLine(1), MyDataLine(4))

                ' When neither folder exists and the line is not exempt, this deletes every row
                ' for this CIP and folder index, whatever its UCD. The formatted sQuery only feeds
                ' the log; the parameterised statement is the one that runs.
                AffectedLines = SQL_ExecParams("DELETE FROM f_ucd_cip WHERE x_cip=@p0 AND x_index_dossier=@p1", MyDataLine(1), MyDataLine(4))
                InfoSQL($"Dossier manquant {MyScanFolderPath}")
                InfoSQL(sQuery, AffectedLines)

                ' Only an actual deletion is reported as a warning.
                If AffectedLines > 0 Then
                    WarningBuilder.Append(String.Format("Suppression ligne pour dossier manquant CIP:{0} Version:{1}{2}", MyDataLine(1), MyDataLine(4), vbCrLf))
                End If
                ' Skips the UCD checks and the insert or update, so a missing folder never creates
                ' a row.
                Continue While
            End If


            'Contrôle si il y a des CIP/UCD désynchro
            dtPK = SQL_SelectParams("SELECT x_pk as id, if(LENGTH(x_ucd) > 7, left(right(x_ucd, 8), 7), x_ucd) AS ucd7, x_ucd  FROM f_ucd_cip  WHERE x_cip = @p0 AND x_index_dossier > 0", sCip)

            ' Nous utilisons les 7 chiffres de l'UCD apres les 5 premiers caracteres, sauf si l'UCD fournie est en 7 caracteres
            ' Dans le cas o' l'UCD est un DATAMATRIX
            sUCD13 = sUCD7

            ' A 13-character UCD keeps its full form in sUCD13 for the reference lookup. sUCD7
            ' becomes the seven characters after the first five, the same as the SQL expression
            ' left(right(x_ucd,8),7). Example: 3400912345678 becomes 1234567 on both sides.
            If Len(sUCD7) = 13 Then
                sUCD7 = sUCD7.Substring(5, 7)
            End If

            ' Every row for this CIP with a positive folder index whose 7-digit UCD differs from
            ' the file's is deleted, whatever that row's own index. The report goes to
            ' ErrorBuilder when the file's full UCD has a reference in f_ref_ucd, using only the
            ' first reference and its total stock. Otherwise it goes to WarningBuilder.
            For Each line In dtPK.Rows
                If line("ucd7") <> sUCD7 Then

                    dt = SQL_SelectParams("SELECT fr.x_ref, fr.x_desig FROM f_ref fr JOIN f_ref_ucd fru ON fru.x_ref = fr.x_ref WHERE fru.x_ucd = @p0", sUCD13)

                    If dt.Rows.Count > 0 Then
                        ' IFNULL turns the sum into 0 when the reference has no stock rows, so
                        ' Rows(0) is always present.
                        dtSumRefStock = SQL_SelectParams("SELECT IFNULL(SUM(x_qte), 0) AS total FROM f_stock WHERE x_ref = @p0", dt.Rows(0)("x_ref"))

                        ErrorBuilder.Append(String.Format("CIP: {0} UCD: {1} -> Trouvé {2} ({3}) PK: {4} [{5}]<{6}>(qté: {7}) {8}", MyDataLine(1), sUCD7, line("ucd7"), line("x_ucd"), line("id"), dt.Rows(0)("x_ref"), dt.Rows(0)("x_desig"), dtSumRefStock.Rows(0)("total"), vbCrLf))

                    Else
                        WarningBuilder.Append(String.Format("CIP: {0} UCD: {1} -> Trouvé {2} ({3}) PK: {4} {5}", MyDataLine(1), sUCD7, line("ucd7"), line("x_ucd"), line("id"), vbCrLf))
                    End If

                    ' Deleting by primary key removes only the mismatched row, not other rows that
                    ' share the CIP.
                    sQuery = String.Format("DELETE FROM f_ucd_cip WHERE x_pk={0}", line("id"))
                    AffectedLines = SQL_Delete(sQuery)
                    InfoSQL(sQuery, AffectedLines)

                    DeletedBuilder.Append(String.Format("Suppression CIP:{0} UCD:{1}({2}) Bon UCD: {3} {4}", MyDataLine(1), line("x_ucd"), line("ucd7"), sUCD7, vbCrLf))

                End If
            Next

            dtPK.Dispose()

            ' Vérifie si l'elément existe déjà en base pour choix INSERT/UPDATE
            dt = SQL_SelectParams("SELECT COUNT(*) AS nb FROM f_ucd_cip WHERE x_cip = @p0 AND x_index_dossier = @p1 AND x_ucd = @p2 AND x_index_dossier > 0", MyDataLine(1), CInt(MyDataLine(4)), MyDataLine(0))


            ' COUNT(*) always returns one row, so Rows(0) exists. A match needs the CIP, the
            ' folder index and the full UCD from the file.
            If dt.Rows(0)("nb") > 0 Then
                'UPDATE
                sQuery = String.Format("UPDATE f_ucd_cip SET x_qt_blister = {0}, x_qt_boite = {1}, x_qt_pass = {2}, x_update = now(), x_last_user= '{6}' WHERE x_ucd = '{3}' AND x_cip = '{4}' AND x_index_dossier = {5}", MyDataLine(2), MyDataLine(3), MyDataLine(5), MyDataLine(0), MyDataLine(1), MyDataLine(4), MySqlSynchroUser)

                ' Parameters bind by their position in the argument list, so @p6 is the seventh
                ' argument even though it appears before @p3 in the SQL text. Any change to the
                ' arguments must keep that numbering. Only the three quantities and the audit
                ' columns change.
                AffectedLines = SQL_ExecParams("UPDATE f_ucd_cip SET x_qt_blister = @p0, x_qt_boite = @p1, x_qt_pass = @p2, x_update = now(), x_last_user= @p6 WHERE x_ucd = @p3 AND x_cip = @p4 AND x_index_dossier = @p5", CInt(MyDataLine(2)), CInt(MyDataLine(3)), CInt(MyDataLine(5)), MyDataLine(0), MyDataLine(1), CInt(MyDataLine(4)), MySqlSynchroUser)
                InfoSQL(sQuery, AffectedLines)

            Else
                'INSERT

                sQuery = String.Format("INSERT INTO f_ucd_cip (x_ucd, x_cip, x_qt_blister, x_qt_boite, x_qt_pass, x_index_dossier, x_chrono, x_update, x_last_user) VALUES ('{0}','{1}',{2},{3},{4},{5},{6},{7},'{8}')", MyDataLine(0), MyDataLine(1), MyDataLine(2), MyDataLine(3), MyDataLine(5), MyDataLine(4), "now()", "now()", MySqlSynchroUser)
                ' x_chrono and x_update both take the server's now(), and each insert is also
                ' listed in the added report.
                AffectedLines = SQL_ExecParams("INSERT INTO f_ucd_cip (x_ucd, x_cip, x_qt_blister, x_qt_boite, x_qt_pass, x_index_dossier, x_chrono, x_update, x_last_user) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,now(),now(),@p6)", MyDataLine(0), MyDataLine(1), CInt(MyDataLine(2)), CInt(MyDataLine(3)), CInt(MyDataLine(5)), CInt(MyDataLine(4)), MySqlSynchroUser)

                InfoSQL(sQuery, AffectedLines)
                AddedBuilder.Append(String.Format("CIP: {0} UCD: {1} Index: {2} Qté Pass: {3} {4}", MyDataLine(1), MyDataLine(0), MyDataLine(4), MyDataLine(5), vbCrLf))
            End If

            dt.Dispose()
            ' FIN DE BOUCLE
        End While

        cReaderLine.Close()

        'VACUUM RAPIDE

        sQuery = "DELETE FROM f_ucd_cip WHERE length(x_cip) < 13 AND x_date_der_coupe = '0000-00-00 00:00:00'"
        ' Cleanup over the whole table after the loop. This first step drops rows whose CIP has
        ' fewer than 13 characters and whose x_date_der_coupe is still the zero date.
        AffectedLines = SQL_Delete(sQuery)
        InfoSQL(sQuery, AffectedLines)

        sQuery = "UPDATE f_ucd_cip SET x_index_dossier = '0' WHERE x_index_dossier = ''"
        ' Empty folder indexes become '0' before VersionZero runs, so CipInsertOrUpdate, which
        ' matches x_index_dossier = '0', sees those rows.
        AffectedLines = SQL_Update(sQuery)
        InfoSQL(sQuery, AffectedLines)

        sQuery = "DELETE FROM f_ucd_cip WHERE x_cip = ''"
        AffectedLines = SQL_Delete(sQuery)
        InfoSQL(sQuery, AffectedLines)

        sQuery = "DELETE FROM f_ucd_cip WHERE x_ucd = ''"
        AffectedLines = SQL_Delete(sQuery)
        InfoSQL(sQuery, AffectedLines)

        ' The same empty-key cleanup is applied to f_ref_ucd, for both its UCD and its reference
        ' column.
        sQuery = "DELETE FROM f_ref_ucd WHERE x_ucd = ''"
        AffectedLines = SQL_Delete(sQuery)
        InfoSQL(sQuery, AffectedLines)

        sQuery = "DELETE FROM f_ref_ucd WHERE x_ref = ''"
        AffectedLines = SQL_Delete(sQuery)
        InfoSQL(sQuery, AffectedLines)
        'FIN VACUUM RAPIDE

        'Controle si Version Zero activée
        If My.Settings.VersionZero Then
            Try
                ' Only ExportFileException, raised for a missing or unopenable export0.csv, is
                ' caught here and logged as info.
                VersionZero(p_FileProduitsUCD)
            Catch ex As ExportFileException
                Console.WriteLine(ex.Message)
                MyLog.FileInfo(ex.Message, "General")
            End Try
        Else
            MyLog.FileWarning("Version Zéro désactivée!", "General")
        End If

        ' Verifie qu'il y a des erreurs et integre dans le log
        If (WarningBuilder.Length > 0) Then
            Console.WriteLine("======== WARNING ===============")
            Console.WriteLine(WarningBuilder.ToString())
            MyLog.FileInfo("======== WARNING ===============", "CPTRENDU")
            MyLog.FileInfo(WarningBuilder.ToString(), "CPTRENDU")
            MonitType = "W"
            MonitText = WarningBuilder.ToString()

        End If

        ' This block runs after the warning block, so any ErrorBuilder content replaces the "W"
        ' status and text with "E".
        If (ErrorBuilder.Length > 0) Then
            Console.WriteLine("======== ERROR =================")
            Console.WriteLine(ErrorBuilder.ToString())
            MyLog.FileInfo("======== ERROR =================", "CPTRENDU")
            MyLog.FileInfo(ErrorBuilder.ToString(), "CPTRENDU")
            MonitType = "E"
            MonitText = ErrorBuilder.ToString()
        End If

        Console.WriteLine("================================")
        MyLog.FileInfo("================================", "CPTRENDU")

        ' Deletions and additions are only logged; they never reach the monitoring message.
        If (DeletedBuilder.Length > 0) Then
            MyLog.FileWarning("Ligne(s) UCD CIP supprimée(s) " & vbCrLf & DeletedBuilder.ToString(), "CPTRENDU")
        End If

        If (AddedBuilder.Length > 0) Then
            MyLog.FileInfo("Ligne(s) de CIP ajouté(s)" & vbCrLf & AddedBuilder.ToString(), "CPTRENDU")
        End If

        ' Envoie les mesages coté monitoring
        Try
            ' The message is the export file date, a line break, then the warning or error text.
            ' When Monit is Nothing the call throws, and that is only reported on the console.
            Monit.Send(MonitType, CipSourceLastModified & vbCrLf & MonitText)
        Catch ex As Exception
            Console.WriteLine("Erreur lors de l'appel du monitoring")
        End Try


        ' Enregistre la date derniere synchro sql
        StoreLastSynchroDate()

        ' Ferme la connexion SQL par prudence
        If gConn.State <> ConnectionState.Closed Then
            gConn.Close()
        End If
        MyLog.FileInfo("Fin de traitement SynchroCIP", "General")

        Try
            ' Saves My.Settings. A failure is only logged and does not undo the synchronisation
            ' already done.
            My.Settings.Save()
        Catch ex As Exception
            MyLog.FileInfo("Error to save settings", "General")
        End Try


    End Sub

    ''' <summary>
    ''' Loads version-zero rows from export0.csv, found in the same folder as the export file.
    ''' Unlike the main file, no header line is skipped and the columns are 0 UCD, 1 CIP, 2 blister,
    ''' 3 box, 4 pass quantity and 5 folder index. Lines with a single field are skipped. A missing
    ''' or unreadable file raises ExportFileException before any row changes.
    ''' </summary>
    Public Sub VersionZero(FolderExport As String)
        ' Recupere les versions zero du fichier
        Dim FichierVersionZero As String = Path.Combine(Path.GetDirectoryName(FolderExport), "export0.csv")

        If Not File.Exists(FichierVersionZero) Then
            Throw New ExportFileException("Fichier export 0 non trouvé dans le dossier")
        End If

        Dim reader As StreamReader
        Dim words() As String

        Try
            reader = New StreamReader(FichierVersionZero)
        Catch ex As DirectoryNotFoundException
            Throw New ExportFileException("Fichier export 0 non trouvé erreur dossier")
        Catch ex As IOException
            Throw New ExportFileException("Fichier export 0 non trouvé erreur IO")
        End Try

        While (reader.Peek() >= 0)
            words = reader.ReadLine().Split(";")

            If words.Length > 1 Then
                CipInsertOrUpdate(words(1), words(0), words(5), words(3), words(2), words(4))
            End If
        End While

        reader.Close()

    End Sub

    ''' <summary>
    ''' Keeps one version-zero row per CIP and UCD length. It looks for rows of this CIP with folder
    ''' index '0' whose UCD has the same length as Ucd, so 7- and 13-character UCDs are handled
    ''' apart. If none is found it inserts a full row. If the first row found has another UCD, only
    ''' its x_ucd is rewritten. An identical UCD leaves the row and its quantities unchanged.
    ''' Returns True whenever it completes.
    ''' </summary>
    Public Function CipInsertOrUpdate(Cip As String, Ucd As String, IndexDossier As Integer, QteBoite As Integer, QteBlister As Integer, QtePass As Integer) As Boolean

        Dim sQuery As String
        Dim dtPK As DataTable

        dtPK = SQL_SelectParams("SELECT x_pk AS id, x_ucd FROM f_ucd_cip WHERE x_cip = @p0 AND x_index_dossier = '0' AND length(x_ucd) = @p1", Cip, Ucd.Length)

        If dtPK.Rows.Count = 0 Then
            'cip et ucd non present on ajoute
            sQuery = "INSERT INTO f_ucd_cip (x_ucd, x_cip, x_qt_blister, x_qt_boite, x_qt_pass, x_index_dossier, x_chrono, x_update, x_last_user) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, now(), now(), @p6)"
            ' IndexDossier is passed as text, and the audit user is the same SYNCHROCIP used by
            ' the main loop's inserts.
            SQL_ExecParams(sQuery, Ucd, Cip, QteBlister, QteBoite, QtePass, IndexDossier.ToString(), "SYNCHROCIP")

        ElseIf dtPK.Rows(0)("x_ucd") <> Ucd Then
            'cip present mais ucd desynchro on update
            SQL_ExecParams("UPDATE f_ucd_cip SET x_ucd = @p0 WHERE x_pk=@p1;", Ucd, dtPK.Rows(0)("id"))
        End If

        dtPK.Dispose()

        Return True

    End Function

    ''' <summary>
    ''' Count -1 means no row count and -2 is a separate marker. The query and count are passed on
    ''' to the logger, which writes the marker.
    ''' </summary>
    Public Sub InfoSQL(Query As String, Optional Count As Int32 = -1)
        ' Depends on MyLog, which Main creates before anything else.
        MyLog.InfoSQL(Query, Count)

    End Sub

    ''' <summary>
    ''' Brings the schema up to what the loop writes: each missing column is added to f_ucd_cip or
    ''' f_ref, and each missing f_config row is inserted with its default. Every step checks before
    ''' it acts, so a second run changes nothing.
    ''' </summary>
    Public Sub DbUpdateDDL()

        ' Ajout colonne x_sachet_poudre dans la table f_ucd_cip
        If Not CheckColumns("x_sachet_poudre", "f_ucd_cip", My.Settings.Base) Then
            AlterDatabase("ALTER TABLE f_ucd_cip ADD COLUMN x_sachet_poudre tinyint DEFAULT '0';")
        End If

        ' Ajout colonne x_chrono dans la table f_ucd_cip
        If Not CheckColumns("x_chrono", "f_ucd_cip", My.Settings.Base) Then
            AlterDatabase("ALTER TABLE f_ucd_cip ADD COLUMN x_chrono datetime DEFAULT '0000-00-00 00:00:00';")
        End If

        ' Ajout colonne x_update dans la table f_ucd_cip
        If Not CheckColumns("x_update", "f_ucd_cip", My.Settings.Base) Then
            AlterDatabase("ALTER TABLE f_ucd_cip ADD COLUMN x_update datetime DEFAULT '0000-00-00 00:00:00';")
        End If

        ' Ajout colonne x_last_user dans la table f_ucd_cip
        If Not CheckColumns("x_last_user", "f_ucd_cip", My.Settings.Base) Then
            AlterDatabase("ALTER TABLE f_ucd_cip ADD COLUMN x_last_user varchar(35) DEFAULT '';")
        End If

        ' Stupefiant
        If Not CheckColumns("x_stup", "f_ref", My.Settings.Base) Then
            AlterDatabase("ALTER TABLE f_ref ADD COLUMN x_stup TINYINT(1) NOT NULL DEFAULT 0 COMMENT 'Le produit est un stupéfiant';")
        End If

        ' A risque
        If Not CheckColumns("x_risque", "f_ref", My.Settings.Base) Then
            AlterDatabase("ALTER TABLE f_ref ADD COLUMN x_risque TINYINT(1) NOT NULL DEFAULT 0 COMMENT 'Le produit est un medicament à risque';")
        End If

        ' T2A
        If Not CheckColumns("x_t2a", "f_ref", My.Settings.Base) Then
            AlterDatabase("ALTER TABLE f_ref ADD COLUMN x_t2a TINYINT(1) NOT NULL DEFAULT 0 COMMENT 'Le produit est un medicament T2A';")
        End If

        If SQL_Select("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_eco_monitoring_serveur';").Rows.Count = 0 Then
            Dim MyQuery = "INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_eco_monitoring_serveur','C','Serveur_1','Monitoring\\Nom du serveur','reg','K', 903);"
            SQL_Insert(MyQuery)
        End If

        ' Rows are matched on poste TOUS, key cfg and the property name. The UPDATE statements in
        ' StoreLastSynchroDate and StoreLastFileDate change a row only if it exists.
        If SQL_Select("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_synchrocip_date';").Rows.Count = 0 Then
            Dim MyQuery = "INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_synchrocip_date','C','0000-00-00 00:00:00','SynchroCIP\\Date dernière synchro','reg','K', 910);"
            SQL_Insert(MyQuery)
        End If

        If SQL_Select("SELECT x_pk FROM f_config WHERE x_poste = 'TOUS' AND x_cle = 'cfg' AND x_prop = 'k_synchrocip_fichier_date';").Rows.Count = 0 Then
            Dim MyQuery = "INSERT INTO f_config (x_poste, x_cle, x_prop, x_type, x_val, x_lib_tree, x_chp_type, x_chp_info, x_ordre) VALUES ('TOUS','cfg','k_synchrocip_fichier_date','C','0000-00-00 00:00:00','SynchroCIP\\Date fichier produit','reg','K', 911);"
            SQL_Insert(MyQuery)
        End If

    End Sub

    ''' <summary>
    ''' True when information_schema lists the column for that table in schema bdd; LIMIT 1 keeps
    ''' the result to zero or one row. The three names are put into the query text as given.
    ''' </summary>
    Public Function CheckColumns(colonne As String, tableName As String, bdd As String) As Boolean
        Dim dt As DataTable
        Dim Query As String
        Query = "SELECT 1 as nb FROM information_schema.columns WHERE COLUMN_NAME = '" & colonne & "' AND TABLE_NAME = '" & tableName & "' AND TABLE_SCHEMA = '" & bdd & "' LIMIT 1;"

        dt = SQL_Select(Query)

        Return dt.Rows.Count = 1

    End Function

    ''' <summary>
    ''' The DDL goes through SQL_Exec, so a failure surfaces as a DbException carrying the
    ''' statement.
    ''' </summary>
    Public Sub AlterDatabase(DDL As String)
        SQL_Exec(DDL)
    End Sub

    ''' <summary>
    ''' Writes the server's current time into k_synchrocip_date. Any exception is swallowed and
    ''' gives 0, and a missing row also gives 0.
    ''' </summary>
    Public Function StoreLastSynchroDate() As Int32
        Dim i As Int32

        Try
            i = SQL_Update("UPDATE f_config SET x_val = now() WHERE x_poste='TOUS' AND x_cle='cfg' AND x_prop='k_synchrocip_date';")
        Catch ex As Exception
            'Dans le cas d'une erreur on continue le tratment
            i = 0
        End Try


        Return i
    End Function

    ''' <summary>
    ''' Stores the export file's modification-time text in k_synchrocip_fichier_date. Returns the
    ''' affected-row count, or 0 when the update fails.
    ''' </summary>
    Public Function StoreLastFileDate(CurFileDate As String) As Int32
        Dim i As Int32

        Try
            i = SQL_Update($"UPDATE f_config SET x_val = '{CurFileDate}' WHERE x_poste='TOUS' AND x_cle='cfg' AND x_prop='k_synchrocip_fichier_date';")
        Catch ex As Exception
            'Dans le cas d'une erreur on continue le tratment
            i = 0
        End Try


        Return i
    End Function

    ''' <summary>
    ''' Runs a statement on gConn and returns True once it completes. A MySqlException is rethrown
    ''' as DbException with the query text and the original exception, so callers never see False.
    ''' </summary>
    Public Function SQL_Exec(Query As String) As Boolean

        Dim cmd As New MySqlCommand
        Try
            cmd.Connection = gConn
            cmd.CommandText = Query
            cmd.ExecuteNonQuery()

        Catch ex As MySqlException
            Throw New DbException("Erreur execution SQL" & vbCrLf & Query, ex)
    End Try

        Return True

    End Function

    ''' <summary>
    ''' Runs a query on gConn and loads its result into a new DataTable. A MySqlException becomes a
    ''' DbException with the query text.
    ''' </summary>
    Public Function SQL_Select(Query As String) As DataTable

        Dim cmd As New MySqlCommand
        Dim dr As MySqlDataReader
        Dim dt As New DataTable

        Try
            cmd.Connection = gConn
            cmd.CommandText = Query
            dr = cmd.ExecuteReader
            dt.Load(dr)
        Catch ex As MySqlException
            Throw New DbException("Erreur Selection SQL" & vbCrLf & Query, ex)
    End Try
        Return dt

    End Function

    Public Function SQL_SelectParams(Query As String, ParamArray Params() As Object) As DataTable

        Dim cmd As New MySqlCommand
        Dim dt As New DataTable

        Try
            cmd.Connection = gConn
            cmd.CommandText = Query
            For i As Integer = 0 To Params.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, Params(i))
            Next
            dt.Load(cmd.ExecuteReader)
        Catch ex As MySqlException
            Throw New DbException("Erreur Selection SQL" & vbCrLf & Query, ex)
        End Try
        Return dt

    End Function

    Friend Function SQL_ExecParams(Query As String, ParamArray Params() As Object) As Int32

        Dim cmd As New MySqlCommand With {
            .Connection = gConn,
            .CommandText = Query
        }
        For i As Integer = 0 To Params.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, Params(i))
        Next
        Dim ReturnedCount As Int32 = cmd.ExecuteNonQuery
        cmd.Dispose()

        Return ReturnedCount

    End Function

    ''' <summary>
    ''' Returns the affected-row count and also writes it to RowCount when the caller passes a
    ''' variable.
    ''' </summary>
    Public Function SQL_Insert(Query As String, Optional ByRef RowCount As Int32 = 0) As Int32

        Dim cmd As New MySqlCommand
        Try
            cmd.Connection = gConn
            cmd.CommandText = Query
            RowCount = cmd.ExecuteNonQuery
        Catch ex As MySqlException
            Throw New DbException("Erreur insertion SQL" & vbCrLf & Query, ex)
    End Try

        cmd.Dispose()

        Return RowCount

    End Function

    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery, which is 0 when no row matched, for
    ''' example when an f_config row is missing.
    ''' </summary>
    Public Function SQL_Update(Query As String) As Int32

        Dim cmd As New MySqlCommand With {
            .Connection = gConn,
            .CommandText = Query
        }
        Dim ReturnedCount As Int32 = cmd.ExecuteNonQuery
        cmd.Dispose()

        Return ReturnedCount

    End Function

    ''' <summary>
    ''' Returns the number of deleted rows. Like SQL_Update, it does not wrap a MySqlException.
    ''' </summary>
    Public Function SQL_Delete(Query As String) As Int32

        Dim cmd As New MySqlCommand With {
            .Connection = gConn,
            .CommandText = Query
        }

        Return cmd.ExecuteNonQuery

    End Function

End Module
