''' <summary>Tab Backup Compressi: "Scansiona" e "Avvia compressione" (EseguiComprimiZona).</summary>
Public Class TestBackupCompressi

    ''' <summary>
    ''' Per-test root holding the projects, temp and archive folders configured in the constructor.
    ''' </summary>
    Private ReadOnly radice As String

    ''' <summary>
    ''' Every test starts from these settings: archives go to a separate destination, the zone
    ''' folder is deleted after compression, there is one attempt, no volume split, no password, and
    ''' no tray. The temp folder is created so that tests can assert it ends empty.
    ''' </summary>
    Public Sub New()
        PreparaDatabase()
        M00_Avvio.Inizializza()
        radice = NuovaCartella()
        M00_Avvio.CartellaProgetti = Path.Combine(radice, "progetti")
        M00_Avvio.CartellaTemporaneaLocale = Path.Combine(radice, "temp")
        M00_Avvio.CartellaDestinazioneCompressi = Path.Combine(radice, "archivio")
        Directory.CreateDirectory(M00_Avvio.CartellaTemporaneaLocale)
        M00_Avvio.ComprimiInStessaLocazione = False
        M00_Avvio.CancellaCartellaCompressa = True
        M00_Avvio.TentativiSuErrore = 1
        M00_Avvio.SplitVolumi = ""
        M00_Avvio.PasswordArchivio = ""
        M00_Avvio.MinimizzaInTray = False
    End Sub

    <Fact>
    Public Sub Scansiona_DalPulsanteConFiltroMesiSuDataDelMarker()
        ' Thirty months old, well past the 24-month filter set on the form. The filter works on
        ' the zone's marker date.
        Dim vecchia = Date.Now.AddMonths(-30)
        CreaZona(M00_Avvio.CartellaProgetti, "100/ZonaDiretta", vecchia)
        CreaZona(M00_Avvio.CartellaProgetti, "100/Tav/Rev/ZonaProfonda", vecchia)
        CreaZona(M00_Avvio.CartellaProgetti, "100/Tav/Rev/ZonaProfonda/interna", vecchia)
        CreaZona(M00_Avvio.CartellaProgetti, "200/ZonaRecente", Date.Now.AddMonths(-1))
        CreaZona(M00_Avvio.CartellaProgetti, "Archivio/ZonaNonCommessa", vecchia)
        ' MySQL is left unconfigured for this form.
        M00_Avvio.MySqlPasswordCifrata = ""

        ConForm(Function() New FormPrincipale(),
            Async Function(f)
                f.tabPrincipale.SelectedTab = f.paginaBackupCompressi
                f.numMesiFiltroBackup.Value = 24
                f.btnScansiona.PerformClick()
                ' The label reaching "2 zone" signals that the scan has finished filling the grid.
                Await AttendiFinche(Function() f.lblConteggio.Text = "2 zone")
                Dim righe = f.grigliaCommesse.Rows.Cast(Of DataGridViewRow)().
                    Select(Function(r) $"{r.Cells(f.colNomeCommessa.Index).Value}|{r.Cells(f.colSottoCartelleBackup.Index).Value}|{r.Cells(f.colNomeZonaBackup.Index).Value}").
                    OrderBy(Function(s) s).ToList()
                ' Only the two old zones under 100 survive. The nested "interna", the
                ' one-month-old zone and the zone under Archivio are left out, and a zone directly
                ' under its commessa shows the placeholder text in the sub-folders column.
                Assert.Equal({"100|(diretto sotto commessa)|ZonaDiretta", "100|Tav/Rev|ZonaProfonda"}, righe)
                ' Each grid row carries its ZonaArchiviabile in Tag.
                Dim zona = CType(f.grigliaCommesse.Rows(0).Tag, M02_ScansioneCartelle.ZonaArchiviabile)
                Assert.StartsWith("100/", zona.PercorsoRelativo)
            End Function)
    End Sub

    ''' <summary>
    ''' Rescans the projects folder on every call. Single throws if zero or several zones have that
    ''' relative path.
    ''' </summary>
    Private Function Zona(relativo As String) As M02_ScansioneCartelle.ZonaArchiviabile
        Return M02_ScansioneCartelle.ScansionaCartellaProgetti(M00_Avvio.CartellaProgetti).Single(Function(z) z.PercorsoRelativo = relativo)
    End Function

    ''' <summary>
    ''' Creates the form on the UI thread when none is passed, runs the private EseguiComprimiZona
    ''' through reflection on a pool thread, and blocks until its result is ready.
    ''' </summary>
    Private Function Comprimi(zona As M02_ScansioneCartelle.ZonaArchiviabile, Optional form As FormPrincipale = Nothing) As FormPrincipale.EsitoBackupZona
        form = If(form, CreaSuUi(Function() New FormPrincipale()))
        ' Come il pulsante: Task.Run(Function() EseguiComprimiZona(zona))
        Return Task.Run(Function() CType(Chiama(GetType(FormPrincipale), form, "EseguiComprimiZona", zona), Task(Of FormPrincipale.EsitoBackupZona))).GetAwaiter().GetResult()
    End Function

    <Fact>
    Public Sub AvviaCompressione_ComeIlPulsanteDopoIlSi_ArchivioNellaStrutturaReplicataEOriginaleRimosso()
        Dim cartella = CreaZona(M00_Avvio.CartellaProgetti, "100/Tav/Rev/ZonaA")
        Dim form = CreaSuUi(Function() New FormPrincipale())

        Dim esito = Comprimi(Zona("100/Tav/Rev/ZonaA"), form)

        Assert.True(esito.Successo, esito.Messaggio)
        Assert.Equal(1, esito.TentativiEseguiti)
        ' The destination mirrors the zone's relative folders: 100/Tav/Rev plus ZonaA.7z. Inside
        ' the archive, the entries keep the full relative path.
        Dim archivio = Path.Combine(M00_Avvio.CartellaDestinazioneCompressi, "100", "Tav", "Rev", "ZonaA.7z")
        Assert.True(File.Exists(archivio))
        Dim elenco = ElencoArchivio(archivio)
        Assert.Contains("Path = 100/Tav/Rev/ZonaA/dati/percorsi.nc", elenco)
        Assert.Contains("Path = 100/Tav/Rev/ZonaA/workzone.ini", elenco)
        ' Because CancellaCartellaCompressa is True, the source folder is gone, and the temp
        ' folder holds no leftover archive.
        Assert.False(Directory.Exists(cartella))
        Assert.Empty(Directory.GetFiles(M00_Avvio.CartellaTemporaneaLocale))
        Assert.Contains("Hash verificato a destinazione: OK", form.txtLog.Text)
        ' The log_backup row records the outcome "ok" and the final archive path for the zone.
        Assert.Equal("ok|" & archivio, CStr(Scalare("SELECT CONCAT(esito, '|', archivio_destinazione) FROM log_backup WHERE percorso_relativo = '100/Tav/Rev/ZonaA'")))
    End Sub

    <Fact>
    Public Sub AvviaCompressione_ComeIlPulsanteDopoIlSi_AccantoAllaZonaEOriginaleTenuto()
        Dim cartella = CreaZona(M00_Avvio.CartellaProgetti, "100/Tav/ZonaB")
        ' Compressing in the same location puts ZonaB.7z beside the zone folder under the projects
        ' tree; the destination folder is never created, and the original is kept.
        M00_Avvio.ComprimiInStessaLocazione = True
        M00_Avvio.CancellaCartellaCompressa = False

        Dim esito = Comprimi(Zona("100/Tav/ZonaB"))

        Assert.True(esito.Successo, esito.Messaggio)
        Assert.True(File.Exists(Path.Combine(M00_Avvio.CartellaProgetti, "100", "Tav", "ZonaB.7z")))
        Assert.True(File.Exists(Path.Combine(cartella, "workzone.ini")))
        Assert.False(Directory.Exists(M00_Avvio.CartellaDestinazioneCompressi))
    End Sub

    <Fact>
    Public Sub AvviaCompressione_ComeIlPulsanteDopoIlSi_VolumiSplitCopiatiEVerificati()
        Dim cartella = CreaZona(M00_Avvio.CartellaProgetti, "300/ZonaGrande")
        ' The upper bound 40000 gives 40001 random bytes from seed 7. This data barely compresses,
        ' so with 16k volumes the archive needs .001 to .003.
        Dim casuale(40000) As Byte
        Call New Random(7).NextBytes(casuale)
        File.WriteAllBytes(Path.Combine(cartella, "dati", "casuale.bin"), casuale)
        M00_Avvio.SplitVolumi = "16k"

        Dim esito = Comprimi(Zona("300/ZonaGrande"))

        Assert.True(esito.Successo, esito.Messaggio)
        Dim volumi = Directory.GetFiles(Path.Combine(M00_Avvio.CartellaDestinazioneCompressi, "300")).Select(Function(v) Path.GetFileName(v)).OrderBy(Function(v) v).ToArray()
        Assert.Equal({"ZonaGrande.7z.001", "ZonaGrande.7z.002", "ZonaGrande.7z.003"}, volumi)
        ' Listing through the first volume shows the content of the whole split archive.
        Assert.Contains("Path = 300/ZonaGrande/dati/casuale.bin", ElencoArchivio(Path.Combine(M00_Avvio.CartellaDestinazioneCompressi, "300", "ZonaGrande.7z.001")))
        Assert.Empty(Directory.GetFiles(M00_Avvio.CartellaTemporaneaLocale))
    End Sub

    <Fact>
    Public Sub AvviaCompressione_ComeIlPulsanteDopoIlSi_TentativoFallitoRipetutoERiportato()
        Dim cartella = CreaZona(M00_Avvio.CartellaProgetti, "400/ZonaC")
        ' La destinazione passa sotto un file: la copia non puo' riuscire.
        File.WriteAllText(Path.Combine(radice, "blocco"), "")
        ' Creating a folder under a regular file fails, so the copy to the destination fails on
        ' every attempt.
        M00_Avvio.CartellaDestinazioneCompressi = Path.Combine(radice, "blocco", "archivio")
        M00_Avvio.TentativiSuErrore = 3

        Dim esito = Comprimi(Zona("400/ZonaC"))

        Assert.False(esito.Successo)
        ' All 3 configured attempts run. After that, the original folder is kept, temp is emptied
        ' and log_backup records "errore".
        Assert.Equal(3, esito.TentativiEseguiti)
        Assert.StartsWith("Copia con verifica hash fallita", esito.Messaggio)
        Assert.True(Directory.Exists(cartella))
        Assert.Empty(Directory.GetFiles(M00_Avvio.CartellaTemporaneaLocale))
        Assert.Equal("errore", CStr(Scalare("SELECT esito FROM log_backup WHERE nome_zona = 'ZonaC'")))
    End Sub

End Class
