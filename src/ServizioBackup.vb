''' <summary>
''' Runs as a Windows service that checks the clock once a minute and, at most once per calendar
''' day, runs the nightly cycle when the current hour and minute equal the configured time. Each
''' tick reloads configuration from the database, then checks the enable flag, the time and the
''' last-run date before starting. Two fields are shared between ticks: cicloInCorso makes ticks
''' that arrive during a cycle exit, and dataUltimoCiclo blocks a second run on the same day.
''' Messages go to a daily log file in the service's base directory.
''' </summary>
Public Class ServizioBackup
    Inherits ServiceProcess.ServiceBase

    Private timerControlloOrario As System.Timers.Timer
    Private cicloInCorso As Boolean = False
    ''' <summary>
    ''' MinValue means no cycle has run yet, so the first matching minute always passes the same-day
    ''' check.
    ''' </summary>
    Private dataUltimoCiclo As DateTime = DateTime.MinValue

    Public Sub New()
        ServiceName = M14_GestioneServizio.NomeServizio
        CanStop = True
        CanShutdown = True
        CanPauseAndContinue = False
        AutoLog = True
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        Try
            Inizializza()
        Catch
            ' Se la configurazione non e' pronta il servizio resta
            ' comunque vivo ma i cicli faranno ritorno immediato.
        End Try

        ' A 60000 ms interval means one tick per minute, which should land inside the configured
        ' minute that OrarioCorrispondente compares against.
        timerControlloOrario = New System.Timers.Timer(60000)
        AddHandler timerControlloOrario.Elapsed, AddressOf SuTimerScattato
        timerControlloOrario.AutoReset = True
        timerControlloOrario.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Try
            If timerControlloOrario IsNot Nothing Then
                timerControlloOrario.Stop()
                timerControlloOrario.Dispose()
                timerControlloOrario = Nothing
            End If
        Catch
            ' Niente.
        End Try
    End Sub

    Private Sub SuTimerScattato(sender As Object, e As System.Timers.ElapsedEventArgs)
        If cicloInCorso Then Exit Sub

        Try
            ' The configuration is reloaded on every tick, so changes to the time or the enable
            ' flag apply without a restart. A failed load is written to the service log.
            If Not CaricaConfigurazioneDaDb().GetAwaiter().GetResult() Then
                ScriviLogServizio("Configurazione non letta dal database (MySQL non raggiungibile o non configurato).")
            End If
        Catch ex As Exception
            ScriviLogServizio("Errore lettura configurazione: " & ex.Message)
            Exit Sub
        End Try

        If Not AbilitaBackupNotturno Then Exit Sub
        If Not OrarioCorrispondente(OrarioBackupNotturno) Then Exit Sub
        If dataUltimoCiclo.Date = DateTime.Today Then Exit Sub

        cicloInCorso = True
        Try
            ' Recorded before the cycle runs, so a cycle that throws is not retried later the same
            ' day.
            dataUltimoCiclo = DateTime.Now
            EseguiCicloNotturno(Sub(testo) ScriviLogServizio(testo)).GetAwaiter().GetResult()
        Catch ex As Exception
            ScriviLogServizio("Errore ciclo notturno: " & ex.Message)
        Finally
            cicloInCorso = False
        End Try
    End Sub

    ''' <summary>
    ''' "02:30" splits into {"02","30"} and matches at any second of 02:30. Extra parts, as in
    ''' "02:30:00", are ignored. Empty, single-part or non-numeric values return False.
    ''' </summary>
    Private Function OrarioCorrispondente(orarioConfig As String) As Boolean
        If String.IsNullOrEmpty(orarioConfig) Then Return False
        Dim pezzi As String() = orarioConfig.Split(":"c)
        If pezzi.Length < 2 Then Return False
        Dim valoreOre As Integer
        Dim valoreMin As Integer
        If Not Integer.TryParse(pezzi(0), valoreOre) Then Return False
        If Not Integer.TryParse(pezzi(1), valoreMin) Then Return False
        Dim adesso As DateTime = DateTime.Now
        Return adesso.Hour = valoreOre AndAlso adesso.Minute = valoreMin
    End Function

    Private Sub ScriviLogServizio(testo As String)
        Try
            ' The file name changes daily, for example servizio_20240101.log. Any write error is
            ' swallowed, so logging cannot interrupt a tick.
            Dim nome As String = "servizio_" & DateTime.Now.ToString("yyyyMMdd") & ".log"
            Dim full As String = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, nome)
            System.IO.File.AppendAllText(full, DateTime.Now.ToString("HH:mm:ss") & "  " & testo & Environment.NewLine)
        Catch
            ' Niente.
        End Try
    End Sub

End Class
