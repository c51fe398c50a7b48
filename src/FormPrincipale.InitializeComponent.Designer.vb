Partial Public Class FormPrincipale
    Inherits Form

    ''' <summary>
    ''' Inizializza il contenuto della finestra.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New ComponentModel.Container()
        Dim stileCellaPercorso As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim stileCellaDimensione As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim risorse As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FormPrincipale))
        tabPrincipale = New TabControl()
        paginaConfigurazione = New TabPage()
        layoutConfigurazione = New TableLayoutPanel()
        groupPercorsi = New GroupBox()
        layoutPercorsi = New TableLayoutPanel()
        lblCartellaProgetti = New Label()
        txtCartellaProgetti = New TextBox()
        btnSfogliaCartellaProgetti = New Button()
        indCartellaProgetti = New Panel()
        lblCartellaTemporanea = New Label()
        txtCartellaTemporanea = New TextBox()
        btnSfogliaCartellaTemporanea = New Button()
        indCartellaTemporanea = New Panel()
        lblCartellaDestinazione = New Label()
        txtCartellaDestinazione = New TextBox()
        btnSfogliaCartellaDestinazione = New Button()
        indCartellaDestinazione = New Panel()
        lblCartellaLog = New Label()
        txtCartellaLog = New TextBox()
        btnSfogliaCartellaLog = New Button()
        indCartellaLog = New Panel()
        groupParametri7zip = New GroupBox()
        lblLivelloCompressione = New Label()
        numLivelloCompressione = New NumericUpDown()
        lblAlgoritmo = New Label()
        cmbAlgoritmo = New ComboBox()
        lblDizionario = New Label()
        cmbDizionario = New ComboBox()
        chkSolidMode = New CheckBox()
        lblThread = New Label()
        numThread = New NumericUpDown()
        lblThreadHint = New Label()
        chkCifraturaHeader = New CheckBox()
        lblPassword = New Label()
        txtPassword = New TextBox()
        chkMostraPassword = New CheckBox()
        lblSplitVolumi = New Label()
        txtSplitVolumi = New TextBox()
        lblSplitHint = New Label()
        groupParametriOperativi = New GroupBox()
        lblMesiFiltro = New Label()
        numMesiFiltro = New NumericUpDown()
        lblTentativi = New Label()
        numTentativi = New NumericUpDown()
        chkComprimiStessaLocazione = New CheckBox()
        chkCancellaCartellaCompressa = New CheckBox()
        groupCopiaZone = New GroupBox()
        lblQuestaPostazione = New Label()
        grigliaPostazioni = New DataGridView()
        colNomePc = New DataGridViewTextBoxColumn()
        colNomeAmichevole = New DataGridViewTextBoxColumn()
        colPercorsoUncPostazione = New DataGridViewTextBoxColumn()
        colSfogliaPercorso = New DataGridViewButtonColumn()
        colDataModifica = New DataGridViewTextBoxColumn()
        btnAggiungiPostazioneCorrente = New Button()
        btnAggiungiPostazioneVuota = New Button()
        btnRimuoviPostazione = New Button()
        btnSalvaPostazioni = New Button()
        btnRicaricaPostazioni = New Button()
        lblIntervalloScansione = New Label()
        numIntervalloScansione = New NumericUpDown()
        lblIntervalloHint = New Label()
        lblGiorniAgente = New Label()
        numGiorniAgente = New NumericUpDown()
        lblGiorniAgenteHint = New Label()
        groupMySql = New GroupBox()
        lblMySqlHost = New Label()
        txtMySqlHost = New TextBox()
        lblMySqlPort = New Label()
        numMySqlPort = New NumericUpDown()
        lblMySqlDatabase = New Label()
        txtMySqlDatabase = New TextBox()
        lblMySqlUtente = New Label()
        txtMySqlUtente = New TextBox()
        lblMySqlPassword = New Label()
        txtMySqlPassword = New TextBox()
        chkMostraPasswordMySql = New CheckBox()
        lblStatoPasswordMySql = New Label()
        btnTestConnessioneMySql = New Button()
        btnInizializzaDatabase = New Button()
        indMySql = New Panel()
        groupSistema = New GroupBox()
        chkAvviaConWindows = New CheckBox()
        chkMinimizzaInTray = New CheckBox()
        lblVersione = New Label()
        btnControllaAggiornamenti = New Button()
        pannelloPulsantiConfigurazione = New Panel()
        btnVerificaConfigurazione = New Button()
        btnSalvaConfigurazione = New Button()
        paginaBackupCompressi = New TabPage()
        grigliaCommesse = New DataGridView()
        colSelezionata = New DataGridViewCheckBoxColumn()
        colNomeCommessa = New DataGridViewTextBoxColumn()
        colSottoCartelleBackup = New DataGridViewTextBoxColumn()
        colNomeZonaBackup = New DataGridViewTextBoxColumn()
        colDimensione = New DataGridViewTextBoxColumn()
        colUltimaModifica = New DataGridViewTextBoxColumn()
        pannelloFiltroBackup = New Panel()
        lblMesiFiltroBackup = New Label()
        numMesiFiltroBackup = New NumericUpDown()
        btnScansiona = New Button()
        btnSelezionaTutto = New Button()
        btnDeselezionaTutto = New Button()
        lblConteggio = New Label()
        pannelloEsecuzione = New Panel()
        btnAvviaCompressione = New Button()
        barraAvanzamento = New ProgressBar()
        lblPercentuale = New Label()
        lblOperazioneCorrente = New Label()
        txtLog = New TextBox()
        paginaCopiaZone = New TabPage()
        vistaWebCopiaZone = New Microsoft.Web.WebView2.WinForms.WebView2()
        pannelloStatoCopiaZone = New Panel()
        lblStatoCopiaZone = New Label()
        paginaBackupRicorrenti = New TabPage()
        grigliaBackupRicorrente = New DataGridView()
        colBrCommessa = New DataGridViewTextBoxColumn()
        colBrPercorso = New DataGridViewTextBoxColumn()
        colBrZona = New DataGridViewTextBoxColumn()
        colBrWorkzoneMod = New DataGridViewTextBoxColumn()
        colBrUltimoBackup = New DataGridViewTextBoxColumn()
        colBrUltimoTentativo = New DataGridViewTextBoxColumn()
        colBrTentativiFalliti = New DataGridViewTextBoxColumn()
        colBrMessaggio = New DataGridViewTextBoxColumn()
        pannelloComandiBackupRicorrente = New Panel()
        btnEseguiBackupOra = New Button()
        btnAggiornaGrigliaBackup = New Button()
        lblStatoBackupRicorrente = New Label()
        pannelloConfigBackupRicorrente = New Panel()
        chkAbilitaBackupNotturno = New CheckBox()
        lblOrarioBackup = New Label()
        dtpOrarioBackup = New DateTimePicker()
        lblCartellaNas = New Label()
        txtCartellaNasBackup = New TextBox()
        btnSfogliaCartellaNas = New Button()
        btnSalvaConfigBackupRicorrente = New Button()
        pannelloStatoServizio = New Panel()
        lblTitoloServizio = New Label()
        lblStatoServizioCorrente = New Label()
        btnInstallaServizio = New Button()
        btnAvviaServizio = New Button()
        btnStopServizio = New Button()
        btnDisinstallaServizio = New Button()
        btnAggiornaStatoServizio = New Button()
        paginaAgente = New TabPage()
        txtLogAgente = New TextBox()
        pannelloComandiAgente = New Panel()
        btnEseguiCicloAgenteOra = New Button()
        btnPulisciLogAgente = New Button()
        lblStatoAgenteCorrente = New Label()
        paginaLog = New TabPage()
        grigliaLog = New DataGridView()
        colLogData = New DataGridViewTextBoxColumn()
        colLogPc = New DataGridViewTextBoxColumn()
        colLogUtente = New DataGridViewTextBoxColumn()
        colLogTipo = New DataGridViewTextBoxColumn()
        colLogEsito = New DataGridViewTextBoxColumn()
        colLogRiferimento = New DataGridViewTextBoxColumn()
        colLogMessaggio = New DataGridViewTextBoxColumn()
        pannelloFiltriLog = New Panel()
        lblFiltroTipoLog = New Label()
        cmbFiltroTipoLog = New ComboBox()
        lblFiltroDal = New Label()
        dtpFiltroDal = New DateTimePicker()
        lblFiltroAl = New Label()
        dtpFiltroAl = New DateTimePicker()
        lblFiltroContiene = New Label()
        txtFiltroContiene = New TextBox()
        btnAggiornaLog = New Button()
        btnRimuoviLogVecchi = New Button()
        btnCancellaTuttiLog = New Button()
        barraStato = New StatusStrip()
        lblStato = New ToolStripStatusLabel()
        lblStatoScansioneZone = New ToolStripStatusLabel()
        timerScansioneZone = New Timer(components)
        timerAgentePulizia = New Timer(components)
        timerStatoServizio = New Timer(components)
        iconaTrayPrincipale = New NotifyIcon(components)
        menuTrayPrincipale = New ContextMenuStrip(components)
        voceTrayApri = New ToolStripMenuItem()
        voceTrayEsci = New ToolStripMenuItem()
        tabPrincipale.SuspendLayout()
        paginaConfigurazione.SuspendLayout()
        layoutConfigurazione.SuspendLayout()
        groupPercorsi.SuspendLayout()
        layoutPercorsi.SuspendLayout()
        groupParametri7zip.SuspendLayout()
        CType(numLivelloCompressione, ComponentModel.ISupportInitialize).BeginInit()
        CType(numThread, ComponentModel.ISupportInitialize).BeginInit()
        groupParametriOperativi.SuspendLayout()
        CType(numMesiFiltro, ComponentModel.ISupportInitialize).BeginInit()
        CType(numTentativi, ComponentModel.ISupportInitialize).BeginInit()
        groupCopiaZone.SuspendLayout()
        CType(grigliaPostazioni, ComponentModel.ISupportInitialize).BeginInit()
        CType(numIntervalloScansione, ComponentModel.ISupportInitialize).BeginInit()
        CType(numGiorniAgente, ComponentModel.ISupportInitialize).BeginInit()
        groupMySql.SuspendLayout()
        CType(numMySqlPort, ComponentModel.ISupportInitialize).BeginInit()
        groupSistema.SuspendLayout()
        pannelloPulsantiConfigurazione.SuspendLayout()
        paginaBackupCompressi.SuspendLayout()
        CType(grigliaCommesse, ComponentModel.ISupportInitialize).BeginInit()
        pannelloFiltroBackup.SuspendLayout()
        CType(numMesiFiltroBackup, ComponentModel.ISupportInitialize).BeginInit()
        pannelloEsecuzione.SuspendLayout()
        paginaCopiaZone.SuspendLayout()
        CType(vistaWebCopiaZone, ComponentModel.ISupportInitialize).BeginInit()
        pannelloStatoCopiaZone.SuspendLayout()
        paginaBackupRicorrenti.SuspendLayout()
        CType(grigliaBackupRicorrente, ComponentModel.ISupportInitialize).BeginInit()
        pannelloComandiBackupRicorrente.SuspendLayout()
        pannelloConfigBackupRicorrente.SuspendLayout()
        pannelloStatoServizio.SuspendLayout()
        paginaAgente.SuspendLayout()
        pannelloComandiAgente.SuspendLayout()
        paginaLog.SuspendLayout()
        CType(grigliaLog, ComponentModel.ISupportInitialize).BeginInit()
        pannelloFiltriLog.SuspendLayout()
        barraStato.SuspendLayout()
        menuTrayPrincipale.SuspendLayout()
        Me.SuspendLayout()
        ' 
        ' tabPrincipale
        ' 
        tabPrincipale.Controls.Add(paginaConfigurazione)
        tabPrincipale.Controls.Add(paginaBackupCompressi)
        tabPrincipale.Controls.Add(paginaCopiaZone)
        tabPrincipale.Controls.Add(paginaBackupRicorrenti)
        tabPrincipale.Controls.Add(paginaAgente)
        tabPrincipale.Controls.Add(paginaLog)
        tabPrincipale.Dock = DockStyle.Fill
        tabPrincipale.Location = New Point(0, 0)
        tabPrincipale.Name = "tabPrincipale"
        tabPrincipale.Padding = New Point(12, 6)
        tabPrincipale.SelectedIndex = 0
        tabPrincipale.Size = New Size(1020, 736)
        tabPrincipale.TabIndex = 0
        ' 
        ' paginaConfigurazione
        ' 
        paginaConfigurazione.BackColor = SystemColors.Control
        paginaConfigurazione.Controls.Add(layoutConfigurazione)
        paginaConfigurazione.Location = New Point(4, 30)
        paginaConfigurazione.Name = "paginaConfigurazione"
        paginaConfigurazione.Size = New Size(1012, 702)
        paginaConfigurazione.TabIndex = 0
        paginaConfigurazione.Text = "Configurazione"
        ' 
        ' layoutConfigurazione
        ' 
        layoutConfigurazione.AutoScroll = True
        layoutConfigurazione.BackColor = SystemColors.Control
        layoutConfigurazione.ColumnCount = 1
        layoutConfigurazione.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        layoutConfigurazione.Controls.Add(groupPercorsi, 0, 0)
        layoutConfigurazione.Controls.Add(groupParametri7zip, 0, 1)
        layoutConfigurazione.Controls.Add(groupParametriOperativi, 0, 2)
        layoutConfigurazione.Controls.Add(groupCopiaZone, 0, 3)
        layoutConfigurazione.Controls.Add(groupMySql, 0, 4)
        layoutConfigurazione.Controls.Add(groupSistema, 0, 5)
        layoutConfigurazione.Controls.Add(pannelloPulsantiConfigurazione, 0, 6)
        layoutConfigurazione.Dock = DockStyle.Fill
        layoutConfigurazione.Location = New Point(0, 0)
        layoutConfigurazione.Name = "layoutConfigurazione"
        layoutConfigurazione.Padding = New Padding(12)
        layoutConfigurazione.RowCount = 7
        layoutConfigurazione.RowStyles.Add(New RowStyle())
        layoutConfigurazione.RowStyles.Add(New RowStyle())
        layoutConfigurazione.RowStyles.Add(New RowStyle())
        layoutConfigurazione.RowStyles.Add(New RowStyle())
        layoutConfigurazione.RowStyles.Add(New RowStyle())
        layoutConfigurazione.RowStyles.Add(New RowStyle())
        layoutConfigurazione.RowStyles.Add(New RowStyle())
        layoutConfigurazione.Size = New Size(1012, 702)
        layoutConfigurazione.TabIndex = 0
        ' 
        ' groupPercorsi
        ' 
        groupPercorsi.Controls.Add(layoutPercorsi)
        groupPercorsi.Dock = DockStyle.Top
        groupPercorsi.Location = New Point(15, 15)
        groupPercorsi.Margin = New Padding(3, 3, 3, 6)
        groupPercorsi.Name = "groupPercorsi"
        groupPercorsi.Size = New Size(965, 181)
        groupPercorsi.TabIndex = 0
        groupPercorsi.TabStop = False
        groupPercorsi.Text = "Percorsi Compressione backup"
        ' 
        ' layoutPercorsi
        ' 
        layoutPercorsi.ColumnCount = 4
        layoutPercorsi.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200F))
        layoutPercorsi.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        layoutPercorsi.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 56F))
        layoutPercorsi.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 28F))
        layoutPercorsi.Controls.Add(lblCartellaProgetti, 0, 0)
        layoutPercorsi.Controls.Add(txtCartellaProgetti, 1, 0)
        layoutPercorsi.Controls.Add(btnSfogliaCartellaProgetti, 2, 0)
        layoutPercorsi.Controls.Add(indCartellaProgetti, 3, 0)
        layoutPercorsi.Controls.Add(lblCartellaTemporanea, 0, 1)
        layoutPercorsi.Controls.Add(txtCartellaTemporanea, 1, 1)
        layoutPercorsi.Controls.Add(btnSfogliaCartellaTemporanea, 2, 1)
        layoutPercorsi.Controls.Add(indCartellaTemporanea, 3, 1)
        layoutPercorsi.Controls.Add(lblCartellaDestinazione, 0, 2)
        layoutPercorsi.Controls.Add(txtCartellaDestinazione, 1, 2)
        layoutPercorsi.Controls.Add(btnSfogliaCartellaDestinazione, 2, 2)
        layoutPercorsi.Controls.Add(indCartellaDestinazione, 3, 2)
        layoutPercorsi.Controls.Add(lblCartellaLog, 0, 3)
        layoutPercorsi.Controls.Add(txtCartellaLog, 1, 3)
        layoutPercorsi.Controls.Add(btnSfogliaCartellaLog, 2, 3)
        layoutPercorsi.Controls.Add(indCartellaLog, 3, 3)
        layoutPercorsi.Dock = DockStyle.Fill
        layoutPercorsi.Location = New Point(3, 19)
        layoutPercorsi.Name = "layoutPercorsi"
        layoutPercorsi.Padding = New Padding(8, 14, 8, 4)
        layoutPercorsi.RowCount = 4
        layoutPercorsi.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        layoutPercorsi.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        layoutPercorsi.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        layoutPercorsi.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        layoutPercorsi.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        layoutPercorsi.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        layoutPercorsi.Size = New Size(959, 159)
        layoutPercorsi.TabIndex = 0
        ' 
        ' lblCartellaProgetti
        ' 
        lblCartellaProgetti.Dock = DockStyle.Fill
        lblCartellaProgetti.Location = New Point(11, 14)
        lblCartellaProgetti.Name = "lblCartellaProgetti"
        lblCartellaProgetti.Size = New Size(194, 34)
        lblCartellaProgetti.TabIndex = 0
        lblCartellaProgetti.Text = "Cartella progetti:"
        lblCartellaProgetti.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtCartellaProgetti
        ' 
        txtCartellaProgetti.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txtCartellaProgetti.Location = New Point(211, 20)
        txtCartellaProgetti.Margin = New Padding(3, 6, 3, 6)
        txtCartellaProgetti.Name = "txtCartellaProgetti"
        txtCartellaProgetti.Size = New Size(653, 23)
        txtCartellaProgetti.TabIndex = 1
        ' 
        ' btnSfogliaCartellaProgetti
        ' 
        btnSfogliaCartellaProgetti.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        btnSfogliaCartellaProgetti.Location = New Point(870, 18)
        btnSfogliaCartellaProgetti.Margin = New Padding(3, 4, 3, 4)
        btnSfogliaCartellaProgetti.Name = "btnSfogliaCartellaProgetti"
        btnSfogliaCartellaProgetti.Size = New Size(50, 26)
        btnSfogliaCartellaProgetti.TabIndex = 2
        btnSfogliaCartellaProgetti.Text = "..."
        ' 
        ' indCartellaProgetti
        ' 
        indCartellaProgetti.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        indCartellaProgetti.BackColor = Color.Silver
        indCartellaProgetti.BorderStyle = BorderStyle.FixedSingle
        indCartellaProgetti.Location = New Point(926, 20)
        indCartellaProgetti.Margin = New Padding(3, 6, 3, 6)
        indCartellaProgetti.Name = "indCartellaProgetti"
        indCartellaProgetti.Size = New Size(22, 22)
        indCartellaProgetti.TabIndex = 3
        ' 
        ' lblCartellaTemporanea
        ' 
        lblCartellaTemporanea.Dock = DockStyle.Fill
        lblCartellaTemporanea.Location = New Point(11, 48)
        lblCartellaTemporanea.Name = "lblCartellaTemporanea"
        lblCartellaTemporanea.Size = New Size(194, 34)
        lblCartellaTemporanea.TabIndex = 4
        lblCartellaTemporanea.Text = "Cartella temporanea locale:"
        lblCartellaTemporanea.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtCartellaTemporanea
        ' 
        txtCartellaTemporanea.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txtCartellaTemporanea.Location = New Point(211, 54)
        txtCartellaTemporanea.Margin = New Padding(3, 6, 3, 6)
        txtCartellaTemporanea.Name = "txtCartellaTemporanea"
        txtCartellaTemporanea.Size = New Size(653, 23)
        txtCartellaTemporanea.TabIndex = 5
        ' 
        ' btnSfogliaCartellaTemporanea
        ' 
        btnSfogliaCartellaTemporanea.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        btnSfogliaCartellaTemporanea.Location = New Point(870, 52)
        btnSfogliaCartellaTemporanea.Margin = New Padding(3, 4, 3, 4)
        btnSfogliaCartellaTemporanea.Name = "btnSfogliaCartellaTemporanea"
        btnSfogliaCartellaTemporanea.Size = New Size(50, 26)
        btnSfogliaCartellaTemporanea.TabIndex = 6
        btnSfogliaCartellaTemporanea.Text = "..."
        ' 
        ' indCartellaTemporanea
        ' 
        indCartellaTemporanea.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        indCartellaTemporanea.BackColor = Color.Silver
        indCartellaTemporanea.BorderStyle = BorderStyle.FixedSingle
        indCartellaTemporanea.Location = New Point(926, 54)
        indCartellaTemporanea.Margin = New Padding(3, 6, 3, 6)
        indCartellaTemporanea.Name = "indCartellaTemporanea"
        indCartellaTemporanea.Size = New Size(22, 22)
        indCartellaTemporanea.TabIndex = 7
        ' 
        ' lblCartellaDestinazione
        ' 
        lblCartellaDestinazione.Dock = DockStyle.Fill
        lblCartellaDestinazione.Location = New Point(11, 82)
        lblCartellaDestinazione.Name = "lblCartellaDestinazione"
        lblCartellaDestinazione.Size = New Size(194, 34)
        lblCartellaDestinazione.TabIndex = 8
        lblCartellaDestinazione.Text = "Cartella destinazione compressi:"
        lblCartellaDestinazione.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtCartellaDestinazione
        ' 
        txtCartellaDestinazione.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txtCartellaDestinazione.Location = New Point(211, 88)
        txtCartellaDestinazione.Margin = New Padding(3, 6, 3, 6)
        txtCartellaDestinazione.Name = "txtCartellaDestinazione"
        txtCartellaDestinazione.Size = New Size(653, 23)
        txtCartellaDestinazione.TabIndex = 9
        ' 
        ' btnSfogliaCartellaDestinazione
        ' 
        btnSfogliaCartellaDestinazione.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        btnSfogliaCartellaDestinazione.Location = New Point(870, 86)
        btnSfogliaCartellaDestinazione.Margin = New Padding(3, 4, 3, 4)
        btnSfogliaCartellaDestinazione.Name = "btnSfogliaCartellaDestinazione"
        btnSfogliaCartellaDestinazione.Size = New Size(50, 26)
        btnSfogliaCartellaDestinazione.TabIndex = 10
        btnSfogliaCartellaDestinazione.Text = "..."
        ' 
        ' indCartellaDestinazione
        ' 
        indCartellaDestinazione.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        indCartellaDestinazione.BackColor = Color.Silver
        indCartellaDestinazione.BorderStyle = BorderStyle.FixedSingle
        indCartellaDestinazione.Location = New Point(926, 88)
        indCartellaDestinazione.Margin = New Padding(3, 6, 3, 6)
        indCartellaDestinazione.Name = "indCartellaDestinazione"
        indCartellaDestinazione.Size = New Size(22, 22)
        indCartellaDestinazione.TabIndex = 11
        ' 
        ' lblCartellaLog
        ' 
        lblCartellaLog.Dock = DockStyle.Fill
        lblCartellaLog.Location = New Point(11, 116)
        lblCartellaLog.Name = "lblCartellaLog"
        lblCartellaLog.Size = New Size(194, 39)
        lblCartellaLog.TabIndex = 16
        lblCartellaLog.Text = "Cartella log (opzionale):"
        lblCartellaLog.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtCartellaLog
        ' 
        txtCartellaLog.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txtCartellaLog.Location = New Point(211, 124)
        txtCartellaLog.Margin = New Padding(3, 6, 3, 6)
        txtCartellaLog.Name = "txtCartellaLog"
        txtCartellaLog.Size = New Size(653, 23)
        txtCartellaLog.TabIndex = 17
        ' 
        ' btnSfogliaCartellaLog
        ' 
        btnSfogliaCartellaLog.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        btnSfogliaCartellaLog.Location = New Point(870, 122)
        btnSfogliaCartellaLog.Margin = New Padding(3, 4, 3, 4)
        btnSfogliaCartellaLog.Name = "btnSfogliaCartellaLog"
        btnSfogliaCartellaLog.Size = New Size(50, 26)
        btnSfogliaCartellaLog.TabIndex = 18
        btnSfogliaCartellaLog.Text = "..."
        ' 
        ' indCartellaLog
        ' 
        indCartellaLog.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        indCartellaLog.BackColor = Color.Silver
        indCartellaLog.BorderStyle = BorderStyle.FixedSingle
        indCartellaLog.Location = New Point(926, 124)
        indCartellaLog.Margin = New Padding(3, 6, 3, 6)
        indCartellaLog.Name = "indCartellaLog"
        indCartellaLog.Size = New Size(22, 22)
        indCartellaLog.TabIndex = 19
        ' 
        ' groupParametri7zip
        ' 
        groupParametri7zip.Controls.Add(lblLivelloCompressione)
        groupParametri7zip.Controls.Add(numLivelloCompressione)
        groupParametri7zip.Controls.Add(lblAlgoritmo)
        groupParametri7zip.Controls.Add(cmbAlgoritmo)
        groupParametri7zip.Controls.Add(lblDizionario)
        groupParametri7zip.Controls.Add(cmbDizionario)
        groupParametri7zip.Controls.Add(chkSolidMode)
        groupParametri7zip.Controls.Add(lblThread)
        groupParametri7zip.Controls.Add(numThread)
        groupParametri7zip.Controls.Add(lblThreadHint)
        groupParametri7zip.Controls.Add(chkCifraturaHeader)
        groupParametri7zip.Controls.Add(lblPassword)
        groupParametri7zip.Controls.Add(txtPassword)
        groupParametri7zip.Controls.Add(chkMostraPassword)
        groupParametri7zip.Controls.Add(lblSplitVolumi)
        groupParametri7zip.Controls.Add(txtSplitVolumi)
        groupParametri7zip.Controls.Add(lblSplitHint)
        groupParametri7zip.Dock = DockStyle.Top
        groupParametri7zip.Location = New Point(15, 205)
        groupParametri7zip.Margin = New Padding(3, 3, 3, 6)
        groupParametri7zip.Name = "groupParametri7zip"
        groupParametri7zip.Size = New Size(965, 106)
        groupParametri7zip.TabIndex = 1
        groupParametri7zip.TabStop = False
        groupParametri7zip.Text = "Parametri 7zip"
        ' 
        ' lblLivelloCompressione
        ' 
        lblLivelloCompressione.AutoSize = True
        lblLivelloCompressione.Location = New Point(15, 33)
        lblLivelloCompressione.Name = "lblLivelloCompressione"
        lblLivelloCompressione.Size = New Size(72, 15)
        lblLivelloCompressione.TabIndex = 0
        lblLivelloCompressione.Text = "Livello (0-9):"
        ' 
        ' numLivelloCompressione
        ' 
        numLivelloCompressione.Location = New Point(92, 30)
        numLivelloCompressione.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        numLivelloCompressione.Name = "numLivelloCompressione"
        numLivelloCompressione.Size = New Size(60, 23)
        numLivelloCompressione.TabIndex = 1
        ' 
        ' lblAlgoritmo
        ' 
        lblAlgoritmo.AutoSize = True
        lblAlgoritmo.Location = New Point(158, 33)
        lblAlgoritmo.Name = "lblAlgoritmo"
        lblAlgoritmo.Size = New Size(64, 15)
        lblAlgoritmo.TabIndex = 2
        lblAlgoritmo.Text = "Algoritmo:"
        ' 
        ' cmbAlgoritmo
        ' 
        cmbAlgoritmo.DropDownStyle = ComboBoxStyle.DropDownList
        cmbAlgoritmo.Location = New Point(228, 29)
        cmbAlgoritmo.Name = "cmbAlgoritmo"
        cmbAlgoritmo.Size = New Size(110, 23)
        cmbAlgoritmo.TabIndex = 3
        ' 
        ' lblDizionario
        ' 
        lblDizionario.AutoSize = True
        lblDizionario.Location = New Point(345, 32)
        lblDizionario.Name = "lblDizionario"
        lblDizionario.Size = New Size(90, 15)
        lblDizionario.TabIndex = 4
        lblDizionario.Text = "Dim. dizionario:"
        ' 
        ' cmbDizionario
        ' 
        cmbDizionario.Location = New Point(440, 29)
        cmbDizionario.Name = "cmbDizionario"
        cmbDizionario.Size = New Size(85, 23)
        cmbDizionario.TabIndex = 5
        ' 
        ' chkSolidMode
        ' 
        chkSolidMode.AutoSize = True
        chkSolidMode.Location = New Point(531, 31)
        chkSolidMode.Name = "chkSolidMode"
        chkSolidMode.Size = New Size(86, 19)
        chkSolidMode.TabIndex = 6
        chkSolidMode.Text = "Solid mode"
        ' 
        ' lblThread
        ' 
        lblThread.AutoSize = True
        lblThread.Location = New Point(627, 32)
        lblThread.Name = "lblThread"
        lblThread.Size = New Size(44, 15)
        lblThread.TabIndex = 7
        lblThread.Text = "Thread"
        ' 
        ' numThread
        ' 
        numThread.Location = New Point(677, 29)
        numThread.Maximum = New Decimal(New Integer() {64, 0, 0, 0})
        numThread.Name = "numThread"
        numThread.Size = New Size(60, 23)
        numThread.TabIndex = 8
        ' 
        ' lblThreadHint
        ' 
        lblThreadHint.AutoSize = True
        lblThreadHint.ForeColor = Color.DimGray
        lblThreadHint.Location = New Point(743, 33)
        lblThreadHint.Name = "lblThreadHint"
        lblThreadHint.Size = New Size(96, 15)
        lblThreadHint.TabIndex = 9
        lblThreadHint.Text = "(0 = automatico)"
        ' 
        ' chkCifraturaHeader
        ' 
        chkCifraturaHeader.AutoSize = True
        chkCifraturaHeader.Location = New Point(414, 72)
        chkCifraturaHeader.Name = "chkCifraturaHeader"
        chkCifraturaHeader.Size = New Size(111, 19)
        chkCifraturaHeader.TabIndex = 10
        chkCifraturaHeader.Text = "Cifratura header"
        ' 
        ' lblPassword
        ' 
        lblPassword.AutoSize = True
        lblPassword.Location = New Point(15, 71)
        lblPassword.Name = "lblPassword"
        lblPassword.Size = New Size(93, 15)
        lblPassword.TabIndex = 11
        lblPassword.Text = "Password (opz.):"
        ' 
        ' txtPassword
        ' 
        txtPassword.Location = New Point(130, 68)
        txtPassword.Name = "txtPassword"
        txtPassword.Size = New Size(208, 23)
        txtPassword.TabIndex = 12
        txtPassword.UseSystemPasswordChar = True
        ' 
        ' chkMostraPassword
        ' 
        chkMostraPassword.AutoSize = True
        chkMostraPassword.Location = New Point(345, 72)
        chkMostraPassword.Name = "chkMostraPassword"
        chkMostraPassword.Size = New Size(63, 19)
        chkMostraPassword.TabIndex = 13
        chkMostraPassword.Text = "Mostra"
        ' 
        ' lblSplitVolumi
        ' 
        lblSplitVolumi.AutoSize = True
        lblSplitVolumi.Location = New Point(534, 73)
        lblSplitVolumi.Name = "lblSplitVolumi"
        lblSplitVolumi.Size = New Size(106, 15)
        lblSplitVolumi.TabIndex = 14
        lblSplitVolumi.Text = "Split volumi (opz.):"
        ' 
        ' txtSplitVolumi
        ' 
        txtSplitVolumi.Location = New Point(649, 70)
        txtSplitVolumi.Name = "txtSplitVolumi"
        txtSplitVolumi.Size = New Size(92, 23)
        txtSplitVolumi.TabIndex = 15
        ' 
        ' lblSplitHint
        ' 
        lblSplitHint.AutoSize = True
        lblSplitHint.ForeColor = Color.DimGray
        lblSplitHint.Location = New Point(747, 73)
        lblSplitHint.Name = "lblSplitHint"
        lblSplitHint.Size = New Size(180, 15)
        lblSplitHint.TabIndex = 16
        lblSplitHint.Text = "(es. 4g, 700m; vuoto = file unico)"
        ' 
        ' groupParametriOperativi
        ' 
        groupParametriOperativi.Controls.Add(lblMesiFiltro)
        groupParametriOperativi.Controls.Add(numMesiFiltro)
        groupParametriOperativi.Controls.Add(lblTentativi)
        groupParametriOperativi.Controls.Add(numTentativi)
        groupParametriOperativi.Controls.Add(chkComprimiStessaLocazione)
        groupParametriOperativi.Controls.Add(chkCancellaCartellaCompressa)
        groupParametriOperativi.Dock = DockStyle.Top
        groupParametriOperativi.Location = New Point(15, 320)
        groupParametriOperativi.Margin = New Padding(3, 3, 3, 6)
        groupParametriOperativi.Name = "groupParametriOperativi"
        groupParametriOperativi.Size = New Size(965, 122)
        groupParametriOperativi.TabIndex = 2
        groupParametriOperativi.TabStop = False
        groupParametriOperativi.Text = "Parametri operativi"
        ' 
        ' lblMesiFiltro
        ' 
        lblMesiFiltro.AutoSize = True
        lblMesiFiltro.Location = New Point(15, 33)
        lblMesiFiltro.Name = "lblMesiFiltro"
        lblMesiFiltro.Size = New Size(105, 15)
        lblMesiFiltro.TabIndex = 0
        lblMesiFiltro.Text = "Mesi filtro backup:"
        ' 
        ' numMesiFiltro
        ' 
        numMesiFiltro.Location = New Point(180, 30)
        numMesiFiltro.Maximum = New Decimal(New Integer() {240, 0, 0, 0})
        numMesiFiltro.Name = "numMesiFiltro"
        numMesiFiltro.Size = New Size(70, 23)
        numMesiFiltro.TabIndex = 1
        ' 
        ' lblTentativi
        ' 
        lblTentativi.AutoSize = True
        lblTentativi.Location = New Point(300, 33)
        lblTentativi.Name = "lblTentativi"
        lblTentativi.Size = New Size(138, 15)
        lblTentativi.TabIndex = 2
        lblTentativi.Text = "Tentativi su errore (1-10):"
        ' 
        ' numTentativi
        ' 
        numTentativi.Location = New Point(490, 30)
        numTentativi.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        numTentativi.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numTentativi.Name = "numTentativi"
        numTentativi.Size = New Size(60, 23)
        numTentativi.TabIndex = 3
        numTentativi.Value = New Decimal(New Integer() {1, 0, 0, 0})
        ' 
        ' chkComprimiStessaLocazione
        ' 
        chkComprimiStessaLocazione.AutoSize = True
        chkComprimiStessaLocazione.Location = New Point(15, 62)
        chkComprimiStessaLocazione.Name = "chkComprimiStessaLocazione"
        chkComprimiStessaLocazione.Size = New Size(509, 19)
        chkComprimiStessaLocazione.TabIndex = 4
        chkComprimiStessaLocazione.Text = "Crea l'archivio .7z nella stessa locazione della zona (ignora 'Cartella destinazione compressi')"
        ' 
        ' chkCancellaCartellaCompressa
        ' 
        chkCancellaCartellaCompressa.AutoSize = True
        chkCancellaCartellaCompressa.Checked = True
        chkCancellaCartellaCompressa.CheckState = CheckState.Checked
        chkCancellaCartellaCompressa.Location = New Point(15, 88)
        chkCancellaCartellaCompressa.Name = "chkCancellaCartellaCompressa"
        chkCancellaCartellaCompressa.Size = New Size(412, 19)
        chkCancellaCartellaCompressa.TabIndex = 5
        chkCancellaCartellaCompressa.Text = "Cancella la cartella zona originale dopo backup riuscito (verifica hash OK)"
        ' 
        ' groupCopiaZone
        ' 
        groupCopiaZone.Controls.Add(lblQuestaPostazione)
        groupCopiaZone.Controls.Add(grigliaPostazioni)
        groupCopiaZone.Controls.Add(btnAggiungiPostazioneCorrente)
        groupCopiaZone.Controls.Add(btnAggiungiPostazioneVuota)
        groupCopiaZone.Controls.Add(btnRimuoviPostazione)
        groupCopiaZone.Controls.Add(btnSalvaPostazioni)
        groupCopiaZone.Controls.Add(btnRicaricaPostazioni)
        groupCopiaZone.Controls.Add(lblIntervalloScansione)
        groupCopiaZone.Controls.Add(numIntervalloScansione)
        groupCopiaZone.Controls.Add(lblIntervalloHint)
        groupCopiaZone.Controls.Add(lblGiorniAgente)
        groupCopiaZone.Controls.Add(numGiorniAgente)
        groupCopiaZone.Controls.Add(lblGiorniAgenteHint)
        groupCopiaZone.Dock = DockStyle.Top
        groupCopiaZone.Location = New Point(15, 451)
        groupCopiaZone.Margin = New Padding(3, 3, 3, 6)
        groupCopiaZone.Name = "groupCopiaZone"
        groupCopiaZone.Size = New Size(965, 266)
        groupCopiaZone.TabIndex = 3
        groupCopiaZone.TabStop = False
        groupCopiaZone.Text = "Copia Zone - anagrafica postazioni"
        ' 
        ' lblQuestaPostazione
        ' 
        lblQuestaPostazione.AutoSize = True
        lblQuestaPostazione.ForeColor = Color.FromArgb(CByte(30), CByte(58), CByte(95))
        lblQuestaPostazione.Location = New Point(6, 28)
        lblQuestaPostazione.Name = "lblQuestaPostazione"
        lblQuestaPostazione.Size = New Size(237, 15)
        lblQuestaPostazione.TabIndex = 0
        lblQuestaPostazione.Text = "Postazione corrente: (caricamento dal DB...)"
        ' 
        ' grigliaPostazioni
        ' 
        grigliaPostazioni.AllowUserToAddRows = False
        grigliaPostazioni.AllowUserToDeleteRows = False
        grigliaPostazioni.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grigliaPostazioni.BackgroundColor = SystemColors.Window
        grigliaPostazioni.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grigliaPostazioni.Columns.AddRange(New DataGridViewColumn() {colNomePc, colNomeAmichevole, colPercorsoUncPostazione, colSfogliaPercorso, colDataModifica})
        grigliaPostazioni.EditMode = DataGridViewEditMode.EditOnEnter
        grigliaPostazioni.Location = New Point(7, 46)
        grigliaPostazioni.MultiSelect = False
        grigliaPostazioni.Name = "grigliaPostazioni"
        grigliaPostazioni.RowHeadersVisible = False
        grigliaPostazioni.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grigliaPostazioni.Size = New Size(952, 155)
        grigliaPostazioni.TabIndex = 1
        ' 
        ' colNomePc
        ' 
        colNomePc.HeaderText = "Nome PC (hostname)"
        colNomePc.Name = "colNomePc"
        colNomePc.Width = 180
        ' 
        ' colNomeAmichevole
        ' 
        colNomeAmichevole.HeaderText = "Nome"
        colNomeAmichevole.Name = "colNomeAmichevole"
        colNomeAmichevole.Width = 160
        ' 
        ' colPercorsoUncPostazione
        ' 
        colPercorsoUncPostazione.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        colPercorsoUncPostazione.HeaderText = "Percorso UNC condiviso"
        colPercorsoUncPostazione.MinimumWidth = 200
        colPercorsoUncPostazione.Name = "colPercorsoUncPostazione"
        ' 
        ' colSfogliaPercorso
        ' 
        colSfogliaPercorso.HeaderText = ""
        colSfogliaPercorso.Name = "colSfogliaPercorso"
        colSfogliaPercorso.Text = "..."
        colSfogliaPercorso.ToolTipText = "Sfoglia cartella per il percorso UNC"
        colSfogliaPercorso.UseColumnTextForButtonValue = True
        colSfogliaPercorso.Width = 36
        ' 
        ' colDataModifica
        ' 
        stileCellaPercorso.ForeColor = Color.DimGray
        colDataModifica.DefaultCellStyle = stileCellaPercorso
        colDataModifica.HeaderText = "Modificata il"
        colDataModifica.Name = "colDataModifica"
        colDataModifica.ReadOnly = True
        colDataModifica.Width = 140
        ' 
        ' btnAggiungiPostazioneCorrente
        ' 
        btnAggiungiPostazioneCorrente.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnAggiungiPostazioneCorrente.BackColor = Color.FromArgb(CByte(220), CByte(235), CByte(245))
        btnAggiungiPostazioneCorrente.Location = New Point(7, 207)
        btnAggiungiPostazioneCorrente.Name = "btnAggiungiPostazioneCorrente"
        btnAggiungiPostazioneCorrente.Size = New Size(160, 26)
        btnAggiungiPostazioneCorrente.TabIndex = 2
        btnAggiungiPostazioneCorrente.Text = "Aggiungi questo PC"
        btnAggiungiPostazioneCorrente.UseVisualStyleBackColor = False
        ' 
        ' btnAggiungiPostazioneVuota
        ' 
        btnAggiungiPostazioneVuota.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnAggiungiPostazioneVuota.Location = New Point(173, 207)
        btnAggiungiPostazioneVuota.Name = "btnAggiungiPostazioneVuota"
        btnAggiungiPostazioneVuota.Size = New Size(140, 26)
        btnAggiungiPostazioneVuota.TabIndex = 3
        btnAggiungiPostazioneVuota.Text = "Aggiungi riga vuota"
        ' 
        ' btnRimuoviPostazione
        ' 
        btnRimuoviPostazione.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnRimuoviPostazione.Location = New Point(319, 207)
        btnRimuoviPostazione.Name = "btnRimuoviPostazione"
        btnRimuoviPostazione.Size = New Size(140, 26)
        btnRimuoviPostazione.TabIndex = 4
        btnRimuoviPostazione.Text = "Rimuovi selezionata"
        ' 
        ' btnSalvaPostazioni
        ' 
        btnSalvaPostazioni.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnSalvaPostazioni.BackColor = Color.FromArgb(CByte(230), CByte(240), CByte(230))
        btnSalvaPostazioni.Location = New Point(712, 207)
        btnSalvaPostazioni.Name = "btnSalvaPostazioni"
        btnSalvaPostazioni.Size = New Size(110, 26)
        btnSalvaPostazioni.TabIndex = 5
        btnSalvaPostazioni.Text = "Salva su DB"
        btnSalvaPostazioni.UseVisualStyleBackColor = False
        ' 
        ' btnRicaricaPostazioni
        ' 
        btnRicaricaPostazioni.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnRicaricaPostazioni.Location = New Point(827, 207)
        btnRicaricaPostazioni.Name = "btnRicaricaPostazioni"
        btnRicaricaPostazioni.Size = New Size(132, 26)
        btnRicaricaPostazioni.TabIndex = 6
        btnRicaricaPostazioni.Text = "Ricarica da DB"
        ' 
        ' lblIntervalloScansione
        ' 
        lblIntervalloScansione.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblIntervalloScansione.AutoSize = True
        lblIntervalloScansione.Location = New Point(15, 245)
        lblIntervalloScansione.Name = "lblIntervalloScansione"
        lblIntervalloScansione.Size = New Size(160, 15)
        lblIntervalloScansione.TabIndex = 7
        lblIntervalloScansione.Text = "Intervallo scansione (minuti):"
        ' 
        ' numIntervalloScansione
        ' 
        numIntervalloScansione.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        numIntervalloScansione.Location = New Point(180, 242)
        numIntervalloScansione.Maximum = New Decimal(New Integer() {1440, 0, 0, 0})
        numIntervalloScansione.Name = "numIntervalloScansione"
        numIntervalloScansione.Size = New Size(70, 23)
        numIntervalloScansione.TabIndex = 8
        ' 
        ' lblIntervalloHint
        ' 
        lblIntervalloHint.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblIntervalloHint.AutoSize = True
        lblIntervalloHint.ForeColor = Color.DimGray
        lblIntervalloHint.Location = New Point(260, 245)
        lblIntervalloHint.Name = "lblIntervalloHint"
        lblIntervalloHint.Size = New Size(106, 15)
        lblIntervalloHint.TabIndex = 9
        lblIntervalloHint.Text = "(0 = solo manuale)"
        ' 
        ' lblGiorniAgente
        ' 
        lblGiorniAgente.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblGiorniAgente.AutoSize = True
        lblGiorniAgente.Location = New Point(420, 245)
        lblGiorniAgente.Name = "lblGiorniAgente"
        lblGiorniAgente.Size = New Size(143, 15)
        lblGiorniAgente.TabIndex = 10
        lblGiorniAgente.Text = "Giorni max agente pulizia:"
        ' 
        ' numGiorniAgente
        ' 
        numGiorniAgente.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        numGiorniAgente.Location = New Point(580, 242)
        numGiorniAgente.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        numGiorniAgente.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numGiorniAgente.Name = "numGiorniAgente"
        numGiorniAgente.Size = New Size(60, 23)
        numGiorniAgente.TabIndex = 11
        numGiorniAgente.Value = New Decimal(New Integer() {1, 0, 0, 0})
        ' 
        ' lblGiorniAgenteHint
        ' 
        lblGiorniAgenteHint.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblGiorniAgenteHint.AutoSize = True
        lblGiorniAgenteHint.ForeColor = Color.DimGray
        lblGiorniAgenteHint.Location = New Point(650, 245)
        lblGiorniAgenteHint.Name = "lblGiorniAgenteHint"
        lblGiorniAgenteHint.Size = New Size(241, 15)
        lblGiorniAgenteHint.TabIndex = 12
        lblGiorniAgenteHint.Text = "(per i file rimasti bloccati post-spostamento)"
        ' 
        ' groupMySql
        ' 
        groupMySql.Controls.Add(lblMySqlHost)
        groupMySql.Controls.Add(txtMySqlHost)
        groupMySql.Controls.Add(lblMySqlPort)
        groupMySql.Controls.Add(numMySqlPort)
        groupMySql.Controls.Add(lblMySqlDatabase)
        groupMySql.Controls.Add(txtMySqlDatabase)
        groupMySql.Controls.Add(lblMySqlUtente)
        groupMySql.Controls.Add(txtMySqlUtente)
        groupMySql.Controls.Add(lblMySqlPassword)
        groupMySql.Controls.Add(txtMySqlPassword)
        groupMySql.Controls.Add(chkMostraPasswordMySql)
        groupMySql.Controls.Add(lblStatoPasswordMySql)
        groupMySql.Controls.Add(btnTestConnessioneMySql)
        groupMySql.Controls.Add(btnInizializzaDatabase)
        groupMySql.Controls.Add(indMySql)
        groupMySql.Dock = DockStyle.Top
        groupMySql.Location = New Point(15, 726)
        groupMySql.Margin = New Padding(3, 3, 3, 6)
        groupMySql.Name = "groupMySql"
        groupMySql.Size = New Size(965, 80)
        groupMySql.TabIndex = 4
        groupMySql.TabStop = False
        groupMySql.Text = "MySQL (indice centralizzato Copia Zone)"
        ' 
        ' lblMySqlHost
        ' 
        lblMySqlHost.AutoSize = True
        lblMySqlHost.Location = New Point(7, 27)
        lblMySqlHost.Name = "lblMySqlHost"
        lblMySqlHost.Size = New Size(35, 15)
        lblMySqlHost.TabIndex = 0
        lblMySqlHost.Text = "Host:"
        ' 
        ' txtMySqlHost
        ' 
        txtMySqlHost.Location = New Point(6, 45)
        txtMySqlHost.Name = "txtMySqlHost"
        txtMySqlHost.Size = New Size(146, 23)
        txtMySqlHost.TabIndex = 1
        ' 
        ' lblMySqlPort
        ' 
        lblMySqlPort.AutoSize = True
        lblMySqlPort.Location = New Point(572, 24)
        lblMySqlPort.Name = "lblMySqlPort"
        lblMySqlPort.Size = New Size(38, 15)
        lblMySqlPort.TabIndex = 2
        lblMySqlPort.Text = "Porta:"
        ' 
        ' numMySqlPort
        ' 
        numMySqlPort.Location = New Point(572, 44)
        numMySqlPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        numMySqlPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numMySqlPort.Name = "numMySqlPort"
        numMySqlPort.Size = New Size(49, 23)
        numMySqlPort.TabIndex = 3
        numMySqlPort.Value = New Decimal(New Integer() {3306, 0, 0, 0})
        ' 
        ' lblMySqlDatabase
        ' 
        lblMySqlDatabase.AutoSize = True
        lblMySqlDatabase.Location = New Point(158, 27)
        lblMySqlDatabase.Name = "lblMySqlDatabase"
        lblMySqlDatabase.Size = New Size(58, 15)
        lblMySqlDatabase.TabIndex = 4
        lblMySqlDatabase.Text = "Database:"
        ' 
        ' txtMySqlDatabase
        ' 
        txtMySqlDatabase.Location = New Point(158, 45)
        txtMySqlDatabase.Name = "txtMySqlDatabase"
        txtMySqlDatabase.Size = New Size(92, 23)
        txtMySqlDatabase.TabIndex = 5
        ' 
        ' lblMySqlUtente
        ' 
        lblMySqlUtente.AutoSize = True
        lblMySqlUtente.Location = New Point(256, 27)
        lblMySqlUtente.Name = "lblMySqlUtente"
        lblMySqlUtente.Size = New Size(45, 15)
        lblMySqlUtente.TabIndex = 6
        lblMySqlUtente.Text = "Utente:"
        ' 
        ' txtMySqlUtente
        ' 
        txtMySqlUtente.Location = New Point(256, 45)
        txtMySqlUtente.Name = "txtMySqlUtente"
        txtMySqlUtente.Size = New Size(95, 23)
        txtMySqlUtente.TabIndex = 7
        ' 
        ' lblMySqlPassword
        ' 
        lblMySqlPassword.AutoSize = True
        lblMySqlPassword.Location = New Point(357, 27)
        lblMySqlPassword.Name = "lblMySqlPassword"
        lblMySqlPassword.Size = New Size(60, 15)
        lblMySqlPassword.TabIndex = 8
        lblMySqlPassword.Text = "Password:"
        ' 
        ' txtMySqlPassword
        ' 
        txtMySqlPassword.Location = New Point(357, 45)
        txtMySqlPassword.Name = "txtMySqlPassword"
        txtMySqlPassword.Size = New Size(146, 23)
        txtMySqlPassword.TabIndex = 9
        txtMySqlPassword.UseSystemPasswordChar = True
        ' 
        ' chkMostraPasswordMySql
        ' 
        chkMostraPasswordMySql.AutoSize = True
        chkMostraPasswordMySql.Location = New Point(509, 48)
        chkMostraPasswordMySql.Name = "chkMostraPasswordMySql"
        chkMostraPasswordMySql.Size = New Size(63, 19)
        chkMostraPasswordMySql.TabIndex = 10
        chkMostraPasswordMySql.Text = "Mostra"
        ' 
        ' lblStatoPasswordMySql
        ' 
        lblStatoPasswordMySql.AutoSize = True
        lblStatoPasswordMySql.ForeColor = Color.DimGray
        lblStatoPasswordMySql.Location = New Point(610, 132)
        lblStatoPasswordMySql.Name = "lblStatoPasswordMySql"
        lblStatoPasswordMySql.Size = New Size(0, 15)
        lblStatoPasswordMySql.TabIndex = 11
        ' 
        ' btnTestConnessioneMySql
        ' 
        btnTestConnessioneMySql.Location = New Point(627, 41)
        btnTestConnessioneMySql.Name = "btnTestConnessioneMySql"
        btnTestConnessioneMySql.Size = New Size(131, 26)
        btnTestConnessioneMySql.TabIndex = 12
        btnTestConnessioneMySql.Text = "Test connessione"
        ' 
        ' btnInizializzaDatabase
        ' 
        btnInizializzaDatabase.BackColor = Color.FromArgb(CByte(230), CByte(240), CByte(230))
        btnInizializzaDatabase.Location = New Point(764, 40)
        btnInizializzaDatabase.Name = "btnInizializzaDatabase"
        btnInizializzaDatabase.Size = New Size(100, 26)
        btnInizializzaDatabase.TabIndex = 13
        btnInizializzaDatabase.Text = "Inizializza DB"
        btnInizializzaDatabase.UseVisualStyleBackColor = False
        ' 
        ' indMySql
        ' 
        indMySql.BackColor = Color.Silver
        indMySql.BorderStyle = BorderStyle.FixedSingle
        indMySql.Location = New Point(873, 44)
        indMySql.Name = "indMySql"
        indMySql.Size = New Size(20, 20)
        indMySql.TabIndex = 13
        ' 
        ' groupSistema
        ' 
        groupSistema.Controls.Add(chkAvviaConWindows)
        groupSistema.Controls.Add(chkMinimizzaInTray)
        groupSistema.Controls.Add(lblVersione)
        groupSistema.Controls.Add(btnControllaAggiornamenti)
        groupSistema.Dock = DockStyle.Top
        groupSistema.Location = New Point(15, 815)
        groupSistema.Margin = New Padding(3, 3, 3, 6)
        groupSistema.Name = "groupSistema"
        groupSistema.Size = New Size(965, 116)
        groupSistema.TabIndex = 5
        groupSistema.TabStop = False
        groupSistema.Text = "Sistema"
        ' 
        ' chkAvviaConWindows
        ' 
        chkAvviaConWindows.AutoSize = True
        chkAvviaConWindows.Checked = True
        chkAvviaConWindows.CheckState = CheckState.Checked
        chkAvviaConWindows.Location = New Point(15, 28)
        chkAvviaConWindows.Name = "chkAvviaConWindows"
        chkAvviaConWindows.Size = New Size(384, 19)
        chkAvviaConWindows.TabIndex = 0
        chkAvviaConWindows.Text = "Avvia all'accesso utente (HKCU\Run, niente privilegi admin richiesti)"
        ' 
        ' chkMinimizzaInTray
        ' 
        chkMinimizzaInTray.AutoSize = True
        chkMinimizzaInTray.Checked = True
        chkMinimizzaInTray.CheckState = CheckState.Checked
        chkMinimizzaInTray.Location = New Point(15, 52)
        chkMinimizzaInTray.Name = "chkMinimizzaInTray"
        chkMinimizzaInTray.Size = New Size(362, 19)
        chkMinimizzaInTray.TabIndex = 1
        chkMinimizzaInTray.Text = "Minimizza/chiudi finestra: nascondi nella tray (l'app resta attiva)"
        ' 
        ' lblVersione
        ' 
        lblVersione.AutoSize = True
        lblVersione.ForeColor = Color.DimGray
        lblVersione.Location = New Point(15, 84)
        lblVersione.Name = "lblVersione"
        lblVersione.Size = New Size(66, 15)
        lblVersione.TabIndex = 2
        lblVersione.Text = "Versione: ..."
        ' 
        ' btnControllaAggiornamenti
        ' 
        btnControllaAggiornamenti.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnControllaAggiornamenti.Location = New Point(770, 80)
        btnControllaAggiornamenti.Name = "btnControllaAggiornamenti"
        btnControllaAggiornamenti.Size = New Size(180, 28)
        btnControllaAggiornamenti.TabIndex = 3
        btnControllaAggiornamenti.Text = "Controlla aggiornamenti"
        ' 
        ' pannelloPulsantiConfigurazione
        ' 
        pannelloPulsantiConfigurazione.Controls.Add(btnVerificaConfigurazione)
        pannelloPulsantiConfigurazione.Controls.Add(btnSalvaConfigurazione)
        pannelloPulsantiConfigurazione.Dock = DockStyle.Top
        pannelloPulsantiConfigurazione.Location = New Point(15, 945)
        pannelloPulsantiConfigurazione.Margin = New Padding(3, 8, 3, 8)
        pannelloPulsantiConfigurazione.Name = "pannelloPulsantiConfigurazione"
        pannelloPulsantiConfigurazione.Size = New Size(965, 50)
        pannelloPulsantiConfigurazione.TabIndex = 5
        ' 
        ' btnVerificaConfigurazione
        ' 
        btnVerificaConfigurazione.BackColor = Color.FromArgb(CByte(240), CByte(240), CByte(230))
        btnVerificaConfigurazione.Location = New Point(0, 6)
        btnVerificaConfigurazione.Name = "btnVerificaConfigurazione"
        btnVerificaConfigurazione.Size = New Size(220, 36)
        btnVerificaConfigurazione.TabIndex = 0
        btnVerificaConfigurazione.Text = "Verifica configurazione"
        btnVerificaConfigurazione.UseVisualStyleBackColor = False
        ' 
        ' btnSalvaConfigurazione
        ' 
        btnSalvaConfigurazione.BackColor = Color.FromArgb(CByte(220), CByte(235), CByte(245))
        btnSalvaConfigurazione.Location = New Point(228, 6)
        btnSalvaConfigurazione.Name = "btnSalvaConfigurazione"
        btnSalvaConfigurazione.Size = New Size(220, 36)
        btnSalvaConfigurazione.TabIndex = 1
        btnSalvaConfigurazione.Text = "Salva configurazione"
        btnSalvaConfigurazione.UseVisualStyleBackColor = False
        ' 
        ' paginaBackupCompressi
        ' 
        paginaBackupCompressi.BackColor = SystemColors.Control
        paginaBackupCompressi.Controls.Add(grigliaCommesse)
        paginaBackupCompressi.Controls.Add(pannelloFiltroBackup)
        paginaBackupCompressi.Controls.Add(pannelloEsecuzione)
        paginaBackupCompressi.Location = New Point(4, 30)
        paginaBackupCompressi.Name = "paginaBackupCompressi"
        paginaBackupCompressi.Padding = New Padding(8)
        paginaBackupCompressi.Size = New Size(1012, 702)
        paginaBackupCompressi.TabIndex = 1
        paginaBackupCompressi.Text = "Backup Compressi"
        ' 
        ' grigliaCommesse
        ' 
        grigliaCommesse.AllowUserToAddRows = False
        grigliaCommesse.AllowUserToDeleteRows = False
        grigliaCommesse.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grigliaCommesse.BackgroundColor = SystemColors.Window
        grigliaCommesse.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grigliaCommesse.Columns.AddRange(New DataGridViewColumn() {colSelezionata, colNomeCommessa, colSottoCartelleBackup, colNomeZonaBackup, colDimensione, colUltimaModifica})
        grigliaCommesse.Dock = DockStyle.Fill
        grigliaCommesse.Location = New Point(8, 52)
        grigliaCommesse.MultiSelect = False
        grigliaCommesse.Name = "grigliaCommesse"
        grigliaCommesse.RowHeadersVisible = False
        grigliaCommesse.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grigliaCommesse.Size = New Size(996, 402)
        grigliaCommesse.TabIndex = 0
        ' 
        ' colSelezionata
        ' 
        colSelezionata.FillWeight = 5F
        colSelezionata.HeaderText = ""
        colSelezionata.Name = "colSelezionata"
        ' 
        ' colNomeCommessa
        ' 
        colNomeCommessa.FillWeight = 12F
        colNomeCommessa.HeaderText = "Commessa"
        colNomeCommessa.Name = "colNomeCommessa"
        colNomeCommessa.ReadOnly = True
        ' 
        ' colSottoCartelleBackup
        ' 
        colSottoCartelleBackup.FillWeight = 25F
        colSottoCartelleBackup.HeaderText = "Sotto-cartelle"
        colSottoCartelleBackup.Name = "colSottoCartelleBackup"
        colSottoCartelleBackup.ReadOnly = True
        ' 
        ' colNomeZonaBackup
        ' 
        colNomeZonaBackup.FillWeight = 18F
        colNomeZonaBackup.HeaderText = "Zona (workzone.ini)"
        colNomeZonaBackup.Name = "colNomeZonaBackup"
        colNomeZonaBackup.ReadOnly = True
        ' 
        ' colDimensione
        ' 
        stileCellaDimensione.Alignment = DataGridViewContentAlignment.MiddleRight
        colDimensione.DefaultCellStyle = stileCellaDimensione
        colDimensione.FillWeight = 20F
        colDimensione.HeaderText = "Dimensione"
        colDimensione.Name = "colDimensione"
        colDimensione.ReadOnly = True
        ' 
        ' colUltimaModifica
        ' 
        colUltimaModifica.FillWeight = 30F
        colUltimaModifica.HeaderText = "Ultima modifica"
        colUltimaModifica.Name = "colUltimaModifica"
        colUltimaModifica.ReadOnly = True
        ' 
        ' pannelloFiltroBackup
        ' 
        pannelloFiltroBackup.Controls.Add(lblMesiFiltroBackup)
        pannelloFiltroBackup.Controls.Add(numMesiFiltroBackup)
        pannelloFiltroBackup.Controls.Add(btnScansiona)
        pannelloFiltroBackup.Controls.Add(btnSelezionaTutto)
        pannelloFiltroBackup.Controls.Add(btnDeselezionaTutto)
        pannelloFiltroBackup.Controls.Add(lblConteggio)
        pannelloFiltroBackup.Dock = DockStyle.Top
        pannelloFiltroBackup.Location = New Point(8, 8)
        pannelloFiltroBackup.Name = "pannelloFiltroBackup"
        pannelloFiltroBackup.Size = New Size(996, 44)
        pannelloFiltroBackup.TabIndex = 1
        ' 
        ' lblMesiFiltroBackup
        ' 
        lblMesiFiltroBackup.AutoSize = True
        lblMesiFiltroBackup.Location = New Point(8, 14)
        lblMesiFiltroBackup.Name = "lblMesiFiltroBackup"
        lblMesiFiltroBackup.Size = New Size(222, 15)
        lblMesiFiltroBackup.TabIndex = 0
        lblMesiFiltroBackup.Text = "Mostra commesse piu' vecchie di (mesi):"
        ' 
        ' numMesiFiltroBackup
        ' 
        numMesiFiltroBackup.Location = New Point(252, 11)
        numMesiFiltroBackup.Maximum = New Decimal(New Integer() {240, 0, 0, 0})
        numMesiFiltroBackup.Name = "numMesiFiltroBackup"
        numMesiFiltroBackup.Size = New Size(70, 23)
        numMesiFiltroBackup.TabIndex = 1
        ' 
        ' btnScansiona
        ' 
        btnScansiona.Location = New Point(335, 8)
        btnScansiona.Name = "btnScansiona"
        btnScansiona.Size = New Size(160, 28)
        btnScansiona.TabIndex = 2
        btnScansiona.Text = "Scansiona / aggiorna"
        ' 
        ' btnSelezionaTutto
        ' 
        btnSelezionaTutto.Location = New Point(505, 8)
        btnSelezionaTutto.Name = "btnSelezionaTutto"
        btnSelezionaTutto.Size = New Size(120, 28)
        btnSelezionaTutto.TabIndex = 3
        btnSelezionaTutto.Text = "Seleziona tutto"
        ' 
        ' btnDeselezionaTutto
        ' 
        btnDeselezionaTutto.Location = New Point(630, 8)
        btnDeselezionaTutto.Name = "btnDeselezionaTutto"
        btnDeselezionaTutto.Size = New Size(100, 28)
        btnDeselezionaTutto.TabIndex = 4
        btnDeselezionaTutto.Text = "Deseleziona"
        ' 
        ' lblConteggio
        ' 
        lblConteggio.AutoSize = True
        lblConteggio.Location = New Point(740, 14)
        lblConteggio.Name = "lblConteggio"
        lblConteggio.Size = New Size(73, 15)
        lblConteggio.TabIndex = 5
        lblConteggio.Text = "0 commesse"
        ' 
        ' pannelloEsecuzione
        ' 
        pannelloEsecuzione.Controls.Add(btnAvviaCompressione)
        pannelloEsecuzione.Controls.Add(barraAvanzamento)
        pannelloEsecuzione.Controls.Add(lblPercentuale)
        pannelloEsecuzione.Controls.Add(lblOperazioneCorrente)
        pannelloEsecuzione.Controls.Add(txtLog)
        pannelloEsecuzione.Dock = DockStyle.Bottom
        pannelloEsecuzione.Location = New Point(8, 454)
        pannelloEsecuzione.Name = "pannelloEsecuzione"
        pannelloEsecuzione.Size = New Size(996, 240)
        pannelloEsecuzione.TabIndex = 2
        ' 
        ' btnAvviaCompressione
        ' 
        btnAvviaCompressione.BackColor = Color.FromArgb(CByte(220), CByte(235), CByte(245))
        btnAvviaCompressione.Location = New Point(8, 8)
        btnAvviaCompressione.Name = "btnAvviaCompressione"
        btnAvviaCompressione.Size = New Size(260, 36)
        btnAvviaCompressione.TabIndex = 0
        btnAvviaCompressione.Text = "Avvia compressione selezionate"
        btnAvviaCompressione.UseVisualStyleBackColor = False
        ' 
        ' barraAvanzamento
        ' 
        barraAvanzamento.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        barraAvanzamento.Location = New Point(280, 14)
        barraAvanzamento.Name = "barraAvanzamento"
        barraAvanzamento.Size = New Size(1336, 24)
        barraAvanzamento.TabIndex = 1
        ' 
        ' lblPercentuale
        ' 
        lblPercentuale.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblPercentuale.AutoSize = True
        lblPercentuale.Location = New Point(1626, 18)
        lblPercentuale.Name = "lblPercentuale"
        lblPercentuale.Size = New Size(23, 15)
        lblPercentuale.TabIndex = 2
        lblPercentuale.Text = "0%"
        ' 
        ' lblOperazioneCorrente
        ' 
        lblOperazioneCorrente.AutoSize = True
        lblOperazioneCorrente.Location = New Point(8, 50)
        lblOperazioneCorrente.Name = "lblOperazioneCorrente"
        lblOperazioneCorrente.Size = New Size(60, 15)
        lblOperazioneCorrente.TabIndex = 3
        lblOperazioneCorrente.Text = "In attesa..."
        ' 
        ' txtLog
        ' 
        txtLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtLog.BackColor = Color.FromArgb(CByte(245), CByte(245), CByte(245))
        txtLog.Font = New Font("Consolas", 9F)
        txtLog.Location = New Point(8, 74)
        txtLog.Multiline = True
        txtLog.Name = "txtLog"
        txtLog.ReadOnly = True
        txtLog.ScrollBars = ScrollBars.Vertical
        txtLog.Size = New Size(1756, 158)
        txtLog.TabIndex = 4
        ' 
        ' paginaCopiaZone
        ' 
        paginaCopiaZone.BackColor = SystemColors.Control
        paginaCopiaZone.Controls.Add(vistaWebCopiaZone)
        paginaCopiaZone.Controls.Add(pannelloStatoCopiaZone)
        paginaCopiaZone.Location = New Point(4, 30)
        paginaCopiaZone.Name = "paginaCopiaZone"
        paginaCopiaZone.Size = New Size(1012, 702)
        paginaCopiaZone.TabIndex = 2
        paginaCopiaZone.Text = "Copia Zone"
        ' 
        ' vistaWebCopiaZone
        ' 
        vistaWebCopiaZone.AllowExternalDrop = False
        vistaWebCopiaZone.CreationProperties = Nothing
        vistaWebCopiaZone.DefaultBackgroundColor = Color.White
        vistaWebCopiaZone.Dock = DockStyle.Fill
        vistaWebCopiaZone.Location = New Point(0, 0)
        vistaWebCopiaZone.Name = "vistaWebCopiaZone"
        vistaWebCopiaZone.Size = New Size(1012, 680)
        vistaWebCopiaZone.TabIndex = 0
        vistaWebCopiaZone.ZoomFactor = 1R
        ' 
        ' pannelloStatoCopiaZone
        ' 
        pannelloStatoCopiaZone.BackColor = Color.FromArgb(CByte(243), CByte(244), CByte(246))
        pannelloStatoCopiaZone.BorderStyle = BorderStyle.FixedSingle
        pannelloStatoCopiaZone.Controls.Add(lblStatoCopiaZone)
        pannelloStatoCopiaZone.Dock = DockStyle.Bottom
        pannelloStatoCopiaZone.Location = New Point(0, 680)
        pannelloStatoCopiaZone.Name = "pannelloStatoCopiaZone"
        pannelloStatoCopiaZone.Size = New Size(1012, 22)
        pannelloStatoCopiaZone.TabIndex = 1
        ' 
        ' lblStatoCopiaZone
        ' 
        lblStatoCopiaZone.Dock = DockStyle.Fill
        lblStatoCopiaZone.Font = New Font("Segoe UI", 8.5F)
        lblStatoCopiaZone.ForeColor = Color.DimGray
        lblStatoCopiaZone.Location = New Point(0, 0)
        lblStatoCopiaZone.Name = "lblStatoCopiaZone"
        lblStatoCopiaZone.Size = New Size(1010, 20)
        lblStatoCopiaZone.TabIndex = 0
        lblStatoCopiaZone.Text = "  WebView2: in attesa di inizializzazione..."
        lblStatoCopiaZone.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' paginaBackupRicorrenti
        ' 
        paginaBackupRicorrenti.BackColor = SystemColors.Control
        paginaBackupRicorrenti.Controls.Add(grigliaBackupRicorrente)
        paginaBackupRicorrenti.Controls.Add(pannelloComandiBackupRicorrente)
        paginaBackupRicorrenti.Controls.Add(pannelloConfigBackupRicorrente)
        paginaBackupRicorrenti.Controls.Add(pannelloStatoServizio)
        paginaBackupRicorrenti.Location = New Point(4, 30)
        paginaBackupRicorrenti.Name = "paginaBackupRicorrenti"
        paginaBackupRicorrenti.Padding = New Padding(8)
        paginaBackupRicorrenti.Size = New Size(1012, 702)
        paginaBackupRicorrenti.TabIndex = 3
        paginaBackupRicorrenti.Text = "Backup ricorrenti"
        ' 
        ' grigliaBackupRicorrente
        ' 
        grigliaBackupRicorrente.AllowUserToAddRows = False
        grigliaBackupRicorrente.AllowUserToDeleteRows = False
        grigliaBackupRicorrente.BackgroundColor = SystemColors.Window
        grigliaBackupRicorrente.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grigliaBackupRicorrente.Columns.AddRange(New DataGridViewColumn() {colBrCommessa, colBrPercorso, colBrZona, colBrWorkzoneMod, colBrUltimoBackup, colBrUltimoTentativo, colBrTentativiFalliti, colBrMessaggio})
        grigliaBackupRicorrente.Dock = DockStyle.Fill
        grigliaBackupRicorrente.Location = New Point(8, 222)
        grigliaBackupRicorrente.Name = "grigliaBackupRicorrente"
        grigliaBackupRicorrente.ReadOnly = True
        grigliaBackupRicorrente.RowHeadersVisible = False
        grigliaBackupRicorrente.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grigliaBackupRicorrente.Size = New Size(996, 472)
        grigliaBackupRicorrente.TabIndex = 3
        ' 
        ' colBrCommessa
        ' 
        colBrCommessa.HeaderText = "Commessa"
        colBrCommessa.Name = "colBrCommessa"
        colBrCommessa.ReadOnly = True
        colBrCommessa.Width = 90
        ' 
        ' colBrPercorso
        ' 
        colBrPercorso.HeaderText = "Percorso relativo"
        colBrPercorso.Name = "colBrPercorso"
        colBrPercorso.ReadOnly = True
        colBrPercorso.Width = 220
        ' 
        ' colBrZona
        ' 
        colBrZona.HeaderText = "Zona"
        colBrZona.Name = "colBrZona"
        colBrZona.ReadOnly = True
        colBrZona.Width = 120
        ' 
        ' colBrWorkzoneMod
        ' 
        colBrWorkzoneMod.HeaderText = "workzone.ini ultima mod"
        colBrWorkzoneMod.Name = "colBrWorkzoneMod"
        colBrWorkzoneMod.ReadOnly = True
        colBrWorkzoneMod.Width = 140
        ' 
        ' colBrUltimoBackup
        ' 
        colBrUltimoBackup.HeaderText = "Ultimo backup riuscito"
        colBrUltimoBackup.Name = "colBrUltimoBackup"
        colBrUltimoBackup.ReadOnly = True
        colBrUltimoBackup.Width = 140
        ' 
        ' colBrUltimoTentativo
        ' 
        colBrUltimoTentativo.HeaderText = "Ultimo tentativo"
        colBrUltimoTentativo.Name = "colBrUltimoTentativo"
        colBrUltimoTentativo.ReadOnly = True
        colBrUltimoTentativo.Width = 140
        ' 
        ' colBrTentativiFalliti
        ' 
        colBrTentativiFalliti.HeaderText = "Falliti"
        colBrTentativiFalliti.Name = "colBrTentativiFalliti"
        colBrTentativiFalliti.ReadOnly = True
        colBrTentativiFalliti.Width = 60
        ' 
        ' colBrMessaggio
        ' 
        colBrMessaggio.HeaderText = "Messaggio"
        colBrMessaggio.Name = "colBrMessaggio"
        colBrMessaggio.ReadOnly = True
        colBrMessaggio.Width = 220
        ' 
        ' pannelloComandiBackupRicorrente
        ' 
        pannelloComandiBackupRicorrente.Controls.Add(btnEseguiBackupOra)
        pannelloComandiBackupRicorrente.Controls.Add(btnAggiornaGrigliaBackup)
        pannelloComandiBackupRicorrente.Controls.Add(lblStatoBackupRicorrente)
        pannelloComandiBackupRicorrente.Dock = DockStyle.Top
        pannelloComandiBackupRicorrente.Location = New Point(8, 178)
        pannelloComandiBackupRicorrente.Name = "pannelloComandiBackupRicorrente"
        pannelloComandiBackupRicorrente.Padding = New Padding(8)
        pannelloComandiBackupRicorrente.Size = New Size(996, 44)
        pannelloComandiBackupRicorrente.TabIndex = 2
        ' 
        ' btnEseguiBackupOra
        ' 
        btnEseguiBackupOra.Location = New Point(8, 8)
        btnEseguiBackupOra.Name = "btnEseguiBackupOra"
        btnEseguiBackupOra.Size = New Size(150, 28)
        btnEseguiBackupOra.TabIndex = 0
        btnEseguiBackupOra.Text = "Esegui backup ora"
        ' 
        ' btnAggiornaGrigliaBackup
        ' 
        btnAggiornaGrigliaBackup.Location = New Point(166, 8)
        btnAggiornaGrigliaBackup.Name = "btnAggiornaGrigliaBackup"
        btnAggiornaGrigliaBackup.Size = New Size(140, 28)
        btnAggiornaGrigliaBackup.TabIndex = 1
        btnAggiornaGrigliaBackup.Text = "Aggiorna griglia"
        ' 
        ' lblStatoBackupRicorrente
        ' 
        lblStatoBackupRicorrente.AutoSize = True
        lblStatoBackupRicorrente.ForeColor = Color.DimGray
        lblStatoBackupRicorrente.Location = New Point(316, 14)
        lblStatoBackupRicorrente.Name = "lblStatoBackupRicorrente"
        lblStatoBackupRicorrente.Size = New Size(60, 15)
        lblStatoBackupRicorrente.TabIndex = 2
        lblStatoBackupRicorrente.Text = "In attesa..."
        ' 
        ' pannelloConfigBackupRicorrente
        ' 
        pannelloConfigBackupRicorrente.Controls.Add(chkAbilitaBackupNotturno)
        pannelloConfigBackupRicorrente.Controls.Add(lblOrarioBackup)
        pannelloConfigBackupRicorrente.Controls.Add(dtpOrarioBackup)
        pannelloConfigBackupRicorrente.Controls.Add(lblCartellaNas)
        pannelloConfigBackupRicorrente.Controls.Add(txtCartellaNasBackup)
        pannelloConfigBackupRicorrente.Controls.Add(btnSfogliaCartellaNas)
        pannelloConfigBackupRicorrente.Controls.Add(btnSalvaConfigBackupRicorrente)
        pannelloConfigBackupRicorrente.Dock = DockStyle.Top
        pannelloConfigBackupRicorrente.Location = New Point(8, 88)
        pannelloConfigBackupRicorrente.Name = "pannelloConfigBackupRicorrente"
        pannelloConfigBackupRicorrente.Padding = New Padding(8)
        pannelloConfigBackupRicorrente.Size = New Size(996, 90)
        pannelloConfigBackupRicorrente.TabIndex = 1
        ' 
        ' chkAbilitaBackupNotturno
        ' 
        chkAbilitaBackupNotturno.AutoSize = True
        chkAbilitaBackupNotturno.Location = New Point(8, 12)
        chkAbilitaBackupNotturno.Name = "chkAbilitaBackupNotturno"
        chkAbilitaBackupNotturno.Size = New Size(216, 19)
        chkAbilitaBackupNotturno.TabIndex = 0
        chkAbilitaBackupNotturno.Text = "Abilita backup notturno automatico"
        chkAbilitaBackupNotturno.UseVisualStyleBackColor = True
        ' 
        ' lblOrarioBackup
        ' 
        lblOrarioBackup.AutoSize = True
        lblOrarioBackup.Location = New Point(280, 13)
        lblOrarioBackup.Name = "lblOrarioBackup"
        lblOrarioBackup.Size = New Size(85, 15)
        lblOrarioBackup.TabIndex = 1
        lblOrarioBackup.Text = "Orario backup:"
        ' 
        ' dtpOrarioBackup
        ' 
        dtpOrarioBackup.CustomFormat = "HH:mm"
        dtpOrarioBackup.Format = DateTimePickerFormat.Custom
        dtpOrarioBackup.Location = New Point(370, 10)
        dtpOrarioBackup.Name = "dtpOrarioBackup"
        dtpOrarioBackup.ShowUpDown = True
        dtpOrarioBackup.Size = New Size(80, 23)
        dtpOrarioBackup.TabIndex = 2
        ' 
        ' lblCartellaNas
        ' 
        lblCartellaNas.AutoSize = True
        lblCartellaNas.Location = New Point(8, 50)
        lblCartellaNas.Name = "lblCartellaNas"
        lblCartellaNas.Size = New Size(145, 15)
        lblCartellaNas.TabIndex = 3
        lblCartellaNas.Text = "Cartella NAS destinazione:"
        ' 
        ' txtCartellaNasBackup
        ' 
        txtCartellaNasBackup.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        txtCartellaNasBackup.Location = New Point(170, 47)
        txtCartellaNasBackup.Name = "txtCartellaNasBackup"
        txtCartellaNasBackup.Size = New Size(670, 23)
        txtCartellaNasBackup.TabIndex = 4
        ' 
        ' btnSfogliaCartellaNas
        ' 
        btnSfogliaCartellaNas.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnSfogliaCartellaNas.Location = New Point(846, 46)
        btnSfogliaCartellaNas.Name = "btnSfogliaCartellaNas"
        btnSfogliaCartellaNas.Size = New Size(34, 25)
        btnSfogliaCartellaNas.TabIndex = 5
        btnSfogliaCartellaNas.Text = "..."
        ' 
        ' btnSalvaConfigBackupRicorrente
        ' 
        btnSalvaConfigBackupRicorrente.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnSalvaConfigBackupRicorrente.Location = New Point(886, 8)
        btnSalvaConfigBackupRicorrente.Name = "btnSalvaConfigBackupRicorrente"
        btnSalvaConfigBackupRicorrente.Size = New Size(100, 28)
        btnSalvaConfigBackupRicorrente.TabIndex = 6
        btnSalvaConfigBackupRicorrente.Text = "Salva config"
        ' 
        ' pannelloStatoServizio
        ' 
        pannelloStatoServizio.Controls.Add(lblTitoloServizio)
        pannelloStatoServizio.Controls.Add(lblStatoServizioCorrente)
        pannelloStatoServizio.Controls.Add(btnInstallaServizio)
        pannelloStatoServizio.Controls.Add(btnAvviaServizio)
        pannelloStatoServizio.Controls.Add(btnStopServizio)
        pannelloStatoServizio.Controls.Add(btnDisinstallaServizio)
        pannelloStatoServizio.Controls.Add(btnAggiornaStatoServizio)
        pannelloStatoServizio.Dock = DockStyle.Top
        pannelloStatoServizio.Location = New Point(8, 8)
        pannelloStatoServizio.Name = "pannelloStatoServizio"
        pannelloStatoServizio.Padding = New Padding(8)
        pannelloStatoServizio.Size = New Size(996, 80)
        pannelloStatoServizio.TabIndex = 0
        ' 
        ' lblTitoloServizio
        ' 
        lblTitoloServizio.AutoSize = True
        lblTitoloServizio.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        lblTitoloServizio.Location = New Point(8, 10)
        lblTitoloServizio.Name = "lblTitoloServizio"
        lblTitoloServizio.Size = New Size(109, 15)
        lblTitoloServizio.TabIndex = 0
        lblTitoloServizio.Text = "Servizio Windows:"
        ' 
        ' lblStatoServizioCorrente
        ' 
        lblStatoServizioCorrente.AutoSize = True
        lblStatoServizioCorrente.ForeColor = Color.DimGray
        lblStatoServizioCorrente.Location = New Point(124, 10)
        lblStatoServizioCorrente.Name = "lblStatoServizioCorrente"
        lblStatoServizioCorrente.Size = New Size(79, 15)
        lblStatoServizioCorrente.TabIndex = 1
        lblStatoServizioCorrente.Text = "rilevamento..."
        ' 
        ' btnInstallaServizio
        ' 
        btnInstallaServizio.Location = New Point(8, 40)
        btnInstallaServizio.Name = "btnInstallaServizio"
        btnInstallaServizio.Size = New Size(120, 28)
        btnInstallaServizio.TabIndex = 2
        btnInstallaServizio.Text = "Installa servizio"
        ' 
        ' btnAvviaServizio
        ' 
        btnAvviaServizio.Location = New Point(136, 40)
        btnAvviaServizio.Name = "btnAvviaServizio"
        btnAvviaServizio.Size = New Size(100, 28)
        btnAvviaServizio.TabIndex = 3
        btnAvviaServizio.Text = "Avvia"
        ' 
        ' btnStopServizio
        ' 
        btnStopServizio.Location = New Point(244, 40)
        btnStopServizio.Name = "btnStopServizio"
        btnStopServizio.Size = New Size(100, 28)
        btnStopServizio.TabIndex = 4
        btnStopServizio.Text = "Stop"
        ' 
        ' btnDisinstallaServizio
        ' 
        btnDisinstallaServizio.Location = New Point(352, 40)
        btnDisinstallaServizio.Name = "btnDisinstallaServizio"
        btnDisinstallaServizio.Size = New Size(120, 28)
        btnDisinstallaServizio.TabIndex = 5
        btnDisinstallaServizio.Text = "Disinstalla"
        ' 
        ' btnAggiornaStatoServizio
        ' 
        btnAggiornaStatoServizio.Location = New Point(484, 40)
        btnAggiornaStatoServizio.Name = "btnAggiornaStatoServizio"
        btnAggiornaStatoServizio.Size = New Size(100, 28)
        btnAggiornaStatoServizio.TabIndex = 6
        btnAggiornaStatoServizio.Text = "Aggiorna stato"
        ' 
        ' paginaAgente
        ' 
        paginaAgente.BackColor = SystemColors.Control
        paginaAgente.Controls.Add(txtLogAgente)
        paginaAgente.Controls.Add(pannelloComandiAgente)
        paginaAgente.Location = New Point(4, 30)
        paginaAgente.Name = "paginaAgente"
        paginaAgente.Padding = New Padding(8)
        paginaAgente.Size = New Size(1012, 702)
        paginaAgente.TabIndex = 4
        paginaAgente.Text = "Agente"
        ' 
        ' txtLogAgente
        ' 
        txtLogAgente.BackColor = Color.FromArgb(CByte(245), CByte(245), CByte(245))
        txtLogAgente.Dock = DockStyle.Fill
        txtLogAgente.Font = New Font("Consolas", 9F)
        txtLogAgente.Location = New Point(8, 52)
        txtLogAgente.Multiline = True
        txtLogAgente.Name = "txtLogAgente"
        txtLogAgente.ReadOnly = True
        txtLogAgente.ScrollBars = ScrollBars.Vertical
        txtLogAgente.Size = New Size(996, 642)
        txtLogAgente.TabIndex = 0
        ' 
        ' pannelloComandiAgente
        ' 
        pannelloComandiAgente.Controls.Add(btnEseguiCicloAgenteOra)
        pannelloComandiAgente.Controls.Add(btnPulisciLogAgente)
        pannelloComandiAgente.Controls.Add(lblStatoAgenteCorrente)
        pannelloComandiAgente.Dock = DockStyle.Top
        pannelloComandiAgente.Location = New Point(8, 8)
        pannelloComandiAgente.Name = "pannelloComandiAgente"
        pannelloComandiAgente.Size = New Size(996, 44)
        pannelloComandiAgente.TabIndex = 1
        ' 
        ' btnEseguiCicloAgenteOra
        ' 
        btnEseguiCicloAgenteOra.Location = New Point(0, 8)
        btnEseguiCicloAgenteOra.Name = "btnEseguiCicloAgenteOra"
        btnEseguiCicloAgenteOra.Size = New Size(140, 28)
        btnEseguiCicloAgenteOra.TabIndex = 0
        btnEseguiCicloAgenteOra.Text = "Esegui ciclo ora"
        ' 
        ' btnPulisciLogAgente
        ' 
        btnPulisciLogAgente.Location = New Point(148, 8)
        btnPulisciLogAgente.Name = "btnPulisciLogAgente"
        btnPulisciLogAgente.Size = New Size(100, 28)
        btnPulisciLogAgente.TabIndex = 1
        btnPulisciLogAgente.Text = "Pulisci log"
        ' 
        ' lblStatoAgenteCorrente
        ' 
        lblStatoAgenteCorrente.AutoSize = True
        lblStatoAgenteCorrente.ForeColor = Color.DimGray
        lblStatoAgenteCorrente.Location = New Point(258, 14)
        lblStatoAgenteCorrente.Name = "lblStatoAgenteCorrente"
        lblStatoAgenteCorrente.Size = New Size(60, 15)
        lblStatoAgenteCorrente.TabIndex = 2
        lblStatoAgenteCorrente.Text = "In attesa..."
        ' 
        ' paginaLog
        ' 
        paginaLog.BackColor = SystemColors.Control
        paginaLog.Controls.Add(grigliaLog)
        paginaLog.Controls.Add(pannelloFiltriLog)
        paginaLog.Location = New Point(4, 30)
        paginaLog.Name = "paginaLog"
        paginaLog.Padding = New Padding(8)
        paginaLog.Size = New Size(1012, 702)
        paginaLog.TabIndex = 5
        paginaLog.Text = "Log"
        ' 
        ' grigliaLog
        ' 
        grigliaLog.AllowUserToAddRows = False
        grigliaLog.AllowUserToDeleteRows = False
        grigliaLog.BackgroundColor = SystemColors.Window
        grigliaLog.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grigliaLog.Columns.AddRange(New DataGridViewColumn() {colLogData, colLogPc, colLogUtente, colLogTipo, colLogEsito, colLogRiferimento, colLogMessaggio})
        grigliaLog.Dock = DockStyle.Fill
        grigliaLog.Location = New Point(8, 88)
        grigliaLog.Name = "grigliaLog"
        grigliaLog.ReadOnly = True
        grigliaLog.RowHeadersVisible = False
        grigliaLog.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grigliaLog.Size = New Size(996, 606)
        grigliaLog.TabIndex = 0
        ' 
        ' colLogData
        ' 
        colLogData.HeaderText = "Data"
        colLogData.Name = "colLogData"
        colLogData.ReadOnly = True
        colLogData.Width = 130
        ' 
        ' colLogPc
        ' 
        colLogPc.HeaderText = "PC"
        colLogPc.Name = "colLogPc"
        colLogPc.ReadOnly = True
        ' 
        ' colLogUtente
        ' 
        colLogUtente.HeaderText = "Utente"
        colLogUtente.Name = "colLogUtente"
        colLogUtente.ReadOnly = True
        ' 
        ' colLogTipo
        ' 
        colLogTipo.HeaderText = "Tipo"
        colLogTipo.Name = "colLogTipo"
        colLogTipo.ReadOnly = True
        colLogTipo.Width = 110
        ' 
        ' colLogEsito
        ' 
        colLogEsito.HeaderText = "Esito"
        colLogEsito.Name = "colLogEsito"
        colLogEsito.ReadOnly = True
        colLogEsito.Width = 60
        ' 
        ' colLogRiferimento
        ' 
        colLogRiferimento.HeaderText = "Riferimento"
        colLogRiferimento.Name = "colLogRiferimento"
        colLogRiferimento.ReadOnly = True
        colLogRiferimento.Width = 220
        ' 
        ' colLogMessaggio
        ' 
        colLogMessaggio.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        colLogMessaggio.HeaderText = "Messaggio"
        colLogMessaggio.MinimumWidth = 200
        colLogMessaggio.Name = "colLogMessaggio"
        colLogMessaggio.ReadOnly = True
        ' 
        ' pannelloFiltriLog
        ' 
        pannelloFiltriLog.Controls.Add(lblFiltroTipoLog)
        pannelloFiltriLog.Controls.Add(cmbFiltroTipoLog)
        pannelloFiltriLog.Controls.Add(lblFiltroDal)
        pannelloFiltriLog.Controls.Add(dtpFiltroDal)
        pannelloFiltriLog.Controls.Add(lblFiltroAl)
        pannelloFiltriLog.Controls.Add(dtpFiltroAl)
        pannelloFiltriLog.Controls.Add(lblFiltroContiene)
        pannelloFiltriLog.Controls.Add(txtFiltroContiene)
        pannelloFiltriLog.Controls.Add(btnAggiornaLog)
        pannelloFiltriLog.Controls.Add(btnRimuoviLogVecchi)
        pannelloFiltriLog.Controls.Add(btnCancellaTuttiLog)
        pannelloFiltriLog.Dock = DockStyle.Top
        pannelloFiltriLog.Location = New Point(8, 8)
        pannelloFiltriLog.Name = "pannelloFiltriLog"
        pannelloFiltriLog.Size = New Size(996, 80)
        pannelloFiltriLog.TabIndex = 1
        ' 
        ' lblFiltroTipoLog
        ' 
        lblFiltroTipoLog.AutoSize = True
        lblFiltroTipoLog.Location = New Point(8, 11)
        lblFiltroTipoLog.Name = "lblFiltroTipoLog"
        lblFiltroTipoLog.Size = New Size(34, 15)
        lblFiltroTipoLog.TabIndex = 0
        lblFiltroTipoLog.Text = "Tipo:"
        ' 
        ' cmbFiltroTipoLog
        ' 
        cmbFiltroTipoLog.DropDownStyle = ComboBoxStyle.DropDownList
        cmbFiltroTipoLog.Items.AddRange(New Object() {"(tutti)", "backup", "spostamento", "scansione", "configurazione"})
        cmbFiltroTipoLog.Location = New Point(50, 7)
        cmbFiltroTipoLog.Name = "cmbFiltroTipoLog"
        cmbFiltroTipoLog.Size = New Size(140, 23)
        cmbFiltroTipoLog.TabIndex = 1
        ' 
        ' lblFiltroDal
        ' 
        lblFiltroDal.AutoSize = True
        lblFiltroDal.Location = New Point(210, 11)
        lblFiltroDal.Name = "lblFiltroDal"
        lblFiltroDal.Size = New Size(27, 15)
        lblFiltroDal.TabIndex = 2
        lblFiltroDal.Text = "Dal:"
        ' 
        ' dtpFiltroDal
        ' 
        dtpFiltroDal.Format = DateTimePickerFormat.Short
        dtpFiltroDal.Location = New Point(245, 7)
        dtpFiltroDal.Name = "dtpFiltroDal"
        dtpFiltroDal.Size = New Size(110, 23)
        dtpFiltroDal.TabIndex = 3
        ' 
        ' lblFiltroAl
        ' 
        lblFiltroAl.AutoSize = True
        lblFiltroAl.Location = New Point(365, 11)
        lblFiltroAl.Name = "lblFiltroAl"
        lblFiltroAl.Size = New Size(21, 15)
        lblFiltroAl.TabIndex = 4
        lblFiltroAl.Text = "Al:"
        ' 
        ' dtpFiltroAl
        ' 
        dtpFiltroAl.Format = DateTimePickerFormat.Short
        dtpFiltroAl.Location = New Point(390, 7)
        dtpFiltroAl.Name = "dtpFiltroAl"
        dtpFiltroAl.Size = New Size(110, 23)
        dtpFiltroAl.TabIndex = 5
        ' 
        ' lblFiltroContiene
        ' 
        lblFiltroContiene.AutoSize = True
        lblFiltroContiene.Location = New Point(515, 11)
        lblFiltroContiene.Name = "lblFiltroContiene"
        lblFiltroContiene.Size = New Size(58, 15)
        lblFiltroContiene.TabIndex = 6
        lblFiltroContiene.Text = "Contiene:"
        ' 
        ' txtFiltroContiene
        ' 
        txtFiltroContiene.Location = New Point(585, 7)
        txtFiltroContiene.Name = "txtFiltroContiene"
        txtFiltroContiene.Size = New Size(220, 23)
        txtFiltroContiene.TabIndex = 7
        ' 
        ' btnAggiornaLog
        ' 
        btnAggiornaLog.BackColor = Color.FromArgb(CByte(220), CByte(235), CByte(245))
        btnAggiornaLog.Location = New Point(8, 42)
        btnAggiornaLog.Name = "btnAggiornaLog"
        btnAggiornaLog.Size = New Size(110, 28)
        btnAggiornaLog.TabIndex = 8
        btnAggiornaLog.Text = "Aggiorna"
        btnAggiornaLog.UseVisualStyleBackColor = False
        ' 
        ' btnRimuoviLogVecchi
        ' 
        btnRimuoviLogVecchi.Location = New Point(126, 42)
        btnRimuoviLogVecchi.Name = "btnRimuoviLogVecchi"
        btnRimuoviLogVecchi.Size = New Size(180, 28)
        btnRimuoviLogVecchi.TabIndex = 9
        btnRimuoviLogVecchi.Text = "Rimuovi log > 30 giorni"
        ' 
        ' btnCancellaTuttiLog
        ' 
        btnCancellaTuttiLog.BackColor = Color.FromArgb(CByte(250), CByte(220), CByte(220))
        btnCancellaTuttiLog.Location = New Point(312, 42)
        btnCancellaTuttiLog.Name = "btnCancellaTuttiLog"
        btnCancellaTuttiLog.Size = New Size(170, 28)
        btnCancellaTuttiLog.TabIndex = 10
        btnCancellaTuttiLog.Text = "Cancella TUTTI i log"
        btnCancellaTuttiLog.UseVisualStyleBackColor = False
        ' 
        ' barraStato
        ' 
        barraStato.Items.AddRange(New ToolStripItem() {lblStato, lblStatoScansioneZone})
        barraStato.Location = New Point(0, 736)
        barraStato.Name = "barraStato"
        barraStato.Size = New Size(1020, 24)
        barraStato.TabIndex = 1
        ' 
        ' lblStato
        ' 
        lblStato.Name = "lblStato"
        lblStato.Size = New Size(918, 19)
        lblStato.Spring = True
        lblStato.Text = "Pronto."
        lblStato.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' lblStatoScansioneZone
        ' 
        lblStatoScansioneZone.BorderSides = ToolStripStatusLabelBorderSides.Left
        lblStatoScansioneZone.BorderStyle = Border3DStyle.Etched
        lblStatoScansioneZone.Name = "lblStatoScansioneZone"
        lblStatoScansioneZone.Size = New Size(87, 19)
        lblStatoScansioneZone.Text = "Indice zone: --"
        ' 
        ' timerScansioneZone
        ' 
        timerScansioneZone.Interval = 600000
        ' 
        ' timerAgentePulizia
        ' 
        timerAgentePulizia.Interval = 1800000
        ' 
        ' timerStatoServizio
        ' 
        timerStatoServizio.Interval = 5000
        ' 
        ' iconaTrayPrincipale
        ' 
        iconaTrayPrincipale.ContextMenuStrip = menuTrayPrincipale
        iconaTrayPrincipale.Icon = CType(risorse.GetObject("iconaTrayPrincipale.Icon"), Icon)
        iconaTrayPrincipale.Text = "Gestore Commesse"
        ' 
        ' menuTrayPrincipale
        ' 
        menuTrayPrincipale.Items.AddRange(New ToolStripItem() {voceTrayApri, voceTrayEsci})
        menuTrayPrincipale.Name = "menuTrayPrincipale"
        menuTrayPrincipale.Size = New Size(98, 48)
        ' 
        ' voceTrayApri
        ' 
        voceTrayApri.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        voceTrayApri.Name = "voceTrayApri"
        voceTrayApri.Size = New Size(97, 22)
        voceTrayApri.Text = "Apri"
        ' 
        ' voceTrayEsci
        ' 
        voceTrayEsci.Name = "voceTrayEsci"
        voceTrayEsci.Size = New Size(97, 22)
        voceTrayEsci.Text = "Esci"
        ' 
        ' FormPrincipale
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1020, 760)
        Controls.Add(tabPrincipale)
        Controls.Add(barraStato)
        Icon = CType(risorse.GetObject("$this.Icon"), Icon)
        MinimumSize = New Size(880, 640)
        Name = "FormPrincipale"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Gestore Commesse"
        tabPrincipale.ResumeLayout(False)
        paginaConfigurazione.ResumeLayout(False)
        layoutConfigurazione.ResumeLayout(False)
        groupPercorsi.ResumeLayout(False)
        layoutPercorsi.ResumeLayout(False)
        layoutPercorsi.PerformLayout()
        groupParametri7zip.ResumeLayout(False)
        groupParametri7zip.PerformLayout()
        CType(numLivelloCompressione, ComponentModel.ISupportInitialize).EndInit()
        CType(numThread, ComponentModel.ISupportInitialize).EndInit()
        groupParametriOperativi.ResumeLayout(False)
        groupParametriOperativi.PerformLayout()
        CType(numMesiFiltro, ComponentModel.ISupportInitialize).EndInit()
        CType(numTentativi, ComponentModel.ISupportInitialize).EndInit()
        groupCopiaZone.ResumeLayout(False)
        groupCopiaZone.PerformLayout()
        CType(grigliaPostazioni, ComponentModel.ISupportInitialize).EndInit()
        CType(numIntervalloScansione, ComponentModel.ISupportInitialize).EndInit()
        CType(numGiorniAgente, ComponentModel.ISupportInitialize).EndInit()
        groupMySql.ResumeLayout(False)
        groupMySql.PerformLayout()
        CType(numMySqlPort, ComponentModel.ISupportInitialize).EndInit()
        groupSistema.ResumeLayout(False)
        groupSistema.PerformLayout()
        pannelloPulsantiConfigurazione.ResumeLayout(False)
        paginaBackupCompressi.ResumeLayout(False)
        CType(grigliaCommesse, ComponentModel.ISupportInitialize).EndInit()
        pannelloFiltroBackup.ResumeLayout(False)
        pannelloFiltroBackup.PerformLayout()
        CType(numMesiFiltroBackup, ComponentModel.ISupportInitialize).EndInit()
        pannelloEsecuzione.ResumeLayout(False)
        pannelloEsecuzione.PerformLayout()
        paginaCopiaZone.ResumeLayout(False)
        CType(vistaWebCopiaZone, ComponentModel.ISupportInitialize).EndInit()
        pannelloStatoCopiaZone.ResumeLayout(False)
        paginaBackupRicorrenti.ResumeLayout(False)
        CType(grigliaBackupRicorrente, ComponentModel.ISupportInitialize).EndInit()
        pannelloComandiBackupRicorrente.ResumeLayout(False)
        pannelloComandiBackupRicorrente.PerformLayout()
        pannelloConfigBackupRicorrente.ResumeLayout(False)
        pannelloConfigBackupRicorrente.PerformLayout()
        pannelloStatoServizio.ResumeLayout(False)
        pannelloStatoServizio.PerformLayout()
        paginaAgente.ResumeLayout(False)
        paginaAgente.PerformLayout()
        pannelloComandiAgente.ResumeLayout(False)
        pannelloComandiAgente.PerformLayout()
        paginaLog.ResumeLayout(False)
        CType(grigliaLog, ComponentModel.ISupportInitialize).EndInit()
        pannelloFiltriLog.ResumeLayout(False)
        pannelloFiltriLog.PerformLayout()
        barraStato.ResumeLayout(False)
        barraStato.PerformLayout()
        menuTrayPrincipale.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
