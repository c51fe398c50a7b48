' Stand-in di Microsoft.Web.WebView2 (controllo WinForms e CoreWebView2) per le build non-Windows:
' il runtime di Edge non esiste qui e un motore di rendering non viene ricostruito. Tiene solo i
' membri che il programma chiama. Navigate risolve l'URL con la mappatura host -> cartella e
' solleva NavigationCompleted sul thread UI dopo essere tornato (riuscita se il file esiste).
' La parte della pagina la fa chi usa lo stand-in: PostaMessaggioDallaPagina consegna un
' messaggio come lo invierebbe window.chrome.webview.postMessage, e gli script passati a
' ExecuteScriptAsync restano in ScriptEseguiti, in ordine.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Namespace Global.Microsoft.Web.WebView2.Core

    Public Enum CoreWebView2HostResourceAccessKind
        Deny
        Allow
        DenyCors
    End Enum

    Public Enum CoreWebView2WebErrorStatus
        Unknown
        ConnectionAborted
        HostNameNotResolved
    End Enum

    Public Class CoreWebView2Environment
        Public ReadOnly Property UserDataFolder As String

        Private Sub New(cartellaDati As String)
            UserDataFolder = cartellaDati
        End Sub

        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing,
                                           Optional userDataFolder As String = Nothing,
                                           Optional options As Object = Nothing) As Task(Of CoreWebView2Environment)
            ' The userDataFolder argument is stored unchanged, so UserDataFolder stays Nothing
            ' when none is given, while the real CreateAsync then reports a default folder;
            ' browserExecutableFolder and options are ignored.
            Return Task.FromResult(New CoreWebView2Environment(userDataFolder))
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Public ReadOnly Property WebMessageAsJson As String
        Friend Sub New(json As String)
            WebMessageAsJson = json
        End Sub
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean
        Public ReadOnly Property WebErrorStatus As CoreWebView2WebErrorStatus
        Friend Sub New(riuscita As Boolean, stato As CoreWebView2WebErrorStatus)
            IsSuccess = riuscita
            WebErrorStatus = stato
        End Sub
    End Class

    Public Class CoreWebView2
        Private ReadOnly mappature As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly script As New List(Of String)

        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public ReadOnly Property Source As String = "about:blank"
        ''' <summary>Percorso del file caricato dall'ultima navigazione riuscita.</summary>
        Public ReadOnly Property FilePagina As String

        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        Public Sub SetVirtualHostNameToFolderMapping(hostName As String, folderPath As String, accessKind As CoreWebView2HostResourceAccessKind)
            ' accessKind is ignored here, so every mapped folder is reachable, unlike the real
            ' control, which enforces Deny, Allow and DenyCors.
            mappature(hostName) = folderPath
        End Sub

        Public Sub Navigate(uri As String)
            _Source = uri
            Dim indirizzo As New System.Uri(uri)
            Dim cartella As String = Nothing
            Dim file As String = Nothing
            If mappature.TryGetValue(indirizzo.Host, cartella) Then
                file = Path.Combine(cartella, System.Uri.UnescapeDataString(indirizzo.AbsolutePath.TrimStart("/"c)))
            End If
            Dim riuscita As Boolean = file IsNot Nothing AndAlso IO.File.Exists(file)
            _FilePagina = If(riuscita, file, Nothing)
            Dim contesto As SynchronizationContext = If(SynchronizationContext.Current, New SynchronizationContext())
            contesto.Post(Sub(stato) RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(
                riuscita, If(riuscita, CoreWebView2WebErrorStatus.Unknown, CoreWebView2WebErrorStatus.HostNameNotResolved))), Nothing)
        End Sub

        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            SyncLock script
                script.Add(javaScript)
            End SyncLock
            ' The script is only recorded and the result is always the JSON text "null", while the
            ' real method runs the script and returns its result as JSON.
            Return Task.FromResult("null")
        End Function

        ''' <summary>Gli script ricevuti finora, in ordine.</summary>
        Public ReadOnly Property ScriptEseguiti As List(Of String)
            Get
                SyncLock script
                    Return New List(Of String)(script)
                End SyncLock
            End Get
        End Property

        ''' <summary>Consegna un messaggio come lo posterebbe la pagina (JSON).</summary>
        Public Sub PostaMessaggioDallaPagina(json As String)
            RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(json))
        End Sub
    End Class

End Namespace

Namespace Global.Microsoft.Web.WebView2.WinForms

    Public Class CoreWebView2CreationProperties
    End Class

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Public Property AllowExternalDrop As Boolean = True
        Public Property CreationProperties As CoreWebView2CreationProperties
        Public Property DefaultBackgroundColor As Color = Color.White
        Public Property ZoomFactor As Double = 1.0
        Public ReadOnly Property CoreWebView2 As Microsoft.Web.WebView2.Core.CoreWebView2

        Public Function EnsureCoreWebView2Async(Optional environment As Microsoft.Web.WebView2.Core.CoreWebView2Environment = Nothing) As Task
            ' The environment argument is ignored.
            If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Microsoft.Web.WebView2.Core.CoreWebView2()
            Return Task.CompletedTask
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.Clear(DefaultBackgroundColor)
            TextRenderer.DrawText(e.Graphics, "Stand-in WebView2: nessun motore web su questa macchina." & vbCrLf &
                                  If(_CoreWebView2 IsNot Nothing, _CoreWebView2.Source, ""), Font, New Point(10, 10), Color.DimGray)
        End Sub
    End Class

End Namespace
