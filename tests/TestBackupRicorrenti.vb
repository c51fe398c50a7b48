Imports System.Threading

''' <summary>Tab Backup ricorrenti (M15) e modalita' servizio (ServizioBackup sotto mono-service).</summary>
Public Class TestBackupRicorrenti

    ''' <summary>
    ''' Per-test root holding the projects, temp and NAS folders configured in the constructor.
    ''' </summary>
    Private ReadOnly radice As String

    ''' <summary>
    ''' The NAS folder is only configured, not created, and the nightly backup stays disabled unless
    ''' a test turns it on.
    ''' </summary>
    Public Sub New()
        PreparaDatabase()
        M00_Avvio.Inizializza()
        radice = NuovaCartella()
        M00_Avvio.CartellaProgetti = Path.Combine(radice, "progetti")
        M00_Avvio.CartellaTemporaneaLocale = Path.Combine(radice, "temp")
        M00_Avvio.CartellaNasBackup = Path.Combine(radice, "nas")
        M00_Avvio.SplitVolumi = ""
        M00_Avvio.PasswordArchivio = ""
        M00_Avvio.MinimizzaInTray = False
        M00_Avvio.AbilitaBackupNotturno = False
    End Sub

    ''' <summary>
    ''' Returns an empty array when the NAS folder does not exist yet; otherwise it collects .7z
    ''' files at any depth.
    ''' </summary>
    Private Function ArchiviNas() As String()
        If Not Directory.Exists(M00_Avvio.CartellaNasBackup) Then Return {}
        Return Directory.GetFiles(M00_Avvio.CartellaNasBackup, "*.7z", SearchOption.AllDirectories)
    End Function

    <Fact>
    Public Async Function CicloNotturno_BackupIncrementaleSuNasConStatoPerZona() As Task
        Dim zona = CreaZona(M00_Avvio.CartellaProgetti, "111/222/333")

        Dim primo = Await M15_BackupRicorrente.EseguiCicloNotturno(Nothing)
        Assert.True(primo.Successo, primo.Messaggio)
        Assert.Equal(1, primo.BackupRiusciti)
        Dim archivio = ArchiviNas().Single()
        ' The archive is named after the zone plus an 8-digit and a 6-digit stamp, and it sits in
        ' the zone's parent path under the NAS (111/222).
        Assert.Matches("^333_\d{8}_\d{6}\.7z$", Path.GetFileName(archivio))
        Assert.Equal(Path.Combine(M00_Avvio.CartellaNasBackup, "111", "222"), Path.GetDirectoryName(archivio))
        Assert.Contains("Path = 111/222/333/pezzo.txt", ElencoArchivio(archivio))
        Dim stato = (Await M08_DatabaseZone.LeggiBackupRicorrenteUtente(M00_Avvio.NomePcEffettivo)).Single()
        Assert.Equal("111/222/333", stato.PercorsoRelativo)
        Assert.Equal(archivio, stato.ArchivioDestinazione)
        ' The stored workzone date equals the last write time of workzone.ini, compared to the
        ' second.
        Assert.Equal(File.GetLastWriteTime(Path.Combine(zona, "workzone.ini")).ToString("s"), stato.WorkzoneDataBackup.ToString("s"))

        ' With workzone.ini unchanged, the second cycle finds nothing to back up and adds no
        ' archive.
        Dim secondo = Await M15_BackupRicorrente.EseguiCicloNotturno(Nothing)
        Assert.Equal(0, secondo.ZoneDaBackuppare)
        Assert.Single(ArchiviNas())

        ' Moving workzone.ini's write time forward makes the zone due again. The stamp in the
        ' names goes down to the second, and the pause keeps the third archive from taking the
        ' first one's name.
        File.SetLastWriteTime(Path.Combine(zona, "workzone.ini"), Date.Now.AddMinutes(5))
        Thread.Sleep(1100)
        Dim terzo = Await M15_BackupRicorrente.EseguiCicloNotturno(Nothing)
        Assert.Equal(1, terzo.BackupRiusciti)
        Assert.Equal(2, ArchiviNas().Length)
        ' Each cycle writes one "ok" row, including the one that had nothing to back up, so there
        ' are 3.
        Assert.Equal(3L, CLng(Scalare("SELECT COUNT(*) FROM log_scansione WHERE tipo = 'backup_ricorrente_notturno' AND esito = 'ok'")))
    End Function

    <Fact>
    Public Async Function CicloNotturno_ZonaConFileInLockSaltataETentativiContati() As Task
        Dim zona = CreaZona(M00_Avvio.CartellaProgetti, "500/ZonaAperta")
        ' FileShare.None holds an exclusive lock for both cycles, so the zone is skipped each time
        ' and its failure counter reaches 2.
        Using New FileStream(Path.Combine(zona, "pezzo.txt"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Dim esito = Await M15_BackupRicorrente.EseguiCicloNotturno(Nothing)
            Assert.Equal(1, esito.ZoneSaltatePerLock)
            esito = Await M15_BackupRicorrente.EseguiCicloNotturno(Nothing)
            Assert.Equal(1, esito.ZoneSaltatePerLock)
        End Using
        Assert.Empty(ArchiviNas())
        Dim stato = (Await M08_DatabaseZone.LeggiBackupRicorrenteUtente(M00_Avvio.NomePcEffettivo)).Single()
        Assert.Equal(2, stato.TentativiFalliti)
        Assert.StartsWith("File in lock: ", stato.UltimoMessaggio)
        ' Date.MinValue shows that the zone has never been backed up.
        Assert.Equal(Date.MinValue, stato.WorkzoneDataBackup)
    End Function

    <Fact>
    Public Async Function CicloNotturno_ConfigurazioneMancanteTerminaConIlSuoMessaggio() As Task
        ' The constructor never creates CartellaProgetti, so the first check fails on it.
        Assert.StartsWith("CartellaProgetti non valida: ", (Await M15_BackupRicorrente.EseguiCicloNotturno(Nothing)).Messaggio)

        Directory.CreateDirectory(M00_Avvio.CartellaProgetti)
        Dim nas = M00_Avvio.CartellaNasBackup
        M00_Avvio.CartellaNasBackup = ""
        Assert.Equal("Cartella NAS di backup non configurata.", (Await M15_BackupRicorrente.EseguiCicloNotturno(Nothing)).Messaggio)
        ' Each of the two configuration failures writes one "errore" row.
        Assert.Equal(2L, CLng(Scalare("SELECT COUNT(*) FROM log_scansione WHERE esito = 'errore'")))
        M00_Avvio.CartellaNasBackup = nas

        Dim password = M00_Avvio.MySqlPasswordCifrata
        M00_Avvio.MySqlPasswordCifrata = ""
        ' Without MySQL, the cycle stops before logging, so the total row count stays at 2.
        Assert.Equal("MySQL non configurato: impossibile tenere stato backup.", (Await M15_BackupRicorrente.EseguiCicloNotturno(Nothing)).Messaggio)
        M00_Avvio.MySqlPasswordCifrata = password
        Assert.Equal(2L, CLng(Scalare("SELECT COUNT(*) FROM log_scansione")))
    End Function

    <Fact>
    Public Sub GrigliaESalvataggio_RigheDiQuestoPcEImpostazioniNotturneSulDb()
        ' One row for this PC and one for another PC; the grid must show only this PC's row.
        Comando("INSERT INTO backup_ricorrente_zone (nome_pc, commessa, percorso_relativo, nome_zona, tentativi_falliti, ultimo_messaggio) " &
                "VALUES (@p0, '111', '111/222', '222', 0, 'OK'), ('ALTRO-PC', '999', '999/Z', 'Z', 0, 'OK')", M00_Avvio.NomePcEffettivo)

        ConForm(Function() New FormPrincipale(),
            Async Function(f)
                Await AttendiFinche(Function() f.lblStatoBackupRicorrente.Text.StartsWith("Caricate"))
                Assert.Equal(1, f.grigliaBackupRicorrente.Rows.Count)
                Assert.Equal("111/222", f.grigliaBackupRicorrente.Rows(0).Cells(f.colBrPercorso.Index).Value)

                ' Percorso di btnSalvaConfigBackupRicorrente (che chiude con un MessageBox).
                Dim prima = M01_Configurazione.ProduciSnapshotConfigurazione()
                f.chkAbilitaBackupNotturno.Checked = True
                f.dtpOrarioBackup.Value = Date.Today.AddHours(3).AddMinutes(45)
                f.txtCartellaNasBackup.Text = "/mnt/nas/backup"
                Chiama(GetType(FormPrincipale), f, "AggiornaConfigurazioneDaUi")
                Dim dopo = M01_Configurazione.ProduciSnapshotConfigurazione()
                Await M01_Configurazione.SalvaConfigurazioneSuDb()
                Await M01_Configurazione.LoggaDifferenzeConfigurazione(prima, dopo)
                Assert.Equal("AbilitaBackupNotturno,CartellaNasBackup,OrarioBackupNotturno",
                             CStr(Scalare("SELECT GROUP_CONCAT(chiave_modificata ORDER BY chiave_modificata) FROM log_configurazione")))
            End Function)

        ' The database stores the switch as "true" and the time as "HH:mm".
        Dim cfg = M08_DatabaseZone.LeggiTuttaConfigurazione(M00_Avvio.NomePcEffettivo).GetAwaiter().GetResult()
        Assert.Equal("true", cfg("AbilitaBackupNotturno"))
        Assert.Equal("03:45", cfg("OrarioBackupNotturno"))
        Assert.Equal("/mnt/nas/backup", cfg("CartellaNasBackup"))
    End Sub

    <Fact>
    Public Sub Servizio_SottoMonoServiceEsegueIlBackupAllOrarioEFermaConSigterm()
        ' Copia del programma con la sua configurazione.xml verso il database dei test.
        Dim programma = Path.Combine(radice, "programma")
        ' Build output of the program, four directories above the test output, copied whole with
        ' cp -r.
        Dim origine = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48"))
        Process.Start("cp", "-r """ & origine & """ """ & programma & """").WaitForExit()
        ' La copia parte senza i log di un servizio avviato prima dalla cartella del programma.
        For Each logVecchio In Directory.GetFiles(programma, "servizio_*.log")
            File.Delete(logVecchio)
        Next
        ' This configurazione.xml points the copied program at the test database.
        M01_Configurazione.SalvaSuXml(Path.Combine(programma, "configurazione.xml"))
        CreaZona(M00_Avvio.CartellaProgetti, "700/ZonaNotte")
        M00_Avvio.AbilitaBackupNotturno = True
        ' Setting the time to the current minute makes the cycle due as soon as the service reads
        ' the configuration.
        M00_Avvio.OrarioBackupNotturno = Date.Now.ToString("HH:mm")
        M01_Configurazione.SalvaConfigurazioneSuDb().GetAwaiter().GetResult()

        ' Il primo minuto la tabella della configurazione non si legge: il servizio lo scrive nel log.
        Comando("RENAME TABLE configurazione_app TO configurazione_app_ferma")
        Dim blocco = Path.Combine(radice, "servizio.lock")
        ' -l names the lock file in which mono-service writes the daemon's PID, -d sets the
        ' program folder, and --servizio is passed to the program. MONO_IOMAP=all is set in its
        ' environment.
        Dim psi As New ProcessStartInfo("mono-service", "-l:""" & blocco & """ -d:""" & programma & """ GestoreCommesse.exe --servizio") With {
            .UseShellExecute = False, .WorkingDirectory = programma}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using host = Process.Start(psi)
            Try
                ' The launching process is given at most 10 seconds; the daemon is then tracked
                ' only through the PID in the lock file.
                host.WaitForExit(10000)
                Dim logServizio = Path.Combine(programma, "servizio_" & Date.Now.ToString("yyyyMMdd") & ".log")
                ' One 240-second limit covers both waiting loops.
                Dim limite = Date.Now.AddSeconds(240)
                While Not (File.Exists(logServizio) AndAlso File.ReadAllText(logServizio).Contains("Configurazione non letta dal database"))
                    Assert.True(Date.Now < limite, "Il servizio non ha scritto nel log la configurazione non letta")
                    Thread.Sleep(2000)
                End While
                ' With the table back, each pass also rewrites the time to the current minute, so
                ' a minute boundary cannot make the service miss the cycle.
                Comando("RENAME TABLE configurazione_app_ferma TO configurazione_app")
                ' Il servizio rilegge la configurazione a ogni minuto: l'orario segue l'ora corrente.
                While Not (File.Exists(logServizio) AndAlso File.ReadAllText(logServizio).Contains("Ciclo notturno: "))
                    Assert.True(Date.Now < limite, "Il servizio non ha eseguito il ciclo notturno")
                    Comando("UPDATE configurazione_app SET valore = @p0 WHERE chiave = 'OrarioBackupNotturno'", Date.Now.ToString("HH:mm"))
                    Thread.Sleep(2000)
                End While
                ' The log must report one successful backup, and exactly one archive must reach
                ' the NAS.
                Assert.Contains("1 OK", File.ReadAllText(logServizio))
                Assert.Single(ArchiviNas())

                ' SIGTERM goes to the PID read from the lock file, and the process list is polled
                ' for up to 20 seconds until that PID is gone.
                Dim pid = CInt(File.ReadAllText(blocco).Trim())
                Process.Start("kill", "-TERM " & pid.ToString()).WaitForExit()
                Dim limiteStop = Date.Now.AddSeconds(20)
                While Date.Now < limiteStop AndAlso Process.GetProcesses().Any(Function(p) p.Id = pid)
                    Thread.Sleep(200)
                End While
                Assert.False(Process.GetProcesses().Any(Function(p) p.Id = pid), "Il servizio non si e' fermato con SIGTERM")
            Finally
                ' Anche dopo un assert fallito non resta vivo il mono-service avviato qui.
                If File.Exists(blocco) Then Process.Start("kill", "-KILL " & File.ReadAllText(blocco).Trim()).WaitForExit()
            End Try
        End Using
    End Sub

End Class
