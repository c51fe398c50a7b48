Imports System.Threading
Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Supporto comune dei test: MariaDB del test, cartelle temporanee, form su thread STA.</summary>
Public Module Ambiente

    Public Const PasswordTest As String = "gc_test_pwd"

    ''' <summary>Punta il programma al MariaDB avviato da run.sh e svuota il database.</summary>
    Public Sub PreparaDatabase(Optional creaSchema As Boolean = True)
        ' Cartelle di lavoro fuori dai predefiniti di Windows (C:\..., D:\...), che qui sarebbero relativi.
        Dim lavoro = NuovaCartella()
        M00_Avvio.CartellaProgetti = Path.Combine(lavoro, "progetti")
        M00_Avvio.CartellaTemporaneaLocale = Path.Combine(lavoro, "temp")
        M00_Avvio.CartellaDestinazioneCompressi = Path.Combine(lavoro, "archivio")
        M00_Avvio.MySqlHost = "127.0.0.1"
        M00_Avvio.MySqlPort = CInt(If(Environment.GetEnvironmentVariable("GC_TEST_MYSQL_PORT"), "33307"))
        M00_Avvio.MySqlDatabase = "gestorecommesse_test"
        M00_Avvio.MySqlUtente = "gc_test"
        M00_Avvio.MySqlPasswordCifrata = M07_Cifratura.Cifra(PasswordTest)
        Using con As New MySqlConnection(M08_DatabaseZone.CostruisciConnectionString())
            con.Open()
            Dim tabelle As New List(Of String)
            Using cmd = con.CreateCommand()
                cmd.CommandText = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = DATABASE()"
                Using r = cmd.ExecuteReader()
                    While r.Read() : tabelle.Add(r.GetString(0)) : End While
                End Using
            End Using
            For Each t In tabelle
                Esegui(con, "DROP TABLE `" & t & "`")
            Next
        End Using
        If creaSchema Then M08_DatabaseZone.AssicuraSchema().GetAwaiter().GetResult()
    End Sub

    Public Sub Esegui(con As MySqlConnection, sql As String)
        Using cmd = con.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function ConComando(Of T)(sql As String, parametri() As Object, azione As Func(Of MySqlCommand, T)) As T
        Using con As New MySqlConnection(M08_DatabaseZone.CostruisciConnectionString())
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To parametri.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i.ToString(), parametri(i))
                Next
                Return azione(cmd)
            End Using
        End Using
    End Function

    ''' <summary>Esegue una query sul database del test (parametri @p0, @p1...) e restituisce il primo valore.</summary>
    Public Function Scalare(sql As String, ParamArray parametri() As Object) As Object
        Return ConComando(sql, parametri, Function(cmd) cmd.ExecuteScalar())
    End Function

    Public Sub Comando(sql As String, ParamArray parametri() As Object)
        ConComando(sql, parametri, Function(cmd) cmd.ExecuteNonQuery())
    End Sub

    Public Function NuovaCartella() As String
        Dim p = Path.Combine(Path.GetTempPath(), "gc-" & Guid.NewGuid().ToString("N").Substring(0, 10))
        Directory.CreateDirectory(p)
        Return p
    End Function

    ''' <summary>Crea una zona (cartella con workzone.ini e qualche file) e ne restituisce il percorso.</summary>
    Public Function CreaZona(radice As String, relativo As String, Optional dataMarker As Date = Nothing) As String
        Dim cartella = Path.Combine(radice, relativo.Replace("/"c, Path.DirectorySeparatorChar))
        Directory.CreateDirectory(Path.Combine(cartella, "dati"))
        File.WriteAllText(Path.Combine(cartella, "workzone.ini"), "[zona]")
        File.WriteAllText(Path.Combine(cartella, "pezzo.txt"), "contenuto " & relativo)
        File.WriteAllText(Path.Combine(cartella, "dati", "percorsi.nc"), New String("G"c, 5000))
        If dataMarker <> Nothing Then File.SetLastWriteTime(Path.Combine(cartella, "workzone.ini"), dataMarker)
        Return cartella
    End Function

    ''' <summary>Elenco delle voci di un archivio letto con il 7z del programma.</summary>
    Public Function ElencoArchivio(archivio As String) As String
        Dim psi As New ProcessStartInfo(M00_Avvio.Percorso7zip, "l -slt """ & archivio & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            Dim testo = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return testo
        End Using
    End Function

    ' Un solo thread UI (STA, con ciclo di messaggi) per tutto il processo dei test: Mono non
    ' regge form creati su thread diversi.
    Private contestoUi As SynchronizationContext

    Private Function ContestoInterfaccia() As SynchronizationContext
        If contestoUi Is Nothing Then
            Dim pronto As New ManualResetEventSlim()
            Dim thread As New Thread(
                Sub()
                    SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                    contestoUi = SynchronizationContext.Current
                    pronto.Set()
                    Application.Run()
                End Sub) With {.IsBackground = True}
            thread.SetApartmentState(ApartmentState.STA)
            thread.Start()
            pronto.Wait()
        End If
        Return contestoUi
    End Function

    ''' <summary>Esegue l'azione sul thread UI e ne attende la fine; un'eccezione viene rilanciata.</summary>
    Public Sub SuUi(azione As Func(Of Task), Optional timeoutSecondi As Integer = 180)
        Dim fine As New TaskCompletionSource(Of Boolean)()
        ContestoInterfaccia().Post(
            Async Sub(stato)
                Try
                    Await azione()
                    fine.SetResult(True)
                Catch ex As Exception
                    fine.SetException(ex)
                End Try
            End Sub, Nothing)
        If Not fine.Task.Wait(TimeSpan.FromSeconds(timeoutSecondi)) Then
            Throw New TimeoutException("Azione sul thread UI non terminata entro " & timeoutSecondi.ToString() & " s")
        End If
    End Sub

    ''' <summary>Crea un oggetto (un form) sul thread UI.</summary>
    Public Function CreaSuUi(Of T)(crea As Func(Of T)) As T
        Dim risultato As T = Nothing
        SuUi(Function()
                 risultato = crea()
                 Return Task.CompletedTask
             End Function)
        Return risultato
    End Function

    ''' <summary>Mostra il form sul thread UI, esegue l'azione quando e' mostrato, poi lo chiude.</summary>
    Public Sub ConForm(Of T As Form)(crea As Func(Of T), azione As Func(Of T, Task), Optional timeoutSecondi As Integer = 180)
        SuUi(Async Function()
                 Dim f As T = crea()
                 Dim mostrato As New TaskCompletionSource(Of Boolean)()
                 AddHandler f.Shown, Sub() mostrato.TrySetResult(True)
                 f.Show()
                 Await mostrato.Task
                 Try
                     Await azione(f)
                 Finally
                     f.Dispose()
                 End Try
             End Function, timeoutSecondi)
    End Sub

    ''' <summary>Attende (senza bloccare il ciclo di messaggi) che la condizione sia vera.</summary>
    Public Async Function AttendiFinche(condizione As Func(Of Boolean), Optional timeoutSecondi As Integer = 60) As Task
        Dim limite = Date.Now.AddSeconds(timeoutSecondi)
        While Not condizione()
            If Date.Now > limite Then Throw New TimeoutException("Condizione non raggiunta entro " & timeoutSecondi.ToString() & " s")
            Await Task.Delay(50)
        End While
    End Function

    ''' <summary>
    ''' Risponde al prossimo MessageBox (sotto Mono un form modale sul thread UI) e ne restituisce
    ''' titolo e testo: va avviata prima del clic che lo apre.
    ''' </summary>
    Public Async Function RispondiAlMessageBox(risposta As DialogResult) As Task(Of String)
        Dim limite = Date.Now.AddSeconds(20)
        Do
            Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
            If box IsNot Nothing Then
                ' Titolo e testo (il testo sta in un campo privato del form di Mono).
                Dim testi = box.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                    Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(box)))
                Dim titolo = box.Text & vbLf & String.Join(vbLf, testi)
                box.DialogResult = risposta
                Return titolo
            End If
            If Date.Now > limite Then Throw New TimeoutException("Nessun MessageBox aperto")
            Await Task.Delay(50)
        Loop
    End Function

    ''' <summary>Chiama un membro privato di un oggetto (o di un modulo, con oggetto Nothing).</summary>
    Public Function Chiama(tipo As Type, oggetto As Object, nome As String, ParamArray argomenti() As Object) As Object
        Dim m = tipo.GetMethod(nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or
                               Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static)
        Return m.Invoke(oggetto, argomenti)
    End Function

End Module
