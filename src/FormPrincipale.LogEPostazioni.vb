' Implements the log and workstation tabs of the main form on top of the M08_DatabaseZone
' routines. Both loaders first check M00_Avvio.MySqlPasswordCifrata and skip the database entirely
' when it is empty. The log delete handlers confirm with the user, delete, then call CaricaLogDaDb
' to rebuild the grid. Each button is disabled while its awaited call runs and re-enabled in a
' Finally block. Workstation rows keep their database key in Row.Tag, which the remove handler
' uses instead of the visible cell.
Partial Public Class FormPrincipale
    Inherits Form

    ''' <summary>
    ''' Rebuilds the log grid from the current filter controls and asks the reader for at most 5000
    ''' rows. Read errors go to a dialog.
    ''' </summary>
    Private Async Function CaricaLogDaDb() As Task

        ' An empty stored password counts as not configured, so the grid is emptied before
        ' returning.
        If String.IsNullOrEmpty(M00_Avvio.MySqlPasswordCifrata) Then
            grigliaLog.Rows.Clear()
            MessageBox.Show(Me, "MySQL non configurato: niente log disponibile.", "Log",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Filtri correnti dalla GUI
        Dim filtroTipo As String = ""
        ' With no selection or "(tutti)" selected, an empty string is passed as the type filter.
        If cmbFiltroTipoLog.SelectedItem IsNot Nothing AndAlso cmbFiltroTipoLog.SelectedItem.ToString() <> "(tutti)" Then
            filtroTipo = cmbFiltroTipoLog.SelectedItem.ToString()
        End If

        ' This disables the button to prevent a second refresh while the query is awaited. The
        ' early return above happens before this, so it never leaves the button disabled.
        btnAggiornaLog.Enabled = False
        Try
            Dim righe As List(Of M08_DatabaseZone.RigaLog) = Await M08_DatabaseZone.LeggiLogUnificato(filtroTipo, dtpFiltroDal.Value, dtpFiltroAl.Value, txtFiltroContiene.Text.Trim(), 5000)
            ' The grid is cleared only after the read succeeds, so a failed query keeps the
            ' previous rows on screen.
            grigliaLog.Rows.Clear()
            For Each r As M08_DatabaseZone.RigaLog In righe
                Dim idx As Integer = grigliaLog.Rows.Add()
                Dim row As DataGridViewRow = grigliaLog.Rows(idx)
                row.Cells(colLogData.Index).Value = r.DataEvento.ToString("yyyy-MM-dd HH:mm:ss")
                row.Cells(colLogPc.Index).Value = r.NomePc
                row.Cells(colLogUtente.Index).Value = r.UtenteWindows
                row.Cells(colLogTipo.Index).Value = r.Tipo
                row.Cells(colLogEsito.Index).Value = r.Esito
                row.Cells(colLogRiferimento.Index).Value = r.Riferimento
                row.Cells(colLogMessaggio.Index).Value = r.Messaggio

                ' The comparison ignores case, so "Errore" and "ERRORE" rows are also tinted light
                ' red.
                If String.Equals(r.Esito, "errore", StringComparison.OrdinalIgnoreCase) Then
                    row.DefaultCellStyle.BackColor = Color.FromArgb(255, 240, 240)
                End If
            Next
            lblStato.Text = "Caricati " & righe.Count.ToString() & " log dal DB."
        Catch ex As Exception
            MessageBox.Show(Me, "Errore lettura log: " & ex.Message, "Log",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnAggiornaLog.Enabled = True
        End Try
    End Function

    Private Async Sub btnRimuoviLogVecchi_Click(sender As Object, e As EventArgs) _
        Handles btnRimuoviLogVecchi.Click

        If MessageBox.Show(Me,
            "Rimuovere tutti i log con data antecedente a 30 giorni fa?" & vbCrLf & vbCrLf &
            "L'operazione e' irreversibile.",
            "Pulizia log", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        btnRimuoviLogVecchi.Enabled = False
        Try
            ' The cutoff keeps the current time of day. Run at 15:00, it removes entries before
            ' 15:00 thirty days ago and keeps later ones from that day.
            Dim cancellate As Long = Await M08_DatabaseZone.RimuoviLogPrimaDi(DateTime.Now.AddDays(-30))
            lblStato.Text = "Log rimossi (> 30 giorni): " & cancellate.ToString()
            ' A successful reload overwrites lblStato with its own "Caricati N log" message.
            ' Reload errors are caught inside CaricaLogDaDb, so this Catch mainly sees deletion
            ' failures.
            Await CaricaLogDaDb()
        Catch ex As Exception
            MessageBox.Show(Me, "Errore: " & ex.Message, "Pulizia log",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnRimuoviLogVecchi.Enabled = True
        End Try
    End Sub

    Private Async Sub btnCancellaTuttiLog_Click(sender As Object, e As EventArgs) _
        Handles btnCancellaTuttiLog.Click

        If MessageBox.Show(Me,
            "Cancellare TUTTI i log da tutte le 4 tabelle?" & vbCrLf & vbCrLf &
            "L'operazione e' irreversibile.",
            "Cancella TUTTI i log", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return
        End If

        btnCancellaTuttiLog.Enabled = False
        Try
            Dim cancellate As Long = Await M08_DatabaseZone.CancellaTuttiLog()
            lblStato.Text = "Log totalmente cancellati: " & cancellate.ToString() & " righe rimosse."
            ' As in the 30-day cleanup, the reload replaces the count message on success.
            Await CaricaLogDaDb()
        Catch ex As Exception
            MessageBox.Show(Me, "Errore: " & ex.Message, "Cancella TUTTI i log",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnCancellaTuttiLog.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the log loader, this clears the grid first, so both the unconfigured case and a read
    ''' error leave it empty. The reason is shown in lblQuestaPostazione instead of a dialog.
    ''' </summary>
    Private Async Function CaricaPostazioniDaDb() As Task

        grigliaPostazioni.Rows.Clear()

        If String.IsNullOrEmpty(M00_Avvio.MySqlPasswordCifrata) Then
            lblQuestaPostazione.Text = "Postazione corrente: " & M00_Avvio.NomePcEffettivo &
                                      "   --   (MySQL non configurato: la lista non e' disponibile)"
            Return
        End If

        Dim lista As List(Of M08_DatabaseZone.Postazione) = Nothing
        Try
            lista = Await M08_DatabaseZone.LeggiPostazioni()
        Catch ex As Exception
            lblQuestaPostazione.Text = "Postazione corrente: " & M00_Avvio.NomePcEffettivo &
                                      "   --   (errore lettura DB: " & ex.Message & ")"
            Return
        End Try

        For Each p As M08_DatabaseZone.Postazione In lista
            Dim idx As Integer = grigliaPostazioni.Rows.Add()
            Dim row As DataGridViewRow = grigliaPostazioni.Rows(idx)
            row.Cells(colNomePc.Index).Value = p.NomePc
            row.Cells(colNomeAmichevole.Index).Value = p.Nome
            row.Cells(colPercorsoUncPostazione.Index).Value = p.PercorsoUncCondiviso
            ' The modification date is shown to the minute.
            row.Cells(colDataModifica.Index).Value = p.DataModifica.ToString("yyyy-MM-dd HH:mm")
            ' Tag: chiave originale della postazione, usata per la rimozione dal DB.
            row.Tag = p.NomePc
        Next
        ' EditOnEnter: la cella corrente e' entrata in modifica prima dei valori; l'editor li rilegge.
        grigliaPostazioni.RefreshEdit()

        ' This is reached only after a successful read, once the grid is fully populated.
        AggiornaEtichettaPostazioneCorrente(lista)
    End Function

    Private Async Sub btnRicaricaPostazioni_Click(sender As Object, e As EventArgs) _
        Handles btnRicaricaPostazioni.Click

        Await CaricaPostazioniDaDb()
        ' This status is set even when the reload failed, because that error only appears in
        ' lblQuestaPostazione.
        lblStato.Text = "Anagrafica postazioni ricaricata dal DB."
    End Sub

    Private Async Sub btnRimuoviPostazione_Click(sender As Object, e As EventArgs) _
        Handles btnRimuoviPostazione.Click

        If grigliaPostazioni.SelectedRows.Count = 0 Then
            MessageBox.Show(Me, "Seleziona prima una riga da rimuovere.",
                            "Anagrafica postazioni",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Only the first selected row is removed.
        Dim row As DataGridViewRow = grigliaPostazioni.SelectedRows(0)
        ' The key comes from Tag, not from the editable cell, so editing the name does not change
        ' which database record is deleted. A row with no Tag yields an empty key.
        Dim nomePc As String = CStr(If(row.Tag, ""))
        Dim nomeVisibile As String = If(row.Cells(colNomePc.Index).Value, "").ToString()

        If MessageBox.Show(Me,
                "Rimuovere la postazione """ & nomeVisibile & """ dall'anagrafica?" & vbCrLf & vbCrLf &
                "Le zone gia' indicizzate per questa postazione restano in zone_index" & vbCrLf &
                "finche' qualcuno non rifa' la scansione su quel PC.",
                "Rimuovi postazione",
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' An empty key skips the database and only drops the grid row. A database error returns
        ' before the row is removed, so the grid stays in step with the table.
        If nomePc.Length > 0 Then
            Try
                Await M08_DatabaseZone.RimuoviPostazione(nomePc)
            Catch ex As Exception
                MessageBox.Show(Me, "Errore eliminazione dal DB: " & ex.Message,
                                "Rimuovi postazione",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
        End If

        grigliaPostazioni.Rows.Remove(row)
        lblStato.Text = "Postazione rimossa: " & nomeVisibile
    End Sub

End Class
