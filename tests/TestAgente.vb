''' <summary>Agente di pulizia (M12) e modalita' agente (FormAgente).</summary>
Public Class TestAgente

    ''' <summary>
    ''' Per-test root folder from NuovaCartella; the zone folders and the log folder that
    ''' EseguiCiclo writes its report into both live under it.
    ''' </summary>
    Private ReadOnly radice As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a prepared database.
    ''' Inizializza runs before the assignments, so the values set here win over whatever it loads.
    ''' With GiorniMaxAgentePulizia at 2, a row inserted 5 days ago counts as expired and rows
    ''' inserted now do not.
    ''' </summary>
    Public Sub New()
        PreparaDatabase()
        M00_Avvio.Inizializza()
        radice = NuovaCartella()
        M00_Avvio.NomeUtente = "mario"
        M00_Avvio.CartellaLog = Path.Combine(radice, "log")
        M00_Avvio.GiorniMaxAgentePulizia = 2
    End Sub

    ''' <summary>
    ''' Inserts one zone_superstiti row for the user set in the constructor. The zone's absolute
    ''' path is radice/100/ZonaA, relativo is the file path inside that zone, and inseritoIl sets
    ''' the age that the expiry check measures.
    ''' </summary>
    Private Sub InserisciSuperstite(relativo As String, inseritoIl As Date)
        Comando("INSERT INTO zone_superstiti (nome_utente, commessa, nome_zona, percorso_assoluto, file_superstite, inserito_il) " &
                "VALUES ('mario', '100', 'ZonaA', @p0, @p1, @p2)", Path.Combine(radice, "100", "ZonaA"), relativo, inseritoIl)
    End Sub

    <Fact>
    Public Async Function CicloPulizia_CancellaIRimastiETieneQuelliBloccatiConReportScaduti() As Task
        Dim zona = Path.Combine(radice, "100", "ZonaA")
        Directory.CreateDirectory(Path.Combine(zona, "sotto"))
        File.WriteAllText(Path.Combine(zona, "sotto", "rimasto.nc"), "x")
        File.WriteAllText(Path.Combine(zona, "bloccato.nc"), "x")
        ' Three leftover rows: a real file inside a sub-folder, a file that does not exist on
        ' disk, and the locked file dated 5 days back, older than the 2-day limit.
        InserisciSuperstite("sotto/rimasto.nc", Date.Now)
        InserisciSuperstite("gia_sparito.nc", Date.Now)
        InserisciSuperstite("bloccato.nc", Date.Now.AddDays(-5))

        ' Un file che non si puo' cancellare: attributo immutabile (i test girano da root).
        Dim bloccato = """" & Path.Combine(zona, "bloccato.nc") & """"
        ' The +i attribute makes the file impossible to delete. The Finally block removes the
        ' attribute even if EseguiCiclo throws, so the test folder can still be deleted
        ' afterwards.
        Process.Start("chattr", "+i " & bloccato).WaitForExit()
        Dim esito As M12_AgentePulizia.EsitoCicloAgente
        Try
            esito = Await M12_AgentePulizia.EseguiCiclo(Nothing)
        Finally
            Process.Start("chattr", "-i " & bloccato).WaitForExit()
        End Try

        Assert.True(esito.Successo)
        ' All 3 rows are read. FileCancellati is 2 although only one file is actually deleted, so
        ' a file already missing from disk counts as deleted. The locked file is the only one
        ' still blocked and the only expired one, which gives the single report entry.
        Assert.Equal(3, esito.SuperstitiTrovati)
        Assert.Equal(2, esito.FileCancellati)
        Assert.Equal(1, esito.FileAncoraBloccati)
        Assert.Equal(1, esito.ReportScaduti)
        Assert.False(File.Exists(Path.Combine(zona, "sotto", "rimasto.nc")))
        ' Once its only file is gone, the emptied sub-folder is removed too.
        Assert.False(Directory.Exists(Path.Combine(zona, "sotto")))
        Assert.True(File.Exists(Path.Combine(zona, "bloccato.nc")))
        ' Only the locked file's row is left, and its attempt counter has gone up to 1.
        Assert.Equal("bloccato.nc|1", CStr(Scalare("SELECT GROUP_CONCAT(CONCAT(file_superstite, '|', numero_tentativi)) FROM zone_superstiti")))
        ' Single() also proves that the cycle wrote exactly one expiry report.
        Dim report = Directory.GetFiles(M00_Avvio.CartellaLog, "AgentePulizia_FileScaduti_*.txt").Single()
        Assert.Contains(Path.Combine(zona, "bloccato.nc"), File.ReadAllText(report))
    End Function

    <Fact>
    Public Async Function CicloPulizia_SenzaNomeUtenteNonToccaNulla() As Task
        Dim zona = Path.Combine(radice, "100", "ZonaA")
        Directory.CreateDirectory(zona)
        File.WriteAllText(Path.Combine(zona, "rimasto.nc"), "x")
        InserisciSuperstite("rimasto.nc", Date.Now)
        ' NomeUtente is cleared only after the row exists, so the asserts show that the cycle
        ' leaves both the file and the row untouched.
        M00_Avvio.NomeUtente = ""

        Dim esito = Await M12_AgentePulizia.EseguiCiclo(Nothing)

        Assert.False(esito.Successo)
        Assert.Equal("NomeUtente non configurato.", esito.Messaggio)
        Assert.True(File.Exists(Path.Combine(zona, "rimasto.nc")))
        Assert.Equal(1L, CLng(Scalare("SELECT COUNT(*) FROM zone_superstiti")))
    End Function

    <Fact>
    Public Sub FormAgente_PerPostazioneRegistrataScansionaEPulisceEMostraIRisultati()
        CreaZona(radice, "100/Tav/ZonaA")
        ' Registers this PC under the user with radice as its root. NomeUtente is emptied so the
        ' form has to take the user from this postazioni row.
        Comando("INSERT INTO postazioni VALUES (@p0, 'mario', @p1, NOW())", M00_Avvio.NomePcEffettivo, radice)
        M00_Avvio.NomeUtente = ""

        ConForm(Function() New FormAgente(),
            Async Function(f)
                ' Waits for the cleanup line; the asserts after it check that the registration
                ' line and the zone-index line are also in the log.
                Await AttendiFinche(Function() f.txtLogAgente.Text.Contains("Pulizia"))
                Assert.Contains("registrata come ""mario""", f.txtLogAgente.Text)
                Assert.Contains("Indice zone: Scansione completata.", f.txtLogAgente.Text)
                Assert.Contains("Pulizia: Nessun file superstite da gestire.", f.txtLogAgente.Text)
            End Function)

        ' Checked after the form has closed: the scan stored the zone with its relative path, and
        ' the "Tav" segment between the commessa and the zone as sotto_cartelle.
        Assert.Equal("mario|100/Tav/ZonaA|Tav", CStr(Scalare("SELECT CONCAT(nome_utente, '|', percorso_relativo, '|', sotto_cartelle) FROM zone_index")))
    End Sub

    <Fact>
    Public Sub FormAgente_SenzaPasswordMySqlNonFaNulla()
        ' An empty encrypted password counts as MySQL not configured. The form then only logs this
        ' and never enables the cleanup timer, which is checked after a 300 ms wait.
        M00_Avvio.MySqlPasswordCifrata = ""
        ConForm(Function() New FormAgente(),
            Async Function(f)
                Await Task.Delay(300)
                Assert.Contains("MySQL non configurato", f.txtLogAgente.Text)
                Assert.False(f.timerPulizia.Enabled)
            End Function)
    End Sub

End Class
