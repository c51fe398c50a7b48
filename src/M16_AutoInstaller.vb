Imports System.IO

''' <summary>
''' Auto-installer user-space: modello Unity Hub / Discord.
'''
''' Cosa fa:
'''   - L'app puo' girare sia in modalita' "standalone" (folder estratto) sia
'''     gia' installata. All'avvio, ProponiInstallazione verifica con
'''     <see cref="StaGirandoDaInstallazione"/> se sta girando dalla posizione
'''     definitiva; se no, chiede all'utente se vuole installarla.
'''   - L'installazione copia l'intera cartella di pubblicazione in
'''     <c>%LocalAppData%\GestoreCommesse\</c> e ricrea lo shortcut nel menu Start.
'''   - Niente UAC, niente voci di registro Uninstall,
'''     niente admin privilege: opera interamente in user-space.
'''
''' Modello di installazione lato utente (PC di una collega non-tecnica):
'''   1. La collega riceve una cartella ZIP della pubblicazione.
'''   2. Estrae in <c>C:\Users\X\Desktop\GestoreCommesse\</c> (o ovunque).
'''   3. Al primo doppio-click, l'app gira in modalita' standalone e chiede
'''      "Vuoi installare?". Al click sul Si, la cartella viene copiata in
'''      AppData e l'exe lanciato dalla nuova posizione.
'''   4. Da quel momento, l'icona vive nel menu Start dell'utente e la
'''      cartella originale puo' essere cancellata.
'''   5. Per installare il servizio di backup notturno c'e' un pulsante
'''      apposito nella tab Backup ricorrenti dell'app (prompt UAC).
''' </summary>
Public Module M16_AutoInstaller

    ''' <summary>
    ''' Folder name under LocalAppData. It is also the Start-menu shortcut name and the caption of
    ''' the error and warning boxes.
    ''' </summary>
    Public Const NomeCartellaApp As String = "GestoreCommesse"
    Public Const NomeEseguibile As String = "GestoreCommesse.exe"

    ''' <summary>Cartella di installazione standard: %LocalAppData%\GestoreCommesse\</summary>
    Public Function CartellaInstallazione() As String
        ' LocalApplicationData is per user, so writing here needs no elevation. Each Windows user
        ' gets a separate install.
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            NomeCartellaApp)
    End Function

    ''' <summary>Percorso completo dell'eseguibile nella cartella di installazione.</summary>
    Public Function PercorsoExeInstallato() As String
        Return Path.Combine(CartellaInstallazione(), NomeEseguibile)
    End Function

    ''' <summary>Percorso dell'eseguibile in cui gira il processo corrente.</summary>
    Public Function PercorsoExeCorrente() As String
        Try
            ' The entry assembly's location is the exe path on Windows and under Mono. If it is
            ' empty, the main module of the process is tried next.
            Dim exeCorrente As String = Reflection.Assembly.GetEntryAssembly().Location
            If Not String.IsNullOrEmpty(exeCorrente) Then
                Return exeCorrente
            End If
        Catch
        End Try

        Try
            Return Process.GetCurrentProcess().MainModule.FileName
        Catch
            ' An empty result means the path is unknown. StaGirandoDaInstallazione then reports
            ' False, and EseguiInstallazione throws.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True se l'app sta girando direttamente dalla cartella di installazione definitiva.
    ''' </summary>
    Public Function StaGirandoDaInstallazione() As Boolean
        Dim exeCorrente As String = PercorsoExeCorrente()
        If String.IsNullOrEmpty(exeCorrente) Then Return False
        ' Paths are compared ignoring case, as Windows paths are. The full exe path must match, so
        ' a renamed exe inside the install folder counts as not installed.
        Return String.Equals(exeCorrente, PercorsoExeInstallato(),
                             StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Chiede all'utente se vuole installare l'app. Se accetta:
    ''' copia l'intera cartella corrente in %LocalAppData%\GestoreCommesse\,
    ''' crea lo shortcut nel menu Start, lancia la nuova copia e ritorna True.
    ''' Se rifiuta o l'install fallisce -> continua con l'avvio standalone (False).
    ''' Se l'app sta gia girando dalla posizione definitiva non chiede nulla.
    ''' </summary>
    Public Function ProponiInstallazione() As Boolean
        ' Already running from the install folder, so no prompt is shown. False lets the caller
        ' continue the normal startup.
        If StaGirandoDaInstallazione() Then Return False

        ' The default button is Yes, so pressing Enter accepts the install.
        Dim risp As DialogResult = MessageBox.Show(
            "Vuoi installare GestoreCommesse sul PC?" & vbCrLf & vbCrLf &
            "Posizione: " & CartellaInstallazione() & vbCrLf & vbCrLf &
            "L'app verra' copiata in AppData\Local (niente UAC, niente registro)." & vbCrLf &
            "Da qui potrai poi installare il servizio di backup notturno." & vbCrLf & vbCrLf &
            "Premi 'No' per eseguire l'app senza installarla.",
            "GestoreCommesse - installazione",
            MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

        ' No keeps the app running from its current folder, and nothing is copied.
        If risp <> DialogResult.Yes Then Return False

        Try
            EseguiInstallazione()
        Catch ex As Exception
            MessageBox.Show(
                "Errore durante l'installazione:" & vbCrLf & ex.Message & vbCrLf & vbCrLf &
                "L'app continuera' a girare dalla posizione attuale.",
                NomeCartellaApp, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Files copied before the failure stay in the install folder. The current instance
            ' keeps running from where it is.
            Return False
        End Try

        ' Lancia la nuova copia dalla cartella di installazione.
        Try
            ' Shell execute starts the installed copy as a separate process, with the install
            ' folder as working directory. This process is not closed here.
            Process.Start(New ProcessStartInfo() With {
                .FileName = PercorsoExeInstallato(),
                .WorkingDirectory = CartellaInstallazione(),
                .UseShellExecute = True
            })
        Catch ex As Exception
            MessageBox.Show(
                "Installazione riuscita ma non sono riuscito a lanciare la nuova copia:" & vbCrLf &
                ex.Message,
                NomeCartellaApp, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' True is returned once the copy succeeded, whether or not the new copy could be started.
        ' The caller decides what to do with the current instance.
        Return True
    End Function

    '''-----------------------------------------------------------------------------------
    ''' Esegue la copia della cartella corrente in %LocalAppData%\GestoreCommesse\
    ''' e crea lo shortcut nel menu Start (per Cerca di Windows).
    ''' Idempotente: se gira gia dalla cartella di install non fa nulla.
    '''-----------------------------------------------------------------------------------
    Private Sub EseguiInstallazione()
        Dim cartellaLocal As String = CartellaInstallazione()
        Dim exeCorrente As String = PercorsoExeCorrente()
        ' The copy is refused when the source folder is unknown. ProponiInstallazione catches this
        ' and shows the message.
        If String.IsNullOrEmpty(exeCorrente) Then
            Throw New InvalidOperationException("Impossibile determinare il percorso dell'eseguibile corrente.")
        End If
        Dim cartellaCorrente As String = Path.GetDirectoryName(exeCorrente)

        ' Crea la cartella target.
        If Not Directory.Exists(cartellaLocal) Then
            Directory.CreateDirectory(cartellaLocal)
        End If

        ' Copia tutto il contenuto della cartella corrente (eccetto eventuali .pdb
        ' di debug e i file di log) usando una copia ricorsiva.
        If Not String.Equals(Path.GetFullPath(cartellaCorrente), Path.GetFullPath(cartellaLocal),
                             StringComparison.OrdinalIgnoreCase) Then
            ' Full paths are compared, so different spellings of the same folder do not copy a
            ' folder onto itself. When the folders are equal, nothing is copied and no shortcut is
            ' made.
            CopiaRicorsiva(cartellaCorrente, cartellaLocal)

            ' Shortcut nel menu Start
            Try
                ' A shortcut failure is swallowed, and the install still counts as successful.
                CreaShortcutMenuStart()
            Catch
                ' Non bloccante: l'app puo' comunque girare senza shortcut.
            End Try
        End If
    End Sub

    '''-----------------------------------------------------------------------------------
    ''' Copia ricorsiva di source -> dest.
    ''' Esclude .pdb e *.log presenti nella cartella sorgente.
    ''' Se dest e' gia popolata, sovrascrive.
    '''-----------------------------------------------------------------------------------
    Private Sub CopiaRicorsiva(sorgente As String, dest As String)
        ' The destination folder is created at every level as the recursion descends.
        If Not Directory.Exists(dest) Then Directory.CreateDirectory(dest)

        For Each fileSorgente As String In Directory.GetFiles(sorgente)
            Dim nomeFile As String = Path.GetFileName(fileSorgente)
            ' .pdb and .log files are skipped at every depth, not only in the top folder.
            If nomeFile.EndsWith(".pdb", StringComparison.OrdinalIgnoreCase) Then Continue For
            If nomeFile.EndsWith(".log", StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim nomeDestFile As String = Path.Combine(dest, nomeFile)
            ' Non sovrascrivere la configurazione dell'utente se esiste gia.
            If nomeFile.Equals("configurazione.xml", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(nomeDestFile) Then
                Continue For
            End If

            ' Every other existing file is overwritten. Files in the destination that are absent
            ' from the source are left in place.
            File.Copy(fileSorgente, nomeDestFile, True)
        Next

        For Each dirSorgente As String In Directory.GetDirectories(sorgente)
            Dim nomeDir As String = Path.GetFileName(dirSorgente)
            ' Every subfolder is copied, with no depth limit.
            CopiaRicorsiva(dirSorgente, Path.Combine(dest, nomeDir))
        Next
    End Sub

    '''-----------------------------------------------------------------------------------
    ''' Crea uno shortcut in %AppData%\Microsoft\Windows\Start Menu\Programs\
    ''' verso l'eseguibile installato. Permette la ricerca Windows dell'app.
    ''' Usa l'oggetto COM WScript.Shell (nessuna dipendenza NuGet).
    '''-----------------------------------------------------------------------------------
    Private Sub CreaShortcutMenuStart()
        ' Programs is the per-user Start-menu folder. Saving again to the same .lnk name replaces
        ' the previous shortcut.
        Dim cartellaShortcut As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.Programs),
            NomeCartellaApp & ".lnk")

        ' Usa la COM dispinterface di WScript.Shell via Type.InvokeMember
        ' per restare senza dipendenze da pacchetto NuGet.
        Dim shellType As Type = Type.GetTypeFromProgID("WScript.Shell")
        ' If WScript.Shell is not registered, no shortcut is made and no error is raised.
        If shellType Is Nothing Then Return

        Dim oggettoShell As Object = Activator.CreateInstance(shellType)
        ' CreateShortcut only returns an object for the given .lnk path. Nothing is written to
        ' disk until Save is called.
        Dim sc As Object = shellType.InvokeMember("CreateShortcut",
                                                  Reflection.BindingFlags.InvokeMethod,
                                                  Nothing, oggettoShell, New Object() {cartellaShortcut})

        Dim scType As Type = sc.GetType()
        scType.InvokeMember("TargetPath", Reflection.BindingFlags.SetProperty, Nothing, sc, New Object() {PercorsoExeInstallato()})
        scType.InvokeMember("WorkingDirectory", Reflection.BindingFlags.SetProperty, Nothing, sc, New Object() {CartellaInstallazione()})
        ' ",0" selects the first icon stored in the installed exe.
        scType.InvokeMember("IconLocation", Reflection.BindingFlags.SetProperty, Nothing, sc, New Object() {PercorsoExeInstallato() & ",0"})
        scType.InvokeMember("Save", Reflection.BindingFlags.InvokeMethod, Nothing, sc, Nothing)
    End Sub

End Module
