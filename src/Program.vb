Imports System.IO
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' Entry point dell'applicazione. Sceglie tra:
''' - modalita' servizio silenzioso (`--servizio`): rilanciata dal
'''   servizio Windows
''' - modalita' agente (`--agente`)
''' - modalita' UI normale: form principale
''' </summary>
Public Module Program

    ''' <summary>
    ''' Nome del Mutex cross-sessione che serializza l'avvio del client
    ''' UI. Senza il mutex, ogni doppio click aprirebbe una nuova finestra.
    ''' Col mutex il secondo tentativo solleva il form esistente.
    ''' </summary>
    Private Const NomeMutexSingleInstance As String = "Global\GestoreCommesse_SingleInstance_v1"
    Private Const NomeMessaggioMostraFinestra As String = "WM_GESTORECOMMESSE_MOSTRA_FINESTRA"

    Private mutexSingleInstance As Mutex

#Region "    MESSAGGIO REGISTRATO PER PORTARE IN PRIMO PIANO L'ISTANZA ESISTENTE"

    ' RegisterWindowMessage restituisce un numero unico dal sistema; lo
    ' usiamo per un broadcast che la istanza giusta, riconoscendolo, fara'
    ' apparire in primo piano senza dover conoscere HWND di altra istanza.
    Private Declare Auto Function RegisterWindowMessage Lib "user32.dll" (ByVal message As String) As UInteger
    Private Declare Function PostMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

    Public ReadOnly WM_MOSTRA_FINESTRA As UInteger = RegisterWindowMessage(NomeMessaggioMostraFinestra)
    Private ReadOnly HWND_BROADCAST As IntPtr = New IntPtr(&HFFFF)

#End Region


    <STAThread>
    Sub Main(ByVal argomenti() As String)

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Cattura di eccezioni fatali: il crash viene scritto in un
        ' file persistente (ultimo_crash.log) nella cartella dell'app.
        AddHandler AppDomain.CurrentDomain.UnhandledException,
            Sub(sender As Object, e As UnhandledExceptionEventArgs)
                Try

                    Dim testo As String =
                        "AppDomain UnhandledException @ " & Date.Now.ToString() & vbCrLf &
                        e.ExceptionObject.ToString()

                    File.WriteAllText(
                        Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ultimo_crash.log"),
                        testo)

                Catch
                    ' Best effort.
                End Try
            End Sub

        AddHandler Application.ThreadException,
            Sub(sender As Object, e As ThreadExceptionEventArgs)
                Try

                    Dim testo As String =
                        "Application.ThreadException @ " & Date.Now.ToString() & vbCrLf &
                        e.Exception.ToString()

                    File.WriteAllText(
                        Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ultimo_crash.log"),
                        testo)

                Catch
                    ' Best effort.
                End Try
            End Sub

        ' Inizializzazione indipendente dalla UI: configurazione applicativa
        ' caricata una volta sola qui, cosi' vale per tutte le modalita'
        ' (servizio e GUI).
        Dim erroreConfig As String = M00_Avvio.Inizializza()

        ' Estrazione del bundle, eseguita prima della UI.
        Try
            M17_BundleEstrazione.EstraiBundle()
        Catch
            ' Il bundle e' un plus: un errore qui non deve bloccare
            ' l'avvio dell'app.
        End Try

        ' Avvio come servizio silenzioso (rilanciato dal servizio Windows)
        If ArgomentiContengono(argomenti, "--servizio") Then

            Dim servizio As New ServizioBackup()
            ServiceBase.Run(servizio)
            Return

        End If

        ' Auto-installer: saltato se presente --no-install.
        ' Comportamento normale: prompt di installazione.
        If ArgomentiContengono(argomenti, "--no-install") OrElse
           Not M16_AutoInstaller.ProponiInstallazione() Then

            ' Modalita' agente: apre FormAgente senza mostrare il form
            ' principale.
            If ArgomentiContengono(argomenti, "--agente") Then
                If erroreConfig.Length > 0 Then
                    Console.Error.WriteLine("Configurazione: " & erroreConfig)
                End If
                Application.Run(New FormAgente())
                Return
            End If

            ' Protegge da doppia istanza: se un'altra copia di GestoreCommesse
            ' e' gia' attiva, non aprire una nuova finestra
            ' ma chiede a quella esistente di mostrarsi ed esce pulita.
            Dim mutexCreato As Boolean
            mutexSingleInstance = New Mutex(True, NomeMutexSingleInstance, mutexCreato)

            If Not mutexCreato Then

                PostMessage(HWND_BROADCAST, WM_MOSTRA_FINESTRA, IntPtr.Zero, IntPtr.Zero)
                Return

            End If

            Try

                If erroreConfig.Length > 0 Then

                    MessageBox.Show(
                        "Errore di configurazione:" & vbCrLf & vbCrLf &
                        erroreConfig & vbCrLf & vbCrLf &
                        "Il programma si avvia comunque ma la maschera di configurazione" & vbCrLf &
                        "andrebbe sistemata prima di eseguire i backup.",
                        "GestoreCommesse",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)

                End If

                ' Modalita' GUI normale
                Application.Run(New FormPrincipale())

            Finally

                ' Sempre rilasciare il mutex, anche in caso di eccezione.
                Try : mutexSingleInstance.ReleaseMutex() : Catch : End Try
                mutexSingleInstance.Dispose()

            End Try

        End If

    End Sub


    ''' <summary>
    ''' Restituisce True se nella lista dei parametri esiste la stringa
    ''' esattamente uguale a quella cercata (case-insensitive).
    ''' </summary>
    Private Function ArgomentiContengono(ByVal argomenti() As String, ByVal valore As String) As Boolean

        If argomenti Is Nothing Then Return False

        For Each arg As String In argomenti
            If String.Equals(arg, valore, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False

    End Function


End Module
