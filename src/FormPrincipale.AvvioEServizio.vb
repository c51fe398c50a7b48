' Runs the main form's startup and its Windows service panel, plus small helpers for the
' workstation grid, the backup-time picker and cross-thread updates. The Load handler first fills
' controls from configuration and sets tooltips. It then awaits, in order, the workstation list,
' the settings stored in the database, the recurring-backup grid and the WebView, before it
' handles the post-update restart prompt and the update check. Every service button calls an
' M14_GestioneServizio operation, reports its outcome through MostraEsitoServizio and re-reads the
' service state with AggiornaStatoServizioUi, which a 5-second timer also calls. Background work
' reaches the UI only through helpers that check InvokeRequired and post with BeginInvoke.
Partial Public Class FormPrincipale
    Inherits Form

    ' ------------------------------------------------------------------
    '  DataGridView Postazioni (sotto-pannello di Configurazione)
    ' ------------------------------------------------------------------

    Private Sub grigliaPostazioni_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grigliaPostazioni.CellContentClick
        ' Header clicks arrive with RowIndex -1, and clicks in any column other than the browse
        ' button are ignored, so only that button opens the dialog.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> colSfogliaPercorso.Index Then Return
        Dim riga As DataGridViewRow = grigliaPostazioni.Rows(e.RowIndex)
        Dim cellaPercorso As DataGridViewCell = riga.Cells(colPercorsoUncPostazione.Index)
        ' A cell never edited holds Nothing, which is turned into an empty string so the ToString
        ' and the checks below cannot fail on it.
        Dim percorsoCorrente As String = (If(cellaPercorso.Value, "")).ToString()
        Using dialogo As New FolderBrowserDialog()
            dialogo.Description = "Seleziona la cartella condivisa per la postazione " & (If(riga.Cells(colNomePc.Index).Value, "")).ToString()
            ' The current path is used as the starting folder only if it names an existing
            ' directory. Any exception from probing it, such as one from a malformed or
            ' unreachable path, is swallowed so the dialog still opens at its default folder.
            Try
                If Not String.IsNullOrWhiteSpace(percorsoCorrente) AndAlso IO.Directory.Exists(percorsoCorrente) Then
                    dialogo.SelectedPath = percorsoCorrente
                End If
            Catch
            End Try
            ' Only OK writes the chosen folder back, so Cancel leaves the existing path in the
            ' cell untouched.
            If dialogo.ShowDialog(Me) = DialogResult.OK Then
                cellaPercorso.Value = dialogo.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btnAggiungiPostazioneVuota_Click(sender As Object, e As EventArgs) Handles btnAggiungiPostazioneVuota.Click
        ' Rows.Add() with no arguments appends a blank row and returns its index, which is used to
        ' reach the row just created.
        Dim indice As Integer = grigliaPostazioni.Rows.Add()
        Dim riga As DataGridViewRow = grigliaPostazioni.Rows(indice)
        ' The "(nuovo)" text in the modification-date column and the cleared Tag distinguish this
        ' row from the rows filled elsewhere.
        riga.Cells(colDataModifica.Index).Value = "(nuovo)"
        riga.Tag = Nothing
        ' Moving the current cell to the PC-name column lets the user start typing the name
        ' straight away.
        grigliaPostazioni.CurrentCell = riga.Cells(colNomePc.Index)
    End Sub

    Private Sub OnNavigazioneCompletata(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)
        ' webViewPronta follows the latest navigation result, so a later failed navigation marks
        ' the WebView as not ready again.
        If e.IsSuccess Then
            webViewPronta = True
            lblStatoCopiaZone.Text = "  Copia Zone: pronta."
        Else
            webViewPronta = False
            lblStatoCopiaZone.Text = "  Copia Zone: navigazione fallita (" & e.WebErrorStatus.ToString() & ")"
        End If
    End Sub

    Private Sub InviaAvanzamentoSpostamentoSicuro(fileFatti As Integer, fileTotali As Integer)
        ' When called from a worker thread, BeginInvoke queues the update on the UI thread without
        ' making the worker wait for it to run.
        If Me.InvokeRequired Then
            BeginInvoke(New Action(Of Integer, Integer)(AddressOf InviaAvanzamentoSpostamento), fileFatti, fileTotali)
        Else
            InviaAvanzamentoSpostamento(fileFatti, fileTotali)
        End If
    End Sub

    Private Sub ImpostaOrarioBackupSuPicker(orario As String)
        ' Defaults to 02:00. "23:45" gives 23:45, while "7" has a single part and keeps 02:00.
        Dim ore As Integer = 2
        Dim minuti As Integer = 0
        If Not String.IsNullOrEmpty(orario) Then
            Dim parti As String() = orario.Split(":"c)
            If parti.Length >= 2 Then
                Integer.TryParse(parti(0), ore)
                Integer.TryParse(parti(1), minuti)
            End If
        End If
        ' Out-of-range parts are reset one by one, so "25:30" becomes 02:30 and "10:75" becomes
        ' 10:00.
        If ore < 0 Or ore > 23 Then ore = 2
        If minuti < 0 Or minuti > 59 Then minuti = 0
        ' Only the time of day matters to the picker, so the date part is simply today.
        Dim oggi As Date = Date.Today
        dtpOrarioBackup.Value = New Date(oggi.Year, oggi.Month, oggi.Day, ore, minuti, 0)
    End Sub

    ' ------------------------------------------------------------------
    '  Tab "Servizio": pannello stato + install/start/stop/uninstall
    ' ------------------------------------------------------------------

    Private Sub AggiornaStatoServizioUi()
        ' The state is read fresh on every call, and each branch enables only the buttons valid
        ' for it. For example, a running service can only be stopped, not uninstalled.
        Dim stato As M14_GestioneServizio.StatoServizio = M14_GestioneServizio.LeggiStatoServizio()
        lblStatoServizioCorrente.Text = M14_GestioneServizio.DescrizioneStato(stato)
        Select Case stato
            Case M14_GestioneServizio.StatoServizio.NonInstallato
                lblStatoServizioCorrente.ForeColor = Color.DimGray
                btnInstallaServizio.Enabled = True
                btnAvviaServizio.Enabled = False
                btnStopServizio.Enabled = False
                btnDisinstallaServizio.Enabled = False
            Case M14_GestioneServizio.StatoServizio.Fermo
                lblStatoServizioCorrente.ForeColor = Color.OrangeRed
                btnInstallaServizio.Enabled = False
                btnAvviaServizio.Enabled = True
                btnStopServizio.Enabled = False
                btnDisinstallaServizio.Enabled = True
            Case M14_GestioneServizio.StatoServizio.InEsecuzione
                lblStatoServizioCorrente.ForeColor = Color.DarkGreen
                btnInstallaServizio.Enabled = False
                btnAvviaServizio.Enabled = False
                btnStopServizio.Enabled = True
                btnDisinstallaServizio.Enabled = False
            ' Any state not listed above disables all four buttons, so no operation can start
            ' until the state resolves to a known value.
            Case Else
                lblStatoServizioCorrente.ForeColor = Color.DimGray
                btnInstallaServizio.Enabled = False
                btnAvviaServizio.Enabled = False
                btnStopServizio.Enabled = False
                btnDisinstallaServizio.Enabled = False
        End Select
    End Sub

    Private Sub btnAggiornaStatoServizio_Click(sender As Object, e As EventArgs) Handles btnAggiornaStatoServizio.Click
        AggiornaStatoServizioUi()
    End Sub

    ''' <summary>
    ''' This tick fires every 5000 ms once Load has started the timer, so the panel keeps up with
    ''' changes made outside the app.
    ''' </summary>
    Private Sub timerStatoServizio_Tick(sender As Object, e As EventArgs) Handles timerStatoServizio.Tick
        AggiornaStatoServizioUi()
    End Sub

    Private Sub btnInstallaServizio_Click(sender As Object, e As EventArgs) Handles btnInstallaServizio.Click
        ' The state is re-read after every operation, whether it succeeded or failed, so the
        ' buttons reflect the real service state rather than the expected one.
        Dim esito As M14_GestioneServizio.EsitoOperazioneServizio = M14_GestioneServizio.InstallaServizio()
        MostraEsitoServizio(esito)
        AggiornaStatoServizioUi()
    End Sub

    Private Sub btnAvviaServizio_Click(sender As Object, e As EventArgs) Handles btnAvviaServizio.Click
        Dim esito As M14_GestioneServizio.EsitoOperazioneServizio = M14_GestioneServizio.AvviaServizio()
        MostraEsitoServizio(esito)
        AggiornaStatoServizioUi()
    End Sub

    Private Sub btnStopServizio_Click(sender As Object, e As EventArgs) Handles btnStopServizio.Click
        Dim esito As M14_GestioneServizio.EsitoOperazioneServizio = M14_GestioneServizio.StopServizio()
        MostraEsitoServizio(esito)
        AggiornaStatoServizioUi()
    End Sub

    Private Sub btnDisinstallaServizio_Click(sender As Object, e As EventArgs) Handles btnDisinstallaServizio.Click
        ' Only uninstall asks for confirmation, because it removes the automatic nightly backup.
        Dim ris As DialogResult = MessageBox.Show(Me,
            "Sei sicuro di voler disinstallare il servizio '" & M14_GestioneServizio.NomeServizio & "'?" & vbCrLf &
            "Il backup notturno automatico non verra' piu' eseguito.",
            "GestoreCommesse", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If ris <> DialogResult.Yes Then Return
        Dim esito As M14_GestioneServizio.EsitoOperazioneServizio = M14_GestioneServizio.DisinstallaServizio()
        MostraEsitoServizio(esito)
        AggiornaStatoServizioUi()
    End Sub

    Private Sub MostraEsitoServizio(esito As M14_GestioneServizio.EsitoOperazioneServizio)
        ' A cancellation by the user produces no dialog, only a short note in the recurring-backup
        ' status label.
        If esito.AnnullatoDaUtente Then
            lblStatoBackupRicorrente.Text = "Operazione annullata."
            Return
        End If
        ' The same message box is used for success and failure. Only the icon changes, based on
        ' Successo.
        Dim icona As MessageBoxIcon = If(esito.Successo, MessageBoxIcon.Information, MessageBoxIcon.Error)
        MessageBox.Show(Me, esito.Messaggio, "Servizio", MessageBoxButtons.OK, icona)
    End Sub

    ' ------------------------------------------------------------------
    '  Tab "Backup Ricorrente"
    ' ------------------------------------------------------------------

    Private Sub btnSfogliaCartellaNas_Click(sender As Object, e As EventArgs) Handles btnSfogliaCartellaNas.Click
        SfogliaCartellaIn(txtCartellaNasBackup, "Seleziona la cartella NAS dove salvare i backup notturni")
    End Sub

    Private Sub AccodaLogBackupRicorrente(testo As String)
        ' Empty or Nothing text is ignored, so the label keeps the last meaningful message.
        If String.IsNullOrEmpty(testo) Then Return
        Try
            ' Off the UI thread, the method re-posts itself with BeginInvoke. On the second pass
            ' InvokeRequired is False and the label is set directly.
            If Me.InvokeRequired Then
                BeginInvoke(New Action(Of String)(AddressOf AccodaLogBackupRicorrente), testo)
                Return
            End If
            lblStatoBackupRicorrente.Text = testo
        Catch
        End Try
    End Sub

    Private Function FormattaData(d As Date) As String
        ' Date.MinValue is treated as "no date" and shown as "-". Other dates use a 24-hour
        ' year-month-day hour:minute format.
        If d = Date.MinValue Then Return "-"
        Return d.ToString("yyyy-MM-dd HH:mm")
    End Function

    Private Function ArgomentiContengonoPostUpdate() As Boolean
        Try
            ' The list also contains the executable path. The match is exact but ignores case, so
            ' "--POST-UPDATE" is recognised but "--post-update=1" is not.
            For Each arg In Environment.GetCommandLineArgs()
                If String.Equals(arg, "--post-update", StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Catch
        End Try
        Return False
    End Function

    Private Sub btnControllaAggiornamenti_Click(sender As Object, e As EventArgs) Handles btnControllaAggiornamenti.Click
        ' A manual check passes False, while Load calls the same routine with True at startup.
        ControllaAggiornamentiUiAsync(False)
    End Sub

    ''' <summary>
    ''' Da chiamare al boot quando ci si accorge di un flag residuo. Se il flag e'
    ''' presente, chiede all'utente se ripristinare lo stato servizio precedente;
    ''' in caso affermativo prova a riavviarlo. Cancella il flag dopo l'azione.
    ''' </summary>
    Public Sub RipristinaPostUpdate()
        Try
            ' Returning early still runs the Finally block, so the saved flag is cleared even when
            ' it is not set.
            If Not M18_AutoUpdate.LeggiServizioEraRunning() Then Return
            Dim ris As DialogResult = MessageBox.Show(Me,
                "Aggiornamento completato a versione " & VersioneApplicazione & "." & vbCrLf & vbCrLf &
                "Il servizio di backup notturno era attivo prima dell'aggiornamento." & vbCrLf &
                "Vuoi riavviarlo ora? (un prompt UAC)",
                "GestoreCommesse", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            If ris = DialogResult.Yes Then
                Dim esito As M14_GestioneServizio.EsitoOperazioneServizio = M14_GestioneServizio.AvviaServizio()
                ' A cancelled elevation prompt stays silent. Only a real failure shows the
                ' warning.
                If Not esito.Successo AndAlso Not esito.AnnullatoDaUtente Then
                    MessageBox.Show(Me, "Impossibile riavviare il servizio:" & vbCrLf & esito.Messaggio,
                        "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                AggiornaStatoServizioUi()
            End If
        Catch
        Finally
            ' The flag is cleared on every path, including errors, so the restart question is
            ' asked at most once per update.
            M18_AutoUpdate.CancellaServizioEraRunning()
        End Try
    End Sub

    Private Async Sub FormPrincipale_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        IconHelper.ApplyTo(Me)
        Try
            ' The tray icon copies the form icon, and any failure leaves the tray icon unchanged.
            iconaTrayPrincipale.Icon = Me.Icon
        Catch
        End Try

        ' KeyPreview lets the form see key events before the focused control does.
        Me.KeyPreview = True

        ' The log page is taken out of the tab control at startup, so it is not shown.
        If tabPrincipale.TabPages.Contains(paginaLog) Then
            tabPrincipale.TabPages.Remove(paginaLog)
        End If

        ' The default filter runs from midnight seven days ago to 23:59:59 today, which is
        ' tomorrow's midnight minus one second.
        dtpFiltroDal.Value = Date.Today.AddDays(-7)
        dtpFiltroAl.Value = Date.Today.AddDays(1).AddSeconds(-1)

        cmbAlgoritmo.Items.Clear()
        cmbAlgoritmo.Items.AddRange(M00_Avvio.AlgoritmiSupportati)
        cmbDizionario.Items.Clear()
        cmbDizionario.Items.AddRange(M00_Avvio.DizionariSuggeriti)

        PopolaCampiConfigurazione()
        ' The stored value is clamped to 0–240 before assignment, because setting a NumericUpDown
        ' outside its Minimum and Maximum throws.
        numMesiFiltroBackup.Value = ClampValore(M00_Avvio.MesiFiltroBackup, 0, 240)
        AggiornaConteggio(0)

        ' Tooltip esplicativi per i controlli di configurazione.
        toolTipConfig = New ToolTip() With {.AutoPopDelay = 8000, .InitialDelay = 400, .ReshowDelay = 200, .ShowAlways = True}
        toolTipConfig.SetToolTip(numLivelloCompressione, "Livello di compressione 7zip (0 = nessuna, 9 = massima).")
        toolTipConfig.SetToolTip(cmbAlgoritmo, "Algoritmo di compressione. LZMA2 = default robusto, PPMd = ottimo su testo.")
        toolTipConfig.SetToolTip(cmbDizionario, "Dimensione dizionario (-md). Maggiore = piu' compressione e piu' RAM richiesta.")
        toolTipConfig.SetToolTip(chkSolidMode, "Solid mode aumenta la compressione ma rende l'archivio piu' sensibile a corruzioni.")
        toolTipConfig.SetToolTip(numThread, "Numero thread per la compressione. 0 = lascia decidere a 7zip.")
        toolTipConfig.SetToolTip(chkCifraturaHeader, "Cifra anche i nomi file. Richiede una password.")
        toolTipConfig.SetToolTip(txtPassword, "Password applicata all'archivio. Lasciare vuota per nessuna password.")
        toolTipConfig.SetToolTip(txtSplitVolumi, "Spezza l'archivio in volumi (es. 4g, 700m). Vuoto = file unico.")
        toolTipConfig.SetToolTip(numTentativi, "Numero di tentativi totali su una zona prima di dichiararla fallita.")
        toolTipConfig.SetToolTip(chkComprimiStessaLocazione, "Se attivo, l'archivio .7z viene creato accanto alla cartella zona originale (al posto della cartella). Se inattivo, finisce in 'Cartella destinazione compressi' replicando la struttura.")
        toolTipConfig.SetToolTip(chkCancellaCartellaCompressa, "Se attivo (default), la cartella zona originale viene cancellata dopo backup riuscito e verifica hash. Disattivalo per validare manualmente prima della rimozione.")
        toolTipConfig.SetToolTip(chkAvviaConWindows, "Aggiunge un valore in HKCU\Software\Microsoft\Windows\CurrentVersion\Run. L'app parte all'accesso utente. Non richiede privilegi amministratore.")
        toolTipConfig.SetToolTip(chkMinimizzaInTray, "Se attivo (default), chiudere o minimizzare la finestra nasconde l'app nella tray invece di terminarla. Per uscire davvero usa il menu contestuale dell'icona tray.")
        toolTipConfig.SetToolTip(btnVerificaConfigurazione, "Esegue test reali su tutti i percorsi, su 7z.exe e su MySQL.")
        toolTipConfig.SetToolTip(grigliaPostazioni, "Anagrafica PC dell'ufficio (tabella MySQL 'postazioni'). Si configura una sola volta da una qualsiasi postazione.")
        toolTipConfig.SetToolTip(btnAggiungiPostazioneCorrente, "Aggiunge una riga preimpostata con il nome di questo PC (" & M00_Avvio.NomePcEffettivo & ").")
        toolTipConfig.SetToolTip(btnSalvaPostazioni, "Salva tutte le modifiche dell'anagrafica nel database.")
        toolTipConfig.SetToolTip(btnRicaricaPostazioni, "Annulla le modifiche locali e ricarica la tabella dal database.")
        toolTipConfig.SetToolTip(numIntervalloScansione, "Ogni quanti minuti scansionare la cartella locale e aggiornare il DB. 0 = solo manuale.")
        toolTipConfig.SetToolTip(numGiorniAgente, "Giorni concessi all'agente di pulizia per rimuovere file rimasti bloccati post-spostamento.")
        toolTipConfig.SetToolTip(txtMySqlPassword, "Inserisci la password e premi 'Salva configurazione' per cifrarla (DPAPI) nell'XML.")
        toolTipConfig.SetToolTip(btnTestConnessioneMySql, "Connessione di prova al server MySQL con i parametri attuali.")
        toolTipConfig.SetToolTip(btnInizializzaDatabase, "Crea le tabelle zone_index e zone_superstiti nel database configurato. Idempotente: si puo' rilanciare senza rischi.")

        AggiornaIndicatoriLeggeri()
        lblStato.Text = "Pronto. Verifica la configurazione e poi vai su 'Backup Compressi'."

        ' Carica le postazioni dal DB.
        Await CaricaPostazioniDaDb()

        ' Se la password MySQL cifrata e' disponibile, carica le impostazioni salvate
        ' in DB e, se caricate, ripopola i campi UI.
        If Not String.IsNullOrEmpty(M00_Avvio.MySqlPasswordCifrata) Then
            ' Settings stored in the database can only be read once an encrypted MySQL password
            ' exists. When they load, the fields are filled again, replacing the values shown
            ' above.
            Dim caricato As Boolean = Await M01_Configurazione.CaricaConfigurazioneDaDb()
            ' This second fill overwrites the values shown from the local configuration with those
            ' loaded from the database.
            If caricato Then
                PopolaCampiConfigurazione()
            End If
        End If

        ' Applica l'impostazione "Avvia con Windows" salvata.
        M00_Avvio.ApplicaAvvioWindows()

        ' Configura la scansione zone e l'agente di pulizia (timer periodico, 30 min).
        ConfiguraTimerScansioneZone()
        ' 30 × 60 × 1000 = 1,800,000 ms, so the cleanup agent runs every half hour.
        timerAgentePulizia.Interval = 30 * 60 * 1000
        timerAgentePulizia.Start()

        ' Pannello "Servizio": poll periodico per aggiornare lo stato.
        timerStatoServizio.Interval = 5000
        ' An immediate refresh makes the service panel correct at once, instead of only after the
        ' first 5-second tick.
        AggiornaStatoServizioUi()
        timerStatoServizio.Start()

        ' Carica la griglia "Backup Ricorrente".
        Await CaricaGrigliaBackupRicorrente()

        ' Inizializza WebView2 per la "Copia Zone".
        Await InizializzaWebViewCopiaZone()

        ' Post-update: se l'avvio e' avvenuto con --post-update, l'utente puo'
        ' scegliere se riavviare il servizio.
        If ArgomentiContengonoPostUpdate() Then
            ' The post-update prompt appears only after the awaited loading steps above have
            ' finished, when the service buttons it refreshes are already set up.
            RipristinaPostUpdate()
        End If

        ' Controllo aggiornamenti in background: non blocca l'avvio.
        ControllaAggiornamentiUiAsync(True)
    End Sub

    Private Async Sub timerAgentePulizia_Tick(sender As Object, e As EventArgs) Handles timerAgentePulizia.Tick
        ' The timer passes False and the "run now" button passes True to the same cycle.
        Await EseguiCicloAgente(False)
    End Sub

    Private Async Sub btnEseguiCicloAgenteOra_Click(sender As Object, e As EventArgs) Handles btnEseguiCicloAgenteOra.Click
        Await EseguiCicloAgente(True)
    End Sub

End Class
