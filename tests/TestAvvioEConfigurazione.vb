Imports MySqlConnector

''' <summary>Avvio (M00, M17) e tab Configurazione: salva, test connessione, inizializza DB, verifica.</summary>
Public Class TestAvvioEConfigurazione

    <Fact>
    Public Sub Avvio_InizializzaLeggeXmlDiSalvaSuXmlEClampaFuoriRange()
        ' The temporary folder does not exist yet; Inizializza is expected to create it.
        Dim temp = Path.Combine(NuovaCartella(), "temporanea")
        M00_Avvio.MySqlHost = "server-db.test"
        ' Port 0 is out of range and goes into the XML file as it is, so the 3306 asserted later
        ' comes from Inizializza's range check.
        M00_Avvio.MySqlPort = 0
        M00_Avvio.MySqlUtente = "utente_xml"
        M00_Avvio.MySqlPasswordCifrata = M07_Cifratura.Cifra("segreta-xml")
        ' The XML is written next to the test binaries, where Inizializza reads it. The Finally
        ' block deletes it so that later tests do not load these values.
        M01_Configurazione.SalvaSuXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "configurazione.xml"))
        Try
            ' Every value is changed after the save, so the asserts show the host, user and
            ' password really come back from the XML. The out-of-range values here should be
            ' clamped: 15 attempts become 10, level 12 becomes 9, and the unknown algorithm
            ' becomes LZMA2.
            M00_Avvio.MySqlHost = "altro"
            M00_Avvio.MySqlUtente = "altro"
            M00_Avvio.MySqlPasswordCifrata = ""
            M00_Avvio.TentativiSuErrore = 15
            M00_Avvio.LivelloCompressione = 12
            M00_Avvio.AlgoritmoCompressione = "Sconosciuto"
            M00_Avvio.CartellaTemporaneaLocale = temp

            ' An empty string returned by Inizializza means no startup error.
            Assert.Equal("", M00_Avvio.Inizializza())

            Assert.Equal("server-db.test", M00_Avvio.MySqlHost)
            Assert.Equal("utente_xml", M00_Avvio.MySqlUtente)
            Assert.Equal("segreta-xml", M07_Cifratura.Decifra(M00_Avvio.MySqlPasswordCifrata))
            ' La password nel file non si decifra con una chiave tutta a zeri.
            Dim dati = Convert.FromBase64String(M00_Avvio.MySqlPasswordCifrata)
            Using aes = Security.Cryptography.Aes.Create()
                ' The blob is split the way the test reads it: the first 16 bytes serve as the IV
                ' and the remainder is the ciphertext.
                Dim decifratore = aes.CreateDecryptor(New Byte(31) {}, dati.Take(16).ToArray())
                Dim chiaro = ""
                ' A key that does not match usually fails the padding check and throws. The
                ' exception is swallowed and leaves chiaro empty, so the NotEqual assert covers
                ' both outcomes.
                Try
                    chiaro = Text.Encoding.UTF8.GetString(decifratore.TransformFinalBlock(dati, 16, dati.Length - 16))
                Catch ex As Security.Cryptography.CryptographicException
                End Try
                Assert.NotEqual("segreta-xml", chiaro)
            End Using
            Assert.Equal(3306, M00_Avvio.MySqlPort)
            Assert.Equal(10, M00_Avvio.TentativiSuErrore)
            Assert.Equal(9, M00_Avvio.LivelloCompressione)
            Assert.Equal("LZMA2", M00_Avvio.AlgoritmoCompressione)
            Assert.True(Directory.Exists(temp))
            ' Inizializza also resolves Percorso7zip to a file that exists.
            Assert.True(File.Exists(M00_Avvio.Percorso7zip))
        Finally
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "configurazione.xml"))
        End Try
    End Sub

    <Fact>
    Public Sub Avvio_EstraiBundleScriveRisorseConMarkerELaSecondaVoltaNonEstrae()
        Dim risorse = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Risorse")
        ' Deleting Risorse first forces a full extraction on the first call.
        If Directory.Exists(risorse) Then Directory.Delete(risorse, True)

        ' True means files were extracted. The marker written with them then makes the next call,
        ' at the same version, return False without extracting.
        Assert.True(M17_BundleEstrazione.EstraiBundle())
        Assert.Contains("window.applicazione", File.ReadAllText(Path.Combine(risorse, "index.html")))
        Assert.Equal("20260520.1551", File.ReadAllText(Path.Combine(risorse, ".bundle-version")))

        Assert.False(M17_BundleEstrazione.EstraiBundle())

        ' Aggiornamento da una versione vecchia con index.html non scrivibile (chattr +i, da root):
        ' il marker non passa alla nuova versione, cosi' l'avvio dopo riprova.
        Dim marker = Path.Combine(risorse, ".bundle-version")
        Dim indice = Path.Combine(risorse, "index.html")
        ' An older version in the marker forces a new extraction, while the immutable index.html
        ' makes that extraction fail partway.
        File.WriteAllText(marker, "20250101.0000")
        Process.Start("chattr", "+i """ & indice & """").WaitForExit()
        Try
            ' The call still returns True because it attempted the extraction.
            Assert.True(M17_BundleEstrazione.EstraiBundle())
        Finally
            Process.Start("chattr", "-i """ & indice & """").WaitForExit()
        End Try
        ' The marker may be missing or may still hold the old value; either way it must not claim
        ' the current version.
        Assert.NotEqual("20260520.1551", If(File.Exists(marker), File.ReadAllText(marker), ""))
        ' With index.html writable again, the retry completes and the marker finally records the
        ' current version.
        Assert.True(M17_BundleEstrazione.EstraiBundle())
        Assert.Equal("20260520.1551", File.ReadAllText(marker))
    End Sub

    <Fact>
    Public Async Function SalvaConfigurazione_RoundTripSuDbELogSoloDelleChiaviCambiate() As Task
        PreparaDatabase()
        M00_Avvio.CartellaProgetti = "/dati/progetti"
        M00_Avvio.SplitVolumi = "100m"
        M00_Avvio.SolidMode = True
        M00_Avvio.PasswordArchivio = ""
        ' The snapshot is taken before TentativiSuErrore and PasswordArchivio change, so exactly
        ' those two keys differ from the later one.
        Dim prima = M01_Configurazione.ProduciSnapshotConfigurazione()
        M00_Avvio.TentativiSuErrore = 3
        M00_Avvio.PasswordArchivio = "segreta"
        Await M01_Configurazione.SalvaConfigurazioneSuDb()
        Dim dopo = M01_Configurazione.ProduciSnapshotConfigurazione()

        ' The in-memory values are cleared so that the asserts after the load prove they came back
        ' from the database.
        M00_Avvio.CartellaProgetti = "" : M00_Avvio.SplitVolumi = "" : M00_Avvio.SolidMode = False : M00_Avvio.TentativiSuErrore = 1
        Assert.True(Await M01_Configurazione.CaricaConfigurazioneDaDb())
        Assert.Equal("/dati/progetti", M00_Avvio.CartellaProgetti)
        Assert.Equal("100m", M00_Avvio.SplitVolumi)
        Assert.True(M00_Avvio.SolidMode)
        Assert.Equal(3, M00_Avvio.TentativiSuErrore)

        ' Returns the number of changed keys and writes one log_configurazione row for each. The
        ' archive password is logged masked: an empty value appears as "(vuoto)" and a set one as
        ' "(***)".
        Assert.Equal(2, Await M01_Configurazione.LoggaDifferenzeConfigurazione(prima, dopo))
        Assert.Equal(2L, CLng(Scalare("SELECT COUNT(*) FROM log_configurazione")))
        Assert.Equal("(vuoto) -> (***)", CStr(Scalare("SELECT CONCAT(valore_precedente, ' -> ', valore_nuovo) FROM log_configurazione WHERE chiave_modificata = 'PasswordArchivio'")))
        Assert.Equal("3", CStr(Scalare("SELECT valore_nuovo FROM log_configurazione WHERE chiave_modificata = 'TentativiSuErrore'")))
    End Function

    <Fact>
    Public Async Function TestConnessione_PasswordGiustaEPasswordErrataConSuggerimento() As Task
        ' Without the schema, the connection test needs only valid credentials, not tables.
        PreparaDatabase(creaSchema:=False)
        Dim ok = Await M08_DatabaseZone.TestaConnessione()
        Assert.True(ok.Successo, ok.Messaggio)
        Assert.StartsWith("Connessione OK", ok.Messaggio)

        M00_Avvio.MySqlPasswordCifrata = M07_Cifratura.Cifra("sbagliata")
        Dim ko = Await M08_DatabaseZone.TestaConnessione()
        Assert.False(ko.Successo)
        ' The server's error text for the wrong password is mapped to a hint that mentions wrong
        ' credentials.
        Assert.Contains("credenziali errate", M08_DatabaseZone.SuggerimentoErroreMySql(ko.Messaggio))
    End Function

    <Fact>
    Public Async Function InizializzaDatabase_CreaSchemaEDopoRicreaLaTabellaConTipoErrato() As Task
        PreparaDatabase(creaSchema:=False)
        Dim vuoto = Await M08_DatabaseZone.VerificaSchemaTabelle()
        ' On an empty database, each of the 9 expected tables is reported missing.
        Assert.Equal(9, vuoto.Discrepanze.Where(Function(d) d.Tipo = "tabella_mancante").Count())

        Await M08_DatabaseZone.AssicuraSchema()
        Assert.False((Await M08_DatabaseZone.VerificaSchemaTabelle()).HaProblemi)

        ' Changing esito to INT makes the check list only log_backup for re-creation, and the
        ' first discrepancy names the wrong column type.
        Comando("ALTER TABLE log_backup MODIFY esito INT NOT NULL")
        Dim errato = Await M08_DatabaseZone.VerificaSchemaTabelle()
        Assert.Equal({"log_backup"}, errato.TabelleDaRicreare.ToArray())
        Assert.Contains("log_backup.esito: tipo errato", errato.Discrepanze(0).Descrizione())

        ' After RicreaTabella, the schema check reports no problems at all.
        Await M08_DatabaseZone.RicreaTabella("log_backup")
        Assert.False((Await M08_DatabaseZone.VerificaSchemaTabelle()).HaProblemi)
    End Function

    <Fact>
    Public Async Function InizializzaDatabase_MigraZoneIndexSenzaPercorsoRelativo() As Task
        PreparaDatabase(creaSchema:=False)
        ' An older zone_index layout that lacks percorso_relativo and sotto_cartelle, holding one
        ' existing row.
        Comando("CREATE TABLE zone_index (id BIGINT AUTO_INCREMENT PRIMARY KEY, nome_utente VARCHAR(64) NOT NULL, " &
                "percorso_unc VARCHAR(512) NOT NULL, commessa VARCHAR(32) NOT NULL, nome_zona VARCHAR(255) NOT NULL, " &
                "ultima_modifica DATETIME NULL, dimensione_byte BIGINT NOT NULL DEFAULT 0, ultimo_aggiornamento DATETIME NOT NULL, " &
                "UNIQUE KEY uniq_zona (nome_utente, commessa, nome_zona)) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4")
        Comando("INSERT INTO zone_index (nome_utente, percorso_unc, commessa, nome_zona, ultimo_aggiornamento) VALUES ('mario', '/srv', '100', 'ZonaA', NOW())")

        ' AssicuraSchema migrates the table in place: for the existing row, percorso_relativo is
        ' filled as commessa/nome_zona ("100" and "ZonaA" give "100/ZonaA") and sotto_cartelle is
        ' left empty.
        Await M08_DatabaseZone.AssicuraSchema()

        Assert.Equal("100/ZonaA", CStr(Scalare("SELECT percorso_relativo FROM zone_index WHERE nome_zona = 'ZonaA'")))
        Assert.Equal("", CStr(Scalare("SELECT sotto_cartelle FROM zone_index WHERE nome_zona = 'ZonaA'")))
        Assert.False((Await M08_DatabaseZone.VerificaSchemaTabelle()).HaProblemi)
    End Function

    <Fact>
    Public Async Function VerificaConfigurazione_ProgettiMancantiErroreTemporaneaCreataAvviso7zEMySqlOk() As Task
        PreparaDatabase(creaSchema:=False)
        M00_Avvio.Inizializza()
        Dim radice = NuovaCartella()
        ' The projects folder is missing, which counts as an error, while the missing temp folder
        ' is created and rated only a warning. CartellaLog is left empty.
        M00_Avvio.CartellaProgetti = Path.Combine(radice, "manca")
        M00_Avvio.CartellaTemporaneaLocale = Path.Combine(radice, "temp")
        M00_Avvio.CartellaDestinazioneCompressi = radice
        M00_Avvio.CartellaLog = ""

        Dim r = Await M06_VerificaConfigurazione.EseguiVerificaCompleta()

        Assert.Equal(M06_VerificaConfigurazione.StatoVerifica.StatoErrore, r.CartellaProgetti.Stato)
        Assert.Equal(M06_VerificaConfigurazione.StatoVerifica.StatoAvviso, r.CartellaTemporanea.Stato)
        Assert.True(Directory.Exists(M00_Avvio.CartellaTemporaneaLocale))
        Assert.Equal(M06_VerificaConfigurazione.StatoVerifica.StatoOk, r.Percorso7zip.Stato)
        Assert.Equal(M06_VerificaConfigurazione.StatoVerifica.StatoOk, r.MySql.Stato)
        ' A single error is enough to make TuttoOk false, even though 7-Zip and MySQL are OK.
        Assert.False(r.TuttoOk)
    End Function

End Class
