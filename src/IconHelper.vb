Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Centralizza il caricamento e l'applicazione dell'icona applicazione.
''' </summary>
Public Module IconHelper

    Private Const NomeRisorsaIcona As String = "GestoreCommesse.ico"
    Private _iconaCacheata As Icon
    ''' <summary>
    ''' The resource is read at most once: if it is missing or fails to load, every later call
    ''' returns Nothing without retrying.
    ''' </summary>
    Private _tentataLettura As Boolean = False
    Private ReadOnly _lockObj As New Object()

    ''' <summary>
    ''' Applica l'icona a un Form / ChildForm / Dialog. Tollerante agli errori (no-op se la
    ''' risorsa non e' presente).
    ''' </summary>
    Public Sub ApplyTo(frm As Form)
        If frm Is Nothing Then Return
        Dim ic = GetIcona()
        If ic IsNot Nothing Then
            Try
                ' Every form gets the same cached Icon instance; a failed assignment is ignored so
                ' opening a form never fails over its icon.
                frm.Icon = ic
            Catch
            End Try
        End If
    End Sub

    Private Function GetIcona() As Icon
        SyncLock _lockObj
            If _tentataLettura Then Return _iconaCacheata
            _tentataLettura = True
            Try
                Using s As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(NomeRisorsaIcona)
                    If s IsNot Nothing Then _iconaCacheata = New Icon(s)
                End Using
            Catch
                _iconaCacheata = Nothing
            End Try
            Return _iconaCacheata
        End SyncLock
    End Function

End Module
