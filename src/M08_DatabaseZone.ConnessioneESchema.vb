' Sets up and checks the app's MySQL database through MySqlConnector, using the connection string
' from CostruisciConnectionString. TestaConnessione opens a connection, asks the server for its
' version and reports the outcome in an EsitoTestConnessione instead of throwing. AssicuraSchema
' creates nine tables if they are missing, one statement at a time, then runs the
' percorso_relativo migration on the same open connection. LeggiPostazioni reads every row of
' postazioni into Postazione objects. Each method opens and disposes its own connection, so none
' of them depends on another having run first, except that LeggiPostazioni needs the postazioni
' table that AssicuraSchema creates.
Imports MySqlConnector

Partial Public Module M08_DatabaseZone


    '   ===============================================================
    '   CONNESSIONE
    '   ===============================================================

    ''' <summary>
    ''' Testa la connessione al database. Ritorna un oggetto strutturato
    ''' con l'esito e l'eventuale errore.
    ''' </summary>
    Public Async Function TestaConnessione() As Task(Of EsitoTestConnessione)

        ' Starts as a failed result with empty strings, so every path out of the method returns a
        ' fully filled object.
        Dim esito As New EsitoTestConnessione()
        esito.Successo = False
        esito.Messaggio = ""
        esito.VersioneServer = ""

        Try
            ' The connection string is built inside the Try. A failure there, during open, or
            ' during the query ends up in the Catch and becomes a message rather than an exception
            ' for the caller.
            Using con As New MySqlConnection(CostruisciConnectionString())
                Await con.OpenAsync()

                '   Test scalare: SELECT VERSION()
                Using cmd As MySqlCommand = con.CreateCommand()
                    cmd.CommandText = "SELECT VERSION()"
                    ' ExecuteScalarAsync returns the first column of the first row. Nothing means
                    ' no row came back, and "?" is shown in that case so the message never has an
                    ' empty version.
                    Dim versione = Await cmd.ExecuteScalarAsync()
                    esito.VersioneServer = If(versione Is Nothing, "?", versione.ToString())
                End Using

                ' Successo becomes True only after both the open and the version query have
                ' completed. Example: if the server is reachable but the query fails, the Catch
                ' still reports failure.
                esito.Successo = True
                esito.Messaggio = "Connessione OK (MySQL " & esito.VersioneServer & ")"
            End Using
        Catch ex As Exception
            ' Successo is forced to False again no matter how far the Try got. The message keeps
            ' only ex.Message, not the stack trace or inner exceptions.
            esito.Successo = False
            esito.Messaggio = "Connessione fallita: " & ex.Message
        End Try

        Return esito

    End Function


    '   ===============================================================
    '   SCHEMA
    '   ===============================================================

    ''' <summary>
    ''' Crea le tabelle dell'app se non esistono.
    ''' Idempotente: si può chiamare ad ogni avvio.
    ''' Gestisce anche la migrazione dello schema: se zone_index esiste
    ''' ma senza la colonna percorso_relativo (DB precedenti), la aggiunge
    ''' e la valorizza per le righe esistenti.
    ''' </summary>
    Public Async Function AssicuraSchema() As Task

        '   DDL base (include percorso_relativo: tabelle vergini hanno tutto)
        Dim sqlZoneIndex As String = ""
        ' CREATE TABLE IF NOT EXISTS leaves an existing table untouched, even when its columns
        ' differ from this DDL. That is why older zone_index tables need the separate migration
        ' called at the end.
        sqlZoneIndex &= String.Format("CREATE TABLE IF NOT EXISTS zone_index ({0}", vbCrLf)
        sqlZoneIndex &= String.Format("    id BIGINT AUTO_INCREMENT PRIMARY KEY,{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    nome_utente VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    percorso_unc VARCHAR(512) NOT NULL,{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    commessa VARCHAR(32) NOT NULL,{0}", vbCrLf)
        ' The default of '' lets the column be added without a value and filled in later, while it
        ' stays NOT NULL for the unique key below.
        sqlZoneIndex &= String.Format("    percorso_relativo VARCHAR(512) NOT NULL DEFAULT '',{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    sotto_cartelle VARCHAR(512) NOT NULL DEFAULT '',{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    nome_zona VARCHAR(255) NOT NULL,{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    ultima_modifica DATETIME NULL,{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    dimensione_byte BIGINT NOT NULL DEFAULT 0,{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    ultimo_aggiornamento DATETIME NOT NULL,{0}", vbCrLf)
        ' A zone is identified by user, commessa and relative path, not by nome_zona. Two zones
        ' with the same name in different folders are two separate rows. A second insert with the
        ' same triple is rejected by the server.
        sqlZoneIndex &= String.Format("    UNIQUE KEY uniq_zona (nome_utente, commessa, percorso_relativo),{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    KEY idx_commessa (commessa),{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    KEY idx_nome_zona (nome_zona),{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    KEY idx_percorso (percorso_relativo),{0}", vbCrLf)
        sqlZoneIndex &= String.Format("    KEY idx_sotto_cartelle (sotto_cartelle){0}", vbCrLf)
        sqlZoneIndex &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        Dim sqlSuperstiti As String = ""
        ' This table has no unique key, only lookup indexes on nome_utente and inserito_il. The
        ' schema does not stop the same file_superstite from being recorded more than once.
        ' numero_tentativi starts at 0 and ultimo_tentativo at NULL until a retry is recorded.
        sqlSuperstiti &= String.Format("CREATE TABLE IF NOT EXISTS zone_superstiti ({0}", vbCrLf)
        sqlSuperstiti &= String.Format("    id BIGINT AUTO_INCREMENT PRIMARY KEY,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    nome_utente VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    commessa VARCHAR(32) NOT NULL,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    nome_zona VARCHAR(255) NOT NULL,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    percorso_assoluto VARCHAR(512) NOT NULL,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    file_superstite VARCHAR(1024) NOT NULL,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    inserito_il DATETIME NOT NULL,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    ultimo_tentativo DATETIME NULL,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    numero_tentativi INT NOT NULL DEFAULT 0,{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    KEY idx_proprietario (nome_utente),{0}", vbCrLf)
        sqlSuperstiti &= String.Format("    KEY idx_inserito_il (inserito_il){0}", vbCrLf)
        sqlSuperstiti &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        Dim sqlPostazioni As String = ""
        sqlPostazioni &= String.Format("CREATE TABLE IF NOT EXISTS postazioni ({0}", vbCrLf)
        ' nome_pc is the primary key, so each machine has exactly one postazioni row. This also
        ' makes the tie-breaker in LeggiPostazioni's ORDER BY give a fixed order.
        sqlPostazioni &= String.Format("    nome_pc VARCHAR(64) NOT NULL PRIMARY KEY,{0}", vbCrLf)
        sqlPostazioni &= String.Format("    nome VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlPostazioni &= String.Format("    percorso_unc_condiviso VARCHAR(512) NOT NULL,{0}", vbCrLf)
        sqlPostazioni &= String.Format("    data_modifica DATETIME NOT NULL{0}", vbCrLf)
        sqlPostazioni &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        Dim sqlConfig As String = ""
        sqlConfig &= String.Format("CREATE TABLE IF NOT EXISTS configurazione_app ({0}", vbCrLf)
        sqlConfig &= String.Format("    nome_pc VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlConfig &= String.Format("    chiave VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlConfig &= String.Format("    valore TEXT,{0}", vbCrLf)
        sqlConfig &= String.Format("    data_modifica DATETIME NOT NULL,{0}", vbCrLf)
        ' The composite key holds one value per (PC, key) pair. The same chiave can have different
        ' values on different machines.
        sqlConfig &= String.Format("    PRIMARY KEY (nome_pc, chiave){0}", vbCrLf)
        sqlConfig &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        '   - log_backup      : PER RACCOGLIERE LOGS.
        Dim sqlLogBackup As String = ""
        ' In the log tables only the event columns and esito are NOT NULL. Context columns such as
        ' commessa, percorso_relativo and durata_ms may be NULL for events that are not tied to a
        ' zone.
        sqlLogBackup &= String.Format("CREATE TABLE IF NOT EXISTS log_backup ({0}", vbCrLf)
        sqlLogBackup &= String.Format("    id BIGINT AUTO_INCREMENT PRIMARY KEY,{0}", vbCrLf)
        sqlLogBackup &= String.Format("    data_evento DATETIME NOT NULL,{0}", vbCrLf)
        sqlLogBackup &= String.Format("    nome_pc VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlLogBackup &= String.Format("    utente_windows VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlLogBackup &= String.Format("    commessa VARCHAR(32),{0}", vbCrLf)
        sqlLogBackup &= String.Format("    percorso_relativo VARCHAR(512),{0}", vbCrLf)
        sqlLogBackup &= String.Format("    nome_zona VARCHAR(255),{0}", vbCrLf)
        sqlLogBackup &= String.Format("    esito VARCHAR(16) NOT NULL,{0}", vbCrLf)
        sqlLogBackup &= String.Format("    messaggio VARCHAR(1024),{0}", vbCrLf)
        sqlLogBackup &= String.Format("    archivio_destinazione VARCHAR(512),{0}", vbCrLf)
        sqlLogBackup &= String.Format("    durata_ms BIGINT,{0}", vbCrLf)
        sqlLogBackup &= String.Format("    KEY idx_data (data_evento),{0}", vbCrLf)
        sqlLogBackup &= String.Format("    KEY idx_commessa (commessa),{0}", vbCrLf)
        sqlLogBackup &= String.Format("    KEY idx_pc (nome_pc){0}", vbCrLf)
        sqlLogBackup &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        Dim sqlLogSpostamento As String = ""
        ' Same layout as log_backup, plus the source and destination owners and the counts of
        ' copied and leftover files for a move.
        sqlLogSpostamento &= String.Format("CREATE TABLE IF NOT EXISTS log_spostamento ({0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    id BIGINT AUTO_INCREMENT PRIMARY KEY,{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    data_evento DATETIME NOT NULL,{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    nome_pc VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    utente_windows VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    commessa VARCHAR(32),{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    percorso_relativo VARCHAR(512),{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    nome_zona VARCHAR(255),{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    proprietario_origine VARCHAR(64),{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    proprietario_destinazione VARCHAR(64),{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    esito VARCHAR(16) NOT NULL,{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    messaggio VARCHAR(1024),{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    file_copiati INT,{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    file_superstiti INT,{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    durata_ms BIGINT,{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    KEY idx_data (data_evento),{0}", vbCrLf)
        sqlLogSpostamento &= String.Format("    KEY idx_commessa (commessa){0}", vbCrLf)
        sqlLogSpostamento &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        Dim sqlLogScansione As String = ""
        ' Records scan runs as a whole, with counts of zones found and removed, rather than
        ' individual zones.
        sqlLogScansione &= String.Format("CREATE TABLE IF NOT EXISTS log_scansione ({0}", vbCrLf)
        sqlLogScansione &= String.Format("    id BIGINT AUTO_INCREMENT PRIMARY KEY,{0}", vbCrLf)
        sqlLogScansione &= String.Format("    data_evento DATETIME NOT NULL,{0}", vbCrLf)
        sqlLogScansione &= String.Format("    nome_pc VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlLogScansione &= String.Format("    utente_windows VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlLogScansione &= String.Format("    tipo VARCHAR(32) NOT NULL,{0}", vbCrLf)
        sqlLogScansione &= String.Format("    esito VARCHAR(16) NOT NULL,{0}", vbCrLf)      '   "OK", "RIGENERATO", "FALLITO", "SCARTATO", "STALE"
        sqlLogScansione &= String.Format("    messaggio VARCHAR(1024),{0}", vbCrLf)
        sqlLogScansione &= String.Format("    zone_trovate INT,{0}", vbCrLf)
        sqlLogScansione &= String.Format("    zone_rimosse INT,{0}", vbCrLf)
        sqlLogScansione &= String.Format("    durata_ms BIGINT,{0}", vbCrLf)
        sqlLogScansione &= String.Format("    KEY idx_data (data_evento),{0}", vbCrLf)
        sqlLogScansione &= String.Format("    KEY idx_pc (nome_pc){0}", vbCrLf)
        sqlLogScansione &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        '   `backup_ricorrente_zone` — Tracciamento stati zona
        '   Usato dal backup ricorrente (M15).
        '   Chiave primaria (nome_pc, commessa, percorso_relativo): una riga per zona.
        '   Tiene traccia anche delle zone che NON sono
        '   mai state backupate o hanno fallito tutti i tentativi.
        Dim sqlBkRicorrenteZone As String = ""
        ' The key here is nome_pc rather than nome_utente as in zone_index, so backup state is
        ' tracked per machine. The same relative path under the same commessa on two PCs gives two
        ' rows.
        sqlBkRicorrenteZone &= String.Format("CREATE TABLE IF NOT EXISTS backup_ricorrente_zone ({0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    nome_pc VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    commessa VARCHAR(32) NOT NULL,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    percorso_relativo VARCHAR(512) NOT NULL,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    nome_zona VARCHAR(255) NOT NULL,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    workzone_ultima_mod DATETIME NULL,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    workzone_data_backup DATETIME NULL,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    ultimo_backup_riuscito DATETIME NULL,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    ultimo_tentativo DATETIME NULL,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    tentativi_falliti INT NOT NULL DEFAULT 0,{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    ultimo_messaggio VARCHAR(1024),{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    archivio_destinazione VARCHAR(512),{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    PRIMARY KEY (nome_pc, commessa, percorso_relativo),{0}", vbCrLf)
        sqlBkRicorrenteZone &= String.Format("    KEY idx_ultimo_backup (ultimo_backup_riuscito){0}", vbCrLf)
        sqlBkRicorrenteZone &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        '   `log_configurazione` — storico modifiche configurazioni app
        Dim sqlLogConfig As String = ""
        ' Each change is stored as a new row with the old and new values as TEXT. Nothing is
        ' overwritten, so the full history is kept.
        sqlLogConfig &= String.Format("CREATE TABLE IF NOT EXISTS log_configurazione ({0}", vbCrLf)
        sqlLogConfig &= String.Format("    id BIGINT AUTO_INCREMENT PRIMARY KEY,{0}", vbCrLf)
        sqlLogConfig &= String.Format("    data_evento DATETIME NOT NULL,{0}", vbCrLf)
        sqlLogConfig &= String.Format("    nome_pc VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlLogConfig &= String.Format("    utente_windows VARCHAR(64) NOT NULL,{0}", vbCrLf)
        sqlLogConfig &= String.Format("    chiave_modificata VARCHAR(64),{0}", vbCrLf)
        sqlLogConfig &= String.Format("    valore_precedente TEXT,{0}", vbCrLf)
        sqlLogConfig &= String.Format("    valore_nuovo TEXT,{0}", vbCrLf)
        sqlLogConfig &= String.Format("    KEY idx_data (data_evento),{0}", vbCrLf)
        sqlLogConfig &= String.Format("    KEY idx_pc (nome_pc){0}", vbCrLf)
        sqlLogConfig &= ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4"

        Using con As New MySqlConnection(CostruisciConnectionString())
            Await con.OpenAsync()

            ' The statements run in this array order. None of the DDL declares foreign keys, so no
            ' table depends on another being created first.
            For Each sql In New String() {
                sqlZoneIndex, sqlSuperstiti, sqlPostazioni,
                sqlConfig, sqlLogBackup, sqlLogSpostamento,
                sqlLogScansione, sqlLogConfig, sqlBkRicorrenteZone
            }
                ' Each statement is sent on its own command. There is no surrounding try or
                ' transaction, and MySQL commits DDL immediately. If one statement fails, the
                ' exception reaches the caller and the tables created before it stay in place.
                Using cmd As MySqlCommand = con.CreateCommand()
                    cmd.CommandText = sql
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            Next

            '   Migrazione per i DB precedenti, con zone_index senza percorso_relativo.
            '   Idempotente: se la colonna esiste già, non fa nulla.
            Await MigraSchemaPercorsoRelativo(con)
        End Using

    End Function

    '   ===============================================================
    '   POSTAZIONI
    '   ===============================================================

    ''' <summary>
    ''' Legge tutte le postazioni registrate in DB, ordinate per nome.
    ''' </summary>
    Public Async Function LeggiPostazioni() As Task(Of List(Of Postazione))

        ' An empty postazioni table simply returns this empty list, never Nothing.
        Dim risultato As New List(Of Postazione)()

        Dim sql As String = ""
        sql &= String.Format("SELECT nome_pc, nome, percorso_unc_condiviso, data_modifica{0}", vbCrLf)
        sql &= String.Format("FROM postazioni{0}", vbCrLf)
        ' Sorted by display name, then by nome_pc. Example: two machines both named "Ufficio" come
        ' back in nome_pc order.
        sql &= "ORDER BY nome, nome_pc"

        Using con As New MySqlConnection(CostruisciConnectionString())
            Await con.OpenAsync()

            Using cmd As MySqlCommand = con.CreateCommand()
                cmd.CommandText = sql

                ' The reader is read by column position, so the SELECT column order must stay
                ' nome_pc, nome, percorso_unc_condiviso, data_modifica to match indexes 0 to 3.
                Using reader As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    Do While Await reader.ReadAsync()
                        ' GetString and GetDateTime throw on NULL. This works because all four
                        ' columns are declared NOT NULL in AssicuraSchema.
                        risultato.Add(New Postazione() With {
                            .NomePc = reader.GetString(0),
                            .Nome = reader.GetString(1),
                            .PercorsoUncCondiviso = reader.GetString(2),
                            .DataModifica = reader.GetDateTime(3)
                        })
                    Loop
                End Using
            End Using
        End Using

        ' The list is filled completely before being returned. The connection has already been
        ' closed by the Using blocks, so the caller holds no open database resources.
        Return risultato

    End Function



End Module
