Imports Microsoft.Win32

''' <summary>Tab Log, tab Agente, "Avvia con Windows", tray e installazione (M16).</summary>
Public Class TestLogAgenteSistema

    Public Sub New()
        PreparaDatabase()
        M00_Avvio.Inizializza()
        ' With tray minimization on, closing the form hides it instead of ending it, which the
        ' tray test relies on.
        M00_Avvio.MinimizzaInTray = True
    End Sub

    ''' <summary>
    ''' Adds one row, dated giorniFa days back, to each of the four log tables; the message is
    ''' prefixed with the log type except in log_configurazione.
    ''' </summary>
    Private Sub InserisciLog(giorniFa As Integer, testo As String)
        Dim quando = Date.Now.AddDays(-giorniFa)
        Comando("INSERT INTO log_backup (data_evento, nome_pc, utente_windows, commessa, percorso_relativo, esito, messaggio) VALUES (@p0, 'PC', 'u', '100', '100/ZonaA', 'ok', @p1)", quando, "backup " & testo)
        Comando("INSERT INTO log_spostamento (data_evento, nome_pc, utente_windows, commessa, percorso_relativo, esito, messaggio) VALUES (@p0, 'PC', 'u', '200', '200/ZonaB', 'errore', @p1)", quando, "spostamento " & testo)
        Comando("INSERT INTO log_scansione (data_evento, nome_pc, utente_windows, tipo, esito, messaggio) VALUES (@p0, 'PC', 'u', 'scansione_indice', 'ok', @p1)", quando, "scansione " & testo)
        Comando("INSERT INTO log_configurazione (data_evento, nome_pc, utente_windows, chiave_modificata, valore_precedente, valore_nuovo) VALUES (@p0, 'PC', 'u', 'SplitVolumi', '', @p1)", quando, testo)
    End Sub

    <Fact>
    Public Sub Log_LetturaConFiltriDaCtrlShiftERimozioni()
        ' Four recent rows and four rows 40 days old.
        InserisciLog(2, "recente")
        InserisciLog(40, "vecchio")

        ConForm(Function() New FormPrincipale(),
            Async Function(f)
                ' Ctrl+Shift mostra la tab Log e la carica dal DB (filtro: ultimi 7 giorni).
                Await CType(Chiama(GetType(FormPrincipale), f, "ToggleTabLog"), Task)
                Assert.Same(f.paginaLog, f.tabPrincipale.SelectedTab)
                Assert.Equal(4, f.grigliaLog.Rows.Count)

                f.cmbFiltroTipoLog.SelectedItem = "spostamento"
                f.btnAggiornaLog.PerformClick()
                Await AttendiFinche(Function() f.grigliaLog.Rows.Count = 1)
                ' The reference column joins commessa and percorso_relativo with a slash: "200" +
                ' "/" + "200/ZonaB".
                Assert.Equal("200/200/ZonaB", f.grigliaLog.Rows(0).Cells(f.colLogRiferimento.Index).Value)

                f.cmbFiltroTipoLog.SelectedItem = "(tutti)"
                f.dtpFiltroDal.Value = Date.Today.AddDays(-60)
                ' Going back 60 days includes both sets, and "VECCHIO" still keeps the four old
                ' rows, so the text filter ignores case.
                f.txtFiltroContiene.Text = "VECCHIO"
                f.btnAggiornaLog.PerformClick()
                Await AttendiFinche(Function() f.grigliaLog.Rows.Count = 4 AndAlso
                    f.grigliaLog.Rows.Cast(Of DataGridViewRow)().All(Function(r) CStr(r.Cells(f.colLogMessaggio.Index).Value).Contains("vecchio")))
            End Function)

        ' Only the four 40-day-old rows are older than 30 days; clearing everything then deletes
        ' the remaining four.
        Assert.Equal(4L, M08_DatabaseZone.RimuoviLogPrimaDi(Date.Now.AddDays(-30)).GetAwaiter().GetResult())
        Assert.Equal(4L, M08_DatabaseZone.CancellaTuttiLog().GetAwaiter().GetResult())
        Assert.Equal(0L, CLng(Scalare("SELECT COUNT(*) FROM log_backup")))
    End Sub

    <Fact>
    Public Sub Agente_SenzaMySqlRifiutaEPiegaLeRigheRipetute()
        ' An empty encrypted password means MySQL is not configured, so every agent cycle is
        ' skipped.
        M00_Avvio.MySqlPasswordCifrata = ""
        ConForm(Function() New FormPrincipale(),
            Async Function(f)
                f.tabPrincipale.SelectedTab = f.paginaAgente
                f.txtLogAgente.Clear()
                ' Three identical skip messages are folded into a single line ending with "(x 3)"
                ' instead of three lines.
                f.btnEseguiCicloAgenteOra.PerformClick()
                f.btnEseguiCicloAgenteOra.PerformClick()
                f.btnEseguiCicloAgenteOra.PerformClick()
                Await AttendiFinche(Function() f.txtLogAgente.Text.Contains("(x 3)"))
                Dim righe = f.txtLogAgente.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                Assert.Single(righe)
                Assert.EndsWith("MySQL non configurato: salto il ciclo (configura la password e premi 'Esegui ciclo ora'). (x 3)", righe(0))
                Assert.Equal("MySQL non configurato (password vuota) - agente in pausa.", f.lblStatoAgenteCorrente.Text)

                f.btnPulisciLogAgente.PerformClick()
                Assert.Equal("", f.txtLogAgente.Text)
                ' After clearing, the same message starts a new line without a repeat counter.
                f.btnEseguiCicloAgenteOra.PerformClick()
                Await AttendiFinche(Function() f.txtLogAgente.Text.Length > 0)
                Assert.DoesNotContain("(x ", f.txtLogAgente.Text)
            End Function)
    End Sub

    <Fact>
    Public Sub AvviaConWindows_ScriveERimuoveIlValoreRun()
        Const chiave As String = "Software\Microsoft\Windows\CurrentVersion\Run"
        ' Creates the Run key in case it does not exist yet, so OpenSubKey below does not return
        ' Nothing.
        Registry.CurrentUser.CreateSubKey(chiave).Dispose()
        M00_Avvio.AvviaConWindows = True
        M00_Avvio.ApplicaAvvioWindows()
        Using k = Registry.CurrentUser.OpenSubKey(chiave)
            ' The value is the quoted full path of GestoreCommesse.exe in the program's base
            ' directory.
            Assert.Equal("""" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GestoreCommesse.exe") & """", k.GetValue("GestoreCommesse"))
        End Using

        M00_Avvio.AvviaConWindows = False
        M00_Avvio.ApplicaAvvioWindows()
        Using k = Registry.CurrentUser.OpenSubKey(chiave)
            ' Turning the option off removes the Run value entirely.
            Assert.Null(k.GetValue("GestoreCommesse"))
        End Using
    End Sub

    <Fact>
    Public Sub Tray_ChiusuraNascondeApriRipristinaEsciChiude()
        M00_Avvio.MySqlPasswordCifrata = ""
        Dim chiuso As Boolean = False
        ConForm(Function() New FormPrincipale(),
            Async Function(f)
                AddHandler f.FormClosed, Sub() chiuso = True
                ' Close with tray minimization hides the form and shows the tray icon without
                ' raising FormClosed; the delay lets the close be processed.
                f.Close()
                Await Task.Delay(200)
                Assert.False(f.Visible)
                Assert.True(f.iconaTrayPrincipale.Visible)
                Assert.False(chiuso)

                f.voceTrayApri.PerformClick()
                Assert.True(f.Visible)
                Assert.False(f.iconaTrayPrincipale.Visible)

                f.Close()
                Await Task.Delay(200)
                Assert.False(f.Visible)
                ' The double-click handler is called by reflection with a left-button double click
                ' and restores the form like the Apri item.
                Chiama(GetType(FormPrincipale), f, "iconaTrayPrincipale_MouseDoubleClick", f, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
                Assert.True(f.Visible)

                ' Esci really closes the form, so FormClosed is finally raised.
                f.voceTrayEsci.PerformClick()
                Await Task.Delay(200)
                Assert.True(chiuso)
            End Function)
    End Sub

    <Fact>
    Public Sub Installazione_ComeDopoIlSi_CopiaSenzaPdbNeLogETieneLaConfigurazioneEsistente()
        Dim dati = NuovaCartella()
        ' The installation folder follows XDG_DATA_HOME, which is pointed at a fresh folder so
        ' nothing outside the test is written.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", dati)
        Dim sorgente = AppDomain.CurrentDomain.BaseDirectory
        ' A .log file and a new configurazione.xml in the source check what the installer skips
        ' and that it keeps an existing configuration.
        File.WriteAllText(Path.Combine(sorgente, "prova.log"), "log")
        File.WriteAllText(Path.Combine(sorgente, "configurazione.xml"), "<Configurazione>nuova</Configurazione>")
        Dim destinazione = M16_AutoInstaller.CartellaInstallazione()
        Assert.StartsWith(dati, destinazione)
        Directory.CreateDirectory(destinazione)
        File.WriteAllText(Path.Combine(destinazione, "configurazione.xml"), "<Configurazione>utente</Configurazione>")
        Try
            ' Runs the private installer step by reflection; the Finally block removes the added
            ' files and the variable so later tests see the normal state.
            Chiama(GetType(M16_AutoInstaller), Nothing, "EseguiInstallazione")
        Finally
            File.Delete(Path.Combine(sorgente, "prova.log"))
            File.Delete(Path.Combine(sorgente, "configurazione.xml"))
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Nothing)
        End Try

        Assert.True(File.Exists(Path.Combine(destinazione, "GestoreCommesse.exe")))
        Assert.True(File.Exists(Path.Combine(destinazione, "Strumenti", "7zip", "7z.exe")))
        ' No .pdb or .log files are copied, while the executable and the 7-Zip tool are.
        Assert.Empty(Directory.GetFiles(destinazione, "*.pdb"))
        Assert.Empty(Directory.GetFiles(destinazione, "*.log"))
        Assert.Equal("<Configurazione>utente</Configurazione>", File.ReadAllText(Path.Combine(destinazione, "configurazione.xml")))
    End Sub

End Class
