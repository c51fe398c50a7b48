' Runs the 7-Zip executable at Percorso7zip to create archives, to test them, and to check that
' the executable starts. CostruisciArgomentiCreazione turns the shared compression settings into a
' command line. CreaArchivio runs that command from a base folder with a relative source. Every
' command goes through EseguiSetteZip, which streams stdout and stderr lines to a log callback,
' parses percentages for progress and wraps the exit code in an EsitoOperazione.
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Module M03_Compressione7zip

    Public Class EsitoOperazione
        Public Property Successo As Boolean
        Public Property Messaggio As String
        Public Property CodiceUscita As Integer
    End Class

    ''' <summary>
    ''' -mmt is added only for a positive thread count. -bsp1 sends progress to stdout so
    ''' EseguiSetteZip can parse it, and -y answers any prompt with yes.
    ''' </summary>
    Public Function CostruisciArgomentiCreazione(archivio As String, sorgente As String) As String
        Dim b As New StringBuilder()
        b.Append("a -t7z ")
        b.AppendFormat("-mx={0} ", LivelloCompressione)
        If Not String.IsNullOrWhiteSpace(AlgoritmoCompressione) Then
            b.AppendFormat("-m0={0} ", AlgoritmoCompressione)
        End If
        If Not String.IsNullOrWhiteSpace(DimensioneDizionario) Then
            b.AppendFormat("-md={0} ", DimensioneDizionario.Trim())
        End If
        b.AppendFormat("-ms={0} ", If(SolidMode, "on", "off"))
        If NumeroThread > 0 Then
            b.AppendFormat("-mmt={0} ", NumeroThread)
        End If
        If Not String.IsNullOrEmpty(PasswordArchivio) Then
            ' Embedded quotes are doubled so the password stays one quoted argument. Header
            ' encryption is added only when a password is set, because 7-Zip needs one to encrypt
            ' headers.
            b.AppendFormat("-p""{0}"" ", PasswordArchivio.Replace("""", """"""))
            If CifraturaHeader Then
                b.Append("-mhe=on ")
            End If
        End If
        If Not String.IsNullOrWhiteSpace(SplitVolumi) Then
            b.AppendFormat("-v{0} ", SplitVolumi.Trim())
        End If
        b.Append("-bsp1 -bb1 -y ")
        ' A trailing backslash before the closing quote would escape that quote under Windows
        ' argument parsing, so it is trimmed from the source.
        b.AppendFormat("""{0}"" ""{1}""", archivio, sorgente.TrimEnd("\"c))
        Return b.ToString()
    End Function

    ''' <summary>
    ''' The source is made relative to cartellaBase, and 7-Zip runs with cartellaBase as its working
    ''' directory. The relative source and any relative archive path therefore resolve there. If
    ''' cartellaBase does not exist, the process's current directory is used instead.
    ''' </summary>
    Public Function CreaArchivio(archivio As String, cartellaSorgente As String, cartellaBase As String, logRiga As Action(Of String), avanzamento As Action(Of Integer)) As EsitoOperazione
        Dim relativo = CalcolaRelativo(cartellaBase, cartellaSorgente)
        Dim args = CostruisciArgomentiCreazione(archivio, relativo)
        Return EseguiSetteZip(args, cartellaBase, logRiga, avanzamento)
    End Function

    Private Function CalcolaRelativo(radice As String, completo As String) As String
        ' An empty root keeps the full path. Otherwise 'C:\Base\1234\Zona\' under 'C:\Base'
        ' becomes '1234\Zona', keeping backslashes, unlike CalcolaPercorsoRelativo.
        If String.IsNullOrEmpty(radice) Then Return completo
        Dim radiceNorm = radice.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If completo.StartsWith(radiceNorm, StringComparison.OrdinalIgnoreCase) Then
            Return completo.Substring(radiceNorm.Length).TrimEnd(IO.Path.DirectorySeparatorChar)
        End If
        Return completo
    End Function

    Public Function TestaArchivio(archivio As String, logRiga As Action(Of String)) As EsitoOperazione
        Dim pwdArg As String = ""
        ' The 't' command tests integrity. The password is passed when set so encrypted archives
        ' can be read, and no progress callback is given.
        If Not String.IsNullOrEmpty(PasswordArchivio) Then pwdArg = String.Format(" -p""{0}""", PasswordArchivio.Replace("""", """"""))
        Dim args = String.Format("t -bsp1 -y{0} ""{1}""", pwdArg, archivio)
        Return EseguiSetteZip(args, "", logRiga, Nothing)
    End Function

    Public Function VerificaEseguibile() As EsitoOperazione
        ' 'i' only prints information, so an exit code of 0 or 1 shows that the executable runs.
        Return EseguiSetteZip("i", "", Nothing, Nothing)
    End Function

    Private Function EseguiSetteZip(argomenti As String, workingDirectory As String, logRiga As Action(Of String), avanzamento As Action(Of Integer)) As EsitoOperazione
        ' The result starts as a failure with exit code -1, which is what callers see when the
        ' executable is missing.
        Dim risultato As New EsitoOperazione With {.Successo = False, .Messaggio = "", .CodiceUscita = -1}
        If Not File.Exists(Percorso7zip) Then
            risultato.Messaggio = "7z.exe non trovato: " & Percorso7zip
            Return risultato
        End If
        Dim psi As New ProcessStartInfo With {
            .FileName = Percorso7zip,
            .Arguments = argomenti,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .WindowStyle = ProcessWindowStyle.Hidden,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8
        }
        If Not String.IsNullOrEmpty(workingDirectory) AndAlso Directory.Exists(workingDirectory) Then
            psi.WorkingDirectory = workingDirectory
        End If
        ' Takes the first one to three digits followed by '%': the line ' 42% 3 + file' reports
        ' 42. Repeats of the same value are not sent again.
        Dim regexPercento = New Regex("(\d{1,3})%", RegexOptions.Compiled)
        Dim ultimaPercentuale = -1
        Try
            Using p As New Process()
                p.StartInfo = psi
                ' Handlers run on thread-pool threads, so logRiga and avanzamento are called off
                ' the caller's thread. A Nothing line marks the end of the stream.
                AddHandler p.OutputDataReceived, Sub(sender, e)
                                                     If e.Data Is Nothing Then Return
                                                     If avanzamento IsNot Nothing Then
                                                         Dim m = regexPercento.Match(e.Data)
                                                         If m.Success Then
                                                             Dim perc As Integer
                                                             If Integer.TryParse(m.Groups(1).Value, perc) Then
                                                                 If perc <> ultimaPercentuale Then
                                                                     ultimaPercentuale = perc
                                                                     avanzamento.Invoke(perc)
                                                                 End If
                                                             End If
                                                         End If
                                                     End If
                                                     If logRiga IsNot Nothing Then logRiga.Invoke(e.Data)
                                                 End Sub
                AddHandler p.ErrorDataReceived, Sub(sender, e)
                                                    If e.Data Is Nothing Then Return
                                                    If logRiga IsNot Nothing Then logRiga.Invoke("ERR: " & e.Data)
                                                End Sub
                p.Start()
                ' Both streams are read asynchronously so neither pipe can fill up and block
                ' 7-Zip. The parameterless WaitForExit also waits for these handlers to finish.
                p.BeginOutputReadLine()
                p.BeginErrorReadLine()
                p.WaitForExit()
                risultato.CodiceUscita = p.ExitCode
                ' 7-Zip uses exit code 1 for warnings, such as files it could not open, so those
                ' runs still count as success.
                risultato.Successo = (p.ExitCode = 0 OrElse p.ExitCode = 1)
                risultato.Messaggio = If(risultato.Successo, "OK", "7zip exit code " & p.ExitCode.ToString())
            End Using
        Catch ex As Exception
            risultato.Successo = False
            risultato.Messaggio = "Errore esecuzione 7z.exe: " & ex.Message
        End Try
        Return risultato
    End Function

End Module
