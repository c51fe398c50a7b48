' Keeps the zone_index table of indexed zones in step with filesystem scans, reads it back, and
' records leftover files in zone_superstiti, all through parameterized MySqlConnector commands.
' LeggiZone opens and closes its own connection from CostruisciConnectionString, while the other
' three functions run on a connection the caller supplies and must already have opened. The
' ultimo_aggiornamento column ties the functions together: SpostaZonaInDB stamps it with the
' current time, and RimuoviZoneObsoleteUtente deletes a user's rows whose stamp is older than a
' given scan start. ultima_modifica is written as NULL when the value is DateTime.MinValue and
' read back as DateTime.MinValue, so both directions must keep that convention.
Partial Public Module M08_DatabaseZone

    ''' <summary>
    ''' Rimuove le zone indicizzate che non sono più presenti sul filesystem in questa scansione.
    ''' </summary>
    Public Async Function RimuoviZoneObsoleteUtente(connessione As MySqlConnector.MySqlConnection,
                                                     nomeUtente As String,
                                                     inizioScansione As DateTime) As Task(Of Integer)
        ' Any row of this user not restamped since the scan began counts as gone. For example,
        ' with a scan start of 10:00, a row stamped 09:30 is deleted and a row stamped 10:05 is
        ' kept.
        Dim sql As String = ""
        sql &= $"DELETE FROM zone_index{vbCrLf}"
        sql &= $"WHERE nome_utente = @nome_utente{vbCrLf}"
        ' The comparison is strict, so a row whose stamp equals inizioScansione exactly survives.
        sql &= "  AND ultimo_aggiornamento < @inizio_scansione"

        Using cmd = connessione.CreateCommand()
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@nome_utente", nomeUtente)
            cmd.Parameters.AddWithValue("@inizio_scansione", inizioScansione)
            ' Returns the number of rows the server reports as deleted; zero means every row of
            ' the user was touched during the scan.
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Legge le zone indicizzate (admin: tutte le commesse, utente: solo le sue).
    ''' Supporta filtri opzionali.
    ''' </summary>
    Public Async Function LeggiZone(filtroCommessaEsatto As String,
                                     filtroPercorsoIntermedio As String,
                                     filtroNomeZonaLike As String,
                                     soloProprietario As String,
                                     limite As Integer) As Task(Of List(Of ZonaIndicizzata))
        ' Builds the query text and its parameters from the same optional filters, runs it on a
        ' private connection, and maps each row to a ZonaIndicizzata in commessa then
        ' percorso_relativo order.
        Dim risultati As New List(Of ZonaIndicizzata)

        Dim sql As String = ""
        sql &= $"SELECT nome_utente, percorso_unc, commessa, percorso_relativo, sotto_cartelle, nome_zona,{vbCrLf}"
        sql &= $"       ultima_modifica, dimensione_byte, ultimo_aggiornamento{vbCrLf}"
        sql &= $"FROM zone_index{vbCrLf}"
        ' The always-true condition lets every optional filter below be appended uniformly with
        ' AND, whether or not an earlier one was added.
        sql &= "WHERE 1 = 1"

        ' Null, empty and whitespace-only filters are all treated as absent, so they neither
        ' narrow the query nor add a parameter.
        If Not String.IsNullOrWhiteSpace(filtroCommessaEsatto) Then
            sql &= vbCrLf & "  AND commessa = @commessa"
        End If
        If Not String.IsNullOrWhiteSpace(filtroPercorsoIntermedio) Then
            sql &= vbCrLf & "  AND sotto_cartelle LIKE @percorso_intermedio"
        End If
        If Not String.IsNullOrWhiteSpace(filtroNomeZonaLike) Then
            sql &= vbCrLf & "  AND nome_zona LIKE @nome_zona"
        End If
        If Not String.IsNullOrWhiteSpace(soloProprietario) Then
            sql &= vbCrLf & "  AND nome_utente = @proprietario"
        End If

        sql &= vbCrLf & "ORDER BY commessa, percorso_relativo"
        ' A limite of zero or below means no LIMIT clause; the value is an Integer, so
        ' interpolating it cannot inject text.
        If limite > 0 Then sql &= vbCrLf & $"LIMIT {limite}"

        Using connessione As New MySqlConnector.MySqlConnection(CostruisciConnectionString())
            Await connessione.OpenAsync()

            Using cmd = connessione.CreateCommand()
                cmd.CommandText = sql
                cmd.CommandTimeout = 30

                ' Each parameter is added under exactly the same test as its SQL clause above;
                ' changing one test without the other leaves a placeholder unbound or a parameter
                ' unused.
                If Not String.IsNullOrWhiteSpace(filtroCommessaEsatto) Then
                    cmd.Parameters.AddWithValue("@commessa", filtroCommessaEsatto.Trim())
                End If
                If Not String.IsNullOrWhiteSpace(filtroPercorsoIntermedio) Then
                    ' The LIKE patterns are passed through AggiungiJolly and are not trimmed here,
                    ' unlike the two exact-match values.
                    cmd.Parameters.AddWithValue("@percorso_intermedio", AggiungiJolly(filtroPercorsoIntermedio))
                End If
                If Not String.IsNullOrWhiteSpace(filtroNomeZonaLike) Then
                    cmd.Parameters.AddWithValue("@nome_zona", AggiungiJolly(filtroNomeZonaLike))
                End If
                If Not String.IsNullOrWhiteSpace(soloProprietario) Then
                    cmd.Parameters.AddWithValue("@proprietario", soloProprietario.Trim())
                End If

                Using reader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ' Column ordinals follow the SELECT list order, so reordering that list
                        ' requires renumbering these reads. A NULL ultima_modifica becomes
                        ' DateTime.MinValue; the other columns are read without a NULL check.
                        risultati.Add(New ZonaIndicizzata() With {
                            .NomeUtente = reader.GetString(0),
                            .PercorsoUnc = reader.GetString(1),
                            .Commessa = reader.GetString(2),
                            .PercorsoRelativo = reader.GetString(3),
                            .SottoCartelle = reader.GetString(4),
                            .NomeZona = reader.GetString(5),
                            .UltimaModifica = If(reader.IsDBNull(6), DateTime.MinValue, reader.GetDateTime(6)),
                            .DimensioneByte = reader.GetInt64(7),
                            .UltimoAggiornamento = reader.GetDateTime(8)
                        })
                    End While
                End Using
            End Using
        End Using

        Return risultati
    End Function

    ''' <summary>
    ''' Sposta una zona indicizzata: rimuove la voce del vecchio proprietario e inserisce quella del nuovo.
    ''' </summary>
    Public Async Function SpostaZonaInDB(connessione As MySqlConnector.MySqlConnection,
                                          commessa As String,
                                          percorsoRelativo As String,
                                          proprietarioOriginale As String,
                                          nuovoProprietario As String,
                                          nuovoPercorsoUnc As String,
                                          nuovaUltimaModifica As DateTime) As Task

        ' --- rimuove dall'altro proprietario (se già indicizzata) ---
        Dim sqlDel As String = ""
        ' First deletes any row the new owner already holds for the same commessa and relative
        ' path, then rewrites the old owner's row in place under the new owner, so that path ends
        ' with a single entry under the new owner.
        sqlDel &= $"DELETE FROM zone_index{vbCrLf}"
        sqlDel &= $"WHERE nome_utente = @nuovo{vbCrLf}"
        sqlDel &= $"  AND commessa = @commessa{vbCrLf}"
        sqlDel &= "  AND percorso_relativo = @percorso_relativo"

        Using cmd = connessione.CreateCommand()
            cmd.CommandText = sqlDel
            ' The @nuovo parameter filters on the destination owner, not the original one.
            cmd.Parameters.AddWithValue("@nuovo", nuovoProprietario)
            cmd.Parameters.AddWithValue("@commessa", commessa)
            cmd.Parameters.AddWithValue("@percorso_relativo", percorsoRelativo)
            Await cmd.ExecuteNonQueryAsync()
        End Using

        ' --- aggiorna la riga esistente, mettendola sotto il nuovo proprietario ---
        Dim sql As String = ""
        sql &= $"UPDATE zone_index{vbCrLf}"
        sql &= $"SET nome_utente = @nuovo,{vbCrLf}"
        sql &= $"    percorso_unc = @nuovo_unc,{vbCrLf}"
        sql &= $"    ultima_modifica = @ultima_modifica,{vbCrLf}"
        sql &= $"    ultimo_aggiornamento = @adesso{vbCrLf}"
        sql &= $"WHERE nome_utente = @vecchio{vbCrLf}"
        sql &= $"  AND commessa = @commessa{vbCrLf}"
        sql &= "  AND percorso_relativo = @percorso_relativo"

        Using cmd = connessione.CreateCommand()
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@nuovo", nuovoProprietario)
            cmd.Parameters.AddWithValue("@nuovo_unc", nuovoPercorsoUnc)
            ' DateTime.MinValue is stored as NULL, the inverse of the mapping in LeggiZone.
            cmd.Parameters.AddWithValue("@ultima_modifica",
                If(nuovaUltimaModifica = DateTime.MinValue, DBNull.Value, nuovaUltimaModifica))
            ' Stamping with the local clock makes the moved row survive a later
            ' RimuoviZoneObsoleteUtente call whose scan start precedes this moment.
            cmd.Parameters.AddWithValue("@adesso", DateTime.Now)
            cmd.Parameters.AddWithValue("@vecchio", proprietarioOriginale)
            cmd.Parameters.AddWithValue("@commessa", commessa)
            cmd.Parameters.AddWithValue("@percorso_relativo", percorsoRelativo)
            Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Inserisce una riga nella tabella zone_superstiti.
    ''' </summary>
    Public Async Function InserisciSuperstite(connessione As MySqlConnector.MySqlConnection,
                                               superstite As FileSuperstite) As Task

        ' Inserts one leftover-file record taken field by field from the FileSuperstite object.
        Dim sql As String = ""
        sql &= $"INSERT INTO zone_superstiti{vbCrLf}"
        sql &= $"    (nome_utente, commessa, nome_zona, percorso_assoluto,{vbCrLf}"
        sql &= $"     file_superstite, inserito_il, numero_tentativi){vbCrLf}"
        sql &= $"VALUES{vbCrLf}"
        sql &= $"    (@nome_utente, @commessa, @nome_zona, @percorso_assoluto,{vbCrLf}"
        ' numero_tentativi always starts at zero on insert; nothing in this code increments it.
        sql &= "     @file_superstite, @inserito_il, 0)"

        Using cmd = connessione.CreateCommand()
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@nome_utente", superstite.NomeUtente)
            cmd.Parameters.AddWithValue("@commessa", superstite.Commessa)
            cmd.Parameters.AddWithValue("@nome_zona", superstite.NomeZona)
            cmd.Parameters.AddWithValue("@percorso_assoluto", superstite.PercorsoAssoluto)
            cmd.Parameters.AddWithValue("@file_superstite", superstite.FileSuperstiteRelativo)
            ' The insertion time comes from the caller's object rather than the clock, unlike the
            ' stamp in SpostaZonaInDB.
            cmd.Parameters.AddWithValue("@inserito_il", superstite.InseritoIl)
            Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

End Module
