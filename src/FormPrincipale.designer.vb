Partial Class FormPrincipale
    Inherits System.Windows.Forms.Form

    Public Sub New()
        elencoVisibile = New List(Of M02_ScansioneCartelle.ZonaArchiviabile)()
        uscitaConferma = False
        elaborazioneInCorso = False
        scansioneZoneInCorso = False
        cicloAgenteInCorso = False
        ultimoToggleTabLog = DateTime.MinValue
        ultimoMessaggioAgente = ""
        contatoreDuplicatiAgente = 0
        webViewPronta = False
        ColoreOk = Color.LimeGreen
        ColoreErrore = Color.OrangeRed
        ColoreAvviso = Color.Gold
        ColoreNeutro = Color.Silver
        spostamentoInCorso = False
        cicloBackupRicorrenteInCorso = False
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents tabPrincipale As TabControl
    Friend WithEvents paginaConfigurazione As TabPage
    Friend WithEvents paginaBackupCompressi As TabPage
    Friend WithEvents paginaCopiaZone As TabPage
    Friend WithEvents paginaBackupRicorrenti As TabPage
    Friend WithEvents paginaAgente As TabPage
    Friend WithEvents paginaLog As TabPage
    Friend WithEvents pannelloStatoServizio As Panel
    Friend WithEvents lblTitoloServizio As Label
    Friend WithEvents lblStatoServizioCorrente As Label
    Friend WithEvents btnInstallaServizio As Button
    Friend WithEvents btnAvviaServizio As Button
    Friend WithEvents btnStopServizio As Button
    Friend WithEvents btnDisinstallaServizio As Button
    Friend WithEvents btnAggiornaStatoServizio As Button
    Friend WithEvents pannelloConfigBackupRicorrente As Panel
    Friend WithEvents chkAbilitaBackupNotturno As CheckBox
    Friend WithEvents lblOrarioBackup As Label
    Friend WithEvents dtpOrarioBackup As DateTimePicker
    Friend WithEvents lblCartellaNas As Label
    Friend WithEvents txtCartellaNasBackup As TextBox
    Friend WithEvents btnSfogliaCartellaNas As Button
    Friend WithEvents btnSalvaConfigBackupRicorrente As Button
    Friend WithEvents pannelloComandiBackupRicorrente As Panel
    Friend WithEvents btnEseguiBackupOra As Button
    Friend WithEvents btnAggiornaGrigliaBackup As Button
    Friend WithEvents lblStatoBackupRicorrente As Label
    Friend WithEvents grigliaBackupRicorrente As DataGridView
    Friend WithEvents colBrCommessa As DataGridViewTextBoxColumn
    Friend WithEvents colBrPercorso As DataGridViewTextBoxColumn
    Friend WithEvents colBrZona As DataGridViewTextBoxColumn
    Friend WithEvents colBrWorkzoneMod As DataGridViewTextBoxColumn
    Friend WithEvents colBrUltimoBackup As DataGridViewTextBoxColumn
    Friend WithEvents colBrUltimoTentativo As DataGridViewTextBoxColumn
    Friend WithEvents colBrTentativiFalliti As DataGridViewTextBoxColumn
    Friend WithEvents colBrMessaggio As DataGridViewTextBoxColumn
    Friend WithEvents timerStatoServizio As System.Windows.Forms.Timer
    Friend WithEvents pannelloFiltriLog As Panel
    Friend WithEvents lblFiltroTipoLog As Label
    Friend WithEvents cmbFiltroTipoLog As ComboBox
    Friend WithEvents lblFiltroDal As Label
    Friend WithEvents dtpFiltroDal As DateTimePicker
    Friend WithEvents lblFiltroAl As Label
    Friend WithEvents dtpFiltroAl As DateTimePicker
    Friend WithEvents lblFiltroContiene As Label
    Friend WithEvents txtFiltroContiene As TextBox
    Friend WithEvents btnAggiornaLog As Button
    Friend WithEvents btnRimuoviLogVecchi As Button
    Friend WithEvents btnCancellaTuttiLog As Button
    Friend WithEvents grigliaLog As DataGridView
    Friend WithEvents colLogData As DataGridViewTextBoxColumn
    Friend WithEvents colLogPc As DataGridViewTextBoxColumn
    Friend WithEvents colLogUtente As DataGridViewTextBoxColumn
    Friend WithEvents colLogTipo As DataGridViewTextBoxColumn
    Friend WithEvents colLogEsito As DataGridViewTextBoxColumn
    Friend WithEvents colLogRiferimento As DataGridViewTextBoxColumn

End Class
