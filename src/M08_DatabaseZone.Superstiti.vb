' Reads and maintains rows of the zone_superstiti table: it loads every row for one user, records
' a retry attempt on a single row, and deletes a single row. Each method opens its own connection
' from CostruisciConnectionString and disposes it, along with any command and reader, before
' returning. The Id values read by the loader are the keys the other two methods take.
Option Strict On
Option Explicit On
Option Infer Off

Imports MySqlConnector

Partial Public Module M08_DatabaseZone

    '==========================================================
    ' SUPERSTITI (lettura)
    '==========================================================

    ''' <summary>
    ''' Carica TUTTI i file superstiti di un utente, senza filtrare per
    ''' commessa. Il filtro per commessa è applicato lato form on-the-fly.
    ''' Apre/chiude la connessione e non lascia nulla di aperto al chiamante.
    ''' </summary>
    Public Async Function LeggiSuperstitiUtente(nomeUtente As String) As Task(Of List(Of FileSuperstite))

        Dim risultato As New List(Of FileSuperstite)

        Dim sql As String = ""
        sql &= $"SELECT id, nome_utente, commessa, nome_zona, percorso_assoluto,{vbCrLf}"
        sql &= $"       file_superstite, inserito_il, ultimo_tentativo, numero_tentativi{vbCrLf}"
        sql &= $"FROM zone_superstiti{vbCrLf}"
        sql &= $"WHERE nome_utente = @nome_utente{vbCrLf}"
        ' Oldest insertions come first, and ties are broken by commessa, zone and file name, so
        ' repeated loads give a stable order.
        sql &= "ORDER BY inserito_il, commessa, nome_zona, file_superstite"

        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd As MySqlCommand = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@nome_utente", nomeUtente)
                Using reader As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    Do While Await reader.ReadAsync()
                        ' Ordinals 0 to 8 follow the SELECT column order, so changing the column
                        ' list means renumbering these reads. A NULL ultimo_tentativo, meaning no
                        ' attempt is recorded, becomes Date.MinValue, and callers must test for
                        ' that value rather than for Nothing.
                        risultato.Add(New FileSuperstite() With {
                            .Id = reader.GetInt64(0),
                            .NomeUtente = reader.GetString(1),
                            .Commessa = reader.GetString(2),
                            .NomeZona = reader.GetString(3),
                            .PercorsoAssoluto = reader.GetString(4),
                            .FileSuperstiteRelativo = reader.GetString(5),
                            .InseritoIl = reader.GetDateTime(6),
                            .UltimoTentativo = If(reader.IsDBNull(7), Date.MinValue, reader.GetDateTime(7)),
                            .NumeroTentativi = reader.GetInt32(8)
                        })
                    Loop
                End Using
            End Using
        End Using

        ' When the user has no rows, this returns an empty list, not Nothing.
        Return risultato
    End Function

    ''' <summary>
    ''' Aggiorna <c>ultimo_tentativo = adesso</c> e incrementa
    ''' <c>numero_tentativi</c> per il file identificato da <paramref name="idSuperstite"/>.
    ''' </summary>
    Public Async Function AggiornaTentativoSuperstite(idSuperstite As Long) As Task

        Dim sql As String = ""
        sql &= $"UPDATE zone_superstiti{vbCrLf}"
        sql &= $"SET ultimo_tentativo = @adesso,{vbCrLf}"
        ' The increment is computed by the database from the stored value, so a stored count of 2
        ' becomes 3 even if the caller holds a stale copy.
        sql &= $"    numero_tentativi = numero_tentativi + 1{vbCrLf}"
        sql &= "WHERE id = @id"

        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd As MySqlCommand = conn.CreateCommand()
                cmd.CommandText = sql
                ' The timestamp comes from the client machine's local clock, not from the database
                ' server.
                cmd.Parameters.AddWithValue("@adesso", Date.Now)
                cmd.Parameters.AddWithValue("@id", idSuperstite)
                ' An id that matches no row updates nothing and raises no error.
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Elimina il record del superstite il cui esito è stato determinato
    ''' (copiato con successo, presente o assente).
    ''' </summary>
    Public Async Function RimuoviSuperstite(idSuperstite As Long) As Task
        Using conn As New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd As MySqlCommand = conn.CreateCommand()
                cmd.CommandText = "DELETE FROM zone_superstiti WHERE id = @id"
                cmd.Parameters.AddWithValue("@id", idSuperstite)
                ' Deleting an id that is already gone affects zero rows and completes without
                ' error.
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

End Module
