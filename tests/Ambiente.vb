Imports System.Threading
Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Supporto comune dei test: MariaDB del test, cartelle temporanee, form su thread STA.</summary>
Public Module Ambiente

    Public Const PasswordTest As String = "gc_test_pwd"

    ''' <summary>Punta il programma al MariaDB avviato da run.sh e svuota il database.</summary>
    Public Sub PreparaDatabase(Optional creaSchema As Boolean = True)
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

    ''' <summary>Esegue una query sul database del test e restituisce il primo valore.</summary>
    Public Function Scalare(sql As String, ParamArray parametri() As Object) As Object
        Using con As New MySqlConnection(M08_DatabaseZone.CostruisciConnectionString())
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To parametri.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i.ToString(), parametri(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Comando(sql As String, ParamArray parametri() As Object)
        Using con As New MySqlConnection(M08_DatabaseZone.CostruisciConnectionString())
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To parametri.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i.ToString(), parametri(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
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

    ''' <summary>
    ''' Crea il form su un thread STA con il suo ciclo di messaggi, esegue l'azione quando il form
    ''' e' mostrato e chiude il thread; un'eccezione dell'azione viene rilanciata al test.
    ''' </summary>
    Public Sub ConForm(Of T As Form)(crea As Func(Of T), azione As Func(Of T, Task), Optional timeoutSecondi As Integer = 120)
        Dim errore As Exception = Nothing
        Dim thread As New Thread(
            Sub()
                Dim f As T = crea()
                AddHandler f.Shown,
                    Async Sub()
                        Try
                            Await azione(f)
                        Catch ex As Exception
                            errore = ex
                        Finally
                            Application.ExitThread()
                        End Try
                    End Sub
                Application.Run(f)
                f.Dispose()
            End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        If Not thread.Join(TimeSpan.FromSeconds(timeoutSecondi)) Then
            Throw New TimeoutException("Il form non ha terminato entro " & timeoutSecondi.ToString() & " s")
        End If
        If errore IsNot Nothing Then Throw New Exception(errore.Message, errore)
    End Sub

    ''' <summary>Attende (senza bloccare il ciclo di messaggi) che la condizione sia vera.</summary>
    Public Async Function AttendiFinche(condizione As Func(Of Boolean), Optional timeoutSecondi As Integer = 60) As Task
        Dim limite = Date.Now.AddSeconds(timeoutSecondi)
        While Not condizione()
            If Date.Now > limite Then Throw New TimeoutException("Condizione non raggiunta entro " & timeoutSecondi.ToString() & " s")
            Await Task.Delay(50)
        End While
    End Function

    ''' <summary>Chiama un membro privato di un oggetto (o di un modulo, con oggetto Nothing).</summary>
    Public Function Chiama(tipo As Type, oggetto As Object, nome As String, ParamArray argomenti() As Object) As Object
        Dim m = tipo.GetMethod(nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or
                               Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static)
        Return m.Invoke(oggetto, argomenti)
    End Function

End Module
