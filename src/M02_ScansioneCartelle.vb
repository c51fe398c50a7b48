' Finds archivable work zones under a projects root. Each direct child folder with an all-digit
' name is treated as a job folder and searched for folders holding the marker file. Every hit
' becomes a ZonaArchiviabile with its relative path, intermediate subfolders, marker date and
' summed byte size. ScansionaCartellaProgetti drives TrovaZoneRicorsivo, CalcolaPercorsoRelativo,
' CalcolaSottoCartelle and CalcolaDimensioneZona in that order for each zone. FiltraZonePerEta and
' FormattaDimensione then work on the returned list and its sizes.
Imports System.IO

Public Module M02_ScansioneCartelle

    Public Const NomeFileMarkerZona As String = "workzone.ini"
    ''' <summary>
    ''' Depth is counted from the job folder as 0, so folders down to six levels below it are
    ''' checked and deeper ones are ignored.
    ''' </summary>
    Private Const ProfonditaMassimaScansione As Integer = 6

    Public Class ZonaArchiviabile
        Public Property NomeCommessa As String
        Public Property SottoCartelle As String
        Public Property NomeZona As String
        Public Property PercorsoCompleto As String
        Public Property PercorsoRelativo As String
        Public Property DimensioneByte As Long
        Public Property UltimaModifica As Date
        Public Property Selezionata As Boolean
    End Class

    ''' <summary>
    ''' Returns an empty list for a blank or missing root. The result is sorted by marker date,
    ''' oldest first. segnalaAvanzamento gets (job folders done, total) after each job folder,
    ''' including folders with no zones.
    ''' </summary>
    Public Function ScansionaCartellaProgetti(cartellaRadice As String, Optional segnalaAvanzamento As Action(Of Integer, Integer) = Nothing) As List(Of ZonaArchiviabile)
        Dim zoneTrovate As New List(Of ZonaArchiviabile)
        If String.IsNullOrWhiteSpace(cartellaRadice) OrElse Not Directory.Exists(cartellaRadice) Then
            Return zoneTrovate
        End If
        ' Only direct children of the root are considered, and Char.IsDigit also accepts non-ASCII
        ' decimal digits.
        Dim cartelleCommessa = Directory.GetDirectories(cartellaRadice).Where(Function(p) IsNomeNumerico(Path.GetFileName(p))).ToList()
        Dim totale = cartelleCommessa.Count
        Dim processate = 0
        For Each commessa In cartelleCommessa
            Dim nomeCommessa = Path.GetFileName(commessa)
            Dim zonePerCommessa As New List(Of (Percorso As String, Modificata As Date))
            TrovaZoneRicorsivo(commessa, 0, zonePerCommessa)
            For Each z In zonePerCommessa
                Dim percorsoRelativo = CalcolaPercorsoRelativo(cartellaRadice, z.Percorso)
                Dim sottoCartelle = CalcolaSottoCartelle(percorsoRelativo)
                Dim zona As New ZonaArchiviabile With {
                    .NomeCommessa = nomeCommessa,
                    .SottoCartelle = sottoCartelle,
                    .NomeZona = Path.GetFileName(z.Percorso),
                    .PercorsoCompleto = z.Percorso,
                    .PercorsoRelativo = percorsoRelativo,
                    .DimensioneByte = 0,
                    .UltimaModifica = z.Modificata,
                    .Selezionata = False
                }
                ' The size is added onto DimensioneByte, which is why it must start at 0 as set
                ' above.
                CalcolaDimensioneZona(z.Percorso, zona)
                zoneTrovate.Add(zona)
            Next
            processate += 1
            segnalaAvanzamento?.Invoke(processate, totale)
        Next
        zoneTrovate.Sort(Function(a, b) a.UltimaModifica.CompareTo(b.UltimaModifica))
        Return zoneTrovate
    End Function

    Public Function FiltraZonePerEta(elenco As List(Of ZonaArchiviabile), mesi As Integer) As List(Of ZonaArchiviabile)
        ' Zero or negative months turns filtering off and returns the same list instance, not a
        ' copy.
        If mesi <= 0 Then
            Return elenco
        End If
        ' Uses local time. With mesi = 3, a zone is kept only if its marker was last written three
        ' or more months ago.
        Dim soglia = Date.Now.AddMonths(-mesi)
        Return elenco.Where(Function(z) z.UltimaModifica <= soglia).ToList()
    End Function

    ''' <summary>
    ''' Uses binary steps of 1024, so 1536 gives 1.50 KB and 1023 gives 1023 B. Decimals follow the
    ''' current culture, so the separator may be a comma.
    ''' </summary>
    Public Function FormattaDimensione(byte_ As Long) As String
        If byte_ >= 1073741824 Then
            Return (byte_ / 1073741824.0).ToString("0.00") & " GB"
        ElseIf byte_ >= 1048576 Then
            Return (byte_ / 1048576.0).ToString("0.00") & " MB"
        ElseIf byte_ >= 1024 Then
            Return (byte_ / 1024.0).ToString("0.00") & " KB"
        Else
            Return byte_.ToString() & " B"
        End If
    End Function

    Private Sub TrovaZoneRicorsivo(cartellaCorrente As String, profondita As Integer, zoneTrovate As List(Of (Percorso As String, Modificata As Date)))
        If profondita > ProfonditaMassimaScansione Then Return
        Dim markerPath = Path.Combine(cartellaCorrente, NomeFileMarkerZona)
        ' A folder holding the marker is a zone and its subfolders are not searched, so zones
        ' never nest. The zone date is the marker's write time, not the newest file inside the
        ' zone.
        If File.Exists(markerPath) Then
            Try
                zoneTrovate.Add((cartellaCorrente, File.GetLastWriteTime(markerPath)))
            Catch
            End Try
        Else
            Dim sottodir As String() = Nothing
            Try
                sottodir = Directory.GetDirectories(cartellaCorrente)
            Catch
                Return
            End Try
            For Each dir In sottodir
                TrovaZoneRicorsivo(dir, profondita + 1, zoneTrovate)
            Next
        End If
    End Sub

    Private Sub CalcolaDimensioneZona(cartellaZona As String, zona As ZonaArchiviabile)
        ' Uses an explicit stack instead of recursion, with no depth limit. File and folder errors
        ' are swallowed one by one, so a partly unreadable zone yields a smaller size rather than
        ' a failure.
        Dim pila As New Stack(Of String)()
        pila.Push(cartellaZona)
        Do While pila.Count > 0
            Dim corrente = pila.Pop()
            Try
                For Each fileInDir In Directory.EnumerateFiles(corrente)
                    Try
                        zona.DimensioneByte += New FileInfo(fileInDir).Length
                    Catch
                    End Try
                Next
            Catch
            End Try
            Try
                For Each subDir In Directory.EnumerateDirectories(corrente)
                    pila.Push(subDir)
                Next
            Catch
            End Try
        Loop
    End Sub

    Private Function IsNomeNumerico(nome As String) As Boolean
        If String.IsNullOrEmpty(nome) Then Return False
        For Each c As Char In nome
            If Not Char.IsDigit(c) Then Return False
        Next
        Return True
    End Function

    Private Function CalcolaPercorsoRelativo(radice As String, completo As String) As String
        ' Appending exactly one separator makes roots with and without a trailing separator behave
        ' alike: 'D:\Progetti\1234\A\Zona' becomes '1234/A/Zona'. Paths outside the root come back
        ' unchanged, with their original separators.
        Dim radiceNorm = radice.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If completo.StartsWith(radiceNorm, StringComparison.OrdinalIgnoreCase) Then
            Return completo.Substring(radiceNorm.Length).Replace(IO.Path.DirectorySeparatorChar, "/"c)
        End If
        Return completo
    End Function

    Private Function CalcolaSottoCartelle(percorsoRelativo As String) As String
        If String.IsNullOrEmpty(percorsoRelativo) Then Return ""
        Dim parti = percorsoRelativo.Split("/"c)
        ' Drops the first part, the job folder, and the last part, the zone name. So
        ' '1234/A/B/Zona' gives 'A/B', while '1234/Zona', or a zone that is the job folder itself,
        ' gives an empty string.
        If parti.Length <= 2 Then Return ""
        Return String.Join("/", parti, 1, parti.Length - 2)
    End Function

End Module
