Imports GestoreCommesse.M00_Avvio

''' <summary>
''' Motore di backup incrementale notturno.
''' 
''' Logica:
'''   - La cartella locale CartellaProgetti contiene le cartelle di lavoro
'''     (es. C:\Work\111) che internamente strutturano i progetti con un
'''     sottolivello numerico (es. C:\Work\111\222 = progetto 222 della
'''     commessa 111). Al livello del progetto c'e' un file marker
'''     "workzone.ini" creato automaticamente da WorkNC.
'''   - I backup sul NAS rispecchiano l'albero locale:
'''     \\nas\backup\111\222_20260101_030000.7z
'''     Se la zona sta a una profondita' maggiore (es. 111\222\333),
'''     il backup va in \\nas\backup\111\222\333_timestamp.7z
'''     cosi' il NAS ha la stessa struttura del CartellaProgetti.
'''   - Per ogni zona (la cartella che contiene workzone.ini) confronto
'''     il workzone_data_backup scritto nel DB con la data_ultima_modifica
'''     di workzone.ini. Se e' piu' nuova -> serve un backup.
'''   - Se un file dentro la zona e' in lock, salto il backup e passo
'''     a quella successiva.
'''   - Eseguo backup in sequenza (no parallelismo: il server non regge e
'''     rischia di danneggiare gli archivi). Per ogni backup ATTESA il
'''     completamento prima di passare al successivo.
'''   - Al termine scrivo una riga in log_scansione che l'applicazione
'''     legge la mattina successiva per mostrare all'utente l'esito
'''     del backup notturno.
'''
''' Lo stato per-zona vive in backup_ricorrente_zone.
''' </summary>
Public Module M15_BackupRicorrente


    ' Nome del file che marca una cartella di workzone nella cartella
    ' CartellaProgetti. La scansione ricorsiva lo cerca per trovare tutte
    ' le zone esistenti, indipendentemente da quante sottocartelle
    ' numeriche si siano accumulate sotto la commessa.
    Public Const NomeFileMarkerZona As String = "workzone.ini"

    ' Profondita' massima raggiunta dalla scansione ricorsiva. Limite
    ' di sicurezza: in pratica una workzone sta quasi sempre a 1 o 2
    ' livelli dentro una commessa (111\222\workzone.ini). 6 e' ampia
    ' abbondanza per non perdere strutture piu' complesse e per evitare
    ' al tempo stesso che una disattenzione tipo "scansiona tutto il
    ' disco C:\" duri troppo a lungo.
    Private Const ProfonditaMassimaScansione As Integer = 6

    ''' <summary>Risultato sintetico del ciclo notturno.</summary>
    Public Class EsitoCicloNotturno
        Public Property Successo As Boolean
        Public Property Messaggio As String
        Public Property ZoneTrovate As Integer
        Public Property ZoneDaBackuppare As Integer
        Public Property BackupRiusciti As Integer
        Public Property BackupFalliti As Integer
        Public Property ZoneSaltatePerLock As Integer
        Public Property DurataMs As Long
    End Class

    ''' <summary>
    ''' Esegue un ciclo completo di backup incrementale. Progredisce in
    ''' sequenza, aggiornando lo stato per-zona in backup_ricorrente_zone
    ''' e loggando la sintesi in log_scansione al termine.
    ''' 
    ''' logRiga: chiamato ad ogni riga di progresso, per alimentare una
    ''' UI (es. barra stato nella maschera backup). Opzionale.
    ''' </summary>
    Public Async Function EseguiCicloNotturno(logRiga As Action(Of String)) _
        As Task(Of EsitoCicloNotturno)

        ' Successo starts False, so every early return is reported as an error.
        Dim esito As New EsitoCicloNotturno With {.Successo = False, .Messaggio = ""}
        Dim cronometro As Stopwatch = Stopwatch.StartNew()

        ' Sanity check: senza cartella progetti non possiamo lavorare.
        If String.IsNullOrWhiteSpace(CartellaProgetti) _
           OrElse Not IO.Directory.Exists(CartellaProgetti) Then
            esito.Messaggio = "CartellaProgetti non valida: " & CartellaProgetti
            Log(logRiga, esito.Messaggio)
            Await LoggaSuDb(esito, cronometro)
            Return esito
        End If

        If String.IsNullOrWhiteSpace(CartellaNasBackup) Then
            esito.Messaggio = "Cartella NAS di backup non configurata."
            Log(logRiga, esito.Messaggio)
            Await LoggaSuDb(esito, cronometro)
            Return esito
        End If

        ' Here the database itself is unusable, so unlike the other early exits nothing is written
        ' to log_scansione.
        If String.IsNullOrEmpty(MySqlPasswordCifrata) Then
            ' Senza DB non possiamo tenere stato per-zona e non possiamo
            ' scrivere lo storico per la banda mattina. Meglio fermarsi.
            esito.Messaggio = "MySQL non configurato: impossibile tenere stato backup."
            Log(logRiga, esito.Messaggio)
            Return esito
        End If

        Log(logRiga, "")
        Log(logRiga, "===== Ciclo backup notturno: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " =====")
        Log(logRiga, "Sorgente locale: " & CartellaProgetti)
        Log(logRiga, "Destinazione NAS: " & CartellaNasBackup)

        ' --- 1. Scansione locale: trova tutte le zone (qualunque profondita')
        '    --- 
        '    Struttura tipica: CartellaProgetti\<commessa>\[<sub>\]workzone.ini
        '    La ricorsione trova workzone.ini ovunque dentro una commessa,
        '    cosi' una zona annidata a 2 o piu' livelli (es. 111\222\333)
        '    non viene persa. La prima cartella sotto CartellaProgetti e'
        '    sempre la commessa, alla profondita' massima di scansione
        '    coperta nella pratica.
        Dim zoneTrovateRaw As New List(Of (CartellaZona As String, LastWriteWorkzone As DateTime))
        Dim erroreScan As String = ""
        Try
            ' Only top-level folders with all-digit names are treated as commesse.
            For Each cartellaCommessaDir As String In IO.Directory.GetDirectories(CartellaProgetti) _
                .Where(Function(p) IsNomeNumerico(IO.Path.GetFileName(p))).ToList()
                TrovaZoneRicorsivo(cartellaCommessaDir, 0, zoneTrovateRaw)
            Next
        Catch ex As Exception
            ' Errors below the commessa level are swallowed inside the recursion, so this mostly
            ' catches failures listing CartellaProgetti itself.
            erroreScan = "Errore scansione zone locali: " & ex.Message
        End Try

        If erroreScan.Length > 0 Then
            esito.Messaggio = erroreScan
            Log(logRiga, esito.Messaggio)
            Await LoggaSuDb(esito, cronometro)
            Return esito
        End If

        esito.ZoneTrovate = zoneTrovateRaw.Count
        Log(logRiga, "Zone WorkNC trovate sul disco locale: " & esito.ZoneTrovate.ToString())

        ' --- 2. Carica stato storico da DB
        ' ---
        ' Caricato PRIMA di filtrare per lock cosi' che il progresso dei
        ' backup gia' eseguiti (anche da passate ricorrenti) venga comunque
        ' visto: una commessa inserita con piu' sottolivelli deve restare
        ' "fatta" anche se si apre un sottolivello nel frattempo.
        Dim statoDb As Dictionary(Of String, M08_DatabaseZone.BackupRicorrenteZona) = Nothing
        Dim erroreDb As String = ""
        Try
            Dim lista = Await M08_DatabaseZone.LeggiBackupRicorrenteUtente(
                NomePcEffettivo)
            ' Only rows for this PC are loaded. Two rows whose keys differ only by case make
            ' ToDictionary throw, and the whole cycle stops here as a DB read error.
            statoDb = lista.ToDictionary(
                Function(r) ChiaveZona(r.Commessa, r.PercorsoRelativo),
                Function(r) r,
                StringComparer.OrdinalIgnoreCase)
        Catch ex As Exception
            erroreDb = "Errore lettura stato backup dal DB: " & ex.Message
        End Try

        If erroreDb.Length > 0 Then
            esito.Messaggio = erroreDb
            Log(logRiga, esito.Messaggio)
            Await LoggaSuDb(esito, cronometro)
            Return esito
        End If

        ' --- 3. Backup incrementale, sequenziale
        '    --- 
        ' Decide per ogni zona se va backuppata in base al confronto
        ' workzone_ts (data_ultima_modifica di workzone.ini locale) vs
        ' workzone_data_backup (salvato in DB al backup precedente).
        ' Solo DOPO aver stabilito l'agenda si verificano i lock: cosi'
        ' nei contatori 'ZoneDaBackuppare' le commesse gia' fatte non
        ' compaiono come "da backuppare extra" e il dato sull'app coincide
        ' con quello che fa il worker.
        For Each voceZonaLocale In zoneTrovateRaw
            Dim cartellaZona As String = voceZonaLocale.CartellaZona
            Dim workzoneTs As DateTime = voceZonaLocale.LastWriteWorkzone
            ' The DATETIME column keeps whole seconds: without dropping the fraction, an unchanged
            ' zone would always read as newer than its stored backup date.
            workzoneTs = workzoneTs.AddTicks(-(workzoneTs.Ticks Mod TimeSpan.TicksPerSecond))

            ' Derivo commessa + percorso relativo dal path locale.
            Dim percorsoRelativo As String = CalcolaPercorsoRelativo(CartellaProgetti, cartellaZona)
            ' CalcolaPercorsoRelativo has already turned backslashes into "/", so this split
            ' yields one part per folder level.
            Dim partiRel() As String = percorsoRelativo.Split("/"c)

            ' Il primo componente e' sempre la commessa (la prima directory
            ' sotto CartellaProgetti, per quanto profonda sia la zona).
            ' Il nome della zona e' l'ultimo componente del percorso relativo
            ' cosi' il caso "111\222\workzone.ini" dara' commessa=111,
            ' percorso=111/222 e nome_zona=222.
            If partiRel.Length < 2 Then Continue For    ' caso limite: zona direttamente nella commessa
            Dim commessa As String = partiRel(0)
            Dim nomeZona As String = partiRel(partiRel.Length - 1)
            ' Commessa is already the first segment of the path, so a key looks like
            ' "111||111/222".
            Dim chiave As String = ChiaveZona(commessa, percorsoRelativo)

            Dim statoPrec As M08_DatabaseZone.BackupRicorrenteZona = Nothing
            ' statoDb is always filled at this point, because a read error returns earlier.
            statoDb.TryGetValue(chiave, statoPrec)

            ' --- 3a. Decide se backuppare
            Dim daBackuppare As Boolean = False
            If statoPrec Is Nothing Then
                daBackuppare = True         ' prima volta in assoluto
            ElseIf statoPrec.WorkzoneDataBackup = DateTime.MinValue Then
                daBackuppare = True         ' stato vuoto (mai backuppato)
            ElseIf workzoneTs > statoPrec.WorkzoneDataBackup Then
                ' This is a strict comparison, so an equal timestamp means no backup. The stored
                ' baseline is the workzone.ini time captured during the scan, not the backup time.
                ' If workzone.ini changes while the archive is being built, the next cycle sees a
                ' newer time and backs the zone up again.
                daBackuppare = True         ' workzone modificata dopo l'ultimo backup
            End If

            If Not daBackuppare Then Continue For

            ' This is counted before the lock check, so ZoneDaBackuppare always equals
            ' BackupRiusciti plus BackupFalliti plus ZoneSaltatePerLock.
            esito.ZoneDaBackuppare += 1

            ' --- 3b. Verifica lock (nessun file della zona deve essere in lock).
            ' Se c'e' anche un solo file aperto dentro la zona, salto
            ' la zona registrando il tentativo cosi' alla prossima
            ' serata ritenta senza pensieri.
            Dim fileLock = TrovaFileInLock(cartellaZona)
            If fileLock.Count > 0 Then
                esito.ZoneSaltatePerLock += 1
                Log(logRiga, "  SKIP lock: " & percorsoRelativo & "  (" & fileLock.Count.ToString() & " file in lock)")
                ' With three locked files, the message reads "File in lock: <first path> e altri
                ' 2".
                Await AggiornaStatoZona(statoPrec, commessa, percorsoRelativo, nomeZona,
                                        workzoneTs, False,
                                        "File in lock: " & fileLock(0) & If(fileLock.Count > 1, " e altri " & (fileLock.Count - 1).ToString(), ""),
                                        "")
                ' Lo stato registra il tentativo ma non avanza
                ' workzone_data_backup, cosi' la zona verra' ritentata
                ' al prossimo ciclo.
                Continue For
            End If

            ' --- 3c. Esegue il backup verso il NAS
            Dim archivio As String = ""
            Dim erroreBk As String = ""
            Try
                Log(logRiga, "  BACKUP: " & percorsoRelativo)
                archivio = BackupZonaSuNas(cartellaZona, commessa, percorsoRelativo, nomeZona, logRiga)
            Catch ex As Exception
                erroreBk = ex.Message
            End Try

            If erroreBk.Length = 0 Then
                Await AggiornaStatoZona(statoPrec, commessa, percorsoRelativo, nomeZona,
                                        workzoneTs, True,
                                        "OK", archivio)
                esito.BackupRiusciti += 1
            Else
                esito.BackupFalliti += 1
                Log(logRiga, "  ERRORE: " & percorsoRelativo & " -> " & erroreBk)
                Await AggiornaStatoZona(statoPrec, commessa, percorsoRelativo, nomeZona,
                                        workzoneTs, False,
                                        erroreBk, "")
            End If
        Next

        cronometro.Stop()
        esito.DurataMs = cronometro.ElapsedMilliseconds
        ' Successo means the cycle ran to the end, even when some zones failed or were skipped.
        ' The log row is then written as "ok", with the error count carried separately.
        esito.Successo = True
        esito.Messaggio = String.Format(
            "Ciclo notturno: {0} zone, {1} da backuppare, {2} OK, {3} errori, {4} skip per lock, {5:N0} ms.",
            esito.ZoneTrovate, esito.ZoneDaBackuppare,
            esito.BackupRiusciti, esito.BackupFalliti,
            esito.ZoneSaltatePerLock, esito.DurataMs)
        Log(logRiga, esito.Messaggio)
        Await LoggaSuDb(esito, cronometro)
        Return esito
    End Function


    ' ================================================================
    '  SUPPORTO: BACKUP SU NAS
    ' ================================================================

    ''' <summary>
    ''' Comprime la zona in un archivio 7z nella cartella temporanea
    ''' locale, lo testa, ne calcola l'hash e lo copia sul NAS con
    ''' verifica. Restituisce il percorso dell'archivio sul NAS.
    ''' Solleva un'eccezione a qualunque passo fallito.
    ''' </summary>
    Private Function BackupZonaSuNas(cartellaZona As String,
                                     commessa As String,
                                     percorsoRelativo As String,
                                     nomeZona As String,
                                     logCallback As Action(Of String)) As String
        Try
            If Not IO.Directory.Exists(CartellaTemporaneaLocale) Then
                IO.Directory.CreateDirectory(CartellaTemporaneaLocale)
            End If
        Catch ex As Exception
            Throw New Exception("Cartella temp non creabile: " & ex.Message)
        End Try

        ' The name is unique to the second, so successive backups of the same zone get distinct
        ' names in the NAS folder.
        Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        Dim nomeArchivio As String = nomeZona & "_" & timestamp & ".7z"
        Dim archivioLocale As String = IO.Path.Combine(CartellaTemporaneaLocale, nomeArchivio)

        Dim esitoCompressione As M03_Compressione7zip.EsitoOperazione =
            M03_Compressione7zip.CreaArchivio(archivioLocale, cartellaZona, CartellaProgetti, logCallback, Nothing)
        If Not esitoCompressione.Successo Then
            Throw New Exception("Compressione fallita: " & esitoCompressione.Messaggio)
        End If

        Dim esitoTest As M03_Compressione7zip.EsitoOperazione =
            M03_Compressione7zip.TestaArchivio(archivioLocale, logCallback)
        If Not esitoTest.Successo Then
            PuliziaArchivioLocale(archivioLocale)
            Throw New Exception("Test archivio fallito: " & esitoTest.Messaggio)
        End If

        ' The hash is taken from the archive that just passed the test, so the NAS copy is
        ' compared against exactly the tested bytes.
        Dim hashLocale As String = M04_VerificaHash.CalcolaSha256(archivioLocale)

        ' Le cartelle intermedie tra commessa e zona (es. 111/222/333 -> 222)
        ' vengono ricreate sul NAS per rispecchiare l'albero locale.
        Dim parti() As String = percorsoRelativo.Split("/"c)
        Dim sottoPercorso As String = ""
        ' Only the middle parts become subfolders. For "111/222/333", Skip(1).Take(1) gives "222"
        ' and the archive goes to \\nas\backup\111\222\333_timestamp.7z. For "111/222" the
        ' subfolder is empty and it goes to \\nas\backup\111\222_timestamp.7z.
        If parti.Length > 2 Then
            sottoPercorso = String.Join("\", parti.Skip(1).Take(parti.Length - 2))
        End If

        Dim cartellaDestinazione As String = IO.Path.Combine(CartellaNasBackup.TrimEnd("\"c), commessa)
        If sottoPercorso.Length > 0 Then
            cartellaDestinazione = IO.Path.Combine(cartellaDestinazione, sottoPercorso)
        End If
        ' Any exception from here to the copy reaches the caller's catch and counts the zone as
        ' failed.
        If Not IO.Directory.Exists(cartellaDestinazione) Then
            IO.Directory.CreateDirectory(cartellaDestinazione)
        End If

        Dim archivioNas As String = IO.Path.Combine(cartellaDestinazione, nomeArchivio)
        If Not M04_VerificaHash.CopiaConVerifica(archivioLocale, archivioNas, hashLocale, logCallback) Then
            PuliziaArchivioLocale(archivioLocale)
            Throw New Exception("Copia/verifica hash su NAS fallita.")
        End If

        ' The local copy is removed only after the NAS copy has been verified.
        PuliziaArchivioLocale(archivioLocale)
        Return archivioNas
    End Function


    ' ================================================================
    '  SUPPORTO: STATO DB
    ' ================================================================

    Private Async Function AggiornaStatoZona(statoPrecedente As M08_DatabaseZone.BackupRicorrenteZona,
                                              commessa As String,
                                              percorsoRelativo As String,
                                              nomeZona As String,
                                              workzoneTs As DateTime,
                                              successo As Boolean,
                                              messaggio As String,
                                              archivio As String) As Task
        ' WorkzoneUltimaMod and UltimoTentativo are refreshed on every outcome.
        ' ArchivioDestinazione is empty unless the backup succeeded.
        Dim nuovo As New M08_DatabaseZone.BackupRicorrenteZona With {
            .NomePc = NomePcEffettivo,
            .Commessa = commessa,
            .PercorsoRelativo = percorsoRelativo,
            .NomeZona = nomeZona,
            .WorkzoneUltimaMod = workzoneTs,
            .UltimoTentativo = DateTime.Now,
            .UltimoMessaggio = messaggio,
            .ArchivioDestinazione = If(archivio, "")
        }

        If successo Then
            ' This is the time of the DB update. WorkzoneDataBackup instead keeps the scanned
            ' workzone.ini time used for the next comparison.
            nuovo.UltimoBackupRiuscito = DateTime.Now
            nuovo.WorkzoneDataBackup = workzoneTs
            nuovo.TentativiFalliti = 0
        Else
            ' In caso di fallimento NON avanziamo workzone_data_backup cosi'
            ' alla prossima serata verra' ritentata la zona.
            nuovo.UltimoBackupRiuscito = If(statoPrecedente Is Nothing,
                                            DateTime.MinValue,
                                            statoPrecedente.UltimoBackupRiuscito)
            ' A first-ever failure writes MinValue, which EseguiCicloNotturno treats as never
            ' backed up.
            nuovo.WorkzoneDataBackup = If(statoPrecedente Is Nothing,
                                            DateTime.MinValue,
                                            statoPrecedente.WorkzoneDataBackup)
            ' A skip for lock also goes through this branch, so TentativiFalliti counts lock skips
            ' as well as real failures. Only a successful backup resets it to 0.
            nuovo.TentativiFalliti = If(statoPrecedente Is Nothing,
                                        1,
                                        statoPrecedente.TentativiFalliti + 1)
        End If

        Try
            Await M08_DatabaseZone.UpsertBackupRicorrente(nuovo)
        Catch
            ' Best-effort: a un fallimento di UPSERT non vogliamo bloccare
            ' il ciclo.
        End Try
    End Function

    Private Async Function LoggaSuDb(esito As EsitoCicloNotturno, cronometro As Stopwatch) As Task
        Try
            Await M08_DatabaseZone.InserisciLogScansione(
                "backup_ricorrente_notturno",
                If(esito.Successo, "ok", "errore"),
                esito.Messaggio,
                esito.BackupRiusciti,
                esito.BackupFalliti,
                cronometro.ElapsedMilliseconds)
        Catch
            ' Anche qui best-effort: il log e' accessorio al lavoro vero.
        End Try
    End Function


    ' ================================================================
    '  SUPPORTO FILE-SYSTEM LOCALE
    ' ================================================================

    ''' <summary>
    ''' Restituisce i file della zona (sottocartelle comprese) che non si
    ''' riescono ad aprire in lettura condivisa, cioe' tenuti in lock da
    ''' un altro processo. Lista vuota se la zona e' libera.
    ''' </summary>
    Private Function TrovaFileInLock(cartellaZona As String) As List(Of String)
        Dim fileInLock As New List(Of String)
        Try
            For Each percorsoFile As String In IO.Directory.EnumerateFiles(cartellaZona, "*", IO.SearchOption.AllDirectories)
                Try
                    ' FileShare.ReadWrite or Delete lets this open succeed alongside any process
                    ' that still allows reads. Only a file held with a share mode that excludes
                    ' reading, or one this account cannot read, ends up in the list.
                    Using New IO.FileStream(percorsoFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                    End Using
                Catch ex As IO.IOException
                    fileInLock.Add(percorsoFile)
                Catch ex As UnauthorizedAccessException
                    fileInLock.Add(percorsoFile)
                End Try
            Next
        Catch
            ' Errore di enumerazione: restituisco quanto trovato finora.
        End Try
        Return fileInLock
    End Function

    Private Sub Log(callback As Action(Of String), testo As String)
        If callback IsNot Nothing Then
            callback.Invoke(testo)
        End If
    End Sub

    ''' <summary>
    ''' Cerca ricorsivamente tutte le cartelle che contengono un file
    ''' marker workzone.ini, partendo da cartellaCorrente. Trova anche le
    ''' zone annidate a piu' livelli (111\222\333). Aggiunge le zone
    ''' trovate in coda alla lista, registrando per ognuna la data del
    ''' workzone.ini che serve a M15 per decidere se serve un backup.
    '''
    ''' Profondita' limitata per evitare loop infiniti su piattaforme
    ''' strane.
    ''' </summary>
    Private Sub TrovaZoneRicorsivo(cartellaCorrente As String,
                                   profondita As Integer,
                                   zoneTrovate As List(Of (CartellaZona As String, LastWriteWorkzone As DateTime)))
        ' The commessa folder is depth 0 and depths 0 to 6 are all examined. Junction loops and
        ' runaway trees stop here.
        If profondita > ProfonditaMassimaScansione Then Exit Sub

        Dim markerPath As String = IO.Path.Combine(cartellaCorrente, NomeFileMarkerZona)
        ' Once a folder has the marker, its subfolders are not searched. Any nested marker below
        ' it belongs to the parent zone's archive and never becomes a zone of its own.
        If IO.File.Exists(markerPath) Then
            ' Questa cartella e' una zona: prendo la data di modifica del
            ' workzone.ini come baseline per il backup incrementale.
            Try
                ' GetLastWriteTime returns local time, and that is the value stored and compared
                ' in the DB. Only workzone.ini's timestamp drives the decision; changes to other
                ' files in the zone do not trigger a backup on their own.
                zoneTrovate.Add((cartellaCorrente, IO.File.GetLastWriteTime(markerPath)))
            Catch
                ' Lock o permessi negati: salto silenziosamente la zona,
                ' al prossimo ciclo ritenta.
            End Try
        Else
            ' Niente marker qui, scendiamo ricorsivamente nelle sottocartelle.
            Dim sottoCartelle() As String = Nothing
            Try
                ' An unreadable folder is skipped for this cycle, so its zones are missing from
                ' ZoneTrovate until it becomes readable.
                sottoCartelle = IO.Directory.GetDirectories(cartellaCorrente)
            Catch
                ' Permessi o lock su una sottocartella: salto senza
                ' buttare giu' tutto il ciclo.
                Exit Sub
            End Try
            For Each sottoCartella As String In sottoCartelle
                TrovaZoneRicorsivo(sottoCartella, profondita + 1, zoneTrovate)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Cancella tutti i file che hanno come prefisso il nome dell'archivio.
    ''' Serve a pulire il caso "compresso ma non verificato" e "verificato
    ''' ma hash diverso dopo la copia". Non tocca null'altro nella cartella
    ''' temporanea locale.
    ''' </summary>
    Public Sub PuliziaArchivioLocale(archivio As String)
        Try
            Dim dir As String = IO.Path.GetDirectoryName(archivio)
            Dim prefisso As String = IO.Path.GetFileName(archivio)
            ' The wildcard matches the archive name plus any suffix, so files named after the
            ' archive with extra trailing characters are removed along with it.
            For Each f As String In IO.Directory.GetFiles(dir, prefisso & "*")
                Try
                    IO.File.Delete(f)
                Catch
                    ' Se non riusciamo a cancellare un file (lock residuo
                    ' dell'AV o simili) andiamo avanti: meglio un file in
                    ' piu' che fallire la copia.
                End Try
            Next
        Catch
            ' Idem: cancellazione best-effort, non deve rompere il ciclo.
        End Try
    End Sub

    ''' <summary>
    ''' Restituisce True se il nome e' una commessa valida (solo cifre).
    ''' Esclude _backup, .vecchi o altre cartelle.
    ''' </summary>
    Private Function IsNomeNumerico(nome As String) As Boolean
        ' Char.IsDigit also accepts non-ASCII Unicode decimal digits, not only 0 to 9.
        If String.IsNullOrEmpty(nome) Then Return False
        For Each c As Char In nome
            If Not Char.IsDigit(c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Calcola il percorso relativo (es. "111/222") di una zona rispetto
    ''' alla cartella radice CartellaProgetti.
    ''' </summary>
    Private Function CalcolaPercorsoRelativo(radice As String, completo As String) As String
        ' The trailing backslash stops a root like C:\Work from matching C:\Work2\... For example,
        ' C:\Work\111\222 becomes "111/222".
        Dim radPulita As String = radice.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If completo.StartsWith(radPulita, StringComparison.OrdinalIgnoreCase) Then
            Return completo.Substring(radPulita.Length).Replace(IO.Path.DirectorySeparatorChar, "/"c)
        End If
        Return completo
    End Function

    ''' <summary>
    ''' Chiave di ricerca sul dizionario stato: commessa + percorso
    ''' relativo. Globalmente unica per utente (PC).
    ''' </summary>
    Private Function ChiaveZona(commessa As String, percorsoRelativo As String) As String
        Return commessa & "||" & percorsoRelativo
    End Function

End Module
