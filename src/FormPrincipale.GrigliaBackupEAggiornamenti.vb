' Partial form code that fills the recurring-backup grid from the database and runs the
' interactive update check. The grid load reads this PC's entries and reports the row count or the
' error in its status label. The update routine checks for a newer version, asks for confirmation,
' then downloads and applies it. The routine's `silenzioso` flag hides message boxes but still
' updates the status label.
Imports System.Threading.Tasks

Partial Public Class FormPrincipale
    Inherits Form

    ''' <summary>Popola la griglia Backup ricorrente dai dati del DB (sorgente autorevole cross-PC).</summary>
    Private Async Function CaricaGrigliaBackupRicorrente() As Task
        ' With no encrypted MySQL password the database counts as not configured, and the grid is
        ' emptied so no earlier rows remain.
        If String.IsNullOrEmpty(M00_Avvio.MySqlPasswordCifrata) Then
            lblStatoBackupRicorrente.Text = "MySQL non configurato: griglia non disponibile."
            grigliaBackupRicorrente.Rows.Clear()
            Return
        End If
        Try
            ' Rows are filtered by this machine's name. The grid is cleared only after the await
            ' succeeds, so a failed read keeps the old rows and shows the error in the label.
            Dim voci = Await M08_DatabaseZone.LeggiBackupRicorrenteUtente(M00_Avvio.NomePcEffettivo)
            grigliaBackupRicorrente.Rows.Clear()
            For Each v In voci
                ' The values must follow the grid's column order. Null dates go through
                ' FormattaData.
                grigliaBackupRicorrente.Rows.Add(
                    v.Commessa, v.PercorsoRelativo, v.NomeZona,
                    FormattaData(v.WorkzoneUltimaMod),
                    FormattaData(v.UltimoBackupRiuscito), FormattaData(v.UltimoTentativo),
                    v.TentativiFalliti.ToString(), v.UltimoMessaggio)
            Next
            lblStatoBackupRicorrente.Text = $"Caricate {voci.Count} righe dal DB."
        Catch ex As Exception
            lblStatoBackupRicorrente.Text = $"Errore lettura griglia: {ex.Message}"
        End Try
    End Function

    Private Async Sub ControllaAggiornamentiUiAsync(silenzioso As Boolean)
        ' The button stays disabled during the whole check. Finally re-enables it on every early
        ' Return and on exceptions.
        btnControllaAggiornamenti.Enabled = False
        Try
            lblStato.Text = "Controllo aggiornamenti..."
            Dim info = Await M18_AutoUpdate.ControllaAggiornamentiAsync()
            If Not String.IsNullOrEmpty(info.Errore) Then
                lblStato.Text = $"Controllo aggiornamenti: {info.Errore}"
                If Not silenzioso Then
                    MessageBox.Show(Me, $"Impossibile verificare aggiornamenti:{vbCrLf}{info.Errore}",
                                    "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                Return
            End If
            If Not info.AggiornamentoDisponibile Then
                lblStato.Text = $"Applicazione gia' aggiornata ({info.VersioneLocale})."
                If Not silenzioso Then
                    MessageBox.Show(Me, $"Applicazione gia' aggiornata.{vbCrLf}Versione corrente: {info.VersioneLocale}",
                                    "GestoreCommesse", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return
            End If
            Dim msg = $"E' disponibile una nuova versione.{vbCrLf}{vbCrLf}" &
                      $"Installata: {info.VersioneLocale}{vbCrLf}" &
                      $"Disponibile: {info.VersioneRemota}{vbCrLf}{vbCrLf}" &
                      "Aggiornare ora?"
            ' Any answer except Yes, including closing the dialog, postpones the update.
            If MessageBox.Show(Me, msg, "GestoreCommesse - Aggiornamento", MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> DialogResult.Yes Then
                lblStato.Text = "Aggiornamento rinviato."
                Return
            End If
            Dim esito = Await M18_AutoUpdate.ScaricaEApplicaAsync(Me, info.VersioneRemota)
            If esito Then
                lblStato.Text = "Aggiornamento non completato."
            End If
        Finally
            btnControllaAggiornamenti.Enabled = True
        End Try
    End Sub

End Class
