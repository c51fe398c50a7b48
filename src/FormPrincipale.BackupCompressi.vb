' Saves the configuration and runs the compressed-backup tab, which finds WorkNC zone folders
' older than a chosen number of months and archives the selected ones with 7-Zip. A scan runs on a
' worker thread, keeps only the zones past the age limit in elencoVisibile, and shows them in the
' grid. Compression re-reads the grid selection, checks requirements and asks for confirmation. It
' then hands each zone in turn to EseguiComprimiZona, which retries ComprimiECopiaZona up to
' TentativiSuErrore times, can delete the source folder and writes one log_backup row. The flag
' elaborazioneInCorso stops both buttons from starting while a run is active, and each compression
' run ends with a fresh scan.
Imports System.IO

Partial Public Class FormPrincipale
    Inherits Form

#Region "Pannello - Configurazione"

    Private Async Sub btnSalvaConfigurazione_Click(sender As Object, e As EventArgs) Handles btnSalvaConfigurazione.Click
        ' Snapshot "prima" del salvataggio per poter poi calcolare e
        ' loggare le differenze (chi ha modificato cosa).
        Dim snapshotPrima As Dictionary(Of String, String) = ProduciSnapshotConfigurazione()

        ' The "before" snapshot must be taken ahead of this call; otherwise both snapshots hold
        ' the same values and no difference is logged.
        AggiornaConfigurazioneDaUi()

        Dim snapshotDopo As Dictionary(Of String, String) = ProduciSnapshotConfigurazione()

        Try
            ' Salva su file locale
            SalvaSuXml(PercorsoFileConfigurazione)
            Dim salvaSuDb As Boolean = True
            Dim motivoMancato As String = ""
            ' An empty encrypted password means MySQL is not set up, so only the XML file is
            ' written and the user gets a warning instead of an error.
            If String.IsNullOrEmpty(MySqlPasswordCifrata) Then
                salvaSuDb = False
                motivoMancato = "MySQL non configurato: configurazione salvata solo nel file locale (parte MySQL)."
            Else
                Try
                    Await SalvaConfigurazioneSuDb()
                Catch ex As Exception
                    salvaSuDb = False
                    motivoMancato = ex.Message
                End Try
            End If
            lblStato.Text = "Configurazione salvata in " & PercorsoFileConfigurazione
            ' These steps run only if SalvaSuXml did not throw; if it throws, control goes
            ' straight to the error box at the end.
            ConfiguraTimerScansioneZone()
            ApplicaAvvioWindows()

            ' Logga le differenze DOPO il salvataggio su DB cosi'
            ' log_configurazione entra davvero in MySQL.
            Dim numDifferenze As Integer = 0
            ' Any failure while logging differences is ignored and numDifferenze stays 0, so the
            ' user then sees "Nessuna chiave modificata" even though keys may have changed.
            Try
                numDifferenze = Await LoggaDifferenzeConfigurazione(snapshotPrima, snapshotDopo)
            Catch
            End Try

            Dim messaggioPostLog As String = If(numDifferenze > 0,
                vbCrLf & "Modifiche registrate: " & numDifferenze.ToString() & " (vedi tab Log)",
                vbCrLf & "Nessuna chiave modificata.")

            If salvaSuDb Then
                MessageBox.Show(Me, "Configurazione salvata su file locale (MySQL) e su database (tutto il resto)." & messaggioPostLog, "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me, "Configurazione MySQL salvata su file locale." & vbCrLf & vbCrLf &
                                "Le altre opzioni NON sono state scritte sul DB:" & vbCrLf & motivoMancato & messaggioPostLog, "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Errore di salvataggio: " & ex.Message, "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Tab Backup Compressi"

#Region "Scansione cartella progetti (thread interface)"

    Private Async Sub btnScansiona_Click(sender As Object, e As EventArgs) Handles btnScansiona.Click
        ' Returns at once if a scan or compression is already running.
        If elaborazioneInCorso Then Return

        Dim percorsoProgetti As String = CartellaProgetti
        If Not Directory.Exists(percorsoProgetti) Then
            MessageBox.Show(Me, "La cartella progetti non esiste:" & vbCrLf & percorsoProgetti, "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim mesiFiltro As Integer = Convert.ToInt32(numMesiFiltroBackup.Value)

        ImpostaUiOccupata(True)
        lblStato.Text = "Scansione cartella progetti in corso..."
        grigliaCommesse.Rows.Clear()

        ' The folder walk runs on the thread pool so the form stays responsive; the path was
        ' copied into a local first so the worker does not read the property.
        Dim risultati = Await Task.Run(
            Function() ScansionaCartellaProgetti(percorsoProgetti))

        ' elencoVisibile is replaced by the zones older than mesiFiltro; for example, 40 zones
        ' found with 12 older than 6 months gives the status "Trovate 40 zone, 12 oltre i 6 mesi".
        elencoVisibile = FiltraZonePerEta(risultati, mesiFiltro)
        PopolaGriglia()
        AggiornaConteggio(elencoVisibile.Count)
        lblStato.Text = String.Format(
            "Trovate {0} zone, {1} oltre i {2} mesi (workzone.ini).",
            risultati.Count, elencoVisibile.Count, mesiFiltro)
        ImpostaUiOccupata(False)
    End Sub

#End Region

#Region "Compressione zone selezionate"

    Private Async Sub btnAvviaCompressione_Click(sender As Object, e As EventArgs) Handles btnAvviaCompressione.Click
        If elaborazioneInCorso Then Return

        ' Grid checkbox edits are copied into each zone's Selezionata flag here; without this the
        ' filter below would use stale flags.
        SincronizzaSelezioneDaGriglia()

        Dim selezionate As List(Of ZonaArchiviabile) = elencoVisibile.Where(Function(z) z.Selezionata).ToList()
        If selezionate.Count = 0 Then
            MessageBox.Show(Me, "Nessuna zona selezionata.", "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A non-empty result lists unmet requirements; it is shown and nothing is compressed.
        Dim requisitiCheckList As String = ControllaRequisitiOperativi()
        If requisitiCheckList.Length > 0 Then
            MessageBox.Show(Me, requisitiCheckList, "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim descrizioneDestinazione As String
        If ComprimiInStessaLocazione Then
            descrizioneDestinazione = "Ogni archivio .7z verra' creato ACCANTO alla cartella zona originale."
        Else
            descrizioneDestinazione = "Ogni archivio .7z verra' creato in '" & CartellaDestinazioneCompressi & "'" & vbCrLf &
                                      "replicando la struttura commessa\sotto-cartelle\."
        End If

        Dim messaggio As String =
            String.Format("Stai per comprimere {0} zone WorkNC.", selezionate.Count) & vbCrLf & vbCrLf &
            descrizioneDestinazione & vbCrLf & vbCrLf &
            "Al termine la cartella zona originale verra' rimossa." & vbCrLf & vbCrLf &
            "Procedere?"
        ' Any answer other than Yes stops the run before the UI is locked.
        If MessageBox.Show(Me, messaggio, "Conferma operazione", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ImpostaUiOccupata(True)

        AccodaLog("Avvio elaborazione di " & selezionate.Count.ToString() & " zone.")

        ' A new token is made for each run, and it is checked only between zones, so a cancel lets
        ' the current zone finish first.
        tokenSorgente = New System.Threading.CancellationTokenSource()
        Dim successi As Integer = 0
        Dim errori As Integer = 0

        For Each zona In selezionate
            If tokenSorgente.IsCancellationRequested Then Exit For

            Me.Invoke(Sub()
                          lblOperazioneCorrente.Text = "Compressione: " & zona.PercorsoRelativo
                      End Sub)

            Dim zonaElaborata As ZonaArchiviabile = zona
            ' Each zone is awaited before the next starts, so only one compression runs at a time.
            Dim esito As EsitoBackupZona = Await Task.Run(Function() EseguiComprimiZona(zonaElaborata))

            If esito.Successo Then
                successi += 1
                AccodaLog(">>> " & zonaElaborata.PercorsoRelativo & ": OK (tentativi: " & esito.TentativiEseguiti.ToString() & ")")
            Else
                errori += 1
                AccodaLog(">>> " & zonaElaborata.PercorsoRelativo & ": ERRORE - " & esito.Messaggio)
            End If
        Next

        lblOperazioneCorrente.Text = "Elaborazione terminata."
        AccodaLog("")
        AccodaLog("===== Riepilogo: " & successi.ToString() & " OK, " & errori.ToString() & " errori =====")
        lblStato.Text = String.Format("Fine: {0} OK, {1} errori.", successi, errori)
        ' This must run before the rescan below, because that handler returns at once while
        ' elaborazioneInCorso is set.
        ImpostaUiOccupata(False)

        ' Aggiorno subito l'elenco visibile: le zone compresse non devono piu' comparire
        ' (la cartella zona origine e' stata rimossa).
        btnScansiona_Click(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Esito della compressione di una zona (tutti i tentativi).</summary>
    Friend Class EsitoBackupZona
        Public Property Successo As Boolean
        ''' <summary>
        ''' Holds the last attempt's error, or after success the destination path plus any note
        ''' about a failed folder deletion.
        ''' </summary>
        Public Property Messaggio As String
        ''' <summary>
        ''' Counts the attempts actually made, from 1 up to TentativiSuErrore.
        ''' </summary>
        Public Property TentativiEseguiti As Integer
    End Class

    ''' <summary>
    ''' Comprime una zona con fino a TentativiSuErrore tentativi: archivio 7z in
    ''' CartellaTemporaneaLocale, test, hash, copia verificata a destinazione (accanto alla zona
    ''' o in CartellaDestinazioneCompressi\commessa\sotto-cartelle\), poi cancella l'archivio
    ''' locale e, se richiesto, la cartella zona. Chiude con una riga in log_backup.
    ''' </summary>
    Private Async Function EseguiComprimiZona(zona As ZonaArchiviabile) As Task(Of EsitoBackupZona)
        ' The result starts as a failure with 0 attempts; if TentativiSuErrore is 0 or less the
        ' loop never runs, and a failure with an empty message is still logged.
        Dim esito As New EsitoBackupZona With {.Successo = False, .Messaggio = ""}
        Dim cronometro As Stopwatch = Stopwatch.StartNew()
        Dim cartellaDestinazione As String
        If ComprimiInStessaLocazione Then
            ' The archive goes into the zone's parent folder, next to the zone it replaces.
            cartellaDestinazione = Path.GetDirectoryName(zona.PercorsoCompleto)
        Else
            ' Forward slashes in SottoCartelle become the platform separator; for example,
            ' commessa C1 with "Lav/Stampi" gives Destinazione\C1\Lav\Stampi on Windows.
            cartellaDestinazione = Path.Combine(CartellaDestinazioneCompressi, zona.NomeCommessa,
                                                zona.SottoCartelle.Replace("/"c, Path.DirectorySeparatorChar))
        End If
        Dim archivioLocale As String = Path.Combine(CartellaTemporaneaLocale, zona.NomeZona & ".7z")
        Dim archivioDestinazione As String = ""

        ' Stops at the first success or when the limit is reached; with a limit of 3 and repeated
        ' failures, exactly 3 attempts are made.
        Do While Not esito.Successo AndAlso esito.TentativiEseguiti < TentativiSuErrore
            esito.TentativiEseguiti += 1
            AccodaLogSicuro("Zona " & zona.PercorsoRelativo & ": tentativo " & esito.TentativiEseguiti.ToString() & " di " & TentativiSuErrore.ToString())
            ' Un archivio rimasto da un tentativo precedente verrebbe aggiornato da 7z invece che ricreato.
            M15_BackupRicorrente.PuliziaArchivioLocale(archivioLocale)
            esito.Messaggio = ComprimiECopiaZona(zona, archivioLocale, cartellaDestinazione, archivioDestinazione)
            esito.Successo = (esito.Messaggio.Length = 0)
            If Not esito.Successo Then AccodaLogSicuro("ERRORE: " & esito.Messaggio)
            ' The local archive is removed after every attempt, whether it succeeded or failed;
            ' only the copies at the destination remain.
            M15_BackupRicorrente.PuliziaArchivioLocale(archivioLocale)
        Loop

        If esito.Successo Then
            esito.Messaggio = "Archivio verificato: " & archivioDestinazione
            ' Deletion happens only after a verified copy; a deletion error adds a note to the
            ' message but leaves Successo true.
            If CancellaCartellaCompressa Then
                Try
                    Directory.Delete(zona.PercorsoCompleto, True)
                    AccodaLogSicuro("Cartella zona originale rimossa: " & zona.PercorsoCompleto)
                Catch ex As Exception
                    esito.Messaggio &= " (cartella zona non rimossa: " & ex.Message & ")"
                    AccodaLogSicuro("Impossibile rimuovere la cartella zona: " & ex.Message)
                End Try
            End If
        End If

        ' Runs for every zone whatever the outcome. The time covers all attempts, and the archive
        ' path stays empty on failure.
        Await M08_DatabaseZone.InserisciLogBackup(zona.NomeCommessa, zona.PercorsoRelativo, zona.NomeZona,
                                                  If(esito.Successo, "ok", "errore"), esito.Messaggio,
                                                  archivioDestinazione, cronometro.ElapsedMilliseconds)
        Return esito
    End Function

    ''' <summary>
    ''' Un tentativo: crea, testa, calcola l'hash e copia con verifica ogni volume. Restituisce ""
    ''' se tutto e' andato bene, altrimenti il motivo dell'errore.
    ''' </summary>
    Private Function ComprimiECopiaZona(zona As ZonaArchiviabile, archivioLocale As String,
                                        cartellaDestinazione As String, ByRef archivioDestinazione As String) As String
        ' This code runs off the UI thread via Task.Run in the caller, so the log and progress
        ' callbacks passed here are the Sicuro variants.
        Dim esito7z = CreaArchivio(archivioLocale, zona.PercorsoCompleto, CartellaProgetti,
                                   AddressOf AccodaLogSicuro, AddressOf AggiornaAvanzamentoSicuro)
        If Not esito7z.Successo Then Return "Compressione fallita: " & esito7z.Messaggio

        ' Con SplitVolumi 7-Zip scrive NOME.7z.001, .002 ...: si testa il primo volume.
        Dim volumi As String() = {archivioLocale}
        If Not String.IsNullOrWhiteSpace(SplitVolumi) Then
            ' Finds name.7z.* in the temp folder and sorts by name, so with zero-padded suffixes
            ' such as .001 and .002 the first volume comes first.
            volumi = Directory.GetFiles(CartellaTemporaneaLocale, Path.GetFileName(archivioLocale) & ".*").OrderBy(Function(v) v).ToArray()
            If volumi.Length = 0 Then Return "Nessun volume creato per " & archivioLocale
        End If
        Dim esitoTest = TestaArchivio(volumi(0), AddressOf AccodaLogSicuro)
        If Not esitoTest.Successo Then Return "Test archivio fallito: " & esitoTest.Messaggio

        ' Each volume is hashed locally, then copied and checked against that hash; the first
        ' failure returns and the later volumes are not copied.
        For Each volume In volumi
            Dim hash As String = CalcolaSha256(volume)
            If Not CopiaConVerifica(volume, Path.Combine(cartellaDestinazione, Path.GetFileName(volume)), hash, AddressOf AccodaLogSicuro) Then
                Return "Copia con verifica hash fallita: " & Path.GetFileName(volume)
            End If
        Next
        ' Set only after every volume was copied, and it points at the first volume, for example
        ' Zona.7z.001 when split.
        archivioDestinazione = Path.Combine(cartellaDestinazione, Path.GetFileName(volumi(0)))
        Return ""
    End Function

#End Region

#End Region

#Region "Helper - Shortcut e dialog"

    Private Async Sub FormPrincipale_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Ctrl+Shift premuti insieme: la tab Log appare/scompare.
        If e.Control AndAlso e.Shift AndAlso (e.KeyCode = Keys.ShiftKey OrElse e.KeyCode = Keys.ControlKey) Then
            ' Holding the keys repeats KeyDown events, so toggles closer than 500 ms apart are
            ' ignored; a press at 0 ms toggles, and a repeat at 300 ms does nothing.
            If (DateTime.Now - ultimoToggleTabLog).TotalMilliseconds > 500 Then
                ultimoToggleTabLog = DateTime.Now
                Await ToggleTabLog()
                e.Handled = True
            End If
        End If
    End Sub

    Private Async Function ToggleTabLog() As Task
        ' Whether the page is in the tab collection decides the action; showing it also selects it
        ' and reloads the entries from the database.
        If tabPrincipale.TabPages.Contains(paginaLog) Then
            tabPrincipale.TabPages.Remove(paginaLog)
        Else
            tabPrincipale.TabPages.Add(paginaLog)
            tabPrincipale.SelectedTab = paginaLog
            Await CaricaLogDaDb()
        End If
    End Function

    Private Async Sub btnAggiornaLog_Click(sender As Object, e As EventArgs) Handles btnAggiornaLog.Click
        ' Re-reads the log entries from the database on demand, through the same loader used when
        ' the Log tab is shown.
        Await CaricaLogDaDb()
    End Sub

#End Region

End Class
