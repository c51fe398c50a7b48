Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Auto-aggiornamento del client desktop contro l'eseguibile
''' pubblicato sul sito. Fa una GET verso la pagina versione.php,
''' confronta la versione restituita con quella compilata nel client
''' e - se piu' recente - propone all'utente il download della nuova EXE.
'''
''' Il meccanismo di sostituzione usa uno script .bat che aspetta che il
''' processo corrente termini, poi copia la nuova EXE sopra quella in
''' esecuzione con retry/timeout. Il bat rilancia la nuova EXE con il flag
''' --post-update e si auto-cancella al termine.
'''
''' Coerenza col resto:
''' - Non vengono mai mostrate eccezioni di rete durante il controllo:
'''   l'errore viene riportato nel campo Errore dell'esito. Meglio
'''   perdere un aggiornamento che mostrare un'errore di rete a chi avviava
'''   una commessa.
''' </summary>
Public Module M18_AutoUpdate


#Region "    COSTANTI"

    ' URL canonici della versione e dell'eseguibile. Aggiornare qui se si sposta
    ' la pagina sul sito. La risposta e' un breve HTML generato da
    ' versione.php; per estrarre la versione si cerca il primo pattern
    ' YYYYMMDD.HHMM ovunque nel testo, cosi' che sia robusto ad una
    ' eventuale modifica del markup di contorno.
    Private Const UrlVersione As String = "https://updates.example/pagine/utility/gestorecommesse/versione.php"
    Private Const UrlEseguibile As String = "https://updates.example/pagine/utility/gestorecommesse/GestoreCommesse.exe"

    ' Timeout brevi: e' un'operazione opzionale, non va a
    ' rallentare l'avvio dell'app se la rete e' lenta o morta. La GET
    ' dell'eseguibile pesa decine di MB quindi gli concediamo piu' tempo.
    Private Const TimeoutVersione As Integer = 8
    Private Const TimeoutEseguibile As Integer = 60

#End Region


#Region "    API PUBBLICHE"

    ''' <summary>
    ''' Esito del controllo di versione. I campi hanno senso solo se
    ''' <see cref="AggiornamentoDisponibile"/> e' True o se l'utente
    ''' ha chiamato il controllo manualmente per leggere lo stato.
    ''' </summary>
    Public Class EsitoControllo

        Public Property AggiornamentoDisponibile As Boolean
        Public Property VersioneRemota As String
        Public Property VersioneLocale As String
        Public Property Messaggio As String
        Public Property Errore As String

    End Class

    Private Const ChiaveRegistryUpdate As String = "Software\GestoreCommesse"
    Private Const ValoreServizioEraRunning As String = "ServizioEraRunningPreUpdate"

    ''' <summary>
    ''' Estrae la prima stringa YYYYMMDD.HHmm dal testo. Sopravvive
    ''' ad output HTML piu' ricco in futuro senza richiedere modifiche
    ''' al client.
    ''' </summary>
    Public Function EstraiVersione(ByVal testo As String) As String

        If String.IsNullOrWhiteSpace(testo) Then Return ""

        Dim m As Match = Regex.Match(testo, "(\d{8}\.\d{4})")
        If Not m.Success Then Return ""

        Return m.Groups(1).Value.Trim()

    End Function

    ''' <summary>
    ''' True se la versione remota e' MAGGIORE strettamente di quella
    ''' locale (formato YYYYMMDD.HHmm confrontabile come intero).
    ''' </summary>
    Private Function VersioneRemotaPiuRecente(ByVal remota As String, ByVal locale As String) As Boolean

        ' Convertiamo ogni termine in un intero "YYYYMMDDHHmm" e comparo.
        Dim rm As Long
        If Not Long.TryParse(remota.Replace(".", ""), rm) Then Return False
        Dim lc As Long
        If Not Long.TryParse(locale.Replace(".", ""), lc) Then Return False
        Return rm > lc

    End Function


    ' ------------------------------------------------------------------

    ''' <summary>
    ''' Scrive un bat/cmd che: aspetta che il processo chiamante termini,
    ''' sostituisce il file eseguibile, rilancia la nuova versione. Lo
    ''' script viene eseguito detached via CMD: ne esce fuori subito anche
    ''' l'app corrente.
    ''' </summary>
    Private Function PianificaSostituzione(ByVal percorsoSorgente As String,
                                           ByVal percorsoDestinazione As String,
                                           ByRef errore As String) As Boolean

        errore = ""

        Try
            Dim percorsoBat As String = Path.Combine(Path.GetTempPath(),
                                                     "gc_update_" & Guid.NewGuid.ToString("N") & ".bat")

            ' Il bat ritenta la copia della nuova EXE finche' il file
            ' non e' piu' bloccato; poi la lancia; infine si
            ' cancella.
            Dim sb As New Text.StringBuilder()
            sb.AppendLine("@echo off")
            sb.AppendLine("setlocal")
            sb.AppendLine("set ""SRC=" & percorsoSorgente.Replace("""", """""") & """")
            sb.AppendLine("set ""DST=" & percorsoDestinazione.Replace("""", """""") & """")
            sb.AppendLine("for /L %%i in (1,1,40) do (")
            sb.AppendLine("  copy /y ""%SRC%"" ""%DST%"" >nul 2>&1")
            sb.AppendLine("  if not errorlevel 1 goto :ok")
            sb.AppendLine("  ping 127.0.0.1 -n 2 >nul")
            sb.AppendLine(")")
            sb.AppendLine("goto :cleanup")
            sb.AppendLine(":ok")
            sb.AppendLine("start """" ""%DST%"" --post-update")
            sb.AppendLine(":cleanup")
            sb.AppendLine("del ""%SRC%"" >nul 2>&1")
            sb.AppendLine("del ""%~f0"" >nul 2>&1")
            sb.AppendLine("endlocal")

            ' cmd.exe legge lo script con la code page OEM: cosi' i percorsi con lettere accentate
            ' (es. il profilo utente) restano quelli veri.
            File.WriteAllText(percorsoBat, sb.ToString(), Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage))

            ' Avvio detached con finestra nascosta: il bat prosegue
            ' anche dopo la chiusura dell'app.
            Dim si As New ProcessStartInfo("cmd.exe",
                                           "/c """ & percorsoBat.Replace("""", """""") & """") With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .WorkingDirectory = Path.GetDirectoryName(percorsoBat)
            }

            Dim p As Process = Process.Start(si)
            If p Is Nothing Then
                errore = "Impossibile lanciare lo script di aggiornamento."
                Return False
            End If

            Return True

        Catch ex As Exception
            errore = ex.Message
            Return False
        End Try

    End Function

#Region "    AUTO-START SERVIZIO SCHEDULATO"

    ''' <summary>
    ''' Salva nel registro utente se il servizio di backup notturno
    ''' era in esecuzione prima dell'aggiornamento. Il valore viene
    ''' riletto dopo l'update tramite LeggiServizioEraRunning.
    ''' </summary>
    Private Sub SalvaServizioEraRunning(ByVal valore As Boolean)

        Try

            Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ChiaveRegistryUpdate)
                rk.SetValue(ValoreServizioEraRunning, If(valore, 1, 0), Microsoft.Win32.RegistryValueKind.DWord)
            End Using

        Catch
            ' ignora
        End Try

    End Sub

    ''' <summary>
    ''' Letture del flag salvato da SalvaServizioEraRunning. Default False
    ''' se il registro non contiene nulla o se c'e' un'eccezione.
    ''' </summary>
    Public Function LeggiServizioEraRunning() As Boolean

        Try

            Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ChiaveRegistryUpdate, False)
                If rk Is Nothing Then Return False
                Return CInt(rk.GetValue(ValoreServizioEraRunning, 0)) <> 0
            End Using

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Cancella il flag dal registro: chiamata dopo che il servizio e'
    ''' stato riavviato, cosi' che un futuro avvio non lo consideri
    ''' piu' rilevante.
    ''' </summary>
    Public Sub CancellaServizioEraRunning()

        Try

            Using rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ChiaveRegistryUpdate, True)
                If rk IsNot Nothing Then
                    rk.DeleteValue(ValoreServizioEraRunning, False)
                End If
            End Using

        Catch
            ' ignora
        End Try

    End Sub

    ''' <summary>
    ''' Aggiornamento non applicato: se il flag dice che il servizio e' stato fermato per
    ''' l'aggiornamento, lo riavvia (prompt UAC) e cancella il flag, che serviva solo al riavvio
    ''' dopo la sostituzione.
    ''' </summary>
    Private Sub RiavviaServizioFermato()
        If Not LeggiServizioEraRunning() Then Return
        M14_GestioneServizio.AvviaServizio()
        CancellaServizioEraRunning()
    End Sub

#End Region

    ''' <summary>
    ''' Scarica la versione remota e, se piu' recente
    ''' della versione compilata, popola EsitoControllo. In caso di
    ''' problemi di rete ritorna con campo Errore
    ''' valorizzato e AggiornamentoDisponibile = False.
    ''' </summary>
    Public Async Function ControllaAggiornamentiAsync() As Task(Of EsitoControllo)

        Dim es As New EsitoControllo With {
            .VersioneLocale = VersioneApplicazione,
            .AggiornamentoDisponibile = False
        }

        Dim testoRemoto As String = ""

        Try

            Using hc As New HttpClient()
                hc.Timeout = TimeSpan.FromSeconds(TimeoutVersione)
                testoRemoto = Await hc.GetStringAsync(UrlVersione)
            End Using

        Catch ex As Exception
            ' Niente eccezioni visibili: la procedura di update non deve mai
            ' disturbare chi sta usando l'app per lavoro normale.
            es.Errore = "Rete: " & ex.Message
            Return es
        End Try

        Dim versioneRemota As String = EstraiVersione(testoRemoto)
        If versioneRemota.Length = 0 Then
            es.Errore = "Risposta inattesa dal server: '" & testoRemoto & "'"
            Return es
        End If

        es.VersioneRemota = versioneRemota

        If VersioneRemotaPiuRecente(versioneRemota, VersioneApplicazione) Then
            es.AggiornamentoDisponibile = True
            es.Messaggio = "Nuova versione disponibile."
        Else
            es.Messaggio = "Applicazione gia' aggiornata."
        End If

        Return es

    End Function


    ' ------------------------------------------------------------------

    ''' <summary>
    ''' Scarica l'eseguibile remoto in %TEMP% e lancia lo script di
    ''' sostituzione. Ritorna False se l'app andra' a chiudersi
    ''' perche' un update sta per essere applicato; True in caso di
    ''' annullamento/errore (l'app resta aperta).
    ''' </summary>
    Public Async Function ScaricaEApplicaAsync(ByVal finestraPadre As Form,
                                               ByVal versioneRemota As String) As Task(Of Boolean)

        ' Se il servizio schedulato e' in esecuzione blocca l'EXE: la copy
        ' dello script di update fallirebbe. Quindi si ferma il servizio
        ' via UAC e se ne salva lo stato per riavviarlo dopo la sostituzione.
        If M14_GestioneServizio.LeggiStatoServizio() = M14_GestioneServizio.StatoServizio.InEsecuzione Then

            Dim scelta As DialogResult = MessageBox.Show(finestraPadre,
                                                         "Il servizio di backup notturno e' in esecuzione." & vbCrLf & vbCrLf &
                                                         "Per aggiornare l'eseguibile e' necessario fermarlo (verra' chiesto" & vbCrLf &
                                                         "un prompt UAC). Dopo l'aggiornamento verra' riavviato automaticamente.",
                                                         "GestoreCommesse - Aggiornamento",
                                                         MessageBoxButtons.OKCancel,
                                                         MessageBoxIcon.Information)

            If scelta <> DialogResult.OK Then Return True

            Dim esito As M14_GestioneServizio.EsitoOperazioneServizio = M14_GestioneServizio.StopServizio()
            If Not esito.Successo Then
                MessageBox.Show(finestraPadre,
                                "Impossibile fermare il servizio:" & vbCrLf & esito.Messaggio,
                                "GestoreCommesse",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                Return True
            End If

            ' Aspetta che il processo termini davvero (in genere sotto
            ' il secondo). Massimo attesa 15 s per non tenere appeso il
            ' caller indefinitamente.
            For tentativo As Integer = 1 To 15
                If M14_GestioneServizio.LeggiStatoServizio() = M14_GestioneServizio.StatoServizio.Fermo Then
                    Exit For
                End If
                Await Task.Delay(1000)
            Next

            SalvaServizioEraRunning(True)

        Else
            SalvaServizioEraRunning(False)
        End If

        Dim percorsoTemp As String = Path.Combine(Path.GetTempPath(),
                                                  "GestoreCommesse_update_" & versioneRemota.Replace(".", "_") & "_" &
                                                  Guid.NewGuid.ToString("N") & ".exe")

        Try

            Using hc As New HttpClient()
                hc.Timeout = TimeSpan.FromSeconds(TimeoutEseguibile)
                Dim bytes As Byte() = Await hc.GetByteArrayAsync(UrlEseguibile)
                File.WriteAllBytes(percorsoTemp, bytes)
            End Using

        Catch ex As Exception
            MessageBox.Show(finestraPadre,
                            "Download aggiornamento fallito:" & vbCrLf & ex.Message,
                            "GestoreCommesse",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            RiavviaServizioFermato()
            Return True
        End Try

        Dim percorsoCorrente As String = M16_AutoInstaller.PercorsoExeCorrente()
        If String.IsNullOrEmpty(percorsoCorrente) Then
            MessageBox.Show(finestraPadre,
                            "Impossibile determinare il percorso dell'eseguibile.",
                            "GestoreCommesse",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            RiavviaServizioFermato()
            Return True
        End If

        Dim errore As String = ""
        If Not PianificaSostituzione(percorsoTemp, percorsoCorrente, errore) Then
            MessageBox.Show(finestraPadre,
                            "Impossibile avviare l'aggiornamento:" & vbCrLf & errore,
                            "GestoreCommesse",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            RiavviaServizioFermato()
            Return True
        End If

        MessageBox.Show(finestraPadre,
                        "Aggiornamento scaricato." & vbCrLf &
                        "L'applicazione verra' chiusa e riavviata automaticamente.",
                        "GestoreCommesse",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)

        Application.Exit()
        Return False

    End Function

#End Region


End Module
