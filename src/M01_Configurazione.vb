' Keeps the program's global configuration in step with two stores: an XML file that holds only
' the five MySQL connection settings, and the database table reached through M08_DatabaseZone that
' holds every application setting. CaricaDaXml and SalvaSuXml read and write the file, while
' CaricaConfigurazioneDaDb and SalvaConfigurazioneSuDb move the application settings to and from
' the database using the same key names and the lowercase "true"/"false" form for flags.
' ProduciSnapshotConfigurazione captures all globals as strings; taking one snapshot before an
' edit and one after, then passing both to LoggaDifferenzeConfigurazione, writes an audit row per
' changed key with password values masked by MascheraSeSensibile.
Imports System.Xml

Public Module M01_Configurazione

    ' -----------------------------------------------------------------
    '  File XML minimale (solo parametri di connessione MySQL).
    '  Tutto il resto della configurazione vive nella tabella
    '  'configurazione_app' del DB.
    ' -----------------------------------------------------------------

    ''' <summary>
    ''' Carica dall'XML SOLO i parametri di connessione MySQL.
    ''' Tutto il resto della configurazione vive in 'configurazione_app'.
    ''' </summary>
    Public Sub CaricaDaXml(percorsoFile As String)
        Dim xdoc As New XmlDocument()
        ' Load throws if the file is missing or is not well-formed XML; nothing here catches it,
        ' so the caller sees the exception and no global has been changed yet.
        xdoc.Load(percorsoFile)
        Dim root = xdoc.SelectSingleNode("/Configurazione")
        ' A document whose root is not Configurazione leaves every connection global at its
        ' current value.
        If root Is Nothing Then Return

        ' Each read passes the current value as default, so a missing element keeps it; a present
        ' but empty element such as <MySqlHost/> still sets the host to an empty string, because
        ' LeggiTesto falls back only when the node is absent.
        MySqlHost = LeggiTesto(root, "MySqlHost", MySqlHost)
        ' The port behaves differently: an empty or non-numeric element, e.g.
        ' <MySqlPort>abc</MySqlPort>, keeps the current port.
        MySqlPort = LeggiIntero(root, "MySqlPort", MySqlPort)
        MySqlDatabase = LeggiTesto(root, "MySqlDatabase", MySqlDatabase)
        MySqlUtente = LeggiTesto(root, "MySqlUtente", MySqlUtente)
        MySqlPasswordCifrata = LeggiTesto(root, "MySqlPasswordCifrata", MySqlPasswordCifrata)
    End Sub

    ''' <summary>
    ''' Salva sull'XML SOLO i parametri di connessione MySQL.
    ''' </summary>
    Public Sub SalvaSuXml(percorsoFile As String)
        ' UTF8Encoding(False) writes UTF-8 without a byte order mark.
        Dim settings As New XmlWriterSettings() With {
            .Indent = True,
            .IndentChars = "  ",
            .Encoding = New System.Text.UTF8Encoding(False)
        }
        ' XmlWriter.Create replaces any existing file at the path; the Using block flushes and
        ' closes it even if a write throws.
        Using xwriter = XmlWriter.Create(percorsoFile, settings)
            xwriter.WriteStartDocument()
            xwriter.WriteStartElement("Configurazione")
            xwriter.WriteComment(" Solo parametri di connessione MySQL. Tutto il resto della" & vbCrLf &
                                 "       configurazione vive nella tabella 'configurazione_app' del DB. ")
            ' Element names match those read by CaricaDaXml, so a save followed by a load restores
            ' the same five values, with text values coming back trimmed.
            xwriter.WriteElementString("MySqlHost", MySqlHost)
            xwriter.WriteElementString("MySqlPort", MySqlPort.ToString())
            xwriter.WriteElementString("MySqlDatabase", MySqlDatabase)
            xwriter.WriteElementString("MySqlUtente", MySqlUtente)
            xwriter.WriteElementString("MySqlPasswordCifrata", MySqlPasswordCifrata)
            xwriter.WriteEndElement()
            xwriter.WriteEndDocument()
        End Using
    End Sub

    ''' <summary>
    ''' Snapshot corrente delle variabili globali di configurazione
    ''' (parametri di connessione MySQL e parametri applicativi).
    ''' </summary>
    Public Function ProduciSnapshotConfigurazione() As Dictionary(Of String, String)
        ' Keys compare case-insensitively, so a lookup with a key spelled in different case still
        ' finds the entry.
        Dim snap = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Unlike SalvaConfigurazioneSuDb, the snapshot also holds the five connection settings, so
        ' changes to them are audited too.
        snap("MySqlHost") = MySqlHost
        snap("MySqlPort") = MySqlPort.ToString()
        snap("MySqlDatabase") = MySqlDatabase
        snap("MySqlUtente") = MySqlUtente
        snap("MySqlPasswordCifrata") = MySqlPasswordCifrata
        snap("CartellaProgetti") = CartellaProgetti
        snap("CartellaTemporaneaLocale") = CartellaTemporaneaLocale
        snap("CartellaDestinazioneCompressi") = CartellaDestinazioneCompressi
        snap("CartellaLog") = CartellaLog
        snap("LivelloCompressione") = LivelloCompressione.ToString()
        snap("AlgoritmoCompressione") = AlgoritmoCompressione
        snap("DimensioneDizionario") = DimensioneDizionario
        ' Flags are lowercased to "true"/"false", the same form SalvaConfigurazioneSuDb stores, so
        ' two snapshots compare equal when nothing changed.
        snap("SolidMode") = SolidMode.ToString().ToLowerInvariant()
        snap("NumeroThread") = NumeroThread.ToString()
        snap("PasswordArchivio") = PasswordArchivio
        snap("CifraturaHeader") = CifraturaHeader.ToString().ToLowerInvariant()
        snap("SplitVolumi") = SplitVolumi
        snap("MesiFiltroBackup") = MesiFiltroBackup.ToString()
        snap("TentativiSuErrore") = TentativiSuErrore.ToString()
        snap("ComprimiInStessaLocazione") = ComprimiInStessaLocazione.ToString().ToLowerInvariant()
        snap("CancellaCartellaCompressa") = CancellaCartellaCompressa.ToString().ToLowerInvariant()
        snap("IntervalloScansioneMinuti") = IntervalloScansioneMinuti.ToString()
        snap("GiorniMaxAgentePulizia") = GiorniMaxAgentePulizia.ToString()
        snap("AvviaConWindows") = AvviaConWindows.ToString().ToLowerInvariant()
        snap("MinimizzaInTray") = MinimizzaInTray.ToString().ToLowerInvariant()
        snap("AbilitaBackupNotturno") = AbilitaBackupNotturno.ToString().ToLowerInvariant()
        snap("OrarioBackupNotturno") = OrarioBackupNotturno
        snap("CartellaNasBackup") = CartellaNasBackup
        Return snap
    End Function

    ''' <summary>
    ''' Maschera eventualmente un valore "sensibile" prima di scriverlo
    ''' nei log di audit. Le chiavi riconosciute come sensibili vengono
    ''' indicate con un placeholder per non salvare password in chiaro.
    ''' </summary>
    Public Function MascheraSeSensibile(chiave As String, valore As String) As String
        ' The key match below ignores case, so "passwordarchivio" is masked as well.
        Dim chiaviSensibili() As String = {"MySqlPasswordCifrata", "PasswordArchivio"}
        For Each c In chiaviSensibili
            If String.Equals(c, chiave, StringComparison.OrdinalIgnoreCase) Then
                ' A sensitive key reports only whether a value exists: Nothing or "" gives
                ' "(vuoto)", anything else "(***)", so a password change from "abc" to "xyz" is
                ' logged as "(***)" to "(***)".
                If String.IsNullOrEmpty(valore) Then Return "(vuoto)"
                Return "(***)"
            End If
        Next
        ' Non-sensitive values pass through unchanged, with Nothing turned into "".
        Return If(valore, "")
    End Function

#Region "Helper privati"

    Private Sub AssegnaTesto(coppie As Dictionary(Of String, String),
                             chiave As String,
                             assegnatore As Action(Of String))
        ' An absent key leaves the global untouched, so its in-code default survives.
        If coppie.ContainsKey(chiave) Then assegnatore(coppie(chiave))
    End Sub

    Private Sub AssegnaIntero(coppie As Dictionary(Of String, String),
                              chiave As String,
                              assegnatore As Action(Of Integer))
        Dim v As Integer
        ' A value that does not parse as Integer, e.g. "4a", is ignored just like a missing key.
        If coppie.ContainsKey(chiave) AndAlso Integer.TryParse(coppie(chiave), v) Then
            assegnatore(v)
        End If
    End Sub

    Private Sub AssegnaBooleano(coppie As Dictionary(Of String, String),
                                chiave As String,
                                assegnatore As Action(Of Boolean))
        If coppie.ContainsKey(chiave) Then
            ' Matching is case-insensitive and accepts only the listed tokens; any other text
            ' leaves the flag unchanged. A Nothing value makes ToLowerInvariant throw, which
            ' CaricaConfigurazioneDaDb catches and reports as False.
            Select Case coppie(chiave).ToLowerInvariant()
                Case "true", "1", "on", "yes" : assegnatore(True)
                Case "false", "0", "off", "no" : assegnatore(False)
            End Select
        End If
    End Sub

    Private Function LeggiTesto(radice As XmlNode, nomeNodo As String, valoreDefault As String) As String
        ' SelectSingleNode with a bare name looks only among the direct child elements of the
        ' given node.
        Dim n = radice.SelectSingleNode(nomeNodo)
        If n Is Nothing Then Return valoreDefault
        ' The text is trimmed, so surrounding spaces or line breaks in the XML never reach the
        ' globals.
        Return n.InnerText.Trim()
    End Function

    Private Function LeggiIntero(radice As XmlNode, nomeNodo As String, valoreDefault As Integer) As Integer
        Dim s = LeggiTesto(radice, nomeNodo, "")
        ' LeggiTesto is called with "" as default, so an absent node and an empty one both arrive
        ' here with length zero.
        If s.Length = 0 Then Return valoreDefault
        Dim v As Integer
        If Integer.TryParse(s, v) Then Return v
        Return valoreDefault
    End Function

#End Region


    ' =================================================================
    '  BRIDGE DB <-> VARIABILI GLOBALI
    ' =================================================================

    Public Async Function CaricaConfigurazioneDaDb() As Task(Of Boolean)
        ' Legge dalla tabella configurazione_app e popola le variabili
        ' globali della sessione. Best-effort: se il metodo restituisce
        ' Falso, la sessione rimane funzionale con i default in-code.
        Try
            ' The whole table is read once for NomePcEffettivo; each assignment below then picks
            ' its key from the returned dictionary.
            Dim cfg = Await M08_DatabaseZone.LeggiTuttaConfigurazione(NomePcEffettivo)
            ' Keys and the parsing helper chosen for each one mirror the entries written by
            ' SalvaConfigurazioneSuDb, so saved values load back into the same globals.
            AssegnaTesto(cfg, "CartellaProgetti", Sub(v) CartellaProgetti = v)
            AssegnaTesto(cfg, "CartellaTemporaneaLocale", Sub(v) CartellaTemporaneaLocale = v)
            AssegnaTesto(cfg, "CartellaDestinazioneCompressi", Sub(v) CartellaDestinazioneCompressi = v)
            AssegnaTesto(cfg, "CartellaLog", Sub(v) CartellaLog = v)
            AssegnaIntero(cfg, "LivelloCompressione", Sub(v) LivelloCompressione = v)
            AssegnaTesto(cfg, "AlgoritmoCompressione", Sub(v) AlgoritmoCompressione = v)
            AssegnaTesto(cfg, "DimensioneDizionario", Sub(v) DimensioneDizionario = v)
            AssegnaBooleano(cfg, "SolidMode", Sub(v) SolidMode = v)
            AssegnaIntero(cfg, "NumeroThread", Sub(v) NumeroThread = v)
            AssegnaTesto(cfg, "PasswordArchivio", Sub(v) PasswordArchivio = v)
            AssegnaBooleano(cfg, "CifraturaHeader", Sub(v) CifraturaHeader = v)
            AssegnaTesto(cfg, "SplitVolumi", Sub(v) SplitVolumi = v)
            AssegnaIntero(cfg, "MesiFiltroBackup", Sub(v) MesiFiltroBackup = v)
            AssegnaIntero(cfg, "TentativiSuErrore", Sub(v) TentativiSuErrore = v)
            AssegnaBooleano(cfg, "ComprimiInStessaLocazione", Sub(v) ComprimiInStessaLocazione = v)
            AssegnaBooleano(cfg, "CancellaCartellaCompressa", Sub(v) CancellaCartellaCompressa = v)
            AssegnaIntero(cfg, "IntervalloScansioneMinuti", Sub(v) IntervalloScansioneMinuti = v)
            AssegnaIntero(cfg, "GiorniMaxAgentePulizia", Sub(v) GiorniMaxAgentePulizia = v)
            AssegnaBooleano(cfg, "AvviaConWindows", Sub(v) AvviaConWindows = v)
            AssegnaBooleano(cfg, "MinimizzaInTray", Sub(v) MinimizzaInTray = v)
            AssegnaBooleano(cfg, "AbilitaBackupNotturno", Sub(v) AbilitaBackupNotturno = v)
            AssegnaTesto(cfg, "OrarioBackupNotturno", Sub(v) OrarioBackupNotturno = v)
            AssegnaTesto(cfg, "CartellaNasBackup", Sub(v) CartellaNasBackup = v)

            ' Risolvo subito i percorsi relativi rispetto all'eseguibile.
            CartellaProgetti = RisolviRelativoAdEseguibile(CartellaProgetti)
            ' Resolution runs even when the key was absent from the table, so in-code defaults are
            ' resolved too.
            CartellaTemporaneaLocale = RisolviRelativoAdEseguibile(CartellaTemporaneaLocale)
            CartellaDestinazioneCompressi = RisolviRelativoAdEseguibile(CartellaDestinazioneCompressi)
            CartellaLog = RisolviRelativoAdEseguibile(CartellaLog)

            Return True
        Catch
            ' Any exception, from the read, an assignment or a path resolution, returns False;
            ' globals already assigned before the failure keep their new values.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connection settings are not included here; they are stored only in the XML file handled by
    ''' SalvaSuXml.
    ''' </summary>
    Public Async Function SalvaConfigurazioneSuDb() As Task
        ' Scorre tutte le variabili globali e le salva nel DB.
        Dim valori = New Dictionary(Of String, String) From {
            {"CartellaProgetti", CartellaProgetti},
            {"CartellaTemporaneaLocale", CartellaTemporaneaLocale},
            {"CartellaDestinazioneCompressi", CartellaDestinazioneCompressi},
            {"CartellaLog", CartellaLog},
            {"LivelloCompressione", LivelloCompressione.ToString()},
            {"AlgoritmoCompressione", AlgoritmoCompressione},
            {"DimensioneDizionario", DimensioneDizionario},
            {"SolidMode", SolidMode.ToString().ToLowerInvariant()},
            {"NumeroThread", NumeroThread.ToString()},
            {"PasswordArchivio", PasswordArchivio},
            {"CifraturaHeader", CifraturaHeader.ToString().ToLowerInvariant()},
            {"SplitVolumi", SplitVolumi},
            {"MesiFiltroBackup", MesiFiltroBackup.ToString()},
            {"TentativiSuErrore", TentativiSuErrore.ToString()},
            {"ComprimiInStessaLocazione", ComprimiInStessaLocazione.ToString().ToLowerInvariant()},
            {"CancellaCartellaCompressa", CancellaCartellaCompressa.ToString().ToLowerInvariant()},
            {"IntervalloScansioneMinuti", IntervalloScansioneMinuti.ToString()},
            {"GiorniMaxAgentePulizia", GiorniMaxAgentePulizia.ToString()},
            {"AvviaConWindows", AvviaConWindows.ToString().ToLowerInvariant()},
            {"MinimizzaInTray", MinimizzaInTray.ToString().ToLowerInvariant()},
            {"AbilitaBackupNotturno", AbilitaBackupNotturno.ToString().ToLowerInvariant()},
            {"OrarioBackupNotturno", OrarioBackupNotturno},
            {"CartellaNasBackup", CartellaNasBackup}
        }
        ' Exceptions from the database write are not caught and propagate to the awaiting caller.
        Await M08_DatabaseZone.SalvaTuttaConfigurazione(NomePcEffettivo, valori)
    End Function

    ''' <summary>
    ''' Returns the number of audit rows actually inserted.
    ''' </summary>
    Public Async Function LoggaDifferenzeConfigurazione(
            snapshotPrima As Dictionary(Of String, String),
            snapshotDopo As Dictionary(Of String, String)) As Task(Of Integer)
        ' Confronta i due snapshot e inserisce una riga di log per ogni
        ' chiave modificata. Le password sensibili vengono mascherate.
        Dim n = 0
        ' Only keys in the after-snapshot are visited, so a key present solely in the
        ' before-snapshot is never logged.
        For Each chiave In snapshotDopo.Keys
            ' A key missing from the before-snapshot is treated as "", so any non-empty new value
            ' counts as a change.
            Dim vecchio = If(snapshotPrima.ContainsKey(chiave), snapshotPrima(chiave), "")
            Dim nuovo = snapshotDopo(chiave)
            ' Ordinal comparison means a change of case alone, such as "C:\Log" to "c:\log", is
            ' logged.
            If String.Equals(vecchio, nuovo, StringComparison.Ordinal) Then Continue For
            Try
                Await M08_DatabaseZone.InserisciLogConfigurazione(
                    chiave,
                    MascheraSeSensibile(chiave, vecchio),
                    MascheraSeSensibile(chiave, nuovo))
                ' Counted only after a successful insert; a failed insert is skipped silently and
                ' the loop moves on. Example: if SolidMode went from "true" to "false" and
                ' NumeroThread from "4" to "8" but the second insert throws, the result is 1.
                n += 1
            Catch
                ' best-effort
            End Try
        Next
        Return n
    End Function

End Module
