Imports GestoreCommesse.M00_Avvio
Imports GestoreCommesse.M09_ScansioneZone
Imports GestoreCommesse.M12_AgentePulizia

Partial Public Class FormPrincipale
    Inherits Form

    Private Async Function EseguiCicloAgente(manuale As Boolean) As Task
        ' The Await below hands control back to the UI thread while a cycle runs, so a timer tick
        ' or button press can re-enter here; this flag makes those calls return at once.
        If cicloAgenteInCorso Then Exit Function
        ' Salvaguardia: se MySQL non e' configurato interamente, NON
        ' eseguiamo il ciclo (cancellerebbe i file senza poter
        ' scrivere i report). L'utente deve andare in Impostazioni
        ' e inserire almeno la password MySQL.
        If String.IsNullOrEmpty(MySqlPasswordCifrata) Then
            AggiornaStatoAgente("MySQL non configurato (password vuota) - agente in pausa.")
            AccodaLogAgenteSicuro("MySQL non configurato: salto il ciclo (configura la password e premi 'Esegui ciclo ora').")
            Exit Function
        End If
        ' The flag is set only after the password check, so a skipped cycle never leaves it stuck
        ' on and never blocks a later attempt.
        cicloAgenteInCorso = True
        Try
            AggiornaStatoAgente(If(manuale, "Ciclo manuale in corso...", "Ciclo automatico in corso..."))
            Dim esito As EsitoCicloAgente = Await EseguiCiclo(AddressOf AccodaLogAgenteSicuro)
            Dim msg As String
            If esito.Successo Then
                ' The escaped colons print literally, whatever the culture's time separator is.
                msg = $"OK - {esito.SuperstitiTrovati} superstiti, {esito.FileCancellati} cancellati, {esito.FileAncoraBloccati} bloccati, {esito.ReportScaduti} scaduti. {Date.Now:HH\:mm\:ss}"
            Else
                msg = "Ultimo errore: " & esito.Messaggio & " (" & Date.Now.ToString("HH:mm:ss") & ")"
            End If
            AggiornaStatoAgente(msg)
        Catch ex As Exception
            AggiornaStatoAgente("Errore inatteso: " & ex.Message)
            AccodaLogAgenteSicuro("Eccezione nel ciclo agente: " & ex.Message)
        Finally
            ' The reset sits in Finally so an exception cannot leave every later cycle permanently
            ' skipped.
            cicloAgenteInCorso = False
        End Try
    End Function

    Private Async Sub timerScansioneZone_Tick(sender As Object, e As EventArgs) Handles timerScansioneZone.Tick
        Await EseguiScansioneZoneSeNecessario(manuale:=False)
    End Sub

    Private Async Function EseguiScansioneZoneSeNecessario(manuale As Boolean) As Task
        ' This is the same re-entrancy guard as the agent cycle, with its own flag.
        If scansioneZoneInCorso Then Exit Function
        ' Salvaguardia: senza MySQL configurato la scansione e'
        ' inutile (non avrebbe dove scrivere le zone) e a ogni
        ' giro riproverebbe creando rumore nel log. Diciamolo
        ' al volo, in modo chiaro, e basta.
        If String.IsNullOrEmpty(MySqlPasswordCifrata) Then
            lblStatoScansioneZone.Text = "Indice zone: MySQL non configurato"
            AccodaLogAgenteSicuro("Indice zone: MySQL non configurato, scansione saltata.")
            ' Only a manual run shows a dialog; timer ticks update the label and log, so an
            ' unattended form never stacks popups.
            If manuale Then
                MessageBox.Show(Me, "Configura host/utente/password MySQL nella tab Configurazione, poi premi 'Test connessione' e 'Salva configurazione'.", "Indice zone", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Exit Function
        End If
        scansioneZoneInCorso = True
        Try
            lblStatoScansioneZone.Text = "Indice zone: scansione in corso..."
            Dim esito = Await EseguiScansioneLocale(AddressOf AccodaLogAgenteSicuro, AddressOf AggiornaProgressoScansione)
            If esito.Successo Then
                lblStatoScansioneZone.Text = $"Indice zone: {esito.ZoneTrovate} zone, {esito.ZoneRimosseDB} rimozioni, {esito.DurataMs:N0} ms - {Date.Now.ToString("HH:mm:ss")}"
            Else
                lblStatoScansioneZone.Text = "Indice zone: errore (" & esito.Messaggio & ")"
                If manuale Then
                    MessageBox.Show(Me, esito.Messaggio, "Scansione zone", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        Catch ex As Exception
            lblStatoScansioneZone.Text = "Indice zone: errore - " & ex.Message
        Finally
            scansioneZoneInCorso = False
        End Try
    End Function

    ''' <summary>
    ''' Avanzamento della scansione zone (commesse fatte, totale), chiamabile da qualsiasi thread:
    ''' aggiorna la barra di stato e lo inoltra alla pagina Copia Zone.
    ''' </summary>
    Private Async Sub AggiornaProgressoScansione(fatte As Integer, totale As Integer)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Integer, Integer)(AddressOf AggiornaProgressoScansione), fatte, totale)
            Return
        End If
        Dim testo As String = $"Indice zone: scansione {fatte}/{totale} commesse..."
        lblStatoScansioneZone.Text = testo
        Await InviaAlBrowser(M10_PonteJavaScript.CodificaAvanzamentoScansione(testo))
    End Sub
End Class
