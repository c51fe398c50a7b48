' Reads, inserts-or-updates and deletes rows of the postazioni table keyed by nome_pc, and checks
' the live database schema against the SchemaAtteso map. Each function opens its own connection
' from CostruisciConnectionString and disposes it before returning, so the functions share no
' connection state and can be called in any order. The schema check first loads the table names of
' the current database, then queries the columns of each expected table that exists. It compares
' normalized column types and collects missing tables, missing columns and type mismatches into
' one RisultatoVerificaSchema.
Option Strict On
Option Explicit On

Imports MySqlConnector

Partial Public Module M08_DatabaseZone

    ' ============================================================
    ' GESTIONE POSTAZIONI - lettura, upsert, rimozione
    ' ============================================================

    Public Async Function LeggiPostazione(nomePc As String) As Task(Of Postazione)
        ' Columns are read by position below, so the order in this SELECT must match the indexes 0
        ' to 3 used by the getters.
        Const SQL_SELEZIONA As String =
            "SELECT nome_pc, nome, percorso_unc_condiviso, data_modifica" & vbCrLf &
            "FROM postazioni" & vbCrLf &
            "WHERE nome_pc = @nome_pc"

        Using conn = New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = SQL_SELEZIONA
                cmd.Parameters.AddWithValue("@nome_pc", nomePc)

                Using reader As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    ' Only the first matching row is turned into a Postazione; any further rows
                    ' are left unread.
                    If Await reader.ReadAsync() Then
                        ' The typed getters expect non-NULL values in all four columns.
                        Return New Postazione With {
                            .NomePc = reader.GetString(0),
                            .Nome = reader.GetString(1),
                            .PercorsoUncCondiviso = reader.GetString(2),
                            .DataModifica = reader.GetDateTime(3)
                        }
                    End If
                End Using
            End Using
        End Using

        ' Reached when no row has this nome_pc, so callers must handle Nothing.
        Return Nothing
    End Function

    Public Async Function UpsertPostazione(p As Postazione) As Task
        ' When the insert collides on a key, the other three columns are overwritten with the
        ' proposed values and nome_pc stays as it was. VALUES(col) refers to the value the INSERT
        ' would have written.
        Const SQL_UPSERT As String =
            "INSERT INTO postazioni (nome_pc, nome, percorso_unc_condiviso, data_modifica)" & vbCrLf &
            "VALUES (@nome_pc, @nome, @percorso, @data)" & vbCrLf &
            "ON DUPLICATE KEY UPDATE" & vbCrLf &
            "    nome = VALUES(nome)," & vbCrLf &
            "    percorso_unc_condiviso = VALUES(percorso_unc_condiviso)," & vbCrLf &
            "    data_modifica = VALUES(data_modifica)"

        Using conn = New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = SQL_UPSERT
                cmd.Parameters.AddWithValue("@nome_pc", p.NomePc)
                cmd.Parameters.AddWithValue("@nome", p.Nome)
                cmd.Parameters.AddWithValue("@percorso", p.PercorsoUncCondiviso)
                ' The timestamp comes from this machine's local clock at the time of the call;
                ' p.DataModifica is not used.
                cmd.Parameters.AddWithValue("@data", DateTime.Now)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    Public Async Function RimuoviPostazione(nomePc As String) As Task
        Using conn = New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()
            Using cmd = conn.CreateCommand()
                ' A nome_pc with no row deletes nothing and raises no error.
                cmd.CommandText = "DELETE FROM postazioni WHERE nome_pc = @nome_pc"
                cmd.Parameters.AddWithValue("@nome_pc", nomePc)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Legge le tabelle/colonne esistenti nel DB e le confronta con SchemaAtteso.
    ''' Ritorna la lista di discrepanze trovate.
    ''' </summary>
    Public Async Function VerificaSchemaTabelle() As Task(Of RisultatoVerificaSchema)
        Dim risultato As New RisultatoVerificaSchema()

        Using conn = New MySqlConnection(CostruisciConnectionString())
            Await conn.OpenAsync()

            ' --- Step 1: leggi elenco tabelle esistenti ---
            Dim tabelleEsistenti As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES " &
                                   "WHERE TABLE_SCHEMA = DATABASE()"
                Using reader As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        tabelleEsistenti.Add(reader.GetString(0))
                    End While
                End Using
            End Using

            ' --- Step 2: per ogni tabella attesa, leggi colonne e confronta ---
            For Each kvp In SchemaAtteso
                Dim nomeTab As String = kvp.Key
                Dim colonneAttese As Dictionary(Of String, String) = kvp.Value

                ' A missing table yields one tabella_mancante entry, and none of its expected
                ' columns are checked.
                If Not tabelleEsistenti.Contains(nomeTab) Then
                    risultato.Discrepanze.Add(New DiscrepanzaSchema With {
                        .Tabella = nomeTab,
                        .Colonna = "",
                        .Tipo = "tabella_mancante",
                        .TipoAtteso = "",
                        .TipoTrovato = ""
                    })
                    Continue For
                End If

                ' Leggi colonne esistenti di questa tabella
                Dim colonneEsistenti As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = "SELECT COLUMN_NAME, COLUMN_TYPE " &
                                       "FROM INFORMATION_SCHEMA.COLUMNS " &
                                       "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t"
                    cmd.Parameters.AddWithValue("@t", nomeTab)
                    Using reader As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            ' Assigning through the indexer keeps the last row if two names differ
                            ' only by case.
                            colonneEsistenti(reader.GetString(0)) = reader.GetString(1)
                        End While
                    End Using
                End Using

                ' Confronta
                For Each kvp2 In colonneAttese
                    Dim nomeCol As String = kvp2.Key
                    ' Both sides pass through NormalizzaTipoColonna, so differences it removes do
                    ' not count as mismatches. The discrepancy record still stores the raw
                    ' strings.
                    Dim tipoAtteso As String = NormalizzaTipoColonna(kvp2.Value)

                    If Not colonneEsistenti.ContainsKey(nomeCol) Then
                        risultato.Discrepanze.Add(New DiscrepanzaSchema With {
                            .Tabella = nomeTab,
                            .Colonna = nomeCol,
                            .Tipo = "colonna_mancante",
                            .TipoAtteso = kvp2.Value,
                            .TipoTrovato = ""
                        })
                    Else
                        ' The raw found type is kept for TipoTrovato, while the normalized form is
                        ' used only for the comparison.
                        Dim tipoTrovato As String = NormalizzaTipoColonna(colonneEsistenti(nomeCol))
                        If tipoTrovato <> tipoAtteso Then
                            risultato.Discrepanze.Add(New DiscrepanzaSchema With {
                                .Tabella = nomeTab,
                                .Colonna = nomeCol,
                                .Tipo = "tipo_diverso",
                                .TipoAtteso = kvp2.Value,
                                .TipoTrovato = colonneEsistenti(nomeCol)
                            })
                        End If
                    End If
                Next
            Next
        End Using

        ' An empty Discrepanze list means every expected table and column was found with a
        ' matching normalized type.
        Return risultato
    End Function

End Module
