' Handles the zone index refresh and zone move requests coming from the embedded WebView2 page,
' plus the buttons of the recurring backup tab. Slow work (the move and the backup cycle) runs via
' Task.Run, and the awaiting handler then updates labels. Every reply to the page goes through
' InviaAlBrowser as a JSON payload passed to a script call. The flags spostamentoInCorso and
' cicloBackupRicorrenteInCorso keep a second move or a second backup cycle from starting while one
' is still running.
Imports System.IO
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports GestoreCommesse.M00_Avvio
Imports GestoreCommesse.M01_Configurazione
Imports GestoreCommesse.M10_PonteJavaScript
Imports GestoreCommesse.M11_SpostamentoZona
Imports GestoreCommesse.M15_BackupRicorrente

Partial Public Class FormPrincipale
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rescans the zones, then only tells the page to repeat its search rather than sending it the
    ''' refreshed data.
    ''' </summary>
    Private Async Function GestisciAggiornaIndice() As Task

        Await EseguiScansioneZoneSeNecessario(True)
        Await InviaAlBrowser(CodificaInfo("Scansione locale completata. Ripeti la ricerca per vedere i dati aggiornati."))
    End Function

    Private Async Function GestisciRichiestaSpostamento(messaggio As MessaggioInArrivo) As Task
        Dim richiesta = EstraiRichiestaSpostamento(messaggio)
        ' The comparison ignores case, so an owner of "ABC" is rejected when NomeUtente is "abc".
        If String.Equals(richiesta.Proprietario, NomeUtente, StringComparison.OrdinalIgnoreCase) Then
            Await InviaAlBrowser(CodificaErrore("Non puoi spostare a te stesso una zona che e' gia' tua."))
            Return
        End If
        ' The check and the set below run with no Await between them, so two requests cannot both
        ' get past this point.
        If spostamentoInCorso Then
            Await InviaAlBrowser(CodificaErrore("Spostamento gia' in corso. Attendere il completamento."))
            Return
        End If
        spostamentoInCorso = True
        Dim esito As EsitoSpostamento
        Try

            ' The two callbacks let the move report log lines and progress while it runs off the
            ' UI thread.
            esito = Await Task.Run(Function() EseguiSpostamento(richiesta, AddressOf AccodaLogAgenteSicuro,
                                                                  AddressOf InviaAvanzamentoSpostamentoSicuro))
            Await InviaAlBrowser(CodificaEsitoSpostamento(esito))
            lblStatoCopiaZone.Text = If(esito.Successo,
                "  Spostamento OK: " & esito.FileCopiati.ToString & " file copiati, " & esito.FileSuperstiti.ToString & " superstiti.",
                "  Spostamento fallito: " & esito.Messaggio)
        Finally
            ' Runs even if the move throws, so a failure never leaves later requests blocked; the
            ' exception still reaches the caller.
            spostamentoInCorso = False
        End Try
    End Function

    ''' <summary>
    ''' Async Sub fits the progress callback signature; the caller does not wait for the send, and
    ''' the phase is always "copia".
    ''' </summary>
    Private Async Sub InviaAvanzamentoSpostamento(fileFatti As Integer, fileTotali As Integer)
        Await InviaAlBrowser(CodificaAvanzamentoSpostamento(fileFatti, fileTotali, "copia"))
    End Sub

    Private Async Function InviaAlBrowser(jsonPayload As String) As Task
        If webViewPronta AndAlso vistaWebCopiaZone.CoreWebView2 IsNot Nothing Then

            ' The payload is inserted verbatim as a JavaScript argument, so it must be a valid
            ' literal; the && guard makes the call a no-op when the page has not defined
            ' window.applicazione.
            Dim comandoJavaScript As String = "window.applicazione && window.applicazione.ricevi(" & jsonPayload & ");"
            Try

                Await vistaWebCopiaZone.CoreWebView2.ExecuteScriptAsync(comandoJavaScript)
            Catch errore As Exception

                ' Bridge errors are shown on the main status label and swallowed, so awaiting
                ' callers never fail because of them; when the view is not ready the message is
                ' dropped.
                lblStato.Text = "Errore bridge WebView2: " & errore.Message
            End Try
        End If

    End Function

    #Region "Tab Backup ricorrenti (M15)"

    Private Async Sub btnSalvaConfigBackupRicorrente_Click(sender As Object, e As EventArgs) Handles btnSalvaConfigBackupRicorrente.Click

        If String.IsNullOrEmpty(MySqlPasswordCifrata) Then

            MessageBox.Show(Me, "MySQL non e' configurato: la configurazione del backup notturno vive sul DB." & vbCrLf &
                            "Completa prima la configurazione MySQL nella tab Configurazione.",
                            "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The first snapshot must be taken before the UI values are applied, otherwise both
        ' snapshots match and no differences are logged.
        Dim snapshotPrima As Dictionary(Of String, String) = ProduciSnapshotConfigurazione()
        AggiornaConfigurazioneDaUi()
        Dim snapshotDopo As Dictionary(Of String, String) = ProduciSnapshotConfigurazione()

        Try

            Await SalvaConfigurazioneSuDb()

            ' A logging failure does not turn an already completed save into an error.
            Try

                Await LoggaDifferenzeConfigurazione(snapshotPrima, snapshotDopo)
            Catch

                ' log best-effort
            End Try

            lblStatoBackupRicorrente.Text = "Configurazione backup salvata."
            MessageBox.Show(Me, "Configurazione salvata. Il servizio rileggera' la nuova configurazione al prossimo tick (entro 60s).",
                            "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch errore As Exception

            MessageBox.Show(Me, "Errore salvataggio: " & errore.Message,
                            "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Async Sub btnEseguiBackupOra_Click(sender As Object, e As EventArgs) Handles btnEseguiBackupOra.Click

        ' The flag and the disabled button together stop a second cycle while one is running.
        If cicloBackupRicorrenteInCorso Then Return
        cicloBackupRicorrenteInCorso = True
        btnEseguiBackupOra.Enabled = False

        Try

            lblStatoBackupRicorrente.Text = "Backup in corso (vedi servizio_*.log per i dettagli)..."
            Dim esito = Await Task.Run(Function() EseguiCicloNotturno(AddressOf AccodaLogBackupRicorrente))
            lblStatoBackupRicorrente.Text = esito.Messaggio
            ' The grid reloads only after the cycle ends, so it includes the new backup; a reload
            ' error is shown like a cycle error.
            Await CaricaGrigliaBackupRicorrente()
        Catch errore As Exception

            lblStatoBackupRicorrente.Text = "Errore: " & errore.Message
        Finally

            cicloBackupRicorrenteInCorso = False
            btnEseguiBackupOra.Enabled = True
        End Try

    End Sub

    Private Async Sub btnAggiornaGrigliaBackup_Click(sender As Object, e As EventArgs) Handles btnAggiornaGrigliaBackup.Click

        Await CaricaGrigliaBackupRicorrente()

    End Sub

    #End Region

End Class
