' Encrypts and decrypts strings with AES in CBC mode, using a 32-byte key kept per machine in a
' DPAPI-protected file under the common application data folder. Cifra puts a fresh random IV in
' front of the ciphertext and Base64-encodes both, and Decifra splits that same layout back apart.
' Empty input on either side gives an empty string. Decifra also returns an empty string whenever
' decoding or decryption fails.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module M07_Cifratura

    Private Const DimensioneIv As Integer = 16

    ' Chiave AES a 32 byte di questa macchina: generata alla prima cifratura e custodita fuori
    ' dal codice, in ProgramData, protetta con DPAPI in ambito macchina (la legge anche il servizio).
    Private ReadOnly ChiaveAes As Byte() = CaricaChiaveMacchina()

    ''' <summary>
    ''' The key is read once, when the module first initializes. If the file is missing, a new
    ''' random key is created and saved, so Decifra then returns an empty string for any value
    ''' encrypted under the earlier key.
    ''' </summary>
    Private Function CaricaChiaveMacchina() As Byte()
        Dim cartella As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GestoreCommesse")
        Dim percorsoChiave As String = Path.Combine(cartella, "chiave.dat")
        If File.Exists(percorsoChiave) Then
            Return ProtectedData.Unprotect(File.ReadAllBytes(percorsoChiave), Nothing, DataProtectionScope.LocalMachine)
        End If
        Dim chiave(31) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(chiave)
        End Using
        Directory.CreateDirectory(cartella)
        File.WriteAllBytes(percorsoChiave, ProtectedData.Protect(chiave, Nothing, DataProtectionScope.LocalMachine))
        Return chiave
    End Function

    Public Function Cifra(testoInChiaro As String) As String
        If String.IsNullOrEmpty(testoInChiaro) Then Return ""

        Using aes As Aes = Aes.Create()
            aes.Key = ChiaveAes
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            aes.GenerateIV()
            Dim iv() As Byte = aes.IV

            Using ms As New MemoryStream()
                ' The 16-byte IV is stored in clear ahead of the ciphertext; for example, 5 bytes
                ' of UTF-8 text pad to one 16-byte block, so the Base64 decodes to 32 bytes.
                ms.Write(iv, 0, iv.Length)
                Using cs As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim bytes() As Byte = Encoding.UTF8.GetBytes(testoInChiaro)
                    cs.Write(bytes, 0, bytes.Length)
                    cs.FlushFinalBlock()
                End Using
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

    Public Function Decifra(testoCifratoBase64 As String) As String
        If String.IsNullOrEmpty(testoCifratoBase64) Then Return ""

        Try
            Dim datiCifrati() As Byte = Convert.FromBase64String(testoCifratoBase64)
            ' Data no longer than the IV holds no ciphertext block, so it is treated like invalid
            ' input.
            If datiCifrati.Length <= DimensioneIv Then Return ""

            Dim iv(DimensioneIv - 1) As Byte
            Array.Copy(datiCifrati, 0, iv, 0, DimensioneIv)

            Dim cifrato(datiCifrati.Length - DimensioneIv - 1) As Byte
            Array.Copy(datiCifrati, DimensioneIv, cifrato, 0, cifrato.Length)

            Using aes As Aes = Aes.Create()
                aes.Key = ChiaveAes
                aes.IV = iv
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7

                Using ms As New MemoryStream(cifrato)
                    Using cs As New CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Read)
                        Using sr As New StreamReader(cs, Encoding.UTF8)
                            Return sr.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

End Module
