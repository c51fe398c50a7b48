' Saves the workstation grid to the database and hosts the zone-copy web page in WebView2, routing
' the page's messages to handlers. Saving checks every grid row before any database write, then
' writes each row on its own, with the row Tag holding the PC name last saved so that a changed
' name becomes remove-old plus upsert-new. The WebView is set up with a data folder beside the
' executable and a virtual host mapped to the Risorse folder. Only when that folder exists are the
' message and navigation handlers attached and index.html loaded. Page messages reach
' OnMessaggioDaJs, which dispatches on the action name and replies through InviaAlBrowser.
Option Strict On
Option Explicit On

Imports Microsoft.Web.WebView2.Core

Partial Public Class FormPrincipale
    Inherits Form

    Private Async Sub btnSalvaPostazioni_Click(sender As Object, e As EventArgs) Handles btnSalvaPostazioni.Click
        ' An empty encrypted MySQL password stops the save before any grid row is read.
        If String.IsNullOrEmpty(M00_Avvio.MySqlPasswordCifrata) Then
            MessageBox.Show(Me, "Configura MySQL prima di salvare l'anagrafica postazioni.",
                            "Salva postazioni", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Snapshot delle righe: (riga, nomePc, nome, uncCondiviso) - validazione preliminare format-by-row.
        Dim righe As New List(Of (Riga As DataGridViewRow, NomePc As String, Nome As String, Percorso As String))
        ' This validation pass finishes before any write, so one incomplete row cancels the whole
        ' save and nothing reaches the database. Null cells become "" and then fail the length
        ' check.
        For Each riga As DataGridViewRow In grigliaPostazioni.Rows
            Dim nomePc As String = If(riga.Cells(colNomePc.Index).Value, "").ToString().Trim()
            Dim nome As String = If(riga.Cells(colNomeAmichevole.Index).Value, "").ToString().Trim()
            Dim percorso As String = If(riga.Cells(colPercorsoUncPostazione.Index).Value, "").ToString().Trim()
            If nomePc.Length = 0 OrElse nome.Length = 0 OrElse percorso.Length = 0 Then
                MessageBox.Show(Me,
                                "Tutte le righe devono avere Nome PC, Nome e Percorso UNC compilati." & vbCrLf &
                                "Riga incompleta trovata: NomePc=""" & nomePc & """ Nome=""" & nome & """.",
                                "Salva postazioni", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            righe.Add((riga, nomePc, nome, percorso))
        Next

        ' The button stays disabled across the awaited writes so a second click cannot start a
        ' parallel save. The Finally block turns it back on even if an exception escapes the loop.
        btnSalvaPostazioni.Enabled = False
        Dim errori As New List(Of String)

        Try
            For Each r In righe
                Try
                    ' An empty Tag means there is no previous key, so the row is only upserted.
                    ' For example, Tag "PC01" with new name "pc01" matches ignoring case and only
                    ' upserts, while new name "PC02" removes PC01 and then upserts PC02.
                    Dim nomePcOriginale As String = CStr(If(r.Riga.Tag, ""))

                    ' Se abbiamo una chiave originale ed e' diversa dalla nuova, rimuoviamo
                    ' la vecchia riga e inseriamo la nuova (intera operazione = "rinomina chiave").
                    If nomePcOriginale.Length > 0 AndAlso
                       Not String.Equals(nomePcOriginale, r.NomePc, StringComparison.OrdinalIgnoreCase) Then
                        Await M08_DatabaseZone.RimuoviPostazione(nomePcOriginale)
                    End If

                    Await M08_DatabaseZone.UpsertPostazione(New M08_DatabaseZone.Postazione With {
                        .NomePc = r.NomePc,
                        .Nome = r.Nome,
                        .PercorsoUncCondiviso = r.Percorso
                    })

                    ' Aggiorna il Tag per le prossime operazioni in questa sessione.
                    r.Riga.Tag = r.NomePc
                Catch ex As Exception
                    ' A failure is recorded and the loop moves on, so rows saved earlier stay
                    ' saved. The Tag of a failed row keeps its old value.
                    errori.Add(r.NomePc & ": " & ex.Message)
                End Try
            Next
        Finally
            btnSalvaPostazioni.Enabled = True
        End Try

        ' The grid is reloaded from the database only when every row succeeded. After a partial
        ' failure the edited grid is left as it is so the user can retry.
        If errori.Count = 0 Then
            lblStato.Text = "Anagrafica postazioni salvata (" & righe.Count.ToString() & " righe)."
            Await CaricaPostazioniDaDb()
        Else
            MessageBox.Show(Me,
                            "Alcune righe non sono state salvate:" & vbCrLf & vbCrLf &
                            String.Join(vbCrLf, errori),
                            "Salva postazioni", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Async Function InizializzaWebViewCopiaZone() As Task
        Try
            lblStatoCopiaZone.Text = "  WebView2: inizializzazione in corso..."

            ' Path dei dati WebView2: cartella locale all'applicazione
            Dim cartellaDati As String = System.IO.Path.Combine(
                AppDomain.CurrentDomain.BaseDirectory, "WebView2_Data")
            ' CreateDirectory does nothing if the folder already exists.
            IO.Directory.CreateDirectory(cartellaDati)

            ' Passing Nothing as the browser folder uses the installed WebView2 runtime, and the
            ' user data folder is the one created above.
            Dim env As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(
                Nothing, cartellaDati, Nothing)
            Await vistaWebCopiaZone.EnsureCoreWebView2Async(env)

            ' Mappa l'host virtuale https://gestorecommesse.local/ alla cartella Risorse/
            ' Cosi' index.html puo' fare fetch relativi e caricare .css/.js senza CORS.
            Dim cartellaRisorse As String = System.IO.Path.Combine(
                AppDomain.CurrentDomain.BaseDirectory, "Risorse")
            ' Without Risorse no handlers are attached and no page is loaded. The label shows the
            ' expected path instead.
            If IO.Directory.Exists(cartellaRisorse) Then
                vistaWebCopiaZone.CoreWebView2.SetVirtualHostNameToFolderMapping(
                    "gestorecommesse.local", cartellaRisorse,
                    CoreWebView2HostResourceAccessKind.Allow)

                ' Impostazioni WebView: strumenti sviluppatore attivi, zoom e barra di stato disattivati
                vistaWebCopiaZone.CoreWebView2.Settings.AreDevToolsEnabled = True
                vistaWebCopiaZone.CoreWebView2.Settings.IsZoomControlEnabled = False
                vistaWebCopiaZone.CoreWebView2.Settings.IsStatusBarEnabled = False

                ' Subscribe agli eventi del WebView2
                AddHandler vistaWebCopiaZone.CoreWebView2.WebMessageReceived, AddressOf OnMessaggioDaJs
                AddHandler vistaWebCopiaZone.CoreWebView2.NavigationCompleted, AddressOf OnNavigazioneCompletata

                ' Navigate only starts the load and is not awaited.
                vistaWebCopiaZone.CoreWebView2.Navigate("https://gestorecommesse.local/index.html")
                lblStatoCopiaZone.Text = "  WebView2: caricamento pagina..."
            Else
                lblStatoCopiaZone.Text = "  WebView2: cartella Risorse non trovata (" & cartellaRisorse & ")"
            End If
        Catch ex As Exception
            lblStatoCopiaZone.Text = "  WebView2: errore inizializzazione - " & ex.Message
        End Try
    End Function

    Private Async Sub OnMessaggioDaJs(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' A message that fails to decode or has no action is ignored and gets no reply.
        Dim msg As M10_PonteJavaScript.MessaggioInArrivo = M10_PonteJavaScript.DecodificaMessaggio(e.WebMessageAsJson)
        If msg Is Nothing OrElse String.IsNullOrEmpty(msg.Azione) Then Return

        Select Case msg.Azione
            Case "richiediIdentita"
                Await InviaAlBrowser(M10_PonteJavaScript.CodificaIdentita(M00_Avvio.NomeUtente))
            Case "cerca"
                Await GestisciRicerca(msg)
            Case "aggiornaIndice"
                Await GestisciAggiornaIndice()
            Case "richiediSpostamento"
                Await GestisciRichiestaSpostamento(msg)
            ' Unknown actions get an error reply, so the page is never left without an answer.
            Case Else
                Await InviaAlBrowser(M10_PonteJavaScript.CodificaErrore("Azione sconosciuta dal browser: " & msg.Azione))
        End Select
    End Sub

    Private Async Function GestisciRicerca(messaggio As M10_PonteJavaScript.MessaggioInArrivo) As Task
        Dim filtri = M10_PonteJavaScript.EstraiFiltriRicerca(messaggio)
        Dim risultato As List(Of M08_DatabaseZone.ZonaIndicizzata) = Nothing
        Dim erroreRicerca As String = Nothing
        Try
            ' At most 500 zones are requested for one search.
            risultato = Await M08_DatabaseZone.LeggiZone(
                filtri.Commessa, filtri.Percorso, filtri.Zona, filtri.Proprietario, 500)
        Catch ex As Exception
            erroreRicerca = "Ricerca fallita: " & ex.Message
        End Try

        ' Invia sempre qualcosa al browser, anche in caso di errore, per non lasciarlo appeso.
        If erroreRicerca IsNot Nothing Then
            Await InviaAlBrowser(M10_PonteJavaScript.CodificaErrore(erroreRicerca))
            Return
        End If

        ' Results are sent only when the query did not throw.
        Await InviaAlBrowser(M10_PonteJavaScript.CodificaRisultati(risultato))
    End Function

End Class
