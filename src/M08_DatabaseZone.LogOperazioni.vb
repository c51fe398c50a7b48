' Rebuilds a single known table and writes audit rows into three log tables (backup, move, scan).
' The rebuild drops the table on its own connection and then hands over to AssicuraSchema to
' create it again. Each log writer opens its own connection, stamps the row with the local time,
' machine name and Windows user, and inserts the caller's values as parameters. Null text
' arguments become SQL NULL. Any error is swallowed, so logging never interrupts the caller.
Imports MySqlConnector

Partial Public Module M08_DatabaseZone

    '======================================================================
    ' RICREAZIONE SINGOLA TABELLA
    '======================================================================
    Public Async Function RicreaTabella(nomeTabella As String) As Task

        ' The name must be a key of SchemaAtteso. An unknown name throws before any connection is
        ' opened, so nothing is dropped.
        If Not SchemaAtteso.ContainsKey(nomeTabella) Then
            Throw New ArgumentException("Tabella sconosciuta: " & nomeTabella)
        End If

        ' This connection is disposed before AssicuraSchema runs, so the drop has finished before
        ' the schema step starts.
        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd = conn.CreateCommand()
                ' The table name is concatenated because SQL identifiers cannot be bound as
                ' parameters. Only names that passed the SchemaAtteso check reach this line.
                cmd.CommandText = "DROP TABLE IF EXISTS " & nomeTabella
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
        ' CREATE: AssicuraSchema crea le tabelle mancanti, quindi anche quella appena eliminata.
        Await AssicuraSchema()
    End Function

    '======================================================================
    ' LOG BACKUP / SPOSTAMENTO / SCANSIONE
    '======================================================================

    Public Async Function InserisciLogBackup(commessa As String, percorsoRelativo As String,
                                             nomeZona As String, esito As String, messaggio As String,
                                             archivioDestinazione As String, durataMs As Long) As Task
        ' The empty Catch discards every failure, such as an unreachable server, a missing table
        ' or a rejected value. The returned task still completes normally, and the lost row is not
        ' reported anywhere.
        Try
            Using conn As New MySqlConnection(CostruisciConnectionString())
                Await conn.OpenAsync()
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = "INSERT INTO log_backup " &
                        "(data_evento, nome_pc, utente_windows, commessa, percorso_relativo, " &
                        "nome_zona, esito, messaggio, archivio_destinazione, durata_ms) " &
                        "VALUES (@data, @pc, @utente, @commessa, @perc, @zona, @esito, @msg, @arch, @durata)"
                    ' DateTime.Now records the machine's local time, not UTC, so rows written from
                    ' different time zones are not directly comparable.
                    cmd.Parameters.AddWithValue("@data", DateTime.Now)
                    cmd.Parameters.AddWithValue("@pc", Environment.MachineName)
                    cmd.Parameters.AddWithValue("@utente", Environment.UserName)
                    ' If(x, DBNull.Value) sends SQL NULL only when the argument is Nothing. An
                    ' empty string is stored as an empty string.
                    cmd.Parameters.AddWithValue("@commessa", If(commessa, DBNull.Value))
                    cmd.Parameters.AddWithValue("@perc", If(percorsoRelativo, DBNull.Value))
                    cmd.Parameters.AddWithValue("@zona", If(nomeZona, DBNull.Value))
                    ' esito is not null-mapped, unlike the optional text fields, and is passed
                    ' through exactly as given.
                    cmd.Parameters.AddWithValue("@esito", esito)
                    cmd.Parameters.AddWithValue("@msg", If(messaggio, DBNull.Value))
                    cmd.Parameters.AddWithValue("@arch", If(archivioDestinazione, DBNull.Value))
                    cmd.Parameters.AddWithValue("@durata", durataMs)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End Using
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Records a move between two owners, including how many files were copied and how many
    ''' remained (fileSuperstiti). It uses the same stamping, null mapping and silent-failure
    ''' pattern as InserisciLogBackup.
    ''' </summary>
    Public Async Function InserisciLogSpostamento(commessa As String, percorsoRelativo As String,
                                                  nomeZona As String, proprietarioOrigine As String,
                                                  proprietarioDestinazione As String, esito As String,
                                                  messaggio As String, fileCopiati As Integer,
                                                  fileSuperstiti As Integer, durataMs As Long) As Task
        Try
            Using conn As New MySqlConnection(CostruisciConnectionString())
                Await conn.OpenAsync()
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = "INSERT INTO log_spostamento " &
                        "(data_evento, nome_pc, utente_windows, commessa, percorso_relativo, nome_zona, " &
                        "proprietario_origine, proprietario_destinazione, esito, messaggio, " &
                        "file_copiati, file_superstiti, durata_ms) " &
                        "VALUES (@data, @pc, @utente, @commessa, @perc, @zona, @ori, @dest, @esito, @msg, @cop, @sup, @durata)"
                    cmd.Parameters.AddWithValue("@data", DateTime.Now)
                    cmd.Parameters.AddWithValue("@pc", Environment.MachineName)
                    cmd.Parameters.AddWithValue("@utente", Environment.UserName)
                    cmd.Parameters.AddWithValue("@commessa", If(commessa, DBNull.Value))
                    cmd.Parameters.AddWithValue("@perc", If(percorsoRelativo, DBNull.Value))
                    cmd.Parameters.AddWithValue("@zona", If(nomeZona, DBNull.Value))
                    ' Either owner may be Nothing and is then stored as NULL.
                    cmd.Parameters.AddWithValue("@ori", If(proprietarioOrigine, DBNull.Value))
                    cmd.Parameters.AddWithValue("@dest", If(proprietarioDestinazione, DBNull.Value))
                    cmd.Parameters.AddWithValue("@esito", esito)
                    cmd.Parameters.AddWithValue("@msg", If(messaggio, DBNull.Value))
                    ' The counts are stored as given with no range check, so zero or negative
                    ' values reach the table unchanged.
                    cmd.Parameters.AddWithValue("@cop", fileCopiati)
                    cmd.Parameters.AddWithValue("@sup", fileSuperstiti)
                    cmd.Parameters.AddWithValue("@durata", durataMs)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End Using
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Logs a scan run with no job, path or zone columns. Only the message is nullable here; tipo
    ''' and esito are passed through as given.
    ''' </summary>
    Public Async Function InserisciLogScansione(tipo As String, esito As String, messaggio As String,
                                                zoneTrovate As Integer, zoneRimosse As Integer,
                                                durataMs As Long) As Task
        Try
            Using conn As New MySqlConnection(CostruisciConnectionString())
                Await conn.OpenAsync()
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = "INSERT INTO log_scansione " &
                        "(data_evento, nome_pc, utente_windows, tipo, esito, messaggio, " &
                        "zone_trovate, zone_rimosse, durata_ms) " &
                        "VALUES (@data, @pc, @utente, @tipo, @esito, @msg, @tro, @rim, @durata)"
                    cmd.Parameters.AddWithValue("@data", DateTime.Now)
                    cmd.Parameters.AddWithValue("@pc", Environment.MachineName)
                    cmd.Parameters.AddWithValue("@utente", Environment.UserName)
                    cmd.Parameters.AddWithValue("@tipo", tipo)
                    cmd.Parameters.AddWithValue("@esito", esito)
                    cmd.Parameters.AddWithValue("@msg", If(messaggio, DBNull.Value))
                    ' zoneTrovate and zoneRimosse are stored unchecked. For example, a scan that
                    ' found 12 zones and removed 3 writes 12 and 3.
                    cmd.Parameters.AddWithValue("@tro", zoneTrovate)
                    cmd.Parameters.AddWithValue("@rim", zoneRimosse)
                    ' As in the other writers, the duration is whatever the caller measured in
                    ' milliseconds; nothing here times the operation.
                    cmd.Parameters.AddWithValue("@durata", durataMs)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End Using
        Catch
        End Try
    End Function


End Module
