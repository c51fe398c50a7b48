Public Module M12_AgentePulizia

    ' =======================================================================
    '  Pulizia file superstiti.
    '
    '  Quando la cancellazione di un file processato fallisce (perche'
    '  qualche programma tiene ancora aperto il documento), ne resta traccia
    '  nella tabella `zone_superstiti`. Questo modulo definisce il "ciclo"
    '  dell'agente di pulizia: legge i superstiti, prova a cancellarli,
    '  rimuove dalla tabella quelli effettivamente spariti, e alla fine
    '  genera un report per quelli bloccati oltre la soglia configurata di
    '  giorni.
    ' =======================================================================


    ' ---------------------------------------------------------------------
    '  ESITO DEL CICLO
    ' ---------------------------------------------------------------------
    Public Class EsitoCicloAgente
        ''' <summary>
        ''' Outcome of one cycle. Successo stays False only when no user is configured or reading
        ''' the table fails. Per-file errors are reflected only in the counters.
        ''' </summary>
        Public Property Successo As Boolean
        Public Property Messaggio As String
        Public Property SuperstitiTrovati As Integer
        Public Property FileCancellati As Integer
        Public Property FileAncoraBloccati As Integer
        Public Property ReportScaduti As Integer
    End Class


    ' ---------------------------------------------------------------------
    '  CICLO COMPLETO: prova a cancellare i file superstiti e genera report
    '  per quelli bloccati da troppo tempo.
    ' ---------------------------------------------------------------------
    Public Async Function EseguiCiclo(logRiga As Action(Of String)) As Task(Of EsitoCicloAgente)
        Dim esito As New EsitoCicloAgente() With {.Successo = False, .Messaggio = ""}

        ' Without a user name nothing is read or deleted, and Successo stays False.
        If String.IsNullOrWhiteSpace(NomeUtente) Then
            esito.Messaggio = "NomeUtente non configurato."
            Return esito
        End If

        ' 1) Leggiamo tutti i file superstiti dell'utente.
        Dim tutti As List(Of FileSuperstite)
        ' A read failure ends the cycle before any file or record is touched.
        Try
            tutti = Await LeggiSuperstitiUtente(NomeUtente)
        Catch ex As Exception
            esito.Messaggio = "Lettura zone_superstiti fallita: " & ex.Message
            Log(logRiga, esito.Messaggio)
            Return esito
        End Try

        esito.SuperstitiTrovati = tutti.Count
        ' An empty list counts as success but returns before the scan log is written.
        If tutti.Count = 0 Then
            esito.Successo = True
            esito.Messaggio = "Nessun file superstite da gestire."
            Return esito
        End If

        Log(logRiga, "Agente pulizia: " & tutti.Count.ToString() & " file da processare.")

        ' 2) Per ognuno proviamo a cancellarlo.
        '    Quelli spariti -> record rimosso dalla tabella.
        '    Quelli ancora presenti -> tentativo incrementato.
        '    Se sono bloccati da oltre N giorni -> entrano nel report delle
        '    scadenze.
        Dim limiteGiorni As Integer = Math.Max(1, GiorniMaxAgentePulizia)
        ' The threshold is clamped to at least one day. With 3 days and a run on the 10th at
        ' 08:00, only entries inserted before the 7th at 08:00 go into the report.
        Dim limiteLockDa As DateTime = DateTime.Now.AddDays(-limiteGiorni)
        Dim daSegnalareScaduti As New List(Of FileSuperstite)()
        Dim idDaIncrementare As New List(Of Long)()

        For Each sup As FileSuperstite In tutti
            Dim fullPath As String = System.IO.Path.Combine(sup.PercorsoAssoluto, sup.FileSuperstiteRelativo)

            ' A file that is already missing only loses its record, and it is still counted in
            ' FileCancellati. That counter therefore covers both cases.
            If Not System.IO.File.Exists(fullPath) Then
                ' File gia' sparito (cancellato a mano, o processato prima
                ' dell'aggiornamento della tabella): pulizia del record.
                Try
                    Await RimuoviSuperstite(sup.Id)
                    esito.FileCancellati += 1
                    Log(logRiga, "  rimosso (gia' non esisteva): " & sup.FileSuperstiteRelativo)
                Catch ex As Exception
                    Log(logRiga, "  errore DB su superstite id=" & sup.Id.ToString() & ": " & ex.Message)
                End Try
                Continue For
            End If

            Try
                ' Toglie eventuale read-only prima di cancellare.
                Try
                    ' Clearing attributes first removes read-only, which would otherwise make
                    ' Delete fail. A failure here is left for Delete to report.
                    System.IO.File.SetAttributes(fullPath, System.IO.FileAttributes.Normal)
                Catch
                    ' ignoriamo: se fallisce riproveremo a Delete.
                End Try

                System.IO.File.Delete(fullPath)

                ' File cancellato: rimuoviamo anche il record dalla tabella. Un errore DB qui non
                ' fa contare il file come ancora bloccato: il ciclo dopo trova il file sparito.
                Try
                    Await RimuoviSuperstite(sup.Id)
                Catch exDb As Exception
                    Log(logRiga, "  errore DB su superstite id=" & sup.Id.ToString() & ": " & exDb.Message)
                End Try
                esito.FileCancellati += 1
                Log(logRiga, "  cancellato: " & sup.FileSuperstiteRelativo)

            Catch ex As Exception
                ' Ancora bloccato (o altra eccezione). Lo registriamo per
                ' il report datato e incrementiamo il contatore tentativi.
                esito.FileAncoraBloccati += 1
                ' Every file that could not be deleted gets its attempt counter raised. Only those
                ' older than the threshold are added to the report.
                If sup.InseritoIl < limiteLockDa Then
                    daSegnalareScaduti.Add(sup)
                End If
                Log(logRiga, "  ancora in lock: " & sup.FileSuperstiteRelativo)
                ' Increments are applied after the loop. A failed update is ignored, so the
                ' counter can fall behind the real attempts.
                idDaIncrementare.Add(sup.Id)
            End Try

            ' Se la cartella ora e' vuota possiamo eliminarla
            ' cosi' non resta uno stato sporco sul percorso origine.
            Try
                ' This runs whether or not the delete worked. A locked file keeps its folder
                ' non-empty, so the folder stays. Only the file's own folder is checked, never its
                ' parents.
                Dim cartella As String = System.IO.Path.GetDirectoryName(fullPath)
                If System.IO.Directory.Exists(cartella) AndAlso
                   System.IO.Directory.GetFiles(cartella).Length = 0 AndAlso
                   System.IO.Directory.GetDirectories(cartella).Length = 0 Then
                    System.IO.Directory.Delete(cartella)
                End If
            Catch
                ' Niente di strano.
            End Try
        Next

        ' 3) Aggiorniamo i contatori tentativi.
        For Each idAnc In idDaIncrementare
            Try
                Await AggiornaTentativoSuperstite(idAnc)
            Catch
                ' Trascurabile.
            End Try
        Next

        ' 4) Report stantii (oltre la soglia di giorni).
        If daSegnalareScaduti.Count > 0 Then
            ' This is the number of entries written. It is 0 when the log folder is missing or the
            ' write fails.
            esito.ReportScaduti = ScriviReportScaduti(daSegnalareScaduti, logRiga)
        End If

        ' The cycle counts as successful even when some files or database updates failed.
        esito.Successo = True
        esito.Messaggio = $"Ciclo agente: {esito.SuperstitiTrovati} superstiti, {esito.FileCancellati} cancellati, {esito.FileAncoraBloccati} ancora bloccati, {esito.ReportScaduti} scaduti."
        Log(logRiga, esito.Messaggio)

        Try
            ' The last count is always 0 for this kind of scan.
            Await InserisciLogScansione("agente_pulizia", "ok", esito.Messaggio,
                                        esito.SuperstitiTrovati, esito.FileCancellati, 0L)
        Catch
            ' Il ciclo resta valido anche senza log.
        End Try

        Return esito
    End Function


    ' ---------------------------------------------------------------------
    '  Scrive il report degli scaduti (file bloccati oltre soglia) e
    '  torna il numero di voci inserite. Se la cartella log non e'
    '  configurata o la scrittura fallisce torna 0.
    ' ---------------------------------------------------------------------
    Private Function ScriviReportScaduti(scaduti As List(Of FileSuperstite), logRiga As Action(Of String)) As Integer
        ' With no log folder there is no report. The same entries come back on the next cycle.
        If String.IsNullOrWhiteSpace(CartellaLog) Then Return 0
        Try
            If Not System.IO.Directory.Exists(CartellaLog) Then
                System.IO.Directory.CreateDirectory(CartellaLog)
            End If

            ' The name has one-second resolution. A second report in the same second would replace
            ' the first, since append is False.
            Dim basename As String = "AgentePulizia_FileScaduti_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt"
            Dim full As String = System.IO.Path.Combine(CartellaLog, basename)
            ' UTF-8 is written without a BOM.
            Using sw As New System.IO.StreamWriter(full, False, New System.Text.UTF8Encoding(False))
                sw.WriteLine("Report file rimasti bloccati - oltre " & GiorniMaxAgentePulizia.ToString() & " giorni.")
                sw.WriteLine("Generato: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                sw.WriteLine("Utente:   " & NomeUtente)
                sw.WriteLine()
                sw.WriteLine("=================================================================")
                sw.WriteLine("AZIONE RICHIESTA: chiudere eventuali programmi che tengono aperti")
                sw.WriteLine("                  questi file, oppure riavviare il PC. L'agente")
                sw.WriteLine("                  riprovera' automaticamente al ciclo successivo.")
                sw.WriteLine("=================================================================")
                sw.WriteLine()
                For Each sc In scaduti
                    sw.WriteLine("Commessa : " & sc.Commessa)
                    sw.WriteLine("Zona     : " & sc.NomeZona)
                    sw.WriteLine("File     : " & System.IO.Path.Combine(sc.PercorsoAssoluto, sc.FileSuperstiteRelativo))
                    sw.WriteLine("Inserito : " & sc.InseritoIl.ToString("yyyy-MM-dd HH:mm:ss"))
                    sw.WriteLine("Tentativi: " & sc.NumeroTentativi.ToString())
                    sw.WriteLine()
                Next
            End Using
            Log(logRiga, "Report scaduti scritto in: " & full)
            Return scaduti.Count
        Catch ex As Exception
            Log(logRiga, "Errore scrittura report scaduti: " & ex.Message)
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' The callback may be Nothing, in which case messages are dropped.
    ''' </summary>
    Private Sub Log(callback As Action(Of String), testo As String)
        If callback IsNot Nothing Then callback(testo)
    End Sub

End Module
