' Writes configuration-change entries to an audit table and reads back, prunes and loads log and
' configuration data from MySQL. Each method opens and disposes its own connection from
' CostruisciConnectionString, so calls share no connection state and need no set order. The
' unified reader builds one UNION ALL query over up to four log tables, each mapped to the same
' seven columns, binds the date bounds as parameters, and applies the text filter in memory after
' reading. Pruning deletes from the same four tables in turn on one connection and adds up the
' rows removed.
Imports MySqlConnector

Partial Public Module M08_DatabaseZone

    ' Inserisce una riga in log_configurazione
    Public Async Function InserisciLogConfigurazione(chiaveModificata As String, valorePrecedente As String, valoreNuovo As String) As Task
        ' Any failure opening the connection or inserting is caught and discarded, so callers
        ' never get an exception from this method.
        Try
            Using conn As New MySqlConnection(CostruisciConnectionString())
                Await conn.OpenAsync()
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = "INSERT INTO log_configurazione (data_evento, nome_pc, utente_windows, chiave_modificata, valore_precedente, valore_nuovo) " &
                                      "VALUES (@data, @pc, @utente, @chiave, @prec, @nuovo)"
                    ' The timestamp, machine name and user all come from the machine running this
                    ' code, not from the database server.
                    cmd.Parameters.AddWithValue("@data", DateTime.Now)
                    cmd.Parameters.AddWithValue("@pc", Environment.MachineName)
                    cmd.Parameters.AddWithValue("@utente", Environment.UserName)
                    ' A Nothing argument is stored as NULL.
                    cmd.Parameters.AddWithValue("@chiave", If(chiaveModificata, DBNull.Value))
                    cmd.Parameters.AddWithValue("@prec", If(valorePrecedente, DBNull.Value))
                    cmd.Parameters.AddWithValue("@nuovo", If(valoreNuovo, DBNull.Value))
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End Using
        Catch
            ' Log non bloccanti: eventuali errori ignorati
        End Try
    End Function

    ' Lettura dei log dalle 4 tabelle con filtri. Restituisce lista unificata in memoria.
    ' Le tabelle vengono unite con UNION ALL e ordinate per data decrescente.
    Public Async Function LeggiLogUnificato(filtroTipo As String, dal As Date, al As Date, filtroContiene As String, limite As Integer) As Task(Of List(Of RigaLog))
        Dim risultato As New List(Of RigaLog)()
        ' Each entry is one SELECT that projects seven columns in the same order, because UNION
        ' ALL matches columns by position and the reader below reads them by index 0 to 6.
        Dim tabelleDaLeggere As New List(Of String)()
        ' Determina quali tabelle leggere in base al filtro tipo
        If filtroTipo = "" OrElse filtroTipo = "backup" Then
            ' An empty filtroTipo selects all four tables, and an unrecognised value selects none.
            ' The aliases given here name the union's columns, so later SELECTs omit them.
            ' Riferimento joins commessa and path, so commessa "C12" with a NULL path gives
            ' "C12/".
            tabelleDaLeggere.Add("SELECT data_evento, nome_pc, utente_windows, 'backup' AS tipo, esito, " &
                                 "CONCAT(IFNULL(commessa,''), '/', IFNULL(percorso_relativo,'')) AS riferimento, " &
                                 "messaggio FROM log_backup WHERE data_evento BETWEEN @dal AND @al")
        End If
        If filtroTipo = "" OrElse filtroTipo = "spostamento" Then
            tabelleDaLeggere.Add("SELECT data_evento, nome_pc, utente_windows, 'spostamento', esito, " &
                                 "CONCAT(IFNULL(commessa,''), '/', IFNULL(percorso_relativo,'')), " &
                                 "messaggio FROM log_spostamento WHERE data_evento BETWEEN @dal AND @al")
        End If
        If filtroTipo = "" OrElse filtroTipo = "scansione" Then
            ' Scan rows keep their own tipo column and always have an empty riferimento.
            tabelleDaLeggere.Add("SELECT data_evento, nome_pc, utente_windows, tipo, esito, " &
                                 "'' AS riferimento, messaggio FROM log_scansione WHERE data_evento BETWEEN @dal AND @al")
        End If
        If filtroTipo = "" OrElse filtroTipo = "configurazione" Then
            ' Configuration rows always report esito 'ok'. The message is built from both values,
            ' so previous 5 and new 10 give "da: 5 -> 10", and a NULL side becomes empty.
            tabelleDaLeggere.Add("SELECT data_evento, nome_pc, utente_windows, 'configurazione', 'ok', " &
                                 "IFNULL(chiave_modificata, ''), " &
                                 "CONCAT('da: ', IFNULL(valore_precedente,''), ' -> ', IFNULL(valore_nuovo,'')) " &
                                 "FROM log_configurazione WHERE data_evento BETWEEN @dal AND @al")
        End If

        ' This is reached only when filtroTipo matched none of the four names.
        If tabelleDaLeggere.Count = 0 Then Return risultato

        Dim sqlUnion As String = String.Join(" UNION ALL ", tabelleDaLeggere)
        ' ORDER BY and LIMIT apply to the whole union, so limite 100 returns the 100 newest rows
        ' across all chosen tables.
        Dim ordinamento As String = " ORDER BY data_evento DESC"
        ' A limite of zero or less adds no LIMIT clause.
        Dim limiteSql As String = If(limite > 0, " LIMIT " & limite.ToString(), "")
        Dim sql As String = sqlUnion & ordinamento & limiteSql

        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                ' BETWEEN includes both ends. If al is midnight of a day, later events on that day
                ' fall outside the range.
                cmd.Parameters.AddWithValue("@dal", dal)
                cmd.Parameters.AddWithValue("@al", al)

                Using reader As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        Dim r As New RigaLog() With {
                            .DataEvento = reader.GetDateTime(0),
                            .NomePc = reader.GetString(1),
                            .UtenteWindows = reader.GetString(2),
                            .Tipo = reader.GetString(3),
                            .Esito = reader.GetString(4),
                            .Riferimento = If(reader.IsDBNull(5), "", reader.GetString(5)),
                            .Messaggio = If(reader.IsDBNull(6), "", reader.GetString(6))
                        }
                        ' Filtro testo (case-insensitive, applicato client-side per semplicita')
                        If String.IsNullOrEmpty(filtroContiene) OrElse
                           r.Riferimento.IndexOf(filtroContiene, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                           r.Messaggio.IndexOf(filtroContiene, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            ' The text filter runs after LIMIT. With limite 100 and a filter,
                            ' fewer than 100 rows can come back even when older matching rows
                            ' exist.
                            risultato.Add(r)
                        End If
                    End While
                End Using
            End Using
        End Using
        Return risultato
    End Function

    ' Cancella le righe dai log piu' vecchi di "soglia". Restituisce il numero totale di righe rimosse.
    Public Async Function RimuoviLogPrimaDi(soglia As DateTime) As Task(Of Long)
        Dim totale As Long = 0
        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Dim tabelle = {"log_backup", "log_spostamento", "log_scansione", "log_configurazione"}
            ' Each table is deleted separately with no transaction. An error partway leaves the
            ' earlier tables pruned and throws before any total is returned.
            For Each tabella In tabelle
                Using cmd = conn.CreateCommand()
                    ' The table name comes only from the fixed array above, because a table name
                    ' cannot be passed as a parameter. The strict less-than keeps rows stamped
                    ' exactly at soglia.
                    cmd.CommandText = "DELETE FROM " & tabella & " WHERE data_evento < @soglia"
                    cmd.Parameters.AddWithValue("@soglia", soglia)
                    ' ExecuteNonQueryAsync returns the affected row count, which is summed across
                    ' the tables.
                    totale += Await cmd.ExecuteNonQueryAsync()
                End Using
            Next
        End Using
        Return totale
    End Function

    ' Legge TUTTE le chiavi di configurazione per un nome_pc e le restituisce come Dictionary.
    Public Async Function LeggiTuttaConfigurazione(nomePc As String) As Task(Of Dictionary(Of String, String))
        ' Keys compare case-insensitively, so "Porta" and "porta" share one entry and the row read
        ' last overwrites the other. The query has no ORDER BY, so which row wins is not fixed.
        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT chiave, valore FROM configurazione_app WHERE nome_pc = @nome_pc"
                cmd.Parameters.AddWithValue("@nome_pc", nomePc)
                Using reader As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        Dim k As String = reader.GetString(0)
                        ' A NULL valore becomes an empty string, so callers cannot tell NULL from
                        ' an empty value.
                        Dim v As String = If(reader.IsDBNull(1), "", reader.GetString(1))
                        dict(k) = v
                    End While
                End Using
            End Using
        End Using
        ' If no rows exist for nomePc, the dictionary comes back empty.
        Return dict
    End Function

End Module
