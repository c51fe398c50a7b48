Imports System.Text.Json
Imports System.Threading
Imports MySqlConnector
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Net.Http

Partial Public Class FormPrincipale
    Inherits Form

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

#Region "Campi privati"

    ' Dati correnti
    Private elencoVisibile As List(Of M02_ScansioneCartelle.ZonaArchiviabile)

    ' Conferma di uscita
    Private uscitaConferma As Boolean

    ' Cancellation token sorgente
    Private tokenSorgente As CancellationTokenSource

    ' Flag di elaborazione
    Private elaborazioneInCorso As Boolean
    ''' <summary>
    ''' A plain Boolean with no lock or Interlocked. It can only guard against re-entry when every
    ''' read and write happens on the UI thread.
    ''' </summary>
    Private scansioneZoneInCorso As Boolean

    ' Flag anti-reentrancy agente autonomo
    Private cicloAgenteInCorso As Boolean

    ' Metadati tab Log/Agente
    Private ultimoToggleTabLog As DateTime
    Private ultimoMessaggioAgente As String
    Private contatoreDuplicatiAgente As Integer

    ' Flag WebView2 inizializzata
    Private webViewPronta As Boolean

    ' Tooltip per hint
    Private toolTipConfig As ToolTip

    ' Colori indicatori di stato
    Private ReadOnly ColoreOk As Color
    ''' <summary>
    ''' ColoreOk, ColoreErrore, ColoreAvviso and ColoreNeutro are ReadOnly with no initializer. Only
    ''' a constructor of this class can assign them.
    ''' </summary>
    Private ReadOnly ColoreErrore As Color
    Private ReadOnly ColoreAvviso As Color
    Private ReadOnly ColoreNeutro As Color

    ''' <summary>
    ''' Same rule as the other InCorso flags. Each one starts False and must be reset on every exit
    ''' path, including exceptions, or the guarded action stays blocked.
    ''' </summary>
    Private spostamentoInCorso As Boolean
    Private cicloBackupRicorrenteInCorso As Boolean

#End Region

End Class
