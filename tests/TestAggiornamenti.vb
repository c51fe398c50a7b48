''' <summary>Aggiornamenti (M18) contro lo stand-in stubs/aggiornamenti avviato da run.sh.</summary>
Public Class TestAggiornamenti

    ''' <summary>
    ''' File that the local update server publishes as the version page. GC_AGGIORNAMENTI overrides
    ''' its root folder, and /tmp/gc-aggiornamenti is the fallback.
    ''' </summary>
    Private ReadOnly pagina As String = Path.Combine(If(Environment.GetEnvironmentVariable("GC_AGGIORNAMENTI"), "/tmp/gc-aggiornamenti"),
                                                     "www", "pagine", "utility", "gestorecommesse", "versione.php")

    ''' <summary>
    ''' Runs the server.sh control script found four directories above the test output folder,
    ''' passing a command such as "stop" or "start &lt;version&gt;", and waits for it to finish.
    ''' </summary>
    Private Sub Server(comando As String)
        Dim script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "aggiornamenti", "server.sh"))
        Process.Start("bash", """" & script & """ " & comando).WaitForExit()
    End Sub

    <Fact>
    Public Async Function Controlla_VersioneNuovaUgualeSenzaVersioneEServerFermo() As Task
        ' The build number is picked out of surrounding HTML. A number higher than the local build
        ' reports an available update and has no error.
        File.WriteAllText(pagina, "<p>Ultima build: 20991231.2359 (stabile)</p>")
        Dim nuova = Await M18_AutoUpdate.ControllaAggiornamentiAsync()
        Assert.Null(nuova.Errore)
        Assert.True(nuova.AggiornamentoDisponibile)
        Assert.Equal("20991231.2359", nuova.VersioneRemota)

        ' A page carrying the same number as the local build reports that the application is up to
        ' date.
        File.WriteAllText(pagina, "<p>20260520.1551</p>")
        Dim uguale = Await M18_AutoUpdate.ControllaAggiornamentiAsync()
        Assert.False(uguale.AggiornamentoDisponibile)
        Assert.Equal("Applicazione gia' aggiornata.", uguale.Messaggio)

        ' Text with no recognisable build number yields an error that quotes the page body.
        File.WriteAllText(pagina, "manutenzione in corso")
        Assert.Equal("Risposta inattesa dal server: 'manutenzione in corso'", (Await M18_AutoUpdate.ControllaAggiornamentiAsync()).Errore)

        ' Il server torna a pubblicare la versione locale: il controllo silenzioso all'avvio degli
        ' altri test non propone nulla.
        Server("stop")
        Try
            ' With the server stopped, the failure surfaces as an error prefixed "Rete: " and not
            ' as an exception.
            Assert.StartsWith("Rete: ", (Await M18_AutoUpdate.ControllaAggiornamentiAsync()).Errore)
        Finally
            Server("start 20260520.1551")
        End Try
    End Function

    <Fact>
    Public Sub Scarica_ArrivaAllaSostituzioneCheQuiNonParte()
        ' Installers already in the temp folder are listed first, so Except later isolates the
        ' single file that this test downloads.
        Dim prima = Directory.GetFiles(Path.GetTempPath(), "GestoreCommesse_update_20991231_2359_*.exe")
        Dim messaggio As String = Nothing
        ConForm(Function() New Form(),
            Async Function(f)
                ' Arms a reply of OK to the next message box; awaiting the task gives that box's
                ' text.
                Dim box = RispondiAlMessageBox(DialogResult.OK)
                ' The call returns True once the download succeeds, even though starting the
                ' replacement fails here and is only reported through the message box.
                Assert.True(Await M18_AutoUpdate.ScaricaEApplicaAsync(f, "20991231.2359"))
                messaggio = Await box
            End Function)

        Assert.Contains("Impossibile avviare l'aggiornamento:", messaggio)
        Dim scaricato = Directory.GetFiles(Path.GetTempPath(), "GestoreCommesse_update_20991231_2359_*.exe").Except(prima).Single()
        ' The downloaded file must match, byte for byte, the GestoreCommesse.exe that sits beside
        ' the version page.
        Assert.Equal(File.ReadAllBytes(Path.Combine(Path.GetDirectoryName(pagina), "GestoreCommesse.exe")), File.ReadAllBytes(scaricato))
        File.Delete(scaricato)

        ' Lo script di sostituzione con un percorso accentato (profilo "Nicolò"), come lo chiama
        ' ScaricaEApplicaAsync: cmd.exe lo legge nella code page OEM.
        Dim primaScript = Directory.GetFiles(Path.GetTempPath(), "gc_update_*.bat")
        Dim sorgente = Path.Combine(NuovaCartella(), "Nicolò", "GestoreCommesse_update.exe")
        ' Calls the private PianificaSostituzione through reflection, with a source path that
        ' contains a non-ASCII character, a target path and an empty third argument.
        Chiama(GetType(M18_AutoUpdate), Nothing, "PianificaSostituzione", sorgente, "/opt/GestoreCommesse.exe", "")
        Dim script = Directory.GetFiles(Path.GetTempPath(), "gc_update_*.bat").Except(primaScript).Single()
        ' The script is read back in the current culture's OEM code page; the assert passes only
        ' if the accented source path survives that encoding.
        Dim oem = Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage)
        Assert.Contains("set ""SRC=" & sorgente & """", File.ReadAllText(script, oem))
        File.Delete(script)
    End Sub

End Class
