' Implements the main window's interface behaviour: restoring the window when a second instance
' sends a custom message, hiding to the tray on minimize or close, thread-marshalled logging and
' progress, and copying values both ways between shared configuration fields and the settings
' controls. PopolaCampiConfigurazione loads the fields into the controls, and
' AggiornaConfigurazioneDaUi writes them back, trimming paths and encrypting a newly typed MySQL
' password. The zone grid stores each ZonaArchiviabile in its row Tag, so checkbox edits update
' Selezionata directly on the objects in elencoVisibile. Calls that may come from other threads go
' through the methods ending in Sicuro, which re-post work with BeginInvoke. The uscitaConferma
' flag separates a real exit from a close that only hides the window in the tray.
Imports GestoreCommesse.M06_VerificaConfigurazione

Imports System.IO

Partial Public Class FormPrincipale
    Inherits System.Windows.Forms.Form

#Region "Gestione messaggio WndProc (singola istanza)"

    ''' <summary>
    ''' Intercetta il messaggio Windows inviato dalla seconda istanza
    ''' all'avvio, indipendentemente dallo stato corrente della finestra:
    ''' visibile, nascosta in tray, minimizzata, o dietro ad altre finestre.
    ''' Equivale a cliccare due volte sull'icona tray.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The custom message is handled here, and the Return skips MyBase.WndProc, so the default
        ' window procedure never sees it; every other message goes on to the base call.
        If m.Msg = Program.WM_MOSTRA_FINESTRA Then
            RipristinaEAttivaFinestra()
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Riporta la finestra in primo piano, gestendo
    ''' sia il caso "nascosta in tray" sia il caso "minimizzata" sia il caso
    ''' "coperta da altre finestre".
    ''' </summary>
    Private Sub RipristinaEAttivaFinestra()
        ' Show comes first because a hidden form cannot be un-minimized or activated. The taskbar
        ' button and tray icon are then swapped back, mirroring NascondiInTray. Any exception is
        ' swallowed here rather than raised out of WndProc or a tray handler.
        Try
            If Not Me.Visible Then Me.Show()
            If Me.WindowState = FormWindowState.Minimized Then
                Me.WindowState = FormWindowState.Normal
            End If
            Me.ShowInTaskbar = True
            iconaTrayPrincipale.Visible = False

            Me.BringToFront()
            Me.Activate()

            ' Turning TopMost on and immediately back to its previous value lifts the window above
            ' other applications' windows, which BringToFront and Activate alone may not do,
            ' without leaving it permanently topmost.
            Dim prec As Boolean = Me.TopMost
            Me.TopMost = True
            Me.TopMost = prec
        Catch
        End Try
    End Sub

#End Region


#Region "Gestione chiusura/minimizzazione finestra principale"

    Private Sub FormPrincipale_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close started by the user is intercepted. It becomes a hide-to-tray only when
        ' MinimizzaInTray is on and the tray "Esci" item has not set uscitaConferma. Every other
        ' close reason goes through unchanged.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not uscitaConferma Then
            If MinimizzaInTray Then
                e.Cancel = True
                NascondiInTray()
            End If
        End If
    End Sub

    Private Sub FormPrincipale_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Resize also fires when the window is minimized, so minimizing sends the window to the
        ' tray when the option is on; otherwise it minimizes to the taskbar as usual.
        If Me.WindowState = FormWindowState.Minimized AndAlso MinimizzaInTray Then
            NascondiInTray()
        End If
    End Sub

    Private Sub NascondiInTray()
        Try
            ' The tray icon is shown before the form is hidden, so there is always a way back in:
            ' a double-click on the icon or the "Apri" item.
            iconaTrayPrincipale.Visible = True
            Me.ShowInTaskbar = False
            Me.Hide()
        Catch
        End Try
    End Sub

#End Region


#Region "Gestione voci menu tray"

    Private Sub iconaTrayPrincipale_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles iconaTrayPrincipale.MouseDoubleClick
        RipristinaEAttivaFinestra()
    End Sub

    Private Sub voceTrayApri_Click(ByVal sender As Object, ByVal e As EventArgs) Handles voceTrayApri.Click
        RipristinaEAttivaFinestra()
    End Sub

    Private Sub voceTrayEsci_Click(ByVal sender As Object, ByVal e As EventArgs) Handles voceTrayEsci.Click
        ' uscitaConferma must be set before Close, because that flag is what makes
        ' FormPrincipale_FormClosing let the close through instead of cancelling it. The icon is
        ' hidden so it does not linger in the notification area.
        uscitaConferma = True
        iconaTrayPrincipale.Visible = False
        Me.Close()
    End Sub

    Private Sub btnPulisciLogAgente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPulisciLogAgente.Click
        txtLogAgente.Clear()
        ' The last message is cleared as well. Without this, the next message equal to it would be
        ' treated as a duplicate, and AggiornaUltimaRigaDuplicato would try to rewrite a line that
        ' is no longer in the box.
        ultimoMessaggioAgente = ""
        contatoreDuplicatiAgente = 0
    End Sub


#End Region


#Region "Gestione log e stato agente silenzioso"

    Private Sub AggiornaStatoAgente(ByVal testo As String)
        If Me.InvokeRequired Then
            ' BeginInvoke re-enters this same method on the UI thread and returns at once, so the
            ' calling thread does not wait for the label to update.
            Me.BeginInvoke(New Action(Of String)(AddressOf AggiornaStatoAgente), testo)
            Return
        End If
        lblStatoAgenteCorrente.Text = testo
    End Sub

    Private Sub AccodaLogAgenteSicuro(ByVal testo As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf AccodaLogAgenteSicuro), testo)
            Return
        End If

        ' Consecutive identical messages collapse into one line with a counter. For "A", "A", "A",
        ' the first call appends "hh:mm:ss  A" with a count of 1, the second rewrites that line as
        ' "... A (x 2)", and the third as "... A (x 3)". A different message resets the count to 1
        ' and is appended normally.
        If testo = ultimoMessaggioAgente Then
            contatoreDuplicatiAgente += 1
            AggiornaUltimaRigaDuplicato()
        Else
            ultimoMessaggioAgente = testo
            contatoreDuplicatiAgente = 1
            txtLogAgente.AppendText(DateTime.Now.ToString("HH:mm:ss") & "  " & testo & Environment.NewLine)
        End If
    End Sub

    Private Sub AggiornaUltimaRigaDuplicato()
        Dim contenuto As String = txtLogAgente.Text
        Dim newline As String = Environment.NewLine
        ' The backward search starts newline.Length + 1 characters before the end, skipping the
        ' line break that AppendText left after the last line, so any match is the break before
        ' that line. Example: "10:00:00  A" plus CRLF has length 13, so the search starts at 10,
        ' finds nothing, and the last line starts at 0. Math.Max keeps the start index from going
        ' negative.
        Dim posizionePrecedente As Integer = contenuto.LastIndexOf(newline, Math.Max(0, contenuto.Length - newline.Length - 1))
        ' nessun a capo precedente: l'ultima riga e' anche la prima
        Dim inizioUltimaRiga As Integer = If(posizionePrecedente >= 0, posizionePrecedente + newline.Length, 0)
        If contenuto.Length > 0 Then
            Dim ultimaRiga As String = contenuto.Substring(inizioUltimaRiga).TrimEnd(ChrW(13), ChrW(10))
            ' An existing " (x N)" suffix is cut off before the new count is added, so the count
            ' is replaced rather than stacked. The index is always past position 0 because every
            ' line starts with a timestamp.
            Dim indiceSuffisso As Integer = ultimaRiga.LastIndexOf(" (x ")
            If indiceSuffisso > 0 Then
                ultimaRiga = ultimaRiga.Substring(0, indiceSuffisso)
            End If
            Dim nuovaRiga As String = ultimaRiga & " (x " & contatoreDuplicatiAgente.ToString() & ")"
            ' The whole Text is reassigned with the rebuilt last line, then the caret is moved to
            ' the end and scrolled, so the updated line stays in view.
            txtLogAgente.Text = contenuto.Substring(0, inizioUltimaRiga) & nuovaRiga & newline
            txtLogAgente.SelectionStart = txtLogAgente.TextLength
            txtLogAgente.ScrollToCaret()
        End If
    End Sub

    Private Sub ConfiguraTimerScansioneZone()
        ' The timer is stopped first so a reconfiguration never leaves the old interval running. A
        ' value of zero or less leaves it stopped and only updates the label.
        timerScansioneZone.Stop()
        If IntervalloScansioneMinuti <= 0 Then
            lblStatoScansioneZone.Text = "Indice zone: scansione automatica disabilitata"
            Return
        End If
        ' The product is computed as a Long because Timer.Interval is an Integer in milliseconds.
        ' For example, 30 minutes gives 30 × 60 × 1000 = 1,800,000 ms, and 1440 minutes gives
        ' 86,400,000 ms. A larger stored value would overflow Integer, so it is capped at
        ' Integer.MaxValue, which is about 24.8 days.
        Dim millisecondi As Long = CLng(IntervalloScansioneMinuti) * 60L * 1000L
        If millisecondi > Integer.MaxValue Then millisecondi = Integer.MaxValue
        timerScansioneZone.Interval = CInt(millisecondi)
        timerScansioneZone.Start()
        lblStatoScansioneZone.Text = "Indice zone: in attesa (ogni " & IntervalloScansioneMinuti.ToString() & " min)"
    End Sub

#End Region


#Region "Popolamento controlli con la configurazione"

    Private Sub PopolaCampiConfigurazione()
        txtCartellaProgetti.Text = CartellaProgetti
        txtCartellaTemporanea.Text = CartellaTemporaneaLocale
        txtCartellaDestinazione.Text = CartellaDestinazioneCompressi
        txtCartellaLog.Text = CartellaLog

        ' Stored numbers are clamped before they reach the NumericUpDown controls, which reject
        ' values outside their range. For example, a compression level of 12 is shown as 9, and a
        ' thread count of -1 as 0.
        numLivelloCompressione.Value = ClampValore(LivelloCompressione, 0, 9)
        ' When the stored algorithm is not among the items, SelezionaCombo falls back to "LZMA2"
        ' and then to the first item. The dictionary combo is set through Text, so a value not in
        ' its list is still shown.
        SelezionaCombo(cmbAlgoritmo, AlgoritmoCompressione, "LZMA2")
        cmbDizionario.Text = DimensioneDizionario
        chkSolidMode.Checked = SolidMode
        numThread.Value = ClampValore(NumeroThread, 0, 64)

        txtPassword.Text = PasswordArchivio
        chkCifraturaHeader.Checked = CifraturaHeader
        txtSplitVolumi.Text = SplitVolumi

        numMesiFiltro.Value = ClampValore(MesiFiltroBackup, 0, 240)
        numTentativi.Value = ClampValore(TentativiSuErrore, 1, 10)
        chkComprimiStessaLocazione.Checked = ComprimiInStessaLocazione
        chkCancellaCartellaCompressa.Checked = CancellaCartellaCompressa
        chkAvviaConWindows.Checked = AvviaConWindows
        chkMinimizzaInTray.Checked = MinimizzaInTray
        lblVersione.Text = "Versione: " & VersioneApplicazione

        chkAbilitaBackupNotturno.Checked = AbilitaBackupNotturno
        ImpostaOrarioBackupSuPicker(OrarioBackupNotturno)
        txtCartellaNasBackup.Text = CartellaNasBackup

        numIntervalloScansione.Value = ClampValore(IntervalloScansioneMinuti, 0, 1440)
        numGiorniAgente.Value = ClampValore(GiorniMaxAgentePulizia, 1, 30)

        txtMySqlHost.Text = MySqlHost
        numMySqlPort.Value = ClampValore(MySqlPort, 1, 65535)
        txtMySqlDatabase.Text = MySqlDatabase
        txtMySqlUtente.Text = MySqlUtente
        ' The stored MySQL password is never loaded into txtMySqlPassword; only a status label
        ' describes what is saved.
        AggiornaStatoPasswordMySql()
    End Sub

    Private Sub AggiornaStatoPasswordMySql()
        ' There are three outcomes: nothing stored (grey), stored but not decryptable here
        ' (orange, asking for it again), and stored and decryptable (green).
        If String.IsNullOrEmpty(MySqlPasswordCifrata) Then
            lblStatoPasswordMySql.Text = "(nessuna password salvata)"
            lblStatoPasswordMySql.ForeColor = Color.DimGray
        Else
            ' An empty result from Decifra is taken to mean a password encrypted with another
            ' machine's key (a configuration copied from another PC), which has to be entered again.
            If M07_Cifratura.Decifra(MySqlPasswordCifrata).Length = 0 Then
                lblStatoPasswordMySql.Text = "(password salvata da altro utente Windows - reinserire)"
                lblStatoPasswordMySql.ForeColor = Color.OrangeRed
            Else
                lblStatoPasswordMySql.Text = "(password salvata, cifrata DPAPI)"
                lblStatoPasswordMySql.ForeColor = Color.DarkGreen
            End If
        End If
    End Sub

    Private Sub SelezionaCombo(ByVal combo As System.Windows.Forms.ComboBox, ByVal valore As String, ByVal fallback As String)
        ' The match uses the items' own equality. If neither the value nor the fallback is found,
        ' index 0 is selected.
        Dim indice As Integer = combo.Items.IndexOf(valore)
        If indice >= 0 Then
            combo.SelectedIndex = indice
        Else
            indice = combo.Items.IndexOf(fallback)
            combo.SelectedIndex = If(indice >= 0, indice, 0)
        End If
    End Sub

#End Region


#Region "Pulsanti sfoglia cartelle"

    Private Sub btnSfogliaCartellaProgetti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSfogliaCartellaProgetti.Click
        SfogliaCartellaIn(txtCartellaProgetti, "Seleziona la cartella che contiene le commesse")
    End Sub

    Private Sub btnSfogliaCartellaTemporanea_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSfogliaCartellaTemporanea.Click
        SfogliaCartellaIn(txtCartellaTemporanea, "Seleziona la cartella locale temporanea")
    End Sub

    Private Sub btnSfogliaCartellaDestinazione_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSfogliaCartellaDestinazione.Click
        SfogliaCartellaIn(txtCartellaDestinazione, "Seleziona la cartella di destinazione compressi")
    End Sub

    Private Sub btnSfogliaCartellaLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSfogliaCartellaLog.Click
        SfogliaCartellaIn(txtCartellaLog, "Seleziona la cartella per i file di log (vuoto = disattivo)")
    End Sub

    Private Sub SfogliaCartellaIn(ByVal casella As System.Windows.Forms.TextBox, ByVal descrizione As String)
        ' Using disposes the dialog. The dialog opens on the current folder only if that folder
        ' exists. Cancelling leaves the text box unchanged.
        Using dialogoCartella As New FolderBrowserDialog()
            dialogoCartella.Description = descrizione
            If Directory.Exists(casella.Text) Then dialogoCartella.SelectedPath = casella.Text
            If dialogoCartella.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                casella.Text = dialogoCartella.SelectedPath
            End If
        End Using
    End Sub

#End Region


#Region "Gestione eventi pluggabili: password mostra-nascondi e indicatori"

    Private Sub chkMostraPassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMostraPassword.CheckedChanged
        ' A checked "show" box means the characters are visible, so the masking flag is set to the
        ' inverse.
        txtPassword.UseSystemPasswordChar = Not chkMostraPassword.Checked
    End Sub

    Private Sub chkMostraPasswordMySql_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMostraPasswordMySql.CheckedChanged
        txtMySqlPassword.UseSystemPasswordChar = Not chkMostraPasswordMySql.Checked
    End Sub

    Private Sub chkCifraturaHeader_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCifraturaHeader.CheckedChanged
        ' This only writes a warning to lblStato; it does not uncheck the option or block saving.
        If chkCifraturaHeader.Checked AndAlso txtPassword.Text.Length = 0 Then
            lblStato.Text = "Avviso: la cifratura header richiede una password per essere attiva."
        End If
    End Sub

    Private Sub txtCartellaProgetti_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCartellaProgetti.TextChanged
        ' Only the projects folder is passed as required. The temporary and destination folders
        ' may be missing, because ControllaRequisitiOperativi creates them.
        ImpostaIndicatoreCartella(indCartellaProgetti, txtCartellaProgetti.Text, True)
    End Sub

    Private Sub txtCartellaTemporanea_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCartellaTemporanea.TextChanged
        ImpostaIndicatoreCartella(indCartellaTemporanea, txtCartellaTemporanea.Text, False)
    End Sub

    Private Sub txtCartellaDestinazione_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCartellaDestinazione.TextChanged
        ImpostaIndicatoreCartella(indCartellaDestinazione, txtCartellaDestinazione.Text, False)
    End Sub

    Private Sub txtCartellaLog_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCartellaLog.TextChanged
        ' cartella log opzionale: vuota = log disabilitato, comportamento legittimo
        If String.IsNullOrWhiteSpace(txtCartellaLog.Text) Then
            indCartellaLog.BackColor = ColoreOk
        Else
            ImpostaIndicatoreCartella(indCartellaLog, txtCartellaLog.Text, False)
        End If
    End Sub

    ''' <summary>
    ''' An empty path always gets the error colour. An existing folder gets the OK colour. A missing
    ''' folder gets the error colour if it must exist, and the warning colour otherwise.
    ''' </summary>
    Private Sub ImpostaIndicatoreCartella(ByVal indicatore As System.Windows.Forms.Panel, ByVal percorso As String, ByVal deveEsistere As Boolean)
        If String.IsNullOrWhiteSpace(percorso) Then
            indicatore.BackColor = ColoreErrore
        ElseIf Directory.Exists(percorso) Then
            indicatore.BackColor = ColoreOk
        Else
            indicatore.BackColor = If(deveEsistere, ColoreErrore, ColoreAvviso)
        End If
    End Sub

    Private Sub AggiornaIndicatoriLeggeri()
        ' The handlers are called directly with a Nothing sender; they only read their own text
        ' box. This recolours all four folder indicators without changing any text.
        txtCartellaProgetti_TextChanged(Nothing, EventArgs.Empty)
        txtCartellaTemporanea_TextChanged(Nothing, EventArgs.Empty)
        txtCartellaDestinazione_TextChanged(Nothing, EventArgs.Empty)
        txtCartellaLog_TextChanged(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' An unrecognized state falls to ColoreNeutro. The tooltip is replaced every time with
    ''' esito.Messaggio, so hovering explains the current colour.
    ''' </summary>
    Private Sub ApplicaIndicatore(ByVal indicatore As System.Windows.Forms.Panel, ByVal esito As EsitoVerifica)
        Select Case esito.Stato
            Case StatoVerifica.StatoOk
                indicatore.BackColor = ColoreOk
            Case StatoVerifica.StatoAvviso
                indicatore.BackColor = ColoreAvviso
            Case StatoVerifica.StatoErrore
                indicatore.BackColor = ColoreErrore
            Case Else
                indicatore.BackColor = ColoreNeutro
        End Select
        toolTipConfig.SetToolTip(indicatore, esito.Messaggio)
    End Sub

    ''' <summary>
    ''' This covers the MySQL indicator as well as the four folder panels.
    ''' </summary>
    Private Sub ImpostaTuttiIndicatori(ByVal colore As System.Drawing.Color)
        indCartellaProgetti.BackColor = colore
        indCartellaTemporanea.BackColor = colore
        indCartellaDestinazione.BackColor = colore
        indCartellaLog.BackColor = colore
        indMySql.BackColor = colore
    End Sub

#End Region


#Region "Salvataggio configurazione dalla UI"

    Private Sub AggiornaConfigurazioneDaUi()
        ' Paths are trimmed but the archive password is not, so leading or trailing spaces stay
        ' part of the password.
        CartellaProgetti = txtCartellaProgetti.Text.Trim()
        CartellaTemporaneaLocale = txtCartellaTemporanea.Text.Trim()
        CartellaDestinazioneCompressi = txtCartellaDestinazione.Text.Trim()
        CartellaLog = txtCartellaLog.Text.Trim()

        LivelloCompressione = CInt(numLivelloCompressione.Value)
        AlgoritmoCompressione = If(cmbAlgoritmo.SelectedItem IsNot Nothing, cmbAlgoritmo.SelectedItem.ToString(), "LZMA2")
        DimensioneDizionario = cmbDizionario.Text.Trim()
        SolidMode = chkSolidMode.Checked
        NumeroThread = CInt(numThread.Value)
        PasswordArchivio = txtPassword.Text
        CifraturaHeader = chkCifraturaHeader.Checked
        SplitVolumi = txtSplitVolumi.Text.Trim()

        MesiFiltroBackup = CInt(numMesiFiltro.Value)
        TentativiSuErrore = CInt(numTentativi.Value)
        ComprimiInStessaLocazione = chkComprimiStessaLocazione.Checked
        CancellaCartellaCompressa = chkCancellaCartellaCompressa.Checked
        AvviaConWindows = chkAvviaConWindows.Checked
        MinimizzaInTray = chkMinimizzaInTray.Checked

        AbilitaBackupNotturno = chkAbilitaBackupNotturno.Checked
        ' The time is stored as a 24-hour "HH:mm" string, for example "02:30".
        OrarioBackupNotturno = dtpOrarioBackup.Value.ToString("HH:mm")
        CartellaNasBackup = txtCartellaNasBackup.Text.Trim()

        IntervalloScansioneMinuti = CInt(numIntervalloScansione.Value)
        GiorniMaxAgentePulizia = CInt(numGiorniAgente.Value)

        MySqlHost = txtMySqlHost.Text.Trim()
        MySqlPort = CInt(numMySqlPort.Value)
        MySqlDatabase = txtMySqlDatabase.Text.Trim()
        MySqlUtente = txtMySqlUtente.Text.Trim()
        ' An empty box means the stored encrypted value is kept. A new entry replaces it, is
        ' cleared from the box, and is masked again, and the status label is then refreshed to
        ' reflect the new value.
        If txtMySqlPassword.Text.Length > 0 Then
            MySqlPasswordCifrata = M07_Cifratura.Cifra(txtMySqlPassword.Text)
            txtMySqlPassword.Clear()
            chkMostraPasswordMySql.Checked = False
            AggiornaStatoPasswordMySql()
        End If

        ' A second months-filter control is kept in step with the value just saved, using the same
        ' 0–240 clamp.
        numMesiFiltroBackup.Value = ClampValore(MesiFiltroBackup, 0, 240)
    End Sub

#End Region


#Region "Operazioni di selezione griglia"

    Private Sub btnSelezionaTutto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelezionaTutto.Click
        ImpostaSelezioneTutte(True)
    End Sub

    Private Sub btnDeselezionaTutto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeselezionaTutto.Click
        ImpostaSelezioneTutte(False)
    End Sub

    Private Sub ImpostaSelezioneTutte(ByVal valore As Boolean)
        ' Every row's checkbox is written first, then SincronizzaSelezioneDaGriglia copies the
        ' values into the zone objects in one pass.
        For Each riga As DataGridViewRow In grigliaCommesse.Rows
            riga.Cells(colSelezionata.Index).Value = valore
        Next
        SincronizzaSelezioneDaGriglia()
    End Sub

#End Region


#Region "Popolamento griglia e checkbox"

    Private Sub PopolaGriglia()
        ' The rows are rebuilt from elencoVisibile. Each row's Tag holds its zone object, so later
        ' checkbox edits update that object.
        grigliaCommesse.Rows.Clear()
        For Each zona As M02_ScansioneCartelle.ZonaArchiviabile In elencoVisibile
            Dim indice As Integer = grigliaCommesse.Rows.Add()
            Dim riga As DataGridViewRow = grigliaCommesse.Rows(indice)
            riga.Cells(colSelezionata.Index).Value = zona.Selezionata
            riga.Cells(colNomeCommessa.Index).Value = zona.NomeCommessa
            ' colonna unificata sottocartelle: vuoto -> etichetta visibile
            riga.Cells(colSottoCartelleBackup.Index).Value = If(String.IsNullOrEmpty(zona.SottoCartelle), "(diretto sotto commessa)", zona.SottoCartelle)
            riga.Cells(colNomeZonaBackup.Index).Value = zona.NomeZona
            riga.Cells(colDimensione.Index).Value = M02_ScansioneCartelle.FormattaDimensione(zona.DimensioneByte)
            Dim testoData As String
            ' DateTime.MinValue marks a zone whose workzone.ini is missing. It is shown as a text
            ' note instead of a meaningless 0001-01-01 date.
            If zona.UltimaModifica = DateTime.MinValue Then
                testoData = "(workzone.ini mancante)"
            Else
                testoData = zona.UltimaModifica.ToString("yyyy-MM-dd HH:mm")
            End If
            riga.Cells(colUltimaModifica.Index).Value = testoData
            riga.Tag = zona
        Next
    End Sub


    Private Sub grigliaCommesse_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grigliaCommesse.CellValueChanged
        ' Events for the header row (RowIndex -1) and for other columns are ignored. A cell whose
        ' value is Nothing counts as not selected.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = colSelezionata.Index Then
            Dim riga As DataGridViewRow = grigliaCommesse.Rows(e.RowIndex)
            Dim zona = TryCast(riga.Tag, M02_ScansioneCartelle.ZonaArchiviabile)
            If zona IsNot Nothing Then
                Dim valore = riga.Cells(colSelezionata.Index).Value
                zona.Selezionata = valore IsNot Nothing AndAlso CBool(valore)
            End If
        End If
    End Sub

    Private Sub grigliaCommesse_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grigliaCommesse.CurrentCellDirtyStateChanged
        ' A checkbox cell stays dirty until focus leaves it, so CellValueChanged would not fire on
        ' the click itself. Committing at once makes every click update Selezionata immediately.
        If TypeOf grigliaCommesse.CurrentCell Is DataGridViewCheckBoxCell Then
            grigliaCommesse.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub SincronizzaSelezioneDaGriglia()
        ' The same conversion as in CellValueChanged is applied to all rows, for use after bulk
        ' changes.
        For Each riga As DataGridViewRow In grigliaCommesse.Rows
            Dim zona = TryCast(riga.Tag, M02_ScansioneCartelle.ZonaArchiviabile)
            If zona IsNot Nothing Then
                Dim valore = riga.Cells(colSelezionata.Index).Value
                zona.Selezionata = valore IsNot Nothing AndAlso CBool(valore)
            End If
        Next
    End Sub

    Private Sub AggiornaConteggio(ByVal numero As Integer)
        lblConteggio.Text = numero.ToString() & " zone"
    End Sub

#End Region


#Region "Vincoli operativi e stato UI"

    Private Function ControllaRequisitiOperativi() As String
        ' Checks run in order and the first failure is returned as a message; an empty string
        ' means everything passed. Missing temporary and destination folders are created as a side
        ' effect.
        If Not Directory.Exists(CartellaProgetti) Then
            Return "Cartella progetti non valida: " & CartellaProgetti
        End If
        If Not Directory.Exists(CartellaTemporaneaLocale) Then
            Try
                Directory.CreateDirectory(CartellaTemporaneaLocale)
            Catch ex As Exception
                Return "Cartella temporanea non creabile: " & ex.Message
            End Try
        End If
        ' A destination folder is needed only when archives are not written next to their source.
        If Not ComprimiInStessaLocazione AndAlso Not Directory.Exists(CartellaDestinazioneCompressi) Then
            Try
                Directory.CreateDirectory(CartellaDestinazioneCompressi)
            Catch ex As Exception
                Return "Cartella destinazione non creabile: " & ex.Message
            End Try
        End If
        ' The 7-Zip executable is checked last, after any folders have been created.
        If Not File.Exists(Percorso7zip) Then
            Return "7z.exe non trovato: " & Percorso7zip
        End If
        Return ""
    End Function

    Private Sub ImpostaUiOccupata(ByVal occupata As Boolean)
        ' The busy flag and the enabled state of the buttons and grid change together. The
        ' progress bar and label are reset to 0% only when the UI is released.
        elaborazioneInCorso = occupata
        btnAvviaCompressione.Enabled = Not occupata
        btnScansiona.Enabled = Not occupata
        btnSelezionaTutto.Enabled = Not occupata
        btnDeselezionaTutto.Enabled = Not occupata
        btnSalvaConfigurazione.Enabled = Not occupata
        btnVerificaConfigurazione.Enabled = Not occupata
        grigliaCommesse.Enabled = Not occupata
        If Not occupata Then
            barraAvanzamento.Value = 0
            lblPercentuale.Text = "0%"
        End If
    End Sub

#End Region


#Region "Gestione log e percentuale"

    Private Sub AccodaLog(ByVal testo As String)
        ' This writes to the control directly, so callers on other threads must use
        ' AccodaLogSicuro.
        Dim riga As String = DateTime.Now.ToString("HH:mm:ss") & "  " & testo & Environment.NewLine
        txtLog.AppendText(riga)
    End Sub

    Private Sub AccodaLogSicuro(ByVal testo As String)
        If Me.InvokeRequired Then
            ' AccodaLog is posted rather than this method, since no further thread check is needed
            ' once on the UI thread.
            Me.BeginInvoke(New Action(Of String)(AddressOf AccodaLog), testo)
            Return
        End If
        AccodaLog(testo)
    End Sub

    Private Sub AggiornaAvanzamentoSicuro(ByVal percentuale As Integer)
        ' The value is clamped before marshalling, so 105 is shown as 100% and -3 as 0%.
        If percentuale < 0 Then percentuale = 0
        If percentuale > 100 Then percentuale = 100
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Integer)(AddressOf AggiornaAvanzamento), percentuale)
            Return
        End If
        AggiornaAvanzamento(percentuale)
    End Sub

    Private Sub AggiornaAvanzamento(ByVal percentuale As Integer)
        barraAvanzamento.Value = percentuale
        lblPercentuale.Text = percentuale.ToString() & "%"
    End Sub

#End Region


#Region "Conversioni e clamp"

    ''' <summary>
    ''' The result is Decimal so it can be assigned straight to NumericUpDown.Value. For example,
    ''' ClampValore(0, 1, 10) returns 1, and ClampValore(70000, 1, 65535) returns 65535.
    ''' </summary>
    Private Function ClampValore(ByVal valore As Integer, ByVal minimo As Integer, ByVal massimo As Integer) As Decimal
        If valore < minimo Then Return minimo
        If valore > massimo Then Return massimo
        Return valore
    End Function

#End Region

    Private Sub AggiornaEtichettaPostazioneCorrente(ByVal postazioni As List(Of M08_DatabaseZone.Postazione))
        ' The current PC name is matched ignoring case, and the first match in the list is used.
        Dim mia = postazioni.FirstOrDefault(Function(p) String.Equals(p.NomePc, M00_Avvio.NomePcEffettivo, StringComparison.OrdinalIgnoreCase))
        If mia IsNot Nothing Then
            lblQuestaPostazione.Text = String.Format("Postazione corrente: {0}   --   registrata come ""{1}"" -> {2}", M00_Avvio.NomePcEffettivo, mia.Nome, mia.PercorsoUncCondiviso)
            ' NomeUtente and PercorsoUncCondiviso are updated as a side effect. They are cleared
            ' when the PC is not registered, so no stale values remain.
            NomeUtente = mia.Nome
            PercorsoUncCondiviso = mia.PercorsoUncCondiviso
        Else
            lblQuestaPostazione.Text = String.Format("Postazione corrente: {0}   --   NON REGISTRATA. Premi 'Aggiungi questo PC' per registrarla.", M00_Avvio.NomePcEffettivo)
            NomeUtente = ""
            PercorsoUncCondiviso = ""
        End If
    End Sub

    Private Sub btnAggiungiPostazioneCorrente_Click(sender As Object, e As EventArgs) Handles btnAggiungiPostazioneCorrente.Click

        ' Se la postazione esiste gia' in griglia, seleziona quella riga
        ' e non aggiungere un duplicato.
        For Each riga As DataGridViewRow In grigliaPostazioni.Rows
            ' If(..., "") turns an empty cell into "" before ToString is called, so the comparison
            ' never runs on Nothing.
            Dim nomeRiga As String = (If(riga.Cells(colNomePc.Index).Value, "")).ToString()
            If String.Equals(nomeRiga, M00_Avvio.NomePcEffettivo, StringComparison.OrdinalIgnoreCase) Then
                grigliaPostazioni.ClearSelection()
                riga.Selected = True
                grigliaPostazioni.CurrentCell = riga.Cells(colNomeAmichevole.Index)
                lblStato.Text = "Questo PC e' gia' presente in anagrafica."
                Return
            End If
        Next

        Dim indice As Integer = grigliaPostazioni.Rows.Add()
        Dim nuova As DataGridViewRow = grigliaPostazioni.Rows(indice)
        nuova.Cells(colNomePc.Index).Value = M00_Avvio.NomePcEffettivo
        nuova.Cells(colNomeAmichevole.Index).Value = System.Environment.UserName
        ' The default share path is built from the PC name; for a PC named UFFICIO1 it is
        ' \\UFFICIO1\Progetti. It can be edited before saving.
        nuova.Cells(colPercorsoUncPostazione.Index).Value = "\\" & M00_Avvio.NomePcEffettivo & "\Progetti"
        nuova.Cells(colDataModifica.Index).Value = "(nuovo)"
        ' Tag = Nothing -> riga nuova, non ancora salvata.
        nuova.Tag = Nothing
        ' Any pending edit is refreshed, then the focus moves to the friendly-name cell so it can
        ' be changed right away.
        grigliaPostazioni.RefreshEdit()
        grigliaPostazioni.CurrentCell = nuova.Cells(colNomeAmichevole.Index)
    End Sub

End Class
