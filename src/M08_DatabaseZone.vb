Imports System.Collections.Generic
Imports MySqlConnector

Partial Public Module M08_DatabaseZone

    ' ------------------------------------------------------------------
    ' M08_DatabaseZone - Database relazionale per la gestione e la
    ' tracciabilita delle commesse/zone e delle postazioni.
    ' Qui: modello dati, connessione e controllo schema.
    ' Le operazioni sulle postazioni, sulle zone e i log sono negli altri file del modulo.
    ' ------------------------------------------------------------------

#Region "Modello dati"

    ' Una zona di lavoro trovata in rete. Non contiene l'intero file_builder
    ' (troppo lungo per MySQL) ma lo stato sintetico che serve per decidere
    ' se il backup ricorrente e' scaduto, oltre alla lista delle sotto cartelle
    ' (separata da punto e virgola - serve al backup ricorrente).
    Public Class ZonaIndicizzata
        Public Property NomeUtente As String
        Public Property PercorsoUnc As String
        Public Property Commessa As String
        Public Property PercorsoRelativo As String
        Public Property SottoCartelle As String
        Public Property NomeZona As String
        Public Property UltimaModifica As DateTime
        ''' <summary>
        ''' A Long, to match the bigint column dimensione_byte.
        ''' </summary>
        Public Property DimensioneByte As Long
        Public Property UltimoAggiornamento As DateTime
    End Class

    ' Stato di esecuzione del backup ricorrente per una zona dell'archivio.
    ' Lega la zona (commessa/percorso relativo/nome) a quanto tracciato dal
    ' backup ricorrente (M15): ultime modifiche e data di backup della workzone al
    ' momento dell'ultimo backup riuscito, esito dell'ultimo tentativo, archivio
    ' di destinazione. La chiave e' (nome_pc, commessa, percorso_relativo): ogni
    ' postazione ha il proprio stato.
    Public Class BackupRicorrenteZona
        Public Property NomePc As String
        Public Property Commessa As String
        Public Property PercorsoRelativo As String
        Public Property NomeZona As String
        Public Property WorkzoneUltimaMod As DateTime
        Public Property WorkzoneDataBackup As DateTime
        Public Property UltimoBackupRiuscito As DateTime
        Public Property UltimoTentativo As DateTime
        ''' <summary>
        ''' Counts failed attempts and is stored in the int column tentativi_falliti.
        ''' </summary>
        Public Property TentativiFalliti As Integer
        Public Property UltimoMessaggio As String
        Public Property ArchivioDestinazione As String
    End Class

    ' Postazione di lavoro (computer client) che usa l'applicazione.
    Public Class Postazione
        Public Property NomePc As String
        Public Property Nome As String
        Public Property PercorsoUncCondiviso As String
        Public Property DataModifica As DateTime
    End Class

    ' File temporaneo (file superstite) lasciato in una cartella di work queue.
    Public Class FileSuperstite
        Public Property Id As Long
        Public Property NomeUtente As String
        Public Property Commessa As String
        Public Property NomeZona As String
        Public Property PercorsoAssoluto As String
        Public Property FileSuperstiteRelativo As String
        Public Property InseritoIl As DateTime
        Public Property UltimoTentativo As DateTime
        Public Property NumeroTentativi As Integer
    End Class

    Public Class EsitoTestConnessione
        Public Property Successo As Boolean
        Public Property Messaggio As String
        Public Property VersioneServer As String
    End Class

    ''' <summary>
    ''' One difference between SchemaAtteso and the server. Tipo holds one of the three codes listed
    ''' on it. TipoAtteso and TipoTrovato are used only by the messages that need them.
    ''' </summary>
    Public Class DiscrepanzaSchema
        Public Property Tabella As String
        Public Property Colonna As String
        Public Property Tipo As String        ' tabella_mancante | colonna_mancante | tipo_diverso
        Public Property TipoAtteso As String
        Public Property TipoTrovato As String

        Public Function Descrizione() As String
            ' The codes are compared case-sensitively. Any other value is shown raw after the
            ' column name.
            Select Case Tipo
                Case "tabella_mancante"
                    Return $"{Tabella}: tabella mancante (verra' creata)"
                Case "colonna_mancante"
                    Return $"{Tabella}.{Colonna}: colonna mancante (attesa {TipoAtteso})"
                Case "tipo_diverso"
                    Return $"{Tabella}.{Colonna}: tipo errato (atteso {TipoAtteso}, trovato {TipoTrovato})"
                Case Else
                    Return $"{Tabella}.{Colonna}: {Tipo}"
            End Select
        End Function

        ' Problemi risolvibili ricreando la tabella (eliminando e ricreando).
        Public Function RichiedeRicreazioneTabella() As Boolean
            ' Only a wrong type leads to recreation. Missing tables and missing columns return
            ' False here even though they count as problems.
            Return Tipo = "tipo_diverso"
        End Function
    End Class

    Public Class RisultatoVerificaSchema
        ''' <summary>
        ''' Starts as an empty list, so an untouched result has no problems and never holds Nothing.
        ''' </summary>
        Public Property Discrepanze As New List(Of DiscrepanzaSchema)

        Public ReadOnly Property HaProblemi As Boolean
            Get
                ' True for any discrepancy, including ones that TabelleDaRicreare leaves out.
                Return Discrepanze.Count > 0
            End Get
        End Property

        ' Tabelle con tipi sbagliati: l'unico caso risolvibile ricreandole.
        ' (le colonne mancanti sulle tabelle non vanno ricreate)
        Public ReadOnly Property TabelleDaRicreare As List(Of String)
            Get
                ' Distinct ignores case, so a table with several wrong columns, or written as
                ' "log_backup" and "LOG_BACKUP", is listed once.
                Return (From d In Discrepanze
                        Where d.RichiedeRicreazioneTabella()
                        Select d.Tabella).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            End Get
        End Property
    End Class

    ' Riga delle tabelle di log (letta per la consultazione dalla Control Room).
    Public Class RigaLog
        Public Property DataEvento As DateTime
        Public Property NomePc As String
        Public Property UtenteWindows As String
        Public Property Tipo As String
        Public Property Esito As String
        Public Property Riferimento As String
        Public Property Messaggio As String
    End Class

#End Region

#Region "Connessione e controllo schema"

    ' Schema atteso usato dall'auto-check: per ogni tabella, il tipo atteso delle
    ' colonne principali (nomi in minuscolo, tipi come li restituisce MySQL).
    ' Formato tipo: "tipo" oppure "tipo(precisione, scala)", es. "decimal(18, 3)",
    ' "varchar(64)", "datetime", "bigint".
    Private ReadOnly SchemaAtteso As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase) From {
        {"zone_index", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"id", "bigint"}, {"nome_utente", "varchar(64)"}, {"percorso_unc", "varchar(512)"},
            {"commessa", "varchar(32)"}, {"percorso_relativo", "varchar(512)"},
            {"sotto_cartelle", "varchar(512)"},
            {"nome_zona", "varchar(255)"}, {"ultima_modifica", "datetime"},
            {"dimensione_byte", "bigint"}, {"ultimo_aggiornamento", "datetime"}}},
        {"zone_superstiti", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"id", "bigint"}, {"nome_utente", "varchar(64)"}, {"commessa", "varchar(32)"},
            {"nome_zona", "varchar(255)"}, {"percorso_assoluto", "varchar(512)"},
            {"file_superstite", "varchar(1024)"}, {"inserito_il", "datetime"},
            {"ultimo_tentativo", "datetime"}, {"numero_tentativi", "int"}}},
        {"postazioni", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"nome_pc", "varchar(64)"}, {"nome", "varchar(64)"},
            {"percorso_unc_condiviso", "varchar(512)"}, {"data_modifica", "datetime"}}},
        {"configurazione_app", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"nome_pc", "varchar(64)"}, {"chiave", "varchar(64)"}, {"valore", "text"},
            {"data_modifica", "datetime"}}},
        {"log_backup", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"id", "bigint"}, {"data_evento", "datetime"}, {"nome_pc", "varchar(64)"},
            {"utente_windows", "varchar(64)"}, {"commessa", "varchar(32)"},
            {"percorso_relativo", "varchar(512)"}, {"nome_zona", "varchar(255)"},
            {"esito", "varchar(16)"}, {"messaggio", "varchar(1024)"},
            {"archivio_destinazione", "varchar(512)"}, {"durata_ms", "bigint"}}},
        {"log_spostamento", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"id", "bigint"}, {"data_evento", "datetime"}, {"nome_pc", "varchar(64)"},
            {"utente_windows", "varchar(64)"}, {"commessa", "varchar(32)"},
            {"percorso_relativo", "varchar(512)"}, {"nome_zona", "varchar(255)"},
            {"proprietario_origine", "varchar(64)"}, {"proprietario_destinazione", "varchar(64)"},
            {"esito", "varchar(16)"}, {"messaggio", "varchar(1024)"},
            {"file_copiati", "int"}, {"file_superstiti", "int"}, {"durata_ms", "bigint"}}},
        {"log_scansione", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"id", "bigint"}, {"data_evento", "datetime"}, {"nome_pc", "varchar(64)"},
            {"utente_windows", "varchar(64)"}, {"tipo", "varchar(32)"},
            {"esito", "varchar(16)"}, {"messaggio", "varchar(1024)"},
            {"zone_trovate", "int"}, {"zone_rimosse", "int"}, {"durata_ms", "bigint"}}},
        {"log_configurazione", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"id", "bigint"}, {"data_evento", "datetime"}, {"nome_pc", "varchar(64)"},
            {"utente_windows", "varchar(64)"}, {"chiave_modificata", "varchar(64)"},
            {"valore_precedente", "text"}, {"valore_nuovo", "text"}}},
        {"backup_ricorrente_zone", New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"nome_pc", "varchar(64)"}, {"commessa", "varchar(32)"},
            {"percorso_relativo", "varchar(512)"}, {"nome_zona", "varchar(255)"},
            {"workzone_ultima_mod", "datetime"}, {"workzone_data_backup", "datetime"},
            {"ultimo_backup_riuscito", "datetime"}, {"ultimo_tentativo", "datetime"},
            {"tentativi_falliti", "int"}, {"ultimo_messaggio", "varchar(1024)"},
            {"archivio_destinazione", "varchar(512)"}}}
    }

    ''' <summary>
    ''' The password is decrypted at every call, and the returned string holds it in plain text.
    ''' </summary>
    Public Function CostruisciConnectionString() As String
        ' If the stored value cannot be decrypted, the failure comes from Decifra before any
        ' connection is attempted.
        Dim password = Decifra(MySqlPasswordCifrata)
        ' UseAffectedRows makes UPDATE report only rows whose values really changed, not rows
        ' matched, so rewriting a row with identical values returns 0. ConnectionTimeout caps
        ' opening at 8 seconds and DefaultCommandTimeout each command at 30. Pooling reuses
        ' connections only for an identical string.
        Dim builder As New MySqlConnectionStringBuilder With {
            .Server = MySqlHost,
            .Port = CUInt(MySqlPort),
            .Database = MySqlDatabase,
            .UserID = MySqlUtente,
            .Password = password,
            .ConnectionTimeout = 8,
            .DefaultCommandTimeout = 30,
            .Pooling = True,
            .UseAffectedRows = True,
            .CharacterSet = "utf8mb4"
        }
        Return builder.ConnectionString
    End Function

    ' Suggerimento pratico sugli errori MySQL piu' comuni (lato SERVER).
    ' Riconosce i messaggi tipici e, quando possibile, suggerisce l'istruzione
    ' SQL da eseguire per risolverli. Restituisce stringa vuota se non riconosce.
    Public Function SuggerimentoErroreMySql(messaggio As String) As String
        ' Nothing and empty give "", the same as an unrecognised message, so callers test for an
        ' empty hint either way.
        If String.IsNullOrEmpty(messaggio) Then Return ""
        ' Lowering once with the invariant culture makes every Contains below case-insensitive
        ' without depending on the machine's locale.
        Dim m = messaggio.ToLowerInvariant()

        ' 1) Errore tipico di mysql_native_password su MySQL 8.4+/9.x
        ' Anteprima: messaggio = Authentication... The server requested the plugin ''mysql_native_password'' that is not loaded
        If m.Contains("mysql_native_password") AndAlso m.Contains("not loaded") Then
            ' The SQL shown is text for the administrator to run as root. 'tua-password' must be
            ' replaced by hand, and the user name comes from the current setting.
            Return "Causa probabile: il server MySQL non ha il plugin 'mysql_native_password' caricato" & vbCrLf &
                   "(da MySQL 8.4 e' disattivato di default) ma l'utente '" & MySqlUtente & "' e' configurato" & vbCrLf &
                   "per usare quel plugin." & vbCrLf & vbCrLf &
                   "Due soluzioni (entrambe lato server, da eseguire come root):" & vbCrLf & vbCrLf &
                   "  1) RACCOMANDATA - cambia il metodo di autenticazione dell'utente:" & vbCrLf &
                   "       ALTER USER '" & MySqlUtente & "'@'%' IDENTIFIED WITH caching_sha2_password BY 'tua-password';" & vbCrLf &
                   "       FLUSH PRIVILEGES;" & vbCrLf & vbCrLf &
                   "  2) Riabilita il plugin nel file my.cnf / my.ini:" & vbCrLf &
                   "       [mysqld]" & vbCrLf &
                   "       mysql_native_password=ON" & vbCrLf &
                   "     poi riavvia il servizio MySQL."
        End If

        ' 2) Accesso negato (credenziali errate o utente senza privilegi)
        If m.Contains("access denied") Then
            Return "Causa probabile: credenziali errate o utente senza permessi sul database '" & MySqlDatabase & "'." & vbCrLf &
                   "Verifica utente/password e che l'utente abbia almeno SELECT/INSERT/UPDATE/DELETE" & vbCrLf &
                   "(e CREATE/ALTER/DROP se vuoi usare 'Inizializza DB')."
        End If

        ' 3) Database inesistente
        '    La crezione del database non verra' mai fatta dall'applicazione ma saranno gli admin sistemisti a farlo a mano.
        '    Qui, semplcemente, segnaliamo il problema.
        If m.Contains("unknown database") Then
            Return "Causa probabile: il database '" & MySqlDatabase & "' non esiste sul server." & vbCrLf &
                   "Crealo come root: CREATE DATABASE " & MySqlDatabase & " CHARACTER SET utf8mb4;"
        End If

        ' 4) Server non raggiungibile (host/porta errati o firewall)
        If m.Contains("unable to connect") OrElse m.Contains("can't connect") OrElse m.Contains("connection refused") Then
            Return "Causa probabile: il server MySQL non e' raggiungibile a " & MySqlHost & ":" & MySqlPort.ToString() & "." & vbCrLf &
                   "Verifica host/porta, firewall e che il servizio sia avviato."
        End If

        ' Niente di riconosciuto: nessun suggerimento.
        Return ""
    End Function

    ' Normalizza un tipo MySQL per il confronto: minuscolo, senza attributi
    ' (UNSIGNED, ZEROFILL) e senza precisione per i tipi a precisione nativa.
    Private Function NormalizzaTipoColonna(tipo As String) As String
        ' Nothing or empty gives "", which never equals any type in SchemaAtteso.
        If String.IsNullOrEmpty(tipo) Then Return ""
        ' Trimming first keeps stray spaces from breaking the StartsWith tests.
        Dim t = tipo.Trim().ToLowerInvariant()
        ' Attributes are removed before the precision check, so "int(10) unsigned zerofill"
        ' becomes "int(10)" and then "int".
        t = t.Replace(" unsigned", "").Replace(" zerofill", "").Trim()
        ' Only these integer types lose their display width. Order does not matter because the
        ' match needs the "(" right after the name, so "bigint(20)" never matches "int(".
        ' "varchar(64)" and "decimal(18,3)" keep their size.
        For Each base In {"bigint", "int", "mediumint", "smallint", "tinyint"}
            If t.StartsWith(base & "(") Then Return base
        Next
        Return t
    End Function

    ' Prepara un testo per una ricerca LIKE: se contiene gia' dei caratteri
    ' jolly lo lascia com'e', altrimenti lo racchiude fra due %.
    Private Function AggiungiJolly(testo As String) As String
        Dim t = testo.Trim()
        ' Any % or _ counts as a wildcard, so "ab_c" is used as it is and must match the whole
        ' value. testo must not be Nothing, because Trim would throw. An empty or blank text
        ' becomes "%%", which matches any non-null value.
        If t.Contains("%") OrElse t.Contains("_") Then Return t
        Return "%" & t & "%"
    End Function

#End Region

End Module
