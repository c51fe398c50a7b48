' Checks each resource the program relies on: the projects folder, the temporary and destination
' folders, the 7-Zip executable, the log folder and the MySQL connection. Each check returns a
' state plus a message. EseguiVerificaCompleta runs the checks in a fixed order, with MySQL last
' and awaited, and stores every outcome in a RisultatoVerificaCompleta. Only StatoErrore counts
' against TuttoOk, so warnings such as a folder created during the check still leave the overall
' result true.
Imports MySqlConnector

Public Module M06_VerificaConfigurazione

    ''' <summary>
    ''' NonValutato is the zero value, so a result whose Stato was never set reads as not evaluated
    ''' and is shown as "?" in the summary.
    ''' </summary>
    Public Enum StatoVerifica
        NonValutato = 0
        StatoOk = 1
        StatoAvviso = 2
        StatoErrore = 3
    End Enum

    Public Class EsitoVerifica
        Public Property Stato As StatoVerifica
        Public Property Messaggio As String
    End Class

    Public Class RisultatoVerificaCompleta
        ''' <summary>
        ''' Each result starts as an empty EsitoVerifica rather than Nothing, so ComponiRiepilogo
        ''' can format an unfilled check without a null check; such a line reads "? - ".
        ''' </summary>
        Public Property CartellaProgetti As New EsitoVerifica
        Public Property CartellaTemporanea As New EsitoVerifica
        Public Property CartellaDestinazione As New EsitoVerifica
        Public Property Percorso7zip As New EsitoVerifica
        Public Property CartellaLog As New EsitoVerifica
        Public Property MySql As New EsitoVerifica
        Public Property TuttoOk As Boolean

        ''' <summary>
        ''' Lists the six checks in fixed order, with labels padded so the results line up in a
        ''' column; TuttoOk is not part of the text.
        ''' </summary>
        Public Function ComponiRiepilogo() As String
            Dim righe As New List(Of String)
            righe.Add($"Cartella progetti:            {DescrizioneEsito(CartellaProgetti)}")
            righe.Add($"Cartella temporanea:          {DescrizioneEsito(CartellaTemporanea)}")
            righe.Add($"Cartella destinazione:        {DescrizioneEsito(CartellaDestinazione)}")
            righe.Add($"7z.exe:                       {DescrizioneEsito(Percorso7zip)}")
            righe.Add($"Cartella log:                 {DescrizioneEsito(CartellaLog)}")
            righe.Add($"MySQL:                        {DescrizioneEsito(MySql)}")
            Return String.Join(Environment.NewLine, righe)
        End Function

        Private Function DescrizioneEsito(esito As EsitoVerifica) As String
            Dim simbolo As String
            Select Case esito.Stato
                Case StatoVerifica.StatoOk : simbolo = "OK"
                Case StatoVerifica.StatoAvviso : simbolo = "AVVISO"
                Case StatoVerifica.StatoErrore : simbolo = "ERRORE"
                Case Else : simbolo = "?"
            End Select
            Return $"{simbolo} - {esito.Messaggio}"
        End Function
    End Class

    ''' <summary>
    ''' A blank path is an error, and so is a missing folder when deveEsistere is True; a missing
    ''' folder that may be missing only gives StatoAvviso.
    ''' </summary>
    Public Function VerificaCartellaLettura(percorso As String, deveEsistere As Boolean) As EsitoVerifica
        If String.IsNullOrWhiteSpace(percorso) Then
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = "percorso vuoto"}
        End If

        If Not IO.Directory.Exists(percorso) Then
            If deveEsistere Then
                Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = "non esiste"}
            End If

            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoAvviso, .Messaggio = "non esiste (verra' creata)"}
        End If

        ' Reading at most one subdirectory is enough to trigger the permission check without
        ' walking the whole folder; ToList forces the lazy enumeration to run inside the Try.
        Try
            IO.Directory.EnumerateDirectories(percorso).Take(1).ToList()
        Catch ex As Exception
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = $"accesso negato: {ex.Message}"}
        End Try

        Return New EsitoVerifica With {.Stato = StatoVerifica.StatoOk, .Messaggio = "esistente e leggibile"}
    End Function

    ''' <summary>
    ''' Creates the folder if needed, then proves write access by writing a uniquely named file and
    ''' reading it back. A folder created by this call yields StatoAvviso even when writing
    ''' succeeds, so the result shows that the check changed the disk.
    ''' </summary>
    Public Function VerificaCartellaScrittura(percorso As String) As EsitoVerifica
        If String.IsNullOrWhiteSpace(percorso) Then
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = "percorso vuoto"}
        End If

        Dim creataOra As Boolean = False
        Try
            If Not IO.Directory.Exists(percorso) Then
                IO.Directory.CreateDirectory(percorso)
                creataOra = True
            End If
        Catch ex As Exception
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = $"non creabile: {ex.Message}"}
        End Try

        ' A GUID in the name keeps concurrent checks on the same folder from colliding with each
        ' other or with an existing file.
        Dim fileTest As String = IO.Path.Combine(percorso, $".gestorecommesse_test_{Guid.NewGuid():N}.tmp")
        Try
            IO.File.WriteAllText(fileTest, "verifica scrittura")
            Dim contenuto As String = IO.File.ReadAllText(fileTest)
            If contenuto <> "verifica scrittura" Then
                Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = "riscrittura/rilettura incoerente"}
            End If
        Catch ex As Exception
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = $"scrittura negata: {ex.Message}"}
        Finally
            Try
                If IO.File.Exists(fileTest) Then IO.File.Delete(fileTest)
            Catch
            End Try
        End Try

        If creataOra Then
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoAvviso, .Messaggio = "creata ora, scrittura OK"}
        End If

        Return New EsitoVerifica With {.Stato = StatoVerifica.StatoOk, .Messaggio = "scrittura OK"}
    End Function

    ''' <summary>
    ''' Checks Percorso7zip in three steps: not blank, an existing file, then a run through
    ''' VerificaEseguibile. Any exception from that run becomes StatoErrore instead of propagating.
    ''' </summary>
    Public Function VerificaEseguibile7zip() As EsitoVerifica
        If String.IsNullOrWhiteSpace(Percorso7zip) Then
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = "percorso vuoto"}
        End If

        If Not IO.File.Exists(Percorso7zip) Then
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = "file non trovato"}
        End If

        Try
            Dim esito = VerificaEseguibile()
            If esito.Successo Then
                Return New EsitoVerifica With {.Stato = StatoVerifica.StatoOk, .Messaggio = $"7z.exe risponde (exit {esito.CodiceUscita})"}
            End If
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = $"7z.exe ha restituito errore: {esito.Messaggio}"}
        Catch ex As Exception
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = $"esecuzione fallita: {ex.Message}"}
        End Try
    End Function

    ''' <summary>
    ''' A blank log path means file logging is off, so it returns StatoOk instead of the error
    ''' VerificaCartellaScrittura would give.
    ''' </summary>
    Public Function VerificaCartellaLog(percorso As String) As EsitoVerifica
        If String.IsNullOrWhiteSpace(percorso) Then
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoOk, .Messaggio = "log su file disabilitato"}
        End If

        Return VerificaCartellaScrittura(percorso)
    End Function

    ''' <summary>
    ''' Host, database and user are all required before TestaConnessione is awaited.
    ''' </summary>
    Public Async Function VerificaMySql() As Task(Of EsitoVerifica)
        If String.IsNullOrWhiteSpace(MySqlHost) OrElse
           String.IsNullOrWhiteSpace(MySqlDatabase) OrElse
           String.IsNullOrWhiteSpace(MySqlUtente) Then
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = "host/database/utente mancanti"}
        End If

        Dim esito = Await TestaConnessione()
        If esito.Successo Then
            Return New EsitoVerifica With {.Stato = StatoVerifica.StatoOk, .Messaggio = $"connesso (MySQL {esito.VersioneServer})"}
        End If

        Return New EsitoVerifica With {.Stato = StatoVerifica.StatoErrore, .Messaggio = esito.Messaggio}
    End Function

    Public Async Function EseguiVerificaCompleta() As Task(Of RisultatoVerificaCompleta)
        Dim risultato As New RisultatoVerificaCompleta

        ' The projects folder is only read and must already exist; the other folders are checked
        ' for writing and are created if absent, so running the full check can create directories.
        risultato.CartellaProgetti = VerificaCartellaLettura(CartellaProgetti, True)
        risultato.CartellaTemporanea = VerificaCartellaScrittura(CartellaTemporaneaLocale)
        risultato.CartellaDestinazione = VerificaCartellaScrittura(CartellaDestinazioneCompressi)
        risultato.Percorso7zip = VerificaEseguibile7zip()
        risultato.CartellaLog = VerificaCartellaLog(CartellaLog)
        risultato.MySql = Await VerificaMySql()

        ' Example: a temporary folder created now (StatoAvviso) and a disabled log (StatoOk) still
        ' give True, while one StatoErrore among the six gives False.
        risultato.TuttoOk = (risultato.CartellaProgetti.Stato <> StatoVerifica.StatoErrore) AndAlso
                            (risultato.CartellaTemporanea.Stato <> StatoVerifica.StatoErrore) AndAlso
                            (risultato.CartellaDestinazione.Stato <> StatoVerifica.StatoErrore) AndAlso
                            (risultato.Percorso7zip.Stato <> StatoVerifica.StatoErrore) AndAlso
                            (risultato.CartellaLog.Stato <> StatoVerifica.StatoErrore) AndAlso
                            (risultato.MySql.Stato <> StatoVerifica.StatoErrore)

        Return risultato
    End Function

End Module
