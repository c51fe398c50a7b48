Imports System.ServiceProcess

''' <summary>
''' Gestione del servizio Windows GestoreCommesseSvc.
''' Wrapper per comandi sc.exe + classe ServiceController per leggere lo stato.
'''
''' Le operazioni di install/disinstall richiedono privilegi admin e vengono
''' eseguite lanciando sc.exe con Verb="runas" (UAC prompt).
''' </summary>
Public Module M14_GestioneServizio

    ''' <summary>
    ''' This is concatenated unquoted into every sc.exe command, so it must contain no spaces. The
    ''' display name and description are quoted, so they must contain no double quotes.
    ''' </summary>
    Public Const NomeServizio As String = "GestoreCommesseSvc"
    Public Const NomeVisualeServizio As String = "Gestore Commesse - Backup Notturno"
    Public Const DescrizioneServizio As String = "Esegue il backup notturno delle zone WorkNC sul NAS aziendale. Configurato dalla tab 'Backup ricorrenti' dell'app utente."

    Public Enum StatoServizio
        ''' <summary>Servizio non registrato in SCM.</summary>
        NonInstallato
        ''' <summary>Servizio registrato e in stato STOPPED.</summary>
        Fermo
        ''' <summary>Servizio in esecuzione.</summary>
        InEsecuzione
        ''' <summary>Start pending / Stop pending / Pause pending / Continue pending.</summary>
        InTransizione
        ''' <summary>Stato non classificabile o errore di accesso.</summary>
        Sconosciuto
    End Enum

    Public Class EsitoOperazioneServizio
        Public Property Successo As Boolean
        Public Property Messaggio As String
        ''' <summary>True se l'utente ha rifiutato l'UAC prompt o ha annullato.</summary>
        Public Property AnnullatoDaUtente As Boolean
    End Class

    ''' <summary>Legge lo stato corrente del servizio tramite ServiceController.
    ''' Se il servizio non esiste, ritorna NonInstallato.</summary>
    Public Function LeggiStatoServizio() As StatoServizio
        Try
            Using svc As New ServiceController(NomeServizio)
                ' Creating the ServiceController does not fail for an unregistered service.
                ' Reading Status does, with the InvalidOperationException caught below.
                Select Case svc.Status
                    Case ServiceControllerStatus.Running : Return StatoServizio.InEsecuzione
                    Case ServiceControllerStatus.Stopped : Return StatoServizio.Fermo
                    ' A paused service is reported as stopped.
                    Case ServiceControllerStatus.Paused : Return StatoServizio.Fermo
                    Case ServiceControllerStatus.StartPending, _
                         ServiceControllerStatus.StopPending, _
                         ServiceControllerStatus.PausePending, _
                         ServiceControllerStatus.ContinuePending
                        Return StatoServizio.InTransizione
                    Case Else : Return StatoServizio.Sconosciuto
                End Select
            End Using
        Catch ex As InvalidOperationException
            ' Servizio non trovato
            Return StatoServizio.NonInstallato
        Catch
            ' Any other failure, such as access denied, yields Sconosciuto.
            Return StatoServizio.Sconosciuto
        End Try
    End Function

    ''' <summary>Testo descrittivo leggibile dall'utente per lo stato.</summary>
    Public Function DescrizioneStato(stato As StatoServizio) As String
        Select Case stato
            Case StatoServizio.NonInstallato : Return "non installato"
            Case StatoServizio.Fermo : Return "fermo"
            Case StatoServizio.InEsecuzione : Return "in esecuzione"
            Case StatoServizio.InTransizione : Return "in transizione..."
            Case Else : Return "sconosciuto"
        End Select
    End Function

    ''' <summary>Installa il servizio puntando al GestoreCommesse.exe corrente.
    ''' binPath = "exePath" --servizio
    ''' Le virgolette interne sono escaped con backslash per essere compatibili con sc.exe.</summary>
    Public Function InstallaServizio() As EsitoOperazioneServizio
        ' The path of the current executable is fixed in the registration, so installing from a
        ' different folder registers that copy.
        Dim exePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, M16_AutoInstaller.NomeEseguibile)
        Dim binPath As String = """" & exePath & """ --servizio"

        ' sc.exe needs the space after each "binPath=", "start=" and "DisplayName=". The inner
        ' quotes are backslash-escaped, so C:\App\GestoreCommesse.exe becomes binPath=
        ' "\"C:\App\GestoreCommesse.exe\" --servizio".
        Dim esito = LanciaScExe("create " & NomeServizio & " binPath= """ & binPath.Replace("""", "\""") & """ start= auto DisplayName= """ & NomeVisualeServizio & """", "Installazione servizio")
        ' If creation fails, the description is not attempted. Each LanciaScExe call starts its
        ' own elevated sc.exe.
        If Not esito.Successo Then Return esito

        ' Imposta la description (disponibile da Windows Vista/Server 2008).
        LanciaScExe("description " & NomeServizio & " """ & DescrizioneServizio & """", "Descrizione servizio")

        ' This returns success even when the description step fails, because its result is
        ' discarded.
        Return New EsitoOperazioneServizio With {
            .Successo = True,
            .Messaggio = "Servizio installato correttamente."
        }
    End Function

    ''' <summary>Disinstalla il servizio. Se è in esecuzione lo ferma prima.</summary>
    Public Function DisinstallaServizio() As EsitoOperazioneServizio
        ' Tentativo di stop preventivo (ignora errori se già fermo).
        Try
            Using svc As New ServiceController(NomeServizio)
                ' Only a running service is stopped first. Pending or paused states go straight to
                ' delete.
                If svc.Status = ServiceControllerStatus.Running Then
                    LanciaScExe("stop " & NomeServizio, "Stop pre-disinstallazione")
                    Try
                        svc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(15))
                    Catch
                        ' se non scende in 15 sec, proseguiamo comunque a delete
                    End Try
                End If
            End Using
        Catch
            ' servizio non trovato o altro: passiamo direttamente a sc delete
        End Try

        ' The result of the stop attempt is ignored; only the delete outcome is returned.
        Return LanciaScExe("delete " & NomeServizio, "Disinstallazione servizio")
    End Function

    ''' <summary>
    ''' Exit code 0 does not mean the service is already running. The state may still read
    ''' InTransizione.
    ''' </summary>
    Public Function AvviaServizio() As EsitoOperazioneServizio
        Return LanciaScExe("start " & NomeServizio, "Avvio servizio")
    End Function

    Public Function StopServizio() As EsitoOperazioneServizio
        Return LanciaScExe("stop " & NomeServizio, "Stop servizio")
    End Function

    ''' <summary>Lancia sc.exe con UAC (Verb="runas"). Cattura exit code etc.
    ''' Attende la terminazione (sc.exe é veloce) e ritorna l'esito.</summary>
    Private Function LanciaScExe(argomenti As String, descrizione As String) As EsitoOperazioneServizio
        Try
            ' Verb "runas" only works with UseShellExecute = True, which rules out redirecting
            ' output. The exit code is therefore the only result read back.
            Dim psi As New ProcessStartInfo() With {
                .FileName = "sc.exe",
                .Arguments = argomenti,
                .UseShellExecute = True,
                .Verb = "runas",
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
            Using proc As Process = Process.Start(psi)
                ' The return value is ignored. If sc.exe is still running after 30 s, reading
                ' ExitCode throws and the generic catch reports it.
                proc.WaitForExit(30000)
                If proc.ExitCode = 0 Then
                    Return New EsitoOperazioneServizio With {.Successo = True, .Messaggio = descrizione & ": OK"}
                Else
                    Return New EsitoOperazioneServizio With {.Successo = False, .Messaggio = descrizione & ": sc.exe ha restituito exit code " & proc.ExitCode.ToString()}
                End If
            End Using
        Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode = 1223
            ' 1223 = ERROR_CANCELLED: utente ha rifiutato il UAC prompt
            Return New EsitoOperazioneServizio With {.Successo = False, .AnnullatoDaUtente = True, .Messaggio = descrizione & ": operazione annullata o credenziali amministratore non fornite."}
        Catch ex As Exception
            Return New EsitoOperazioneServizio With {.Successo = False, .Messaggio = descrizione & ": " & ex.Message}
        End Try
    End Function

End Module
