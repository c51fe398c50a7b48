''' <summary>
''' Modalita' agente (--agente): l'agente della finestra principale senza la finestra principale.
''' Ciclo di pulizia M12 ogni 30 minuti e scansione indice zone M09 ogni
''' IntervalloScansioneMinuti (0 = disattivata). Chiudere la finestra termina l'agente.
''' </summary>
Partial Public Class FormAgente
    Inherits Form

    ' Flag anti-reentrancy, come in FormPrincipale
    Private cicloPuliziaInCorso As Boolean
    Private scansioneZoneInCorso As Boolean

    ''' <summary>
    ''' Startup runs in a fixed order: the password check, the settings, the workstation lookup, the
    ''' timers, then one scan and one cleanup right away. The early Return below leaves both timers
    ''' stopped, so the agent stays idle until it is restarted.
    ''' </summary>
    Private Async Sub FormAgente_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        IconHelper.ApplyTo(Me)

        ' Salvaguardia: senza MySQL il ciclo cancellerebbe file senza poter scrivere i report.
        If String.IsNullOrEmpty(MySqlPasswordCifrata) Then
            AggiornaStato("MySQL non configurato (password vuota) - agente in pausa.")
            AccodaLog("MySQL non configurato: configura la password dalla finestra principale e riavvia l'agente.")
            Return
        End If

        ' A failed load is only logged, and startup goes on with the values already in memory.
        If Not Await M01_Configurazione.CaricaConfigurazioneDaDb() Then
            AccodaLog("Configurazione da DB non caricata: uso i valori di default.")
        End If

        Try
            ' A failed lookup is caught here, so the timers below still start. An unregistered PC
            ' gets empty user name and share path.
            Dim postazione As M08_DatabaseZone.Postazione = Await M08_DatabaseZone.LeggiPostazione(NomePcEffettivo)
            If postazione Is Nothing Then
                NomeUtente = ""
                PercorsoUncCondiviso = ""
                AccodaLog("Postazione " & NomePcEffettivo & " NON registrata in anagrafica: registrala dalla tab Configurazione.")
            Else
                NomeUtente = postazione.Nome
                PercorsoUncCondiviso = postazione.PercorsoUncCondiviso
                AccodaLog("Postazione " & NomePcEffettivo & " registrata come """ & NomeUtente & """ -> " & PercorsoUncCondiviso)
            End If
        Catch ex As Exception
            AccodaLog("Lettura anagrafica postazioni fallita: " & ex.Message)
        End Try

        ' 30 × 60 × 1000 = 1,800,000 ms between cleanup cycles.
        timerPulizia.Interval = 30 * 60 * 1000
        timerPulizia.Start()
        If IntervalloScansioneMinuti > 0 Then
            ' The product is computed in Long so large minute counts cannot overflow Integer, then
            ' capped: 15 minutes gives 900,000 ms, while 40,000 minutes (2,400,000,000 ms) is cut
            ' to Integer.MaxValue.
            timerScansioneZone.Interval = CInt(Math.Min(CLng(IntervalloScansioneMinuti) * 60L * 1000L, Integer.MaxValue))
            timerScansioneZone.Start()
        Else
            AccodaLog("Scansione automatica indice zone disabilitata (intervallo 0).")
        End If

        ' The scan is awaited before the cleanup starts, so the two first runs never overlap and
        ' neither waits for its timer's first tick.
        Await EseguiScansioneZone()
        Await EseguiCicloPulizia()
    End Sub

    Private Async Sub timerPulizia_Tick(sender As Object, e As EventArgs) Handles timerPulizia.Tick
        Await EseguiCicloPulizia()
    End Sub

    Private Async Sub timerScansioneZone_Tick(sender As Object, e As EventArgs) Handles timerScansioneZone.Tick
        Await EseguiScansioneZone()
    End Sub

    Private Async Function EseguiCicloPulizia() As Task
        ' A tick that arrives while a cycle is still awaiting is dropped, not queued.
        If cicloPuliziaInCorso Then Exit Function
        cicloPuliziaInCorso = True
        Try
            AggiornaStato("Ciclo di pulizia in corso...")
            Dim esito As M12_AgentePulizia.EsitoCicloAgente = Await M12_AgentePulizia.EseguiCiclo(AddressOf AccodaLog)
            AccodaLog(If(esito.Successo, "Pulizia: ", "Pulizia, errore: ") & esito.Messaggio)
            AggiornaStato("Ultimo ciclo di pulizia: " & Date.Now.ToString("HH:mm:ss"))
        Catch ex As Exception
            AccodaLog("Eccezione nel ciclo di pulizia: " & ex.Message)
        Finally
            ' Resetting in Finally keeps an exception from skipping every later cycle.
            cicloPuliziaInCorso = False
        End Try
    End Function

    Private Async Function EseguiScansioneZone() As Task
        If scansioneZoneInCorso Then Exit Function
        scansioneZoneInCorso = True
        Try
            AggiornaStato("Scansione indice zone in corso...")
            Dim esito As M09_ScansioneZone.EsitoScansioneZone = Await M09_ScansioneZone.EseguiScansioneLocale(
                AddressOf AccodaLog,
                Sub(fatte, totale) AggiornaStato($"Scansione indice zone: {fatte}/{totale} commesse..."))
            AccodaLog(If(esito.Successo, "Indice zone: ", "Indice zone, errore: ") & esito.Messaggio)
        Catch ex As Exception
            AccodaLog("Eccezione nella scansione zone: " & ex.Message)
        Finally
            scansioneZoneInCorso = False
        End Try
    End Function

    Private Sub AccodaLog(testo As String)
        ' BeginInvoke queues the same call on the UI thread without blocking the caller. There
        ' InvokeRequired is False, so the text is appended.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf AccodaLog), testo)
            Return
        End If
        txtLogAgente.AppendText(DateTime.Now.ToString("HH:mm:ss") & "  " & testo & Environment.NewLine)
    End Sub

    Private Sub AggiornaStato(testo As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf AggiornaStato), testo)
            Return
        End If
        lblStatoAgente.Text = testo
    End Sub

End Class
