Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Every function shares OpzioniJson. Once it has been used for a serialization its settings can no
''' longer be changed without an exception, so different settings need a separate instance.
''' </summary>
Public Module M10_PonteJavaScript

    ' ============================================================
    ' M10_PonteJavaScript — Ponte di comunicazione con il frontend
    '
    ' Gestisce esclusivamente la serializzazione e la
    ' deserializzazione JSON dei messaggi scambiati tra Visual
    ' Basic e l'interfaccia web (Risorse/index.html) via
    ' WebView2. Non riceve eventi, non contiene logica di
    ' business, non esegue chiamate di rete: e' una libreria
    ' di supporto utilizzata dal Form (FormPrincipale).
    '
    ' Direzione Frontend → Backend:
    '   {"azione":"richiediIdentita"}
    '   {"azione":"cerca","dati":{...FiltriRicerca...}}
    '   {"azione":"aggiornaIndice"}
    '   {"azione":"richiediSpostamento","dati":{...RichiestaSpostamento...}}
    '
    ' Direzione Backend → Frontend:
    '   {"tipo":"identita","dati":{"nomeUtente":"..."}}
    '   {"tipo":"risultati","dati":[{...ZonaDto...}, ...]}
    '   {"tipo":"info","messaggio":"..."}
    '   {"tipo":"errore","messaggio":"..."}
    '   {"tipo":"avanzamentoScansione","messaggio":"..."}
    '   {"tipo":"avanzamentoSpostamento","dati":{"fileFatti":1,"fileTotali":7,"fase":"copia"}}
    '   {"tipo":"esitoSpostamento","dati":{"successo":true,"messaggio":"...",
    '     "fileTotali":7,"fileCopiati":7,"fileRimossi":7,
    '     "fileSuperstiti":0,"durataMs":84512}}
    '
    ' Dipendenze: System.Text.Json
    ' Dipendenze da moduli interni: M08_DatabaseZone, M11_SpostamentoZona
    ' ============================================================

    Public ReadOnly OpzioniJson As New JsonSerializerOptions With {
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
        .WriteIndented = False
    }

    ' ============================================================
    ' DTO IN ARRIVO — Frontend → Backend
    ' ============================================================

    Public Class MessaggioInArrivo
        ''' <summary>
        ''' The camelCase policy also applies on read, and matching is case-sensitive. Only "azione"
        ''' and "dati" fill these properties; "Azione" would leave Azione as Nothing.
        ''' </summary>
        Public Property Azione As String
        ''' <summary>
        ''' If "dati" is missing, this stays a default JsonElement, and the Estrai functions then
        ''' fall back to an empty object. If it is "dati":null, those functions return Nothing
        ''' instead.
        ''' </summary>
        Public Property Dati As JsonElement
    End Class

    Public Class FiltriRicerca
        Public Property Commessa As String
        Public Property Percorso As String
        Public Property Zona As String
        Public Property Proprietario As String
    End Class

    ''' <summary>
    ''' Parametri per lo spostamento di una zona verso l'archivio remoto.
    ''' Inviato dal frontend quando l'amministratore conferma di voler
    ''' spostare i file locali sull'archivio.
    ''' </summary>
    Public Class RichiestaSpostamento
        Public Property Commessa As String
        Public Property PercorsoRelativo As String
        Public Property NomeZona As String
        Public Property Proprietario As String
        Public Property PercorsoUnc As String
    End Class

    ' ============================================================
    ' DTO IN USCITA — Backend → Frontend
    ' ============================================================

    Public Class ZonaDto
        Public Property Commessa As String
        Public Property PercorsoRelativo As String
        Public Property SottoCartelle As String
        Public Property NomeZona As String
        Public Property NomeUtente As String
        Public Property PercorsoUnc As String
        Public Property UltimaModifica As String
        Public Property UltimoAggiornamento As String
        Public Property DimensioneByte As Long
    End Class

    ' ============================================================
    ' FUNZIONI DI DECODIFICA
    ' ============================================================

    ''' <summary>
    ''' Decodifica la stringa JSON ricevuta dal frontend in un
    ''' MessaggioInArrivo strongly-typed.
    ''' Restituisce Nothing in caso di JSON non valido.
    ''' </summary>
    Public Function DecodificaMessaggio(jsonGrezzo As String) As MessaggioInArrivo
        ' Empty or blank input returns Nothing here instead of raising a JsonException.
        If String.IsNullOrWhiteSpace(jsonGrezzo) Then Return Nothing
        Try
            ' The literal JSON null also yields Nothing without an exception, so callers must
            ' check for Nothing on every invalid path.
            Return System.Text.Json.JsonSerializer.Deserialize(Of MessaggioInArrivo)(jsonGrezzo, OpzioniJson)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Estrae la classe FiltriRicerca dal campo Dati del messaggio.
    ''' Restituisce oggetto vuoto in caso di parametri non decodificabili.
    ''' </summary>
    Public Function EstraiFiltriRicerca(messaggio As MessaggioInArrivo) As FiltriRicerca
        ' A Nothing messaggio makes the next line throw, and the Catch turns that into an empty
        ' filter whose fields are all Nothing.
        Try
            Return System.Text.Json.JsonSerializer.Deserialize(Of FiltriRicerca)(messaggio.Dati, OpzioniJson)
        Catch
            Return New FiltriRicerca()
        End Try
    End Function

    ''' <summary>
    ''' Estrae i parametri di spostamento dal campo Dati del messaggio.
    ''' </summary>
    Public Function EstraiRichiestaSpostamento(messaggio As MessaggioInArrivo) As RichiestaSpostamento
        ' Fields that are missing from "dati" stay Nothing. Unknown fields are ignored.
        Try
            Return System.Text.Json.JsonSerializer.Deserialize(Of RichiestaSpostamento)(messaggio.Dati, OpzioniJson)
        Catch
            Return New RichiestaSpostamento()
        End Try
    End Function

    ' ============================================================
    ' FUNZIONI DI CODIFICA — Backend → Frontend
    ' ============================================================

    ''' <summary>
    ''' Serializza un messaggio di identita' in JSON per il frontend.
    ''' </summary>
    Public Function CodificaIdentita(nomeUtente As String) As String
        ' Because OpzioniJson drops null values, a Nothing nomeUtente is sent as "dati":{}.
        Return System.Text.Json.JsonSerializer.Serialize(New With {.tipo = "identita", .dati = New With {.nomeUtente = nomeUtente}}, OpzioniJson)
    End Function

    ''' <summary>
    ''' Serializza la lista di zone indicizzate in JSON per il frontend.
    ''' </summary>
    Public Function CodificaRisultati(zone As Collections.Generic.List(Of M08_DatabaseZone.ZonaIndicizzata)) As String

        ' An empty input list still sends "dati":[], since only null values are dropped. A Nothing
        ' list throws, because nothing here catches it.
        Dim dtos As New Collections.Generic.List(Of ZonaDto)
        For Each z In zone
            ' WhenWritingNull removes null properties, so a zone without UltimaModifica reaches
            ' the frontend with that key absent rather than set to null. Both dates are written
            ' without time zone or fractions.
            dtos.Add(New ZonaDto() With {
                .Commessa = z.Commessa,
                .PercorsoRelativo = z.PercorsoRelativo,
                .SottoCartelle = z.SottoCartelle,
                .NomeZona = z.NomeZona,
                .NomeUtente = z.NomeUtente,
                .PercorsoUnc = z.PercorsoUnc,
                .UltimaModifica = If(z.UltimaModifica = Nothing,
                                      Nothing,
                                      z.UltimaModifica.ToString("yyyy-MM-ddTHH:mm:ss")),
                .UltimoAggiornamento = z.UltimoAggiornamento.ToString("yyyy-MM-ddTHH:mm:ss"),
                .DimensioneByte = z.DimensioneByte
            })
        Next

        Return System.Text.Json.JsonSerializer.Serialize(New With {.tipo = "risultati", .dati = dtos}, OpzioniJson)

    End Function

    ''' <summary>
    ''' Serializza un messaggio informativo in JSON per il frontend.
    ''' </summary>
    Public Function CodificaInfo(messaggio As String) As String
        ' A Nothing messaggio drops the key and leaves only {"tipo":"info"}. The same applies to
        ' the errore and avanzamentoScansione messages.
        Return System.Text.Json.JsonSerializer.Serialize(New With {.tipo = "info", .messaggio = messaggio}, OpzioniJson)
    End Function

    ''' <summary>
    ''' Serializza un messaggio di errore in JSON per il frontend.
    ''' </summary>
    Public Function CodificaErrore(messaggio As String) As String
        Return System.Text.Json.JsonSerializer.Serialize(New With {.tipo = "errore", .messaggio = messaggio}, OpzioniJson)
    End Function

    ''' <summary>
    ''' Serializza un aggiornamento di avanzamento scansione in JSON.
    ''' </summary>
    Public Function CodificaAvanzamentoScansione(messaggio As String) As String
        Return System.Text.Json.JsonSerializer.Serialize(New With {.tipo = "avanzamentoScansione", .messaggio = messaggio}, OpzioniJson)
    End Function

    ''' <summary>
    ''' Serializza un aggiornamento di avanzamento spostamento in JSON.
    ''' Formato atteso dal frontend:
    ''' {"tipo":"avanzamentoSpostamento","dati":{"fileFatti":3,"fileTotali":7,"fase":"copia"}}
    ''' </summary>
    Public Function CodificaAvanzamentoSpostamento(fileFatti As Integer,
                                                    fileTotali As Integer,
                                                    fase As String) As String
        ' The counts are passed through unchecked. Any percentage, for example 3 of 7 giving about
        ' 43%, is left to the frontend, which must handle fileTotali = 0.
        Return System.Text.Json.JsonSerializer.Serialize(New With {.tipo = "avanzamentoSpostamento", .dati = New With {
            .fileFatti = fileFatti,
            .fileTotali = fileTotali,
            .fase = fase
        }}, OpzioniJson)
    End Function

    ''' <summary>
    ''' Serializza l'esito finale dello spostamento in JSON.
    ''' Formato atteso dal frontend:
    ''' {"tipo":"esitoSpostamento","dati":{"successo":true,"messaggio":"...",
    '''   "fileTotali":7,"fileCopiati":7,"fileRimossi":7,
    '''   "fileSuperstiti":0,"durataMs":84512}}
    ''' </summary>
    Public Function CodificaEsitoSpostamento(esito As M11_SpostamentoZona.EsitoSpostamento) As String
        ' A Nothing esito throws here. durataMs is in milliseconds, so 84512 is about 84.5
        ' seconds.
        Return System.Text.Json.JsonSerializer.Serialize(New With {.tipo = "esitoSpostamento", .dati = New With {
            .successo = esito.Successo,
            .messaggio = esito.Messaggio,
            .fileTotali = esito.FileTotali,
            .fileCopiati = esito.FileCopiati,
            .fileRimossi = esito.FileRimossi,
            .fileSuperstiti = esito.FileSuperstiti,
            .durataMs = esito.DurataMs
        }}, OpzioniJson)
    End Function

End Module
