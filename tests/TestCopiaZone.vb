''' <summary>
''' Tab Copia Zone: il form e il suo ponte verso la pagina (messaggi consegnati tramite lo
''' stand-in di WebView2, risposte lette dagli script) e l'anagrafica postazioni.
''' </summary>
Public Class TestCopiaZone

    ''' <summary>
    ''' Temporary root holding both shared folders: mia is the share registered for the current PC
    ''' as 'mario', altra the share of PC-LUIGI as 'luigi'.
    ''' </summary>
    Private ReadOnly radice As String
    Private ReadOnly mia As String
    Private ReadOnly altra As String

    ''' <summary>
    ''' Every test starts from a prepared database, an initialized configuration, the extracted
    ''' Copia Zone page and the two workstations registered at the end of this constructor.
    ''' </summary>
    Public Sub New()
        PreparaDatabase()
        M00_Avvio.Inizializza()
        ' Come all'avvio del programma: la pagina di Copia Zone viene estratta in Risorse.
        M17_BundleEstrazione.EstraiBundle()
        ' Tray minimization is turned off and the scan interval is set to 0.
        M00_Avvio.MinimizzaInTray = False
        M00_Avvio.IntervalloScansioneMinuti = 0
        radice = NuovaCartella()
        mia = Path.Combine(radice, "mario")
        altra = Path.Combine(radice, "luigi")
        Directory.CreateDirectory(mia)
        Directory.CreateDirectory(altra)
        ' The current PC (NomePcEffettivo) is registered as 'mario' with share mia, so the page
        ' identity and the move destination resolve to mario and mia.
        Comando("INSERT INTO postazioni VALUES (@p0, 'mario', @p1, NOW()), ('PC-LUIGI', 'luigi', @p2, NOW())", M00_Avvio.NomePcEffettivo, mia, altra)
    End Sub

    ''' <summary>
    ''' Fixed size and last-modified timestamp, so the search test can check that ultima_modifica
    ''' comes back in ISO form with a T separator.
    ''' </summary>
    Private Sub InserisciZona(utente As String, unc As String, commessa As String, relativo As String, sotto As String, zona As String)
        Comando("INSERT INTO zone_index (nome_utente, percorso_unc, commessa, percorso_relativo, sotto_cartelle, nome_zona, ultima_modifica, dimensione_byte, ultimo_aggiornamento) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, '2026-01-02 03:04:05', 10, '2020-01-01')", utente, unc, commessa, relativo, sotto, zona)
    End Sub

    ''' <summary>Mostra il form, attende la pagina caricata e passa all'azione il form e una funzione di invio.</summary>
    Private Sub ConPagina(azione As Func(Of FormPrincipale, Task))
        ' The action runs only after the Copia Zone status label shows the ready text, meaning the
        ' page has loaded and messages can be delivered.
        ConForm(Function() New FormPrincipale(),
            Async Function(f)
                Await AttendiFinche(Function() f.lblStatoCopiaZone.Text = "  Copia Zone: pronta.")
                Await azione(f)
            End Function)
    End Sub

    Private Sub Invia(f As FormPrincipale, json As String)
        ' Delivers the JSON to the form as if the page had posted it; replies show up as scripts
        ' in ScriptEseguiti.
        f.vistaWebCopiaZone.CoreWebView2.PostaMessaggioDallaPagina(json)
    End Sub

    ''' <summary>Attende la risposta di un certo tipo arrivata dopo le prime "dopo" e la restituisce.</summary>
    Private Async Function Risposta(f As FormPrincipale, tipo As String, dopo As Integer) As Task(Of String)
        ' Polls the executed scripts, skipping the first 'dopo' ones, and keeps the first whose
        ' text contains "tipo":"<tipo>"; with n taken from Inviati before sending, older replies
        ' of the same type are ignored.
        Dim trovata As String = Nothing
        Await AttendiFinche(Function()
                                trovata = f.vistaWebCopiaZone.CoreWebView2.ScriptEseguiti.Skip(dopo).FirstOrDefault(Function(s) s.Contains("""tipo"":""" & tipo & """"))
                                Return trovata IsNot Nothing
                            End Function)
        Return trovata
    End Function

    ''' <summary>
    ''' Callers read this count just before Invia and pass it to Risposta as the starting point.
    ''' </summary>
    Private Function Inviati(f As FormPrincipale) As Integer
        Return f.vistaWebCopiaZone.CoreWebView2.ScriptEseguiti.Count
    End Function

    <Fact>
    Public Sub Ponte_IdentitaRicercaConFiltriErroriEAzioneSconosciuta()
        ' Two zones of luigi in commessa 100 (one inside subfolder Tav) and one of mario in
        ' commessa 200.
        InserisciZona("luigi", altra, "100", "100/Tav/ZonaA", "Tav", "ZonaA")
        InserisciZona("luigi", altra, "100", "100/ZonaB", "", "ZonaB")
        InserisciZona("mario", mia, "200", "200/ZonaC", "", "ZonaC")

        ConPagina(Async Function(f)
                      Dim n = Inviati(f)
                      Invia(f, "{""azione"":""richiediIdentita""}")
                      Assert.Contains("{""tipo"":""identita"",""dati"":{""nomeUtente"":""mario""}}", Await Risposta(f, "identita", n))

                      n = Inviati(f)
                      ' Empty filter strings do not exclude anything here: ZonaA of commessa 100
                      ' is found, ZonaC of commessa 200 is not.
                      Invia(f, "{""azione"":""cerca"",""dati"":{""commessa"":""100"",""percorso"":"""",""zona"":"""",""proprietario"":""""}}")
                      Dim r = Await Risposta(f, "risultati", n)
                      Assert.Contains("""commessa"":""100"",""percorsoRelativo"":""100/Tav/ZonaA"",""sottoCartelle"":""Tav"",""nomeZona"":""ZonaA"",""nomeUtente"":""luigi""", r)
                      Assert.Contains("""ultimaModifica"":""2026-01-02T03:04:05""", r)
                      Assert.DoesNotContain("ZonaC", r)

                      n = Inviati(f)
                      ' "Zona_" matches ZonaA, ZonaB and ZonaC, so the underscore acts as a
                      ' one-character wildcard rather than a literal.
                      Invia(f, "{""azione"":""cerca"",""dati"":{""zona"":""Zona_""}}")
                      r = Await Risposta(f, "risultati", n)
                      Assert.True(r.Contains("ZonaA") AndAlso r.Contains("ZonaB") AndAlso r.Contains("ZonaC"))

                      n = Inviati(f)
                      ' Lowercase "b" finds ZonaB, so the zone filter ignores case and matches a
                      ' part of the name.
                      Invia(f, "{""azione"":""cerca"",""dati"":{""zona"":""b""}}")
                      r = Await Risposta(f, "risultati", n)
                      Assert.True(r.Contains("ZonaB") AndAlso Not r.Contains("ZonaA"))

                      n = Inviati(f)
                      Invia(f, "{""azione"":""cerca"",""dati"":{""proprietario"":""mario""}}")
                      r = Await Risposta(f, "risultati", n)
                      Assert.True(r.Contains("ZonaC") AndAlso Not r.Contains("ZonaB"))

                      n = Inviati(f)
                      ' An unknown action gets an "errore" reply naming the action.
                      Invia(f, "{""azione"":""boh""}")
                      Assert.Contains("Azione sconosciuta dal browser: boh", Await Risposta(f, "errore", n))

                      ' With zone_index dropped the search throws, and the failure comes back as
                      ' an "errore" reply starting with "Ricerca fallita: ".
                      Comando("DROP TABLE zone_index")
                      n = Inviati(f)
                      Invia(f, "{""azione"":""cerca"",""dati"":{}}")
                      Assert.Contains("Ricerca fallita: ", Await Risposta(f, "errore", n))
                  End Function)
    End Sub

    <Fact>
    Public Sub Ponte_AggiornaIndiceScansionaLaPostazioneERimuoveLeZoneSparite()
        CreaZona(mia, "300/Tav/ZonaD")
        ' Index row with no folder on disk; the scan must delete it.
        InserisciZona("mario", mia, "300", "300/Vecchia", "", "Vecchia")

        ConPagina(Async Function(f)
                      Dim n = Inviati(f)
                      Invia(f, "{""azione"":""aggiornaIndice""}")
                      Assert.Contains("Scansione locale completata", Await Risposta(f, "info", n))
                      Dim script = f.vistaWebCopiaZone.CoreWebView2.ScriptEseguiti.Skip(n).ToList()
                      ' The first script after the request is the progress message: only commessa
                      ' 300 exists under mia, hence 1/1.
                      Assert.Contains("{""tipo"":""avanzamentoScansione"",""messaggio"":""Indice zone: scansione 1/1 commesse...""}", script(0))
                  End Function)

        ' After the scan the index holds only ZonaD, with sotto_cartelle "Tav" taken from the path
        ' between commessa and zone; the stale "Vecchia" row is gone.
        Assert.Equal("mario|300/Tav/ZonaD|Tav", CStr(Scalare("SELECT GROUP_CONCAT(CONCAT(nome_utente, '|', percorso_relativo, '|', sotto_cartelle)) FROM zone_index")))
    End Sub

    <Fact>
    Public Async Function AggiornaIndice_FunzioneDelGestore_PostazioneNonRegistrata() As Task
        ' With an empty user name the scan stops before touching the disk and reports the
        ' workstation as not registered.
        M00_Avvio.NomeUtente = ""
        Dim esito = Await M09_ScansioneZone.EseguiScansioneLocale(Nothing, Nothing)
        Assert.False(esito.Successo)
        Assert.StartsWith("Postazione corrente non registrata in anagrafica", esito.Messaggio)
    End Function

    <Fact>
    Public Sub Ponte_SpostamentoDaUnAltraPostazioneConVerificaERifiuti()
        Dim sorgente = CreaZona(altra, "100/Tav/ZonaX")
        ' Folder outside every zone, used to check that "../fuori" is refused and left untouched.
        Directory.CreateDirectory(Path.Combine(radice, "fuori"))
        InserisciZona("luigi", altra, "100", "100/Tav/ZonaX", "Tav", "ZonaX")
        ' Placeholders are filled with String.Replace because the JSON's own braces would make
        ' String.Format fail; JavaScriptStringEncode with quotes escapes the backslashes of a
        ' Windows path.
        Dim richiesta = "{""azione"":""richiediSpostamento"",""dati"":{""commessa"":""100"",""percorsoRelativo"":""{0}"",""nomeZona"":""ZonaX"",""proprietario"":""{1}"",""percorsoUnc"":" &
                        System.Web.HttpUtility.JavaScriptStringEncode(altra, True) & "}}"

        ConPagina(Async Function(f)
                      Dim n = Inviati(f)
                      ' Sent twice in a row: the second request is refused with "Spostamento
                      ' gia..." while the first is still running, and both replies are searched
                      ' from n, so their order does not matter.
                      Invia(f, richiesta.Replace("{0}", "100/Tav/ZonaX").Replace("{1}", "luigi"))
                      Invia(f, richiesta.Replace("{0}", "100/Tav/ZonaX").Replace("{1}", "luigi"))
                      Assert.Contains("Spostamento gia", Await Risposta(f, "errore", n))
                      Dim esito = Await Risposta(f, "esitoSpostamento", n)
                      Assert.Contains("""successo"":true", esito)
                      Assert.Contains("""fileCopiati"":3", esito)
                      Dim script = f.vistaWebCopiaZone.CoreWebView2.ScriptEseguiti
                      ' The final copy progress (3 of 3, phase "copia") is posted before the move
                      ' result.
                      Assert.True(script.FindIndex(Function(s) s.Contains("{""fileFatti"":3,""fileTotali"":3,""fase"":""copia""}")) < script.IndexOf(esito))

                      n = Inviati(f)
                      ' "MARIO" in upper case is still recognized as the current user, so the
                      ' owner comparison ignores case.
                      Invia(f, richiesta.Replace("{0}", "200/ZonaC").Replace("{1}", "MARIO"))
                      Assert.Contains("Non puoi spostare a te stesso", Await Risposta(f, "errore", n))

                      n = Inviati(f)
                      ' A path climbing out of the share is refused with an unsuccessful
                      ' esitoSpostamento rather than an errore.
                      Invia(f, richiesta.Replace("{0}", "../fuori").Replace("{1}", "luigi"))
                      Assert.Contains("Percorso della zona non valido: ../fuori", Await Risposta(f, "esitoSpostamento", n))
                  End Function)

        ' The zone is recreated under mia with the same relative path, the source folder is
        ' deleted, and the index row moves to mario and mia.
        Dim destinazione = Path.Combine(mia, "100", "Tav", "ZonaX")
        Assert.Equal("contenuto 100/Tav/ZonaX", File.ReadAllText(Path.Combine(destinazione, "pezzo.txt")))
        Assert.True(File.Exists(Path.Combine(destinazione, "dati", "percorsi.nc")))
        Assert.False(Directory.Exists(sorgente))
        Assert.True(Directory.Exists(Path.Combine(radice, "fuori")))
        Assert.Equal("mario|" & mia, CStr(Scalare("SELECT CONCAT(nome_utente, '|', percorso_unc) FROM zone_index WHERE percorso_relativo = '100/Tav/ZonaX'")))
        ' The move log records the outcome, source and destination owners, and the 3 files copied.
        Assert.Equal("ok|luigi|mario|3", CStr(Scalare("SELECT CONCAT(esito, '|', proprietario_origine, '|', proprietario_destinazione, '|', file_copiati) FROM log_spostamento")))
    End Sub

    <Fact>
    Public Async Function Spostamento_FileSalvatoDalProprietarioDuranteLaCopiaRestaNellaSorgente() As Task
        Dim sorgente = CreaZona(altra, "300/ZonaY")
        InserisciZona("luigi", altra, "300", "300/ZonaY", "", "ZonaY")
        ' Without the form the current user and share are set directly, because EseguiSpostamento
        ' reads them from M00_Avvio.
        M00_Avvio.NomeUtente = "mario"
        M00_Avvio.PercorsoUncCondiviso = mia
        Dim nuovo = Path.Combine(sorgente, "salvato_durante_la_copia.txt")
        ' The progress callback writes a new file into the source after the first file is copied,
        ' as if the owner had saved during the copy.
        Dim esito = Await M11_SpostamentoZona.EseguiSpostamento(
            New M10_PonteJavaScript.RichiestaSpostamento With {.Commessa = "300", .PercorsoRelativo = "300/ZonaY", .NomeZona = "ZonaY", .Proprietario = "luigi", .PercorsoUnc = altra},
            Nothing, Sub(fatti, totali) If fatti = 1 Then File.WriteAllText(nuovo, "lavoro nuovo"))

        Assert.True(esito.Successo, esito.Messaggio)
        ' Only the 3 copied files are removed, so the file written during the copy stays in the
        ' source instead of being lost.
        Assert.Equal(3, esito.FileRimossi)
        Assert.Equal("lavoro nuovo", File.ReadAllText(nuovo))
    End Function

    ''' <summary>Scrive in una cella come l'utente: la rende corrente, digita nell'editor e conferma.</summary>
    Private Sub Digita(f As FormPrincipale, cella As DataGridViewCell, testo As String)
        ' Relies on the grid opening its editor once the cell becomes current; EndEdit then
        ' commits the typed text to the cell value.
        f.grigliaPostazioni.CurrentCell = cella
        f.grigliaPostazioni.EditingControl.Text = testo
        f.grigliaPostazioni.EndEdit()
    End Sub

    <Fact>
    Public Sub Postazioni_SalvaRinominaRimuoviRispondendoAlMessageBoxERicarica()
        ConForm(Function() New FormPrincipale(),
            Async Function(f)
                ' The two rows come from the workstations registered in the constructor.
                Await AttendiFinche(Function() f.grigliaPostazioni.Rows.Count = 2)
                ' Riga incompleta: il salvataggio e' rifiutato e il DB resta com'e'.
                f.btnAggiungiPostazioneVuota.PerformClick()
                Dim nuova = f.grigliaPostazioni.Rows(f.grigliaPostazioni.Rows.Count - 1)
                Digita(f, nuova.Cells(f.colNomePc.Index), "PC-ANNA")
                ' The responder is set up before the click so it is ready when the box appears;
                ' its task yields the box text.
                Dim rifiuto = RispondiAlMessageBox(DialogResult.OK)
                f.btnSalvaPostazioni.PerformClick()
                ' The rejection names the incomplete row, here with an empty Nome, and nothing is
                ' written to the database.
                Assert.Contains("NomePc=""PC-ANNA"" Nome=""""", Await rifiuto)
                Assert.Equal(2L, CLng(Scalare("SELECT COUNT(*) FROM postazioni")))

                ' Completa la nuova riga e rinomina la chiave di PC-LUIGI.
                Digita(f, nuova.Cells(f.colNomeAmichevole.Index), "anna")
                Digita(f, nuova.Cells(f.colPercorsoUncPostazione.Index), "/srv/anna")
                Dim luigi = f.grigliaPostazioni.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(f.colNomePc.Index).Value) = "PC-LUIGI")
                ' Changes the key column of an existing row; the save must rename PC-LUIGI rather
                ' than add a new row.
                Digita(f, luigi.Cells(f.colNomePc.Index), "PC-LUIGI2")
                f.btnSalvaPostazioni.PerformClick()
                Await AttendiFinche(Function() f.lblStato.Text.StartsWith("Anagrafica postazioni salvata"))
                Assert.Equal("PC-ANNA,PC-LUIGI2," & M00_Avvio.NomePcEffettivo,
                             CStr(Scalare("SELECT GROUP_CONCAT(nome_pc ORDER BY nome_pc) FROM postazioni")))

                ' Rimuove PC-ANNA rispondendo Si' alla conferma, poi ricarica dal DB.
                Await AttendiFinche(Function() f.grigliaPostazioni.Rows.Count = 3)
                Dim anna = f.grigliaPostazioni.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(f.colNomePc.Index).Value) = "PC-ANNA")
                f.grigliaPostazioni.ClearSelection()
                anna.Selected = True
                Dim conferma = RispondiAlMessageBox(DialogResult.Yes)
                f.btnRimuoviPostazione.PerformClick()
                ' The confirmation text starts with "Rimuovi postazione" followed by a line feed.
                Assert.StartsWith("Rimuovi postazione" & vbLf, Await conferma)
                Await AttendiFinche(Function() f.lblStato.Text = "Postazione rimossa: PC-ANNA")
                f.btnRicaricaPostazioni.PerformClick()
                Await AttendiFinche(Function() f.lblStato.Text = "Anagrafica postazioni ricaricata dal DB.")
                Assert.Equal(2, f.grigliaPostazioni.Rows.Count)
            End Function)
        ' Removal and reload leave the database with the current PC and PC-LUIGI2.
        Assert.Equal(2L, CLng(Scalare("SELECT COUNT(*) FROM postazioni")))
    End Sub

    <Fact>
    Public Sub Postazioni_AnagraficaVuotaAggiungiQuestoPcESalva()
        Comando("DELETE FROM postazioni")
        ConForm(Function() New FormPrincipale(),
            Async Function(f)
                ' With the registry empty, the label reports the current PC as NOT REGISTERED.
                Await AttendiFinche(Function() f.lblQuestaPostazione.Text.Contains("NON REGISTRATA"))
                f.btnAggiungiPostazioneCorrente.PerformClick()
                Digita(f, f.grigliaPostazioni.Rows(0).Cells(f.colPercorsoUncPostazione.Index), mia)
                Assert.Equal(M00_Avvio.NomePcEffettivo, f.grigliaPostazioni.Rows(0).Cells(f.colNomePc.Index).Value)
                f.btnSalvaPostazioni.PerformClick()
                Await AttendiFinche(Function() f.lblStato.Text.StartsWith("Anagrafica postazioni salvata"))
            End Function)
        Assert.Equal(M00_Avvio.NomePcEffettivo & "|" & Environment.UserName & "|" & mia,
                     CStr(Scalare("SELECT CONCAT(nome_pc, '|', nome, '|', percorso_unc_condiviso) FROM postazioni")))
    End Sub

End Class
