Imports MySqlConnector

Public Module M09_ScansioneZone

    Public Const NomeFileMarkerZona As String = "workzone.ini"
    Private Const ProfonditaMassimaScansione As Integer = 6

    '---------------------------------------------------------------------------
    '  RISULTATO E RICORSIONE LOCALE
    '---------------------------------------------------------------------------

    Public Class EsitoScansioneZone
        Public Property Successo As Boolean
        Public Property Messaggio As String
        Public Property ZoneTrovate As Integer
        Public Property ZoneRimosseDB As Integer
        Public Property DurataMs As Long
    End Class

    '---------------------------------------------------------------------------
    '  LOCALE
    '
    '  Scopo: indicizzare le zone (cartelle con workzone.ini)
    '  presenti in UNA sola postazione. Niente cross-postazione, niente
    '  globale, niente "CommessaRegistrata": il quadro e' computer-centrico.
    '
    '  La ricorsione parte dalle cartelle numeriche (commesse) sulla propria
    '  UNC e si ferma alla prima workzone.ini incontrata lungo il percorso.
    '---------------------------------------------------------------------------

    Private Sub TrovaZoneRicorsivo(
        cartellaCorrente As String,
        profondita As Integer,
        zoneTrovate As List(Of (Path As String, UltimaModifica As Date)),
        logRiga As Action(Of String))

        ' Depth 0 is the job folder itself, so folders up to six levels below it are checked for
        ' the marker; deeper ones are never reached.
        If profondita > ProfonditaMassimaScansione Then Return

        Dim iniPath As String = IO.Path.Combine(cartellaCorrente, NomeFileMarkerZona)
        If IO.File.Exists(iniPath) Then
            Try
                zoneTrovate.Add((cartellaCorrente, IO.File.GetLastWriteTime(iniPath)))
            Catch ex As Exception
                Log(logRiga, $"Lettura {iniPath} fallita: {ex.Message}")
            End Try
            ' Descent stops at the first marker, so folders inside a zone are never indexed as
            ' separate zones. This also applies when reading the date fails and the zone is
            ' skipped.
            Return
        End If

        Dim subDirs As String()
        Try
            subDirs = IO.Directory.GetDirectories(cartellaCorrente)
        Catch
            ' An unreadable folder is skipped silently along with everything under it.
            Return
        End Try

        For Each s In subDirs
            TrovaZoneRicorsivo(s, profondita + 1, zoneTrovate, logRiga)
        Next
    End Sub

    Private Sub Log(callback As Action(Of String), testo As String)
        If callback IsNot Nothing Then callback(testo)
    End Sub

    Private Function IsNomeNumerico(nome As String) As Boolean
        ' An empty name is not a job folder. Char.IsDigit also accepts non-ASCII Unicode digits.
        If String.IsNullOrEmpty(nome) Then Return False
        For Each ch As Char In nome
            If Not Char.IsDigit(ch) Then Return False
        Next
        Return True
    End Function

    Private Function CalcolaSottoCartelle(percorsoRelativo As String) As String
        If String.IsNullOrEmpty(percorsoRelativo) Then Return ""
        Dim parti As String() = percorsoRelativo.Split("/"c)
        ' The first part is the job and the last is the zone, so only the parts in between are
        ' kept. For example, "123/A/B/Zona" gives "A/B", while "123/Zona" gives "".
        If parti.Length <= 2 Then Return ""
        Return String.Join("/", parti, 1, parti.Length - 2)
    End Function

    Private Function CalcolaPercorsoRelativo(radice As String, completo As String) As String
        ' Adding exactly one trailing separator makes the root match whether or not it was
        ' configured with one. A path outside the root is returned whole, with its backslashes
        ' unchanged.
        Dim radiceNorm As String = radice.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If completo.StartsWith(radiceNorm, StringComparison.OrdinalIgnoreCase) Then
            Return completo.Substring(radiceNorm.Length).Replace(IO.Path.DirectorySeparatorChar, "/"c)
        End If
        Return completo
    End Function

    '---------------------------------------------------------------------------
    '  LOCALE
    '
    '  Scansiona SOLO la propria radice UNC e inserisce in DB
    '  postazione_utente le zone di TUTTE le commesse presenti.
    '
    '  - Niente dipendenza da "CommessaRegistrata": una zona va indicizzata se
    '    ha workzone.ini, indipendentemente dallo stato anagrafico della
    '    commessa.
    '  - Niente scrittura di indice_commesse / cross-postazione: il quadro
    '    e' computer-centrico.
    '---------------------------------------------------------------------------

    Public Async Function EseguiScansioneLocale(
        logRiga As Action(Of String),
        avanzamento As Action(Of Integer, Integer)) As Task(Of EsitoScansioneZone)

        Dim esito As New EsitoScansioneZone With {.Successo = False, .Messaggio = ""}
        ' Every record written in this run gets this value as UltimoAggiornamento, and the same
        ' value is passed to the stale-record removal at the end.
        Dim inizio As Date = Date.Now
        ' The DATETIME column keeps whole seconds: with the fraction, every row written here would
        ' read as older than inizio and be removed as stale.
        inizio = inizio.AddTicks(-(inizio.Ticks Mod TimeSpan.TicksPerSecond))
        ' The duration comes from the Stopwatch, so it is not affected by changes to the system
        ' clock during the scan.
        Dim orologio As Stopwatch = Stopwatch.StartNew()

        If String.IsNullOrWhiteSpace(NomeUtente) Then
            esito.Messaggio = "Postazione corrente non registrata in anagrafica: scansione zone disabilitata. " &
                              "Aggiungi questo PC dalla tab Configurazione, sezione 'Copia Zone'."
            Return esito
        End If
        If String.IsNullOrWhiteSpace(PercorsoUncCondiviso) Then
            esito.Messaggio = "Percorso UNC condiviso non configurato per questa postazione. " &
                              "Modifica la riga di questo PC nell'anagrafica e salva."
            Return esito
        End If
        If Not IO.Directory.Exists(PercorsoUncCondiviso) Then
            esito.Messaggio = $"Percorso UNC condiviso non raggiungibile: '{PercorsoUncCondiviso}'." & vbCrLf &
                              "Verifica che il path sia corretto nell'anagrafica postazioni."
            Return esito
        End If

        ' Only folders whose names are all digits are treated as jobs. Any other folder in the
        ' root is ignored.
        Dim commesse As List(Of String) = IO.Directory.GetDirectories(PercorsoUncCondiviso) _
            .Where(Function(p) IsNomeNumerico(IO.Path.GetFileName(p))) _
            .ToList()
        Log(logRiga, $"Scansione zone locali: {commesse.Count.ToString} commesse da analizzare.")

        Try
            Using c As New MySqlConnection(CostruisciConnectionString())
                Await c.OpenAsync()
                Await AssicuraSchema()

                Dim nCom As Integer = commesse.Count
                Dim nFatte As Integer = 0
                Dim zoneRegistratiQui As Integer = 0
                Dim erroriUpsert As Integer = 0

                For Each commessa In commesse
                    Dim nomeCommessa As String = IO.Path.GetFileName(commessa)
                    Dim zoneTrovate As New List(Of (Path As String, UltimaModifica As Date))
                    TrovaZoneRicorsivo(commessa, 0, zoneTrovate, logRiga)

                    For Each z In zoneTrovate
                        Dim rel As String = CalcolaPercorsoRelativo(PercorsoUncCondiviso, z.Path)
                        Dim sotto As String = CalcolaSottoCartelle(rel)

                        Dim rec As New ZonaIndicizzata() With {
                            .NomeUtente = NomeUtente,
                            .PercorsoUnc = PercorsoUncCondiviso,
                            .Commessa = nomeCommessa,
                            .PercorsoRelativo = rel,
                            .SottoCartelle = sotto,
                            .NomeZona = IO.Path.GetFileName(z.Path),
                            .UltimaModifica = z.UltimaModifica,
                            .DimensioneByte = 0L,
                            .UltimoAggiornamento = inizio
                        }
                        ' An upsert failure is logged and the scan continues with the next zone.
                        Try
                            Await UpsertZona(c, rec)
                            ' Only zones whose upsert succeeded are counted, not every zone found.
                            zoneRegistratiQui += 1
                        Catch ex As Exception
                            Log(logRiga, $"Errore upsert {rel}: {ex.Message}")
                            erroriUpsert += 1
                        End Try
                    Next

                    nFatte += 1
                    ' Progress is counted per job folder, not per zone.
                    avanzamento?.Invoke(nFatte, nCom)
                Next

                ' This runs only if the whole loop finished without an exception, and only when
                ' every upsert succeeded: a zone whose upsert failed keeps its old timestamp.
                Dim rimosse As Integer = 0
                If erroriUpsert = 0 Then rimosse = Await RimuoviZoneObsoleteUtente(c, NomeUtente, inizio)

                esito.ZoneRimosseDB = rimosse
                esito.ZoneTrovate = zoneRegistratiQui
                esito.Successo = True
                esito.Messaggio = "Scansione completata."
            End Using
        Catch ex As Exception
            ' On error the counts stay at 0, even if some zones were already written.
            esito.Successo = False
            esito.Messaggio = $"Errore scansione: {ex.Message}"
            Log(logRiga, esito.Messaggio)
        End Try

        orologio.Stop()
        esito.DurataMs = orologio.ElapsedMilliseconds
        Log(logRiga, $"Scansione zone: {esito.ZoneTrovate} zone, {esito.ZoneRimosseDB} rimozioni DB, {esito.DurataMs:N0} ms.")

        ' A failure to write the scan log is ignored so that the result is still returned.
        Try
            Await InserisciLogScansione(
                "scansione_indice",
                If(esito.Successo, "ok", "errore"),
                esito.Messaggio,
                esito.ZoneTrovate,
                esito.ZoneRimosseDB,
                esito.DurataMs)
        Catch
        End Try

        Return esito
    End Function

End Module
