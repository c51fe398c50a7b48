' Computes SHA-256 hashes as lowercase hex. It also copies a file and checks the copy by hashing
' the destination with CalcolaSha256 and comparing that against a hash the caller supplies.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module M04_VerificaHash

    Public Function CalcolaSha256(percorsoFile As String) As String
        Using fs As FileStream = File.OpenRead(percorsoFile)
            Using sha As SHA256 = SHA256.Create()
                ' Hashes the open stream without loading the whole file. The output is 64
                ' lowercase hex characters.
                Dim hash As Byte() = sha.ComputeHash(fs)
                Dim sb As New StringBuilder(hash.Length * 2)
                For Each b As Byte In hash
                    sb.Append(b.ToString("x2"))
                Next
                Return sb.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates missing destination folders and overwrites any existing file. Returns False, with a
    ''' logged reason, on a hash mismatch or any exception. A mismatching copy is left at the
    ''' destination.
    ''' </summary>
    Public Function CopiaConVerifica(sorgente As String, destinazione As String, hashSorgente As String, logRiga As Action(Of String)) As Boolean
        Try
            Dim dirDest = Path.GetDirectoryName(destinazione)
            If Not String.IsNullOrEmpty(dirDest) AndAlso Not Directory.Exists(dirDest) Then
                Directory.CreateDirectory(dirDest)
            End If
            logRiga?.Invoke("Copia in corso: " & destinazione)
            File.Copy(sorgente, destinazione, True)
            logRiga?.Invoke("Verifica hash a destinazione...")
            Dim hashDest = CalcolaSha256(destinazione)
            ' The comparison ignores case, so an uppercase source hash still matches.
            If Not String.Equals(hashSorgente, hashDest, StringComparison.OrdinalIgnoreCase) Then
                logRiga?.Invoke("HASH NON CORRISPONDENTE: copia non affidabile.")
                Return False
            End If
            logRiga?.Invoke("Hash verificato a destinazione: OK")
            Return True
        Catch ex As Exception
            logRiga?.Invoke("Errore copia con verifica: " & ex.Message)
            Return False
        End Try
    End Function

End Module
