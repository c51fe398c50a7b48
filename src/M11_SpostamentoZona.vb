Imports System.IO
Imports MySqlConnector

Public Module M11_SpostamentoZona

    ' Risultato completo di uno spostamento di cartella.
    Public Class EsitoSpostamento
        Public Property Successo As Boolean
        Public Property Messaggio As String
        Public Property FileTotali As Integer
        Public Property FileCopiati As Integer
        Public Property FileRimossi As Integer
        Public Property FileSuperstiti As Integer
        Public Property DurataMs As Long
    End Class

    ' Entry point: copia tutta la cartella della zona dal percorso UNC
    ' del proprietario al percorso UNC condiviso, verifica con SHA-256,
    ' rimuove i sorgenti, aggiorna il database e scrive il log.
    ' - richiesta: commessa/zona/proprietario sorgente e percorsi
    ' - logRiga: callback per le righe di log
    ' - avanzamento: callback chiamato ad ogni file copiato con
    '   (FileCopiati, FileTotali) per aggiornare la Progress Bar
    Public Async Function EseguiSpostamento(richiesta As M10_PonteJavaScript.RichiestaSpostamento,
        logRiga As Action(Of String), avanzamento As Action(Of Integer, Integer)) _
        As Task(Of EsitoSpostamento)

        ' Successo becomes True only after the database update succeeds. Every earlier return
        ' reports failure.
        Dim esito As New EsitoSpostamento With {.Successo = False, .Messaggio = ""}
        Dim cronometro As Stopwatch = Stopwatch.StartNew()

        ' Sanity check #1: non sposto cose che gia' sono mie.
        If String.Equals(richiesta.Proprietario, M00_Avvio.NomeUtente, StringComparison.OrdinalIgnoreCase) Then
            esito.Messaggio = "Questa zona e' gia' tua: non c'e' niente da spostare."
            Log(logRiga, esito.Messaggio)
            cronometro.Stop()
            esito.DurataMs = cronometro.ElapsedMilliseconds
            Return esito
        End If

        ' Costruzione dei percorsi: la sorgente sta sotto il percorso UNC
        ' del proprietario, la destinazione sotto il percorso UNC condiviso.
        ' Cambia solo il prefisso UNC, il percorso relativo resta lo stesso.
        Dim percorsoRelativoNormalizzato As String = richiesta.PercorsoRelativo.Replace("/"c, Path.DirectorySeparatorChar)
        ' Path.Combine returns the second argument alone when it is rooted, so an absolute
        ' PercorsoRelativo would replace the UNC prefix entirely; the containment check that
        ' follows rejects that case along with ".." segments.
        Dim cartellaSorgente As String = Path.Combine(richiesta.PercorsoUnc.TrimEnd("\"c), percorsoRelativoNormalizzato)
        Dim cartellaDestinazione As String = Path.Combine(M00_Avvio.PercorsoUncCondiviso.TrimEnd("\"c), percorsoRelativoNormalizzato)

        Log(logRiga, "")
        Log(logRiga, "===== Spostamento zona =====")
        Log(logRiga, "Sorgente:     " & cartellaSorgente)
        Log(logRiga, "Destinazione: " & cartellaDestinazione)
        Log(logRiga, "Da:           " & richiesta.Proprietario)
        Log(logRiga, "Verso:        " & M00_Avvio.NomeUtente)

        ' Il percorso relativo deve restare sotto entrambi i prefissi UNC:
        ' segmenti ".." o percorsi assoluti porterebbero fuori dalla zona.
        If Not StaDentroCartella(richiesta.PercorsoUnc, cartellaSorgente) OrElse
           Not StaDentroCartella(M00_Avvio.PercorsoUncCondiviso, cartellaDestinazione) Then
            esito.Messaggio = "Percorso della zona non valido: " & richiesta.PercorsoRelativo
            Log(logRiga, esito.Messaggio)
            ' As with the other early returns below, DurataMs stays 0 because the stopwatch is
            ' read only on the first check and on success.
            Return esito
        End If

        ' Sanity check #2: la sorgente deve esistere sul remoto. Se il PC
        ' del proprietario e' spento o disconnesso dalla rete, qui capisco
        ' subito e mi fermo senza toccare nulla.
        If Not Directory.Exists(cartellaSorgente) Then
            esito.Messaggio = "Cartella sorgente non raggiungibile: " & cartellaSorgente
            Log(logRiga, esito.Messaggio)
            Return esito
        End If

        ' Sanity check #3: la cartella zona in locale non deve gia' esistere.
        If Directory.Exists(cartellaDestinazione) Then
            esito.Messaggio = "La zona esiste gia' in locale: " & cartellaDestinazione & " - rinominare o rimuovere manualmente prima di spostare."
            Log(logRiga, esito.Messaggio)
            Return esito
        End If

        ' Enumero tutti i file della sorgente PRIMA di iniziare: cosi' conosco
        ' il totale a priori e posso riportare avanzamento preciso alla UI.
        Log(logRiga, "Enumerazione file della zona...")
        Dim elencoFileSorgente As List(Of String) = Nothing

        Try
            ' A single unreadable subfolder makes GetFiles throw and aborts the whole move before
            ' anything is created locally.
            elencoFileSorgente = Directory.GetFiles(cartellaSorgente, "*", SearchOption.AllDirectories).ToList()
        Catch ex As Exception
            esito.Messaggio = "Errore enumerazione file sorgente: " & ex.Message
            Log(logRiga, esito.Messaggio)
            Return esito
        End Try

        esito.FileTotali = elencoFileSorgente.Count
        Log(logRiga, "File trovati: " & esito.FileTotali.ToString())

        ' Caso particolare: zona senza file (cartella vuota o solo
        ' sottocartelle vuote). Creo comunque la cartella locale.
        If esito.FileTotali = 0 Then
            Try
                Directory.CreateDirectory(cartellaDestinazione)
            Catch ex As Exception
                esito.Messaggio = "Impossibile creare cartella locale: " & ex.Message
                Log(logRiga, esito.Messaggio)
                Return esito
            End Try
        End If

        ' Creo subito la cartella locale: poi copio i file uno a uno
        ' ricreando dentro le sottocartelle man mano che servono.
        Try
            Directory.CreateDirectory(cartellaDestinazione)
        Catch ex As Exception
            esito.Messaggio = "Impossibile creare cartella locale: " & ex.Message
            Log(logRiga, esito.Messaggio)
            Return esito
        End Try

        ' ----- Fase 1: copia con verifica SHA-256 -----
        Dim dataModificaPiuRecente As DateTime = DateTime.MinValue

        ' No Await comes before the database phase, so enumeration, copy and source deletion all
        ' run synchronously on the calling thread before the Task is returned.
        For Each fileSorgente In elencoFileSorgente
            Dim percorsoRelativoFile As String = CalcolaPercorsoRelativo(cartellaSorgente, fileSorgente)
            Dim fileDestinazione As String = Path.Combine(cartellaDestinazione, percorsoRelativoFile)

            ' Creo la sottocartella destinazione se non esiste ancora.
            Try
                Dim dirDestinazione As String = Path.GetDirectoryName(fileDestinazione)
                If Not Directory.Exists(dirDestinazione) Then
                    Directory.CreateDirectory(dirDestinazione)
                End If
            Catch ex As Exception
                esito.Messaggio = "Errore creazione sottocartella locale: " & ex.Message
                Log(logRiga, esito.Messaggio)
                RollbackDestinazione(cartellaDestinazione, logRiga)
                Return esito
            End Try

            ' Copia file e ri-calcolo hash sulla destinazione: se sorgente
            ' e destinazione non combaciano vuol dire che la copia e' andata
            ' male (disco pieno, antivirus che interviene, ecc.) e mi fermo
            ' prima di cancellare qualcosa che non e' stato replicato bene.
            Try
                ' The source is hashed before copying, so a source file that changes during the
                ' copy also shows up as a mismatch.
                Dim hashSorgente As String = M04_VerificaHash.CalcolaSha256(fileSorgente)
                ' Overwrite is False: the destination folder did not exist at the start, so an
                ' existing file here throws and triggers the rollback.
                File.Copy(fileSorgente, fileDestinazione, False)
                Dim hashDestinazione As String = M04_VerificaHash.CalcolaSha256(fileDestinazione)

                If Not String.Equals(hashSorgente, hashDestinazione, StringComparison.OrdinalIgnoreCase) Then
                    esito.Messaggio = "Hash mismatch su " & percorsoRelativoFile & " -> spostamento annullato."
                    Log(logRiga, esito.Messaggio)
                    RollbackDestinazione(cartellaDestinazione, logRiga)
                    Return esito
                End If

                ' Tengo traccia del LastWriteTime piu' recente in assoluto:
                ' dara' al DB il significato di "ultimo aggiornamento zona".
                Dim dataModifica As DateTime = File.GetLastWriteTime(fileSorgente)
                If dataModifica > dataModificaPiuRecente Then
                    dataModificaPiuRecente = dataModifica
                End If

            Catch ex As Exception
                esito.Messaggio = "Errore copia " & percorsoRelativoFile & ": " & ex.Message
                Log(logRiga, esito.Messaggio)
                RollbackDestinazione(cartellaDestinazione, logRiga)
                Return esito
            End Try

            ' File copiato e verificato: lo conto e aggiorno l'avanzamento
            ' alla UI tramite callback.
            esito.FileCopiati += 1
            ' Called once per verified file, e.g. (3, 10) after the third of ten; never called
            ' when the zone has no files.
            If avanzamento IsNot Nothing Then avanzamento.Invoke(esito.FileCopiati, esito.FileTotali)
        Next

        Log(logRiga, "Copia completata e verificata: " & esito.FileCopiati.ToString() & " file.")

        ' ----- Fase 2: rimozione sorgente (best effort, lock tolerance) -----
        ' Per ogni file tolgo gli attributi (readonly/hidden) prima della
        ' Delete. Se un file e' lockato lo lascio dov'e' e lo annoto come
        ' superstite.
        Dim elencoSuperstiti As New List(Of String)

        ' Deletion starts only after every file has been copied and verified, so the source is
        ' never touched while a rollback is still possible. Only files enumerated at the start are
        ' deleted here.
        For Each fileSorgente In elencoFileSorgente
            Try
                ' A read-only attribute would make File.Delete throw; clearing it first means only
                ' truly locked files become survivors.
                File.SetAttributes(fileSorgente, FileAttributes.Normal)
                File.Delete(fileSorgente)
                esito.FileRimossi += 1
            Catch ex As Exception
                Dim percorsoRelativoSuperstite As String = CalcolaPercorsoRelativo(cartellaSorgente, fileSorgente)
                elencoSuperstiti.Add(percorsoRelativoSuperstite)
                Log(logRiga, "  superstite (lock): " & percorsoRelativoSuperstite & " (" & ex.Message & ")")
            End Try
        Next

        esito.FileSuperstiti = elencoSuperstiti.Count

        ' ----- Fase 3: pulizia cartelle vuote -----
        Try
            ' This removes empty subfolders only, never the root; the root is deleted below, and
            ' only when no file was left behind.
            RimuoviCartelleVuoteRicorsivo(cartellaSorgente)
            ' Provo anche a rimuovere la radice sorgente (quando tutti i file sono stati spostati
            ' senza superstiti), solo se vuota: un file salvato dopo l'enumerazione resta li'.
            If elencoSuperstiti.Count = 0 Then
                Try
                    Directory.Delete(cartellaSorgente, False)
                    Log(logRiga, "Cartella sorgente rimossa.")
                Catch ex As Exception
                    Log(logRiga, "Avviso: impossibile rimuovere cartella sorgente: " & ex.Message)
                End Try
            End If
        Catch
            ' La pulizia delle cartelle vuote e' puramente cosmetica: se
            ' fallisce non invalida lo spostamento.
        End Try

        ' ----- Fase 4: aggiornamento database -----
        Try
            Using connessione As New MySqlConnection(M08_DatabaseZone.CostruisciConnectionString())
                Await connessione.OpenAsync()

                ' PercorsoRelativo goes to the database as received, with forward slashes, not the
                ' backslash form used on disk.
                Await M08_DatabaseZone.SpostaZonaInDB(connessione,
                    richiesta.Commessa, richiesta.PercorsoRelativo,
                    richiesta.Proprietario, M00_Avvio.NomeUtente,
                    M00_Avvio.PercorsoUncCondiviso, dataModificaPiuRecente)

                For Each superstite In elencoSuperstiti
                    ' One row per locked file: PercorsoAssoluto is the source zone root and the
                    ' file's position is in FileSuperstiteRelativo.
                    Await M08_DatabaseZone.InserisciSuperstite(connessione, New M08_DatabaseZone.FileSuperstite With {
                        .NomeUtente = richiesta.Proprietario,
                        .Commessa = richiesta.Commessa,
                        .NomeZona = richiesta.NomeZona,
                        .PercorsoAssoluto = cartellaSorgente,
                        .FileSuperstiteRelativo = superstite,
                        .InseritoIl = DateTime.Now
                    })
                Next
            End Using
        Catch ex As Exception
            ' Lo spostamento fisico e' gia' avvenuto: errore di DB non lo
            ' riporta indietro. Lo segnalo chiaro.
            esito.Messaggio = "Spostamento file riuscito ma aggiornamento DB fallito: " & ex.Message
            Log(logRiga, esito.Messaggio)
            ' The files are already moved at this point but Successo stays False and DurataMs
            ' stays 0; only the message tells this case apart.
            Return esito
        End Try

        cronometro.Stop()
        esito.DurataMs = cronometro.ElapsedMilliseconds
        esito.Successo = True
        esito.Messaggio = String.Format("Spostamento completato: {0} file copiati, {1} rimossi, {2} superstiti, {3:N0} ms.",
            esito.FileCopiati, esito.FileRimossi, esito.FileSuperstiti, esito.DurataMs)
        Log(logRiga, esito.Messaggio)

        ' Log definitivo. Best effort: se la scrittura fallisce non ribalto
        ' nulla, tanto lo spostamento e' gia' stato fatto e committato.
        Try
            Dim nomeSottocartella = ""
            If Not String.IsNullOrEmpty(richiesta.PercorsoRelativo) Then
                ' Splits on "/" only: "J100/Piano1/ZonaA" gives "ZonaA", a trailing slash gives
                ' "", and a backslash path is kept whole.
                Dim segmenti = richiesta.PercorsoRelativo.Split({"/"c}, StringSplitOptions.None)
                If segmenti.Length > 0 Then nomeSottocartella = segmenti(segmenti.Length - 1)
            End If

            ' Its failure is swallowed, and the returned result is unaffected.
            Await M08_DatabaseZone.InserisciLogSpostamento(
                richiesta.Commessa, richiesta.PercorsoRelativo, nomeSottocartella,
                richiesta.Proprietario, M00_Avvio.NomeUtente,
                If(esito.Successo, "ok", "errore"), esito.Messaggio,
                esito.FileCopiati, esito.FileSuperstiti, esito.DurataMs)
        Catch
        End Try

        Return esito
    End Function

    ' --- Helper privati ---

    Private Sub Log(callback As Action(Of String), testo As String)
        If callback IsNot Nothing Then callback.Invoke(testo)
    End Sub

    ' Cancella ricorsivamente la cartella destinazione in caso di rollback,
    ' se esiste. Un eventuale errore viene solo registrato nel log.
    Private Sub RollbackDestinazione(cartellaDestinazione As String, logRiga As Action(Of String))
        Try
            If Directory.Exists(cartellaDestinazione) Then
                ' Only reached before any source file has been deleted, so removing the partial
                ' copy leaves the original zone intact.
                Directory.Delete(cartellaDestinazione, True)
                Log(logRiga, "Rollback: cartella destinazione locale rimossa.")
            End If
        Catch ex As Exception
            Log(logRiga, "Rollback fallito: " & ex.Message)
        End Try
    End Sub

    ' Walk post-order: prima le sottocartelle, poi la cartella stessa.
    ' Una cartella e' rimossa solo se non contiene ne' file ne' sottocartelle.
    Private Sub RimuoviCartelleVuoteRicorsivo(radice As String)
        For Each sottocartella In Directory.GetDirectories(radice)
            ' Children are processed first, so a folder whose subfolders have just been removed
            ' can itself be found empty and deleted.
            RimuoviCartelleVuoteRicorsivo(sottocartella)

            Try
                If Directory.GetFiles(sottocartella).Length = 0 AndAlso Directory.GetDirectories(sottocartella).Length = 0 Then
                    Directory.Delete(sottocartella, False)
                End If
            Catch
            End Try
        Next
    End Sub

    ' Vero se il percorso, una volta risolto, si trova sotto la cartella base.
    Private Function StaDentroCartella(base As String, percorso As String) As Boolean
        Try
            ' Appending a trailing separator to both sides stops "\\srv\zone" from matching
            ' "\\srv\zone2" and lets a path equal to the base count as inside. An empty value
            ' resolves to the current directory.
            Dim baseCompleta As String = Path.GetFullPath(If(String.IsNullOrEmpty(base), ".", base)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim percorsoCompleto As String = Path.GetFullPath(If(String.IsNullOrEmpty(percorso), ".", percorso)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return percorsoCompleto.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase)
        Catch
            ' Any path GetFullPath cannot parse (invalid characters, bad format) is treated as
            ' outside, so the move is refused.
            Return False
        End Try
    End Function

    ' Percorso relativo al percorso-radice, con il separatore della piattaforma.
    Private Function CalcolaPercorsoRelativo(radice As String, completo As String) As String
        Dim radiceNorm As String = radice.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

        If completo.StartsWith(radiceNorm, StringComparison.OrdinalIgnoreCase) Then
            Return completo.Substring(radiceNorm.Length)
        End If

        Return completo
    End Function

End Module
