Imports System.IO
Imports Microsoft.Win32

Public Module M00_Avvio

    ' ----- Metadati applicazione -----
    ' La versione e' nel formato YYYYMMDD.HHmm (es. 20260519.1430)
    ' Va incrementata ad OGNI build finale: la logica di auto-update confronta
    ' questa stringa local-vs-remote e si aspetta che ogni nuovo deploy abbia una stringa
    ' strettamente maggiore. Adottiamo come convenzione la data odierna in formato AAAAMMGG
    ' seguita dall'orario di build HHmm (24h, zero-padding). Cosi' il sorting lessicografico
    ' coincide con quello numerico e i nuovi build via via risultano sempre "piu' recenti".
    Public Const VersioneApplicazione As String = "20260520.1551"

    ' URL della stringa versione remota (solo testo, formato identico a VersioneApplicazione).
    Public Const UrlVersioneRemota As String = "https://www.syvedex.it/pagine/utility/gestorecommesse/versione.php"

    ' URL dell'eseguibile pubblicato.
    Public Const UrlDownloadEseguibile As String = "https://www.syvedex.it/pagine/utility/gestorecommesse/GestoreCommesse.exe"

    ''' <summary>
    ''' These defaults are kept only when configurazione.xml is absent or doesn't override them.
    ''' </summary>
    Public CartellaProgetti As String = "D:\Progetti"
    Public CartellaTemporaneaLocale As String = "C:\Temp\BackupCommesse"
    Public CartellaDestinazioneCompressi As String = "D:\Archivio\CommesseCompresse"
    ' 7z.exe vive in \Strumenti\7zip rispetto all'eseguibile,
    ' il path completo viene composto in Inizializza().
    Public Percorso7zip As String = ""
    ' Cartella log applicazione: se relativa, in Inizializza() viene risolta rispetto a
    ' AppDomain.CurrentDomain.BaseDirectory.
    Public CartellaLog As String = ".\Log"

    ' Parametri di compressione (default: 9 + LZMA2 + 64m).
    Public LivelloCompressione As Integer = 9
    Public AlgoritmoCompressione As String = "LZMA2"     ' LZMA2 | LZMA | PPMd | BZip2
    Public DimensioneDizionario As String = "64m"
    Public SolidMode As Boolean = False
    Public NumeroThread As Integer = 0
    Public PasswordArchivio As String = ""
    Public CifraturaHeader As Boolean = False
    Public SplitVolumi As String = ""                    ' vuoto = nessuno split, es: 100m, 700m, 4g

    ' 0 = nessun filtro data, >0 = solo backup piu' recenti di N mesi dalla data corrente.
    Public MesiFiltroBackup As Integer = 24

    ' Tentativi totali per zona (1 = una sola esecuzione, niente retry).
    Public TentativiSuErrore As Integer = 1

    ' Quando true, i .7z vengono depositati nella stessa directory della zona.
    Public ComprimiInStessaLocazione As Boolean = False

    ' Quando true, la cartella compressa intermedia nella CartellaTemporaneaLocale
    ' viene cancellata. Default = true (libera spazio locale).
    Public CancellaCartellaCompressa As Boolean = True

    ' ===== Avvio automatico e tray =====
    ' Avvio con Windows scrive/rimuove la chiave HKCU\Software\Microsoft\Windows\CurrentVersion\Run.
    Public AvviaConWindows As Boolean = True
    ' MinimizzaInTray: al click sulla X nasconde in tray invece di chiudere.
    Public MinimizzaInTray As Boolean = True

    ' ===== Backup notturno =====
    Public AbilitaBackupNotturno As Boolean = False
    ''' <summary>
    ''' Kept as text; ValidaConfigurazione does not check its format.
    ''' </summary>
    Public OrarioBackupNotturno As String = "02:00"
    ' Cartella radice base sul NAS (es. \\nas\backup).
    Public CartellaNasBackup As String = ""

    ' ===== Agente backup persistente =====
    ' Identita' del PC: ricavata da Environment.MachineName.
    Public ReadOnly NomePcEffettivo As String = Environment.MachineName
    Public NomeUtente As String = ""

    ' Percorso UNC condiviso, salvato in XML (modificabile a mano se serve).
    Public PercorsoUncCondiviso As String = ""

    ''' <summary>
    ''' Zero is allowed here (clamped at 0), while GiorniMaxAgentePulizia is clamped at 1.
    ''' </summary>
    Public IntervalloScansioneMinuti As Integer = 10
    Public GiorniMaxAgentePulizia As Integer = 1

    ' Credenziali MySQL. La password e' conservata cifrata.
    Public MySqlHost As String = "localhost"
    Public MySqlPort As Integer = 3306
    Public MySqlDatabase As String = "gestorecommesse"
    Public MySqlUtente As String = "gestorecommesse"
    ''' <summary>
    ''' An empty value means MySQL is not configured; the backup grid checks this before touching
    ''' the database.
    ''' </summary>
    Public MySqlPasswordCifrata As String = ""

    ' Path completo del file XML configurazione. Calcolato in Inizializza().
    Public PercorsoFileConfigurazione As String = ""

    ' Algoritmi e dizionari supportati/suggeriti (per le combo UI).
    Public ReadOnly AlgoritmiSupportati() As String = {"LZMA2", "LZMA", "PPMd", "BZip2"}
    ''' <summary>
    ''' Suggestions only: DimensioneDizionario is not checked against this list, unlike the
    ''' algorithm.
    ''' </summary>
    Public ReadOnly DizionariSuggeriti() As String = {"1m", "4m", "16m", "32m", "64m", "128m", "256m", "1024m"}

    ''' <summary>
    ''' Inizializza i path mobili e l'XML di configurazione.
    ''' Ritorna una stringa non-vuota se la configurazione non e'
    ''' valida (es. 7z.exe non trovato nel percorso ricavato). In quel caso il chiamante
    ''' deve bloccare l'avvio UI: l'utente non puo' fare nulla senza 7z.
    ''' </summary>
    Public Function Inizializza() As String
        ' 1) Path file XML: relativo all'eseguibile
        PercorsoFileConfigurazione = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "configurazione.xml")

        ' 2) Carica eventuali override dal file XML
        If File.Exists(PercorsoFileConfigurazione) Then
            ' Loaded before path resolution and validation, so XML values are what gets resolved
            ' and clamped.
            M01_Configurazione.CaricaDaXml(PercorsoFileConfigurazione)
        End If

        ' 3) Assolutizza percorsi forniti a runtime, relativi all'eseguibile.
        '    Il path di 7z.exe e' fisso: la cartella "Strumenti/7zip" va distribuita
        '    accanto all'eseguibile.
        Percorso7zip = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Strumenti", "7zip", "7z.exe")
        ' Percorso7zip was just overwritten unconditionally, so any XML value for it is ignored;
        ' CartellaLog keeps its XML value and only a relative one is resolved.
        CartellaLog = M00_Avvio.RisolviRelativoAdEseguibile(CartellaLog)

        ' 4) Sanitizza valori fuori range
        Return M00_Avvio.ValidaConfigurazione()
    End Function

    ''' <summary>
    ''' Controlla i vincoli minimi per l'avvio dell'applicazione e sanitizza i valori
    ''' numerici fuori range. Ritorna stringa vuota se OK, altrimenti
    ''' un messaggio in italiano che spiega cosa manca.
    ''' </summary>
    Private Function ValidaConfigurazione() As String
        ' Vincolo bloccante: senza 7z.exe l'applicazione non puo' comprimere nulla.
        If String.IsNullOrWhiteSpace(Percorso7zip) OrElse Not File.Exists(Percorso7zip) Then
            ' This returns before any clamping, so on this error the numeric values are left as
            ' loaded.
            Return "7z.exe non trovato nel percorso: " & Percorso7zip
        End If

        ' Out-of-range values are clamped, not rejected: for example, TentativiSuErrore 0 becomes
        ' 1 and 15 becomes 10, and LivelloCompressione 12 becomes 9.
        If MesiFiltroBackup < 0 Then MesiFiltroBackup = 0
        If LivelloCompressione < 0 Then LivelloCompressione = 0
        If LivelloCompressione > 9 Then LivelloCompressione = 9
        If NumeroThread < 0 Then NumeroThread = 0
        If TentativiSuErrore < 1 Then TentativiSuErrore = 1
        If TentativiSuErrore > 10 Then TentativiSuErrore = 10
        If IntervalloScansioneMinuti < 0 Then IntervalloScansioneMinuti = 0
        If GiorniMaxAgentePulizia < 1 Then GiorniMaxAgentePulizia = 1
        ' A zero or negative port falls back to the MySQL default.
        If MySqlPort <= 0 Then MySqlPort = 3306
        ' Algoritmo fuori lista -> fallback LZMA2
        If Not AlgoritmiSupportati.Contains(AlgoritmoCompressione, StringComparer.OrdinalIgnoreCase) Then
            ' The check ignores case, so "lzma2" passes and keeps its spelling; only unknown names
            ' are replaced.
            AlgoritmoCompressione = "LZMA2"
        End If
        ' Cifratura header senza password è inconsistente -> disabilita header se manca la password.
        If CifraturaHeader AndAlso String.IsNullOrEmpty(PasswordArchivio) Then
            CifraturaHeader = False
        End If

        ' Cartelle operative: le creiamo se mancanti cosi' l'app parte pulita.
        Try
            If Not Directory.Exists(CartellaTemporaneaLocale) Then
                Directory.CreateDirectory(CartellaTemporaneaLocale)
            End If
        Catch ex As Exception
            ' Failing to create the temp folder blocks startup.
            Return "Impossibile creare cartella temporanea locale: " & ex.Message
        End Try

        ' Creo la cartella del Log
        Try
            ' Failing to create the log folder is swallowed, so the app still starts.
            If Not String.IsNullOrWhiteSpace(CartellaLog) AndAlso Not Directory.Exists(CartellaLog) Then
                Directory.CreateDirectory(CartellaLog)
            End If
        Catch
        End Try

        ' An empty string means success; the caller treats any other text as blocking.
        Return "" ' OK
    End Function

    ''' <summary> Se path e' relativo, lo risolve rispetto alla cartella dell'eseguibile. </summary>
    Public Function RisolviRelativoAdEseguibile(percorso As String) As String
        ' Blank passes through unchanged, so an empty CartellaLog stays empty and no log folder is
        ' created.
        If String.IsNullOrWhiteSpace(percorso) Then Return percorso
        If Path.IsPathRooted(percorso) Then Return percorso
        ' With an exe folder of C:\App\, ".\Log" becomes C:\App\Log.
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, percorso))
    End Function

    ''' <summary>Applica o rimuove la voce HKCU\...\Run in base a AvviaConWindows.</summary>
    Public Sub ApplicaAvvioWindows()
        Try
            Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
                ' If the Run key is missing, nothing is written and no error is raised.
                If key Is Nothing Then Return
                If AvviaConWindows Then
                    ' The exe name is fixed, so the entry points to GestoreCommesse.exe even if
                    ' the running file has another name.
                    Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, M16_AutoInstaller.NomeEseguibile)
                    ' Quoted so a folder path with spaces is read as a single command.
                    Dim valore = """" & exe & """"
                    ' Rewritten on every call, so the entry follows the folder if the app is
                    ' moved.
                    key.SetValue("GestoreCommesse", valore)
                Else
                    If key.GetValue("GestoreCommesse") IsNot Nothing Then
                        ' With False, a missing value raises no error.
                        key.DeleteValue("GestoreCommesse", False)
                    End If
                End If
            End Using
        Catch
            ' tolleranza: senza permessi non blocca l'avvio
        End Try
    End Sub

End Module
