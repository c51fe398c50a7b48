Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography

''' <summary>
''' Estrazione idempotente degli asset embedded dall'exe.
'''
''' Strategia "single-file extraction":
'''   - Le dipendenze native finiscono come EmbeddedResource: il framework
'''     .NET non puo caricare DLL nativi da risorse, quindi vanno estratti
'''     in una cartella accanto all'exe.
'''   - L'estrazione avviene all'avvio dell'app, in modo idempotente: confronta
'''     <c>SHA256</c> della risorsa con quello del file gia estratto,
'''     ri-scrive solo se le firme differiscono o se il file manca.
'''   - Niente MSIX (no AppxManifest, no Windows 10 1809+): distribuiamo come
'''     folder piano, scaricabile da qualunque PC con .NET Framework 4.8 installato.
''' </summary>
Public Module M17_BundleEstrazione

    ' Nomi coerenti con il RootNamespace e con i path nel .vbproj.
    Public Const PrefissoStrumenti As String = "Bundle.Strumenti."
    ''' <summary>
    ''' The prefix ends with a dot, so the whole prefix, dot included, is stripped before names are
    ''' mapped to paths.
    ''' </summary>
    Public Const PrefissoRisorse As String = "Bundle.Risorse."
    '''-----------------------------------------------------------------------------------
    ''' Marker-file version-based per il bundle versionato.
    ''' Il file si trova in <DestRadice>\.bundle-version e contiene la sola stringa
    ''' di versione (es. "20260520.1551"). Se al boot il marker esiste e contiene la
    ''' stessa versione dell'exe corrente, l'estrazione e skippata.
    ''' Se il marker non esiste o contiene una versione diversa (upgrade), la destinazione
    ''' viene svuotata e ri-estratta da zero. Indipendente dalla ricostruzione framework
    ''' .NET che cambia gli hash delle DLL embedded (cause di estrazione ripetuta).
    '''-----------------------------------------------------------------------------------
    Public Const NomeFileMarkerVersione As String = ".bundle-version"

    '''-----------------------------------------------------------------------------------
    ''' Estrae gli asset embedded (strumenti + risorse) nella cartella
    ''' dell'app. Da chiamare al boot, prima di qualsiasi uso delle dipendenze.
    ''' Idempotente per strumenti e risorse; vera invalidazione cache per le risorse
    ''' quando ne cambiamo il contenuto.
    '''-----------------------------------------------------------------------------------
    Public Function EstraiBundle() As Boolean
        ' BaseDirectory is the application folder, so both extraction roots sit beside the exe and
        ' need write access there.
        Dim cartellaBase As String = AppDomain.CurrentDomain.BaseDirectory

        ' Estrazione in `<cartellaBase>/Strumenti/...` (es. 7zip\7z.exe)
        Dim destStrumenti As String = Path.Combine(cartellaBase, "Strumenti")
        ' Strumenti files are compared one by one by hash. Changes here do not affect the return
        ' value and do not clear the WebView2 cache.
        EstraiBundleIdempotente(PrefissoStrumenti, destStrumenti)

        ' Estrazione in `<cartellaBase>/Risorse/...` con marker version-based: estrazione
        ' idempotente "version-based" invece che per hash singolo file, resistente alle
        ' ricostruzioni framework che cambiano gli hash delle DLL embedded.
        Dim destRisorse As String = Path.Combine(cartellaBase, "Risorse")
        ' VersioneApplicazione is checked for equality against the marker. Any change to it, not
        ' only an increase, empties Risorse and extracts it again on the next start.
        ' True only when Risorse was emptied and extracted again in this run.
        Dim bundleAggiornato As Boolean = EstraiBundleVersionato(PrefissoRisorse, destRisorse, VersioneApplicazione)

        ' Se il bundle e stato aggiornato, invalida la cache WebView2 per forzare il caricamento delle risorse nuove.
        If bundleAggiornato Then
            ' Clearing the cache only after a new extraction keeps WebView2 from serving cached
            ' copies of the old resources.
            InvalidaCacheWebView2(cartellaBase)
        End If
        Return bundleAggiornato
    End Function

    '''-----------------------------------------------------------------------------------
    ''' Estrae tutte le risorse embedded il cui nome inizia per <paramref name="prefisso"/>
    ''' in <paramref name="cartellaDestRadice"/>, mantenendo la struttura relativa
    ''' delle sottocartelle. Confronta SHA256 in-memory con il file gia estratto:
    ''' scrive solo se differiscono. Versione idempotente (usata per `Strumenti/`
    ''' dove le firme sono stabili dopo ogni upgrade).
    '''-----------------------------------------------------------------------------------
    Private Sub EstraiBundleIdempotente(prefisso As String, cartellaDestRadice As String)
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim nomiRisorse() As String = asm.GetManifestResourceNames()

        For Each nomeRisorsa As String In nomiRisorse
            ' Ordinal comparison, so the prefix match is case-sensitive.
            If Not nomeRisorsa.StartsWith(prefisso, StringComparison.Ordinal) Then Continue For

            ' Example: "Bundle.Strumenti.BBE.AdoNet.dll" maps to "BBE\AdoNet.dll" under the
            ' destination root.
            Dim percorsoRelativo As String = CalcolaPercorsoRelativo(nomeRisorsa, prefisso)
            Dim percorsoFileTarget As String = Path.Combine(cartellaDestRadice, percorsoRelativo)

            ' Crea la cartella target se non esiste.
            Try
                Dim cartellaFileTarget As String = Path.GetDirectoryName(percorsoFileTarget)
                If Not String.IsNullOrEmpty(cartellaFileTarget) AndAlso Not Directory.Exists(cartellaFileTarget) Then
                    Directory.CreateDirectory(cartellaFileTarget)
                End If

                ' Se il file gia esiste E gli hash coincidono, skip.
                If File.Exists(percorsoFileTarget) AndAlso HashUguale(asm, nomeRisorsa, percorsoFileTarget) Then
                    Continue For
                End If

                ' Scrive il file estratto.
                EstraiSuFile(asm, nomeRisorsa, percorsoFileTarget)
            Catch
                ' Avvio robusto: se il file e bloccato (es. processo padre ancora attivo
                '  su Strumenti in fase di rollback), ignoriamo e proseguiamo.
            End Try
        Next
    End Sub

    '''-----------------------------------------------------------------------------------
    ''' Estrae il bundle versionato in <paramref name="cartellaDestRadice"/>.
    ''' Idempotenza basata sul marker-file .bundle-version:
    '''   - Se il marker esiste ed il suo contenuto eq `versioneCorrente` -> skip totale
    '''     (niente cancellazione, niente ri-estrazione, niente lock issues).
    '''   - Se il marker non esiste o ha valore diverso -> la cartella destinazione
    '''     viene cancellata, ri-creata e tutte le risorse del prefisso ri-estratte da
    '''     zero. Al termine il marker viene aggiornato.
    ''' Version-based è il modo più robusto per gestire il caso "utente esegue nuova
    ''' versione dalla stessa cartella": l'exe è cambiato ma gli hash delle DLL possono
    ''' variare tra build anche senza cambio di codice applicativo.
    '''-----------------------------------------------------------------------------------
    Private Function EstraiBundleVersionato(prefisso As String, cartellaDestRadice As String, versioneCorrente As String) As Boolean
        Dim percorsoMarker As String = Path.Combine(cartellaDestRadice, NomeFileMarkerVersione)

        ' Idempotenza: se il marker esiste ed ha la versione corrente, skip.
        If File.Exists(percorsoMarker) Then
            Try
                ' Trim keeps a trailing newline or spaces in the marker from forcing a new
                ' extraction. A read error falls through to extraction.
                Dim versioneSalvata As String = File.ReadAllText(percorsoMarker).Trim()
                If String.Equals(versioneSalvata, versioneCorrente, StringComparison.Ordinal) Then
                    Return False
                End If
            Catch
                ' Marker corrotto: prosegui con la re-estrazione.
            End Try
        End If

        ' Pulizia della cartella target per evitare DLL duplicate/orfane da versioni vecchie.
        ' Se il file e lockato (es. processo padre ancora attivo) ignoriamo e ri-estraiamo
        '  comunque: meglio qualche file vecchio che abortire al boot.
        Try
            If Directory.Exists(cartellaDestRadice) Then
                ' This also removes the old marker. A failed delete is ignored: leftover files
                ' remain, and those with a matching resource are overwritten below.
                Directory.Delete(cartellaDestRadice, True)
            End If
        Catch
        End Try
        ' This does nothing if the folder survived the delete.
        Directory.CreateDirectory(cartellaDestRadice)

        ' Estrai tutte le risorse embedded del prefisso.
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim nomiRisorse() As String = asm.GetManifestResourceNames()
        Dim tuttoEstratto As Boolean = True

        For Each nomeRisorsa As String In nomiRisorse
            If Not nomeRisorsa.StartsWith(prefisso, StringComparison.Ordinal) Then Continue For

            Dim percorsoRelativo As String = CalcolaPercorsoRelativo(nomeRisorsa, prefisso)
            Dim percorsoFileTarget As String = Path.Combine(cartellaDestRadice, percorsoRelativo)

            Try
                Dim cartellaFileTarget As String = Path.GetDirectoryName(percorsoFileTarget)
                If Not String.IsNullOrEmpty(cartellaFileTarget) AndAlso Not Directory.Exists(cartellaFileTarget) Then
                    Directory.CreateDirectory(cartellaFileTarget)
                End If
                ' Every resource is written here with no hash check, since the folder was meant to
                ' be empty.
                EstraiSuFile(asm, nomeRisorsa, percorsoFileTarget)
            Catch
                ' Avvio robusto: se qualcosa non va per una risorsa specifica, lo salta.
                tuttoEstratto = False
            End Try
        Next

        ' Aggiorna il marker alla versione corrente.
        Try
            ' The marker is written last. A run stopped midway leaves no marker or the old one, so
            ' the next start extracts everything again. A resource that failed leaves the marker
            ' unwritten too, so the next start tries again.
            If tuttoEstratto Then File.WriteAllText(percorsoMarker, versioneCorrente, Text.Encoding.UTF8)
        Catch
        End Try

        ' Returns True even when the delete or single writes failed, so the cache is still
        ' cleared.
        Return True
    End Function

    '''-----------------------------------------------------------------------------------
    ''' Calcola il percorso relativo dal nome di una EmbeddedResource.
    ''' Ricostruisce il path originale del file sorgente partendo dalla info
    ''' compilata nel manifesto delle risorse (nome risorsa con punti = separatore).
    '''-----------------------------------------------------------------------------------
    Private Function CalcolaPercorsoRelativo(nomeRisorsa As String, prefisso As String) As String
        ' Safe because callers pass only names already known to start with the prefix.
        Dim nomeSenzaPrefisso As String = nomeRisorsa.Substring(prefisso.Length)
        ' Il nome risorsa e nel formato `a.b.c`: le prime parti sono le cartelle,
        ' le ultime due sono nome ed estensione del file.
        ' Per ricostruire il path, riapplichiamo il backslash a tutti i punti
        ' eccetto l'ultimo che precede l'estensione.
        Dim parti() As String = nomeSenzaPrefisso.Split("."c)
        If parti.Length = 0 Then Return nomeSenzaPrefisso
        ' A name with no dot is returned unchanged, as a file in the root.
        If parti.Length = 1 Then Return parti(0)

        ' Es. "wkhtmltopdf.exe" diventa "wkhtmltopdf.exe" (start + ext).
        ' Es. "BBE.exe"        diventa "BBE.exe" (start + ext).
        ' Es. "BBE.AdoNet.dll" diventa "BBE\AdoNet.dll".
        ' Quindi: concatena start + "." + ext, poi sostituisci i punti
        ' intermedi con backslash.
        Dim nomeCompleto As String = parti(parti.Length - 2) & "." & parti(parti.Length - 1)
        ' Exactly two parts means a file directly in the destination root.
        If parti.Length = 2 Then
            ' Solo start + ext (file senza sottocartelle): es. wkhtmltopdf.exe
            Return nomeCompleto
        End If

        ' sottocartelle intermedie + start + "." + ext
        ' Es. parti = ["BBE", "AdoNet", "dll"] -> nomeCompleto="AdoNet.dll"
        ' Risultato: "BBE\AdoNet.dll"
        Dim sottoPercorsiIntermedi() As String = New String(parti.Length - 3) {}
        ' All parts except the last two become folders. Only the last dot survives, so "x.y.z.dll"
        ' becomes "x\y\z.dll". With ["BBE","AdoNet","dll"], the array has one slot, holding "BBE".
        Array.Copy(parti, 0, sottoPercorsiIntermedi, 0, parti.Length - 2)
        Dim restoPath As String = String.Join("\", sottoPercorsiIntermedi)
        Return restoPath & "\" & nomeCompleto
    End Function

    Private Sub EstraiSuFile(asm As Assembly, nomeRisorsa As String, percorsoTarget As String)
        Using flussoRisorsa As Stream = asm.GetManifestResourceStream(nomeRisorsa)
            ' A missing stream returns before the target is opened. No empty file is created and
            ' any existing file is left untouched.
            If flussoRisorsa Is Nothing Then Return
            ' Create truncates an existing file. FileShare.None makes the open fail while another
            ' process holds the file, and callers catch that.
            Using fs As New FileStream(percorsoTarget, FileMode.Create, FileAccess.Write, FileShare.None)
                flussoRisorsa.CopyTo(fs)
            End Using
        End Using
    End Sub

    Private Function HashUguale(asm As Assembly, nomeRisorsa As String, percorsoFile As String) As Boolean
        Try
            Dim hashRisorsa() As Byte = HashRisorsaEmbedded(asm, nomeRisorsa)
            Dim hashFile() As Byte = CalcolaHashFile(percorsoFile)
            ' A missing hash on either side counts as different, so the file gets rewritten.
            If hashRisorsa Is Nothing OrElse hashFile Is Nothing Then Return False
            If hashRisorsa.Length <> hashFile.Length Then Return False
            For i As Integer = 0 To hashRisorsa.Length - 1
                If hashRisorsa(i) <> hashFile(i) Then Return False
            Next
            Return True
        Catch
            ' Any read or hash error is treated as a mismatch.
            Return False
        End Try
    End Function

    Private Function HashRisorsaEmbedded(asm As Assembly, nomeRisorsa As String) As Byte()
        Using flussoRisorsa As Stream = asm.GetManifestResourceStream(nomeRisorsa)
            If flussoRisorsa Is Nothing Then Return Nothing
            Using sha As SHA256 = SHA256.Create()
                Return sha.ComputeHash(flussoRisorsa)
            End Using
        End Using
    End Function

    Private Function CalcolaHashFile(percorsoFile As String) As Byte()
        ' FileShare.Read lets other readers keep the file open while it is hashed.
        Using fs As New FileStream(percorsoFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using sha As SHA256 = SHA256.Create()
                Return sha.ComputeHash(fs)
            End Using
        End Using
    End Function

    '''-----------------------------------------------------------------------------------
    ''' Invalida (cancella) le sottocartelle di cache WebView2 note per forzare il
    ''' caricamento delle risorse embedded piu recenti.
    ''' Va chiamata SOLO quando il bundle e stato aggiornato (nuovo exe).
    '''-----------------------------------------------------------------------------------
    Public Sub InvalidaCacheWebView2(cartellaBase As String)
        ' No WebView2 data folder yet, for example on a first start, so there is nothing to clear.
        Dim wv2Dir As String = Path.Combine(cartellaBase, "WebView2_Data")
        If Not Directory.Exists(wv2Dir) Then Return

        ' Sottocartelle di cache standard.
        Dim sottoCartelle() As String = New String() {
            Path.Combine(wv2Dir, "EBWebView", "Default", "Cache"),
            Path.Combine(wv2Dir, "EBWebView", "Default", "Code Cache"),
            Path.Combine(wv2Dir, "EBWebView", "Default", "Service Worker"),
            Path.Combine(wv2Dir, "Default", "Cache"),
            Path.Combine(wv2Dir, "Default", "Code Cache"),
            Path.Combine(wv2Dir, "Default", "Service Worker")
        }

        ' Both profile layouts, with and without the EBWebView level, are covered. Only the cache,
        ' code cache and service worker folders are removed; the rest of the profile is kept.
        For Each cartella As String In sottoCartelle
            Try
                ' Each folder is handled separately, so one locked folder does not stop the others
                ' from being deleted.
                If Directory.Exists(cartella) Then Directory.Delete(cartella, True)
            Catch
                ' Se la cartella e lockata (Edge WebView2 ancora attivo) ignoriamo.
            End Try
        Next
    End Sub

End Module
