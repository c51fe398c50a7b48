' Handles three configuration buttons on the main form: database initialization, a MySQL
' connection test and a full configuration check. Initialization checks the schema, may drop and
' recreate tables after a Yes/No/Cancel prompt, runs AssicuraSchema, checks the schema again and
' builds a summary from both checks. Both MySQL handlers briefly put the encrypted text of the
' password box into the shared M00_Avvio.MySqlPasswordCifrata and put the old value back
' afterwards. Each handler first copies the form fields into the configuration and disables its
' buttons while it awaits, so a second click cannot start overlapping work.
Partial Public Class FormPrincipale
    Inherits Form


    ' ============================================================
    '  CONFIGURAZIONE: PULSANTE "INIZIALIZZA DATABASE"
    ' ============================================================

    Private Async Sub btnInizializzaDatabase_Click(sender As Object, e As EventArgs) Handles btnInizializzaDatabase.Click
        ' Runs first so the M08 calls below read the values now shown in the form, not values
        ' saved earlier.
        AggiornaConfigurazioneDaUi()

        ' GestionePassword: l'utente puo' aver appena digitato una nuova password in
        ' chiaro. Prima delle operazioni MySQL la cifriamo cosi' CostruisciConnectionString riesce a
        ' decifrarla. Se l'utente apre il pannello e non cambia nulla, MySqlPasswordCifrata
        ' resta invariata.
        Dim passwordCifrataOriginale As String = M00_Avvio.MySqlPasswordCifrata
        ' An empty box keeps the stored encrypted password. A non-empty box replaces it only until
        ' the Finally block restores passwordCifrataOriginale.
        If txtMySqlPassword.Text.Length > 0 Then
            M00_Avvio.MySqlPasswordCifrata = M07_Cifratura.Cifra(txtMySqlPassword.Text)
        End If

        ' Both MySQL buttons stay disabled through every await, so a test cannot run while tables
        ' are being dropped or altered.
        btnInizializzaDatabase.Enabled = False
        btnTestConnessioneMySql.Enabled = False
        lblStato.Text = "Verifica schema database in corso..."

        ' This outer Try exists for its Finally, so every Return below still restores the password
        ' and re-enables both buttons.
        Try
            Dim risultato As M08_DatabaseZone.RisultatoVerificaSchema = Nothing
            Try
                ' If this throws, risultato stays Nothing, and the Return in the Catch stops the
                ' code below from reading it.
                risultato = Await M08_DatabaseZone.VerificaSchemaTabelle()
            Catch ex As Exception
                indMySql.BackColor = ColoreErrore
                lblStato.Text = "Verifica fallita: " & ex.Message
                ' The hint is added to the dialog only when SuggerimentoErroreMySql returns a
                ' non-empty string.
                Dim suggerimento As String = M08_DatabaseZone.SuggerimentoErroreMySql(ex.Message)
                Dim msg As String = "Connessione/verifica MySQL fallita:" & vbCrLf & vbCrLf & ex.Message
                If suggerimento.Length > 0 Then msg &= vbCrLf & vbCrLf & suggerimento
                MessageBox.Show(Me, msg, "Inizializza database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            ' The prompt appears only when this list is non-empty. Otherwise control goes straight
            ' to AssicuraSchema and haRicreato stays False.
            Dim tabelleDaRicreare As List(Of String) = risultato.TabelleDaRicreare
            Dim haRicreato As Boolean = False

            If tabelleDaRicreare.Count > 0 Then
                ' --- RICREAZIONE con conferma utente (caso sicuro) ---
                ' Una tabella va ricreata solo se ha una colonna con TIPO ERRATO: ALTER non sa
                ' convertire i tipi in modo sicuro e potrebbe lasciare dati in stato inconsistente.
                ' Per le altre discrepanze (colonne mancanti) basta l'ALTER TABLE ADD: la migrazione
                ' e' automatica e non cancella dati.
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine("Lo schema attuale del database ha discrepanze rispetto a quello atteso:")
                sb.AppendLine()
                ' The dialog lists every discrepancy found, not only those that force a table to
                ' be recreated.
                For Each d As M08_DatabaseZone.DiscrepanzaSchema In risultato.Discrepanze
                    sb.AppendLine("  - " & d.Descrizione())
                Next
                sb.AppendLine()
                sb.AppendLine("Le colonne con TIPO ERRATO non sono migrabili in modo sicuro:")
                sb.AppendLine("le tabelle interessate vanno ricreate (DROP + CREATE).")
                sb.AppendLine()
                sb.AppendLine("Tabelle da ricreare: " & String.Join(", ", tabelleDaRicreare))
                sb.AppendLine()
                sb.AppendLine("ATTENZIONE: ricreando le tabelle si CANCELLANO i dati gia' presenti")
                sb.AppendLine("(le altre tabelle non in elenco restano intatte).")
                sb.AppendLine()
                sb.AppendLine("Procedere?")
                sb.AppendLine("  Si      = DROP + CREATE delle tabelle elencate, poi crea le mancanti")
                sb.AppendLine("  No      = lascia stare, prova solo a migrare colonne mancanti")
                sb.AppendLine("  Annulla = nessuna modifica")

                Dim scelta As DialogResult = MessageBox.Show(Me, sb.ToString(), "Discrepanze schema rilevate",
                                                             MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
                ' Cancel returns before anything is changed. No falls through to AssicuraSchema
                ' with no table dropped.
                If scelta = DialogResult.Cancel Then
                    lblStato.Text = "Inizializzazione annullata dall'utente."
                    Return
                End If
                If scelta = DialogResult.Yes Then
                    ' Tables are recreated one at a time. If one fails, the loop and the handler
                    ' stop, tables recreated earlier stay recreated, and AssicuraSchema is not
                    ' run.
                    For Each nomeTabella As String In tabelleDaRicreare
                        lblStato.Text = "DROP TABLE " & nomeTabella & "..."
                        Try
                            Await M08_DatabaseZone.RicreaTabella(nomeTabella)
                        Catch exDrop As Exception
                            indMySql.BackColor = ColoreErrore
                            lblStato.Text = "DROP fallito su " & nomeTabella & ": " & exDrop.Message
                            MessageBox.Show(Me, "DROP TABLE fallito su " & nomeTabella & ":" & vbCrLf & vbCrLf & exDrop.Message, "Inizializza database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End Try
                    Next
                    ' This is set only after every listed table was recreated, and it is used only
                    ' for the summary line.
                    haRicreato = True
                End If
            End If

            lblStato.Text = "Creazione/migrazione tabelle in corso..."

            Try
                ' Reached on the Yes and No paths and when nothing needs recreating, so missing
                ' tables and columns are created here in each case.
                Await M08_DatabaseZone.AssicuraSchema()
            Catch ex As Exception
                indMySql.BackColor = ColoreErrore
                lblStato.Text = "Inizializzazione fallita: " & ex.Message
                Dim suggerimento As String = M08_DatabaseZone.SuggerimentoErroreMySql(ex.Message)
                Dim msg As String = "Inizializzazione fallita." & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Controlla che:" & vbCrLf & "  - il server MySQL sia raggiungibile" & vbCrLf & "  - il database '" & M00_Avvio.MySqlDatabase & "' esista" & vbCrLf & "  - l'utente '" & M00_Avvio.MySqlUtente & "' abbia i permessi CREATE/ALTER/DROP"
                If suggerimento.Length > 0 Then msg &= vbCrLf & vbCrLf & suggerimento
                MessageBox.Show(Me, msg, "Inizializza database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            ' This second check reflects the schema after migration. Leftover discrepancies turn
            ' the indicator to warning, not error; a failed check is reported like the first one.
            Dim risultatoPost As M08_DatabaseZone.RisultatoVerificaSchema = Nothing
            Try
                ' A second check on the schema as it is now, so the indicator and the warning list
                ' reflect the result rather than the plan.
                risultatoPost = Await M08_DatabaseZone.VerificaSchemaTabelle()
            Catch ex As Exception
                indMySql.BackColor = ColoreErrore
                lblStato.Text = "Verifica finale fallita: " & ex.Message
                MessageBox.Show(Me, "Verifica finale dello schema fallita:" & vbCrLf & vbCrLf & ex.Message, "Inizializza database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            ' Leftover discrepancies give the warning colour, not the error colour. The error
            ' colour is kept for exceptions.
            indMySql.BackColor = If(risultatoPost.HaProblemi, ColoreAvviso, ColoreOk)

            ' Riepilogo delle modifiche effettuate, calcolato confrontando prima e dopo.
            Dim riepilogo As New System.Text.StringBuilder()
            riepilogo.AppendLine("Inizializzazione database completata.")
            riepilogo.AppendLine()
            ' The counts come from the first check, not from what AssicuraSchema reports. For
            ' example, 2 "tabella_mancante" and 3 "colonna_mancante" entries give "Tabelle create:
            ' 2" and "Colonne aggiunte: 3", even if some still show in the post-check list below.
            ' Discrepancies of other types show up only through the recreated-tables line.
            If risultato.Discrepanze.Count = 0 Then
                riepilogo.AppendLine("Schema gia' allineato: nessuna modifica necessaria.")
            Else
                Dim inizialiMancanti As Integer = risultato.Discrepanze.Where(Function(d) d.Tipo = "tabella_mancante").Count()
                Dim inizialiColonneAggiunte As Integer = risultato.Discrepanze.Where(Function(d) d.Tipo = "colonna_mancante").Count()
                If inizialiMancanti > 0 Then riepilogo.AppendLine("  - Tabelle create: " & inizialiMancanti.ToString())
                If inizialiColonneAggiunte > 0 Then riepilogo.AppendLine("  - Colonne aggiunte (ALTER ADD): " & inizialiColonneAggiunte.ToString())
                ' The count is the length of the list from the first check, shown only when the
                ' Yes path finished.
                If haRicreato Then riepilogo.AppendLine("  - Tabelle ricreate (DROP+CREATE): " & tabelleDaRicreare.Count.ToString())
            End If
            ' Lists what the second check still finds, for example wrong-type columns left in
            ' place after choosing No.
            If risultatoPost.HaProblemi Then
                riepilogo.AppendLine()
                riepilogo.AppendLine("ATTENZIONE: dopo l'inizializzazione restano discrepanze:")
                For Each d As M08_DatabaseZone.DiscrepanzaSchema In risultatoPost.Discrepanze
                    riepilogo.AppendLine("  - " & d.Descrizione())
                Next
            End If
            lblStato.Text = If(risultatoPost.HaProblemi, "Database inizializzato con avvisi.", "Database inizializzato correttamente.")
            MessageBox.Show(Me, riepilogo.ToString(), "Inizializza database", MessageBoxButtons.OK, If(risultatoPost.HaProblemi, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        Finally
            ' Restores the previous encrypted password on every path, so the clear-text box never
            ' changes the saved configuration here.
            M00_Avvio.MySqlPasswordCifrata = passwordCifrataOriginale
            btnInizializzaDatabase.Enabled = True
            btnTestConnessioneMySql.Enabled = True
        End Try
    End Sub

    '
    ' TEST CONNESSIONE MYSQL (semplice, indipendente dai permessi)
    '
    Private Async Sub btnTestConnessioneMySql_Click(sender As Object, e As EventArgs) Handles btnTestConnessioneMySql.Click
        '
        ' Verifica la connettivita' verso MySQL senza privilegi avanzati: server,
        ' credenziali e database raggiungibile. Usa sempre SELECT 1 e non richiede
        ' CREATE/ALTER, quindi funziona anche per utenti con grant "ristretti".
        '
        AggiornaConfigurazioneDaUi()

        ' GestionePassword: se l'utente ha appena digitato una nuova password in
        ' chiaro nella casella, la cifriamo al volo prima del test cosi' CostruisciConnectionString
        ' riesce a decifrarla.
        Dim passwordCifrataOriginale As String = M00_Avvio.MySqlPasswordCifrata
        ' Uses the same temporary swap as initialization, so the test runs with what is typed now
        ' and a blank box uses the stored password.
        If txtMySqlPassword.Text.Length > 0 Then
            M00_Avvio.MySqlPasswordCifrata = M07_Cifratura.Cifra(txtMySqlPassword.Text)
        End If

        btnTestConnessioneMySql.Enabled = False
        ' Resets the indicator to neutral so a colour from an earlier run does not remain during
        ' the test.
        indMySql.BackColor = ColoreNeutro
        lblStato.Text = "Test connessione MySQL in corso..."

        ' TestaConnessione returns its result as an object with Successo and Messaggio, so this
        ' handler has no Try block of its own.
        Dim esito As M08_DatabaseZone.EsitoTestConnessione = Await M08_DatabaseZone.TestaConnessione()

        ' Ripristino la password originale al termine del test
        M00_Avvio.MySqlPasswordCifrata = passwordCifrataOriginale
        btnTestConnessioneMySql.Enabled = True

        If esito.Successo Then
            indMySql.BackColor = ColoreOk
            lblStato.Text = esito.Messaggio
            MessageBox.Show(Me, esito.Messaggio, "Test connessione MySQL", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            indMySql.BackColor = ColoreErrore
            lblStato.Text = esito.Messaggio
            ' The hint is worked out from the message text of the failed result, the same way the
            ' initialization handler does it with exception messages.
            Dim suggerimento As String = M08_DatabaseZone.SuggerimentoErroreMySql(esito.Messaggio)
            Dim msg As String = esito.Messaggio
            If suggerimento.Length > 0 Then msg &= vbCrLf & vbCrLf & suggerimento
            MessageBox.Show(Me, msg, "Test connessione MySQL", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    '
    ' VERIFICA CONFIGURAZIONE
    '
    Private Async Sub btnVerificaConfigurazione_Click(sender As Object, e As EventArgs) Handles btnVerificaConfigurazione.Click
        ' Unlike the MySQL handlers, this one does not swap in the password box contents, so the
        ' MySQL part of the check uses the stored MySqlPasswordCifrata.
        AggiornaConfigurazioneDaUi()
        btnVerificaConfigurazione.Enabled = False
        btnSalvaConfigurazione.Enabled = False
        lblStato.Text = "Verifica in corso..."
        ' All indicators are set to neutral first, so colours from an earlier check are not
        ' mistaken for the result of this one.
        ImpostaTuttiIndicatori(ColoreNeutro)
        Dim risultato As M06_VerificaConfigurazione.RisultatoVerificaCompleta = Await M06_VerificaConfigurazione.EseguiVerificaCompleta()
        ' Each of the five indicators is set from its own part of the combined result, so one
        ' failing check does not hide the others.
        ApplicaIndicatore(indCartellaProgetti, risultato.CartellaProgetti)
        ApplicaIndicatore(indCartellaTemporanea, risultato.CartellaTemporanea)
        ApplicaIndicatore(indCartellaDestinazione, risultato.CartellaDestinazione)
        ApplicaIndicatore(indCartellaLog, risultato.CartellaLog)
        ApplicaIndicatore(indMySql, risultato.MySql)
        btnVerificaConfigurazione.Enabled = True
        btnSalvaConfigurazione.Enabled = True
        ' TuttoOk sets both the dialog title and its icon. The status label is updated only after
        ' the dialog is closed.
        Dim stato As String = If(risultato.TuttoOk, "Verifica configurazione: OK", "Verifica configurazione: ci sono problemi")
        Dim icona As MessageBoxIcon = If(risultato.TuttoOk, MessageBoxIcon.Information, MessageBoxIcon.Warning)
        MessageBox.Show(Me, risultato.ComponiRiepilogo(), stato, MessageBoxButtons.OK, icona)
        lblStato.Text = stato
    End Sub

End Class
