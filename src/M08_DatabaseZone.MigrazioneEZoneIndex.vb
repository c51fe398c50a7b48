' Evolves the zone_index table schema in place and writes zone rows into it.
' MigraSchemaPercorsoRelativo checks INFORMATION_SCHEMA before each DDL step, so once a step has
' applied, running it again skips that step. It adds and backfills percorso_relativo, rebuilds
' uniq_zona over (nome_utente, commessa, percorso_relativo), adds sotto_cartelle derived from the
' path, and indexes both columns. UpsertZona depends on that key, because its ON DUPLICATE KEY
' UPDATE matches rows only through the columns the unique key covers, so the migration should run
' first on an older table. Both methods use the connection passed in and never open or close it.
Option Strict Off
Option Explicit On

Imports MySqlConnector

Partial Public Module M08_DatabaseZone

    ' ═══════════════════════════════════════════════════════════════════════════
    ' MIGRAZIONE SCHEMA E SCRITTURA ZONE_INDEX
    ' ═══════════════════════════════════════════════════════════════════════════

    Private Async Function MigraSchemaPercorsoRelativo(ByVal connessione As MySqlConnection) As Task

        ' 1) Se percorso_relativo non esiste, lo creiamo e lo valorizziamo per le righe esistenti.
        Dim esisteColPr As Boolean = False
        Using cmdCheck As MySqlCommand = connessione.CreateCommand()
            cmdCheck.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = DATABASE() " & _
                                    "  AND TABLE_NAME = 'zone_index' " & _
                                    "  AND COLUMN_NAME = 'percorso_relativo'"
            Dim risultato As Object = Await cmdCheck.ExecuteScalarAsync()
            ' Any count above zero means the column already exists in the current database,
            ' because the query is scoped with DATABASE().
            esisteColPr = (Convert.ToInt64(risultato) > 0)
        End Using

        If Not esisteColPr Then
            Using cmdAdd As MySqlCommand = connessione.CreateCommand()
                ' NOT NULL DEFAULT '' gives every existing row an empty string, and that empty
                ' string is exactly what the backfill below selects with WHERE percorso_relativo =
                ' ''.
                cmdAdd.CommandText = "ALTER TABLE zone_index ADD COLUMN percorso_relativo VARCHAR(512) NOT NULL DEFAULT ''"
                Await cmdAdd.ExecuteNonQueryAsync()
            End Using

            ' Backfill degli esistenti: percorso_relativo = commessa/nome_zona.
            Using cmdFill As MySqlCommand = connessione.CreateCommand()
                ' For example, commessa 'C1' and nome_zona 'Z1' become 'C1/Z1'. This runs only in
                ' the same call that created the column, so rows written later are never rewritten
                ' here.
                cmdFill.CommandText = "UPDATE zone_index SET percorso_relativo = CONCAT(commessa, '/', nome_zona) WHERE percorso_relativo = ''"
                Await cmdFill.ExecuteNonQueryAsync()
            End Using
        End If

        ' 2) Se uniq_zona non include percorso_relativo, lo sostituiamo con
        '    (nome_utente, commessa, percorso_relativo) per supportare zone con lo stesso
        '    nome in sottocartelle diverse.
        Dim esisteUniq As Boolean = False
        Using cmdCheck As MySqlCommand = connessione.CreateCommand()
            ' STATISTICS holds one row per indexed column, so filtering on COLUMN_NAME checks
            ' whether uniq_zona already covers percorso_relativo, not merely whether an index with
            ' that name exists.
            cmdCheck.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.STATISTICS WHERE TABLE_SCHEMA = DATABASE() " & _
                                    "  AND TABLE_NAME = 'zone_index' " & _
                                    "  AND INDEX_NAME = 'uniq_zona' " & _
                                    "  AND COLUMN_NAME = 'percorso_relativo'"
            Dim risultato As Object = Await cmdCheck.ExecuteScalarAsync()
            esisteUniq = (Convert.ToInt64(risultato) > 0)
        End Using

        If Not esisteUniq Then
            ' L'indice precedente potrebbe non esistere: l'errore del DROP viene ignorato.
            Try
                Using cmdDrop As MySqlCommand = connessione.CreateCommand()
                    ' The old key has to be removed before the new one is added, because MySQL
                    ' rejects a second key with the same name.
                    cmdDrop.CommandText = "ALTER TABLE zone_index DROP INDEX uniq_zona"
                    Await cmdDrop.ExecuteNonQueryAsync()
                End Using
            Catch ex As Exception
            End Try

            Using cmdAdd As MySqlCommand = connessione.CreateCommand()
                ' If existing rows already share the same (nome_utente, commessa,
                ' percorso_relativo), this statement fails. Unlike the DROP above, that exception
                ' reaches the caller.
                cmdAdd.CommandText = "ALTER TABLE zone_index ADD UNIQUE KEY uniq_zona (nome_utente, commessa, percorso_relativo)"
                Await cmdAdd.ExecuteNonQueryAsync()
            End Using
        End If

        ' 3) Indici aggiuntivi: idx_percorso (DDL).
        Dim esisteIdxPercorso As Boolean = False
        Using cmdCheck As MySqlCommand = connessione.CreateCommand()
            cmdCheck.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.STATISTICS WHERE TABLE_SCHEMA = DATABASE() " & _
                                    "  AND TABLE_NAME = 'zone_index' " & _
                                    "  AND INDEX_NAME = 'idx_percorso'"
            Dim risultato As Object = Await cmdCheck.ExecuteScalarAsync()
            ' Only the index name is checked here, not its columns, so an index named idx_percorso
            ' on other columns would also count as present.
            esisteIdxPercorso = (Convert.ToInt64(risultato) > 0)
        End Using

        If Not esisteIdxPercorso Then
            Using cmdAdd As MySqlCommand = connessione.CreateCommand()
                cmdAdd.CommandText = "ALTER TABLE zone_index ADD KEY idx_percorso (percorso_relativo)"
                Await cmdAdd.ExecuteNonQueryAsync()
            End Using
        End If

        ' 4) Colonna sotto_cartelle (DDL) e backfill.
        Dim esisteColSottoC As Boolean = False
        Using cmdCheck As MySqlCommand = connessione.CreateCommand()
            cmdCheck.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = DATABASE() " & _
                                    "  AND TABLE_NAME = 'zone_index' " & _
                                    "  AND COLUMN_NAME = 'sotto_cartelle'"
            Dim risultato As Object = Await cmdCheck.ExecuteScalarAsync()
            esisteColSottoC = (Convert.ToInt64(risultato) > 0)
        End Using

        If Not esisteColSottoC Then
            Using cmdAdd As MySqlCommand = connessione.CreateCommand()
                ' AFTER percorso_relativo depends on step 1 having run earlier in this method, so
                ' moving this step before step 1 would break on a table that lacks that column.
                cmdAdd.CommandText = "ALTER TABLE zone_index ADD COLUMN sotto_cartelle VARCHAR(512) NOT NULL DEFAULT '' AFTER percorso_relativo"
                Await cmdAdd.ExecuteNonQueryAsync()
            End Using

            ' Backfill: derivazione automatica dalla struttura attuale.
            ' Il numero di separatori '/' in percorso_relativo determina dove splittare.
            ' - "commessa/zona": sotto_cartelle = '' (commessa diretta)
            ' - "commessa/SOTTO/zona": sotto_cartelle = "SOTTO"
            ' - "commessa/S1/S2/.../zona": sotto_cartelle = "S1/S2/..." intero
            Using cmdFill As MySqlCommand = connessione.CreateCommand()
                ' The slash count n is the length difference after removing '/'. With n <= 1 the
                ' zone sits directly under the commessa. Otherwise, the text after the first '/'
                ' keeps its first n-1 segments, which drops the trailing zone name. Example:
                ' 'C1/A/B/Z1' has n=3, the remainder is 'A/B/Z1', and SUBSTRING_INDEX(...,'/',2)
                ' gives 'A/B'. The statement has no WHERE, so every row is recomputed, but only
                ' when the column was just created.
                cmdFill.CommandText = "UPDATE zone_index SET sotto_cartelle = CASE " & vbCrLf & _
                                      "  WHEN (CHAR_LENGTH(percorso_relativo) - CHAR_LENGTH(REPLACE(percorso_relativo, '/', ''))) <= 1 THEN ''" & vbCrLf & _
                                      "  ELSE SUBSTRING_INDEX(" & vbCrLf & _
                                      "         SUBSTRING(percorso_relativo, LOCATE('/', percorso_relativo) + 1)," & vbCrLf & _
                                      "         '/'," & vbCrLf & _
                                      "         (CHAR_LENGTH(percorso_relativo) - CHAR_LENGTH(REPLACE(percorso_relativo, '/', ''))) - 1" & vbCrLf & _
                                      "       )" & vbCrLf & _
                                      "END"
                Await cmdFill.ExecuteNonQueryAsync()
            End Using
        End If

        ' 5) Indice idx_sotto_cartelle (DDL).
        Dim esisteIdxSottoC As Boolean = False
        Using cmdCheck As MySqlCommand = connessione.CreateCommand()
            cmdCheck.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.STATISTICS WHERE TABLE_SCHEMA = DATABASE() " & _
                                    "  AND TABLE_NAME = 'zone_index' " & _
                                    "  AND INDEX_NAME = 'idx_sotto_cartelle'"
            Dim risultato As Object = Await cmdCheck.ExecuteScalarAsync()
            esisteIdxSottoC = (Convert.ToInt64(risultato) > 0)
        End Using

        If Not esisteIdxSottoC Then
            Using cmdAdd As MySqlCommand = connessione.CreateCommand()
                ' Like the other steps, this is checked by index name alone. It must follow step
                ' 4, because the column has to exist first.
                cmdAdd.CommandText = "ALTER TABLE zone_index ADD KEY idx_sotto_cartelle (sotto_cartelle)"
                Await cmdAdd.ExecuteNonQueryAsync()
            End Using
        End If

    End Function

    ''' <summary>
    ''' Inserisce o aggiorna una zona nella zone_index globale.
    ''' Identificazione tramite vincolo UNIQUE KEY uniq_zona (nome_utente, commessa, percorso_relativo):
    ''' due zone con lo stesso nome_zona in sottocartelle diverse della stessa commessa hanno
    ''' percorso_relativo diverso e possono coesistere.
    ''' I campi scritti in UPDATE sono percorso_unc, sotto_cartelle, nome_zona, ultima_modifica,
    ''' dimensione_byte e ultimo_aggiornamento.
    ''' </summary>
    Public Async Function UpsertZona(ByVal connessione As MySqlConnection, ByVal zona As ZonaIndicizzata) As Task
        ' Only constant text is concatenated into the SQL. Every value travels as a parameter, and
        ' the vbCrLf pieces are only there for layout.
        Dim sql As String = ""

        sql += $"INSERT INTO zone_index{vbCrLf}"
        sql += $"    (nome_utente, percorso_unc, commessa, percorso_relativo, sotto_cartelle, nome_zona,{vbCrLf}"
        sql += $"     ultima_modifica, dimensione_byte, ultimo_aggiornamento){vbCrLf}"
        sql += $"VALUES{vbCrLf}"
        sql += $"    (@nome_utente, @percorso_unc, @commessa, @percorso_relativo, @sotto_cartelle, @nome_zona,{vbCrLf}"
        sql += $"     @ultima_modifica, @dimensione_byte, @ultimo_aggiornamento){vbCrLf}"
        ' When a row conflicts on uniq_zona (or any other unique key), it is updated instead of
        ' inserted. nome_utente, commessa and percorso_relativo are left out of the update because
        ' they identify the row, and VALUES(col) refers to the value this statement tried to
        ' insert.
        sql += $"ON DUPLICATE KEY UPDATE{vbCrLf}"
        sql += $"    percorso_unc = VALUES(percorso_unc),{vbCrLf}"
        sql += $"    sotto_cartelle = VALUES(sotto_cartelle),{vbCrLf}"
        sql += $"    nome_zona = VALUES(nome_zona),{vbCrLf}"
        sql += $"    ultima_modifica = VALUES(ultima_modifica),{vbCrLf}"
        sql += $"    dimensione_byte = VALUES(dimensione_byte),{vbCrLf}"
        sql += "    ultimo_aggiornamento = VALUES(ultimo_aggiornamento)"

        Using cmd As MySqlCommand = connessione.CreateCommand()
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@nome_utente", zona.NomeUtente)
            cmd.Parameters.AddWithValue("@percorso_unc", zona.PercorsoUnc)
            cmd.Parameters.AddWithValue("@commessa", zona.Commessa)
            cmd.Parameters.AddWithValue("@percorso_relativo", zona.PercorsoRelativo)
            ' A Nothing SottoCartelle is stored as '' to satisfy the column's NOT NULL DEFAULT ''
            ' definition.
            cmd.Parameters.AddWithValue("@sotto_cartelle", If(zona.SottoCartelle, ""))
            cmd.Parameters.AddWithValue("@nome_zona", zona.NomeZona)
            ' Date.MinValue is treated as "no modification date" and written as NULL. Because
            ' DBNull and Date share no type, If yields an Object here, holding either DBNull.Value
            ' or the boxed date.
            cmd.Parameters.AddWithValue("@ultima_modifica", If(zona.UltimaModifica = Date.MinValue, DBNull.Value, zona.UltimaModifica))
            cmd.Parameters.AddWithValue("@dimensione_byte", zona.DimensioneByte)
            cmd.Parameters.AddWithValue("@ultimo_aggiornamento", zona.UltimoAggiornamento)

            ' The affected-row count is discarded, so the caller cannot tell whether the statement
            ' inserted a row, updated one, or changed nothing.
            Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

End Module
