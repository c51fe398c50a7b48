' Persists data for the module in MySQL through one short-lived connection per call, opened from
' CostruisciConnectionString. It saves per-PC configuration keys, reads and upserts the
' recurring-backup state of each zone, and empties the log tables. LeggiBackupRicorrenteUtente and
' UpsertBackupRicorrente mirror each other: absent dates become DateTime.MinValue on read, and
' MinValue goes back to NULL on write, so a record can be read, changed and written back without
' losing its empty dates.
Imports MySqlConnector

Partial Public Module M08_DatabaseZone

    ' ============================================================
    ' METODI PER CONFIGURAZIONE — PC-specifica
    ' ============================================================

    ''' <summary>Salva un gruppo di chiavi di configurazione per un PC specifico (upsert).</summary>
    Public Async Function SalvaTuttaConfigurazione(nomePc As String,
                                                    coppie As Dictionary(Of String, String)) As Task
        ' A single connection serves every pair in the dictionary; an empty dictionary opens it
        ' and writes nothing.
        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            For Each coppia In coppie
                ' Each pair runs as its own statement with no enclosing transaction, so if one
                ' insert throws, the pairs already written stay saved.
                Using cmd As MySqlCommand = conn.CreateCommand()
                    ' On a duplicate key, only valore and data_modifica are overwritten; nome_pc
                    ' and chiave keep the row's identity.
                    cmd.CommandText = "INSERT INTO configurazione_app " &
                                      "(nome_pc, chiave, valore, data_modifica) " &
                                      "VALUES (@pc, @chiave, @valore, @data) " &
                                      "ON DUPLICATE KEY UPDATE valore = VALUES(valore), " &
                                      "data_modifica = VALUES(data_modifica)"
                    cmd.Parameters.AddWithValue("@pc", nomePc)
                    cmd.Parameters.AddWithValue("@chiave", coppia.Key)
                    ' A Nothing value is stored as SQL NULL rather than failing parameter binding.
                    cmd.Parameters.AddWithValue("@valore", If(coppia.Value, DBNull.Value))
                    ' The timestamp uses local time and is taken per pair, so keys saved in one
                    ' call can differ slightly in data_modifica.
                    cmd.Parameters.AddWithValue("@data", DateTime.Now)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            Next
        End Using
    End Function

    ' ============================================================
    ' METODI PER BACKUP_RICORRENTE_ZONE
    ' ============================================================

    ''' <summary>Recupera tutte le zone con backup ricorrente per un PC.</summary>
    Public Async Function LeggiBackupRicorrenteUtente(nomePc As String) _
        As Task(Of List(Of BackupRicorrenteZona))

        Dim risultati As New List(Of BackupRicorrenteZona)
        Dim sql As String = ""
        ' Column order here fixes the ordinals 0 to 10 used by the reader below; reordering the
        ' SELECT without changing those indexes maps values to the wrong properties.
        sql &= $"SELECT nome_pc, commessa, percorso_relativo, nome_zona,{vbCrLf}"
        sql &= $"       workzone_ultima_mod, workzone_data_backup, ultimo_backup_riuscito,{vbCrLf}"
        sql &= $"       ultimo_tentativo, tentativi_falliti, ultimo_messaggio, archivio_destinazione{vbCrLf}"
        sql &= $"FROM backup_ricorrente_zone{vbCrLf}"
        sql &= $"WHERE nome_pc = @nome_pc{vbCrLf}"
        sql &= "ORDER BY commessa, percorso_relativo"

        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd As MySqlCommand = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@nome_pc", nomePc)
                ' The results are ordered by commessa and then percorso_relativo, so callers get a
                ' stable grouping by commessa.
                Using reader As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        risultati.Add(New BackupRicorrenteZona With {
                            .NomePc = reader.GetString(0),
                            .Commessa = reader.GetString(1),
                            .PercorsoRelativo = reader.GetString(2),
                            .NomeZona = reader.GetString(3),
                            .WorkzoneUltimaMod = If(reader.IsDBNull(4), DateTime.MinValue, reader.GetDateTime(4)),
                            .WorkzoneDataBackup = If(reader.IsDBNull(5), DateTime.MinValue, reader.GetDateTime(5)),
                            .UltimoBackupRiuscito = If(reader.IsDBNull(6), DateTime.MinValue, reader.GetDateTime(6)),
                            .UltimoTentativo = If(reader.IsDBNull(7), DateTime.MinValue, reader.GetDateTime(7)),
                            .TentativiFalliti = reader.GetInt32(8),
                            .UltimoMessaggio = If(reader.IsDBNull(9), "", reader.GetString(9)),
                            .ArchivioDestinazione = If(reader.IsDBNull(10), "", reader.GetString(10))
                        })
                    End While
                End Using
            End Using
        End Using

        Return risultati
    End Function

    ''' <summary>Inserisce o aggiorna una zona in backup_ricorrente_zone (upsert).</summary>
    Public Async Function UpsertBackupRicorrente(r As BackupRicorrenteZona) As Task
        Dim sql As String = ""
        ' The three key-like columns nome_pc, commessa and percorso_relativo are absent from the
        ' UPDATE list, so an existing row keeps them and every other column is replaced with the
        ' values passed in.
        sql &= $"INSERT INTO backup_ricorrente_zone{vbCrLf}"
        sql &= $"    (nome_pc, commessa, percorso_relativo, nome_zona,{vbCrLf}"
        sql &= $"     workzone_ultima_mod, workzone_data_backup, ultimo_backup_riuscito,{vbCrLf}"
        sql &= $"     ultimo_tentativo, tentativi_falliti, ultimo_messaggio, archivio_destinazione){vbCrLf}"
        sql &= $"VALUES{vbCrLf}"
        sql &= $"    (@pc, @commessa, @perc, @zona,{vbCrLf}"
        sql &= $"     @workmod, @workbk, @okbk,{vbCrLf}"
        sql &= $"     @tent, @fall, @msg, @arch){vbCrLf}"
        sql &= $"ON DUPLICATE KEY UPDATE{vbCrLf}"
        sql &= $"    nome_zona = VALUES(nome_zona),{vbCrLf}"
        sql &= $"    workzone_ultima_mod = VALUES(workzone_ultima_mod),{vbCrLf}"
        sql &= $"    workzone_data_backup = VALUES(workzone_data_backup),{vbCrLf}"
        sql &= $"    ultimo_backup_riuscito = VALUES(ultimo_backup_riuscito),{vbCrLf}"
        sql &= $"    ultimo_tentativo = VALUES(ultimo_tentativo),{vbCrLf}"
        sql &= $"    tentativi_falliti = VALUES(tentativi_falliti),{vbCrLf}"
        sql &= $"    ultimo_messaggio = VALUES(ultimo_messaggio),{vbCrLf}"
        sql &= "    archivio_destinazione = VALUES(archivio_destinazione)"

        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd As MySqlCommand = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@pc", r.NomePc)
                cmd.Parameters.AddWithValue("@commessa", r.Commessa)
                cmd.Parameters.AddWithValue("@perc", r.PercorsoRelativo)
                cmd.Parameters.AddWithValue("@zona", r.NomeZona)
                ' For example, a WorkzoneUltimaMod of DateTime.MinValue is written as NULL. Any
                ' real date is written unchanged.
                cmd.Parameters.AddWithValue("@workmod",
                    If(r.WorkzoneUltimaMod = DateTime.MinValue, DBNull.Value, r.WorkzoneUltimaMod))
                cmd.Parameters.AddWithValue("@workbk",
                    If(r.WorkzoneDataBackup = DateTime.MinValue, DBNull.Value, r.WorkzoneDataBackup))
                cmd.Parameters.AddWithValue("@okbk",
                    If(r.UltimoBackupRiuscito = DateTime.MinValue, DBNull.Value, r.UltimoBackupRiuscito))
                cmd.Parameters.AddWithValue("@tent",
                    If(r.UltimoTentativo = DateTime.MinValue, DBNull.Value, r.UltimoTentativo))
                ' The failure count is written as given; nothing here increments or resets it.
                cmd.Parameters.AddWithValue("@fall", r.TentativiFalliti)
                ' Only Nothing becomes NULL; an empty string from a prior read is stored as an
                ' empty string.
                cmd.Parameters.AddWithValue("@msg", If(r.UltimoMessaggio, DBNull.Value))
                cmd.Parameters.AddWithValue("@arch", If(r.ArchivioDestinazione, DBNull.Value))
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ' ============================================================
    ' METODI PER LOG — CANCELLAZIONE
    ' ============================================================

    ''' <summary>Cancella TUTTI i record dalle tabelle di log e restituisce il numero di righe cancellate.</summary>
    Public Async Function CancellaTuttiLog() As Task(Of Long)
        ' Long holds the sum of the Integer row counts returned by the four deletes.
        Dim totaleCancellato As Long = 0

        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            ' The tables are emptied one at a time with no transaction, so an error on a later
            ' table leaves the earlier ones already cleared.
            For Each tabella As String In {"log_backup", "log_spostamento",
                                           "log_scansione", "log_configurazione"}
                Using cmd As MySqlCommand = conn.CreateCommand()
                    ' The table name comes only from the fixed array above, and identifiers cannot
                    ' be bound as parameters, hence the concatenation.
                    cmd.CommandText = "DELETE FROM " & tabella
                    ' Each delete adds its affected row count; for example, 10, 0, 5 and 2 rows
                    ' give 17, and an empty table adds 0.
                    totaleCancellato += Await cmd.ExecuteNonQueryAsync()
                End Using
            Next
        End Using
        Return totaleCancellato
    End Function

End Module
